' Maintains the Grupo table through a grid and a set of input controls, after checking at load
' that the current user may read this form. Which controls act as grid columns, SQL columns or
' required fields is decided by their tag attributes ("notify", "insert", "nullvalue"), so queries
' and column lists are built from those tags rather than written out. dtDados is the shared state:
' InitGrid fills it once and sets its key. Saving (InsertGrid), renaming the code (EditCodigo) and
' deleting (RemoveRow) then change it locally through PopGrid, PopEditGrid or Rows.Remove instead
' of reloading it. Database work runs on the shared ETL.Global.SQLConnect connection, and saves
' and renames each run in their own transaction.
Imports LandeDor
Imports MeGrid.DataGridViewRowExtension
Imports DBSQL
Imports ETL
Imports AGEClass
Imports OForm
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class Grupo
    ''' <summary>
    ''' Holds per-control validation messages; ExistNoticia blocks saving while any entry control
    ''' still has a non-empty message, and CancelInput clears them all.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' Grid data source; InitGrid sets its primary key, which PopGrid and PopEditGrid need for
    ''' Rows.Find by the GrupoNr text.
    ''' </summary>
    Private dtDados As New DataTable
    Private dgDados As MeGrid.Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos; Ler, Gravar and Excluir are treated as permissions where
    ''' zero means denied.
    ''' </summary>
    Private clsAcesso As New Acessocls
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' A range test on the raw key value, so F2 and F4 to F10 are also swallowed even
            ' though TeclasAcao does nothing for them; modified keys such as Alt+F4 carry modifier
            ' bits, fall above F11 and reach the next case.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(Controls.Item("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ' Apenas demonstativo, como programar as teclas de função F1, ... F11
    ' Deixei programada F1, F3 e F11
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search in the default browser with the form caption as the search
                ' term, spaces turned into plus signs.
                Process.Start("https://help.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Runs only under an attached debugger; the new form's DDE control receives the
                ' form name twice, comma-separated.
                If Debugger.IsAttached Then
                    Dim frmETL As New ETL.Programador
                    frmETL.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Order matters: access is checked first, XESeletor may close the form, and the grid must be
    ''' found before InitGrid uses dgDados; the GradeIns control is enabled only with write
    ''' permission.
    ''' </summary>
    Private Sub Grupo_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' verifica se tem Acessos ao Menu e Operação
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Controls, Name) Then Close() : Exit Sub
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError
        Controls.Item("GradeIns").Enabled = clsAcesso.Gravar <> 0
        InitGrid()
    End Sub
    ''' <summary>
    ''' Copies the chosen row into the input controls listed in the grid's "notify" attribute; check
    ''' boxes get the raw value as Boolean, others the formatted text shown in the grid. Each
    ''' selected control needs a column of the same name, and at least one control must match for
    ''' the final focus call.
    ''' </summary>
    Private Sub DG_DblClick(ByVal dgr As DataGridViewRow)
        Dim Fds = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(","))
        For Each Cx In Fds.OrderBy(Function(X) X.TabIndex)
            If TypeOf Cx Is Galdenix.Check Then
                CType(Cx, Galdenix.Check).Checked = CBool(dgr.Cells(Cx.Name).Value)
            Else
                Cx.Text = CStr(dgr.Cells(Cx.Name).FormattedValue)
            End If
        Next
        Fds.OrderBy(Function(X) X.TabIndex).First.Focus()
    End Sub
    ' Rotina para remover o Grupo em dgDados
    Private Sub RemoveRow(dgr As DataGridViewRow)
        Select Case True
            Case clsAcesso.Excluir = 0 : Exit Sub
            Case Not DBSQL.Funcs.CheckConnect() : Exit Sub
            Case MessageBox.Show("Confirma exclusão do Grupo?", Text, MessageBoxButtons.YesNo) = DialogResult.No
                Exit Sub
        End Select
        ' Loads the row into the input controls so the GrupoNr control holds this row's key for
        ' the @GrupoNr parameter built next.
        DG_DblClick(dgr)
        Dim Sql = "Delete From Grupo Where GrupoNr=@GrupoNr"
        Dim sqlParams = New List(Of SqlParameter) From {
             New SqlParameter("@GrupoNr", Controls.Item("GrupoNr").Text)
        }
        ' Each query builds a text naming the first Cliente or Fornecedor that still uses this
        ' group; both are passed to DeleteRow together with the delete statement.
        Dim Colecao As New ArrayList From {
            "Select Top 1 Concat('Cliente Nº ',ColaboradorNr,', contém este Grupo') ret From Cliente Where GrupoNr=@GrupoNr",
            "Select Top 1 Concat('Fornecedor Nº ',ColaboradorNr,', contém este Grupo') ret From Fornecedor Where GrupoNr=@GrupoNr"
        }
        Dim Ret As (Resp As String, Retcode As String) = ("", "")
        Ret = DBSQL.Funcs.DeleteRow(Colecao, Sql, sqlParams)
        ' Success means both returned strings are empty; the row is then removed from dtDados
        ' directly, so the grid updates without a reload.
        If (CStr(Ret.Resp) & CStr(Ret.Retcode)) = "" Then
            ' ROTINA LIMPA DATAGRID
            Dim dr As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(dr)
            CancelInput(True)
        Else
            If CStr(Ret.Retcode) <> "" Then
                DGCodes.AGESaveLog("Grupo Colaborador - RemoveRow", CStr(Ret.Retcode), "")
            End If
        End If
        ' Any response text is shown whether or not a return code was logged.
        If CStr(Ret.Resp) <> "" Then
            MessageBox.Show(CStr(Ret.Resp), Text, MessageBoxButtons.OK)
            ActiveControl.Focus()
        End If
    End Sub

    Private Sub DG_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs)
        ' Cancelling suppresses the grid's default error dialog for cell format or parse failures.
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' The active text box's validation handlers are detached only around Noticia.Clear and
    ''' LoadMoment, and are reattached before focus moves.
    ''' </summary>
    Private Sub CancelInput(Optional focus As Boolean = True)
        Dim Cx As Control = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If Cx IsNot Nothing Then
            RestoreTextValidating(Cx)
        End If
        If focus Then
            ' Picks the last qualifying TextBox in collection order, not by TabIndex.
            Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
        End If
    End Sub
    ''' <summary>
    ''' Type equality, not TypeOf, so only a plain TextBox has its handlers removed; subclasses go
    ''' to Case Else and keep them.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler CType(ActiveControl, TextBox).Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler CType(ActiveControl, TextBox).Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl
            Case Else
                Return Nothing
        End Select
    End Function
    Private Sub RestoreTextValidating(ByVal sender As TextBox)
        AddHandler CType(sender, TextBox).Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler CType(sender, TextBox).Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    ' Verifica se o Form tem acesso
    Private Function FormAcessos() As Boolean
        Dim UApl = New QSQL.UserApl
        drAcesso = UApl.GetAcesso(APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' Non-short-circuit And evaluates both sides; access needs both a returned row and Ler
        ' above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    Private Function InsertForm(Trans As SqlTransaction) As (regsaf As Integer, message As String, Ex As String)
        Dim Ret As (regsaf As Integer, message As String, Ex As String) = (0, "", "")
        Dim Fds = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+"})
        Dim Repdel = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {"u-"})
        Dim Repadd = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {"u+"})
        Dim sqlParams = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(Fds.Concat(Repdel).Concat(Repadd), sqlParams, False)
        sqlParams.Add(New SqlParameter("@GrupoNr", Controls.Item("GrupoNr").Text))
        Dim InsertSQL = "Insert Into Grupo(GrupoNr," : Dim ValueSQL = ") Values(@GrupoNr,"
        For Each ctl In Fds
            InsertSQL &= XETag.AliasIns(ctl) & ","
            ValueSQL &= "@" & ctl.Name & ","
        Next
        ' TrimEnd drops the comma left by the last loop pass before the value list is appended.
        InsertSQL = InsertSQL.TrimEnd(",") & ValueSQL.TrimEnd(",") & ")"
        Dim sqlUpdate = "UPDate Grupo Set "
        Dim sqlWhere = " Where GrupoNr=@GrupoNr"
        For Each ctlupdate In Fds
            sqlUpdate &= XETag.AliasIns(ctlupdate) & "=@" & ctlupdate.Name & ","
        Next
        sqlUpdate = sqlUpdate.TrimEnd(",") & sqlWhere
        Dim SqlCmd = String.Format(
            "if Exists(Select 1 From Grupo Where GrupoNr=@GrupoNr) {0} else {1}",
            sqlUpdate, InsertSQL)
        Try
            ' Runs inside the caller's transaction on the shared connection; InsertGrid decides
            ' commit or rollback from regsaf.
            Using cmd As New SqlCommand With {
            .CommandText = SqlCmd,
            .Connection = ETL.Global.SQLConnect,
            .Transaction = Trans
            }
                cmd.Parameters.AddRange(sqlParams.ToArray)
                Ret.regsaf = cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Any failure yields regsaf 0, which makes InsertGrid roll back and skip the grid
            ' update.
            Ret.regsaf = 0 : Ret.message = "Não foi possível Gravar Grupo." : Ret.Ex = ex.Message
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Mirrors a saved record into dtDados, keyed by the GrupoNr text: it adds a row when none is
    ''' found and overwrites one otherwise. ".tb-" controls are included, so every selected control
    ''' name must be a dtDados column.
    ''' </summary>
    Private Sub PopGrid()
        Dim Fds = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim dr As DataRow = dtDados.Rows.Find(Controls.Item("GrupoNr").Text)
        If dr Is Nothing Then
            dr = dtDados.NewRow
            For Each ctl In Fds
                dr(ctl.Name) = XETag.DbValue(ctl)
            Next
            dtDados.Rows.Add(dr)
        Else
            For Each ctl In Fds
                dr(ctl.Name) = XETag.DbValue(ctl)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Stamps the current user as default for UserCad and UserAlt and fills both timestamps as
    ''' day/month/year with milliseconds; the two Now calls can differ by a few milliseconds.
    ''' </summary>
    Private Sub SetUSer()
        For Each tag As String In {"UserCad", "UserAlt"}
            XETag.SetAttribute(Controls(tag), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        Controls.Item("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls.Item("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' Returns False only when validation fails; after any save attempt it returns True, success or
    ''' not. Commit happens only when at least one row was affected.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim Resp As (regsaf As Integer, message As String, ex As String) = (0, "", "")
        SetUSer()
        ' SetUSer runs before validation, so the timestamp fields are filled before the null-value
        ' check reads them.
        Select Case True
            Case Not VDDataEntry() : Return False
        End Select
        Using Trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            Resp = InsertForm(Trans)
            Try
                If Resp.regsaf > 0 Then Trans.Commit() Else Trans.Rollback()
            Catch ex As Exception
                ' A commit or rollback failure turns the result into a failure, so the grid stays
                ' unchanged.
                Resp.regsaf = 0 : Resp.message = "Erro - Conexão Banco de Dados." : Resp.ex = ex.Message
                Trans.Dispose()
            End Try
        End Using
        If Resp.message <> "" Then
            MessageBox.Show(Resp.message, Text, MessageBoxButtons.OK)
        End If
        If Resp.ex <> "" Then
            DGCodes.AGESaveLog(Name & "-InsertGrid", Resp.message, Resp.ex)
        End If
        ' The grid and inputs change only on success; on failure the entered values stay for
        ' correction.
        If Resp.regsaf > 0 Then
            PopGrid()
            CancelInput()
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Only a plain TextBox is validated; with no active control or another type the result is
    ''' True. On failure its text is reset from its "tag" attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim b As Boolean = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType = GetType(TextBox)
                b = OForm.Funcs.VDActiveControl(ActiveControl)
                If b Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return b
    End Function
    Private Function VDDataEntry() As Boolean
        VDDataEntry = False
        ' Select Case True takes the first true case, so checks run in order and stop at the first
        ' failure; only Case Else returns True.
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else
                VDDataEntry = True
        End Select
        Exit Function
        ' TextBox.Tag LostFocus {error,3,2},
        ' Sequencia "Name,validating,notValidating",{validate,informacao,idMaxsize}
    End Function
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' Finds the first TextBox or Label entry control with a non-empty error message; the
        ' message is shown under the control's caption.
        Dim Erro As Control = (From X In XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[") Where Noticia.GetError(X) <> "").FirstOrDefault
        ExistNoticia = Erro IsNot Nothing
        If ExistNoticia And showmsg Then
            MessageBox.Show(Noticia.GetError(Erro), XETag.Caption(Erro), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            If TypeOf Erro Is TextBox Then FocusControl(Erro)
        End If
    End Function

    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' ",3,2" supplies defaults: an empty "error" attribute gives ",3,2", trimmed to "3,2", so
        ' alignment 3 (MiddleRight) and padding 2; an attribute "1,5" gives "1,5,3,2", so 1 and 5
        ' win.
        Dim erro As String = XETag.Attribute(sender, "error") & ",3,2"
        Dim Param() = erro.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(Param(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(Param(1)))
        Noticia.SetError(sender, CStr(msg))
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    Private Function ExistNullValue() As Boolean
        ExistNullValue = False
        ' Text boxes selected by their "nullvalue" attribute with value "0" must not be empty; the
        ' first empty one is reported and focused.
        Dim P = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox), "nullvalue", True, {"0"})
        Dim Erro As TextBox = P.Where(Function(X) X.Text = "").FirstOrDefault
        ExistNullValue = Erro IsNot Nothing
        If ExistNullValue Then
            MessageBox.Show("Necessário informar.", XETag.Caption(Erro), MessageBoxButtons.OK)
            FocusControl(Erro)
        End If
    End Function
    Private Sub FocusControl(sender As Control)
        Dim isTextBox As Boolean = sender.GetType = GetType(TextBox)
        Select Case True
            ' Visible, enabled non-TextBox controls get focus directly; text boxes and hidden or
            ' disabled controls go through SetFocusFound.
            Case Not isTextBox And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                AGEControls.SetFocusFound(sender)
        End Select
    End Sub
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        Dim frm As New EditControl With {.ShowInTaskbar = False}
        frm.ShowForm(sender, "")
        ' The dialog reports its outcome through the button's "return" tag attribute, read after
        ' ShowForm.
        Return XETag.Attribute(sender, "return") = "true"
    End Function
    Private Function PreGrupoNr(sender As TextBox) As Boolean
        Return True
    End Function
    Private Sub TrueGrupoNr(sender As TextBox)
    End Sub
    Private Function EditCodigo(sender As Galdenix.Button) As Boolean
        If DBSQL.Funcs.CheckConnect() Then
            Dim Ret As (Regsaf As Integer, Message As String, Ex As String) = (0, "", "")
            SetUSer()
            Dim sqlParams = New List(Of SqlParameter) From {
                New SqlParameter("@GrupoNr", Controls.Item("GrupoNr").Text),
                New SqlParameter("@NewGrupo", sender.Parent.Controls("NewValue").Text),
                New SqlParameter("@Grupo", Controls.Item("Grupo").Text)
                }
            DBSQL.Funcs.CtrlsParameters(New List(Of Control) From {Controls.Item("UserAlt"), Controls.Item("Atualizado")}, sqlParams, False)
            Dim sqlUpdate = "Update Grupo Set GrupoNr=@NewGrupo,UserAlt=@UserAlt,Atualizado=@Atualizado Where GrupoNr=@GrupoNr"
            ' Placeholders 0, 1, 2, 4 and 5 only insert carriage returns; 3 carries the update
            ' statement.
            Dim sqlString = String.Format(
                "Declare @ret as varchar(250);{0} " &
                "Select @ret=Concat('Grupo ',Grupo,', possuí este novo código') From Grupo" & vbCrLf &
                " Where GrupoNr=@NewGrupo And Not GrupoNr=@GrupoNr{1} " &
                "if @ret Is null begin {2}{3}{4} " &
                "SELECT @@ROWCOUNT ret end {5} else Select @ret ret ",
                vbCr, vbCr, vbCr, sqlUpdate, vbCr, vbCr)
            DBSQL.Funcs.ClipDeclare(sqlParams)
            Using Trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                Try
                    Using cmd As New SqlCommand With {
                                .CommandText = sqlString,
                                .Connection = ETL.Global.SQLConnect,
                                .Transaction = Trans
                            }
                        cmd.Parameters.AddRange(sqlParams.ToArray)
                        Dim Ret1 = cmd.ExecuteScalar
                        Select Case True
                            Case IsNumeric(Ret1)
                                Ret.Regsaf = CInt(Ret1)
                            Case Else
                                Throw New AGEClass.DataException(Ret1.ToString)
                        End Select
                    End Using
                    ' Reached only when the scalar was numeric; a count of 0 is committed but
                    ' reported as no change.
                    Trans.Commit()
                Catch ex As AGEClass.DataException
                    Trans.Rollback()
                    Ret.Regsaf = 0 : Ret.Message = ex.Message
                Catch ex As Exception
                    Trans.Rollback()
                    Ret.Regsaf = 0 : Ret.Message = "Não foi possível Editar Código." : Ret.Ex = ex.Message
                End Try
            End Using
            If Ret.Ex <> "" Then
                DGCodes.AGESaveLog(String.Format("{0}-EdiCodigo", Name), Ret.Message, Ret.Ex)
            End If
            If Ret.Message <> "" Then MessageBox.Show(Ret.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            If Ret.Regsaf > 0 Then
                ' Passes the new code so the grid row found under the old key takes the new one.
                PopEditGrid(sender.ParentForm.Controls("NewValue").Text)
                CancelInput(False)
                ' Foca no Grid
                sender.GoFocus = CStr(CInt(Me.Controls.Item("dgDados").Handle))
            End If
            Return Ret.Regsaf > 0
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The row must be found under the old code before the GrupoNr control is overwritten;
    ''' afterwards the lookup would miss. The loop then writes the new key into the row.
    ''' </summary>
    Private Sub PopEditGrid(sender As String)
        Dim Fds = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim dr As DataRow = dtDados.Rows.Find(Controls.Item("GrupoNr").Text)
        Controls.Item("GrupoNr").Text = sender
        For Each ctl In Fds
            dr(ctl.Name) = XETag.DbValue(ctl)
        Next
    End Sub
    ''' <summary>
    ''' Builds the grid query from the controls named in the grid's "notify" attribute, in TabIndex
    ''' order, casting check controls to BIT so their columns are Boolean. With GrupoNr, Grupo and a
    ''' check Ativo, and "insert" set to Grupo, it becomes "Select GrupoNr,Grupo,Cast(Ativo As BIT)
    ''' Ativo From Grupo Order By GrupoNr". A control marked ".order." and one marked ".key." must
    ''' exist.
    ''' </summary>
    Private Sub InitGrid()
        ' Clearing first keeps a repeated load from duplicating rows.
        dtDados.Rows.Clear()
        Dim Fds = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False,
            XETag.Attribute(dgDados, "notify").Split(","))
        Dim Sql = "Select "
        For Each ctr In Fds.OrderBy(Function(X) X.TabIndex)
            If TypeOf ctr Is Galdenix.Check Then
                Sql &= "Cast(" & ctr.Name & " As BIT) " & ctr.Name & ","
            Else
                Sql &= ctr.Name & ","
            End If
        Next
        Dim Order = Fds.OrderBy(Function(X) X.TabIndex).Where(Function(X) XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim Key = Fds.OrderBy(Function(X) X.TabIndex).Where(Function(X) XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault
        Sql = Sql.TrimEnd(",", vbNullChar) & " From " & XETag.Attribute(dgDados, "insert") & " Order By " & Order.Name
        Using Adapt As New SqlDataAdapter(Sql, ETL.Global.SQLConnect)
            Adapt.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = Order.Name
        ' The key column makes Rows.Find work in PopGrid and PopEditGrid; duplicate key values in
        ' the loaded data would make this assignment fail.
        dtDados.PrimaryKey = {dtDados.Columns.Item(Key.Name)}
        dgDados.DataSource = dtDados
        ' Cells cannot be typed into; edits go through the input controls and are copied back by
        ' PopGrid.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each Gcp In Fds.OrderBy(Function(X) X.TabIndex)
            With dgDados.Columns
                .Item(Gcp.Name).Visible = Gcp.Visible
                .Item(Gcp.Name).DefaultCellStyle.Format = XETag.Attribute(Gcp, "format")
                ' The "cola" attribute is an integer used as DataGridViewContentAlignment; "colw"
                ' adds extra width, and Val turns non-numeric text into 0.
                .Item(Gcp.Name).DefaultCellStyle.Alignment = CInt(XETag.Attribute(Gcp, "cola"))
                .Item(Gcp.Name).Width = Gcp.Width + Val(XETag.Attribute(Gcp, "colw"))
            End With
        Next
        Dim deg As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column takes the remaining width.
        deg.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            ' Detaches the active text box's validation handlers so a failing validation cannot
            ' block Close; they are not reattached.
            CheckExitForm()
        Catch ex As Exception
            ' Somente para erro sem saída do Grid, obrigatório entrada de dados
        End Try
        Me.Close()
        Return True
    End Function

    Private Sub Grupo_Activated(sender As System.Object, e As System.EventArgs) Handles Me.Activated
        ' Publishes this form's window handle in the main window's DDE control each time the form
        ' becomes active.
        My.Forms.AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Undoes what the form set up: form query, error icons, background image and access object;
    ''' the menu flags set in Grupo_Activated are reset to zeros.
    ''' </summary>
    Private Sub Grupo_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
End Class
