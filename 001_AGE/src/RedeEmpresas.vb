' Maintains the RedeEmpresas table of company networks through a form whose entry controls and
' grid are described by tag attributes that OForm helpers read. On load the user's access row is
' checked, and then InitGrid fills dtDados and binds it to the grid. Saving runs InsertGrid, which
' validates the entry, picks InsertForm or EditForm by whether RedeNr is empty, commits only when
' that step reports a positive result, and then mirrors the values into dtDados with PopGrid.
' RemoveRow deletes through DeleteRow. CancelInput resets the entry after each save, delete or F3.
Imports MeGrid
Imports Galdenix
Imports System.Data.SqlClient
Imports AGEClass
Imports AGE.DGCodes
Imports AGE.QSQL
Imports DBSQL.Funcs
Imports OForm.XETag
Imports OForm.Funcs
Imports OForm.Controls
Imports FragsComps

Public Class RedeEmpresas

    ''' <summary>
    ''' Holds the validation messages that ExistNoticia later looks for when deciding whether the
    ''' entry may be saved.
    ''' </summary>
    Dim Noticia As New ErrorProvider
    Dim TTipForm As ToolTip
    ''' <summary>
    ''' Backing table for the grid. InitGrid gives it a primary key on the key column so that
    ''' PopGrid can find and update rows in memory.
    ''' </summary>
    Dim dtDados As New DataTable
    Dim dgDados As Grid


    Dim drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos. Its Ler, Gravar and Excluir values gate opening the
    ''' form, the insert button and deletion.
    ''' </summary>
    Dim clsAcesso As New Acessocls

#Region "Teclas de Aplicação"
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Select Case True
            ' Keys.Alt is a modifier bit far above F11, so Alt+F4 fails this range test and
            ' reaches the next case. Every plain F1–F11 press is consumed here, even those that
            ' TeclasAcao ignores.
            Case keyData >= Keys.F1 And keyData <= Keys.F11

                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a support search in the browser using the form caption as the term, with
                ' spaces turned into "+".
                Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" + Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Only while a debugger is attached, this creates an ETL.Programador and writes
                ' the form name twice, comma-separated, into its DDE control.
                If Debugger.IsAttached Then
                    Dim Debugging As New ETL.Programador
                    Debugging.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select

    End Sub


#End Region

#Region "FormLoad"
    Private Sub RedeEmpresas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
        ElseIf Not XESeletor(Me.Controls, Me.Name) Then
            Me.Close()
        Else
            dgDados = Me.Controls.Find("dgdados", True).FirstOrDefault()
            AddHandler dgDados.DataError, AddressOf DG_DataError
            ' The insert button is enabled only when the Gravar value is exactly 1.
            Me.Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
            InitGrid()
        End If


    End Sub


#End Region

#Region "DBClick"
    ''' <summary>
    ''' Copies the row into the entry controls named in the grid's "notify" attribute, in tab order.
    ''' Check controls take the raw cell value, and the others take the formatted text. Focus then
    ''' goes to the control with the lowest TabIndex.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim ctrls() As String = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim NeedField As IEnumerable(Of Control) = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ctrls)
        Dim ctrlOrder = NeedField.OrderBy(Function(X) X.TabIndex)
        For Each itm In ctrlOrder
            If TypeOf itm Is Check Then
                DirectCast(itm, Check).Checked = dgr.Cells(itm.Name).Value
            Else
                itm.Text = dgr.Cells(itm.Name).FormattedValue
            End If
        Next
        ctrlOrder.First.Focus()
    End Sub

#End Region

