''' <summary>
''' Lists the active users from the usuarios table in a grid and lets the operator disconnect one by
''' setting that user's Ativo flag to 0. Load registers the form handle in tbForms and then calls
''' SetComps, which checks the database connection, sizes the form to its background image, builds
''' controls from XML, prepares the grid and fills it through getUsers; if any step fails, the form
''' closes. UserLogoff refuses to act on the logged-in user's own number, runs the update and
''' refills the grid through getUsers. The caption label works as a drag handle, and ProcessCmdKey
''' routes function keys and Enter/Tab navigation. FormClosed releases the helper objects and
''' reports the handle to Aplicacao.ExitForm.
''' </summary>
Public Class UsersOn
#Region "Declarações"
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    Private nRowItens As Integer = 0
    Private drAcesso As DataRow
    Private clsForm As New AGEForms.AGEForm,
            clsCtrls As New AGEForms.FormControls,
            clsKeyb As New AGEForms.KeyBoard,
            clsAcesso As AGEClass.Acessocls,
            clsRotina As New QSQL.UserApl,
            clsGetTable As New AGETables.GetTables,
            clsValue As New AGEForms.AGEValue
    Private TTipForm As ToolTip
#End Region

#Region "Funções nativas"
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' WS_EX_COMPOSITED makes Windows paint the form and its children bottom-up with double
            ' buffering, which cuts flicker when the grid is hidden and redrawn.
            Const WS_EX_COMPOSITED As Integer = &H2000000
            cp.ExStyle = cp.ExStyle Or WS_EX_COMPOSITED
            Return cp
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim ctrlFocus As Control
        Select Case True
            ' F1 to F9 are consecutive Keys values, so this range sends them to TeclasAcao and
            ' swallows them. A modifier such as Shift pushes the combined value past Keys.F10, so
            ' only unmodified keys match here.
            Case (keyData >= Keys.F1) And (keyData < Keys.F10)
                TeclasAcao(keyData)
                Return True
            ' Back and Delete go straight to default handling, so these editing keys never reach
            ' KeybTxtBox.
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = Keys.Delete
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        ctrlFocus = FromHandle(msg.HWnd)
        Select Case ctrlFocus.GetType()
            Case GetType(TextBox)
                Dim txt As TextBox = ctrlFocus
                Select Case keyData
                    Case Keys.Enter, Keys.Tab
                        ' A multiline box leaves this Select without returning and reaches the
                        ' base handler at the end, so Enter and Tab still type into it.
                        If txt.Multiline = False Then
                            ' The Deactivate handler skips active-control validation while
                            ' Mula.key is Keys.Enter or Keys.F5.
                            Mula.key = Keys.Enter
                            ' The arguments are forward, tab stops only, not nested, and wrap, so
                            ' the last field moves on to the first sibling.
                            ctrlFocus.Parent.SelectNextControl(txt, True, True, False, True)
                            Return True
                        End If
                    Case Keys.Down
                        ' Down opens the browse list only while Keyb.Num.Brw is set; otherwise the
                        ' arrow keeps its normal behaviour.
                        If Keyb.Num.Brw Then
                            clsCtrls.ClickBrowse(txt, New EventArgs)
                            Return True
                        End If
                        Return MyBase.ProcessCmdKey(msg, keyData)
                    Case Else
                        ' A True result from KeybTxtBox passes the key on to the base handler, and
                        ' False marks it as handled.
                        Return If(clsKeyb.KeybTxtBox(txt, New KeyEventArgs(keyData)), MyBase.ProcessCmdKey(msg, keyData), True)
                End Select
            Case GetType(CheckBox)
                If keyData = Keys.Enter Then
                    ctrlFocus.Parent.SelectNextControl(ctrlFocus, True, True, False, True)
                    Return True
                End If
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(ByVal Tecla As System.Windows.Forms.Keys)
        Select Case Tecla
            Case Keys.F1
                ' F1 opens a support search in the default browser, using the form caption as the
                ' search term with spaces turned into plus signs, so "Usuarios On" becomes
                ' "Usuarios+On".
                Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
        End Select
    End Sub
#End Region

