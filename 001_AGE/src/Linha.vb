' Windows form for maintaining Linha records: it loads every row into a grid, fills the input
' controls from a chosen grid row, and inserts, updates or deletes through parameterized SQL
' batches. Controls are matched to columns and parameters through tag attributes such as "insert",
' "notify" and "nullvalue". Load checks access first, so clsAcesso permissions are in place before
' InitGrid builds the grid. After each successful save, PopGrid changes the in-memory table with
' no new query, and CancelInput resets the inputs. Validation errors sit on controls through the
' Noticia provider and block saving until cleared.
Imports AGEClass
Imports DBSQL
Imports System.Data.SqlClient
Imports AGEDeclares
Imports ETL
Imports System.Text
Imports AGE.SearchControls
Imports FragsComps
Imports MeGrid

Partial Class Linha
    ''' <summary>
    ''' Per-control error icons. ExistNoticia reads them to block saving, and ShowNoticia and
    ''' ClearNoticia set them.
    ''' </summary>
    Dim Noticia As New Windows.Forms.ErrorProvider
    ''' <summary>
    ''' Grid data source. InitGrid gives it a primary key, which PopGrid and RemoveRow rely on to
    ''' find and remove rows.
    ''' </summary>
    Dim dtDados As New DataTable
    Dim dgDados As Grid
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Permission flags (Ler, Gravar, Excluir) filled by FormAcessos during Load and read by the
    ''' save and delete paths.
    ''' </summary>
    Dim clsAcesso As New Acessocls

#Region "Controles gerais do form"

    ''' <summary>
    ''' The F1–F11 range only matches unmodified keys, because modifier bits push Shift+F1 and
    ''' similar combinations above Keys.F11. Every key in the range is consumed, even those
    ''' TeclasAcao ignores.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If keyData >= Keys.F1 And keyData <= Keys.F11 Then
            TeclasAcao(keyData) : Return True
        ElseIf keyData = (Keys.Alt Or Keys.F4) Then
            MeClose(CType(Controls("MeClose"), Galdenix.Button)) : Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Only F1, F3 and F11 do anything; other function keys fall through the Select with no action.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' The form caption becomes the search term, with spaces turned into "+", and
                ' Process.Start opens it in the default browser.
                Dim Ajuda As String = Replace(Text, " ", "+")
                Process.Start("https://cyvoro.freshdesk.com/support/search/solutions?sortBy=relevance&term=" & Ajuda)
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Runs only under an attached debugger. It sets the "DDE" control of a new
                ' ETL.Programador to the form name twice, comma separated.
                If Diagnostics.Debugger.IsAttached Then
                    Dim DDE As New ETL.Programador
                    DDE.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The access check runs before anything else, so a user without read permission never triggers
    ''' the grid query.
    ''' </summary>
    Private Sub Linha_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Me.FormAcessos Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Controls, Name) Then Close() : Exit Sub
        'Inicialização da grade
        dgDados = CType(Me.Controls.Find("dgdados", True).FirstOrDefault, Grid)
        AddHandler dgDados.DataError, AddressOf DG_DataError
        ' The insert button is enabled only when the user has write permission.
        Controls("GradeIns").Enabled = clsAcesso.Gravar
        InitGrid()
    End Sub

