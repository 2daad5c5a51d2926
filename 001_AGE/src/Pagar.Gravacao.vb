Imports AGE.LandeDor
Imports System.Reflection
Imports System.Data.SqlClient
Imports ETL.Global

Partial Public Class Pagar
    Inherits System.Windows.Forms.Form

#Region "UPDate"
    ''' <summary>
    ''' Gate run before a save. It returns False and moves focus when the grid has an uncommitted
    ''' cell edit, or when clsCtrls.TextNullValue returns a control from those tagged nullvalue "0".
    ''' It returns True only when both checks pass, and cmdBaixarS_Click and cmdGerar_Click stop on
    ''' False.
    ''' </summary>
    Private Function VDUPDate() As Boolean

        VDUPDate = False

        ' A dirty cell has not been committed to its row yet, so a save now could miss the typed
        ' value. Focus goes back to the cell editor instead.
        If FGrade.IsCurrentCellDirty = True Then
            MessageBox.Show("Termine a edição da célula atual e solicite gravação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)

            FGrade.EditingControl.Focus()

            Exit Function

        End If

        Dim vCtrls = clsForm.SelectTexts(Me.Controls, "nullvalue", {"0"})
        Dim vControl As Control

        vControl = clsCtrls.TextNullValue(vCtrls)
        If vControl IsNot Nothing Then
            If vControl.Visible = False Or vControl.Enabled = False Then
                Dim elem As XElement = XElement.Parse(vControl.Tag)

                elem.@focusfound = vControl.Name

                Me.Controls.Item(elem.@focusfound).Focus()
            Else
                vControl.Focus()
            End If
            Exit Function
        End If


        VDUPDate = True

    End Function

    ''' <summary>
    ''' Saves a new payable in one transaction. It draws the next number from Contadores and inserts
    ''' the Pagar header from controls tagged insert "P." or "PK". It then inserts one PGTitulos row
    ''' per grid row from nRowItens up to the first blank Parcela. It returns the last moInsertSql
    ''' result; on failure it rolls back, blanks PagarNr and returns 0.
    ''' </summary>
    Private Function InserirForm() As Integer

        InserirForm = 0

        ' vEMsg is shown to the user and vLogMsg is written to the log. vLogMsg is filled only in
        ' the exception branch, so only exceptions are logged.
        Dim vError As (vRows As Integer, vEMsg As String, vLogMsg As String) = (0, "", "")

        Dim vSels As String() = {"", ""}
        Dim vCtrls = clsForm.SelectCtrls(Me.Controls, "insert", {"P.", "PK"})

        ' Mula.var carries the failure message. Each step sets it only while it is still empty, so
        ' the earliest message is the one shown.
        Mula.var = ""
        Using SQLTran As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            ' A non-numeric result is treated as error text and shown with the message. The GoTo
            ' leaves the Using block, which disposes the transaction.
            Dim LcPagarNr As String = Contadores(0, "Pagar", 0, 1, SQLTran)
            If Not IsNumeric(LcPagarNr) Then
                SQLTran.Rollback()

                vError.vEMsg = String.Format("Contadores{0}{1}", vbCr, LcPagarNr)
                GoTo FinalizaView
            End If


            '@001 ins Controles
            Me.Controls.Item("PagarNr").Text = LcPagarNr
            '@001 fim
            vSels = clsForm.ControlsInsert(vCtrls, 2)
            ' ControlsInsert returns the column list in vSels(0) and the matching values in
            ' vSels(1).
            Dim vSql As String = "Insert Into Pagar(" & vSels(0) & ") Values(" & vSels(1) & ")"
            InserirForm = DGCodes.moInsertSql(vSql, SQLTran, Nothing)
            If InserirForm > 0 Then
                ' Title columns are the grid columns tagged insert "PT." or "PTK". The new PagarNr
                ' is written into each row first so the insert carries the header key.
                Dim vColumns As IEnumerable(Of DataGridViewColumn) = clsDGV.SelectCols(FGrade, "insert", {"PT.", "PTK"})

                With FGrade
                    Dim slin As Integer = nRowItens
                    ' Rows above nRowItens are not title rows. The walk stops at the first row
                    ' whose Parcela shows empty text, so rows after a blank one are not saved.
                    Do While Not .Rows(slin).Cells("Parcela").FormattedValue = ""
                        .Rows(slin).Cells("PagarNr").Value = LcPagarNr

                        vSql = "Insert Into PGTitulos " & clsDGV.CellSqlIns(.Rows(slin), vColumns, 1)

                        InserirForm = DGCodes.moInsertSql(vSql, SQLTran, Nothing)
                        If InserirForm = 0 Then
                            If Mula.var = "" Then Mula.var = "Não foi possível gravar Título(s)."
                            Exit Do
                        End If
                        slin = slin + 1
                    Loop
                End With
            Else
                If Mula.var = "" Then Mula.var = "Não foi possível gravar Comprovante."
            End If

            ' Zero means the header or a title insert failed, so everything in the transaction is
            ' undone together.
            If InserirForm = 0 Then
                SQLTran.Rollback()

                vError.vEMsg = Mula.var

                Me.Controls.Item("PagarNr").Text = ""

                Mula.var = ""
            Else
                ' A non-modal form commits here. A modal form instead looks up, by reflection on
                ' the owner (non-public instance, case-insensitive), the method named by
                ' xeCaller's afterupdate attribute. That method receives this form's handle and
                ' the open transaction, and its Boolean becomes 1 or 0. If it does not commit,
                ' disposing the transaction at the end of the Using rolls it back.
                If Me.Modal = False Then
                    SQLTran.Commit()
                    vError.vEMsg = String.Format("Conta a Pagar Nº.: {0}", Me.Controls.Item("PagarNr").Text)
                Else
                    Try
                        Dim HandleInsert As MethodInfo = Me.Owner.GetType.GetMethod(xeCaller.@afterupdate, BindingFlags.IgnoreCase + BindingFlags.Instance + BindingFlags.NonPublic + BindingFlags.InvokeMethod)
                        If Not HandleInsert Is Nothing Then
                            Dim BoAfterInsert As Boolean = HandleInsert.Invoke(Me.Owner, {Me.Handle, SQLTran})
                            InserirForm = IIf(BoAfterInsert = True, 1, 0)
                        Else
                            ' Without a handler on the owner nothing is committed and the drawn
                            ' number is discarded.
                            SQLTran.Rollback()
                            MessageBox.Show(String.Format("Método {0}, não encontrado", xeCaller.@afterupdate), Me.Text, MessageBoxButtons.OK)
                            Me.Controls.Item("PagarNr").Text = ""
                            Mula.var = ""
                            InserirForm = 0
                        End If
                    Catch ex As Exception
                        ' The transaction is left uncommitted, so disposal rolls it back. The full
                        ' exception text is kept for the log.
                        InserirForm = 0
                        vError.vEMsg = ex.Message
                        vError.vLogMsg = ex.ToString
                        Me.Controls.Item("PagarNr").Text = ""
                        Mula.var = ""
                    End Try
                End If
            End If
        End Using

FinalizaView:

        ' Reached both at the end of the Using block and from the Contadores GoTo. After a
        ' non-modal commit, vEMsg holds the new payable number, so the user sees it.
        If vError.vEMsg <> "" Then MessageBox.Show(vError.vEMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        If vError.vLogMsg <> "" Then DGCodes.AGESaveLog(String.Format("{0}-InserirForm", Me.Name), vError.vEMsg, vError.vLogMsg)


    End Function

    ''' <summary>
    ''' Updates a saved payable in one transaction. The Pagar header takes its SET list from
    ''' controls tagged "P." and its WHERE clause from those tagged "PK". Each title row is then
    ''' updated by its "PTK" key columns. It returns the last row count; 0 rolls back and shows the
    ''' Mula.var message.
    ''' </summary>
    Private Function EditarForm() As Integer

        EditarForm = 0

        Dim vCtrls = clsForm.SelectCtrls(Me.Controls, "insert", {"P."})
        Dim vCtrlsWhere = clsForm.SelectCtrls(Me.Controls, "insert", {"PK"})


        Dim vWheres As String
        Dim vSels As String() = {"", ""}
        vSels(0) = clsForm.ControlsUpdate(vCtrls, 2)
        vSels(1) = clsForm.ControlsWhere(vCtrlsWhere, 0)

        Mula.var = ""

        Using SQLTran As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            Dim vSql As String = "UPDate Pagar Set " & vSels(0) & " where " & vSels(1)
            EditarForm = DGCodes.moInsertSql(vSql, SQLTran, Nothing)
            If EditarForm > 0 Then
                Dim columns As IEnumerable(Of DataGridViewColumn) = clsDGV.SelectCols(FGrade, "insert", {"PT."})
                Dim Keys As IEnumerable(Of DataGridViewColumn) = clsDGV.SelectCols(FGrade, "insert", {"PTK"})

                With FGrade
                    ' Same row walk as InserirForm. Any row whose update returns 0 aborts and
                    ' rolls back the whole edit, header included.
                    Dim slin As Integer = nRowItens
                    Do While Not .Rows(slin).Cells("Parcela").FormattedValue = ""
                        vSql = "UPDate PGTitulos Set " & clsDGV.CellsSqlUpd(.Rows(slin), columns, 1)
                        vWheres = " Where " & clsDGV.CellsSqlWhere(.Rows(slin), Keys)

                        EditarForm = DGCodes.moInsertSql(vSql & vWheres, SQLTran, Nothing)
                        If EditarForm = 0 Then
                            If Mula.var = "" Then Mula.var = "Não foi possível editar Título(s)."

                            Exit Do
                        End If
                        slin = slin + 1
                    Loop
                End With
            Else
                If Mula.var = "" Then Mula.var = "Não foi possível editar Comprovante."
            End If

            If EditarForm = 0 Then
                SQLTran.Rollback()
                MessageBox.Show(Mula.var, Me.Text, MessageBoxButtons.OK)
                Mula.var = ""
            Else
                SQLTran.Commit()

            End If
        End Using

    End Function

    ''' <summary>
    ''' Saves after a plan change, when the number of titles may differ. It updates the header,
    ''' deletes every PGTitulos row for this PagarNr, then inserts the grid rows again. All of this
    ''' runs in one transaction, so the old titles return if any insert fails.
    ''' </summary>
    Private Function EditarTrocaPlano() As Integer
        EditarTrocaPlano = 0

        Dim vCtrls = clsForm.SelectCtrls(Me.Controls, "insert", {"P."})
        Dim vCtrlsWhere = clsForm.SelectCtrls(Me.Controls, "insert", {"PK"})


        Dim vSels As String() = {"", ""}
        vSels(0) = clsForm.ControlsUpdate(vCtrls, 1)
        vSels(1) = clsForm.ControlsWhere(vCtrlsWhere, 0)

        Mula.var = ""

        Using SQLTran As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            Dim vSql As String = "UPDate Pagar Set " & vSels(0) & " where " & vSels(1)
            EditarTrocaPlano = DGCodes.moInsertSql(vSql, SQLTran, Nothing)
            If EditarTrocaPlano > 0 Then
                'Deletar Titulo
                vSql = "Delete From PGTitulos Where PagarNr=" & Aplicacao.DBNumber(Me.Controls.Item("PagarNr").Text)
                ' The delete's row count is not used, so a payable with no stored titles still
                ' proceeds. Only a non-empty Mula.var after the call stops the reinsert.
                DGCodes.moInsertSql(vSql, SQLTran, Nothing)
                If Mula.var = "" Then
                    Dim columns As IEnumerable(Of DataGridViewColumn) = clsDGV.SelectCols(FGrade, "insert", {"PT.", "PTK"})

                    With FGrade
                        Dim slin As Integer = nRowItens
                        Do While Not .Rows(slin).Cells("Parcela").FormattedValue = ""
                            ' The form's PagarNr is copied into each row so the reinserted titles
                            ' stay tied to the updated header.
                            .Rows(slin).Cells("PagarNr").Value = Me.Controls.Item("PagarNr").Text
                            vSql = "Insert Into PGTitulos " & clsDGV.CellSqlIns(.Rows(slin), columns, 1)

                            EditarTrocaPlano = DGCodes.moInsertSql(vSql, SQLTran, Nothing)
                            If EditarTrocaPlano = 0 Then
                                If Mula.var = "" Then Mula.var = "Não foi possível gravar Título(s)."
                                Exit Do
                            End If
                            slin = slin + 1
                        Loop
                    End With
                Else
                    EditarTrocaPlano = 0
                End If
            Else
                If Mula.var = "" Then Mula.var = "Não foi possível editar Comprovante."
            End If

            If EditarTrocaPlano = 0 Then
                SQLTran.Rollback()
                MessageBox.Show(Mula.var, Me.Text, MessageBoxButtons.OK)
                Mula.var = ""
            Else
                SQLTran.Commit()

            End If
        End Using
    End Function

    ''' <summary>
    ''' Switches the grid between column views using the button's Tag XML. For relation "r", the
    ''' related columns take the width in their header tag's notifybw attribute. For "a" and "m"
    ''' they take the width attribute, and other relations keep their widths. Controls whose notify
    ''' tag matches one of the button's comma-separated notifybw values are then hidden.
    ''' </summary>
    Private Sub ButtonGrade(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim MyCell As Control = sender
        Dim xeButton As XElement = XElement.Parse(MyCell.Tag)
        Dim vColumns As IEnumerable(Of DataGridViewColumn)
        Select Case xeButton.@relation
            Case "r"
                vColumns = clsDGV.SelectCols(FGrade, "notifybw", {xeButton.@relation})
                For Each Col As DataGridViewColumn In vColumns
                    Dim elem As XElement = XElement.Parse(Col.HeaderCell.Tag)
                    Col.Width = Val(elem.@notifybw)
                Next

            Case "a", "m"
                vColumns = clsDGV.SelectCols(FGrade, "notifybw", {xeButton.@relation})
                For Each Col As DataGridViewColumn In vColumns
                    Dim elem As XElement = XElement.Parse(Col.HeaderCell.Tag)
                    Col.Width = Val(elem.@width)
                Next

            Case Else

        End Select

        clsCtrls.VisibleControls(clsForm.SelectCtrls(Me.Controls, "notify", xeButton.@notifybw.Split(",")), False)


        DGVVFCols(xeButton)
        ' nRowChange picks the row and the button's focusfound attribute picks the column that
        ' becomes current. brVisoes then moves beside the pressed button.
        clsCtrls.DGVActiveCell(FGrade, nRowChange, xeButton.@focusfound)
        SetbrVisoes(MyCell)
    End Sub

    Private Sub cmdComercial_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdComercial.Click
        ButtonGrade(cmdComercial, e)
    End Sub

    Private Sub cmdPagadoria_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPagadoria.Click
        ButtonGrade(cmdPagadoria, e)
    End Sub

    Private Sub cmdPago_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPago.Click
        ButtonGrade(cmdPago, e)
    End Sub

#End Region
#Region "Ações"
    ''' <summary>
    ''' Copies the current grid row into the given form. Each column whose notify tag matches
    ''' cmdBaixarS's relation fills the same-named control: as text for text boxes and labels, and
    ''' as Checked for Galdenix.Check. Other control types are skipped. It always returns True.
    ''' </summary>
    Private Function PopulateBaixa(ByVal F As Form) As Boolean
        Dim elem As XElement = XElement.Parse(Me.cmdBaixarS.Tag)
        Dim vbusca As String = elem.@relation
        Dim columns As IEnumerable(Of DataGridViewColumn) = clsDGV.SelectCols(FGrade, "notify", {vbusca})
        Dim vBool As Boolean
        For Each Col As DataGridViewColumn In columns
            vBool = True
            Select Case True
                Case TypeOf (F.Controls.Item(Col.Name)) Is TextBox
                    F.Controls.Item(Col.Name).Text = FGrade.CurrentRow.Cells(Col.Name).FormattedValue
                Case TypeOf (F.Controls.Item(Col.Name)) Is Label
                    F.Controls.Item(Col.Name).Text = FGrade.CurrentRow.Cells(Col.Name).FormattedValue
                Case TypeOf (F.Controls.Item(Col.Name)) Is Galdenix.Check
                    DirectCast(F.Controls.Item(Col.Name), Galdenix.Check).Checked = FGrade.CurrentRow().Cells(Col.Name).Value
            End Select
        Next

        F.Controls.Item("vTaxa").Text = "0,00"

        F.Controls.Item("Favorecido").Text = Me.Controls.Item("NomeCurto").Text
        With FGrade.CurrentRow
            ' Type, number, reference and complement are joined with " - ". With "NF", "12" and an
            ' empty reference and complement, this yields "NF 12 -  - ", and the TrimEnd below
            ' reduces it to "NF 12".
            F.Controls.Item("Historico").Text = .Cells("TituloAP").FormattedValue & " " & .Cells("TituloNr").FormattedValue & " - " & Me.Controls.Item("Referencia").Text & " - " & .Cells("Complemento").FormattedValue

            ' The instalment's due date is offered as the payment date.
            F.Controls.Item("RecebidoEm").Text = .Cells("Vencimento").FormattedValue
        End With


        F.Controls.Item("Historico").Text = F.Controls.Item("Historico").Text.TrimEnd({" "c, "-"c})

        ' CDec needs numeric text in PVendaNr; an empty value raises an exception.
        F.Controls.Item("PVendaNr").Text = CDec(Me.Controls.Item("PVendaNr").Text)
        F.Controls.Item("UsuarioNr").Text = Me.Controls.Item("UsuarioNr").Text
        F.Controls.Item("Emissao").Text = Me.Controls.Item("ComprovanteDT").Text
        F.Controls.Item("Titulos").Text = 1

        Return True
    End Function

    ''' <summary>
    ''' Settles the current instalment. It validates first and saves the payable when it has no
    ''' number yet. It then opens AGE.CPBaixa modally with this form as owner. The dialog asks for a
    ''' refresh by leaving "True" as its Text, and the payable is then reloaded.
    ''' </summary>
    Private Sub cmdBaixarS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdBaixarS.Click
        ' The row index is captured before the save and reload so the same position can be made
        ' current again afterwards.
        Dim vRow As Integer = FGrade.CurrentRow.Index
        Select Case True
            Case VDUPDate() = False
                Exit Sub

            Case Me.Controls.Item("PagarNr").Text = ""
                Dim vRes As Integer = 0
                ' A failed insert returns 0 and stops here. On success PagarNr holds the new
                ' number that the reload uses.
                vRes = InserirForm()
                If vRes = 0 Then Exit Sub
            Case Else
        End Select
        Dim F As New AGE.CPBaixa
        F.ShowInTaskbar = False
        F.ShowDialog(Me)
        Dim bReFresh As Boolean = F.Text = True.ToString
        F.Dispose()
        If bReFresh = True Then
            GetPagar(Me.Controls.Item("PagarNr").Text, FGrade.CurrentRow.Cells("Parcela").Value)
            FGrade.CurrentCell = FGrade(MeGrid.Grid.FirstDisplayedCellOf(FGrade).ColumnIndex, vRow)
            FGrade.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Swaps dkAbater's image. On success it runs EAbatimento once and rewrites the sender's Tag so
    ''' its callfunction attribute names EAbatimento. It returns False only when the image cannot be
    ''' set.
    ''' </summary>
    Private Function IAbatimento(ByVal sender As Object, ByVal elem As XElement) As Boolean
        IAbatimento = True
        Dim VFIO = New AGEFileIO.ControlFile
        If VFIO.LabelImage(Me.Controls.Item("dkAbater"), "RCAbatimento.png") Then
            EAbatimento(sender, elem)
            elem.@callfunction = "EAbatimento"
            sender.Tag = elem.ToString
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Clears and shows the controls tagged with the element's relation, then focuses focusfound
    ''' when that attribute is given. Plan change stays disabled while an abatement is entered. It
    ''' always returns True.
    ''' </summary>
    Private Function EAbatimento(ByVal sender As Object, ByVal elem As XElement) As Boolean
        EAbatimento = True

        'Titulo
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", {elem.@relation}))

        clsCtrls.VisibleControls(clsForm.SelectCtrls(Me.Controls, "notify", {elem.@relation}), True)

        If elem.@focusfound <> "" Then
            Me.Controls.Item(elem.@focusfound).Focus()
        End If

        cmdTrocaPlano.Enabled = False
    End Function

#End Region

#Region "Troca de Plano"
    ''' <summary>
    ''' Starts a plan change. The pending cell edit is discarded, the relation's controls are
    ''' enabled and cleared, and the grid is reset. Of the four command buttons only cmdGerar is
    ''' left enabled.
    ''' </summary>
    Private Sub cmdTrocaPlano_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTrocaPlano.Click
        If FGrade.IsCurrentCellDirty = True Then
            FGrade.CancelEdit()
        End If
        Dim elem As XElement = XElement.Parse(sender.Tag)
        'Titulo
        clsCtrls.EnabledControls(clsForm.SelectCtrls(Me.Controls, "notify", {elem.@relation}), True)

        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "notify", {elem.@relation}))

        ' The same 302 rows InitDefault builds, with row 0 as the frozen totals row.
        InitGradeRows(302)

        Me.Controls.Item(elem.@focusfound).Focus()

        cmdBaixarS.Enabled = False
        cmdabatimento.Enabled = False
        cmdTrocaPlano.Enabled = False
        cmdGerar.Enabled = True

        ModoInsert = 1

    End Sub

    ''' <summary>
    ''' Generates the instalments once VDUPDate passes. Header controls from PVendaNr to cmdGerar
    ''' are locked and the commercial view is shown. The plan and payable controls are copied into
    ''' new DataRows, and Financeira.Parcelas.BoomParcelas fills dtTitulos from them. Each generated
    ''' row is then written into the grid from nRowItens on.
    ''' </summary>
    Private Sub cmdGerar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdGerar.Click
        Select Case True
            Case VDUPDate() = False
                Exit Sub
        End Select

        clsCtrls.EnabledControls(clsForm.SelectControls(Me.Controls, "PVendaNr", "cmdGerar", "notify", "9"), False)
        ' nRowChange makes ButtonGrade activate the first title row.
        nRowChange = nRowItens
        ButtonGrade(cmdComercial, New System.EventArgs)


        Dim tables As New AGETables.InitTables

        Dim elem As XElement = XElement.Parse(Me.Controls.Item("Plano").Tag)
        Dim controls = clsForm.SelectCtrls(Me.Controls, "relation", {elem.@relation})
        ' The tables are built once from the selected controls and reused on later clicks.
        ' dtTitulos is emptied first so instalments from an earlier generation are not copied
        ' again.
        If dtPlano Is Nothing Then dtPlano = tables.DTInit(controls)
        Dim NewRow = dtPlano.NewRow
        clsForm.OfCtrlsDR(controls, NewRow)

        Dim ctrls = clsForm.SelectCtrls(Me.Controls, "insert", {"P"})
        If dtPagar Is Nothing Then dtPagar = tables.DTInit(ctrls)
        Dim pPagar = dtPagar.NewRow
        clsForm.OfCtrlsDR(ctrls, pPagar)

        Dim cols = clsDGV.SelectCols(FGrade, "insert", {"PT"})

        If dtTitulos Is Nothing Then dtTitulos = tables.DTColsInit(cols, "")
        dtTitulos.Rows.Clear()

        Dim parceladas As New Financeira.Parcelas

        parceladas.BoomParcelas(dtTitulos, pPagar, NewRow)

        Dim slin As Integer = nRowItens
        For Each vRow As Data.DataRow In dtTitulos.Rows
            ' Payable values are copied into each grid row before that instalment's own values.
            Aplicacao.dtrowTodgrow(pPagar, FGrade.Rows(slin))
            Aplicacao.dtrowTodgrow(vRow, FGrade.Rows(slin))
            slin = slin + 1
        Next

        dtTitulos.Rows.Clear()

        SumRowsCols()
        ' RowEnter is called directly for the first title row so the settle and abatement buttons
        ' reflect it.
        FGrade_RowEnter(FGrade, New DataGridViewCellEventArgs(FGrade.Columns("Parcela").Index, nRowItens))
        cmdTrocaPlano.Enabled = True
        ' The recurrence date column is shown only when Recorrente is checked.
        FGrade.Columns("DTRecorrencia").Visible = IIf(CType(Me.Controls.Item("Recorrente"), CheckBox).Checked = True, True, False)

    End Sub


#End Region


End Class
