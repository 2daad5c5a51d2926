' Maintains the Prefixo table through a Windows Forms screen. On load it checks access rights,
' reads the whole table into a DataTable keyed by PrefixoNr, and binds it to the grid.
' Double-clicking a row copies it into the text boxes. Saving runs validation and then an insert
' or an update inside one transaction, with a duplicate check on the Prefixo text. Deleting first
' checks that no Produto uses the prefix. Both save and delete patch the in-memory DataTable
' instead of reloading it, so InitGrid must have set the primary key before PopGrid or RemoveRow
' run.
Imports System.Data.SqlClient
Imports AGEClass
Imports Galdenix
Imports MeGrid
Imports DBSQL

Public Class Prefixo
    ''' <summary>
    ''' Holds the per-control validation messages; ExistNoticia scans them before a save, and
    ''' CancelInput clears them all.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' In-memory copy of the Prefixo table, filled and keyed by PrefixoNr in InitGrid; PopGrid and
    ''' RemoveRow change it directly.
    ''' </summary>
    Private dtDados As New DataTable
    Private dgDados As Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos. Ler gates opening the form, Gravar = 1 enables the
    ''' GradeIns control, and Excluir = 0 blocks deletion.
    ''' </summary>
    Private clsAcesso As New Acessocls

#Region "Teclas_Atalho"
    ''' <summary>
    ''' keyData carries modifier bits, so only unmodified F1–F11 (112–122) fall in the range;
    ''' Shift+F5 passes to the base. F keys that TeclasAcao ignores, such as F2, are still consumed
    ''' here.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Select Case True
            Case CBool(keyData >= Keys.F1 And keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True

            ' Alt+F4 equals Keys.Alt plus Keys.F4 and is routed through MeClose, so the active
            ' text box loses its validation handlers before closing.
            Case keyData = Keys.Alt + Keys.F4
                MeClose(Controls("MeClose"))
                Return True
        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' The form caption becomes the search term with spaces turned into plus signs,
                ' e.g. "A B" becomes "A+B".
                Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Text, " ", "+"))

            Case Keys.F3
                CancelInput()

            Case Keys.F11
                ' Acts only while a debugger is attached; the form name is written twice,
                ' comma-separated, into the DDE control of a new ETL.Programador.
                If Debugger.IsAttached Then
                    Dim DDE As New ETL.Programador
                    DDE.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select
    End Sub
#End Region

#Region "Events_Form"
    ''' <summary>
    ''' Checks run in order: access rights first, then XESeletor; a failure in either closes the
    ''' form before the grid is touched.
    ''' </summary>
    Private Sub Prefixo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
        ElseIf Not OForm.Funcs.XESeletor(Me.Controls, Name) Then
            Me.Close()
        Else
            ' Find searches nested containers too, so the grid may sit inside a panel.
            dgDados = Controls.Find("dgdados", True).FirstOrDefault
            AddHandler dgDados.DataError, AddressOf DG_DataError
            Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
            InitGrid()

        End If
    End Sub

    ''' <summary>
    ''' Copies the cells of a grid row into the text boxes named in the grid's notify attribute,
    ''' matching cell to box by name. The boxes are taken in TabIndex order, so the first one in tab
    ''' order gets focus.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim notify As String() = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox), "insert", False, notify).OrderBy(Function(X) X.TabIndex)
        For Each tb As TextBox In ctrls
            tb.Text = dgr.Cells(tb.Name).FormattedValue
        Next
        ctrls.First.Focus()
    End Sub

    ''' <summary>
    ''' Returns silently when deletion isn't permitted, there is no connection, or the user answers
    ''' No.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)
        If clsAcesso.Excluir = 0 Then Return
        If Not CheckConnect() Then Return
        If MessageBox.Show("Confirma exclusão do Prefixo?", Text, MessageBoxButtons.YesNo) = DialogResult.No Then Return
        ' Loads the row into the text boxes so the PrefixoNr box holds the key that is about to be
        ' deleted.
        DG_DblClick(dgr)

        Dim txtcmd As String
        Dim ret As (msg As String, err As String)
        Dim queryArr As New ArrayList
        Dim qpar As New List(Of SqlParameter)
        Dim dr As DataRow
        txtcmd = "Delete From Prefixo Where PrefixoNr=@PrefixoNr"
        qpar.Add(New SqlParameter("@PrefixoNr", CDec(Controls("PrefixoNr").Text)))
        ' A check query handed to DeleteRow; it yields a text naming a Produto that still uses
        ' this PrefixoNr, e.g. "Produto 10-X, contém este Prefixo".
        queryArr.Add("Select Top 1 Concat('Produto ',Codigo,'-',Produto,', contém este Prefixo') ret From Produto Where PrefixoNr=@PrefixoNr")
        ret = DeleteRow(queryArr, txtcmd, qpar)
        ' The row leaves dtDados, and through binding the grid, only when both msg and err are
        ' empty. An err is logged, and any msg is shown even when err is set too.
        If ret.msg + ret.err = "" Then
            dr = DirectCast(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(dr)
            CancelInput()
        ElseIf ret.err <> "" Then
            DGCodes.AGESaveLog("Prefixo - RemoveRow", ret.err, "")
        End If
        If ret.msg <> "" Then
            MessageBox.Show(ret.msg, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            ActiveControl.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Cancelling suppresses the grid's default error dialog for cell values that fail to format.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub

#End Region

#Region "Entry_Form"
    ''' <summary>
    ''' Validation handlers come off the focused text box while LoadMoment resets the form and are
    ''' put back afterwards. Focus then goes to the last visible, enabled tab-stop text box in the
    ''' Controls collection.
    ''' </summary>
    Private Sub CancelInput()
        Dim cexit As Control
        cexit = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If cexit IsNot Nothing Then RestoreTextValidating(cexit)
        Controls.OfType(Of TextBox)().LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
    End Sub

    ''' <summary>
    ''' Only controls whose exact type is TextBox match; subclasses return Nothing and keep their
    ''' handlers.
    ''' </summary>
    Private Function CheckExitForm() As Control
        Dim tp As Type
        If ActiveControl Is Nothing Then Return Nothing
        tp = ActiveControl.GetType
        Select Case True
            Case tp Is GetType(TextBox)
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

#Region "Security"
    ''' <summary>
    ''' Access needs both a returned row and a positive Ler value.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim QEmp As New QSQL.UserApl
        drAcesso = QEmp.GetAcesso(APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

#End Region

#Region "SQL"
    Private Function InsertForm(Trans As SqlTransaction) As (reg As Integer, msg As String, err As String)
        Dim ret As (reg As Integer, msg As String, err As String) = (0, "", "")
        Dim txtcmd As String
        Dim qpar As New List(Of SqlParameter)

        Dim ctrlvis = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+"})
        CtrlsParameters(ctrlvis, qpar, False)

        txtcmd = "Insert Into Prefixo("
        Dim ParamAllFields As String = ") Values("
        For Each ct In ctrlvis
            txtcmd += OForm.XETag.AliasIns(ct) & ","
            ParamAllFields += "@" & ct.Name & ","
        Next
        txtcmd = txtcmd.TrimEnd(",")
        ParamAllFields = ParamAllFields.TrimEnd(",") & ")"

        ' The batch depends on a selected control named Prefixo, which supplies @Prefixo. It
        ' returns the new identity, or "nº " followed by the existing key.
        Dim chkduplicity As String = "Declare @ret as Decimal;" & vbCr
        chkduplicity += "Select @ret=PrefixoNr From Prefixo Where Prefixo=@Prefixo " & vbCr
        chkduplicity += "if @ret Is null begin " & vbCr
        chkduplicity += txtcmd & ParamAllFields & vbCr
        chkduplicity += "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        chkduplicity += " else Select Concat('nº ',@ret) ret "

        Try
            Using cmd As New SqlCommand With {.CommandText = chkduplicity, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                With cmd.Parameters
                    .AddRange(qpar.ToArray)
                End With
                ' A numeric result is the new key; it goes into the PrefixoNr box so PopGrid can
                ' find or add the row. A result such as "nº 5" becomes "Prefixo já lançado como nº
                ' 5", and reg stays 0, so InsertGrid rolls back.
                Dim dv = cmd.ExecuteScalar
                Select Case True
                    Case IsNumeric(dv)
                        ret.reg = CInt(dv)
                        Controls("PrefixoNr").Text = ret.reg
                    Case Else
                        ret.msg = "Prefixo já lançado como " & dv.ToString
                End Select
            End Using
        Catch ex As Exception
            ' Any failure while building or running the command comes back as reg 0, with the
            ' message and the exception text kept apart.
            ret.reg = 0
            ret.msg = "Não foi possível Inserir Prefixo."
            ret.err = ex.Message
        End Try

        Return ret
    End Function

    Private Function EditForm(Trans As SqlTransaction) As (reg As Integer, msg As String, err As String)
        Dim ret As (reg As Integer, msg As String, err As String) = (0, "", "")
        Dim txtcmd As String
        Dim qpar As New List(Of SqlParameter)

        Dim ctrlprim = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-"})
        Dim ctrlvis = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+"})
        CtrlsParameters(ctrlprim, qpar, False)
        CtrlsParameters(ctrlvis, qpar, False)

        txtcmd = "UPDate Prefixo Set "
        For Each ct In ctrlvis
            txtcmd += OForm.XETag.AliasIns(ct) & "=@" & ct.Name & ","
        Next
        Dim wherePrim As String = " Where "
        For Each ct In ctrlprim
            wherePrim += OForm.XETag.AliasIns(ct) & "=@" & ct.Name & " And "
        Next
        txtcmd = txtcmd.TrimEnd(",")
        ' Cuts the trailing " And " (5 characters), e.g. " Where PrefixoNr=@PrefixoNr And "
        ' becomes " Where PrefixoNr=@PrefixoNr".
        wherePrim = wherePrim.Substring(0, wherePrim.Length - " And ".Length)

        Dim chkduplicity As String = "Declare @ret as Decimal;" & vbCr
        chkduplicity += "Select @ret=PrefixoNr From Prefixo Where Prefixo=@Prefixo And Not PrefixoNr=@PrefixoNr " & vbCr
        chkduplicity += "if @ret Is null begin " & vbCr
        chkduplicity += txtcmd & wherePrim & vbCr
        chkduplicity += "  SELECT @@ROWCOUNT ret end " & vbCr
        chkduplicity += " else Select Concat('nº ',@ret) ret "

        Try
            Using cmd As New SqlCommand With {.CommandText = chkduplicity, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
                With cmd.Parameters
                    .AddRange(qpar.ToArray)
                End With
                Dim dv = cmd.ExecuteScalar
                Select Case True
                    Case IsNumeric(dv)
                        ret.reg = CInt(dv)
                    Case Else
                        ret.msg = "Prefixo já lançado como " & dv.ToString
                End Select
            End Using
        Catch ex As Exception
            ret.reg = 0
            ret.msg = "Não foi possível Editar Prefixo."
            ret.err = ex.Message
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Rows.Find uses the PrimaryKey set in InitGrid. A key just issued by InsertForm adds a new
    ''' row, and an existing key overwrites that row in place. DataTable column names must equal the
    ''' control names.
    ''' </summary>
    Private Sub PopGrid()
        Dim ctrlvis As IEnumerable(Of Control)

        ctrlvis = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim drSave As DataRow = dtDados.Rows.Find({CDec(Controls("PrefixoNr").Text)})
        If drSave Is Nothing Then
            drSave = dtDados.NewRow
            For Each ct In ctrlvis
                drSave(ct.Name) = OForm.XETag.DbValue(ct)
            Next
            dtDados.Rows.Add(drSave)
        Else
            For Each ct In ctrlvis
                drSave(ct.Name) = OForm.XETag.DbValue(ct)
            Next
        End If

    End Sub

    ''' <summary>
    ''' An empty PrefixoNr box means a new record. The transaction commits only when reg &gt; 0. The
    ''' function returns False only when validation fails; a rejected or failed save still returns
    ''' True.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim ret As (reg As Integer, msg As String, err As String) = (0, "", "")
        If Not VDDataEntry() Then Return False
        Using Transacao As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
            Select Case True
                Case Controls("PrefixoNr").Text = ""
                    ret = InsertForm(Transacao)
                Case Else
                    ret = EditForm(Transacao)
            End Select

            Try
                If ret.reg > 0 Then
                    Transacao.Commit()
                Else
                    Transacao.Rollback()
                End If
            Catch ex As Exception
                ret.reg = 0
                ret.msg = "Erro - Conexão Banco de Dados."
                ret.err = ex.Message
                Transacao.Dispose()
            End Try
        End Using

        If ret.msg <> "" Then
            MessageBox.Show(ret.msg, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        ' Logs under the form name with the user message and the exception text.
        If ret.err <> "" Then DGCodes.AGESaveLog(Name & "-InsertGrid", ret.msg, ret.err)
        If ret.reg > 0 Then
            PopGrid()
            CancelInput()
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function
#End Region

#Region "VALIDA_DADOS"
    ''' <summary>
    ''' With no focused control, or one that isn't a TextBox, the result is valid. A failing text
    ''' box gets its text replaced by its tag attribute value.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim error_free = True
        Select Case True
            Case ActiveControl Is Nothing

            Case ActiveControl.GetType Is GetType(TextBox)
                error_free = OForm.Funcs.VDActiveControl(ActiveControl)
                If error_free Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return error_free
    End Function

    ''' <summary>
    ''' Select Case True stops at the first true case, so each check runs only after the earlier
    ''' ones pass. An empty required box, for example, shows its message and ExistNoticia never
    ''' runs.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim error_free As Boolean = False
        Select Case True
            Case Not CheckConnect()
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else
                error_free = True
        End Select
        Return error_free
    End Function
#End Region

#Region "UC_Noticias"

    ''' <summary>
    ''' Returns the first selected TextBox or Label that still holds an error message. With showmsg
    ''' it shows that message under the control's caption and focuses the control if it is a
    ''' TextBox.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim ctrl As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim exist As Boolean = ctrl IsNot Nothing
        If exist And showmsg Then
            MessageBox.Show(Noticia.GetError(ctrl), OForm.XETag.Caption(ctrl), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf ctrl Is TextBox Then FocusControl(ctrl)
        End If
        Return exist
    End Function

    ''' <summary>
    ''' Defaults ",3,2" are appended to the error attribute, and only the first two numbers are
    ''' read. An attribute "1,4" gives alignment 1 (TopRight) and padding 4; with no values the
    ''' result is 3 (MiddleRight) and 2.
    ''' </summary>
    Private Sub ShowNoticia(sender As Object, msg As Object)
        Dim notic As String = OForm.XETag.Attribute(sender, "error") & ",3,2"
        Dim param As String() = notic.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(param(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(param(1)))
        Noticia.SetError(sender, msg)
    End Sub

    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
#End Region

#Region "UC_ValueNullFocus"
    ''' <summary>
    ''' Finds the first empty text box among those SelectCtrls picks by the nullvalue attribute
    ''' against "0", shows "Necessário informar." and focuses it.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim exist As Boolean = False
        Dim tbnull As TextBox = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox)(), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault
        exist = tbnull IsNot Nothing
        If exist Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(tbnull), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(tbnull)
        End If
        Return exist
    End Function

    ''' <summary>
    ''' Visible, enabled controls that aren't text boxes are focused directly; text boxes and hidden
    ''' or disabled controls go through AGEControls.SetFocusFound.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Dim istextbox As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            Case Not istextbox And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                AGEControls.SetFocusFound(sender)
        End Select
    End Sub

#End Region

#Region "UC_Grid"
    ''' <summary>
    ''' Reloads the whole table sorted by Prefixo. The grid is editable only from code, and the
    ''' columns take their visibility, format and alignment from the matching notify text boxes.
    ''' </summary>
    Private Sub InitGrid()
        Dim ctrls As IEnumerable(Of Control)
        Dim ctrl_notify As String()
        dtDados.Rows.Clear()
        Dim query As String = "Select Prefixo,Formato,Contador,PrefixoNr From Prefixo Order By Prefixo"
        Using da As New SqlClient.SqlDataAdapter(query, ETL.[Global].SQLConnect)
            da.Fill(dtDados)
        End Using

        dtDados.DefaultView.Sort = "Prefixo"
        ' PopGrid's Rows.Find needs this key.
        dtDados.PrimaryKey = {dtDados.Columns("PrefixoNr")}

        dgDados.DataSource = dtDados
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically

        'Seleção das colunas da Grid
        ctrl_notify = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox)(), "insert", False, ctrl_notify)
        For Each tb As TextBox In ctrls
            dgDados.Columns(tb.Name).Visible = tb.Visible
            dgDados.Columns(tb.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(tb, "format")
            dgDados.Columns(tb.Name).DefaultCellStyle.Alignment = OForm.XETag.Attribute(tb, "cola")
            ' Val gives 0 for a non-numeric colw; a box 120 wide with colw "15" makes a 135-wide
            ' column.
            dgDados.Columns(tb.Name).Width = tb.Width + Val(OForm.XETag.Attribute(tb, "colw"))
        Next
        Dim lastcol = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column fills the remaining grid width.
        lastcol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
#End Region

#Region "ControlesMouse"

    ''' <summary>
    ''' Strips validation from the active text box so closing doesn't run it. Any exception there is
    ''' ignored so the form still closes.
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

    Private Sub Prefixo_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this window's handle to the MDI DDE control each time the form is activated.
        AGEMDI.DDE.Text = CInt(Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Clears the form's query registration, messages and access object, and resets the menu
    ''' buttons to all zeros before exiting.
    ''' </summary>
    Private Sub Prefixo_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

End Class
