' Runs a purchase-invoicing screen that turns a loaded purchase order into accounts-payable
' records. PosPedidoNr copies the order into controls and the one-row dtPedido, PosPlano keeps the
' payment plan in dtPlano and derives the first due date, and GerarParcelas/BoomParcelas fill
' dtPagar and copy it into FGrade starting at grid row nRowItens. Pressing F5 reaches UPDateForm,
' which validates and then, in one SQL transaction, gets a counter, inserts the Pagar header,
' inserts one title per installment row and marks the PedidoCompra as invoiced. Most later steps
' read dtPedido.Rows(0), so an order must be loaded before installments are generated or saved.
' CancelInput empties all tables and the grid so the next order starts clean.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Linq
Imports AGE.AGEDeclares
Imports AGE.AGETables
Imports MeGrid

Public Class FATCompras
    ''' <summary>
    ''' Error markers shown next to fields; ExistNoticia and VDDataEntry scan it before saving, so a
    ''' field keeps blocking the save until its error text is set back to "".
    ''' </summary>
    Dim Noticia As New ErrorProvider
    Dim ColorFollow As Color = Color.Black
    Dim ColorStop As Color = Color.Red
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Count of blank rows added to the grid beyond the generated installments, both at start-up
    ''' and after every reset.
    ''' </summary>
    Dim ItensRows As Integer = 25
    ''' <summary>
    ''' Grid index of the first installment row. Row 0 is frozen and stays outside the installment
    ''' range, so BoomParcelas writes from this index, InsTitulos reads from it and PosVencimento
    ''' treats it as the first installment.
    ''' </summary>
    Dim nRowItens As Integer = 1
    Dim xmlForm As XmlElement
    Dim xmlGrade As XmlElement
    ''' <summary>
    ''' dtContas holds account-profile rows, dtPedido the single order row, dtPagar the generated
    ''' installments and dtPlano the single payment-plan row.
    ''' </summary>
    Dim dtContas As New DataTable
    Dim dtPedido As New DataTable
    Dim dtPagar As New DataTable
    Dim dtPlano As New DataTable
    ''' <summary>
    ''' Shared helper that SETPrimeira uses for its date calculations.
    ''' </summary>
    Dim Parcela = New Financeira.Parcelas
    Dim clsTables = New PopTables
    Dim clsAcesso As AGEClass.Acessocls
    Dim TTipForm As New ToolTip
    ''' <summary>
    ''' Set in FATCompras_Load by searching for "dgdados" at any depth. It must exist before
    ''' InitGrade runs.
    ''' </summary>
    Dim FGrade As MeGrid.Grid

