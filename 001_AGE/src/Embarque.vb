Imports AGE.AGEForms
Imports AGEClass
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Reflection
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Linq

''' <summary>
''' Form that gathers sales orders, one at a time or a whole load at once, and checks stock for
''' their items. In one database transaction it then writes the outgoing stock movement, lowers
''' stock balances and stamps orders and loads with the shipment number. Control behaviour comes
''' from XML nodes: a control's TabIndex minus one indexes its node in xmlForm, so changing tab
''' indexes changes which node a control uses.
''' </summary>
Public Class Embarque
    Inherits Form
    ''' <summary>
    ''' Set while the caption label is held down; lbCaption_MouseMove moves the form only while it
    ''' is True.
    ''' </summary>
    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' Negated click position inside the caption label, added to the screen cursor position to
    ''' place the form.
    ''' </summary>
    Private mouseOffset As Point
    Dim nColChange, nRowChange As Integer
    ''' <summary>
    ''' Element 0 holds the name of the control that opened the browse grid (or "fgrade").
    ''' fgBrowse_KeyDown and fgBrowse_LostFocus read it to know which text to fill or restore, and
    ''' clear it when done.
    ''' </summary>
    Dim vtControlCall(3) As String
    ''' <summary>
    ''' Counter series for the shipment number and the stock document, filled by SetComps from
    ''' NSeries; Load closes the form when SerieEmbarque stays empty.
    ''' </summary>
    Dim SerieEmbarque As String = ""
    Dim SerieEstoque As String = ""
    Dim xmlForm, xmlGrade, xmlItens As Xml.XmlElement
    ''' <summary>
    ''' dtPedido holds the orders shown in FGrade. dtItens holds the result of the last stock check
    ''' and has no columns until the first check builds them. dtRom holds the loads added as a
    ''' whole.
    ''' </summary>
    Dim dtPedido As DataTable, dtItens As New DataTable, dtRom As DataTable
    Dim clsCtrls As New FormControls
    Dim clsForm As New AGEForm
    Dim clsXML As New XMLForm
    Dim clsKeyb As New KeyBoard
    Dim clsCellType As New Keyb.DGCellType
    ''' <summary>
    ''' Loaded on first activation only; its Gravar value decides whether cmdEmbarcar is enabled.
    ''' </summary>
    Dim clsAcesso As Acessocls

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim baseParams As CreateParams = MyBase.CreateParams
            ' Adds one extra extended window style bit to whatever the base form already sets.
            baseParams.ExStyle = baseParams.ExStyle Or 33554432
            Return baseParams
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Reset on every key, so the value written below reflects only the current keystroke:
        ' Enter or Tab in a single-line box records Enter, and Shift+Tab records Tab.
        Mula.key = 0
        Dim ctrl As Control
        Select Case True
            ' F1 through F9 without modifiers are consumed here, and TeclasAcao acts only on F1
            ' and F3, so the rest of the range does nothing. Modifier bits raise the value above
            ' this range, so combinations such as Shift+F1 fall through.
            Case keyData >= Keys.F1 And keyData < Keys.F10
                TeclasAcao(keyData)
                Return True
            ' Delete and Backspace go straight to default handling, before any control-specific
            ' logic.
            Case keyData = Keys.Delete Or keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = (Keys.Shift Or Keys.Tab)
                Mula.key = Keys.Tab
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        ' Identificar o controle pelo handle da mensagem
        ctrl = Control.FromHandle(msg.HWnd)
        ' Checar cada tipo de controle pelo seu controle Pai, pois dependendo do controle,
        ' uma ação poderá ser executada antes de dispachar a tecla. 
        Select Case ctrl.GetType()
            Case GetType(TextBox)
                Dim Txb As TextBox = ctrl
                Select Case keyData
                    Case Keys.Tab, Keys.Return  'ignora Enter em campo não multiline
                        ' Single-line boxes treat Tab and Enter alike: focus moves to the next
                        ' control in tab order (wrapping) and the key is consumed. Multiline boxes
                        ' fall through to default handling at the end.
                        If Txb.Multiline = False Then
                            Mula.key = Keys.Enter
                            ctrl.Parent.SelectNextControl(Txb, True, True, False, True)
                            Return True
                        End If
                    Case Keys.Down
                        ' Down opens the browse list only when the control's XML node defines
                        ' brwcodigo; otherwise the arrow keeps its normal meaning.
                        If xmlForm.ChildNodes(Txb.TabIndex - 1).Attributes("brwcodigo").InnerText <> "" Then
                            ClickDown(Txb)
                        Else
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        End If
                    Case Else
                        ' KeybTextBox decides per key: True passes the key on to default
                        ' processing, False consumes it.
                        Return If(Aplicacao.KeybTextBox(Txb, New KeyEventArgs(keyData), xmlForm.ChildNodes(Txb.TabIndex - 1)), MyBase.ProcessCmdKey(msg, keyData), True)
                End Select
            ' The grid's editing text box sits inside an editing panel, so Parent.Parent is the
            ' DataGridView itself.
            Case GetType(DataGridViewTextBoxEditingControl)
                ' Set before the grid handler runs. If it is still True afterwards the key is
                ' consumed; otherwise default processing runs.
                Mula.Sucesso = True
                Dim prt As String = CType(ctrl.Parent.Parent, DataGridView).Name.ToLower
                Select Case prt
                    Case "fgrade"
                        FGrade_KeyDown(FGrade, New KeyEventArgs(keyData))
                    Case Else
                        Return MyBase.ProcessCmdKey(msg, keyData)
                End Select
                Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
            Case GetType(CheckBox)
                Select Case keyData
                    ' Enter on a check box moves focus to the next control instead of toggling it.
                    Case Keys.Enter   ' Chk por ultimo. move para proximo controle(sort Z->A)
                        ctrl.Parent.SelectNextControl(ctrl, True, True, False, True)
                        Return True
                End Select
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' F1 opens a help search in the default browser, using the form caption as the
                ' search term with spaces turned into plus signs.
                Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                ' F3 discards the whole entry through CancelInput.
                CancelInput()
        End Select
    End Sub
    ''' <summary>
    ''' Each browsable text box has a companion label named "bw" plus the box name; this handler and
    ''' the next keep the label's Enabled and Visible in step with the box.
    ''' </summary>
    Private Sub TextEnabledChanged(ByVal sender As Object, ByVal e As EventArgs)
        CType(Me.Controls("bw" & sender.name), Label).Enabled = CType(sender, TextBox).Enabled
    End Sub
    Private Sub TextVisibleChanged(ByVal sender As Object, ByVal e As EventArgs)
        CType(Me.Controls("bw" & sender.name), Label).Visible = CType(sender, TextBox).Visible
        ' Brought to front so the label is not hidden behind the box after a visibility change.
        CType(Me.Controls("bw" & sender.name), Label).BringToFront()
    End Sub
    ''' <summary>
    ''' Opens the browse grid for a text box. The caller's name goes into vtControlCall(0) so the
    ''' browse handlers know where to return, and the grid takes the tab index right after the box.
    ''' </summary>
    Private Sub ClickDown(sender As TextBox)
        vtControlCall(0) = sender.Name
        Dim Node As Xml.XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        fgBrowse.TabIndex = sender.TabIndex + 1
        ' Leave is detached while the browse grid takes focus, so opening the list does not run
        ' TextFocusLost on the box; it is attached again afterwards.
        RemoveHandler sender.Leave, AddressOf TextFocusLost
        Aplicacao.ShowBrowse(fgBrowse, sender, Node, "browse", "brwcodigo", "")
        AddHandler sender.Leave, AddressOf TextFocusLost
    End Sub
    Private Sub ClickBrowse(ByVal Sender As Label, ByVal e As System.EventArgs)
        ' Strips the two-letter "bw" prefix from the label name to find its text box; for example,
        ' label "bwSerie" gives box "Serie".
        Dim ctrl As TextBox = Me.Controls.Item(Sender.Name.ToString.Substring(2, Sender.Name.ToString.Length - 2))
        ClickDown(ctrl)
    End Sub
    ''' <summary>
    ''' Runs the handler named in the node's callfunction attribute by reflection. Only non-public
    ''' instance methods of this form are searched, and the handler must accept (sender, e).
    ''' </summary>
    Private Sub ClickObject(ByVal sender As Object, e As EventArgs)
        Dim Node As Xml.XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        Dim method As MethodInfo = Me.GetType().GetMethod(Node.Attributes("callfunction").InnerText,
        BindingFlags.InvokeMethod Or BindingFlags.Instance Or BindingFlags.NonPublic)
        ' Any exception from the call is shown as a message instead of leaving the event handler.
        Try
            method.Invoke(Me, New Object() {sender, e})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the focus underline one pixel below the control and as wide as it; grids get no
    ''' underline.
    ''' </summary>
    Private Sub FocusGot(ByVal sender As Object, ByVal e As EventArgs)
        LineFocus.Location = New Point(sender.Location.X + 0, sender.Location.Y + sender.Size.Height + 1)
        LineFocus.Size = New Point(sender.Size.Width - 0, 1)
        LineFocus.Visible = Not (TypeOf sender Is DataGridView)
    End Sub
    Private Sub TextFocusGot(ByVal sender As System.Object, ByVal e As EventArgs)
        ' Both text focus handlers pass the box's XML node, found by TabIndex minus one, to the
        ' shared focus routines.
        CtrlFocusGot(DirectCast(sender, TextBox), e, LineFocus, xmlForm.ChildNodes(DirectCast(sender, TextBox).TabIndex - 1))
    End Sub
    Private Sub TextFocusLost(ByVal Sender As System.Object, ByVal e As EventArgs)
        LineFocus.Visible = False
        CtrlFocusLost(DirectCast(Sender, TextBox), xmlForm.ChildNodes(DirectCast(Sender, TextBox).TabIndex - 1))
    End Sub
    Private Sub ValidControl(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Cancelling keeps focus in the box when TextBoxValidating rejects its value against the
        ' node's get/getcodigo lookup.
        e.Cancel = Not TextBoxValidating(DirectCast(sender, TextBox), xmlForm.ChildNodes(DirectCast(sender, TextBox).TabIndex - 1), "get", "getcodigo")
    End Sub
    ''' <summary>
    ''' Resets the form for a new shipment. Focus returns to PvendaNr, and the fields in the tab
    ''' range from Serie to Romaneio get empty values. The order, item and load tables are emptied,
    ''' the order grid shows again and MenorData goes back to its floor date.
    ''' </summary>
    Private Sub CancelInput()
        Controls.Item("PvendaNr").Focus()
        MoveValueToControls(Me, Controls.Item("Serie").TabIndex, Controls.Item("Romaneio").TabIndex, "", "")
        If dtPedido IsNot Nothing Then
            dtPedido.Clear()
        End If
        If dtItens IsNot Nothing Then dtItens.Clear()
        dtRom.Clear()
        FGrade.Visible = True : GRItens.Visible = False
        cmdEmbarcar.Enabled = True
        ' The floor date lets the first order or load added set MenorData to its own document
        ' date.
        Me.Controls("MenorData").Text = "01/01/1900"
    End Sub
    ''' <summary>
    ''' Returns the FGrade row index of the first row whose Serie and PedidoNr formatted values
    ''' match the text boxes, or -1 when none matches.
    ''' </summary>
    Private Function FindRowPedido() As Integer
        Dim nRow As Integer
        Dim obj As List(Of DataGridViewRow) = (From r As DataGridViewRow In FGrade.Rows).Where(Function(x) x.Cells("Serie").FormattedValue.ToString = Controls.Item("Serie").Text And
         x.Cells("PedidoNr").FormattedValue.ToString = Controls.Item("PedidoNr").Text).ToList
        If obj.Count > 0 Then
            nRow = CType(obj.First.Cells("PedidoNr"), DataGridViewCell).RowIndex
        Else
            nRow = -1
        End If
        obj.Clear()
        obj = Nothing
        Return nRow
    End Function
    Private Sub lbClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbClose.Click
        ' Leave and Validating are detached from an active text box first. This keeps a failed
        ' validation from blocking the close and stops focus handling from running on a closing
        ' form.
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl
        End If
        Me.Close()
    End Sub
    Private Sub Embarque_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        ' Calls SetWindowText with the handle held in the first row of tbForms and this form's
        ' handle as the text.
        SetWindowText(CType(tbForms.Rows(0)(0), IntPtr), CStr(Me.Handle))
        ' Access rights are fetched on the first activation only; later activations reuse them.
        If clsAcesso Is Nothing Then
            Dim objsql As New QSQL.UserApl
            objsql.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
            cmdEmbarcar.Enabled = clsAcesso.Gravar <> 0
        End If
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    Private Sub Embarque_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles MyClass.DoubleClick
        ' Works only under an attached debugger; otherwise double-clicking the form does nothing.
        If Not Debugger.IsAttached Then Exit Sub
        If Mula.prgActive = 0 Then Programador.DDE.Text = Me.Name & "," & Me.Name & ","
    End Sub
    ''' <summary>
    ''' Unbinds the browse data, clears the shared pointer and drops the XML and helper references,
    ''' then passes the handle to ExitForm.
    ''' </summary>
    Private Sub Embarque_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        fgBrowse.DataSource = Nothing
        Mula.actPoint = Nothing
        Me.BackgroundImage = Nothing
        ExitForm(Me.Handle.ToInt32)
        xmlForm = Nothing : xmlGrade = Nothing : xmlItens = Nothing
        clsForm = Nothing : clsCtrls = Nothing : clsXML = Nothing
        clsKeyb = Nothing : clsAcesso = Nothing
    End Sub
    ''' <summary>
    ''' Order matters here. SetComps must load the XML and counter series before the operation check
    ''' reads SerieEmbarque, and the handler loop below needs xmlForm.
    ''' </summary>
    Private Sub Embarque_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyClass.Load
        tbForms.Rows.Add(Me.Handle)

        ' A missing XML configuration or counter series closes the form before any control is
        ' wired.
        If Not SetComps() Then Me.Close() : Exit Sub
        ' Centres the form in the MDI area; for example, an area 1000 wide and a form 600 wide
        ' give a left edge of 200.
        Me.Location = New Drawing.Point(CInt((mdiRect.Width - Me.Width) / 2), CInt((mdiRect.Height - Me.Height) / 2))
        FGrade.BringToFront() : fgBrowse.BringToFront()
        vtControlCall = {"", "", ""}
        Dim obj As String, obja() As String
        ' Looks up the stock operation named 'Embarque'. EXECSQL returns the columns as one
        ' tab-separated string, so the split puts OperacaoNr at 0 and DocsNr at 1.
        obj = EXECSQL("Select OperacaoNr,DocsNr From Operacaocvp Where MovimentoNr=-1 And Operacao='Embarque'", Nothing, "")
        If obj = "" Then
            MsgBox("Não encontrada Operação 'Embarque' de Estoque.", MsgBoxStyle.Exclamation, "Embarque") : Me.Close()
        Else
            obja = (obj.Split(Chr(9)))
            ' DocsNr is used as the document type, so it must be filled and must exist in
            ' Comprovantes.
            If obja(1) = "" Then
                MsgBox("Comprovante de Estoque não definido.", MsgBoxStyle.Exclamation, "Embarque") : Me.Close()
            ElseIf EXECSQL("Select ComprovanteTP From Comprovantes Where ComprovanteTP=" & obja(1), Nothing, "") = "" Then
                MsgBox("Não encontrado Comprovante de Estoque.", MsgBoxStyle.Exclamation, "Embarque") : Me.Close()
            Else
                Me.Controls("OperacaoNr").Text = obja(0)
                Me.Controls("ComprovanteTP").Text = obja(1)
                If SerieEmbarque = "" Then MsgBox("Não encontrado Contador Ordem de Embarque(OEmbarque).", MsgBoxStyle.Exclamation, "Embarque") : Me.Close()
            End If
        End If
        ' Wires each control named by a node's datafield attribute according to the control's
        ' type, so every node must name an existing control.
        For Each Node As Xml.XmlNode In xmlForm.ChildNodes
            Dim ctrl As Control = Me.Controls(Node.Attributes("datafield").Value)
            Select Case ctrl.GetType
                Case GetType(TextBox)
                    AddHandler ctrl.Enter, AddressOf TextFocusGot
                    AddHandler ctrl.Leave, AddressOf TextFocusLost
                    AddHandler ctrl.Validating, AddressOf ValidControl
                    ' Only boxes with a browse query get the companion "bw" label wiring.
                    If Node.Attributes("browse").InnerText <> "" Then
                        AddHandler Me.Controls("bw" & ctrl.Name).Click, AddressOf ClickBrowse
                        AddHandler ctrl.EnabledChanged, AddressOf TextEnabledChanged
                        AddHandler ctrl.VisibleChanged, AddressOf TextVisibleChanged
                    End If
                Case GetType(CButtonLib.CButton)
                    AddHandler ctrl.Enter, AddressOf FocusGot
                Case GetType(Label)
                    ' Labels with a callfunction become clickable and borrow the close label's
                    ' cursor as a cue.
                    If Node.Attributes("callfunction").Value <> "" Then
                        ctrl.Cursor = lbClose.Cursor
                        AddHandler ctrl.MouseClick, AddressOf ClickObject
                    End If
                Case GetType(CheckBox)
                    AddHandler ctrl.Enter, AddressOf FocusGot
                    If Node.Attributes("callfunction").Value <> "" Then
                        AddHandler ctrl.Click, AddressOf ClickObject
                    End If
                Case GetType(DataGridView)
                    ' fgBrowse is left out so the focus underline does not move when the browse
                    ' list takes focus.
                    If Not ctrl.Name = fgBrowse.Name Then AddHandler ctrl.Enter, AddressOf FocusGot
                Case Else
                    AddHandler ctrl.Enter, AddressOf FocusGot
            End Select
        Next
        Me.Controls("MenorData").Text = "01/01/1900"
    End Sub
    ''' <summary>
    ''' Returns False when the form XML, the grid XML or the counter series are missing, and Load
    ''' then closes the form.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim Rst As Boolean
        SetDecimais()
        ' Both the form layout and the order grid layout (GREmbarque) are required.
        xmlForm = OpenXMLElement(Me.Name) : xmlGrade = OpenXMLElement("GREmbarque")
        Rst = Not xmlForm Is Nothing And Not xmlGrade Is Nothing
        If Not Rst Then
            MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.Error)
            'bloqueio do form por falta dos arquivos de comps
            Return Rst
        End If

        XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
        ' The browse grid's original height is kept in its Tag.
        fgBrowse.Tag = fgBrowse.Height '   Salva tamanho da grade df vezes
        GradeStyle(FGrade, "blue") : GradeStyle(GRItens, "blue") : GradeStyle(fgBrowse, "blue")
        InitGrade(1, 1)
        ' Builds a comma list of three-digit widths for InStatus. {100, 150} gives "100,150," and
        ' the trailing comma is trimmed; a width of 50 would appear as "050".
        Dim colSize() As Integer = {}
        colSize = {100, 150}
        Dim Str As String = ""
        For Each nRadio As Integer In colSize
            Str = Str & String.Format("{0},", String.Format("{0:000}", nRadio))
        Next
        Me.Controls("InStatus").Text = Str.Trim(",")

        ' The PedidoNr node's get query, with form values filled in, runs only for its column
        ' layout. Its rows are cleared at once, leaving an empty table with the same columns as
        ' the lookup results that PosPedido and PosRomaneio later add as rows.
        Dim i As Integer = Controls.Item("PedidoNr").TabIndex - 1
        Dim Node As Xml.XmlNode
        Node = xmlForm.ChildNodes(i)
        SetGetNode(Node, "get", "getcodigo")
        Dim sSQL As String = MeWhereReplace(Me, Node.Attributes("get").InnerText, Node.Attributes("getcodigo").InnerText)
        dtPedido = AUTIOSQL.RetDataTable(sSQL, Nothing, Nothing, 1, True, True)
        dtPedido.Rows.Clear()
        'DataSource Necessário para compor Colunas no Grid
        FGrade.DataSource = dtPedido
        XDGChangeFormatSource(FGrade, xmlGrade.ChildNodes, 0, 1, 0, 0, 0, 0, 0)
        'Impede operações nas colunas Pedido
        FGrade.Columns("PedidoNr").Frozen = True

        ' Load table keyed on series plus number, so loading the same load twice with LoadDataRow
        ' updates the existing row instead of adding a duplicate.
        dtRom = New DataTable("Romaneios")
        '   Adiciona Colunas Necessárias para Tabela de Romaneios
        Dim dtColumn As New DataColumn("SerieRomaneio")
        dtColumn.DataType = GetType(String)
        dtRom.Columns.Add(dtColumn)

        Dim dtColumn2 As New DataColumn("Romaneio")
        dtColumn2.DataType = GetType(Decimal)
        dtRom.Columns.Add(dtColumn2)

        dtRom.PrimaryKey = New DataColumn() {dtRom.Columns(0), dtRom.Columns(1)}
        dtRom.Rows.Clear()


        Dim objsql As New QSQL.Personal
        ' One call returns the series of four counters. PedidoVenda and Romaneio become the
        ' default values of the Serie and SerieRomaneio nodes, which PreSerie copies into empty
        ' boxes.
        Dim drSerie As DataRow = objsql.NSeries("Estoque,OEmbarque,PedidoVenda,Romaneio")
        If Not drSerie Is Nothing Then
            SerieEstoque = drSerie.Item("Estoque")
            SerieEmbarque = drSerie.Item("OEmbarque") 'Contador "OEmbarque" recebe Nr.
            'Novo defaultValue para campos
            i = Me.Controls("Serie").TabIndex - 1
            Node = xmlForm.ChildNodes(i)
            Node.Attributes("defaultvalue").Value = drSerie("PedidoVenda")
            i = Me.Controls("SerieRomaneio").TabIndex - 1
            Node = xmlForm.ChildNodes(i)
            Node.Attributes("defaultvalue").Value = drSerie("Romaneio")
        Else
            MessageBox.Show("Não encontrado Série Estoque/e ou Ordem Embarque, Romaneio", "Menu Tabela/Contadores", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Rst is True at this point, so this returns False and Load closes the form.
            Return Not Rst
        End If

        Return Rst
    End Function
    ''' <summary>
    ''' Clears FGrade, makes new rows read-only and applies the GREmbarque layout again.
    ''' </summary>
    Private Sub InitGrade(ByVal nRows As Integer, Optional ByVal nAddCol As Integer = 1)
        With FGrade
            .Rows.Clear()
            .RowTemplate.ReadOnly = True
            XDGChangeFormatSource(FGrade, xmlGrade.ChildNodes, 0, 0, 0, 1, 0, 0, 0)
            .Visible = True
            .ClearSelection()
        End With
    End Sub
    ''' <summary>
    ''' Fills an empty series box with its node's default value, the series set by SetComps; a value
    ''' already typed is left as it is.
    ''' </summary>
    Private Sub PreSerie(ByVal sender As TextBox)
        If sender.Text = "" Then
            Dim i As Integer = sender.TabIndex - 1
            Dim Node As Xml.XmlNode = xmlForm.ChildNodes(i)
            sender.Text = Node.Attributes("defaultvalue").InnerText
        End If

    End Sub
    ''' <summary>
    ''' Adds the order from the last lookup (first row of dtTeclado) unless an order with the same
    ''' Serie and PedidoNr is already listed.
    ''' </summary>
    Private Sub PosPedido(ByVal sender As TextBox)
        Dim strFilter As String = "Serie='" & Controls.Item("Serie").Text & "' And PedidoNr=" & DBNumber(Controls.Item("PedidoNr").Text)
        Dim results() As DataRow = dtPedido.Select(strFilter)
        If results.Count = 0 Then
            ' LoadDataRow needs dtTeclado to have the same column order as dtPedido, whose columns
            ' SetComps took from the same get query.
            dtPedido.LoadDataRow(dtTeclado.Rows(0).ItemArray, True)
            ' An earlier stock check no longer matches the order list, so its items are dropped.
            If dtItens IsNot Nothing Then dtItens.Clear()
            ' MenorData keeps the latest ComprovanteDT of all orders added, since a later order
            ' date replaces the stored one. cmdEmbarcar refuses shipment dates earlier than it.
            Me.Controls("MenorData").Text = IIf(CDate(Me.Controls("MenorData").Text) < dtTeclado.Rows(0)("ComprovanteDT"), dtTeclado.Rows(0)("ComprovanteDT"), CDate(Me.Controls("MenorData").Text))
            ' The NATOP header's Tag holds that column's node index in xmlGrade. ResetLastCol
            ' sizes the column to the configured width, less the scrollbar when one shows.
            Dim lastColnr As Integer = CInt(FGrade.Columns("NATOP").HeaderCell.Tag)
            Dim ColNode As Xml.XmlNode = xmlGrade.ChildNodes(lastColnr)
            ResetLastCol(FGrade, ColNode, "NATOP")
        End If
        results = Nothing
        'Limpeza dos arrays de text Box
        ClearCtrlsArray(Controls, New String() {"PedidoNr", "SerieRomaneio", "Romaneio"})
    End Sub
    ''' <summary>
    ''' Adds every order of a load. Null SerieRomaneio and Romaneio compare as '' and 0, so orders
    ''' outside any load still pass the duplicate check.
    ''' </summary>
    Private Sub PosRomaneio(ByVal sender As TextBox)
        Dim strFilter As String = String.Format("IsNull(SerieRomaneio,'')='{0}' And IsNull(Romaneio,0)={1}", Controls.Item("SerieRomaneio").Text, DBNumber(Controls.Item("Romaneio").Text))
        Dim results() As DataRow = dtPedido.Select(strFilter)
        If results.Count = 0 Then
            'Aqui verifica se o Romaneio possui algum Nota com Faturameno pendente
            strFilter = "Faturado=0"
            results = Nothing
            results = dtTeclado.Select(strFilter)
            If results.Count = 0 Then
                For i As Integer = 0 To dtTeclado.Rows.Count - 1    'Faz LoadData Default column order   '
                    dtPedido.LoadDataRow(dtTeclado.Rows(i).ItemArray, True)
                    Me.Controls("MenorData").Text = IIf(CDate(Me.Controls("MenorData").Text) < dtTeclado.Rows(i)("ComprovanteDT"), dtTeclado.Rows(i)("ComprovanteDT"), CDate(Me.Controls("MenorData").Text))
                Next
                Dim lastColnr As Integer = CInt(FGrade.Columns("NATOP").HeaderCell.Tag)
                Dim ColNode As Xml.XmlNode = xmlGrade.ChildNodes(lastColnr)
                ResetLastCol(FGrade, ColNode, "NATOP")
                ' The load itself is marked shipped with its orders (cmdEmbarcar).
                dtRom.LoadDataRow({dtTeclado.Rows(0)("SerieRomaneio"), dtTeclado.Rows(0)("Romaneio")}, True)
                If dtItens IsNot Nothing Then dtItens.Clear()
            Else
                MessageBox.Show(String.Format("Romaneio possui {0} Pedido(s), pendente(s) de Faturamento.", results.Count), "Romaneio", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        End If
        results = Nothing
        'Limpeza dos arrays de text Box
        ClearCtrlsArray(Controls, New String() {"Serie", "PedidoNr", "SerieRomaneio", "Romaneio"})
    End Sub
    ''' <summary>
    ''' This handler and the next only clear the series, order and load text boxes.
    ''' </summary>
    Private Sub PosPvendaNr(ByVal sender As TextBox)
        ClearCtrlsArray(Controls, New String() {"Serie", "PedidoNr", "SerieRomaneio", "Romaneio"})
        'Limpeza dos arrays de text Box
    End Sub
    Private Sub PosxPVendaNr(ByVal sender As TextBox)
        ClearCtrlsArray(Controls, New String() {"Serie", "PedidoNr", "SerieRomaneio", "Romaneio"})
        'Limpeza dos arrays de text Box
    End Sub
    ''' <summary>
    ''' Double-click selects the row the same way as Enter.
    ''' </summary>
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        fgBrowse_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub
    ''' <summary>
    ''' Runs when the browse grid loses focus without a choice. A grid cell in edit gets back its
    ''' formatted value and ends editing, and a text box gets back the text kept in its Tag. After
    ''' Enter or Escape, vtControlCall(0) is already empty, so nothing is restored.
    ''' </summary>
    Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus
        Select Case vtControlCall(0).ToLower
            Case "fgrade"
                If FGrade.IsCurrentCellInEditMode Then
                    clsCtrls.ResetTextValue(CType(FGrade.EditingControl, TextBox), CStr(FGrade.CurrentCell.FormattedValue))
                    FGrade.EndEdit()
                End If
            Case Else
                If vtControlCall(0) <> "" Then
                    Dim ctrl As TextBox = Controls.Item(vtControlCall(0))
                    ctrl.Text = ctrl.Tag
                End If
        End Select
        ' Hides and unbinds the list and resets the call state, whoever the caller was.
        fgBrowse.DataSource = Nothing : fgBrowse.Visible = False : fgBrowse.TabIndex = 0
        vtControlCall = {"", "", ""}
    End Sub
    ''' <summary>
    ''' Sends F10 to the active control. F10 lies outside the F1–F9 range taken by TeclasAcao, so it
    ''' reaches the control-specific handling in ProcessCmdKey.
    ''' </summary>
    Private Sub VisualFind_Click(sender As Object, e As EventArgs) Handles VisualFind.Click
        Me.ActiveControl.Focus()
        SendKeys.Send("{F10}")
    End Sub
    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
        Dim nCell As Integer = 0
        Select Case e.KeyCode
            Case Keys.Enter
                Dim Ctrl As TextBox, Node As Xml.XmlNode
                ' Copies the chosen row into the form controls. vtControlCall(0) is then cleared
                ' so the LostFocus handler does not overwrite the new value with the old Tag text.
                DGRowToControls(Me, fgBrowse.CurrentRow)
                Ctrl = Me.Controls(vtControlCall(0))
                Node = xmlForm.ChildNodes(Ctrl.TabIndex - 1)
                vtControlCall(0) = "" ' limpa para não retornar focus ao sair
                ' Validating is detached while DGExitBrowseForm sets the code and moves focus, so
                ' that focus change does not run ValidControl; it is attached again at the end.
                RemoveHandler Ctrl.Validating, AddressOf ValidControl
                'Seta valor de codigo e exit
                DGExitBrowseForm(Ctrl, Node)
                ' When the node's focusnfoundbw is "get", the node's lookup runs at once. It runs
                ' on the box itself, or on the box named by getcodigo when the node has no get
                ' query.
                If Node.Attributes("focusnfoundbw").InnerText.ToString.ToLower = "get" Then
                    Dim ctrl1 As TextBox
                    If Node.Attributes("get").InnerText = "" Then
                        ctrl1 = Me.Controls(Node.Attributes("getcodigo").InnerText)
                    Else
                        ctrl1 = Ctrl
                    End If
                    XmlGetControls(ctrl1, xmlForm.ChildNodes(ctrl1.TabIndex - 1), 1, Nothing, "get", "getcodigo")
                End If
                AddHandler Ctrl.Validating, AddressOf ValidControl
            Case Keys.Escape
                ' Escape gives the calling box back its previous text and focus; with no caller,
                ' focus simply moves on.
                Select Case vtControlCall(0) <> ""
                    Case True
                        Dim Ctrl As TextBox = Me.Controls(vtControlCall(0))
                        vtControlCall(0) = "" ' limpa para não retornar focus ao sair
                        Ctrl.Text = Ctrl.Tag
                        Ctrl.Focus()
                    Case Else
                        fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                End Select
            Case Else
                ' Any other key goes to incremental search in the list.
                DGFindKey(fgBrowse, e)
        End Select
    End Sub
    Private Sub FGrade_KeyDown(sender As Object, e As KeyEventArgs) Handles FGrade.KeyDown
        With FGrade
            Select Case e.KeyCode
                Case Keys.Delete
                    If dtPedido.Rows.Count > 0 Then
                        Dim Y As Integer = .CurrentRow.Index
                        ' The grid row is mapped back to its DataTable row through DataBoundItem,
                        ' since the grid order can differ from the table order after sorting.
                        Dim bindingSoucre1 As DataTable = CType(.DataSource, DataTable)
                        Dim DataRowIndex As Integer = bindingSoucre1.Rows.IndexOf(DirectCast(.Rows(Y).DataBoundItem, System.Data.DataRowView).Row)
                        ' Orders that came in with a load (Romaneio above 0) are kept and cannot
                        ' be removed one by one.
                        If Not IsDBNull(dtPedido.Rows(DataRowIndex)("Romaneio")) AndAlso dtPedido.Rows(DataRowIndex)("Romaneio") > 0 Then Exit Sub
                        dtPedido.Rows(DataRowIndex).Delete()
                        ' AcceptChanges removes the deleted row for good, so later loops over
                        ' dtPedido no longer see it.
                        dtPedido.AcceptChanges()
                        If dtItens IsNot Nothing Then dtItens.Clear()
                    End If
            End Select
        End With
    End Sub
    ''' <summary>
    ''' Stock check for all listed orders: fills GRItens with the items and their balances and shows
    ''' it in place of the order grid.
    ''' </summary>
    Private Sub cmdEstoque_ClickButtonArea(ByVal Sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdEstoque.ClickButtonArea
        ' Moves the mouse pointer just below the cmdEstoqueMV button.
        Windows.Forms.Cursor.Position = cmdEstoqueMV.PointToScreen(New Point(CInt(cmdEstoqueMV.Width / 2), cmdEstoqueMV.Height + 1))
        If FGrade.Rows.Count = 0 Then Exit Sub
        ' The item grid layout (GREItens) is read and applied only once in the form's life.
        If xmlItens Is Nothing Then
            xmlItens = OpenXMLElement("GREItens")
            If xmlItens Is Nothing Then MessageBox.Show("Configuração de Itens não encontrada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error) : Exit Sub
            With GRItens : .Rows.Clear() : .RowTemplate.ReadOnly = True : End With
            XDGChangeFormatSource(GRItens, xmlItens.ChildNodes, 0, 1, 0, 1, 0, 0, 0)
        End If
        Cursor = System.Windows.Forms.Cursors.WaitCursor
        ' The item table is built on the first check only. Its key (ProdutoNr, LocalNr, nLote)
        ' makes Fill merge rows with the same key instead of repeating them, and every column
        ' accepts nulls.
        If dtItens.Columns.Count = 0 Then   'Cria tabela Itens com submissão de Keys
            dtItens = InitDataTable("GRItens", 1, xmlItens.ChildNodes, "z:row")
            dtItens.PrimaryKey = New DataColumn() {dtItens.Columns("ProdutoNr"), dtItens.Columns("LocalNr"), dtItens.Columns("nLote")}
            For Each clm As DataColumn In dtItens.Columns
                clm.AllowDBNull = True
            Next
        End If
        dtItens.Rows.Clear()
        Dim nItem As Integer = 0

        Dim ObjSql() As String
        ' Preenche Grade
        ObjSql = DBSQL.Funcs.GetQuery(Me.Name, "Embarque", "getItens")
        If ObjSql(0) = "" Then Exit Sub
        ObjSql(0) = DBSQL.Funcs.DoisPontosToParameters(ObjSql(0))
        Dim params As New List(Of SqlParameter) From {New SqlParameter("@PVendaNr", CDec(Controls.Item("PVendaNr").Text))}
        ' The temp table name is per user: keyUserNr without a leading minus, so -12 gives
        ' "#Temp12". The query text must contain the placeholder "[#Temp]".
        Dim sev As String = ETL.Global.keyUserNr.ToString.TrimStart(CType("-", Char))
        Dim xtmp As String = String.Format("#Temp{0}", sev)
        'Adicionado Itens aos quais não têm dados no Estoque
        ObjSql(0) = ObjSql(0).Replace("[#Temp]", xtmp)
        Dim cmDrop As String = String.Format("DROP TABLE IF EXISTS {0};", xtmp)
        Dim cmTemp As String = String.Format("CREATE TABLE {0} (PVendaNr Int,Serie VARCHAR(5), PedidoNr DECIMAL(18, 2));", xtmp)
        Dim cmInst As String = String.Format("INSERT INTO {0} (PVendaNr,Serie, PedidoNr) VALUES ", xtmp)
        ' The temp table and the item query share ETL.Global.SQLConnect. A # table lives only in
        ' its connection's session, so a different connection would not see it.
        Using SQLcmd As New SqlCommand With {.CommandText = cmDrop, .Connection = ETL.Global.SQLConnect}
            SQLcmd.ExecuteNonQuery()
            SQLcmd.CommandText = cmTemp : SQLcmd.ExecuteNonQuery()
            Dim i As Integer = 0
            ' Inserts the order keys in batches of at most 200 rows per INSERT. With 450 orders
            ' (iDiff 449), rows 0–199 run first; i becomes 199 and Next makes it 200, so rows
            ' 200–399 run next. Rows 400–449 end the list and Exit For leaves, giving three
            ' statements of 200, 200 and 50 rows.
            Dim iDiff As Integer = dtPedido.Rows.Count - 1
            Dim iStart As Integer = 0
            Dim SQLstm As String = cmInst
            For i = 0 To iDiff
                Do
                    SQLstm += String.Format("({0},'{1}',{2}),", dtPedido.Rows(iStart + i)("PVendaNr"), dtPedido.Rows(iStart + i)("Serie").ToString.Replace("'", "''"), DBNumber(dtPedido.Rows(iStart + i)("PedidoNr")))
                    iStart += 1
                Loop Until iStart > 199 Or iStart + i > iDiff  ' Finaliza comando por 200 | Final de lista de Pedidos
                SQLcmd.CommandText = SQLstm.TrimEnd(CType(",", Char))
                SQLcmd.ExecuteNonQuery()
                SQLstm = cmInst
                If iStart + i > iDiff Then Exit For
                ' Moves i so that Next lands on the first order not yet inserted.
                i += iStart - 1
                iStart = 0
            Next

            Dim dtPvItens As New DataTable  'Retorna dados de PedidosItens
            Using dadData As New SqlDataAdapter(ObjSql(0), ETL.Global.SQLConnect)
                dadData.SelectCommand.Parameters.AddRange(params.ToArray)
                ' Fill adds to dtItens, which was cleared above, so only this check's rows remain.
                dadData.Fill(dtItens)
                dadData.SelectCommand.Parameters.Clear()
            End Using
            ' The temp table is dropped before the connection is used again.
            SQLcmd.CommandText = cmDrop : SQLcmd.ExecuteNonQuery()
        End Using
        GRItens.DataSource = dtItens
        DGxmlChangeVisible(GRItens, xmlItens.ChildNodes, True, "")
        With GRItens
            Dim lastColnr As Integer = CInt(.Columns("Produto").HeaderCell.Tag)
            Dim ColNode As Xml.XmlNode = xmlItens.ChildNodes(lastColnr)
            ResetLastCol(GRItens, ColNode, "Produto")
        End With
        ' Unfreezes all columns, then freezes every column from the first through Codigo so they
        ' stay in view while scrolling.
        For Each column As DataGridViewColumn In (From c As DataGridViewColumn In GRItens.Columns Where c.Frozen = True Select c)
            column.Frozen = False
        Next
        Dim col As Integer
        col = GRItens.Columns("Codigo").Index
        For i As Integer = 0 To col
            GRItens.Columns(i).Frozen = True
        Next
        Cursor = Cursors.Default
        GRItens.BringToFront()
        GRItens.Visible = True : FGrade.Visible = False
        GRItens.Focus()

    End Sub
    ''' <summary>
    ''' Sets a column's width from its node's width attribute, less the vertical scrollbar width
    ''' when one is visible; for example, 300 with a 17-pixel scrollbar gives 283.
    ''' </summary>
    Private Sub ResetLastCol(obGrade As DataGridView, Node As Xml.XmlNode, SCol As String)
        With obGrade
            Dim vsb As VScrollBar = .Controls.OfType(Of VScrollBar)().SingleOrDefault()
            If vsb.Visible Then
                .Columns(SCol).Width = CInt(Val(Node.Attributes("width").Value) - vsb.Width)
            Else
                .Columns(SCol).Width = CInt(Val(Node.Attributes("width").Value))
            End If
        End With
    End Sub
    ''' <summary>
    ''' Switches back from the item grid to the order grid.
    ''' </summary>
    Private Sub cmdPedidos_ClickButtonArea(ByVal Sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdPedidos.ClickButtonArea
        FGrade.Visible = True : GRItens.Visible = False
        FGrade.BringToFront()
        FGrade.Focus()
    End Sub

    ''' <summary>
    ''' Counts items with a negative Saldo; 0 means every item is covered by stock and shipping may
    ''' go on.
    ''' </summary>
    Private Function GETSaldos() As Integer
        Dim i As Integer = 0
        Dim msg As String = ""
        For Each itm As DataRow In dtItens.Rows
            If itm("Saldo") < 0 Then i += 1
        Next
        Return i
    End Function
    Private Sub cmdEmbarcar_ClickButtonArea(ByVal Sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdEmbarcar.ClickButtonArea
        Windows.Forms.Cursor.Position = cmdEmbarcar.PointToScreen(New Point(CInt(cmdEmbarcar.Width / 2), cmdEmbarcar.Height + 1))
        GRItens.Focus()
        ' Shipping needs orders, a stock check since the last change to the list, a shipment date,
        ' and a date no earlier than MenorData.
        If FGrade.Rows.Count = 0 Then MessageBox.Show("Necessário informar ao menos um Pedido.", MyBase.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        If dtItens Is Nothing OrElse dtItens.Rows.Count = 0 Then MessageBox.Show("Necessário validar estoque.", MyBase.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        If Controls.Item("DTEmbarque").Text = "" Then MessageBox.Show("Necessário informar Data de Embarque.", MyBase.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        If CDate(Controls.Item("DTEmbarque").Text) < CDate(Controls.Item("MenorData").Text) Then MessageBox.Show(String.Format("Embarque não pode ser menor que {0}.", Controls.Item("MenorData").Text), MyBase.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        If AUTIOSQL.CheckBDConect Then
            Cursor = Cursors.WaitCursor
            Dim snrOEmbarque As String = ""
            Dim snrComprovante As String = ""
            Dim nItens As Integer = 0
            Mula.var = ""
            Controls.Item("ComprovanteSerie").Text = SerieEmbarque
            ' Every write below runs in one transaction. nItens carries success from one stage to
            ' the next and any zero leads to rollback, so either all changes are kept or none.
            Using Trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                nItens = GETSaldos()
                If nItens = 0 Then
                    Cursor = Cursors.Default
                    ' Both numbers are drawn inside the transaction. A non-numeric result from
                    ' either stops the process, and both values go into the message.
                    snrOEmbarque = Contadores(0, "OEmbarque", SerieEmbarque, 1, Trans) 'NR Embarq
                    snrComprovante = Contadores(0, "Estoque", SerieEstoque, 1, Trans) 'NR Embarq
                    If Not IsNumeric(snrOEmbarque) Or Not IsNumeric(snrComprovante) Then
                        Mula.Var = "Contadores" & Chr(13) & snrOEmbarque & Chr(13) & snrComprovante
                    Else
                        Controls.Item("ComprovanteNr").Text = snrOEmbarque
                        Controls.Item("OcorrenciaNr").Text = snrComprovante
                        ' Header columns and values come from the form nodes marked
                        ' insert='mvestoque'.
                        Dim xNodes As List(Of Xml.XmlNode) = (From n As Xml.XmlNode In xmlForm.SelectNodes("//row[@insert='mvestoque']") Select n).ToList
                        Dim Itens() As String = FormSqlInsert(Me, xNodes, 1)
                        Dim SQLCmd As String = String.Format("Insert Into MVEstoque ({0}) Values({1})", Itens(0), Itens(1))
                        nItens = moInsertSql(SQLCmd, Trans, Nothing)
                        If nItens > 0 Then
                            Dim nTotItens As Integer = 0
                            Mula.Var = ""
                            Dim MxmlNodes As Xml.XmlNodeList = xmlItens.SelectNodes("//row[@insert='mvestoqueitem' or @insert='mvestoqueitem.key']")
                            For Each Rowg As DataGridViewRow In GRItens.Rows    'Prepara Itens com Saldo > zero
                                ' Stops at the first row without a product, which marks the end of
                                ' the list.
                                If Rowg.Cells("ProdutoNr").FormattedValue = "" Then Exit For
                                Rowg.Cells("OcorrenciaNr").Value = snrComprovante
                                ' Items are numbered from 1 in grid order.
                                Rowg.Cells("Item").Value = Rowg.Index + 1
                                ' The quantity is written negated, as an outgoing movement, and
                                ' restored right after; Qtde 5 is inserted as -5 and the grid
                                ' shows 5 again.
                                With CType(Rowg.Cells("Qtde"), DataGridViewCell)
                                    .Value = .Value * -1
                                End With
                                SQLCmd = "Insert Into MVEstoqueItem " & clsForm.DGVSQLInsert(Rowg, MxmlNodes, "", "", 0)
                                With CType(Rowg.Cells("Qtde"), DataGridViewCell)
                                    .Value = .Value * -1
                                End With
                                nItens = moInsertSql(SQLCmd, Trans, Nothing)
                                If nItens = 0 Then
                                    ' Only the first error text is kept in Mula.Var, so the
                                    ' message names the step that failed first.
                                    If Mula.Var = "" Then Mula.Var = String.Format("Não foi possível inserir o produto {0} na movimentação de estoque.", Rowg.Cells("Produto").FormattedValue)
                                    Exit For
                                End If
                                ' Lowers physical stock by the quantity and reserved stock by the
                                ' item's reservation, but only when enough remains. With physical
                                ' 10, reserved 4, item reservation 4 and quantity 6, the test is
                                ' 10-(4-4)-6 = 4 ≥ 0, leaving physical 4 and reserved 0. No row
                                ' updated counts as failure.
                                SQLCmd = String.Format("UPDate Estoque Set EstoqueFisico=EstoqueFisico-{0},EstoqueReservado=EstoqueReservado-{1}" & Chr(13) & Chr(10) & " Where PVendaNr={2} And Ano=0 And ProdutoNr={3} And nLote='{4}'" & Chr(13) & Chr(10) & " And EstoqueFisico-(EstoqueReservado-{5})-{6}>=0 and localNr={7}",
                                DBNumber(Rowg.Cells("Qtde").FormattedValue), DBNumber(Rowg.Cells("Reservado").FormattedValue), DBNumber(Controls.Item("PvendaNr").Text), DBNumber(Rowg.Cells("ProdutoNr").FormattedValue), Convert.ToString(Rowg.Cells("nLote").FormattedValue).Replace("'", "''"), DBNumber(Rowg.Cells("Reservado").FormattedValue), DBNumber(Rowg.Cells("Qtde").FormattedValue), DBNumber(Rowg.Cells("LocalNr").FormattedValue))
                                nItens = moInsertSql(SQLCmd, Trans, Nothing)
                                If nItens = 0 Then
                                    If Mula.Var = "" Then Mula.Var = String.Format("Não foi possível atualizar saldo do Produto {0}.", Rowg.Cells("Produto").FormattedValue)
                                    Exit For
                                End If
                            Next
                            ' Orders get the shipment date (yyyyMMdd), number and series. Reserved
                            ' orders also lose their PedidoReserva rows, and deleting none counts
                            ' as failure.
                            If nItens > 0 Then    'Grava Nrs de Emabqrque
                                'Gravar Pedidos
                                Dim ChpData As Date = Controls.Item("DTEmbarque").Text
                                Dim smDate As String = ChpData.ToString("yyyyMMdd")
                                For Each dr As DataRow In dtPedido.Rows
                                    SQLCmd = String.Format("UPDate PedidoVenda Set DTEmbarque='{0}',OEmbarque={1},SerieOEmbarque='{2}'" & Chr(13) & Chr(10) & " Where Serie='{3}' And PedidoNr={4}", smDate, snrOEmbarque, SerieEmbarque, dr("Serie").ToString.Replace("'", "''"), DBNumber(dr("PedidoNr")))
                                    nItens = moInsertSql(SQLCmd, Trans, Nothing)
                                    If nItens = 0 Then
                                        If Mula.Var = "" Then Mula.Var = String.Format("Não foi possível atualizar o Pedido {0} - {1}", dr("Serie"), dr("PedidoNr"))
                                        Exit For
                                    End If
                                    If dr("Reservado") = 1 Then
                                        SQLCmd = String.Format("Delete from PedidoReserva Where Serie='{0}' And PedidoNr={1}", dr("Serie").ToString.Replace("'", "''"), DBNumber(dr("PedidoNr")))
                                        nItens = moInsertSql(SQLCmd, Trans, Nothing)
                                        If nItens = 0 Then
                                            If Mula.Var = "" Then Mula.Var = String.Format("Não foi possível encerrar reserva do Pedido {0} - {1}", dr("Serie"), dr("PedidoNr"))
                                            Exit For
                                        End If
                                    End If
                                Next
                                ' Loads are stamped with the same shipment number. With no loads
                                ' the loop is skipped and the earlier success stands.
                                If nItens > 0 Then
                                    'Gravar Romaneios
                                    For Each dr As DataRow In dtRom.Rows
                                        nItens = moInsertSql(String.Format("UPDate Romaneio Set DTEmbarque='{0}',OEmbarque={1},SerieOEmbarque='{2}'" & Chr(13) & Chr(10) & " Where Serie='{3}' And Romaneio={4}", smDate, DBNumber(Controls.Item("ComprovanteNr").Text), SerieEmbarque, dr(0).ToString.Replace("'", "''"), DBNumber(dr(1))), Trans, Nothing)
                                        If nItens = 0 Then
                                            If Mula.Var = "" Then Mula.Var = String.Format("Não foi possível atualizar o Romaneio {0}", dr(1))
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Else 'Não há saldoem estoque
                    Mula.Var = "Um ou mais produtos não têm saldo suficiente em estoque para ser embarcado!"
                    nItens = 0
                End If
                Me.Cursor = Cursors.Default
                ' On success the form is reset for the next shipment. On failure the numbers shown
                ' are cleared, and the first error is shown and logged.
                If nItens > 0 Then
                    Trans.Commit()
                    Call CancelInput()
                Else
                    Trans.Rollback()
                    Controls.Item("ComprovanteNr").Text = ""
                    Controls.Item("OcorrenciaNr").Text = ""
                    MessageBox.Show(IIf(Mula.Var <> "", Mula.Var, "Não foi possível Embarcar Pedido(s)"), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    AGESaveLog("Embarque-cmdEmbarcar", Mula.Var, "")
                End If
                Trans.Dispose()
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Sends the shortfalls in the item grid to an open MVEstoque form as an incoming movement,
    ''' then runs the stock check again.
    ''' </summary>
    Private Sub cmdEstoqueMV_ClickButtonArea(ByVal Sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdEstoqueMV.ClickButtonArea
        If GRItens.Visible Then
            If dtItens Is Nothing OrElse dtItens.Rows.Count = 0 Then Exit Sub
            ' MVEstoque must be open, with its header confirmed (cmdItens disabled) and movement
            ' type "1".
            Dim xForm As MVEstoque = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Name = MVEstoque.Name).FirstOrDefault
            If xForm Is Nothing Then MessageBox.Show("Necessário abrir formulário Movimentação de Estoque e preencher os dados do cabeçalho", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
            If xForm.Controls("cmdItens").Enabled Then MessageBox.Show("Necessário preencher os dados do cabeçalhoe solicitar 'Lançar Itens'", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
            If xForm.Controls("Mov").Text <> "1" Then MessageBox.Show("Movimentação do Estoque deve ser definida como Entrada", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
            Cursor = Cursors.WaitCursor
            Dim localNr As String, i As Integer
            localNr = xForm.Controls("LocalNr").Text        'Setando dados nas grid do Mpovimento de Estoque
            With DirectCast(xForm.Controls("dgDados"), MeGrid.Grid)
                .EndEdit() : .EnterLeave = False
                .CurrentCell = .FirstDisplayedCell
                .Rows.Clear()   'Libera Enter/Leave
                .Rows.Add()
                i = 0
                ' Only items at the stock form's LocalNr with a negative Saldo are copied, and the
                ' quantity is the shortfall: Saldo -3 gives Qtde 3. A blank row is added after
                ' each filled row.
                For Each Rowg As DataGridViewRow In GRItens.Rows
                    If Rowg.Cells("LocalNr").FormattedValue = localNr Then
                        If CDec(Rowg.Cells("Saldo").FormattedValue) < 0 Then  'Caso não tenha, dinrribuir o saldo a inserir
                            With .Rows(i)
                                .Cells("ProdutoNr").Value = Rowg.Cells("ProdutoNr").Value
                                .Cells("Codigo").Value = Rowg.Cells("Codigo").Value
                                .Cells("Produto").Value = Rowg.Cells("Produto").Value
                                .Cells("Qtde").Value = Rowg.Cells("Saldo").FormattedValue * -1
                                .Cells("QtdeMov").Value = Rowg.Cells("Saldo").FormattedValue * -1
                                .Cells("nLote").Value = Rowg.Cells("nLote").Value
                                .Cells("dFab").Value = Rowg.Cells("dFab").Value
                                .Cells("dVal").Value = Rowg.Cells("dVal").Value
                                .Cells("UReduzida").Value = Rowg.Cells("Unidade").Value
                                .Cells("PrecoCusto").Value = Rowg.Cells("PrecoCusto").Value
                                .Cells("CustoTotal").Value = Rowg.Cells("CustoTotal").Value
                                .Cells("EstoqueFisico").Value = Rowg.Cells("EstoqueFisico").Value
                                .Cells("Saldo").Value = Rowg.Cells("Qtde").FormattedValue
                                .Cells("PesoBruto").Value = Rowg.Cells("PesoBruto").Value
                                .Cells("TTPesoBruto").Value = Rowg.Cells("PesoTotal").Value
                                .Cells("Referencia").Value = "Ajuste Embarque " & Now.ToShortDateString
                            End With
                            i += 1
                            .Rows.Add()
                        End If
                    End If
                Next
                If i > 0 Then
                    .Focus()
                    ' InsertForm gets the index of the last filled row, i - 1, and returns
                    ' success, a message and a log detail; any exception counts as failure.
                    Dim retProc As New ValueTuple(Of Boolean, String, String)(False, "", "")
                    Try
                        Dim mInsertForm As MethodInfo = xForm.GetType.GetMethod("InsertForm", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod Or BindingFlags.IgnoreCase)
                        retProc = CType(mInsertForm.Invoke(xForm, {i - 1}), ValueTuple(Of Boolean, String, String)) '<- Passang int  result as message string
                    Catch ex As Exception
                        retProc.Item1 = False
                    End Try
                    If retProc.Item2 <> "" Then MessageBox.Show(retProc.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    If retProc.Item3 <> "" Then AGESaveLog(String.Format("{0} - cmdEstoqueMV", Me.Name), retProc.Item2, retProc.Item3)
                    ' On success the stock form is cleared and the stock check runs again, so
                    ' GRItens shows the new balances.
                    If retProc.Item1 Then
                        Dim mLimparForm As MethodInfo = xForm.GetType.GetMethod("CancelInput", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod Or BindingFlags.IgnoreCase)
                        mLimparForm.Invoke(xForm, New Object() {False})
                        Call cmdEstoque_ClickButtonArea(cmdEstoque, Nothing)
                    End If
                Else
                    MessageBox.Show("Nenhum produto adicionado ao Formulário de Estoque", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Cursor = Cursors.Default
            End With
        End If
    End Sub
    Private Sub GRItens_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles GRItens.CellEnter
        GradeCellEnter(sender, e)
    End Sub
    Private Sub GRItens_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles GRItens.CellLeave
        GradeCellLeave(sender, e)
    End Sub
    ''' <summary>
    ''' Dragging by the caption adds the negated click point within the label to the screen mouse
    ''' position. A click at (30, 8) keeps the form 30 pixels left of and 8 pixels above the
    ''' pointer.
    ''' </summary>
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub
    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If
    End Sub
    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub
    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        GradeCellEnter(sender, e)
    End Sub
    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        ' Hides the VisualFind button whenever an order grid cell is left.
        VisualFind.Visible = False
        GradeCellLeave(sender, e)
    End Sub
    ''' <summary>
    ''' End and Home jump to the right and left limits of the horizontal scroll.
    ''' </summary>
    Private Sub GRItens_KeyDown(sender As Object, e As KeyEventArgs) Handles GRItens.KeyDown
        If e.KeyCode = Keys.End Then
            Dim hscroll As HScrollBar = GRItens.Controls.OfType(Of HScrollBar)().SingleOrDefault()
            ' End: Jump to very end of horizontal scrollbar
            GRItens.HorizontalScrollingOffset = hscroll.Maximum
        ElseIf e.KeyCode = Keys.Home Then
            Dim hscroll As HScrollBar = GRItens.Controls.OfType(Of HScrollBar)().SingleOrDefault()
            ' Home: Jump to very start of horizontal scrollbar
            GRItens.HorizontalScrollingOffset = hscroll.Minimum
        End If

    End Sub
    ''' <summary>
    ''' Reloads the form XML and sets up the controls from it again.
    ''' </summary>
    Private Sub XBrowse()
        xmlForm = OpenXMLElement(Me.Name)
        XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
    End Sub
    Private Sub FGrade_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles FGrade.CellPainting
        ' Painting goes through GradeCellPainting only while FGrade has a current cell.
        If FGrade.CurrentCell Is Nothing Then Exit Sub
        GradeCellPainting(sender, e)
    End Sub
    Private Sub GRItens_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles GRItens.CellPainting
        GradeCellPainting(sender, e)
    End Sub
    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        GradeCellEnter(sender, e)
    End Sub
    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        GradeCellLeave(sender, e)
    End Sub

    ''' <summary>
    ''' Opens PVLote for the current order, only while the order grid is shown; the item table is
    ''' emptied first.
    ''' </summary>
    Private Sub cmdLote_ClickButtonArea(ByVal Sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdLote.ClickButtonArea
        If Not FGrade.Visible Then Exit Sub
        If dtItens IsNot Nothing Then dtItens.Clear()
        ' The lot form is shown once, owned by this form's owner, and reused while its handle
        ' exists.
        If Not PVLote.IsHandleCreated Then PVLote.Show(Me.Owner)
        With FGrade.CurrentRow
            If FGrade.Columns("PedidoNr") IsNot Nothing AndAlso Not IsDBNull(FGrade.CurrentRow.Cells("PedidoNr").Value) Then
                ' Sends the current row's Serie and PedidoNr with the command "getpedidonr", only
                ' when the row has an order number.
                PVLote.BackDoor("getpedidonr", {.Cells("Serie").Value, .Cells("PedidoNr").Value}, Nothing)
            End If
        End With

    End Sub

    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        GradeCellPainting(sender, e)
    End Sub

End Class
