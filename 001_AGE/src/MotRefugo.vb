' Maintains the MotivoRefugo table of scrap reasons from one form. The load handler checks
' permissions, fills dtDados from the table and binds it to the grid. DG_DblClick copies a grid
' row into the entry controls. InsertGrid validates the input and runs an insert or an update
' inside a transaction, then copies the saved values back into dtDados. RemoveRow deletes a row
' through a helper that first runs a usage check. The RefugoNr text box decides between insert
' (empty) and update, and the ErrorProvider Noticia and the clsAcesso flags are shared by all
' these paths.
Imports System.ComponentModel
Imports System.Data.SqlClient
Public Class MotRefugo
    ''' <summary>
    ''' Holds a per-control error text. ExistNoticia scans it, and any non-empty entry blocks
    ''' saving.
    ''' </summary>
    Dim Noticia As New ErrorProvider
    Dim TTipForm As ToolTip
    ''' <summary>
    ''' Grid data source. InitGrid makes RefugoNr its primary key so that PopGrid can locate rows
    ''' with Rows.Find.
    ''' </summary>
    Dim dtDados As New DataTable
    ''' <summary>
    ''' Located by name in the load handler, because it is not a designer field.
    ''' </summary>
    Dim dgDados As MeGrid.Grid
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos. Ler gates opening the form, Gravar enables the insert
    ''' control and Excluir gates RemoveRow.
    ''' </summary>
    Dim clsAcesso As New AGEClass.Acessocls

#Region "FORMS PROCEDURES"

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' The Or keeps every style the base form sets and adds one extended-style bit on top.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Plain F1 through F11 fall inside the range, but keys combined with a modifier carry high
    ''' bits and fall outside it. Returning True consumes the key even for F-keys that TeclasAcao
    ''' ignores, so child controls never see them.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.Alt Or Keys.F4)
                ' Alt+F4 goes through MeClose so the active text box's validation handlers are
                ' detached before the form closes.
                MeClose(Me.Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1

                ' Opens a help search in the default browser, using the form caption with spaces
                ' replaced by plus signs as the search term.
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
            Case Keys.F3

                ' F3 discards the current input and resets the entry controls.
                CancelInput()
            Case Keys.F11
                ' F11 acts only while a debugger is attached.
                If Debugger.IsAttached Then
                    Dim Prog2 As New ETL.Programador

                    Prog2.Controls("DDE").Text = Name & "," & Name & ","
                End If

            Case Else
        End Select
    End Sub

#End Region

#Region "CLEAN SCREEN"
    ''' <summary>
    ''' Reattaches the shared validation handlers that CheckExitForm removed, so the text box
    ''' validates normally again after a reset.
    ''' </summary>
    Private Sub RestoreTextValidating(sender As TextBox)

        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    ''' <summary>
    ''' Detaches validation from the active text box so reloading defaults does not trigger it,
    ''' clears all errors, reloads with LoadMoment, reattaches the handlers, then focuses the last
    ''' visible, enabled tab-stop text box among the form's direct controls.
    ''' </summary>
    Private Sub CancelInput()
        Dim txtCtrl As Control
        Dim RestoreTexValid As Boolean
        txtCtrl = CheckExitForm()
        RestoreTexValid = Not (txtCtrl Is Nothing)

        Noticia.Clear()

        OForm.ext.LoadMoment(Me, True)

        If RestoreTexValid Then
            RestoreTextValidating(txtCtrl)
        End If
        Me.Controls.OfType(Of TextBox).Where(Function(c) c.Visible And c.Enabled And c.TabStop).LastOrDefault.Focus()

    End Sub
#End Region

