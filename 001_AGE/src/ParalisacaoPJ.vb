' Windows Forms screen that keeps the ParalisacaoPJ table of stoppage reasons. It loads the rows,
' joined to their responsibility description, into a DataTable bound to a grid. A selected grid
' row can be copied into the entry controls, and those controls are saved back as an insert or
' update inside one SQL transaction, then copied into the DataTable. Which controls take part in
' each step is chosen by tag attributes read through OForm helpers, so control names must match
' grid column names and SQL parameter names. An empty ParalisacaoNr marks a new record.
Imports Galdenix
Imports System.Data.SqlClient
Imports AGEClass
Imports DBSQL.Funcs
Imports ETL.[Global]
Public Class ParalisacaoPJ
    ''' <summary>
    ''' Holds the per-control validation messages. ExistNoticia scans it before saving and
    ''' CancelInput clears it.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' InitGrid sets ParalisacaoNr as the primary key, which lets PopGrid find rows with Rows.Find.
    ''' </summary>
    Private dtDados As DataTable = New DataTable
    Private dgDados As MeGrid.Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos. Ler must be above 0 to open the form, Gravar must equal
    ''' 1 to enable GradeIns, and Excluir must be nonzero to delete.
    ''' </summary>
    Private clsAcesso As New Acessocls
  ''' <summary>
  ''' F1 to F11 form a contiguous range of key codes, so one comparison catches all of them. Alt+F4
  ''' carries the Alt modifier bit, which puts it outside that range and into the second case.
  ''' Returning True stops the key from reaching the focused control.
  ''' </summary>
  Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
    Select Case True
      Case keyData >= Keys.F1 And keyData <= Keys.F11
        TeclasAcao(keyData)
        Return True
      Case keyData = (Keys.Alt Or Keys.F4)
        MeClose(Controls("MeClose"))
        Return True
    End Select
    Return MyBase.ProcessCmdKey(msg, keyData)
  End Function
  Private Sub TeclasAcao(ByVal Tecla As Keys)
    Select Case Tecla
      ' The search term is the form caption with spaces turned into plus signs, for example
      ' "Paralisacao PJ" becomes "Paralisacao+PJ".
      Case Keys.F1 : Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
      Case Keys.F3 : CancelInput()
      Case Keys.F11
        If Debugger.IsAttached Then
          Dim formDDE = New ETL.Programador
          formDDE.Controls.Item("DDE").Text = Name & "," & Name & ","
        End If
    End Select
  End Sub
  ''' <summary>
  ''' The access check comes first, then XESeletor; if either fails the form closes before the grid
  ''' is touched.
  ''' </summary>
  Private Sub ParalisacaoPJ_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    If FormAcessos() = False Then
      MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Close()
      Exit Sub
    End If
    If OForm.Funcs.XESeletor(Controls, Name) = False Then
      Close()
      Exit Sub
    End If
    dgDados = Controls.Find("dgdados", True).FirstOrDefault
    ' DG_DataError cancels every binding or format error, so bad cell values do not raise
    ' exception dialogs.
    AddHandler DirectCast(dgDados, DataGridView).DataError, AddressOf DG_DataError
    ' The comparison is evaluated first and its Boolean result is assigned, so the control is
    ' enabled only when Gravar is exactly 1.
    Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
    InitGrid()
  End Sub
  ''' <summary>
  ''' Copies the row into the insert controls listed in the grid's notify attribute, matching each
  ''' control to the cell column of the same name. FormattedValue makes the text match what the grid
  ''' displays. ctrls.First expects at least one matching control.
  ''' </summary>
  Private Sub DG_DblClick(dgr As DataGridViewRow)
    Dim ToNotify() As String = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
    Dim ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, ToNotify) _
              .OrderBy(Function(X) X.TabIndex)
    For Each ctrl In ctrls
      If TypeOf ctrl Is Check Then
        DirectCast(ctrl, Check).Checked = CBool(dgr.Cells(ctrl.Name).Value)
      Else
        ctrl.Text = CStr(dgr.Cells(ctrl.Name).FormattedValue)
      End If
    Next
    ctrls.First.Focus()
  End Sub
  ''' <summary>
  ''' Needs delete rights, a live connection and a Yes answer. DG_DblClick is called first so that
  ''' the ParalisacaoNr control holds this row's key, which CDec then reads.
  ''' </summary>
  Private Sub RemoveRow(dgr As DataGridViewRow)
    If clsAcesso.Excluir = 0 Then Exit Sub
    If CheckConnect() = False Then Exit Sub
    If MessageBox.Show("Confirma exclusão do Motivo?", Text, MessageBoxButtons.YesNo) = DialogResult.No Then Exit Sub
    DG_DblClick(dgr)
    Dim DeletaSQL As String = "Delete From ParalisacaoPJ Where ParalisacaoNr=@ParalisacaoNr"
    Dim SQLParamers As New List(Of SqlParameter)
    SQLParamers.Add(New SqlParameter("@ParalisacaoNr", CDec(Controls("ParalisacaoNr").Text)))
    Dim Wheres As New ArrayList
    Dim ret As (Alerta As String, MsgErr As String) = ("", "")
    ret = DeleteRow(Wheres, DeletaSQL, SQLParamers)
    ' Success means both the alert and the error are empty. Removing the DataRow updates the bound
    ' grid without a reload.
    If ret.Alerta + ret.MsgErr = "" Then
      'apagar linha grid
      Dim DelRowView As DataRowView = dgr.DataBoundItem
      Dim DelRow As DataRow = DelRowView.Row
      dtDados.Rows.Remove(DelRow)
      CancelInput()
    ElseIf ret.MsgErr <> "" Then
      DGCodes.AGESaveLog("ParalisacaoPJ - RemoveRow", ret.MsgErr, "")
    End If
    If ret.Alerta <> "" Then
      MessageBox.Show(ret.Alerta, Text, MessageBoxButtons.OK)
      ActiveControl.Focus()
    End If
  End Sub
  Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
    e.Cancel = True
  End Sub
  ''' <summary>
  ''' Handlers are taken off the active TextBox so that LoadMoment's reset does not fire validation
  ''' on it, then put back. Focus then goes to the last visible, enabled tab-stop TextBox.
  ''' </summary>
  Private Sub CancelInput()
    Dim ActvCtrl As Control = CheckExitForm()
    Noticia.Clear()
    OForm.ext.LoadMoment(Me, True)
    If ActvCtrl IsNot Nothing Then RestoreTextValidating(ActvCtrl)
    Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
  End Sub
  ''' <summary>
  ''' The exact type is compared, so a control derived from TextBox returns Nothing here.
  ''' </summary>
  Private Function CheckExitForm() As Control
    If ActiveControl Is Nothing Then Return Nothing
    Select Case ActiveControl.GetType
      Case GetType(TextBox)
        RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
        RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
        Return ActiveControl
      Case Else : Return Nothing
    End Select
  End Function
  Private Sub RestoreTextValidating(sender As TextBox)
    AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
    AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
  End Sub
  ''' <summary>
  ''' And evaluates both sides. Access needs a returned row and Ler greater than 0.
  ''' </summary>
  Private Function FormAcessos() As Boolean
    Dim acess As New QSQL.UserApl
    drAcesso = acess.GetAcesso(AGEClass.APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
    Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
  End Function
  Private Function InsertForm(Trans As SqlTransaction) As (IDMov As Integer, MsgAlert As String, MsgErr As String)
    InsertForm = (0, "", "")
    Dim ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False,
              {".tb+", "u-"})

    Dim SQLParamers As New List(Of SqlParameter)
    CtrlsParameters(ctrls, SQLParamers, False)
    Dim IQRY = "Insert Into ParalisacaoPJ("
    Dim VQRY = ") Values("
    For Each cmp In ctrls : IQRY &= OForm.XETag.AliasIns(cmp) & "," : VQRY &= "@" & cmp.Name & "," : Next
    ' Drops the trailing comma, so "(A,B," becomes "(A,B". VQRY gets its closing parenthesis on
    ' the next line.
    IQRY = IQRY.TrimEnd(",")
    VQRY = VQRY.TrimEnd(",") & ")"
    Dim InsQry As String = "Declare @ret as Decimal;" & vbCr
    InsQry &= "Select @ret=ParalisacaoNr From ParalisacaoPJ Where Paralisacao=@Paralisacao " & vbCr
    InsQry &= "if @ret Is null begin " & vbCr
    InsQry &= IQRY & VQRY & vbCr
    InsQry &= "  SELECT SCOPE_IDENTITY() ret end " & vbCr
    InsQry &= " else Select Concat('nº ',@ret) ret "
    Try
      Using sqlComm As New SqlCommand() With {.CommandText = InsQry, .Connection = SQLConnect, .Transaction = Trans}
        sqlComm.Parameters.AddRange(SQLParamers.ToArray)
        Dim resulttrans = sqlComm.ExecuteScalar
        Select Case True
          Case IsNumeric(resulttrans)
            InsertForm.IDMov = resulttrans
            ' Writing the new identity back lets PopGrid find or add the row by key.
            Controls("ParalisacaoNr").Text = InsertForm.IDMov
          Case Else : InsertForm.MsgAlert = "Motivo já cadastrado com o " & resulttrans.ToString
        End Select
      End Using
    Catch ex As Exception
      InsertForm.IDMov = 0
      InsertForm.MsgAlert = "Não foi possível inserir Motivo."
      InsertForm.MsgErr = ex.Message
    End Try
  End Function
  Private Function EditForm(Trans As SqlTransaction) As (IDMov As Integer, MsgAlert As String, MsgErr As String)
    EditForm = (0, "", "")
    Dim cWhere = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False,
              {".tb-"})
    Dim ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False,
              {".tb+", "u+"})
    Dim SQLParamers As New List(Of SqlParameter)
    CtrlsParameters(cWhere, SQLParamers, False)
    CtrlsParameters(ctrls, SQLParamers, False)
    Dim UQRY = "UPDate ParalisacaoPJ Set "
    Dim wUQRY = " Where "
    For Each cmp In ctrls : UQRY &= OForm.XETag.AliasIns(cmp) & "=@" & cmp.Name & "," : Next
    For Each cmp In cWhere : wUQRY &= OForm.XETag.AliasIns(cmp) & "=@" & cmp.Name & " And " : Next
    UQRY = UQRY.TrimEnd(",")
    ' Removes the final five-character " And " left by the loop.
    wUQRY = wUQRY.Substring(0, wUQRY.Length - " And ".Length)
    Dim EditQry As String = "Declare @ret as Decimal;" & vbCr
    EditQry &= "Select @ret=ParalisacaoNr From ParalisacaoPJ Where Paralisacao=@Paralisacao And Not ParalisacaoNr=@ParalisacaoNr " & vbCr
    EditQry &= "if @ret Is null begin " & vbCr
    EditQry &= UQRY & wUQRY & vbCr
    EditQry &= "  SELECT @@ROWCOUNT ret end " & vbCr
    EditQry &= " else Select Concat('nº ',@ret) ret "
    Try
      Using sqlComm As New SqlCommand() With {.CommandText = EditQry, .Connection = SQLConnect, .Transaction = Trans}
        sqlComm.Parameters.AddRange(SQLParamers.ToArray)
        Dim resulttrans = sqlComm.ExecuteScalar
        Select Case True
          Case IsNumeric(resulttrans) : EditForm.IDMov = resulttrans
          Case Else : EditForm.MsgAlert = "Motivo já cadastrado com o " & resulttrans.ToString
        End Select
      End Using
    Catch ex As Exception
      EditForm.IDMov = 0
      EditForm.MsgAlert = "Não foi possível editar Motivo."
      EditForm.MsgErr = ex.Message
    End Try
  End Function
  ''' <summary>
  ''' Adds a new DataRow, or overwrites the existing one found by key, with the DbValue of each
  ''' insert control. This requires ParalisacaoNr to hold a number.
  ''' </summary>
  Private Sub PopGrid()
    Dim ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False,
              {".tb-", ".tb+", ".tb"})
    Dim dtR As DataRow = dtDados.Rows.Find(CDec(Controls("ParalisacaoNr").Text))
    If dtR Is Nothing Then
      dtR = dtDados.NewRow
      For Each cmp In ctrls
        dtR.Item(cmp.Name) = OForm.XETag.DbValue(cmp)
      Next
      dtDados.Rows.Add(dtR)
    Else
      For Each cmp In ctrls
        dtR.Item(cmp.Name) = OForm.XETag.DbValue(cmp)
      Next
    End If
  End Sub
  ''' <summary>
  ''' Sets the defaultvalue attribute of UserCad and UserAlt to the current user, and stamps both
  ''' time fields with the same format down to milliseconds.
  ''' </summary>
  Private Sub SetUSer()
    Dim UserTags() As String = {"UserCad", "UserAlt"}
    For Each UserTag In UserTags
      OForm.XETag.SetAttribute(Controls(UserTag), "defaultvalue", keyUserNr.ToString)
    Next
    Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
  End Sub
  ''' <summary>
  ''' The order is: stamp the user and time, validate, open a transaction, insert or edit, then
  ''' commit only when IDMov is above 0. Messages are shown after the transaction is closed, and the
  ''' grid and input are refreshed only on success. False is returned only when validation fails.
  ''' </summary>
  Private Function InsertGrid(sender As Button) As Boolean
    Cursor.Current = Cursors.WaitCursor
    Dim SqlRet As (IDMov As Integer, MsgAlert As String, MsgErr As String) = (0, "", "")
    SetUSer()
    If VDDataEntry() = False Then Return False
    Using nTrans As SqlTransaction = SQLConnect.BeginTransaction
      If Controls("ParalisacaoNr").Text = "" Then
        SqlRet = InsertForm(nTrans)
      Else
        SqlRet = EditForm(nTrans)
      End If
      Try
        If SqlRet.IDMov > 0 Then nTrans.Commit() Else nTrans.Rollback()
      Catch ex As Exception
        SqlRet.IDMov = 0
        SqlRet.MsgAlert = "Erro - Conexão Banco de Dados."
        SqlRet.MsgErr = ex.Message
        nTrans.Dispose()
      End Try
    End Using
    If SqlRet.MsgAlert <> "" Then MessageBox.Show(SqlRet.MsgAlert, Text, MessageBoxButtons.OK)
    ' Both the alert and the database message are passed to the log.
    If SqlRet.MsgErr <> "" Then DGCodes.AGESaveLog(Name & "-InsertGrid", SqlRet.MsgAlert, SqlRet.MsgErr)
    If SqlRet.IDMov > 0 Then
      PopGrid()
      CancelInput()
    End If
    Cursor.Current = Cursors.Default
    Return True
  End Function
  ''' <summary>
  ''' Validates the focused TextBox directly, because its Validating event may not have fired before
  ''' the save. On failure, its text goes back to its "tag" attribute value. Any other control type
  ''' passes.
  ''' </summary>
  Private Function VDActiveControl() As Boolean
    VDActiveControl = True
    Select Case True
      Case Me.ActiveControl Is Nothing
      Case Me.ActiveControl.GetType = GetType(TextBox)
        VDActiveControl = OForm.Funcs.VDActiveControl(Me.ActiveControl)
        If VDActiveControl Then Noticia.SetError(Me.ActiveControl, "") Else Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
      Case Else
    End Select
  End Function
  ''' <summary>
  ''' Select Case True stops at the first true case, so the checks run in order and later ones are
  ''' skipped after a failure. Only reaching Case Else returns True.
  ''' </summary>
  Private Function VDDataEntry() As Boolean
    VDDataEntry = False
    Select Case True
      Case CheckConnect() = False
      Case VDActiveControl() = False ' Garante o envio do ultimo objeto antes da validação
      Case ExistNullValue()
      Case ExistNoticia()
      Case Else : VDDataEntry = True
    End Select
  End Function
  ''' <summary>
  ''' Finds the first TextBox or Label entry that has an ErrorProvider message, shows that message
  ''' under the control's caption, and focuses it if it is a TextBox.
  ''' </summary>
  Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
    Dim ctrl As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
    ExistNoticia = ctrl IsNot Nothing
    If ExistNoticia And showmsg Then
      MessageBox.Show(Noticia.GetError(ctrl), OForm.XETag.Caption(ctrl), MessageBoxButtons.OK, MessageBoxIcon.Information)
      If TypeOf ctrl Is TextBox Then FocusControl(ctrl)
    End If
  End Function
  ''' <summary>
  ''' The "error" attribute gives the alignment and padding, with ",3,2" appended as defaults. An
  ''' empty attribute becomes "3,2", which is MiddleRight with 2 pixels of padding. An attribute of
  ''' "1,4" becomes "1,4,3,2", so 1 and 4 are used.
  ''' </summary>
  Private Sub ShowNoticia(sender As Object, msg As Object)
    Dim ctrms As String = OForm.XETag.Attribute(DirectCast(sender, Control), "error") & ",3,2"
    Dim ArrCtrms() As String = ctrms.TrimStart(",").Split(",")
    Noticia.SetIconAlignment(DirectCast(sender, Control), Convert.ToInt32(ArrCtrms(0)))
    Noticia.SetIconPadding(DirectCast(sender, Control), Convert.ToInt32(ArrCtrms(1)))
    Noticia.SetError(DirectCast(sender, Control), msg)
  End Sub
  Private Function ClearNoticia(sender As Control) As Boolean
    Noticia.SetError(sender, "")
    Return True
  End Function
  ''' <summary>
  ''' Takes the first TextBox selected by a nullvalue of "0" that is empty, asks the user to fill it
  ''' in, and moves focus to it.
  ''' </summary>
  Private Function ExistNullValue() As Boolean
    ExistNullValue = False
    Dim ctrl = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox), "nullvalue", True, {"0"}) _
             .Where(Function(X) X.Text = "").FirstOrDefault
    ExistNullValue = ctrl IsNot Nothing
    If ExistNullValue Then
      MessageBox.Show("Necessário informar.", OForm.XETag.Caption(ctrl), MessageBoxButtons.OK)
      FocusControl(ctrl)
    End If
  End Function
  ''' <summary>
  ''' Focuses the control if it can take input. Otherwise it falls back to the sibling named in its
  ''' "focusfound" attribute, if that sibling is visible and enabled.
  ''' </summary>
  Private Sub FocusControl(sender As Control)
    Dim istextbox As Boolean = sender.GetType = GetType(TextBox)
    Select Case True
      Case istextbox And sender.Visible And sender.Enabled AndAlso DirectCast(sender, TextBox).ReadOnly = False : sender.Focus()
      Case Not istextbox And sender.Visible And sender.Enabled : sender.Focus()
      Case Else
        Dim focusfound As String = OForm.XETag.Attribute(sender, "focusfound")
        If focusfound <> "" Then
          Dim cmp As Control = sender.Parent.Controls.Item(focusfound)
          If cmp.Visible And cmp.Enabled Then cmp.Focus()
        End If
    End Select
  End Sub
  ''' <summary>
  ''' The columns come from the notify list. The control whose notify contains ".order." sets the
  ''' sort, and the one whose notify contains ".key." sets the primary key, so both must exist. Each
  ''' column's width is the control's width plus colw, where Val returns 0 when colw is empty.
  ''' </summary>
  Private Sub InitGrid()
    dtDados.Rows.Clear()
    Dim ToNotify() As String = OForm.XETag.Attribute(dgDados, "notify").Split(",")
    Dim ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, ToNotify) _
              .OrderBy(Function(X) X.TabIndex)
    Dim ctrlorder As Control = ctrls.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
    Dim ctrlkey As Control = ctrls.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault
    ' The inner join on Tablelist with Nome='RespParalisacao' adds Descricao as Responsabilidade
    ' and drops any reason that has no matching code. Casting Suspenso to bit makes it bind as a
    ' Boolean.
    Dim SQLSelect As String =
      "select PP.Paralisacao,RR.Descricao Responsabilidade,PP.ResponsabilidadeNr,cast(Suspenso as bit) Suspenso,PP.ParalisacaoNr
	                            from ParalisacaoPJ PP Inner Join Tablelist RR on RR.Codigo=PP.ResponsabilidadeNr and RR.Nome='RespParalisacao'
	                            order by PP.Paralisacao"
    Using dr As New SqlDataAdapter(SQLSelect, SQLConnect)
      dr.Fill(dtDados)
    End Using
    dtDados.DefaultView.Sort = ctrlorder.Name
    dtDados.PrimaryKey = New DataColumn() {dtDados.Columns(ctrlkey.Name)}
    dgDados.DataSource = dtDados
    ' Cells cannot be edited in the grid, so all changes go through the entry controls.
    dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
    For Each ctrl In ctrls
      dgDados.Columns(ctrl.Name).Visible = ctrl.Visible
      dgDados.Columns(ctrl.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(ctrl, "format")
      dgDados.Columns(ctrl.Name).DefaultCellStyle.Alignment = CInt(OForm.XETag.Attribute(ctrl, "cola"))
      dgDados.Columns(ctrl.Name).Width = ctrl.Width + Val(OForm.XETag.Attribute(ctrl, "colw"))
    Next
    Dim lastcolumn = dgDados.VisibleColumns.LastOrDefault
    lastcolumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
  End Sub
  ''' <summary>
  ''' Any error while detaching handlers is ignored, so the close always runs.
  ''' </summary>
  Private Function MeClose(sender As Button) As Boolean
    Try : CheckExitForm() : Catch ex As Exception : End Try
    Close()
    Return True
  End Function
  ''' <summary>
  ''' Publishes the window handle to AGEMDI.DDE and sets the menu buttons. FormClosed resets all the
  ''' buttons to 0.
  ''' </summary>
  Private Sub ParalisacaoPJ_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    AGEMDI.DDE.Text = Me.Handle
    Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
  End Sub
  ''' <summary>
  ''' Removes the form's query registration, clears errors and references, resets the menu buttons,
  ''' then disposes the form before ExitForm.
  ''' </summary>
  Private Sub ParalisacaoPJ_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
    OForm.Funcs.DelFormquery(Name.ToString)
    Noticia.Clear()
    BackgroundImage = Nothing
    clsAcesso = Nothing
    Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
    MyBase.Dispose()
    OForm.Funcs.ExitForm()
  End Sub
End Class
