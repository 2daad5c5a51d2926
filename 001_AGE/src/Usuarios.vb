Imports AGE.AGEForms
Imports System.Data.SqlClient
Imports AGEClass
Imports AGE.AGETables
Imports System.Xml.Linq
Public Class Usuarios
    Inherits Form
    ''' <summary>
    ''' Set by a left-button press on lbCaption and cleared on release; while it is True, mouse
    ''' moves over the caption drag the whole form.
    ''' </summary>
    Private isMouseDown As Boolean = False
    ''' <summary>
    ''' Negated position of the press inside lbCaption, so the form keeps the same grab point under
    ''' the cursor during the drag.
    ''' </summary>
    Private mouseOffset As Point
#Region "VariaveisGlobal"
    Dim drAcesso As DataRow
    Dim clsForm As New AGEForms.AGEForm
    Dim clsCtrls As New AGEForms.FormControls
    Dim clsKeyb As New AGEForms.KeyBoard
    Private clsAcesso As Acessocls
    Private clsRotina As New QSQL.UserApl
    Private clsGetTable As New AGETables.GetTables
    Dim clsValue As New AGEForms.AGEValue
    Private TTipForm As ToolTip
#End Region
    ''' <summary>
    ''' Adds one extended window style bit to the default parameters; because CreateParams is read
    ''' when the handle is created, the style applies from the form's first paint.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            cp.ExStyle = (cp.ExStyle Or &H2000000)
            Return cp
        End Get
    End Property
#Region "Functions"
    ''' <summary>
    ''' Routes keys before the focused control sees them: F1 to F9 go to TeclasAcao and are always
    ''' consumed, Back and Delete go straight to default handling, and the rest depend on the exact
    ''' type of the focused control.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
        Dim host As Control
        Select Case True
            Case CBool((keyData >= Keys.F1) And (keyData < Keys.F10))
                TeclasAcao(keyData)
                Return True
            Case CBool(keyData = Keys.Back)
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case CBool(keyData = Keys.Delete)
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                ' The control is found from the message's window handle, so this is the focused
                ' child, not the form itself.
                host = Control.FromHandle(msg.HWnd)
                Dim clsCltType As Type = host.GetType()
#Region "Componentes"
                ' An exact type comparison, so controls derived from TextBox do not match and take
                ' the default path at the end.
                If clsCltType Is GetType(TextBox) Then
                    Dim clsTxt As TextBox = CType(host, TextBox)
                    Select Case keyData
                        Case Keys.Tab, Keys.Enter
                            ' Multiline boxes skip this branch and reach the final base call, so
                            ' Enter and Tab still insert text there.
                            If Not clsTxt.Multiline Then
                                Mula.key = Keys.Enter
                                host.Parent.SelectNextControl(clsTxt, True, True, False, True)
                                Return True
                            End If
                        Case Keys.Down
                            ' With the browse flag set, Down arrow opens the lookup for this box
                            ' instead of moving the caret.
                            If Keyb.Num.Brw Then
                                clsCtrls.ClickBrowse(clsTxt, New EventArgs())
                                Return True
                            End If
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        Case Else
                            ' KeybTxtBox decides the key: True lets the default processing run,
                            ' False marks the key as handled so the box never receives it.
                            Dim resultado As Boolean = clsKeyb.KeybTxtBox(clsTxt, New KeyEventArgs(keyData))
                            Return If(resultado, MyBase.ProcessCmdKey(msg, keyData), True)
                    End Select
                Else
                    If clsCltType Is GetType(CheckBox) Then
                        If keyData = Keys.Enter Then
                            host.Parent.SelectNextControl(host, True, True, False, True)
                            Return True
                        End If
                    End If
                End If
#End Region
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    ''' <summary>
    ''' Only F1, F3, F5 and F7 have actions; F2, F4, F6, F8 and F9 are still consumed by
    ''' ProcessCmdKey and do nothing.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search using the form's caption as the term, with spaces turned
                ' into plus signs, e.g. "Cadastro de Usuarios" becomes "Cadastro+de+Usuarios".
                Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                'cancelar
                Call CancelInput()
            Case Keys.F5
                'gravar
                If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F7
                'Excuir
                If clsAcesso.Excluir = 1 Then Call DeleteForm()

        End Select
    End Sub
