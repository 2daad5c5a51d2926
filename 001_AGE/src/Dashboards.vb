' Lists the rows of the Dashboard table in a grid and lets the user insert, edit or delete them
' through input controls on the form. On load, access is checked through FormAcessos and
' Funcs.XESeletor. InitGrid then builds a SELECT from the controls tagged "insert" and fills
' dtDados, the table behind dgDados. Saving goes through InsertGrid: SetUSer stamps user and time,
' VDDataEntry validates, and InsertForm or EditForm runs in one transaction. On success, PopGrid
' copies the control values into dtDados and CancelInput resets the form. DG_DblClick moves a grid
' row back into the controls, and RemoveRow relies on it to learn the row's key.
Imports Galdenix
Imports AGEClass
Imports ETL
Imports System.Data.SqlClient
Imports MeGrid
Imports OForm

Public Class Dashboards
    ''' <summary>
    ''' Holds per-control validation messages; ExistNoticia scans it before a save and CancelInput
    ''' clears it.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' dtDados is the only table bound to the grid; InitGrid gives it DashboardNr as primary key so
    ''' PopGrid can use Rows.Find and RemoveRow can drop a row from it.
    ''' </summary>
    Private dtDados As New DataTable, dgDados As Grid, drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos; its Ler, Gravar and Excluir values gate opening, saving
    ''' and deleting.
    ''' </summary>
    Private clsAcesso As New Acessocls

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Select Case True
            ' Any modifier raises the value above this range, so only plain F1 to F11 land here.
            ' These keys are swallowed even when TeclasAcao has no case for them.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            ' Alt+F4 goes through MeClose so the focused TextBox loses its validation handlers
            ' before the form closes.
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(CType(Controls("MeClose"), Galdenix.Button))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' F1 passes the form caption with spaces turned into '+' as a search term, so "Cadastro
    ''' Dashboards" becomes "Cadastro+Dashboards". F11 does something only while a debugger is
    ''' attached, writing the form name twice, comma-separated, into the DDE control of a new
    ''' ETL.Programador.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim prog As New ETL.Programador
                    prog.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub

    Private Sub Dashboards_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The access check runs before anything else, and each early exit returns before dgDados
        ' is assigned or the grid is loaded.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If
        If Not Funcs.XESeletor(Me.Controls, Me.Name) Then
            Me.Close()
            Exit Sub
        End If

        ' The search is recursive, so the grid may sit inside a container; the form must hold a
        ' control named dgdados or the AddHandler below has nothing to attach to.
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, New DataGridViewDataErrorEventHandler(AddressOf DG_DataError)

        ' Saving is enabled here only when Gravar equals 1.
        Controls("GradeIns").Enabled = clsAcesso.Gravar = 1

        InitGrid()
    End Sub

    ''' <summary>
    ''' The grid's "notify" attribute, split on commas, is the filter passed to SelectCtrls. Each
    ''' selected control must have a grid column with the same name. Checks take the cell value as
    ''' Boolean; other controls take FormattedValue, so the column's display format carries into the
    ''' text box.
    ''' </summary>
    Private Sub DG_DblClick(ByVal dgr As DataGridViewRow)
        Dim nots As String() = XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        For Each Ctrl As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, nots).OrderBy(Function(X) X.TabIndex)
            If TypeOf Ctrl Is Galdenix.Check Then
                CType(Ctrl, Galdenix.Check).Checked = CBool(dgr.Cells(Ctrl.Name).Value)
            Else
                Ctrl.Text = CStr(dgr.Cells(Ctrl.Name).FormattedValue)
            End If
        Next
        ' Focus lands on the selected control with the lowest TabIndex; First requires at least
        ' one such control.
        OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, nots).OrderBy(Function(X) X.TabIndex).First.Focus()
    End Sub

    Private Sub RemoveRow(ByVal dgr As DataGridViewRow)
        ' Guards run in order: delete permission, then a live connection, then user confirmation.
        If clsAcesso.Excluir = 0 Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        If MessageBox.Show("Confirma exclusão do Dashboard?",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.None) = DialogResult.No Then Exit Sub

        ' Loading the row into the controls is what puts the row's key into DashboardNr for the
        ' parameter below.
        DG_DblClick(dgr)


        Dim sqlDel As String = "Delete From Dashboard Where DashboardNr=@DashboardNr"
        Dim Param As New List(Of SqlParameter)
        Param.Add(New SqlParameter("@DashboardNr", CDec(Me.Controls("DashboardNr").Text)))

        Dim db As New ArrayList, ret As (Mens As String, Erro As String) = ("", "")
        ret = DBSQL.Funcs.DeleteRow(db, sqlDel, Param)

        ' Success means both strings came back empty; only then is the DataRow removed from
        ' dtDados, which the bound grid reflects, and the form reset.
        If ret.Mens & ret.Erro = "" Then
            Dim drv As DataRowView = dgr.DataBoundItem
            Dim dr As DataRow = drv.Row
            dtDados.Rows.Remove(dr)
            CancelInput()
        ElseIf ret.Erro <> "" Then
            DGCodes.AGESaveLog("Dashboards - RemoveRow", ret.Erro, "")
        End If
        ' Mens is shown whether or not an error was also logged.
        If ret.Mens <> "" Then
            MessageBox.Show(ret.Mens, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.ActiveControl.Focus()
        End If
    End Sub

    Private Sub DG_DataError(ByVal sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Handling DataError at all keeps the grid from showing its default error dialog for cell
        ' values it cannot format or parse.
        e.Cancel = True
    End Sub

    Private Sub CancelInput()
        ' The focused TextBox loses Funcs.TextValidating and TextValidated while ext.LoadMoment
        ' resets the form, then gets them back. Focus goes to the last visible, enabled, tab-stop
        ' TextBox directly in Me.Controls; nested boxes are not considered.
        Dim ctrlcanc As Control = CheckExitForm()
        Noticia.Clear()
        ext.LoadMoment(Me, True)
        If Not ctrlcanc Is Nothing Then RestoreTextValidating(CType(ctrlcanc, TextBox))
        Me.Controls.OfType(Of TextBox).LastOrDefault(Function(c As TextBox) c.Visible And c.Enabled And c.TabStop).Focus()
    End Sub

    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Dim tipo As Type = ActiveControl.GetType
        ' The type match is exact, so a control derived from TextBox counts as non-text and keeps
        ' its handlers. The returned control lets the caller reattach them.
        If tipo Is GetType(TextBox) Then
            RemoveHandler ActiveControl.Validating, AddressOf Funcs.TextValidating
            RemoveHandler ActiveControl.Validated, AddressOf Funcs.TextValidated
            Return ActiveControl
        Else
            Return Nothing
        End If
    End Function

    Private Sub RestoreTextValidating(ByVal sender As TextBox)
        AddHandler sender.Validating, AddressOf Funcs.TextValidating
        AddHandler sender.Validated, AddressOf Funcs.TextValidated
    End Sub

    Private Function FormAcessos() As Boolean
        Dim UserAplcls As New QSQL.UserApl
        drAcesso = UserAplcls.GetAcesso(APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' Access needs both a permission row and a positive Ler value.
        FormAcessos = (drAcesso IsNot Nothing And clsAcesso.Ler > 0)
    End Function

    Private Function InsertForm(ByVal Trans As SqlTransaction) As (NewNr As Integer, Mens As String, Erro As String)
        Dim ret As (NewNr As Integer, Mens As String, Erro As String) = (0, "", "")
        Dim Ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert",
                                                            False, {".tb+", "u-"})
        Dim Params As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Ctrls, Params, False)
        Dim Sql As String = "Insert Into Dashboard("
        Dim SqlV As String = ") Values("
        For Each Ctrl As Control In Ctrls
            Sql &= XETag.AliasIns(Ctrl) & ","
            SqlV &= "@" & Ctrl.Name & ","
        Next
        Sql = Sql.TrimEnd(",")
        SqlV = SqlV.TrimEnd(",") & ")"

        Dim SqlU As String = "Declare @ret as Decimal;" & vbCr
        SqlU &= "Select @ret=DashboardNr From Dashboard Where Dashboard=@Dashboard " & vbCr
        SqlU &= "if @ret Is null begin " & vbCr & Sql & SqlV & vbCr
        SqlU &= "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        SqlU &= " else Select Concat('Dashboard ',@ret) ret "

        Try
            Using cmdBanco As New SqlCommand With {
                .CommandText = SqlU,
                .Connection = Global.ETL.Global.SQLConnect,
                .Transaction = Trans}
                With cmdBanco
                    With .Parameters
                        .AddRange(Params.ToArray)
                    End With
                    Dim M_Ret As Object
                    M_Ret = .ExecuteScalar()
                    If IsNumeric(M_Ret) Then
                        ret.NewNr = CInt(M_Ret)
                        ' Writing the new key into DashboardNr is what lets PopGrid find or add
                        ' the row afterwards.
                        Controls("DashboardNr").Text = ret.NewNr
                    Else
                        ret.Mens = "Dashboard já cadastrado."
                    End If
                End With
            End Using
        Catch Me_Erro As Exception
            ' Any failure leaves NewNr at 0, which makes InsertGrid roll back.
            ret.NewNr = 0
            ret.Mens = "Não foi possível Inserir Dashboard."
            ret.Erro = Me_Erro.Message
        End Try
        Return ret
    End Function

    Private Function EditForm(ByVal Trans As SqlTransaction) As (NewNr As Integer, Mens As String, Erro As String)
        Dim ret As (NewNr As Integer, Mens As String, Erro As String) = (0, "", "")
        Dim Ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert",
                                                            False, {".tb-"})
        Dim ctrlv As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert",
                                                            False, {".tb+", "u+"})

        Dim Params As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Ctrls, Params, False)
        DBSQL.Funcs.CtrlsParameters(ctrlv, Params, False)
        Dim Sql As String = "UPDate Dashboard Set "
        For Each Ctrl As Control In ctrlv
            Sql &= XETag.AliasIns(Ctrl) & "=@" & Ctrl.Name & ","
        Next
        Dim SqlW As String = " Where "
        For Each Ctrl As Control In Ctrls
            SqlW &= XETag.AliasIns(Ctrl) & "=@" & Ctrl.Name & " And "
        Next
        Sql = Sql.TrimEnd(",")
        ' Cuts the trailing " And " (5 characters), which assumes at least one ".tb-" control
        ' added a term.
        SqlW = SqlW.Substring(0, SqlW.Length - " And ".Length)

        Dim SqlU As String = "Declare @ret as Decimal;" & vbCr
        SqlU &= "Select @ret=DashboardNr From Dashboard Where Dashboard=@Dashboard And Not DashboardNr=@DashboardNr " & vbCr
        SqlU &= "if @ret Is null begin " & vbCr & Sql & SqlW & vbCr
        SqlU &= "  SELECT @@ROWCOUNT ret end " & vbCr
        SqlU &= " else Select Concat('nº ',@ret) ret "

        Try
            Using cmdBanco As New SqlCommand With {
                .CommandText = SqlU,
                .Connection = Global.ETL.Global.SQLConnect,
                .Transaction = Trans}
                With cmdBanco
                    With .Parameters
                        .AddRange(Params.ToArray)
                    End With
                    Dim M_Ret As Object
                    M_Ret = .ExecuteScalar()
                    If IsNumeric(M_Ret) Then
                        ret.NewNr = CInt(M_Ret)
                    Else
                        ret.Mens = "Dashboard já cadastrado"
                    End If
                End With
            End Using
        Catch Me_Erro As Exception
            ret.NewNr = 0
            ret.Mens = "Não foi possível Editar Dashboard."
            ret.Erro = Me_Erro.Message
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Finds the grid row by DashboardNr. After an insert no row exists yet, so one is built and
    ''' added; after an edit the existing row is overwritten in place. Empty text becomes DBNull,
    ''' checks become Boolean, and anything else goes through XETag.DbValue. Every control name must
    ''' be a dtDados column.
    ''' </summary>
    Private Sub PopGrid()
        Dim Ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control),
                                                            "insert", False, {".tb-", ".tb+"})
        Dim dr As DataRow = dtDados.Rows.Find(New Object() {CInt(Me.Controls("DashboardNr").Text)})
        If dr Is Nothing Then
            dr = dtDados.NewRow
            For Each Ctrl As Control In Ctrls
                If TypeOf Ctrl Is Galdenix.Check Then
                    dr(Ctrl.Name) = CType(Ctrl, Galdenix.Check).Checked
                Else
                    If Ctrl.Text <> "" Then
                        dr(Ctrl.Name) = XETag.DbValue(Ctrl)
                    Else
                        dr(Ctrl.Name) = DBNull.Value
                    End If
                End If
            Next
            dtDados.Rows.Add(dr)
            Exit Sub
        End If
        For Each Ctrl As Control In Ctrls
            If TypeOf Ctrl Is Galdenix.Check Then
                dr(Ctrl.Name) = CType(Ctrl, Galdenix.Check).Checked
            Else
                If Ctrl.Text <> "" Then
                    dr(Ctrl.Name) = XETag.DbValue(Ctrl)
                Else
                    dr(Ctrl.Name) = DBNull.Value
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the current user number as the "defaultvalue" of UserCad and UserAlt. Stamps Cadastrado
    ''' and Atualizado with day/month/year and time to milliseconds. InsertGrid runs this before
    ''' validation, so the stamps change even when the save is then refused.
    ''' </summary>
    Private Sub SetUSer()
        For Each uctrl As String In New String() {"UserCad", "UserAlt"}
            XETag.SetAttribute(Me.Controls(uctrl), "defaultvalue", Global.ETL.Global.keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    ''' <summary>
    ''' An empty DashboardNr means insert, anything else means edit. The commands run on the same
    ''' connection the transaction was opened on, as SqlCommand requires. Commit happens only when
    ''' NewNr is positive: the new identity for an insert, the affected row count for an edit.
    ''' PopGrid has to run before CancelInput because it reads the controls that CancelInput resets.
    ''' The result is False only when validation stops the save.
    ''' </summary>
    Private Function InsertGrid(ByVal sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim ret As (NewNr As Integer, Mens As String, Erro As String) = (0, "", "")
        SetUSer()
        If Not VDDataEntry() Then Return False
        Using Trans As SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction()
            If Controls("DashboardNr").Text = "" Then
                ret = InsertForm(Trans)
            Else
                ret = EditForm(Trans)
            End If
            Try
                If ret.NewNr > 0 Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If
            Catch Me_Err As Exception
                ret.NewNr = 0
                ret.Mens = "Erro - Conexão Banco de Dados."
                ret.Erro = Me_Err.Message
                Trans.Dispose()
            End Try
        End Using
        If ret.Mens <> "" Then
            MessageBox.Show(ret.Mens, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        If ret.Erro <> "" Then DGCodes.AGESaveLog(Me.Name & "-InsertGrid", ret.Mens, ret.Erro)
        If ret.NewNr > 0 Then
            PopGrid()
            CancelInput()
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Only a focused TextBox is validated, through Funcs.VDActiveControl. On failure its text is
    ''' restored from its "tag" attribute; no focus or another control type counts as valid.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim retorno As Boolean = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType Is GetType(TextBox)
                retorno = Funcs.VDActiveControl(ActiveControl)
                If retorno = True Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else

        End Select
        Return retorno
    End Function

    Private Function VDDataEntry() As Boolean
        Dim retorno As Boolean = False
        ' Select Case True stops at the first true case, so the checks run in order (connection,
        ' focused control, empty required fields, pending errors) and later ones are skipped once
        ' one fails.
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia(True)
            Case Else
                retorno = True
        End Select
        Return retorno
    End Function

    ''' <summary>
    ''' Among the TextBox and Label controls picked by the "nullvalue" filter, the first with a
    ''' pending error is reported, using its caption as the title. Only a TextBox gets focus.
    ''' </summary>
    Private Function ExistNoticia(Optional ByVal showmsg As Boolean = True) As Boolean
        Dim ctrlw As Control = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control),
                                            {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(
                                                Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        ExistNoticia = ctrlw IsNot Nothing
        If ExistNoticia And showmsg Then
            MessageBox.Show(Noticia.GetError(ctrlw), XETag.Caption(ctrlw), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            If TypeOf ctrlw Is TextBox Then FocusControl(ctrlw)
        End If
    End Function


    Private Sub ShowNoticia(ByVal sender As Object, ByVal msg As Object)
        ' Appending ",3,2" supplies defaults. An empty "error" attribute becomes ",3,2", which
        ' trims to "3,2" and gives alignment 3 and padding 2. An attribute of "1,5" gives
        ' "1,5,3,2", so 1 and 5 are used.
        Dim sp As String() = (XETag.Attribute(DirectCast(sender, Control), "error") & ",3,2").TrimStart(",").Split(",")
        Noticia.SetIconAlignment(DirectCast(sender, Control), Convert.ToInt32(sp(0)))
        Noticia.SetIconPadding(DirectCast(sender, Control), Convert.ToInt32(sp(1)))
        Noticia.SetError(DirectCast(sender, Control), CStr(msg))
    End Sub

    Private Function ClearNoticia(ByVal sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function

    Private Function ExistNullValue() As Boolean
        ' Picks the first top-level TextBox that passes the "nullvalue" filter with {"0"} and is
        ' empty, then warns and moves focus there.
        Dim sendw As TextBox = OForm.Controls.SelectCtrls(
                                                    Me.Controls.OfType(Of TextBox), "nullvalue", True, New String() {"0"}).Where(Function(X) X.Text = "").FirstOrDefault

        ExistNullValue = sendw IsNot Nothing
        If ExistNullValue Then
            MessageBox.Show("Necessário informar.", XETag.Caption(sendw), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(sendw)
        End If
    End Function

    ''' <summary>
    ''' A TextBox is focused only if visible, enabled and not read-only, and any other control only
    ''' if visible and enabled. Otherwise focus goes to the sibling named by the "focusfound"
    ''' attribute, if that sibling is visible and enabled.
    ''' </summary>
    Private Sub FocusControl(ByVal sender As Control)
        Dim istext As Boolean = sender.GetType Is GetType(TextBox)
        If istext And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly Then
            sender.Focus()
            Exit Sub
        End If
        If Not istext And sender.Visible And sender.Enabled Then
            sender.Focus()
            Exit Sub
        End If
        Dim ctrlfind As String = XETag.Attribute(sender, "focusfound")
        If ctrlfind <> "" Then
            Dim ctrl As Control = sender.Parent.Controls(ctrlfind)
            If ctrl.Visible And ctrl.Enabled Then ctrl.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Builds the query from the grid's "notify" filter. For controls DashboardNr, Dashboard and a
    ''' check Ativo ordered on Dashboard, it produces "Select DashboardNr,Dashboard,Cast(Ativo As
    ''' BIT) Ativo From &lt;insert attribute&gt; Order By Dashboard". The cast makes check columns
    ''' fill as Boolean, which DG_DblClick reads with CBool. A control whose "notify" contains
    ''' ".order." must exist.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()

        Dim nots As String() = XETag.Attribute(dgDados, "notify").Split(",")
        Dim selctrl As IOrderedEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert",
                                                             False, nots).OrderBy(Function(X) X.TabIndex)

        Dim ctrlOrder As Control = selctrl.Where(Function(X) XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim ctrlKey As Control = selctrl.Where(Function(X) XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault

        Dim sSql As String = "Select "
        For Each Ctrl As Control In selctrl
            If TypeOf Ctrl Is Galdenix.Check Then
                sSql &= "Cast(" & Ctrl.Name & " As BIT) " & Ctrl.Name & ","
            Else
                sSql &= Ctrl.Name & ","
            End If
        Next
        sSql = sSql.TrimEnd(",", vbNullChar) & " From " & XETag.Attribute(dgDados, "insert") & " Order By " & ctrlOrder.Name

        Using tbDados As New SqlClient.SqlDataAdapter(sSql, Global.ETL.Global.SQLConnect)
            tbDados.Fill(dtDados)
        End Using

        ' Sorting the view on the same column keeps rows that PopGrid adds in order inside the
        ' grid.
        dtDados.DefaultView.Sort = ctrlOrder.Name
        ' The key on DashboardNr is what Rows.Find in PopGrid searches.
        dtDados.PrimaryKey = New DataColumn() {dtDados.Columns("DashboardNr")}
        dgDados.DataSource = dtDados
        ' Cells cannot be typed into; changes reach the grid only through the input controls and
        ' PopGrid.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically

        ' Each column copies its control's visibility, takes format and alignment from the
        ' "format" and "cola" attributes, and takes the control width plus "colw" as its width.
        ' For example, 120 plus "30" gives 150; Val turns an empty attribute into 0.
        For Each Ctrl As Control In selctrl
            dgDados.Columns(Ctrl.Name).Visible = Ctrl.Visible
            dgDados.Columns(Ctrl.Name).DefaultCellStyle.Format = XETag.Attribute(Ctrl, "format")
            dgDados.Columns(Ctrl.Name).DefaultCellStyle.Alignment = CInt(XETag.Attribute(Ctrl, "cola"))
            dgDados.Columns(Ctrl.Name).Width = CInt(Ctrl.Width + Val(XETag.Attribute(Ctrl, "colw")))
        Next
        ' The last visible column stretches to fill the rest of the grid.
        Dim dgc As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        dgc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

    End Sub


    ''' <summary>
    ''' Exceptions from detaching handlers are ignored so the form always reaches Close.
    ''' </summary>
    Private Function MeClose(ByVal sender As Galdenix.Button) As Boolean
        Try
            Dim ctrlcanc As Control = CheckExitForm()
        Catch Ex As Exception
        End Try
        Me.Close()
        Return True
    End Function

    Private Sub Dashboards_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Publishes this form's window handle through the main window's DDE text each time the
        ' form comes to the front.
        My.Forms.AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
        ' Any nonzero Gravar, after Math.Abs, converts to True and enables saving.
        Controls("GradeIns").Enabled = Math.Abs(clsAcesso.Gravar)
    End Sub

    ''' <summary>
    ''' Cleanup order: query registration removed, errors and background image released, menu
    ''' buttons reset, and the form disposed before Funcs.ExitForm runs.
    ''' </summary>
    Private Sub Dashboards_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Me.Dispose()
        Funcs.ExitForm()
    End Sub

End Class
