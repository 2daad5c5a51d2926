' Drives a Windows Forms screen for maintaining rows of the Relatorio table: on load it checks the
' user's rights, fills a grid from the database, and then lets the user insert, edit or delete
' reports through bound input controls. Which controls take part in each step comes from tag
' attributes read through XETag and SelectCtrls, such as "insert", "notify", ".tb+", ".tb-" and
' "nullvalue". Saving runs validation first and then one transaction per save. After a successful
' save, the in-memory DataTable is updated to match the database instead of being reloaded. Insert
' and edit each use a single SQL batch that refuses a second report with the same Form and Report.
Imports System.Data.SqlClient
Imports AGEDeclares
Imports MeGrid
Imports DBSQL
Imports OForm
Imports ETL

Public Class Relatorios
    ''' <summary>
    ''' Holds the validation errors for the whole form; ExistNoticia, ShowNoticia, ClearNoticia and
    ''' CancelInput all read or clear this one provider.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' Rows shown in the grid, keyed by ReportNr once InitGrid sets the primary key; PopGrid and
    ''' RemoveRow change this table directly, without a new query.
    ''' </summary>
    Private dtDados As New DataTable
    Private dgDados As Grid
    ''' <summary>
    ''' clsAcesso is filled by FormAcessos; its Ler, Gravar and Excluir values gate opening the
    ''' form, saving and deleting.
    ''' </summary>
    Private drAcesso As DataRow, clsAcesso As New AGEClass.Acessocls


    ''' <summary>
    ''' Intercepts function keys before any control sees them. Alt is a modifier flag held in the
    ''' high bits of keyData, so Alt+F4 is numerically above F11 and skips the first case.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case True
            ' Every key from F1 to F11 is consumed here, even the ones TeclasAcao ignores, such as
            ' F2 or F5.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(Controls("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    ''' <summary>
    ''' F1 opens an online help search built from the form caption, with spaces turned into plus
    ''' signs. F3 discards the current input. F11 only acts while a debugger is attached.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As System.Windows.Forms.Keys)
        Select Case Tecla
            Case Keys.F1 'Help(?)
                Process.Start("https://cyvoro.freshdesk.com/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3 'Mudança
                CancelInput()
            Case Keys.F11 'DEBUG
                If Debugger.IsAttached Then
                    Dim frm As New ETL.Programador
                    frm.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Order matters here: rights are checked before any control is touched, and dgDados must be
    ''' found before InitGrid binds data to it.
    ''' </summary>
    Private Sub Relatorios_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name) Then
            Me.Close()
            Exit Sub
        End If
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError
        ' Saving is allowed only when Gravar is exactly 1 at load time; Relatorios_Activated later
        ' re-evaluates it with a looser rule.
        Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
        InitGrid()
    End Sub

    ''' <summary>
    ''' Copies a grid row into the input controls. The grid's "notify" attribute lists the controls,
    ''' and each control's Name must match a column name in the row. Focus goes to the first control
    ''' in tab order, so the notify list must select at least one control.
    ''' </summary>
    Private Sub DG_DblClick(ByVal dgr As System.Windows.Forms.DataGridViewRow)
        Dim Cmps As String() = XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim Ctrls = Controls.OfType(Of Control).SelectCtrls("insert", False, Cmps).OrderBy(Function(X) X.TabIndex)
        For Each ctrl As Control In Ctrls
            If TypeOf (ctrl) Is Galdenix.Check Then
                CType(ctrl, Galdenix.Check).Checked = dgr.Cells(ctrl.Name).Value
            Else
                ctrl.Text = dgr.Cells(ctrl.Name).FormattedValue
            End If
        Next
        Ctrls.First.Focus()
    End Sub

    ''' <summary>
    ''' Deletion needs a nonzero Excluir right and a live connection, in that order, before the user
    ''' is even asked to confirm.
    ''' </summary>
    Private Sub RemoveRow(ByVal dgr As System.Windows.Forms.DataGridViewRow)
        Select Case True
            Case clsAcesso.Excluir = 0
                Exit Sub
            Case Not CheckConnect()
                Exit Sub
        End Select

        If Windows.Forms.MessageBox.Show("Confirma exclusão do Relatório?", Me.Text, MessageBoxButtons.YesNo) = DialogResult.No Then
            Exit Sub
        End If
        ' Loads the row into the controls first so that the ReportNr text box holds the key used
        ' by the DELETE parameter.
        Call DG_DblClick(dgr)
        Dim SqlDelete As String = "Delete From Relatorio Where ReportNr=@ReportNr"
        Dim parmDelete As New List(Of SqlParameter)
        parmDelete.Add(New SqlParameter("@ReportNr", CDec(Controls("ReportNr").Text)))
        Dim Trans As New ArrayList
        Dim ret As (msg1 As String, msg2 As String) = ("", "")
        ret = DeleteRow(Trans, SqlDelete, parmDelete)
        ' The row is removed from dtDados only when both messages are empty. A technical message
        ' in msg2 is logged only on failure, and msg1 is always shown to the user.
        If ret.msg1 & ret.msg2 = "" Then
            Dim row As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(row)
            CancelInput()
        ElseIf ret.msg2 <> "" Then
            AGESaveLog("Relatorio - RemoveRow", ret.msg2, "")
        End If
        If ret.msg1 <> "" Then
            MessageBox.Show(ret.msg1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.ActiveControl.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Cancelling the grid's data error suppresses the default error dialog when a cell value
    ''' cannot be displayed.
    ''' </summary>
    Private Sub DG_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Validation handlers are detached from the active text box while LoadMoment resets the form,
    ''' so the reset cannot fire validation; they are then reattached. Focus ends on the last
    ''' visible, enabled, tab-stop text box in the form's control collection.
    ''' </summary>
    Private Sub CancelInput()
        Dim ActCtrl = CheckExitForm()
        Noticia.Clear()
        ext.LoadMoment(Me, True)
        If ActCtrl IsNot Nothing Then RestoreTextValidating(ActCtrl)
        Me.Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible = True And c.Enabled = True And c.TabStop = True).Focus()
    End Sub

    ''' <summary>
    ''' Matches the exact TextBox type only, so subclasses keep their handlers. Returns the control
    ''' whose handlers were removed, or Nothing when there is no active control or it is not a plain
    ''' TextBox.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Exit Function
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
        End Select
        Return Nothing
    End Function

    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

    ''' <summary>
    ''' GetAcesso fills clsAcesso as a side effect. Access needs both a returned row and a read
    ''' right (Ler) above zero.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim Rights As New QSQL.UserApl
        drAcesso = Rights.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)
        Return (drAcesso IsNot Nothing) And clsAcesso.Ler > 0
    End Function

    Private Function InsertForm(ByVal Trans As SqlClient.SqlTransaction) As (ReportNr As Integer, msg1 As String, msg2 As String)
        Dim Ret = (ReportNr:=0, msg1:="", msg2:="")
        Dim Cmps = Me.Controls.OfType(Of Control).SelectCtrls("insert", False, {".tb+", "u-"})
        Dim parm As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Cmps, parm, False)
        Dim cmpIns As String = "Insert Into Relatorio(", cmpPar As String = ") Values("
        For Each Ctrl In Cmps
            cmpIns &= XETag.AliasIns(Ctrl) & ","
            cmpPar &= "@" & Ctrl.Name & ","
        Next
        cmpIns = cmpIns.TrimEnd(",")
        cmpPar = cmpPar.TrimEnd(",") & ")"
        ' The batch first looks for an existing report with the same Form and Report. If there is
        ' none, it inserts and returns SCOPE_IDENTITY(). Otherwise it returns text such as
        ' "Relatório 7", which IsNumeric rejects, and that rejection is reported as a duplicate.
        ' This requires @Form and @Report to be among the parameters.
        Dim SqlInsert As String = "Declare @ret as Decimal;" & vbCr
        SqlInsert &= "Select @ret=ReportNr From Relatorio Where Form=@Form and Report=@Report " & vbCr
        SqlInsert &= "if @ret Is null begin " & vbCr & cmpIns & cmpPar & vbCr
        SqlInsert &= "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        SqlInsert &= " else Select Concat('Relatório ',@ret) ret "

        Try
            Using SqlComm As New SqlCommand
                SqlComm.CommandText = SqlInsert
                SqlComm.Connection = SQLConnect
                SqlComm.Transaction = Trans
                SqlComm.Parameters.AddRange(parm.ToArray)
                Dim RetSql = SqlComm.ExecuteScalar()
                Select Case True
                    Case IsNumeric(RetSql)
                        Ret.ReportNr = RetSql
                        ' Writing the new key into ReportNr lets PopGrid find or add the row under
                        ' that key.
                        Me.Controls("ReportNr").Text = Ret.ReportNr
                    Case Else
                        Ret.msg1 = "Relatório já cadastrado."
                End Select
            End Using
        Catch ex As Exception
            Ret.ReportNr = 0
            Ret.msg1 = "Não foi possível Inserir Relatório."
            Ret.msg2 = ex.Message
        End Try

        Return Ret
    End Function

    Private Function EditForm(ByVal Trans As SqlClient.SqlTransaction) As (ReportNr As Integer, msg1 As String, msg2 As String)
        Dim Ret = (ReportNr:=0, msg1:="", msg2:="")
        Dim Edits = Me.Controls.OfType(Of Control).SelectCtrls("insert", False, {".tb-"})
        Dim Cmps = Me.Controls.OfType(Of Control).SelectCtrls("insert", False, {".tb+", "u+"})
        Dim parm As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Edits, parm, False)
        DBSQL.Funcs.CtrlsParameters(Cmps, parm, False)
        Dim cmpsUpt As String = "UPDate Relatorio Set ", cmpsWhr As String = " Where "
        For Each ctl In Cmps
            cmpsUpt &= XETag.AliasIns(ctl) & "=@" & ctl.Name & ","
        Next
        For Each ctl In Edits
            cmpsWhr &= XETag.AliasIns(ctl) & "=@" & ctl.Name & " And "
        Next
        cmpsUpt = cmpsUpt.TrimEnd(",")
        cmpsWhr = cmpsWhr.Substring(0, cmpsWhr.Length - " And ".Length)
        Dim SqlEdit As String = "Declare @ret as Decimal;" & vbCr
        ' The duplicate check leaves out the row being edited, so saving a report unchanged does
        ' not count as a duplicate.
        SqlEdit &= "Select @ret=ReportNr From Relatorio Where Form=@Form and Report=@Report And Not ReportNr=@ReportNr " & vbCr
        SqlEdit &= "if @ret Is null begin " & vbCr & cmpsUpt & cmpsWhr & vbCr
        ' @@ROWCOUNT becomes ReportNr. If the WHERE clause matched no row, the result is 0,
        ' InsertGrid rolls back, and no message is set.
        SqlEdit &= "  SELECT @@ROWCOUNT ret end " & vbCr
        SqlEdit &= " else Select Concat('nº ',@ret) ret "
        Try
            Using SqlComm As New SqlCommand
                SqlComm.CommandText = SqlEdit
                SqlComm.Connection = SQLConnect
                SqlComm.Transaction = Trans
                SqlComm.Parameters.AddRange(parm.ToArray)
                Dim RetSql = SqlComm.ExecuteScalar()
                Select Case True
                    Case IsNumeric(RetSql)
                        Ret.ReportNr = RetSql
                    Case Else
                        Ret.msg1 = "Relatório já cadastrado"
                End Select
            End Using
        Catch ex As Exception
            Ret.ReportNr = 0
            Ret.msg1 = "Não foi possível Editar Relatório."
            Ret.msg2 = ex.Message
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Mirrors the saved controls into dtDados by primary key: it adds a new row after an insert
    ''' and overwrites the existing row after an edit. Check boxes store a Boolean, empty text
    ''' stores DBNull, and other text is stored through XETag.DbValue. ReportNr must already hold a
    ''' number.
    ''' </summary>
    Private Sub PopGrid()
        Dim Cmps = Me.Controls.OfType(Of Control).SelectCtrls("insert", False, {".tb-", ".tb+"})
        Dim drDados As DataRow = dtDados.Rows.Find(CType(Controls("ReportNr").Text, Integer))
        If drDados Is Nothing Then
            drDados = dtDados.NewRow
            For Each ctrl In Cmps
                If TypeOf (ctrl) Is Galdenix.Check Then
                    drDados(ctrl.Name) = CType(ctrl, Galdenix.Check).Checked
                ElseIf ctrl.Text <> "" Then
                    drDados(ctrl.Name) = XETag.DbValue(ctrl)
                Else
                    drDados(ctrl.Name) = DBNull.Value
                End If
            Next
            dtDados.Rows.Add(drDados)
        Else
            For Each ctrl In Cmps
                If TypeOf (ctrl) Is Galdenix.Check Then
                    drDados(ctrl.Name) = CType(ctrl, Galdenix.Check).Checked
                ElseIf ctrl.Text <> "" Then
                    drDados(ctrl.Name) = XETag.DbValue(ctrl)
                Else
                    drDados(ctrl.Name) = DBNull.Value
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Must run before the values are read: both user fields get the current user as their default,
    ''' and both timestamps are set with millisecond precision.
    ''' </summary>
    Private Sub SetUSer()
        For Each ctl As String In {"UserCad", "UserAlt"}
            XETag.SetAttribute(Controls(ctl), "defaultvalue", keyUserNr.ToString)
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    ''' <summary>
    ''' Inserts when ReportNr is empty and edits otherwise, inside one transaction that commits only
    ''' when a positive ReportNr comes back. Returns False only when validation fails; a failed save
    ''' still returns True after showing its message.
    ''' </summary>
    Private Function InsertGrid(ByVal sender As Galdenix.Button) As Boolean
        Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Dim Ret As (ReportNr As Integer, msg1 As String, msg2 As String) = (ReportNr:=0, msg1:="", msg2:="")
        SetUSer()
        If Not VDDataEntry() Then
            Return False
        End If
        Using Trans As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            If Me.Controls("ReportNr").Text = "" Then
                Ret = InsertForm(Trans)
            Else
                Ret = EditForm(Trans)
            End If
            Try
                If Ret.ReportNr > 0 Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If
            Catch ex As Exception
                ' A failure during commit or rollback is reported as a connection error, and the
                ' grid is not updated.
                Ret.ReportNr = 0
                Ret.msg1 = "Erro - Conexão Banco de Dados."
                Ret.msg2 = ex.Message
                Trans.Dispose()
            End Try
        End Using
        If Ret.msg1 <> "" Then
            MessageBox.Show(Ret.msg1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        If Ret.msg2 <> "" Then
            AGESaveLog(Me.Name & "-InsertGrid", Ret.msg1, Ret.msg2)
        End If
        If Ret.ReportNr > 0 Then
            Call PopGrid()
            Call CancelInput()
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' When there is no active control, or it is not a plain TextBox, this passes. When the field
    ''' fails validation, its text is restored from its "tag" attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim Ret As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType = GetType(TextBox)
                Ret = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                If Ret Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = XETag.Attribute(Me.ActiveControl, "tag")
                End If
        End Select
        Return Ret
    End Function

    ''' <summary>
    ''' Select Case True stops at the first true case, so the checks run in order (connection,
    ''' active field, required fields, pending errors) and later checks are skipped once one fails.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim Ret As Boolean = False
        Select Case True
            Case Not CheckConnect()
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia(True)
            Case Else
                Ret = True
        End Select
        Return Ret
    End Function

    ''' <summary>
    ''' Finds the first TextBox or Label, as selected by ControlsEntry, that still has an error set
    ''' on Noticia. When showmsg is true, shows that error under the control's caption.
    ''' </summary>
    Private Function ExistNoticia(Optional ByVal showmsg As Boolean = True) As Boolean
        Dim Ctrl = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault

        Dim Ret = Ctrl IsNot Nothing
        If Ret And showmsg Then
            MessageBox.Show(Noticia.GetError(Ctrl), XETag.Caption(Ctrl),
                         MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf (Ctrl) Is TextBox Then FocusControl(Ctrl)
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Appending ",3,2" supplies default alignment and padding. An empty "error" attribute gives
    ''' ",3,2", which is trimmed to "3,2", so 3 and 2 are used. An attribute of "1,5" gives
    ''' "1,5,3,2", so its own 1 and 5 win.
    ''' </summary>
    Private Sub ShowNoticia(ByVal sender As Object, ByVal msg As Object)
        Dim atrErr As String = XETag.Attribute(sender, "error") & ",3,2"
        Dim Align() As String = atrErr.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(Align(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(Align(1)))
        Noticia.SetError(sender, msg)
    End Sub

    Private Function ClearNoticia(ByVal sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function

    ''' <summary>
    ''' Takes the text boxes chosen by their "nullvalue" attribute against {"0"}, and stops at the
    ''' first one left empty.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim Ret As Boolean = False
        Dim Ctrl = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault
        Ret = Ctrl IsNot Nothing
        If Ret Then
            MessageBox.Show("Necessário informar.", XETag.Caption(CType(Ctrl, TextBox)),
                            MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(Ctrl)
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' A TextBox must also be editable to take focus. Otherwise the "focusfound" attribute names a
    ''' sibling control to focus instead.
    ''' </summary>
    Private Sub FocusControl(ByVal sender As Control)
        Dim vTip As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            ' And and AndAlso share precedence and evaluate left to right, so the DirectCast runs
            ' only once vTip is true.
            Case vTip And sender.Visible And sender.Enabled AndAlso Not DirectCast(sender, TextBox).ReadOnly
                sender.Focus()

            Case Not vTip And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim Ctrl As String = XETag.Attribute(sender, "focusfound")
                If Ctrl <> "" Then
                    Dim othCtrl As Control = sender.Parent.Controls(Ctrl)
                    If othCtrl.Visible And othCtrl.Enabled Then othCtrl.Focus()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Builds the SELECT from the controls listed in the grid's "notify" attribute, in tab order,
    ''' and reads the table name from the grid's "insert" attribute. One of those controls must
    ''' carry ".order." in its own notify attribute, because it supplies both ORDER BY and the
    ''' view's sort.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()

        Dim Cmps As String() = XETag.Attribute(dgDados, "notify").Split(",")
        Dim Ctrls = Controls.OfType(Of Control).SelectCtrls("insert", False, Cmps).OrderBy(Function(X) X.TabIndex)
        Dim ctrlOrder = Ctrls.Where(Function(X) XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim ctrlKey = Ctrls.Where(Function(X) XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault
        Dim ins As String = "Select "
        For Each Ctrl In Ctrls
            If TypeOf Ctrl Is Galdenix.Check Then
                ' Check-box columns are cast to BIT so that they fill as Boolean values.
                ins &= "Cast(" & Ctrl.Name & " As BIT) " & Ctrl.Name & ","
            Else
                ins &= Ctrl.Name & ","
            End If
        Next
        ins = ins.TrimEnd(","c, ChrW(0)) & " From " & XETag.Attribute(dgDados, "insert") & " Order By " & ctrlOrder.Name

        Using strAdapter = New SqlClient.SqlDataAdapter(ins, SQLConnect)
            strAdapter.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = ctrlOrder.Name
        ' The ReportNr primary key is what lets PopGrid use Rows.Find.
        dtDados.PrimaryKey = {dtDados.Columns("ReportNr")}
        dgDados.DataSource = dtDados
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each Ctrl In Ctrls
            dgDados.Columns(Ctrl.Name).Visible = Ctrl.Visible
            dgDados.Columns(Ctrl.Name).DefaultCellStyle.Format = XETag.Attribute(Ctrl, "format")
            dgDados.Columns(Ctrl.Name).DefaultCellStyle.Alignment = XETag.Attribute(Ctrl, "cola")
            ' Column width is the control's width plus the optional "colw" attribute; Val gives 0
            ' when that attribute is absent.
            dgDados.Columns(Ctrl.Name).Width = Ctrl.Width + Val(XETag.Attribute(Ctrl, "colw"))
        Next
        ' The last visible column stretches to fill the remaining grid width.
        Dim ctColumn = dgDados.VisibleColumns.LastOrDefault
        ctColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    ''' <summary>
    ''' Removes the validation handlers before closing so that leaving the active field does not
    ''' block the close. Any error from doing so is ignored.
    ''' </summary>
    Private Function MeClose(ByVal sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function

    Private Sub Relatorios_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        ' Publishes this window's handle through the main window's DDE field each time the form is
        ' activated.
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
        ' Math.Abs turns any nonzero Gravar into True, so a value such as -1 enables saving here
        ' although the load-time check requires exactly 1.
        Controls("GradeIns").Enabled = Math.Abs(clsAcesso.Gravar)
    End Sub

    ''' <summary>
    ''' Clears the form's stored query, the errors, the menu buttons and the permissions before
    ''' calling the shared exit routine.
    ''' </summary>
    Private Sub Relatorios_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        Call OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Call MyBase.Dispose()
        Call OForm.Funcs.ExitForm()
    End Sub

End Class
