' Edits the two rows of the ContasPadrao table, with MovimentoNr 1 and 2, as a keyboard-driven
' form, saving them together and deleting them together. Load checks the user's access and the
' selector, then fills the controls from the table. F5 runs UPDateForm, which stamps user and
' time, validates through VDDataEntry, and then calls UpInsForm, which builds one update-or-insert
' statement per row from controls picked by tag markers and runs both in a single transaction. F7
' deletes every row after confirmation, and F3 discards edits by reloading. clsAcesso is filled by
' FormAcessos during Load, and the key handlers and Activated read it after that.
Imports System.Data.SqlClient

Public Class ContasPadrao
    ''' <summary>
    ''' Holds the validation message for each control; ExistNoticia blocks saving while any selected
    ''' control still has one.
    ''' </summary>
    Dim Noticia As New ErrorProvider
    Dim TTipForm As ToolTip
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Filled by reference in FormAcessos; its Ler, Gravar and Excluir values decide whether the
    ''' form opens, saves and deletes.
    ''' </summary>
    Dim clsAcesso As AGEClass.Acessocls

    ''' <summary>
    ''' Handled keys return straight away; anything unmatched, including Shift+Enter, Tab, Ctrl+V or
    ''' Ctrl+C on a non-TextBox, reaches the base call at the end.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim MyRet As Boolean = True
        Select Case keyData
            Case Keys.Enter + Keys.Shift
            Case Keys.Tab
                Dim TB = FromHandle(msg.HWnd)
                If TB.GetType = GetType(TextBox) Then Return OForm.Funcs.TextTabEnter(TB)
            Case Keys.Tab + Keys.Shift
                Dim TB = FromHandle(msg.HWnd)
                If TB.GetType = GetType(TextBox) Then Return OForm.Funcs.TextShiftTab(TB)
            ' The whole F1 to F11 range is consumed here, including keys that TeclasAcao ignores.
            Case Keys.F1 To Keys.F11 : TeclasAcao(keyData) : Return True
            Case Keys.Control + Keys.V
                Dim TB = FromHandle(msg.HWnd)
                If TB.GetType = GetType(TextBox) Then Return FragsComps.KeyBoard.KeybPaste(TB)
            Case Keys.Control + Keys.C
                Dim TB = FromHandle(msg.HWnd)
                If TB.GetType = GetType(TextBox) Then Return FragsComps.KeyBoard.KeybCopy(TB)
            Case Keys.Alt + Keys.F4
                ' Goes through MeClose so the active TextBox loses its validation handlers before
                ' the form closes.
                MeClose(Controls("MeClose")) : Return True
        End Select
        'Este sempre por último
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F3 : CancelInput()
            ' Delete and save run only when the right equals exactly 1, not for any other positive
            ' value.
            Case Keys.F7 : If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5 : If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F11
                If Debugger.IsAttached Then
                    ' Only with a debugger attached; fills the DDE control of a new form with the
                    ' form name twice, comma-separated, and does not show that form.
                    Dim Prog As New ETL.Programador()
                    Prog.Controls("DDE").Text = Name & "," & Name & ","
                End If
            Case Keys.F4
            Case Keys.F6
        End Select
    End Sub

    Private Sub ContasPadrao_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Puts the window handle, converted to Integer, into the MDI form's DDE text so the MDI
        ' knows which child is active.
        My.Forms.AGEMDI.DDE.Text = CType(Handle, Integer)
        ' Refreshes the toolbar from this user's save and delete rights each time the form comes
        ' to front; FormClosed resets all six positions to 0.
        Call MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, 0)
    End Sub

    Private Sub ContasPadrao_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Cleans up in order: the form's query entry, the clipboard, the access object and the
        ' image; the buttons are then disabled, and only after that is the form disposed and the
        ' exit routine called.
        Call OForm.Funcs.DelFormquery(Name.ToString)
        My.Computer.Clipboard.Clear()
        clsAcesso = Nothing
        BackgroundImage = Nothing
        Call MenuBotoes(0, 0, 0, 0, 0, 0)
        Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    Private Sub ContasPadrao_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Controle de acesso
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close() : Exit Sub
        End If
        '**Objetivo: Se o Seletor estiver completo então abre o form.
        If Not OForm.Funcs.XESeletor(Controls, Name.ToString) Then Close() : Exit Sub
        ' Reached only when both the access check and the selector check pass; otherwise the form
        ' closes before any data is read.
        GetContas()
    End Sub

    ''' <summary>
    ''' The grid layout comes from the XML in the GridStyle label's Tag. The result is read back
    ''' from the sender's Tag after the browse closes, so True means its Browse element has
    ''' choice="true".
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xBrowse As New XElement(XElement.Parse(DirectCast(Controls("GridStyle"), Label).Tag))
        Dim Browse As New ETL.ETLBrowse() With {.ShowInTaskbar = False}
        Browse.ShowBrowse(sender, xBrowse, Nothing)
        Browse.Dispose()
        Dim XE As New XElement(XElement.Parse(sender.Tag.ToString))
        Return XE.Element("Browse").Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Always returns True, whatever happens in the editor.
    ''' </summary>
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        Dim EControls As New EditControl() With {.ShowInTaskbar = False}
        EControls.ShowForm(sender, "")
        Return True
    End Function

    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' Appends defaults so two values always exist: with an empty attribute, ",3,2" becomes
        ' "3,2", giving alignment 3 (MiddleRight) and padding 2; an attribute "1,5" gives
        ' "1,5,3,2", so alignment 1 and padding 5.
        Dim xstr As String = OForm.XETag.Attribute(sender, "error") + ",3,2"
        Dim Values() As String = xstr.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(CType(sender, Control), CType(Convert.ToInt32(Values(0)), ErrorIconAlignment))
        Noticia.SetIconPadding(CType(sender, Control), Convert.ToInt32(Values(1)))
        Noticia.SetError(CType(sender, Control), msg)
    End Sub

    Private Function ClearNoticia(sender As Control) As Boolean
        ' An empty string removes the control's error icon.
        Noticia.SetError(sender, "") : Return True
    End Function

    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' Takes the first selected TextBox or Label that still has an error; the message is shown,
        ' and focus moves only when that control is a TextBox.
        Dim SENDER As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").
            Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim MyRet As Boolean = SENDER IsNot Nothing
        If MyRet And showmsg Then
            MessageBox.Show(Noticia.GetError(SENDER), OForm.XETag.Caption(SENDER), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf (SENDER) Is TextBox Then FocusControl(SENDER)
        End If
        Return MyRet
    End Function

    Private Function ExistNullValue() As Boolean
        ' Finds the first selected TextBox left empty, reports it as required and focuses it;
        ' returns True when one exists.
        Dim SENDER As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[").
            Where(Function(X) X.Text = "").FirstOrDefault
        Dim MyRet As Boolean = SENDER IsNot Nothing
        If MyRet Then MessageBox.Show("Necessário informar.", OForm.XETag.Caption(SENDER),
                                                   MessageBoxButtons.OK, MessageBoxIcon.None) : FocusControl(SENDER)
        Return MyRet
    End Function

    Private Sub FocusControl(sender As Control)
        ' Focuses directly only a visible and enabled control; any other control is passed to
        ' SetFocusFound.
        Select Case sender.Visible And sender.Enabled
            Case True : sender.Focus()
            Case Else : SetFocusFound(sender)
        End Select
    End Sub

    Private Function TrueEdit(sender As Control) As Boolean
        ' Disables EditComps and clears the sender's error; always returns True.
        Controls("EditComps").Enabled = False
        ClearNoticia(sender)
        Return True
    End Function

    Private Function ClearSender(sender As Control) As Boolean
        ClearFrom(sender)
        TrueEdit(sender)
        Return True
    End Function

    Private Function ClearFrom(sender As Control) As Boolean
        ' Clears the sender and every TextBox after it in tab order: with sender TabIndex 4, boxes
        ' 4, 5 and later are cleared, while 0 to 3 keep their text.
        Dim x As Integer = sender.TabIndex
        Dim ctls = Controls.OfType(Of TextBox).Where(Function(T) T.TabIndex >= x).ToList
        OForm.Controls.ClearControls(ctls)
        Return True
    End Function

    ''' <summary>
    ''' The active TextBox's validation handlers are removed before the reload and added back after
    ''' it, so reloaded values are not validated as user input.
    ''' </summary>
    Private Sub CancelInput(Optional focus As Boolean = True)
        Dim CTL As Control = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If CTL IsNot Nothing Then RestoreTextValidating(CTL)
        ' Focuses the last visible, enabled tab-stop TextBox in collection order.
        If focus Then Controls.OfType(Of TextBox).Where(Function(C) C.Visible And C.Enabled And C.TabStop).LastOrDefault.Focus()
    End Sub

    Private Function VDActiveControl() As Boolean
        Dim MyRet As Boolean = True
        ' With no active control, or an active control that is not a TextBox, validation counts as
        ' passed.
        Select Case Me.ActiveControl Is Nothing
            Case True
            Case Else
                Select Case Me.ActiveControl.GetType = GetType(TextBox)
                    Case True
                        MyRet = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                        If MyRet Then
                            Noticia.SetError(Me.ActiveControl, "")
                        Else
                            ' When validation fails, the text is restored from the control's "tag"
                            ' attribute.
                            Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                        End If
                    Case Else
                End Select
        End Select
        Return MyRet
    End Function

    Private Function VDDataEntry() As Boolean
        ' Select Case True stops at the first matching case, so the null check runs only if the
        ' active control is valid, and the error check runs only if nothing required is empty;
        ' each check shows its own message.
        If Not DBSQL.Funcs.CheckConnect Then Return False
        VDDataEntry = False
        Select Case True
            Case VDActiveControl() = False
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else : VDDataEntry = True
        End Select
    End Function

    Private Function UPDateForm() As Integer
        ' Holds the rows affected, the message for the user, and the exception text for the log.
        Dim Ret As (Ret As Integer, AGEMess As String, AGELog As String) = (0, "", "")
        ' Runs before validation, so the user and time fields are stamped even when the save is
        ' then refused.
        SetUSer()
        Select Case VDDataEntry()
            Case False ' Dim Ret(Grava no aguardo, Mensagem de execução, Mensagem de erro)
            Case Else
                Ret = UpInsForm()
                ' Logs only when an unexpected exception put text in the log slot.
                If Ret.AGELog <> "" Then AGESaveLog("ContasPadrao-UPDateForm", Ret.AGEMess, Ret.AGELog)
                If Ret.AGEMess <> "" Then MessageBox.Show(Ret.AGEMess, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Select
        Return Ret.Ret

    End Function

    ''' <summary>
    ''' Controls marked ".rcp." go to row 1 and ".pcp." to row 2. Labels marked ".u+" appear only in
    ''' each UPDATE's SET list, and labels marked ".u-" only in each INSERT, so creation fields are
    ''' written once and update fields on every save.
    ''' </summary>
    Private Function UpInsForm() As (Ret As Integer, AGEMess As String, AGELog As String)
        Dim Ret As (Integer, String, String) = (0, "", "")

        Dim CtrlsOk = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".rcp."})
        Dim CtrlsOp = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".pcp."})
        Dim CtrlsU2 = OForm.Controls.SelectCtrls(Controls.OfType(Of Label), "insert", False, {".u+"})
        Dim CtrlsU3 = OForm.Controls.SelectCtrls(Controls.OfType(Of Label), "insert", False, {".u-"})

        Dim XSentece As String = "Insert Into ContasPadrao(MovimentoNr," : Dim XValues As String = ") Values(1,"
        Dim XWhere As String = "Update ContasPadrao Set " : Dim XWAnd As String = " Where MovimentoNr=1 "
        For Each Ctrl As Control In CtrlsOk
            XWhere += $"{OForm.XETag.AliasIns(Ctrl)}=@{Ctrl.Name},"
            XSentece += $"{OForm.XETag.AliasIns(Ctrl)},"
            XValues += $"@{Ctrl.Name},"
        Next
        For Each Ctrl As Control In CtrlsU2
            XWhere += $"{OForm.XETag.AliasIns(Ctrl)}=@{Ctrl.Name},"
        Next
        For Each Ctrl As Control In CtrlsU3
            XSentece += $"{OForm.XETag.AliasIns(Ctrl)},"
            XValues += $"@{Ctrl.Name},"
        Next
        ' Removes the trailing comma from each list and closes the VALUES parenthesis.
        XWhere = XWhere.TrimEnd(",") : XSentece = XSentece.TrimEnd(",") : XValues = XValues.TrimEnd(",") + ")"

        Dim CommandPCP_OK As New List(Of SqlParameter)
        ' Binds parameters for all three sets, since the statement holds both the update part and
        ' the insert part.
        DBSQL.Funcs.CtrlsParameters(CtrlsOk.Concat(CtrlsU2).Concat(CtrlsU3), CommandPCP_OK, False)

        Dim XSentecePCP As String = "Insert Into ContasPadrao(MovimentoNr," : Dim XValuesPCP As String = ") Values(2,"
        Dim XWherePCP As String = "Update ContasPadrao Set " : Dim XWAndPCP As String = " Where MovimentoNr=2 "
        For Each Ctrl As Control In CtrlsOp
            XWherePCP += $"{OForm.XETag.AliasIns(Ctrl)}=@{Ctrl.Name},"
            XSentecePCP += $"{OForm.XETag.AliasIns(Ctrl)},"
            XValuesPCP += $"@{Ctrl.Name},"
        Next
        For Each Ctrl As Control In CtrlsU2
            XWherePCP += $"{OForm.XETag.AliasIns(Ctrl)}=@{Ctrl.Name},"
        Next

        For Each Ctrl As Control In CtrlsU3
            XSentecePCP += $"{OForm.XETag.AliasIns(Ctrl)},"
            XValuesPCP += $"@{Ctrl.Name},"
        Next
        XWherePCP = XWherePCP.TrimEnd(",") : XSentecePCP = XSentecePCP.TrimEnd(",") : XValuesPCP = XValuesPCP.TrimEnd(",") + ")"

        Dim CommandPCP_OP As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(CtrlsOp.Concat(CtrlsU2).Concat(CtrlsU3), CommandPCP_OP, False)

        ' T-SQL: if the UPDATE matched no row, @@ROWCOUNT is 0 and the INSERT creates the row, so
        ' ExecuteNonQuery reports 1 either way.
        Dim CommandText As String = XWhere + XWAnd & vbCr & "if @@ROWCOUNT=0 " & XSentece + XValues
        ' Both rows share one transaction on the shared connection, so a failure on row 2 also
        ' rolls back row 1.
        Using SqlCommit = ETL.Global.SQLConnect.BeginTransaction
            Try
                Using SqlCommand As New SqlCommand With {
                        .CommandText = CommandText, .Connection = ETL.Global.SQLConnect, .Transaction = SqlCommit}
                    SqlCommand.Parameters.AddRange(CommandPCP_OK.ToArray)
                    Ret.Item1 = SqlCommand.ExecuteNonQuery
                    If Ret.Item1 > 0 Then
                        ' Parameters are cleared before row 2 because the .u+ and .u- names would
                        ' otherwise be added twice.
                        SqlCommand.Parameters.Clear()
                        SqlCommand.Parameters.AddRange(CommandPCP_OP.ToArray)
                        CommandText = XWherePCP + XWAndPCP & vbCr & "if @@ROWCOUNT=0 " & XSentecePCP + XValuesPCP
                        SqlCommand.CommandText = CommandText
                        Ret.Item1 = SqlCommand.ExecuteNonQuery()
                        If Ret.Item1 > 0 Then
                            Ret.Item2 = "Contas gravadas com sucesso."
                        Else
                            Throw New AGEClass.DataException("Não foi possível gravar Contas a Pagar.")
                        End If
                    Else
                        Throw New AGEClass.DataException("Não foi possível gravar Contas a Receber.")
                    End If
                End Using
                SqlCommit.Commit()
            Catch xe As AGEClass.DataException
                SqlCommit.Rollback() : Ret.Item1 = 0
                Ret.Item2 = xe.Message
            Catch add As Exception
                SqlCommit.Rollback() : Ret.Item1 = 0
                Ret.Item3 = add.Message
                Ret.Item2 = "Não foi possível gravar Contas."
            End Try
        End Using
        Return Ret
    End Function

    Private Function DeleteForm() As Integer
        Dim Ret As (Integer, String, String) = (0, "", "")
        Select Case MessageBox.Show("Deseja realmente excluir as Contas?",
                                    Text, MessageBoxButtons.YesNo) = DialogResult.No
            Case True : ActiveControl.Focus()
            Case Else
                ' No WHERE clause, so both rows are removed; deleting zero rows is treated as
                ' failure and rolled back.
                Dim CommandText As String = "Delete From ContasPadrao"

                Using cmdTran = ETL.Global.SQLConnect.BeginTransaction
                    Try
                        Using sqlCommand As New SqlCommand With {
                            .CommandText = CommandText, .Connection = ETL.Global.SQLConnect, .Transaction = cmdTran}
                            Ret.Item1 = sqlCommand.ExecuteNonQuery
                            If Ret.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível excluir Contas")
                        End Using
                        cmdTran.Commit()
                    Catch xe As AGEClass.DataException
                        cmdTran.Rollback()
                        Ret.Item1 = 0
                        Ret.Item2 = xe.Message
                    Catch add As Exception
                        cmdTran.Rollback()
                        Ret.Item1 = 0
                        Ret.Item3 = add.Message
                        Ret.Item2 = "Não foi possível excluir Contas."
                    End Try
                End Using
        End Select

        If Ret.Item3 <> "" Then AGESaveLog("ContasPadrao - DeleteForm", Ret.Item3, "")
        ' An error shows its message and keeps focus; otherwise CancelInput reloads the form,
        ' which also happens after answering No, because Item2 is still empty then.
        If Ret.Item2 <> "" Then MessageBox.Show(Ret.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.None) : ActiveControl.Focus() Else CancelInput()
        Return Ret.Item1
    End Function

    Private Function FormAcessos() As Boolean
        Dim Acesso As New QSQL.UserApl()
        drAcesso = Acesso.GetAcesso(AGEClass.APLcls.APLNr, Name, EPC.UserNr, clsAcesso)
        ' Opening needs an access row and a read right above zero; clsAcesso is filled by this
        ' same call.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    ''' <summary>
    ''' Returns the active TextBox after detaching its validation handlers; callers that keep the
    ''' form open must call RestoreTextValidating.
    ''' </summary>
    Private Function CheckExitForm() As Control
        Select Case ActiveControl Is Nothing
            Case True : Return Nothing
            Case Else
                Select Case ActiveControl.GetType
                    Case GetType(TextBox)
                        RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                        RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                        Return ActiveControl
                    Case Else : Return Nothing
                End Select
        End Select
    End Function

    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

    Private Sub SetUSer()
        For Each Str As String In {"UserCad", "UserAlt"}
            ' Sets the current user number as the default value of both user fields before saving.
            OForm.XETag.SetAttribute(Controls(Str), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        ' The two Now calls are separate, so the two timestamps can differ by a few milliseconds.
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ' Errors while detaching handlers are ignored so the form always closes.
        Try : CheckExitForm() : Catch : End Try
        Close()
        Return True
    End Function

    Private Sub GetContas()
        ' The GetContas control holds the definition that ReadTable uses to fill the form.
        OForm.Funcs.ReadTable(Controls("GetContas"))
    End Sub
End Class
