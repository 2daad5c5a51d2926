''' <summary>
''' Maintains the Etiqueta table through a form bound to a grid. On load it checks the user's access
''' rights, fills dtDados and binds it to the grid. Double-clicking a row copies its cells into the
''' entry controls. Saving runs InsertForm or EditForm inside one transaction, chosen by whether
''' EtiquetaNr is empty, and PopGrid then copies the saved controls into dtDados so the grid updates
''' without a reload. Which controls take part in each statement is chosen from tag attributes read
''' through OForm.XETag, and clsAcesso's Ler, Gravar and Excluir values gate reading, saving and
''' deleting.
''' </summary>
Public Class Etiquetas
    ''' <summary>
    ''' Holds per-control error messages; ExistNoticia scans it before a save and CancelInput clears
    ''' it.
    ''' </summary>
    Private Noticia As ErrorProvider = New ErrorProvider 'crio um provedor de msg
    Private TTipForm As ToolTip
    ''' <summary>
    ''' In-memory copy of the rows shown in the grid; InitGrid sets EtiquetaNr as its primary key so
    ''' PopGrid and RemoveRow can work on single rows.
    ''' </summary>
    Private dtDados As DataTable = New DataTable()
    Private dgDados As MeGrid.Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos; its Ler, Gravar and Excluir values decide reading,
    ''' saving and deleting.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls = New AGEClass.Acessocls
    ''' <summary>
    ''' Runs before the focused control sees the key. Returning True marks the key as handled, so F1
    ''' to F11 and Alt+F4 never reach the control.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' Keys are compared as numbers, so every key from F1 to F11 is consumed, including
            ' those TeclasAcao has no case for; a key combined with Shift or Ctrl has a larger
            ' value and falls through.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(Me.Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' The search term is the form caption with spaces turned into plus signs, for
                ' example "Cadastro de Etiquetas" becomes "Cadastro+de+Etiquetas".
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                Me.CancelInput()
            Case Keys.F11
                ' F11 acts only while a debugger is attached, writing "Name,Name," into the DDE
                ' control of a new ETL.Programador.
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim f As New ETL.Programador
                    f.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub
    Private Sub Etiquetas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Access is checked first, so a user without rights never reaches the grid query;
        ' XESeletor can also stop the load.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name) Then Close() : Exit Sub
        dgDados = Me.Controls.Find("dgdados", True).FirstOrDefault()
        ' The handler is attached before InitGrid binds data, so errors raised while binding
        ' already go to DG_DataError.
        AddHandler dgDados.DataError, AddressOf DG_DataError
        ' The save button is enabled only when Gravar is exactly 1.
        Me.Controls("GradeIns").Enabled = (clsAcesso.Gravar = 1)
        InitGrid()
    End Sub
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        ' The grid's "notify" attribute lists the selectors that pick the entry controls. Each
        ' control reads the cell whose column has its own name. Check controls take the raw Value,
        ' and the rest take FormattedValue, so they show the grid's display format.
        Dim ctrlnotify = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim orctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ctrlnotify).OrderBy(Function(X) X.TabIndex)
        For Each C As Control In orctrls
            If TypeOf C Is Galdenix.Check Then
                CType(C, Galdenix.Check).Checked = dgr.Cells(C.Name).Value
            Else
                C.Text = dgr.Cells(C.Name).FormattedValue
            End If
        Next
        ' Focus goes to the picked control with the lowest TabIndex.
        orctrls.First().Focus()

    End Sub
    Private Sub RemoveRow(dgr As DataGridViewRow)
        ' With no delete right or no connection, the method returns without any message.
        If clsAcesso.Excluir = 0 Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        If MessageBox.Show("Confirma exclusão da Etiqueta?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.None) = DialogResult.No Then Exit Sub
        ' Copies the row into the controls so the EtiquetaNr text box holds the key used by the
        ' delete parameter.
        DG_DblClick(dgr)
        Dim strd As String = "Delete From Etiqueta Where EtiquetaNr=@EtiquetaNr"
        Dim sd1 As List(Of SqlClient.SqlParameter) = New List(Of SqlClient.SqlParameter)
        sd1.Add(New SqlClient.SqlParameter("@EtiquetaNr", CDec(Me.Controls("EtiquetaNr").Text)))
        Dim AryQueries As ArrayList = New ArrayList()
        ' Returns text naming the first product Codigo that uses this label. It goes to DeleteRow
        ' with the delete statement and the same @EtiquetaNr parameter.
        AryQueries.Add("Select Top 1 Concat('Codigo ',Codigo,', contém esta Linha') ret From ProdutoETQ ETQ Inner Join Produto PD on PD.ProdutoNr=ETQ.ProdutoNr Where EtiquetaNr=@EtiquetaNr")
        Dim del As (String, String) = ("", "")
        del = DBSQL.Funcs.DeleteRow(AryQueries, strd, sd1)
        Dim msg = del.Item1 & del.Item2
        ' Only when both parts are empty is the row removed from dtDados, through its bound
        ' DataRowView, which also drops it from the grid. Item2 is written to the log, and Item1
        ' is shown to the user.
        If msg = "" Then
            Dim dr = CType(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(dr)
            Me.CancelInput()
        Else
            If del.Item2 <> "" Then DGCodes.AGESaveLog("Etiquetas - RemoveRow", del.Item2, "")
        End If
        If del.Item1 <> "" Then
            MessageBox.Show(del.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.ActiveControl.Focus()
        End If
    End Sub
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Cancelling every data error keeps bad cell values from stopping the grid.
        e.Cancel = True
    End Sub
    Private Sub CancelInput()
        ' The active text box's validation handlers are removed while LoadMoment runs on the form
        ' and are attached again afterwards. Focus then goes to the last visible, enabled tab-stop
        ' TextBox among the form's direct controls.
        Dim ActCont = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If ActCont IsNot Nothing Then
            RestoreTextValidating(ActCont)
        End If
        Me.Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
    End Sub
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        ' The match is on the exact type, so a control derived from TextBox returns Nothing. A
        ' caller that gets a control back must reattach the handlers, as CancelInput does through
        ' RestoreTextValidating.
        Select Case Me.ActiveControl.GetType()
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
            Case Else
                Return Nothing
        End Select
    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    Private Function FormAcessos() As Boolean
        Dim UserAcesso As QSQL.UserApl = New QSQL.UserApl
        drAcesso = UserAcesso.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' Access needs both a returned row and Ler above zero; the plain And evaluates both sides.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    Private Function InsertForm(Trans As SqlClient.SqlTransaction) As (Integer, String, String)
        Dim Ret As (Retorno As Integer, MsgTela As String, MsgSql As String) = (0, "", "")
        ' Controls matching ".tb+" and "u-" are inserted. AliasIns gives each control's column,
        ' and the control name becomes the parameter name, so controls Etiqueta and Obs give
        ' "Insert Into Etiqueta(<alias>,<alias>) Values(@Etiqueta,@Obs)".
        Dim orctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u-"})
        Dim SQLParam As List(Of SqlClient.SqlParameter) = New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(orctrls, SQLParam, False)
        Dim FI = "Insert Into Etiqueta("
        Dim FV = ") Values("
        For Each cn As Control In orctrls
            FI &= OForm.XETag.AliasIns(cn) & ","
            FV &= "@" & cn.Name & ","
        Next
        FI = FI.TrimEnd(",")
        FV = FV.TrimEnd(",") & ")"

        ' One batch first looks for a row with the same Etiqueta text. If there is none, it
        ' inserts and returns SCOPE_IDENTITY(), which is numeric. Otherwise it returns text such
        ' as "Etiqueta 12". The batch needs an @Etiqueta parameter among the selected controls.
        Dim SQLCmd As String = "Declare @ret as Decimal;" & vbCr
        SQLCmd &= "Select @ret=EtiquetaNr From Etiqueta Where Etiqueta=@Etiqueta " & vbCr
        SQLCmd &= "if @ret Is null begin " & vbCr & FI & FV & vbCr
        SQLCmd &= "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        SQLCmd &= " else Select Concat('Etiqueta ',@ret) ret "

        Try
            Using SqlComm As New SqlClient.SqlCommand With {.CommandText = SQLCmd, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                SqlComm.Parameters.AddRange(SQLParam.ToArray)
                Dim retorno = SqlComm.ExecuteScalar
                ' A numeric result is the new key. Writing it into EtiquetaNr lets PopGrid add the
                ' grid row under that key. The text result fails IsNumeric and becomes the
                ' duplicate message.
                If IsNumeric(retorno) Then
                    Ret.Retorno = retorno
                    Me.Controls("EtiquetaNr").Text = Ret.Retorno
                Else
                    Ret.MsgTela = "Etiqueta já cadastrada."
                End If
            End Using
        Catch ex As Exception
            ' A zero Retorno makes InsertGrid roll back; MsgSql goes to the log.
            Ret.Retorno = 0
            Ret.MsgTela = "Não foi possível Inserir Etiqueta."
            Ret.MsgSql = ex.Message
        End Try

        Return Ret
    End Function
    Private Function EditForm(Trans As SqlClient.SqlTransaction) As (Integer, String, String)
        Dim Ret As (Retorno As Integer, MsgTela As String, MsgSql As String) = (0, "", "")
        ' Controls matching ".tb-" build the Where key, and controls matching ".tb+" and "u+"
        ' build the Set list; both feed one parameter list.
        Dim linskey = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-"})
        Dim updctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u+"})
        Dim SQLParam As List(Of SqlClient.SqlParameter) = New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(linskey, SQLParam, False)
        DBSQL.Funcs.CtrlsParameters(updctrls, SQLParam, False)

        Dim FU = "UPDate Etiqueta Set "
        Dim FW = " Where "
        For Each Cn As Control In updctrls
            FU &= OForm.XETag.AliasIns(Cn) & "=@" & Cn.Name & ","
        Next
        For Each Cn As Control In linskey
            FW &= OForm.XETag.AliasIns(Cn) & "=@" & Cn.Name & " And "
        Next
        FU = FU.TrimEnd(",")
        ' Cuts the trailing " And " (5 characters), so " Where EtiquetaNr=@EtiquetaNr And " ends
        ' as " Where EtiquetaNr=@EtiquetaNr".
        FW = FW.Substring(0, FW.Length - " And ".Length)

        Dim SQLCmd As String = "Declare @ret as Decimal;" & vbCr
        ' The duplicate check leaves out the row being edited, so keeping its own name is allowed.
        ' @@ROWCOUNT returns the updated row count, and 0 leaves Retorno at 0 with no message,
        ' which leads to a rollback.
        SQLCmd &= "Select @ret=EtiquetaNr From Etiqueta Where Etiqueta=@Etiqueta And Not EtiquetaNr=@EtiquetaNr " & vbCr
        SQLCmd &= "if @ret Is null begin " & vbCr & FU & FW & vbCr
        SQLCmd &= "  SELECT @@ROWCOUNT ret end " & vbCr
        SQLCmd &= " else Select Concat('" & "nº " & "',@ret) ret "

        Try
            Using SqlComm As New SqlClient.SqlCommand With {.CommandText = SQLCmd, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                SqlComm.Parameters.AddRange(SQLParam.ToArray)
                Dim retorno = SqlComm.ExecuteScalar
                If IsNumeric(retorno) Then
                    Ret.Retorno = retorno
                Else
                    Ret.MsgTela = "Etiqueta já cadastrada"
                End If
            End Using
        Catch ex As Exception
            Ret.Retorno = 0
            Ret.MsgTela = "Não foi possível Editar Etiqueta."
            Ret.MsgSql = ex.Message
        End Try
        Return Ret
    End Function
    Private Sub PopGrid()
        ' Find relies on the primary key set in InitGrid. A key that was just inserted is not
        ' found, so a new row is added; an edited key is found and its columns are overwritten.
        ' Empty text is stored as DBNull, and other text is converted by DbValue.
        Dim orctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim drw = dtDados.Rows.Find(New Object() {CInt(Me.Controls("EtiquetaNr").Text)})
        If drw Is Nothing Then
            Dim dtrw As DataRow = dtDados.NewRow()
            For Each C As Control In orctrls
                If TypeOf C Is Galdenix.Check Then
                    dtrw(C.Name) = CType(C, Galdenix.Check).Checked
                Else
                    If C.Text <> "" Then
                        dtrw(C.Name) = OForm.XETag.DbValue(C)
                    Else
                        dtrw(C.Name) = DBNull.Value
                    End If
                End If
            Next
            dtDados.Rows.Add(dtrw)
        Else
            For Each C As Control In orctrls
                If TypeOf C Is Galdenix.Check Then
                    drw(C.Name) = CType(C, Galdenix.Check).Checked
                Else
                    If C.Text <> "" Then
                        drw(C.Name) = OForm.XETag.DbValue(C)
                    Else
                        drw(C.Name) = DBNull.Value
                    End If
                End If
            Next
        End If
    End Sub
    Private Sub SetUSer()
        Dim arr = {"UserCad", "UserAlt"}
        For Each user In arr
            ' Both user controls get the current user key as their "defaultvalue" attribute. The
            ' timestamps use day/month/year with milliseconds.
            OForm.XETag.SetAttribute(Me.Controls(user), "defaultvalue", ETL.[Global].keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim InsForm As (Retorno As Integer, MsgTela As String, MsgSql As String) = (0, "", "")
        ' SetUSer runs before validation, and validation runs before the transaction opens, so a
        ' failed check returns False without touching the database.
        SetUSer()
        If Not VDDataEntry() Then Return False
        Using Trans = ETL.[Global].SQLConnect.BeginTransaction
            ' An empty EtiquetaNr means a new label, and any other value means an update of that
            ' key.
            If Me.Controls("EtiquetaNr").Text = "" Then
                InsForm = InsertForm(Trans)
            Else
                InsForm = EditForm(Trans)
            End If
            Try
                ' Commits only on a positive result. A commit or rollback failure resets the
                ' result to 0 with a connection message.
                If InsForm.Item1 > 0 Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If
            Catch ex As Exception
                InsForm.Item1 = 0
                InsForm.Item2 = "Erro - Conexão Banco de Dados."
                InsForm.Item3 = ex.Message()
                Trans.Dispose()
            End Try
        End Using

        If InsForm.Item2 <> "" Then MessageBox.Show(InsForm.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        ' Item3 is logged together with the screen message Item2.
        If InsForm.Item3 <> "" Then DGCodes.AGESaveLog(Me.Name & "-InsertGrid", InsForm.Item2, InsForm.Item3)
        ' PopGrid reads the controls, so it runs before CancelInput calls LoadMoment. The function
        ' returns True even when the save failed; False comes only from validation.
        If InsForm.Item1 > 0 Then
            PopGrid()
            Me.CancelInput()
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function
    Private Function VDActiveControl() As Boolean
        Dim ret As Boolean = True
        ' No active control, or one that is not a TextBox, counts as valid. A failing text box
        ' gets back its "tag" attribute value, and a passing one has its error cleared.
        If Me.ActiveControl Is Nothing Then
        ElseIf Me.ActiveControl.GetType = GetType(TextBox) Then
            ret = OForm.Funcs.VDActiveControl(Me.ActiveControl)
            If ret Then
                Noticia.SetError(Me.ActiveControl, "")
            Else
                Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
            End If
        End If
        Return ret
    End Function
    Private Function VDDataEntry() As Boolean
        Dim Execute As Boolean = False
        ' The checks run in order and stop at the first failure: connection, active control, empty
        ' required fields, then pending errors.
        If True = Not DBSQL.Funcs.CheckConnect() Then
        ElseIf True = Not VDActiveControl() Then
        ElseIf True = ExistNullValue() Then
        ElseIf True = ExistNoticia() Then
        Else
            Execute = True
        End If
        Return Execute
    End Function
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' Takes the first TextBox or Label found by ControlsEntry that has an error, shows the
        ' error under the control's caption, and focuses it only if it is a TextBox.
        Dim sender = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(
                            Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim temnoticia As Boolean = sender IsNot Nothing
        If temnoticia And showmsg Then
            MessageBox.Show(Noticia.GetError(sender), OForm.XETag.Caption(sender), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf sender Is TextBox Then
                FocusControl(sender)
            End If
        End If
        Return temnoticia
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' ",3,2" supplies defaults. An empty "error" attribute gives "3,2", which is MiddleRight
        ' alignment with padding 2. An attribute of "1,4" gives "1,4,3,2", so alignment 1 and
        ' padding 4 are used.
        Dim tag = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim notif = tag.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(notif(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(notif(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    Private Function ExistNullValue() As Boolean
        Dim temlinvazia As Boolean = False
        ' Picks text boxes whose "nullvalue" selection matches "0" and reports the first empty
        ' one.
        Dim sender As TextBox = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).
            Where(Function(X) X.Text = "").FirstOrDefault()
        temlinvazia = (sender IsNot Nothing)
        If temlinvazia Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(sender), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(sender)
        End If
        Return temlinvazia
    End Function
    Private Sub FocusControl(sender As Control)
        ' A TextBox also has to be editable. When the control cannot take focus, the sibling named
        ' by its "focusfound" attribute in the same parent gets focus, if that sibling is visible
        ' and enabled.
        Dim istx As Boolean = (sender.GetType Is GetType(TextBox))
        Select Case True
            Case istx And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not istx And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim focusnext = OForm.XETag.Attribute(sender, "focusfound")

                'Verifica se existe atributo no próximo controle
                If focusnext <> "" Then
                    Dim nextctrl = sender.Parent.Controls(focusnext)
                    If nextctrl.Visible And nextctrl.Enabled Then
                        nextctrl.Focus()
                    End If
                End If
        End Select
    End Sub
    Private Sub InitGrid()
        ' Clearing first keeps a repeated call from duplicating rows.
        dtDados.Rows.Clear()
        Dim ctrlnotify = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        Dim orctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ctrlnotify).OrderBy(Function(X) X.TabIndex)
        Dim ctrlorder = orctrls.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim ctrlkey = orctrls.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault
        Dim sql = "Select "
        ' Check columns are cast to BIT so they fill as booleans. For example, EtiquetaNr,
        ' Etiqueta and a check Ativo give "Select EtiquetaNr,Etiqueta,Cast(Ativo As BIT) Ativo".
        ' The table comes from the grid's "insert" attribute, and the sort column is the control
        ' tagged ".order.".
        For Each C As Control In orctrls
            If TypeOf C Is Galdenix.Check Then
                sql &= "Cast(" & C.Name & " As BIT) " & C.Name & ","
            Else
                sql &= C.Name & ","
            End If
        Next
        sql = sql.TrimEnd(",", vbNullChar) & " From " & OForm.XETag.Attribute(dgDados, "insert") & " Order By " & ctrlorder.Name
        Using AgeDA As New SqlClient.SqlDataAdapter(sql, ETL.[Global].SQLConnect)
            AgeDA.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = ctrlorder.Name
        dtDados.PrimaryKey = {dtDados.Columns("EtiquetaNr")}
        dgDados.DataSource = dtDados
        ' Cells cannot be edited in place; changes go through the entry controls and InsertGrid.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each C As Control In orctrls
            ' Each column copies its control's visibility, takes its format from "format" and its
            ' alignment from "cola", and has width equal to the control width plus "colw". Val
            ' gives 0 for an empty attribute, and "30" on a 120-pixel control gives 150.
            dgDados.Columns(C.Name).Visible = C.Visible
            dgDados.Columns(C.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(C, "format")
            dgDados.Columns(C.Name).DefaultCellStyle.Alignment = CInt(OForm.XETag.Attribute(C, "cola"))
            dgDados.Columns(C.Name).Width = C.Width + Val(OForm.XETag.Attribute(C, "colw"))
        Next
        Dim lastcol = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column fills the grid's remaining width.
        lastcol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            ' Only detaches the active text box's validation handlers before closing; any error
            ' doing so is ignored.
            Dim contig = CheckExitForm()
        Catch ex As Exception

        End Try
        Me.Close()
        Return True
    End Function
    Private Sub Etiquetas_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
        ' Any nonzero Gravar enables the button here, while Load needs exactly 1.
        Me.Controls("GradeIns").Enabled = Math.Abs(clsAcesso.Gravar)
    End Sub
    Private Sub Etiquetas_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Removes the form's query entry, clears errors and the access object, and resets the menu
        ' buttons before OForm.Funcs.ExitForm runs.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
End Class
