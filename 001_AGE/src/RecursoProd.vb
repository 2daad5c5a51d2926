' Runs a Windows Forms screen for maintaining the Recursos table. Load checks the user's access
' and then fills a read-only grid from Recursos joined to the type descriptions in TableList. Save
' goes through InsertGrid, which validates the entry and then runs InsertForm or EditForm inside
' one transaction. On success it updates the in-memory DataTable through PopGrid and resets the
' inputs through CancelInput. The Noticia error provider and the dtDados table are shared state
' for validation, filtering, removal and grid refresh. Most SQL text, parameters and grid layout
' are built from the XML tag attributes of the form's controls.
Imports DBSQL.Funcs
Imports System.Data.SqlClient
Imports MeGrid
Imports ETL
Imports AGEClass
Imports OForm

Public Class RecursoProd
    ''' <summary>
    ''' Shared error provider: ShowNoticia sets messages on it, ExistNoticia reads them before
    ''' saving, and CancelInput and FormClosed clear them.
    ''' </summary>
    Dim Noticia As New ErrorProvider
    Dim TTipForm As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' Source of the grid. InitGrid gives it RecursoNr as primary key so PopGrid can look rows up
    ''' with Rows.Find.
    ''' </summary>
    Dim dtDados As New DataTable
    Dim dgDados As Grid
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Permission flags filled by FormAcessos: Ler gates opening the form, Gravar enables GradeIns,
    ''' and Excluir gates RemoveRow.
    ''' </summary>
    Dim clsAcesso As New Acessocls


    Public Sub New()
        InitializeComponent()
    End Sub

    ' Processa as teclas de ação
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Alt+F4 falls through the first case because the Alt modifier bit is part of keyData.
        ' Keys.F4 Or Keys.Alt is 115 + 262144 = 262259, which is above Keys.F11 (122). Unmapped
        ' keys F2 and F4 to F10 still return True, so they are swallowed.
        Select Case True
            Case (keyData >= Keys.F1) And (keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(Me.Controls("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    'Ação das teclas
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a help search for the form caption, with spaces turned into '+' for the
                ' query string.
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" &
                              Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    ' Only runs under an attached debugger. It sends this form's name to the
                    ' Programador form's DDE control.
                    Dim DDE As New Programador : DDE.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select
    End Sub
    Private Sub ResetForm()
        InitGrid()
    End Sub

    Private Sub RecursoProd_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The access check comes first so an unauthorised user never triggers XESeletor or the
        ' grid query.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close()
            Return
        End If

        If Not XESeletor(Me.Controls, Name) Then
            Close()
            Return
        End If
        ' Find searches nested containers too, so the grid may sit inside a panel. The later
        ' handler wiring needs it to exist.
        dgDados = CType(Me.Controls.Find("dgdados", True).FirstOrDefault(), Grid)
        AddHandler dgDados.DataError, AddressOf DG_DataError
        AddHandler dgDados.RowEnter, AddressOf DG_RowEnter
        ' Insert/edit is only enabled when the write permission is exactly 1.
        Me.Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
        InitGrid()
    End Sub

    Private Function ShowBrowse(sender As Control) As Boolean
        'Monto e mostro o browse
        Dim xstyle As XElement = XElement.Parse(CStr(
            CType(Me.Controls("GridStyle"), Label).Tag))
        ' The browse layout comes from the XML in GridStyle's tag. The caller learns whether a
        ' choice was made by reading the Browse/choice attribute that ends up in sender's tag.
        Dim FF As New ETLBrowse
        FF.ShowInTaskbar = False
        FF.ShowBrowse(sender, xstyle, Nothing)
        FF.Dispose()

        ' Testo o choice 
        Dim xlstTest As XElement = XElement.Parse(sender.Tag.ToString)
        Return (xlstTest.Element("Browse").Attribute("choice").Value = "true")

    End Function

    Private Function Filtrar(sender As Galdenix.Button) As Boolean
        ' Filters the view to rows sharing the selected row's description. Single quotes are
        ' doubled so the RowFilter literal stays valid, for example O'Neil becomes 'O''Neil'. A
        ' row must be selected.
        dtDados.DefaultView.RowFilter = String.Format("Descricao='{0}'", CStr(dgDados.SelectedRows(0).Cells("Descricao").FormattedValue).Replace("'", "''"))
        Me.Controls("NoFiltro").Visible = True
        CType(Me.Controls("NoFiltro"), Galdenix.Button).TipLabel = String.Format("Remover filtro {0}", dgDados.SelectedRows(0).Cells("Descricao").FormattedValue)
        ' Filtro and NoFiltro are kept as opposites. Other methods test NoFiltro.Visible to know a
        ' filter is active.
        Me.Controls("Filtro").Visible = False
        Return True
    End Function

    Private Function RemoveFiltro(sender As Galdenix.Button) As Boolean
        dtDados.DefaultView.RowFilter = ""
        Me.Controls("NoFiltro").Visible = False

        Me.Controls("Filtro").Visible = True
        ' Re-runs the row-enter logic so the Filtro tooltip shows the current row's description
        ' again.
        DG_RowEnter(dgDados, New DataGridViewCellEventArgs(0, dgDados.SelectedRows(0).Index))
        Return True
    End Function

    ''' <summary>
    ''' While a filter is active nothing changes. Otherwise Filtro is usable only when a grid row is
    ''' selected.
    ''' </summary>
    Private Sub PreDescricao(sender As TextBox)
        Dim rowcount As Boolean = dgDados.SelectedRows.Count > 0
        Select Case True
            Case Me.Controls("NoFiltro").Visible
            Case Else : Me.Controls("Filtro").Enabled = rowcount
        End Select
    End Sub

    Private Sub DG_DblClick(dgr As DataGridViewRow)
        ' Clique duplo me mostra os campos do grid
        Dim strNotify As String = XETag.Attribute(dgr.DataGridView, "notify")
        Dim strNotifys() As String = strNotify.Split(CChar(","))
        Dim LstCtrl As IEnumerable(Of Control)

        LstCtrl = SelectCtrls(Me.Controls.OfType(Of Control), "insert", _
                                False, strNotifys)

        ' Focus no 1 Tabindex
        Dim ctr1 As Control
        Dim lstTab = LstCtrl.OrderBy(Function(X) X.TabIndex)

        ' Each control name must exist as a column in the row. Checks get the boolean cell value
        ' and other controls get the formatted text.
        For Each ctr1 In lstTab
            If TypeOf ctr1 Is Galdenix.Check Then
                CType(ctr1, Galdenix.Check).Checked = CBool(dgr.Cells(ctr1.Name).Value)
            Else
                ctr1.Text = CStr(dgr.Cells(ctr1.Name).FormattedValue)
            End If
        Next

        ' Focuses the control with the lowest TabIndex, so the selection must not be empty.
        lstTab.First.Focus()
    End Sub

    Private Sub RemoveRow(ByVal dgr As DataGridViewRow)
        ' Guards run in order: no delete permission, then no connection, then the user declining.
        ' Each one stops before anything is touched.
        Select Case True
            Case clsAcesso.Excluir = 0 : Exit Sub
            Case Not CheckConnect() : Exit Sub
            Case MessageBox.Show("Confirma exclusão do Recurso?", Me.Text, MessageBoxButtons.YesNo) = DialogResult.No : Exit Sub
        End Select

        ' Loads the row into the controls so the RecursoNr textbox holds the key used for
        ' @RecursoNr below.
        DG_DblClick(dgr)

        Dim DelCmd As String = "Delete From Recursos Where RecursoNr=@RecursoNr"

        ' Montagem do SqlParameter
        Dim Prms As New List(Of SqlParameter) From {
            New SqlParameter("@RecursoNr", CDec(Me.Controls("RecursoNr").Text))}

        ' Verifica se o Recurso está em uso antes de excluir
        Dim Preds As New ArrayList
        ' Each query returns a message naming the first product, production order or order posting
        ' that still uses this resource. All of them share @RecursoNr.
        Preds.Add("Select Top 1 Concat('Produto ',Produto,', contém este Recurso na Tabela Produto Custo') ret From ProdutoCusto PC Inner Join Produto PD On 
                    PD.ProdutoNr=PC.ProdutoNr Where RecursoNr=@RecursoNr")
        Preds.Add("Select Top 1 Concat('Ordem Produção ',OPNr,', contém este Recurso') ret From OPRecurso Where RecursoNr=@RecursoNr")
        Preds.Add("Select Top 1 Concat('Apontamento Ordem Produção ',OPNr,', contém este Recurso') ret From OPRecursoAPO Where RecursoNr=@RecursoNr")

        Dim retvalue As (ctrlretorno As String, msgerro As String) = ("", "")
        retvalue = DeleteRow(Preds, DelCmd, Prms)
        ' DeleteRow receives the usage queries, the delete and the parameters. Only a result with
        ' both strings empty counts as a completed delete.
        Select Case retvalue.ctrlretorno & retvalue.msgerro
            Case ""
                ' Removo o dgrow
                Dim drv As DataRowView = dgr.DataBoundItem
                Dim dr As DataRow = drv.Row
                ' Removes the row from the DataTable so the bound grid drops it without a reload.
                dtDados.Rows.Remove(dr)
                CancelInput()
            Case Else
                If retvalue.msgerro <> "" Then AGESaveLog("Recurso - RemoveRow", retvalue.msgerro, "")

        End Select

        ' Runs for both success and failure paths. Any user-facing text from DeleteRow is shown.
        If retvalue.ctrlretorno <> "" Then
            MessageBox.Show(retvalue.ctrlretorno, Me.Text, MessageBoxButtons.OK)
            Me.ActiveControl.Focus()
        End If

    End Sub

    Private Sub DG_RowEnter(sender As Object, e As DataGridViewCellEventArgs)
        ' RowIndex is -1 for header events, which are ignored. With a filter active the tooltip
        ' keeps the "Remover filtro" wording.
        If e.RowIndex > -1 Then
            Select Case True
                Case Me.Controls("NoFiltro").Visible
                Case Else : CType(Me.Controls("Filtro"), Galdenix.Button).TipLabel = String.Format("Filtrar {0}", dgDados.Rows(e.RowIndex).Cells("Descricao").FormattedValue)
            End Select
        End If
    End Sub

    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Cancelling stops the grid from throwing when a cell value cannot be formatted or parsed.
        e.Cancel = True
    End Sub

    Private Sub CancelInput()
        ' Detaches validation from the focused TextBox first, so the reset does not fire
        ' TextValidating on stale input.
        Dim HadActiveControl As Control = CheckExitForm()
        ' The filter state is captured before LoadMoment and re-applied after it, so an active
        ' filter keeps its NoFiltro button.
        Dim NoFiltro As Boolean = Me.Controls("NoFiltro").Visible
        Noticia.Clear()
        ext.LoadMoment(Me, True)
        If NoFiltro Then
            Me.Controls("NoFiltro").Visible = True
            Me.Controls("Filtro").Visible = False
        End If
        If HadActiveControl IsNot Nothing Then RestoreTextValidating(HadActiveControl)
        ' Focus goes to the last visible, enabled tab-stop TextBox in the form's control
        ' collection. At least one must exist, or Focus is called on Nothing.
        Dim LastctrlFocus = Me.Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop)
        LastctrlFocus.Focus()
    End Sub

    Private Function CheckExitForm() As Control
        Select Case True
            Case ActiveControl Is Nothing : Return Nothing
            ' Only an exact TextBox counts; subclasses and other controls return Nothing and keep
            ' their handlers.
            Case ActiveControl.GetType Is GetType(TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf Funcs.TextValidated

                Return ActiveControl
            Case Else : Return Nothing
        End Select

    End Function

    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf Funcs.TextValidating
        AddHandler sender.Validated, AddressOf Funcs.TextValidated
    End Sub

    Private Function FormAcessos() As Boolean
        Dim qu As New QSQL.UserApl
        drAcesso = qu.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)

        ' Access needs both an access row and a read level above zero. And evaluates both sides.
        Return (drAcesso IsNot Nothing) And (clsAcesso.Ler > 0)
    End Function

    Private Function InsertForm(Trans As SqlTransaction) As (retnr As Integer, ctrlmsg As String, sqlmsg As String)
        Dim retvalue As (retnr As Integer, ctrlretorno As String, msgerro As String) = (0, "", "")

        ' Picks the controls that become insert columns. Each control's name is also its parameter
        ' name and its alias is its column.
        Dim strControlsIns = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, New String() {".tb+", "u-"})

        Dim Prms As New List(Of SqlParameter)
        CtrlsParameters(strControlsIns, Prms, False)

        Dim strCmdIns As String = "Insert Into Recursos("
        Dim strCmdInsValues As String = ") Values("
        Dim strCmdInsRet As String = ""
        ' For controls Tipo and Recurso with matching aliases this builds "Insert Into
        ' Recursos(Tipo,Recurso" and ") Values(@Tipo,@Recurso," before trimming.
        For Each Ctrlx As Control In strControlsIns
            strCmdIns &= XETag.AliasIns(Ctrlx) & ","
            strCmdInsValues &= "@" & Ctrlx.Name & ","
        Next
        strCmdIns = strCmdIns.TrimEnd(","c)
        strCmdInsValues = strCmdInsValues.TrimEnd(","c) & ")"
        ' The batch first looks for an existing RecursoNr with the same Tipo and Recurso. If none
        ' is found it inserts and returns SCOPE_IDENTITY(); otherwise it returns the text 'nº '
        ' plus that number. @Tipo and @Recurso must be among the parameters.
        strCmdInsRet = String.Format("Declare @ret as Decimal;{0} Select @ret=RecursoNr From Recursos Where Tipo=@Tipo And Recurso=@Recurso
{1} if @ret Is null begin {2}{3}{4} SELECT SCOPE_IDENTITY() ret end {5} else Select Concat('nº ',@ret) ret ",
        ControlChars.Cr, ControlChars.Cr, ControlChars.Cr, strCmdIns, strCmdInsValues, ControlChars.Cr)
        Try
            Using cmd As New SqlCommand With {
                    .CommandText = strCmdInsRet,
                    .Connection = SQLConnect,
                    .Transaction = Trans
                    }
                cmd.Parameters.AddRange(Prms.ToArray())
                Dim outRecurso = cmd.ExecuteScalar()
                Select Case True
                    ' A numeric result is the new key. It is written to RecursoNr so PopGrid can
                    ' add the row and InsertGrid sees retnr > 0 and commits.
                    Case IsNumeric(outRecurso)
                        retvalue.retnr = CInt(outRecurso)
                        Me.Controls("RecursoNr").Text = retvalue.retnr
                    ' A duplicate such as RecursoNr 12 returns "nº 12", giving "Recurso já
                    ' cadastrado com o nº 12". retnr stays 0 and the transaction is rolled back.
                    Case Else : retvalue.ctrlretorno = "Recurso já cadastrado com o " + outRecurso.ToString
                End Select
            End Using
        Catch ex As Exception
            ' Any failure reports retnr 0, so InsertGrid rolls back, shows the message and logs
            ' ex.Message.
            retvalue.retnr = 0
            retvalue.ctrlretorno = "Não foi possível Inserir Recurso."
            retvalue.msgerro = ex.Message
        End Try
        Return retvalue
    End Function

    Private Function EditForm(Trans As SqlTransaction) As (retnr As Integer, ctrlmsg As String, sqlmsg As String)
        Dim retvalue As (retnr As Integer, ctrlretorno As String, msgerro As String) = (0, "", "")

        ' ".tb-" controls supply the WHERE columns, meaning the key. ".tb+" with "u+" supply the
        ' SET columns. Both lists feed the same parameter list.
        Dim strControlsIns = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, New String() {".tb-"})
        Dim strControlsUpdt = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, New String() {".tb+", "u+"})

        Dim Prms As New List(Of SqlParameter)
        CtrlsParameters(strControlsIns, Prms, False)
        CtrlsParameters(strControlsUpdt, Prms, False)

        Dim strCmdUpdt As String = "UPDate Recursos Set "
        Dim strCmdWhere As String = " Where "
        For Each Ctrlx As Control In strControlsUpdt
            strCmdUpdt &= XETag.AliasIns(Ctrlx) & "=@" & Ctrlx.Name & ","
        Next
        For Each Ctrlx As Control In strControlsIns
            strCmdWhere &= XETag.AliasIns(Ctrlx) & "=@" & Ctrlx.Name & " And "
        Next
        strCmdUpdt = strCmdUpdt.TrimEnd(","c)
        ' Cuts the trailing " And ", which is five characters, leaving for example " Where
        ' RecursoNr=@RecursoNr".
        strCmdWhere = strCmdWhere.Substring(0, strCmdWhere.Length - " And ".Length)
        ' The duplicate check here matches on Tipo and Recurso and skips the row being edited
        ' (@RecursoNr). A @@ROWCOUNT of 0 leaves retnr at 0, so InsertGrid rolls back without a
        ' message.
        Dim strCmdUpdtRet As String = String.Format("Declare @ret as Decimal;{0} Select @ret=RecursoNr From Recursos Where Tipo=@Tipo And Recurso=@Recurso And Not RecursoNr=@RecursoNr{1}
 if @ret Is null begin {2}{3}{4}{5} SELECT @@ROWCOUNT ret end {6} else Select Concat('nº ',@ret) ret ",
        ControlChars.Cr, ControlChars.Cr, ControlChars.Cr, strCmdUpdt, strCmdWhere, ControlChars.Cr, ControlChars.Cr)
        Try
            Using cmd As New SqlCommand With {
                    .CommandText = strCmdUpdtRet,
                    .Connection = SQLConnect,
                    .Transaction = Trans
                }
                cmd.Parameters.AddRange(Prms.ToArray())
                Dim outRecurso = cmd.ExecuteScalar()
                Select Case True
                    Case IsNumeric(outRecurso)
                        ' The numeric result here is @@ROWCOUNT, not a key, so RecursoNr is left
                        ' as typed.
                        retvalue.retnr = CInt(outRecurso)
                    Case Else : retvalue.ctrlretorno = "Recurso já cadastrado com o " + outRecurso.ToString
                End Select
            End Using
        Catch ex As Exception
            retvalue.retnr = 0
            retvalue.ctrlretorno = "Não foi possível Editar Recurso."
            retvalue.msgerro = ex.Message
        End Try
        Return (retvalue)
    End Function

    Private Sub PopGrid()
        ' Controls from ".tb-", ".tb+" and ".fk+" are copied into columns of the same name,
        ' including the joined Descricao if selected.
        Dim strControlsBind = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, New String() {".tb-", ".tb+", ".fk+"})
        ' CInt needs RecursoNr to hold a number. After InsertGrid succeeds it does, from
        ' InsertForm or from the loaded row.
        Dim dr As DataRow = dtDados.Rows.Find(CInt(Me.Controls("RecursoNr").Text))
        ' Se null add 
        If dr Is Nothing Then
            Dim drnew As DataRow = dtDados.NewRow
            For Each Ctrl In strControlsBind
                If TypeOf Ctrl Is Galdenix.Check Then
                    drnew(Ctrl.Name) = CType(Ctrl, Galdenix.Check).Checked
                Else
                    ' Empty text is stored as DBNull. Other text is converted by XETag.DbValue,
                    ' and checks store their boolean state.
                    If Ctrl.Text <> "" Then
                        drnew(Ctrl.Name) = XETag.DbValue(Ctrl)
                    Else
                        drnew(Ctrl.Name) = DBNull.Value
                    End If
                End If
            Next
            dtDados.Rows.Add(drnew)
        Else
            For Each Ctrl In strControlsBind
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
        End If

    End Sub

    Private Sub SetUSer()
        Dim UserDef() As String = New String() {"UserCad", "UserAlt"}
        For Each strUser In UserDef
            ' Both user fields default to the current user number. Both timestamps get the same
            ' millisecond-precision text before validation runs.
            XETag.SetAttribute(Controls(strUser), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim retvalue As (retnr As Integer, ctrlretorno As String, msgerro As String) = (0, "", "")

        SetUSer()
        ' Checa os nullables
        Select Case True
            Case Not VDDataEntry() : Return False
        End Select

        Using Trans As SqlTransaction = SQLConnect.BeginTransaction
            ' An empty RecursoNr means a new record. Otherwise the key came from a loaded row and
            ' EditForm updates it.
            If CStr(Controls("RecursoNr").Text) = "" Then
                retvalue = InsertForm(Trans)
            Else
                retvalue = EditForm(Trans)
            End If

            Try
                Select Case True
                    ' Commits only when InsertForm returned a new key or EditForm affected at
                    ' least one row. Every other result rolls back.
                    Case retvalue.retnr > 0
                        Trans.Commit()
                    Case Else
                        Trans.Rollback()
                End Select
            Catch ex As Exception
                retvalue.retnr = 0
                retvalue.ctrlretorno = "Erro - Conexão Banco de Dados."
                retvalue.msgerro = ex.Message
                Trans.Dispose()
            End Try
        End Using
        If retvalue.ctrlretorno <> "" Then
            MessageBox.Show(retvalue.ctrlretorno, Text, MessageBoxButtons.OK)
        End If
        If retvalue.msgerro <> "" Then
            AGESaveLog(Name & "-InsertGrid", retvalue.ctrlretorno, retvalue.msgerro)
        End If

        ' Tudo OK! Popo o Grid e reinicio o form
        If retvalue.retnr > 0 Then
            PopGrid()
            CancelInput()
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function

    Private Function VDActiveControl() As Boolean
        Dim Verify As Boolean = True

        Select Case True
            Case ActiveControl Is Nothing
            ' Only an exact TextBox is checked by the shared validator. A pass clears its error; a
            ' failure puts back the text kept in its "tag" attribute.
            Case ActiveControl.GetType Is GetType(TextBox)
                Verify = Funcs.VDActiveControl(CType(ActiveControl, TextBox))
                If Verify Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    ActiveControl.Text = XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return Verify
    End Function

    'Verifica o input de dados
    Private Function VDDataEntry() As Boolean
        Dim blncmd As Boolean = False
        ' The first failing check ends the Select, so later checks and messages are skipped.
        ' blncmd becomes True only when every check passes.
        Select Case True
            Case Not CheckConnect()
            Case Not VDActiveControl() : Exit Select
            Case ExistNullValue() : Exit Select
            Case ExistNoticia()
            Case Else : blncmd = True
        End Select

        Return blncmd
    End Function

    'Verifica se a tabela de notícias está limpas
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' Looks over TextBox and Label controls picked by ControlsEntry and keeps the first one
        ' that still has an error message.
        Dim ctrlnotice As Control = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control),
            New String() {"TextBox", "Label"}, "nullvalue", New String() {"0"}, "[").Where(
            Function(X)
                Return Noticia.GetError(X) <> ""
            End Function).FirstOrDefault

        ' With showmsg False the method only reports whether an error exists. Otherwise it shows
        ' the message under the control's caption and focuses TextBoxes.
        If ctrlnotice IsNot Nothing And showmsg Then
            MessageBox.Show(Noticia.GetError(ctrlnotice), XETag.Caption(ctrlnotice), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf ctrlnotice Is TextBox Then FocusControl(ctrlnotice)
        End If
        Return ctrlnotice IsNot Nothing
    End Function

    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The control's "error" attribute may give alignment and padding, and ",3,2" supplies
        ' defaults. An empty attribute gives ",3,2", trimmed to "3,2", so alignment is MiddleRight
        ' (3) and padding is 2. An attribute of "1,4" gives "1,4,3,2", so alignment 1 and padding
        ' 4.
        Dim strErro As String = XETag.Attribute(sender, "error") & ",3,2"
        Dim strErros() As String = strErro.TrimStart(","c).Split(","c)
        Noticia.SetIconAlignment(sender, Convert.ToInt32(strErros(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(strErros(1)))
        Noticia.SetError(sender, CStr(msg))
    End Sub

    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function

    'Verifica se tem Texbox Null value --> 0 && variant(String.Empty)
    Private Function ExistNullValue() As Boolean
        Dim ret As Boolean = False
        ' Finds the first TextBox whose nullvalue attribute is "0" and whose text is empty, and
        ' treats it as a required field that was left blank.
        Dim ctrlnotice As TextBox = Me.Controls.OfType(Of TextBox) _
                                 .SelectCtrls("nullvalue", True, "0") _
                                 .Where(Function(X) X.Text = "").FirstOrDefault

        ret = ctrlnotice IsNot Nothing
        If ret Then
            MessageBox.Show("Necessário informar.", XETag.Caption(ctrlnotice), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(ctrlnotice)
        End If
        Return ret
    End Function

    ' Encaminha o focus para o ctrl atribuido no focusfound ou 1aba ou ctrl.focus
    Private Sub FocusControl(sender As Control)
        Dim TB As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            ' An exact TextBox must also be writable to take focus. Other controls only need to be
            ' visible and enabled.
            Case TB And sender.Visible And sender.Enabled AndAlso
                Not CType(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not TB And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                ' When the control cannot take focus, its "focusfound" attribute may name a
                ' sibling in the same parent to focus instead.
                Dim strFocusFound As String = XETag.Attribute(sender, "focusfound")
                If strFocusFound <> "" Then
                    Dim ctl As Control = sender.Parent.Controls(strFocusFound)
                    If ctl.Visible And ctl.Enabled Then
                        ctl.Focus()
                    End If
                End If
        End Select
    End Sub

    'Monta a grade de recursos
    Private Sub InitGrid()
        Dim strDG As String
        Dim strControlsIns As IEnumerable(Of Control)
        Dim strColAlias As String

        ' Clears only the rows, so columns from an earlier load remain for the next Fill.
        dtDados.Rows.Clear()
        Dim strNotify As String = XETag.Attribute(dgDados, "notify")
        Dim strNotifys() As String = strNotify.Split(CChar(","))

        strControlsIns = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, strNotifys)
        Dim lstCtrls = strControlsIns.OrderBy(Function(X) X.TabIndex)

        ' The join takes each row's Descricao from TableList entries named 'Recursos' whose
        ' Codigo, cast to int, equals the resource's Tipo.
        strDG = "Select Tipo,TL.Descricao,Recurso,RecursoNr,Valor,Unidade From Recursos RC Inner Join TableList TL
On TL.Nome='Recursos' and RC.Tipo=Cast(TL.Codigo As Int) Order By Tipo,Recurso"

        Using sqld As New SqlDataAdapter(strDG, SQLConnect)
            sqld.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = "Tipo,Recurso"
        ' The primary key lets PopGrid find rows with Rows.Find. RemoveRow and PopGrid change this
        ' table directly instead of requerying.
        dtDados.PrimaryKey = {dtDados.Columns("RecursoNr")}
        dgDados.DataSource = dtDados

        ' Defino o Grid não editável
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically

        ' Dimensiono o grid
        For Each Ctrl In lstCtrls
            strColAlias = XETag.AliasIns(Ctrl)
            dgDados.Columns(strColAlias).Visible = Ctrl.Visible
            dgDados.Columns(strColAlias).DefaultCellStyle.Format = XETag.Attribute(Ctrl, "format")
            dgDados.Columns(strColAlias).DefaultCellStyle.Alignment = CInt(XETag.Attribute(Ctrl, "cola"))
            dgDados.Columns(strColAlias).Width = CInt(Ctrl.Width + Val(XETag.Attribute(Ctrl, "colw")))
        Next
        ' Utimo Coluna resize fill 
        Dim column1 As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column fills the remaining grid width.
        column1.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        PreDescricao(CType(Controls("Descricao"), TextBox))

        ' Simulates entering the first row so the Filtro tooltip starts with its description.
        If dtDados.Rows.Count > 0 Then DG_RowEnter(dgDados, New DataGridViewCellEventArgs(0, 0))
    End Sub

    ' Fecha o form
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            ' Detaches validation from a focused TextBox so closing does not run it. Any error
            ' there is ignored so Close always runs.
            CheckExitForm()
        Catch ex As Exception
        End Try
        Close()
        Return True
    End Function

    Private Sub RecursoProd_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this window's handle to the main form's DDE control each time the form is
        ' activated.
        AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub RecursoProd_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Cleanup order: the form's query entry, errors, image and access flags are released, then
        ' the menu buttons are reset and the form is disposed.
        Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        Funcs.ExitForm()
    End Sub

End Class
