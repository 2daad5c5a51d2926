' A Windows Forms screen that maintains rows of the Setor table. On load it checks the user's
' access rights, binds every row to a grid and lets the user copy a grid row into the entry
' controls. Saving runs a duplicate-name check plus an insert or update inside a transaction, and
' deleting first runs a dependency check against Colaborador. The entry controls are picked by tag
' attributes ("insert", "nullvalue", "notify") read through OForm helpers, so SQL column lists,
' parameters and grid columns all come from the controls' names and tags. The shared dtDados table
' backs the grid and is patched in memory after each save or delete instead of being reloaded.
Imports DBSQL
Imports ETL.Global
Imports Galdenix
Imports FragsCheck
Imports AGEClass
Imports AGEDeclares.EPC
Imports System.Data.SqlClient

Public Class SetorComercial
    ''' <summary>
    ''' Holds the per-control validation messages; ExistNoticia scans it before a save and
    ''' CancelInput clears it.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' In-memory copy of the table shown in the grid; InitGrid sets its primary key so that PopGrid
    ''' can use Rows.Find.
    ''' </summary>
    Private dtDados As New DataTable
    ''' <summary>
    ''' Assigned in Load by a recursive search for "dgdados", because the grid may sit inside a
    ''' container that Me.Controls("...") would not search.
    ''' </summary>
    Private dgDados As MeGrid.Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos; its Ler, Gravar and Excluir values decide whether the
    ''' form opens, whether GradeIns is enabled and whether deletion is allowed.
    ''' </summary>
    Private clsAcesso As New Acessocls

#Region "Controls Form"
    Public Sub New()

        ' Esta chamada é exigida pelo Windows Form Designer.
        InitializeComponent()

        ' Adicione qualquer inicialização após a chamada InitializeComponent().

    End Sub

    ''' <summary>
    ''' Runs before the focused control sees the key. Every key from F1 to F11 is consumed, even
    ''' those TeclasAcao ignores. Modified keys such as Shift+F5 carry modifier bits that put
    ''' keyData above F11, so they fall through to the base handler. Alt+F4 goes through MeClose so
    ''' that the validation handlers are detached before closing.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData >= Keys.F1 And keyData <= Keys.F11 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = (Keys.Alt Or Keys.F4) Then
            MeClose(DirectCast(Me.Controls("MeClose"), Button))
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' F1 opens a help search for the form caption, F3 clears the entry, and F11 acts only while a
    ''' debugger is attached, filling the DDE control of a new Programador form with the form name
    ''' twice, comma-separated.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Spaces in the caption become '+' for the query string, so a caption of "Setor
                ' Comercial" becomes the term "Setor+Comercial".
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim frm As New ETL.Programador
                    frm.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The access check runs first and XESeletor second; if either fails, the form closes before
    ''' the grid is located or filled. GradeIns is enabled only when Gravar equals exactly 1.
    ''' </summary>
    Private Sub SetorComercial_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If

        If Not OForm.Funcs.XESeletor(Controls, Me.Name) Then
            Me.Close()
            Exit Sub
        End If
        dgDados = DirectCast(Me.Controls.Find("dgdados", True).FirstOrDefault, MeGrid.Grid)
        ' Attached here rather than in the designer because the grid reference is only known once
        ' Find has run.
        AddHandler dgDados.DataError, AddressOf DG_DataError
        Me.Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
        ' Must run after dgDados is assigned, because InitGrid reads the grid's tag attributes and
        ' binds to it.
        InitGrid()
    End Sub

#End Region

