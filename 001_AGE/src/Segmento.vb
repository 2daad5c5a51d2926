' Windows form that maintains rows of the Segmento table: it checks the user's permissions on
' load, fills a grid from a SELECT built from the controls named in the grid's notify tag, and
' lets the user load a grid row into the input controls, save it as an insert or update, or delete
' it. Saving runs through InsertGrid: SetUSer stamps user and time fields, VDDataEntry validates,
' InsertForm or EditForm runs inside one transaction, and only a positive result commits, after
' which PopGrid mirrors the values into dtDados and CancelInput resets the inputs. Results travel
' as tuples of (value, user message, log detail). dtDados, the Noticia error provider and the
' clsAcesso flags are shared by these paths, and InitGrid must have set dtDados' primary key
' before PopGrid or RemoveRow use it.
Imports AGEDeclares
Imports DBSQL
Imports System.Data.SqlClient
Public Class Segmento
    ''' <summary>
    ''' Holds per-control validation messages; ExistNoticia reads them before a save and CancelInput
    ''' clears them.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' Grid data source; InitGrid sets its primary key to the key column, which PopGrid's Rows.Find
    ''' depends on.
    ''' </summary>
    Private dtDados As New DataTable
    Private dgDados As MeGrid.Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission flags filled by GetAcesso in FormAcessos: Ler gates opening the form, Gravar the
    ''' insert button, Excluir deletion.
    ''' </summary>
    Private clsAcesso As New AGEClass.Acessocls
    ''' <summary>
    ''' F1 is 112 and F11 is 122, so plain function keys take the first case, even those TeclasAcao
    ''' ignores. Alt+F4 is 115 plus the Alt flag 262144, which is above the range and reaches the
    ''' second case. Returning True keeps the key from the focused control.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Select Case True
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.F4 + Keys.Alt
                MeClose(Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' F1 opens a help search in the default browser using the form title with spaces turned into
    ''' plus signs, F3 discards the current input, and F11 acts only while a debugger is attached.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Dim s As String = Replace(Text, " ", "+")
                System.Diagnostics.Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & s)
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim f As New ETL.Programador
                    f.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Each failed check closes the form and exits at once, so later steps never run against a
    ''' closing form.
    ''' </summary>
    Private Sub Segmento_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Controls, Name) Then Close() : Exit Sub

        ' Find searches nested containers, so the grid may sit inside a panel.
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError

        ' Enabled only when Gravar is exactly 1, not merely positive.
        Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
        InitGrid()
    End Sub
    ''' <summary>
    ''' Copies a grid row into the input controls named in the grid's notify tag, in TabIndex order;
    ''' each control's Name must match a grid column. Check controls get the raw value, others the
    ''' formatted text, so display formats carry over to the inputs.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim Notificador() As String = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim ctl = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, Notificador).OrderBy(Function(X) X.TabIndex)
        For Each ct In ctl
            If TypeOf ct Is Galdenix.Check Then
                DirectCast(ct, Galdenix.Check).Checked = dgr.Cells(ct.Name).Value
            Else
                ct.Text = dgr.Cells(ct.Name).FormattedValue
            End If
        Next
        ctl.First.Focus()
    End Sub
    ''' <summary>
    ''' Needs the Excluir permission, a live connection and user confirmation. DG_DblClick runs
    ''' first so the SegmentoNr box holds the chosen row's key, which feeds the delete parameter.
    ''' DeleteRow's first result is shown to the user and the second is logged, and only when both
    ''' are empty is the row dropped from dtDados.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)
        If clsAcesso.Excluir = 0 Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub

        If MessageBox.Show("Confirma exclusão do Segmento?", Text, MessageBoxButtons.YesNo) = DialogResult.No Then Exit Sub
        DG_DblClick(dgr)

        Dim Sql As String = "Delete From Segmento Where SegmentoNr=@SegmentoNr"
        Dim prms As New List(Of SqlParameter)
        prms.Add(New SqlParameter("@SegmentoNr", CDec(Controls("SegmentoNr").Text)))

        Dim fKs As New ArrayList
        ' Each entry is a query sharing @SegmentoNr that yields a message naming a Colaborador
        ' still pointing to this segment; it is passed with the delete to DeleteRow.
        fKs.Add("Select Top 1 Concat('Colaborador Nº ',ColaboradorNr,', contém este Segmento') ret From Colaborador Where SegmentoNr=@SegmentoNr")

        Dim ret As (String, String) = ("", "")
        ret = DBSQL.Funcs.DeleteRow(fKs, Sql, prms)
        ' The concatenation is empty only when both parts are empty.
        If ret.Item1 & ret.Item2 = "" Then
            Dim row As DataRow = DirectCast(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(row)
            CancelInput()
        Else
            If Not ret.Item2 = "" Then DGCodes.AGESaveLog("Linha - RemoveRow", ret.Item2, "")
        End If
        If ret.Item1 <> "" Then
            MessageBox.Show(ret.Item1, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            ActiveControl.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Cancels the grid's data errors for bad cell values instead of letting them surface.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' The active textbox loses its validation handlers while LoadMoment resets the form, so the
    ''' reset does not trigger validation of stale input. They are then reattached, and focus goes
    ''' to the last visible, enabled, tab-stop textbox.
    ''' </summary>
    Private Sub CancelInput()
        Dim ct As Control = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If ct IsNot Nothing Then RestoreTextValidating(ct)

        Controls.OfType(Of TextBox).Where(Function(c) c.Visible And c.Enabled And c.TabStop).LastOrDefault.Focus()
    End Sub
    ''' <summary>
    ''' Uses exact type equality, so only a plain TextBox (not a subclass) has its handlers removed
    ''' and is returned for RestoreTextValidating.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing

        Select Case ActiveControl.GetType()
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl
            Case Else
                Return Nothing
        End Select
    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    ''' <summary>
    ''' GetAcesso fills clsAcesso and returns a row; access needs both a row and Ler above 0.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim QSQL As New QSQL.UserApl
        drAcesso = QSQL.GetAcesso(AGEClass.APLcls.APLNr, Name, CInt(EPC.UserNr), clsAcesso)

        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    ''' <summary>
    ''' Builds the INSERT column list from AliasIns and parameters named after the controls. The
    ''' batch first looks for an existing row with the same Segmento. If there is none, it inserts
    ''' and returns SCOPE_IDENTITY, and that numeric key is written into SegmentoNr for PopGrid. If
    ''' there is one, it returns text such as 'nº 7', which becomes "Segmento já cadastrado com o nº
    ''' 7" with Item1 left at 0, so the caller rolls back.
    ''' </summary>
    Private Function InsertForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim ret As (Integer, String, String) = (0, "", "")

        Dim ctl = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+", "u-"})
        Dim prms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctl, prms, False)

        Dim Fds As String = "Insert Into Segmento("
        Dim vls As String = ") Values("
        For Each ct In ctl
            Fds &= OForm.XETag.AliasIns(ct) & ","
            vls &= "@" & ct.Name & ","
        Next
        Fds = Fds.TrimEnd(",")
        vls = vls.TrimEnd(",") & ")"

        ' The duplicate check needs an @Segmento parameter, so a control named Segmento must be
        ' among the selected controls.
        Dim Sql As String = "Declare @ret as Decimal;" & vbCr
        Sql &= "Select @ret=SegmentoNr From Segmento Where Segmento=@Segmento " & vbCr
        Sql &= "if @ret Is null begin " & vbCr
        Sql &= Fds & vls & vbCr
        Sql &= "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        Sql &= " else Select Concat('nº ',@ret) ret "

        Try
            Using cmd As New SqlCommand
                cmd.CommandText = Sql
                cmd.Connection = ETL.Global.SQLConnect
                cmd.Transaction = Trans
                cmd.Parameters.AddRange(prms.ToArray)
                Dim xRet As Object = cmd.ExecuteScalar()
                Select Case True
                    Case IsNumeric(xRet)
                        ret.Item1 = xRet
                        Controls("SegmentoNr").Text = ret.Item1
                    Case Else
                        ret.Item2 = "Segmento já cadastrado com o " & xRet.ToString()
                End Select
            End Using

        Catch ex As Exception
            ' Exceptions leave Item1 at 0 for a rollback and put the exception text in Item3 for
            ' the log.
            ret.Item1 = 0
            ret.Item2 = "Não foi possível Inserir Segmento."
            ret.Item3 = ex.Message
        End Try

        Return ret
    End Function
    Private Function EditForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim ret As (Integer, String, String) = (0, "", "")

        Dim ctlw = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-"})   'Tem Delimitador Where não Edita

        Dim ctl = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+", "u+"})
        Dim prms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctlw, prms, False)
        DBSQL.Funcs.CtrlsParameters(ctl, prms, False)

        Dim Sql As String = "UPDate Segmento Set "
        For Each ct In ctl
            Sql &= OForm.XETag.AliasIns(ct) & "=@" & ct.Name & ","
        Next
        Dim vla As String = " Where "
        For Each ct In ctlw  'Where primária
            vla &= OForm.XETag.AliasIns(ct) & "=@" & ct.Name & " And "
        Next
        Sql = Sql.TrimEnd(",")
        ' Drops the trailing " And " (5 characters): " Where SegmentoNr=@SegmentoNr And " becomes
        ' " Where SegmentoNr=@SegmentoNr".
        vla = vla.Substring(0, vla.Length - " And ".Length)

        Sql &= vla
        ' vla is reused to hold the whole batch, with the UPDATE nested inside the if block.
        vla = "Declare @ret as Decimal;" & vbCr
        vla &= "Select @ret=SegmentoNr From Segmento Where Segmento=@Segmento And Not SegmentoNr=@SegmentoNr " & vbCr
        vla &= "if @ret Is null begin " & vbCr
        vla &= Sql & vbCr
        vla &= "  SELECT @@ROWCOUNT ret end " & vbCr
        vla &= " else Select Concat('nº ',@ret) ret "

        Try
            Using cmd As New SqlCommand
                cmd.CommandText = vla
                cmd.Connection = ETL.Global.SQLConnect
                cmd.Transaction = Trans
                cmd.Parameters.AddRange(prms.ToArray)

                Dim xRet As Object = cmd.ExecuteScalar()
                Select Case True
                    Case IsNumeric(xRet)
                        ret.Item1 = xRet
                    Case Else
                        ret.Item2 = "Segmento já cadastrado com o " & xRet.ToString()
                End Select
            End Using

        Catch ex As Exception
            ret.Item1 = 0
            ret.Item2 = "Não foi possível editar Segmento."
            ret.Item3 = ex.Message
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Updates dtDados in place instead of reloading from the database. It finds the row by
    ''' SegmentoNr and adds a new row when none exists, as after an insert. New rows take XETag.Text
    ''' while existing rows take XETag.DbValue, and empty text is stored as DBNull.
    ''' </summary>
    Private Sub PopGrid()
        Dim ctl = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim row As DataRow = dtDados.Rows.Find(CInt(Controls("SegmentoNr").Text))
        If row Is Nothing Then
            row = dtDados.NewRow
            For Each ct In ctl
                If TypeOf ct Is Galdenix.Check Then
                    row(ct.Name) = DirectCast(ct, Galdenix.Check).Checked
                Else
                    If ct.Text <> "" Then
                        row(ct.Name) = OForm.XETag.Text(ct)
                    Else
                        row(ct.Name) = DBNull.Value
                    End If
                End If
            Next
            dtDados.Rows.Add(row)
        Else
            For Each ct In ctl
                If TypeOf ct Is Galdenix.Check Then
                    row(ct.Name) = DirectCast(ct, Galdenix.Check).Checked
                Else
                    If ct.Text <> "" Then
                        row(ct.Name) = OForm.XETag.DbValue(ct)
                    Else
                        row(ct.Name) = DBNull.Value
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Runs before validation for both insert and edit. It sets the current user as the default of
    ''' UserCad and UserAlt and stamps both time fields with milliseconds.
    ''' </summary>
    Private Sub SetUSer()
        Dim ctl() = {"UserCad", "UserAlt"}    'mínimo por tabela
        For Each s In ctl
            OForm.XETag.SetAttribute(Controls(s), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next

        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' Returns False only when validation fails; a failed save still returns True after showing its
    ''' message. An empty SegmentoNr means a new row, and any other value means an edit.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor

        Dim ret As (Integer, String, String) = (0, "", "")
        SetUSer()

        Select Case True
            Case Not VDDataEntry()
                Return False
            Case Else
                Using Trans = ETL.Global.SQLConnect.BeginTransaction
                    Select Case True
                        Case Controls("SegmentoNr").Text = ""
                            ret = InsertForm(Trans)
                        Case Else
                            ret = EditForm(Trans)
                    End Select

                    Try
                        Select Case True
                            Case ret.Item1 > 0
                                Trans.Commit()
                            Case Else
                                Trans.Rollback()
                        End Select
                    Catch ex As Exception
                        ret.Item1 = 0
                        ret.Item2 = "Erro - Conexão Banco de Dados."
                        ret.Item3 = ex.Message
                        Trans.Dispose()
                    End Try
                End Using
        End Select

        If ret.Item2 <> "" Then MessageBox.Show(ret.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        ' Item3 is filled only by exceptions, so only those failures are logged, together with the
        ' user message.
        If ret.Item3 <> "" Then DGCodes.AGESaveLog(Name & "-InsertGrid", ret.Item2, ret.Item3)
        ' Only a successful save refreshes the grid and clears the inputs; on failure the entries
        ' stay for correction.
        If ret.Item1 > 0 Then PopGrid() : CancelInput()

        Cursor.Current = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' Passes when nothing has focus or the focus is not a plain TextBox. A textbox that fails
    ''' validation gets its text restored from its "tag" attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ret As Boolean = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType() Is GetType(TextBox)
                ret = OForm.Funcs.VDActiveControl(ActiveControl)
                If ret Then Noticia.SetError(ActiveControl, "") Else ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
            Case Else
        End Select

        Return ret
    End Function
    ''' <summary>
    ''' Select Case True stops at the first true case, so the checks and their message boxes run in
    ''' order, and ret is True only when all of them pass.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim ret As Boolean = False

        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else
                ret = True
        End Select

        Return ret
    End Function
    ''' <summary>
    ''' Looks for the first TextBox or Label entry with a pending Noticia message, shows it under
    ''' the control's caption, and moves focus only when the control is a textbox.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim ct As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim ret As Boolean = ct IsNot Nothing
        If ret And showmsg Then
            MessageBox.Show(Noticia.GetError(ct), OForm.XETag.Caption(ct), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf ct Is TextBox Then FocusControl(ct)
        End If

        Return ret
    End Function
    ''' <summary>
    ''' The "error" attribute supplies alignment and padding, with ",3,2" appended as defaults. An
    ''' empty attribute gives "3,2", meaning MiddleRight with 2 pixels of padding, while "1,4" gives
    ''' "1,4,3,2", so only 1 and 4 are used.
    ''' </summary>
    Private Sub ShowNoticia(sender As Object, msg As Object)
        Dim s As String = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim p() As String = s.TrimStart(",").Split(",")

        Noticia.SetIconAlignment(sender, Convert.ToInt32(p(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(p(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    ''' <summary>
    ''' Among the textboxes selected by their nullvalue attribute against "0", the first empty one
    ''' blocks the save and receives focus.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim ret As Boolean = False
        Dim ctl As TextBox = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault
        ret = ctl IsNot Nothing
        If ret Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(ctl), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(ctl)
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Focuses the control only when it can accept focus, and read-only textboxes are excluded.
    ''' Otherwise focus moves to the sibling named in its "focusfound" attribute, if that sibling is
    ''' visible and enabled.
    ''' </summary>
    Private Sub FocusControl(sender As Control)

        Dim isText As Boolean = sender.GetType() Is GetType(TextBox)
        Select Case True
            Case isText And sender.Visible And sender.Enabled AndAlso Not DirectCast(sender, TextBox).ReadOnly 'forms
                sender.Focus()
            Case Not isText And sender.Visible And sender.Enabled    'grid
                sender.Focus()
            Case Else   'Evita Excessão
                Dim focusNext As String = OForm.XETag.Attribute(sender, "focusfound")
                If focusNext <> "" Then
                    Dim ds As Control = sender.Parent.Controls(focusNext)
                    If ds.Visible And ds.Enabled Then ds.Focus()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Requires one control whose notify tag contains .order. to supply the sort column and one
    ''' containing .key. to supply the primary key. The table name comes from the grid's own insert
    ''' attribute.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()
        'começar o Forms zerado para evitar erros de viradas de telas 
        Dim Notificador() As String = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        Dim ctl = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, Notificador).OrderBy(Function(X) X.TabIndex)
        Dim rowOrd = ctl.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order."))
        Dim ctOrd As Control = rowOrd.FirstOrDefault
        Dim rowKey = ctl.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key."))
        Dim ctKey As Control = rowKey.FirstOrDefault

        Dim SelectFill As String = "Select "
        For Each ct In ctl
            If TypeOf ct Is Galdenix.Check Then
                ' Casting to BIT makes the column boolean, matching the Checked values that
                ' DG_DblClick and PopGrid exchange.
                SelectFill &= "Cast(" & ct.Name & " As BIT) " & ct.Name & ","
            Else
                SelectFill &= ct.Name & ","
            End If
        Next
        ' Removes the trailing comma and any null characters.
        SelectFill = SelectFill.TrimEnd(","c, ChrW(0))
        SelectFill &= " From " & OForm.XETag.Attribute(dgDados, "insert") & " Order By " & ctOrd.Name

        Using da As SqlDataAdapter = New SqlDataAdapter(SelectFill, ETL.Global.SQLConnect)
            da.Fill(dtDados)
        End Using

        ' The sort keeps rows added later by PopGrid in order.
        dtDados.DefaultView.Sort = ctOrd.Name
        Dim idx(0) As DataColumn
        idx(0) = dtDados.Columns(ctKey.Name)
        dtDados.PrimaryKey = idx

        dgDados.DataSource = dtDados
        ' Cells cannot be typed into; changes go through the input controls and InsertGrid.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each ColHead In ctl
            dgDados.Columns(ColHead.Name).Visible = ColHead.Visible
            dgDados.Columns(ColHead.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(ColHead, "format")
            dgDados.Columns(ColHead.Name).DefaultCellStyle.Alignment = CInt(OForm.XETag.Attribute(ColHead, "cola"))
            ' Val of an empty colw attribute is 0, so the column then matches the control's width.
            dgDados.Columns(ColHead.Name).Width = ColHead.Width + Val(OForm.XETag.Attribute(ColHead, "colw"))
        Next
        Dim vc As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        vc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
    ''' <summary>
    ''' Detaching the active textbox's validation handlers lets the form close without validating
    ''' pending input; errors here are ignored so closing always proceeds.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception

        End Try
        Close()
        Return True
    End Function
    Private Sub Segmento_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' The window handle is published to the main window on every activation; FormClosed later
        ' resets the menu buttons to zero.
        AGEMDI.DDE.Text = CInt(Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    Private Sub Segmento_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Dispose()
        OForm.Funcs.ExitForm()
    End Sub
End Class
