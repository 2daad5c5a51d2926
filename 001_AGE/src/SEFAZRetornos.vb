Imports AGEClass
Imports Newtonsoft.Json

Public Class SEFAZRetornos
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    Private vtControlCall() As String = {"", "", ""}
    Private nLastCol As Integer = 0
    Private nLastWidth As Integer = 0
    Dim xmlForm As Xml.XmlElement
    Dim dtGrade As DataTable
    Dim drAcesso As DataRow
    Dim clsAcesso As New Acessocls
    Dim clsKeyb As New AGEForms.KeyBoard
    Dim clsCtrls As New AGEForms.FormControls
    Dim clsForm As New AGEForms.AGEForm
    ''' <summary>
    ''' Adds one more extended window style bit to whatever the base form already requests, keeping
    ''' all its other bits, each time the window handle is created.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Dim createParam As CreateParams = MyBase.CreateParams
            createParam.ExStyle = createParam.ExStyle Or &H2000000
            Return createParam
        End Get
    End Property
    ''' <summary>
    ''' Mula.key is reset to 0 on each key and set to Tab for Shift+Tab or to Enter when Tab or
    ''' Return moves on from a single-line textbox, so other code can tell how the focus moved.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Mula.key = 0
        Dim ct As Control
        Select Case True
            ' With a modifier held, keyData carries extra high flag bits and exceeds F10, so only
            ' plain F2 to F9 land here; all of them are consumed, but only F3 does anything.
            Case keyData > Keys.F1 And keyData < Keys.F10
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Delete Or keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = (Keys.Shift Or Keys.Tab)
                Mula.key = Keys.Tab
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                ' The control is taken from the window handle of the message, so keys reaching a
                ' control of another type fall through to the base handling.
                ct = Control.FromHandle(msg.HWnd)
                Select Case ct.GetType
                    Case GetType(TextBox)
                        With CType(ct, TextBox)
                            Select Case keyData
                                Case Keys.Tab, Keys.Return
                                    If Not .Multiline Then
                                        Mula.key = Keys.Enter
                                        ct.Parent.SelectNextControl(CType(ct, TextBox), True, True, False, True)
                                        Return True
                                    End If
                                Case Keys.Down
                                    ' Down opens the lookup grid only when the field's config row
                                    ' has a non-empty brwcodigo attribute; otherwise the key is
                                    ' handled normally.
                                    If xmlForm.ChildNodes(.TabIndex - 1).Attributes("brwcodigo").InnerText <> "" Then
                                        ClickDown(CType(ct, TextBox))
                                    Else
                                        Return MyBase.ProcessCmdKey(msg, keyData)
                                    End If
                                Case Else
                                    ' If KeybTextBox returns True the key goes on to normal
                                    ' processing; if False it is swallowed.
                                    Return If(KeybTextBox(CType(ct, TextBox), New KeyEventArgs(keyData), xmlForm.ChildNodes(.TabIndex - 1)), MyBase.ProcessCmdKey(msg, keyData), True)
                            End Select
                        End With
                    Case GetType(CheckBox)
                        ' Return on a checkbox moves forward in tab order, wrapping at the end,
                        ' instead of toggling it.
                        If keyData = Keys.Return Then
                            ct.Parent.SelectNextControl(ct, True, True, False, True)
                            Return True
                        End If
                End Select
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
        End Select
    End Sub
    ''' <summary>
    ''' Loads the access row for this application, form name and user, filling clsAcesso as it goes;
    ''' the form opens only when a row exists and the read right is above 0, and the write right
    ''' later enables cmdIns.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim UserAplx As New QSQL.UserApl
        drAcesso = UserAplx.GetAcesso(APLcls.APLNr, Name, CInt(EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    Private Sub TextFocusGot(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim TextK As TextBox = CType(sender, TextBox)
        ' xmlForm child nodes are matched to controls by TabIndex - 1, so a field with TabIndex 1
        ' uses the first config row; controls and config rows must stay in this order.
        CtrlFocusGot(TextK, e, LineFocus, xmlForm.ChildNodes(TextK.TabIndex - 1))
    End Sub
    Private Sub TextFocusLost(ByVal Sender As Object, ByVal e As System.EventArgs)
        LineFocus.Visible = False
        Dim TextK As TextBox = CType(Sender, TextBox)
        CtrlFocusLost(TextK, xmlForm.ChildNodes(TextK.TabIndex - 1))
    End Sub
    Private Sub ValidControl(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Cancelling keeps focus in the textbox while TextBoxValidating rejects its value; "get"
        ' and "getcodigo" name the config attributes used for the lookup.
        e.Cancel = Not TextBoxValidating(CType(sender, TextBox), xmlForm.ChildNodes(CType(sender, TextBox).TabIndex - 1), "get", "getcodigo")
    End Sub
    Private Sub ClickBrowse(Sender As Label, ByVal e As System.EventArgs)
        ' Browse labels are named "bw" plus the textbox name (see the Load wiring), so dropping
        ' the first two characters finds the textbox: "bwStatus" gives "Status".
        Dim ctrl As TextBox = Me.Controls.Item(Sender.Name.ToString.Substring(2, Sender.Name.ToString.Length - 2))
        ClickDown(ctrl)
    End Sub
    Private Sub ClickDown(sender As TextBox)
        ' The caller's name is kept so the lookup grid's Enter, Escape and LostFocus handlers know
        ' which textbox to fill or restore.
        vtControlCall(0) = sender.Name
        Dim xmlNode As Xml.XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        ' Putting the lookup grid just after the caller in tab order lets Tab continue naturally
        ' from the grid.
        fgBrowse.TabIndex = sender.TabIndex + 1
        ' Leave is detached while the lookup grid opens so moving focus into it does not run
        ' TextFocusLost; it is reattached at the end.
        RemoveHandler sender.Leave, AddressOf TextFocusLost
        Select Case sender.Name.ToLower
            Case "status"
                ' Status uses a separate status popup when EventoNr is "2", placed just under the
                ' Status box (19 pixels wider, 2 left, 5 below its bottom edge).
                If Controls.Item("EventoNr").Text = "2" Then
                    PopMDFeStatus(fgBrowse, (Controls.Item("Status").Width + 19), Controls.Item("Status").Left - 2, Controls.Item("Status").Top + Controls.Item("Status").Height + 5)
                Else
                    ShowBrowse(fgBrowse, sender, xmlNode, "browse", "brwcodigo", "")
                End If
            Case Else
                ShowBrowse(fgBrowse, sender, xmlNode, "browse", "brwcodigo", "")
        End Select
        AddHandler sender.Leave, AddressOf TextFocusLost
    End Sub
    Private Function CancelInput() As Integer
        Controls.Item("Evento").Focus()
        ' Clears every control from Codigo through cmdIns in tab order, leaving Evento and
        ' EventoNr as typed.
        ClearForm(Controls.Item("Codigo"), cmdIns)
        Return 1
    End Function
    Private Sub ClearForm(sender As Control, senderx As Control)
        ' Clears every non-grid control whose TabIndex lies in the inclusive range of the two
        ' controls; if Codigo had TabIndex 3 and cmdIns 7, tabs 3 to 7 are cleared in ascending
        ' order.
        Dim nIniTab As Integer = sender.TabIndex
        Dim nEndTab As Integer = senderx.TabIndex 'cmdIns.TabIndex
        Dim Controles As IEnumerable(Of Control) = Me.Controls.OfType(Of Control).ToList() _
        .Where(Function(Ctr) Ctr.TabIndex >= nIniTab And Ctr.TabIndex <= nEndTab And Not TypeOf Ctr Is DataGridView) _
        .OrderBy(Function(Ctr) Ctr.TabIndex)
        clsCtrls.ClearControls(Controles)
    End Sub
    Private Sub SEFAZRetornos_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Writes this form's handle as text into the window whose handle sits in the first row of
        ' tbForms, and enables cmdIns only while the user holds the write right, checked again on
        ' each activation.
        SetWindowText(CType(tbForms.Rows(0)(0), IntPtr), CStr(CInt(Me.Handle)))
        MenuBotoes(0, 0, 1, 0, 0, 0)
        cmdIns.Enabled = clsAcesso.Gravar <> 0
    End Sub
    Private Sub SEFAZRetornos_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If EPC.UserNr = -1000 Then Programador.DDE.Text = Me.Name & "," & Me.Name & ","
    End Sub
    Private Sub SEFAZRetornos_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Releases the grid binding, image and helper references, then has ExitForm deal with this
        ' form's handle before the config and table are dropped.
        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsAcesso = Nothing
        ExitForm(Me.Handle.ToInt32)
        xmlForm = Nothing
        dtGrade = Nothing
    End Sub
    Private Sub SEFAZRetornos_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The handle is registered in tbForms before the access check, so it is added even when
        ' the form then closes.
        tbForms.Rows.Add(Me.Handle)
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close()
            Exit Sub
        End If
        ' SetComps must run before the handler wiring below, because it loads xmlForm, which the
        ' loop walks.
        If SetComps() = False Then Close() : Return
        Dim SefazMsg As AGESefazMsg
        Try
            ' A caller may pass a JSON message in Mula.var; any parse failure leaves SefazMsg as
            ' Nothing, and the Finally clears Mula.var so it is used only once.
            SefazMsg = JsonConvert.DeserializeObject(Of AGESefazMsg)(Mula.var.ToString)
        Catch ex As Exception
            SefazMsg = Nothing
        Finally
            Mula.var = ""
        End Try
        ' Centres the form in mdiRect: a 600-wide form in a 1000-wide area gets X = 200.
        Me.Location = New Point(CInt((mdiRect.Width - Me.Width) / 2), CInt((mdiRect.Height - Me.Height) / 2))
        lbClose.Location = New Point(Width - lbClose.Width - 1, 3)
        lbCaption.Location = New Point(2, 3)
        lbCaption.Size = New Point(lbClose.Left - 2, (lbClose.Height - 1))
        ' Each config row's datafield names a control; textboxes get focus, leave and validation
        ' handlers plus a browse-label click when the row has a browse attribute, which needs a
        ' matching "bw" label, while other controls only get the focus handler.
        For Each xmlNode As Xml.XmlNode In xmlForm
            Dim Ctrl As Control
            Ctrl = Me.Controls.Item(xmlNode.Attributes("datafield").Value)
            Select Case Ctrl.GetType
                Case GetType(TextBox)
                    AddHandler Ctrl.Enter, AddressOf TextFocusGot
                    AddHandler Ctrl.Leave, AddressOf TextFocusLost
                    AddHandler Ctrl.Validating, AddressOf ValidControl
                    If xmlNode.Attributes("browse").InnerText <> "" Then
                        AddHandler Me.Controls.Item("bw" & Ctrl.Name).Click, AddressOf ClickBrowse
                    End If
                Case Else
                    AddHandler Ctrl.Enter, AddressOf clsCtrls.CtrlFocus
            End Select
        Next
        lbCaption.SendToBack()
        If SefazMsg IsNot Nothing Then
            Controls("Evento").Text = SefazMsg.Evento
            ' The Tag keeps the original Evento text so Escape in the lookup grid can restore it.
            Controls("Evento").Tag = SefazMsg.Evento
            Controls("EventoNr").Text = SefazMsg.EventoNr
            Controls("Codigo").Text = SefazMsg.Codigo
            Controls("Mensagem").Text = SefazMsg.Mensagem
            ' Points the Evento row's callfunction at xxEvento for this prefilled case; XXEvento
            ' sets it back to posevento, which reloads the grid and clears the entry fields.
            xmlForm.ChildNodes(Controls("Evento").TabIndex - 1).Attributes("callfunction").Value = "xxEvento"
            SefazMsg = Nothing
        Else
            ' With no message passed and no event number, the number defaults to "0" and its
            ' lookup runs once so the linked fields are filled.
            If Controls("EventoNr").Text = "" Then
                Controls("EventoNr").Text = "0"
                XmlGetControls(CType(Controls("EventoNr"), TextBox), xmlForm.ChildNodes(Controls("EventoNr").TabIndex - 1), 1, Nothing, "get", "getcodigo")
            End If
        End If
        ' Builds a label for each element of the BorderBlue config, each tagged with a fixed row
        ' descriptor and drawn above the other controls.
        Dim xeBlue = OForm.Controls.OpenXElement("BorderBlue", PathXML)
        For Each xe As Xml.Linq.XElement In xeBlue.Elements
            Dim Label As Label
            Label = New Label
            Label.Name = xe.@Name
            Label.Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
            With Label
                .Parent = Me
                .BringToFront()
                OForm.Funcs.XEControlsProp(Label, xe, True)
            End With
        Next
        ' Loads the grid with the messages of whatever event number is now shown.
        getMSGs()
    End Sub
    ''' <summary>
    ''' Saves the message as an upsert inside one transaction and returns the number of rows
    ''' affected, or 0 when validation fails or nothing was written.
    ''' </summary>
    Private Function UPDateForm() As Integer
        Dim ret As Integer = 0
        Dim xmlNodes As List(Of Xml.XmlNode)
        Dim MandatoryNodes As List(Of Xml.XmlNode)
        Dim ok As Boolean
        ' Rows tagged sefazmsg or sefazmsg.key are the fields written; the sefazmsg.key rows alone
        ' make up the WHERE clause of the update.
        xmlNodes = xmlForm.SelectNodes("//row[@insert='sefazmsg' or @insert='sefazmsg.key']").Cast(Of Xml.XmlNode).ToList()
        ok = VDUPDate(xmlNodes)
        If Not ok Then
            Return ret
        End If
        MandatoryNodes = xmlForm.SelectNodes("//row[@insert='sefazmsg.key']").Cast(Of Xml.XmlNode).ToList()
        Using sqlTrans As SqlClient.SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction()
            Dim Campos() As String
            Dim Upstr As String
            Campos = FormSqlUpdate(Me, xmlNodes, MandatoryNodes, 0)
            Upstr = "UPDate SEFAZMSG Set " & Campos(0) & " where " & Campos(1)
            ret = MoInsertSql(Upstr, sqlTrans, Nothing)
            ' When the UPDATE matches no row, the same fields are inserted instead, so one click
            ' both edits and creates.
            If ret = 0 Then
                Campos = FormSqlInsert(Me, xmlNodes, 0)
                Upstr = "Insert Into SEFAZMSG(" & Campos(0).ToString & ") Values(" & Campos(1).ToString & ")"
                ret = MoInsertSql(Upstr, sqlTrans, Nothing)
            End If
            If ret > 0 Then
                sqlTrans.Commit()
                ' The grid is updated only after a commit, so it never shows a rolled-back row.
                PosUPDate()
                ClearForm(Controls("Codigo"), cmdIns)
            Else
                sqlTrans.Rollback()
                ' Mula.var, if set, supplies the error text in place of the default, and it is
                ' cleared after the block.
                MessageBox.Show(IIf(Mula.var <> "", Mula.var, "Não foi possível gravar Mensagem."), Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
            Controls("Codigo").Focus()
            sqlTrans.Dispose()
        End Using
        Mula.var = ""
        Return ret
    End Function
    Private Function VDUPDate(Nodes As List(Of Xml.XmlNode)) As Boolean
        Dim ret As Boolean = True
        ' Sucesso is reset before focus moves to FGrade, which takes focus off the current textbox
        ' so its validation runs first; a False left in Sucesso after that stops the save.
        Mula.Sucesso = True
        FGrade.Focus()
        Select Case True
            Case Not Mula.Sucesso : ret = False
            Case Not CheckBDConect() : ret = False
            Case Else
                Dim nxtfocus As String
                ' VDUPDateForm returns the name of the field to fix, or an empty string when all
                ' pass; a disabled or hidden field redirects focus to the control named in its
                ' focusfound attribute.
                nxtfocus = VDUPDateForm(Me, Nodes)
                If nxtfocus <> "" Then
                    If Not Controls(nxtfocus).Enabled Or Not Controls(nxtfocus).Visible Then
                        nxtfocus = xmlForm.ChildNodes(Controls(nxtfocus).TabIndex - 1).Attributes("focusfound").InnerText
                    End If
                    Controls(nxtfocus).Focus()
                    ret = False
                End If
        End Select
        Return ret
    End Function
    Private Sub PosUPDate()
        ' Builds a row from the current controls, then adds it or copies it over the existing row
        ' found by Codigo, which needs the primary key set in getMSGs.
        Dim drNew As DataRow = dtGrade.NewRow()
        If clsForm Is Nothing Then clsForm = New AGEForms.AGEForm
        clsForm.CtrlsDR(Controls, drNew)
        Dim ormdr As DataRow = dtGrade.Rows.Find({Controls("Codigo").Text})
        If ormdr Is Nothing Then
            dtGrade.Rows.Add(drNew.ItemArray)
        Else
            dtrowTodtrow(drNew, ormdr, True)
        End If
        ormdr = Nothing
        dtGrade.DefaultView.Sort = "Codigo"
    End Sub
    Private Sub ResetLastCol(ByVal nCol As Integer)
        With FGrade
            Dim VScroll = .Controls.OfType(Of VScrollBar).SingleOrDefault()
            ' CInt(True) is -1 in VB, so a visible scrollbar narrows the column by its width: 400
            ' base and a 17-pixel scrollbar give 383, while hidden gives 400.
            .Columns(nCol).Width = nLastWidth + (VScroll.Width * CInt(VScroll.Visible))
        End With
    End Sub
    Private Function SetComps() As Boolean
        If Not CheckBDConect() Then Return False
        SetDecimais()
        xmlForm = OpenXMLElement(Name)
        Dim ret As Boolean = Not (xmlForm Is Nothing)
        If Not ret Then
            MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return ret
        End If
        ' The lookup grid's starting height is kept in its Tag.
        fgBrowse.Tag = fgBrowse.Height
        XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
        GradeStyle(fgBrowse, "Green")
        GradeStyle(FGrade, "Green")
        XDGChangeFormatSource(FGrade, xmlForm.SelectNodes("//row[@relation='msgsefaz']"), 0, 1, 0, 1, 1, 0, 1)
        With FGrade
            .DataSource = Nothing
            .Rows.Clear()
            ' Until getMSGs binds data, the grid shows 15 blank rows under the configured columns.
            .Rows.Add(15)
        End With
        nLastCol = FGrade.Columns("Mensagem").Index
        Dim Index As Integer = Controls("Mensagem").TabIndex - 1
        ' The Mensagem column's base width comes from the notifybw attribute of the Mensagem
        ' field's config row.
        nLastWidth = CInt(xmlForm.ChildNodes(Index).Attributes("notifybw").Value)
        ResetLastCol(nLastCol)
        Return ret
    End Function
    Private Sub PosEvento(sender As TextBox)
        getMSGs()
        ' After the event changes, the grid is reloaded for it and the entry fields from Codigo
        ' onward are cleared.
        ClearForm(Controls("Codigo"), cmdIns)
    End Sub
    Private Sub ClearMensagem(sender As TextBox)
        ClearForm(Controls("Mensagem"), cmdIns)
    End Sub
    Private Sub XXEvento(ByVal sender As TextBox)
        xmlForm.ChildNodes(Controls("Evento").TabIndex - 1).Attributes("callfunction").Value = "posevento"
    End Sub
    Private Sub getMSGs()
        ' Messages are filtered by the number in EventoNr and sorted by Codigo.
        Dim strSQl As String = "select msg.Codigo,msg.Mensagem from sefazmsg MSG where MSg.evento=" & DBNumber(Controls("EventoNr").Text) & " Order By MSG.Codigo"
        dtGrade = RetDataTable(strSQl, Nothing, Nothing, 1, True, False)
        ' Codigo is made the primary key so PosUPDate can find an edited row with Rows.Find.
        dtGrade.PrimaryKey = {dtGrade.Columns("Codigo")}
        FGrade.DataSource = dtGrade
        ' Formatting is applied again to the bound grid, and the last column's width is then reset
        ' for the scrollbar.
        XDGChangeFormatSource(FGrade, xmlForm.SelectNodes("//row[@relation='msgsefaz']"), 0, 1, 0, 0, 1, 0, 1)
        ResetLastCol(nLastCol)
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
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click picks the current row just as Enter does.
        fgBrowse_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub
    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
        Dim nRows As Integer = 0
        Select Case e.KeyCode
            Case Keys.Enter
                DGRowToControls(Me, fgBrowse.CurrentRow)
                Dim Ctrl = CType(Controls(vtControlCall(0)), TextBox)
                Dim xmlNode As Xml.XmlNode = xmlForm.ChildNodes(Ctrl.TabIndex - 1)
                ' The caller is cleared before focus leaves the grid, so LostFocus does not put
                ' back the text saved in the Tag.
                vtControlCall(0) = ""
                ' Validation is detached while DGExitBrowseForm returns focus, so the value just
                ' copied from the grid is not checked on the way back.
                RemoveHandler Ctrl.Validating, AddressOf ValidControl
                DGExitBrowseForm(Ctrl, xmlNode)
                ' When focusnfoundbw is "get", a lookup runs on the caller if its get attribute is
                ' set, or else on the control named by getcodigo.
                If xmlNode.Attributes("focusnfoundbw").InnerText.ToString.ToLower = "get" Then
                    Dim ctrlbw As TextBox
                    If xmlNode.Attributes("get").InnerText = "" Then
                        ctrlbw = CType(Me.Controls.Item(xmlNode.Attributes("getcodigo").InnerText), TextBox)
                    Else
                        ctrlbw = Ctrl
                    End If
                    Dim xmlNode2 As Xml.XmlNode = xmlForm.ChildNodes(ctrlbw.TabIndex - 1)
                    XmlGetControls(ctrlbw, xmlNode2, 1, Nothing, "get", "getcodigo")
                End If
                AddHandler Ctrl.Validating, AddressOf ValidControl
            Case Keys.Escape
                Select Case True
                    Case vtControlCall(0) <> ""
                        Dim ctrl = CType(Controls(vtControlCall(0)), TextBox)
                        vtControlCall(0) = ""
                        ' Escape restores the text saved in the caller's Tag and returns focus to
                        ' it.
                        If ctrl.Tag.ToString <> "" Then ctrl.Text = ctrl.Tag
                        ctrl.Focus()
                    Case Else
                        fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                End Select
            Case Else
                ' Other keys go to DGFindKey to search within the grid.
                DGFindKey(fgBrowse, e)
        End Select
    End Sub
    Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus
        ' A caller still recorded here means the grid was left without Enter, so its saved text is
        ' put back.
        If vtControlCall(0) <> "" Then
            Dim Ctrl As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
            If Ctrl.Tag.ToString <> "" Then Ctrl.Text = Ctrl.Tag
        End If
        fgBrowse.DataSource = Nothing
        fgBrowse.Visible = False
        fgBrowse.TabIndex = 0
        ' Resets all three slots, so no later grid event acts on the old caller.
        vtControlCall = {"", "", ""}
    End Sub
    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        GradeCellEnter(sender, e)
    End Sub
    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        GradeCellLeave(sender, e)
    End Sub
    Private Sub FGrade_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles FGrade.CellPainting
        GradeCellPainting(sender, e)
    End Sub
    Private Sub FGrade_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellDoubleClick
        ' Double-clicking a row loads it into the entry fields for editing, with focus on
        ' Mensagem.
        XDGGradeToControls(Me, FGrade, FGrade.CurrentRow.Index)
        Controls.Item("Mensagem").Focus()
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Storing the negated click point keeps the grab point under the cursor: a click at
        ' (30,10) with the cursor at (500,300) moves the form to (470,290).
        mouseOffset = New Point((0 - e.X), (0 - e.Y))
        isMouseDown = True
    End Sub
    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If
    End Sub
    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' The handlers are removed first, so closing runs neither the leave logic nor validation
        ' that could keep focus in the field.
        If TypeOf ActiveControl Is TextBox Then
            RemoveHandler ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler ActiveControl.Validating, AddressOf ValidControl
        End If
        Close()
    End Sub
    ''' <summary>
    ''' Reloads the config and reinitialises the controls without wiring the handlers again.
    ''' </summary>
    Private Sub XBrowse()
        xmlForm = OpenXMLElement(Name)
        XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
    End Sub
    Private Sub cmdIns_Click(sender As Object, e As EventArgs) Handles cmdIns.Click
        ' The upsert result is ignored here; messages and focus are handled inside UPDateForm.
        UPDateForm()
    End Sub
End Class
