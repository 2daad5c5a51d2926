' Lets a user pick filters, grouping and a view, then runs a purchase-order query stored in the
' database and shows the rows in a data grid, with a matching header grid above it for totals and
' spanned column titles. A view button calls GetPesquisa. It builds a key from the view, the
' filled filters, the grouping and the status, then fetches the query text, its parameter controls
' and a JSON layout (clsPesquisa). It runs the query into dtPesquisa and rebuilds both grids from
' that layout. dtPesquisa, clsPesquisa, curVisao and the two grids are the state that later
' actions read: filtering, sorting, totals, charts, Excel export, label printing, status changes
' and copying products into open order forms. CallMetodos, FormsMetodo and afterclick tags invoke
' private methods by name through reflection, so renaming such a method breaks its caller without
' a compile error.
Imports AGEClass
Imports AGE.QSQL
Imports System.Data.SqlClient
Imports System.Globalization
Imports Galdenix
Imports LandeDor
Imports MeGrid
Imports OGrid

Public Class GestaoCompras
    ''' <summary>
    ''' Last horizontal scroll position of FGrade; each new position is compared with it to set
    ''' keyDirection.
    ''' </summary>
    Private lastScrollValue As Integer = 0
    ''' <summary>
    ''' Which way the user last moved, set from horizontal scrolling or from any key pressed on
    ''' either grid; HeaderCellPaint uses Right or Left to decide which way to scroll the header.
    ''' </summary>
    Private keyDirection As Keys = Keys.Right
    ''' <summary>
    ''' Width of the clsPesquisa.colresize column as first laid out. It is reset to 0 by each search
    ''' so AjustedgHeader captures it once, and ResizeCol then sets the column to this width minus
    ''' any vertical scroll bar.
    ''' </summary>
    Private WColResize As Integer = 0
    ''' <summary>
    ''' Title label above the grids; its parent's starting height is saved in its Tag as
    ''' defaultvalue on load and restored by each search before being trimmed.
    ''' </summary>
    Dim HGrade As Label
    ''' <summary>
    ''' View button of the last search that reached the layout stage; Response reruns it,
    ''' ExportExcel reads its wks attribute and SpanColumns chooses its totals by its name.
    ''' </summary>
    Dim curVisao As Button
    ''' <summary>
    ''' Row index saved when FilterTable applies a filter, so clearing the filter puts the cursor
    ''' back on it.
    ''' </summary>
    Dim nRowSelect As Integer = 0
    ''' <summary>
    ''' Export folder for Excel, read from parameter 4100 in GetParametros.
    ''' </summary>
    Dim pathExcel As String = ""
    ''' <summary>
    ''' Key of the current search as built in GetPesquisa, such as 3_2_5M; it also goes into report
    ''' arguments and is saved by ResetPesquisa.
    ''' </summary>
    Dim nPesquisa As String = ""
    ''' <summary>
    ''' Rows of the current search, bound to FGrade; its DefaultView carries the filter and sort
    ''' used by FilterTable and SortTable.
    ''' </summary>
    Dim dtPesquisa As New DataTable
    ''' <summary>
    ''' Access row for this user and form; any of its columns named like a Botoeira button decides
    ''' whether that button is enabled after a search.
    ''' </summary>
    Dim drAcesso As DataRow
    Dim drPersonal As DataRow
    ''' <summary>
    ''' Single row, holding a label number and its final query, built by EscEtiqueta and read back
    ''' by CargaETQ.
    ''' </summary>
    Dim dtEtiqueta As New DataTable
    Dim clsAcesso As New AGEClass.Acessocls
    Dim TTForm As ToolTip
    ''' <summary>
    ''' Layout settings of the current search (header, colspan, rowtotal, fixedcol, botoeira and the
    ''' rest), replaced from the JSONParam of each search.
    ''' </summary>
    Dim clsPesquisa = New AGEClass.AGEPesquisa
    ''' <summary>
    ''' Supplies QueryModel, the lookup query whose :Consulta: and :Numero: markers GetPesquisa
    ''' fills with the form name and the search key.
    ''' </summary>
    Dim clsQuery As New AGEQuery
    Dim FGrade As Grid
    Dim dgHeader As Grid
    ''' <summary>
    ''' Excel layout element; SpanColumns sets it from the layout's Excel element, and ExportExcel
    ''' replaces it with one built in code.
    ''' </summary>
    Dim xeExcel As XElement
    ''' <summary>
    ''' Chart data for the current search; each search replaces it with an empty set, so IChart
    ''' rebuilds the charts on their next use.
    ''' </summary>
    Dim dsChart As New DataSet

    ''' <summary>
    ''' Adds one extended window style bit to the creation parameters of the form's window; the base
    ''' value is kept and the bit is ORed in, so the other styles stay as the base class set them.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Dim createParam As CreateParams = MyBase.CreateParams
            createParam.ExStyle = createParam.ExStyle Or 33554432
            Return createParam
        End Get
    End Property

    ''' <summary>
    ''' F1 to F11 pressed without modifiers go to TeclasAcao and are marked handled, so the focused
    ''' control never sees them; F2 and F4 to F10 are therefore swallowed with no action. Shift,
    ''' Ctrl or Alt add high bits that push keyData above F11, so those combinations fall through to
    ''' the base class, as do Back and every other key.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case True
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    ''' <summary>
    ''' F1 opens an online help search for the form's title, with spaces turned into '+' for the
    ''' query string. F3 resets the form. F11 acts only while a debugger is attached: it creates a
    ''' Programador form and writes this form's name twice, comma-separated, into its DDE control.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim Programador As New ETL.Programador
                    Programador.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub

    ''' <summary>
    ''' DataGridView rejects a total FillWeight above 65535, and the default of 100 per column would
    ''' pass that once a pivot result has enough columns, so each new column gets a weight of 1.
    ''' </summary>
    Private Sub FGrade_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub

    ''' <summary>
    ''' Same weight rule for the header grid, which receives a clone of every data column.
    ''' </summary>
    Private Sub dgHeader_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub

    Private Sub dgHeader_LostFocus(sender As Object, e As EventArgs)
        dgHeader.ClearSelection()
    End Sub

    ''' <summary>
    ''' Returns the form to its empty state. EnterLeave is turned off on both grids before they are
    ''' emptied, and only GetPesquisa turns it back on after rebuilding them. The row filter is
    ''' cleared so it does not carry over to the next result, and FGrade is unbound before
    ''' Rows.Clear because the rows of a bound grid cannot be cleared.
    ''' </summary>
    Private Sub CancelInput()
        Controls("Header").Controls("PVendaNr").Focus()
        FGrade.EnterLeave = False
        dgHeader.EnterLeave = False
        OForm.ext.LoadMoment(Me, True)
        dtPesquisa.DefaultView.RowFilter = ""
        dtPesquisa.Clear()
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        dgHeader.Rows.Clear()
        HGrade.Text = "Gestão de Compras"
    End Sub

    ''' <summary>
    ''' Opens the shared browse dialog for sender, with the grid style held in the GridStyle label's
    ''' Tag and no table. The dialog reports through sender.Tag, so the Tag is parsed again after
    ''' the dialog closes, and the result is True only when its Browse element has choice='true'.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim XEGridStyle = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Dim browseclass As New ETL.ETLBrowse
        browseclass.ShowInTaskbar = False
        browseclass.ShowBrowse(sender, XEGridStyle, Nothing)
        browseclass.Dispose()
        Dim xe = New XElement(XElement.Parse(sender.Tag.ToString))
        Return xe.Element("Browse").Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Closes the form and returns True, matching the Boolean signature of the other button
    ''' actions.
    ''' </summary>
    Private Function MeClose(sender As Button) As Boolean
        Me.Close()
        Return True
    End Function

    ''' <summary>
    ''' On each activation the form publishes its window handle as text in AGEMDI.DDE, sets the menu
    ''' button flags with only the third one on, and reapplies CurDecimal(1) as SetComps does on
    ''' load.
    ''' </summary>
    Private Sub GestaoCompras_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
        AUTIOSQL.CurDecimal(1)
    End Sub

    ''' <summary>
    ''' Unregisters the form's query entry, drops the tool tip and the result table, clears all menu
    ''' flags and disposes the form before ExitForm runs.
    ''' </summary>
    Private Sub GestaoCompras_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        TTForm = Nothing
        dtPesquisa = Nothing
        Me.BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' Loads the user's access row for this application and form into drAcesso; Nothing means no
    ''' access, and the Load handler then closes the form before any control is set up.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim qPersonal = New QSQL.UserApl
        drAcesso = qPersonal.GetAcesso(APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)
        If drAcesso Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Setup order matters: access is checked first, then XESeletor and SetComps run, and only
    ''' after both succeed are the grids found by name (Find with True searches nested containers)
    ''' and their handlers attached; any failure closes the form. These handlers are attached once
    ''' per form instance, while GetPesquisa removes and re-adds only the header's CellPainting
    ''' handler.
    ''' </summary>
    Private Sub GestaoCompras_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '20230807
        '08:43
        If Not FormAcessos() Then
            Me.Close()
            Exit Sub
        End If
        If OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then
            If SetComps() Then
                OForm.ext.ClassInit(clsPesquisa)
                FGrade = CType(Me.Controls.Find("dgDados", True).FirstOrDefault, Grid)
                dgHeader = CType(Me.Controls.Find("dgHeader", True).FirstOrDefault, Grid)
                AddHandler dgHeader.KeyDown, AddressOf DG_KeyDown
                AddHandler dgHeader.LostFocus, AddressOf DG_LostFocus
                AddHandler dgHeader.ColumnAdded, AddressOf dgHeader_ColumnAdded
                ' The filler next to the header grid takes the default control colour.
                dgHeader.Parent.Controls("BorderHeader").BackColor = DefaultBackColor
                GridHelper.GetSetGridSyncDown(Controls("Result"))
                AddHandler FGrade.KeyDown, AddressOf DG_KeyDown
                AddHandler FGrade.Scroll, AddressOf FGrade_Scroll
                AddHandler FGrade.ColumnAdded, AddressOf FGrade_ColumnAdded
                AddHandler FGrade.DataBindingComplete, AddressOf FGrade_DataBindingComplete
                HGrade = CType(Me.Controls.Find("HGrade", True).FirstOrDefault, Label)
                ' The title panel's starting height is stored as defaultvalue so that each search
                ' can restore it before fitting it to the rows.
                OForm.XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)
                Dim IControles = Controls("Dialog").Controls("Pesquisas")
                ' Each check list in the Pesquisas panel gets focus handlers that highlight its
                ' first item on entry and clear the highlight on exit.
                For Each CBLX As CheckedListBox In IControles.Controls.OfType(Of CheckedListBox)()
                    AddHandler CBLX.LostFocus, AddressOf CheckListLost
                    AddHandler CBLX.Leave, AddressOf CheckListLeave
                    AddHandler CBLX.GotFocus, AddressOf CheckListFocus
                Next
                IControles = Nothing
            Else
                Me.Close()
            End If
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Clears only the highlighted item; checked items stay checked, so the chosen filter is kept.
    ''' </summary>
    Private Sub CheckListLeave(sender As Object, e As EventArgs)
        Dim oCBL As CheckedListBox = CType(sender, CheckedListBox)
        oCBL.SelectedIndex = -1
        oCBL = Nothing
    End Sub

    Private Sub CheckListLost(sender As Object, e As EventArgs)
        Dim oCBL As CheckedListBox = CType(sender, CheckedListBox)
        oCBL.SelectedIndex = -1
        Dim sCBL As Control = CType(sender, Control)
        oCBL = Nothing
    End Sub

    Private Sub CheckListFocus(sender As Object, e As EventArgs)
        Dim oCBL As CheckedListBox = CType(sender, CheckedListBox)
        ' Selecting the first item on focus lets the keyboard work straight away (an empty list,
        ' with no order of any operation yet, has none). Leave and LostFocus clear it again so no
        ' item stays highlighted.
        If oCBL.Items.Count > 0 Then oCBL.SelectedIndex = 0
        oCBL = Nothing
    End Sub

    ''' <summary>
    ''' Shows the Dialog sub-panel named by the Tag's active attribute and hides every panel named
    ''' by an attribute of its Deactive elements, so a Tag like &lt;t
    ''' active='Pesquisas'&gt;&lt;Deactive Filtros=''/&gt;&lt;/t&gt; swaps one panel for another.
    ''' The Barra marker then moves to one pixel right of the button's left edge to mark the open
    ''' tab.
    ''' </summary>
    Private Function ShowCriterio(sender As Button) As Boolean
        'Botão exibe Painel
        Dim xe = New XElement(XElement.Parse(CType(sender, Control).Tag))
        Dim oControl = Me.Controls("Dialog")
        oControl.Controls(xe.@active).Visible = True
        For Each xA In xe.Elements("Deactive").Attributes
            oControl.Controls(xA.Name.ToString).Visible = False
        Next
        oControl = Nothing
        'Botão move Barra
        Dim oBotoes = CType(sender, Control).Parent
        oBotoes.Controls("Barra").Left = CType(sender, Control).Left + 1
        oBotoes = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Resets, through LoadMoment, each Dialog sub-panel whose name appears as an attribute of the
    ''' Tag's Clear elements.
    ''' </summary>
    Private Function ClearPanels(sender As Button) As Boolean
        Dim xe = New XElement(XElement.Parse(CType(sender, Control).Tag))
        Dim oControl = Me.Controls("Dialog")
        For Each xA In xe.Elements("Clear").Attributes
            OForm.ext.LoadMoment(oControl.Controls(xA.Name.ToString), True)
        Next
        oControl = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Fills SerieX with the element's defaultvalue only while it is empty, so a series the user
    ''' typed is kept; it always returns True.
    ''' </summary>
    Private Function PreSerie(sender As TextBox, Elem As XElement) As Boolean
        Dim Cond As Boolean = True
        Controls("SerieX").Text = IIf(Controls("SerieX").Text = "", Elem.@defaultvalue, Controls("SerieX").Text)
        Return Cond
    End Function

    ''' <summary>
    ''' Prepares the tool tip and the fixed fields, reads the parameters and fills the Operacao and
    ''' Uso check lists. The lists are loaded even when GetParametros fails; only its result is
    ''' returned, and Load closes the form on False.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim Cond As Boolean = True
        AUTIOSQL.CurDecimal(1)
        ' Tool tips appear after 1 s, stay for 5 s, reappear after 0.5 s when the pointer moves to
        ' another control, and show even while the form is inactive.
        TTForm = New ToolTip
        TTForm.AutoPopDelay = 5000
        TTForm.InitialDelay = 1000
        TTForm.ReshowDelay = 500
        TTForm.ShowAlways = True
        TTForm.IsBalloon = True
        Controls("UsuarioNr").Text = EPC.UserNr
        Controls("CurDate").Text = Now.ToString("dd/MM/yyyy")
        Cond = GetParametros()
        Dim IControles = Controls("Dialog").Controls("Pesquisas")
        'CBO Operação
        Dim qOperacao = "Select Operacao,OperacaoNr From Operacaocvp OP Where MovimentoNr=0 and OperacaoNr>-1 and comercial=1 and EXISTS(select OperacaoNr from PedidoCompra PC where PC.OperacaoNr=OP.OperacaoNr) Order By Operacao desc"
        Dim CBLOperacao = CType(IControles.Controls.Find("Operacao", True).FirstOrDefault, CheckedListBox)
        Dim dtOperacao As New DataTable
        Using DA As New SqlDataAdapter(qOperacao, ETL.Global.SQLConnect)
            DA.Fill(dtOperacao)
        End Using
        ' DataSource is set before DisplayMember and ValueMember, so each item is a DataRowView;
        ' AgrupaCheckListInString reads Row(0) from it as the name and Row(1) as the number.
        CBLOperacao.DataSource = dtOperacao
        CBLOperacao.DisplayMember = "Operacao"
        CBLOperacao.ValueMember = "OperacaoNr"
        CBLOperacao.CheckOnClick = True
        ' Binding highlights the first item; ClearSelected removes that highlight, and nothing is
        ' checked yet.
        CBLOperacao.ClearSelected()
        'CBO Uso
        Dim qUso = "Select Uso,UsoNr From CFOPUso US Where EXISTS(select usonr from PedidoCompra PC where PC.UsoNr=US.USONr) Order By Uso"
        Dim CBLUso = CType(IControles.Controls.Find("Uso", True).FirstOrDefault, CheckedListBox)
        Dim dtUso As New DataTable
        Using DA As New SqlDataAdapter(qUso, ETL.Global.SQLConnect)
            DA.Fill(dtUso)
        End Using
        CBLUso.DataSource = dtUso
        CBLUso.DisplayMember = "Uso"
        CBLUso.ValueMember = "UsoNr"
        CBLUso.CheckOnClick = True
        CBLUso.ClearSelected()
        IControles = Nothing
        Return Cond
    End Function

    ''' <summary>
    ''' Reads personal parameters 4100 and 5700 in one call: 4100 becomes the Excel folder and 5700
    ''' goes into FormaRateio. A Nothing result leaves both untouched and returns False.
    ''' </summary>
    Private Function GetParametros() As Boolean
        Dim qPersonal = New QSQL.Personal
        Dim drPersonal = qPersonal.NPersonal("4100,5700")
        If drPersonal IsNot Nothing Then
            pathExcel = drPersonal("4100").ToString
            Controls("FormaRateio").Text = drPersonal("5700").ToString
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The sum becomes part of nPesquisa, so two different sets of filled fields whose qnumber
    ''' values add up to the same total share one stored query.
    ''' </summary>
    Private Function NumberQuery(Optional ByVal nAcao As Integer = 0) As String
        Dim nQnumber As Double = 0
        Dim sNomes As String = ""
        ' Sums the qnumber attribute of every filled TextBox/Label and checked Check. Example: two
        ' filled fields with qnumber 1 and 4 give "5". nAcao other than 0 returns the names
        ' instead, comma-terminated, such as "De,Ate,". The labels are the Windows Forms ones
        ' (this file's Imports Galdenix makes Label the Galdenix one), as CtrlsParameters reads them.
        Dim objControles = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control)(), New List(Of Control), {"TextBox", "Label", "Check"}, "qnumber", {""}, "<>")
        For Each Ctr As Control In objControles
            Dim Elem = XElement.Parse(Ctr.Tag)
            Select Case True
                Case TypeOf Ctr Is TextBox
                    If Ctr.Text <> "" Then
                        nQnumber += Val(Elem.@qnumber)
                        sNomes &= Ctr.Name & ","
                    End If
                Case TypeOf Ctr Is System.Windows.Forms.Label
                    If Ctr.Text <> "" Then
                        nQnumber += Val(Elem.@qnumber)
                        sNomes &= Ctr.Name & ","
                    End If
                Case TypeOf Ctr Is Galdenix.Check
                    If CType(Ctr, Galdenix.Check).Checked Then
                        nQnumber += Val(Elem.@qnumber)
                        sNomes &= Ctr.Name & ","
                    End If
            End Select
        Next
        Return IIf(nAcao = 0, CStr(nQnumber), sNomes)
    End Function

    ''' <summary>
    ''' Turns a comma list of control names into the controls, in list order, searching nested
    ''' containers; names with no matching control are skipped, so the result can be shorter than
    ''' the list.
    ''' </summary>
    Private Function CreateListControl(Ctrs As String) As List(Of Control)
        Dim CList() = Ctrs.Split(",")
        Dim Ctr As Control
        Dim ListCtrs As New List(Of Control)
        For Each C In CList
            Ctr = Me.Controls.Find(C, True).FirstOrDefault
            If Ctr IsNot Nothing Then
                ListCtrs.Add(Ctr)
            End If
        Next
        Return ListCtrs
    End Function
    ''' <summary>
    ''' Clears the results and, for any EPC.UserNr other than -1000, saves the names of the filled
    ''' filters with a not-found note under the current nPesquisa, which is then emptied.
    ''' </summary>
    Private Sub ResetPesquisa()
        OForm.ext.LoadMoment(Me, False)
        HGrade.Text = Me.Text
        If dtPesquisa IsNot Nothing Then
            dtPesquisa.Rows.Clear()
        End If
        dgHeader.Rows.Clear()
        If EPC.UserNr = -1000 Then Exit Sub
        Dim sNomes As String = NumberQuery(1)
        DGCodes.AGESavePesquisas(Me.Name, "Consulta não localizada - " & nPesquisa, sNomes)
        nPesquisa = ""
    End Sub
    ''' <summary>
    ''' Clears and hides each visible panel of Result whose relation matches notify; panels already
    ''' hidden are left as they are.
    ''' </summary>
    Private Sub VisiblePanels(notify As String)
        For Each panel As Panel In OForm.Controls.SelectCtrls(Me.Controls("Result").Controls.OfType(Of Panel)(), "relation", False, {notify}).Where(Function(X) X.Visible)
            OForm.Controls.ClearControls(panel.Controls.OfType(Of Control)())
            panel.Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Moving focus to the caption first makes the control being edited leave, so its text is final
    ''' before VDIntervalos and the search read it. The wait cursor covers only the search, and a
    ''' failed validation returns False without searching.
    ''' </summary>
    Private Function GetPedidos(sender As Button) As Boolean
        Me.Controls("Header").Controls("lbCaption").Focus()
        If VDIntervalos(sender) Then
            Me.Cursor = Cursors.WaitCursor
            GetPesquisa(sender)
            Me.Cursor = Cursors.Default
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same steps as GetPedidos; which query runs depends on the button's visao attribute, read in
    ''' GetPesquisa.
    ''' </summary>
    Private Function GetFornecedores(sender As Button) As Boolean
        Me.Controls("Header").Controls("lbCaption").Focus()
        If VDIntervalos(sender) Then
            Me.Cursor = Cursors.WaitCursor
            GetPesquisa(sender)
            Me.Cursor = Cursors.Default
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same steps as GetPedidos, for another view button.
    ''' </summary>
    Private Function GetProdutos(sender As Button) As Boolean
        Me.Controls("Header").Controls("lbCaption").Focus()
        If VDIntervalos(sender) Then
            Me.Cursor = Cursors.WaitCursor
            GetPesquisa(sender)
            Me.Cursor = Cursors.Default
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes the checked operations and usages into hidden fields that the query reads. Numbers
    ''' are padded to three digits and comma-joined, so operations 5 and 12 give '005,012', and
    ''' names are joined the same way for display. With nothing checked, both fields get empty
    ''' strings.
    ''' </summary>
    Private Sub AgrupaCheckListInString()
        Dim IControles = Controls("Dialog").Controls("Pesquisas")
        Dim NList As String = ""
        Dim HList As String = ""
        Dim CBLOperacao = CType(IControles.Controls("Operacao"), CheckedListBox)
        For Each drv As DataRowView In CBLOperacao.CheckedItems
            NList = NList & String.Format("{0},", String.Format("{0:000}", drv.Row(1)))
            HList = HList & String.Format("{0},", drv.Row(0))
        Next
        IControles.Controls("OperacaoNr").Text = NList.TrimEnd(",")
        IControles.Controls("HOperacao").Text = HList.TrimEnd(",")
        NList = ""
        HList = ""
        Dim CBLUso = CType(IControles.Controls("Uso"), CheckedListBox)
        For Each drv As DataRowView In CBLUso.CheckedItems
            NList = NList & String.Format("{0},", String.Format("{0:000}", drv.Row(1)))
            HList = HList & String.Format("{0},", drv.Row(0))
        Next
        IControles.Controls("UsoNr").Text = NList.TrimEnd(",")
        IControles.Controls("HUso").Text = HList.TrimEnd(",")

        IControles = Nothing
    End Sub
    ''' <summary>
    ''' Runs one search end to end and returns True only when dtPesquisa was filled and both grids
    ''' were rebuilt. It builds the key nPesquisa, fetches the stored query, its parameter control
    ''' list and its JSON layout, refuses anything CheckNotSelect flags, expands pivot markers, runs
    ''' the query, and then lays out FGrade and its dgHeader mirror from clsPesquisa.
    ''' </summary>
    Private Function GetPesquisa(sender As Button) As Boolean
        If Not DBSQL.Funcs.CheckConnect() Then Return False
        ' The tools stay disabled while the search runs; a failed run re-enables them only if
        ' FGrade still shows an earlier result.
        Controls("Result").Controls("Header").Controls("Tools").Enabled = False
        Dim nVisao As String = OForm.XETag.Attribute(sender, "visao")
        ' The status codes and the checked-list fields are filled first, so their text is in place
        ' before the query parameters are read from the controls.
        MountInStatus()
        AgrupaCheckListInString()
        Dim nHalfSpan = 0
        Controls("Graficos").Visible = False
        Controls("Result").Visible = True
        nRowSelect = 0
        nPesquisa = NumberQuery()
        Dim nZip As String = String.Format("GestaoVendas - {0}_{1}", nVisao, nPesquisa)
        ' Key example: visao '2' and a filter sum of 5 give '2_5'. AgrupaNr '3' makes it '3_2_5',
        ' adding pdStatusNr '1' gives '3_2_5_1', and a status with no AgrupaNr gives '2_5_1'. A
        ' checked grouping then appends D, W, M or A and sets nHalfSpan to 1 to 4, so monthly
        ' grouping gives '3_2_5M' with nHalfSpan 3.
        nPesquisa = String.Format("{0}_{1}", nVisao, nPesquisa)
        Dim pAgrupa = Controls("Dialog").Controls("Pesquisas")
        Select Case True
            Case pAgrupa.Controls("AgrupaNr").Text = "" And pAgrupa.Controls("pdStatusNr").Text = ""
            Case pAgrupa.Controls("AgrupaNr").Text <> "" And pAgrupa.Controls("pdStatusNr").Text <> ""
                nPesquisa = String.Format("{0}_{1}_{2}", pAgrupa.Controls("AgrupaNr").Text, nPesquisa, pAgrupa.Controls("pdStatusNr").Text)
            Case pAgrupa.Controls("AgrupaNr").Text <> ""
                nPesquisa = String.Format("{0}_{1}", pAgrupa.Controls("AgrupaNr").Text, nPesquisa)
            Case Else
                nPesquisa = String.Format("{0}_{1}", nPesquisa, pAgrupa.Controls("pdStatusNr").Text)
        End Select
        Select Case True
            Case CType(pAgrupa.Controls("agDia"), Galdenix.Check).Checked
                nPesquisa &= "D"
                nHalfSpan = 1
            Case CType(pAgrupa.Controls("agSemana"), Galdenix.Check).Checked
                nPesquisa &= "W"
                nHalfSpan = 2
            Case CType(pAgrupa.Controls("agMes"), Galdenix.Check).Checked
                nPesquisa &= "M"
                nHalfSpan = 3
            Case CType(pAgrupa.Controls("agAno"), Galdenix.Check).Checked
                nPesquisa &= "A"
                nHalfSpan = 4
        End Select
        pAgrupa = Nothing
        WColResize = 0
        dtTeclado = New DataTable
        ' The stored row is looked up by form name and key and must carry Query, Componentes and
        ' JSONParam; no row, or an empty Query, ends the search with a message that names the key.
        dtTeclado = DBSQL.Funcs.DTReturn(New List(Of SqlParameter), Replace(Replace(clsQuery.QueryModel, ":Consulta:", Me.Name), ":Numero:", nPesquisa), Nothing)
        If dtTeclado Is Nothing OrElse dtTeclado.Rows.Count = 0 OrElse dtTeclado.Rows(0)("Query").ToString = "" Then
            MsgBox("Consulta não disponível.", vbOKOnly + vbInformation, "Consulta " & nPesquisa)
            Return False
        Else
            ' Any query text that CheckNotSelect flags is refused, so a stored query can only read
            ' data.
            If DBSQL.Funcs.CheckNotSelect(dtTeclado.Rows(0)("Query").ToString) Then
                MessageBox.Show("Pesquisa não permite Inserção, Edição e Exclusão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                dtTeclado.Clear()
                Return False
            End If

            Dim SQL As String = dtTeclado.Rows(0)("Query").ToString
            ' DoisPontosToParameters turns colon markers into SQL parameters, which
            ' CtrlsParameters later fills from the controls listed in Componentes.
            SQL = DBSQL.Funcs.DoisPontosToParameters(SQL)
            Dim IControles As New List(Of Control)()
            IControles = CreateListControl(dtTeclado.Rows(0)("Componentes").ToString)
            ' Null JSON values are ignored, so fields that the JSON leaves null or omits keep the
            ' values a new AGEPesquisa starts with, before ClassInit runs on it.
            clsPesquisa = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AGEClass.AGEPesquisa)(dtTeclado.Rows(0)("JSONParam").ToString, New Newtonsoft.Json.JsonSerializerSettings() With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore})
            OForm.ext.ClassInit(clsPesquisa)
            dtTeclado.Clear()
            ' For EPC.UserNr -1000 the title's tool tip shows the layout name and the key.
            If EPC.UserNr = -1000 Then
                TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)
            End If

            ' Controls whose nullvalue is 0 or 1 supply the values for the [name] markers in the
            ' header text, which then becomes the grid title.
            Dim ControlesX = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control)(),
                                       New List(Of Control),
                                       New String() {"TextBox", "Label"},
                                       "nullvalue", New String() {"0", "1"}, "[")

            AGEControls.ReplaceQueryPartWithControlValue(clsPesquisa.header, "\[([^]]+)\]", ControlesX)
            HGrade.Text = clsPesquisa.header
            '02/04/2024-ColMonta
            If clsPesquisa.colspan > 0 Then
                ' With colspan above 0, MountPTCols expands the pivot markers in SQL using
                ' nHalfSpan, and the header grid turns on spanned titles.
                SQL = MountPTCols(clsPesquisa.colspan, SQL, nHalfSpan, clsPesquisa.comando)
                dgHeader.ColSpan = True
            Else
                dgHeader.ColSpan = False
            End If
            '02/04/2024
            dsChart = New DataSet
            ' The previous table is kept so that a failed run, where DTReturn gives Nothing,
            ' leaves the grid on its old data.
            Dim dtAnterior As DataTable = dtPesquisa
            dtPesquisa = New DataTable
            Dim IParameters As New List(Of SqlParameter)
            DBSQL.Funcs.CtrlsParameters(IControles, IParameters, False)
            dtPesquisa = DBSQL.Funcs.DTReturn(IParameters, SQL, Nothing)
            If dtPesquisa Is Nothing Then
                dtPesquisa = dtAnterior
                Controls("Result").Controls("Header").Controls("Tools").Enabled = FGrade.DataSource IsNot Nothing
                Return False
            Else
                Controls("Result").Controls("Header").Controls("Tools").Enabled = False
                For Each BPainel As Button In Controls("Result").Controls("Botoeira").Controls.OfType(Of Button)
                    BPainel.Enabled = False
                Next
                FGrade.Parent.Parent.Visible = True
                Controls("Result").Controls("Header").Controls("Tools").Enabled = True
                '09/08/2023
                For Each dc As DataColumn In dtPesquisa.Columns
                    ' Columns are made writable and nullable so that VDStatus, row removal and
                    ' totals can change the table; read-only is set on the grid columns below
                    ' instead.
                    dc.ReadOnly = False
                    dc.AllowDBNull = True
                Next
                '09/08/2023
                FGrade.DataSource = Nothing
                ' The grid is unbound before its rows and columns are cleared, because a bound
                ' grid's rows cannot be cleared.
                FGrade.Rows.Clear()
                FGrade.Columns.Clear()
                FGrade.EnterLeave = False
                dgHeader.Rows.Clear()
                dgHeader.Columns.Clear()
                dgHeader.EnterLeave = False
                '05/01/2024
                RemoveHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
                '05/01/2024
                FGrade.DataSource = dtPesquisa
                curVisao = sender
                ' XERowColumns formats FGrade from the layout named in clsPesquisa.layout; the
                ' header then gets clones in display order, so both grids show the same columns at
                ' the same widths and positions.
                OGrid.Funcs.XERowColumns(FGrade, clsPesquisa.layout, 0, 0)
                For Each oC As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn)().OrderBy(Function(X) X.DisplayIndex)
                    dgHeader.Columns.Add(CType(oC.Clone, DataGridViewColumn))
                    dgHeader.Columns(oC.Name).SortMode = DataGridViewColumnSortMode.NotSortable
                    dgHeader.Columns(oC.Name).ReadOnly = True
                    FGrade.Columns(oC.Name).ReadOnly = True
                Next
                '20/04/2024
                For y As Object = 1 To clsPesquisa.rowtotal
                    dgHeader.Rows.Add()
                Next
                '20/04/2024
                If clsPesquisa.changecols IsNot Nothing Then
                    ' changecols holds pairs of a column name and a width change, such as
                    ' {"Valor", 20, "Qtde", -10}, applied to both grids alike so they stay
                    ' aligned.
                    If clsPesquisa.changecols.Count > 0 Then
                        Dim fCount As Integer = 0
                        For j As Object = 0 To clsPesquisa.changecols.Count - 1 Step 2
                            fCount = clsPesquisa.changecols(j + 1)
                            FGrade.Columns.Item(clsPesquisa.changecols(j)).Width += fCount
                            dgHeader.Columns.Item(clsPesquisa.changecols(j)).Width += fCount
                        Next
                    End If
                End If
                '07/05/2024

                If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
                    ' novisible is a comma list of column names hidden in both grids.
                    Dim arNoVisible() As String = clsPesquisa.novisible.Split(",")
                    For x As Integer = 0 To arNoVisible.Count - 1
                        FGrade.Columns(arNoVisible(x)).Visible = False
                        dgHeader.Columns(arNoVisible(x)).Visible = False
                    Next
                    arNoVisible = Nothing
                End If
                ' Freezing the same fixedcol in both grids keeps the left-hand columns aligned
                ' while scrolling sideways.
                dgHeader.Columns.Item(clsPesquisa.fixedcol).Frozen = True
                FGrade.Columns.Item(clsPesquisa.fixedcol).Frozen = True

                ' Restores the title panel's starting height, saved on load, before it is trimmed
                ' to the rows.
                Dim nDimensao As Integer = Convert.ToInt32(OForm.XETag.Attribute(HGrade, "defaultvalue"))
                HGrade.Parent.Height = nDimensao

                ' A non-empty result enables the Botoeira buttons listed in botoeira: a button
                ' with a same-named column in drAcesso follows that column's value, and any other
                ' listed button is enabled. Focus then goes to FGrade with its first row selected,
                ' or to dgHeader when no rows came back; GoFocus takes the target's handle as
                ' text.
                If dtPesquisa.Rows.Count > 0 Then
                    If Not clsPesquisa.botoeira = "" Then
                        clsPesquisa.botoeira = clsPesquisa.botoeira.TrimStart(",")
                        Dim arBotoes() As String = clsPesquisa.botoeira.Split(",")
                        For Each B As String In arBotoes
                            Dim Botao = Controls("Result").Controls("Botoeira").Controls.Find(B, False).FirstOrDefault
                            If Botao IsNot Nothing Then
                                If drAcesso.Table.Columns.Contains(Botao.Name) Then
                                    Botao.Enabled = CBool(drAcesso(Botao.Name))
                                Else
                                    Botao.Enabled = True
                                End If
                            End If
                        Next
                    End If
                    sender.GoFocus = CStr(CInt(FGrade.Handle))
                    FGrade.Rows(0).Selected = True
                Else
                    sender.GoFocus = CStr(CInt(dgHeader.Handle))
                End If
                AjustedgHeader()

                ' When the last visible column is also fully displayed, so the columns fit the
                ' width, the panel is shortened by the hidden part of the last partly shown row.
                ' For a 22-pixel row with 15 pixels visible (16 with the added 1), the panel loses
                ' 6 pixels.
                Dim ICol = FGrade.VisibleColumns.LastOrDefault
                Dim NCol = FGrade.VisibleColumns.LastOrDefault(Function(X) X.Displayed)
                If NCol IsNot Nothing Then
                    If ICol.Index = NCol.Index Then
                        Dim fRow = FGrade.Rows.GetLastRow(DataGridViewElementStates.Displayed)
                        If fRow > -1 Then
                            Dim fHeight As Integer = FGrade.GetRowDisplayRectangle(fRow, True).Height + 1
                            nDimensao = nDimensao - (FGrade.Rows(fRow).Height - fHeight)
                        End If
                    End If
                End If
                HGrade.Parent.Height = nDimensao
                Dim oPanel = CType(FGrade.Parent, Panel)
                For Each lb As Label In oPanel.Controls.OfType(Of Label)
                Next
                ' Column sums go into the last header row once the layout is complete.
                If clsPesquisa.rowtotal > 0 Then
                    OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
                End If
                dgHeader.EnterLeave = True
                FGrade.EnterLeave = True
                AddHandler dgHeader.CellPainting, AddressOf HeaderCellPaint
                ' Clears the selection the header grid holds after being rebuilt.
                DG_LostFocus(dgHeader, EventArgs.Empty)
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Lays out a pivot result from the layout XML named by clsPesquisa.layout. Corner sets the
    ''' leading fixed columns, Data repeats across each group of colspan columns, and HCorner,
    ''' HData, HTotal, SpanColor and HSpanCol style and fill the header grid, while Excel is kept
    ''' for export. It also rewrites data: the last colspan columns of each row receive the sum of
    ''' the matching column in every earlier group.
    ''' </summary>
    Private Sub SpanColumns(ByVal dg As MeGrid.Grid, ByVal dgh As MeGrid.Grid)
        Dim e As XElement = OForm.Controls.OpenXElement(CStr(clsPesquisa.layout), ETL.Global.PathXML)
        Dim x As Integer = dtPesquisa.Columns.Count - 1
        Dim xCorner As XElement = e.Element("Corner")
        Dim xctr As Integer = xCorner.Elements.Count
        For Each el As XElement In xCorner.Elements
            Dim attXname As String
            attXname = el.Attribute("Name").Value
            dg.Columns(attXname).ReadOnly = True
            dg.Columns(attXname).Visible = Convert.ToBoolean(el.Attribute("Visible").Value)
            dg.Columns(attXname).HeaderText = el.Attribute("Text").Value
            dg.Columns(attXname).Width = Convert.ToInt32(el.Attribute("Width").Value)
            dg.Columns(attXname).DefaultCellStyle.Alignment = Convert.ToInt32(el.Attribute("Alignment").Value)
        Next
        Dim nFixed As Integer = dg.Columns.Item(clsPesquisa.colresize).Width
        Dim xData As XElement = e.Element("Data")
        ' Groups start at xctr, the count of Corner elements, and step by colspan; each Data
        ' element formats the next column within the group, in order.
        For c As Object = xctr To x Step clsPesquisa.colspan
            Dim g As Integer = c
            For Each sCol As XElement In xData.Elements
                dg.Columns(g).ReadOnly = True
                dg.Columns(g).Width = Convert.ToInt32(sCol.Attribute("Width").Value)
                dg.Columns(g).DefaultCellStyle.Alignment = Convert.ToInt32(sCol.Attribute("Alignment").Value)
                dg.Columns(g).DefaultCellStyle.Format = sCol.Attribute("Format").Value
                g += 1
            Next
        Next
        ' Example: xctr 2, colspan 2 and 8 columns (x 7) give groups 2-3, 4-5 and 6-7. dcc is 6,
        ' so column 6 gets the sum of columns 2 and 4, and column 7 the sum of columns 3 and 5;
        ' DBNull cells count as 0.
        For Each dr As DataRow In dtPesquisa.Rows
            Dim dcc As Integer = (x + 1) - clsPesquisa.colspan
            Dim y As Integer = 0
            For j As Integer = dcc To x Step 1
                Dim dValue As Decimal = 0
                For c As Object = xctr + y To (x) - clsPesquisa.colspan Step clsPesquisa.colspan
                    If dr.Item(c) IsNot System.DBNull.Value Then
                        dValue += Convert.ToDecimal(dr.Item(c).ToString)
                    End If
                Next
                dr.Item(j) = dValue
                y += 1
            Next
        Next
        ' The header grid gets no scroll bars of its own and a clone of each data column, so its
        ' columns line up with those of dg.
        dgh.ScrollBars = ScrollBars.None
        For Each col As DataGridViewColumn In dg.Columns
            dgh.Columns.Add(CType(col.Clone, DataGridViewColumn))
            dgh.Columns(col.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            dgh.Columns(col.Name).ReadOnly = True
        Next
        Dim xborder As XElement = e.Element("HCorner")
        For Each col As XElement In xborder.Elements
            Dim ColName As String = col.Attribute("Name").Value
            dgh.Columns(ColName).HeaderText = col.Attribute("Text").Value
            dgh.Columns(ColName).HeaderCell.Style.Alignment = Convert.ToInt32(col.Attribute("Alignment").Value)
            dgh.Columns(ColName).DefaultCellStyle.Alignment = Convert.ToInt32(col.Attribute("Alignment").Value)
            If col.Attribute("BackColor") IsNot Nothing Then
                dgh.Columns(ColName).HeaderCell.Style.BackColor = ColorTranslator.FromHtml(col.Attribute("BackColor").Value)
                dgh.Columns(ColName).HeaderCell.Style.SelectionBackColor = ColorTranslator.FromHtml(col.Attribute("BackColor").Value)
                dgh.Columns(ColName).HeaderCell.Style.ForeColor = ColorTranslator.FromHtml(col.Attribute("ForeColor").Value)
            End If
        Next
        Dim xHData As XElement = e.Element("HData")
        Dim pivotSum As Integer = 0
        If xHData.Attribute("sumpivot") IsNot Nothing Then
            pivotSum = CInt(xHData.Attribute("sumpivot").Value)
        End If
        ' For each group, HData formats the header columns, whose text is the data column name
        ' with trailing underscores removed, so 'Jan_' is shown as 'Jan'.
        Dim nSpan As Integer = xctr
        Do Until nSpan > x - 1
            Dim c As Integer = nSpan
            For Each col As XElement In xHData.Elements
                dgh.Columns(c).ReadOnly = True
                dgh.Columns(c).HeaderText = dtPesquisa.Columns(c).ColumnName.TrimEnd("_")
                dgh.Columns(c).HeaderCell.Style.Alignment = Convert.ToInt32(col.Attribute("HAlignment").Value)
                dgh.Columns(c).DefaultCellStyle.Alignment = Convert.ToInt32(col.Attribute("Alignment").Value)
                dgh.Columns(c).DefaultCellStyle.Format = col.Attribute("Format").Value
                c += 1
            Next
            nSpan += clsPesquisa.colspan
        Loop
        ' HTotal adds one header row per child element, each filling named cells with text and
        ' colours; its row attribute picks the row that receives the totals below.
        If e.Element("HTotal") IsNot Nothing Then
            Dim Htotal As XElement = e.Element("HTotal")
            Dim row As Integer = Convert.ToInt32(Htotal.Attribute("row").Value)
            Dim col As Integer = 0
            Dim LenEl As Integer = Htotal.Elements.Count
            dgh.Rows.Add(LenEl)
            Dim ColName As String
            For Each el As XElement In Htotal.Elements
                For Each hel As XElement In el.Elements
                    ColName = hel.Attribute("Name").Value
                    dgh.Rows(col).Cells.Item(ColName).Value = hel.Attribute("Text").Value
                    dgh.Rows(col).Cells.Item(ColName).Style.Alignment = Convert.ToInt32(hel.Attribute("Alignment").Value)
                    Dim sTotalStyle As New DataGridViewCellStyle
                    sTotalStyle.BackColor = ColorTranslator.FromHtml(hel.Attribute("BackColor").Value)
                    sTotalStyle.ForeColor = ColorTranslator.FromHtml(hel.Attribute("ForeColor").Value)
                    sTotalStyle.SelectionBackColor = ColorTranslator.FromHtml(hel.Attribute("SelectionBackColor").Value)
                    sTotalStyle.SelectionForeColor = ColorTranslator.FromHtml(hel.Attribute("SelectionForeColor").Value)
                    dgh.Rows(col).Cells.Item(ColName).Style = New DataGridViewCellStyle(sTotalStyle)
                Next
                col += 1
            Next
            ' Totals for each column from xctr on: for the cmdCDC view, rows whose ContaContabil
            ' has the same length as EPC.FConta are summed; for any other view, rows whose
            ' ContaContabil starts with 1 are summed and those starting with 2 are subtracted.
            ' Null or non-numeric cells are skipped.
            Select Case CType(curVisao, Control).Name
                Case "cmdCDC"
                    Dim sCDC() = AGEDeclares.EPC.FConta.Split(".")
                    For i As Integer = xctr To x Step 1
                        Dim nd As String = dtPesquisa.Columns(i).ColumnName
                        Dim vlr As Decimal = 0D
                        Dim tIn As Decimal = (From r In dtPesquisa.AsEnumerable() Where Not r.IsNull(nd) AndAlso (r("ContaContabil").ToString.Length = AGEDeclares.EPC.FConta.Length AndAlso Decimal.TryParse(r(nd).ToString, vlr))).Sum(Function(ri) vlr)
                        dgh.Rows(row).Cells(i).Value = tIn
                    Next
                Case Else
                    For i As Integer = xctr To x Step 1
                        Dim nd As String = dtPesquisa.Columns(i).ColumnName
                        Dim vlr As Decimal = 0D
                        Dim tIn As Decimal = (From r In dtPesquisa.AsEnumerable() Where Not r.IsNull(nd) AndAlso (r("ContaContabil").ToString.Substring(0, 1) = "1" AndAlso Decimal.TryParse(r(nd).ToString, vlr))).Sum(Function(ri) vlr)
                        dgh.Rows(row).Cells(i).Value = tIn
                    Next
                    For i As Integer = xctr To x Step 1
                        Dim nd As String = dtPesquisa.Columns(i).ColumnName
                        Dim vlr As Decimal = 0D
                        Dim tOut As Decimal = (From r In dtPesquisa.AsEnumerable() Where Not r.IsNull(nd) AndAlso r("ContaContabil").ToString.Substring(0, 1) = "2" AndAlso Decimal.TryParse(r(nd).ToString, vlr)).Sum(Function(ri) vlr)
                        dgh.Rows(row).Cells(i).Value -= tOut
                    Next
            End Select
        End If
        ' callpopafter is a comma list of extra header passes, matched without regard to case:
        ' WeekDayHeaderColumns or DiaMesAnoHeader, both starting at the first grouped column.
        If Not clsPesquisa.callpopafter = "" Then
            Dim pafters() As String = clsPesquisa.callpopafter.Split(",")
            For Each fop As String In pafters
                Select Case fop.ToLower
                    Case "weekdayheadercolumns"
                        WeekDayHeaderColumns(dgh, xctr + 0)
                    Case "diamesanoheader"
                        DiaMesAnoHeader(dgh, xctr + 0)
                End Select
            Next
        End If
        If pivotSum = 1 Then
            Dim nOrdinal As Integer = dtPesquisa.Columns.Item(clsPesquisa.fixedcol).Ordinal + 1
        End If
        ' SpanColor colours each group of colspan header columns, taking its first and second
        ' child in turn (y goes 0, 1, 0, 1) for the header cell and for every header-row cell
        ' alike.
        Dim xSpanCol As XElement = e.Element("SpanColor")
        If xSpanCol IsNot Nothing Then
            Dim y As Integer = 0
            Dim zb As Integer = 0
            For xb As Object = xctr To x - 1 Step clsPesquisa.colspan
                Dim hSpan As XElement = e.Element("SpanColor").Elements.ToArray(y)
                For zb = xb To xb + clsPesquisa.colspan - 1
                    dgh.Columns(zb).HeaderCell.Style.BackColor = ColorTranslator.FromHtml(hSpan.Attribute("BackColor").Value)
                    dgh.Columns(zb).HeaderCell.Style.SelectionBackColor = dgh.Columns(zb).HeaderCell.Style.BackColor 'v8-HDataFormat
                    dgh.Columns(zb).HeaderCell.Style.ForeColor = ColorTranslator.FromHtml(hSpan.Attribute("ForeColor").Value)
                    Dim sCellStyle As New DataGridViewCellStyle
                    sCellStyle.BackColor = dgh.Columns(zb).HeaderCell.Style.BackColor
                    sCellStyle.ForeColor = dgh.Columns(zb).HeaderCell.Style.ForeColor
                    sCellStyle.SelectionBackColor = ColorTranslator.FromHtml(hSpan.Attribute("SelectionBackColor").Value)
                    sCellStyle.SelectionForeColor = ColorTranslator.FromHtml(hSpan.Attribute("SelectionForeColor").Value)
                    For Each dgRow As DataGridViewRow In dgh.Rows
                        dgRow.Cells(zb).Style = sCellStyle
                    Next
                Next
                y += 1
                If y > 1 Then
                    y = 0
                End If
            Next
            ' HSpanCol writes the same set of texts into each group on its row: the n-th child
            ' goes to the n-th column of each group.
            Dim xHSpanCol As XElement = e.Element("HSpanCol")
            Dim hrow As Integer = CInt(xHSpanCol.Attribute("row").Value)
            Dim hcell As Integer = 0
            For zh As Object = xctr To x - 1 Step clsPesquisa.colspan
                hcell = zh
                For Each xHCol As XElement In xHSpanCol.Elements
                    Dim dgcellStyle As New DataGridViewCellStyle(dgh.Rows(hrow).Cells(hcell).Style)
                    dgcellStyle.Alignment = Convert.ToInt32(xHCol.Attribute("Alignment").Value)
                    dgh.Rows(hrow).Cells(hcell).Value = xHCol.Attribute("Text").Value
                    dgh.Rows(hrow).Cells(hcell).Style = New DataGridViewCellStyle(dgcellStyle)
                    hcell += 1
                Next
            Next
        End If
        ' All Botoeira buttons start disabled; those listed in botoeira are enabled only when rows
        ' exist, here without the drAcesso check that GetPesquisa applies.
        Dim pMenu As Panel = CType(Controls.Find("Botoeira", True).FirstOrDefault, Panel)
        Dim oControls = pMenu.Controls.OfType(Of Button).OrderBy(Function(B) B.TabIndex).ToList
        For Each Botao As Button In oControls
            Botao.Enabled = False
        Next

        clsPesquisa.botoeira = clsPesquisa.botoeira.TrimStart(",")
        If dtPesquisa.Rows.Count > 0 And Not clsPesquisa.botoeira = "" Then
            Dim arBotoes() As String = clsPesquisa.botoeira.Split(",")
            For Each B As String In arBotoes
                Dim Botao = Controls("Result").Controls("Botoeira").Controls.Find(B, False).FirstOrDefault
                If Botao IsNot Nothing Then
                    Botao.Enabled = True
                End If
            Next
        End If
        ' The Excel settings are copied from the layout, or cleared when the layout has none.
        If e.Element("Excel") IsNot Nothing Then
            xeExcel = New XElement(e.Element("Excel"))
        Else
            xeExcel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Turns the numeric header texts of weekly pivot columns into week ranges. Weeks run Sunday to
    ''' Saturday from the week that contains De: the first header runs from De itself to that
    ''' Saturday, and each later one from the next Sunday. All members of a group of colspan columns
    ''' copy the first member's text and tool tip, and the final range's end is then replaced by
    ''' Ate.
    ''' </summary>
    Private Sub WeekDayHeaderColumns(ByVal obGrade As MeGrid.Grid, ByVal ColIni As Integer)
        ' A non-numeric last header is left out of the loop's range.
        Dim LastCol As Integer = obGrade.Columns.Count - 1
        If Not IsNumeric(obGrade.Columns(LastCol).HeaderText) Then
            LastCol -= 1
        End If
        Dim cXDia As Date = Controls("Dialog").Controls("De").Text
        ' DayOfWeek counts from Sunday as 0, so subtracting it gives the Sunday that starts De's
        ' week; a De on a Wednesday gives a first range from that Wednesday to the Saturday after
        ' it.
        Dim cXSemana As Date = cXDia.AddDays(0 - cXDia.DayOfWeek)
        Dim cXSabado As Date = cXSemana.AddDays(6)
        Dim i As Integer = ColIni
        Dim hSemana As String
        Dim nRowSpan As Integer = IIf(clsPesquisa.colspan > 1, clsPesquisa.colspan, 1)
        For i = ColIni To LastCol Step nRowSpan
            If IsNumeric(obGrade.Columns(i).HeaderText) Then
                obGrade.Columns(i).HeaderText = cXDia.ToString("dd/MM") & "-" & cXSabado.ToString("dd/MM")
                obGrade.Columns(i).ToolTipText = cXDia.ToString("dd/MM/yyyy") & " á " & cXSabado.ToString("dd/MM/yyyy")
                For z As Integer = 1 To nRowSpan - 1 Step 1
                    obGrade.Columns(i + z).HeaderText = obGrade.Columns(i).HeaderText
                    obGrade.Columns(i + z).ToolTipText = obGrade.Columns(i).ToolTipText
                Next
                cXDia = cXSabado.AddDays(1)
                cXSabado = cXDia.AddDays(6)
            End If
        Next
        ' After the loop, i is one step past the last stepped column, so i - nRowSpan is that
        ' column when the step is 1. With colspan 2 the step is doubled first: ColIni 2 and
        ' LastCol 7 end the loop at i 8, and column 8 - 4 = 4 is the one changed.
        If nRowSpan > 1 Then
            nRowSpan = nRowSpan + nRowSpan
        End If
        ' Keeps the first six characters, 'dd/MM-', and appends Ate as dd/MM; the tool tip 'start
        ' á end' is split on spaces and its third part replaced by Ate's text.
        hSemana = obGrade.Columns(i - nRowSpan).HeaderText.Substring(0, 6) & CDate(Controls("Dialog").Controls("Ate").Text).ToString("dd/MM")
        obGrade.Columns(i - nRowSpan).HeaderText = hSemana
        Dim hToolTip() As String = obGrade.Columns(i - nRowSpan).ToolTipText.Split(" "c)
        hToolTip(2) = Controls("Dialog").Controls("Ate").Text
        obGrade.Columns(i - nRowSpan).ToolTipText = String.Format("{0} á {1}", hToolTip(0), hToolTip(2))
    End Sub

    ''' <summary>
    ''' Day columns arrive with yyyyMMdd headers, which are shown as dd/MM/yyyy, and the other
    ''' members of each group copy that text; a numeric header in any other form makes ParseExact
    ''' throw.
    ''' </summary>
    Private Sub DiaMesAnoHeader(ByVal obGrade As MeGrid.Grid, ByVal ColIni As Integer)
        Dim LastCol As Integer = obGrade.Columns.Count - 1
        If Not IsNumeric(obGrade.Columns(LastCol).HeaderText) Then
            LastCol -= 1
        End If
        Dim i As Integer = ColIni
        Dim nRowSpan As Integer = IIf(clsPesquisa.colspan > 1, clsPesquisa.colspan, 1)
        For i = ColIni To LastCol Step nRowSpan
            If IsNumeric(obGrade.Columns(i).HeaderText) Then
                Dim cXsData As Date
                cXsData = Date.ParseExact(obGrade.Columns(i).HeaderText, "yyyyMMdd", CultureInfo.InvariantCulture)
                obGrade.Columns(i).HeaderText = cXsData.ToString("dd/MM/yyyy")
                For z As Integer = 1 To nRowSpan - 1 Step 1
                    obGrade.Columns(i + z).HeaderText = obGrade.Columns(i).HeaderText
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only horizontal movement counts, and an unchanged position keeps the previous direction.
    ''' </summary>
    Private Sub FGrade_Scroll(sender As Object, e As ScrollEventArgs)
        If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then
            If e.NewValue > lastScrollValue Then
                keyDirection = Keys.Right
            ElseIf e.NewValue < lastScrollValue Then
                keyDirection = Keys.Left
            End If
            lastScrollValue = e.NewValue
        End If
    End Sub

    Private Sub DG_LostFocus(sender As Object, e As EventArgs)
        CType(sender, Grid).ClearSelection()
    End Sub

    ''' <summary>
    ''' Any key is stored, but only Left and Right change how HeaderCellPaint scrolls.
    ''' </summary>
    Private Sub DG_KeyDown(sender As Object, e As KeyEventArgs)
        keyDirection = e.KeyData
    End Sub

    ''' <summary>
    ''' Draws one title across each group of colspan header columns after the fixed column. Trimming
    ''' trailing underscores from the column name finds the group's first column, whose header text
    ''' and back colour fill the title area. When the current column is cut off, or the group's
    ''' first column is out of view, the header scrolls by one column width (back, or in
    ''' keyDirection) so the spanned title can be drawn. Any exception ends this paint.
    ''' </summary>
    Private Sub HeaderCellPaint(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If clsPesquisa.colspan < 2 Then Exit Sub
        If e.ColumnIndex <= dgHeader.Columns.Item(clsPesquisa.fixedcol).Index Then Exit Sub
        Dim ColName As String = dgHeader.Columns(e.ColumnIndex).Name.TrimEnd("_")
        Dim nIndex As Integer = dgHeader.Columns(ColName).Index
        Try
            Dim nWidth As Integer = dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, True).Width
            If dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, False).Width <> nWidth Then
                dgHeader.HorizontalScrollingOffset = dgHeader.HorizontalScrollingOffset - nWidth
            ElseIf Not dgHeader.Columns(ColName).Displayed Then
                If keyDirection = Keys.Right Then
                    dgHeader.HorizontalScrollingOffset = dgHeader.HorizontalScrollingOffset + nWidth
                ElseIf keyDirection = Keys.Left Then
                    dgHeader.HorizontalScrollingOffset = dgHeader.HorizontalScrollingOffset - nWidth
                End If
            End If
            Dim e2 = dgHeader.GetCellDisplayRectangle(nIndex, -1, True)
            Dim nWSpan As Integer = dgHeader.GetCellDisplayRectangle(e.ColumnIndex, -1, True).Width
            e2.X += 0
            e2.Y += 1
            e2.Height -= 2
            ' Example: colspan 3 and a column width of 60 give a title area 179 pixels wide; the
            ' grid-coloured rectangle, one pixel wider, forms the separator line.
            e2.Width = (nWSpan * clsPesquisa.colspan) - 1
            Dim nrect = New Rectangle(e2.X, e2.Top, e2.Width + 1, e2.Height)
            Using brGrid As New SolidBrush(dgHeader.GridColor)
                e.Graphics.FillRectangle(brGrid, nrect)
            End Using
            Using brBack As New SolidBrush(dgHeader.Columns(nIndex).HeaderCell.Style.BackColor)
                e.Graphics.FillRectangle(brBack, e2)
            End Using
            e2.Y += 1
            Dim flag As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak
            TextRenderer.DrawText(e.Graphics, dgHeader.Columns(nIndex).HeaderText, dgHeader.ColumnHeadersDefaultCellStyle.Font, e2, dgHeader.ColumnHeadersDefaultCellStyle.ForeColor, flag)
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    Private Function MountPTCols(ByVal ColSpan As Integer, ByVal sql As String, ByVal nTempo As Integer, Optional ByVal Comando As String = "") As String
        Dim novoSql As String = ""
        Dim Pivot As String = ""
        Dim IControles = Controls("Dialog")
        If ColSpan = 1 Then
            Dim nUnidade As Integer = -1
            If CType(IControles.Controls("Dia"), Galdenix.Check).Checked Then
                sql = Replace(sql, "@ptCols", QueryPivot.PTAnoMesDia(IControles.Controls("De").Text, IControles.Controls("Ate").Text))
                nUnidade = DateDiff("d", IControles.Controls("De").Text, IControles.Controls("Ate").Text) + 1
            ElseIf CType(IControles.Controls("Semana"), Galdenix.Check).Checked Then
                sql = Replace(sql, "@ptCols", QueryPivot.PTSemana(IControles.Controls("De").Text, IControles.Controls("Ate").Text))
                nUnidade = DateDiff("ww", IControles.Controls("De").Text, IControles.Controls("Ate").Text) + 1
            ElseIf CType(IControles.Controls("Mes"), Galdenix.Check).Checked Then
                sql = Replace(sql, "@ptCols", QueryPivot.PTMes(Aplicacao.FormataDados(IControles.Controls("De").Text, "dd/MM/yyyy", "date", 0), _
                                                          Aplicacao.FormataDados(IControles.Controls("Ate").Text, "dd/MM/yyyy", "date", 0)))
                nUnidade = DateDiff("m", Aplicacao.FormataDados(IControles.Controls("De").Text, "dd/MM/yyyy", "date", 0), _
                                         Aplicacao.FormataDados(IControles.Controls("Ate").Text, "dd/MM/yyyy", "date", 0)) + 1
            End If
        Else
            ' ptColumns has ColSpan + 2 slots: slot 0 replaces @ptCols, and slots 1 to ColSpan
            ' replace @ptCols1 and the numbers after it.
            Dim ptColumns(ColSpan + 1) As String
            'Deve ser criado RowSpan, as colunas no Pivot_________________________
            QueryPivot.PTColSpan(IControles.Controls("De").Text, IControles.Controls("Ate").Text, nTempo, ColSpan, ptColumns, Comando)
            ' Numbered markers are replaced first, because replacing @ptCols first would also
            ' match the start of @ptCols1 and leave a stray 1 behind.
            For z As Integer = 1 To ColSpan Step 1
                sql = Replace(sql, String.Format("@ptCols{0}", z), ptColumns(z))
            Next
            sql = Replace(sql, "@ptCols", ptColumns(0))
            Pivot = ""
            ptColumns = Nothing
        End If
        IControles = Nothing
        novoSql = sql
        Return novoSql
    End Function

    ''' <summary>
    ''' Runs each comma-listed method of this form in order by reflection (private, parameterless,
    ''' case ignored) and stops at the first False. A method that returns nothing also counts as
    ''' False, and a name with no such method, or a method that throws, makes the whole call False.
    ''' </summary>
    Private Function CallMetodos(calls As String) As Boolean
        Dim brCond As Boolean = True
        Dim mError() As String = calls.Split(",")
        Try
            For Each me1 As String In mError
                Dim mInfo As Reflection.MethodInfo = Me.GetType.GetMethod(me1, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod)
                brCond = mInfo.Invoke(Me, New Object() {})
                If Not brCond Then Exit For
            Next
        Catch ex As Exception
            brCond = False
        End Try
        Return brCond
    End Function

    ''' <summary>
    ''' Sizes the header panel to show the column headers and every header row without scrolling,
    ''' then fits the colresize column.
    ''' </summary>
    Private Sub AjustedgHeader()
        Dim nHeight As Integer = dgHeader.ColumnHeadersHeight
        For Each Rw As DataGridViewRow In dgHeader.Rows
            nHeight += Rw.Height
        Next
        dgHeader.Parent.Height = nHeight + 0
        If Not clsPesquisa.colresize = "" Then
            If Me.WColResize = 0 Then Me.WColResize = FGrade.Columns.Item(clsPesquisa.colresize).Width
            ResizeCol()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the colresize column at WColResize minus the vertical scroll bar when that bar shows:
    ''' 300 with a 17-pixel bar gives 283, since Convert.ToInt32(True) is 1 and False gives 0. The
    ''' header grid gets the same width, BorderHeader is sized to the bar and shown in the gap above
    ''' it, and otherwise RBorder is shown instead.
    ''' </summary>
    Private Sub ResizeCol()
        Dim sb As VScrollBar = FGrade.Controls.OfType(Of VScrollBar)().SingleOrDefault()
        Dim zVScroll As Integer = sb.Width * Convert.ToInt32(sb.Visible)
        FGrade.Columns.Item(clsPesquisa.colresize).Width = Me.WColResize - zVScroll
        'Cabeçalho não possui barra vertical
        Dim brdHeader As Control = Me.Controls.Find("BorderHeader", True).FirstOrDefault
        dgHeader.Columns.Item(clsPesquisa.colresize).Width = FGrade.Columns.Item(clsPesquisa.colresize).Width
        If zVScroll <> 0 Then
            brdHeader.Width = Math.Abs(zVScroll) - 0
        Else

        End If
        brdHeader.Visible = sb.Visible
        dgHeader.Parent.Controls("RBorder").Visible = Not sb.Visible
    End Sub

    ''' <summary>
    ''' Handles a view check in the Dialog panel. Every check related to the panel's projeto and
    ''' agrupa values is first unchecked and disabled. If sender is checked, the other checks that
    ''' share its relation are unchecked, those in its colon-separated notify list are enabled, and
    ''' its afterclick method runs. Buttons whose relation contains '.ba' follow sender's checked
    ''' state.
    ''' </summary>
    Private Sub CheckVisao(sender As Galdenix.Check)
        Dim oPanel = CType(Controls("Dialog"), Panel)
        Dim xe = New XElement(XElement.Parse(oPanel.Tag.ToString))

        For Each oC As Control In OForm.Controls.SelectCtrls(oPanel.Controls.OfType(Of Galdenix.Check)(), "relation", False, {
                                                            xe.@projeto,
                                                            xe.@agrupa})
            CType(oC, Galdenix.Check).Checked = False
            oC.Enabled = False
        Next
        If sender.Checked Then
            Dim aCheck = OForm.XETag.Attribute(sender, "relation")
            Dim listCheck = oPanel.Controls.OfType(Of Galdenix.Check).Where(
                Function(C) C.Name <> sender.Name And OForm.XETag.Attribute(C, "relation").Contains(aCheck)).ToList
            For Each C As Galdenix.Check In listCheck
                C.Checked = False
            Next
            Dim aNotify = OForm.XETag.Attribute(sender, "notify")
            For Each oC As Control In OForm.Controls.SelectCtrls(oPanel.Controls.OfType(Of Galdenix.Check)(), "relation", False, aNotify.Split(":"))
                CType(oC, Galdenix.Check).Enabled = sender.Checked
            Next
            Dim afClick = OForm.XETag.Attribute(sender, "afterclick")
            If afClick <> "" Then
                ' afterclick must name a private parameterless method that returns Boolean, since
                ' CreateDelegate throws when the signature does not match; its result is not used.
                Dim m1 As Reflection.MethodInfo = Me.GetType.GetMethod(afClick, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.NonPublic)
                Dim ok As Func(Of Boolean) = CType([Delegate].CreateDelegate(GetType(Func(Of Boolean)), Me, m1), Func(Of Boolean))
                Dim x = ok.Invoke
            End If
        End If
        Dim listButtom = oPanel.Controls.OfType(Of Button).Where(Function(C) OForm.XETag.Attribute(C, "relation").Contains(".ba")).ToList
        For Each B As Button In listButtom
            B.Enabled = sender.Checked
        Next
    End Sub

    ''' <summary>
    ''' Makes related checks exclusive: checking sender unchecks every other check whose relation
    ''' contains sender's. The match is by substring, so relation 'ag' also clears a check with
    ''' relation 'ag.x'; unchecking does nothing.
    ''' </summary>
    Private Sub CheckRelations(sender As Galdenix.Check)
        Dim oPanel = CType(Controls("Dialog"), Panel)
        If sender.Checked Then
            Dim aCheck = OForm.XETag.Attribute(sender, "relation")
            Dim listCheck = oPanel.Controls.OfType(Of Galdenix.Check).Where(Function(C) C.Name <> sender.Name And OForm.XETag.Attribute(C, "relation").Contains(aCheck)).ToList
            For Each C As Galdenix.Check In listCheck
                C.Checked = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Validates the period before a grouped search; with no grouping checked, the dates are not
    ''' examined. Otherwise De and Ate must be filled and in order, and the span is limited by
    ''' grouping to 365 days, 48 weeks or 60 months, with no limit for yearly grouping. The first
    ''' failing case, in the order written, shows its message and takes focus; on success focus goes
    ''' to FGrade.
    ''' </summary>
    Private Function VDIntervalos(sender As Button) As Boolean
        Dim IControles = Controls("Dialog").Controls("Pesquisas")
        Dim listCheck As New List(Of Galdenix.Check)
        listCheck.Add(CType(IControles.Controls("agDia"), Galdenix.Check))
        listCheck.Add(CType(IControles.Controls("agSemana"), Galdenix.Check))
        listCheck.Add(CType(IControles.Controls("agMes"), Galdenix.Check))
        listCheck.Add(CType(IControles.Controls("agAno"), Galdenix.Check))
        Dim butAgrupa As List(Of Galdenix.Check) = listCheck
        Dim nCondAgrupa As Boolean = butAgrupa.All(Function(X) X.Checked = False)
        Dim ok As Boolean = False
        Dim nControl As IntPtr = FGrade.Handle
        Select Case True
            Case nCondAgrupa
                ok = True
            Case IControles.Controls("De").Text = ""
                MessageBox.Show("Necessário informar período inicial", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                nControl = IControles.Controls("De").Handle
            Case IControles.Controls("Ate").Text = ""
                MessageBox.Show("Necessário informar período final", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                nControl = IControles.Controls("Ate").Handle
            Case DateDiff("d", CDate(IControles.Controls("De").Text), CDate(IControles.Controls("Ate").Text)) < 0
                MessageBox.Show("Data Final dever maior ou igual a inicial.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                nControl = IControles.Controls("De").Handle
            Case CType(IControles.Controls("agDia"), Galdenix.Check).Checked
                Select Case True
                    ' DateDiff counts boundaries crossed, so an Ate 365 days after De passes and
                    ' one day more fails.
                    Case DateDiff("d", CDate(IControles.Controls("De").Text), CDate(IControles.Controls("Ate").Text)) > 365
                        MessageBox.Show("Limite de dias = 365", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        nControl = IControles.Controls("De").Handle
                    Case Else
                        ok = True
                End Select
            Case CType(IControles.Controls("agSemana"), Galdenix.Check).Checked
                Select Case True
                    ' With 'ww', DateDiff counts the week starts (Sundays by default) between the
                    ' two dates.
                    Case DateDiff("ww", CDate(IControles.Controls("De").Text), CDate(IControles.Controls("Ate").Text)) > 48
                        MessageBox.Show("Limite de semanas = 48", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        nControl = IControles.Controls("De").Handle
                    Case Else
                        ok = True
                End Select
            Case CType(IControles.Controls("agMes"), Galdenix.Check).Checked
                Select Case True
                    Case DateDiff("m", CDate(IControles.Controls("De").Text), CDate(IControles.Controls("ate").Text)) > 60
                        MessageBox.Show("Limite de meses = 60", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        nControl = IControles.Controls("De").Handle
                    Case Else
                        ok = True
                End Select
            Case Else
                ok = True
        End Select
        Control.FromHandle(nControl).Focus()
        Return ok
    End Function

    ''' <summary>
    ''' For a non-numeric report name, the report gets a tab-separated argument made of the report,
    ''' 'GestaoFinanceira;' plus the key, the grid title and the form title; it is cleared once the
    ''' report is built. A numeric report opens a browse instead: xmlbrowse is set from defaultvalue
    ''' for that call only and emptied afterwards, re-reading the Tag first so anything the browse
    ''' wrote there is kept.
    ''' </summary>
    Private Function IReport(sender As Control, elem As XElement) As Boolean
        Dim cond As Boolean = True
        If Not IsNumeric(clsPesquisa.report) Then
            AGEDeclares.Mula.argReport = clsPesquisa.report & vbTab & "GestaoFinanceira;" & nPesquisa & vbTab & Me.Controls("HGrade").Text & vbTab & CType(Me, Form).Text
            FReport.MontarReport(Me.Controls, FGrade.CurrentRow, "", 1, "")
            AGEDeclares.Mula.argReport = ""
            FReport.Dispose()
            Cursor.Current = Cursors.Default
        Else
            elem.@xmlbrowse = elem.@defaultvalue
            sender.Tag = elem.ToString
            Call New AGEForms.FormControls().ClickBrowse(sender, New EventArgs)
            elem = XElement.Parse(sender.Tag.ToString)
            elem.@xmlbrowse = ""
            sender.Tag = elem.ToString
        End If
        Return cond
    End Function

    ''' <summary>
    ''' Same report steps as the first branch of IReport, without setting argReport, so the caller
    ''' must set it beforehand.
    ''' </summary>
    Private Sub ShowReport()
        FReport.MontarReport(Me.Controls, FGrade.CurrentRow, "", 1, "")
        AGEDeclares.Mula.argReport = ""
        FReport.Dispose()
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Builds the Excel settings here, replacing any taken from the layout: the workbook, a
    ''' worksheet from the last view button's wks attribute, the pathExcel folder and a header
    ''' colour pair. It then exports both grids with the title and returns False even after
    ''' exporting.
    ''' </summary>
    Private Function ExportExcel(sender As Button) As Boolean
        Dim wks = OForm.XETag.Attribute(curVisao, "wks")
        Dim xml = String.Format("<Excel workbook='GestaoVenda.xlsx' worksheet='{0}' folder='{1}' >" & vbCrLf &
                                "<HeaderColor BackColor='#EBEDEF' ForeColor='#02735E' />" & vbCrLf &
                                "</Excel>", wks, pathExcel)
        xeExcel = New XElement(XElement.Parse(xml))
        If Not xeExcel Is Nothing Then
            Me.Cursor = Cursors.WaitCursor
            AGEControls.GridHeaderDetailExcell(dgHeader, FGrade, dtPesquisa, xeExcel, HGrade.Text)
            Me.Cursor = Cursors.Default
        End If
        Return False
    End Function

