' Edits the Projeto table in a form: ProcessCmdKey turns F-keys and clipboard or Alt+F4 shortcuts
' into actions, and the access rights loaded on Load gate saving (F5) and deleting (F7). Saving
' goes from UPDateForm to VDDataEntry, which checks the connection, the active field, blanks and
' pending errors in that order, then to UpInsForm, which sends one insert-or-update batch inside a
' transaction. Validation errors are shared through the Noticia ErrorProvider. CheckExitForm and
' RestoreTextValidating detach and reattach the focused TextBox's validation handlers around
' CancelInput's reset.
Imports System.Data.SqlClient
Imports AGEClass
Imports DBSQL
Imports ETL
Imports LandeDor

Public Class Projeto
    ''' <summary>
    ''' Holds the per-control error messages set by ShowNoticia and read back by ExistNoticia when
    ''' saving.
    ''' </summary>
    Dim Noticia As New ErrorProvider
    Dim TTipForm As ToolTip
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Access flags read by FormAcessos (Ler), by TeclasAcao to gate F5 (Gravar) and F7 (Excluir),
    ''' and by Projeto_Activated for the menu buttons.
    ''' </summary>
    Dim clsAcesso As Acessocls

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim ctrl As Control
        Select Case True
            ' Keys.Tab is Back Or LButton (8 Or 1 = 9), so this case is Shift plus 13, which is
            ' Shift+Enter; it matches and does nothing, so it falls through to the base handler
            ' instead of reaching a later case.
            Case keyData = (Keys.Shift Or Keys.Back Or Keys.MButton Or Keys.LButton)
            Case keyData = Keys.Tab
                ctrl = FromHandle(msg.HWnd)
                If ctrl.GetType Is GetType(TextBox) Then Return OForm.Funcs.TextTabEnter(ctrl)
            ' Back Or LButton equals Keys.Tab, so this is Shift+Tab, sent to the backward-tab
            ' helper for TextBoxes.
            Case keyData = (Keys.Shift Or Keys.Back Or Keys.LButton)
                ctrl = FromHandle(msg.HWnd)
                If ctrl.GetType Is GetType(TextBox) Then Return OForm.Funcs.TextShiftTab(ctrl)
            ' Every key from F1 to F11 is consumed here, even those with no action in TeclasAcao;
            ' a modified F-key such as Shift+F1 has a larger value and falls outside the range.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.Control Or Keys.V)
                ctrl = FromHandle(msg.HWnd)
                If ctrl.GetType Is GetType(TextBox) Then Return FragsComps.KeyBoard.KeybPaste(ctrl)
            Case keyData = (Keys.Control Or Keys.C)
                ctrl = FromHandle(msg.HWnd)
                If ctrl.GetType Is GetType(TextBox) Then Return FragsComps.KeyBoard.KeybCopy(ctrl)
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput(True)
            Case Keys.F7
                If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5
                If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim Programador As New Programador
                    ' Only runs under a debugger; the text passed is the form name twice, each
                    ' followed by a comma.
                    Programador.Controls("DDE").Text = Name & "," & Name & ","
                End If
            Case Keys.F4
            Case Keys.F6
        End Select
    End Sub
    Private Sub Projeto_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Publishes this form's window handle on the MDI parent, then shows the save and delete
        ' buttons according to the Gravar and Excluir flags and their sum.
        AGEMDI.DDE.Text = Handle
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, clsAcesso.Gravar + clsAcesso.Excluir)
    End Sub
    Private Sub Projeto_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        OForm.Funcs.DelFormquery(Name)
        My.Computer.Clipboard.Clear()
        clsAcesso = Nothing
        BackgroundImage = Nothing
        ' Zeroing every menu flag keeps the toolbar from acting on a form that is gone.
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    Private Sub Projeto_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Access is checked before the selector setup, so a user without read rights never gets
        ' the controls configured.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Controls, Name) Then
            Close()
            Exit Sub
        End If
        SetUSer()
    End Sub
    Private Function ShowBrowse(sender As Control) As Boolean
        ' The GridStyle label's Tag must hold XML; after the browse closes, the result is read
        ' from the Browse element's choice attribute on the sender's Tag, and only the exact text
        ' "true" counts as a pick.
        Dim LabelGridStyle As XElement = XElement.Parse(CType(Controls("GridStyle"), Label).Tag)
        Dim Browse As New ETLBrowse
        Browse.ShowInTaskbar = False
        Browse.ShowBrowse(sender, LabelGridStyle, Nothing)
        Browse.Dispose()
        Dim xe As XElement = XElement.Parse(sender.Tag.ToString)
        Return xe.Element("Browse").Attribute("choice").Value = "true"
    End Function
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        Dim Edit As EditControl = New EditControl
        Edit.ShowInTaskbar = False
        Edit.ShowForm(sender, "")
        Return True
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' Appending ",3,2" supplies defaults: an empty error attribute gives "3,2", so alignment 3
        ' (MiddleRight) and padding 2; an attribute "1,4" gives "1,4,3,2", so alignment 1 and
        ' padding 4, with the extra values ignored.
        Dim Atri As String = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim Vals As String() = Atri.TrimStart(","c).Split(","c)
        Noticia.SetIconAlignment(sender, Convert.ToInt32(Vals(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(Vals(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' Returns the first TextBox or Label picked by ControlsEntry that still carries an error;
        ' the message box shows that error under the control's caption, and only a TextBox gets
        ' focus back.
        Dim Ctrl As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim ret As Boolean = Ctrl IsNot Nothing
        If ret And showmsg Then
            MessageBox.Show(Noticia.GetError(Ctrl), OForm.XETag.Caption(Ctrl), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf Ctrl Is TextBox Then FocusControl(Ctrl)
        End If
        Return ret
    End Function
    Private Function ExistNullValue() As Boolean
        ' Among the TextBoxes picked by ControlsEntry with the nullvalue filter, the first one
        ' left empty stops the save.
        Dim Ctrl As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[").Where(Function(X) X.Text = "").FirstOrDefault
        ExistNullValue = Not Ctrl Is Nothing
        If ExistNullValue Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(Ctrl), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(Ctrl)
        End If
    End Function
    Private Sub FocusControl(sender As Control)
        Select Case True
            ' A hidden or disabled control cannot take focus, so those are skipped.
            Case sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
        End Select
    End Sub
    Private Function ClearSender(sender As Control) As Boolean
        ClearFrom(sender)
        TrueEdit(sender)
        Return True
    End Function
    Private Function TrueEdit(sender As Control) As Boolean
        Controls("EditComps").Enabled = False
        ClearNoticia(sender)
        Return True
    End Function
    Private Function ClearFrom(sender As Control) As Boolean
        Dim Tab As Integer = sender.TabIndex
        ' Clears the sender itself and every TextBox after it in tab order (TabIndex >= sender's),
        ' unlike PosxProjeto, which keeps the sender.
        Dim txb As List(Of TextBox) = Controls.OfType(Of TextBox).Where(Function(T) T.TabIndex >= Tab).ToList
        OForm.Controls.ClearControls(txb)
        Return True
    End Function
    Private Sub CancelInput(Optional focus As Boolean = True)
        ' Validation handlers on the focused TextBox are removed before LoadMoment resets the
        ' form, so clearing its text does not fire validation, and are restored afterwards.
        Dim ctrl As Control = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If ctrl IsNot Nothing Then RestoreTextValidating(ctrl)
        ' Focus goes to the last qualifying TextBox in the Controls collection order.
        If focus Then Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
    End Sub
    Private Function VDActiveControl() As Boolean
        VDActiveControl = True
        Select Case True
            ' With no active control, or one that is not a TextBox, the result stays True.
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType Is GetType(TextBox)
                VDActiveControl = OForm.Funcs.VDActiveControl(ActiveControl)
                Select Case VDActiveControl
                    Case True : Noticia.SetError(ActiveControl, "")
                    ' A failed check puts back the text kept in the control's "tag" attribute.
                    Case Else : ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
                End Select
            Case Else

        End Select
    End Function
    Private Function VDDataEntry() As Boolean
        Dim conn As Boolean = DBSQL.Funcs.CheckConnect()
        If Not conn Then Return conn
        VDDataEntry = False
        ' Select Case True stops at the first matching case, so blanks are checked only if the
        ' active field passed and errors only if no blank was found; each check shows its own
        ' message.
        Select Case True
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else : VDDataEntry = True
        End Select
    End Function
    Private Function UPDateForm() As Integer
        Dim Gravar As (Ret As Integer, Msg As String, Log As String) = (0, "", "")
        ' Refreshes the user defaults and timestamps before validation so the saved values reflect
        ' this save.
        SetUSer()
        Select Case True
            Case Not VDDataEntry() : Return Gravar.Ret
            Case Else : Gravar = UpInsForm()
        End Select
        If Gravar.Log <> "" Then DGCodes.AGESaveLog("Projeto-UPDateForm", Gravar.Msg, Gravar.Log)
        If Gravar.Msg <> "" Then MessageBox.Show(Gravar.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Only a successful save resets the form; on failure the user's input stays for
        ' correction.
        If Gravar.Ret > 0 Then CancelInput()
        Return Gravar.Ret

    End Function
    Private Function UpInsForm() As (Ret As Integer, Msg As String, Log As String)
        Dim ret As (Ret As Integer, Msg As String, Log As String) = (1, "", "")
        ' Controls tagged .tb+ go to both statements, .u+ labels only to the update and .u- labels
        ' only to the insert; parameters are built for all three sets.
        Dim Ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+"})
        Dim Labels As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Label), "insert", False, {".u+"})
        Dim Linhas As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Label), "insert", False, {".u-"})
        Dim Parms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters((Ctrls.Concat(Labels)).Concat(Linhas), Parms, False)
        Dim sqlupdate As String = "UPDate Projeto Set "
        Dim WUpdate As String = " Where ProjetoNr=@ret"
        ' With aliases a (.tb+), b (.u+) and c (.u-), the update becomes "Set a=@A,b=@B Where
        ' ProjetoNr=@ret" and the insert "(a,c) Values(@A,@C)".
        For Each Ctrl In Ctrls.Concat(Labels)
            sqlupdate &= OForm.XETag.AliasIns(Ctrl) & "=@" & Ctrl.Name & ","
        Next
        sqlupdate = sqlupdate.TrimEnd(",")
        Dim sqlinsert As String = "Insert Into Projeto("
        Dim Values As String = ") Values("
        For Each Ctrl In Ctrls.Concat(Linhas)
            sqlinsert &= OForm.XETag.AliasIns(Ctrl) & ","
            Values &= "@" & Ctrl.Name & ","
        Next
        sqlinsert = sqlinsert.TrimEnd(",")
        Values = Values.TrimEnd(",") & ")"

        Ctrls = Enumerable.Empty(Of Control)
        ' The batch looks up ProjetoNr by the Projeto code: if none exists it inserts and returns
        ' SCOPE_IDENTITY, otherwise it updates that row and returns its number, so it needs a
        ' @Projeto parameter among Parms.
        Dim sqlupins As String = String.Format("Declare @ret as Decimal;{0} Select @ret=ProjetoNr From Projeto Where Projeto=@Projeto{1}" & vbCrLf & " if @ret Is Null begin {2}{3}SELECT SCOPE_IDENTITY() ret end{4} else begin {5}{6} Select @ret ret end",
                                               vbCr, vbCr, sqlinsert & Values, vbCr, vbCr, sqlupdate & WUpdate, vbCr)
        Using Tran As SqlTransaction = SQLConnect.BeginTransaction
            Try
                Using cmd As New SqlCommand With {.CommandText = sqlupins, .Connection = SQLConnect, .Transaction = Tran}
                    cmd.Parameters.AddRange(Parms.ToArray)
                    Dim result = cmd.ExecuteScalar
                    Select Case True
                        ' A numeric scalar is the only sign of success; anything else gives 0 and
                        ' the generic failure message after commit.
                        Case IsNumeric(result) : ret.Ret = 1
                        Case Else : ret.Ret = 0
                    End Select
                    Tran.Commit()
                    If ret.Ret = 0 Then ret.Msg = "Não foi possível gravar Projeto."
                End Using
            Catch ex As Exception
                ' Any error, including one from Commit, rolls back and sends the exception text to
                ' the log through UPDateForm.
                Tran.Rollback()
                ret.Ret = 0
                ret.Log = "Projeto-EditForm-" & ex.Message
                ret.Msg = "Não foi possível gravar Projeto."
            End Try
        End Using
        Return ret
    End Function
    Private Function DeleteForm() As Integer
        Dim Ret As (Msg As String, Log As String) = ("", "")
        Select Case True
            ' An empty Projeto means no record is loaded, so only focus is restored.
            Case Controls("Projeto").Text = "" : ActiveControl.Focus()
            ' Answering No stops right away and returns 0, skipping the message and reset at the
            ' end.
            Case MessageBox.Show("Deseja realmente excluir o Projeto?", Text, MessageBoxButtons.YesNo) = DialogResult.No : ActiveControl.Focus() : Return 0
            Case Else
                Dim sqlDelete As String = "Delete From Projeto Where Projeto=@Projeto"
                Dim Param As New List(Of SqlParameter)
                Param.Add(New SqlParameter("@Projeto", Controls("Projeto").Text))
                Dim Validations As New Collections.ArrayList
                ' Each query returns a message naming the first row that references the project.
                Validations.Add("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', contém este Projeto') ret From PedidoVenda Where ProjetoNr=(Select ProjetoNr From Projeto Where Projeto=@Projeto)")
                Validations.Add("Select Top 1 Concat('Pedido de Compra ',Serie,'-',PedidoNr,', contém este Projeto') ret From PedidoCompra Where ProjetoNr=(Select ProjetoNr From Projeto Where Projeto=@Projeto)")
                Validations.Add("Select Top 1 Concat('Requisição de Compra ',Serie,'-',RCNr,', contém este Projeto') ret From ReqCompra Where ProjetoNr=(Select ProjetoNr From Projeto Where Projeto=@Projeto)")
                Validations.Add("Select Top 1 Concat('Receber nº ',ReceberNr,', contém este Projeto') ret From Receber Where ProjetoNr=(Select ProjetoNr From Projeto Where Projeto=@Projeto)")
                Validations.Add("Select Top 1 Concat('Pagar nº ',PagarNr,', contém este Projeto') ret From Pagar Where ProjetoNr=(Select ProjetoNr From Projeto Where Projeto=@Projeto)")
                Validations.Add("Select Top 1 Concat('Operação Bancária ',OPBancariaNr,', contém este Projeto') ret From BancoMV Where ProjetoNr=(Select ProjetoNr From Projeto Where Projeto=@Projeto)")
                ' The validation queries are passed together with the delete, and any non-empty
                ' Msg in the result means the delete did not happen.
                Ret = DBSQL.Funcs.DeleteRow(Validations, sqlDelete, Param)
        End Select
        ' An empty Projeto leaves Ret empty, so the code below still runs CancelInput and the
        ' function returns 1.
        If Ret.Log <> "" Then DGCodes.AGESaveLog("Projeto-DeleteForm", Ret.Log, "")
        If Ret.Msg <> "" Then
            MessageBox.Show(Ret.Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            ActiveControl.Focus()
        Else
            CancelInput(True)
        End If
        ' 1 means success or nothing to delete; 0 means a message was shown.
        Return IIf(Ret.Msg = "", 1, 0)

    End Function
    Private Function FormAcessos() As Boolean
        Dim Acesso As New QSQL.UserApl
        drAcesso = Acesso.GetAcesso(APLcls.APLNr, Name, EPC.UserNr, clsAcesso)
        ' Access needs both a row from GetAcesso and a Ler value above zero in clsAcesso.
        Return Not drAcesso Is Nothing And clsAcesso.Ler > 0
    End Function
    Private Function CheckExitForm() As Control
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType Is GetType(TextBox)
                ' The returned TextBox must later be passed to RestoreTextValidating, or it stays
                ' without validation; MeClose leaves them off so closing does not validate the
                ' field.
                RemoveHandler CType(ActiveControl, TextBox).Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler CType(ActiveControl, TextBox).Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl
            Case Else
        End Select
        Return Nothing
    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    Private Sub SetUSer()
        Dim UserFields As String() = {"UserCad", "UserAlt", "UsuarioNr"}
        For Each Field As String In UserFields
            ' The current user number becomes the default for the creator, updater and user
            ' fields.
            OForm.XETag.SetAttribute(Controls(Field), "defaultvalue", keyUserNr.ToString)
        Next
        ' Both stamps use day/month/year with 24-hour time and milliseconds and are set again on
        ' each save.
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    Private Function PosProjeto(sender As TextBox, dt As DataTable) As Boolean
        ' Reads only the first row of dt, so a caller must pass at least one row; focus is then
        ' sent to ResponsavelNr.
        OForm.XETag.SetAttribute(sender, "focusfound", Controls("ResponsavelNr").Handle)
        OForm.Funcs.DRControls(dt.Rows(0), Me)
        Return True
    End Function
    Private Function PosxProjeto(sender As TextBox, dt As DataTable) As Boolean
        Dim Tab As Integer = sender.TabIndex
        ' Clears only the controls after the sender (TabIndex > sender's), so the typed code
        ' stays, and sends focus to DSProjeto.
        Dim Ctrls = Controls.OfType(Of Control).ToList.Where(Function(Ctr) Ctr.TabIndex > Tab).OrderBy(Function(Ctr) Ctr.TabIndex)
        OForm.Controls.ClearControls(Ctrls)
        OForm.XETag.SetAttribute(sender, "focusfound", Controls("DSProjeto").Handle)
        Return True

    End Function

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            ' Errors while detaching handlers are ignored so the form always closes.
            CheckExitForm()
        Catch
        End Try
        Close()
        Return True
    End Function
End Class