#Region "VALIDATION FORMS and FIELDS"
    '010 VERIFICAR CAMPO ATIVO 2024
    Private Function VDActiveControl() As Boolean
        ' Returns True when there is no active control or it is not a TextBox. For a TextBox it
        ' defers to the shared check and, on failure, restores the text from the control's "tag"
        ' attribute.
        Dim bRet As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType() = GetType(TextBox)
                bRet = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                If bRet Then
                    Noticia.SetError(ActiveControl, "")
                Else

                    Me.ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return bRet
    End Function

    '050 VERIFICAR CAMPO NULO 2026
    Private Function VDDataEntry() As Boolean
        ' Select Case True runs the cases in order and stops at the first match, so the checks run
        ' as connection, active field, empty required field, pending error. Only Case Else sets
        ' True.
        VDDataEntry = False
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else

                VDDataEntry = True
        End Select
    End Function
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim Y As Control

        ' Takes TextBox and Label controls selected through the "nullvalue" attribute and returns
        ' the first one with error text. Focus moves only for a TextBox, and showmsg False lets a
        ' caller test without a message box.
        Y = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control),
                  New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").
                Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim bExist As Boolean = Not Y Is Nothing

        If bExist And showmsg Then
            MessageBox.Show(Noticia.GetError(Y), OForm.XETag.Caption(Y), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf Y Is TextBox Then
                FocusControl(Y)
            End If
        End If
        Return bExist
    End Function

    Private Sub ShowNoticia(ByVal sender As Object, ByVal msg As Object)

        Dim noc As String
        ' The appended ",3,2" supplies defaults. An "error" attribute of "1,5" gives "1,5,3,2", so
        ' alignment is 1 and padding is 5. An empty attribute gives ",3,2", which TrimStart turns
        ' into "3,2", so alignment is 3 and padding is 2.
        noc = OForm.XETag.Attribute(DirectCast(sender, Control), "error") + ",3,2"
        Dim nocval = noc.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(nocval(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(nocval(1)))
        Noticia.SetError(sender, msg)
    End Sub
    ''' <summary>
    ''' Always returns True, so it can be chained into Boolean conditions.
    ''' </summary>
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    '051 VERIFICAR EXISTE NULO 2026
    Private Function ExistNullValue() As Boolean
        Dim bExist As Boolean = False
        Dim ActCtrl As TextBox
        ' Picks the first text box selected through the "nullvalue" attribute whose Text is empty.
        ' That control's caption titles the prompt, and focus moves to it so the user can fill it
        ' in.
        ActCtrl = CType(OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).
                      Where(Function(X) X.Text = "").FirstOrDefault, TextBox)


        bExist = Not ActCtrl Is Nothing
        If bExist Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(ActCtrl), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(ActCtrl)
        End If

        Return bExist
    End Function

    '060 FOCUS ON FIELD 2024
    Private Sub FocusControl(sender As Control)
        ' A TextBox receives focus only if it is visible, enabled and not ReadOnly, and any other
        ' control only if it is visible and enabled. Otherwise focus goes to the sibling named in
        ' the "focusfound" attribute, provided that sibling is visible and enabled.
        Select Case True
            Case sender.GetType = GetType(TextBox) And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not sender.GetType = GetType(TextBox) And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim ctrlFocusCtrlFound As String = OForm.XETag.Attribute(sender, "focusfound")
                If ctrlFocusCtrlFound <> "" Then
                    Dim ctrlFound As Control = sender.Parent.Controls.Item(ctrlFocusCtrlFound)
                    If ctrlFound.Visible And ctrlFound.Enabled Then
                        ctrlFound.Focus()
                    End If
                End If

        End Select

    End Sub
#End Region

#Region "SET INPUT FORMS"
    ''' <summary>
    ''' Runs before validation on every save, for inserts and edits alike. Both user controls get
    ''' the current user number as their default value, and both timestamps are set to millisecond
    ''' precision by two separate Now calls.
    ''' </summary>
    Private Sub SetUSer()
        Dim ctrlNames = {"UserCad", "UserAlt"}
        For Each ctrlname In ctrlNames
            OForm.XETag.SetAttribute(Me.Controls(ctrlname), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
#End Region

#Region "INSERT and EDIT"
    '100 INSERT REGISTER 2022
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        ' Item1 holds the new id or the affected row count, and a value above zero means success.
        ' Item2 is the message shown to the user and Item3 is the technical detail written to the
        ' log.
        Dim msg As (Integer, String, String) = (0, "", "")
        SetUSer()

        Select Case True
            Case Not VDDataEntry()
                Return False
            Case Else
                Using Trans = ETL.Global.SQLConnect.BeginTransaction()
                    ' An empty RefugoNr means the reason has not been saved yet, so the insert
                    ' path is taken.
                    If Me.Controls("RefugoNr").Text = "" Then
                        msg = InsertForm(Trans)
                    Else
                        msg = EditForm(Trans)
                    End If
                    Try
                        ' A duplicate name or a failed command leaves Item1 at zero, so nothing is
                        ' committed.
                        If msg.Item1 > 0 Then
                            Trans.Commit()
                        Else
                            Trans.Rollback()
                        End If

                    Catch Ex As Exception
                        ' A failure during commit or rollback is reported as a database connection
                        ' error, and its text goes to the log.
                        msg.Item1 = 0
                        msg.Item2 = "Erro - Conexão Banco de Dados."
                        msg.Item3 = Ex.Message
                        Trans.Dispose()
                    End Try
                End Using

                If msg.Item2 <> "" Then
                    MessageBox.Show(msg.Item2, Text, MessageBoxButtons.OK)
                End If
                If msg.Item3 <> "" Then
                    DGCodes.AGESaveLog(Name & "-InsertGrid", msg.Item2, msg.Item3)
                End If
                ' PopGrid relies on RefugoNr, which InsertForm sets for new rows, to add or update
                ' the matching row in dtDados before the screen is reset.
                If msg.Item1 > 0 Then
                    PopGrid()
                    CancelInput()
                End If

                Cursor.Current = Cursors.Default
                Return True
        End Select
    End Function
    Private Function InsertForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim msg As (Integer, String, String) = (0, "", "")
        ' Values of the selected controls become SQL parameters whose names must match those used
        ' in the insert statement.
        Dim ctrl = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", ".u-"})
        Dim prm As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctrl, prm, False)
        Dim sqlComm As String
        Dim sqlInsert As String
        sqlInsert = "Insert Into MotivoRefugo(Refugo,Suspenso,UserCad,Cadastrado) Values(@Refugo,@Suspenso,@UserCad,@Cadastrado)"
        ' The batch looks for an existing row with the same Refugo. If there is none, it inserts
        ' and returns SCOPE_IDENTITY(). Otherwise it returns text, so if the name already exists
        ' as 12, the scalar is "nº 12" and the user reads "Refugo já lançado com o nº 12".
        sqlComm = String.Format("Declare @ret as Decimal; {0} Select @ret=RefugoNr From MotivoRefugo Where Refugo=@Refugo{1}
 if @ret Is null begin {2}{3}{4} SELECT SCOPE_IDENTITY() ret end {5} else Select Concat('nº ',@ret) ret ",
             vbCr, vbCr, vbCr, sqlInsert, vbCr, vbCr)
        Try
            Dim cmd As New SqlCommand With {
                .CommandText = sqlComm,
                .Connection = ETL.Global.SQLConnect,
                .Transaction = Trans
            }
            Using cmd
                cmd.Parameters.AddRange(prm.ToArray)
                Dim ret As Object = cmd.ExecuteScalar
                Select Case True
                    ' Writing the new identity into RefugoNr makes later saves of this entry take
                    ' the update path.
                    Case IsNumeric(ret)
                        msg = (CInt(ret), "", "")
                        Me.Controls("RefugoNr").Text = msg.Item1
                    Case Else
                        msg = (0, "Refugo já lançado com o " & ret.ToString, "")
                End Select
            End Using

        Catch Ex As Exception
            msg = (0, "Não foi possível Inserir Refugo.", Ex.Message)
        End Try

        Return msg
    End Function

    Private Function EditForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim msg As (Integer, String, String) = (0, "", "")

        ' Two control selections are merged into one parameter list, because the batch needs
        ' @RefugoNr, @UserAlt and @Atualizado besides the edited fields.
        Dim ctrl = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-"})
        Dim ctrl1 = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", ".u+"})
        Dim prm As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctrl, prm, False)
        DBSQL.Funcs.CtrlsParameters(ctrl1, prm, False)
        Dim sqlComm As String
        Dim sqlupdate As String
        sqlupdate = "UPDate MotivoRefugo Set Refugo=@Refugo,Suspenso=@Suspenso,UserAlt=@UserAlt,Atualizado=@Atualizado Where RefugoNr=@RefugoNr"

        ' The duplicate check excludes the row being edited. @@ROWCOUNT is 0 when no row has that
        ' RefugoNr, which leads to a rollback without any message.
        sqlComm = String.Format("Declare @ret as Decimal;{0} Select @ret=RefugoNr From MotivoRefugo Where Refugo=@Refugo And Not RefugoNr=@RefugoNr{1}
 if @ret Is null begin {2}{3}{4} SELECT @@ROWCOUNT ret end {5} else Select Concat('nº ',@ret) ret ",
             vbCr, vbCr, vbCr, sqlupdate, vbCr, vbCr)
        Try
            Dim cmd As New SqlCommand With {
                .CommandText = sqlComm,
                .Connection = ETL.Global.SQLConnect,
                .Transaction = Trans
            }
            Using cmd
                cmd.Parameters.AddRange(prm.ToArray)
                Dim ret As Object = cmd.ExecuteScalar
                Select Case True
                    Case IsNumeric(ret)
                        msg = (CInt(ret), "", "")
                    Case Else
                        msg = (0, "Refugo já lançado com o " & ret.ToString, "")
                End Select
            End Using

        Catch Ex As Exception
            msg = (0, "Não foi possível Editar Refugo.", Ex.Message)
        End Try

        Return msg
    End Function
#End Region

#Region "GRID POPULATION"
    ''' <summary>
    ''' Finds the row by its RefugoNr key and copies each selected control's database value into the
    ''' column of the same name, either on a new row or on the existing one.
    ''' </summary>
    Private Sub PopGrid()
        Dim Ctrl = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})

        Dim datarow = dtDados.Rows.Find(CDec(Me.Controls("RefugoNr").Text))
        If datarow Is Nothing Then
            datarow = dtDados.NewRow
            For Each nc In Ctrl
                datarow(nc.Name) = OForm.XETag.DbValue(nc)
            Next
            dtDados.Rows.Add(datarow)
        Else
            For Each nc In Ctrl
                datarow(nc.Name) = OForm.XETag.DbValue(nc)
            Next
        End If
    End Sub