#Region "Imprimir Etiqueta"
    Private Function EscEtiqueta(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim nForms() As String = dgr.Cells("Query").FormattedValue.ToString.Split(";")
        Dim sql() As String = DBSQL.Funcs.GetQuery(Me.Name, nForms(0), nForms(1))
        If sql(0) = "" Then Return False
        '13/12/2023
        sql(0) = sql(0).Replace("@EtiquetaNr", TextoSql(dgr.Cells("EtiquetaNr").Value))
        Dim arNames = sql(1).Split(",")
        For Each Dn As String In arNames
            sql(0) = sql(0).Replace(String.Format("@{0}", Dn), TextoSql(CType(FGrade, DataGridView).SelectedRows(0).Cells(Dn).Value))
        Next
        '13/12/2023
        dtEtiqueta = New DataTable
        dtEtiqueta.Columns.Add("EtiquetaNr", GetType(String))
        dtEtiqueta.Columns.Add("Query", GetType(String))
        dtEtiqueta.Rows.Add(dgr.Cells("EtiquetaNr").FormattedValue, sql(0))
        PrintETQ.ShowDialog(Me)
        Return True
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, turning d'agua into
    ''' d''agua; a Nothing value gives an empty string.
    ''' </summary>
    Private Function TextoSql(valor As Object) As String
        Return CStr(valor).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Copies the row built by EscEtiqueta into F's EtiquetaNr and Query fields, so EscEtiqueta
    ''' must run first.
    ''' </summary>
    Private Function CargaETQ(F As Form) As Boolean
        F.Controls("EtiquetaNr").Text = dtEtiqueta.Rows(0).Item("EtiquetaNr")
        F.Controls("Query").Text = dtEtiqueta.Rows(0).Item("Query")
        Return True
    End Function

    ''' <summary>
    ''' Refused when more than one row is selected; the label list comes from the query in the
    ''' button's Tag.
    ''' </summary>
    Private Function ShowEtiqueta(sender As Button) As Boolean
        If FGrade.SelectedRows.Count > 1 Then Return False
        Return ShowDTBrowse(sender)
    End Function
#End Region

    ''' <summary>
    ''' Browses a table that GetTable loads from the query named in the Tag's Browse element. With
    ''' no rows, no dialog opens and the result stays False; otherwise the result is True only when
    ''' the dialog sets choice='true'.
    ''' </summary>
    Private Function ShowDTBrowse(sender As Control) As Boolean
        Dim dt = New DataTable
        Dim xe = New XElement(XElement.Parse(sender.Tag.ToString).Element("Browse"))
        GetTable(xe, dt)
        If dt.Rows.Count > 0 Then
            Dim XEGridStyle = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
            Dim browseclass = New ETL.ETLBrowse With {.ShowInTaskbar = False}
            browseclass.ShowBrowse(sender, XEGridStyle, dt)
            browseclass.Dispose()
            xe = New XElement(XElement.Parse(sender.Tag.ToString))
            ShowDTBrowse = xe.Element("Browse").Attribute("choice").Value = "true"
        End If
        dt.Clear()
        dt.Dispose()
    End Function

    Private Function IChart(sender As Button) As Boolean
        Dim xe = New XElement(XElement.Parse(CType(sender, Control).Tag))
        Dim oGrafico As Panel = CType(Controls(xe.@active), Panel)
        oGrafico.Visible = True
        oGrafico.Controls("Header").Controls("HChart").Text = HGrade.Text
        For Each xA In xe.Elements("Deactive").Attributes
            Controls(xA.Name.ToString).Visible = False
        Next
        ' The search's chart (JSONParam chart names its XML) is built once per search, its series
        ' bound (BindChartData) to the rows found, kept in dsChart as table Pesquisa.
        If dsChart.Tables.Count > 0 Then Return True
        Dim xeChart = OForm.Controls.OpenXElement(clsPesquisa.chart, ETL.Global.PathXML)
        If xeChart Is Nothing Then Return False
        ' The chart table is a copy of the current view, so an active filter or sort also applies
        ' to the chart.
        dsChart.Tables.Add(dtPesquisa.DefaultView.ToTable("Pesquisa"))
        For Each xc As XElement In xeChart.Elements
            Dim oChart = CType(oGrafico.Controls("Charts").Controls(xc.@Name), DataVisualization.Charting.Chart)
            oChart.Legends.Clear()
            oChart.Titles.Clear()
            oChart.Series.Clear()
            oChart.ChartAreas.Clear()
            OForm.Funcs.XEControlsProp(oChart, xc)
            For Each el In {"Title", "Legend", "ChartAreas", "Series"}
                ' Each section present in the chart XML is handled by the AGEControls method named
                ' Chart plus the section name, called by reflection.
                If xc.Element(el) IsNot Nothing Then GetType(AGEControls).GetMethod("Chart" & el).Invoke(Nothing, {xc.Element(el), oChart})
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' BindChart(0) names the X and Y columns and BindChart(1) names the table in dsChart, so
    ''' {"Mes,Valor", "Pesquisa"} plots Valor against Mes.
    ''' </summary>
    Private Function BindChartData(BindChart() As String, ChartSerie As DataVisualization.Charting.Series) As Boolean
        Dim arChar() = BindChart(0).Split(",")
        ChartSerie.Points.DataBind(dsChart.Tables(BindChart(1)).DefaultView, arChar(0), arChar(1), Nothing)
        Return True
    End Function
    ''' <summary>
    ''' Refills dt from a stored query, and dt stays empty when no query is found. Parameters come
    ''' only from controls, since no rows are passed, so names without a control are sent as DBNull.
    ''' </summary>
    Private Sub GetTable(ByVal e As XElement, ByVal dt As DataTable)
        dt.Rows.Clear()
        Dim query() As String = DBSQL.Funcs.GetQuery(Me.Name, e.@query, e.@number)
        If query(0) = "" Then Exit Sub

        Dim Parameters As List(Of SqlParameter) = StringDataRowParameters(query(1), New List(Of DataRow))
        Using adp As New SqlClient.SqlDataAdapter(query(0), ETL.Global.SQLConnect)
            adp.SelectCommand.Parameters.AddRange(Parameters.ToArray)
            adp.Fill(dt)
        End Using
    End Sub

    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlParameter)
        Dim nParameters As New List(Of SqlParameter)
        Dim oParam() = Qry.Split(",")
        Dim ListCtrs As New List(Of Control)
        For Each C In oParam
            Dim Ctr = Me.Controls.Find(C, True).FirstOrDefault
            If Ctr IsNot Nothing Then
                ListCtrs.Add(Ctr)
                oParam = oParam.Where(Function(w) w IsNot C).ToArray
            End If
        Next
        DBSQL.Funcs.CtrlsParameters(ListCtrs, nParameters, False)
        For Each Row As DataRow In Rows
            For Each sParam In oParam
                If Row.Table.Columns.Contains(sParam) Then
                    nParameters.Add(New SqlParameter("@" & sParam, Row.Item(sParam)))
                    oParam = oParam.Where(Function(w) w IsNot sParam).ToArray
                End If
            Next
        Next
        For Each sParam In oParam
            nParameters.Add(New SqlParameter("@" & sParam, DBNull.Value))
        Next
        Return nParameters
    End Function

    ''' <summary>
    ''' Adjusts ValorPedido in every result row according to status and movement, so a movement-2
    ''' row of 150 becomes -150; it always returns True.
    ''' </summary>
    Private Function VDStatus(sender As TextBox, elem As XElement) As Boolean
        Dim ValidStatus As Boolean = True
        For i As Integer = 0 To dtPesquisa.Rows.Count - 1 Step 1
            Select Case True
                ' Only the first matching case applies, so a row with status 1 and movement 2 ends
                ' at 0, not negated.
                Case dtPesquisa.Rows(i)("ComprovanteStatus") = 1
                    dtPesquisa.Rows(i)("ValorPedido") = 0
                Case dtPesquisa.Rows(i)("MovimentoNr") = 2
                    dtPesquisa.Rows(i)("ValorPedido") = -dtPesquisa.Rows(i)("ValorPedido")
            End Select
        Next
        Return ValidStatus
    End Function

    ''' <summary>
    ''' When a validity value is entered without an operator, the operator defaults to equality,
    ''' shown as 'Igual' with the symbol '='.
    ''' </summary>
    Private Sub VDOperadores()
        If Controls("Validade").Text <> "" And Controls("opDValidade").Text = "" Then
            Controls("opDValidade").Text = "Igual"
            Controls("opValidade").Text = "="
        End If
    End Sub

    ''' <summary>
    ''' Shows the form-level panel named by the Tag's active attribute and hides those named in its
    ''' Deactive elements, as ShowCriterio does inside Dialog.
    ''' </summary>
    Private Function PanelClose(sender As Button) As Boolean
        Dim xe = New XElement(XElement.Parse(CType(sender, Control).Tag))
        CType(Controls(xe.@active), Panel).Visible = True
        For Each xA In xe.Elements("Deactive").Attributes
            CType(Controls(xA.Name.ToString), Control).Visible = False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Offers as grouping options every TextBox whose notify attribute matches sender's relation,
    ''' each with its caption and anumber, and returns whether one was chosen.
    ''' </summary>
    Private Function ShowAgrupar(sender As Control) As Boolean
        Dim notify As String = OForm.XETag.Attribute(sender, "relation")
        Dim dblst As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Controls.OfType(Of Control)(), New List(Of Control), {"TextBox"}, "notify", {notify}, "[")
        Dim dtLista As New DataTable
        dtLista.Columns.Add("Agrupa", GetType(String))
        dtLista.Columns.Add("AgrupaNr", GetType(String))
        For Each item As Control In dblst
            dtLista.Rows.Add(OForm.XETag.Caption(item), OForm.XETag.Attribute(item, "anumber"))
        Next
        Dim XEGridStyle = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Dim browseclass = New ETL.ETLBrowse With {.ShowInTaskbar = False}
        browseclass.ShowBrowse(sender, XEGridStyle, dtLista)
        browseclass.Dispose()
        dtLista.Clear()
        dtLista.Dispose()
        Dim xe = New XElement(XElement.Parse(sender.Tag.ToString))
        Return xe.Element("Browse").Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Turns the status choice into a list of codes for the query, three-digit and comma-joined:
    ''' '1' gives '-001,000,105,001', '5' gives '101,151', and an empty or unlisted value gives an
    ''' empty string.
    ''' </summary>
    Private Sub MountInStatus()
        Dim nInStatus() As Integer = {}
        Dim pAgrupa = Controls("Dialog").Controls("Pesquisas")
        Select Case pAgrupa.Controls("pdStatusNr").Text
            Case ""
            Case "0" 'Todos
                nInStatus = {-2}
            Case "1" 'Comprovantes
                nInStatus = {-1, 0, 105, 1}
            Case "2", "3", "4" 'Cancelado
                nInStatus = {100, 150}
            Case "5" 'Não Baixados
                nInStatus = {101, 151}
        End Select
        pAgrupa = Nothing
        Dim nAplStatus As String = ""
        For Each [aS] As Integer In nInStatus
            nAplStatus &= String.Format("{0},", String.Format("{0:000}", [aS]))
        Next
        Controls("InStatus").Text = nAplStatus.Trim(",")
    End Sub

    ''' <summary>
    ''' Suspending and then resuming layout makes the grid run a single layout pass once binding
    ''' completes.
    ''' </summary>
    Private Sub FGrade_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        FGrade.SuspendLayout()
        FGrade.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Stores the chosen comparison. sender shows the chosen row's cell named like sender and takes
    ''' the description as its tip, and the description with spaces removed names a property of
    ''' CompareQuery whose value goes into Operador. The description 'Maior Igual' therefore looks
    ''' up a CompareQuery property named MaiorIgual.
    ''' </summary>
    Private Function EscCompare(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = dgr.Cells(sender.Name).FormattedValue
        CType(sender, Button).TipLabel = dgr.Cells("Descricao").FormattedValue
        Dim sMethod As String = dgr.Cells("Descricao").FormattedValue.ToString.Replace(" ", "")
        Dim oOperador = New CompareQuery
        Controls("Operador").Text = oOperador.GetType.GetProperty(sMethod).GetValue(oOperador, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Lists each readable and writable property of CompareSymbol as its value plus its name with
    ''' underscores turned into spaces, so a property Maior_Igual shows as 'Maior Igual'.
    ''' </summary>
    Private Function ShowCompare(sender As Button) As Boolean
        Dim oOperador = New CompareSymbol
        Dim dt As New DataTable
        Dim nI As Integer = 0
        dt.Columns.Add("Compara", GetType(String))
        dt.Columns.Add("Descricao", GetType(String))
        For Each prop As System.Reflection.PropertyInfo In oOperador.GetType().GetProperties().Where(Function(pi) pi.CanRead AndAlso pi.CanWrite)
            Dim value As Object = prop.GetValue(oOperador, Nothing)
            dt.Rows.Add()
            dt.Rows(nI)("Compara") = value
            dt.Rows(nI)("Descricao") = prop.Name.Replace("_", " ")
            nI += 1
        Next
        Dim XEGridStyle = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Dim browseclass As New ETL.ETLBrowse
        browseclass.ShowInTaskbar = False
        browseclass.ShowBrowse(sender, XEGridStyle, dt)
        browseclass.Dispose()
        dt.Clear()
        dt.Dispose()
        Dim xe = New XElement(XElement.Parse(sender.Tag.ToString))
        Return xe.Element("Browse").Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Toggles a one-cell filter on the view of dtPesquisa. With no filter active, the current
    ''' cell's column, Operador and value form the filter, the title shows it, and the cursor goes
    ''' to the first remaining row. With a filter active, it is removed and the cursor returns to
    ''' the row saved when filtering; the header totals are then summed over the rows shown.
    ''' </summary>
    Private Function FilterTable(sender As Button) As Boolean
        If FGrade.CurrentCell Is Nothing Then Return False
        Dim Operador As String = Controls("Operador").Text
        Dim iFilterTable As String = ""
        Dim nRNewSelect As Integer = 0
        With FGrade
            .EnterLeave = False
            Dim r = .Rows(.CurrentCell.RowIndex)
            Dim c = .CurrentCell.ColumnIndex
            If dtPesquisa.DefaultView.RowFilter = "" Then
                Dim sColuna As String = String.Format("{0}{1}{2}", .Columns(c).HeaderText.Replace(vbCr, ""), Operador, r.Cells(c).FormattedValue)
                ' Empty cells: for text, '=' gives Col='' or Col Is Null, '<>' gives Col<>'' and
                ' Not Col Is Null, and any other operator is refused; for other types the filter
                ' is Col Is Null, or Not Col Is Null for '<>'.
                If IsDBNull(r.Cells(c).Value) Then
                    Dim rType As Type = .Columns(c).ValueType
                    Select Case True
                        Case rType = GetType(String)
                            If Operador = "=" Or Operador = "<>" Then
                                iFilterTable = .CurrentCell.OwningColumn.Name & Operador & If(Operador = "=", "'' or ", "'' and Not ") & .CurrentCell.OwningColumn.Name & " Is Null"
                                sColuna &= " - Vazio"
                            Else
                                Return False
                            End If
                        Case Else
                            sColuna = .Columns(c).HeaderText.Replace(vbCr, "") & Operador & "Vazio"
                            If Operador <> "<>" Then
                                iFilterTable = .CurrentCell.OwningColumn.Name & " Is Null"
                            Else
                                iFilterTable = "Not " & .CurrentCell.OwningColumn.Name & " Is Null"
                            End If
                    End Select
                Else

                    Select Case True
                        ' Numbers are compared as Decimal on both sides, with the shown value read
                        ' by DBNumber. Text allows only = and <>, with quotes doubled, as in
                        ' Status='A', and other types are compared against the quoted value.
                        Case .Columns(c).ValueType Is GetType(Decimal) OrElse .Columns(c).ValueType Is GetType(Double) OrElse .Columns(c).ValueType Is GetType(Int32)
                            iFilterTable = "Convert(" & .CurrentCell.OwningColumn.Name & ",System.Decimal)" & Operador & "Convert(" & Aplicacao.DBNumber(.CurrentCell.FormattedValue) & ",System.Decimal)"
                        Case .Columns(c).ValueType Is GetType(String)
                            If Operador = "=" Or Operador = "<>" Then
                                iFilterTable = .CurrentCell.OwningColumn.Name & Operador & "'" & .CurrentCell.Value.ToString.Replace("'", "''") & "'"
                            Else
                                Return False
                            End If
                        Case Else
                            iFilterTable = .CurrentCell.OwningColumn.Name & Operador & "'" & .CurrentCell.Value.ToString.Replace("'", "''") & "'"
                    End Select
                    iFilterTable = iFilterTable
                End If
                ' True and False in the displayed filter read as Sim and Não.
                HGrade.Text = clsPesquisa.header & " - " & sColuna.Replace("True", "Sim").Replace("False", "Não")
                nRowSelect = FGrade.CurrentRow.Index
                dtPesquisa.DefaultView.RowFilter = iFilterTable
            Else
                dtPesquisa.DefaultView.RowFilter = ""
                HGrade.Text = clsPesquisa.header
                nRNewSelect = nRowSelect
            End If

            ' ResizeCol runs again because filtering can show or hide the vertical scroll bar.
            If FGrade.Rows.Count > 0 Then
                If Not String.IsNullOrEmpty(clsPesquisa.colresize) Then
                    ResizeCol()
                End If
                ' c is the column of the cell that was current before the toggle, so the cursor
                ' stays in that column.
                .CurrentCell = FGrade.Item(c, nRNewSelect)
                .CurrentCell.Selected = True
                .Focus()
                .LeaveCell = True
            Else
                .Focus()
            End If
        End With
        ' Totals come from the full table when no filter is active, and from a copy of the
        ' filtered view otherwise.
        If clsPesquisa.rowtotal > 0 Then
            If dtPesquisa.DefaultView.RowFilter = "" Then
                OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
            Else
                OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa.DefaultView.ToTable, clsPesquisa.rowtotal - 1)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sorts by the current column in the direction held in the button's defaultvalue, puts the
    ''' sort text in the button's tool tip and clears the tip of the paired button named by friend.
    ''' </summary>
    Private Function OrderTable(sender As Button) As Boolean
        Dim Direc As String = OForm.XETag.Attribute(sender, "defaultvalue")
        Dim SortX As String = OForm.XETag.Attribute(sender, "friend")

        Dim xb As String = SortTable(Direc)
        TTForm.SetToolTip(sender, xb)
        TTForm.SetToolTip(sender.Parent.Controls(SortX), "")
        Return True
    End Function

    ''' <summary>
    ''' The sort is the column name, the direction and clsPesquisa.xorder appended as is: with
    ''' xorder ',Data' and direction ' DESC', column Valor sorts by 'Valor DESC,Data'. The returned
    ''' text leaves out xorder when xorder is just ',' plus this column's name, such as ',Valor' on
    ''' Valor.
    ''' </summary>
    Private Function SortTable(ByVal Direcao As String) As String
        Dim RetSort As String = ""
        With FGrade
            .EnterLeave = False
            Dim r = .CurrentCell.RowIndex
            Dim c = .CurrentCell.ColumnIndex
            dtPesquisa.DefaultView.Sort = .Columns(c).Name & Direcao & clsPesquisa.xorder.ToString
            If "," & .Columns(c).Name.ToLower = clsPesquisa.xorder.ToString.ToLower Then
                RetSort = .Columns(c).HeaderText.Replace(vbCr, "")
            Else
                RetSort = .Columns(c).HeaderText.Replace(vbCr, "") & clsPesquisa.xorder.ToString
            End If
            ' The cursor goes back to the same row and column indexes, which after sorting may
            ' hold a different row.
            .CurrentCell = FGrade.Item(c, r)
            .Focus()
            .LeaveCell = True
        End With
        Return RetSort
    End Function

    ''' <summary>
    ''' Opens the current row's purchase order in the PedidoCompra form, reusing an open one or
    ''' creating one shown with this form's owner. The LINQ query is lazy, so Count checks the open
    ''' forms after Show and is 0 only if the new form closed itself while loading. The order is
    ''' then loaded by calling its CancelInput, SetComps and GetPedido by name, with this form's
    ''' handle passed to GetPedido, and focus returns to this form.
    ''' </summary>
    Private Function GetOrigem(sender As Button) As Boolean
        If FGrade.CurrentRow Is Nothing Then Return True
        Dim [oF] = From X As Form In System.Windows.Forms.Application.OpenForms Where X.Name = PedidoCompra.Name
        Dim frmOrigem As Form = [oF].FirstOrDefault
        If frmOrigem Is Nothing Then
            frmOrigem = New PedidoCompra
            frmOrigem.Show(Me.Owner)
            If [oF].Count = 0 Then Return True
        End If
        frmOrigem.Select()
        Dim dr1 = FGrade.CurrentRow
        FormsMetodo("CancelInput", frmOrigem, {False})
        FormsMetodo("SetComps", frmOrigem, {})
        frmOrigem.Controls("Serie").Text = dr1.Cells("Serie").FormattedValue
        frmOrigem.Controls("PedidoNr").Text = dr1.Cells("PedidoNr").Value
        FormsMetodo("GetPedido", frmOrigem, {Me.Handle})
        dr1 = Nothing
        MyBase.Select()
        Return True
    End Function

    ''' <summary>
    ''' Offers the two targets for copying the grid's products: a purchase order or a sales order.
    ''' </summary>
    Private Function ShowIntegrar(sender As Control) As Boolean
        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn("Opcao"))
        dt.Rows.Add({"Pedido de Compra"})
        dt.Rows.Add({"Pedido de Venda"})
        Dim XEGridStyle = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Using browseclass = New ETL.ETLBrowse With {.ShowInTaskbar = False}
            browseclass.ShowBrowse(sender, XEGridStyle, dt)
        End Using
        Dim xe = New XElement(XElement.Parse(sender.Tag.ToString))
        Return xe.Element("Browse").Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Dispatches on the chosen text; any other text does nothing.
    ''' </summary>
    Private Function EscIntegrar(sender As Control, dgr As DataGridViewRow) As Boolean
        Cursor = Cursors.WaitCursor
        Select Case dgr.Cells(0).FormattedValue
            Case "Pedido de Compra"
                PopPedidoCompra()
            Case "Pedido de Venda"
                PopPedidoVenda()
            Case Else
        End Select
        Cursor = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Copies the grid's products (Codigo, Qtde, and PrecoVendido when that column exists) into an
    ''' open PedidoCompra whose header is ready for an insert. Without that form open a message asks
    ''' for it, and a header that is not ready stops the copy silently.
    ''' </summary>
    Private Function PopPedidoCompra() As Boolean
        Dim Cond As Boolean = False
        Dim frmOrigem As PedidoCompra = CType((From X As Form In System.Windows.Forms.Application.OpenForms Where X.Name = PedidoCompra.Name).FirstOrDefault, PedidoCompra)
        Select Case True
            Case frmOrigem Is Nothing
                MessageBox.Show("Necessário abrir formulário Pedido de Compra e preencher os dados do cabeçalho", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case Not Pedidos.GetEventoPronto(frmOrigem.Controls.OfType(Of Control)(), "insert", "ev.", False)
            Case Else
                Dim nPVendido As String = ""
                If FGrade.Columns.Contains("PrecoVendido") Then
                    nPVendido = "PrecoVendido"
                End If
                frmOrigem.InvokePopulateProdutos(FGrade, "Codigo", "Qtde", nPVendido)
                Cond = True
        End Select
        Return Cond
    End Function
    ''' <summary>
    ''' Same steps as PopPedidoCompra, for an open PedidoVenda form.
    ''' </summary>
    Private Function PopPedidoVenda() As Boolean
        Dim Cond As Boolean = False
        Dim frmOrigem As PedidoVenda = CType((From X As Form In System.Windows.Forms.Application.OpenForms Where X.Name = PedidoVenda.Name).FirstOrDefault, PedidoVenda)
        Select Case True
            Case frmOrigem Is Nothing
                MessageBox.Show("Necessário abrir formulário Pedido de Venda e preencher os dados do cabeçalho", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case Not Pedidos.GetEventoPronto(frmOrigem.Controls.OfType(Of Control)(), "insert", "ev.", False)
            Case Else
                Dim nPVendido As String = ""
                If FGrade.Columns.Contains("PrecoVendido") Then
                    nPVendido = "PrecoVendido"
                End If
                frmOrigem.InvokePopulateProdutos(FGrade, "Codigo", "Qtde", nPVendido)
                Cond = True
        End Select
        Return Cond
    End Function

    ''' <summary>
    ''' After confirmation, sets ComprovanteStatus of the single selected order to -1 and records
    ''' the user and the time. With no current row or none selected nothing happens, and more than
    ''' one selected row gets a warning. An update that touches no row shows its own message and
    ''' other errors are logged. Only when a row changed is it removed from dtPesquisa, which drops
    ''' it from the bound grid, and the header totals recomputed.
    ''' </summary>
    Private Function LiberaCarteira(sender As Button) As Boolean
        Select Case True
            Case FGrade.CurrentRow Is Nothing
            Case FGrade.SelectedRows.Count = 0
            Case FGrade.SelectedRows.Count > 1
                MessageBox.Show("Opção permitida somente Pedido a Pedido", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Case Else
                If MsgBox(String.Format("O Status do pedido selecionado será alterado para 'Carteira'.{0} Deseja Continuar?", vbCr & vbCr), MsgBoxStyle.YesNo + vbQuestion, Me.Text) = MsgBoxResult.No Then Return True
                Dim cTeste As Integer = -1
                Dim SQL As String
                Dim drs As DataGridViewRow = FGrade.SelectedRows(0)
                Dim Parameters As List(Of SqlParameter)
                Parameters = New List(Of SqlParameter)
                Parameters.Add(New SqlParameter("@Carteira", cTeste))
                Parameters.Add(New SqlParameter("@User", ETL.Global.keyUserNr))
                Parameters.Add(New SqlParameter("@LiberadoEm", Now))
                Parameters.Add(New SqlParameter("@Serie", drs.Cells("Serie").FormattedValue))
                Parameters.Add(New SqlParameter("@PedidoNr", drs.Cells("PedidoNr").Value))
                SQL = "UPDATE PedidoCompra SET ComprovanteStatus=@Carteira,LiberadoCPor=@User,LiberadoCEm=@LiberadoEm WHERE Serie=@Serie AND PedidoNr=@PedidoNr"
                Dim nRows As Integer
                Try
                    Using comand As SqlCommand = New SqlCommand() With {
                        .CommandText = SQL,
                        .Connection = ETL.Global.SQLConnect
                    }
                        comand.Parameters.AddRange(Parameters.ToArray)
                        nRows = comand.ExecuteNonQuery
                        comand.Parameters.Clear()
                        If nRows = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar pedido para 'Carteira'")
                    End Using
                Catch ex As AGEClass.DataException
                    MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Não foi possível atualizar pedido para 'Carteira'", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    DGCodes.AGESaveLog($"{Me.Name}-LiberaCarteira", ex.Message, "")
                End Try
                If nRows > 0 Then
                    dtPesquisa.Rows.Remove(drs.DataBoundItem.Row)
                    If clsPesquisa.rowtotal > 0 Then
                        OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
                    End If
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Calls a private method of another form by name, ignoring case, with obj as its arguments. A
    ''' name with no such method returns True without a call, and a result other than Nothing is
    ''' converted to Boolean. An exception shows the method's own error, which Invoke wraps as the
    ''' inner exception, and gives False.
    ''' </summary>
    Private Function FormsMetodo(Metodo As String, F As Form, obj() As Object) As Boolean
        Dim bCond As Boolean = True
        Try
            Dim oM As Reflection.MethodInfo = F.GetType.GetMethod(Metodo, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod)
            If oM IsNot Nothing Then
                Dim fR = oM.Invoke(F, obj)
                If fR IsNot Nothing Then
                    bCond = Convert.ToBoolean(fR)
                End If
            End If
        Catch ex As Exception
            bCond = False
            MessageBox.Show(If(ex.InnerException, ex).Message, Metodo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return bCond
    End Function

    ''' <summary>
    ''' Reruns the last search with the last view button and puts focus on the header grid.
    ''' </summary>
    Private Sub Response(Hwnd As IntPtr)
        MyBase.Select()
        GetPesquisa(curVisao)
        dgHeader.Focus()
    End Sub

    ''' <summary>
    ''' Opens the control editor for sender and returns whether the return attribute of sender's Tag
    ''' was set to 'true'.
    ''' </summary>
    Private Function ShowEditControl(sender As Button) As Boolean
        Dim ecControl = New EditControl With {.ShowInTaskbar = False}
        ecControl.ShowForm(sender, "")
        Return OForm.XETag.Attribute(sender, "return") = "true"
    End Function

End Class
