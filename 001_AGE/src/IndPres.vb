' The form maintains the IndPres table. On load it checks the user's access and builds its
' controls through XESeletor. It then fills a grid from IndPres, ordered by Transacao.
' Double-clicking a grid row copies that row into the entry controls. InsertGrid validates the
' entries and, inside one SqlTransaction, runs InsertForm when TransacaoNr is empty or EditForm
' otherwise, then mirrors the saved values into the bound DataTable. RemoveRow deletes a row after
' checking for dependent sales orders, purchase orders and sales contracts. dtDados, keyed on
' TransacaoNr, and the Noticia error provider are the state these methods share.
Imports System.Data.SqlClient
Imports AGEClass
Imports AGEDeclares
Imports MeGrid
Imports ETL

Public Class IndPres

  ''' <summary>
  ''' Holds per-control validation messages; ExistNoticia looks for a pending one before saving, and
  ''' CancelInput clears them all.
  ''' </summary>
  Private Noticia As New ErrorProvider
  Private TTipForm As ToolTip
  ''' <summary>
  ''' Bound to the grid; InitGrid makes TransacaoNr its primary key, which Rows.Find in PopGrid and
  ''' PosEdit relies on.
  ''' </summary>
  Private dtDados As New DataTable
  Private dgDados As Grid
  Private drAcesso As DataRow
  ''' <summary>
  ''' Filled by GetAcesso with the user's rights: Ler gates opening the form, Gravar enables
  ''' GradeIns, and Excluir gates deletion.
  ''' </summary>
  Private clsAcesso As New AGEClass.Acessocls

  Protected Overrides ReadOnly Property CreateParams() As CreateParams
    Get
      ' ORs an extended window style bit into the creation parameters before the window handle
      ' exists.
      Dim cp As CreateParams = MyBase.CreateParams
      cp.ExStyle = cp.ExStyle Or 33554432
      Return cp
    End Get
  End Property

  Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
    ' Select Case True takes the first matching case, so F1 through F11 are all consumed here and
    ' never reach the base handler, even the keys TeclasAcao ignores.
    Select Case True
      Case (keyData >= Keys.F1 And keyData <= Keys.F11)
        TeclasAcao(keyData)
        Return True
      ' Alt+F4 closes through MeClose, so the active text box has its validation handlers detached
      ' before the form closes.
      Case (keyData = (Keys.F4 Or Keys.Alt))
        MeClose(CType(Me.Controls("MeClose"), Galdenix.Button))
        Return True
    End Select
    Return MyBase.ProcessCmdKey(msg, keyData)
  End Function

  Private Sub TeclasAcao(ByVal Tecla As Keys)
    Select Case Tecla
      Case Keys.F1
        ' Opens a help search in the default browser, using the form caption with spaces turned
        ' into plus signs as the search term.
        Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
      Case Keys.F3
        CancelInput()
      Case Keys.F11
        ' Only under an attached debugger, writes the form name twice, comma-separated, into the
        ' DDE control of a new Programador.
        If Debugger.IsAttached Then
          Dim l As New Programador
          l.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
        End If
    End Select
    Exit Sub
  End Sub

  Private Sub IndPres_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    ' Publishes this form's window handle to the MDI parent's DDE control, sets the shared menu
    ' buttons and reapplies the write right to GradeIns on every activation.
    AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
    Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    Me.Controls("GradeIns").Enabled = IIf(clsAcesso.Gravar = 1, True, False)
  End Sub

  Private Sub IndPres_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
    ' Removes the form's query registration and resets the menu buttons before disposal and
    ' ExitForm.
    OForm.Funcs.DelFormquery(Me.Name.ToString)
    Noticia.Clear()
    Me.BackgroundImage = Nothing
    clsAcesso = Nothing
    Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
    Me.Dispose()
    OForm.Funcs.ExitForm()
  End Sub

  Private Function FormAcessos() As Boolean
    Dim Q As New AGE.QSQL.UserApl
    ' GetAcesso returns the access row for this application, form and user, and also fills
    ' clsAcesso.
    drAcesso = Q.GetAcesso(APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)
    ' And evaluates both sides; access needs both a row and Ler above zero.
    Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
  End Function

  Private Sub IndPres_Load(sender As Object, e As EventArgs) Handles Me.Load
    ' The form closes at once without read access or when XESeletor fails. The grid is only wired
    ' after both checks pass, and it is found by a recursive search for "dgdados".
    If Not FormAcessos() Then
      MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Me.Close()
      Exit Sub
    End If
    If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name) Then
      Me.Close()
      Exit Sub
    End If
    Me.dgDados = Me.Controls.Find("dgdados", True).FirstOrDefault
    AddHandler Me.dgDados.DataError, AddressOf DG_DataError
    AddHandler Me.dgDados.CellDoubleClick, AddressOf dgDados_CellDoubleClick
    Me.Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
    InitGrid()
  End Sub

  Private Sub DG_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs)
    ' Cancelling suppresses the grid's default error dialog for cells whose values fail to format
    ' or parse.
    e.Cancel = True
  End Sub

  ''' <summary>
  ''' Copies the row into the "insert" controls named by the grid's notify attribute, matching cells
  ''' by control name. Check boxes take the raw value and other controls take the formatted text.
  ''' Focus then goes to the lowest TabIndex. RemoveRow uses this to load TransacaoNr before
  ''' deleting.
  ''' </summary>
  Private Sub DG_DblClick(dgr As DataGridViewRow)
    Dim aNotify As String() = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(","c)
    Dim low = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, aNotify).OrderBy(Function(X) X.TabIndex)
    For Each c In low
      If TypeOf c Is Galdenix.Check Then
        CType(c, Galdenix.Check).Checked = dgr.Cells(c.Name).Value
      Else
        c.Text = dgr.Cells(c.Name).FormattedValue
      End If
    Next
    low.First.Focus()
  End Sub

  Private Function InsertForm(Trans As SqlClient.SqlTransaction) As (ret As Integer, msg As String, Except As String)
    Dim ret As (Integer, String, String) = (0, "", "")
    Dim rw = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u-"})
    Dim esql As New List(Of SqlParameter)
    DBSQL.Funcs.CtrlsParameters(rw, esql, False)

    Dim Q1 = "Insert Into IndPres("
    Dim Q2 = ") Values("
    For Each c In rw
      Q1 += OForm.XETag.AliasIns(c) + ","
      Q2 += "@" + c.Name + ","
    Next
    Q1 = Q1.TrimEnd(","c)
    ' Each list loses its trailing comma; only the values list gets the closing parenthesis,
    ' because the column list is closed by the ") Values(" that Q2 starts with.
    Q2 = Q2.TrimEnd(","c) + ")"
    ' @Transacao must be among the parameters built by CtrlsParameters, so a Transacao control has
    ' to be in the selected set.
    Dim Q = $"Declare @ret as Decimal;{vbCr} Select @ret=TransacaoNr From IndPres Where Transacao=@Transacao{vbCrLf}{vbCr} if @ret Is null begin {vbCr}{Q1}{Q2} SELECT SCOPE_IDENTITY() ret end {vbCr} else Select Concat('nº ',@ret) ret "

    Try
      Using CMD = New SqlCommand
        CMD.CommandText = Q
        CMD.Connection = [Global].SQLConnect
        CMD.Transaction = Trans
        With CMD
          .Parameters.AddRange(esql.ToArray())
          Dim ID = .ExecuteScalar
          If IsNumeric(ID) Then
            ret.Item1 = ID
            ' The new identity is written back to TransacaoNr so that PopGrid can key the grid row
            ' on it.
            Me.Controls("TransacaoNr").Text = ret.Item1
          Else
            ret.Item2 = "Transacao já cadastrada com o " & ID.ToString
          End If
        End With
      End Using
    Catch ex As Exception
      ' Nothing converts to 0 for an Integer, so the caller rolls back; Item3 keeps the exception
      ' text for the log.
      ret.Item1 = Nothing
      ret.Item2 = "Não foi possível Inserir Transação."
      ret.Item3 = ex.Message
    End Try
    Return ret
  End Function

  Private Function EditForm(Trans As SqlClient.SqlTransaction) As (ret As Integer, msg As String, Except As String)
    Dim ret As (Integer, String, String) = (0, "", "")
    Dim kw = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-"})
    Dim rw = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u+"})
    Dim esql As New List(Of SqlParameter)
    DBSQL.Funcs.CtrlsParameters(kw, esql, False)
    DBSQL.Funcs.CtrlsParameters(rw, esql, False)

    Dim Q1 = "UPDate IndPres Set "
    Dim Q2 = " Where "
    For Each c In rw
      Q1 += OForm.XETag.AliasIns(c) + "=@" + c.Name + ","
    Next
    For Each c In kw
      Q2 += OForm.XETag.AliasIns(c) + "=@" + c.Name + " And "
    Next
    Q1 = Q1.TrimEnd(","c)
    ' Cuts the final " And " (five characters) left by the loop.
    Q2 = Q2.Substring(0, Q2.Length - " And ".Length)
    Dim Q = $"Declare @ret as Decimal;{vbCr} Select @ret=TransacaoNr From IndPres Where Transacao=@Transacao And Not TransacaoNr=@TransacaoNr{vbCr}{vbCrLf} if @ret Is null begin {vbCr}{Q1}{Q2}{vbCr} SELECT @@ROWCOUNT ret end {vbCr} else Select Concat('nº ',@ret) ret "
    Try
      Using CMD = New SqlCommand
        CMD.CommandText = Q
        CMD.Connection = [Global].SQLConnect
        CMD.Transaction = Trans
        With CMD
          .Parameters.AddRange(esql.ToArray())
          Dim retScalar = .ExecuteScalar
          If IsNumeric(retScalar) Then
            ret.Item1 = retScalar
          Else
            ret.Item2 = "Transação já cadastrada com o " & retScalar.ToString
          End If
        End With
      End Using
    Catch ex As Exception
      ret.Item1 = Nothing
      ret.Item2 = "Não foi possível Editar Transação."
      ret.Item3 = ex.Message
    End Try
    Return ret
  End Function

  Private Sub RemoveRow(dgr As DataGridViewRow)
    Select Case True
      ' Exits silently without the delete right, without a connection, or when the user answers
      ' No.
      Case clsAcesso.Excluir = 0
        Exit Sub
      Case Not DBSQL.Funcs.CheckConnect()
        Exit Sub
      Case MessageBox.Show("Confirma exclusão do Indicador de Presença?", Me.Text, MessageBoxButtons.YesNo) = DialogResult.No
        Exit Sub
    End Select
    ' Loads the row into the controls so that TransacaoNr holds the key to delete.
    DG_DblClick(dgr)
    Dim Q As String = "Delete From IndPres Where TransacaoNr=@TransacaoNr"
    Dim pm As New List(Of SqlParameter)
    pm.Add(New SqlParameter("@TransacaoNr", CDec(Me.Controls("TransacaoNr").Text)))
    Dim qChecks As ArrayList = New ArrayList
    ' Each check returns a description of the first order or contract that references this
    ' TransacaoNr; DeleteRow receives these checks together with the DELETE.
    qChecks.Add(("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', contém este Indicador') ret " & "From PedidoVenda Where TransacaoNr=@TransacaoNr"))
    qChecks.Add(("Select Top 1 Concat('Pedido de Compra ',Serie,'-',PedidoNr,', contém este Indicador') ret " & "From PedidoCompra Where TransacaoNr=@TransacaoNr"))
    qChecks.Add(("Select Top 1 Concat('Contrato de Venda ',Serie,'-',ContratoNr,', contém este Indicador') ret " & "From ContratoVenda Where TransacaoNr=@TransacaoNr"))
    Dim ret As (String, String) = ("", "")
    ret = DBSQL.Funcs.DeleteRow(qChecks, Q, pm)
    Select Case True
      ' When both strings are empty the row is removed from dtDados, which updates the grid
      ' through binding, and the inputs are reset. A non-empty Item2 is logged, and a non-empty
      ' Item1 is shown to the user.
      Case ret.Item1 & ret.Item2 = ""
        Dim dr As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
        Me.dtDados.Rows.Remove(dr)
        CancelInput()
      Case ret.Item2 <> ""
        DGCodes.AGESaveLog("IndPres - RemoveRow", ret.Item2, "")
    End Select
    If ret.Item1 <> "" Then
      MessageBox.Show(ret.Item1, Me.Text, MessageBoxButtons.OK)
      Me.ActiveControl.Focus()
    End If
  End Sub

  ''' <summary>
  ''' Finds the grid row by TransacaoNr and then updates it, or adds a new row when none is found.
  ''' Values come from DrValue for controls selected by ".tb-", ".tb+" and ".fk+", with column names
  ''' equal to control names. InsertGrid calls it only after a positive save result, when
  ''' TransacaoNr has a value.
  ''' </summary>
  Private Sub PopGrid()
    Dim rw = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+", ".fk+"})
    Dim dr As DataRow = dtDados.Rows.Find(CInt(Me.Controls("TransacaoNr").Text))
    If dr Is Nothing Then
      dr = dtDados.NewRow
      For Each c In rw
        dr(c.Name) = OForm.XETag.DrValue(c)
      Next
      dtDados.Rows.Add(dr)
    Else
      For Each c In rw
        dr(c.Name) = OForm.XETag.DrValue(c)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Sets the default-value attribute of UserCad and UserAlt to the current user and stamps both
  ''' dates to the millisecond. InsertGrid runs it before validation, so these values are part of
  ''' the save.
  ''' </summary>
  Private Sub SetUSer()
    For Each c In {"UserCad", "UserAlt"}
      OForm.XETag.SetAttribute(Me.Controls(c), "defaultvalue", [Global].keyUserNr.ToString)
    Next
    Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
  End Sub

  Private Function VDActiveControl() As Boolean
    Dim ret As Boolean = True
    Select Case True
      ' No active control counts as valid. Only controls of exactly type TextBox are checked, and
      ' a failing one has its text restored from its "tag" attribute.
      Case Me.ActiveControl Is Nothing
      Case Me.ActiveControl.GetType Is GetType(TextBox)
        ret = OForm.Funcs.VDActiveControl(Me.ActiveControl)
        If ret Then
          Noticia.SetError(Me.ActiveControl, "")
        Else
          Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
        End If
    End Select
    Return ret
  End Function

  Private Function VDDataEntry() As Boolean
    Dim ret As Boolean = False
    ' Stops at the first failure, in this order: connection, active control, required fields,
    ' pending error messages.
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

  Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
    Const Filters As String = "["
    Dim delimiter As String() = {"TextBox", "Label"}
    Const notvalue As String = "0"
    Dim chk As Control
    ' Picks the first control returned by ControlsEntry for these arguments that still has a
    ' non-empty error message in Noticia.
    chk = (From X In OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), delimiter, "nullvalue", {notvalue}, Filters) Where Noticia.GetError(X) <> "").FirstOrDefault
    Dim ret As Boolean = chk IsNot Nothing
    If ret And showmsg Then
      MessageBox.Show(Noticia.GetError(chk), OForm.XETag.Caption(chk), MessageBoxButtons.OK, MessageBoxIcon.Information)
      If TypeOf chk Is TextBox Then FocusControl(chk)
    End If
    Return ret
  End Function

  Private Sub ShowNoticia(sender As Object, msg As String)
    ' The "error" attribute supplies icon alignment and padding, and ",3,2" is appended as a
    ' fallback. An empty attribute gives "3,2", so alignment 3 and padding 2; "1,5" gives
    ' "1,5,3,2", which uses 1 and 5.
    Dim Pr As String = OForm.XETag.Attribute(CType(sender, Control), "error") & ",3,2"
    Dim Notices = Pr.TrimStart(","c).Split(","c)
    Noticia.SetIconAlignment(CType(sender, Control), Convert.ToInt32(Notices(0)))
    Noticia.SetIconPadding(CType(sender, Control), Convert.ToInt32(Notices(1)))
    Noticia.SetError(sender, msg)
  End Sub

  Private Function ClearNoticia(sender As Control) As Boolean
    Noticia.SetError(sender, "")
    Return True
  End Function

  Private Function ExistNullValue() As Boolean
    Dim ret As Boolean = False
    Dim chk As TextBox
    ' The first selected text box that is still empty triggers a warning and receives focus.
    Dim low = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "nullvalue", True, {"0"})
    chk = low.Where(Function(X) X.Text = "").FirstOrDefault
    ret = chk IsNot Nothing
    If ret Then
      MessageBox.Show("Necessário informar.", OForm.XETag.Caption(chk), MessageBoxButtons.OK)
      FocusControl(chk)
    End If
    Return ret
  End Function

  Private Sub FocusControl(sender As Control)
    Dim tbox As Boolean = sender.GetType Is GetType(TextBox)
    Select Case True
      ' Focuses directly only when the control is visible and enabled and, for an exact TextBox,
      ' not read-only; otherwise SetFocusFound handles it.
      Case tbox And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly
        sender.Focus()
      Case Not tbox And sender.Visible And sender.Enabled
        sender.Focus()
      Case Else
        AGEControls.SetFocusFound(sender)
    End Select
  End Sub

  Private Function InsertGrid(sender As Galdenix.Button) As Boolean
    Cursor.Current = Cursors.WaitCursor
    Dim MyForm As (ret As Integer, msg As String, Except As String) = (0, "", "")
    ' User and date stamps are set before validation runs. A false return only means validation
    ' failed; save failures are reported through messages instead.
    SetUSer()
    If Not VDDataEntry() Then
      Return False
    End If
    ' The transaction runs on the shared connection and commits only when the insert or edit
    ' returned a positive value.
    Using CN As SqlTransaction = [Global].SQLConnect.BeginTransaction
      If Me.Controls("TransacaoNr").Text = "" Then
        MyForm = InsertForm(CN)
      Else
        MyForm = EditForm(CN)
      End If
      Try
        If MyForm.Item1 > 0 Then
          CN.Commit()
        Else
          CN.Rollback()
        End If
      Catch ex As Exception
        MyForm.Item1 = Nothing
        MyForm.Item2 = "Erro - Conexão Banco de Dados."
        MyForm.Item3 = ex.Message
        CN.Dispose()
      End Try
    End Using
    If MyForm.Item2 <> "" Then MessageBox.Show(MyForm.Item2, Me.Text, MessageBoxButtons.OK)
    If MyForm.Item3 <> "" Then DGCodes.AGESaveLog(Me.Name & "-InsertGrid", MyForm.Item2, MyForm.Item3)
    ' After a commit, the grid row is refreshed from the controls and the inputs are reset.
    If MyForm.Item1 > 0 Then
      PopGrid()
      CancelInput()
    End If
    Cursor.Current = Cursors.Default
    Return True
  End Function

  Private Sub DeleteForm()
  End Sub

  Private Sub dgDados_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
    ' Copies the current grid row into the entry controls, then moves focus to Transacao.
    DGCodes.XDGGradeToControls(Me, dgDados, dgDados.CurrentRow.Index)
    Me.Controls("Transacao").Focus()
  End Sub

  Private Sub CancelInput()
    ' The active text box's validation handlers are detached first, so that resetting values
    ' through LoadMoment and moving focus do not fire its validation; they are reattached
    ' afterwards. Focus then goes to the last visible, enabled tab-stop text box in collection
    ' order.
    Dim chk As Control = CheckExitForm()
    Noticia.Clear()
    OForm.ext.LoadMoment(Me, True)
    If chk IsNot Nothing Then RestoreTextValidating(chk)
    Dim low = From c In Me.Controls.OfType(Of TextBox)() Where c.Visible And c.Enabled And c.TabStop
    low.LastOrDefault.Focus()
  End Sub

  Private Sub PosEdit(dr As DataRow)
    ' Copies dr into the existing row with the same key, or appends a copy through PosInsert when
    ' there is none.
    Dim lowdr As DataRow = dtDados.Rows.Find(Me.Controls("TransacaoNr").Text)
    If lowdr Is Nothing Then
      PosInsert(dr)
    Else
      Aplicacao.dtrowTodtrow(dr, lowdr, True)
    End If
    lowdr = Nothing
  End Sub

  Private Sub PosInsert(dr As DataRow)
    Dim lowdr As DataRow = dtDados.NewRow
    Aplicacao.dtrowTodtrow(dr, lowdr, True)
    dtDados.Rows.Add(lowdr)
    ' Re-sorts the grid by Transacao so the appended row takes its ordered place.
    dgDados.Sort(dgDados.Columns("Transacao"), System.ComponentModel.ListSortDirection.Ascending)
  End Sub

  Private Function SetComps() As Boolean
    Dim ret As Boolean = False
    Select Case True
      Case Not AUTIOSQL.CheckBDConect()
      Case Not ret
      Case Else
        Aplicacao.GradeStyle(dgDados, "Green")
        Dim Q As String = "Select Transacao,IndPres,dbo.FMPessoa('Jurídica',CNPJIntTran) CNPJIntTran,idCadIntTran" & ",cast(Suspenso As BIT) Suspenso,TransacaoNr From IndPres Order By Transacao"
        dtDados = AUTIOSQL.RetDataTable(Q, Nothing, Nothing, 1, True, False)
        dtDados.PrimaryKey = New DataColumn() {dtDados.Columns("TransacaoNr")}
        dgDados.DataSource = dtDados
    End Select
    Return ret
  End Function

  Private Sub PosCNPJCPF(sender As TextBox)
    ' Strips "-", "." and "/" from the CNPJCPF text before CheckCgc and stores the result in
    ' Mula.Sucesso.
    Mula.Sucesso = AGEDocs.CheckCgc(Aplicacao.ClearString(Me.Controls("CNPJCPF").Text, "-./"), 1)
  End Sub

  Private Sub ResetForm()
    InitGrid()
  End Sub

  ''' <summary>
  ''' Refills dtDados from IndPres with the CNPJ formatted by FMPessoa, sorts the view by Transacao,
  ''' keys the table on TransacaoNr and binds it. Programmatic edit mode stops typing in the cells.
  ''' </summary>
  Private Sub InitGrid()
    dtDados.Rows.Clear()
    Dim aNotify As String() = OForm.XETag.Attribute(dgDados, "notify").Split(","c)
    Dim low = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, aNotify).OrderBy(Function(X) X.TabIndex)
    Dim Q As String = "Select Transacao,IndPres,dbo.FMPessoa('Jurídica',CNPJIntTran) CNPJIntTran,idCadIntTran" &
      ",cast(Suspenso As BIT) Suspenso,TransacaoNr" &
      vbCrLf & "From IndPres Order By Transacao"
    Using da As New SqlDataAdapter(Q, [Global].SQLConnect)
      da.Fill(dtDados)
    End Using
    dtDados.DefaultView.Sort = "Transacao"
    dtDados.PrimaryKey = New DataColumn() {dtDados.Columns("TransacaoNr")}
    dgDados.DataSource = dtDados
    dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
    ' Each notify control configures its column: visibility, format, alignment from "cola", and
    ' width equal to the control width plus "colw". A control 120 wide with colw 10 gives a column
    ' 130 wide; an empty colw adds 0 through Val.
    For Each c In low
      Dim keyCol As String = OForm.XETag.AliasIns(c)
      dgDados.Columns(keyCol).Visible = c.Visible
      dgDados.Columns(keyCol).DefaultCellStyle.Format = OForm.XETag.Attribute(c, "format")
      dgDados.Columns(keyCol).DefaultCellStyle.Alignment = CInt(OForm.XETag.Attribute(c, "cola"))
      dgDados.Columns(keyCol).Width = c.Width + Val(OForm.XETag.Attribute(c, "colw"))
    Next
    ' The last visible column stretches to fill the remaining grid width.
    Dim colblank As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
    colblank.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
  End Sub

  ''' <summary>
  ''' Returns the active control after detaching its validation handlers when it is exactly a
  ''' TextBox; returns Nothing otherwise.
  ''' </summary>
  Private Function CheckExitForm() As Control
    If Me.ActiveControl Is Nothing Then Return Nothing
    Dim typectrl = Me.ActiveControl.GetType
    Select Case typectrl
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

  Private Function MeClose(sender As Galdenix.Button) As Boolean
    Try
      ' Any exception from detaching the handlers is swallowed so the form still closes, and
      ' closing runs the FormClosed cleanup.
      CheckExitForm()
    Catch ex As Exception
    End Try
    Me.Close()
    Return True
  End Function

End Class
