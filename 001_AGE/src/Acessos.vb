' Lets an administrator set one user's access to application entries, points of sale, cost
' centres, projects and stock locations, each shown as a grid of checkboxes. Load fills five
' DataTables from catalogue queries, keys each on its id column and binds it to its grid.
' PosUsuarioNr then ticks the boxes found in that user's link tables. F5, when the access record
' allows writing, runs UPDateForm: it writes every grid back and then blanks the form through
' CancelInput. Grid rows are matched to DataTable rows by position, so the grids must keep the
' DataTable row order. ProcessCmdKey handles F1–F9, Enter, Tab, Escape and Down for the grids and
' their editing controls.
#Region "Imports"
Imports NFe.Classes.Informacoes.Detalhe.Tributacao.Estadual
Imports System.ServiceModel.Description
Imports System.IO.Ports
Imports System.Text
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports FCEtl = OGrid.Funcs
Imports FO = OForm.Funcs
Imports ETLBrowse = ETL.ETLBrowse
Imports ETLGrid = ETL.ETLGrid
Imports AGEClass
#End Region
Public Class Acessos
#Region "Variaveis"
    Dim nRowItens As Integer = 0
    ''' <summary>
    ''' Catalogue of application entries. GetApl keys it on AplNr so GetUserApl can Find rows, and
    ''' grid row n shows DataTable row n.
    ''' </summary>
    Dim dtApl As New DataTable
    Dim dtEmpresa As New DataTable
    Dim dtCDC As New DataTable
    Dim dtProjeto As New DataTable
    Dim dtEstoque As New DataTable
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in Load. Its Gravar value gates the F5 save and the first menu button.
    ''' </summary>
    Dim clsAcesso As Acessocls
    Dim clsRotina As New AGE.QSQL.UserApl
    ''' <summary>
    ''' The five grids are found by name in Load. dgEmpresa is the control named "dgDados", which
    ''' CheckExitForm also looks for.
    ''' </summary>
    Dim dgApl As MeGrid.Grid
    Dim dgEmpresa As MeGrid.Grid
    Dim dgCDC As MeGrid.Grid
    Dim dgProjeto As MeGrid.Grid
    Dim dgEstoque As MeGrid.Grid

#End Region

#Region "Teclas de acesso"
    ''' <summary>
    ''' Routes keys before the focused control sees them. Returning True consumes the key; falling
    ''' through to the end hands it to the base class.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case True
            ' Compares the whole key value, modifiers included. F1 (112) through F9 (120) match
            ' and F10 (121) does not. Shift+F1 is 65536 + 112, so it is not caught either.
            Case keyData >= Keys.F1 And keyData < Keys.F10
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = Keys.Enter
                ' Enter is handled only on a grid's text editor or on an unbound grid. Bound grids
                ' and every other control fall through to the default handling.
                Dim vCntr As Control = Control.FromHandle(msg.HWnd)
                Select Case vCntr.GetType
                    Case GetType(System.Windows.Forms.DataGridViewTextBoxEditingControl)
                        Dim lrtn = OGrid.Funcs.ExecValidating(DirectCast(vCntr, DataGridViewTextBoxEditingControl), keyData)
                        Return True
                    Case GetType(MeGrid.Grid)
                        Dim dg As DataGridView = vCntr

                        ' Moves through an unbound grid row by row. With RowCount 3 on row 1, the
                        ' focus goes to row 2 if that row's first visible cell is blank. On row 2
                        ' (the last row), a new row is added, but only when the current row's
                        ' first cell is filled. Enter is consumed even when neither move happens.
                        If dg.DataSource Is Nothing Then
                            Dim obCol As DataGridViewColumn
                            obCol = dg.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
                            If dg.RowCount - 1 > dg.CurrentRow.Index Then
                                If dg.Rows(dg.CurrentRow.Index + 1).Cells(obCol.Index).FormattedValue = "" Then
                                    dg.CurrentCell = dg.Item(obCol.Index, dg.CurrentRow.Index + 1)
                                End If
                            Else
                                If Not dg.Rows(dg.CurrentRow.Index).Cells(obCol.Index).FormattedValue = "" Then
                                    dg.Rows.Add(1)
                                    dg.CurrentCell = dg.Item(obCol.Index, dg.CurrentRow.Index + 1)
                                End If
                            End If
                            Return True
                        End If
                End Select
            Case keyData = Keys.Tab
                Dim vCntr As Control = Control.FromHandle(msg.HWnd)
                Select Case vCntr.GetType
                    Case GetType(System.Windows.Forms.DataGridViewTextBoxEditingControl)
                        ' Tab is consumed only when the column validation reports True; otherwise
                        ' normal tab navigation continues.
                        Dim lrtn = OGrid.Funcs.ExecValidating(DirectCast(vCntr, DataGridViewTextBoxEditingControl), keyData)
                        If lrtn = True Then Return True
                End Select
            Case keyData = Keys.Escape
                Dim vCntr As Control = Control.FromHandle(msg.HWnd)
                Select Case vCntr.GetType
                    Case GetType(System.Windows.Forms.DataGridViewTextBoxEditingControl)
                        ' Escape reads the column's "unformat" attribute from the XML in the
                        ' header cell's Tag. It passes that attribute and the cell's formatted
                        ' value to ClearValue, writes the result into the editor and ends the
                        ' edit. The header Tag must therefore hold parseable XML with that
                        ' attribute.
                        Dim dgc As DataGridViewCell = CType(vCntr, DataGridViewTextBoxEditingControl).EditingControlDataGridView.CurrentCell
                        Dim dg As MeGrid.Grid = CType(vCntr, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                        Dim xeCols As New XElement(XElement.Parse(dg.Columns(dg.CurrentCell.OwningColumn.Name).HeaderCell.Tag.ToString))
                        CType(vCntr, DataGridViewTextBoxEditingControl).Text = FragsComps.KeyBoard.ClearValue(dgc.FormattedValue, xeCols.Attribute("unformat").Value)
                        dgc.DataGridView.EndEdit()
                        Return True
                End Select
            Case keyData = Keys.Down
                Dim vCtrl As Control = Control.FromHandle(msg.HWnd)
                Select Case vCtrl.GetType
                    Case GetType(Windows.Forms.DataGridViewTextBoxEditingControl)
                        Dim oTxt As DataGridViewTextBoxEditingControl = vCtrl
                        ' Down opens the cell browse instead of moving down, but only when the
                        ' editor's Tag XML has a Browse element.
                        Dim xeCols As New XElement(XElement.Parse(oTxt.Tag.ToString))
                        If Not xeCols.Element("Browse") Is Nothing Then
                            ShowCellBrowse(oTxt)
                            Return True
                        End If
                End Select
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' Dispatches the function keys that ProcessCmdKey has consumed. F2, F4 and F6–F9 are swallowed
    ''' with no action.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search in the default browser, using the form caption with spaces
                ' turned into '+' as the search term.
                System.Diagnostics.Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))

            Case Keys.F3
                CancelInput()

            Case Keys.F5
                ' Save runs only when the access record's Gravar converts to True.
                If CBool(clsAcesso.Gravar) Then UPDateForm()

        End Select
    End Sub
    ''' <summary>
    ''' Uses the XML in the Tag of the form's "GridStyle" label as the browse layout. After the
    ''' browse closes, the result is read from the choice attribute of the Browse element in
    ''' sender.Tag.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xeGrid As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

        Dim obGrid As ETLBrowse = New ETL.ETLBrowse()
        obGrid.ShowInTaskbar = False
        obGrid.ShowBrowse(sender, xeGrid, Nothing)
        obGrid.Dispose()

        Dim xeCols As New XElement(XElement.Parse(sender.Tag.ToString))

        Return xeCols.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Same layout source as ShowBrowse, but the choice attribute is read from the form's own Tag,
    ''' not from the editing control.
    ''' </summary>
    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean
        Dim xeGrid As New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

        FCEtl.ShowBrowse(sender, xeGrid, Nothing)

        Dim xeCols As New XElement(XElement.Parse(Me.Tag.ToString))
        Return xeCols.Attribute("choice").Value = "true"
    End Function
#End Region

#Region "EVENT do Form"
    Private Sub Acessos_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' The window handle is published as text in the MDI parent's DDE control each time this
        ' form becomes active.
        AGEMDI.DDE.Text = CInt(Me.Handle)
        ' CInt(CBool(True)) is -1 in VB, so the first argument is -1 when writing is allowed and 0
        ' otherwise.
        Aplicacao.MenuBotoes(CInt(CBool(clsAcesso.Gravar)), 1, 1, 0, 0, 0)
    End Sub
    Private Sub Acessos_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' A False result from XESeletor closes the form before any grid is looked up.
        If FO.XESeletor(Me.Controls, Me.Name.ToString) = False Then
            Me.Close()
            Exit Sub
        End If
        dgApl = Me.Controls.Find("dgApl", True).FirstOrDefault
        dgEmpresa = Me.Controls.Find("dgDados", True).FirstOrDefault
        dgCDC = Me.Controls.Find("dgCDC", True).FirstOrDefault
        dgProjeto = Me.Controls.Find("dgProjeto", True).FirstOrDefault
        dgEstoque = Me.Controls.Find("dgEstoque", True).FirstOrDefault

        ' Every grid routes data errors to DG_DataError.
        AddHandler dgApl.DataError, AddressOf DG_DataError
        AddHandler dgEmpresa.DataError, AddressOf DG_DataError
        AddHandler dgCDC.DataError, AddressOf DG_DataError
        AddHandler dgProjeto.DataError, AddressOf DG_DataError
        AddHandler dgEstoque.DataError, AddressOf DG_DataError

        Dim cls As New AGE.QSQL.UserApl
        ' Fills clsAcesso, which Activated and F5 need, before the catalogues are loaded.
        cls.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)

        ' The catalogues must be loaded before any GetUser* call, because those calls use the
        ' primary keys set here to Find rows.
        GetApl()
        GetEmpresas()
        GetCDC()
        GetProjeto()
        GetEstoque()
    End Sub
#End Region

#Region "Get"
    ''' <summary>
    ''' Loads the entry catalogue for the current application and turns the checkboxes of
    ''' non-editable rows into read-only blank text cells. Returns False when there is no connection
    ''' or the stored query is empty.
    ''' </summary>
    Private Function GetApl() As Boolean
        If Not DBSQL.Funcs.CheckConnect() Then Return False
        Controls("APL").Text = ETL.Global.keyApl
        dtApl.Rows.Clear()
        ' The query text comes from GetQuery, using the form name and the query/number attributes
        ' of the Get element in the grid's Tag. Element 0 is the SQL.
        Dim xeQuery As XElement = XElement.Parse(dgApl.Tag).Element("Get")
        Dim cQuery As String() = DBSQL.Funcs.GetQuery(Me.Name, xeQuery.@query, xeQuery.@number)
        If cQuery(0) = "" Then Return False
        Dim params As New List(Of SqlParameter)
        params.Add(New SqlParameter("@APL", Me.Controls("APL").Text))
        Using da As New SqlDataAdapter(cQuery(0), ETL.Global.SQLConnect)
            da.SelectCommand.Parameters.AddRange(params.ToArray)
            da.Fill(dtApl)
        End Using
        ' AplNr becomes the primary key so that GetUserApl's Rows.Find works.
        dtApl.PrimaryKey = {dtApl.Columns("AplNr")}

        Dim n As Integer = dtApl.Rows.Count - 1
        Dim x As Integer = 0
        dgApl.EnterLeave = False
        CType(dgApl, DataGridView).DataSource = dtApl
        Dim xeGrid As New XElement(XElement.Parse(dgApl.Tag))
        OGrid.Funcs.XEColumns(dgApl, xeGrid.Element("Columns"), 0, 1)
        dgApl.Columns("Modulo").ReadOnly = True

        ' x follows the grid row index in step with the DataTable row, which holds only while the
        ' grid is unsorted.
        Dim cCodeAnt As String = ""
        'Setando os botões de acesso para modulos e maxform
        For Each row As DataRow In dtApl.Rows
            Dim cCode As String = row("Codigo").ToString
            ' The number of dots in Codigo gives the entry's depth. "01.02" has one dot, so it is
            ' a module header: shown in orange, with Le/Inclui/Exclui replaced by read-only DBNull
            ' text cells. Deeper levels get an indented Modulo. An entry with no Form loses all
            ' three boxes. An entry with a Button keeps only Le. Codes with no dot or more than
            ' four dots are left unchanged.
            Select Case cCode.Count(Function(t) t = ".")
                Case 1
                    CType(dgApl, DataGridView).Rows(x).Cells("Modulo").Style.ForeColor = System.Drawing.ColorTranslator.FromHtml("#D86C00")
                    For Each Coln As String In {"Le", "Inclui", "Exclui"}
                        MeGrid.Grid.SetCell(CType(dgApl, DataGridView).Rows(x), Coln, New DataGridViewTextBoxCell)
                        CType(dgApl, DataGridView).Rows(x).Cells(Coln).Value = DBNull.Value
                        CType(dgApl, DataGridView).Rows(x).Cells(Coln).ReadOnly = True
                    Next
                Case 2
                    ' Changing the bound DataRow updates the grid's Modulo text directly.
                    row("Modulo") = " - " & row("Modulo")
                    If String.IsNullOrEmpty(row("Form").ToString) Then
                        For Each Coln As String In {"Le", "Inclui", "Exclui"}
                            MeGrid.Grid.SetCell(CType(dgApl, DataGridView).Rows(x), Coln, New DataGridViewTextBoxCell)
                            CType(dgApl, DataGridView).Rows(x).Cells(Coln).Value = DBNull.Value
                            CType(dgApl, DataGridView).Rows(x).Cells(Coln).ReadOnly = True
                        Next
                    Else
                        If Not String.IsNullOrEmpty(row("Button").ToString) Then
                            For Each Coln As String In {"Inclui", "Exclui"}
                                MeGrid.Grid.SetCell(CType(dgApl, DataGridView).Rows(x), Coln, New DataGridViewTextBoxCell)
                                CType(dgApl, DataGridView).Rows(x).Cells(Coln).Value = DBNull.Value
                                CType(dgApl, DataGridView).Rows(x).Cells(Coln).ReadOnly = True
                            Next
                        End If
                    End If

                Case 3
                    row("Modulo") = "   - " & row("Modulo")
                    If String.IsNullOrEmpty(row("Form").ToString) Then
                        For Each Coln As String In {"Le", "Inclui", "Exclui"}
                            MeGrid.Grid.SetCell(CType(dgApl, DataGridView).Rows(x), Coln, New DataGridViewTextBoxCell)
                            CType(dgApl, DataGridView).Rows(x).Cells(Coln).Value = DBNull.Value
                            CType(dgApl, DataGridView).Rows(x).Cells(Coln).ReadOnly = True
                        Next
                    Else
                        If Not String.IsNullOrEmpty(row("Button").ToString) Then
                            For Each Coln As String In {"Inclui", "Exclui"}
                                MeGrid.Grid.SetCell(CType(dgApl, DataGridView).Rows(x), Coln, New DataGridViewTextBoxCell)
                                CType(dgApl, DataGridView).Rows(x).Cells(Coln).Value = DBNull.Value
                                CType(dgApl, DataGridView).Rows(x).Cells(Coln).ReadOnly = True
                            Next
                        End If
                    End If
                Case 4
                    ' Depth-four entries never lose Le, whether Form is empty or not.
                    row("Modulo") = "     - " & row("Modulo")
                    If Not String.IsNullOrEmpty(row("Button").ToString) Then
                        For Each Coln As String In {"Inclui", "Exclui"}
                            MeGrid.Grid.SetCell(CType(dgApl, DataGridView).Rows(x), Coln, New DataGridViewTextBoxCell)
                            CType(dgApl, DataGridView).Rows(x).Cells(Coln).Value = DBNull.Value
                            CType(dgApl, DataGridView).Rows(x).Cells(Coln).ReadOnly = True
                        Next
                    End If
            End Select
            x += 1
        Next
        Return True
    End Function
    ''' <summary>
    ''' With this handler attached, the grid does not show its default error dialog. Cancel asks the
    ''' grid to cancel the operation that failed.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Blanks the user fields and unticks every grid, but keeps the catalogue rows loaded. Focus
    ''' ends on UsuarioNr, ready for the next user.
    ''' </summary>
    Private Sub CancelInput()
        ETL.Global.FError.Clear()
        Me.Controls("lbCaption").Focus()
        Me.Controls("UsuarioNr").Text = ""
        Me.Controls("Usuario").Text = ""
        Me.Controls("Nome").Text = ""
        CleardgApl()
        CleardgEmpresa()
        CleardgCDC()
        CleardgProjeto()
        CleardgEstoque()
        Me.Controls("UsuarioNr").Focus()

    End Sub

    ''' <summary>
    ''' Only checkbox cells are reset. The text cells GetApl put in place keep their DBNull.
    ''' </summary>
    Private Sub CleardgApl()
        For Each grRow As DataGridViewRow In CType(dgApl, DataGridView).Rows
            For Each Child As DataGridViewCell In grRow.Cells
                If Child.GetType() Is GetType(DataGridViewCheckBoxCell) Then
                    Child.Value = False
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The four link grids reset only their Acessa column.
    ''' </summary>
    Private Sub CleardgEmpresa()
        Dim vRow As DataGridViewRow
        For Each vRow In CType(dgEmpresa, DataGridView).Rows
            vRow.Cells("Acessa").Value = False
        Next
    End Sub
    Private Sub CleardgCDC()
        Dim vRow As DataGridViewRow
        For Each vRow In CType(dgCDC, DataGridView).Rows
            vRow.Cells("Acessa").Value = False
        Next
    End Sub
    Private Sub CleardgProjeto()
        Dim vRow As DataGridViewRow
        For Each vRow In CType(dgProjeto, DataGridView).Rows
            vRow.Cells("Acessa").Value = False
        Next
    End Sub
    Private Sub CleardgEstoque()
        Dim vRow As DataGridViewRow
        For Each vRow In CType(dgEstoque, DataGridView).Rows
            vRow.Cells("Acessa").Value = False
        Next
    End Sub
    ''' <summary>
    ''' Expects dt to hold the looked-up user in row 0. It copies Usuario and Nome, then reloads
    ''' that user's ticks in all five grids.
    ''' </summary>
    Private Function PosUsuarioNr(ByVal sender As System.Windows.Forms.TextBox, dt As DataTable) As Boolean
        Me.Controls("Usuario").Text = dt.Rows(0)("Usuario")
        Me.Controls("Nome").Text = dt.Rows(0)("Nome")
        GetUserApl(Me.Controls("UsuarioNr"))
        GetUserEmpresas(Me.Controls("UsuarioNr"))
        GetUserCDC(Me.Controls("UsuarioNr"))
        GetUserProjeto(Me.Controls("UsuarioNr"))
        GetUserEstoque(Me.Controls("UsuarioNr"))
        Return True
    End Function

    ''' <summary>
    ''' Adds PVendaNr and PVenda columns to dgEmpresa, applies the Tag XML column layout and gives
    ''' the grid 15 empty read-only rows.
    ''' </summary>
    Private Function InitGrade() As Boolean
        Dim lrtn As Boolean = True
        With dgEmpresa
            .RowTemplate.ReadOnly = True
            .Columns.Add("PVendaNr", "")
            .Columns("PVendaNr").ValueType = GetType(Integer)
            .Columns.Add("PVenda", "")
            .Columns("PVenda").ValueType = GetType(String)
            Dim xeGrid As New XElement(XElement.Parse(.Tag))
            OGrid.Funcs.XEColumns(dgEmpresa, xeGrid.Element("Columns"), 0, 1)
            InitGradeRows(dgEmpresa, 15)
        End With
        Return lrtn
    End Function
    ''' <summary>
    ''' Clears and re-adds rows directly, which works only on a grid with no DataSource.
    ''' </summary>
    Private Sub InitGradeRows(ByVal obGrade As DataGridView, nRows As Integer)
        With obGrade
            .Rows.Clear()
            .Rows.Add(nRows)
        End With
    End Sub
#End Region

#Region "Post"
    ''' <summary>
    ''' Saves the current user's access. Returns True without saving when UsuarioNr or Usuario is
    ''' blank, and focuses UsuarioNr.
    ''' </summary>
    Private Function UPDateForm() As Boolean
        Dim lrtn As Boolean = True
        Dim cMsgErr As String = ""
        Dim nLine As Integer = 0
        Dim cCampo As String = ""
        If Me.Controls("UsuarioNr").Text = "" Or Me.Controls("Usuario").Text = "" Then
            Me.Controls("UsuarioNr").Focus()
            Return lrtn
        End If
        Cursor.Current = Cursors.WaitCursor
        Dim cApl As String = ""
        'Grava dgAplicacao 
        Dim vRow As DataGridViewRow
        Dim nRow As Integer = 0
        Dim iAPL As Integer = 0
        Dim UserNr As Decimal
        ' Implicit conversion from the text box. A non-numeric user number throws here, before
        ' anything is written.
        UserNr = Me.Controls("UsuarioNr").Text()
        Dim qSql As New StringBuilder
        ' Builds one batch of update-or-insert statements for APLUser. Each statement ends with a
        ' carriage return, and the whole batch is sent as a single command.
        For Each vRowDtable As DataRow In dtApl.Rows

            ' Button is checked before Form, so an entry with both uses the first case. An entry
            ' with neither writes nothing, and its APLUser row stays as it was.
            Select Case True
                Case Not String.IsNullOrEmpty(vRowDtable("Button").ToString)
                    qSql.Append(String.Format("if Exists(Select 1 From AplUser Where UserNr={0} And AplNr={1})
 UPDate APLUser Set Le={2},Inclui={3},Exclui={4}
 Where UserNr={5} And AplNr={6} else
 Insert Into APLUser (UserNr,APLNr,Le,Inclui,Exclui) Values({7},{8},{9},{10},{11}){12}", UserNr, vRowDtable("AplNr"), CInt(dgApl.Rows(nRow).Cells("Le").EditedFormattedValue), CInt(dgApl.Rows(iAPL).Cells("Inclui").EditedFormattedValue), CInt(dgApl.Rows(iAPL).Cells("Exclui").EditedFormattedValue), UserNr, vRowDtable("AplNr"), UserNr, vRowDtable("AplNr"), CInt(dgApl.Rows(nRow).Cells("Le").EditedFormattedValue), CInt(dgApl.Rows(iAPL).Cells("Inclui").EditedFormattedValue), CInt(dgApl.Rows(iAPL).Cells("Exclui").EditedFormattedValue), ControlChars.Cr))
                Case Not String.IsNullOrEmpty(vRowDtable("Form").ToString)
                    vRow = dgApl.Rows(nRow)
                    ' CInt of a ticked checkbox value is -1 (VB's True) and of an unticked one 0.
                    ' These numbers go into the SQL text as Le/Inclui/Exclui.
                    qSql.Append(String.Format("if Exists(Select 1 From AplUser Where UserNr={0} And AplNr={1})
 UPDate APLUser Set Le={2},Inclui={3},Exclui={4}
 Where UserNr={5} And AplNr={6} else
 Insert Into APLUser (UserNr,APLNr,Le,Inclui,Exclui) Values({7},{8},{9},{10},{11}){12}", UserNr, vRowDtable("AplNr"), CInt(vRow.Cells("Le").EditedFormattedValue), CInt(vRow.Cells("Inclui").EditedFormattedValue), CInt(vRow.Cells("Exclui").EditedFormattedValue), UserNr, vRowDtable("AplNr"), UserNr, vRowDtable("AplNr"), CInt(vRow.Cells("Le").EditedFormattedValue), CInt(vRow.Cells("Inclui").EditedFormattedValue), CInt(vRow.Cells("Exclui").EditedFormattedValue), ControlChars.Cr))

                    vRow = Nothing
                    iAPL = nRow
                Case Else
            End Select
            nRow += 1
        Next
        Dim udt As New SqlCommand
        udt.CommandText = qSql.ToString
        udt.Connection = ETL.Global.SQLConnect
        Dim ux As Integer
        Using udt
            ux = udt.ExecuteNonQuery()
        End Using
        qSql.Clear()
        'Grava Empresas
        nRow = 0
        ' For each point of sale, grid row nRow stands for DataTable row nRow. Ticked inserts the
        ' link if missing and unticked deletes it if present, so UsuarioPVenda ends up matching
        ' the grid. Each row is its own command with no transaction here, so an exception partway
        ' leaves earlier rows written.
        For Each vRowDtable As DataRow In dtEmpresa.Rows
            Dim cSQLI = "if Not Exists(Select 1 From UsuarioPVenda Where UsuarioNr=@UsuarioNr And PVendaNr=@PVendaNr) Insert Into UsuarioPVenda (UsuarioNr,PVendaNr) Values(@UsuarioNr,@PVendaNr)"
            Dim cSQLD = "if Exists(Select 1 From UsuarioPVenda Where UsuarioNr=@UsuarioNr And PVendaNr=@PVendaNr) Delete From UsuarioPVenda Where UsuarioNr=@UsuarioNr And PVendaNr=@PVendaNr"
            Dim params As New List(Of SqlParameter)
            params.Add(New SqlParameter("@UsuarioNr", CDec(Me.Controls("UsuarioNr").Text)))
            params.Add(New SqlParameter("@PVendaNr", vRowDtable("PVendaNr")))
            Dim cmd As New SqlCommand
            ' EditedFormattedValue also picks up a tick still in edit, not yet committed.
            cmd.CommandText = IIf(dgEmpresa.Rows(nRow).Cells("Acessa").EditedFormattedValue, cSQLI, cSQLD)

            cmd.Connection = ETL.Global.SQLConnect
            Dim x As Integer
            Using cmd
                cmd.Parameters.AddRange(params.ToArray)
                x = cmd.ExecuteNonQuery
                cmd.Parameters.Clear()
            End Using
            nRow += 1
        Next
        'Grava CDC
        nRow = 0
        ' Same insert-or-delete sync for cost centres, keyed by CDCNr.
        For Each vRowDtable As DataRow In dtCDC.Rows
            Dim cSQLI = "if Not Exists(Select 1 From UsuarioCDC Where UsuarioNr=@UsuarioNr And CDCNr=@CDCNr) Insert Into UsuarioCDC (UsuarioNr,CDCNr) Values(@UsuarioNr,@CDCNr)"
            Dim cSQLD = "if Exists(Select 1 From UsuarioCDC Where UsuarioNr=@UsuarioNr And CDCNr=@CDCNr) Delete From UsuarioCDC Where UsuarioNr=@UsuarioNr And CDCNr=@CDCNr"
            Dim params As New List(Of SqlParameter)
            params.Add(New SqlParameter("@UsuarioNr", CDec(Me.Controls("UsuarioNr").Text)))
            params.Add(New SqlParameter("@CDCNr", vRowDtable("CDCNr")))
            Dim cmd As New SqlCommand
            cmd.CommandText = IIf(dgCDC.Rows(nRow).Cells("Acessa").EditedFormattedValue, cSQLI, cSQLD)
            cmd.Connection = ETL.Global.SQLConnect
            Dim x As Integer
            Using cmd
                cmd.Parameters.AddRange(params.ToArray)
                x = cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            End Using
            nRow += 1
        Next
        'Grava Projetos
        nRow = 0
        ' Same sync for projects, keyed by ProjetoNr.
        For Each vRowDtable As DataRow In dtProjeto.Rows
            Dim cSQLI = "if Not Exists(Select 1 From UsuarioProjeto Where UsuarioNr=@UsuarioNr And ProjetoNr=@ProjetoNr) Insert Into UsuarioProjeto (UsuarioNr,ProjetoNr) Values(@UsuarioNr,@ProjetoNr)"
            Dim cSQLD = "if Exists(Select 1 From UsuarioProjeto Where UsuarioNr=@UsuarioNr And ProjetoNr=@ProjetoNr) Delete From UsuarioProjeto Where UsuarioNr=@UsuarioNr And ProjetoNr=@ProjetoNr"
            Dim params As New List(Of SqlParameter)
            params.Add(New SqlParameter("@UsuarioNr", CDec(Me.Controls("UsuarioNr").Text)))
            params.Add(New SqlParameter("@ProjetoNr", vRowDtable("ProjetoNr")))
            Dim cmd As New SqlCommand
            cmd.CommandText = IIf(dgProjeto.Rows(nRow).Cells("Acessa").EditedFormattedValue, cSQLI, cSQLD)
            cmd.Connection = ETL.Global.SQLConnect
            Dim x As Integer
            Using cmd
                cmd.Parameters.AddRange(params.ToArray)
                x = cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            End Using
            nRow += 1
        Next
        'Grava Estoque
        nRow = 0
        ' Same sync for stock locations, keyed by LocalNr.
        For Each vRowDtable As DataRow In dtEstoque.Rows
            Dim cSQLI = "if Not Exists(Select 1 From UsuarioEstLocal Where UsuarioNr=@UsuarioNr And LocalNr=@LocalNr) Insert Into UsuarioEstLocal (UsuarioNr,LocalNr) Values(@UsuarioNr,@LocalNr)"
            Dim cSQLD = "if Exists(Select 1 From UsuarioEstLocal Where UsuarioNr=@UsuarioNr And LocalNr=@LocalNr) Delete From UsuarioEstLocal Where UsuarioNr=@UsuarioNr And LocalNr=@LocalNr"
            Dim params As New List(Of SqlParameter)
            params.Add(New SqlParameter("@UsuarioNr", CDec(Me.Controls("UsuarioNr").Text)))
            params.Add(New SqlParameter("@LocalNr", vRowDtable("LocalNr")))
            Dim cmd As New SqlCommand
            cmd.CommandText = IIf(dgEstoque.Rows(nRow).Cells("Acessa").EditedFormattedValue, cSQLI, cSQLD)
            cmd.Connection = ETL.Global.SQLConnect
            Dim x As Integer
            Using cmd
                cmd.Parameters.AddRange(params.ToArray)
                x = cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            End Using
            nRow += 1
        Next

        ' After saving, the form is blanked for the next user.
        CancelInput()
        Cursor.Current = Cursors.Default
        Return lrtn
    End Function
    ''' <summary>
    ''' Ticks dgApl from the user's APLUser rows. Each row is found in dtApl by AplNr; its index
    ''' gives the grid row. Every dtApl column whose grid cell is a checkbox takes the same-named
    ''' APLUser value, so header rows with text cells stay blank.
    ''' </summary>
    Private Sub GetUserApl(sender As TextBox)
        CleardgApl()
        Dim dt As New DataTable
        Dim Query As String = "Select * From APLUser Where UserNr = " & FO.DBNumber(Me.Controls("UsuarioNr")) & " Order By APLNr"
        Using da As New SqlDataAdapter(Query, ETL.Global.SQLConnect)
            da.Fill(dt)
        End Using
        With CType(dgApl, DataGridView)
            For Each vRowDtable As DataRow In dt.Rows
                ' Entries the user has but the current catalogue lacks return Nothing and are
                ' skipped.
                Dim drGraf As DataRow = dtApl.Rows.Find(vRowDtable("AplNr"))
                If Not drGraf Is Nothing Then
                    Dim n As Integer = dtApl.Rows.IndexOf(drGraf)
                    For Each Col As DataColumn In dtApl.Columns
                        If .Rows(n).Cells(Col.ColumnName).GetType() Is GetType(DataGridViewCheckBoxCell) Then
                            .Rows(n).Cells(Col.ColumnName).Value = vRowDtable(Col.ColumnName)
                        End If
                    Next
                End If
            Next
        End With ' dgApl DataTable
        dt.Clear()
        dt.Dispose()
        Dim obColIdx As DataGridViewCell = dgApl.FirstDisplayedCell
        ' Row 0 must exist here; the view then scrolls back to the top.
        dgApl.Rows(0).Selected = True
        dgApl.CurrentCell = dgApl(obColIdx.ColumnIndex, 0)
        dgApl.FirstDisplayedScrollingRowIndex = 0

    End Sub
    ''' <summary>
    ''' Ticks Acessa for each point of sale linked to the user in UsuarioPVenda. Ids missing from
    ''' dtEmpresa are ignored.
    ''' </summary>
    Private Function GetUserEmpresas(sender As TextBox) As Boolean
        CleardgEmpresa()
        Dim dt As New DataTable
        Dim Query As String = "Select PVendaNr From UsuarioPVenda Where UsuarioNr=" & FO.DBNumber(Me.Controls("UsuarioNr")) & " Order By PVendaNr"
        Using da As New SqlDataAdapter(Query, ETL.Global.SQLConnect)
            da.Fill(dt)
        End Using
        With CType(dgEmpresa, DataGridView)
            Dim n As Integer
            Dim drGraf As DataRow
            For Each vRowDtable As DataRow In dt.Rows
                drGraf = dtEmpresa.Rows.Find(vRowDtable("PVendaNr"))
                If Not drGraf Is Nothing Then
                    n = dtEmpresa.Rows.IndexOf(drGraf)
                    .Rows(n).Cells("Acessa").Value = True
                End If
            Next
        End With
        dt.Clear()
        dt.Dispose()

        Dim obColIdx As DataGridViewCell = dgEmpresa.FirstDisplayedCell
        ' Assumes at least one point of sale, unlike the guarded CDC and project versions.
        dgEmpresa.Rows(0).Selected = True
        dgEmpresa.CurrentCell = dgEmpresa(obColIdx.ColumnIndex, 0)
        dgEmpresa.FirstDisplayedScrollingRowIndex = 0
        Return True
    End Function
    ''' <summary>
    ''' Same tick-loading for cost centres from UsuarioCDC.
    ''' </summary>
    Private Function GetUserCDC(sender As TextBox) As Boolean
        CleardgCDC()
        Dim dt As New DataTable
        Dim Query As String = "Select CDCNr From UsuarioCDC Where UsuarioNr=" & FO.DBNumber(Me.Controls("UsuarioNr")) & " Order By CDCNr"
        Using da As New SqlDataAdapter(Query, ETL.Global.SQLConnect)
            da.Fill(dt)
        End Using
        With CType(dgCDC, DataGridView)
            Dim n As Integer
            Dim drGraf As DataRow
            For Each vRowDtable As DataRow In dt.Rows
                drGraf = dtCDC.Rows.Find(vRowDtable("CDCNr"))
                If Not drGraf Is Nothing Then
                    n = dtCDC.Rows.IndexOf(drGraf)
                    .Rows(n).Cells("Acessa").Value = True
                End If
            Next
        End With
        dt.Clear()
        dt.Dispose()

        ' A company may have no cost centres or projects yet: the list is then empty.
        If dgCDC.RowCount = 0 Then Return True
        Dim obColIdx As DataGridViewCell = dgCDC.FirstDisplayedCell
        dgCDC.Rows(0).Selected = True
        dgCDC.CurrentCell = dgCDC(obColIdx.ColumnIndex, 0)
        dgCDC.FirstDisplayedScrollingRowIndex = 0
        Return True
    End Function
    ''' <summary>
    ''' Same tick-loading for projects from UsuarioProjeto.
    ''' </summary>
    Private Function GetUserProjeto(sender As TextBox) As Boolean
        CleardgProjeto()
        Dim dt As New DataTable
        Dim Query As String = "Select ProjetoNr From UsuarioProjeto Where UsuarioNr=" & FO.DBNumber(Me.Controls("UsuarioNr")) & " Order By ProjetoNr"
        Using da As New SqlDataAdapter(Query, ETL.Global.SQLConnect)
            da.Fill(dt)
        End Using
        With CType(dgProjeto, DataGridView)
            Dim n As Integer
            Dim drGraf As DataRow
            For Each vRowDtable As DataRow In dt.Rows
                drGraf = dtProjeto.Rows.Find(vRowDtable("ProjetoNr"))
                If Not drGraf Is Nothing Then
                    n = dtProjeto.Rows.IndexOf(drGraf)
                    .Rows(n).Cells("Acessa").Value = True
                End If
            Next
        End With
        dt.Clear()
        dt.Dispose()

        ' A company may have no cost centres or projects yet: the list is then empty.
        If dgProjeto.RowCount = 0 Then Return True
        Dim obColIdx As DataGridViewCell = dgProjeto.FirstDisplayedCell
        dgProjeto.Rows(0).Selected = True
        dgProjeto.CurrentCell = dgProjeto(obColIdx.ColumnIndex, 0)
        dgProjeto.FirstDisplayedScrollingRowIndex = 0
        Return True
    End Function
    ''' <summary>
    ''' Same tick-loading for stock locations from UsuarioEstLocal. Unlike the other grids, it does
    ''' not reposition the selection afterwards.
    ''' </summary>
    Private Function GetUserEstoque(sender As TextBox) As Boolean
        CleardgEstoque()
        Dim dt As New DataTable
        Dim Query As String = "Select LocalNr From UsuarioEstLocal Where UsuarioNr=" & FO.DBNumber(Me.Controls("UsuarioNr")) & " Order By LocalNr"
        Using da As New SqlDataAdapter(Query, ETL.Global.SQLConnect)
            da.Fill(dt)
        End Using
        With CType(dgEstoque, DataGridView)
            Dim n As Integer
            Dim drGraf As DataRow
            For Each vRowDtable As DataRow In dt.Rows
                drGraf = dtEstoque.Rows.Find(vRowDtable("LocalNr"))
                If Not drGraf Is Nothing Then
                    n = dtEstoque.Rows.IndexOf(drGraf)
                    .Rows(n).Cells("Acessa").Value = True
                End If
            Next
        End With
        dt.Clear()
        dt.Dispose()

        Dim obColIdx As DataGridViewCell = dgEstoque.FirstDisplayedCell
        Return True
    End Function
    ''' <summary>
    ''' Loads all points of sale with an Acessa column cast to BIT, so the grid shows an unticked
    ''' Boolean checkbox on every row.
    ''' </summary>
    Private Function GetEmpresas() As Boolean
        Dim lrtn As Boolean = True
        Dim BSQL As String
        BSQL = "Select Cast(0 As BIT) Acessa,PVendaNr,PVenda From PVenda Order By PVendaNr"

        Using da As New System.Data.SqlClient.SqlDataAdapter(BSQL, ETL.Global.SQLConnect)
            da.Fill(dtEmpresa)
        End Using
        dtEmpresa.PrimaryKey = {dtEmpresa.Columns("PVendaNr")}
        dgEmpresa.EnterLeave = False
        CType(dgEmpresa, DataGridView).DataSource = dtEmpresa
        Dim xe As XElement = XElement.Parse(CType(dgEmpresa, Control).Tag)
        Dim xeColumns As XElement = xe.Element("Columns")
        OGrid.Funcs.XEColumns(dgEmpresa, xeColumns, 0, 1)
        CType(dgEmpresa, DataGridView).Columns("PVendaNr").ReadOnly = True
        CType(dgEmpresa, DataGridView).Columns("PVenda").ReadOnly = True
        With CType(dgEmpresa, DataGridView)
            ' The grid's own VScrollBar child is taken. Convert.ToInt32(Visible) is 1 or 0 (not
            ' -1), so a visible 17-pixel bar narrows PVenda by 17 and a hidden one by 0.
            Dim vsScrool = CType(.Controls, Windows.Forms.Control.ControlCollection).OfType(Of VScrollBar).SingleOrDefault
            Dim nWidthScrool As Integer = vsScrool.Width * Convert.ToInt32(vsScrool.Visible)
            With .Columns("PVenda")
                .Width = .Width - nWidthScrool
            End With
        End With

        Return lrtn
    End Function
    ''' <summary>
    ''' Lists only cost centres at the length set by the Personalizacao text of Personal row 2000.
    ''' Each description is prefixed with its parent's.
    ''' </summary>
    Private Function GetCDC() As Boolean
        Dim lrtn As Boolean = True
        Dim BSQL As String
        ' Parent code: when a dot appears after the first character, drop the last segment. For
        ' "1.02.003", LEN 8 minus the reversed-dot position 4 leaves "1.02". With no dot,
        ' CHARINDEX-1 is -1, so the first character is used. Without a Personal row 2000, TMCDC is
        ' null and no row qualifies.
        BSQL = "Select Cast(0 As BIT) Acessa,CDC.CDC,concat(CDCX.DSCDC,' - ',CDC.DSCDC) DSCDC, CDC.CDCNr from CDC 
	                                Inner Join CDC CDCX On CDCX.CDC=case when CHARINDEX('.',CDC.CDC)-1>0 then 
				                                Left(CDC.CDC, LEN(CDC.CDC) - CHARINDEX('.',REVERSE(CDC.CDC))) else  Left(CDC.CDC,1) end
	                                outer apply( select len(Personalizacao) TMCDC from Personal where PersonalNr=2000) PS
	                                where len(CDC.CDC)=PS.TMCDC"
        Using da As New SqlDataAdapter(BSQL, ETL.Global.SQLConnect)
            da.Fill(dtCDC)
        End Using
        dtCDC.PrimaryKey = {dtCDC.Columns("CDCNr")}
        dgCDC.EnterLeave = False
        CType(dgCDC, DataGridView).DataSource = dtCDC
        Dim xe As XElement = XElement.Parse(CType(dgCDC, Control).Tag)
        Dim xeColumns As XElement = xe.Element("Columns")
        OGrid.Funcs.XEColumns(dgCDC, xeColumns, 0, 1)
        CType(dgCDC, DataGridView).Columns("CDC").ReadOnly = True
        CType(dgCDC, DataGridView).Columns("DSCDC").ReadOnly = True
        CType(dgCDC, DataGridView).Columns("CDCNr").ReadOnly = True
        With CType(dgCDC, DataGridView)
            Dim vsScrool = CType(.Controls, Windows.Forms.Control.ControlCollection).OfType(Of VScrollBar).SingleOrDefault
            Dim nWidthScrool As Integer = vsScrool.Width * Convert.ToInt32(vsScrool.Visible)
            With .Columns("DSCDC")
                .Width = .Width - nWidthScrool
            End With
        End With

        Return lrtn
    End Function
    ''' <summary>
    ''' Loads projects ordered by code. ProjetoNr -1 shows 'Não informado' instead of its
    ''' description.
    ''' </summary>
    Private Function GetProjeto() As Boolean
        Dim lrtn As Boolean = True
        Dim BSQL As String
        BSQL = "Select Cast(0 As BIT) Acessa,Projeto,iif(ProjetoNr= -1,'Não informado',DSProjeto) DSProjeto,ProjetoNr From Projeto Order By Projeto"
        Using da As New SqlDataAdapter(BSQL, ETL.Global.SQLConnect)
            da.Fill(dtProjeto)
        End Using
        dtProjeto.PrimaryKey = {dtProjeto.Columns("ProjetoNr")}
        dgProjeto.EnterLeave = False
        CType(dgProjeto, DataGridView).DataSource = dtProjeto
        Dim xe As XElement = XElement.Parse(CType(dgProjeto, Control).Tag)
        Dim xeColumns As XElement = xe.Element("Columns")
        OGrid.Funcs.XEColumns(dgProjeto, xeColumns, 0, 1)
        CType(dgProjeto, DataGridView).Columns("Projeto").ReadOnly = True
        CType(dgProjeto, DataGridView).Columns("DSProjeto").ReadOnly = True
        CType(dgProjeto, DataGridView).Columns("ProjetoNr").ReadOnly = True
        With CType(dgProjeto, DataGridView)
            Dim vsScrool = CType(.Controls, Windows.Forms.Control.ControlCollection).OfType(Of VScrollBar).SingleOrDefault
            Dim nWidthScrool As Integer = vsScrool.Width * Convert.ToInt32(vsScrool.Visible)
            With .Columns("DSProjeto")
                .Width = .Width - nWidthScrool
            End With
        End With

        Return lrtn
    End Function
    ''' <summary>
    ''' Loads stock locations ordered by LocalNr. The Local column gives up the scrollbar width.
    ''' </summary>
    Private Function GetEstoque() As Boolean
        Dim lrtn As Boolean = True
        Dim BSQL As String
        BSQL = "Select Cast(0 As BIT) Acessa,LocalNr,Local From EstoqueLocal Order By LocalNr"
        Using da As New SqlDataAdapter(BSQL, ETL.Global.SQLConnect)
            da.Fill(dtEstoque)
        End Using
        dtEstoque.PrimaryKey = {dtEstoque.Columns("LocalNr")}
        dgEstoque.EnterLeave = False
        CType(dgEstoque, DataGridView).DataSource = dtEstoque
        Dim xe As XElement = XElement.Parse(CType(dgEstoque, Control).Tag)
        Dim xeColumns As XElement = xe.Element("Columns")
        OGrid.Funcs.XEColumns(dgEstoque, xeColumns, 0, 1)
        CType(dgEstoque, DataGridView).Columns("Local").ReadOnly = True
        CType(dgEstoque, DataGridView).Columns("LocalNr").ReadOnly = True
        With CType(dgEstoque, DataGridView)
            Dim vsScrool = CType(.Controls, Windows.Forms.Control.ControlCollection).OfType(Of VScrollBar).SingleOrDefault
            Dim nWidthScrool As Integer = vsScrool.Width * Convert.ToInt32(vsScrool.Visible)
            With .Columns("Local")
                .Width = .Width - nWidthScrool
            End With
        End With

        Return lrtn
    End Function
    ''' <summary>
    ''' Ticks every application box that is a real checkbox. Blank text cells (DBNull gives "") are
    ''' skipped, so disabled entries stay blank.
    ''' </summary>
    Private Function AccessAllApl(ByVal sender As Galdenix.Button) As Boolean
        For Each row As DataGridViewRow In CType(dgApl, DataGridView).Rows
            If row.Cells("Le").Value.ToString <> "" Then
                row.Cells("Le").Value = True
            End If
            If row.Cells("Inclui").Value.ToString <> "" Then
                row.Cells("Inclui").Value = True
            End If
            If row.Cells("Exclui").Value.ToString <> "" Then
                row.Cells("Exclui").Value = True
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Unticks the same cells AccessAllApl ticks; a False value gives "False", which is not empty,
    ''' so it still counts.
    ''' </summary>
    Private Function BlockAllApl(ByVal sender As Galdenix.Button) As Boolean
        For Each row As DataGridViewRow In CType(dgApl, DataGridView).Rows
            If row.Cells("Le").Value.ToString <> "" Then
                row.Cells("Le").Value = False
            End If
            If row.Cells("Inclui").Value.ToString <> "" Then
                row.Cells("Inclui").Value = False
            End If
            If row.Cells("Exclui").Value.ToString <> "" Then
                row.Cells("Exclui").Value = False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' The select-all/clear-all pairs below set every Acessa cell of one grid. Nothing reaches the
    ''' database until F5.
    ''' </summary>
    Private Function AccessAllEP(ByVal sender As Galdenix.Button) As Boolean
        For Each row As DataGridViewRow In CType(dgEmpresa, DataGridView).Rows
            row.Cells("Acessa").Value = True
        Next
        Return True
    End Function
    Private Function BlockAllEP(ByVal sender As Galdenix.Button) As Boolean
        For Each row As DataGridViewRow In CType(dgEmpresa, DataGridView).Rows
            row.Cells("Acessa").Value = False
        Next
        Return True
    End Function
    Private Function AccessAllCDC(ByVal sender As Galdenix.Button) As Boolean
        For Each row As DataGridViewRow In CType(dgCDC, DataGridView).Rows
            row.Cells("Acessa").Value = True
        Next
        Return True
    End Function
    Private Function BlockAllCDC(ByVal sender As Galdenix.Button) As Boolean
        For Each row As DataGridViewRow In CType(dgCDC, DataGridView).Rows
            row.Cells("Acessa").Value = False
        Next
        Return True
    End Function
    Private Function AccessAllPJ(ByVal sender As Galdenix.Button) As Boolean
        For Each row As DataGridViewRow In CType(dgProjeto, DataGridView).Rows
            row.Cells("Acessa").Value = True
        Next
        Return True
    End Function
    Private Function BlockAllPJ(ByVal sender As Galdenix.Button) As Boolean
        For Each row As DataGridViewRow In CType(dgProjeto, DataGridView).Rows
            row.Cells("Acessa").Value = False
        Next
        Return True
    End Function
    Private Function AccessAllEL(ByVal sender As Galdenix.Button) As Boolean
        For Each row As DataGridViewRow In CType(dgEstoque, DataGridView).Rows
            row.Cells("Acessa").Value = True
        Next
        Return True
    End Function
    Private Function BlockAllEL(ByVal sender As Galdenix.Button) As Boolean
        For Each row As DataGridViewRow In CType(dgEstoque, DataGridView).Rows
            row.Cells("Acessa").Value = False
        Next
        Return True
    End Function

#End Region
    ''' <summary>
    ''' Returns False when the current cell of sender's grid has a Boolean formatted type (a
    ''' checkbox column), True otherwise.
    ''' </summary>
    Private Function ReleaseCell(ByVal sender As DataGridViewRow) As Boolean
        Select Case True
            Case sender.DataGridView.CurrentCell.FormattedValueType = GetType(Boolean)
                Return False
            Case Else
        End Select
        Return True
    End Function
    ''' <summary>
    ''' On a double-click in column 2, with a non-blank first cell, the tick flips and a
    ''' UsuarioPVenda insert or delete runs at once. The row's first cell is the PVendaNr.
    ''' </summary>
    Private Sub dgApl_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        Dim lvalue As Boolean
        If dgApl.CurrentRow.Cells(0).FormattedValue = "" Then
            Exit Sub
        End If

        Select Case e.ColumnIndex
            Case 2
                lvalue = Convert.ToBoolean(dgApl.CurrentCell.Value)
                dgApl.CurrentCell.Value = Not lvalue
                Dim Sqlinst As String
                If Convert.ToBoolean(dgApl.CurrentCell.Value) Then
                    Sqlinst = "Insert UsuarioPVenda (PVendaNr,UsuarioNr) Values (" & dgApl.CurrentRow.Cells(0).Value & "," & Aplicacao.DBNumber(Me.Controls("UsuarioNr").Text) & ")"
                Else
                    Sqlinst = "Delete From UsuarioPVenda Where PVendaNr=" & dgApl.CurrentRow.Cells(0).Value & " And UsuarioNr=" & Aplicacao.DBNumber(Me.Controls("UsuarioNr").Text)
                End If
                DGCodes.moInsertSql(Sqlinst, Nothing, Nothing)
                ' A non-empty Mula.var after the call is treated as failure: the old value is put
                ' back and the flag is reset.
                If AGEDeclares.Mula.var <> "" Then
                    dgApl.CurrentCell.Value = lvalue
                    AGEDeclares.Mula.var = ""
                End If
        End Select
    End Sub
    Private Sub ResetForm()

    End Sub
    ''' <summary>
    ''' Acts only under a debugger, passing "name,name," to the Programador form's DDE control.
    ''' </summary>
    Private Sub Acessos_DoubleClick(sender As Object, e As EventArgs) Handles MyBase.DoubleClick
        If Debugger.IsAttached Then
            Dim f As New ETL.Programador
            f.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
        End If
    End Sub


    ''' <summary>
    ''' Exceptions from CheckExitForm are swallowed so the form always closes.
    ''' </summary>
    Private Function MeClose(ByVal sender As Galdenix.Button) As Boolean
        ETL.Global.FError.Clear()
        Try
            CheckExitForm()
        Catch ex As Exception

        End Try
        Me.Close()
        Return True
    End Function
    ''' <summary>
    ''' ControlCollection lookup by key ignores case, so this finds the dgDados grid when it is a
    ''' direct child. A TextBox has the shared Leave/Validating/Validated handlers detached so
    ''' closing does not trigger them. An open grid edit is cancelled, then ended, so its pending
    ''' text is discarded.
    ''' </summary>
    Private Sub CheckExitForm()
        If Me.Controls("dgdados") Is Nothing Then Exit Sub
        Select Case Me.ActiveControl.GetType
            Case GetType(System.Windows.Forms.TextBox)
                RemoveHandler ActiveControl.Leave, AddressOf OForm.Funcs.TextLeave
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
            Case GetType(Windows.Forms.DataGridViewTextBoxEditingControl)
                DirectCast(ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.CancelEdit()
                DirectCast(ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.EndEdit()
            Case Else

        End Select
    End Sub
    ''' <summary>
    ''' Tears down after closing: clears the saved form query and the access objects, and resets all
    ''' menu buttons to 0. Dispose runs before ExitForm.
    ''' </summary>
    Private Sub Acessos_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            CheckExitForm()
        Catch ex As Exception

        End Try
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Me.BackgroundImage = Nothing
        drAcesso = Nothing
        clsRotina = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()

    End Sub

End Class