#Region "Rotinas Datagrid"
    ''' <summary>
    ''' Copies a grid row into the entry controls that have an "insert" attribute, except those
    ''' listed in the grid's "notify" attribute, visiting them in TabIndex order. Each control's
    ''' name must match a grid column. Check controls take the raw cell value, while others take
    ''' FormattedValue so that the grid's display format is kept. RemoveRow also calls this to load
    ''' the row's key into SetorNr.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)

        Dim IgnoreTrimInputSend() As String = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(CChar(","))
        Dim OrderedCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, IgnoreTrimInputSend).OrderBy(Function(X) X.TabIndex)
        For Each cCtrls In OrderedCtrls
            If TypeOf cCtrls Is Galdenix.Check Then
                DirectCast(cCtrls, Galdenix.Check).Checked = dgr.Cells(cCtrls.Name).Value
            Else
                cCtrls.Text = dgr.Cells(cCtrls.Name).FormattedValue
            End If
        Next
        OrderedCtrls.First.Focus()
    End Sub

    ''' <summary>
    ''' Returns silently when Excluir is 0, when the connection check fails or when the user answers
    ''' No.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)
        If clsAcesso.Excluir = 0 Then Return
        If Not DBSQL.Funcs.CheckConnect() Then Return
        If MessageBox.Show("Confirma exclusão do Setor?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.None) = DialogResult.No Then Return

        ' Loads the row into the controls so that SetorNr holds the key used as the delete
        ' parameter.
        DG_DblClick(dgr)

        Dim sSQL = "Delete From Setor Where SetorNr=@SetorNr"
        Dim pForms As New List(Of SqlParameter)
        pForms.Add(New SqlParameter("@SetorNr", CDec(Controls("SetorNr").Text)))

        Dim alSQL As New ArrayList
        ' A dependency query that returns a message in column ret when some Colaborador still
        ' references this SetorNr; it is passed to DeleteRow together with the delete statement.
        alSQL.Add("Select Top 1 Concat('Colaborador Nº ',ColaboradorNr,', contém este Setor') ret From Colaborador Where SetorNr=@SetorNr")

        Dim ret As (String, String) = ("", "")
        ret = DBSQL.Funcs.DeleteRow(alSQL, sSQL, pForms)
        ' Both parts empty means success: the DataRow behind the grid row is removed from dtDados,
        ' the bound grid drops it, and the entry is cleared.
        If ret.Item1 & ret.Item2 = "" Then
            Dim dr As DataRow = DirectCast(dgr.DataBoundItem, System.Data.DataRowView).Row
            dtDados.Rows.Remove(dr)
            CancelInput()
        ElseIf ret.Item2 <> "" Then
            ' Item2 carries technical error text and is logged, while Item1 below is the message
            ' shown to the user.
            DGCodes.AGESaveLog("Linha - RemoveRow", ret.Item2, "")
        End If
        If ret.Item1 <> "" Then
            MessageBox.Show(ret.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.ActiveControl.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Cancelling suppresses the grid's default error dialog for cell values it cannot format or
    ''' parse.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Detaches the validation handlers from the active TextBox before LoadMoment resets the
    ''' controls, so clearing does not validate the old value, then reattaches them. Focus then goes
    ''' to the last visible, enabled, tab-stop TextBox in Me.Controls order.
    ''' </summary>
    Private Sub CancelInput()
        Dim ActiveControl = CheckExitForm()

        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If ActiveControl IsNot Nothing Then
            RestoreTextValidating(DirectCast(ActiveControl, TextBox))
        End If

        Me.Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop = True).Focus()
    End Sub

    ''' <summary>
    ''' Compares the exact type, so only a plain TextBox has its handlers removed and is returned;
    ''' any other active control yields Nothing.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
        End Select
        Return Nothing
    End Function

    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated

    End Sub
#End Region


