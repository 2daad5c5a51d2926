' Implements a form for keeping fiscal message records. The form's layout and field rules come
' from an XML element loaded in SetComps, whose child nodes line up with the controls by TabIndex.
' Keyboard shortcuts and focus events drive the flow. F5 validates and then tries an UPDATE,
' falling back to an INSERT inside one transaction. F7 deletes the current key. A shared
' DataGridView (fgBrowse) serves as a lookup list: it opens from a TextBox and writes the chosen
' row back into the form's controls.
Imports System.Xml
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports AGE.Aplicacao
Imports AGE.AGEDeclares
Imports AGE.DGCodes
Imports AGE.AUTIOSQL
Imports AGEClass

Public Class MSGFiscal

    Private boPaint As Boolean = False
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    ''' <summary>
    ''' Slot 0 holds the name of the TextBox that opened fgBrowse, or "" when no lookup is pending;
    ''' the grid's LostFocus, Enter and Escape handlers read and clear it.
    ''' </summary>
    Private vtControlCall() As String = {"", "", ""}
    ''' <summary>
    ''' Field-definition XML: the control with TabIndex n is described by ChildNodes(n - 1), so
    ''' TabIndex 3 maps to ChildNodes(2); every lookup below relies on this.
    ''' </summary>
    Private xmlForm As XmlElement
    Private clsAcesso As Acessocls
    Private clsKeyb As New AGEForms.KeyBoard
    Private clsSql As New QSQL.AGEDelete
    Private clsForm As New AGEForms.AGEForm
    Private clsCtrls As New AGEForms.FormControls

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cParams As CreateParams = MyBase.CreateParams
            ' ORs an extra extended-window-style bit into the base parameters before the window is
            ' created.
            cParams.ExStyle = cParams.ExStyle Or &H2000000
            Return cParams
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        'Teclas de Atalho----------------------------------------------------------------------------------
        Mula.key = 0
        Dim cControl As Control
        Select Case True
            ' F1..F9 are Keys values 112..120, and F10 (121) is excluded; modifier bits push
            ' combinations such as Shift+F1 above this range, so they fall through to later cases.
            Case keyData >= Keys.F1 And keyData < Keys.F10 'Teclas de Funções (F1>F9)
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Delete Or keyData = Keys.Back 'Delete Key
                Return MyBase.ProcessCmdKey(msg, keyData)
            ' This case matches Shift+Tab and sets Mula.key to Keys.Tab before normal tab handling.
            Case keyData = (Keys.Shift Or Keys.Tab) 'ShiftKey
                Mula.key = Keys.Tab
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                ' Only TextBoxes get custom handling; any other focused control passes the key to
                ' the base handler.
                cControl = Control.FromHandle(msg.HWnd)
                Select Case cControl.GetType()
                    Case GetType(TextBox)
                        With CType(cControl, TextBox)
                            Select Case keyData
                                Case Keys.Return, Keys.Tab
                                    ' On a single-line box, Enter or Tab moves to the next control
                                    ' and consumes the key; multiline boxes fall through so Enter
                                    ' still inserts a new line.
                                    If Not .Multiline Then
                                        Mula.key = Keys.Enter
                                        cControl.Parent.SelectNextControl(CType(cControl, TextBox), True, True, False, True)
                                        Return True
                                    End If
                                Case Keys.Down
                                    ' Down opens the lookup only when the field's XML node defines
                                    ' a non-empty brwcodigo; after ClickDown the key still reaches
                                    ' the base handler through the return after the Select.
                                    If xmlForm.ChildNodes(.TabIndex - 1).Attributes("brwcodigo").InnerText <> "" Then
                                        ClickDown(CType(cControl, TextBox))
                                    Else
                                        Return MyBase.ProcessCmdKey(msg, keyData)
                                    End If
                                Case Else
                                    ' KeybTxtBox returning True means the key was not handled and
                                    ' goes to the base handler; False consumes it.
                                    Return If(clsKeyb.KeybTxtBox(CType(cControl, TextBox), New KeyEventArgs(keyData)), MyBase.ProcessCmdKey(msg, keyData), True)
                            End Select
                        End With
                        Return MyBase.ProcessCmdKey(msg, keyData)
                    Case Else
                        Return MyBase.ProcessCmdKey(msg, keyData)
                End Select
        End Select
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        'Tratamento das Teclas de Função-----------------------------------------------------
        Select Case Tecla
            Case Keys.F1
                ' Opens a help-site search using the form caption, with spaces turned into '+'.
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F5
                ' Saving and deleting run only when the user's access record has the matching flag
                ' equal to 1.
                If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F7
                If clsAcesso.Excluir = 1 Then DeleteForm()
        End Select
    End Sub

    Private Sub ClickBrowse(Sender As Label, e As EventArgs)
        Dim cBox As TextBox
        ' Strips the two-character prefix from the label's name to find its TextBox, e.g.
        ' "bwCDMSGFiscal" gives "CDMSGFiscal", matching the "bw" + name wiring in Load.
        cBox = Me.Controls(Sender.Name.ToString.Substring(2, Sender.Name.ToString.Length - 2))
        ClickDown(cBox)
    End Sub
    Private Sub ClickDown(sender As TextBox)
        vtControlCall(0) = sender.Name
        Dim xmlnode As XmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        fgBrowse.TabIndex = sender.TabIndex + 1
        ' Detaches the Leave handler while the lookup grid takes focus, so leaving the box for the
        ' grid does not run TextFocusLost; it is reattached right after.
        RemoveHandler sender.Leave, AddressOf TextFocusLost
        ShowBrowse(fgBrowse, sender, xmlnode, "browse", "brwcodigo", "")
        AddHandler sender.Leave, AddressOf TextFocusLost
    End Sub
    Private Sub TextFocusGot(sender As Object, e As EventArgs)
        Dim ctrl As TextBox
        ctrl = CType(sender, TextBox)
        CtrlFocusGot(ctrl, e, LineFocus, xmlForm.ChildNodes(ctrl.TabIndex - 1))
    End Sub
    Private Sub TextFocusLost(Sender As Object, e As System.EventArgs)
        LineFocus.Visible = False
        Dim cTemp As TextBox = CType(Sender, TextBox)
        CtrlFocusLost(cTemp, xmlForm.ChildNodes(cTemp.TabIndex - 1))
    End Sub
    Private Sub ValidControl(sender As Object, e As CancelEventArgs)
        e.Cancel = Not TextBoxValidating(CType(sender, TextBox), xmlForm.ChildNodes(CType(sender, TextBox).TabIndex - 1), "get", "getcodigo")
    End Sub

    Private Sub DeleteForm()
        ' An empty key field makes the delete a no-op, with no clearing and no cursor change.
        If Me.Controls("CDMSGFiscal").Text <> "" Then
            Cursor.Current = Cursors.WaitCursor

            Dim CodigoAntes As String = Me.Controls("CDMSGFiscal").Text
            ' The row is deleted only when TBDelete returns a positive count; embedded single
            ' quotes in the key are doubled for the SQL literal.
            Dim xResult As Integer = clsSql.TBDelete(Me, "MSGFiscal", "Delete", CodigoAntes)
            If xResult > 0 Then
                Dim Sql As String = "Delete From MSGFiscal Where CDMSGFiscal='" & Replace(Me.Controls("CDMSGFiscal").Text, "'", "''") & "'"
                Dim rtRes As Integer = DGCodes.moInsertSql(Sql, Nothing, Nothing)
            End If
            ' The form is cleared whether or not the delete happened.
            CancelInput()
            Cursor.Current = Cursors.Default
        End If
    End Sub

    Private Sub MSGFiscal_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0)(0), CInt(Me.Handle))
        ' Access rights are fetched once per form instance, on the first activation, and reused
        ' afterwards.
        If clsAcesso Is Nothing Then
            Dim clsAces As New QSQL.UserApl
            clsAces.GetRotina(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        End If
        MenuBotoes(clsAcesso.Gravar, 0, 1, clsAcesso.Excluir, 0, 0)
    End Sub

    Private Sub MSGFiscal_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing : clsKeyb = Nothing : clsSql = Nothing
        clsForm = Nothing : clsCtrls = Nothing
        ExitForm(Me.Handle.ToInt32())
        xmlForm = Nothing
    End Sub

    Private Sub MSGFiscal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Trecho que deve aparecer em todos os FORMS ------------------------
        tbForms.Rows.Add(Me.Handle)
        ' -------------------------------------------------------------------

        If Not SetComps() Then
            Me.Close()
        Else
            Dim cCtrl As Control
            Me.Left = (mdiRect.Width - Me.Width) / 2
            Me.Top = (mdiRect.Height - Me.Height) / 2
            lbClose.Location = New Point(Me.Width - lbClose.Width - 1, 3)
            Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)

            ' Each XML node's datafield must name a control on the form; otherwise cCtrl is
            ' Nothing and GetType throws.
            For Each xmlctrl As XmlNode In xmlForm.ChildNodes
                cCtrl = Me.Controls(xmlctrl.Attributes("datafield").Value)
                Select Case cCtrl.GetType()
                    Case GetType(TextBox)
                        AddHandler cCtrl.Enter, AddressOf TextFocusGot
                        AddHandler cCtrl.Leave, AddressOf TextFocusLost
                        AddHandler cCtrl.Validating, AddressOf ValidControl
                        ' Browses
                        If xmlctrl.Attributes("browse").InnerText <> "" Then AddHandler Me.Controls("bw" + cCtrl.Name).Click, AddressOf ClickBrowse
                    Case Else
                        AddHandler cCtrl.Enter, AddressOf clsCtrls.CtrlFocus
                End Select
            Next
            lbCaption.SendToBack()
        End If
    End Sub
    Private Sub CancelInput()
        'Posiciona no Controle inicial para começar a incluir
        Me.Controls("CDMSGFiscal").Focus()
        ' Returns focus to the key field for a new entry before clearing the controls.
        ClearCtrlsArray(Me.Controls, {"CDMSGFiscal", "MSGFiscal"})
    End Sub
    ''' <summary>
    ''' Faz o UPDate/Insert do Form corrente 
    ''' </summary>
    Private Function UPDateForm() As Integer
        Dim rtRes As Integer = 0
        ' Rows tagged msgfiscal supply the columns and rows tagged msgfiscal.key supply the WHERE
        ' clause; the key rows belong to both sets.
        Dim xNodes As List(Of XmlNode) = xmlForm.SelectNodes("//row[@insert='msgfiscal' or @insert='msgfiscal.key']").Cast(Of XmlNode)().ToList()
        If VDUPDate(xNodes) Then
            Dim xKey As List(Of XmlNode) = xmlForm.SelectNodes("//row[@insert='msgfiscal.key']").Cast(Of XmlNode)().ToList()
            'ALTERÇÃO
            Using xTran As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
                Dim vtSql As String() = FormSqlUpdate(Me, xNodes, xKey, 1)
                Dim Sql As String = "UPDate MSGFiscal Set " & vtSql(0) & " where " & vtSql(1)
                rtRes = DGCodes.moInsertSql(Sql, xTran, Nothing)
                ' Zero rows updated means the key does not exist yet, so the same transaction
                ' inserts it; a new code gets 0 from UPDATE, then 1 from INSERT, and is committed.
                If rtRes = 0 Then
                    ' INCLUSÃO
                    vtSql = FormSqlInsert(Me, xNodes, 1)
                    Sql = "Insert Into MSGFiscal(" & vtSql(0).ToString & ") Values(" & vtSql(1).ToString & ")"
                    rtRes = DGCodes.moInsertSql(Sql, xTran, Nothing)
                End If
                If rtRes > 0 Then
                    xTran.Commit()
                    CancelInput()
                Else
                    xTran.Rollback()
                    ' Shows the message left in Mula.var when one is set, or a generic failure
                    ' text otherwise; Mula.var is cleared after every save attempt.
                    MessageBox.Show(CStr(IIf(Mula.var <> "", Mula.var, "Não foi possível gravar Mensagem.")), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    Me.Controls("CDMSGFiscal").Focus()
                End If
                xTran.Dispose()
            End Using
            Mula.var = ""
        End If
        ' Returns 0 when validation fails, otherwise the count from the last SQL statement run.
        Return rtRes
    End Function
    Private Function VDUPDate(Nodes As List(Of XmlNode)) As Boolean
        ' The result defaults to True, so falling off the end means valid.
        VDUPDate = True
        Mula.Sucesso = True
        ' Moving focus away from the field being edited fires its Leave and Validating handlers
        ' before the checks run.
        Me.Controls("MSGFiscal").Focus()
        Select Case True
            Case Not Mula.Sucesso
                Return False
            Case Not CheckBDConect()
                Return False
        End Select
        Dim ctName As String
        ' VDUPDateForm returns the name of the first invalid control, or "" when every field
        ' passes.
        ctName = VDUPDateForm(Me, Nodes)
        If ctName <> "" Then
            ' Test Focused Field 
            If Not Me.Controls(ctName).Enabled Or Not Me.Controls(ctName).Visible Then
                ' A hidden or disabled offending control cannot take focus, so its node's
                ' focusfound attribute names the control to focus instead.
                ctName = xmlForm.ChildNodes(Me.Controls(ctName).TabIndex - 1).Attributes("focusfound").InnerText
            End If
            Me.Controls(ctName).Focus()
            Return False
        End If
    End Function
    ''' <summary>
    ''' Seta Componentes
    ''' </summary>
    ''' <returns></returns>
    Private Function SetComps() As Boolean
        SetComps = False
        If CheckBDConect() Then
            xmlForm = OpenXMLElement(Me.Name)
            ' A missing XML definition leaves the result False, so Load closes the form.
            SetComps = Not xmlForm Is Nothing
            If Not SetComps Then MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.Error) : Exit Function
            XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
            ' Stores the grid's design height in its Tag before styling it.
            fgBrowse.Tag = fgBrowse.Height : GradeStyle(fgBrowse, "Green")
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If
    End Function

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click follows the same path as pressing Enter on the grid.
        fgBrowse_KeyDown(sender, New KeyEventArgs(Keys.Return))
    End Sub

    Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus
        ' When the lookup closes with its owner still set, that TextBox's text is restored from
        ' its Tag, undoing any typing made while browsing.
        If vtControlCall(0) <> "" Then
            With CType(Me.Controls(vtControlCall(0)), TextBox)
                .Text = .Tag
            End With
        End If
        fgBrowse.DataSource = Nothing
        fgBrowse.Visible = False
        ' Resets the whole call vector so the next lookup starts empty.
        vtControlCall = {"", "", ""}
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf Me.ActiveControl Is TextBox Then
            ' Removing these handlers keeps the closing focus change from running field validation
            ' or focus-lost processing on the active box.
            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl
        End If
        Me.Close()
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the negated click point inside the caption; with a click at (10,5) and the mouse
        ' later at (300,200) on screen, the form moves to (290,195).
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    Private Sub MSGFiscal_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Only when a debugger is attached and Mula.prgActive is 0 does it write the form name
        ' twice, comma-separated, into the DDE text.
        If Debugger.IsAttached AndAlso Mula.prgActive = 0 Then ETL.Programador.DDE.Text = Me.Name & "," & Me.Name & ","
    End Sub

    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        GradeCellEnter(CType(sender, DataGridView), e) 'Estética do DataGrid
    End Sub

    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        GradeCellLeave(CType(sender, DataGridView), e) 'Estética do DataGrid
    End Sub

    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        GradeCellPainting(CType(sender, DataGridView), e) 'Estética do DataGrid
    End Sub

    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
        Dim Indice As Integer = 0
        Select Case e.KeyCode
            Case Keys.Return
                DGRowToControls(Me, fgBrowse.CurrentRow)
                Dim Ctrl As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
                Dim xmlnode As XmlNode = xmlForm.ChildNodes(Ctrl.TabIndex - 1)
                ' Clearing the owner before focus leaves the grid stops LostFocus from reverting
                ' the chosen value.
                vtControlCall(0) = "" ' Deixar o ante posicionado
                ' Validation is detached while DGExitBrowseForm moves focus, then reattached once
                ' the row has been applied.
                RemoveHandler Ctrl.Validating, AddressOf ValidControl
                DGExitBrowseForm(Ctrl, xmlnode)
                ' A focusnfoundbw value of "get" (any case) reloads dependent fields: from the
                ' control named by getcodigo when the node's get is empty, otherwise from the
                ' lookup's own TextBox.
                If xmlnode.Attributes("focusnfoundbw").InnerText.ToString.ToLower = "get" Then
                    Dim cGet As TextBox
                    If xmlnode.Attributes("get").InnerText = "" Then
                        cGet = Me.Controls(xmlnode.Attributes("getcodigo").InnerText)
                    Else
                        cGet = Ctrl
                    End If
                    XmlGetControls(cGet, xmlForm.ChildNodes(cGet.TabIndex - 1), 1, Nothing, "get", "getcodigo")
                End If
                AddHandler Ctrl.Validating, AddressOf ValidControl
            Case Keys.Escape
                Select Case True
                    Case vtControlCall(0) <> ""
                        Dim cTemp As TextBox = CType(Me.Controls(vtControlCall(0)), TextBox)
                        vtControlCall(0) = "" 'Deixa o ante_posicionado
                        ' Escape restores the original text from the TextBox's Tag and returns
                        ' focus to it; with no owner, focus just moves on from the grid.
                        cTemp.Text = cTemp.Tag
                        cTemp.Focus()
                    Case Else
                        fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                End Select
            Case Else
                ' Other keys go to DGFindKey with the grid.
                DGFindKey(fgBrowse, e)
        End Select

    End Sub

    Private Sub XBrowse()
        ' Reloads the XML definition and reinitialises the controls from it, replacing the element
        ' loaded by SetComps.
        xmlForm = OpenXMLElement(Me.Name)
        XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
    End Sub

End Class