#Region "Exclui o Registro"
    Private Sub RemoveRow(dgr As DataGridViewRow)
        ' Guards run in this order, so the confirmation box appears only for a user with delete
        ' rights and a working connection.
        Select Case True
            Case clsAcesso.Excluir = 0
                Exit Sub
            Case Not CheckConnect()
                Exit Sub
            Case MessageBox.Show("Confirma exclusão da Rede?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.None) =
                 DialogResult.No
                Exit Sub
        End Select
        ' Loads the row into the controls first, because the RedeNr parameter below is read from
        ' the RedeNr text box and not from the row.
        DG_DblClick(dgr)
        Dim sqlDel As String = "Delete From RedeEmpresas Where RedeNr=@RedeNr"
        Dim prm As New List(Of SqlParameter)
        prm.Add(New SqlParameter("@RedeNr", CDec(Me.Controls("RedeNr").Text)))
        Dim Qry As New Collections.ArrayList
        ' A check query handed to DeleteRow with the delete statement. It yields a message naming
        ' a Colaborador that still points at this RedeNr.
        Qry.Add("Select Top 1 Concat('Colaborador ',ColaboradorNr,', faz parte dessa Rede') ret From Colaborador Where RedeNr=@RedeNr")
        Dim RetDel As (String, String) = ("", "")

        RetDel = DeleteRow(Qry, sqlDel, prm)
        ' The pair is read as a user message and a log message. Only when both are empty is the
        ' row removed from dtDados and the entry reset.
        If RetDel.Item1 & RetDel.Item2 = "" Then
            Dim drV As DataRowView = dgr.DataBoundItem
            dtDados.Rows.Remove(drV.Row)
            CancelInput()
        ElseIf RetDel.Item2 <> "" Then
            AGESaveLog("RedeEmpresas - RemoveRow", RetDel.Item2, "")
        End If
        If RetDel.Item1 <> "" Then
            MessageBox.Show(RetDel.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.ActiveControl.Focus()
        End If

    End Sub

#End Region
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Cancels the failing grid operation, so a value that cannot be converted is not committed
        ' to the bound table.
        e.Cancel = True
    End Sub

#Region "Rotinas de Validações"

    Private Sub CancelInput()
        ' Detaches the validation handlers from a focused TextBox so they do not run while
        ' LoadMoment resets the form and focus moves. They are reattached right after.
        Dim sender As Control = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If sender IsNot Nothing Then RestoreTextValidating(sender)
        ' Focus ends on the last visible, enabled, tab-stop TextBox in the form's own control
        ' collection.
        Dim ControlLast = (From X In Me.Controls.OfType(Of TextBox) Where X.Visible And X.Enabled And X.TabStop).LastOrDefault
        ControlLast.Focus()


    End Sub
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        Dim ctrlActive = Me.ActiveControl.GetType
        ' This is an exact type test, so TextBox subclasses are not detached.
        If ctrlActive Is GetType(TextBox) Then
            RemoveHandler Me.ActiveControl.Validating, AddressOf TextValidating
            RemoveHandler Me.ActiveControl.Validated, AddressOf TextValidated
            Return Me.ActiveControl
        End If
        Return Nothing
    End Function

    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf TextValidating
        AddHandler sender.Validated, AddressOf TextValidated
    End Sub

#End Region

#Region "Inicialização do Form"
    Private Function FormAcessos() As Boolean
        Dim UserApl As New QSQL.UserApl
        drAcesso = UserApl.GetAcesso(APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)
        ' Both operands are evaluated. Access requires that an access row exists and that Ler is
        ' positive.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
#End Region

#Region "DB Functions"
    Private Function InsertForm(Trans As SqlTransaction) As (Ret As Integer, Msg As String, LogMsg As String)
        Dim retorno As (Ret As Integer, Msg As String, LogMsg As String) = (0, "", "")
        ' Builds the column list and the matching parameter names from the same ordered controls,
        ' so each column lines up with its own @Name.
        Dim ctrlsIns As IEnumerable(Of Control) = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u-"})
        Dim prmIns As New List(Of SqlParameter)
        CtrlsParameters(ctrlsIns, prmIns, False)
        Dim sqlIns As String = "Insert Into RedeEmpresas("
        Dim sqlValues = ") Values("
        For Each item In ctrlsIns
            sqlIns &= OForm.XETag.AliasIns(item) & ","
            sqlValues &= "@" & item.Name & ","
        Next
        sqlIns = sqlIns.TrimEnd(",")
        sqlValues = sqlValues.TrimEnd(",") & ")"
        ' Runs as one batch: if another row already has the same Rede, it returns "nº <RedeNr>"
        ' instead of inserting. Otherwise it inserts and returns SCOPE_IDENTITY(). The @Rede
        ' parameter must come from a selected control.
        Dim sqlIf As String = "Declare @ret as Decimal;" & vbCr
        sqlIf &= "Select @ret=RedeNr From RedeEmpresas Where Rede=@Rede " & vbCr
        sqlIf &= "if @ret Is null begin " & vbCr & sqlIns & sqlValues & vbCr
        sqlIf &= "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        sqlIf &= " else Select Concat('nº ',@ret) ret "


        Try
            Dim cm As New SqlCommand With {.CommandText = sqlIf, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
            Using cm
                cm.Parameters.AddRange(prmIns.ToArray)
                Dim retcm = cm.ExecuteScalar

                Select Case True
                    ' A numeric result is the new key. It is written back to RedeNr so PopGrid can
                    ' add the row under that key. For example, a duplicate of network 7 returns
                    ' "nº 7", which leaves Ret at 0, shows "Rede já cadastrada com o nº 7" and
                    ' makes InsertGrid roll back.
                    Case IsNumeric(retcm)
                        retorno.Ret = retcm
                        Me.Controls("RedeNr").Text = retorno.Ret
                    Case Else
                        retorno.Msg = "Rede já cadastrada com o " & retcm.ToString
                End Select
            End Using
        Catch ex As Exception
            retorno.Ret = 0
            retorno.Msg = "Não foi possível inserir Rede."
            retorno.LogMsg = ex.Message
        End Try
        Return retorno
    End Function

    Private Function EditForm(Trans As SqlTransaction) As (Ret As Integer, Msg As String, LogMsg As String)
        Dim retorno As (Ret As Integer, Msg As String, LogMsg As String) = (0, "", "")

        ' Controls picked with ".tb-" form the WHERE clause, and the ".tb+" controls form the SET
        ' list. Both sets feed the same parameter list.
        Dim KeyIns As IEnumerable(Of Control) = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-"})

        Dim ctrlsIns As IEnumerable(Of Control) = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u+"})
        Dim prmIns As New List(Of SqlParameter)
        CtrlsParameters(KeyIns, prmIns, False)
        CtrlsParameters(ctrlsIns, prmIns, False)
        Dim sqlIns As String = "UPDate RedeEmpresas Set "
        Dim sqlWhere = " Where "
        For Each item In ctrlsIns
            sqlIns &= OForm.XETag.AliasIns(item) & "=@" & item.Name & ","
        Next
        For Each item In KeyIns
            sqlWhere &= OForm.XETag.AliasIns(item) & "=@" & item.Name & " And "
        Next
        sqlIns = sqlIns.TrimEnd(",")
        ' Drops the trailing " And ". With one key control, " Where RedeNr=@RedeNr And " becomes "
        ' Where RedeNr=@RedeNr".
        sqlWhere = sqlWhere.Substring(0, sqlWhere.Length - " And ".Length)
        Dim sqlIf As String = "Declare @ret as Decimal;" & vbCr
        ' The duplicate check skips the row being edited, so keeping its own Rede is allowed.
        sqlIf &= "Select @ret=RedeNr From RedeEmpresas Where Rede=@Rede And Not RedeNr=@RedeNr " & vbCr
        sqlIf &= "if @ret Is null begin " & vbCr & sqlIns & sqlWhere & vbCr
        ' @@ROWCOUNT becomes Ret. If no row matched the key, Ret is 0 and InsertGrid rolls back
        ' without showing a message.
        sqlIf &= "  SELECT @@ROWCOUNT ret end " & vbCr
        sqlIf &= " else Select Concat('nº ',@ret) ret "

        Try
            Dim cm As New SqlCommand With {.CommandText = sqlIf, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
            Using cm
                cm.Parameters.AddRange(prmIns.ToArray)
                Dim retcm = cm.ExecuteScalar
                Select Case True
                    Case IsNumeric(retcm)
                        retorno.Ret = retcm
                    Case Else
                        retorno.Msg = "Rede já cadastrada com o " & retcm.ToString
                End Select
            End Using
        Catch ex As Exception
            retorno.Ret = 0
            retorno.Msg = "Não foi possível editar Rede."
            retorno.LogMsg = ex.Message
        End Try
        Return retorno
    End Function

#End Region

#Region "Funções de Grade"
    Private Sub PopGrid()
        Dim ctrlsIns As IEnumerable(Of Control) = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        ' Searches by the primary key set in InitGrid. A new key appends a row, and an existing
        ' key is updated in place. The database is not read again.
        Dim existRow As DataRow = dtDados.Rows.Find(CDec(Me.Controls("RedeNr").Text))
        If existRow Is Nothing Then
            Dim drRow As DataRow = dtDados.NewRow()
            For Each itm In ctrlsIns
                drRow(itm.Name) = OForm.XETag.DbValue(itm)
            Next
            dtDados.Rows.Add(drRow)
        Else
            For Each itm In ctrlsIns
                existRow(itm.Name) = OForm.XETag.DbValue(itm)
            Next
        End If
    End Sub

    Private Sub SetUSer()
        For Each User In {"UserCad", "UserAlt"}
            ' The current user number becomes the "defaultvalue" of UserCad and UserAlt, and both
            ' timestamps get the current local time to the millisecond, before validation and the
            ' SQL are built.
            OForm.XETag.SetAttribute(Me.Controls(User), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    Private Function InsertGrid(sender As Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim retornoAGE As (Ret As Integer, Msg As String, LogMsg As String) = (0, "", "")
        SetUSer()
        Select Case True
            ' Returns False only when validation stops the save. After that point the function
            ' returns True whether or not the row was stored.
            Case Not VDDataEntry()
                Return False
        End Select
        Using trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            ' An empty RedeNr means a new record. Once a record is inserted or loaded from the
            ' grid, it holds the key and the save becomes an update.
            If Me.Controls("RedeNr").Text = "" Then
                retornoAGE = InsertForm(trans)
            Else
                retornoAGE = EditForm(trans)
            End If
            ' The transaction commits only on a positive Ret. An error during commit or rollback
            ' is turned into a connection message and logged.
            Try
                If retornoAGE.Ret > 0 Then
                    trans.Commit()
                Else
                    trans.Rollback()
                End If
            Catch ex As Exception
                retornoAGE.Ret = 0
                retornoAGE.Msg = "Erro - Conexão Banco de Dados."
                retornoAGE.LogMsg = ex.Message
                trans.Dispose()
            End Try
        End Using

        If retornoAGE.Msg <> "" Then MessageBox.Show(retornoAGE.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        If retornoAGE.LogMsg <> "" Then AGESaveLog(Me.Name & "-InsertGrid", retornoAGE.Msg, retornoAGE.LogMsg)
        If retornoAGE.Ret > 0 Then
            ' The grid copy and the entry reset happen only after a successful commit.
            PopGrid()
            CancelInput()
        End If
        Cursor.Current = Cursors.Default
        Return True

    End Function
#End Region

    Private Function VDActiveControl() As Boolean
        Dim retActive As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing

            ' Only an exact TextBox is checked. When it fails, its text is restored from its "tag"
            ' attribute. With no active control, or any other control type, the check passes.
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                retActive = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                If retActive Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return retActive
    End Function

    Private Function VDDataEntry() As Boolean
        Dim retorno As Boolean = False
        ' Checks run in order and stop at the first failure. Each check shows its own message, so
        ' this function shows none.
        Select Case True
            Case Not CheckConnect()

            Case Not VDActiveControl()

            Case ExistNullValue()

            Case ExistNoticia()

            Case Else
                retorno = True
        End Select
        Return retorno
    End Function

    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim ret = ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[")
        ' Uses the first control gathered by ControlsEntry that has a non-empty ErrorProvider
        ' message. That message is shown with the control's caption as the title.
        Dim ctrl As Control = (From X In ret Where Noticia.GetError(X) <> "").FirstOrDefault
        Dim retorno As Boolean = ctrl IsNot Nothing

        If retorno And showmsg Then
            MessageBox.Show(Noticia.GetError(ctrl), OForm.XETag.Caption(ctrl), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf (ctrl) Is TextBox Then FocusControl(ctrl)
        End If
        Return retorno
    End Function

    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' Appending ",3,2" supplies defaults for icon alignment and padding. An empty "error"
        ' attribute gives "3,2", and "1,5" gives "1,5,3,2", read as 1 and 5.
        Dim errData As String = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim Dados As String() = errData.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, CType(Convert.ToInt32(Dados(0)), ErrorIconAlignment))
        Noticia.SetIconPadding(sender, Convert.ToInt32(Dados(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function


    Private Function ExistNullValue() As Boolean
        Dim retorno As Boolean = False
        Dim ret = SelectCtrls(Me.Controls.OfType(Of TextBox), "nullvalue", True, {"0"})
        ' Only the first empty TextBox among those selected by their "nullvalue" attribute is
        ' reported and focused.
        Dim ctrl As TextBox = (From X In ret Where X.Text = "").FirstOrDefault
        retorno = ctrl IsNot Nothing
        If retorno Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(ctrl), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(ctrl)
        End If
        Return retorno
    End Function

    Private Sub FocusControl(sender As Control)
        Dim condCtrl As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            ' A TextBox must also be writable to take focus. When the target cannot take focus,
            ' focus goes to the sibling named in its "focusfound" attribute, if that sibling is
            ' visible and enabled.
            Case condCtrl And sender.Visible And sender.Enabled AndAlso Not DirectCast(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not condCtrl And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim nomeCtrl As String = OForm.XETag.Attribute(sender, "focusfound")
                If nomeCtrl <> "" Then
                    Dim ctrl As Control = sender.Parent.Controls(nomeCtrl)
                    If ctrl.Visible And ctrl.Enabled Then ctrl.Focus()
                End If
        End Select
    End Sub


    Private Sub InitGrid()
        dtDados.Rows.Clear()
        ' The grid's "notify" attribute lists the controls that become query columns. Their tab
        ' order sets the column order, and that list is the same one DG_DblClick uses.
        Dim ctrls() As String = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        Dim NeedField As IEnumerable(Of Control) = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ctrls)
        Dim ctrlOrder = NeedField.OrderBy(Function(X) X.TabIndex)

        ' The control whose "notify" contains ".order." gives the sort column, and the one with
        ' ".key." gives the primary key that PopGrid's Find depends on.
        Dim ctrlOrderBy As Control = (From X In ctrlOrder Where OForm.XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim ctrlKey As Control = (From X In ctrlOrder Where OForm.XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault
        Dim sqlSel = "Select "
        For Each itm In ctrlOrder
            If TypeOf itm Is Check Then
                ' Check columns are cast to BIT so they come back as Boolean values for the
                ' Checked property.
                sqlSel &= "Cast(" & itm.Name & " As BIT) " & itm.Name & ","
            Else
                sqlSel &= itm.Name & ","
            End If
        Next
        ' The table name comes from the grid's "insert" attribute.
        sqlSel = sqlSel.TrimEnd(",", ChrW(0)) & " From " & OForm.XETag.Attribute(dgDados, "insert") & " Order By " & ctrlOrderBy.Name
        Using daDados As New SqlDataAdapter(sqlSel, ETL.Global.SQLConnect)
            daDados.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = ctrlOrderBy.Name
        dtDados.PrimaryKey = {dtDados.Columns(ctrlKey.Name)}
        dgDados.DataSource = dtDados
        ' Cells cannot be edited in place. Changes go through the entry controls and InsertGrid.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each itm In ctrlOrder
            dgDados.Columns(itm.Name).Visible = itm.Visible
            dgDados.Columns(itm.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(itm, "format")
            dgDados.Columns(itm.Name).DefaultCellStyle.Alignment =
                                CType(OForm.XETag.Attribute(itm, "cola"), DataGridViewContentAlignment)
            ' Column width is the control width plus "colw". For example, 80 plus "20" gives 100,
            ' and an empty attribute adds 0 because Val returns 0.
            dgDados.Columns(itm.Name).Width = itm.Width + Val(OForm.XETag.Attribute(itm, "colw"))
        Next
        Dim lastCol As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column stretches to fill the remaining grid width.
        lastCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    Private Function MeClose(sender As Button) As Boolean
        Try
            ' Detaches validation from a focused TextBox so closing is not blocked by its
            ' Validating handler. Any error here is ignored.
            CheckExitForm()
        Catch ex As Exception

        End Try

        Me.Close()
        Return True
    End Function

    Private Sub RedeEmpresas_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' On each activation, the window handle is published in the main window's DDE text and the
        ' menu buttons are set for this form.
        AGEMDI.DDE.Text = Handle
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub RedeEmpresas_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Clears the form's error icons, background image and access object, resets the menu
        ' buttons, and then hands off to ExitForm.
        DelFormquery(Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing
        clsAcesso = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub


End Class
