' Maintains CFOP records on a borderless child form whose controls are described by an XML
' element, where child node i belongs to the control with TabIndex i+1. Load checks access and
' configuration, then attaches handlers to each control according to its node and control type.
' Lookups open the shared fgBrowse grid, and vtControlCall(0) remembers which textbox asked for
' it. When the user changes a choice, the Pos* methods recompute the dependent fields and call
' GETCFOP to reload the matching record. F5 runs UPDateForm, which validates and then inserts or
' updates the record inside a SQL transaction.
Imports System.ComponentModel
Imports AGE.AGEForms
Imports AGE.Account
Imports System.Reflection
Imports AGEClass

Partial Public Class CFOP
    ''' <summary>
    ''' Access row returned by GetAcesso; the same call fills clsAcesso, whose Ler must be positive
    ''' to open the form and whose Gravar must be 1 for F5 to save.
    ''' </summary>
    Dim drAcesso As DataRow
    Dim clsAcesso As Acessocls

    ''' <summary>
    ''' Drag state for moving the form by its caption label; set on MouseDown, used on MouseMove,
    ''' cleared on MouseUp.
    ''' </summary>
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    ''' <summary>
    ''' Only element 0 is read: the name of the textbox that opened fgBrowse, or "" when no browse
    ''' is pending.
    ''' </summary>
    Dim vtControlCall(2) As String

    Dim rsRegime As DataSet, rsRegimeA As DataSet, rsOperacao As DataSet, rsUso As DataSet, rsOrigem As DataSet
    Dim dtRegime As DataSet, dtRegimeA As DataSet, dtOperacao As DataSet, dtUso As DataSet, dtOrigem As DataSet
    ''' <summary>
    ''' Working table used by the save methods; it gets its columns from a query on the CFOP table.
    ''' </summary>
    Dim dtio As DataTable
    Dim IXCFOP As String
    ''' <summary>
    ''' Configuration nodes; every lookup in this class indexes ChildNodes by a control's TabIndex -
    ''' 1, so tab order and node order must stay aligned.
    ''' </summary>
    Dim xmlForm As Xml.XmlElement

    ''' <summary>
    ''' Browse lists are filled from their node the first time ClickDown needs them and are reused
    ''' afterwards; clsMovimento is filled at Load.
    ''' </summary>
    Dim clsRegime As New List(Of Regimecls)
    Dim clsMovimento As New List(Of Movimentocls)
    Dim clsOPEntrada As New List(Of Operacaocls)
    Dim clsOPSaida As New List(Of Operacaocls)
    Dim clsUso As New List(Of Usocls)
    Dim clsTransporte As New List(Of Transportecls)
    Dim clsReport As New List(Of Reportcls)
    Dim clsDestino As New List(Of Destinocls)

    Dim clsForm As New FormControls
    Dim clsXML As New XMLForm
    Dim clsKeyb As New KeyBoard

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ClassStyle = cp.ClassStyle
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Routes keys in a fixed order: F1–F9 go to TeclasAcao, Delete and Back pass straight through,
    ''' Shift+Tab is marked in Mula.key, and only then are textbox, checkbox and radio rules
    ''' applied.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' key is shared state: each keystroke resets it, and the Enter/Tab path below sets it to
        ' Keys.Return while the Leave and Validating handlers run.
        Mula.key = 0
        ' Keys.F1 is 112 and Keys.F10 is 121, so 112–120 (F1–F9) match; all nine are consumed even
        ' when TeclasAcao has no action for them, as with F2.
        Select Case (keyData >= Keys.F1) And (keyData < Keys.F10)
            Case True
                Call TeclasAcao(keyData)
                Return True
        End Select
        Select Case keyData = Keys.Delete Or keyData = Keys.Back
            Case True
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        ' Keys.Back (8) plus Keys.LButton (1) equals Keys.Tab (9), so this compares against
        ' Shift+Tab, the backward move.
        Select Case keyData = Keys.Shift + Keys.Back + Keys.LButton
            Case True
                Mula.key = Keys.Tab
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        Dim ctrl As Control = Control.FromHandle(msg.HWnd)
        Dim tipo1 = ctrl.GetType
        ' Exact type comparison, so a subclass of TextBox does not take this path.
        Select Case tipo1 = GetType(TextBox)
            Case True
                Dim txbl As TextBox = DirectCast(ctrl, TextBox)
                Select Case keyData
                    Case Keys.Tab, Keys.Return
                        ' Multiline textboxes skip this block and reach the base call at the end,
                        ' so Tab and Enter keep their default behaviour there.
                        Select Case txbl.Multiline
                            Case False
                                Mula.key = Keys.Return
                                ' Enter and Tab both move forward to the next tab stop, wrapping
                                ' around; Mula.key = Return lets the Leave and Validating handlers
                                ' know the move came from the keyboard.
                                ctrl.Parent.SelectNextControl(txbl, True, True, False, True)
                                Return True
                        End Select
                    Case Keys.Down
                        ' Down opens a browse only when the control's node has a brwcodigo value;
                        ' after ClickDown the Select ends and the key still reaches the base call
                        ' at the bottom.
                        Select Case xmlForm.ChildNodes(txbl.TabIndex - 1).Attributes("brwcodigo").InnerText <> ""
                            Case True
                                Call ClickDown(txbl)
                            Case Else
                                Return MyBase.ProcessCmdKey(msg, keyData)
                        End Select
                    Case Else
                        ' KeybTextBox decides, from the control's node, whether the key is
                        ' allowed; a refused key is swallowed by returning True.
                        Dim EntDigit As Boolean = KeybTextBox(txbl, New KeyEventArgs(keyData), xmlForm.ChildNodes(txbl.TabIndex - 1))
                        Return If(EntDigit, MyBase.ProcessCmdKey(msg, keyData), True)
                End Select
            Case Else
                ' Enter on a checkbox or radio button moves to the next control instead of
                ' toggling it.
                Select Case tipo1 = GetType(CheckBox) OrElse tipo1 = GetType(RadioButton)
                    Case True
                        Select Case keyData
                            Case Keys.Return
                                ctrl.Parent.SelectNextControl(ctrl, True, True, False, True)
                                Return True
                        End Select
                End Select
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' F1 opens the help search in the default browser with the form caption as the term, spaces
    ''' turned into "+" (a caption "A B" gives "A+B"); F3 clears the input; F5 saves only with write
    ''' permission.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3
                Call CancelInput()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then Call UPDateForm()
        End Select
    End Sub

    ''' <summary>
    ''' Fails when there is no database connection or no XML configuration for this form name; on
    ''' success it keeps the grid's design height in its Tag.
    ''' </summary>
    Private Function SetComps() As Boolean
        If Not CheckBDConect() Then Return False

        xmlForm = OpenXMLElement(Me.Name)
        If xmlForm Is Nothing Then
            MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If
        fgBrowse.Tag = fgBrowse.Height
        Return True
    End Function

    ''' <summary>
    ''' Reloads the record matching the current choices, using the "get" query on MovimentoNr's node
    ''' with form values filled in by MeWhereReplace; on a hit the row is copied into the controls,
    ''' and on a miss the record fields are cleared.
    ''' </summary>
    Private Sub GETCFOP(ByVal sender As TextBox)
        Dim xData As Xml.XmlNode = xmlForm.ChildNodes(Me.Controls("MovimentoNr").TabIndex - 1)
        SetGetNode(xData, "get", "getcodigo")
        ' With no query there is nothing to look up; this early exit also leaves Mula.key
        ' unchanged.
        If xData.Attributes("get").InnerText = "" Then Exit Sub
        Dim xSql As String = MeWhereReplace(Me, xData.Attributes("get").InnerText, xData.Attributes("getcodigo").InnerText)

        Dim dtRow As DataTable = RetDataTable(xSql, Nothing, Nothing, 0, False, False)
        ' Nothing means no matching row; otherwise the first row is taken as the record.
        If Not (dtRow Is Nothing) Then
            Aplicacao.dtxRowToControls(Me, dtRow.Rows(0))
            VDSTEst(CType(Me.Controls.Item("RST"), CheckBox).Checked)
        ElseIf Mula.key <> -10 Then
            ' Clears from Codigo's tab position up to the last node index; with 40 nodes, for
            ' example, TabIndex values Codigo..39 are cleared, grids excluded.
            Dim Iti As Integer = Me.Controls("Codigo").TabIndex, Itf As Integer = xmlForm.ChildNodes.Count - 1
            clsForm.ClearControls(Me.Controls.OfType(Of Control).ToList.Where(Function(Ctr) Ctr.TabIndex >= Iti And Ctr.TabIndex <= Itf And Not TypeOf Ctr Is DataGridView).OrderBy(Function(Ctr) Ctr.TabIndex))
            ' An empty CFOP text is what UPDateForm reads as "new record", so a miss also turns
            ' the next save into an insert.
            Me.Controls("CFOP").Text = ""
            Me.Controls("CFOP").Tag = ""
            VDSTEst(CType(Me.Controls.Item("RST"), CheckBox).Checked)
        End If
        dtRow = Nothing : xSql = ""
        Mula.key = 0
    End Sub

    ''' <summary>
    ''' Publishes this window's handle through the MDI's DDE text box and sets the toolbar, passing
    ''' the write permission as the first flag.
    ''' </summary>
    Private Sub CFOP_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        AGEMDI.DDE.Text = CStr(Me.Handle)
        Call MenuBotoes(clsAcesso.Gravar, 1, 1, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Only while a debugger is attached, and only when no programmer session is active, the form
    ''' name is sent to the Programador window.
    ''' </summary>
    Private Sub CFOP_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If (Debugger.IsAttached) Then
            If AGEDeclares.Mula.prgActive = 0 Then Programador.DDE.Text = Me.Name + "," + Me.Name + ","
        End If
    End Sub

    ''' <summary>
    ''' Releases query registration, clipboard content, data and helper references, resets the
    ''' toolbar, disposes the form and then calls ExitForm.
    ''' </summary>
    Private Sub CFOP_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        My.Computer.Clipboard.Clear()
        clsAcesso = Nothing
        Me.BackgroundImage = Nothing
        rsUso = Nothing : rsRegime = Nothing : rsRegimeA = Nothing : rsOperacao = Nothing : rsOrigem = Nothing
        dtio = Nothing
        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsAcesso = Nothing
        clsXML = Nothing
        clsRegime = Nothing : clsMovimento = Nothing : clsOPEntrada = Nothing : clsOPSaida = Nothing : clsUso = Nothing : clsTransporte = Nothing : clsReport = Nothing : clsDestino = Nothing
        xmlForm = Nothing
        Call MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' GetAcesso fills clsAcesso through its parameter; the result is True only when an access row
    ''' came back and Ler is greater than zero.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim userapl As New QSQL.UserApl
        drAcesso = userapl.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        FormAcessos = drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    ''' <summary>
    ''' Order matters: access, then configuration, then control setup from the nodes, then handler
    ''' wiring, then the movement list; any failure closes the form before the later steps run.
    ''' </summary>
    Private Sub CFOP_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close() : Exit Sub
        End If
        If Not SetComps() Then Me.Close() : Exit Sub

        Call XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
        lbClose.Location = New Point(Me.Width - lbClose.Width - 2, 2)
        lbCaption.Location = New Point(2, 2)
        lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
        ' Centres the form inside mdiRect; the division results are converted to whole pixels for
        ' Point.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)

        ' DoubleBuffered is a protected member of the grid, so it can only be switched on through
        ' reflection here.
        fgBrowse.GetType().InvokeMember("DoubleBuffered", BindingFlags.SetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, fgBrowse, New Object() {True})

        Dim Ctr As Control
        ' Each node's datafield must name a control on this form, since its type is read at once.
        For Each xData As Xml.XmlNode In xmlForm
            Ctr = Me.Controls(xData.Attributes("datafield").Value)
            Select Case Ctr.GetType
                Case GetType(TextBox)
                    AddHandler Ctr.Enter, AddressOf TextFocusGot
                    AddHandler Ctr.Leave, AddressOf TextFocusLost
                    AddHandler Ctr.Validating, AddressOf ValidControl
                    AddHandler Ctr.DoubleClick, AddressOf Me.TextDoubleClick
                    ' A textbox with a browse query has a companion label named "bw" plus its
                    ' name, which opens the browse and follows the textbox's Enabled and Visible
                    ' state.
                    If xData.Attributes("browse").InnerText <> "" Then
                        AddHandler Me.Controls("bw" & Ctr.Name).Click, AddressOf Me.ClickBrowse
                        AddHandler Ctr.EnabledChanged, AddressOf Me.TextEnabledChanged
                        AddHandler Ctr.VisibleChanged, AddressOf Me.TextVisibleChanged
                    End If
                Case GetType(Label)
                    ' Labels with a callfunction act as links: they get lbClose's cursor and call
                    ' that function when clicked.
                    If xData.Attributes("callfunction").Value <> "" Then
                        Ctr.Cursor = lbClose.Cursor
                        AddHandler Ctr.MouseClick, AddressOf Me.ClickSelect
                    End If
                Case GetType(CheckBox)
                    AddHandler Ctr.Enter, AddressOf Me.FocusGot
                    AddHandler Ctr.Leave, AddressOf Me.FocusLost
                    If xData.Attributes("callfunction").Value <> "" Then
                        AddHandler Ctr.Click, AddressOf Me.ClickCheck
                    End If
                Case GetType(RadioButton)
                    AddHandler Ctr.Enter, AddressOf Me.FocusGot
            End Select
        Next

        ' The movement list comes from the Movimento node; its first entry becomes the default,
        ' and an empty list closes the form.
        clsMovimento = DIMDTtoList(Of Movimentocls)(xmlForm.ChildNodes(Me.Controls("Movimento").TabIndex - 1))
        If clsMovimento.Count > 0 Then
            Me.Controls.Item("Movimento").Text = clsMovimento(0).Movimento
            Me.Controls.Item("MovimentoNr").Text = clsMovimento(0).MovimentoNr
        Else
            MessageBox.Show("Tabela de Movimento vazia.", "Dicionário de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.Close() : Exit Sub
        End If
        lbCaption.SendToBack()
        fgBrowse.BringToFront()

        vtControlCall = {"", "", ""}

        ' STAntecipada starts disabled; FabricacaoT_Click is what enables it.
        Me.Controls.Item("STAntecipada").Enabled = False

        Call VDSTEst(False)

        GetCRT()

    End Sub

    ''' <summary>
    ''' Strips the "bw" prefix to find the textbox, so a label "bwUso" opens the browse for "Uso".
    ''' </summary>
    Private Sub ClickBrowse(ByVal Sender As System.Windows.Forms.Label, ByVal e As System.EventArgs)
        Dim txbl As TextBox = CType(Me.Controls.Item(Sender.Name.ToString.Substring(2, Sender.Name.ToString.Length - 2)), TextBox)
        Call ClickDown(txbl)
    End Sub

    ''' <summary>
    ''' Opens fgBrowse for a textbox, with the grid taking the next tab position; the Leave handler
    ''' is detached while the list is shown so CtrlFocusLost does not run because of the grid, then
    ''' attached again.
    ''' </summary>
    Private Sub ClickDown(ByVal sender As TextBox)
        vtControlCall(0) = sender.Name
        Dim xData As Xml.XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        fgBrowse.TabIndex = sender.TabIndex + 1
        RemoveHandler sender.Leave, AddressOf TextFocusLost
        Select Case sender.Name.ToLower
            ' Both regime fields share one cached list.
            Case "regimer", "regimea"
                Select Case clsRegime.Count = 0
                    Case True
                        clsRegime = DIMDTtoList(Of Regimecls)(xData)
                End Select
                fgBrowse.DataSource = clsRegime
                ShowListBrowse(sender.Text, xData, fgBrowse)
            Case "movimento"
                fgBrowse.DataSource = clsMovimento
                ShowListBrowse(sender.Text, xData, fgBrowse)
            Case "operacao"
                ' MovimentoNr "0" or "3" uses the entry list, any other value the exit list; the
                ' node's browse and brwcodigo are rewritten only when that list is loaded for the
                ' first time.
                Select Case Me.Controls.Item("MovimentoNr").Text
                    Case "0", "3"
                        Select Case clsOPEntrada.Count = 0
                            Case True
                                xData.Attributes("browse").Value = "Operacao"
                                xData.Attributes("brwcodigo").Value = "Entradabw"
                                clsOPEntrada = DIMDTtoList(Of Operacaocls)(xData)
                        End Select
                        fgBrowse.DataSource = clsOPEntrada
                    Case Else
                        Select Case clsOPSaida.Count = 0
                            Case True
                                xData.Attributes("browse").Value = "Operacao"
                                xData.Attributes("brwcodigo").Value = "Saidabw"
                                clsOPSaida = DIMDTtoList(Of Operacaocls)(xData)
                        End Select
                        fgBrowse.DataSource = clsOPSaida
                End Select
                ShowListBrowse(sender.Text, xData, fgBrowse)
            Case "uso"
                Select Case clsUso.Count = 0
                    Case True
                        clsUso = DIMDTtoList(Of Usocls)(xData)
                End Select
                fgBrowse.DataSource = clsUso
                ShowListBrowse(sender.Text, xData, fgBrowse)
            Case "destino"
                Select Case clsDestino.Count = 0
                    Case True
                        clsDestino = DIMDTtoList(Of Destinocls)(xData)
                End Select
                fgBrowse.DataSource = clsDestino
                ShowListBrowse(sender.Text, xData, fgBrowse)
            ' Any other field uses the generic browse driven by its node's browse and brwcodigo
            ' queries.
            Case Else
                ShowBrowse(fgBrowse, sender, xData, "browse", "brwcodigo", "")
        End Select
        AddHandler sender.Leave, AddressOf TextFocusLost
    End Sub

    ''' <summary>
    ''' Draws a 1-pixel underline just below the focused control, matching its width.
    ''' </summary>
    Private Sub FocusGot(ByVal sender As Object, ByVal e As System.EventArgs)
        LineFocus.Location = New Point((sender.Location.X + 0), sender.Location.Y + sender.Size.Height + 1)
        LineFocus.Size = New Point(sender.Size.Width - 0, 1)
        LineFocus.Visible = True
    End Sub

    Private Sub FocusLost(ByVal Sender As Object, ByVal e As EventArgs)
        LineFocus.Visible = False
    End Sub

    Private Sub TextFocusGot(sender As Object, e As System.EventArgs)
        Dim txbl As TextBox = sender
        Call CtrlFocusGot(txbl, e, LineFocus, xmlForm.ChildNodes(txbl.TabIndex - 1))
    End Sub

    Private Sub TextFocusLost(ByVal Sender As Object, ByVal e As EventArgs)
        LineFocus.Visible = False
        Dim txbl As TextBox = Sender
        Call CtrlFocusLost(txbl, xmlForm.ChildNodes(txbl.TabIndex - 1))
    End Sub

    ''' <summary>
    ''' Focuses the named control and, for a textbox, puts the caret at the end of the text; any
    ''' exception, such as an unknown name, is swallowed.
    ''' </summary>
    Private Sub FocoControls(ByVal sFoco As String)
        Try
            With Me.Controls(sFoco)
                .Focus()
                If TypeOf Me.Controls(sFoco) Is TextBox Then
                    Dim txbl As TextBox = CType(Me.Controls(sFoco), TextBox)
                    txbl.SelectionStart = txbl.TextLength
                    txbl.SelectionLength = txbl.TextLength
                End If
            End With
        Catch ex As Exception
            ex = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling keeps focus in the textbox when TextBoxValidating rejects it under its node's
    ''' get/getcodigo rules.
    ''' </summary>
    Private Sub ValidControl(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        e.Cancel = Not TextBoxValidating(CType(sender, TextBox), xmlForm.ChildNodes(CType(sender, TextBox).TabIndex - 1), "get", "getcodigo")
    End Sub

    ''' <summary>
    ''' Moves the pointer just under the label, then calls the method named in callfunction with no
    ''' arguments, matched case-insensitively among non-public instance methods; any error is shown
    ''' in a message box.
    ''' </summary>
    Private Sub ClickSelect(ByVal sender As System.Windows.Forms.Label, ByVal e As System.EventArgs)
        Dim xData As Xml.XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        Windows.Forms.Cursor.Position = sender.PointToScreen(New Point(sender.Width / 2, sender.Height + 1))
        Try
            Me.GetType().InvokeMember(xData.Attributes("callfunction").InnerText, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod, Nothing, Me, {})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End Try
    End Sub

    ''' <summary>
    ''' When the node has a relation, double-click clears every control whose node shares that
    ''' relation value; otherwise only this textbox's text and tag are cleared.
    ''' </summary>
    Private Sub TextDoubleClick(sender As TextBox, e As EventArgs)
        Dim xData As Xml.XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        Select Case xData.Attributes("relation").InnerText <> ""
            Case True
                Dim xArray As Xml.XmlNodeList = xmlForm.SelectNodes("//row[@relation='" + xData.Attributes("relation").InnerText + "']")
                NodesMeClear(Me.Controls, xArray, {})
            Case False
                sender.Text = ""
                sender.Tag = ""
        End Select
    End Sub

    Private Sub TextEnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        CType(Me.Controls.Item("bw" & sender.name), Label).Enabled = CType(sender, TextBox).Enabled
    End Sub

    Private Sub TextVisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        CType(Me.Controls.Item("bw" & sender.name), Label).Visible = CType(sender, TextBox).Visible
        CType(Me.Controls.Item("bw" & sender.name), Label).BringToFront()
    End Sub

    ''' <summary>
    ''' Like ClickSelect but passes sender and e, matching the (sender, e) signature of
    ''' PosSTAntecipada, PosRST, PosBRICMS and PosIsento.
    ''' </summary>
    Private Sub ClickCheck(ByVal sender As System.Windows.Forms.CheckBox, ByVal e As System.EventArgs)
        Dim xData As Xml.XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        Try
            Me.GetType().InvokeMember(xData.Attributes("callfunction").InnerText, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod, Nothing, Me, {sender, e})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End Try
    End Sub

    ''' <summary>
    ''' FabricadoPor "1" selects FabricacaoP; any other number, such as "0", selects FabricacaoT.
    ''' </summary>
    Private Sub PosCFOP(ByVal sender As TextBox)
        Select Case Me.Controls("FabricadoPor").Text = 1
            Case True
                FabricacaoP.Checked = True
            Case False
                FabricacaoT.Checked = True
        End Select
    End Sub

    ''' <summary>
    ''' Copies regime, CRT number and CST kind from the current grid row; CSTR must be set before
    ''' GetCRT reads it, and the reload runs last.
    ''' </summary>
    Private Sub PosRegime(ByVal sender As TextBox)
        Me.Controls.Item("RegimeR").Text = fgBrowse.CurrentRow.Cells("Regime").FormattedValue
        Me.Controls.Item("CRTRNr").Text = fgBrowse.CurrentRow.Cells("CRTNr").FormattedValue
        Me.Controls.Item("CSTR").Text = fgBrowse.CurrentRow.Cells("CST").FormattedValue
        Call GetCRT()
        Call GETCFOP(CType(Me.Controls.Item("RegimeR"), TextBox))
    End Sub

    ''' <summary>
    ''' Same as PosRegime for the second regime, but leaves CSTR unchanged.
    ''' </summary>
    Private Sub PosARegime(ByVal sender As TextBox)
        Me.Controls.Item("RegimeA").Text = fgBrowse.CurrentRow.Cells("Regime").FormattedValue
        Me.Controls.Item("CRTANr").Text = fgBrowse.CurrentRow.Cells("CRTNr").FormattedValue
        Call GetCRT()
        Call GETCFOP(CType(Me.Controls.Item("RegimeA"), TextBox))
    End Sub

    ''' <summary>
    ''' Grupo is recomputed before the reload so the lookup sees the new destination group.
    ''' </summary>
    Private Sub PosDestino(ByVal sender As TextBox)
        Call SetGrupo()
        Call GETCFOP(CType(Me.Controls.Item("Destino"), TextBox))
    End Sub

    ''' <summary>
    ''' Manufactured by P forces STAntecipada off and disabled; FabricacaoT_Click only re-enables it
    ''' and leaves it unchecked.
    ''' </summary>
    Private Sub FabricacaoP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FabricacaoP.Click
        Me.Controls.Item("FabricadoPor").Text = 1
        Dim chck As CheckBox = CType(Me.Controls.Item("STAntecipada"), CheckBox)
        chck.Checked = False
        chck.Enabled = False
        Call GETCFOP(CType(Me.Controls.Item("FabricadoPor"), TextBox))
    End Sub

    Private Sub FabricacaoT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FabricacaoT.Click
        Me.Controls.Item("FabricadoPor").Text = 0
        Dim chck As CheckBox = CType(Me.Controls.Item("STAntecipada"), CheckBox)
        chck.Enabled = True
        Call GETCFOP(CType(Me.Controls.Item("FabricadoPor"), TextBox))
    End Sub

    Private Sub CFOP_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove


    End Sub

    ''' <summary>
    ''' SetGrupo and GetCRT both depend on MovimentoNr, so they run before the record is reloaded.
    ''' </summary>
    Private Sub PosMovimento(ByVal sender As TextBox)
        Call SetGrupo()
        Call GetCRT()
        Call GETCFOP(CType(Me.Controls.Item("Movimento"), TextBox))
    End Sub

    ''' <summary>
    ''' Returns 0 when validation fails; otherwise an empty CFOP means insert and a filled one means
    ''' update, each returning its own result.
    ''' </summary>
    Private Function UPDateForm() As Integer
        UPDateForm = 1
        If Not VDUPDate() Then
            UPDateForm = 0
            Exit Function
        End If

        If Me.Controls.Item("CFOP").Text = "" Then
            UPDateForm = InserirForm()
        Else
            UPDateForm = EditarForm()
        End If
    End Function

    ''' <summary>
    ''' Moving focus to Origem runs the Leave and Validating handlers of the current control;
    ''' anything run during that change can clear Mula.Sucesso to block the save, and it is reset to
    ''' True afterwards.
    ''' </summary>
    Private Function VDUPDate() As Boolean
        VDUPDate = True
        Mula.Sucesso = True
        Call FocoControls("Origem")

        If Not Mula.Sucesso Then
            Mula.Sucesso = True : VDUPDate = False : Exit Function
        End If
        If Not CheckBDConect() Then
            VDUPDate = False : Exit Function
        End If

        ' CST ICMS is required only while it is enabled and CSOSN is also empty.
        If Me.Controls.Item("CSTICMS").Enabled And Me.Controls.Item("CSTICMS").Text = "" And Me.Controls.Item("CSOSN").Text = "" Then
            MsgBox("Necessário informar CST ICMS", vbInformation, Me.Text) : Me.Controls.Item("CSTICMS").Focus() : VDUPDate = False : Exit Function
        End If
        ' CSOSN is required when it is the only enabled tax code, the case GetCRT sets up for
        ' "csosn" with a movement other than 0 or 2.
        If Me.Controls.Item("CSOSN").Enabled And Me.Controls.Item("CSOSN").Text = "" And Not Me.Controls.Item("CSTICMS").Enabled Then
            MsgBox("Necessário informar CSOSN", vbInformation, Me.Text) : Me.Controls.Item("CSOSN").Focus() : VDUPDate = False : Exit Function
        End If

        ' VDUPDateForm checks the nodes marked insert='cfop' and returns the name of the first
        ' control that fails, or "".
        Dim xNode As List(Of Xml.XmlNode) = xmlForm.SelectNodes("//row[@insert='cfop']").Cast(Of Xml.XmlNode).ToList
        Dim ctName As String = VDUPDateForm(Me, xNode)
        xNode.Clear()

        If ctName <> "" Then
            ' A disabled or hidden control cannot take focus, so its node's focusfound control is
            ' focused instead.
            If Not Me.Controls(ctName).Enabled Or Not Me.Controls(ctName).Visible Then ctName = xmlForm.ChildNodes(Me.Controls(ctName).TabIndex - 1).Attributes("focusfound").InnerText
            Me.Controls(ctName).Focus()
            VDUPDate = False : Exit Function
        End If


    End Function

    ''' <summary>
    ''' Clears every control from Operacao's tab position up to the node count, inclusive, skipping
    ''' grids and CButtons, then empties CFOP so the next save inserts.
    ''' </summary>
    Private Sub CancelInput()
        Me.Controls.Item("Operacao").Focus()
        Me.Controls.Item("Operacao").Tag = ""
        Dim Iti As Integer = Me.Controls.Item("Operacao").TabIndex, Itf As Integer = xmlForm.ChildNodes.Count
        clsForm.ClearControls(Me.Controls.OfType(Of Control).ToList.Where(Function(Ctr) Ctr.TabIndex >= Iti And Ctr.TabIndex <= Itf And Not TypeOf Ctr Is DataGridView And Not TypeOf Ctr Is CButtonLib.CButton).OrderBy(Function(Ctr) Ctr.TabIndex))
        Me.Controls.Item("CFOP").Text = ""
        Me.Controls.Item("CFOP").Tag = ""
    End Sub

    ''' <summary>
    ''' Reads the stored row, removes the key column so it is not written, overwrites fields from
    ''' the insert='cfop' controls, stamps user and date, and runs the UPDATE in a transaction that
    ''' is rolled back when the result is 0.
    ''' </summary>
    Private Function EditarForm() As Integer
        Dim ret As Integer = 0
        Dim xSql As String = ""

        xSql = "Select * From CFOP Where CFOP=" & DBNumber(Me.Controls.Item("CFOP").Text)
        dtio = RetDataTable(xSql, Nothing, Nothing, 1, True, False)
        dtio.Columns.Remove("CFOP")

        Dim dr As DataRow = dtio.Rows(0)
        dtio.Rows.Clear()
        Dim xNode As Xml.XmlNodeList = xmlForm.SelectNodes("//row[@insert='cfop']")
        NodesControlsDTRow(Me, xNode, dr)
        Dim clsXMLForm As New XMLForm

        dr.Item("UserAlt") = EPC.UserNr
        ' The date is stored as the short date string of the current culture.
        dr.Item("Atualizado") = Now.ToShortDateString

        xSql = TableToSqlEdit(dr, "cfop", {})
        ' The key condition is appended directly to the text from TableToSqlEdit; a CFOP of "57",
        ' for example, adds "CFOP=57".
        xSql = xSql + String.Format("CFOP={0}", CDec(Me.Controls.Item("CFOP").Text))

        Using tran As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            ret = moInsertSql(xSql, tran, Nothing)
            If ret = 0 Then
                tran.Rollback()
                MessageBox.Show("Não foi possível efetuar gravação.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Else
                tran.Commit()
                MessageBox.Show("CFOP gravado com sucesso.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
            tran.Dispose()
        End Using

        Return ret


    End Function

    ''' <summary>
    ''' Runs GETCFOP with Mula.key = -10 first, so that a record matching the same choices fills
    ''' CFOP without clearing the form on a miss; a filled CFOP is reported as a duplicate and
    ''' returns 1.
    ''' </summary>
    Private Function InserirForm() As Integer
        Mula.key = -10
        Call GETCFOP(CType(Me.Controls.Item("Movimento"), TextBox))
        If Me.Controls.Item("CFOP").Text <> "" Then
            MessageBox.Show("CFOP já cadastrado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Return 1 : Exit Function
        End If

        ' This query is used only for its columns, so that NewRow has the table's layout.
        Dim xSql As String = "Select * From CFOP Where CFOP=-1000"
        dtio = RetDataTable(xSql, Nothing, Nothing, 1, True, False)
        dtio.Columns.Remove(dtio.Columns.Item("CFOP"))
        Dim dr As DataRow = dtio.NewRow
        Dim xNode As Xml.XmlNodeList = xmlForm.SelectNodes("//row[@insert='cfop']")
        NodesControlsDTRow(Me, xNode, dr)
        dr.Item("UserCad") = EPC.UserNr
        dr.Item("Cadastrado") = Now.ToShortDateString
        Dim strConfig As String = TableToSqlInsert(dr, "CFOP")
        ' The INSERT and SELECT SCOPE_IDENTITY() run as one batch separated by a carriage return,
        ' so ExecuteScalar returns the new identity; 123, for example, becomes the CFOP text
        ' "123".
        Dim SqlString As String = String.Format("{0}{1} SELECT SCOPE_IDENTITY() ret", strConfig, vbCr)
        Dim ret As (Integer, String, String) = (0, "", "")
        Using tran As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            Try
                Dim oCount As Object
                Using cmdexec = New SqlClient.SqlCommand With {.CommandText = SqlString, .Connection = SQLConnect, .Transaction = tran}
                    oCount = cmdexec.ExecuteScalar()
                    ' A NULL result is not numeric and is treated as a failed insert.
                    Select Case IsNumeric(oCount)
                        Case True
                            ret.Item1 = 1
                            Me.Controls.Item("CFOP").Text = CDec(oCount)
                            ret.Item2 = String.Format("CFOP inserido com o nº {0}", CDec(oCount))
                        Case Else
                            ret.Item1 = 0
                            Throw New AGEClass.DataException("Não foi possível inserir CFOP.")
                    End Select
                End Using
                tran.Commit()
            Catch ex As AGEClass.DataException
                tran.Rollback()
                ret.Item1 = 0
                ret.Item2 = ex.Message
            Catch ex As Exception
                tran.Rollback()
                ret.Item1 = 0 : ret.Item3 = ex.Message
                ret.Item2 = "Não foi possível inserir CFOP."
            End Try
        End Using
        ' Only unexpected exceptions are logged; the user message is shown for both success and
        ' failure.
        If ret.Item3 <> "" Then AGESaveLog(String.Format("{0}-InserirForm", Me.Name), ret.Item2, ret.Item3)
        If ret.Item2 <> "" Then MessageBox.Show(ret.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return ret.Item1
    End Function

    ''' <summary>
    ''' For movement 0 or 2, Grupo equals DestinoNr (1–3); for movement 1 or 3 it is DestinoNr + 4,
    ''' so DestinoNr "2" gives 6; any other value empties Grupo.
    ''' </summary>
    Private Sub SetGrupo()
        Select Case Me.Controls("MovimentoNr").Text
            Case "0", "2"
                Select Case Me.Controls("DestinoNr").Text
                    Case "1", "2", "3"
                        Me.Controls("Grupo").Text = Me.Controls("DestinoNr").Text
                    Case Else
                        Me.Controls("Grupo").Text = ""
                End Select
            Case "1", "3"
                Select Case Me.Controls("DestinoNr").Text
                    Case "1", "2", "3"
                        Me.Controls("Grupo").Text = Val(Me.Controls("DestinoNr").Text) + 4
                    Case Else
                        Me.Controls("Grupo").Text = ""
                End Select
            Case Else
                Me.Controls("Grupo").Text = ""
        End Select
        Dim ICMSDestino As CheckBox = CType(Me.Controls.Item("ICMSDestino"), CheckBox)
        Dim DIFALTem As CheckBox = CType(Me.Controls.Item("DIFALTem"), CheckBox)
        ' Destination 1 disables and unchecks both boxes, 2 enables both, and 3 enables only
        ' ICMSDestino; other values leave both boxes unchanged.
        Select Case Me.Controls("DestinoNr").Text
            Case CStr(1)
                ICMSDestino.Enabled = False : DIFALTem.Enabled = False
                ICMSDestino.Checked = False : DIFALTem.Checked = False
            Case CStr(2)
                ICMSDestino.Enabled = True : DIFALTem.Enabled = True
            Case CStr(3)
                ICMSDestino.Enabled = True : DIFALTem.Enabled = False
                ICMSDestino.Checked = False : DIFALTem.Checked = False
        End Select
    End Sub

    ''' <summary>
    ''' Enables CST ICMS and/or CSOSN from the CSTR text, compared case-insensitively, and clears
    ''' whichever side is not expected to keep a value; it always returns True.
    ''' </summary>
    Private Function GetCRT() As Boolean
        GetCRT = True

        Select Case Me.Controls("CSTR").Text.ToLower
            Case "cst"
                EnableCtrlsArray(Me, {"CSTICMS", "DCSTICMS", "lbCSTICMS"}, True)
                EnableCtrlsArray(Me, {"CSOSN", "DCSOSN", "lbCSOSN"}, False)
                ClearCtrlsArray(Me.Controls, {"CSOSN", "DCSOSN"})
            Case "csosn"
                ' With "csosn", movements 0 and 2 keep both codes enabled; other movements allow
                ' only CSOSN.
                Select Case Me.Controls("MovimentoNr").Text
                    Case "0", "2"
                        EnableCtrlsArray(Me, {"CSTICMS", "DCSTICMS", "lbCSTICMS"}, True)
                        EnableCtrlsArray(Me, {"CSOSN", "DCSOSN", "lbCSOSN"}, True)
                        ClearCtrlsArray(Me.Controls, {"CSOSN", "DCSOSN"})
                    Case Else
                        EnableCtrlsArray(Me, {"CSOSN", "DCSOSN", "lbCSOSN"}, True)
                        EnableCtrlsArray(Me, {"CSTICMS", "DCSTICMS", "lbCSTICMS"}, False)
                        ClearCtrlsArray(Me.Controls, {"CSTICMS", "DCSTICMS"})
                End Select
            ' An empty or unknown CSTR enables both codes and clears CSOSN.
            Case Else
                EnableCtrlsArray(Me, {"CSTICMS", "DCSTICMS", "lbCSTICMS"}, True)
                EnableCtrlsArray(Me, {"CSOSN", "DCSOSN", "lbCSOSN"}, True)
                ClearCtrlsArray(Me.Controls, {"CSOSN", "DCSOSN"})
        End Select
    End Function


    ''' <summary>
    ''' STAntecipada and RST are mutually exclusive: checking one unchecks the other before the ST
    ''' fields and the record are refreshed.
    ''' </summary>
    Private Sub PosSTAntecipada(sender As Object, e As EventArgs)
        Dim chkSTNormal As CheckBox = CType(Me.Controls.Item("STAntecipada"), CheckBox), chkSTDiferida As CheckBox = CType(Me.Controls.Item("RST"), CheckBox)
        If chkSTNormal.Checked Then chkSTDiferida.Checked = False

        Call VDSTEst(chkSTDiferida.Checked)
        Call GETCFOP(CType(Me.Controls.Item("Movimento"), TextBox))

    End Sub

    Private Sub PosRST(sender As Object, e As EventArgs)
        Dim chkSTNormal As CheckBox = CType(Me.Controls.Item("STAntecipada"), CheckBox), chkSTDiferida As CheckBox = CType(Me.Controls.Item("RST"), CheckBox)
        If chkSTDiferida.Checked Then chkSTNormal.Checked = False
        Call VDSTEst(chkSTDiferida.Checked)
        Call GETCFOP(CType(Me.Controls.Item("Movimento"), TextBox))
    End Sub

    ''' <summary>
    ''' When checked, GrupoSTEST copies the current Grupo, so SetGrupo must already have run; when
    ''' unchecked, both ST fields are emptied and disabled.
    ''' </summary>
    Private Sub VDSTEst(boCheck As Boolean)
        Select Case boCheck
            Case True
                Me.Controls.Item("GrupoSTEST").Text = Me.Controls.Item("Grupo").Text
                Me.Controls.Item("GrupoSTEST").Enabled = True
                Me.Controls.Item("CodigoSTEST").Enabled = True
            Case Else
                Me.Controls.Item("GrupoSTEST").Text = ""
                Me.Controls.Item("GrupoSTEST").Enabled = False
                Me.Controls.Item("CodigoSTEST").Text = ""
                Me.Controls.Item("CodigoSTEST").Enabled = False
        End Select
    End Sub


#Region "Browse"
    ''' <summary>
    ''' A double-click takes the same path as pressing Enter on the grid.
    ''' </summary>
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        fgBrowse_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    ''' <summary>
    ''' Detaches Leave and Validating from the active textbox so its checks cannot block or act on
    ''' the close.
    ''' </summary>
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' A pending caller (one not confirmed by Enter, which clears vtControlCall(0)) gets back the
    ''' text saved in its Tag; then the grid is emptied, hidden and the caller reset.
    ''' </summary>
    Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus
        Select Case vtControlCall(0) <> ""
            Case True
                Dim user As TextBox = DirectCast(Me.Controls(vtControlCall(0)), TextBox)
                user.Text = CStr(user.Tag)
        End Select
        fgBrowse.DataSource = Nothing
        fgBrowse.Visible = False
        vtControlCall = {"", "", ""}
    End Sub

    ''' <summary>
    ''' The IPI, ST, PIS and COFINS boxes are enabled only while BRICMS is checked and are cleared
    ''' when it is unchecked.
    ''' </summary>
    Private Sub PosBRICMS(sender As System.Object, e As System.EventArgs)
        Dim chck As CheckBox = CType(Me.Controls.Item("BRICMS"), CheckBox)
        With chck
            EnableCtrlsArray(Me, {"BRIPI", "BRST", "BRPIS", "BRCOFINS"}, .Checked)
            Select Case .Checked
                Case False
                    ClearCtrlsArray(Me.Controls, {"BRIPI", "BRST", "BRPIS", "BRCOFINS"})
            End Select
        End With
        Call GETCFOP(CType(Me.Controls.Item("Movimento"), TextBox))
    End Sub

    Private Sub PosIsento(sender As Object, e As EventArgs)
        Call GETCFOP(CType(Me.Controls.Item("CFOP"), TextBox))
    End Sub

    ''' <summary>
    ''' Fills NATOP only when empty, joining three fields with spaces and trimming trailing spaces:
    ''' "A", "", "" gives "A", while "A", "", "C" keeps "A  C".
    ''' </summary>
    Private Sub PreNatOP(ByVal sender As TextBox)
        If Me.Controls.Item("NATOP").Text = "" Then
            Me.Controls.Item("NATOP").Text = Me.Controls.Item("Operacao").Text + " " + Me.Controls.Item("Uso").Text + " " + Me.Controls.Item("Destino").Text
            Me.Controls.Item("NATOP").Text = Me.Controls.Item("NATOP").Text.TrimEnd(" ")
        End If
        'NatOP = Operacao + Uso + Destino
    End Sub

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' The click point is stored negated, so a click at (10,5) with the pointer at screen
        ' (300,200) places the form at (290,195).
        Me.mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = Windows.Forms.Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        GradeCellEnter(sender, e)
    End Sub

    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        GradeCellLeave(sender, e)
    End Sub

    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        GradeCellPainting(sender, e)
    End Sub

    ''' <summary>
    ''' Reloads the XML configuration and reinitialises the controls from it.
    ''' </summary>
    Private Sub XBrowse()
        xmlForm = OpenXMLElement(Me.Name)
        Call XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
    End Sub

    ''' <summary>
    ''' Enter copies the grid row into the controls; vtControlCall(0) is cleared first so LostFocus
    ''' does not restore the old text, and Validating is detached while DGExitBrowseForm moves
    ''' focus.
    ''' </summary>
    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
        Dim idx As Integer = 0
        Select Case e.KeyCode
            Case Keys.Enter
                DGRowToControls(Me, fgBrowse.CurrentRow)
                Dim Ctr As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
                Dim xData As Xml.XmlNode = xmlForm.ChildNodes(Ctr.TabIndex - 1)
                vtControlCall(0) = ""
                RemoveHandler Ctr.Validating, AddressOf ValidControl
                ' With focusnfoundbw = "get", the lookup runs on the caller when its node has its
                ' own get query, otherwise on the control named by getcodigo.
                If xData.Attributes("focusnfoundbw").InnerText.ToString.ToLower = "get" Then
                    Dim Ctrbw As TextBox
                    If xData.Attributes("get").InnerText = "" Then
                        Ctrbw = Me.Controls(xData.Attributes("getcodigo").InnerText)
                    Else
                        Ctrbw = Ctr
                    End If
                    XmlGetControls(Ctrbw, xmlForm.ChildNodes(Ctrbw.TabIndex - 1), 1, Nothing, "get", "getcodigo")
                End If
                DGExitBrowseForm(Ctr, xData)
                AddHandler Ctr.Validating, AddressOf ValidControl
            ' Escape restores the caller's saved text and refocuses it; with no caller, focus
            ' moves to the next control.
            Case Keys.Escape
                Select Case vtControlCall(0) <> ""
                    Case True
                        Dim Ctr As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
                        vtControlCall(0) = ""
                        Ctr.Text = CStr(Ctr.Tag)
                        Ctr.Focus()
                    Case Else
                        fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                End Select
            ' Other keys are passed to DGFindKey.
            Case Else
                DGFindKey(fgBrowse, e)
        End Select

    End Sub

#End Region

End Class