#End Region

    ''' <summary>
    ''' Copies the row into the input controls whose names match the columns listed in the grid's
    ''' "notify" attribute, in TabIndex order. Check controls get a Boolean and the others get the
    ''' cell's formatted text.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim ColunasNotify As String() = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim cts As List(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, ColunasNotify).OrderBy(Function(x) x.TabIndex).ToList
        For Each Linha In cts
            Dim LinhaValue As Object = dgr.Cells(Linha.Name).Value
            If TypeOf (Linha) Is Galdenix.Check Then
                CType(Linha, Galdenix.Check).Checked = Convert.ToBoolean(LinhaValue)
            Else
                Linha.Text = dgr.Cells(Linha.Name).FormattedValue.ToString
            End If
        Next
        If cts.Count > 0 Then cts(0).Focus()
        ColunasNotify = Nothing
        cts.Clear() : cts = Nothing
    End Sub

    Private Sub RemoveRow(dgr As DataGridViewRow)
        ' Users without delete permission are ignored silently, with no message.
        If clsAcesso.Excluir = 0 Then Exit Sub
        If Not CheckConnect() Then Exit Sub
        If MessageBox.Show("Confirma exclusão da Linha?", Text, MessageBoxButtons.YesNo) = DialogResult.No Then Exit Sub
        ' Loads the row into the inputs, because the delete parameter below reads LinhaNr from its
        ' text box.
        DG_DblClick(dgr)
        Dim sSQL As String = "Delete From Linha Where LinhaNr=@LinhaNr"
        Dim cp As New List(Of SqlParameter)
        cp.Add(New SqlParameter("@LinhaNr", CDec(Controls("LinhaNr").Text)))
        Dim Valids As New ArrayList
        ' Validation query: when a Produto still uses this LinhaNr, it yields text such as "Codigo
        ' 15, contém esta Linha", which comes back as the user message instead of deleting.
        Valids.Add("Select Top 1 Concat('Codigo ',Codigo,', contém esta Linha') ret From Produto Where LinhaNr=@LinhaNr")
        Dim ret = DBSQL.Funcs.DeleteRow(Valids, sSQL, cp)
        ' Both tuple strings empty means the delete went through. Item1 carries a user message to
        ' show, and Item2 carries an error that is logged.
        If ret.Item1 & ret.Item2 = "" Then
            ' Removes the row through its bound DataRow, so the grid drops it with no reload.
            Dim drm As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(drm)
            CancelInput()
        ElseIf ret.Item2 <> "" Then
            DGCodes.AGESaveLog("Linha - RemoveRow", ret.Item2, "")
        End If
        If ret.Item1 <> "" Then
            MessageBox.Show(ret.Item1, Text, MessageBoxButtons.OK)
            ActiveControl.Focus()
        End If
        Valids.Clear()
    End Sub