#End Region

#Region "DATAGRIDVIEW ACTIONS"
    ''' <summary>
    ''' Cancelling keeps the grid from raising its default error dialog on a bad cell value.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub

    Private Sub DG_DblClick(dgr As DataGridViewRow)
        ' The grid's "notify" attribute, a comma list, is the filter that picks which controls
        ' receive the row. Check boxes take the cell value as a Boolean, other controls take its
        ' formatted text, and focus goes to the control with the lowest TabIndex.
        Dim classNotify = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim Ctrl = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, classNotify).OrderBy(Function(X) X.TabIndex)
        For Each ctl In Ctrl
            If TypeOf ctl Is Galdenix.Check Then
                DirectCast(ctl, Galdenix.Check).Checked = CBool(dgr.Cells(ctl.Name).Value)
            Else
                ctl.Text = CStr(dgr.Cells(ctl.Name).FormattedValue)
            End If
        Next
        Ctrl.First.Focus()
    End Sub

#Region "REMOVE ROW DB and GRID"
    ''' <summary>
    ''' Runs only if Excluir is nonzero, the connection check passes and the user confirms.
    ''' DG_DblClick runs first so the RefugoNr text holds the key of the chosen row.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)

        Select Case True
            Case clsAcesso.Excluir = 0
            Case Not DBSQL.Funcs.CheckConnect()
            Case MessageBox.Show("Confirma exclusão do Refugo?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.None) = Windows.Forms.DialogResult.No
            Case Else
                DG_DblClick(dgr)
                Dim sqlParam As New List(Of SqlParameter)
                Dim sqlComm = "Delete From MotivoRefugo Where RefugoNr=@RefugoNr"

                sqlParam.Add(New SqlParameter("@RefugoNr", CDec(Me.Controls("RefugoNr").Text)))

                Dim SqlCheckCmd As New ArrayList
                ' DeleteRow receives this check query together with the delete statement. Item1 of
                ' its result is shown to the user and Item2 is logged.
                SqlCheckCmd.Add("Select Top 1 Concat('Estoque Ocorrência ',OcorrenciaNr,', contém um lançamento com este Refugo') ret From MVEstoqueItem Where RefugoNr=@RefugoNr")
                Dim Ret As (String, String) = ("", "")
                Ret = DBSQL.Funcs.DeleteRow(SqlCheckCmd, sqlComm, sqlParam)
                Select Case True
                    ' Both parts empty means the delete went through, so the row is removed from
                    ' dtDados and the inputs are reset.
                    Case Ret.Item1 & Ret.Item2 = ""

                        Dim drow = CType(dgr.DataBoundItem, DataRowView).Row
                        dtDados.Rows.Remove(drow)

                        CancelInput()
                    Case Not Ret.Item2 = ""
                        DGCodes.AGESaveLog("Motivo Refugo - RemoveRow", Ret.Item2, "")
                End Select

                If Ret.Item1 <> "" Then
                    MessageBox.Show(Ret.Item1, Me.Text, MessageBoxButtons.OK)
                    Me.ActiveControl.Focus()
                End If
        End Select
    End Sub
#End Region
#End Region

#Region "INITIALIZE GRID"
    ''' <summary>
    ''' Reloads every row, keys the table on RefugoNr and binds it to the grid. Each column then
    ''' takes visibility, format and alignment from the control of the same name. Width is the
    ''' control width plus "colw", so 120 plus "15" gives 135, and an empty "colw" adds 0.
    ''' </summary>
    Private Sub InitGrid()

        dtDados.Rows.Clear()
        Dim strsql As String = "Select Refugo,Cast(Suspenso As BIT) Suspenso,RefugoNr From MotivoRefugo Order by Refugo"
        Using da As New SqlDataAdapter(strsql, ETL.Global.SQLConnect)
            da.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = "Refugo"
        dtDados.PrimaryKey = {dtDados.Columns.Item("RefugoNr")}
        dgDados.DataSource = dtDados

        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically

        Dim classNotify = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        Dim Ctrl = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, classNotify).OrderBy(Function(X) X.TabIndex)
        For Each ctl In Ctrl
            dgDados.Columns(ctl.Name).Visible = ctl.Visible
            dgDados.Columns(ctl.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(ctl, "format")
            dgDados.Columns(ctl.Name).DefaultCellStyle.Alignment = OForm.XETag.Attribute(ctl, "cola")
            dgDados.Columns(ctl.Name).Width = ctl.Width + Val(OForm.XETag.Attribute(ctl, "colw"))
        Next
        Dim lastcol As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column fills the space left over.
        lastcol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill


    End Sub
#End Region

#Region "AUX FORMS PROCEDURES"
    Private Function FormAcessos() As Boolean
        Dim qUserApl As New QSQL.UserApl
        drAcesso = qUserApl.GetAcesso(AGEClass.APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' True only when an access row is found and its read permission is positive.
        Return Not drAcesso Is Nothing And clsAcesso.Ler > 0
    End Function

    ''' <summary>
    ''' Closes the form if access is denied or XESeletor fails. Otherwise it wires the grid, enables
    ''' GradeIns only when Gravar equals 1, and loads the data.
    ''' </summary>
    Private Sub MotRefugo_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Select Case True
            Case Not FormAcessos()
                Me.Close()
            Case Not OForm.Funcs.XESeletor(Controls, Name.ToString)
                Me.Close()
            Case Else

                dgDados = CType(Me.Controls.Find("dgdados", True).FirstOrDefault, MeGrid.Grid)
                AddHandler dgDados.DataError, AddressOf DG_DataError

                Me.Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
                InitGrid()
        End Select
    End Sub

    Private Sub MotRefugo_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Publishes this form's window handle through the DDE control and sets the toolbar buttons
        ' for this form.
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Releases the form's registration, errors, image and access object, clears the toolbar
    ''' buttons and disposes the form.
    ''' </summary>
    Private Sub MotRefugo_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Me.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' Detaches the shared validation handlers from an active TextBox and returns that control so
    ''' they can be restored. For no active control or any other type it returns Nothing.
    ''' </summary>
    Private Function CheckExitForm() As Control
        Dim retvar As Control
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType = GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                retvar = Me.ActiveControl
            Case Else

        End Select

        Return retvar
    End Function
    ''' <summary>
    ''' Exceptions from detaching the handlers are ignored, so the form always closes and the
    ''' function always returns True.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception

        End Try
        Me.Close()
        Return True
    End Function
#End Region

End Class
