' Implements a password change dialog: after a confirmation prompt and field checks, the current
' and new passwords are encoded with Codpwds, the stored password of EPC.UserNr is compared and
' the new one written inside one SQL transaction. The form adds its handle to tbForms on load and
' calls SetWindowText with DDE's handle on activation, and DDE's text is read as a command that
' can clear the entry fields. Enter and Tab move focus between text boxes, and the caption label
' drags or re-centers the window.
Imports System.Windows.Forms.Control
Imports ETL
Imports System.IO
Imports System.Data.SqlClient
Imports AGEDeclares

Public Class TrocaSenha
    'VARIAVEIS DO FORMULARIO.
    Dim isMouseDown As Boolean = False
    Dim mouseOffset As Point

#Region "Funções e Rotinas Auxiliares do Formulário"

    ''' <summary>
    ''' Inside a TextBox, Enter and Tab both record Keys.Enter in Mula.key, move focus to the
    ''' parent's next tab stop (wrapping past the last) and return True so the key goes no further.
    ''' Shift+Tab arrives as Tab Or Shift, matches neither case and gets default handling, as does
    ''' every key on other controls.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim oControl As Control = FromHandle(msg.HWnd)
        Dim sType As Type = oControl.[GetType]()
        If sType = GetType(TextBox) Then
            Dim oTxt As TextBox = DirectCast(oControl, TextBox)
            Select Case keyData
                Case Keys.Enter, Keys.Tab
                    Mula.key = Keys.Enter
                    oControl.Parent.SelectNextControl(DirectCast(oTxt, Control), True, True, False, True)
                    Return True
                Case Else
                    Return MyBase.ProcessCmdKey(msg, keyData)
            End Select
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function
    ''' <summary>
    ''' Passes pwd's TabIndex and empty values to MoveValueToControls; the caller ignores the
    ''' returned 1.
    ''' </summary>
    Private Function CancelInput() As Integer
        pwd.Focus()
        MoveValueToControls(Me, pwd.TabIndex, -1, "", "")
        Return (1)
    End Function

    ''' <summary>
    ''' Clearing DDE at the end fires this handler again with empty text, which the "" case ends at
    ''' once instead of looping. The match ignores case; unknown text is just discarded.
    ''' </summary>
    Private Sub DDE_TextChanged(sender As Object, e As EventArgs) Handles DDE.TextChanged
        Select Case DDE.Text.ToLower
            Case ""
                Exit Sub
            Case "cancelinput", "114"
                CancelInput()
        End Select
        DDE.Text = ""
    End Sub

    Private Sub TrocaSenha_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        SetWindowText(tbForms.Rows(0).Item(0),
                      DDE.Handle)
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub TrocaSenha_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ExitForm(Me.Handle.ToInt32)
        ' Resets the key recorded by ProcessCmdKey.
        Mula.key = 0
        MyBase.Dispose()
    End Sub

    Private Sub TrocaSenha_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Preenche table de Forms
        tbForms.Rows.Add(Me.Handle)
        ' Centers the form in mdiRect, e.g. width 1000 and form width 400 give x = 300.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
        ' Pins the close label top-right with a 1-pixel margin; the caption then spans from x = 2
        ' to just left of it.
        lbClose.Location = New Point(Me.Width - lbClose.Width - 1, 3)
        lbCaption.Location = New Point(2, 3)
        lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height - 1)
        If File.Exists(Application.StartupPath + "\Recursos\TrocaSenha.png") Then
            Me.BackgroundImage = System.Drawing.Image.FromFile(IO.Path.Combine(Application.StartupPath, "Recursos", "TrocaSenha.png"))
        End If
        lbCaption.SendToBack()
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        lbClose.Tag = "sair"
        Me.Close()
    End Sub

    Private Sub cmdGravar_ClickButtonArea(Sender As Object, e As MouseEventArgs) Handles cmdGravar.ClickButtonArea
        ' Mismatch is checked first, so an empty new password with an empty confirmation passes it
        ' and is caught by a later empty check. Only a result of exactly 1 from EditarForm closes
        ' the form.
        If MsgBox("Deseja realmente alterar sua senha?", vbQuestion + vbYesNo, "Alterar senha") = vbYes Then
            If newpwd.Text <> newpwdx.Text Then
                MsgBox("Nova senha e confirmação não conferem.", vbInformation, "Alterar Senha")
                newpwd.Focus()
            ElseIf pwd.Text = "" Then
                MsgBox("Necessário informar Senha a ser trocada.", vbInformation, EPC.User)
                pwd.Focus()
            ElseIf newpwd.Text = "" Then
                MsgBox("Necessário informar a nova senha.", vbInformation, "Alterar Senha")
                newpwd.Focus()
            Else
                If EditarForm() = 1 Then Me.Close() Else pwd.Focus() 'Erro: Retorna foco para o senha.
            End If
        End If
    End Sub

    Private Function EditarForm() As Integer
        ' rcode holds rows updated (0 on failure), rret the message for the user, errmsg the text
        ' that triggers logging.
        Dim ret = (rcode:=0, rret:="", errmsg:="")

        ' CallFunctions on the owner receives this handle before each Codpwds call.
        Owner.Controls("CallFunctions").Text = Me.Handle
        Dim pwdOld As String = Codpwds(pwd.Text)
        Owner.Controls("CallFunctions").Text = Me.Handle
        Dim pwdNew As String = Codpwds(newpwd.Text)

        Dim SQChk As String = "SELECT Senha FROM USUARIOS WHERE UsuarioNr=@UsuarioNr"
        Dim SQEx As String = "UPDATE Usuarios Set Senha=@Senha Where UsuarioNr=@UsuarioNr"
        Dim tb As New DataTable
        ' The check and the update share one transaction, so they commit or roll back together.
        Using tr As SqlTransaction = SQLConnect.BeginTransaction
            Try
                Using selectCommand As SqlDataAdapter = New SqlDataAdapter(SQChk, SQLConnect)
                    selectCommand.SelectCommand.Transaction = tr
                    selectCommand.SelectCommand.Parameters.AddWithValue("@UsuarioNr", EPC.UserNr)
                    selectCommand.Fill(tb)
                End Using
                If tb.Rows.Count = 0 Then Throw New AGEClass.DataException("Usuário não encontrado")
                ' Compares the stored value with the encoded old password, not the typed text.
                If Not tb.Rows(0).Item(0) = pwdOld Then Throw New AGEClass.DataException("Senha não confere")

                Using command As New SqlClient.SqlCommand
                    command.CommandText = SQEx
                    command.Connection = SQLConnect
                    command.Transaction = tr
                    command.Parameters.AddWithValue("@Senha", pwdNew)
                    command.Parameters.AddWithValue("@UsuarioNr", EPC.UserNr)
                    ' Zero rows affected aborts and rolls back the transaction.
                    ret.rcode = command.ExecuteNonQuery
                    If ret.rcode = 0 Then Throw New AGEClass.OutException("Não foi possível trocar senha")
                End Using
                tr.Commit()
                ret.rret = "Senha alterada com sucesso"
            Catch dEx As AGEClass.DataException
                tr.Rollback()
                ret.rcode = 0
                ret.rret = dEx.Message
            Catch Ex As Exception
                tr.Rollback()
                ret.rcode = 0
                ret.rret = "Não foi possível trocar senha"
                ret.errmsg = Ex.Message
            End Try
        End Using

        pwdOld = ""
        pwdNew = ""
        SQEx = ""

        If Not ret.rret = "" Then
            MessageBox.Show(ret.rret, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        If Not ret.errmsg = "" Then
            AGESaveLog(String.Format("{0} - EditarForm", Me.Text), ret.rret, ret.errmsg)
        End If
        Return (ret.rcode)
    End Function

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the negated press point, e.g. a press at (10, 5) then cursor at (510, 305) puts
        ' the form at (500, 300).
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseUp
        ' Ends dragging; MouseMove ignores motion until the next press.
        isMouseDown = False
    End Sub

#End Region

End Class