#Region "Funções comuns a todos"
#Region "Sub/Função gerais"
    Private Sub UsersOn_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Dim nHwnd As IntPtr, clTitle As String
        ' The first row of tbForms holds a window handle; when its cell is empty, a zero handle is
        ' used instead.
        If tbForms.Rows(0).Item(0) Is Nothing Then
            nHwnd = New IntPtr(0)
        Else
            nHwnd = tbForms.Rows(0).Item(0)
        End If
        clTitle = Me.Handle
        ' Every activation writes this form's handle as the title text of the window held in that
        ' first row.
        SetWindowText(nHwnd, clTitle)
        ' The access lookup runs only while clsAcesso is Nothing and is keyed by application
        ' number, form name and user number.
        If clsAcesso Is Nothing Then drAcesso = clsRotina.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
    End Sub
    Private Sub UsersOn_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Under a debugger, a double-click puts the form name twice, separated by commas, into
        ' Programador.DDE.
        If Debugger.IsAttached Then Programador.DDE.Text = Me.Name + "," + Me.Name + ","
    End Sub
    Private Sub UsersOn_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' The form's cached queries are dropped and its references cleared before
        ' Aplicacao.ExitForm receives the handle, which is read while the form is still
        ' undisposed.
        clsGetTable.DelFormQuery(Me.Name)
        TTipForm = Nothing
        Me.BackgroundImage = Nothing
        drAcesso = Nothing
        clsRotina = Nothing
        clsAcesso = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing
        Aplicacao.ExitForm(Me.Handle.ToInt32)
        Me.Dispose()
    End Sub
    Private Sub UsersOn_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The handle is registered before SetComps, so it is already in tbForms when a failed
        ' setup closes the form.
        tbForms.Rows.Add(Me.Handle)
        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If
        FGrade.BringToFront()
        lbCaption.SendToBack()
    End Sub
    Private Function SetComps() As Boolean
        ' Not True is False, so each early Exit Function below reports failure.
        SetComps = Not True
        If Not AUTIOSQL.CheckBDConect Then
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK)
            Exit Function
        End If
        Dim BackImageSize As New Size
        Me.BackgroundImage = clsForm.FormImage(Me.Name + ".png", BackImageSize)
        ' A width of zero means no background image was returned, so setup stops there.
        If BackImageSize.Width = 0 Then Exit Function
        ' Centres the form inside mdiRect; with mdiRect 1024 wide and an image 600 wide, x = (1024
        ' - 600) / 2 = 212.
        Me.Location = New Point((mdiRect.Width - BackImageSize.Width) / 2, (mdiRect.Height - BackImageSize.Height) / 2)
        ' The close label is pinned to the top-right corner with a 2-pixel margin, and the caption
        ' spans from the left edge up to it.
        lbClose.Location = New Point(BackImageSize.Width - lbClose.Width - 2, 2)
        lbCaption.Location = New Point(2, 2)
        lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
        Me.Size = BackImageSize
        SetComps = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
        If Not SetComps Then Exit Function
        Aplicacao.GradeStyle(FGrade, "Green")
        Dim fntDGBlue As Font = DGVBlue.Font
        DGVBlue.Font = Me.Font
        TTipForm = New ToolTip() With {.AutoPopDelay = 5000, .InitialDelay = 1000, .ReshowDelay = 500, .ShowAlways = True, .IsBalloon = True}
        lbCaption.SendToBack()
        FGrade.BringToFront()
        SetComps = InitGrade()
        If Not SetComps Then Exit Function
        ' getUsers fills these 17 rows first and adds a row for each active user beyond them.
        InitGradeRows(17)
        ' The usuarionr control's Tag holds XML, which is parsed and passed on with the control.
        SetComps = getUsers(Me.Controls("usuarionr"), XElement.Parse(Me.Controls("usuarionr").Tag))
    End Function
    Private Function InitGrade() As Boolean
        InitGrade = True
        With FGrade
            ' Columns come from the controls selected by "notify" and "GR" and are made
            ' unsortable, so rows keep the query's Usuario order.
            .Rows.Clear()
            .RowTemplate.ReadOnly = True
            Dim FGR As New AGEGrid.DGV
            FGR.CtrlsDGV(FGrade, clsForm.SelectCtrls(Me.Controls, "notify", "GR"), DataGridViewColumnSortMode.NotSortable, 1)
        End With
    End Function
    Private Sub InitGradeRows(nRows As Integer)
        With FGrade
            ' Hiding the grid while rows are cleared and added avoids a repaint for each row.
            .Visible = False
            .Rows.Clear()
            .Rows.Add(nRows)
            .ClearSelection()
            .Visible = True
        End With
    End Sub
    Private Function getUsers(sender As Control, elem As XElement) As Boolean
        getUsers = True
        DGCodes.ClearDGV(FGrade, 0, 0, FGrade.Columns("UsuarioNr").Index, -1, 0)
        Dim strSql As String
        strSql = "select UsuarioNr,Usuario,Nome,device from usuarios where Ativo=1 order by Usuario"
        Dim dt As DataTable = clsGetTable.DTReturn(strSql, Nothing, ETL.[Global].SQLConnect, False, False, getUsers)
        ' The success flag comes back through getUsers. On failure, the controls after sender in
        ' tab order are cleared and True is still returned, so Load does not close the form.
        If Not getUsers Then
            clsCtrls.ClearCtrls(clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, Me.Controls.Count - 1, "notify", "s."))
            getUsers = True
            Exit Function
        End If
        ' Filling starts at nRowItens (0 as declared) and appends rows once the pre-made ones run
        ' out; 20 active users over the 17 initial rows add 3 rows.
        Dim nrow As Integer = nRowItens
        For Each dRow As DataRow In dt.Rows
            If nrow >= FGrade.Rows.Count Then FGrade.Rows.Add()
            Aplicacao.dtrowTodgrow(dRow, FGrade.Rows(nrow))
            nrow += 1
        Next
    End Function
    Private Function UserLogoff(sender As Control, elem As XElement) As Boolean
        UserLogoff = True
        With FGrade.CurrentRow
            ' The displayed user number is compared with EPC.UserNr so the operator cannot
            ' disconnect their own session.
            If .Cells("UsuarioNr").FormattedValue = EPC.UserNr Then
                MessageBox.Show("Não é possivel desconectar a si próprio.", Me.Text, MessageBoxButtons.OK)
                Return False
            End If
            Dim strSql As String
            ' The user's row is kept; clearing Ativo removes it from the list that getUsers
            ' selects.
            strSql = "Update Usuarios set ativo=0 where usuarioNr=" + Aplicacao.DBNumber(.Cells("UsuarioNr").FormattedValue)
            Dim nLines As Integer = DGCodes.moInsertSql(strSql, Nothing, Nothing)
            ' A count of zero means no row matched the number, which is reported as a failure.
            If nLines > 0 Then
                MessageBox.Show("Usuário desconectado.", Me.Text, MessageBoxButtons.OK)
                UserLogoff = getUsers(Me.Controls("usuarionr"), XElement.Parse(Me.Controls("usuarionr").Tag))
            Else
                MessageBox.Show("Não foi possível desconectar usuário.", Me.Text, MessageBoxButtons.OK)
                Return False
            End If
        End With
    End Function
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' The press point is stored negated so that adding it to the screen cursor gives the new
        ' location: a press at label point (30,10) with the cursor at (500,300) moves the form to
        ' (470,290).
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub
    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub
    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' The active TextBox's Leave and Validating handlers are removed first, so closing does
        ' not run its validation.
        Select Case ActiveControl.GetType()
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Leave, AddressOf clsCtrls.TxtLost
                RemoveHandler ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End Select
        Me.Close()
    End Sub
    Private Sub UsersOn_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Select Case True
            ' The first three cases do nothing: Mula.key set to F5 or Enter during navigation, no
            ' active control, or clsCtrls already released in FormClosed. Any other case validates
            ' the active control.
            Case Mula.key = Keys.F5 Or Mula.key = Keys.Enter
            Case Me.ActiveControl Is Nothing
            Case clsCtrls Is Nothing
            Case Else : clsCtrls.VDActiveCtrl(Me.ActiveControl)
        End Select
    End Sub
    Private Sub XBrowse()
        ' Rebuilds the controls from XML with the same arguments that SetComps uses.
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub
#End Region
#End Region

End Class
