' Maintains bank instruction records in a grid-backed form. On load it checks the user's access,
' then fills a grid from the table named in the grid's tag. The user can copy a row into the input
' controls, save them with one update-or-insert statement inside a transaction, or delete a row
' after checking that no bank account references it. Which controls become SQL columns and
' parameters depends on their tag attributes, read through the OForm helpers. dtDados is the
' shared state: InitGrid loads it and sets its key, and PopGrid and RemoveRow keep it in step with
' the database after each successful write.
Imports System.Data.SqlClient

Public Class BancoInstrucao
    ''' <summary>
    ''' Holds one error message per control; ExistNoticia blocks saving while any selected control
    ''' still has one, and CancelInput and FormClosed clear it.
    ''' </summary>
    Dim Noticia As New ErrorProvider
    Dim TTipForm As ToolTip
    ''' <summary>
    ''' Its primary key is built by InitGrid from the controls tagged ".key.", ordered by TabIndex.
    ''' Rows.Find in PopGrid passes BancoNr then InstrucaoNr, so the key columns must be in that
    ''' order.
    ''' </summary>
    Dim dtDados As DataTable = New DataTable
    Dim dgDados As MeGrid.Grid
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos; its Ler, Gravar and Excluir values gate opening, saving
    ''' and deleting, with zero meaning not allowed.
    ''' </summary>
    Dim clsAcesso As AGEClass.Acessocls = New AGEClass.Acessocls

#Region "Funções Form"
    ''' <summary>
    ''' Runs before the focused control sees the key. F1 to F11 are consecutive key codes, so the
    ''' range test catches them only without modifiers, since modifier bits push the value above
    ''' F11. Alt+F4 goes through MeClose so the validation handlers are detached before closing.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' Teclas de funções
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            ' Teclas de funções associadas ao Alt
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(CType(Controls("MeClose"), Galdenix.Button))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    ''' <summary>
    ''' F1 searches the help site using the form caption with spaces turned into "+". F11 acts only
    ''' under a debugger. Other keys in the F1–F11 range do nothing here but were still marked
    ''' handled by ProcessCmdKey.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1

                Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()

            Case Keys.F11

                If Debugger.IsAttached Then
                    Dim objProgramador As ETL.Programador = New ETL.Programador
                    objProgramador.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select

    End Sub

    Private Sub BancoInstrucao_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Releases form state in order: the query registration, the error icons, the image and the
    ''' access object. The toolbar is reset before ExitForm runs last.
    ''' </summary>
    Private Sub BancoInstrucao_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing

        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' Two gates run in order: missing read access shows a message, and a failed XESeletor closes
    ''' silently. Either way Exit Sub stops the grid from being set up.
    ''' </summary>
    Private Sub BancoInstrucao_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If

        If Not OForm.Funcs.XESeletor(Controls, Name) Then
            Me.Close()
            Exit Sub
        End If
        ' Searches nested containers, because the grid may not be a direct child of the form.
        dgDados = Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError
        ' The insert button is usable only when the access row grants writing.
        Controls("GradeIns").Enabled = clsAcesso.Gravar <> 0

        InitGrid()
    End Sub

    ''' <summary>
    ''' Uses the same "notify" filter as InitGrid, so each selected control has a grid column of the
    ''' same name. Checkboxes take the raw cell value; other controls take FormattedValue, so the
    ''' column formats set in InitGrid carry over into the text.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim fNotifys() As String = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim sFields = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, fNotifys).OrderBy(Function(X) X.TabIndex)
        For Each c In sFields
            If TypeOf c Is Galdenix.Check Then
                DirectCast(c, Galdenix.Check).Checked = dgr.Cells(c.Name).Value
            Else
                c.Text = dgr.Cells(c.Name).FormattedValue
            End If
        Next

        sFields.First.Focus()
    End Sub

    ''' <summary>
    ''' Select Case True tests the cases in order and stops at the first true one, so the
    ''' confirmation box appears only when delete access and the connection both pass.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)
        Select Case True
            Case clsAcesso.Excluir = 0
                Exit Sub
            Case Not DBSQL.Funcs.CheckConnect()
                Exit Sub
            Case MessageBox.Show("Confirma exclusão da Instrução?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.None) = DialogResult.No
                Exit Sub
        End Select
        ' Loads the row into the controls first, because the delete parameters below read the keys
        ' from BancoNr and InstrucaoNr.
        DG_DblClick(dgr)

        Dim sSQL As String = "Delete From BancoInstrucao Where BancoNr=@BancoNr and InstrucaoNr=@InstrucaoNr"
        Dim param As New List(Of SqlParameter)
        param.Add(New SqlParameter("@BancoNr", Controls("BancoNr").Text))
        param.Add(New SqlParameter("@InstrucaoNr", Controls("InstrucaoNr").Text))
        ' Two reference checks, one per instruction column of BancoConta. A hit returns a sentence
        ' naming the account, which DeleteRow reports back in Cnt.
        Dim lsql As New ArrayList From {
                "Select Top 1 Concat('Conta Bancária Nº ',BancoNr,' - ',ContaBancaria,', contém esta Instrução') ret From BancoConta Where BancoNr=@BancoNr and Instrucao1=@InstrucaoNr",
                "Select Top 1 Concat('Conta Bancária Nº ',BancoNr,' - ',ContaBancaria,', contém esta Instrução') ret From BancoConta Where BancoNr=@BancoNr and Instrucao2=@InstrucaoNr"
            }

        Dim ret As (Cnt As String, Logs As String) = ("", "")
        ret = DBSQL.Funcs.DeleteRow(lsql, sSQL, param)
        ' Success only when both the reference message and the log are empty. The bound row is
        ' then removed from dtDados, so the grid updates without reloading.
        If ret.Cnt & ret.Logs = "" Then
            Dim drw As DataRow = DirectCast(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(drw)
            CancelInput()
        ElseIf ret.Logs <> "" Then
            DGCodes.AGESaveLog("BancoInstrucao - RemoveRow", ret.Logs, "")
        End If

        ' A reference message, such as an account still using this instruction, is shown to the
        ' user instead of being logged.
        If ret.Cnt <> "" Then
            MessageBox.Show(ret.Cnt, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            ActiveControl.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Cancelling suppresses the grid's default error dialog for cell values that fail to format.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' The active TextBox's validation handlers are detached while LoadMoment resets the controls,
    ''' so clearing their text does not trigger validation, and are reattached afterwards. When
    ''' focus is True, focus goes to the last visible, enabled TextBox that is a tab stop.
    ''' </summary>
    Private Sub CancelInput(Optional focus As Boolean = True)
        Dim s = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If s IsNot Nothing Then RestoreTextValidating(s)

        If focus Then
            Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
        End If
    End Sub

    ''' <summary>
    ''' Matches the exact TextBox type only, since it compares GetType. It returns the control so
    ''' that CancelInput can restore its handlers.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Select Case ActiveControl.GetType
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
#End Region

#Region "BD"

    ''' <summary>
    ''' True only when an access row exists and its read permission is positive.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim clsBD As QSQL.UserApl = New QSQL.UserApl
        drAcesso = clsBD.GetAcesso(AGEClass.APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    ''' <summary>
    ''' Three tag filters are used. ".tb+" controls become the written columns, and "u-" and "u+"
    ''' controls only add parameters. Column names come from AliasIns while parameter names are "@"
    ''' plus the control name, so the two can differ.
    ''' </summary>
    Private Function InsertForm(Trans As SqlTransaction) As (ID As Integer, Msg As String, err As String)
        Dim ret As (id As Integer, msg As String, err As String) = (0, "", "")

        Dim sFIns = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+"})
        Dim sFUps = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {"u-"})
        Dim sFpks = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {"u+"})

        Dim param As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(sFIns.Concat(sFUps).Concat(sFpks), param, False)
        param.Add(New SqlParameter("@BancoNr", Controls("BancoNr").Text))
        param.Add(New SqlParameter("@InstrucaoNr", Controls("InstrucaoNr").Text))
        Dim sIns As String = "Insert Into BancoInstrucao(BancoNr,InstrucaoNr,"
        Dim sVal As String = ") Values(@BancoNr,@InstrucaoNr,"
        For Each c In sFIns
            sIns &= OForm.XETag.AliasIns(c) & ","
            sVal &= "@" & c.Name & ","
        Next
        ' For fields A and B this yields "Insert Into BancoInstrucao(BancoNr,InstrucaoNr,A,B) Values(@BancoNr,@InstrucaoNr,@A,@B)".
        ' sFIns must not be empty, or the Set list below is empty.
        sIns = sIns.TrimEnd(",") & sVal.TrimEnd(",") & ")"

        Dim sUpd As String = "UPDate BancoInstrucao Set "
        Dim sWhe = " Where BancoNr=@BancoNr And InstrucaoNr=@InstrucaoNr"
        For Each c In sFIns
            sUpd &= OForm.XETag.AliasIns(c) & "=@" & c.Name & ","
        Next
        sUpd = sUpd.TrimEnd(",") & sWhe

        ' Checks for the key and then runs either the update or the insert in one round trip, so
        ' the same call saves both new and existing instructions.
        Dim sSql = $"if Exists(Select 1 From BancoInstrucao{sWhe}) {sUpd} else {sIns}"

        Try
            Using cmd As New SqlCommand With {.CommandText = sSql, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(param.ToArray)
                ' Rows affected; InsertGrid commits only when this is above zero.
                ret.id = cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            ' Zero marks failure. msg is shown to the user and err keeps the exception text for
            ' the log.
            ret.id = 0
            ret.msg = "Não foi possível Gravar Instrução."
            ret.err = ex.Message
        End Try

        Return ret
    End Function
#End Region

#Region "Grade"

    ''' <summary>
    ''' Mirrors a successful save into dtDados. Find uses the composite key: a missing row is added
    ''' and an existing row is overwritten. Both ".tb-" and ".tb+" controls are copied, so
    ''' display-only columns refresh too.
    ''' </summary>
    Private Sub PopGrid()
        Dim sFields = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim drw1 = dtDados.Rows.Find({Controls("BancoNr").Text, Controls("InstrucaoNr").Text})
        If drw1 Is Nothing Then
            Dim drw0 = dtDados.NewRow
            For Each c In sFields
                drw0(c.Name) = OForm.XETag.DbValue(c)
            Next

            dtDados.Rows.Add(drw0)
        Else
            For Each c In sFields
                drw1(c.Name) = OForm.XETag.DbValue(c)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Sets the audit user defaults and stamps both timestamp controls as day/month/year with
    ''' milliseconds before validation and saving read them.
    ''' </summary>
    Private Sub SetUSer()
        For Each u In {"UserCad", "UserAlt"}
            OForm.XETag.SetAttribute(Controls(u), "defaultvalue", ETL.[Global].keyUserNr.ToString)
        Next

        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    ''' <summary>
    ''' Returns False only when validation fails; a failed save still returns True after the
    ''' message. The transaction commits only when InsertForm reports rows written and rolls back
    ''' otherwise.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor

        Dim ret As (id As Integer, msg As String, err As String) = (0, "", "")

        SetUSer()
        Select Case True
            Case Not VDDataEntry()
                Return False
        End Select

        Using Trans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction()
            ret = InsertForm(Trans)
            Try
                If ret.id > 0 Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If

            Catch ex As Exception
                ret.id = 0
                ret.msg = "Erro - Conexão Banco de Dados."
                ret.err = ex.Message
                Trans.Dispose()
            End Try
        End Using

        If ret.msg <> "" Then MessageBox.Show(ret.msg, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        If ret.err <> "" Then DGCodes.AGESaveLog($"{Name}-InsertGrid", ret.msg, ret.err)

        ' The grid and inputs are refreshed only after a commit, so a failed save leaves the typed
        ' values in place for correction.
        If ret.id > 0 Then
            PopGrid()
            CancelInput()
        End If

        Cursor.Current = Cursors.Default
        Return True
    End Function
#End Region

#Region "Validações"
    ''' <summary>
    ''' Passes when nothing is focused or the focus is not a TextBox. A TextBox that fails
    ''' validation gets its text reverted to the value stored in its "tag" attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ret As Boolean = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType = GetType(TextBox)
                ret = OForm.Funcs.VDActiveControl(CType(ActiveControl, TextBox))
                If ret Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Each of the first four cases is a failure that shows its own message, and the first true one
    ''' ends the check. True is returned only when all of them pass.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim ret As Boolean = False
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else
                Return True
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Among the TextBox and Label controls chosen by ControlsEntry, it finds the first that still
    ''' has a Noticia error. Only a TextBox gets focus, because a Label cannot be edited.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim nt As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim ret As Boolean = nt IsNot Nothing
        If ret And showmsg Then
            MessageBox.Show(Noticia.GetError(nt), OForm.XETag.Caption(nt), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf nt Is TextBox Then FocusControl(nt)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Appends default values to the control's "error" attribute. With no attribute, ",3,2" trims
    ''' to "3,2": alignment 3 (MiddleRight) and padding 2. With "1,5" the result is "1,5,3,2",
    ''' giving alignment 1 and padding 5.
    ''' </summary>
    Private Sub ShowNoticia(sender As Object, msg As Object)
        Dim sError As String = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim vError As String() = sError.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(vError(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(vError(1)))
        Noticia.SetError(sender, msg)
    End Sub

    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    ''' <summary>
    ''' Finds the first selected TextBox tagged with nullvalue "0" whose text is empty, then asks
    ''' for it and focuses it.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim ret As Boolean = False
        Dim nt As TextBox = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault

        ret = nt IsNot Nothing
        If ret Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(nt), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(nt)
        End If
        Return ret

    End Function
    ''' <summary>
    ''' A visible, enabled control that is not a TextBox gets focus directly; everything else goes
    ''' through SetFocusFound.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Dim isText As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            Case Not isText And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                AGEControls.SetFocusFound(sender)
        End Select
    End Sub

    ''' <summary>
    ''' The result is read from the button's "return" attribute after ShowForm comes back; True only
    ''' when it equals "true".
    ''' </summary>
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        Dim ec As EditControl = New EditControl With {
            .ShowInTaskbar = False
        }
        ec.ShowForm(sender, "")
        Return OForm.XETag.Attribute(sender, "return") = "true"
    End Function

    ''' <summary>
    ''' Enables the code-edit button only when Grupo is filled and the sender's text is non-empty
    ''' and equal to its stored tag value, meaning it is unchanged since loading.
    ''' </summary>
    Private Function PreGrupoNr(sender As TextBox) As Boolean
        Controls("EDGrupoNr").Enabled = Controls("Grupo").Text <> "" And sender.Text <> "" And sender.Text = OForm.XETag.Attribute(sender, "tag")
        Return True
    End Function

    Private Sub TrueGrupoNr(sender As TextBox)
        Controls("EDGrupoNr").Enabled = False
    End Sub

    Private Function EditCodigo(sender As Galdenix.Button) As Boolean
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
                Return False
        End Select
        Dim ret As (id As Integer, msg As String, err As String) = (0, "", "")
        SetUSer()
        Dim param As List(Of SqlParameter)
        Dim kid As New List(Of Control) From {Controls("UserAlt"), Controls("Atualizado")}
        param = New List(Of SqlParameter) From {
            New SqlParameter("@GrupoNr", Controls("GrupoNr").Text),
            New SqlParameter("@NewGrupo", sender.Parent.Controls("NewValue").Text),
            New SqlParameter("@Grupo", Controls("Grupo").Text)
        }
        DBSQL.Funcs.CtrlsParameters(kid, param, False)

        Dim sUpd As String = "Update Grupo Set GrupoNr=@NewGrupo,UserAlt=@UserAlt,Atualizado=@Atualizado Where GrupoNr=@GrupoNr"
        Dim sSql As String = $"Declare @ret as varchar(250);{ControlChars.Cr} Select @ret=Concat('Grupo ',Grupo,', possuí este novo código') From Grupo
 Where GrupoNr=@NewGrupo And Not GrupoNr=@GrupoNr{ControlChars.Cr} if @ret Is null begin {ControlChars.Cr}{sUpd}{ControlChars.Cr} SELECT @@ROWCOUNT ret end {ControlChars.Cr} else Select @ret ret "
        DBSQL.Funcs.ClipDeclare(param)

        Using Trans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
            Try
                Using cmd As New SqlCommand With {.CommandText = sSql, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                    cmd.Parameters.AddRange(param.ToArray)
                    Dim obj = cmd.ExecuteScalar()

                    Select Case True
                        Case IsNumeric(obj) : ret.id = obj
                        Case Else : Throw New AGEClass.DataException(obj.ToString)
                    End Select

                End Using

                Trans.Commit()
            Catch ex As AGEClass.DataException
                Trans.Rollback()
                ret.id = 0
                ret.msg = ex.Message
            Catch ex As Exception
                Trans.Rollback()
                ret.id = 0
                ret.msg = "Não foi possível Editar Código."
                ret.err = ex.Message
            End Try
        End Using
        If ret.err <> "" Then
            DGCodes.AGESaveLog($"{Name}-EdiCodigo", ret.msg, ret.err)
        End If
        If ret.msg <> "" Then
            MessageBox.Show(ret.msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' On success the grid row takes the new code and the inputs are reset without moving
        ' focus. GoFocus is then set to the grid handle.
        If ret.id > 0 Then
            PopEditGrid(sender.ParentForm.Controls("NewValue").Text)
            CancelInput(False)
            sender.GoFocus = Controls("dgDados").Handle
        End If

        Return ret.id > 0
    End Function

    ''' <summary>
    ''' Finds the row by the current GrupoNr before the text is replaced with the new code, since
    ''' Find needs the old key value.
    ''' </summary>
    Private Sub PopEditGrid(sender As String)
        Dim sFields = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim drw1 = dtDados.Rows.Find(Controls("GrupoNr").Text)
        Controls("GrupoNr").Text = sender

        For Each c In sFields
            drw1(c.Name) = OForm.XETag.DbValue(c)
        Next

    End Sub
#End Region

#Region "Grid Edição"
    ''' <summary>
    ''' Builds the select from the controls chosen by the grid's "notify" filter. For BancoNr,
    ''' InstrucaoNr and a checkbox Ativo it yields "Select BancoNr,InstrucaoNr,Cast(Ativo As BIT)
    ''' Ativo From &lt;table&gt; Order By &lt;order column&gt;". The cast makes checkbox columns
    ''' bind as Boolean.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()
        Dim fNotifys() As String = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        Dim sFields = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, fNotifys).OrderBy(Function(X) X.TabIndex)
        ' The first control whose "notify" contains ".order." sets both the SQL order and the view
        ' sort.
        Dim sKey = sFields.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault

        Dim sPkey = sFields.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key."))

        Dim sSel = "Select "
        For Each c In sFields
            If TypeOf c Is Galdenix.Check Then
                sSel &= "Cast(" & c.Name & " As BIT) " & c.Name & ","
            Else
                sSel &= c.Name & ","
            End If
        Next

        sSel = sSel.TrimEnd(",", Nothing) & " From " & OForm.XETag.Attribute(dgDados, "insert") & " Order By " & sKey.Name

        Using adapter As New SqlDataAdapter(sSel, ETL.[Global].SQLConnect)
            adapter.Fill(dtDados)
        End Using

        dtDados.DefaultView.Sort = sKey.Name
        ' The key is needed for Rows.Find in PopGrid and PopEditGrid.
        dtDados.PrimaryKey = sPkey.Select(Function(X) dtDados.Columns(X.Name)).ToArray

        dgDados.DataSource = dtDados
        ' Users cannot type into cells; every change goes through the input controls and the save
        ' path.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically

        For Each c In sFields
            dgDados.Columns(c.Name).Visible = c.Visible
            dgDados.Columns(c.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(c, "format")
            dgDados.Columns(c.Name).DefaultCellStyle.Alignment = OForm.XETag.Attribute(c, "col" & "a")
            ' Column width is the control's width plus the "colw" offset; Val gives zero when the
            ' attribute is absent.
            dgDados.Columns(c.Name).Width = c.Width + Val(OForm.XETag.Attribute(c, "colw"))
        Next

        ' The last visible column fills the remaining width, so the grid has no empty strip on the
        ' right.
        Dim w = dgDados.VisibleColumns.LastOrDefault
        w.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

    End Sub
#End Region

#Region "Botões Ações"
    ''' <summary>
    ''' Detaches the active TextBox's validation handlers so a failing validation cannot block
    ''' closing; any error while doing so is ignored.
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