#Region "Rotinas de Banco de Dados"
    ''' <summary>
    ''' Looks up the rights for this application, form name and user, filling clsAcesso; access
    ''' requires a returned row and Ler greater than 0. Plain And evaluates both sides.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim uQsql As New QSQL.UserApl
        drAcesso = uQsql.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    Private Function InsertForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim ret As (Integer, String, String) = (0, "", "")

        Dim TBox = DirectCast(OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u-"}), IEnumerable(Of Control))

        Dim pForms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(TBox, pForms, False)

        'monta os Inserts de unidade
        Dim Insert As String = "Insert Into Setor("
        Dim Value As String = ") Values("
        For Each c As Control In TBox
            Insert &= OForm.XETag.AliasIns(c) & ","
            Value &= "@" & c.Name & ","
        Next

        ' Drops the trailing commas, so controls Setor and UserCad give "Insert Into
        ' Setor(Setor,UserCad) Values(@Setor,@UserCad)" when AliasIns returns the plain names.
        Insert = Insert.TrimEnd(CChar(",")) : Value = Value.TrimEnd(CChar(",")) & ")"
        Dim sSQL = "Declare @ret as Decimal;" & vbCr
        sSQL &= "Select @ret=SetorNr From Setor Where Setor=@Setor " & vbCr

        sSQL &= "if @ret Is null begin " & vbCr & Insert & Value & vbCr
        sSQL &= "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        sSQL &= " else Select Concat('nº ',@ret) ret "

        Try
            Using cmd As New SqlCommand
                cmd.CommandText = sSQL
                cmd.Connection = SQLConnect
                cmd.Transaction = Trans

                cmd.Parameters.AddRange(pForms.ToArray)

                Dim iRetorno = cmd.ExecuteScalar
                Select Case True
                    Case IsNumeric(iRetorno)
                        ret.Item1 = CInt(iRetorno)
                        ' Writes the new key back to SetorNr so that PopGrid adds the row under
                        ' that key.
                        Controls("SetorNr").Text = ret.Item1.ToString
                    Case Else
                        ret.Item2 = "Setor já cadastrado com o " & iRetorno.ToString
                End Select


            End Using
        Catch ex As Exception
            ' Any exception leaves Item1 at 0, which makes InsertGrid roll back; Item3 keeps the
            ' exception text for the log.
            ret.Item1 = 0
            ret.Item2 = "Não foi possível Inserir Setor."
            ret.Item3 = ex.Message
        End Try
        Return ret
    End Function

    Private Function EditForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim ret As (Integer, String, String) = (0, "", "")
        Dim TBox = DirectCast(OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-"}), IEnumerable(Of Control))
        Dim TBoxEdit = DirectCast(OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u+"}), IEnumerable(Of Control))

        Dim pForms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(TBox, pForms, False)
        DBSQL.Funcs.CtrlsParameters(TBoxEdit, pForms, False)

        'monta os Update de unidade
        Dim Update As String = "UPDate Setor Set "
        Dim Where As String = " Where "
        For Each c As Control In TBoxEdit
            Update &= OForm.XETag.AliasIns(c) & "=@" & c.Name & ","
        Next
        For Each c As Control In TBox
            Where &= OForm.XETag.AliasIns(c) & "=@" & c.Name & " And "
        Next

        Update = Update.TrimEnd(CChar(","))
        ' Cuts the final " And ", so " Where SetorNr=@SetorNr And " becomes " Where
        ' SetorNr=@SetorNr".
        Where = Where.Substring(0, Where.Length - " And ".Length)
        Dim sSQL = "Declare @ret as Decimal;" & vbCr

        sSQL &= "Select @ret=SetorNr From Setor Where Setor=@Setor And Not SetorNr=@SetorNr " & vbCr
        sSQL &= "if @ret Is null begin " & vbCr & Update & Where & vbCr
        ' Read straight after the UPDATE; zero affected rows gives Item1 = 0, which leads to a
        ' rollback with no message.
        sSQL &= "  SELECT @@ROWCOUNT ret end " & vbCr
        sSQL &= " else Select Concat('nº ',@ret) ret "
        Try
            Using cmd As New SqlCommand
                cmd.CommandText = sSQL
                cmd.Connection = SQLConnect
                cmd.Transaction = Trans

                cmd.Parameters.AddRange(pForms.ToArray)

                Dim iRetorno = cmd.ExecuteScalar
                Select Case True
                    Case IsNumeric(iRetorno)
                        ret.Item1 = CInt(iRetorno)
                    Case Else
                        ret.Item2 = "Setor já cadastrado com o " & iRetorno.ToString
                End Select

            End Using
        Catch ex As Exception
            ret.Item1 = 0
            ret.Item2 = "Não foi possível editar Setor."
            ret.Item3 = ex.Message
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Updates dtDados after a save without re-querying. The row is looked up by the SetorNr
    ''' primary key; when it is missing (after an insert), a new row is added, otherwise its fields
    ''' are overwritten. Check controls store a Boolean, empty text stores DBNull, and anything else
    ''' goes through DbValue. Column names must equal control names.
    ''' </summary>
    Private Sub PopGrid()
        Dim TBoxAll = DirectCast(OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"}), IEnumerable(Of Control))
        Dim dr As DataRow = dtDados.Rows.Find(CInt(Me.Controls("SetorNr").Text))

        If dr Is Nothing Then
            Dim nRow = dtDados.NewRow
            For Each c In TBoxAll
                If TypeOf c Is Galdenix.Check Then
                    nRow.Item(c.Name) = DirectCast(c, Galdenix.Check).Checked
                ElseIf c.Text <> "" Then
                    nRow.Item(c.Name) = OForm.XETag.DbValue(c)
                Else
                    nRow.Item(c.Name) = DBNull.Value
                End If
            Next
            dtDados.Rows.Add(nRow)
        Else
            'le todos os campos da linha para gravar na grade
            For Each c In TBoxAll
                If TypeOf c Is Galdenix.Check Then
                    dr.Item(c.Name) = DirectCast(c, Galdenix.Check).Checked
                ElseIf c.Text <> "" Then
                    dr.Item(c.Name) = OForm.XETag.DbValue(c)
                Else
                    dr.Item(c.Name) = DBNull.Value
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the user number as the default value of UserCad and UserAlt and stamps Cadastrado and
    ''' Atualizado with the current time to the millisecond. It runs before validation, so these
    ''' fields change even when the save is rejected.
    ''' </summary>
    Private Sub SetUSer()
        For Each c In {"UserCad", "UserAlt"}
            OForm.XETag.SetAttribute(Controls(c), "defaultvalue", keyUserNr.ToString)
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    ''' <summary>
    ''' Stamps the user, validates, and then inserts when SetorNr is empty or edits otherwise,
    ''' inside one transaction. Commit happens only when Item1 &gt; 0. Item2 is shown and Item3 is
    ''' logged. On success the grid row is patched and the entry cleared. Returns False only when
    ''' validation fails.
    ''' </summary>
    Private Function InsertGrid(sender As Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim ret As (Integer, String, String) = (0, "", "")

        SetUSer()

        If Not VDDataEntry() Then
            Return False
        End If

        Using Trans = SQLConnect.BeginTransaction
            If Controls("SetorNr").Text = "" Then
                ret = InsertForm(Trans)
            Else
                ret = EditForm(Trans)
            End If

            Try
                If ret.Item1 > 0 Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If
            Catch ex As Exception
                ret.Item1 = 0
                ret.Item2 = "Erro - Conexão Banco de Dados."
                ret.Item3 = ex.Message
                ' Reached only if Commit or Rollback throws; the Using block disposes the
                ' transaction again on exit.
                Trans.Dispose()

            End Try
        End Using

        If ret.Item2 <> "" Then MessageBox.Show(ret.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        If ret.Item3 <> "" Then DGCodes.AGESaveLog(Me.Name & "-InsertGrid", ret.Item2, ret.Item3)

        If ret.Item1 > 0 Then
            PopGrid()
            CancelInput()
        End If
        Cursor.Current = Cursors.Default

        Return True
    End Function

    ''' <summary>
    ''' Only a plain TextBox is checked. On success its error is cleared; on failure its text is
    ''' restored from its "tag" attribute. No active control, or another type, counts as valid
    ''' because those branches leave ret True.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ret As Boolean = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                ret = OForm.Funcs.VDActiveControl(DirectCast(Me.ActiveControl, TextBox))
                If ret Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Select Case True stops at the first true case, so the checks run in this order and later
    ''' ones are skipped. Only passing all of them reaches Case Else and returns True.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim ret As Boolean = False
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

    ''' <summary>
    ''' Takes the first TextBox or Label gathered by ControlsEntry that has a pending error. It
    ''' shows that error under the control's caption and focuses the control if it is a TextBox;
    ''' pass showmsg False to only test.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim sender = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim ret As Boolean = sender IsNot Nothing
        If ret And showmsg Then
            MessageBox.Show(Noticia.GetError(sender), OForm.XETag.Caption(sender), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf sender Is TextBox Then
                FocusControl(sender)
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' The "error" attribute may give the icon alignment and padding, with ",3,2" appended as
    ''' defaults. An empty attribute gives ",3,2", trimmed to "3,2": alignment 3 (MiddleRight) and
    ''' padding 2. "1,4" gives "1,4,3,2": alignment 1 and padding 4.
    ''' </summary>
    Private Sub ShowNoticia(sender As Object, msg As Object)
        Dim ErrCtrl As String = OForm.XETag.Attribute(DirectCast(sender, Control), "error") & ",3,2"
        Dim ErrCtrls = ErrCtrl.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(DirectCast(sender, Control), CInt(Convert.ToInt32(ErrCtrls(0))))
        Noticia.SetIconPadding(DirectCast(sender, Control), Convert.ToInt32(ErrCtrls(1)))
        Noticia.SetError(DirectCast(sender, Control), CStr(msg))
    End Sub

    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(DirectCast(sender, Control), "")
        Return True
    End Function

    ''' <summary>
    ''' Among TextBoxes selected by their "nullvalue" attribute, the first with empty text stops the
    ''' save with a "must be informed" message and receives focus.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim ret As Boolean = False

        Dim TBoxGotFocus = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "nullvalue", True, {"0"})
        Dim TBoxTest = DirectCast(TBoxGotFocus.Where(Function(X) X.Text = "").FirstOrDefault, TextBox)
        ret = TBoxTest IsNot Nothing

        If ret Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(TBoxTest), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(TBoxTest)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' A TextBox needs to be visible, enabled and not ReadOnly; other controls only visible and
    ''' enabled. AndAlso has the same precedence as And, so the DirectCast runs only after the
    ''' TextBox test passes. Otherwise focus goes to the sibling named in "focusfound", if it is
    ''' usable.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Dim ctrl As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            Case ctrl And sender.Visible And sender.Enabled AndAlso Not DirectCast(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not ctrl And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim focusfound As String = OForm.XETag.Attribute(sender, "focusfound")
                If focusfound <> "" Then
                    Dim ctrlFocus As Control = sender.Parent.Controls(focusfound)
                    If ctrlFocus.Visible And ctrlFocus.Enabled Then ctrlFocus.Focus()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Selects the same controls in the same order as DG_DblClick, so grid columns line up with the
    ''' entry controls. The table comes from the grid's "insert" attribute, the sort column from the
    ''' control whose "notify" contains ".order." and the key from ".key.". Check controls are cast
    ''' to BIT so that their columns load as Boolean.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()

        'buscar itens e popular na ordem certa conforme os controles inseridos no form. Foco do próximo controle a entrar em edição.
        Dim IgnoreTrimInputSend() As String = OForm.XETag.Attribute(dgDados, "notify").Split(CChar(","))
        Dim cCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, IgnoreTrimInputSend).OrderBy(Function(X) X.TabIndex)
        Dim cCtrlSort = cCtrls.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim cCtrlKey = cCtrls.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault

        Dim sSQL = "Select "
        For Each cCtrl In cCtrls
            If TypeOf cCtrl Is Galdenix.Check Then
                sSQL &= "Cast(" & cCtrl.Name & " As BIT) " & cCtrl.Name & ","
            Else
                sSQL &= cCtrl.Name & ","
            End If
        Next
        ' Removes the trailing comma, giving for example "Select SetorNr,Setor From Setor Order By
        ' Setor".
        sSQL = sSQL.TrimEnd(CChar(","), CChar(vbNullChar)) & " From " & OForm.XETag.Attribute(dgDados, "insert") & " Order By " & cCtrlSort.Name

        Using dta As New SqlClient.SqlDataAdapter(sSQL, SQLConnect)
            dta.Fill(dtDados)
        End Using
        ' Sorting the default view, which the grid binds to, keeps rows added later by PopGrid in
        ' order.
        dtDados.DefaultView.Sort = cCtrlSort.Name
        ' Set after Fill; Rows.Find in PopGrid depends on it.
        dtDados.PrimaryKey = New DataColumn() {dtDados.Columns(cCtrlKey.Name)}
        dgDados.DataSource = dtDados

        ' Blocks typing in the grid, so changes go only through the entry controls and InsertGrid.
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each cCtrl In cCtrls
            dgDados.Columns(cCtrl.Name).Visible = cCtrl.Visible
            dgDados.Columns(cCtrl.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(cCtrl, "format")
            dgDados.Columns(cCtrl.Name).DefaultCellStyle.Alignment = OForm.XETag.Attribute(cCtrl, "cola")
            ' Val returns 0 for a missing or non-numeric "colw", so the column then takes the
            ' control's own width.
            dgDados.Columns(cCtrl.Name).Width = cCtrl.Width + Val(OForm.XETag.Attribute(cCtrl, "colw"))
        Next

        Dim LastCol = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column fills the remaining width.
        LastCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

    End Sub

    ''' <summary>
    ''' Detaches validation from the focused TextBox before closing and ignores any error raised
    ''' while doing so.
    ''' </summary>
    Private Function MeClose(sender As Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function

    ''' <summary>
    ''' Each activation writes this form's window handle into AGEMDI.DDE and calls MenuBotoes(0, 0,
    ''' 1, 0, 0, 0).
    ''' </summary>
    Private Sub SetorComercial_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CInt(Me.Handle).ToString
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Clears the form's query record, errors, background image and access object, then calls
    ''' MenuBotoes with all zeros, disposes the form and finally calls ExitForm.
    ''' </summary>
    Private Sub SetorComercial_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

#End Region

End Class