#Region " Form Methods "
    ''' <summary>
    ''' Compares raw key values, so only unmodified F1 to F11 fall in the first range. F1 is 112 and
    ''' F11 is 122, but Shift+F1 adds 65536 and falls outside. Every unmodified function key is
    ''' consumed, including ones TeclasAcao ignores such as F4. Alt+F4 carries the Alt bit (262144),
    ''' so it skips the range and reaches its own case.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            Case (CInt(keyData) >= CInt(Keys.F1) And CInt(keyData) <= CInt(Keys.F11))
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            ' Enter inside a grid cell editor always runs the cell validation and is always
            ' swallowed. In other controls it falls through to the base handling.
            Case keyData = Keys.Enter
                Dim Ctr As Control = Control.FromHandle(msg.HWnd)
                Select Case Ctr.GetType
                    Case GetType(DataGridViewTextBoxEditingControl)
                        Dim R = OGrid.Funcs.ExecValidating(DirectCast(Ctr, DataGridViewTextBoxEditingControl), keyData)
                        Return True
                End Select
            ' Tab is swallowed only when the validation returns True; otherwise the base handling
            ' moves focus normally.
            Case keyData = Keys.Tab
                Dim Ctr As Control = Control.FromHandle(msg.HWnd)
                Select Case Ctr.GetType
                    Case GetType(DataGridViewTextBoxEditingControl)
                        Dim R = OGrid.Funcs.ExecValidating(DirectCast(Ctr, DataGridViewTextBoxEditingControl), keyData)
                        If R Then
                            Return True
                        End If
                End Select
            ' Escape discards the pending cell edit, leaves edit mode and keeps the cell selected
            ' instead of letting the key reach the form.
            Case keyData = Keys.Escape
                Dim Ctr As Control = Control.FromHandle(msg.HWnd)
                Select Case Ctr.GetType
                    Case GetType(DataGridViewTextBoxEditingControl)
                        Dim dgvCell As DataGridViewCell = DirectCast(Ctr, DataGridViewTextBoxEditingControl).EditingControlDataGridView.CurrentCell
                        With dgvCell
                            .DataGridView.CancelEdit()
                            .DataGridView.EndEdit()
                            .Selected = True
                        End With
                        Return True
                End Select
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(Me.Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' F3 clears the screen, and F5 saves only when the user's Gravar permission is exactly 1. F11
    ''' opens the developer window only when a debugger is attached, passing the form name twice.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As System.Windows.Forms.Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then
                    UPDateForm()
                End If
            Case Keys.F11
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim e As New ETL.Programador
                    e.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub
    ''' <summary>
    ''' CInt(CBool(x)) turns any non-zero permission into -1 and zero into 0. For example, Gravar=1
    ''' becomes -1, so MenuBotoes receives only 0 or -1 flags. The last flag is set only when both
    ''' write and delete are allowed.
    ''' </summary>
    Private Sub FATCompras_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Call AGE.Aplicacao.MenuBotoes(CInt(CBool(clsAcesso.Gravar)), 1, 1, CInt(CBool(clsAcesso.Excluir)), 0, CInt(CBool(clsAcesso.Gravar) And CBool(clsAcesso.Excluir)))
        ' Re-applies the decimal settings for this movement number every time the form regains
        ' focus, because another form may have changed them.
        Dim FNr As Integer = OForm.XETag.DbValue(Me.Controls("MovimentoNr"))
        Call AUTIOSQL.CurDecimal(FNr)
    End Sub
    Private Sub FATCompras_DoubleClick(sender As Object, e As System.EventArgs) Handles Me.DoubleClick
        If Diagnostics.Debugger.IsAttached Then
            Dim L As New ETL.Programador
            L.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
        End If
    End Sub
    ''' <summary>
    ''' Detaches the validation handlers from the focused text box so closing does not trigger field
    ''' validation. Any error there is ignored and the form always closes.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            Dim Ctr As Control = CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function
    ''' <summary>
    ''' Releases images and tables, clears the shared menu buttons (all six flags 0) and unregisters
    ''' the form's query before the final exit call.
    ''' </summary>
    Private Sub FATCompras_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        For Each Pnl As Panel In Me.Controls.OfType(Of Panel)
            Pnl.BackgroundImage = Nothing
        Next
        dtPedido.Dispose()
        dtContas.Dispose()
        dtPagar.Dispose()
        dtPlano.Dispose()
        Call AGE.Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' Each step must succeed before the next runs, and any failure closes the form. The steps are
    ''' loading the control layout, checking read access, loading the account masks, and finally
    ''' setting user defaults and building the grid.
    ''' </summary>
    Private Sub FATCompras_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then
            Me.Close()
        ElseIf Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
        ElseIf Not SetComps() Then
            Me.Close()
        Else
            Dim FNr As Integer = OForm.XETag.DbValue(Me.Controls("MovimentoNr"))
            Call AUTIOSQL.CurDecimal(FNr)
            SetUSer()
            FGrade = Me.Controls.Find("dgdados", True).FirstOrDefault
            InitGrade(ItensRows)
        End If
    End Sub
    ''' <summary>
    ''' Opens the browse dialog configured by the XML in the GridStyle label's Tag. The outcome is
    ''' read back from the sender's Tag after the dialog closes, so a selection is reported through
    ''' the Browse element's choice attribute.
    ''' </summary>
    Private Function ShowBrowse(ByVal sender As Control) As Boolean
        Dim xItem As XElement = New XElement(XElement.Parse(DirectCast(Me.Controls("GridStyle"), Label).Tag))
        Dim Browse As New ETL.ETLBrowse
        Browse.ShowInTaskbar = False
        Call Browse.ShowBrowse(sender, xItem, Nothing)
        Browse.Dispose()

        Dim BItem As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Return BItem.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Cancelling suppresses the grid's default error dialog when a cell value cannot be converted.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
    Private Sub DG_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs)
    End Sub
    ''' <summary>
    ''' Sets the current user as the default for the four user fields and stamps the three date
    ''' labels with the same format, down to milliseconds. It runs on load, before saving and during
    ''' validation, so the stamps reflect the latest attempt.
    ''' </summary>
    Private Sub SetUSer()
        For Each sName In {"UsuarioNr", "UserCad", "UserAlt", "UserFat"}
            OForm.XETag.SetAttribute(Me.Controls(sName), "defvalue", ETL.[Global].keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("FaturadoEm").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
#End Region
#Region " Methods User "
    ''' <summary>
    ''' Checks an edited due date (sender.Text) against its neighbours. It must not precede the
    ''' row's Emissao, and it must not precede DTPrimeira for the first installment row or the
    ''' previous row's Vencimento for later rows. No later installment row may fall earlier.
    ''' Example: with rows due 10/01, 10/02 and 10/03, changing row 2 to 15/03 fails because row 3
    ''' is earlier.
    ''' </summary>
    Private Function PosVencimento(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim RwY As DataGridViewRow
        If CDate(sender.Text) < CDate(dgr.Cells("Emissao").FormattedValue) Then
            Return False
        End If
        If dgr.Index = nRowItens Then
            If CDate(sender.Text) < CDate(Me.Controls("DTPrimeira").Text) Then
                Return False
            End If
        ElseIf CDate(sender.Text) < CDate(FGrade.Rows(dgr.Index - 1).Cells("Vencimento").FormattedValue) Then
            Return False
        End If
        RwY = (From r As DataGridViewRow In FGrade.Rows
               Where r.Index > dgr.Index AndAlso
                             Not r.Cells("Parcela").FormattedValue = "" AndAlso
                             CDate(r.Cells("Vencimento").FormattedValue) < CDate(sender.Text)).FirstOrDefault
        Return IsNothing(RwY)
    End Function
    ''' <summary>
    ''' Undoes GerarParcelas. It clears the grid and re-enables every control whose TabIndex lies
    ''' between the two controls named, comma-separated, in the sender's "disabled" attribute. It
    ''' then swaps the buttons back.
    ''' </summary>
    Private Function CancelarParcelas(sender As Galdenix.Button) As Boolean
        ResetGrid(ItensRows)
        Dim Arrays = OForm.XETag.Attribute(sender, "disabled").Split(",")
        With Me.Controls
            Dim tBegin = .Item(Arrays(0)).TabIndex
            Dim tEnd = .Item(Arrays(1)).TabIndex
            For Each Ctl In (From Ctr As Control In .OfType(Of Control).ToList
                         Where Ctr.TabIndex >= tBegin And Ctr.TabIndex <= tEnd)
                Ctl.Enabled = True
            Next
        End With
        Me.Controls("cmdGerar").Visible = True
        sender.Visible = False
        Return True
    End Function
    ''' <summary>
    ''' Generates installments only after the whole form validates. On success it locks the same
    ''' TabIndex range so header values cannot drift from the generated rows. The button is hidden
    ''' even when generation fails, and NovoPlano appears only on success.
    ''' </summary>
    Private Function GerarParcelas(sender As Galdenix.Button) As Boolean
        If VDDataEntry() Then
            Dim BoomOK = BoomParcelas()
            If BoomOK Then
                Dim Arrays = OForm.XETag.Attribute(sender, "disabled").Split(",")
                With Me.Controls
                    Dim tBegin = .Item(Arrays(0)).TabIndex
                    Dim tEnd = .Item(Arrays(1)).TabIndex
                    For Each Ctl In (From Ctr As Control In .OfType(Of Control).ToList
                                 Where Ctr.TabIndex >= tBegin And Ctr.TabIndex <= tEnd)
                        Ctl.Enabled = False
                    Next
                End With
            End If
            sender.Visible = False
            Me.Controls("NovoPlano").Visible = BoomOK
            Return BoomOK
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Copies the on-screen order values into dtPedido, builds dtPagar through Financeira.Parcelas
    ''' and then copies the result into the grid. It returns True only when at least one installment
    ''' was produced.
    ''' </summary>
    Private Function BoomParcelas() As Boolean
        Dim OK As Boolean

        ' Only controls whose "notify" attribute contains ".bo." and that match a dtPedido column
        ' are copied, in tab order.
        For Each Ctl In (From Ctr As Control In Me.Controls.OfType(Of Control).ToList Where OForm.XETag.Attribute(Ctr, "notify").Contains(".bo.") Order By Ctr.TabIndex)
            If Not IsNothing(dtPedido.Columns(Ctl.Name)) Then
                dtPedido.Rows(0)(Ctl.Name) = OForm.XETag.DbValue(Ctl)
            End If
        Next

        ' The dtPagar schema is built once from the grid columns, with the type taken from each
        ' column's kbtype attribute. For example, kbtype "Decimal" gives System.Decimal. Later
        ' calls keep the schema and drop only the rows.
        If dtPagar.Columns.Count = 0 Then
            dtPagar = New DataTable
            For Each Col As DataGridViewColumn In FGrade.Columns
                Dim w = "System." & OGrid.XECol.Attribute(Col, "kbtype")
                Dim x = Type.GetType(w)
                Call dtPagar.Columns.Add(Col.Name, x)
            Next
        Else
            dtPagar.Rows.Clear()
        End If

        Dim FParcela As New Financeira.Parcelas
        ' DTPrimeira is written explicitly because the computed first due date is what the
        ' installment generator starts from.
        dtPedido.Rows(0)("DTPrimeira") = Me.Controls("DTPrimeira").Text

        FParcela.BoomParcelas(dtPagar, dtPedido.Rows(0), dtPlano.Rows(0))

        Dim position As Integer = nRowItens
        Dim nRows = dtPagar.Rows.Count
        ' At least one row is kept, so zero installments still gives 1 + 25 = 26 grid rows.
        nRows = IIf(nRows = 0, 1, nRows)
        'Prepara matriz grade
        ResetGrid(nRows + ItensRows)

        With FGrade
            ' Rows are written from nRowItens onward in dtPagar order. InsTitulos relies on this
            ' same order when it reads the grid back.
            For Each row As DataRow In dtPagar.Rows
                For Each Col As DataGridViewColumn In .Columns
                    If Not IsNothing(dtPagar.Columns(Col.Name)) Then
                        DirectCast(.Rows(position).Cells(Col.Name), DataGridViewCell).Value = row(Col.Name)
                    End If
                Next
                position += 1
            Next
        End With
        Pedidos.SumRowsCols(FGrade, dtPagar)
        OK = (dtPagar.Rows.Count > 0)
        Return OK
    End Function
    ''' <summary>
    ''' Rebuilds the grid with the given number of rows, refreezing row 0. EditOff and EnterLeave
    ''' are switched off while rows are replaced, and the swallowed exception guarantees EditOff is
    ''' switched back on.
    ''' </summary>
    Private Sub ResetGrid(Rows As Integer)
        With FGrade
            .EditOff = False
            .EnterLeave = False
            Try
                .Rows.Clear()
                .Rows.Add(Rows)
                .Rows(0).Frozen = True
                .Rows(0).DividerHeight = 1
            Catch ex As Exception
            End Try
            .EditOff = True
        End With
    End Sub
    ''' <summary>
    ''' Computes the first due date only when the order has no stored original date (oDTPrimeira is
    ''' DBNull). Both the document date and the plan must be filled in. The start date is shifted by
    ''' the plan's Skip and then adjusted by UnidadePP/ParcelaP. Any exception leaves DTPrimeira
    ''' blank.
    ''' </summary>
    Private Sub SETPrimeira()
        If IsDBNull(dtPedido.Rows(0).Item("oDTPrimeira")) Then
            Try
                If Not String.IsNullOrEmpty(Me.Controls("ComprovanteDT").Text) And Not String.IsNullOrEmpty(Me.Controls("Plano").Text) Then
                    Dim BDiaPrimeira As Date = Parcela.ForaTempo(Me.Controls("comprovanteDT").Text, dtPlano.Rows(0).Item("Skip").ToString)
                    'Verifica diapadrao
                    BDiaPrimeira = Parcela.DiaPrimeira(BDiaPrimeira, dtPlano.Rows(0).Item("UnidadePP"), dtPlano.Rows(0).Item("ParcelaP"))
                    Dim fdsNr As Integer
                    ' DiaSemana is compared with DayOfWeek (0 = Sunday). For example, with "1" a
                    ' Thursday moves forward four days to Monday.
                    If dtPlano.Rows(0).Item("DiaSemana").ToString <> "" Then
                        'Verifica se enquadra na semana
                        Do While BDiaPrimeira.DayOfWeek <> CInt(dtPlano.Rows(0).Item("DiaSemana").ToString)
                            BDiaPrimeira = DateAdd(DateInterval.Day, 1, BDiaPrimeira)
                        Loop
                    ElseIf dtPlano.Rows(0).Item("DiasRes").ToString <> "" Then
                        ' Wrapping the list in commas makes "," & Day & "," match whole entries
                        ' only. With DiasRes "1,5,6", day 15 is not caught by "1" or "5", while
                        ' the 5th moves forward to the 7th.
                        Dim nDia = "," & dtPlano.Rows(0).Item("DiasRes").ToString & ","
                        Do While nDia.IndexOf("," & BDiaPrimeira.Day & ",") > -1
                            BDiaPrimeira = DateAdd(DateInterval.Day, 1, BDiaPrimeira)
                        Loop
                    End If
                    ' A non-zero FDS value makes FinalSemana adjust dates that fall on a weekend.
                    fdsNr = Val(dtPlano.Rows(0).Item("FDS").ToString)
                    If fdsNr Then
                        BDiaPrimeira = Parcela.FinalSemana(BDiaPrimeira, fdsNr)
                    End If
                    If Me.Controls("CalendarioNr").Text <> "" Then
                        Dim dF As New DataTable
                        ' Loads up to seven holidays on or after the candidate date from the
                        ' selected calendar. The loop then skips consecutive holiday dates one day
                        ' at a time.
                        Dim SlqFeriado = String.Format("Select Top 7 Dia from FeriadoItem Where CalendarioNr={0} And Dia>='{1:yyyyMMdd}' Order By Dia",
                                                CDec(Me.Controls("CalendarioNr").Text), BDiaPrimeira)
                        Using GetFeriados As New SqlClient.SqlDataAdapter(SlqFeriado, ETL.[Global].SQLConnect)
                            GetFeriados.Fill(dF)
                        End Using
                        dF.PrimaryKey = {dF.Columns("Dia")}
                        Dim FindIt As Boolean = False
                        Do While True
                            Dim lrow = dF.Rows.Find({BDiaPrimeira})
                            If IsNothing(lrow) Then
                                Exit Do
                            End If
                            BDiaPrimeira = DateAdd(DateInterval.Day, 1, BDiaPrimeira)
                            FindIt = True
                        Loop
                        ' Skipping a holiday can land on a weekend, so the weekend rule is applied
                        ' again, but only when a holiday was actually skipped.
                        If CBool(fdsNr) And FindIt Then
                            BDiaPrimeira = Parcela.FinalSemana(BDiaPrimeira, fdsNr)
                        End If
                    End If
                    Me.Controls("DTPrimeira").Text = BDiaPrimeira
                End If
            Catch ex As Exception
                Me.Controls("DTPrimeira").Text = ""
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Validates the due date being typed, using EditedFormattedValue so uncommitted input is seen.
    ''' It returns True for a row with no installment number, an unparseable date or a date before
    ''' Emissao. It returns False when either date cell is blank or the date is acceptable.
    ''' </summary>
    Private Function VDColVencimento() As Boolean
        Dim Y As Boolean
        Dim Fmt = "dd/MM/yyyy"
        Y = False
        With FGrade
            Select Case True
                Case (.CurrentRow.Cells("parcela").EditedFormattedValue.ToString = "")
                    Y = True
                Case (.CurrentRow.Cells("Emissao").EditedFormattedValue.ToString <> "" And
                  .CurrentRow.Cells("Vencimento").EditedFormattedValue.ToString <> "")
                    Dim sDate As String = AGE.Aplicacao.FormataDados(.CurrentRow.Cells("Vencimento").EditedFormattedValue.ToString, "dd/MM/yyyy", "date", 0)
                    If IsDate(sDate) Then
                        Y = CDate(.CurrentRow.Cells("Emissao").FormattedValue) > CDate(sDate)
                    Else
                        Y = True
                    End If
            End Select
        End With
        Return Y
    End Function
    ''' <summary>
    ''' Saves the form inside one transaction on the shared connection. The transaction commits only
    ''' when InsertForm reports success and rolls back otherwise. A failure while committing or
    ''' rolling back turns the result into a failure with a connection message. Any message is
    ''' shown, failures are logged, and success clears the screen for the next order.
    ''' </summary>
    Private Function UPDateForm() As Boolean
        Me.Cursor = Cursors.WaitCursor
        Dim OK As (Boolean, String) = (False, "")

        Call SetUSer()
        If VDDataEntry() Then
            Using geTrans As SqlClient.SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
                OK = InsertForm(geTrans)

                Try
                    If OK.Item1 Then
                        geTrans.Commit()
                    Else
                        geTrans.Rollback()
                    End If
                Catch ex As Exception
                    OK.Item1 = False
                    OK.Item2 = "Erro de Conexão Banco de Dados." & vbCr & ex.Message
                    geTrans.Dispose()
                End Try
            End Using

        End If
        Me.Cursor = Cursors.Default
        If OK.Item2 <> "" Then
            MessageBox.Show(OK.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        If Not OK.Item1 Then
            DGCodes.AGESaveLog(Me.Text & " - UPDateForm", OK.Item2, "")
        End If

        If OK.Item1 Then CancelInput()

        Return OK.Item1
    End Function
    Private Function InitInsert(Pars As List(Of SqlClient.SqlParameter), Optional Table As String = "Pagar") As String()
        Dim Strs As String = "Insert Into " & Table & "(Cancelado,Recorrente,TComissao,Ocorrencias,"
        Dim StrV As String = String.Format(") Values(0,0,0,{0},", dtPlano.Rows(0).Item("Ocorrencias"))

        Dim Ctrs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ".pg+", ".pg-", "u-")
        Call DBSQL.Funcs.CtrlsParameters(Ctrs, Pars, False)

        For Each Ctr As Control In Ctrs
            Strs &= OForm.XETag.AliasIns(Ctr) & ","
            StrV &= "@" & Ctr.Name & ","
        Next

        Dim Cols = OGrid.Funcs.SelectCols(FGrade, "insert", "pv.")
        For Each Col As DataGridViewColumn In Cols
            Dim alias_ = OGrid.XECol.AliasIns(FGrade.Columns(Col.Name))
            Pars.Add(New SqlClient.SqlParameter("@" & Col.Name, OGrid.XECol.CellValue(FGrade.Rows(0).Cells(Col.Name))))
            Strs &= alias_ & ","
            StrV &= "@" & Col.Name & ","
        Next
        Strs = Strs.TrimEnd(",")
        ' Trim only removes the trailing comma here, because the string starts with ")".
        StrV = StrV.Trim(",") & ")"
        Return {Strs, StrV}
    End Function
    ''' <summary>
    ''' Gets the next payable number, inserts the header unless the document already exists, then
    ''' inserts the titles and updates the purchase order. All of this uses the caller's
    ''' transaction. Success means the last statement affected at least one row.
    ''' </summary>
    Private Function InsertForm(Trans As SqlClient.SqlTransaction) As (Boolean, String)
        Dim OK As (Integer, String) = (0, "")
        Dim Pars = New List(Of SqlClient.SqlParameter)
        'Contador Lancamentos
        Dim qry As String = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"},
                                                              {0, 0, "Pagar", 1, 0},
                                                              Pars)
        Try
            Using SQLExec As New SqlClient.SqlCommand With {
                     .CommandText = qry, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                With SQLExec
                    .Parameters.AddRange(Pars.ToArray)
                    Call .ExecuteNonQuery()
                    ' The counter query returns the new number through the @Contador parameter,
                    ' which becomes PagarNr. An empty value stops the save before any insert.
                    Me.Controls("PagarNr").Text = .Parameters("@Contador").Value.ToString
                    If Me.Controls("PagarNr").Text = "" Then
                        OK.Item2 = "Falha ao gerar contador contas a pagar."
                    End If
                End With
            End Using
        Catch ex As Exception
            OK.Item2 = "Não foi possível Contar Compromisso de Pagamento." & vbCr & ex.Message
        End Try

        If OK.Item2 <> "" Then
            Return OK
        End If
        '------------------------------------------------------------Contas a Pagar
        Pars = New List(Of SqlClient.SqlParameter)

        Dim Tbl As String = "pagar"
        Dim usingN = InitInsert(Pars, "Pagar")
        Dim upSQL As String = "Declare @Pagar as Decimal;" & vbCr
        ' A document counts as a duplicate when a non-cancelled Pagar has the same type, number,
        ' supplier and PVendaNr, and its series matches after left-padding with zeros to five
        ' characters. This way "1" and "00001" are treated as equal.
        upSQL &= "Select @Pagar=PagarNr From Pagar Where cancelado=0 and ComprovanteTP=@ComprovanteTP And concat(Replicate('0',5 - len(ComprovanteSerie)),ComprovanteSerie)=concat(Replicate('0',5 - len(@ComprovanteSerie)),@ComprovanteSerie)
            And ComprovanteNr=@ComprovanteNr And ColaboradorNr=@ColaboradorNr And PVendaNr=@PVendaNr " & vbCr
        ' The batch returns @@ROWCOUNT after a real insert, or text such as "nº 123" for a
        ' duplicate. IsNumeric below tells the two cases apart.
        upSQL &= "if @Pagar Is null begin " & vbCr & usingN(0) & usingN(1) & vbCr
        upSQL &= "  Select @@ROWCOUNT as Pagar end " & vbCr
        upSQL &= " else Select Concat('nº ',@Pagar) Pagar "
        Try
            Using SQLExec As New SqlClient.SqlCommand With {
                     .CommandText = upSQL, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                With SQLExec
                    .Parameters.AddRange(Pars.ToArray)
                    DBSQL.Funcs.ClipDeclare(Pars)
                    Dim Ret = .ExecuteScalar
                    Select Case True
                        Case IsNumeric(Ret)
                            If CInt(Ret) > 0 Then
                                ' Titles are inserted only after the header row is confirmed, and
                                ' the order is updated only after every title succeeds.
                                OK = InsTitulos(Trans, "PGTitulos")
                                If OK.Item1 > 0 Then
                                    Dim pedido As New List(Of SqlClient.SqlParameter)
                                    Dim pedidoSQL As String = InsPedidoCompra(pedido)
                                    ' Reuses the same command and transaction for the order
                                    ' update, after clearing the header parameters.
                                    .CommandText = pedidoSQL
                                    .Parameters.Clear()
                                    Tbl = "pedidocompra"
                                    .Parameters.AddRange(pedido.ToArray)
                                    OK.Item1 = .ExecuteNonQuery()
                                    If OK.Item1 = 0 Then
                                        OK.Item2 = "Não foi possível atualizar Pedido de Compra."
                                    End If
                                    .Parameters.Clear()
                                    pedido.Clear()
                                End If
                            Else
                                OK.Item2 = "Não foi possível Inserir Pagar."
                                OK.Item1 = 0
                            End If
                        Case Else
                            OK.Item2 = "Documento já lançado - Contas a Pagar " & Ret.ToString
                            OK.Item1 = 0
                    End Select
                End With
            End Using
        Catch ex As Exception
            OK.Item1 = 0
            If Tbl = "pagar" Then
                OK.Item2 = "Não foi possível Inserir Pagar." & vbCr & ex.Message
            Else
                OK.Item2 = "Não foi possível Inserir Titulo." & vbCr & ex.Message
            End If
        End Try
        Return (OK.Item1 > 0, OK.Item2)
    End Function
    ''' <summary>
    ''' Inserts one title per dtPagar row. Shared header values come from text boxes selected with
    ''' ".tt-", and per-installment values come from ".tt+" grid columns. Values are read from the
    ''' grid rows starting at nRowItens, so edits made in the grid are what get saved. The first
    ''' insert that affects no rows stops the loop. With no installments the count stays 0 and the
    ''' save fails.
    ''' </summary>
    Private Function InsTitulos(Trans As SqlClient.SqlTransaction, Optional Table As String = "PGTitulos") As (Integer, String)
        Dim OK As (Integer, String) = (0, "")
        Dim Strs As String = "Insert Into " & Table & "("
        Dim StrV As String = ") Values("
        'Campos Cabecalho
        Dim ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "insert", False, ".tt-")

        Dim Pars As New List(Of SqlClient.SqlParameter)

        Call DBSQL.Funcs.CtrlsParameters(ctrls, Pars, False)

        For Each Ctrl As Control In ctrls
            Dim alias_ = OForm.XETag.AliasIns(Ctrl)
            Strs &= alias_ & ","
            StrV &= "@" & Ctrl.Name & ","
        Next

        'Campos Itens
        Dim Cols = OGrid.Funcs.SelectCols(CType(Me.Controls("dgDados"), DataGridView), "insert", ".tt+")
        For Each Col As DataGridViewColumn In Cols
            Dim alias_ = OGrid.XECol.AliasIns(Col)
            Strs &= alias_ & ","
            StrV &= "@" & Col.Name & ","
        Next
        Strs = Strs.Trim(",")
        StrV = StrV.Trim(",") & ")"

        Dim RowO As Integer = 1
        Dim RowN As Integer = nRowItens
        Try
            Using SQLExec As New SqlClient.SqlCommand With {
            .CommandText = Strs & StrV, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                With SQLExec
                    For Each row As DataRow In dtPagar.Rows
                        Dim rPars As New List(Of SqlClient.SqlParameter)
                        For Each Col As DataGridViewColumn In Cols
                            rPars.Add(New SqlClient.SqlParameter("@" & Col.Name, OGrid.XECol.DBCellValue(FGrade.Rows(RowN).Cells(Col.Name))))
                        Next
                        ' The header parameter objects are added again on every row. Clearing the
                        ' collection after each insert is what allows the same SqlParameter
                        ' instances to be attached again.
                        .Parameters.AddRange(Pars.Concat(rPars).ToArray())
                        OK.Item1 = .ExecuteNonQuery()
                        If OK.Item1 = 0 Then
                            If OK.Item2 = "" Then
                                OK.Item2 = "Não foi possível Inserir Título: " & FGrade.Rows(RowN).Cells("TituloNr").FormattedValue
                            End If
                            Exit For
                        End If
                        .Parameters.Clear()
                        rPars.Clear()
                        RowO += 1
                        RowN += 1
                    Next
                End With
            End Using
        Catch ex As Exception
            OK.Item1 = 0
            OK.Item2 = "Não foi possível Inserir TÍtulo: " & FGrade.Rows(RowN).Cells("TituloNr").FormattedValue & vbCr & ex.Message
        End Try
        Return OK
    End Function
    Private Function InsPedidoCompra(Pars As List(Of SqlClient.SqlParameter)) As String
        Dim Strs = "UPDate PedidoCompra Set ComprovanteStatus=@ComprovanteStatus,"
        Dim sWhere = " Where Serie=@Serie And PedidoNr=@PedidoNr"

        Dim Ctr0 = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "insert", False, ".pd-")
        Dim Ctr1 = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "insert", False, ".pd+", ".u+")
        Call DBSQL.Funcs.CtrlsParameters(Ctr0.Concat(Ctr1), Pars, False)
        Pars.Add(New SqlClient.SqlParameter("@ComprovanteStatus", AGENFe.Retorno.Faturado))

        For Each Ctr As Control In Ctr1
            Strs &= Ctr.Name & "=@" & Ctr.Name & ","
        Next

        Return Strs.TrimEnd(",") & sWhere
    End Function
    ''' <summary>
    ''' Loads the account-plan mask ("2002") and the cost-centre mask ("2000") and sizes the related
    ''' fields to match. Nivelx is the mask length minus its last segment and separator. For
    ''' example, "9.99.999" (length 8, last segment 3) gives 8-3-1 = 4, the length of "9.99". It
    ''' returns False when there is no connection or no masks are found.
    ''' </summary>
    Private Function SetComps() As Boolean
        'Estrutura Plano de contas
        Dim OK As Boolean = DBSQL.Funcs.CheckConnect()
        If OK Then
            Dim Template = New QSQL.Personal
            Dim NP = DBSQL.Funcs.NPersonal({"2002", "2000"})
            If Not NP Is Nothing Then
                EPC.FConta = NP("2002").ToString
                Dim nME = Split(EPC.FConta, ".", -1, CompareMethod.Text)
                OForm.XETag.SetAttribute(Me.Controls("Nivelx"), "defvalue", CStr(EPC.FConta.Length - nME(nME.Length - 1).Length - 1))
                OForm.XETag.SetAttribute(Me.Controls("TMConta"), "defvalue", CStr(EPC.FConta.Length))
                DirectCast(Me.Controls("CTTransacao"), TextBox).MaxLength = EPC.FConta.Length
                DirectCast(Me.Controls("CTJuroMulta"), TextBox).MaxLength = EPC.FConta.Length
                DirectCast(Me.Controls("CTDesconto"), TextBox).MaxLength = EPC.FConta.Length
                DirectCast(Me.Controls("CTTaxa"), TextBox).MaxLength = EPC.FConta.Length
                EPC.FCDC = NP("2000").ToString
                nME = Split(EPC.FCDC, ".", -1, CompareMethod.Text)
                DirectCast(Me.Controls("CDC"), TextBox).MaxLength = EPC.FCDC.Length
            Else
                OK = False
            End If
        End If
        Return OK
    End Function
    ''' <summary>
    ''' Fills Serie with the default purchase-order series, querying Contadores only when the Tag
    ''' has no cached defvalue. The current text is written back as the Tag's "tag" attribute, which
    ''' VDActiveControl uses to restore the field if validation fails. It returns False only when
    ''' the query throws.
    ''' </summary>
    Private Function PreSerie(sender As TextBox) As Boolean
        Dim OK As Boolean = True
        Dim xItem As XElement = XElement.Parse(Me.Controls("Serie").Tag)
        If xItem.@defvalue = "" Then
            Using qrySerie As New SqlClient.SqlCommand With {.CommandText = "Select Serie From Contadores Where PVendaNr=0 And Doc='PedidoCompra'", .Connection = ETL.[Global].SQLConnect}
                With qrySerie
                    Try
                        xItem.@defvalue = .ExecuteScalar
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, Me.Text & " - Série", MessageBoxButtons.OK, MessageBoxIcon.None)
                        Return (False)
                    End Try
                End With
            End Using
        End If
        Me.Controls("Serie").Text = IIf(Me.Controls("Serie").Text = "", xItem.@defvalue, Me.Controls("Serie").Text)
        xItem.SetAttributeValue("tag", Me.Controls("Serie").Text)
        Me.Controls("Serie").Tag = xItem.ToString
        Return OK
    End Function
    ''' <summary>
    ''' Resets the form to an empty entry state. Validation is detached from the focused text box
    ''' first, so moving focus to PedidoNr does not validate the field being left. It is reattached
    ''' at the end. After this, dtPedido has no rows until a new order is loaded.
    ''' </summary>
    Private Sub CancelInput()
        Dim activcTRL As Control = CheckExitForm()
        ResetGrid(ItensRows)
        Noticia.Clear()
        TTipForm.RemoveAll()
        OForm.ext.LoadMoment(Me, True)
        dtPedido.Rows.Clear()
        dtPagar.Rows.Clear()
        dtContas.Rows.Clear()
        dtPlano.Rows.Clear()
        Call PreSerie(Me.Controls("Serie"))
        With Me.Controls
            .Item("PedidoNr").Focus()
        End With
        If Not activcTRL Is Nothing Then
            RestoreTextValidating(DirectCast(activcTRL, TextBox))
        End If
    End Sub
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    ''' <summary>
    ''' Finds the first entry control (text box or label, as chosen by ControlsEntry) that still has
    ''' an error message. When asked, it shows the message under the control's caption and focuses
    ''' the control if it is a text box.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim X As Control = (From ctr In OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[")
                               Where Noticia.GetError(ctr) <> "").FirstOrDefault
        Dim ret As Boolean = Not IsNothing(X)
        If ret And showmsg Then
            MessageBox.Show(Noticia.GetError(X), OForm.XETag.Caption(X), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf (X) Is TextBox Then
                AGEControls.SetFocusFound(X)
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Reads the icon settings from the control's "error" attribute and appends ",3,2" as defaults.
    ''' With no attribute, ",3,2" becomes "3,2", giving MiddleRight alignment and 2 pixels of
    ''' padding. An attribute of "1,5" uses 1 and 5.
    ''' </summary>
    Private Sub ShowNoticia(sender As Object, msg As Object)
        Dim sErro As String = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim efp = sErro.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(efp(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(efp(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Sub ClearNoticia(sender As Control)
        Noticia.SetError(sender, "")
    End Sub
    ''' <summary>
    ''' Returns True for rows that are not editable installments: row 0 and rows with a blank or "0"
    ''' installment number.
    ''' </summary>
    Private Function ReleaseCells(dgr As DataGridViewRow) As Boolean
        If dgr.Index < nRowItens Then
            Return True
        ElseIf dgr.Cells("Parcela").FormattedValue = "" Then
            Return True
        ElseIf dgr.Cells("Parcela").FormattedValue = "0" Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Builds the columns from the "grfatcompras" layout and attaches the error and validation
    ''' handlers. It runs once at load; ResetGrid only replaces rows, so the handlers are never
    ''' added twice.
    ''' </summary>
    Private Sub InitGrade(nRows As Integer)
        With FGrade
            .EnterLeave = False
            OGrid.Funcs.XERowColumns(FGrade, "grfatcompras", 1, 0)
            .Rows.Add(nRows)
            .Rows(0).DividerHeight = 2
            .Columns("TituloNr").Frozen = True
            .Rows(0).Frozen = True
            .ClearSelection()
            AddHandler .DataError, AddressOf DG_DataError
            AddHandler .CellValidating, AddressOf OGrid.Funcs.CellValidating
        End With
    End Sub
    ''' <summary>
    ''' Applies compound interest to the amount left after the down payment. Example: document 1000,
    ''' entry 200, Juros 2, 3 occurrences gives 800 × 1.02³ = 848.97, so VLTaxa is 48.97 and
    ''' VLReceber is 1048.97. Without a plan row the exponent is 0 and no interest is added.
    ''' </summary>
    Private Sub CalcTaxaDoc()
        Dim Rows As Integer = 0
        Dim nacresc As Decimal = 0
        Dim documento As Decimal = 0
        Dim vlEntrada As Decimal = 0
        Dim vlAbater As Decimal = 0
        Dim taxa As Decimal = 0

        If dtPlano.Rows.Count > 0 Then Integer.TryParse(dtPlano.Rows(0)("Ocorrencias"), Rows)
        Double.TryParse(Me.Controls("Juros").Text.ToString, nacresc)
        Double.TryParse(Me.Controls("ComprovanteVl").Text.ToString, documento)
        Double.TryParse(Me.Controls("VLEntrada").Text.ToString, vlEntrada)
        vlAbater = Math.Round(documento - vlEntrada, 2)
        taxa = Decimal.Round(vlAbater * ((1 + (nacresc / 100)) ^ Rows), 2, MidpointRounding.AwayFromZero)

        Me.Controls("VLTaxa").Text = FormatNumber(taxa - vlAbater, curDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)
        Me.Controls("VLReceber").Text = FormatNumber(documento + (taxa - vlAbater), curDec.Total, TriState.UseDefault, TriState.False, TriState.UseDefault)
        Me.Controls("vlBase").Text = Me.Controls("VLReceber").Text

    End Sub
    ''' <summary>
    ''' Turns a comma-separated field list into SQL parameters. Names matching a control anywhere on
    ''' the form take the control's value. Remaining names take the value from the first given row
    ''' that has that column. Any names still left are sent as DBNull, so every placeholder has a
    ''' parameter.
    ''' </summary>
    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlClient.SqlParameter)
        Dim dCtrl = New List(Of Control)
        Dim aqry As String() = Qry.Split(",")
        For Each Campo In aqry
            Dim Ctr As Control = Me.Controls.Find(Campo, True).FirstOrDefault
            If Not IsNothing(Ctr) Then
                dCtrl.Add(Ctr)
                aqry = aqry.Where(Function(w) w IsNot Campo).ToArray
            End If
        Next
        Dim Pars = New List(Of SqlClient.SqlParameter)
        Call DBSQL.Funcs.CtrlsParameters(dCtrl, Pars, False)
        For Each row As DataRow In Rows
            For Each Campo In aqry
                If row.Table.Columns.Contains(Campo) Then
                    Pars.Add(New SqlClient.SqlParameter("@" & Campo, row(Campo)))
                    aqry = aqry.Where(Function(w) w IsNot Campo).ToArray
                End If

            Next
        Next
        For Each Campo In aqry
            Pars.Add(New SqlClient.SqlParameter("@" & Campo, DBNull.Value))
        Next

        Return Pars
    End Function
    ''' <summary>
    ''' Runs the query named in the sender's Tag element (eGet) and fills dt with the result.
    ''' Parameters come from dtPedido.Rows(0), so an order must already be loaded. An empty query
    ''' text leaves dt empty.
    ''' </summary>
    Private Sub GetTable(sender As Control, dt As DataTable, Optional eGet As String = "Get")
        dt.Rows.Clear()
        Dim iQry As XElement = XElement.Parse(sender.Tag).Element(eGet)
        Dim AQry = DBSQL.Funcs.GetQuery(Me.Name, iQry.Attribute("query").Value, iQry.Attribute("number").Value)
        If AQry(0) = "" Then Exit Sub
        Dim Pars = StringDataRowParameters(AQry(1), ({dtPedido.Rows(0)}).ToList)
        Using GetItens As New SqlClient.SqlDataAdapter(AQry(0), ETL.[Global].SQLConnect)
            GetItens.SelectCommand.Parameters.AddRange(Pars.ToArray)
            GetItens.Fill(dt)
        End Using
    End Sub
    ''' <summary>
    ''' The local dtContas hides the field of the same name. When the order has its own account
    ''' profile, all ".ct." fields are filled from it. Otherwise GetContasPadrao fills only the
    ''' interest, discount and fee groups from the default profile.
    ''' </summary>
    Private Sub GetPerfil()
        Dim dtContas As New DataTable
        GetTable(Me.Controls("cmdGerar"), dtContas, "GetContas")
        If dtContas.Rows.Count > 0 Then
            Dim CTRLP = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "relation", False, ".ct.")
            OForm.Funcs.DROfControls(CTRLP, dtContas.Rows(0))
            dtContas.Clear()
            dtContas.Dispose()
        Else
            Call GetContasPadrao()
        End If
    End Sub
    Private Sub GetContasPadrao()

        GetTable(Me.Controls("cmdGerar"), dtContas, "GetPadrao")

        If dtContas.Rows.Count > 0 Then
            Dim CTRLP = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "relation", False, ".ct.j.", ".ct.d.", ".ct.t.")
            OForm.Funcs.DROfControls(CTRLP, dtContas.Rows(0))
        End If

    End Sub
#End Region
#Region " EVENT USER "
    ''' <summary>
    ''' Runs after an order number is resolved. It requires a default bank and copies every column
    ''' that has a matching control onto the form. It keeps a writable copy of the row in dtPedido,
    ''' loads the plan, the accounts and the charges, and then locks the header from PVendaNr up to
    ''' the control named in the "disabled" attribute.
    ''' </summary>
    Private Function PosPedidoNr(sender As TextBox, dt As DataTable) As Boolean
        Noticia.SetError(sender, "")
        If dt.Rows(0).Item("BancoNr").ToString = "" Then
            ShowNoticia(sender, "Banco padrão não definido na Empresa.")
            Return False
        End If
        Dim Ctrls = (From Ctr As Control In Me.Controls.OfType(Of Control).ToList
                    Where dt.Columns.Contains(Ctr.Name)
                    Order By Ctr.TabIndex)

        OForm.Funcs.DROfControls(Ctrls, dt.Rows(0))
        dtPedido = New DataTable
        dtPedido = dt.Copy()
        dt.Dispose()
        ' The copied columns are made writable and nullable so that BoomParcelas can later
        ' overwrite them with form values, including blanks.
        For Each Col As DataColumn In dtPedido.Columns
            Col.AllowDBNull = True
            Col.ReadOnly = False
        Next

        Dim OK = OForm.Funcs.ReadTable(Me.Controls("Plano"))
        If Not OK Then ShowNoticia(Me.Controls("Plano"), "Plano de Pagamento não encontrado.") Else Noticia.SetError(Me.Controls("Plano"), "")
        ResetGrid(ItensRows)

        GetPerfil()

        CalcTaxaDoc()
        Me.Controls("Referencia").Text = "PC: " & Me.Controls("Serie").Text & " " & Me.Controls("PedidoNr").Text
        '-----------Perfil
        Dim tBegin = Me.Controls("PVendaNr").TabIndex
        Dim tEnd = Me.Controls(OForm.XETag.Attribute(sender, "disabled")).TabIndex
        For Each Ctl In (From Ctr As Control In Me.Controls.OfType(Of Control).ToList Where Ctr.TabIndex >= tBegin And Ctr.TabIndex <= tEnd)
            Ctl.Enabled = False
        Next
        Me.Controls("Projeto").Enabled = True
        TTipForm.SetToolTip(Me.Controls("Projeto"), dtPedido.Rows(0).Item("DSProjeto").ToString)
        TTipForm.SetToolTip(Me.Controls("CDC"), dtPedido.Rows(0).Item("DSCDC").ToString)
        ' The control collection's string key is case-insensitive, so "cmdgerar" finds cmdGerar.
        Me.Controls("cmdgerar").Visible = True
        Me.Controls("cmdgerar").Enabled = True
        Me.Controls("NovoPlano").Visible = False
        FGrade.Enabled = True
        Return True
    End Function
    Private Sub ClearRelation(sender As TextBox)
        Dim cItem As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim CTRL = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control), "relation", False, cItem.Attribute("relation").Value)
        OForm.Controls.ClearControls(CTRL)
    End Sub
    ''' <summary>
    ''' Restores DTPrimeira to the order's stored original first date, or blanks it when there is
    ''' none.
    ''' </summary>
    Private Function ClearPlano(sender As TextBox) As Boolean
        ClearRelation(sender)
        If dtPedido.Rows.Count > 0 Then
            If IsDBNull(dtPedido.Rows(0).Item("ODTPrimeira")) Then
                Me.Controls("DTPrimeira").Text = ""
            Else
                Me.Controls("DTPrimeira").Text = dtPedido.Rows(0).Item("ODTPrimeira")
            End If
        End If
        Return True
    End Function
    Private Function ClearPedido(sender As TextBox) As Boolean
        Call CancelInput()
        Return True
    End Function
    ''' <summary>
    ''' The chosen browse row is read from the grid's bound DataRowView to get the cost-centre
    ''' number and description.
    ''' </summary>
    Private Function EscCDC(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        Dim p As DataRow = DirectCast(dgr.DataBoundItem, DataRowView).Row
        Me.Controls("CDCNr").Text = p.Item("CDCNr")
        TTipForm.SetToolTip(sender, p.Item("DSCDC").ToString)
        Return True
    End Function
    Private Function PosCDC(sender As TextBox, dt As DataTable) As Boolean
        Me.Controls("CDC").Text = dt.Rows(0).Item("CDC")
        Me.Controls("CDCNr").Text = dt.Rows(0).Item("CDCNr")
        TTipForm.SetToolTip(sender, dt.Rows(0).Item("DSCDC").ToString)
        Return True
    End Function
    Private Function ClearCDC(sender As TextBox) As Boolean
        Call ClearRelation(sender)
        TTipForm.SetToolTip(sender, "")
        Return True
    End Function
    ''' <summary>
    ''' The plan copy must be stored before SETPrimeira and CalcTaxaDoc, because both read
    ''' dtPlano.Rows(0).
    ''' </summary>
    Private Function PosPlano(sender As TextBox, dt As DataTable) As Boolean
        dtPlano = dt.Copy

        Call SETPrimeira()
        Call CalcTaxaDoc()
        Return True
    End Function
    ''' <summary>
    ''' Rejects a first due date earlier than the document date. A blank document date skips the
    ''' check.
    ''' </summary>
    Private Function PosDTEntrada(sender As TextBox) As Boolean
        Dim ok As Boolean = True
        If Me.Controls("ComprovanteDT").Text <> "" Then
            If CDate(Me.Controls("ComprovanteDT").Text) > CDate(sender.Text) Then
                ShowNoticia(sender, "Data da primeira parcela deve ser maior ou igual a data de emissão do documento.")
                ok = False
            Else
                Noticia.SetError(sender, "")
            End If
        End If
        Return ok
    End Function
    ''' <summary>
    ''' The down payment must be strictly less than the document value. For example, 1000 against
    ''' 1000 is rejected, and a blank entry counts as 0. On success the charges are recalculated.
    ''' </summary>
    Private Function PosVLEntrada(sender As TextBox) As Boolean
        Dim vlEntrada As Decimal = 0
        Dim vlAntesEntrada As Decimal = 0
        Dim Ok As Boolean = True
        Double.TryParse(Me.Controls("ComprovanteVl").Text, vlAntesEntrada)
        Double.TryParse(sender.Text, vlEntrada)
        If vlEntrada >= vlAntesEntrada Then
            ShowNoticia(sender, "Valor de Entrada deve ser menor que Valor Financeiro")
            Ok = False
        Else
            CalcTaxaDoc()
            Noticia.SetError(sender, "")
        End If
        Return Ok
    End Function
#End Region
#Region "Method Valida"

    ''' <summary>
    ''' Finds the first required text box, as chosen by ControlsEntry, that is still empty, reports
    ''' it and moves focus there.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim OK As Boolean = False
        Dim Ctr As TextBox =
            (From X In OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
            Where X.Text = "").FirstOrDefault
        OK = (Not IsNothing(Ctr))
        If OK Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(Ctr), MessageBoxButtons.OK, MessageBoxIcon.None)
            AGEControls.SetFocusFound(Ctr)
        End If
        Return OK
    End Function
    ''' <summary>
    ''' Validates only a focused TextBox. On failure its text is reverted to the last accepted value
    ''' kept in its "tag" attribute. Having no focused control or another control type counts as
    ''' valid.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ok As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType = GetType(TextBox)
                ok = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                If ok Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else
                'Nada a fazer

        End Select
        Return ok
    End Function
    ''' <summary>
    ''' Runs the pre-save checks in order and stops at the first one that fails. Because Select Case
    ''' True evaluates cases one by one, the later checks (and their messages) run only when the
    ''' earlier ones pass. The checks are write permission, the focused field, errors on PedidoNr,
    ''' empty required fields and any remaining field error.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim OK As Boolean = DBSQL.Funcs.CheckConnect()
        If Not OK Then Return OK
        OK = False
        Dim strNoticia As String
        Me.Cursor = Cursors.WaitCursor
        SetUSer()
        Call PreSerie(Me.Controls("Serie"))
        Me.Controls("PedidoSerie").Text = Me.Controls("Serie").Text
        strNoticia = Noticia.GetError(Me.Controls("PedidoNr"))
        Dim PedidoNoticia As Boolean = strNoticia <> ""
        Select Case True
            Case Not Me.clsAcesso.Gravar = 1
                MessageBox.Show("Usuário sem permissão de gravação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Case Not VDActiveControl()
                Exit Select
            Case PedidoNoticia
                MessageBox.Show(strNoticia, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                ShowNoticia(Me.Controls("PedidoNr"), strNoticia)
                Me.Controls("PedidoNr").Focus()
            Case ExistNullValue()
                Exit Select
            Case ExistNoticia(True)
                Exit Select
            Case Else
                Me.Controls("lbCaption").Focus()
                OK = True
        End Select
        Me.Cursor = Cursors.Default
        Return OK
    End Function
#End Region
#Region " Methods Common "
    ''' <summary>
    ''' Detaches the validation handlers from a focused text box and returns it so
    ''' RestoreTextValidating can reattach them later. It returns Nothing when no text box has
    ''' focus.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Loads the user's permissions for this form into clsAcesso, which is assigned nowhere else in
    ''' the class. Opening is allowed only when an access row exists and Ler is positive.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim Acessos As New QSQL.UserApl
        drAcesso = Acessos.GetAcesso(AGEClass.APLcls.APLNr,
            Me.Name, EPC.UserNr, clsAcesso)
        Return ((Not drAcesso Is Nothing) And clsAcesso.Ler > 0)
    End Function
#End Region
End Class
