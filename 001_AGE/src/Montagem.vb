' Runs a stock assembly screen. The user enters a product, a quantity and an optional lot, and the
' product's structure is loaded into a grid of components. Each component row gets its
' consumption, cost, gross weight, balance and alerts from CalcLinha and VDCurrentRow. Saving goes
' through UPDateForm's checks, then PopdtItens, which puts the assembled product first with a
' positive quantity and each component after it with a negated quantity. InsertForm then writes
' the counter, the movement header, the items and the per-item stock updates in one SQL
' transaction. SetComps must succeed at load, since it binds FGrade, creates dtItens and fills the
' series and operation fields the save depends on.
Imports System.Data.SqlClient
Imports System.Text

Imports ETL
Imports AGEClass
Imports OForm

Public Class Montagem
    ''' <summary>
    ''' Produto column width captured right after InitGrade builds the grid; ResetLastCol adds the
    ''' scrollbar adjustment to this base.
    ''' </summary>
    Private widthLastCol As Integer
    ''' <summary>
    ''' Document series read in SetComps from the "Estoque" series row and passed to the counter
    ''' query in InsertForm; SetComps closes the form if it is not found.
    ''' </summary>
    Private SerieEstoque As String = ""
    ''' <summary>
    ''' Access row returned by GetAcesso; FormAcessos treats Nothing as no access.
    ''' </summary>
    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission flags (Ler, Gravar, Excluir) read by FormAcessos, by the F5 handler and when the
    ''' form activates to enable the save button.
    ''' </summary>
    Private clsAcesso As New AGEClass.Acessocls
    Private clsFator As New AGE.Comercial.Estoque
    ''' <summary>
    ''' Item table sent to the server by SqlBulkCopy. SetComps replaces it with a table built from
    ''' the grid's insert columns and resets its name, because the name is the bulk-copy
    ''' destination.
    ''' </summary>
    Private dtItens As New DataTable("MVEstoqueItem")
    ''' <summary>
    ''' Component grid found by name in SetComps; every grid helper here assumes it is set, so
    ''' nothing may touch it before load completes.
    ''' </summary>
    Private FGrade As MeGrid.Grid
    Private lbCaption As Galdenix.Label
    Private lineFocus As Label

#Region "Form"
    ''' <summary>
    ''' Adds an extended window style bit to the base creation parameters on every handle creation.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' F1 to F11 go to TeclasAcao and are consumed, and F12 is excluded by the strict less-than.
    ''' keyData carries modifier bits, so a Shift or Ctrl F key falls outside the range and reaches
    ''' the base handler. Only Alt+F4 is matched explicitly, and it is routed through MeClose so
    ''' validation handlers are detached first.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean

        Select Case True
            Case keyData >= Keys.F1 And keyData < Keys.F12
                TeclasAcao(keyData)
                Return True

            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(CType(Me.Controls("MeClose"), Galdenix.Button))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select

    End Function

    ''' <summary>
    ''' F5 saves only when the user's Gravar flag is 1. F11 acts only under an attached debugger,
    ''' and then fills the DDE control of a new ETL.Programador with this form's name twice. F2 and
    ''' F4 are accepted but do nothing.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)

        Select Case Tecla
            Case Keys.F1
                ' Opens a help search in the default browser, with the form caption's spaces
                ' turned into plus signs as the search term.
                Process.Start("https://cyvoro.freshdesk.com/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F5 'Gravar
                If clsAcesso.Gravar = 1 Then
                    UPDateForm()
                End If
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim ofm As New ETL.Programador()
                    ofm.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
            Case Keys.F2
            Case Keys.F4

        End Select
    End Sub

    ''' <summary>
    ''' Cancels any pending cell edit before clearing rows, since clearing a grid that is mid-edit
    ''' can leave the editing control holding a stale value. EnterLeave is switched off first so the
    ''' reset does not fire the grid's enter/leave handling. Callers that are themselves reacting to
    ''' a field, such as PosPVendaNr, pass False so focus is not pulled back to PVendaNr.
    ''' </summary>
    Private Sub CancelInput(Optional boFocus As Boolean = True)
        FGrade.EnterLeave = False
        ResetCell(FGrade)
        Me.FGrade.CurrentCell = Me.FGrade.FirstDisplayedCell

        OForm.ext.LoadMoment(Me, True)
        Me.FGrade.Rows.Clear()
        If boFocus = True Then
            Me.Controls("PVendaNr").Focus()
        End If
    End Sub

    ''' <summary>
    ''' Publishes the window handle in the MDI's DDE text and enables the toolbar's save button
    ''' according to the Gravar permission each time the form becomes active.
    ''' </summary>
    Private Sub Montagem_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 0, 1, 0, 0, 0)
    End Sub


    ''' <summary>
    ''' Access is granted when an access row exists and at least one of Ler, Gravar or Excluir is
    ''' positive, read from clsAcesso after GetAcesso has received it. For example, Ler 0, Gravar 1,
    ''' Excluir 0 gives a sum of 1, so access is granted.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim oAcess As New QSQL.UserApl
        drAcesso = oAcess.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        Return (Not drAcesso Is Nothing And clsAcesso.Ler + clsAcesso.Gravar + clsAcesso.Excluir > 0)
    End Function

    ''' <summary>
    ''' Each stage must succeed before the next one runs: permission check, then control setup by
    ''' XESeletor, then SetComps. Any failure closes the form.
    ''' </summary>
    Private Sub Montagem_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim Retorno As Boolean

        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        Else
            Retorno = OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString)
            If Not Retorno Then
                Me.Close()
            Else
                Retorno = SetComps()
                If Not Retorno Then Me.Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills the three user fields with the logged-in user number and then stamps both audit dates.
    ''' </summary>
    Private Sub SetUSer()
        Dim aCtrls() As String = {"UsuarioNr", "UserCad", "UserAlt"}

        For Each Name As String In aCtrls
            Me.Controls(Name).Text = ETL.Global.keyUserNr
        Next

        SetDataAudit()
    End Sub

    ''' <summary>
    ''' Both timestamps use the same format with milliseconds. UPDateForm calls this again right
    ''' before saving, so the stored values are the save time, not the load time.
    ''' </summary>
    Private Sub SetDataAudit()
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
#Region "Pos"

    ''' <summary>
    ''' Copies row 0 of the lookup result into every control whose name equals a result column;
    ''' columns without a matching control are skipped. The grid is cleared first so components of a
    ''' previous document do not remain.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        CancelInput(False)

        Dim aCols = (From T As DataColumn In dt.Columns
                     Where Not IsNothing(Me.Controls(T.ColumnName))
                     Select Me.Controls(T.ColumnName)).ToList
        OForm.Funcs.DROfControls(aCols, dt.Rows(0))

        Return True
    End Function

    ''' <summary>
    ''' Fills controls from a chosen browse row, using each cell's formatted value and the owning
    ''' column's name as the control name. Every column must have a control of the same name.
    ''' </summary>
    Private Function PosPVenda(sender As TextBox, dgr As DataGridViewRow) As Boolean
        CancelInput(False)

        For Each cdg As DataGridViewCell In dgr.Cells
            Me.Controls(cdg.OwningColumn.Name).Text = cdg.FormattedValue
        Next

        Return True
    End Function

    ''' <summary>
    ''' Always returns False after the message, so a document number that already has a posted
    ''' movement is rejected; the message shows its operation and occurrence number.
    ''' </summary>
    Private Function PosComprovanteNr(sender As TextBox, dt As DataTable) As Boolean
        MessageBox.Show("Documento já lançado com Operação " & dt.Rows(0)("Operacao").ToString & " - Ocorrência nº " & dt.Rows(0)("OcorrenciaNr").ToString &
         vbCr & vbCr & "Para saber detalhes sobre o lançamento, utilize a Gestão de Estoque!",
                                "Validação", MessageBoxButtons.OK, MessageBoxIcon.None)

        Return False
    End Function

    ''' <summary>
    ''' Enables the controls whose "relation" attribute selects .pd. or .rl.; LeaveLocal disables
    ''' and clears the same set.
    ''' </summary>
    Private Function PosLocal(sender As TextBox) As Boolean
        Dim ctrs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, {".pd.", ".rl."})
        For Each O As Control In ctrs
            O.Enabled = True
        Next
        Return True
    End Function

