' Maintains the FormaPagto table (payment methods) through a form whose entry controls also
' describe the SQL. InitGrid builds its SELECT and the grid layout from the controls' tag
' attributes. InsertGrid validates, then inserts or updates inside one transaction, and PopGrid
' copies the saved values into the in-memory DataTable. RemoveRow deletes only after the dependent
' tables are checked. FormAcessos loads the rights into clsAcesso at Load, and they gate opening
' the form (Ler), the save button (Gravar) and deletion (Excluir). InitGrid must run before
' PopGrid, because Rows.Find needs the primary key that InitGrid sets.
Imports System.Data.SqlClient
Imports ETL
Imports OForm

Public Class FormaPagto
    ''' <summary>
    ''' Holds per-control validation messages. ExistNoticia refuses a save while any control still
    ''' has a non-empty message here.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    Private dtDados As New DataTable
    Private dgDados As MeGrid.Grid
    ''' <summary>
    ''' Filled by FormAcessos. clsAcesso is passed into the same call and comes back with the Ler,
    ''' Gravar and Excluir flags that this form compares against 0 and 1.
    ''' </summary>
    Private drAcesso As DataRow
    Private clsAcesso As New AGEClass.Acessocls
    ''' <summary>
    ''' Keys from F1 through F11 are consumed, so the base handler never sees them. A modified key
    ''' such as Shift+F1 carries modifier bits that push its value above F11, so it falls through to
    ''' the base handler. F12 is also outside the range.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            ' Alt+F4 goes through MeClose, so validation handlers are detached from the active
            ' TextBox before Close runs.
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(Controls.Item("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' Only F1, F3 and F11 do anything. The other keys in the F1–F11 range are swallowed silently
    ''' by ProcessCmdKey.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search in the default browser, using the form caption with spaces
                ' turned into '+', e.g. "Forma de Pagamento" becomes "Forma+de+Pagamento".
                System.Diagnostics.Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Acts only while a debugger is attached. It writes "Name,Name," into the DDE
                ' control of a new ETL.Programador form.
                If Debugger.IsAttached Then
                    Dim frmETLProg As New ETL.Programador
                    frmETLProg.Controls.Item("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Two checks run in order, and each closes the form on failure: the access rights, then
    ''' XESeletor. Exit Sub after Close keeps the grid setup from running on a form that is being
    ''' closed.
    ''' </summary>
    Private Sub FormaPagto_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not FormAcessos() Then
            System.Windows.Forms.MessageBox.Show("Acesso não autorizado", Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Controls, Me.Name) Then
            Close()
            Exit Sub
        End If
        ' Find with True searches nested containers, so the grid can sit inside a panel.
        dgDados = CType(Controls.Find("dgdados", True).FirstOrDefault, MeGrid.Grid)
        AddHandler dgDados.DataError, AddressOf DG_DataError
        ' The insert button is enabled only when Gravar is exactly 1.
        Controls.Item("GradeIns").Enabled = clsAcesso.Gravar = 1
        InitGrid()
    End Sub
    ''' <summary>
    ''' Copies a grid row into the entry controls by matching each control name to a column name.
    ''' The grid's "notify" attribute selects the controls. Check boxes take the raw value, while
    ''' other controls take FormattedValue, so the text matches the grid's display format. First
    ''' throws if no control is selected.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim vNotNull As String() = XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim TabIndex = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, vNotNull).OrderBy(Function(X) X.TabIndex)
        For Each cCtr As Control In TabIndex
            If TypeOf cCtr Is Galdenix.Check Then
                CType(cCtr, Galdenix.Check).Checked = dgr.Cells(cCtr.Name).Value
            Else
                cCtr.Text = dgr.Cells(cCtr.Name).FormattedValue
            End If
        Next
        TabIndex.First.Focus()
    End Sub
    Private Sub RemoveRow(dgr As DataGridViewRow)
        ' Deletion needs the Excluir right, a live connection and a Yes answer. DG_DblClick then
        ' loads the row so the FormaPagtoNr control holds the key used as @FormaPagtoNr.
        If clsAcesso.Excluir = 0 Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        If MessageBox.Show("Confirma exclusão da Forma de Pagamento?", Me.Text, MessageBoxButtons.YesNo) = DialogResult.No Then Exit Sub
        DG_DblClick(dgr)
        Dim strDelQuery = "Delete From FormaPagto Where FormaPagtoNr=@FormaPagtoNr"
        Dim lstParms As New List(Of SqlParameter)
        Dim strChildQuery As New ArrayList
        lstParms.Add(New SqlParameter("@FormaPagtoNr", CType(Controls.Item("FormaPagtoNr").Text, Decimal)))
        ' Each child query returns a message naming the first record that still references this
        ' payment method, across suppliers, customers, receivables, payables, bank operations,
        ' orders and contracts. DeleteRow is given these together with the delete statement and
        ' returns two texts.
        strChildQuery.Add("Select Top 1 Concat('Fornecedor Nº ',ColaboradorNr,', contém esta Forma de Pagamento como padrão') ret From Fornecedor Where FormaPagtoNr=@FormaPagtoNr")
        strChildQuery.Add("Select Top 1 Concat('Cliente Nº ',ColaboradorNr,', contém esta Forma de Pagamento como padrão') ret From Cliente Where FormaPagtoNr=@FormaPagtoNr")
        strChildQuery.Add("Select Top 1 Concat('Receber Nº ',ReceberNr,', contém esta Forma de Pagamento') ret From Receber Where FormaPagtoNr=@FormaPagtoNr")
        strChildQuery.Add("Select Top 1 Concat('Receber Nº ',ReceberNr,', contém esta Forma de Pagamento') ret From RCTitulos Where FormaPagtoNr=@FormaPagtoNr")
        strChildQuery.Add("Select Top 1 Concat('Pagar Nº ',PagarNr,', contém esta Forma de Pagamento') ret From Pagar Where FormaPagtoNr=@FormaPagtoNr")
        strChildQuery.Add("Select Top 1 Concat('Pagar Nº ',PagarNr,', contém esta Forma de Pagamento') ret From PGTitulos Where FormaPagtoNr=@FormaPagtoNr")
        strChildQuery.Add("Select Top 1 Concat('Operação Nº ',OPBancariaNr,', contém esta Forma de Pagamento') ret From BancoMV Where FormaPagtoNr=@FormaPagtoNr")
        strChildQuery.Add("Select Top 1 Concat('Pedido de Venda Nº ',PedidoNr,', contém esta Forma de Pagamento') ret From PedidoVenda Where FormaPagtoNr=@FormaPagtoNr")
        strChildQuery.Add("Select Top 1 Concat('Pedido de Compra Nº ',PedidoNr,', contém esta Forma de Pagamento') ret From PedidoCompra Where FormaPagtoNr=@FormaPagtoNr")
        strChildQuery.Add("Select Top 1 Concat('Contrato de Venda Nº ',ContratoNr,', contém esta Forma de Pagamento') ret From ContratoVenda Where FormaPagtoNr=@FormaPagtoNr")
        Dim Verifica As (String, String) = ("", "")
        Verifica = DBSQL.Funcs.DeleteRow(strChildQuery, strDelQuery, lstParms)
        ' Both texts empty means the delete went through. The row is then dropped from dtDados,
        ' which the grid is bound to, and the entry controls are reset. Item2 is only logged.
        Select Case Verifica.Item1 & Verifica.Item2
            Case ""
                Dim rView As DataRowView = dgr.DataBoundItem
                Dim rw = rView.Row
                dtDados.Rows.Remove(rw)
                CancelInput()
            Case Else
                If Verifica.Item2 <> "" Then DGCodes.AGESaveLog("FormaPagto - RemoveRow", Verifica.Item2, "")
        End Select
        ' Item1 is shown to the user, for example a child-query message that explains why the
        ' delete was refused.
        If Verifica.Item1 <> "" Then
            MessageBox.Show(Verifica.Item1, Me.Text, MessageBoxButtons.OK)
            Me.ActiveControl.Focus()
        End If
    End Sub
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Cancelling suppresses the grid's default error dialog for bad cell values.
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Detaches validation from the active TextBox so the reset done by ext.LoadMoment cannot
    ''' trigger validation. It then clears all messages, reattaches the handlers and focuses the
    ''' last visible, enabled tab-stop TextBox directly on the form.
    ''' </summary>
    Private Sub CancelInput()
        Dim ctxtvali = CheckExitForm()
        Noticia.Clear()
        ext.LoadMoment(Me, True)
        If ctxtvali IsNot Nothing Then RestoreTextValidating(ctxtvali)
        Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
    End Sub
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        ' The test compares exact types, so a control derived from TextBox falls into Case Else
        ' and keeps its handlers.
        Select Case ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl
            Case Else
                Return Nothing
        End Select
    End Function
    Private Sub RestoreTextValidating(ByVal sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    Private Function FormAcessos() As Boolean
        Dim quSQL As New QSQL.UserApl
        drAcesso = quSQL.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        ' The user needs both an access row and Ler above zero. And evaluates both sides, which is
        ' harmless here because clsAcesso is never Nothing at this point.
        Return (drAcesso IsNot Nothing And clsAcesso.Ler > 0)
    End Function
    ''' <summary>
    ''' Builds the column list from each control's alias and the value list from parameters named
    ''' after the controls. The batch first looks for a record with the same FormaPagto value. If
    ''' none is found it inserts and returns SCOPE_IDENTITY(); otherwise it returns text such as "nº
    ''' 7".
    ''' </summary>
    Private Function InsertForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim Verifica As (Integer, String, String) = (0, "", "")
        Dim TabIndex = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+", "u-"})
        Dim lstParms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(TabIndex, lstParms, False)
        Dim strIns As String = "Insert Into FormaPagto("
        Dim strVal As String = ") Values("
        For Each cCtr In TabIndex
            strIns &= XETag.AliasIns(cCtr) & ","
            strVal &= "@" & cCtr.Name & ","
        Next
        ' Removes the trailing comma from both lists and closes the VALUES parenthesis.
        strIns = strIns.TrimEnd(",") : strVal = strVal.TrimEnd(",") & ")"

        Dim cQrIns As String = "Declare @ret as Decimal;" & vbCr
        cQrIns &= "Select @ret=FormaPagtoNr From FormaPagto Where FormaPagto=@FormaPagto " & vbCr
        cQrIns &= "if @ret Is null begin " & vbCr & strIns & strVal & vbCr
        cQrIns &= "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        cQrIns &= " else Select Concat('nº ',@ret) ret "
        Try
            Using cmdIns As New SqlCommand With {.CommandText = cQrIns, .Connection = SQLConnect, .Transaction = Trans}
                cmdIns.Parameters.AddRange(lstParms.ToArray)
                Dim retInsert = cmdIns.ExecuteScalar
                Select Case True
                    ' A numeric result is the new identity. Writing it into FormaPagtoNr lets
                    ' PopGrid add the grid row under that key.
                    Case IsNumeric(retInsert)
                        Verifica.Item1 = retInsert
                        Me.Controls.Item("FormaPagtoNr").Text = Verifica.Item1
                    Case Else
                        ' A duplicate leaves Item1 at 0, so InsertGrid rolls back. The user sees
                        ' "...já lançado com o nº 7".
                        Verifica.Item2 = "Forma de Pagamento já lançado com o " & retInsert.ToString
                End Select
            End Using
        Catch ex As Exception
            ' On an exception, Item2 carries the user message and Item3 the exception text that
            ' InsertGrid logs.
            Verifica.Item1 = 0
            Verifica.Item2 = "Não foi possível Inserir Forma de Pagamento."
            Verifica.Item3 = ex.Message
        End Try
        Return Verifica
    End Function
    Private Function EditForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim Verifica As (Integer, String, String) = (0, "", "")
        Dim TabKey = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-"})
        Dim TabIndex = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+", "u+"})
        Dim lstParms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(TabKey, lstParms, False)
        DBSQL.Funcs.CtrlsParameters(TabIndex, lstParms, False)
        Dim strUpd As String = "UPDate FormaPagto Set "
        Dim strWhe As String = " Where "
        For Each cCtr In TabIndex
            strUpd &= XETag.AliasIns(cCtr) & "=@" & cCtr.Name & ","
        Next
        For Each cCtr In TabKey
            strWhe &= XETag.AliasIns(cCtr) & "=@" & cCtr.Name & " And "
        Next
        strUpd = strUpd.TrimEnd(",")
        ' Cuts the trailing " And " (5 characters), so " Where FormaPagtoNr=@FormaPagtoNr And "
        ' becomes " Where FormaPagtoNr=@FormaPagtoNr".
        strWhe = strWhe.Substring(0, strWhe.Length - " And ".Length)
        Dim cQrUpd As String = "Declare @ret as Decimal;" & vbCr
        cQrUpd &= "Select @ret=FormaPagtoNr From FormaPagto Where FormaPagto=@FormaPagto And Not FormaPagtoNr=@FormaPagtoNr " & vbCr
        cQrUpd &= "if @ret Is null begin " & vbCr & strUpd & strWhe & vbCr
        cQrUpd &= "  SELECT @@ROWCOUNT ret end " & vbCr
        cQrUpd &= " else Select Concat('nº ',@ret) ret "
        Try
            Using cmdUpd As New SqlCommand With {.CommandText = cQrUpd, .Connection = SQLConnect, .Transaction = Trans}
                cmdUpd.Parameters.AddRange(lstParms.ToArray)
                Dim retUpdate = cmdUpd.ExecuteScalar
                Select Case True
                    Case IsNumeric(retUpdate)
                        Verifica.Item1 = retUpdate
                    Case Else
                        Verifica.Item2 = "Forma de Pagamento já lançada com o " & retUpdate.ToString
                End Select
            End Using
        Catch ex As Exception
            Verifica.Item1 = 0
            Verifica.Item2 = "Não foi possível Editar Forma de Pagamento."
            Verifica.Item3 = ex.Message
        End Try
        Return Verifica
    End Function
    ''' <summary>
    ''' Runs after a successful save. The key lookup uses the primary key set by InitGrid. A missing
    ''' row is added and an existing one is overwritten, copying each control's DbValue into the
    ''' column of the same name.
    ''' </summary>
    Private Sub PopGrid()
        Dim VerifyCtrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim row = dtDados.Rows.Find(CType(Controls.Item("FormaPagtoNr").Text, Decimal))
        If row Is Nothing Then
            Dim rowNew As DataRow = dtDados.NewRow
            For Each ctrl As Control In VerifyCtrls
                rowNew(ctrl.Name) = XETag.DbValue(ctrl)
            Next
            dtDados.Rows.Add(rowNew)
        Else
            For Each ctrl As Control In VerifyCtrls
                row(ctrl.Name) = XETag.DbValue(ctrl)
            Next
        End If
    End Sub
    Private Sub SetUSer()
        ' The UserCad and UserAlt controls get the current user number as their "defaultvalue"
        ' attribute before the save builds its parameters.
        For Each ctrName As String In {"UserCad", "UserAlt"}
            XETag.SetAttribute(Me.Controls.Item(ctrName), "defaultvalue", keyUserNr.ToString)
        Next
        ' Atualizado gets the current time with milliseconds, and Cadastrado too for a new record;
        ' PopGrid copies them into the grid row.
        If Controls.Item("FormaPagtoNr").Text = "" Then Controls.Item("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls.Item("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' The empty-key check picks between insert and edit. Commit happens only when Item1 is
    ''' positive, meaning a new identity or a non-zero row count. Anything else rolls back. The
    ''' function returns False only when validation fails, and True even if the save itself failed.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim Verifica As (Integer, String, String) = (0, "", "")
        SetUSer()
        If Not VDDataEntry() Then Return False
        Using Trans As SqlTransaction = SQLConnect.BeginTransaction
            If Controls.Item("FormaPagtoNr").Text = "" Then
                Verifica = InsertForm(Trans)
            Else
                Verifica = EditForm(Trans)
            End If
            Try
                If Verifica.Item1 > 0 Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If
            Catch ex As Exception
                ' A failing Commit or Rollback becomes a connection error, which is shown and
                ' logged below.
                Verifica.Item1 = 0
                Verifica.Item2 = "Erro - Conexão Banco de Dados."
                Verifica.Item3 = ex.Message
                Trans.Dispose()
            End Try
        End Using
        If Verifica.Item2 <> "" Then MessageBox.Show(Verifica.Item2, Me.Text, MessageBoxButtons.OK)
        ' Only failures that carry exception text are logged, with the user message as context.
        If Verifica.Item3 <> "" Then DGCodes.AGESaveLog(Me.Name & "-InsertGrid", Verifica.Item2, Verifica.Item3)
        If Verifica.Item1 > 0 Then
            PopGrid()
            CancelInput()
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' Only an active TextBox is checked. On failure its text is put back from its "tag" attribute.
    ''' No active control, or one of another type, counts as valid.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim Verificar As Boolean = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType = GetType(TextBox)
                Verificar = OForm.Funcs.VDActiveControl(ActiveControl)
                If Verificar Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return Verificar
    End Function
    Private Function VDDataEntry() As Boolean
        Dim Verificar As Boolean = False
        ' Select Case True stops at the first matching case, so the checks run in order:
        ' connection, active control, empty required fields, pending messages. A failure skips the
        ' checks after it and leaves the result False.
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
            Case Not VDActiveControl()
            Case ExistNullValue
            Case ExistNoticia()
            Case Else
                Verificar = True
        End Select
        Return Verificar
    End Function
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' Finds the first TextBox or Label that ControlsEntry selects and that still has a message
        ' in Noticia. The message is shown with that control's caption, and only a TextBox gets
        ' focus.
        Dim ctrl = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").
                       Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        If ctrl IsNot Nothing And showmsg Then
            MessageBox.Show(Noticia.GetError(ctrl), XETag.Caption(ctrl), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            If TypeOf ctrl Is TextBox Then FocusControl(ctrl)
        End If
        Return ctrl IsNot Nothing
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The ",3,2" suffix supplies defaults. An empty attribute becomes "3,2", giving
        ' ErrorIconAlignment.MiddleRight with padding 2. An attribute of "1,4" gives alignment 1
        ' and padding 4, because the defaults come after it.
        Dim paramsError = XETag.Attribute(sender, "error") & ",3,2"
        Dim itemError = paramsError.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(itemError(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(itemError(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    Private Function ExistNullValue() As Boolean
        Dim Vericar As Boolean = False
        ' Finds the first empty TextBox that SelectCtrls returns for the "nullvalue" attribute
        ' with the filter "0". The user is told to fill it in, and it receives focus.
        Dim ctrl = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault
        Vericar = ctrl IsNot Nothing
        If Vericar Then
            MessageBox.Show("Necessário informar.", XETag.Caption(ctrl), MessageBoxButtons.OK)
            FocusControl(ctrl)
        End If
        Return Vericar
    End Function
    ''' <summary>
    ''' A control gets focus directly when it is visible, enabled and, for a TextBox, not read-only.
    ''' Otherwise focus moves to the sibling named in its "focusfound" attribute, if that sibling is
    ''' visible and enabled.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Dim iTextBox As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            Case iTextBox And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not iTextBox And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim focusfound As String = XETag.Attribute(sender, "focusfound")
                If focusfound <> "" Then
                    Dim CtrlFound As Control = sender.Parent.Controls(focusfound)
                    If CtrlFound.Visible And CtrlFound.Enabled Then CtrlFound.Focus()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Builds the SELECT from the controls named in the grid's "notify" attribute, taken in
    ''' TabIndex order. The table comes from the grid's "insert" attribute. The control whose notify
    ''' contains ".order." sets the sort, and the one with ".key." becomes the DataTable key. Both
    ''' must exist, or .Name fails on Nothing.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()
        Dim vNotNull As String() = XETag.Attribute(dgDados, "notify").Split(",")
        Dim TabIndex = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, vNotNull).OrderBy(Function(X) X.TabIndex)
        Dim colOrder = TabIndex.Where(Function(X) XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim TabKey = TabIndex.Where(Function(X) XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault
        Dim cSQL = "Select "
        For Each cCtr In TabIndex
            If TypeOf cCtr Is Galdenix.Check Then
                ' Check-box columns are cast to BIT so the adapter fills them as Boolean, which
                ' DG_DblClick assigns to Checked.
                cSQL &= "Cast(" & cCtr.Name & " As BIT) " & cCtr.Name & ","
            Else
                cSQL &= cCtr.Name & ","
            End If
        Next
        ' TrimEnd strips the last comma and any NUL characters. Rows with FormaPagtoNr 0 or below
        ' are left out.
        cSQL = cSQL.TrimEnd(","c, ChrW(0)) & " From " & XETag.Attribute(dgDados, "insert") & " where FormaPagtoNr>0 Order By " & colOrder.Name
        Using adpDados As New SqlDataAdapter(cSQL, SQLConnect)
            adpDados.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = colOrder.Name
        ' Rows.Find in PopGrid depends on this key.
        dtDados.PrimaryKey = New DataColumn() {dtDados.Columns.Item(TabKey.Name)}
        dgDados.DataSource = dtDados
        ' Cells cannot be edited by the user. All changes go through the entry controls and the
        ' save path.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        ' Each column copies its control: visibility, format, alignment (the "cola" value cast to
        ' DataGridViewContentAlignment) and width plus "colw" extra. An empty "colw" adds 0
        ' through Val.
        For Each cCtr In TabIndex
            dgDados.Columns(cCtr.Name).Visible = cCtr.Visible
            dgDados.Columns(cCtr.Name).DefaultCellStyle.Format = XETag.Attribute(cCtr, "format")
            dgDados.Columns(cCtr.Name).DefaultCellStyle.Alignment = CInt(XETag.Attribute(cCtr, "cola"))
            dgDados.Columns(cCtr.Name).Width = cCtr.Width + Val(XETag.Attribute(cCtr, "colw"))
        Next
        ' The last visible column stretches to fill the remaining grid width.
        Dim lastcolumn = dgDados.VisibleColumns.LastOrDefault
        lastcolumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ' Errors from detaching the handlers are ignored, so Close always runs.
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Close()
        Return True
    End Function
    Private Sub FormaPagto_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Passes the window handle to the MDI's DDE control and sets the menu buttons. FormClosed
        ' resets every menu flag to 0.
        My.Forms.AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    Private Sub FormaPagto_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Releases the form's query registration, messages, background image and access object
        ' before disposing the form and calling ExitForm.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
End Class
