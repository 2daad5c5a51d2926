' A borderless sales-management form that closes itself during Load unless the user has read
' access, the control layout loads and the initial setup succeeds. Only after those checks are the
' grids and the caption label found by name and given their key, scroll, binding and focus
' handlers. Button handlers receive the pressed button and read XML from its Tag to choose which
' panels to show, hide or clear, and which criteria to check before a search. The result table,
' the search text, the caption and the header grid are shared by the search buttons, CancelInput
' and ResetPesquisa, which return them to the idle state.
Imports System.Data.SqlClient
Imports AGEClass
Imports OForm

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GestaoVendas
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' CancelInput resets this to an empty string.
    ''' </summary>
    Private chartActive As String = ""
    Private lastScrollValue As Integer = 0

    Dim keyDirection As Keys = Keys.Right
    Dim ListParsPesquisa As New List(Of SqlParameter)

    Dim WhereModelo As String = ""
    Dim WColResize As Integer = 0

    ''' <summary>
    ''' Caption label above the result grid, found by name during Load. Its text is the form title
    ''' when idle, and the height of its parent is stored in its Tag as defaultvalue.
    ''' </summary>
    Dim HGrade As Label

    Dim curVisao As Galdenix.Button
    Private nRowSelect As Integer = 0
    Private pathExcel As String = ""
    Private nTempo As Integer
    Private xeExcel As XElement
    Private xeSpan As XElement
    ''' <summary>
    ''' Text of the current search. ResetPesquisa adds it to the logged "not found" entry and then
    ''' empties it.
    ''' </summary>
    Private nPesquisa As String = ""
    ''' <summary>
    ''' Result rows of the current search. FormClosed sets it to Nothing, so ResetPesquisa tests for
    ''' Nothing before clearing it.
    ''' </summary>
    Private dtPesquisa As New DataTable
    ''' <summary>
    ''' Permission row loaded by FormAcessos. ActiveBotoeira reads per-button Boolean columns from
    ''' it by button name.
    ''' </summary>
    Private drAcesso As DataRow

    Private drPersonal As DataRow
    Private dtEtiqueta As New DataTable

    Private clsAcesso As New Acessocls
    Private TTForm As ToolTip
    ''' <summary>
    ''' Typed as Object, so members such as botoeira are late-bound and resolved only at run time.
    ''' </summary>
    Private clsPesquisa As Object = New AGEPesquisa

    Private clsQuery As New AGEQuery

    ''' <summary>
    ''' Not created here: Load finds the control named "dgDados", so this field stays Nothing until
    ''' Load passes its checks.
    ''' </summary>
    Private FGrade As MeGrid.Grid
    Private dgHeader As MeGrid.Grid
    Private dsChart As DataSet = New DataSet

    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'GestaoVendas
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(221, 136)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "GestaoVendas"
        Me.Text = "Gestão de Vendas"
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Adds the WS_EX_COMPOSITED extended style, so Windows paints the form and all its children
    ''' double-buffered, which cuts flicker when many panels change visibility.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' The F1 to F11 values in Keys are contiguous, and every key in that range is handled here
    ''' before the focused control sees it. A key with no case in TeclasAcao is consumed and does
    ''' nothing. Modifiers are OR-ed into keyData, so Shift+F5 falls outside the range and passes
    ''' through.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If (keyData >= Keys.F1 And keyData <= Keys.F11) Then
            TeclasAcao(keyData)
            Return True
        Else
            If keyData = Keys.Back Then
                Return MyBase.ProcessCmdKey(msg, keyData)
            Else
                Return MyBase.ProcessCmdKey(msg, keyData)
            End If
        End If
    End Function

    ''' <summary>
    ''' F1 opens a help-desk search with the form caption as the term, with spaces turned into "+":
    ''' "Gestão de Vendas" becomes "Gestão+de+Vendas". F3 returns the form to idle. F11 acts only
    ''' under an attached debugger and writes "GestaoVendas,GestaoVendas," into the DDE control of
    ''' an ETL.Programador.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim nProg As New ETL.Programador
                    nProg.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select
    End Sub

    ''' <summary>
    ''' DataGridView rejects a total FillWeight above 65535. At the default weight of 100 that limit
    ''' is reached at 656 columns, but at weight 1 wide result sets stay under it and all fill
    ''' columns share the width equally.
    ''' </summary>
    Private Sub FGrade_ColumnAdded(ByVal sender As Object, ByVal e As DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub

    Private Sub dgHeader_ColumnAdded(ByVal sender As Object, ByVal e As DataGridViewColumnEventArgs)
        e.Column.FillWeight = 1
    End Sub

    Private Sub dgHeader_LostFocus(sender As Object, e As EventArgs)
        dgHeader.ClearSelection()
    End Sub

    Private Sub FGrade_RowEnter(sender As Object, e As DataGridViewCellEventArgs)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Focus goes to the order-number field before the grids are cleared, so no grid cell holds
    ''' focus while its rows vanish.
    ''' </summary>
    Private Sub CancelInput()
        Controls("Header").Controls("PVendaNr").Focus()
        FGrade.EnterLeave = False
        dgHeader.EnterLeave = False
        OForm.ext.LoadMoment(Me, True)
        ' The filter is dropped before the rows are cleared, so the next search's rows are not
        ' hidden by the previous filter.
        dtPesquisa.DefaultView.RowFilter = ""
        dtPesquisa.Clear()
        ' The data source is detached first because Rows.Clear throws on a data-bound
        ' DataGridView.
        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        dgHeader.Rows.Clear()

        HGrade.Text = "Gestão de Vendas"
        chartActive = ""
        VDVendedor()
    End Sub

    ''' <summary>
    ''' Column titles come from the Tag XML of the GridStyle label. The outcome is read from the
    ''' sender's Tag after the browse call, and only a Browse element with choice="true" gives True.
    ''' </summary>
    Private Function ShowBrowse(ByVal sender As Control) As Boolean
        Dim xeTitles As XElement = New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Dim nBrowse As ETL.ETLBrowse = New ETL.ETLBrowse()
        nBrowse.ShowInTaskbar = False
        nBrowse.ShowBrowse(sender, xeTitles, Nothing)
        nBrowse.Dispose()
        Dim xeBrowse As XElement = New XElement(XElement.Parse(sender.Tag.ToString()))
        Return (xeBrowse.Element("Browse").Attribute("choice").Value = "true")
    End Function

    ''' <summary>
    ''' Close raises FormClosed, where the form's cleanup runs.
    ''' </summary>
    Private Function MeClose(ByVal sender As Galdenix.Button) As Boolean
        Close()
        Return True
    End Function

    ''' <summary>
    ''' Each activation writes this form's window handle, as decimal text, into AGEMDI.DDE and sets
    ''' the menu buttons for this form.
    ''' </summary>
    Private Sub GestaoVendas_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
        AUTIOSQL.CurDecimal(1)
    End Sub

    ''' <summary>
    ''' Clears the menu buttons set during Activated, releases the tables and removes the form's
    ''' stored query before disposing.
    ''' </summary>
    Private Sub GestaoVendas_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Funcs.DelFormquery(Me.Name.ToString)
        TTForm = Nothing
        dtPesquisa = Nothing
        dtEtiqueta = Nothing

        Me.BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' And evaluates both operands. Access needs a row to be found and a positive Ler value, so a
    ''' user whose Ler is 0 sees the form close during Load.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim nQuery As New QSQL.UserApl
        Me.drAcesso = nQuery.GetAcesso(APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)

        Return (Not Me.drAcesso Is Nothing) And (clsAcesso.Ler > 0)
    End Function

    ''' <summary>
    ''' Each failed check closes the form and exits, so none of the lookups or handlers below run
    ''' for a rejected user.
    ''' </summary>
    Private Sub GestaoVendas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            Me.Close()
            Exit Sub
        End If
        If Not Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then
            Me.Close()
            Exit Sub
        End If
        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If
        OForm.ext.ClassInit(Me.clsPesquisa)
        ' FirstOrDefault gives Nothing when no control has this name, and the AddHandler calls
        ' below need both grids to exist.
        FGrade = Me.Controls.Find("dgDados", True).FirstOrDefault
        dgHeader = Me.Controls.Find("dgHeader", True).FirstOrDefault

        AddHandler dgHeader.KeyDown, AddressOf DG_KeyDown
        AddHandler dgHeader.LostFocus, AddressOf DG_LostFocus
        AddHandler dgHeader.ColumnAdded, AddressOf dgHeader_ColumnAdded
        dgHeader.Parent.Controls("BorderHeader").BackColor = DefaultBackColor

        GridHelper.GetSetGridSyncDown(Me.Controls("Result"))
        AddHandler FGrade.KeyDown, AddressOf DG_KeyDown
        AddHandler FGrade.Scroll, AddressOf FGrade_Scroll
        AddHandler FGrade.ColumnAdded, AddressOf FGrade_ColumnAdded
        AddHandler FGrade.DataBindingComplete, AddressOf FGrade_DataBindingComplete

        HGrade = Me.Controls.Find("HGrade", True).FirstOrDefault
        ' Records the height of the caption panel at load time in the label's Tag XML.
        OForm.XETag.SetAttribute(HGrade, "defaultvalue", CStr(HGrade.Parent.Height))

        ' Every checked list in the search panel selects item 0 when focused and drops its
        ' selection on Leave and LostFocus. This changes only the highlight, never the checks.
        With Me.Controls("Dialog").Controls("Pesquisas")
            For Each Xctrl As CheckedListBox In .Controls.OfType(Of CheckedListBox)
                AddHandler Xctrl.LostFocus, AddressOf CheckListLost
                AddHandler Xctrl.Leave, AddressOf CheckListLeave
                AddHandler Xctrl.GotFocus, AddressOf CheckListFocus
            Next
        End With
    End Sub

    Private Sub CheckListLeave(ByVal sender As Object, ByVal e As EventArgs)
        With CType(sender, CheckedListBox)
            .SelectedIndex = -1
        End With
    End Sub

    Private Sub CheckListLost(ByVal sender As Object, ByVal e As EventArgs)
        With CType(sender, CheckedListBox)
            .SelectedIndex = -1
            Dim p = CType(sender, Control)
        End With
    End Sub

    Private Sub CheckListFocus(ByVal sender As Object, ByVal e As EventArgs)
        With CType(sender, CheckedListBox)
            .SelectedIndex = 0
        End With
    End Sub

    ''' <summary>
    ''' Tag XML sets the panel switch. The active attribute names the Dialog panel to show, and each
    ''' attribute name on Deactive elements names a panel to hide. With &lt;T
    ''' active="Pesquisas"&gt;&lt;Deactive Datas=""/&gt;&lt;/T&gt;, Pesquisas is shown and Datas
    ''' hidden. The Barra marker then moves to one pixel right of the button, so Left 120 gives 121.
    ''' </summary>
    Private Function ShowCriterio(Sender As Galdenix.Button) As Boolean
        Dim xeTitle As New XElement(XElement.Parse(Sender.Tag))
        With Me.Controls("Dialog")
            .Controls(xeTitle.@active).Visible = True
            For Each xeAttr As System.Xml.Linq.XAttribute In xeTitle.Elements("Deactive").Attributes()
                .Controls(xeAttr.Name.ToString).Visible = False
            Next
        End With
        With Sender.Parent
            .Controls("Barra").Left = Sender.Left + 1
        End With
        Return True
    End Function

    ''' <summary>
    ''' Each attribute name under the Clear element names a Dialog panel whose controls are reset
    ''' with LoadMoment, the same call CancelInput makes on the whole form.
    ''' </summary>
    Private Function ClearPanels(Sender As Galdenix.Button) As Boolean
        Dim xeTitle As New XElement(XElement.Parse(Sender.Tag))
        With Me.Controls("Dialog")
            For Each xeAttr As System.Xml.Linq.XAttribute In xeTitle.Elements("Clear").Attributes()
                OForm.ext.LoadMoment(.Controls(xeAttr.Name.ToString), True)
            Next
        End With
        Return True
    End Function

    ''' <summary>
    ''' SerieX gets the element's defaultvalue only while it is empty, so a series the user typed is
    ''' kept. The result is always True.
    ''' </summary>
    Private Function PreSerie(ByVal sender As TextBox, Elem As XElement) As Boolean
        Dim ChkSend As Boolean = True

        Me.Controls("SerieX").Text = IIf(Me.Controls("SerieX").Text = "", Elem.@defaultvalue, Me.Controls("SerieX").Text)
        Return ChkSend
    End Function

    ''' <summary>
    ''' The return value comes only from GetParametros. A failing list query raises an exception
    ''' from Fill instead of returning False.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim ChkSend As Boolean = True

        AUTIOSQL.CurDecimal(1)

        TTForm = New ToolTip With {
            .AutoPopDelay = 5000,
            .InitialDelay = 1000,
            .ReshowDelay = 500,
            .ShowAlways = True,
            .IsBalloon = True
        }
        Me.Controls("UsuarioNr").Text = AGEDeclares.EPC.UserNr
        ' "/" in a custom date format is replaced by the current culture's date separator, so the
        ' text is not always slash-separated.
        Me.Controls("CurDate").Text = Now.ToString("dd/MM/yyyy")

        ChkSend = GetParametros()

        With Me.Controls("Dialog").Controls("Pesquisas")
            ' Lists only operations used on at least one PedidoVItem row. Column order matters,
            ' because AgrupaCheckListInString reads the name as item 0 and the number as item 1.
            Dim SQL As String = "Select Operacao,OperacaoNr From Operacaocvp OP Where MovimentoNr=1 and OperacaoNr>-1 and comercial=1 and EXISTS(select OperacaoNr from PedidoVItem PVI where PVI.OperacaoNr=OP.OperacaoNr) Order By Operacao desc"
            Dim Criterio As CheckedListBox = .Controls.Find("Operacao", True).FirstOrDefault
            Dim Table As New DataTable
            Using daSearch As New SqlDataAdapter(SQL, ETL.[Global].SQLConnect)
                daSearch.Fill(Table)
            End Using
            Criterio.DataSource = Table
            Criterio.DisplayMember = "Operacao"
            Criterio.ValueMember = "OperacaoNr"
            Criterio.CheckOnClick = True
            Criterio.ClearSelected()

            ' Same pattern for uses: only UsoNr values found on PedidoVItem rows, with the name
            ' first and the number second.
            SQL = "Select Uso,UsoNr From CFOPUso US Where EXISTS(select usonr from PedidoVItem PVI where PVI.UsoNr=US.USONr) Order By Uso"
            Criterio = .Controls.Find("Uso", True).FirstOrDefault
            Table = New DataTable
            Using daSearch As New SqlDataAdapter(SQL, ETL.[Global].SQLConnect)
                daSearch.Fill(Table)
            End Using
            Criterio.DataSource = Table
            Criterio.DisplayMember = "Uso"
            Criterio.ValueMember = "UsoNr"
            Criterio.CheckOnClick = True
            Criterio.ClearSelected()
        End With
        VDVendedor()
        Return ChkSend
    End Function

    ''' <summary>
    ''' NPersonal returns one row with columns named by the requested codes. Without a row, SetComps
    ''' returns False and Load closes the form.
    ''' </summary>
    Private Function GetParametros() As Boolean
        Dim nQuery As New QSQL.Personal
        Dim drParam As DataRow = nQuery.NPersonal("4100,5700")
        If Not drParam Is Nothing Then
            pathExcel = drParam.Item("4100").ToString
            Me.Controls("FormaRateio").Text = drParam.Item("5700").ToString
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Looks at every TextBox, Label and Check whose Tag carries a non-empty qnumber. A filled text
    ''' or a ticked check adds its qnumber to the total and its name to the list. For A (qnumber 2,
    ''' filled) and B (qnumber 8, ticked), nAcao 0 returns "10" and any other value returns "A,B,".
    ''' Val gives 0 for non-numeric text.
    ''' </summary>
    Private Function NumberQuery(Optional nAcao As Integer = 0) As String
        Dim nFormat As Double = 0.00
        Dim CrFilter As String = ""
        Dim lstCtrls As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label", "Check"}, "qnumber", {""}, "<>")
        For Each ctrl As Control In lstCtrls
            Dim xeTag As XElement = XElement.Parse(ctrl.Tag)
            Select Case True
                Case TypeOf ctrl Is TextBox
                    If ctrl.Text <> "" Then
                        nFormat += Val(xeTag.@qnumber)
                        CrFilter &= ctrl.Name & ","
                    End If
                Case TypeOf ctrl Is Label
                    If ctrl.Text <> "" Then
                        nFormat += Val(xeTag.@qnumber)
                        CrFilter &= ctrl.Name & ","
                    End If
                Case TypeOf ctrl Is Galdenix.Check
                    If CType(ctrl, Galdenix.Check).Checked Then
                        nFormat += Val(xeTag.@qnumber)
                        CrFilter &= ctrl.Name & ","
                    End If
            End Select
        Next
        Return If(nAcao = 0, CStr(nFormat), CrFilter)
    End Function

    ''' <summary>
    ''' Names are searched recursively and keep their order. Names with no matching control are
    ''' skipped.
    ''' </summary>
    Private Function CreateListControl(Ctrs As String) As List(Of Control)
        Dim ListCtrls() As String = Ctrs.Split(",")
        Dim CtrlLst As New List(Of Control)
        For Each CtName As String In ListCtrls
            Dim ctrl As Control = Me.Controls.Find(CtName, True).FirstOrDefault
            If Not ctrl Is Nothing Then CtrlLst.Add(ctrl)
        Next
        Return CtrlLst
    End Function

    ''' <summary>
    ''' After clearing the display, the search is logged under this form name as not found, with the
    ''' filled criteria from NumberQuery(1), unless the user number is -1000.
    ''' </summary>
    Private Sub ResetPesquisa()
        OForm.ext.LoadMoment(Me, False)
        HGrade.Text = Me.Text
        If Not dtPesquisa Is Nothing Then dtPesquisa.Rows.Clear()
        dgHeader.Rows.Clear()
        If AGEDeclares.EPC.UserNr = -1000 Then Exit Sub
        Dim Filters As String = NumberQuery(1)
        DGCodes.AGESavePesquisas(Me.Name, "Consulta não localizada - " & nPesquisa, Filters)
        nPesquisa = ""
    End Sub

    ''' <summary>
    ''' Only the Result panels chosen by SelectCtrls from their relation value and notify, and still
    ''' visible, have their controls cleared and are hidden.
    ''' </summary>
    Private Sub VisiblePanels(notify As String)
        Dim ListPanels As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls("Result").Controls.OfType(Of Panel), "relation", False, {notify})
        For Each Xctrl As Panel In ListPanels.Where(Function(X) X.Visible)
            OForm.Controls.ClearControls(Xctrl.Controls.OfType(Of Control))
            Xctrl.Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Moving focus to Caption first makes any control being edited leave, so its value is
    ''' committed before VDIntervalos checks the ranges. When the check fails, nothing is searched
    ''' and False is returned.
    ''' </summary>
    Private Function GetPedidos(ByVal sender As Galdenix.Button) As Boolean
        Me.Controls("Header").Controls("Caption").Focus()
        If VDIntervalos(sender) Then
            Me.Cursor = Cursors.WaitCursor
            GetPesquisa(sender)
            Me.Cursor = Cursors.Default
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same flow as GetPedidos; the pressed button passed to GetPesquisa sets the kind of search.
    ''' </summary>
    Private Function GetClientes(ByVal sender As Galdenix.Button) As Boolean
        Me.Controls("Header").Controls("Caption").Focus()
        If VDIntervalos(sender) Then
            Me.Cursor = Cursors.WaitCursor
            GetPesquisa(sender)
            Me.Cursor = Cursors.Default
            Return True
        End If
        Return False
    End Function

    Private Function GetProdutos(ByVal sender As Galdenix.Button) As Boolean
        Me.Controls("Header").Controls("Caption").Focus()
        If VDIntervalos(sender) Then
            Me.Cursor = Cursors.WaitCursor
            GetPesquisa(sender)
            Me.Cursor = Cursors.Default
            Return True
        End If
        Return False
    End Function

    Private Function GetContratos(ByVal sender As Galdenix.Button) As Boolean
        Me.Controls("Header").Controls("Caption").Focus()
        If VDIntervalos(sender) Then
            Me.Cursor = Cursors.WaitCursor
            GetPesquisa(sender)
            Me.Cursor = Cursors.Default
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Turns checked items into parallel comma lists: codes padded to three digits and names.
    ''' Checking OperacaoNr 5 and 12 gives "005,012". When nothing is checked, both fields become
    ''' empty.
    ''' </summary>
    Private Sub AgrupaCheckListInString()
        With Me.Controls("Dialog").Controls("Pesquisas")
            Dim Source As String = ""
            Dim Description As String = ""

            Dim ChkListVersao As CheckedListBox = .Controls("Operacao")
            For Each ItemCriterio As DataRowView In ChkListVersao.CheckedItems
                Source &= String.Format("{0},", String.Format("{0:000}", ItemCriterio.Row.Item(1)))
                Description &= String.Format("{0},", ItemCriterio.Row.Item(0))
            Next
            .Controls("OperacaoNr").Text = Source.TrimEnd(",")
            .Controls("HOperacao").Text = Description.TrimEnd(",")

            Source = ""
            Description = ""
            Dim ChkListLC As CheckedListBox = .Controls("Uso")
            For Each ItemCriterio As DataRowView In ChkListLC.CheckedItems
                Source &= String.Format("{0},", String.Format("{0:000}", ItemCriterio.Row.Item(1)))
                Description &= String.Format("{0},", ItemCriterio.Row.Item(0))
            Next
            .Controls("UsoNr").Text = Source.TrimEnd(",")
            .Controls("HUso").Text = Description.TrimEnd(",")
        End With
    End Sub

    ''' <summary>
    ''' botoeira is a comma list of button names. Leading commas are trimmed and written back. Each
    ''' name is looked up only among the panel's direct children and made visible. Enabled follows
    ''' the drAcesso column with the same name when one exists and is otherwise left unchanged.
    ''' ",Imprimir,Excel" becomes "Imprimir,Excel".
    ''' </summary>
    Private Sub ActiveBotoeira(ByVal Botoeira As Panel)
        If Not clsPesquisa.botoeira = "" Then
            With Botoeira
                clsPesquisa.botoeira = clsPesquisa.botoeira.TrimStart(",")
                Dim ListBotoes As String() = clsPesquisa.botoeira.Split(",")
                For Each btnName As String In ListBotoes
                    Dim btnBtn As Control = .Controls.Find(btnName, False).FirstOrDefault
                    If Not btnBtn Is Nothing Then
                        btnBtn.Visible = True
                        If Me.drAcesso.Table.Columns.Contains(btnBtn.Name) Then btnBtn.Enabled = CBool(drAcesso.Item(btnBtn.Name))
                    End If
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' The Show element lists form-level panels. The first is shown and returned, and the rest are
    ''' hidden. "A,B,C" shows A and hides B and C.
    ''' </summary>
    Private Function ShowPanelForm(ByVal sender As Control) As Panel
        Dim xeMenuTitle As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim MenuArray As String() = xeMenuTitle.Element("Show").Value.Split(",")
        Dim Maintenance As Panel = Me.Controls(MenuArray(0))
        Maintenance.Visible = True
        For i As Integer = 1 To MenuArray.Count - 1 Step 1
            Me.Controls(MenuArray(i)).Visible = False
        Next
        Return Maintenance
    End Function

    ''' <summary>
    ''' Hides every panel in the Show list, including the first one that ShowPanelForm would
    ''' display.
    ''' </summary>
    Private Sub ResetPanels(ByVal sender As Control)
        Dim xeMenuTitle As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim MenuArray As String() = xeMenuTitle.Element("Show").Value.Split(",")
        For i As Integer = 0 To MenuArray.Count - 1
            Me.Controls(MenuArray(i)).Visible = False
        Next
    End Sub
End Class
