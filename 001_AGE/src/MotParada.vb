' Maintains a table of downtime reasons (MotivoParada) in a Windows Form. The reasons are listed
' in a grid bound to a local DataTable, and each one is edited through text boxes and check boxes
' whose tag attributes drive validation and SQL parameters. Saving runs the checks in VDDataEntry,
' then inserts or updates inside one transaction, mirrors the result into the DataTable with
' PopGrid and resets the inputs. Deleting loads the grid row into the form first, because the key
' is read back from the ParadaNr control. Access rights loaded at startup decide whether the form
' opens and whether saving or deleting is allowed.
Imports MeGrid
Imports System.Data.SqlClient
Imports FragsCheck
Imports Galdenix
Imports ETL
Imports FenvaRa
Public Class MotParada
    ''' <summary>
    ''' Holds the per-control validation messages; ExistNoticia treats any control with a non-empty
    ''' error here as blocking a save.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' Local copy of MotivoParada rows; InitGrid gives it ParadaNr as primary key so PopGrid and
    ''' Rows.Find can locate rows by that number.
    ''' </summary>
    Private dtDados As DataTable = New DataTable()
    ''' <summary>
    ''' Assigned in the Load handler by searching the control tree, so it is Nothing until the form
    ''' has loaded.
    ''' </summary>
    Private dgDados As Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission flags (Ler, Gravar, Excluir) filled by FormAcessos and checked before opening,
    ''' saving and deleting.
    ''' </summary>
    Private clsAcesso As New AGEClass.Acessocls
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' WS_EX_COMPOSITED paints the window and its children together with double buffering,
            ' which reduces flicker while the grid and inputs redraw.
            Dim result = MyBase.CreateParams
            Const WS_EX_COMPOSITED As Integer = &H2000000
            result.ExStyle = result.ExStyle Or WS_EX_COMPOSITED
            Return result
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Select Case True
            ' The comparison works because F1 to F11 are consecutive Keys values; a modifier such
            ' as Shift adds high bits and falls outside the range. Keys in the range with no case
            ' in TeclasAcao are still consumed and do nothing.
            Case (keyData >= Keys.F1) And (keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True
            ' Alt+F4 is routed through MeClose so the active text box loses its validation
            ' handlers before the form closes.
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(Controls("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' The form caption becomes the search term, with spaces turned into plus signs as
                ' a URL query expects.
                Process.Start("https://help.example/support/search/solutions?sortBy=relevance&term=" &
                                Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Only runs under an attached debugger; it fills the Programador form's DDE
                ' control with the form name twice.
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim Programador As New ETL.Programador
                    Programador.Controls("DDE").Text = Name + "," + Name + ","
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Reattaches the handlers that CheckExitForm removed; the two methods must be used as a pair,
    ''' or the text box loses its validation.
    ''' </summary>
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    Private Sub CancelInput()
        ' Validation handlers are detached first so that moving focus during the reset does not
        ' trigger validation of half-entered text.
        Dim ctrl As Control = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If ctrl IsNot Nothing Then RestoreTextValidating(ctrl)
        ' Focus goes to the last visible, enabled tab-stop text box in the Controls collection
        ' order.
        Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
    End Sub
    Private Function VDActiveControl() As Boolean
        Dim Noerro As Boolean = True
        ' Only a control whose exact type is TextBox is validated; a null or other active control
        ' counts as valid.
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType Is GetType(TextBox)
                Noerro = OForm.Funcs.VDActiveControl(ActiveControl)
                If Noerro Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ' On failure the text reverts to the value kept in the control's "tag"
                    ' attribute.
                    ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return Noerro
    End Function
    Private Function VDDataEntry() As Boolean
        Dim Noerro As Boolean = False
        ' Checks run in order and stop at the first failure, which leaves Noerro False:
        ' connection, the active field, required fields, then pending error messages.
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else
                Noerro = True
        End Select
        Return Noerro
    End Function
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' Searches TextBox and Label controls, filtered by their "nullvalue" attribute, for the
        ' first one that still has an error message in Noticia.
        Dim sender As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of Control)(),
                            New List(Of Control), {"TextBox", "Label"},
                            "nullvalue",
                            {"0"}, "[").FirstOrDefault(Function(X As Control) Noticia.GetError(X) <> "")
        Dim ret As Boolean = sender IsNot Nothing
        If ret And showmsg Then
            MessageBox.Show(Noticia.GetError(sender),
                        OForm.XETag.Caption(sender),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Asterisk)
            ' Only text boxes get focus here; a label with an error just shows the message.
            If TypeOf sender Is TextBox Then FocusControl(sender)
        End If
        Return ret
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The defaults ",3,2" are appended after the control's own values, so the first two
        ' numbers win. An attribute of "1,5" becomes "1,5,3,2", giving alignment 1 and padding 5;
        ' with no values of its own, 3 and 2 are used.
        Dim Key As String() = (OForm.XETag.Attribute(sender, "error") & ",3,2").TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(Key(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(Key(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(ByVal sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    Private Function ExistNullValue() As Boolean
        Dim Noerro As Boolean = False
        ' Picks text boxes by their "nullvalue" attribute and returns the first one left empty,
        ' which blocks the save.
        Dim Ctrl As TextBox = OForm.Controls.SelectCtrls(
                                    Controls.OfType(Of TextBox)(),
                                    "nullvalue", True, {"0"}).
                                    FirstOrDefault(Function(X) X.Text = "")
        Noerro = Ctrl IsNot Nothing
        If Noerro Then
            MessageBox.Show("Necessário informar.",
                       OForm.XETag.Caption(Ctrl),
                       MessageBoxButtons.OK,
                       MessageBoxIcon.None)
            FocusControl(Ctrl)
        End If
        Return Noerro
    End Function
    Private Sub FocusControl(sender As Control)
        Dim isTxtRo As Boolean = (sender.GetType Is GetType(TextBox))
        Select Case True
            ' A text box takes focus only if it is visible, enabled and not read-only; any other
            ' control only needs to be visible and enabled.
            Case isTxtRo And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly
                sender.Focus()
                Return
            Case Not isTxtRo And sender.Visible And sender.Enabled
                sender.Focus()
                Return
            Case Else
                ' Otherwise focus goes to the sibling named in the "focusfound" attribute, if it
                ' is usable; with no such attribute nothing happens.
                Dim Key As String = OForm.XETag.Attribute(sender, "focusfound")
                If Key <> "" Then
                    Dim SetFocus As Control = sender.Parent.Controls(Key)
                    If SetFocus.Visible And SetFocus.Enabled Then
                        SetFocus.Focus()
                    End If
                Else
                    Return
                End If
        End Select

    End Sub
    Private Sub SetUSer()
        For Each Atr_User As String In {"UserCad", "UserAlt"}
            ' Runs before validation so the user fields carry the current user number as their
            ' default value when the parameters are built.
            OForm.XETag.SetAttribute(Controls(Atr_User), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        ' Both timestamps are set on every save and include milliseconds; only the columns used by
        ' the chosen SQL statement are written.
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim Ctrl As (qtd As Integer, MsgExibir As String, MsgAviso As String) = (0, "", "")
        SetUSer()
        ' Returns False only when validation fails; after that point the function returns True
        ' whether or not the save worked.
        If Not VDDataEntry() Then
            Return False
        End If
        Using Trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction                   '=>Start do Procedimento transações
            ' An empty ParadaNr means a new reason, because the key is filled in only after an
            ' insert or when a grid row is loaded.
            If Controls("ParadaNr").Text = "" Then
                Ctrl = InsertForm(Trans)
            Else
                Ctrl = EditForm(Trans)
            End If
            Try
                ' Ctrl.qtd carries the new key or the affected row count, so zero means nothing
                ' was written and everything is rolled back.
                If Ctrl.qtd > 0 Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If
            Catch ex As Exception
                ' A commit or rollback error is turned into a user message and a log entry, and
                ' the grid is not refreshed.
                Ctrl.qtd = 0
                Ctrl.MsgExibir = "Erro - Conexão Banco de Dados."
                Ctrl.MsgAviso = ex.Message
                Trans.Dispose()
            End Try
        End Using
        If Ctrl.MsgExibir <> "" Then MessageBox.Show(Ctrl.MsgExibir, Me.Text, MessageBoxButtons.OK)
        If Ctrl.MsgAviso <> "" Then DGCodes.AGESaveLog(Name + "-InsertGrid", Ctrl.MsgExibir, Ctrl.MsgAviso)
        ' PopGrid reads the control values, so it has to run before CancelInput resets the inputs.
        If Ctrl.qtd > 0 Then
            PopGrid()
            CancelInput()
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function
    Private Function InsertForm(ByVal Trans As SqlTransaction) As (qtd As Integer, MsgExibir As String, MsgAviso As String)
        Dim Ctrl As (qtd As Integer, MsgExibir As String, MsgAviso As String) = (0, "", "")
        ' Parameters come from the controls picked by their "insert" attribute, so any control
        ' added to the form needs that attribute to reach the SQL.
        Dim InsertCtrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control),
                "insert", False, {".tb+", ".u-"})
        Dim Params As List(Of SqlParameter) = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(InsertCtrls, Params, False)
        Dim Comm1 As String = "Insert Into MotivoParada" &
                                     "(Parada,Programado,Tipo,Suspenso,UserCad,Cadastrado)" &
                                     " Values(@Parada,@Programado,@Tipo,@Suspenso,@UserCad,@Cadastrado)"
        ' One batch: @ret looks for an existing reason with the same Parada text. If none is
        ' found, it inserts and returns SCOPE_IDENTITY(); otherwise it returns text such as "nº
        ' 7". The Chr(13) arguments only add line breaks.
        Dim Comm As String = String.Format("Declare @ret as Decimal; {0} " &
                                 "Select @ret=ParadaNr From MotivoParada Where Parada=@Parada{1}" & vbCrLf &
                                 " if @ret Is null begin {2}{3}{4} SELECT SCOPE_IDENTITY() ret end {5} else " &
                                 "Select Concat('nº ',@ret) ret ", Chr(13), Chr(13), Chr(13), Comm1, Chr(13), Chr(13))
        Try
            Using CMD As New SqlCommand With {.CommandText = Comm,
                                       .Connection = ETL.Global.SQLConnect,
                                       .Transaction = Trans}
                CMD.Parameters.AddRange(Params.ToArray())
                Dim check As Object = CMD.ExecuteScalar()
                Select Case True
                    ' A numeric result is the new ParadaNr; it is written back to the form so
                    ' PopGrid can add the row under that key.
                    Case IsNumeric(check)
                        Ctrl.qtd = check
                        Controls("ParadaNr").Text = Ctrl.qtd
                    Case Else
                        ' With a duplicate whose ParadaNr is 7, the text reads "Parada já lançada
                        ' com o nº 7"; qtd stays 0, so InsertGrid rolls back.
                        Ctrl.MsgExibir = "Parada já lançada com o " & check.ToString
                        Return Ctrl
                End Select
            End Using
        Catch rr As Exception
            Ctrl.qtd = 0
            Ctrl.MsgExibir = "Não foi possível Inserir Parada."
            Ctrl.MsgAviso = rr.Message
        End Try
        Return Ctrl
    End Function
    Private Function EditForm(ByVal Trans As SqlTransaction) As (qtd As Integer, MsgExibir As String, MsgAviso As String)
        Dim Ctrl As (qtd As Integer, MsgExibir As String, MsgAviso As String) = (0, "", "")
        ' The first set supplies the key for the WHERE clause and the second the changed values;
        ' both go into one parameter list.
        Dim GetCtrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-"})
        Dim Alter As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+", ".u+"})
        Dim Params As List(Of SqlParameter) = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(GetCtrls, Params, False)
        DBSQL.Funcs.CtrlsParameters(Alter, Params, False)
        Dim Comm1 As String = "UPDate MotivoParada" &
                                    " Set Parada=@Parada,Programado=@Programado,Tipo=@Tipo,Suspenso=@Suspenso,UserAlt=@UserAlt,Atualizado=@Atualizado" &
                                    " Where ParadaNr=@ParadaNr"
        ' The duplicate check excludes the row being edited, so keeping the same Parada text is
        ' allowed. @@ROWCOUNT is 1 when the row was updated and 0 when ParadaNr no longer exists.
        Dim Comm As String = String.Format("Declare @ret as Decimal;{0} " &
                                "Select @ret=ParadaNr From MotivoParada Where Parada=@Parada And Not ParadaNr=@ParadaNr{1}" & vbCrLf &
                                " if @ret Is null begin {2}{3}{4} SELECT @@ROWCOUNT ret end {5} else " &
                                "Select Concat('nº ',@ret) ret ", Chr(13), Chr(13), Chr(13), Comm1, Chr(13), Chr(13))
        Try
            Using CMD As New SqlCommand With {.CommandText = Comm,
                                       .Connection = ETL.Global.SQLConnect,
                                       .Transaction = Trans}
                CMD.Parameters.AddRange(Params.ToArray())
                Dim check As Object = CMD.ExecuteScalar()
                Select Case True
                    Case IsNumeric(check)
                        Ctrl.qtd = check
                    Case Else
                        Ctrl.MsgExibir = "Parada já lançada com o " & check.ToString
                        Return Ctrl
                End Select

            End Using
        Catch rr As Exception
            Ctrl.qtd = 0
            Ctrl.MsgExibir = "Não foi possível Editar Parada."
            Ctrl.MsgAviso = rr.Message
        End Try
        Return Ctrl
    End Function

    Private Sub PopGrid()
        Dim RequestCtrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        ' Find depends on the primary key set in InitGrid; CDec fails if ParadaNr is not numeric.
        Dim myrow As DataRow = dtDados.Rows.Find(New Object() {CDec(Controls("ParadaNr").Text)})
        If myrow Is Nothing Then
            ' A key not yet in the table means a fresh insert, so a row is added; otherwise the
            ' existing row is overwritten in place.
            Dim drv As DataRow = dtDados.NewRow
            For Each Ctrl As Control In RequestCtrls
                drv(Ctrl.Name) = OForm.XETag.DbValue(Ctrl)
            Next
            dtDados.Rows.Add(drv)
        Else
            For Each Ctrl As Control In RequestCtrls
                myrow(Ctrl.Name) = OForm.XETag.DbValue(Ctrl)
            Next
        End If
    End Sub
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Cancelling stops the grid from raising its default error dialog for cell format or
        ' conversion problems.
        e.Cancel = True
    End Sub
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        ' The grid's "notify" attribute names the controls to fill; each one must match a grid
        ' column of the same name.
        Dim RequestCtrl() As String = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim Ctrls As IOrderedEnumerable(Of Control) = OForm.Controls.SelectCtrls(
                Me.Controls.OfType(Of Control),
                "insert", False,
                RequestCtrl).OrderBy(Function(X) X.TabIndex)
        For Each Ctrl As Control In Ctrls
            If TypeOf Ctrl Is Galdenix.Check Then
                ' Check boxes take the boolean cell value; other controls take the formatted text,
                ' as the grid shows it.
                CType(Ctrl, Galdenix.Check).Checked = CBool(dgr.Cells(Ctrl.Name).Value)
            Else
                Ctrl.Text = dgr.Cells(Ctrl.Name).FormattedValue
            End If
        Next
        Ctrls.First.Focus()
    End Sub

    Private Sub RemoveRow(dgr As DataGridViewRow)
        Select Case True
            ' Guards in order: no delete right, no database connection, or the user declines; any
            ' of them ends the method silently.
            Case clsAcesso.Excluir = 0
                Return
            Case Not DBSQL.Funcs.CheckConnect()
                Return
            Case MessageBox.Show("Confirma exclusão da Parada?", Me.Text, MessageBoxButtons.YesNo) = DialogResult.No
                Return
        End Select
        ' Loading the row into the form puts its key into ParadaNr, which the delete parameter
        ' reads next.
        DG_DblClick(dgr)
        Dim Comm As String = "Delete From MotivoParada Where ParadaNr=@ParadaNr"
        Dim ListParam As New List(Of SqlParameter)
        ListParam.Add(New SqlParameter("@ParadaNr", CDec(Controls("ParadaNr").Text)))
        Dim AddComms As New ArrayList
        ' Extra query passed to DeleteRow that returns a message when any APTParada entry still
        ' uses this reason.
        AddComms.Add("Select Top 1 Concat('Apontamento ',APTSerie,' ',APTNr,', contém um lançamento com esta Parada') ret From APTParada Where ParadaNr=@ParadaNr")
        Dim strResults As (Exibir As String, Aviso As String) = ("", "")
        strResults = DBSQL.Funcs.DeleteRow(AddComms, Comm, ListParam)
        Select Case True
            ' Both strings empty means the delete went through, so the row is removed locally and
            ' the form reset; a warning is only logged.
            Case strResults.Exibir & strResults.Aviso = ""
                Dim rev As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
                dtDados.Rows.Remove(rev)
                CancelInput()
            Case strResults.Aviso <> ""
                DGCodes.AGESaveLog("Motivo Parada - RemoveRow", strResults.Aviso, "")
        End Select
        If strResults.Exibir <> "" Then
            MessageBox.Show(strResults.Exibir, Me.Text, MessageBoxButtons.OK)
            ActiveControl.Focus()
        End If

    End Sub
    Private Sub InitGrid()
        dtDados.Rows.Clear()
        ' IsNull with a cast to BIT turns missing flags into false, so the check box columns never
        ' receive nulls.
        Dim Consulta As String = "Select Parada,Cast(IsNull(Programado,0) As BIT) Programado,Tipo,Cast(IsNull(Suspenso,0) As BIT) Suspenso,ParadaNr " &
                                    "From MotivoParada Order by Parada"
        Using sqlAdapter As New SqlDataAdapter(Consulta, ETL.Global.SQLConnect)
            sqlAdapter.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = "Parada"
        dtDados.PrimaryKey = New DataColumn() {dtDados.Columns("ParadaNr")}
        dgDados.DataSource = dtDados
        ' Cells are read-only for the user; changes reach the table only through PopGrid and
        ' RemoveRow.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        Dim RequestCtrl() As String = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        Dim Ctrls As IOrderedEnumerable(Of Control) = OForm.Controls.SelectCtrls(
                    Me.Controls.OfType(Of Control),
                    "insert", False, RequestCtrl).OrderBy(Function(X) X.TabIndex)
        For Each Ctrl As Control In Ctrls
            dgDados.Columns(Ctrl.Name).Visible = Ctrl.Visible
            dgDados.Columns(Ctrl.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(Ctrl, "format")
            dgDados.Columns(Ctrl.Name).DefaultCellStyle.Alignment = OForm.XETag.Attribute(Ctrl, "cola")
            ' Column width is the control width plus the "colw" attribute; Val gives 0 for a
            ' missing or non-numeric value.
            dgDados.Columns(Ctrl.Name).Width = Ctrl.Width + Val(OForm.XETag.Attribute(Ctrl, "colw"))
        Next
        ' The last visible column fills the remaining width so the grid has no empty band on the
        ' right.
        Dim LastColumn As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        LastColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
    Private Function FormAcessos() As Boolean
        Dim UP As New QSQL.UserApl
        drAcesso = UP.GetAcesso(AGEClass.APLcls.APLNr, Name, AGEDeclares.EPC.UserNr, clsAcesso)
        ' The form opens only when an access row exists and the read right is greater than zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    Private Sub MotParada_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Select Case True
            Case Not FormAcessos()
                Me.Close()
                Return
            ' The form also closes when the tag-driven setup in XESeletor reports failure.
            Case Not OForm.Funcs.XESeletor(Me.Controls, Name.ToString)
                Close()
                Return
        End Select
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError
        ' The save button is enabled only when the write right equals exactly 1.
        Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
        InitGrid()
    End Sub

    Private Sub MotParada_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' On every activation the form's window handle is published to the MDI DDE control, and
        ' the toolbar buttons are set for this form.
        AGEMDI.DDE.Text = CInt(Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub MotParada_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Cleanup clears the form query, error icons, background and access object, then resets
        ' every toolbar button to 0.
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    Private Function CheckExitForm() As Control
        Dim ret As Control = Nothing
        If ActiveControl Is Nothing Then Return ret
        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                ' Only a TextBox loses its handlers; the returned control lets CancelInput
                ' reattach them afterwards.
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                ret = ActiveControl
        End Select
        Return ret
    End Function
    Private Function MeClose(ByVal sender As Galdenix.Button) As Boolean
        Try
            ' Detaching the handlers first keeps validation of the active text box from blocking
            ' the close; any error there is ignored.
            CheckExitForm()
        Catch ex As Exception

        End Try
        Close()
        Return True
    End Function
End Class
