' Maintains the GrupoPJ table. On load it checks the user's read permission, prepares the controls
' through OForm helpers and fills a grid from the table named in the grid's "insert" tag
' attribute. DG_DblClick copies a grid row into the tagged input controls. InsertGrid validates
' the inputs and then, inside one transaction, runs InsertForm when GrupoNr is empty or EditForm
' otherwise; on success PopGrid mirrors the saved values into the in-memory DataTable without
' re-querying. RemoveRow hands the delete to DBSQL together with a check query that reports any
' Projeto row still using the group.
Imports System.Windows.Forms
Imports MeGrid
Public Class GrupoPJ
    ''' <summary>
    ''' Holds per-control validation messages; ExistNoticia scans it before a save, and CancelInput
    ''' and FormClosed clear it.
    ''' </summary>
    Dim Noticia As ErrorProvider = New ErrorProvider
    Dim TTipForm As ToolTip
    ''' <summary>
    ''' Backs the grid. InitGrid fills it and sets its primary key, which PopGrid's Rows.Find and
    ''' RemoveRow's local removal depend on.
    ''' </summary>
    Dim dtDados As DataTable = New DataTable
    Dim dgDados As Grid
    Dim drAcesso As DataRow
    ''' <summary>
    ''' FormAcessos fills this object; its Ler, Gravar and Excluir values gate loading the form, the
    ''' GradeIns button and deletion.
    ''' </summary>
    Dim clsAcesso As AGEClass.Acessocls = New AGEClass.Acessocls
    ''' <summary>
    ''' Returning True consumes the key. Each F1 through F11 press is swallowed even when TeclasAcao
    ''' has no case for it. Modifier flags push a value above Keys.F11, so only unmodified function
    ''' keys fall in the range. Alt+F4 goes through MeClose so the active text box's validation
    ''' handlers are detached before closing.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As Keys) As Boolean
        If (keyData >= Keys.F1) And (keyData <= Keys.F11) Then
            TeclasAcao(keyData) : Return True
        End If
        If keyData = (Keys.Alt Or Keys.F4) Then
            MeClose(Controls.Item("MeClose")) : Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search for the form caption, with spaces replaced by "+" so a
                ' multi-word caption becomes one query term string.
                System.Diagnostics.Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Acts only under an attached debugger, writing the form name twice,
                ' comma-separated, into the "DDE" control of a new ETL.Programador.
                If Debugger.IsAttached Then
                    Dim P As ETL.Programador = New ETL.Programador
                    P.Controls.Item("DDE").text = Me.Name + "," + Me.Name + ","
                End If
        End Select
    End Sub

    Private Sub GrupoPJ_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' The permission check runs before any control setup or query, so an unauthorized user
        ' gets only the warning and the form closes.
        If FormAcessos() = False Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close() : Exit Sub
        End If
        If OForm.Funcs.XESeletor(Me.Controls, Me.Name) = False Then Me.Close() : Exit Sub
        dgDados = Me.Controls.Find("dgdados", True).FirstOrDefault
        ' The handler sets e.Cancel, so cell conversion or formatting errors don't raise the
        ' grid's default error dialog.
        AddHandler dgDados.DataError, AddressOf DG_DataError
        ' The save button is enabled only when Gravar is exactly 1.
        Me.Controls.Item("GradeIns").Enabled = (clsAcesso.Gravar = 1)
        InitGrid()
    End Sub

    Private Sub DG_DblClick(dgr As DataGridViewRow)
        ' The grid's "notify" attribute holds comma-separated selectors for the controls that
        ' mirror grid columns; each control's Name must equal a column name.
        Dim Args As String() = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim CtrlsDG = From X In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False,
            Args) Order By X.TabIndex
        For Each C In CtrlsDG
            Dim O As Object = C
            ' Check controls take the cell cast to Boolean, while other controls take the
            ' formatted text, so the column's display format is what lands in the text box.
            If TypeOf O Is Galdenix.Check Then
                DirectCast(O, Galdenix.Check).Checked = CType(dgr.Cells(C.Name).Value, Boolean)
            Else
                C.Text = dgr.Cells(C.Name).FormattedValue
            End If
        Next
        ' First throws when no control matched, so the notify selectors must select at least one
        ' control.
        CtrlsDG.First.Focus()
    End Sub
    Private Sub RemoveRow(dgr As DataGridViewRow)
        ' Excluir equal to 0 blocks deletion without a message.
        If clsAcesso.Excluir = 0 Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect Then Exit Sub
        If MessageBox.Show("Confirma exclusão do Grupo?", Me.Text, MessageBoxButtons.YesNo) = DialogResult.No Then Exit Sub
        ' Loading the row into the controls puts its key into GrupoNr, which is where the delete
        ' parameter is read from.
        DG_DblClick(dgr)
        Dim Del As String = "Delete From GrupoPJ Where GrupoNr=@GrupoNr"
        Dim Params As New List(Of SqlClient.SqlParameter)
        Params.Add(New SqlClient.SqlParameter("@GrupoNr", CDec(Me.Controls("GrupoNr").Text)))
        Dim Nots As New ArrayList
        ' This check query returns a message naming a Projeto that still references this GrupoNr.
        ' It is passed to DeleteRow alongside the delete statement.
        Nots.Add("Select Top 1 Concat('Projeto ',Projeto,', esta cadastrado nesse grupo') ret From Projeto Where GrupoNr=@GrupoNr")
        Dim ret As (String, String) = ("", "")
        ret = DBSQL.Funcs.DeleteRow(Nots, Del, Params)
        ' Both result texts empty counts as success: the row is removed from dtDados locally and
        ' the inputs are reset.
        If ret.Item1 + ret.Item2 = "" Then
            Dim Dr As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(Dr)
            CancelInput() : Exit Sub
        End If
        ' Item2 is technical and only logged; Item1 is shown to the user.
        If (ret.Item2 <> "") Then DGCodes.AGESaveLog("GrupoPJ - RemoveRow", ret.Item2, "")
        If (ret.Item1 <> "") Then MessageBox.Show(ret.Item1, Me.Text) : Me.ActiveControl.Focus()
    End Sub
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Resets the form. Validation handlers are detached from the active text box so that
    ''' LoadMoment's reset and the focus changes run without TextValidating/TextValidated firing on
    ''' it, and they are reattached afterwards.
    ''' </summary>
    Private Sub CancelInput()
        Dim ActCtrl As Control = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If Not ActCtrl Is Nothing Then
            RestoreTextValidating(ActCtrl)
        End If
        ' Focuses the last visible, enabled tab-stop TextBox in Controls order. At least one such
        ' box must exist, or Focus is called on Nothing.
        Me.Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
    End Sub
    ''' <summary>
    ''' Compares the exact type, so TextBox subclasses are not matched. It returns the control whose
    ''' handlers were removed so the caller can restore them.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        Dim TCtrl As Type = Me.ActiveControl.GetType
        If TCtrl = GetType(TextBox) Then
            RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
            RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
            Return Me.ActiveControl
        End If
        Return Nothing
    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    Private Function FormAcessos() As Boolean
        Dim QSQL As New QSQL.UserApl
        drAcesso = QSQL.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' Access needs both an access row and Ler greater than zero.
        If Not drAcesso Is Nothing And clsAcesso.Ler > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Returns (new identity, user message, exception text). InsertGrid commits only when Item1 is
    ''' greater than zero.
    ''' </summary>
    Private Function InsertForm(Trans As SqlClient.SqlTransaction) As (Integer, String, String)
        Dim ret As (Integer, String, String) = (0, "", "")
        Dim C As IEnumerable(Of Control)
        ' Insert columns come from controls matching ".tb+" and "u-". AliasIns gives each column
        ' name and the control Name gives the parameter name.
        C = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u-"})
        Dim Params As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(C, Params, False)
        Dim Ins As String = "Insert Into GrupoPJ("
        Dim Values As String = ") Values("
        For Each Cc As Control In C
            Ins += OForm.XETag.AliasIns(Cc) + ","
            Values += "@" + Cc.Name + ","
        Next
        Ins = Ins.TrimEnd(",")
        Values = Values.TrimEnd(",") + ")"
        ' The batch first looks up an existing row with the same Grupo. Only when none is found
        ' does it insert and return SCOPE_IDENTITY(); otherwise it returns "nº " plus the existing
        ' number. That text fails IsNumeric and becomes the duplicate message, and Item1 stays 0.
        ' A @Grupo parameter must be among the selected controls.
        Dim QIns As String = "Declare @ret as Decimal;" + vbCr
        QIns += "Select @ret=GrupoNr From GrupoPJ Where Grupo=@Grupo " + vbCr
        QIns += "if @ret Is null begin " + vbCr + Ins + Values + vbCr
        QIns += "  SELECT SCOPE_IDENTITY() ret end " + vbCr
        QIns += " else Select Concat('nº ',@ret) ret "
        Try
            Using cmd As New SqlClient.SqlCommand()
                cmd.CommandText = QIns
                cmd.Connection = ETL.Global.SQLConnect
                cmd.Transaction = Trans
                cmd.Parameters.AddRange(Params.ToArray)
                Dim RR As Object = cmd.ExecuteScalar
                Select Case True
                    Case IsNumeric(RR)
                        ret.Item1 = CType(RR, Integer)
                        ' The new key is written back into GrupoNr so PopGrid can add the row
                        ' under it.
                        Me.Controls("GrupoNr").Text = ret.Item1
                    Case Else
                        ret.Item2 = "Grupo já cadastrado com o " + RR.ToString
                End Select
            End Using
        Catch ex As Exception
            ' Any failure leaves Item1 at 0, so the caller rolls back.
            ret.Item1 = 0
            ret.Item2 = "Não foi possível inserir Grupo."
            ret.Item3 = ex.Message
        End Try
        Return ret
    End Function
    Private Function EditForm(Trans As SqlClient.SqlTransaction) As (Integer, String, String)
        Dim ret As (Integer, String, String) = (0, "", "")
        Dim KeyC As IEnumerable(Of Control)
        ' Key controls (".tb-") build the WHERE clause; updatable controls (".tb+", "u+") build
        ' SET.
        KeyC = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-"})
        Dim UpC As IEnumerable(Of Control)
        UpC = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u+"})
        Dim Params As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(KeyC, Params, False) : DBSQL.Funcs.CtrlsParameters(UpC, Params, False)
        Dim Updt As String = "UPDate GrupoPJ Set "
        Dim Where As String = " Where "
        For Each Cc As Control In UpC
            Updt += OForm.XETag.AliasIns(Cc) + "=@" + Cc.Name + ","
        Next
        For Each Cc As Control In KeyC
            Where += OForm.XETag.AliasIns(Cc) + "=@" + Cc.Name + " And "
        Next
        Updt = Updt.TrimEnd(",")
        Where = Where.Substring(0, Where.Length - " And ".Length)
        Dim QUpdt As String = "Declare @ret as Decimal;" + vbCr
        ' The duplicate check excludes the row being edited, so saving with an unchanged Grupo
        ' name passes. Both @Grupo and @GrupoNr must be among the parameters.
        QUpdt += "Select @ret=GrupoNr From GrupoPJ Where Grupo=@Grupo And Not GrupoNr=@GrupoNr " + vbCr
        QUpdt += "if @ret Is null begin " + vbCr + Updt + Where + vbCr
        ' @@ROWCOUNT is returned, so an update that matched no row yields 0 and InsertGrid rolls
        ' it back.
        QUpdt += "  SELECT @@ROWCOUNT ret end " + vbCr
        QUpdt += " else Select Concat('nº ',@ret) ret "
        Try
            Using cmd As New SqlClient.SqlCommand()
                cmd.CommandText = QUpdt
                cmd.Connection = ETL.Global.SQLConnect
                cmd.Transaction = Trans
                cmd.Parameters.AddRange(Params.ToArray)
                Dim RR As Object = cmd.ExecuteScalar
                Select Case True
                    Case IsNumeric(RR)
                        ret.Item1 = CType(RR, Integer)
                    Case Else
                        ret.Item2 = "Grupo já cadastrado com o " + RR.ToString
                End Select
            End Using
        Catch ex As Exception
            ret.Item1 = 0
            ret.Item2 = "Não foi possível editar Grupo."
            ret.Item3 = ex.Message
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Finds the row by primary key and adds a new one when absent. DbValue supplies each column's
    ''' value from its control, whose name must match the column.
    ''' </summary>
    Private Sub PopGrid()
        Dim C As IEnumerable(Of Control), Dr As DataRow
        C = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        ' Converting GrupoNr to Decimal fails on empty text; InsertGrid calls this only after a
        ' successful save has filled it.
        Dr = dtDados.Rows.Find(CType(Me.Controls("GrupoNr").Text, Decimal))
        If Dr Is Nothing Then
            Dr = dtDados.NewRow
            For Each Cc As Control In C
                Dr.Item(Cc.Name) = OForm.XETag.DbValue(Cc)
            Next
            dtDados.Rows.Add(Dr)
        Else
            For Each Cc As Control In C
                Dr.Item(Cc.Name) = OForm.XETag.DbValue(Cc)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs before validation so the audit fields are filled: UserCad and UserAlt get the current
    ''' user as their default value, and both timestamps use day/month/year with milliseconds.
    ''' </summary>
    Private Sub SetUSer()
        Dim Users As String() = {"UserCad", "UserAlt"}
        For Each Us As String In Users
            OForm.XETag.SetAttribute(Me.Controls(Us), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now().ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now().ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' Returns False only when validation fails; after a database error it still returns True once
    ''' the message is shown.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim ret As (Integer, String, String) = (0, "", "")
        SetUSer()
        If VDDataEntry() = False Then
            Return False
        End If
        Using Trans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            ' An empty GrupoNr means a new record.
            If Me.Controls("GrupoNr").Text = "" Then ret = InsertForm(Trans) Else ret = EditForm(Trans)

            Try
                If ret.Item1 > 0 Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If
            Catch ex As Exception
                ' A failure in Commit or Rollback overwrites the result, so the grid is not
                ' updated.
                ret.Item1 = 0 : ret.Item2 = "Erro - Conexão Banco de Dados." : ret.Item3 = ex.Message
                Trans.Dispose()
            End Try
        End Using
        If ret.Item2 <> "" Then MessageBox.Show(ret.Item2, Me.Text)
        If ret.Item3 <> "" Then DGCodes.AGESaveLog(Me.Name + "-InsertGrid", ret.Item2, ret.Item3)
        ' The grid and inputs are refreshed only after a committed save.
        If ret.Item1 > 0 Then PopGrid() : CancelInput()
        Cursor.Current = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' The empty cases leave ret True, so no active control or a non-TextBox passes. A TextBox
    ''' failing OForm validation has its text reverted to its "tag" attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ret As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                ret = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                If ret Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Each case is tested in order and the first true one wins. Every failing check leaves ret
    ''' False, so saving stops at connection, active control, empty required field or pending
    ''' notice.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim ret As Boolean = False
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else
                ret = True
        End Select
        Return ret
    End Function
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim FCtrlsNotify As Control

        ' Finds the first TextBox or Label among the selected controls that still carries a
        ' non-empty Noticia error.
        FCtrlsNotify = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control),
                        {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(
        Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim Ext As Boolean = FCtrlsNotify IsNot Nothing
        If Ext And showmsg Then
            MessageBox.Show(Noticia.GetError(FCtrlsNotify),
                                  OForm.XETag.Caption(FCtrlsNotify),
                                  MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf (FCtrlsNotify) Is TextBox Then FocusControl(FCtrlsNotify)
        End If
        Return Ext
    End Function
    Private Sub ShowNoticia(ByVal sender As Object, ByVal msg As Object)
        ' The "error" attribute supplies ",alignment,padding", and ",3,2" is appended as the
        ' default. An empty attribute gives "3,2", i.e. ErrorIconAlignment 3 (MiddleRight) with
        ' padding 2. ",1,4" gives "1,4,3,2", so 1 and 4 are used.
        Dim NotifyDef As String = OForm.XETag.Attribute(sender, "error") + ",3,2"
        Dim N As String() = NotifyDef.TrimStart(",".ToCharArray).Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(N(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(N(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    Private Function ExistNullValue() As Boolean
        Dim Ext As Boolean = False, Ctrl As TextBox
        ' The first selected TextBox with empty text blocks the save and receives focus.
        Ctrl = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox),
                                          "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault
        Ext = Ctrl IsNot Nothing
        If Ext Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(Ctrl), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(Ctrl)
        End If
        Return Ext
    End Function
    ''' <summary>
    ''' When the target is hidden, disabled or a read-only TextBox, focus goes to the sibling named
    ''' in its "focusfound" attribute, if that sibling is visible and enabled.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Dim IsTextBox As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            Case IsTextBox And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not IsTextBox And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim NameFound As String = OForm.XETag.Attribute(sender, "focusfound")
                If NameFound <> "" Then
                    Dim CFound As Control = sender.Parent.Controls(NameFound)
                    If CFound.Visible And CFound.Enabled Then CFound.Focus()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Builds the SELECT from the controls chosen by the grid's "notify" attribute, ordered by
    ''' TabIndex so the column order follows tab order. A control whose notify contains ".order."
    ''' drives ORDER BY and the view sort. One containing ".key." becomes the primary key. Both must
    ''' exist, or C1.Name/C2.Name fails.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()
        Dim Args As String() = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        Dim CtrlsDG As IOrderedEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, Args).OrderBy(Function(X) X.TabIndex)
        Dim C1 As Control = CtrlsDG.Where(Function(x) OForm.XETag.Attribute(x, "notify").Contains(".order.")).FirstOrDefault
        Dim C2 As Control = CtrlsDG.Where(Function(x) OForm.XETag.Attribute(x, "notify").Contains(".key.")).FirstOrDefault
        Dim Sel As String = "Select "
        For Each Cc As Control In CtrlsDG
            If TypeOf (Cc) Is Galdenix.Check Then
                ' Check columns are cast to BIT so they load as Boolean and bind as checkbox
                ' cells.
                Sel += "Cast(" + Cc.Name + " As BIT) " + Cc.Name + ","
            Else
                Sel += Cc.Name + ","
            End If
        Next
        ' The table name comes from the grid's "insert" attribute.
        Sel = Sel.TrimEnd(",", vbNullChar) +
      " From " + OForm.XETag.Attribute(dgDados, "insert") + " Order By " + C1.Name
        Using da As New SqlClient.SqlDataAdapter(Sel, ETL.Global.SQLConnect)
            da.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = C1.Name
        dtDados.PrimaryKey = {dtDados.Columns(C2.Name)}
        dgDados.DataSource = dtDados
        ' Cells are not editable by the user; changes go through the input controls.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each Cc As Control In CtrlsDG
            dgDados.Columns(Cc.Name).Visible = Cc.Visible
            dgDados.Columns(Cc.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(Cc, "format")
            ' Width is the control width plus "colw", where Val yields 0 for an empty value.
            ' "cola" is cast to a content alignment value.
            dgDados.Columns(Cc.Name).DefaultCellStyle.Alignment = CType(OForm.XETag.Attribute(Cc, "cola"), Integer)
            dgDados.Columns(Cc.Name).Width = Cc.Width + Val(OForm.XETag.Attribute(Cc, "colw"))

        Next
        Dim lcol As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column absorbs the remaining grid width.
        lcol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            ' Detaches validation from the active text box so closing isn't held by
            ' TextValidating; any exception here is ignored.
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function

    Private Sub GrupoPJ_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' On each activation the MDI's DDE control receives this form's window handle, and the
        ' menu buttons are set with only the third flag on; FormClosed resets all flags to 0.
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    Private Sub GrupoPJ_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Removes this form's stored query before releasing the notices, image and access object.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

End Class
