''' <summary>
''' Edits a purchase requisition made of a Header panel (PVendaNr, Serie, RCNr), a Dialog panel and
''' a Footer panel of fields, plus an item grid whose items start at row nRowItens, below a frozen
''' row 0. Load checks access, then SetComps caches the grid, labels and header handles that every
''' later method uses. PosRCNr fills the panels and calls GetItens to fill the grid. F5 runs
''' UPDateForm, which validates through VDDataEntry and saves through InsertForm or EditForm; both
''' copy grid rows into dtItens with PopdtItens. The Footer Status text is shared state: 1 keeps the
''' requisition editable, and EnviaAprovacao sets it to 2 before saving. CancelInput puts the grid,
''' dtItens and status back to an empty requisition.
''' </summary>
Public Class ReqCompra
    ''' <summary>
    ''' Holds per-control error messages. VDDataEntry treats any message on the RCNr control as a
    ''' reason to block saving, and VDActiveControl clears the active text box's message when it
    ''' passes.
    ''' </summary>
    Dim Noticia As New ErrorProvider
    ''' <summary>
    ''' Number of blank rows added when the grid is built, reset or reloaded. GetItens adds more
    ''' when the loaded items would not leave a blank row below them.
    ''' </summary>
    Dim ItensRows As Integer = 25
    ''' <summary>
    ''' Index of the first item row. Row 0 above it is frozen and has a thicker divider, and
    ''' nRowItens - 1 is the row index passed to OGrid.Funcs.SumRowsCols.
    ''' </summary>
    Dim nRowItens As Integer = 1
    ''' <summary>
    ''' SetComps replaces this table with one built from the grid's ".rci." insert columns.
    ''' PopdtItens refills it from the grid before every save.
    ''' </summary>
    Dim dtItens As New DataTable("ReqCItem")
    Private drAcesso As DataRow
    ''' <summary>
    ''' Filled by FormAcessos. Ler gates opening the form, Excluir gates F7, and Gravar and Excluir
    ''' set the menu buttons on activation.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls
    Dim calcs As ICalcs = New CalcsPedidos
    Dim clsLoteMinimo As New Comercial.LoteMinimo
    Dim TTipForm As New ToolTip
    ''' <summary>
    ''' Found by name in any nested container in SetComps, so nothing that uses the grid can run
    ''' before that.
    ''' </summary>
    Private dgDados As MeGrid.Grid
    Private caption As Galdenix.Label
    Private lineFocus As Label
    Private brVisoes As Label
    ''' <summary>
    ''' Window handles of the header's PVendaNr, Serie and RCNr boxes, taken in SetComps. Other
    ''' methods read the boxes back through Control.FromHandle.
    ''' </summary>
    Private hwnPVendaNr As IntPtr
    Private hwnSerie As IntPtr
    Private hwnRCNr As IntPtr

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Plain F1 through F11 are routed to TeclasAcao and swallowed. Alt+F4 carries the Alt bit,
        ' so its value is above Keys.F12 and it falls through to the check below.
        If keyData >= Keys.F1 And keyData < Keys.F12 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = (Keys.F4 Or Keys.Alt) Then
            MeClose(Me.Controls("MeClose"))
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function
    Private Sub TeclasAcao(ByVal Tecla As System.Windows.Forms.Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput(True)
            Case Keys.F7
                'Delete - Controlar apenas por aceeso
                If clsAcesso.Excluir = 1 Then
                    DeleteForm()
                End If

            Case Keys.F5 'uPDATE
                ' F5 saves. After a successful save, UPDateForm also clears the screen.
                UPDateForm()
            Case Keys.F11
                ' Only while a debugger is attached does F11 open ETL.Programador, with the form
                ' name written twice into its DDE control.
                If Debugger.IsAttached Then
                    Dim ETS As New ETL.Programador
                    With ETS
                        .Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                    End With
                End If
            Case Keys.F4
            Case Keys.F6
        End Select
    End Sub
    Private Function DeleteForm() As Integer
        Return 0
    End Function
    Private Function FormAcessos() As Boolean
        Dim qsUser As New QSQL.UserApl
        ' GetAcesso looks up the access row for this application, form name and user, and also
        ' fills clsAcesso.
        drAcesso = qsUser.GetAcesso(AGEClass.APLcls.APLNr, Name, AGEDeclares.EPC.UserNr, clsAcesso)

        ' True when a row came back and the Ler flag converts to True.
        Return Not drAcesso Is Nothing And CBool(clsAcesso.Ler)
    End Function
    Private Sub ReqCompra_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' On each activation the form writes its handle into the MDI's DDE control and sets the
        ' menu buttons from the access flags. The last flag is Gravar + Excluir.
        AGEMDI.DDE.Text = Me.Handle
        '
        'Libera apenas Inserir Gravar Excluir
        '
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, clsAcesso.Gravar + clsAcesso.Excluir)
        AUTIOSQL.CurDecimal(0)
    End Sub
    Private Sub ReqCompra_Load(sender As Object, e As EventArgs) Handles Me.Load
        '###############################
        '##### TESTAR PERMISSAO FORM
        '###############################
        If Not FormAcessos() Then
            ' Without read access the form closes before SetComps, so no grid or handle is ever
            ' cached.
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If

        ' If the selector setup returns False, the form also closes before SetComps runs.
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then Me.Close() : Exit Sub

        SetComps()
    End Sub
    Private Sub DG_ChangeCell(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        ' Recomputes the grid sums after any cell change. The grid is resolved from its handle.
        OGrid.Funcs.SumRowsCols(CType(Control.FromHandle(hwnd), MeGrid.Grid), nRowItens - 1)
    End Sub
    Private Sub DG_NewRow(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        ' When the row being entered is the last one, one row is appended. Example: with 26 rows
        ' (0 to 25), entering row 25 makes 27, so there is always a row below the one being
        ' edited.
        If CType(Control.FromHandle(hwnd), MeGrid.Grid).Rows.Count - 1 = e.RowIndex Then
            CType(Control.FromHandle(hwnd), MeGrid.Grid).Rows.Add(1)
        End If
        DG_ChangeCell(hwnd, e)
    End Sub
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Every grid data error is cancelled here, so no default error dialog appears for a bad
        ' cell value.
        e.Cancel = True
    End Sub
    Private Sub SetUSer()
        Dim Dialog As Control = Controls("Dialog")
        ' The current user number goes into UsuarioNr, UserCad and UserAlt alike, and then both
        ' timestamps are set.
        For Each Field In {"UsuarioNr", "UserCad", "UserAlt"}
            Dialog.Controls(Field).Text = ETL.[Global].keyUserNr
        Next
        SetDataAudit()
        Dialog = Nothing
    End Sub
    Private Sub SetDataAudit()
        Dim Dialog As Control = Controls("Dialog")
        ' Cadastrado and Atualizado both get the current time to the millisecond. VDDataEntry
        ' calls this before each save, so both fields are restamped every time.
        Dialog.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Dialog.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Dialog = Nothing
    End Sub
    Private Sub InitGrade(nRows As Integer)
        With dgDados
            .EnterLeave = False
            ' Columns come from the "grRCItens" layout; after that, ItensRows blank rows are added
            ' and the Codigo column and row 0 are frozen.
            OGrid.Funcs.XERowColumns(dgDados, "grRCItens", 1, 0)
            .Rows.Add(ItensRows)
            .Rows(0).DividerHeight = 2
            .Columns("Codigo").Frozen = True
            .Rows(0).Frozen = True
        End With

    End Sub
    Private Sub ResetGrade()
        With dgDados
            ' Clearing Modify matters because EnviaAprovacao uses it to choose between a full
            ' EditForm and a status-only update.
            .Modify = False
            .EnterLeave = False
            .Rows.Clear()
            .Rows.Add(ItensRows)
            .Rows(0).DividerHeight = 2
        End With
    End Sub
    Private Function PosProjeto(sender As TextBox, dt As DataTable) As Boolean
        ' Takes the first row of the lookup table, so the table must hold at least one row. The
        ' project description goes into the tooltip, and the number goes into the sibling
        ' ProjetoNr box.
        sender.Text = dt.Rows(0)("Projeto")
        TTipForm.SetToolTip(sender, dt.Rows(0)("DSProjeto").ToString)
        With sender.Parent
            .Controls("ProjetoNr").Text = dt.Rows(0)("ProjetoNr")
        End With
        Return True

    End Function
    Private Function EscProjeto(sender As TextBox, dgr As DataGridViewRow) As Boolean
        ' Same fill as PosProjeto, but read from the grid row chosen in the browse, using
        ' formatted cell values.
        sender.Text = dgr.Cells("Projeto").FormattedValue
        TTipForm.SetToolTip(sender, dgr.Cells("DSProjeto").FormattedValue)
        With sender.Parent
            .Controls("ProjetoNr").Text = dgr.Cells("ProjetoNr").FormattedValue
        End With
        Return True
    End Function
    Private Function PosQtde(sender As Control, dgr As DataGridViewRow) As Boolean
        ' The box text must convert to Decimal. The result is LoteMin's verdict on the row's
        ' minimum lot (LoteEMinimo) and lot multiple (LoteMultiploE).
        Dim Qty As Decimal = sender.Text
        Dim boLotMpl As Boolean = clsLoteMinimo.LoteMin(Qty, dgr.Cells("LoteEMinimo").Value, dgr.Cells("LoteMultiploE").Value)

        Return boLotMpl
    End Function
    Private Function SetComps() As Boolean

        'Setting User
        SetUSer()

        '
        'Grids
        '
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        ' The DataError handler is attached before InitGrade adds rows, so errors raised while the
        ' grid is built are also cancelled.
        AddHandler dgDados.DataError, AddressOf DG_DataError
        InitGrade(ItensRows)

        '
        'Cell
        '
        AddHandler dgDados.CellValidating, AddressOf OGrid.Funcs.CellValidating
        '
        'Controls
        '
        caption = Controls("Header").Controls("Caption")
        brVisoes = Controls("brVisoes")
        lineFocus = Controls("LineFocus")

        ' Handles are kept instead of control references; reading Handle creates the window handle
        ' if it does not exist yet.
        hwnPVendaNr = Controls("Header").Controls("PVendaNr").Handle
        hwnSerie = Controls("Header").Controls("Serie").Handle
        hwnRCNr = Controls("Header").Controls("RCNr").Handle

        '
        'DT Itens
        '
        Dim dgCols = OGrid.Funcs.SelectCols(dgDados, "insert", {".rci."})
        ' dtItens gets exactly the grid columns tagged ".rci.", so PopdtItens can copy each of its
        ' columns from the grid cell of the same name.
        dtItens = OGrid.Funcs.ColsCreateTable(dgCols, False)
        dtItens.TableName = "ReqCItem"

        ' Status 1 means a new or still-editable requisition. ReleaseCells, RemoveRow, ShowStatus
        ' and PosRCNr all test for it.
        Controls("Footer").Controls("Status").Text = 1
        Return True
    End Function
    Private Function ReleaseCells(sender As DataGridViewRow) As Boolean
        ' Returns True in four cases: no PVendaNr, a row above the item rows, a status other than
        ' 1, or an item row after the first whose previous row has no Codigo. Otherwise it returns
        ' False.
        If Control.FromHandle(hwnPVendaNr).Text = "" Then
            Return True
        End If
        'Libera continuação 20200819
        If sender.Index < nRowItens Then
            Return True
        End If
        'Libera continuação 20200819
        If Not CInt(Controls("Footer").Controls("Status").Text) = 1 Then
            Return True
        End If
        '
        'Linhs Anteriores Preenchidas
        '
        If sender.DataGridView.Rows(sender.Index - 1).Cells("Codigo").FormattedValue = "" And sender.Index > nRowItens Then
            Return True
        End If

        Return False
    End Function
    Private Function ReleaseCodigo(sender As DataGridViewRow) As Boolean
        ' Codigo has no rule of its own beyond ReleaseCells.
        If ReleaseCells(sender) Then
            Return True
        End If

        Return False
    End Function
    Private Function ReleaseProduto(sender As DataGridViewRow) As Boolean
        If ReleaseCells(sender) Then
            Return True
        End If

        ' With no Codigo, the Produto column's header tag gets its xGet elements renamed back to
        ' Get, and the cell is not held.
        If sender.Cells("Codigo").FormattedValue = "" Then
            Dim boColumn As DataGridViewColumn = sender.Cells("Produto").OwningColumn
            boColumn.HeaderCell.Tag = RenameXElement("xGet", "Get", XElement.Parse(boColumn.HeaderCell.Tag.ToString)).ToString
            Return False
        End If
        '
        'Item Inteiro
        '
        If sender.Cells("EditaDescr").Value = 1 Then
            Dim boColumn As DataGridViewColumn = sender.Cells("Produto").OwningColumn
            boColumn.HeaderCell.Tag = RenameXElement("Get", "xGet", XElement.Parse(boColumn.HeaderCell.Tag.ToString)).ToString
            Return False
        End If
        Return True
    End Function
    Private Function ReleaseQtde(sender As DataGridViewRow) As Boolean
        If ReleaseCells(sender) Then
            Return True
        End If
        '
        'Qtd Sem Produto
        '
        If sender.Cells("ProdutoNr").FormattedValue = "" Then
            Return True
        End If
        Return False
    End Function
    Private Function RenameXElement(original As String, newname As String, e As XElement) As XElement
        ' ToList takes a snapshot first, because ReplaceWith changes the tree while it is being
        ' walked. Only descendants are renamed, never e itself, and e is changed in place and
        ' returned.
        For Each el In e.Descendants(original).ToList
            Dim el2 = New XElement(newname, el.Attributes, el.Nodes)
            el.ReplaceWith(el2)
        Next
        Return e
    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        ' The Leave handler is removed before it is added, so it is attached once. Validating and
        ' Validated are added without a removal.
        RemoveHandler sender.Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler sender.Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    Private Sub CancelInput(Optional boFoco As Boolean = True)
        ' CheckExitForm runs on the focused control before anything is reset. Its returned control
        ' is re-wired at the end.
        Dim ctrlEntry As Control = CheckExitForm(Me.ActiveControl)
        ' LoadMoment runs before the grid and item table are emptied.
        OForm.ext.LoadMoment(Me, True)

        ResetGrade()
        dtItens.Rows.Clear()
        ' The cleared screen is a new requisition again (status 1), as SetComps leaves it.
        Controls("Footer").Controls("Status").Text = 1
        ' PosPVendaNr and PosRCNr pass False, so focus stays where the lookup left it.
        If boFoco Then Control.FromHandle(hwnPVendaNr).Focus()


        If Not ctrlEntry Is Nothing Then
            RestoreTextValidating(ctrlEntry)
        End If
    End Sub
    Private Function EscCodigo(sender As Control, dgr As DataGridViewRow) As Boolean
        ' ReadTable loads the product for the typed code into the current row.
        Dim boGet As Boolean = OGrid.Funcs.ReadTable(sender, dgDados)

        If boGet Then
            ' After a successful read, ITProduto is cleared so that a free description from the
            ' previous product does not carry over.
            dgDados.CurrentRow.Cells("ITProduto").Value = Nothing
        End If

        Return boGet
    End Function
    Private Function EscProduto(sender As Control, dgr As DataGridViewRow) As Boolean
        ' Codigo is set to the chosen row's code so that ReadTable, given Código's Get (Produto's own
        ' reads by name), looks up that product. If the lookup fails, the previous code is put back
        ' and the function returns False.
        Dim CurrenCod As String = dgDados.CurrentRow.Cells("Codigo").FormattedValue
        dgDados.CurrentRow.Cells("Codigo").Value = dgr.Cells("Codigo").Value
        ' The Produto editor's own tag is kept here. It is restored with xGet renamed to Get,
        ' whatever ReadTable returns.
        Dim strTag As String = sender.Tag.ToString
        sender.Tag = dgDados.Columns("Codigo").HeaderCell.Tag
        Dim boGet As Boolean = OGrid.Funcs.ReadTable(sender, dgDados)
        sender.Tag = RenameXElement("xGet", "Get", XElement.Parse(strTag)).ToString
        If Not boGet Then
            dgDados.CurrentRow.Cells("Codigo").Value = CurrenCod
            Exit Function
        End If

        ' Only on success does the Produto column header receive the restored tag, which puts its
        ' Get element back in force.
        dgDados.Columns("Produto").HeaderCell.Tag = sender.Tag.ToString()


        Return boGet

    End Function
    ''' <summary>
    ''' ChangeCell Produto
    ''' Limpa Coluna Produto
    ''' </summary>
    ''' <param name="hwnd">Handle Grid</param>
    ''' <param name="e">Args e</param>
    Private Sub VDProduto(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        OGrid.Funcs.SumRowsCols(CType(Control.FromHandle(hwnd), MeGrid.Grid), nRowItens - 1)
        ' The header tag is parsed on each change. An xGet element, set by ReleaseProduto for
        ' items with editable descriptions, means the typed value is copied into ITProduto;
        ' otherwise ITProduto is cleared.
        Dim dgColEAN14 As XElement = New XElement(XElement.Parse(dgDados.Columns("Produto").HeaderCell.Tag.ToString))
        If dgColEAN14.Element("xGet") IsNot Nothing Then
            dgDados.Rows(e.RowIndex).Cells("ITProduto").Value = dgDados.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
        Else
            dgDados.Rows(e.RowIndex).Cells("ITProduto").Value = Nothing
        End If

    End Sub
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        Dim relation As String
        ' The screen is cleared without moving focus before the order's data is filled in.
        CancelInput(False)
        relation = OForm.XETag.Attribute(sender, "relation")
        ' Selects every sibling control whose "relation" tag attribute matches the sender's, and
        ' fills them from the first row of dt.
        Dim ctrls = sender.Parent.Controls.Cast(Of Object).Select(Function(C) CType(C, Control)).Where(Function(C) OForm.XETag.Attribute(C, "relation") = relation)
        OForm.Funcs.DROfControls(ctrls, dt.Rows(0))
        Return True
    End Function
    Private Function PosRCNr(sender As TextBox, dt As DataTable) As Boolean
        CancelInput(False)
        '
        'Panels Controls
        '
        Dim Ctrls(2) As IEnumerable(Of Control)
        Dim idCtrl = 0

        For Each Pnl In {"Header", "Dialog", "Footer"}

            ' In each panel, only controls named after a column of dt are taken, in TabIndex
            ' order. Header, Dialog and Footer are then filled in that order from row 0.
            Ctrls(idCtrl) = Controls(Pnl).Controls.OfType(Of Control).
            Where(Function(Ctr) dt.Columns.Contains(Ctr.Name)).OrderBy(Function(Ctr) Ctr.TabIndex)
            idCtrl += 1
        Next
        OForm.Funcs.DROfControls(Ctrls(0).Concat(Ctrls(1)).Concat(Ctrls(2)), dt.Rows(0))

        For idCtrl = 0 To 2
            Ctrls(idCtrl) = Nothing
        Next

        With Controls("Footer")
            ' Enum.Parse accepts the status number as text. Status 2, for example, gives the name
            ' of the RCStatus member worth 2, with underscores shown as spaces.
            .Controls("DSStatus").Text = System.Enum.Parse(GetType(RCStatus), CInt(.Controls("Status").Text)).ToString.Replace("_", " ")
        End With

        If GetItens(dt.Rows(0)("PVendaNr"), dt.Rows(0)("Serie"), dt.Rows(0)("RCNr")) Then
            ' While the status is 1, only the header fields whose relation is ".ep.", ".se." or
            ' ".se.rc." are locked, and the rest stay editable. Any other status locks every text
            ' box in Header and Dialog.
            If CInt(Controls("Footer").Controls("Status").Text) = 1 Then
                For Each EditChange As Control In Controls("Header").Controls.Cast(Of Object).Select(Function(C) CType(C, Control)).
                    Where(Function(C) {".ep.", ".se.", ".se.rc."}.Contains(OForm.XETag.Attribute(C, "relation")))
                    EditChange.Enabled = False
                Next

            Else
                For Each EditChange As TextBox In Controls("Header").Controls.OfType(Of TextBox)
                    EditChange.Enabled = False
                Next
                For Each EditChange As TextBox In Controls("Dialog").Controls.OfType(Of TextBox)
                    EditChange.Enabled = False
                Next
            End If
            Controls("Botoeira").Controls("Imprimir").Enabled = True
            Return True
        Else
            ' If the items cannot be loaded, the screen is cleared again with focus, and the
            ' lookup reports failure.
            CancelInput()
            Return False
        End If

    End Function
    Private Function GetItens(Empresa As Integer, Serie As String, RC As Decimal) As Boolean
        Dim XDG As XElement
        Dim XGet As XElement
        Dim strGet As String()
        Dim SQLParametros As New List(Of SqlClient.SqlParameter)

        '******************************
        '*** Carregando Conexão SQL
        '******************************
        XDG = XElement.Parse(dgDados.Tag)
        ' The query text comes from DBSQL.Funcs.GetQuery, using the form name and the query and
        ' number attributes of the Get element in the grid's Tag. An empty first entry means there
        ' is no query, and the method returns False.
        XGet = XDG.Element("Get")
        strGet = DBSQL.Funcs.GetQuery(Name, XGet.@query, XGet.@number)
        If strGet(0) = "" Then Return False
        '******************************
        '*** Carregando Params Sql Get
        '******************************
        SQLParametros.Add(New SqlClient.SqlParameter("@PVendaNr", Empresa))
        SQLParametros.Add(New SqlClient.SqlParameter("@Serie", Serie))
        SQLParametros.Add(New SqlClient.SqlParameter("@RCNr", RC))

        '******************************
        '*** New DataTable
        '*** Adapter_REQCOMPRA
        '******************************

        Dim Dt As New DataTable
        Using Adapter_REQCOMPRA As New SqlClient.SqlDataAdapter(strGet(0), ETL.[Global].SQLConnect)

            '******************************
            '*** Fill Dt
            '******************************
            Adapter_REQCOMPRA.SelectCommand.Parameters.AddRange(SQLParametros.ToArray)
            Adapter_REQCOMPRA.Fill(Dt)
        End Using

        '**********************************************
        '*** Make_Table_Itens()
        '**********************************************
        With dgDados
            ' The grid is rebuilt the same way InitGrade builds it, so it starts with ItensRows
            ' blank rows and the same frozen column and row.
            .Rows.Clear()
            .Rows.Add(ItensRows)
            .Rows(0).DividerHeight = 2
            'Linha Fixa no grid 
            .Columns("Codigo").Frozen = True
            .Rows(0).Frozen = True
        End With

        '
        'PopGridIten
        '
        Dim ritens As Integer = nRowItens
        With Dt
            Dim rwsItens = .Rows
            Dim rwsCols = .Columns
            Dim dgRows = dgDados.Rows
            Dim rows = rwsItens.Count
            Dim rowsdg = dgDados.Rows.Count
            ' Rows are added so that a blank row stays below the last item: the save stops at it.
            If rowsdg <= nRowItens + rows Then dgDados.Rows.Add(nRowItens + rows + 1 - rowsdg)
            For Each rw As DataRow In rwsItens
                For Each col As DataColumn In rwsCols
                    ' Each result column is written to the grid column of the same name, so every
                    ' column the query returns must exist in the grid.
                    dgRows(ritens).Cells(col.ColumnName).Value = rw(col)
                Next
                ritens += 1
            Next
        End With
        ShowStatus()
        OGrid.Funcs.SumRowsCols(dgDados, nRowItens - 1)

        ' An empty result still returns True and leaves only blank item rows.
        Return True
    End Function
    Private Sub ShowStatus()
        With Controls("Footer")
            .Controls("DSStatus").Text = System.Enum.Parse(GetType(RCStatus), CInt(.Controls("Status").Text)).ToString.Replace("_", " ")
        End With
        ' Iniciar is enabled only while the status is 1.
        Controls("Botoeira").Controls("Iniciar").Enabled = CInt(Controls("Footer").Controls("Status").Text) = 1

    End Sub
    Private Function PreEmitidoem(sender As Control) As Boolean
        If sender.Text = "" Then
            Dim XOutFormat As New XElement(XElement.Parse(sender.Tag))
            ' An empty box gets the current time in the tag's "format" pattern, with the tag's
            ' "unformat" text removed from the result.
            sender.Text = Now.ToString(XOutFormat.Attribute("format").Value).Replace(XOutFormat.Attribute("unformat").Value, "")
        End If
        Return True
    End Function
    Private Function PosEmitidoEm(sender As TextBox) As Boolean
        If sender.Text = "" Then
            Return True
        End If
        ' An empty date passes. A filled one may not be later than today, nor later than
        ' PrevisaoEntrega when that is filled.
        If ComparaData(sender.Text, Now.ToShortDateString, ">") Then
            MessageBox.Show(String.Format("Emissão não deve ser maior que Hoje({0})", Now.ToShortDateString), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        If Controls("Dialog").Controls("PrevisaoEntrega").Text = "" Then
            Return True
        End If
        If ComparaData(sender.Text, Controls("Dialog").Controls("PrevisaoEntrega").Text, ">") Then
            MessageBox.Show("Emissão não deve ser maior que Previsão Entrega", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        Return True
    End Function
    Private Function PosPrevisaoEntrega(sender As TextBox) As Boolean
        If sender.Text = "" Then
            Return True
        End If
        If Controls("Dialog").Controls("EmitidoEm").Text = "" Then
            Return True
        End If
        ' Accepts an empty date, or an empty EmitidoEm. Otherwise the delivery forecast may not be
        ' earlier than the issue date.
        If ComparaData(sender.Text, Controls("Dialog").Controls("EmitidoEm").Text, "<") Then
            MessageBox.Show("Previsão Entrega não deve ser menor que Emissão ", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function
    Private Function PrePedido(sender As TextBox) As Boolean

        ' VDDataEntry makes the same Preserie call before every save.
        Return Pedidos.Preserie(Control.FromHandle(hwnSerie), "ReqCompra")

    End Function

    Private Function UPDateForm(Optional boCancel As Boolean = True) As Boolean
        Me.Cursor = Cursors.WaitCursor
        Dim MexStr As ValueTuple(Of Boolean, String, String) = New ValueTuple(Of Boolean, String, String)(False, "", "")
        ' VDDataEntry sets the cursor back to default itself, so this early return leaves no wait
        ' cursor.
        If Not VDDataEntry() Then
            Return False
        End If

        ' An empty RCNr means the requisition was never saved, so it is inserted and gets a
        ' number; otherwise it is updated.
        If Control.FromHandle(hwnRCNr).Text = "" Then
            MexStr = InsertForm()
        Else
            MexStr = EditForm()
        End If

        Me.Cursor = Cursors.Default
        If MexStr.Item2 <> "" Then MessageBox.Show(MexStr.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        ' When the result carries log text, that text is logged together with the user message.
        If MexStr.Item3 <> "" Then AGESaveLog(String.Format("{0} - {1}", Me.Name, "UPDateForm"), MexStr.Item2, MexStr.Item3)
        If boCancel Then
            ' Only a successful save clears the screen, and only when boCancel is True.
            If MexStr.Item1 Then CancelInput()
        End If
        Control.FromHandle(hwnPVendaNr).Focus()

        Return MexStr.Item1

    End Function
    Private Function EditForm() As ValueTuple(Of Boolean, String, String)
        Dim WasUpdate = New ValueTuple(Of Integer, String, String)(0, "", "")

        ' Header controls tagged ".rc-" build the WHERE clause. The ".rc." controls in Header and
        ' Footer, plus Dialog's ".rc." and ".u+", build the SET list. All of them supply
        ' parameters.
        Dim clause_Ctls_Tag As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls("Header").Controls.OfType(Of Control), "insert", {".rc-"})
        Dim clause_set_Ctls_Tag As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls("Header").Controls.OfType(Of Control), "insert", {".rc."})
        Dim dialog_Ctls_Tag As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls("Dialog").Controls.OfType(Of Control), "insert", {".rc.", ".u+"})
        Dim footer_Ctls_Tag As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls("Footer").Controls.OfType(Of Control), "insert", {".rc."})

        Dim ls_Parametros As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.HandlesParameters(clause_Ctls_Tag.Concat(clause_set_Ctls_Tag).Concat(dialog_Ctls_Tag).Concat(footer_Ctls_Tag), ls_Parametros)

        Dim upHeader As String = AGEControls.QryUpdate("ReqCompra", clause_set_Ctls_Tag.Concat(dialog_Ctls_Tag).Concat(footer_Ctls_Tag), clause_Ctls_Tag)

        clause_Ctls_Tag.Clear()
        clause_set_Ctls_Tag.Clear()
        dialog_Ctls_Tag.Clear()
        footer_Ctls_Tag.Clear()
        ' Items end at the first row at or after nRowItens with no ProdutoNr, or at the grid's end
        ' when every row has one; rows after a gap are not saved. Example: items in rows 1 to 3 and
        ' row 4 blank give xRow = 4. PopdtItens(3) then numbers Items 1 to 3, and the DELETE removes
        ' Item >= 4, which drops lines left over from a longer earlier version.
        Dim xRow = (From r As DataGridViewRow In dgDados.Rows.Cast(Of Object).Select(Function(r) CType(r, DataGridViewRow))
                    Where r.Index >= nRowItens And r.Cells("ProdutoNr").FormattedValue = "" Select r.Index).DefaultIfEmpty(dgDados.Rows.Count).First
        PopdtItens(xRow - 1)

        ls_Parametros.Add(New SqlClient.SqlParameter("@XmlData", SqlDbType.Xml))
        ' dtItens, as refilled by PopdtItens, is sent as one XML parameter for the item
        ' statements.
        ls_Parametros(ls_Parametros.Count - 1).Value = AGETables.InitTables.CreateXmlSql("ReqCItem", dtItens.Rows, dtItens.Columns)

        ' Items are matched on Serie, RCNr and Item. Because PopdtItens renumbers Items from 1 on
        ' each save, a line's Item number follows its grid position.
        Dim upItens_XmlMerge = "Target.Serie=Source.Serie AND Target.RCNr=Source.RCNr And Target.Item=Source.Item"
        Dim upItens = AGETables.PopTables.XMLMerge("ReqCItem", dtItens.Columns, upItens_XmlMerge)
        ' xRow is written into the text itself, while @Serie and @RCNr must come from the
        ' parameters built from the tagged controls.
        Dim upItens_Remove = $"Delete From ReqCItem Where Serie=@Serie And RCNr=@RCNr And Item>={xRow}"

        ' Header update, item merge and delete go out as one batch. A nonzero Item1 becomes True
        ' in the returned tuple.
        WasUpdate = AGETables.PopTables.BulkUpdateHeaderDetail($"{upHeader};{vbCr}{upItens}{upItens_Remove};", ls_Parametros)
        upHeader = ""
        upItens = ""
        ls_Parametros.Clear()

        Return New ValueTuple(Of Boolean, String, String)(WasUpdate.Item1, WasUpdate.Item2, WasUpdate.Item3)
    End Function
    Private Function InsertForm() As ValueTuple(Of Boolean, String, String)
        Dim WasInsert = New ValueTuple(Of Integer, String, String)(0, "", "")
        Dim clause_Parametros As New List(Of SqlClient.SqlParameter)

        'Qry Incremeta
        Dim qryContador As String = DBSQL.Funcs.BulkQueryContadores("@RCNr", {"@Empresa", "@DocSerie", "@Doc", "@Contar"}, {0, Control.FromHandle(hwnSerie).Text, "ReqCompra", 1}, clause_Parametros)

        ' For insert, the header's key fields (".rc-") join its ".rc." fields. Dialog contributes
        ' ".rc." and ".u-", and Footer ".rc.".
        Dim clause_Ctls_Tag As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls("Header").Controls.OfType(Of Control), "insert", {".rc.", ".rc-"})
        Dim clause_set_Ctls_Tag As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls("Dialog").Controls.OfType(Of Control), "insert", {".rc.", ".u-"})
        Dim footer_Ctls_Tag As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls("Footer").Controls.OfType(Of Control), "insert", {".rc."})

        DBSQL.Funcs.HandlesParameters(clause_Ctls_Tag.Concat(clause_set_Ctls_Tag).Concat(footer_Ctls_Tag), clause_Parametros)

        'Qry Insert
        Dim upHeader As String = AGEControls.QryInsert("ReqCompra", clause_Ctls_Tag.Concat(clause_set_Ctls_Tag).Concat(footer_Ctls_Tag))

        clause_Ctls_Tag.Clear()
        clause_set_Ctls_Tag.Clear()
        footer_Ctls_Tag.Clear()
        Dim xRow = (From r As DataGridViewRow In dgDados.Rows.Cast(Of Object).Select(Function(r) CType(r, DataGridViewRow))
                    Where r.Index >= nRowItens And r.Cells("ProdutoNr").FormattedValue = "" Select r.Index).DefaultIfEmpty(dgDados.Rows.Count).First
        PopdtItens(xRow - 1)

        Dim strSql As New System.Text.StringBuilder(1024)
        With strSql
            .AppendLine($"{qryContador}")
            ' The header is inserted only when the counter statement touched a row. The batch then
            ' returns the new number as Contador; otherwise it returns a text message in the same
            ' column.
            .AppendLine("If @@ROWCOUNT>0 Begin")
            .AppendLine($"{upHeader}")
            .AppendLine($"Select @RCNr as Contador{vbCr}end")
            .AppendLine("else Begin Select concat('Não foi possível contar',@Doc) as Contador end")
        End With


        With Controls("Header")
            ' The RCNr control and dtItens go with the batch, so the header and its items are
            ' written by a single call.
            WasInsert = AGETables.PopTables.BulkInsertCountHeaderDetail(strSql.ToString, clause_Parametros, .Controls("RCNr"), dtItens)
            With Controls("Header")
                If WasInsert.Item1 > 0 Then
                    ' The success message reads Serie and RCNr from the header after the call.
                    WasInsert.Item2 = $"Requisição inserida com o número {.Controls("Serie").Text}-{.Controls("RCNr").Text}"
                End If
            End With
        End With

        clause_Parametros.Clear()
        Return New ValueTuple(Of Boolean, String, String)(WasInsert.Item1, WasInsert.Item2, WasInsert.Item3)
    End Function
    Private Sub PopdtItens(lastRow As Integer)
        dtItens.Rows.Clear()
        Dim Generator As Integer = 1
        ' Example with nRowItens 1 and lastRow 3: rows 1 to 3 get Items 1, 2 and 3. When lastRow
        ' is below nRowItens the loop does not run, and dtItens stays empty.
        For row = nRowItens To lastRow
            With Me.Controls("Header")
                ' Serie, RCNr and Item are written into the grid row first, so the copy below
                ' picks them up with the other columns.
                dgDados.Rows(row).Cells("Serie").Value = .Controls("Serie").Text
                dgDados.Rows(row).Cells("RCNr").Value = OForm.XETag.DbValue(.Controls("RCNr"))
            End With
            dgDados.Rows(row).Cells("Item").Value = Generator
            Dim rw As DataRow = dtItens.NewRow
            For Each Col As DataColumn In dtItens.Columns
                ' Each value goes through DBCellValue, looked up by column name.
                rw(Col.ColumnName) = OGrid.XECol.DBCellValue(dgDados.Rows(row).Cells(Col.ColumnName))
            Next
            dtItens.Rows.Add(rw)
            Generator += 1
        Next
    End Sub
    Private Function UpdateStatus() As ValueTuple(Of Boolean, String, String)
        Dim WasUpdate = New ValueTuple(Of Integer, String, String)(0, "", "")
        ' The status is written into the SQL text as an integer, so the Status text must convert
        ' to a number.
        Dim RCStatus As Integer = Controls("Footer").Controls("Status").Text

        ' Header ".rc-" fields supply @Serie and @RCNr, and Dialog ".u+" fields supply @UserAlt
        ' and @Atualizado.
        Dim clause_Ctls_Tag As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls("Header").Controls.OfType(Of Control), "insert", {".rc-"})
        Dim clause_set_Ctls_Tag As List(Of IntPtr) = OForm.Controls.HandlesListControls(Controls("Dialog").Controls.OfType(Of Control), "insert", {".u+"})

        Dim ls_Parametros As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.HandlesParameters(clause_Ctls_Tag.Concat(clause_set_Ctls_Tag), ls_Parametros)
        Dim upHeader = $"Update ReqCompra Set Status={RCStatus},UserAlt=@UserAlt,Atualizado=@Atualizado Where Serie=@Serie And RCNr=@RCNr"

        WasUpdate = AGETables.PopTables.UpdateTableSql(upHeader, ls_Parametros)
        Return New ValueTuple(Of Boolean, String, String)(WasUpdate.Item1, WasUpdate.Item2, WasUpdate.Item3)
    End Function
    Private Function ShowBrowse(sender As Control) As Boolean
        ' The browse layout comes from the GridStyle label's tag.
        Dim strXRowsBrw As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Using dgInBrowse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
            dgInBrowse.ShowBrowse(sender, strXRowsBrw, Nothing)
        End Using

        ' The browse's outcome is read back from this form's own Tag: its choice attribute must be
        ' "true".
        Dim rtBrowse As New XElement(XElement.Parse(Me.Tag.ToString))
        Return (rtBrowse.Attribute("choice").Value = "true")
    End Function
    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean

        Dim strXRowsBrw As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        ' Same as ShowBrowse, but for a grid cell editor. The result comes back through the
        ' function name.
        OGrid.Funcs.ShowBrowse(sender, strXRowsBrw, Nothing)

        'Tag SetFocus No_CodigoExit
        Dim rtBrowse As New XElement(XElement.Parse(Me.Tag.ToString))
        ShowCellBrowse = (rtBrowse.Attribute("choice").Value = "true")

    End Function
    Private Function VDActiveControl() As Boolean
        Dim boPass As Boolean = True
        If Me.ActiveControl Is Nothing Then Return boPass
        '
        'TextBox
        '
        If Me.ActiveControl.GetType Is GetType(TextBox) Then
            boPass = OForm.Funcs.VDActiveControl(Me.ActiveControl)
            If boPass Then
                Noticia.SetError(Me.ActiveControl, "")
            Else
                ' On failure the box text is put back from its "tag" attribute.
                Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
            End If
        End If
        Return boPass
    End Function
    Private Function VDDataEntry() As Boolean
        Dim boReturn As Boolean
        If Not DBSQL.Funcs.CheckConnect() Then Return False

        '************************************
        '*** Verifica campos Obrigatórios
        '************************************

        boReturn = False
        Me.Cursor = Cursors.WaitCursor

        SetDataAudit()
        ' Preserie runs before the RCNr error is read, so any message it leaves on RCNr is also
        ' seen.
        Pedidos.Preserie(Control.FromHandle(hwnSerie), "ReqCompra")

        Dim Mex As String = Noticia.GetError(Control.FromHandle(hwnRCNr))

        ' The checks run in order and stop at the first failure. A failing branch with no body
        ' shows its own feedback.
        If Not VDActiveControl() Then
        ElseIf Mex <> "" Then
            MessageBox.Show(Mex, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf ExistNullValue() Then
        ElseIf dgDados.Rows(nRowItens).Cells("ProdutoNr").FormattedValue = "" Then
            MessageBox.Show("Necessário informar ao menos 1 Produto", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            dgDados.Focus()
        Else
            boReturn = True
        End If

        Me.Cursor = Cursors.Default
        Return boReturn

    End Function
    Private Function IsNullValue(c As Control) As Boolean
        ' A required field is a TextBox or Label whose nullvalue attribute is "0" and whose text
        ' is empty.
        Return ((TypeOf c Is TextBox OrElse TypeOf c Is Label) AndAlso
               OForm.XETag.Attribute(c, "nullvalue") = "0" AndAlso String.IsNullOrEmpty(c.Text))
    End Function
    Private Function ExistNullValue() As Boolean
        Dim ctrlnull As New Control
        Dim boFound As Boolean
        Dim Pnl As Panel
        ' Header is searched before Dialog, and the first empty required control in collection
        ' order is reported and focused. Footer is not checked.
        For Each pname In {"Header", "Dialog"}
            Pnl = Controls(pname)
            ctrlnull = Pnl.Controls.Cast(Of Control).FirstOrDefault(Function(c) IsNullValue(c))
            boFound = (ctrlnull IsNot Nothing)
            If boFound Then Exit For
        Next
        If boFound Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(ctrlnull), MessageBoxButtons.OK, MessageBoxIcon.None)
            SetFocusFound(ctrlnull)
        End If
        Return boFound
    End Function
    Private Function EnviaAprovacao(sender As Galdenix.Button) As Boolean
        If Not VDDataEntry() Then Return False

        If MessageBox.Show("Confirma envio para aprovação?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then Return False
        Me.Cursor = Cursors.WaitCursor
        Dim WasUpdate = New ValueTuple(Of Integer, String, String)(0, "", "")

        With Controls("Header")
            ' Status 2 is set before saving, so the insert, edit or status update writes it.
            Controls("Footer").Controls("Status").Text = 2
            If .Controls("RCNr").Text = "" Then
                Dim MexStr As ValueTuple(Of Boolean, String, String) = InsertForm()
                ' True converts to -1 here, which is nonzero, so the test below counts it as
                ' success.
                WasUpdate = New ValueTuple(Of Integer, String, String)(MexStr.Item1, MexStr.Item2, MexStr.Item3)

            Else
                ' A saved requisition with unchanged items gets only the status update; changed
                ' items need the full EditForm.
                If dgDados.Modify Then
                    Dim MexStr As ValueTuple(Of Boolean, String, String) = EditForm()
                    WasUpdate = New ValueTuple(Of Integer, String, String)(MexStr.Item1, MexStr.Item2, MexStr.Item3)
                Else
                    Dim MexStr As ValueTuple(Of Boolean, String, String) = UpdateStatus()
                    WasUpdate = New ValueTuple(Of Integer, String, String)(MexStr.Item1, MexStr.Item2, MexStr.Item3)
                End If
            End If
        End With

        If WasUpdate.Item1 = 0 Then
            ' On failure the status goes back to 1 and the footer shows it again.
            Controls("Footer").Controls("Status").Text = 1
            ShowStatus()
            If WasUpdate.Item2 <> "" Then MessageBox.Show(WasUpdate.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            If WasUpdate.Item3 <> "" Then AGESaveLog(String.Format("{0} - {1}", Me.Name, "EnviaAprovacao"), WasUpdate.Item2, WasUpdate.Item3)
        Else
            ' On success the screen is cleared without moving focus.
            CancelInput(False)
        End If

        Me.Cursor = Cursors.Default
        Return WasUpdate.Item1
    End Function
    Private Sub RemoveRow(dgr As DataGridViewRow)
        '
        'Linha em Branco
        '
        ' Blank rows are ignored, and rows can only be removed while the status is 1.
        If dgr.Cells("ProdutoNr").FormattedValue = "" Then
            Exit Sub
        End If
        '
        'Linha cabeçalho não Inicializado
        '
        If Not CInt(Controls("Footer").Controls("Status").Text) = 1 Then
            Exit Sub
        End If
        '
        'Confirm DELETE
        '
        If MessageBox.Show($"Confirma exclusão do Código {dgr.Cells("Codigo").FormattedValue}{vbCr}Produto {dgr.Cells("Produto").FormattedValue}",
                                      Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                                      MessageBoxDefaultButton.Button2) = DialogResult.No Then
            Exit Sub
        End If
        '
        'Remove a Linha
        '
        dgDados.Rows.Remove(dgr)
        ' A row is appended for each one removed, so the row count stays the same; the totals are
        ' then recomputed.
        dgDados.Rows.Add()
        OGrid.Funcs.SumRowsCols(dgDados, nRowItens - 1)

    End Sub
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ' Closing runs the same CheckExitForm step as CancelInput on the focused control.
        CheckExitForm(Me.ActiveControl)

        Me.Close()
        Return True
    End Function
    Private Sub ReqCompra_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' The form's query is released before the visual resources.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Me.BackgroundImage = Nothing
        For Each p As Panel In Me.Controls.OfType(Of Panel)
            p.BackgroundImage = Nothing
        Next
        ' This empties the system clipboard.
        My.Computer.Clipboard.Clear()
        Noticia.Clear()
        dtItens.Dispose()
        TTipForm = Nothing
        clsAcesso = Nothing
        clsLoteMinimo = Nothing
        calcs = Nothing
        hwnPVendaNr = Nothing
        hwnSerie = Nothing
        hwnRCNr = Nothing
        ' All menu buttons are turned off, so none stays enabled for a closed form.
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)

        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
End Class