#Region "Grid dos dados"
    ''' <summary>
    ''' Handling the event stops the grid's default error dialog, and Cancel keeps the bad value
    ''' from committing.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
#End Region

#Region "Entrada de dados"
    Private Sub CancelInput()
        ' CheckExitForm returns the control that was being left, and its Validating and Validated
        ' handlers are attached again below after LoadMoment resets the form.
        Dim LastControl = CheckExitForm(ActiveControl)
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If Not (LastControl Is Nothing) Then RestoreTextValidating(CType(LastControl, TextBox))
        Dim FirstText As TextBox = Nothing
        ' Searches the Controls collection in collection order, not TabIndex, and only direct
        ' children, for the first usable TextBox.
        For Each ct In Controls.OfType(Of TextBox)
            If ct.Visible AndAlso ct.Enabled AndAlso ct.TabStop Then
                FirstText = ct : Exit For
            End If
        Next
        FirstText.Focus()
    End Sub

    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

#End Region

#Region "Registro de acesso ao form"

    Private Function FormAcessos() As Boolean
        Dim qUser As New QSQL.UserApl
        drAcesso = qUser.GetAcesso(APLcls.APLNr, Name, EPC.UserNr, clsAcesso)
        ' Both a permission row and a non-zero Ler flag are required; GetAcesso also fills
        ' clsAcesso.
        Return (Not (drAcesso Is Nothing)) And CBool(clsAcesso.Ler)
    End Function

#End Region

#Region "Inclusão, alteração e exclusão"

    Private Function InsertForm() As (Integer, String, String)
        Dim sqlRet As (Integer, String, String) = (0, "", "")
        ' Picks the insert columns by tag filters, keeping each control's handle so
        ' HandlesParameters can build matching SqlParameters.
        Dim ColunasFields = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+", ".u-"}).Select(Function(X) X.Handle)
        Dim sSql = AGEControls.QryInsert("Linha", ColunasFields)
        Dim sSqlResult As New System.Text.StringBuilder(1024)
        With sSqlResult
            ' Batch: look up an existing LinhaNr with the same Linha text. If none is found,
            ' insert and return SCOPE_IDENTITY(); otherwise return a "already registered" message
            ' naming that number.
            .AppendLine($"Declare @ret as Decimal;{ChrW(13)}")
            .AppendLine($"Select @ret=LinhaNr From Linha Where Linha=@Linha;{ChrW(13)}")
            .AppendLine($"if @ret is null begin{ChrW(13)}{sSql}{ChrW(13)}SELECT SCOPE_IDENTITY() result end{ChrW(13)}")
            .AppendLine("else Select Concat('Linha já cadastrada com nº ',@ret) result")
        End With
        Dim Pars_InsertForm As New List(Of SqlParameter)
        DBSQL.Funcs.HandlesParameters(ColunasFields, Pars_InsertForm)
        sqlRet = AGETables.PopTables.InsertIdentityForm(sSqlResult.ToString, Pars_InsertForm, Controls("LinhaNr"))
        ColunasFields = Enumerable.Empty(Of IntPtr)()
        Pars_InsertForm.Clear()
        sSqlResult.Clear()
        Return sqlRet
    End Function

    Private Function EditForm() As (Integer, String, String)
        Dim sqlRet As (Integer, String, String) = (0, "", "")
        Dim ColunasValues As New List(Of IntPtr)
        Dim ColunasFields As New List(Of IntPtr)
        ' Value columns (".tb-") form the WHERE side of the update, and the ".tb+"/".u+" columns
        ' form the SET side, so both go into the parameter list.
        ColunasValues = OForm.Controls.HandlesListControls(Controls.OfType(Of Control), "insert", {".tb-"})
        ColunasFields = OForm.Controls.HandlesListControls(Controls.OfType(Of Control), "insert", {".tb+", ".u+"})
        Dim sSql = AGEControls.QryUpdate("Linha", ColunasFields, ColunasValues)
        Dim sSqlResult As New System.Text.StringBuilder(1024)
        With sSqlResult
            .AppendLine("Declare @ret as Decimal;")
            ' The duplicate check excludes the row being edited, so saving a Linha unchanged does
            ' not report itself as a duplicate.
            .AppendLine("Select @ret=LinhaNr From Linha Where Linha=@Linha And Not LinhaNr=@LinhaNr")
            ' @@ROWCOUNT becomes the result, so zero rows updated gives Item1 = 0 and skips the
            ' grid refresh.
            .AppendLine($"if @ret is null begin{ChrW(13)}{sSql}{ChrW(13)}SELECT @@ROWCOUNT result end")
            .AppendLine("else Select Concat('Linha já cadastrada com o nº ',@ret) result")
        End With
        Dim Pars_InsertForm As New List(Of SqlParameter)
        DBSQL.Funcs.HandlesParameters(ColunasFields.Concat(ColunasValues), Pars_InsertForm)
        sqlRet = AGETables.PopTables.UpdateIdentity(sSqlResult.ToString, Pars_InsertForm, Controls("LinhaNr"))
        ColunasFields.Clear()
        ColunasValues.Clear()
        Pars_InsertForm.Clear()
        sSqlResult.Clear()
        Return sqlRet
    End Function

#End Region

#Region "DataGrid da pesquisa"

    'Cria ou atualiza a linha na tabela interna da grade
    Private Sub PopGrid()
        ' Upserts the local table by LinhaNr. The key must already be in the LinhaNr text box, or
        ' CDec fails, and Find needs the primary key set in InitGrid.
        Dim ColunasFields As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim drff As DataRow = dtDados.Rows.Find({CDec(Controls("LinhaNr").Text)})
        If drff Is Nothing Then
            Dim drin As DataRow = dtDados.NewRow
            For Each ct In ColunasFields
                drin(ct.Name) = OForm.XETag.DbValue(ct)
            Next
            dtDados.Rows.Add(drin)
        Else   'Caso contrário, alterar linha do dgDados
            For Each ct In ColunasFields
                drff(ct.Name) = OForm.XETag.DbValue(ct)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stamps both creation and change user and time on every save, with millisecond precision. It
    ''' runs before validation so these fields are never empty.
    ''' </summary>
    Private Sub SetUSer()
        For Each Linha In {"UserCad", "UserAlt"}
            Controls(Linha).Text = keyUserNr
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Me.Cursor = Cursors.WaitCursor
        SetUSer()
        Dim sqlRet As (Integer, String, String)
        If Not VDDataEntry() Then Return False
        ' An empty LinhaNr means a new record; any value means an update of that number.
        If Controls("LinhaNr").Text = "" Then
            sqlRet = InsertForm()
        Else
            sqlRet = EditForm()
        End If
        If sqlRet.Item2 <> "" Then MessageBox.Show(sqlRet.Item2, Text, MessageBoxButtons.OK)
        ' When Item3 is set, Item2 is logged together with it.
        If sqlRet.Item3 <> "" Then DGCodes.AGESaveLog(Name & "-InsertGrid", sqlRet.Item2, sqlRet.Item3)
        ' The grid and inputs are refreshed only when the database reports a positive result: a
        ' new identity, or a row count.
        If sqlRet.Item1 > 0 Then
            PopGrid()
            CancelInput()
        End If
        Me.Cursor = Cursors.Default
        Return True
    End Function

#End Region

#Region "Entrada de dados"
    ''' <summary>
    ''' Returns True when no control is active. Only controls whose exact type is TextBox are
    ''' checked, so subclasses are skipped. An invalid entry is rolled back to the value stored in
    ''' its "tag" attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        VDActiveControl = True
        If ActiveControl Is Nothing Then                                                  'Não existem controles visíveis
        ElseIf ActiveControl.GetType = GetType(TextBox) Then                             'Existem controles de entrada
            VDActiveControl = OForm.Funcs.VDActiveControl(ActiveControl)                  'Verifica se a entrada é válida
            If VDActiveControl Then
                Noticia.SetError(ActiveControl, "")                                        'Limpa a notícia se a entrada é válida
            Else                                                                           'Entrada inválida
                ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")           'TAG de valor anterior válido
            End If
        End If
    End Function

    'Revisão de todo o formulário antes de aceitar os dados
    Private Function VDDataEntry() As Boolean
        ' Checks run in order and stop at the first failure, each showing its own message: active
        ' control, required fields, pending error icons, then the database connection.
        VDDataEntry = False
        If Not VDActiveControl() Then
        ElseIf ExistNullValue() Then
        ElseIf ExistNoticia() Then
        ElseIf Not CheckConnect() Then
        Else
            VDDataEntry = True
        End If
        Me.Cursor = Cursors.Default
    End Function

#Region "Mecanismo de notificações de erro no form via Noticia"

    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' Finds the first TextBox or Label that still has error text on Noticia. The message box
        ' uses that control's caption as its title, and focus moves only when it is a TextBox.
        Dim ChkNoticia = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault  'Existem erros?
        ExistNoticia = Not ChkNoticia Is Nothing
        If ExistNoticia And showmsg Then
            MessageBox.Show(Noticia.GetError(ChkNoticia), OForm.XETag.Caption(ChkNoticia), MessageBoxButtons.OK, MessageBoxIcon.Information) : If TypeOf (ChkNoticia) Is TextBox Then SetFocusFound(ChkNoticia)
        End If
    End Function

    'Monta a notícia de erro no controle
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The "error" attribute supplies alignment and padding, and ",3,2" is appended as a
        ' fallback. With an empty attribute, ",3,2" trims to "3,2", giving alignment 3 and padding
        ' 2; with "1,5" the string is "1,5,3,2" and the first two values win.
        Dim err As String() = (OForm.XETag.Attribute(CType(sender, Control), "error") & ",3,2").TrimStart(",").Split(",")
        Noticia.SetIconAlignment(CType(sender, Control), Convert.ToInt32(err(0)))
        Noticia.SetIconPadding(CType(sender, Control), Convert.ToInt32(err(1)))
        Noticia.SetError(CType(sender, Control), CType(msg, String))
    End Sub

    'Limpa a noticia de erro do controle
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function

#End Region

    Private Function ExistNullValue() As Boolean
        ' The first empty TextBox among those selected by the "nullvalue" attribute blocks saving,
        ' and focus moves to it.
        Dim nullcontrol As TextBox = CType(OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault, TextBox)
        ExistNullValue = Not (nullcontrol Is Nothing)
        If ExistNullValue Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(nullcontrol), MessageBoxButtons.OK, MessageBoxIcon.None) : SetFocusFound(nullcontrol)
        End If
    End Function

#End Region

#Region "Controle do DataGrid"

    Private Sub InitGrid()
        dtDados.Rows.Clear()
        Dim GridCt As Grid = CType(dgDados, Grid)
        Dim Notify As String = OForm.XETag.Attribute(GridCt, "notify")
        Dim sSql As String = "Select "
        ' Grid columns come from the controls named in the grid's "notify" attribute, in TabIndex
        ' order. The one tagged ".order." sets the sort, and the one tagged ".key." becomes the
        ' primary key.
        Dim Colunas = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, Notify.Split(",")).OrderBy(Function(X) X.TabIndex)
        Dim Order As Control = Colunas.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim ColKey As Control = Colunas.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault
        For Each ci In Colunas
            If TypeOf (ci) Is Galdenix.Check Then
                ' Check columns are cast to BIT so they load as Boolean, which DG_DblClick
                ' converts back for the check controls.
                sSql &= "Cast(" & ci.Name & " As BIT) " & ci.Name & ","
            Else
                sSql &= ci.Name & ","
            End If
        Next
        ' For example, controls LinhaNr and Linha give "Select LinhaNr,Linha From <insert table>
        ' Order By <order column>".
        sSql = sSql.TrimEnd({","c, ChrW(0)}) & " From " & OForm.XETag.Attribute(GridCt, "insert") & " Order By " & Order.Name
        Using Adaptador_dtDados As New SqlDataAdapter(sSql, SQLConnect)
            Adaptador_dtDados.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = Order.Name
        dtDados.PrimaryKey = {dtDados.Columns(ColKey.Name)}
        dgDados.DataSource = dtDados
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each ci In Colunas
            dgDados.Columns(ci.Name).Visible = ci.Visible
            dgDados.Columns(ci.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(ci, "format")
            dgDados.Columns(ci.Name).DefaultCellStyle.Alignment = OForm.XETag.Attribute(ci, "cola")
            ' Column width is the control width plus the optional "colw" offset; Val of an empty
            ' attribute adds 0.
            dgDados.Columns(ci.Name).Width = ci.Width + Val(OForm.XETag.Attribute(ci, "colw"))
        Next
        ' The last visible column fills the remaining grid width.
        Dim col As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
#End Region

#Region "Rotina de fechamento do form"

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ' Exceptions from CheckExitForm are swallowed, so closing always goes ahead.
        Try
            CheckExitForm(ActiveControl)
        Catch ex As Exception
        End Try
        Close() : Return True
    End Function

    Private Sub Linha_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this form's window handle on the MDI parent's DDE control, and sets the
        ' toolbar button flags each time the form is activated.
        AGEMDI.DDE.Text = CInt(Handle)
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub Linha_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear() : Noticia = Nothing
        clsAcesso = Nothing
        drAcesso = Nothing
        Me.BackgroundImage = Nothing
        dtDados.Clear() : dtDados.Dispose()
        ' Toolbar flags are all zeroed so the MDI buttons do not stay enabled for a closed form.
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose() : OForm.Funcs.ExitForm()
    End Sub
#End Region

End Class