#End Region


#Region "Fields Grade"

    ''' <summary>
    ''' Recomputes one component row. Qtde is divided by FatorConsumo to get QtdeMov. CustoTotal is
    ''' the absolute value of QtdeMov times PrecoCusto, TTPesoBruto is the absolute value of
    ''' PesoBruto times QtdeMov, and Saldo is EstoqueFisico minus Qtde. Example: Qtde 10,
    ''' FatorConsumo 2, PrecoCusto 3.50, EstoqueFisico 8 gives QtdeMov 5, CustoTotal 17.50 and Saldo
    ''' -2, which raises "Saldo Insuficiente". Decimal places come from the "decimal" attribute of
    ''' each column's header tag XML.
    ''' </summary>
    Private Sub CalcLinha(nRow As Integer)
        Dim lastRow As Integer = FGrade.Rows.Count - 1
        Dim dgr As DataGridViewRow = FGrade.Rows(nRow)
        Dim nDec As Integer = XElement.Parse(dgr.Cells("Qtde").OwningColumn.HeaderCell.Tag).@decimal
        Dim TTPeso As Integer = XElement.Parse(dgr.Cells("TTPesoBruto").OwningColumn.HeaderCell.Tag).@decimal
        Dim vTotal As Integer = XElement.Parse(dgr.Cells("CustoTotal").OwningColumn.HeaderCell.Tag).@decimal
        Dim nPreco As Integer = XElement.Parse(dgr.Cells("PrecoCusto").OwningColumn.HeaderCell.Tag).@decimal

        Dim Qtde As Decimal = 0, QtdeS As Decimal = 0, nValor As Decimal = 0
        Dim xFator As Decimal = 0
        Dim xQtde As Decimal = 0

        ' EditedFormattedValue is used so a value still being typed is included; an unparsable
        ' text leaves the variable at 0.
        Decimal.TryParse(dgr.Cells("Qtde").EditedFormattedValue, Qtde)
        Decimal.TryParse(dgr.Cells("EstoqueFisico").EditedFormattedValue, QtdeS)
        Decimal.TryParse(dgr.Cells("PrecoCusto").EditedFormattedValue, nValor)
        ' FatorConsumo must be nonzero: if it is missing or 0, xFator stays 0 and the Decimal
        ' division below throws.
        Decimal.TryParse(dgr.Cells("FatorConsumo").Value, xFator)

        ' Alerts are cleared before VDCurrentRow rebuilds them, so only the conditions true after
        ' this recalculation remain flagged.
        dgr.Cells("Alerta").Value = False
        dgr.Cells("Alerta").ToolTipText = ""

        dgr.Cells("Saldo").Value = FormatNumber(QtdeS - Qtde, nDec)

        VDCurrentRow(FGrade.Rows(nRow))

        xQtde = Qtde / xFator

        Dim xvUnit As Decimal = xQtde
        Dim xvTotal As Decimal = FormatNumber(Math.Abs(xvUnit * nValor), nPreco)

        dgr.Cells("CustoTotal").Value = FormatNumber(xvTotal, vTotal)

        'se peso definido na edição das colunas do estoque, grava o peso bruto da movimentação
        dgr.Cells("TTPesoBruto").Value = FormatNumber(Math.Abs(CDec(dgr.Cells("PesoBruto").FormattedValue) * xvUnit), TTPeso)

        dgr.Cells("QtdeMov").Value = xQtde
        dgr = Nothing
    End Sub

    ''' <summary>
    ''' Rejects a lookup when the same code and lot appear on more than one row. Otherwise it copies
    ''' every result column into the same-named cell of the current row and recalculates it. The
    ''' result columns must all exist in the grid.
    ''' </summary>
    Private Function PosCodigo(sender As Control, dt As DataTable) As Boolean
        Dim boExist As Boolean = FindCodigo(dt.Rows(0)("Codigo"), dt.Rows(0)("nLote"), FGrade.CurrentRow.Index)

        If boExist Then
            Return Not boExist
        End If

        For Each C As DataColumn In dt.Columns
            FGrade.CurrentRow.Cells(C.ColumnName).Value = dt.Rows(0)(C.ColumnName)
        Next

        CalcLinha(FGrade.CurrentRow.Index)
        Return Not boExist
    End Function

    ''' <summary>
    ''' An existing lot brings its own dates, so they are locked, and the "focusfound" attribute
    ''' sends focus to Qtde.
    ''' </summary>
    Private Function PosnLote(sender As TextBox) As Boolean


        CType(Me.Controls("dFab"), TextBox).ReadOnly = True

        CType(Me.Controls("dVal"), TextBox).ReadOnly = True

        OForm.XETag.SetAttribute(sender, "focusfound", Me.Controls("Qtde").Handle)

        Return True
    End Function
    ''' <summary>
    ''' A new lot needs dates typed in, so they are cleared and unlocked, and focus is directed to
    ''' dFab.
    ''' </summary>
    Private Function PosxnLote(sender As TextBox) As Boolean

        Me.Controls("dFab").Text = ""

        Me.Controls("dVal").Text = ""

        CType(Me.Controls("dFab"), TextBox).ReadOnly = False

        CType(Me.Controls("dVal"), TextBox).ReadOnly = False

        OForm.XETag.SetAttribute(sender, "focusfound", Me.Controls("dFab").Handle)

        Return True
    End Function

    ''' <summary>
    ''' Takes the code from the current row and the lot from the chosen row. If that pair would be
    ''' duplicated the choice is refused; otherwise every chosen cell is copied into the current row
    ''' by column name and the row is recalculated.
    ''' </summary>
    Private Function EscGrnLote(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim boExist As Boolean = FindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue, dgr.Cells("nLote").FormattedValue, FGrade.CurrentRow.Index)

        If boExist Then
            Return Not boExist
        End If

        For Each cdg As DataGridViewCell In dgr.Cells
            FGrade.CurrentRow.Cells(cdg.OwningColumn.Name).Value = cdg.Value
        Next

        CalcLinha(FGrade.CurrentRow.Index)
        Return Not boExist
    End Function
    ''' <summary>
    ''' Only checks for duplication and recalculates the chosen row; no cells are copied here.
    ''' </summary>
    Private Function PosGrnLote(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim boExist As Boolean = FindCodigo(dgr.Cells("Codigo").FormattedValue, dgr.Cells("nLote").FormattedValue, FGrade.CurrentRow.Index)

        If boExist Then
            Return Not boExist
        End If

        CalcLinha(dgr.Index)
        Return Not boExist
    End Function

    ''' <summary>
    ''' Recalculates the row after a quantity entry; the parsed value is not used further.
    ''' </summary>
    Private Function PosGrQtde(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim nRow As Integer = dgr.Index
        Dim nQtde As Decimal = 0
        Decimal.TryParse(sender.Text, nQtde)

        CalcLinha(dgr.Index)
        Return True
    End Function

    ''' <summary>
    ''' Unlike its siblings, this returns True when the code already exists with an empty lot, after
    ''' cancelling the edit. Otherwise it re-reads the product through the hidden Free control,
    ''' which temporarily borrows the Codigo column's header tag, and returns the negation of
    ''' ReadTable's result.
    ''' </summary>
    Private Function PosGrnLoteVazio(dgr As DataGridViewRow) As Boolean
        Dim boExist As Boolean = FindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue, "", FGrade.CurrentRow.Index)

        If boExist Then
            FGrade.CancelEdit()
            Return boExist
        End If

        Me.Controls("Free").Text = dgr.Cells("Codigo").FormattedValue

        Dim TagBkp As String = Me.Controls("Free").Tag.ToString

        Me.Controls("Free").Tag = FGrade.Columns("Codigo").HeaderCell.Tag

        boExist = OGrid.Funcs.ReadTable(Me.Controls("Free"), FGrade)

        CalcLinha(dgr.Index)

        ' Restores Free's own tag so later lookups through Free use their usual definition.
        Me.Controls("Free").Tag = TagBkp

        TagBkp = ""
        Return Not boExist
    End Function


    ''' <summary>
    ''' The comparison is by day only, because today's short date string drops the time; a date
    ''' equal to today passes.
    ''' </summary>
    Private Function PosDia(sender As TextBox) As Boolean
        Dim boReturn As Boolean = True
        'Se data de lançamento maior que hoje
        If CDate(sender.Text) > CDate(Now.ToShortDateString) Then
            MessageBox.Show("Data de Lançamento não deve ser maior que Hoje.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            boReturn = False
        End If

        Return boReturn
    End Function

    ''' <summary>
    ''' Skipped when dVal is empty; equal fabrication and expiry dates pass.
    ''' </summary>
    Private Function PosdFab(sender As TextBox) As Boolean
        Dim boReturn As Boolean = True
        'Se data de Fábrica maior que data de validade
        If Me.Controls("dVal").Text <> "" Then
            If CDate(sender.Text) > CDate(Me.Controls("dVal").Text) Then
                MessageBox.Show("Data de Fabricação não deve ser maior data de validade.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                boReturn = False
            End If
        End If

        Return boReturn
    End Function

    ''' <summary>
    ''' Skipped when dFab is empty; equal dates pass.
    ''' </summary>
    Private Function PosdVal(sender As TextBox) As Boolean
        Dim boReturn As Boolean = True
        'Se data de validade menor que fabricação
        If Me.Controls("dFab").Text <> "" Then
            If CDate(sender.Text) < CDate(Me.Controls("dFab").Text) Then
                MessageBox.Show("Data de Validade não deve ser menor data de fabricação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                boReturn = False
            End If
        End If

        Return boReturn
    End Function

#End Region

#End Region

#Region "Leave"


    ''' <summary>
    ''' Leaving the document number discards any loaded components and keeps focus where it is.
    ''' </summary>
    Private Function LeavePVendaNr(sender As TextBox) As Boolean
        CancelInput(False)
        Return True
    End Function

    ''' <summary>
    ''' Clears the location's related fields, then clears and disables the controls PosLocal
    ''' enables, so related data cannot outlive a changed location.
    ''' </summary>
    Private Function LeaveLocal(sender As TextBox) As Boolean
        OForm.Funcs.ClearRelation(sender)

        Dim ctrs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, {".pd.", ".rl."})

        OForm.Controls.ClearControls(ctrs)

        For Each O As Control In ctrs
            O.Enabled = False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Clears lot number, lot stock and both dates together so no lot data is left behind when the
    ''' lot field is left.
    ''' </summary>
    Private Function LeavenLote(sender As TextBox) As Boolean

        Me.Controls("nLote").Text = ""

        Me.Controls("EstoqueL").Text = ""

        Me.Controls("dFab").Text = ""

        Me.Controls("dVal").Text = ""

        Return True
    End Function
#End Region
#Region "Grade"

    ''' <summary>
    ''' Fills the lot dialog's context fields (document, location, user and the current row's
    ''' product), so the dialog form must contain controls with those names.
    ''' </summary>
    Private Function InfoLote(F As Form) As Boolean
        F.Controls("PVendaNr").Text = Me.Controls("PVendaNr").Text
        F.Controls("LocalNr").Text = Me.Controls("LocalNr").Text
        F.Controls("UsuarioNr").Text = ETL.Global.keyUserNr

        F.Controls("ProdutoNr").Text = FGrade.CurrentRow.Cells("ProdutoNr").FormattedValue
        Return True
    End Function
    ''' <summary>
    ''' The checkbox cell works as a button: only a checked value acts, and it is unchecked and
    ''' refreshed before the modal lot editor opens, so the cell is never left ticked. The Using
    ''' block disposes the editor when it closes.
    ''' </summary>
    Private Sub ShowInsertLote(sender As DataGridViewCheckBoxCell, dgr As DataGridViewRow)
        If Not sender.Value Then
            Exit Sub
        End If
        sender.Value = False
        FGrade.RefreshEdit()

        Using F As New EditControl With {.ShowInTaskbar = False}
            F.ShowForm(dgr.DataGridView, "")
        End Using

    End Sub

    ''' <summary>
    ''' True only when the typed lot does not yet appear for the current row's code. More than zero
    ''' matches counts as a duplicate, because the dialog's row is not part of the grid.
    ''' </summary>
    Private Function EDCPosLote(sender As Control) As Boolean
        'Existe este lote para esse produto
        Dim boExist As Boolean = EDCFindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue, sender.Text, FGrade.CurrentRow.Index)

        Return Not boExist
    End Function
    ''' <summary>
    ''' When the chosen lot is not already used, the dialog controls whose names match grid columns
    ''' are written into dgr in TabIndex order.
    ''' </summary>
    Private Function EDCEscLote(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim boExist As Boolean = EDCFindCodigo(FGrade.CurrentRow.Cells("Codigo").FormattedValue, dgr.Cells("nLote").FormattedValue, FGrade.CurrentRow.Index)

        If Not boExist Then
            Dim ctrls = From T As Control In sender.Parent.Controls.OfType(Of Control).ToList
                           Where dgr.DataGridView.Columns.Contains(T.Name)
                           Order By T.TabIndex Ascending
                           Select T

            OGrid.Funcs.DGRowOfControls(dgr, ctrls)

        End If

        Return Not boExist
    End Function

    ''' <summary>
    ''' The new lot's quantity may equal but not exceed the current row's Qtde. The CDec conversions
    ''' require numeric text in both values.
    ''' </summary>
    Private Function EDCPosQtde(sender As Control) As Boolean

        If CDec(sender.Text) > CDec(FGrade.CurrentRow.Cells("Qtde").FormattedValue) Then
            MessageBox.Show($"Qtde não deve ser maior que Estrutura({FGrade.CurrentRow.Cells("Qtde").FormattedValue})", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Splits the current component row into a new lot row placed just below it. The new row's
    ''' QtdeMov (dialog Qtde divided by FatorConsumo) must not exceed the row's QtdeMax. The split
    ''' quantities are subtracted from the source row, and both rows are recalculated. Example:
    ''' source Qtde 10 and a split of 4 with FatorConsumo 2 leave the source with Qtde 6 and a
    ''' QtdeMov 2 lower, and give the new row Qtde 4 and QtdeMov 2.
    ''' </summary>
    Private Function InsertLote(sender As Galdenix.Button) As Boolean
        Dim NewForm As Form = sender.FindForm
        Dim Item As Decimal = FGrade.CurrentRow.Cells("Item").Value
        Dim QtdeM As Decimal = FGrade.CurrentRow.Cells("QtdeMax").Value
        Dim xFator As Decimal = FGrade.CurrentRow.Cells("FatorConsumo").Value
        Dim Qtde As Decimal = NewForm.Controls("Qtde").Text
        Dim QtdeE As Decimal = NewForm.Controls("EstoqueL").Text
        Dim xQtde As Decimal = (Qtde / xFator)
        Dim qtdeS As Decimal = (QtdeE * xFator)

        If QtdeM < xQtde Then
            Return False
        End If

        Dim lastRow As Integer = FGrade.CurrentRow.Index
        Dim baseRow As Integer = FGrade.Rows.Count
        ' Takes the highest Item among rows whose whole part matches; for rows 3 and 3.01 the max
        ' is 3.01, so the new row becomes 3.02.
        Dim nextItem As Decimal = (From dgr As DataGridViewRow In FGrade.Rows
                                   Where CInt(dgr.Cells("Item").Value) = Item).Max(Function(X) Convert.ToDecimal(X.Cells("Item").Value))


        nextItem = nextItem + 0.01
        ' If the current row is not the last, a copy of the last row is inserted right after the
        ' current one so the split sits below its source. Otherwise a row is appended at index
        ' Rows.Count, which equals baseRow.
        If Not baseRow = lastRow + 1 Then
            FGrade.Rows.InsertCopy(baseRow - 1, lastRow + 1)
            baseRow = lastRow + 1
        Else
            FGrade.Rows.Add()
        End If

        ' Copies every cell of the source row first; only the lot-specific cells are overwritten
        ' afterwards.
        For Each xcell As DataGridViewCell In FGrade.CurrentRow.Cells
            FGrade.Rows(baseRow).Cells(xcell.OwningColumn.Name).Value = xcell.Value
        Next

        FGrade.CurrentRow.Cells("Qtde").Value -= Qtde
        FGrade.CurrentRow.Cells("QtdeMov").Value -= xQtde
        FGrade.CurrentRow.Cells("QtdeMax").Value -= xQtde

        With FGrade.Rows(baseRow)
            .Cells("Item").Value = nextItem
            .Cells("nLote").Value = NewForm.Controls("nLote").Text
            .Cells("Qtde").Value = Qtde
            .Cells("QtdeMov").Value = xQtde
            .Cells("EstoqueFisico").Value = qtdeS
            'Para esconder a cor de seleção
            .Cells("Codigo").Style.ForeColor = Me.FGrade.RowsDefaultCellStyle.BackColor
            .Cells("Produto").Style.ForeColor = Me.FGrade.RowsDefaultCellStyle.BackColor
        End With

        ' The new row is recalculated before the source row, whose quantities were already reduced
        ' above.
        CalcLinha(baseRow)
        CalcLinha(FGrade.CurrentRow.Index)

        Return True
    End Function

#End Region
#Region "Interface"

    ''' <summary>
    ''' Must run before any grid or save code, since it binds FGrade, builds dtItens from the grid
    ''' columns marked ".it." for insert and loads the series and operation values. Returning False
    ''' makes Montagem_Load close the form.
    ''' </summary>
    Private Function SetComps() As Boolean


        SetUSer()

        lbCaption = Me.Controls("Caption")
        lineFocus = Me.Controls("LineFocus")

        FGrade = DirectCast(Me.Controls.Find("dgDados", True).FirstOrDefault, MeGrid.Grid)
        InitGrade()

        ' Cell validation is delegated to the shared grid handler for all cells of this grid.
        AddHandler FGrade.CellValidating, AddressOf OGrid.Funcs.CellValidating

#Region "Itens"

        Dim ccls = OGrid.Funcs.SelectCols(FGrade, "insert", {".it."})
        dtItens = OGrid.Funcs.ColsCreateTable(ccls, True)
        dtItens.TableName = "MVEstoqueItem"
#End Region


        Dim OPers As New QSQL.Personal
        Dim drSerie As DataRow = OPers.NSeries("Estoque")
        OPers = Nothing
        If Not drSerie Is Nothing Then
            SerieEstoque = drSerie("Estoque")
        Else
            MessageBox.Show("Não encontrado Série Estoque", "Menu Tabela/Contadores", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        ' Finds the Montagem operation with movimentonr -1 and joins its document type by
        ' formatting ComprovanteTP to two digits to match DocsNr. Only the first row returned is
        ' used.
        Dim strQry As String = "Select OperacaoNr, Mov, ComprovanteTP from operacaocvp OP " &
                "Inner Join Comprovantes CP On format(CP.ComprovanteTP,'00')=OP.DocsNr " &
                "where operacao='Montagem' and movimentonr=-1"
        Dim ds As New DataTable
        Using sqlDa = New SqlDataAdapter(strQry, ETL.Global.SQLConnect)
            sqlDa.Fill(ds)
        End Using

        ' With no operation row the save could not fill OperacaoNr, Mov and ComprovanteTP, so the
        ' form is closed instead.
        If ds.Rows.Count = 0 Then
            MessageBox.Show("Não encontrada Operação", "Menu Tabela/Operação/Contábil", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

        Me.Controls("OperacaoNr").Text = ds.Rows(0)("OperacaoNr")
        Me.Controls("Mov").Text = ds.Rows(0)("Mov")
        Me.Controls("ComprovanteTP").Text = ds.Rows(0)("ComprovanteTP")

        Return True

    End Function

    ''' <summary>
    ''' Abre uma tela para escolher uma opção
    ''' </summary>
    ''' <returns>Retorna se uma opção foi escolhida</returns>
    Private Function ShowBrowse(sender As Control) As Boolean
        ' The browse dialog's column layout comes from the GridStyle control's tag XML. Whether a
        ' row was chosen is read afterwards from the "choice" attribute in this form's Tag.
        Dim Retorno As Boolean
        Dim gridStyle As XElement = New XElement(XElement.Parse(Me.Controls("GridStyle").Tag))

        Using F As New ETL.ETLBrowse() With {.ShowInTaskbar = False}
            F.ShowBrowse(sender, gridStyle, Nothing)
        End Using

        Dim eVal As XElement = New XElement(XElement.Parse(Me.Tag.ToString))
        Retorno = (eVal.Attribute("choice").Value = "true")
        Return Retorno
    End Function

    ''' <summary>
    ''' Grid-cell version of ShowBrowse, using the same GridStyle layout and the same "choice"
    ''' attribute in this form's Tag.
    ''' </summary>
    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean
        Dim gridStyle As XElement = New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

        OGrid.Funcs.ShowBrowse(sender, gridStyle, Nothing)

        Dim eVal As XElement = XElement.Parse(Me.Tag.ToString)
        Return (eVal.Attribute("choice").Value = "true")
    End Function

    ''' <summary>
    ''' EnterLeave is held off while XERowColumns builds the columns, so building them does not fire
    ''' enter/leave logic. Codigo is frozen so it stays visible when scrolling sideways.
    ''' </summary>
    Private Sub InitGrade()
        With FGrade
            .EnterLeave = False
            OGrid.Funcs.XERowColumns(FGrade, $"GR{Me.Name}", 1, 0)
            .Columns("Codigo").Frozen = True
            .EnterLeave = True
            widthLastCol = .Columns("Produto").Width
        End With

    End Sub
    ''' <summary>
    ''' CInt of True is -1 in VB, so a visible vertical scrollbar makes the Produto column narrower
    ''' than its stored width by the scrollbar's width; with no visible scrollbar the stored width
    ''' is restored.
    ''' </summary>
    Private Sub ResetLastCol()
        Dim ofmScroll As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).SingleOrDefault
        Dim ofmWidth As Integer = ofmScroll.Width * CInt(ofmScroll.Visible)
        DirectCast(FGrade, MeGrid.Grid).Columns("Produto").Width = widthLastCol + ofmWidth
    End Sub


    ''' <summary>
    ''' Returns True only when InsertForm obtained an occurrence number. Row alerts are checked
    ''' across all rows through VDGrade. On a successful save with boCancel the form is reset for
    ''' the next entry; on failure the data stays for correction.
    ''' </summary>
    Private Function UPDateForm(Optional boCancel As Boolean = True) As Boolean
        Dim RowCount As Integer = FGrade.Rows.Count

        ' The checks run in order: an unfinished cell edit, an empty grid, row alerts, then the
        ' save.
        Select Case True
            Case FGrade.IsCurrentCellDirty
                MsgBox("Termine a edição da célula atual e solicite gravação.", MsgBoxStyle.Information, "Movimentação de Estoque")
            ' The empty-grid test applies only when no occurrence number is shown yet; either no
            ' rows or a first row without ProdutoNr counts as empty.
            Case Me.Controls("OcorrenciaNr").Text = "" AndAlso (RowCount = 0 OrElse FGrade.Rows(0).Cells("ProdutoNr").FormattedValue = "")
                MsgBox("Necessário informar pelo menos um Item na Grade de Produtos.", MsgBoxStyle.Information, "Movimentação de Estoque")
            ' On an alert, VDGrade has already moved to the offending nLote cell, and focus is
            ' returned to that cell's editor.
            Case Not VDGrade(RowCount - 1)
                FGrade.Focus()
                If FGrade.EditingControl IsNot Nothing Then
                    FGrade.EditingControl.Focus()
                Else
                    FGrade.BeginEdit(True)
                End If
            Case Else
                Me.Cursor = Cursors.WaitCursor
                SetDataAudit()

                Dim itmError As (boOk As Boolean, mssg As String, log As String) = (False, "", "")
                itmError = InsertForm(RowCount - 1)

                Me.Cursor = Cursors.Default
                ' A message is shown whenever one exists. The log entry is written only for
                ' unexpected failures, which are the only ones that fill the log text.
                If itmError.Item2 <> "" Then
                    MessageBox.Show(itmError.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End If

                If itmError.Item3 <> "" Then
                    DGCodes.AGESaveLog($"{Me.Name} - UPDateForm", itmError.Item2, itmError.Item3)
                End If

                If boCancel Then
                    If itmError.Item1 Then CancelInput()
                End If

                Return itmError.Item1
        End Select

        Return False
    End Function

    Private Function InsertForm(lastRow As Integer) As (boOk As Boolean, mssg As String, log As String)
        Dim itmError As (id As Integer, mssg As String, log As String) = (0, "", "")

        Dim lsData As New List(Of SqlParameter)
        Dim PVendaNr As Integer = CDec(Me.Controls("PVendaNr").Text)
        ' The counter query allocates the next number for the "Estoque" document in SerieEstoque
        ' and exposes it as @OcorrenciaNr; its parameters are added to lsData.
        Dim query As String = DBSQL.Funcs.BulkQueryContadores("@OcorrenciaNr", {"@Empresa", "@DocSerie", "@Doc", "@Contar"},
                                                           {0, SerieEstoque, "Estoque", 1}, lsData)
        Dim types As String() = {"TextBox", "Label", "Check"}
        Dim insertCtrls = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), types, "insert", {""}, "<>")
#Region "Moments"

        ' Controls whose insert attribute contains ".et-" form the key of the Estoque row in the
        ' update's Where clause.
        Dim keyCtrls = From c In insertCtrls Where XElement.Parse(c.Tag).Attribute("insert").Value.Contains(".et-")

        ' Grid columns marked ".et." are the values the update sets and the insert writes, while
        ' ".et-" columns are key columns written only by the insert. Their names become the
        ' @parameter names, so the per-row parameter list must supply each one.
        Dim valueCols = (From col As DataGridViewColumn In FGrade.Columns
                      Where OGrid.XECol.Attribute(col, "insert").Contains(".et.")
                      Select col.Index).ToList

        Dim keyCols = (From col As DataGridViewColumn In FGrade.Columns
                      Where OGrid.XECol.Attribute(col, "insert").Contains(".et-")
                      Select col.Index).ToList

#End Region

        ' Appended only for component rows so that a stock update which would take EstoqueFisico
        ' below zero matches no row and the save is aborted.
        Dim sqlLimitation = " And EstoqueFisico+@Qtde>=0"

        Dim sqlUpdate = New System.Text.StringBuilder
        sqlUpdate.Append("Update Estoque Set EstoqueFisico=EstoqueFisico+@Qtde,")
        sqlUpdate.Append(String.Join(",", From i As Integer In valueCols Select $"{OGrid.XECol.AliasIns(FGrade.Columns(i))}=@{FGrade.Columns(i).Name}"))
        sqlUpdate.Append($" Where Ano=0 And {String.Join(" And ", From c As Control In keyCtrls Select $"{OForm.XETag.AliasIns(c)}=@{c.Name}")}")

        Dim sqlInsert As New System.Text.StringBuilder
#Region "InsertQuery"
        With sqlInsert
            ' Creates the Estoque row with Ano 0 and the given quantity when the preceding update
            ' matched no row.
            .AppendLine($"{Chr(13)}If @@ROWCOUNT=0 Begin")

            .Append("Insert Into Estoque(Ano,EstoqueFisico,EstoqueReservado,EstoqueTransf,")
            .Append($"{String.Join(",", From ie As Integer In keyCols Select $"{OGrid.XECol.AliasIns(FGrade.Columns(ie))}")}")
            .Append($",{String.Join(",", From i As Integer In valueCols Select $"{OGrid.XECol.AliasIns(FGrade.Columns(i))}")})")

            .Append(" Values(0,@Qtde,0,0,")
            .Append($"{String.Join(",", From ie As Integer In keyCols Select $"@{FGrade.Columns(ie).Name}")}")
            .AppendLine($",{String.Join(",", From i As Integer In valueCols Select $"@{FGrade.Columns(i).Name}")})")
            .Append("End")
        End With
#End Region

        ' Header parameters come from the controls marked .mv., .mv- or .u- for insert and are
        ' appended to the counter's parameters, so one command carries both.
        Dim Parameters As List(Of IntPtr) = OForm.Controls.HandlesListControls(insertCtrls, "insert", {".mv.", ".mv-", ".u-"})

        DBSQL.Funcs.HandlesParameters(Parameters, lsData)
        Dim insertQry = AGEControls.QryInsert("MVEstoque", Parameters)

        Dim fullCmd = New System.Text.StringBuilder(1024)
        With fullCmd
            .AppendLine($"{query}")
            ' The header insert and the counter select run only if the counter step affected a
            ' row; otherwise a text message is returned, which fails the numeric test below.
            .AppendLine("If @@ROWCOUNT>0 Begin")

            .AppendLine($"{insertQry}")

            .AppendLine($"Select @OcorrenciaNr as Contador{Chr(13)}end")
            .AppendLine("else Begin Select concat('Não foi possível contar',@Doc) as Contador end")
        End With

        ' dtItens is rebuilt from the current form and grid just before the transaction starts.
        PopdtItens(lastRow)


        Try
            ' Failures before or at BeginTransaction reach the outer handler and are reported as a
            ' connection problem; failures inside go to the inner handlers, which roll back.
            Using transaction As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction

                Try
                    Using cmd = New SqlCommand() With {.CommandText = fullCmd.ToString, .Connection = ETL.Global.SQLConnect, .Transaction = transaction}
                        cmd.Parameters.AddRange(lsData.ToArray)

                        Dim result = cmd.ExecuteScalar
                        cmd.Parameters.Clear()
                        Dim boSuccess As Boolean = True

                        ' A non-numeric scalar, such as the counter's failure message, is raised
                        ' as a DataException whose text is shown to the user unchanged.
                        If Not boSuccess = IsNumeric(result) Then
                            Throw New AGEClass.DataException(result.ToString)
                        End If

                        itmError.Item1 = CDec(result)
                        Me.Controls("OcorrenciaNr").Text = itmError.Item1

                        Dim OcorrenciaNrRow = OForm.XETag.AliasIns(Me.Controls("OcorrenciaNr"))
                        ' Each item row gets the new occurrence number in the column aliased by
                        ' the OcorrenciaNr control before the bulk copy writes them.
                        For Each fdr As DataRow In dtItens.Rows
                            fdr(OcorrenciaNrRow) = itmError.Item1
                        Next

                        Using bulkCopy As New SqlBulkCopy(ETL.Global.SQLConnect, SqlBulkCopyOptions.Default, transaction)
                            bulkCopy.DestinationTableName = dtItens.TableName

                            ' Columns are mapped by identical name, so every dtItens column must
                            ' exist in the destination table.
                            For Each column As DataColumn In dtItens.Columns
                                bulkCopy.ColumnMappings.Add(column.ColumnName, column.ColumnName)
                            Next column

                            bulkCopy.WriteToServer(dtItens)
                        End Using

                        lsData.Clear()
                        ' ChangeQuery starts at -1 for the first item row, which is the assembled
                        ' product from the form. Each later item row reads grid row ChangeQuery,
                        ' so item row n maps to grid row n-1.
                        Dim ChangeQuery As Integer = -1

                        Dim strCodigo As String = ""
                        Dim strLote As String = ""

                        Using QryIx As New SqlCommand() With {.CommandText = sqlUpdate.ToString & sqlInsert.ToString, .Connection = ETL.Global.SQLConnect, .Transaction = transaction}

                            For Each drI As DataRow In dtItens.Rows

                                strCodigo = Me.Controls("Codigo").Text
                                strLote = Me.Controls("nLote").Text

                                lsData.Add(New SqlParameter("@PVendaNr", CDec(Me.Controls("PVendaNr").Text)))
                                lsData.Add(New SqlParameter("@LocalNr", drI("LocalNr")))
                                lsData.Add(New SqlParameter("@Ano", 0))

                                lsData.Add(New SqlParameter("@ProdutoNr", drI("ProdutoNr")))
                                lsData.Add(New SqlParameter("@nLote", drI("nLote").ToString))

                                lsData.Add(New SqlParameter("@PrecoCusto", drI("PrecoCusto")))

                                ' The product row uses the form's lot dates and the
                                ' update-or-insert command, so its stock is added and created if
                                ' missing.
                                If ChangeQuery = -1 Then
                                    lsData.Add(New SqlParameter("@Qtde", drI("Qtde")))

                                    If Me.Controls("dFab").Text = "" Then
                                        lsData.Add(New SqlParameter("@dFab", DBNull.Value))
                                    Else
                                        lsData.Add(New SqlParameter("@dFab", CDate(Me.Controls("dFab").Text)))
                                    End If

                                    If Me.Controls("dVal").Text = "" Then
                                        lsData.Add(New SqlParameter("@dVal", DBNull.Value))
                                    Else
                                        lsData.Add(New SqlParameter("@dVal", CDate(Me.Controls("dVal").Text)))
                                    End If

                                Else
                                    ' From the first component on, the command is update-only with
                                    ' the non-negative guard. Component quantities are negative,
                                    ' so a component without enough stock, or without an Estoque
                                    ' row, affects no rows.
                                    If ChangeQuery = 0 Then
                                        QryIx.CommandText = sqlUpdate.ToString & sqlLimitation
                                    End If

                                    strCodigo = FGrade.Rows(ChangeQuery).Cells("Codigo").FormattedValue
                                    strLote = FGrade.Rows(ChangeQuery).Cells("nLote").FormattedValue

                                    lsData.Add(New SqlParameter("@Qtde", drI("Qtde")))

                                    If FGrade.Rows(ChangeQuery).Cells("dFab").FormattedValue = "" Then
                                        lsData.Add(New SqlParameter("@dFab", DBNull.Value))
                                    Else
                                        lsData.Add(New SqlParameter("@dFab", FGrade.Rows(ChangeQuery).Cells("dFab").Value))
                                    End If

                                    If FGrade.Rows(ChangeQuery).Cells("dVal").FormattedValue = "" Then
                                        lsData.Add(New SqlParameter("@dVal", DBNull.Value))
                                    Else
                                        lsData.Add(New SqlParameter("@dVal", FGrade.Rows(ChangeQuery).Cells("dVal").Value))
                                    End If
                                End If

                                QryIx.Parameters.AddRange(lsData.ToArray)
                                Dim query_code = QryIx.ExecuteNonQuery()
                                QryIx.Parameters.Clear()
                                lsData.Clear()

                                ' Zero affected rows on any item aborts the whole save with the
                                ' product code and lot in the message.
                                If query_code = 0 Then
                                    Throw New AGEClass.DataException($"Não foi possível atualizar Estoque {strCodigo} {strLote}")
                                End If

                                ChangeQuery += 1
                            Next

                        End Using

                    End Using

                    transaction.Commit()

                Catch ex As AGEClass.DataException
                    transaction.Rollback()

                    itmError.Item1 = 0
                    itmError.Item2 = ex.Message

                    Me.Controls("OcorrenciaNr").Text = ""

                Catch ex As Exception
                    transaction.Rollback()

                    itmError.Item1 = 0
                    itmError.Item2 = "Não foi possível gravar Estoque"
                    itmError.Item3 = $"{Me.Name}-InsertForm{Chr(13)}{ex.Message}"

                    Me.Controls("OcorrenciaNr").Text = ""

                End Try

            End Using

        Catch ex As Exception
            itmError.Item1 = 0
            itmError.Item2 = "Ocorreu um problema de Conexão com o Servidor, favor verificar."
            itmError.Item3 = $"{Me.Name}-InsertForm{Chr(13)}{ex.Message}"
        End Try

        ' When dtItens has a PVendaNr column, it and the Ano and EstoqueFisico columns are removed
        ' after the attempt.
        If dtItens.Columns("PVendaNr") IsNot Nothing Then
            dtItens.Columns.Remove("PVendaNr")
            dtItens.Columns.Remove("Ano")
            dtItens.Columns.Remove("EstoqueFisico")
        End If

        lsData.Clear()
        Return (itmError.id <> 0, itmError.mssg, itmError.log)

    End Function
    ''' <summary>
    ''' Row 0 is the assembled product, built from the form with Item 0 and a positive Qtde. Rows
    ''' 1..n are the grid rows in order, with Valor from CustoTotal and Qtde from QtdeMov negated.
    ''' Example: a component with QtdeMov 5 is stored with Qtde -5, so the stock update subtracts 5.
    ''' </summary>
    Private Sub PopdtItens(lastRow As Integer)
        dtItens.Rows.Clear()

        Dim Drn As DataRow = dtItens.NewRow
        Drn("Item") = 0
        Drn("ProdutoNr") = CDec(Me.Controls("ProdutoNr").Text)
        Drn("nLote") = Me.Controls("nLote").Text
        Drn("Qtde") = CDec(Me.Controls("Qtde").Text)
        Drn("Valor") = CDec(Me.Controls("Valor").Text)
        Drn("Referencia") = ""
        Drn("PrecoCusto") = CDec(Me.Controls("PrecoCusto").Text)
        Drn("PrecoVenda") = CDec(Me.Controls("PrecoVenda").Text)
        Drn("LocalNr") = CDec(Me.Controls("LocalNr").Text)
        dtItens.Rows.Add(Drn)


        ' lastRow is Rows.Count - 1 from UPDateForm, so every grid row, including a trailing blank
        ' one, is included. Each grid row is stamped with the form's PVendaNr and LocalNr so those
        ' cells hold the header values when copied.
        For z As Integer = 0 To lastRow
            FGrade.Rows(z).Cells("PVendaNr").Value = CDec(Me.Controls("PVendaNr").Text)
            FGrade.Rows(z).Cells("LocalNr").Value = CDec(Me.Controls("LocalNr").Text)
            ' Item values sent to dtItens are renumbered 1..n in order; the grid keeps split
            ' suffixes such as 3.01.
            Dim nItem As Integer = z + 1

            Dim dr As DataRow = dtItens.NewRow
            For Each col As DataColumn In dtItens.Columns
                Select Case col.ColumnName
                    Case "Valor"
                        dr(col.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows(z).Cells("CustoTotal"))
                    Case "Qtde"
                        dr(col.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows(z).Cells("QtdeMov"))
                        dr("Qtde") = dr("Qtde") * -1
                    Case "Item"
                        dr(col.ColumnName) = nItem
                    Case Else
                        ' Every other dtItens column must have a same-named grid column.
                        dr(col.ColumnName) = OGrid.XECol.DBCellValue(FGrade.Rows(z).Cells(col.ColumnName))
                End Select
            Next
            dtItens.Rows.Add(dr)
        Next
    End Sub

    ''' <summary>
    ''' Merges a split lot row back into its source row, which is the first row whose Item equals
    ''' the whole part. The split quantities are added back, and the source row's alerts are
    ''' revalidated before the split row is removed. Example: row 3.01 with Qtde 4 returns 4 to row
    ''' 3. Answering No just unticks the checkbox.
    ''' </summary>
    Private Sub RemoveRow(sender As DataGridViewCheckBoxCell, dgr As DataGridViewRow)

        If Not sender.Value Then
            Exit Sub
        End If

        If MessageBox.Show("Confirma a exclusão do Lote?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
            sender.Value = False
            FGrade.RefreshEdit()
        Else
            Dim Item As Decimal = FGrade.CurrentRow.Cells("Item").Value
            Dim Qtde As Decimal = FGrade.CurrentRow.Cells("Qtde").Value
            Dim QtdeS As Decimal = FGrade.CurrentRow.Cells("QtdeMov").Value

            Dim lQ = From r As DataGridViewRow In FGrade.Rows
                     Where r.Cells("Item").Value = CInt(Item)
                     Select r.Index

            Dim total As Integer = lQ.FirstOrDefault

            FGrade.Rows(total).Cells("Qtde").Value += Qtde
            FGrade.Rows(total).Cells("QtdeMov").Value += QtdeS
            FGrade.Rows(total).Cells("QtdeMax").Value += QtdeS
            VDCurrentRow(FGrade.Rows(total))

            FGrade.Rows.Remove(dgr)

            ' Removing a row can hide the scrollbar, so the Produto width is recomputed. The
            ' current cell is then reselected in the same column so the grid keeps a visible
            ' selection and focus.
            ResetLastCol()
            With FGrade
                Dim cColumn As Integer = .CurrentCell.ColumnIndex
                .LeaveCell = True
                .CurrentCell = FGrade.Item(cColumn, .CurrentRow.Index)
                .CurrentCell.Selected = True
                .Focus()
            End With

        End If

    End Sub

    ''' <summary>
    ''' The row being edited also matches, so only a count above one counts as a duplicate. pRow is
    ''' not used in the comparison.
    ''' </summary>
    Private Function FindCodigo(pCodigo As String, pLote As String, pRow As Integer) As Boolean
        'Se existir o codigo com mesmo lote
        Dim FindItem = From dgr As DataGridViewRow In FGrade.Rows
                       Where dgr.Cells("Codigo").EditedFormattedValue = pCodigo And
                       dgr.Cells("nLote").EditedFormattedValue = pLote
                       Select dgr

        Dim Repetidos As Integer = FindItem.Count

        Return (Repetidos > 1)
    End Function

    ''' <summary>
    ''' Counts any match because the candidate lot comes from the dialog and is not a grid row yet.
    ''' </summary>
    Private Function EDCFindCodigo(pCodigo As String, pLote As String, pRow As Integer) As Boolean
        'Se existir o codigo com mesmo lote
        Dim FindItem = From dgr As DataGridViewRow In FGrade.Rows
                       Where dgr.Cells("Codigo").EditedFormattedValue = pCodigo And
                       dgr.Cells("nLote").EditedFormattedValue = pLote
                       Select dgr

        Dim Repetidos As Integer = FindItem.Count

        Return (Repetidos > 0)
    End Function

    ''' <summary>
    ''' Validation runs in order: the active field, required fields, the lot required by
    ''' ControlaValidade, a nonzero quantity, and complete lot data in either direction. Only then
    ''' are the header fields locked, Valor computed and the structure query loaded into the grid.
    ''' Returns False when the product has no structure rows or GetQuery gives no query.
    ''' </summary>
    Private Function ShowItens(sender As Galdenix.Button) As Boolean
        Dim Retorno As Boolean


        Dim strQry As String
        Dim eQuery As XElement

        Dim nQtde As Decimal = 0

        Decimal.TryParse(Me.Controls("EstoqueL").Text, nQtde)

        Select Case True


            Case Not VDActiveControl()
                Retorno = False

            Case ExistNullValue()
                Retorno = False
            Case CInt(Me.Controls("ControlaValidade").Text) = 1 And Me.Controls("nLote").Text = ""
                MessageBox.Show("Produto exige lote na movimentação de estoque!",
                                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Controls("nlote").Focus()
                Retorno = False
            Case CDec(Me.Controls("Qtde").Text) = 0
                MessageBox.Show("Quantidade a ser Montada deve ser maior que Zero",
                                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Controls("Qtde").Focus()
                Retorno = False
            Case Me.Controls("nlote").Text <> "" And (Me.Controls("dFab").Text = "" Or Me.Controls("dVal").Text = "")
                MessageBox.Show("Necessário completar dados do Lote",
                                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                If Me.Controls("dFab").Text = "" Then
                    Me.Controls("dFab").Focus()
                Else
                    Me.Controls("dVal").Focus()
                End If
                Retorno = False
            Case Me.Controls("nLote").Text = "" And (Me.Controls("dFab").Text <> "" Or Me.Controls("dVal").Text <> "")
                MessageBox.Show("Necessário completar dados do Lote",
                                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Controls("nLote").Focus()
                Retorno = False
            Case Else
                ' Header TextBoxes before the grid in tab order and the cmdItens button are
                ' disabled, so the header cannot change while its components are in the grid.
                Dim ctrls = From c As Control In Me.Controls
                               Where c.TabIndex < FGrade.TabIndex

                For Each O As Control In ctrls
                    If TypeOf (O) Is TextBox Then
                        O.Enabled = False
                    ElseIf TypeOf (O) Is Galdenix.Button And O.Name = "cmdItens" Then
                        O.Enabled = False
                    End If
                Next
                ' Valor is PrecoVenda times Qtde rounded to the Valor field's decimal places; for
                ' example 12.50 times 4 gives 50.00.
                Dim nDec As Integer = XElement.Parse(Me.Controls("Valor").Tag).@decimal
                Dim Qtde As Decimal = 0, nValor As Decimal = 0
                Decimal.TryParse(Me.Controls("PrecoVenda").Text, nValor)
                Decimal.TryParse(Me.Controls("Qtde").Text, Qtde)
                Me.Controls("Valor").Text = FormatNumber(nValor * Qtde, nDec)
                'Populando grades

                FGrade.EnterLeave = False

                Me.FGrade.Rows.Clear()

                Dim tblQ As New DataTable
                ' The structure query's name and number come from the "Get" element of the clicked
                ' button's tag XML.
                eQuery = XElement.Parse(CType(sender, Control).Tag.ToString).Element("Get")

                Dim qryTrio = DBSQL.Funcs.GetQuery(Me.Name, eQuery.@query, eQuery.@number)

                If (qryTrio(0) <> "") Then
                    strQry = qryTrio(0)

                    ' The second element of GetQuery's result is a comma-separated list of
                    ' parameter names resolved against this form's controls.
                    Dim Parameters As List(Of SqlParameter) = StringToParameters(qryTrio(1))

                    Using sqlDa = New SqlDataAdapter(strQry, ETL.Global.SQLConnect)
                        sqlDa.SelectCommand.Parameters.AddRange(Parameters.ToArray)
                        sqlDa.Fill(tblQ)
                    End Using

                    If tblQ.Rows.Count > 0 Then
                        Dim dr As DataRowCollection = tblQ.Rows
                        Dim dc As DataColumnCollection = tblQ.Columns
                        Dim df As DataGridViewRowCollection = FGrade.Rows

                        Dim nRowDt As Integer = dr.Count
                        Dim nRowDg As Integer = FGrade.Rows.Count
                        Dim nRowD As Integer = 0

                        ' All rows are added at once and then filled by index. Item is renumbered
                        ' 1..n and every row takes the form's location before CalcLinha computes
                        ' it.
                        FGrade.Rows.Add(nRowDt)

                        Dim nLocal As Decimal = CDec(Me.Controls("LocalNr").Text)

                        For Each drow As DataRow In dr


                            For Each dcol As DataColumn In dc
                                df(nRowD).Cells(dcol.ColumnName).Value = drow(dcol)
                            Next

                            df(nRowD).Cells("Item").Value = nRowD + 1
                            df(nRowD).Cells("LocalNr").Value = nLocal
                            CalcLinha(nRowD)

                            nRowD += 1
                        Next

                        tblQ.Rows.Clear()
                        tblQ.Dispose()

                        FGrade.Enabled = True
                        FGrade.LeaveCell = True
                        ' Editing starts on the first row's lot cell.
                        FGrade.CurrentCell = FGrade(FGrade.Columns("nLote").Index, 0)

                    Else
                        MessageBox.Show("Produto sem Estrutura.",
                                                    Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Me.Controls("Codigo").Focus()
                        Return False
                    End If
                Else
                    Return False
                End If
                Retorno = True
        End Select

        Return Retorno
    End Function

    ''' <summary>
    ''' Each listed name that matches a control becomes a parameter built from that control; each
    ''' name without a control becomes a DBNull parameter. For Each evaluates the array once, so
    ''' reassigning aQry inside the loop does not change the iteration. IsNot compares references,
    ''' so only that exact array element is dropped.
    ''' </summary>
    Private Function StringToParameters(Qry As String) As List(Of SqlParameter)
        'campos digitados
        Dim lsCtrls As New List(Of IntPtr)
        'campos sql
        Dim aQry As String() = Qry.Split(",")

        For Each cQry As String In aQry
            Dim cFnd As IntPtr = OForm.Funcs.FindControlByName(Me, cQry)
            If cFnd <> IntPtr.Zero Then
                lsCtrls.Add(cFnd)
                aQry = (From w As String In aQry Where w IsNot cQry).ToArray
            End If
        Next

        Dim lsData As New List(Of SqlParameter)
        DBSQL.Funcs.HandlesParameters(lsCtrls, lsData)


        For Each cQry As String In aQry
            lsData.Add(New SqlParameter("@" & cQry, DBNull.Value))
        Next

        Return lsData
    End Function

    ''' <summary>
    ''' Adds one row when the event row is the last one, so a blank row is kept available at the
    ''' end, and then adjusts the Produto width for a possible new scrollbar.
    ''' </summary>
    Private Sub DG_NewRow(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        If CType(Control.FromHandle(hwnd), MeGrid.Grid).Rows.Count - 1 = e.RowIndex Then
            CType(Control.FromHandle(hwnd), MeGrid.Grid).Rows.Add(1)
            ResetLastCol()
        End If
    End Sub

    ''' <summary>
    ''' True for whole-number Items, the base rows, and False for split rows such as 3.01.
    ''' </summary>
    Private Function ReleaseDel(sender As DataGridViewRow) As Boolean
        Return (sender.Cells("Item").Value - CInt(sender.Cells("Item").Value)) = 0
    End Function

    ''' <summary>
    ''' True for split rows: for 3.01, CInt gives 3 and the remainder 0.01 is positive.
    ''' </summary>
    Private Function ReleaseDup(sender As DataGridViewRow) As Boolean
        Return (sender.Cells("Item").Value - CInt(sender.Cells("Item").Value)) > 0
    End Function

    ''' <summary>
    ''' Same test as ReleaseDup; it first scrolls back to the left when the Produto cell is not
    ''' fully shown.
    ''' </summary>
    Private Function ReleaseCell(sender As DataGridViewRow) As Boolean
        CellFullVisible(sender.Cells("Produto"))
        Return (sender.Cells("Item").Value - CInt(sender.Cells("Item").Value)) > 0
    End Function

    ''' <summary>
    ''' Fully shown means the displayed rectangle has the column's full width and the row's full
    ''' height; anything clipped resets the horizontal scroll to the left edge.
    ''' </summary>
    Private Sub CellFullVisible(cell As DataGridViewCell)
        Dim display = FGrade.GetCellDisplayRectangle(cell.ColumnIndex, cell.RowIndex, False)
        Dim boFullVisible As Boolean = CBool(cell.OwningColumn.Width = display.Width AndAlso
                                             display.Height = FGrade.Rows(cell.RowIndex).Height)

        If boFullVisible = False Then
            FGrade.HorizontalScrollingOffset = 0
        End If
    End Sub

    ''' <summary>
    ''' Tooltip text holds one alert per vbCr-separated line, keyed by its first word. Lines
    ''' starting with startItem are removed, and the cell's value becomes True when any line
    ''' remains. Example: "Saldo Insuficiente" plus a "Lançamento ..." line, with "Saldo" removed,
    ''' leaves the second line and keeps the alert on.
    ''' </summary>
    Private Sub RemoveAlerta(cell As DataGridViewCell, startItem As String)
        Dim lsAlerts As List(Of String) = cell.ToolTipText.Split(vbCr).ToList

        For x As Integer = lsAlerts.Count - 1 To 0 Step -1
            If lsAlerts(x).StartsWith(startItem) Then
                lsAlerts.RemoveAt(x)
            End If
        Next

        cell.ToolTipText = String.Join(vbCr, lsAlerts).Trim(vbCr)
        cell.Value = CBool(cell.ToolTipText <> "")
    End Sub

    ''' <summary>
    ''' Adds a line only when no line with the same prefix exists, so repeated recalculation does
    ''' not stack duplicate messages.
    ''' </summary>
    Private Sub AlertAddToolTip(cell As DataGridViewCell, startItem As String, toolMsg As String)
        Dim lsAlerts As List(Of String) = cell.ToolTipText.Split(vbCr).ToList

        For x As Integer = lsAlerts.Count - 1 To 0 Step -1
            If lsAlerts(x).StartsWith(startItem) Then
                Exit Sub
            End If
        Next

        cell.ToolTipText += $"{vbCr}{toolMsg}"
        cell.ToolTipText = cell.ToolTipText.Trim(vbCr)
    End Sub


    ''' <summary>
    ''' Applies three independent row alerts: a negative Saldo, a launch date before the last
    ''' inventory date, and a lot missing on a ControlaValidade row with positive Qtde. Each alert
    ''' is added or removed separately, so the others are kept.
    ''' </summary>
    Private Sub VDCurrentRow(dgr As DataGridViewRow)

        With dgr
            If .Cells("Saldo").Value < 0 Then
                .Cells("Alerta").Value = True
                .Cells("Alerta").ToolTipText = "Saldo Insuficiente"
                AlertAddToolTip(.Cells("Alerta"), "Saldo", "Saldo Insuficiente")
            Else
                RemoveAlerta(.Cells("Alerta"), "Saldo")
            End If

            If Not .Cells("UInventario").FormattedValue = "" Then
                If CDate(Me.Controls("Dia").Text) < CDate(.Cells("UInventario").FormattedValue) Then
                    .Cells("Alerta").Value = True
                    AlertAddToolTip(.Cells("Alerta"), "Lançamento", $"Lançamento deve ser maior que data de último Inventário({.Cells("UInventario").FormattedValue})")
                Else
                    RemoveAlerta(.Cells("Alerta"), "Lançamento")
                End If
            Else
                RemoveAlerta(.Cells("Alerta"), "Lançamento")
            End If

            If .Cells("ControlaValidade").FormattedValue = "1" And .Cells("nLote").FormattedValue = "" And .Cells("Qtde").Value > 0 Then
                .Cells("Alerta").Value = True
                AlertAddToolTip(.Cells("Alerta"), "Controle", "Controle de Validade, necessário informar Lote")
            Else
                RemoveAlerta(.Cells("Alerta"), "Controle")
            End If

        End With

    End Sub
#End Region

    ''' <summary>
    ''' Checks the TextBoxes selected by their "nullvalue" tag attribute. The first empty one is
    ''' reported with its caption and receives focus. The function name is used as the return
    ''' variable.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim afound = From c As Control In OForm.XETag.ControlsEntry(Me.Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[")
                     Where c.Text = ""
        Dim oFound = afound.FirstOrDefault

        ExistNullValue = oFound IsNot Nothing

        If ExistNullValue Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(oFound),
                                        MessageBoxButtons.OK, MessageBoxIcon.None)
            AGEControls.SetFocusFound(oFound)
        End If
    End Function

    ''' <summary>
    ''' Only a control of exactly type TextBox is validated; subclasses and other controls pass. On
    ''' failure the text is restored from the control's "tag" attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim boReturn As Boolean = True

        Select Case True
            Case Me.ActiveControl Is Nothing
                Exit Select

            Case Me.ActiveControl.GetType Is GetType(TextBox)
                boReturn = OForm.Funcs.VDActiveControl(CType(Me.ActiveControl, TextBox))

                If Not boReturn Then
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                    Exit Select
                End If

            Case Else
        End Select

        Return boReturn

    End Function

    ''' <summary>
    ''' The first row whose Alerta is checked shows its tooltip messages, titled with the row's
    ''' code, and becomes the current row at its lot cell. The lastRow argument is not used.
    ''' </summary>
    Private Function VDGrade(lastRow As Integer) As Boolean
        Dim dgLine = (From dgr As DataGridViewRow In FGrade.Rows
                      Where CBool(dgr.Cells("Alerta").EditedFormattedValue)).FirstOrDefault

        If dgLine IsNot Nothing Then
            MessageBox.Show(dgLine.Cells("Alerta").ToolTipText, dgLine.Cells("Codigo").FormattedValue,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            FGrade.CurrentCell = FGrade(FGrade.Columns("nLote").Index, dgLine.Index)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' CancelEdit then EndEdit discards the typed value and leaves edit mode, so the cell keeps its
    ''' previous value.
    ''' </summary>
    Private Sub ResetCell(obGrid As MeGrid.Grid)
        If obGrid.CurrentCell Is Nothing Then Exit Sub
        If obGrid.CurrentCell.IsInEditMode Then
            obGrid.CancelEdit()
            obGrid.EndEdit()
        End If
    End Sub
#Region "Form Exit"

    ''' <summary>
    ''' Detaches the active TextBox's validation handlers so closing the form does not trigger
    ''' validation of a half-filled field. A grid editor instead has its edit cancelled.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing

        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated

                Return Me.ActiveControl

            Case GetType(DataGridViewTextBoxEditingControl)
                ResetCell(FGrade)

            Case Else

        End Select

        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Errors while detaching handlers are ignored so the form always closes.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()

        Catch ex As Exception

        End Try

        Me.Close()

        Return True
    End Function


    ''' <summary>
    ''' Clears this form's stored queries and resets the toolbar buttons so the permissions of a
    ''' closed form do not linger.
    ''' </summary>
    Private Sub Montagem_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing

        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

End Class