#End Region
#Region "InitForm"
    Private Sub Usuarios_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0)(0), Me.Handle)
        ' Access rights are loaded only on the first activation; later activations reuse
        ' clsAcesso. Gravar and Excluir must equal 1 for F5 and F7 to act.
        If clsAcesso Is Nothing Then drAcesso = clsRotina.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        Call MenuBotoes(clsAcesso.Gravar, 0, 1, clsAcesso.Excluir, 0, 0)
    End Sub

    ''' <summary>
    ''' Only while a debugger is attached: writes the form name twice, comma separated, into another
    ''' form's DDE field.
    ''' </summary>
    Private Sub Usuarios_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If Debugger.IsAttached Then Programador.DDE.Text = Me.Name & "," & Me.Name & ","
    End Sub

    ''' <summary>
    ''' Removes this form's stored queries, drops references to helpers and data, and passes the
    ''' handle to ExitForm before disposing.
    ''' </summary>
    Private Sub Usuarios_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        clsGetTable.DelFormQuery(Me.Name)
        TTipForm = Nothing
        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing
        drAcesso = Nothing
        clsRotina = Nothing
        clsAcesso = Nothing
        clsForm = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing
        ExitForm(Me.Handle.ToInt32)
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' The handle is added to tbForms before SetComps runs; if setup fails the form closes at once
    ''' and FormClosed still runs its cleanup.
    ''' </summary>
    Private Sub Usuarios_Load(sender As Object, e As EventArgs) Handles Me.Load
        tbForms.Rows.Add(Me.Handle)
        If Not SetComps() Then
            Me.Close()
        Else
            VisualFind.BringToFront()
            lbCaption.SendToBack()
        End If
    End Sub
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        Call clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    ''' <summary>
    ''' The grid's Tag holds XML whose datafield attribute names the target control; removing
    ''' TxtLost before adding it back leaves that TextBox with exactly one Leave subscription
    ''' however often the grid gains focus.
    ''' </summary>
    Private Sub fgBrowse_GotFocus(sender As Object, e As EventArgs) Handles fgBrowse.GotFocus
        Dim elemento As XElement = XElement.Parse(sender.tag)
        If TypeOf Me.Controls.Item(elemento.@datafield) Is TextBox Then RemoveHandler Me.Controls.Item(elemento.@datafield).Leave, AddressOf clsCtrls.TxtLost : AddHandler Me.Controls.Item(elemento.@datafield).Leave, AddressOf clsCtrls.TxtLost
    End Sub

    ''' <summary>
    ''' Only Tab and Shift+Tab are handled; either one copies the current cell value into the target
    ''' grid's editing control.
    ''' </summary>
    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim FuncKey As Boolean = False
        Select Case e.KeyData
            Case Keys.Tab
                FuncKey = True
            Case Keys.Tab Or Keys.Shift
                FuncKey = True
        End Select
        If FuncKey Then
            Dim elemento As XElement = XElement.Parse(fgBrowse.Tag)
            If TypeOf Me.Controls.Item(elemento.@datafield) Is DataGridView Then
                Dim clstb As DataGridView = Me.Controls.Item(elemento.@datafield)
                clstb.EditingControl.Text = clstb.CurrentCell.Value
                Mula.key = Keys.Escape
                If e.KeyData = Keys.Tab Then
                    clstb.EditingControl.Focus()
                    ' Plain Tab also moves focus back to the editing control and leaves Mula.key
                    ' set to the negated Escape value; Shift+Tab leaves it at Escape.
                    Mula.key = -Keys.Escape
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when required fields are filled, the database connection is up and, for a
    ''' record with no stored password (Senhaz empty), both Senha and its confirmation Senhax are
    ''' filled.
    ''' </summary>
    Private Function VDUPDate() As Boolean
        VDUPDate = VDNullValue()

        Select Case True
            ' An empty case: a False result from VDNullValue is kept and no further checks run.
            Case Not VDUPDate
            Case Not CheckBDConect()
                VDUPDate = False
            ' When Senhaz already holds a value, the password fields may stay empty and the result
            ' stays True.
            Case Me.Controls("Senhaz").Text = ""
                If Me.Controls("Senha").Text = "" Then
                    MessageBox.Show("Necessário informar senha.", Me.Text)
                    Me.Controls("Senha").Focus()
                    VDUPDate = False
                ElseIf Me.Controls("Senhax").Text = "" Then
                    MessageBox.Show("Necessário confirmar senha.", Me.Text)
                    Me.Controls("Senhax").Focus()
                    VDUPDate = False
                End If
        End Select
    End Function
    ''' <summary>
    ''' Checks the controls whose Tag marks nullvalue as "0"; the first empty one found gets focus,
    ''' or, if it is hidden or disabled, the control named in its focusfound attribute does.
    ''' </summary>
    Private Function VDNullValue() As Boolean
        Dim resultado As Boolean = True
        Dim localiza As Control
        Dim ctrltext As IEnumerable(Of Control) = clsForm.SelectTexts(Me.Controls, "nullvalue", "0")
        localiza = clsCtrls.TextNullValue(ctrltext)
        If localiza IsNot Nothing Then
            If Not localiza.Visible Or Not localiza.Enabled Then
                Dim elemento As XElement = XElement.Parse(localiza.Tag)
                Me.Controls(elemento.@focusfound).Focus()
            Else
                localiza.Focus()
            End If
            resultado = False
        End If
        Return resultado
    End Function
    ''' <summary>
    ''' Clears and resets every control from index 1 to the last that is tagged with notify "s.",
    ''' then puts focus on the user name box ready for the next entry.
    ''' </summary>
    Private Sub CancelInput()
        Dim ctrllimpa As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(ctrllimpa)
        clsCtrls.MCControls(ctrllimpa)
        Me.Controls("Usuario").Focus()
    End Sub
    ''' <summary>
    ''' Returns False without further setup when the connection check fails or no background image
    ''' is found (width 0), which makes Usuarios_Load close the form.
    ''' </summary>
    Private Function SetComps() As Boolean
        SetComps = False
        If CheckBDConect() Then
            GradeStyle(fgBrowse, "Green")
            Dim _sizeImg As Size
            ' FormImage reports the image size through _sizeImg, and that size becomes the form
            ' size.
            Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", _sizeImg)
            If _sizeImg.Width = 0 Then
                Exit Function
            End If
            ' Centers the form in mdiRect; e.g. a 1200 by 800 area and an 800 by 600 image place
            ' the form at (200, 100).
            Me.Location = New Point((mdiRect.Width - _sizeImg.Width) / 2, (mdiRect.Height - _sizeImg.Height) / 2)
            lbClose.Location = New Point(_sizeImg.Width - lbClose.Width - 2, 2)
            lbCaption.Location = New Point(2, 2)
            ' The caption label spans from the left edge to 2 pixels before the close label and
            ' has the same height, so the whole top strip can be used for dragging.
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
            Me.Size = _sizeImg
            SetComps = clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
            If SetComps Then
                TTipForm = New ToolTip()
                TTipForm.AutoPopDelay = 5000
                TTipForm.InitialDelay = 1000
                TTipForm.ReshowDelay = 500
                TTipForm.ShowAlways = True
                TTipForm.IsBalloon = True
                TTipForm.SetToolTip(VisualFind, "Também F10")
                lbCaption.SendToBack()
            Else
                MessageBox.Show("Não foi possível localizar arquivo de configuração.", "XML")
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados")
        End If
    End Function
    ''' <summary>
    ''' An empty UsuarioNr means a new record, so the form inserts; otherwise it updates. A positive
    ''' row count clears the form, while 0 keeps the data and refocuses Usuario.
    ''' </summary>
    Private Function UPDateForm() As Integer
        UPDateForm = 0
        If Not VDUPDate() Then Exit Function
        Mula.var = ""
        If (Me.Controls("UsuarioNr").Text = "") Then
            UPDateForm = InserirForm()
        Else
            UPDateForm = EditarForm()
        End If
        If UPDateForm > 0 Then
            Call CancelInput()
        Else
            Me.Controls("Usuario").Focus()
        End If
        Mula.var = ""
    End Function
    ''' <summary>
    ''' Encodes PWD and Senha in place so that ControlsInsert reads the encoded values, then
    ''' restores the plain text into PWD, PWDx and Senha if the insert fails.
    ''' </summary>
    Private Function InserirForm() As Integer
        Dim resultInsert As ValueTuple(Of Integer, String, String) = New ValueTuple(Of Integer, String, String)(0, "", "")
        Dim ctrlinsert As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", "US+")
        ' CallFunctions on the owner form receives this form's handle before each Codpwds or
        ' DeCodpwds call in this form; keep that pairing when moving either line.
        Owner.Controls("CallFunctions").Text = Me.Handle
        Dim _pwdc0099x As String = Me.Controls("PWD").Text
        Me.Controls("PWD").Text = Codpwds(Me.Controls("PWD").Text)
        Owner.Controls("CallFunctions").Text = Me.Handle
        Dim _pwdo99c As String = Me.Controls("Senha").Text
        Me.Controls("Senha").Text = Codpwds(Me.Controls("Senha").Text)
        ' Builds the column list and value list from the controls tagged insert "US+"; element 0
        ' holds the columns and element 1 the values.
        Dim campoinsert() As String = clsForm.ControlsInsert(ctrlinsert, 1)
        Dim sql As String = $"Insert Into Usuarios ({campoinsert(0)}) Values ({campoinsert(1)})"
        Using transaction As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
            Try
                Dim dbCmd As New SqlCommand() With {.CommandText = sql, .Connection = ETL.[Global].SQLConnect, .Transaction = transaction}
                Using _dbCmd As SqlCommand = dbCmd
                    resultInsert.Item1 = _dbCmd.ExecuteNonQuery()
                    ' Zero affected rows raises an exception so that a handler below rolls back
                    ' and the method returns 0.
                    If resultInsert.Item1 = 0 Then Throw New OutException("Não foi possível inserir Usuário")
                End Using
                transaction.Commit()
            Catch iex As AGEClass.DataException
                transaction.Rollback()
                resultInsert.Item1 = 0
                resultInsert.Item2 = iex.Message
                Me.Controls("Senha").Text = _pwdo99c
                Me.Controls("PWD").Text = _pwdc0099x
                Me.Controls("PWDx").Text = _pwdc0099x
            Catch ex As Exception
                transaction.Rollback()
                resultInsert.Item1 = 0
                resultInsert.Item2 = "Não foi possível inserir Usuário"
                resultInsert.Item3 = ex.Message
                Me.Controls("Senha").Text = _pwdo99c
                Me.Controls("PWD").Text = _pwdc0099x
                Me.Controls("PWDx").Text = _pwdc0099x
            End Try
        End Using
        _pwdc0099x = ""
        _pwdo99c = ""
        ' Item2 holds the message for the user and Item3 the technical detail; only failures with
        ' a detail are logged.
        If resultInsert.Item2 <> "" Then
            MessageBox.Show(resultInsert.Item2, Me.Text)
        End If
        If resultInsert.Item3 <> "" Then
            AGESaveLog(Me.Text & " - InserirForm", resultInsert.Item2, resultInsert.Item3)
        End If
        Return resultInsert.Item1
    End Function
    ''' <summary>
    ''' Controls tagged "US-" build the WHERE clause and those tagged "US+" build the SET list; the
    ''' SQL text is built after PWD and Senha are encoded.
    ''' </summary>
    Private Function EditarForm() As Integer
        EditarForm = 0
        Dim ctrlnull As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", "US-")
        Dim ctrlinsert As IEnumerable(Of Control) = clsForm.SelectCtrls(Me.Controls, "insert", "US+")
        Owner.Controls("CallFunctions").Text = Me.Handle
        Dim _pwdc0099x As String = Me.Controls("PWD").Text
        Me.Controls("PWD").Text = Codpwds(Me.Controls("PWD").Text)
        Dim _pwdo99c As String = Me.Controls("Senha").Text
        ' An empty Senha keeps the stored password by copying Senhaz unchanged; only a newly typed
        ' password is encoded.
        If _pwdo99c = "" Then
            Me.Controls("Senha").Text = Me.Controls("Senhaz").Text
        Else
            Owner.Controls("CallFunctions").Text = Me.Handle
            Me.Controls("Senha").Text = Codpwds(Me.Controls("Senha").Text)
        End If
        Dim _campowhere As String = clsForm.ControlsWhere(ctrlnull, 0)
        Dim _campoupdate As String = clsForm.ControlsUpdate(ctrlinsert, 1)
        Dim sql As String = "UPDate " & "Usuarios" & " Set " & _campoupdate & " Where " & _campowhere
        Using _sqltransaction As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction()
            ' moInsertSql runs the update inside the transaction; a positive result commits, while
            ' 0 rolls back and restores the plain texts the user typed.
            EditarForm = moInsertSql(sql, _sqltransaction, Nothing)
            If EditarForm > 0 Then
                _sqltransaction.Commit()
            Else
                _sqltransaction.Rollback()
                Me.Controls("Senha").Text = _pwdo99c
                Me.Controls("PWD").Text = _pwdc0099x
                Me.Controls("PWDx").Text = _pwdc0099x
                _pwdc0099x = ""
            End If
        End Using
        _pwdo99c = ""
        _pwdc0099x = ""
        If EditarForm = 0 Then MessageBox.Show("Não foi possível editar usuário", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return EditarForm
    End Function
    ''' <summary>
    ''' Does nothing when no user is loaded. Option 4 + 32 asks a Yes/No question with a question
    ''' icon; a No answer returns focus to the active control.
    ''' </summary>
    Private Sub DeleteForm()
        If Me.Controls("UsuarioNr").Text = "" Then
        Else
            If MsgBox("Deseja realmente excluir o Usuário?", 4 + 32, "Exclusão") = vbYes Then
                Dim result As Integer = 0
                ' Marks the user as deleted by setting Excluido to 1 rather than removing the row.
                Dim sql As String = "Update Usuarios set Excluido=1 Where " & _
                "UsuarioNr=" & DBNumber(Me.Controls("UsuarioNr").Text)
                result = moInsertSql(sql, Nothing, Nothing)
                ' The user's AplUser rows are deleted only when exactly one user row was marked.
                If result = 1 Then
                    sql = "Delete From AplUser Where " & _
                    "UserNr=" & DBNumber(Me.Controls("UsuarioNr").Text)
                    result = moInsertSql(sql, Nothing, Nothing)
                    CancelInput()
                Else
                    MsgBox("Não foi possível excluir Usuário", MsgBoxStyle.Information, "Usuários")
                End If
            Else
                Me.ActiveControl.Focus()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Once a user name is filled in, the number box becomes read-only.
    ''' </summary>
    Private Function PreUsuarioNr(sender As TextBox, elem As XElement) As Boolean
        PreUsuarioNr = True
        sender.ReadOnly = Me.Controls("Usuario").Text <> ""
    End Function
    ''' <summary>
    ''' After a user is loaded, decodes PWD for editing and copies it into PWDx so that the
    ''' confirmation matches the stored value.
    ''' </summary>
    Private Function PosUsuario(sender As TextBox, elem As XElement) As Boolean
        PosUsuario = True
        If Me.Controls("PWD").Text <> "" Then
            Owner.Controls("CallFunctions").Text = Me.Handle
            Me.Controls("PWD").Text = DeCodpwds(Me.Controls("PWD").Text)
            Me.Controls("PWDx").Text = Me.Controls("PWD").Text
        End If
    End Function
    ''' <summary>
    ''' Clears each notify "s." control after the sender in tab order, so details from an earlier
    ''' user do not stay beside a new name.
    ''' </summary>
    Private Function PosXUsuario(sender As TextBox, elem As XElement) As Boolean
        PosXUsuario = True
        Dim ctrllimpa As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, sender.TabIndex + 1, Me.Controls.Count - 1, "notify", "s.")
        clsCtrls.ClearCtrls(ctrllimpa)
    End Function
    ''' <summary>
    ''' A confirmation check: the sender must hold the same text as Senha, or it returns False.
    ''' </summary>
    Private Function PosSenha(sender As TextBox, elem As XElement) As Boolean
        PosSenha = True
        If Me.Controls("Senha").Text <> sender.Text Then
            MessageBox.Show("As senhas devem ser iguais!", "Usuário")
            PosSenha = False
        End If
    End Function

    ''' <summary>
    ''' Same check as PosSenha, comparing the sender with PWD.
    ''' </summary>
    Private Function PosSenhaE(sender As TextBox, elem As XElement) As Boolean
        PosSenhaE = True
        If Me.Controls("PWD").Text <> sender.Text Then
            MessageBox.Show("As senhas devem ser iguais!", "Usuário")
            PosSenhaE = False
        End If
    End Function

    ''' <summary>
    ''' Double-clicking the caption re-centers the form in mdiRect using its current size.
    ''' </summary>
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    ''' <summary>
    ''' Sets the form's top-left to the cursor's screen position plus the stored negative offset.
    ''' </summary>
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

    ''' <summary>
    ''' Detaches the focused TextBox's Leave and Validating handlers first so that closing does not
    ''' set off field validation on the way out.
    ''' </summary>
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        Dim [cType] As Type
        [cType] = Me.ActiveControl.GetType
        If [cType] Is GetType(TextBox) Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Skips validating the active control when the last recorded key was F5 or Enter, when no
    ''' control is active, or after FormClosed has released clsCtrls.
    ''' </summary>
    Private Sub Usuarios_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Select Case True
            Case (Mula.key = Keys.F5 Or Mula.key = Keys.Enter)
                Exit Sub
            Case Me.ActiveControl Is Nothing
                Exit Sub
            Case clsCtrls Is Nothing
                Exit Sub
            Case Else
                clsCtrls.VDActiveCtrl(Me.ActiveControl)
        End Select
    End Sub
    ''' <summary>
    ''' Runs the XML control setup again with the same arguments as SetComps.
    ''' </summary>
    Private Sub XBrowse()
        clsCtrls.InitXmlCtrls(Me.Controls, Me.Name, New Size(16, 16), 1)
    End Sub
#End Region
End Class
