' Maintains municipality records in the Municipio table for a chosen country (Pais) and state
' (UF). The rows for that pair are loaded into a grid, and the user edits them through entry
' controls. A save inserts or updates one row inside a transaction after a duplicate-name check,
' and a delete runs only when no Endereco row references the municipality. The DataTable dtDados,
' bound to the grid, is the shared state: InitGrid fills it and sets its key, and PopGrid and
' RemoveRow change it in place so no requery is needed. The clsAcesso permission flags decide
' whether the form opens, whether saving is enabled and whether deletion proceeds.
Option Strict On

Public Class Municipios
    ''' <summary>
    ''' Holds per-control error text. ExistNoticia scans it before a save, ShowNoticia and
    ''' ClearNoticia set it, and CancelInput and FormClosed clear it.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' The only in-memory copy of the grid rows, kept in sync with the database after each insert,
    ''' edit or delete.
    ''' </summary>
    Private dtDados As New DataTable
    Private dgDados As MeGrid.Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos. Its Ler, Gravar and Excluir fields are compared with 0
    ''' or 1 to gate opening the form, the save button and deletion.
    ''' </summary>
    Private clsAcesso As New AGEClass.Acessocls
    ''' <summary>
    ''' Any key from F1 to F11 is consumed here (returns True), so the focused control never
    ''' receives it, even keys TeclasAcao ignores such as F2. Alt+F4 is sent through MeClose so the
    ''' text validation handlers are detached before the form closes.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Select Case True
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(CType(Me.Controls("MeClose"), Galdenix.Button))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Builds a support search from the form caption with spaces replaced by '+', then
                ' opens it with the default handler.
                Dim busca As String = "https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+")
                System.Diagnostics.Process.Start(busca)
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                ' Only acts while a debugger is attached. It writes the form name twice,
                ' comma-separated, into the DDE control of a new ETL.Programador.
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim pdd As New ETL.Programador
                    pdd.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Runs the access check first, then XESeletor, and closes the form if either fails. Only when
    ''' both pass is the grid located (a recursive Find, since it may be nested) and its DataError
    ''' handler attached.
    ''' </summary>
    Private Sub Municipios_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
        ElseIf Not OForm.Funcs.XESeletor(CType(Me.Controls, Control.ControlCollection), Me.Name) Then
            Me.Close()
        Else
            dgDados = CType(Me.Controls.Find("dgdados", True).FirstOrDefault, MeGrid.Grid)
            AddHandler CType(dgDados, DataGridView).DataError, AddressOf DG_DataError
            ' The comparison binds first, so Enabled becomes (Gravar = 1), and any other Gravar
            ' value disables GradeIns.
            Me.Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
        End If
    End Sub
    ''' <summary>
    ''' Copies a grid row into the entry controls. It picks the controls tagged 'insert' that match
    ''' the grid's comma-separated notify list, in tab order, and each reads the cell of the same
    ''' name. Check controls get a Boolean; others get the formatted text. Every selected control
    ''' name must match a grid column. RemoveRow also calls this so that MunicipioNr holds the row's
    ''' key.
    ''' </summary>
    Private Sub DG_DblClick(ByVal dgr As DataGridViewRow)
        Dim notify As String() = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(","c)
        Dim ordctrl = From ctl In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, notify) Order By ctl.TabIndex
        For Each c As Control In ordctrl
            If TypeOf c Is Galdenix.Check Then
                CType(c, Galdenix.Check).Checked = CType(dgr.Cells(c.Name).Value, Boolean)
            Else
                c.Text = CStr(dgr.Cells(c.Name).FormattedValue)
            End If
        Next
        ordctrl.First.Focus()
    End Sub
    Private Function ShowBrowse(ByVal sender As Control) As Boolean
        ' The browse layout comes from XML stored in the GridStyle label's Tag.
        Dim gsty As New XElement(XElement.Parse(CType(CType(Me.Controls("GridStyle"), Label).Tag, String)))
        Dim etlb As New ETL.ETLBrowse
        etlb.ShowInTaskbar = False
        etlb.ShowBrowse(sender, gsty, Nothing)
        etlb.Dispose()
        ' The result is read back from the sender's own Tag after the dialog is disposed. The
        ' method returns True only when the Browse element's choice attribute is exactly "true".
        Dim xcd As New XElement(XElement.Parse(sender.Tag.ToString))
        Return xcd.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' A country change only empties the rows. PosUF also reloads them from the database for the
    ''' new Pais/UF pair.
    ''' </summary>
    Private Function PosPais(ByVal sender As Control) As Boolean
        CleardtDados()
        Return True
    End Function
    Private Function PosUF(ByVal sender As Control) As Boolean
        CleardtDados()
        InitGrid()
        Return True
    End Function
    Private Sub RemoveRow(ByVal dgr As DataGridViewRow)
        Select Case True
            ' Missing delete permission or a lost connection exits silently before any
            ' confirmation is asked.
            Case clsAcesso.Excluir = 0, Not DBSQL.Funcs.CheckConnect
                Exit Sub
            Case MessageBox.Show("Confirma exclusão do Município?", Text, MessageBoxButtons.YesNo) = DialogResult.No
                Exit Sub
        End Select
        DG_DblClick(dgr)
        Dim sqlexc As String = "Delete From Municipio Where MunicipioNr=@MunicipioNr"
        Dim sqlParams As New List(Of SqlClient.SqlParameter)
        sqlParams.Add(New SqlClient.SqlParameter("@MunicipioNr", CType(Me.Controls("MunicipioNr").Text, Decimal)))
        Dim sqlchk As New ArrayList
        ' Returns a message naming a CEP when any Endereco row still uses this municipality.
        ' DeleteRow receives the check queries, the delete statement and the parameters, and
        ' returns (user message, technical error).
        sqlchk.Add("Select Top 1 Concat('CEP ',format(CEP,'00000-000'),', esta cadastro nesse Município') ret From Endereco Where MunicipioNr=@MunicipioNr")
        Dim msg As (String, String) = ("", "")
        msg = DBSQL.Funcs.DeleteRow(sqlchk, sqlexc, sqlParams)
        ' Both parts empty means the delete happened: the row leaves dtDados and the controls
        ' tagged relation '.mu.' are cleared. Otherwise only the technical part is logged, and the
        ' user message is shown below, for example the CEP sentence built by the Concat, while the
        ' row stays.
        Select Case msg.Item1 & msg.Item2
            Case ""
                Dim drw As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
                dtDados.Rows.Remove(drw)
                Dim notify As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, ".mu.")
                OForm.Controls.ClearControls(notify)
            Case Else
                If msg.Item2 <> "" Then DGCodes.AGESaveLog("Municipio - RemoveRow", msg.Item2, "")
        End Select
        If msg.Item1 <> "" Then
            MessageBox.Show(msg.Item1, Me.Text, MessageBoxButtons.OK)
            Me.ActiveControl.Focus()
        End If
    End Sub
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Cancels the error so bad cell values don't raise the grid's default error dialog.
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Turns off EnterLeave on the grid before removing rows. Columns and the primary key survive;
    ''' only rows go.
    ''' </summary>
    Private Sub CleardtDados()
        dgDados.EnterLeave = False
        dtDados.Rows.Clear()
    End Sub
    ''' <summary>
    ''' Same as EPUF: empties the rows, then calls LoadMoment on the form.
    ''' </summary>
    Private Function EPPais(ByVal sender As TextBox) As Boolean
        CleardtDados()
        OForm.ext.LoadMoment(Me, True)
        Return True
    End Function
    Private Function EPUF(ByVal sender As TextBox) As Boolean
        CleardtDados()
        OForm.ext.LoadMoment(Me, True)
        Return True
    End Function
    ''' <summary>
    ''' Detaches validation from the active text box first, so the abandoned input isn't validated
    ''' while the form is reset, then reattaches it. Focus goes to the last visible, enabled
    ''' tab-stop TextBox in Controls collection order.
    ''' </summary>
    Private Sub CancelInput()
        Dim exitw As Control = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        CleardtDados()
        If exitw IsNot Nothing Then RestoreTextValidating(CType(exitw, TextBox))
        Me.Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop = True).Focus()
    End Sub
    ''' <summary>
    ''' Detaches TextValidating and TextValidated only when the active control's exact type is
    ''' TextBox, because GetType Is does not match subclasses. The control is returned so the caller
    ''' can reattach through RestoreTextValidating; MeClose does not reattach.
    ''' </summary>
    Private Function CheckExitForm() As Control
        Select Case True
            Case Me.ActiveControl Is Nothing
                Return Nothing
            Case Me.ActiveControl.GetType Is GetType(TextBox)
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
    Private Function FormAcessos() As Boolean
        Dim qUser As New QSQL.UserApl
        ' GetAcesso fills clsAcesso as a side effect. Access requires both a returned row and Ler
        ' above zero.
        drAcesso = qUser.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    Private Function InsertForm(ByVal Trans As SqlClient.SqlTransaction) As (Values As Integer, Msg As String, ErrMsg As String)
        Dim myret As (Values As Integer, Msg As String, ErrMsg As String) = (0, "", "")
        Dim insCtrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u-"})
        Dim sqlParams As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(insCtrls, sqlParams, False)
        sqlParams.Add(New SqlClient.SqlParameter("@Pais", Me.Controls("Pais").Text))
        sqlParams.Add(New SqlClient.SqlParameter("@UF", Me.Controls("UF").Text))
        Dim sqlins As String = "Insert Into Municipio(Pais,UF,"
        Dim sqlvlu As String = ") Values(@Pais,@UF,"
        For Each c As Control In insCtrls
            sqlins &= OForm.XETag.AliasIns(c) & ","
            sqlvlu &= "@" & c.Name & ","
        Next
        ' Removes the trailing comma left by the loop. With no matched controls this leaves just
        ' "Pais,UF".
        sqlins = sqlins.TrimEnd(","c)
        sqlvlu = sqlvlu.TrimEnd(","c) & ")"
        Dim sqlexc As String = "Declare @ret as Decimal;" & vbCr
        ' If Pais, UF and Municipio already match a row, no insert runs and the batch returns 'nº
        ' ' plus that number. For example, an existing 42 yields "nº 42", which is not numeric, so
        ' Msg becomes "Município já cadastrado com o nº 42" and Values stays 0, making the caller
        ' roll back.
        sqlexc &= "Select @ret=MunicipioNr From Municipio Where Pais=@Pais and UF=@UF and Municipio=@Municipio " & vbCr
        sqlexc &= "if @ret Is null begin " & vbCr & sqlins & sqlvlu & vbCr
        sqlexc &= "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        sqlexc &= " else Select Concat('nº ',@ret) ret "
        Try
            Using sqlcmd As New SqlClient.SqlCommand
                sqlcmd.CommandText = sqlexc
                sqlcmd.Connection = ETL.Global.SQLConnect
                sqlcmd.Transaction = Trans
                sqlcmd.Parameters.AddRange(sqlParams.ToArray)
                Dim ret = sqlcmd.ExecuteScalar
                Select Case True
                    Case IsNumeric(ret)
                        myret.Values = CInt(ret)
                        ' Writing the new identity back lets PopGrid add the row under that key,
                        ' and a second save of the same entry then takes the EditForm path.
                        Me.Controls("MunicipioNr").Text = CStr(myret.Values)
                    Case Else
                        myret.Msg = "Município já cadastrado com o " & ret.ToString
                End Select
            End Using
        Catch ex As Exception
            ' On any exception, Values 0 forces a rollback, Msg is shown to the user and ErrMsg
            ' goes to the log.
            myret.Values = 0
            myret.Msg = "Não foi possível Inserir Município."
            myret.ErrMsg = ex.Message
        End Try
        Return myret
    End Function

    Private Function EditForm(ByVal Trans As SqlClient.SqlTransaction) As (Values As Integer, Msg As String, ErrMsg As String)
        Dim myret As (Values As Integer, Msg As String, ErrMsg As String) = (0, "", "")
        Dim ctrlsWhere As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-"})
        Dim ctrlsUpdate As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u+"})
        Dim sqlParams As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctrlsWhere, sqlParams, False)
        DBSQL.Funcs.CtrlsParameters(ctrlsUpdate, sqlParams, False)
        sqlParams.Add(New SqlClient.SqlParameter("@Pais", Me.Controls("Pais").Text))
        sqlParams.Add(New SqlClient.SqlParameter("@UF", Me.Controls("UF").Text))
        Dim sqlupd As String = "UPDate Municipio Set "
        Dim sqlwhe As String = " Where "
        For Each c As Control In ctrlsUpdate
            sqlupd &= OForm.XETag.AliasIns(c) & "=@" & c.Name & ","
        Next
        For Each c As Control In ctrlsWhere
            sqlwhe &= OForm.XETag.AliasIns(c) & "=@" & c.Name & " And "
        Next
        sqlupd = sqlupd.TrimEnd(","c)
        ' Drops the final " And " appended by the loop.
        sqlwhe = sqlwhe.Substring(0, sqlwhe.Length - " And ".Length)
        Dim sqlexc As String = "Declare @ret as Decimal;" & vbCr
        sqlexc &= "Select @ret=MunicipioNr From Municipio Where Pais=@Pais and UF=@UF and Municipio=@Municipio And Not MunicipioNr=@MunicipioNr " & vbCr
        sqlexc &= "if @ret Is null begin " & vbCr & sqlupd & sqlwhe & vbCr
        sqlexc &= "  SELECT @@ROWCOUNT ret end " & vbCr
        sqlexc &= " else Select Concat('nº ',@ret) ret "
        Try
            Using sqlcmd As New SqlClient.SqlCommand
                sqlcmd.CommandText = sqlexc
                sqlcmd.Connection = ETL.Global.SQLConnect
                sqlcmd.Transaction = Trans
                sqlcmd.Parameters.AddRange(sqlParams.ToArray)
                Dim ret = sqlcmd.ExecuteScalar
                Select Case True
                    Case IsNumeric(ret)
                        myret.Values = CInt(ret)
                    Case Else
                        myret.Msg = "Município já cadastrado com o " & ret.ToString
                End Select
            End Using
        Catch ex As Exception
            myret.Values = 0
            myret.Msg = "Não foi possível Editar Município."
            myret.ErrMsg = ex.Message
        End Try
        Return myret
    End Function
    ''' <summary>
    ''' Mirrors the saved control values into dtDados without a requery. It finds the row by the
    ''' MunicipioNr key and adds a new row when it is missing. Check controls store Booleans,
    ''' non-empty text stores DbValue and empty text stores DBNull. It relies on the primary key set
    ''' by InitGrid and on a numeric MunicipioNr.
    ''' </summary>
    Private Sub PopGrid()
        Dim notify As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim drw As DataRow = dtDados.Rows.Find(CType(Me.Controls("MunicipioNr").Text, Decimal))
        Select Case True
            Case drw Is Nothing
                Dim drf As DataRow = dtDados.NewRow
                For Each c As Control In notify
                    If TypeOf c Is Galdenix.Check Then
                        drf(c.Name) = CType(c, Galdenix.Check).Checked
                    ElseIf c.Text <> "" Then
                        drf(c.Name) = OForm.XETag.DbValue(c)
                    Else
                        drf(c.Name) = DBNull.Value
                    End If
                Next
                dtDados.Rows.Add(drf)
            Case Else
                For Each c As Control In notify
                    If TypeOf c Is Galdenix.Check Then
                        drw(c.Name) = CType(c, Galdenix.Check).Checked
                    ElseIf c.Text <> "" Then
                        drw(c.Name) = OForm.XETag.DbValue(c)
                    Else
                        drw(c.Name) = DBNull.Value
                    End If
                Next
        End Select
    End Sub
    ''' <summary>
    ''' Sets both user defaults to the current user number and stamps Cadastrado and Atualizado with
    ''' the same millisecond time. This runs before validation, on edits as well as inserts.
    ''' </summary>
    Private Sub SetUSer()
        For Each u As String In {"UserCad", "UserAlt"}
            OForm.XETag.SetAttribute(Me.Controls(u), "defaultvalue", (ETL.Global.keyUserNr.ToString))
        Next
        Me.Controls("Cadastrado").Text = (Now().ToString("dd/MM/yyyy HH:mm:ss.fff"))
        Me.Controls("Atualizado").Text = (Now().ToString("dd/MM/yyyy HH:mm:ss.fff"))
    End Sub
    ''' <summary>
    ''' An empty MunicipioNr chooses insert, otherwise edit, and the transaction commits only when
    ''' Values is above zero. The message is shown whenever Msg is set, but logging happens only
    ''' when ErrMsg is set. The method returns False only when validation fails.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim result As (Values As Integer, Msg As String, ErrMsg As String) = (0, "", "")
        SetUSer()
        Select Case True
            Case Not VDDataEntry()
                Return False
            Case Else
                Using Trans = ETL.Global.SQLConnect.BeginTransaction
                    Select Case Me.Controls("MunicipioNr").Text
                        Case ""
                            result = InsertForm(Trans)
                        Case Else
                            result = EditForm(Trans)
                    End Select
                    Try
                        If result.Values > 0 Then
                            Trans.Commit()
                        Else
                            Trans.Rollback()
                        End If
                    Catch ex As Exception
                        ' A failure during commit or rollback is reported as a database connection
                        ' error.
                        result.Values = 0
                        result.Msg = "Erro - Conexão Banco de Dados."
                        result.ErrMsg = ex.Message
                        Trans.Dispose()
                    End Try
                End Using
                If result.Msg <> "" Then
                    MessageBox.Show(result.Msg, Me.Text)
                End If
                If result.ErrMsg <> "" Then
                    DGCodes.AGESaveLog(Me.Name & "-InsertGrid", result.Msg, result.ErrMsg)
                End If
                If result.Values > 0 Then
                    PopGrid()
                    ' After a successful save, the relation '.mu.' controls are cleared and the
                    ' view is re-sorted so a new or renamed row takes its alphabetical place.
                    Dim notify As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, ".mu.")
                    OForm.Controls.ClearControls(notify)
                    dtDados.DefaultView.Sort = "Municipio"
                End If
                Cursor.Current = Cursors.Default
                Return True
        End Select
    End Function
    ''' <summary>
    ''' Only an active TextBox is checked. A pass clears its error; a failure restores its text from
    ''' its "tag" attribute. No active control, or any other control type, counts as valid.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        VDActiveControl = True
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                VDActiveControl = OForm.Funcs.VDActiveControl(CType(Me.ActiveControl, TextBox))
                If VDActiveControl Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Else
        End Select
    End Function
    ''' <summary>
    ''' Checks run in order and stop at the first failure; a failing case falls through and returns
    ''' the default False. A MunIBGE of "123456" (six characters) fails the first check, while seven
    ''' or more characters pass it.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Select Case True
            Case Me.Controls("MunIBGE").Text.Length < 7
                MessageBox.Show("Código IBGE deve ter 7 digitos", "Município", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Case Not DBSQL.Funcs.CheckConnect
            Case Not VDActiveControl()
            Case ExistNullValue()
            Case ExistNoticia()
            Case Else
                Return True
        End Select
    End Function
    Private Function ExistNoticia(Optional ByVal showmsg As Boolean = True) As Boolean
        ' Collects entry controls through ControlsEntry and takes the first one whose error text
        ' is non-empty. It returns True whenever one exists, even when showmsg is False.
        Dim errctl = (From X In OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[") Where Noticia.GetError(X) <> "").FirstOrDefault
        Select Case True
            Case errctl IsNot Nothing And showmsg
                MessageBox.Show(Noticia.GetError(errctl), OForm.XETag.Caption(errctl), MessageBoxButtons.OK, MessageBoxIcon.Information)
                If TypeOf errctl Is TextBox Then FocusControl(errctl)
        End Select
        Return errctl IsNot Nothing
    End Function
    Private Sub ShowNoticia(ByVal sender As Object, ByVal msg As Object)
        ' The "error" attribute supplies alignment and padding, and ",3,2" is appended as
        ' defaults. An empty attribute gives ",3,2", trimmed to "3,2", so 3 and 2 are used; an
        ' attribute of "1,5" gives "1,5,3,2", so 1 and 5 are used.
        Dim data As String = (OForm.XETag.Attribute(CType(sender, Control), "error")) & ",3,2"
        Dim dtf As String() = data.TrimStart(","c).Split(","c)
        Noticia.SetIconAlignment(CType(sender, Control), CType(Convert.ToInt32(dtf(0)), ErrorIconAlignment))
        Noticia.SetIconPadding(CType(sender, Control), Convert.ToInt32(dtf(1)))
        Noticia.SetError(CType(sender, Control), CStr(msg))
    End Sub
    Private Function ClearNoticia(ByVal sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    Private Function ExistNullValue() As Boolean
        ExistNullValue = False
        ' Required fields are the TextBoxes whose nullvalue attribute selects "0". The first empty
        ' one triggers the message and receives focus.
        Dim requiredCtrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(CType(Me.Controls.OfType(Of TextBox), IEnumerable(Of Control)), "nullvalue", True, {"0"})
        Dim ctrnul = CType(requiredCtrls.Where(Function(X) X.Text = "").FirstOrDefault, TextBox)
        If ctrnul IsNot Nothing Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(ctrnul), MessageBoxButtons.OK)
            FocusControl(ctrnul)
            Return True
        End If
    End Function
    ''' <summary>
    ''' A visible, enabled, non-read-only TextBox, or any other visible enabled control, is focused
    ''' directly. Otherwise the "focusfound" attribute names a sibling in the same parent to focus
    ''' instead, provided it is visible and enabled.
    ''' </summary>
    Private Sub FocusControl(ByVal sender As Control)
        Dim istx As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            Case istx And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not istx And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim fsf As String = OForm.XETag.Attribute(sender, "focusfound")
                If fsf <> "" Then
                    Dim csf As Control = sender.Parent.Controls(fsf)
                    If csf.Visible And csf.Enabled Then
                        csf.Focus()
                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' The grid's notify list selects the controls in tab order; the one tagged ".key." supplies
    ''' the primary key column used by PopGrid's Find. Fill creates the columns on the first call,
    ''' and each column then takes visibility, format, alignment ("cola") and width (control width
    ''' plus "colw") from its matching control.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()
        Dim notify As String() = OForm.XETag.Attribute(dgDados, "notify").Split(","c)
        Dim ordctrl = From ctl In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, notify) Order By ctl.TabIndex
        Dim ctrlorder = ordctrl.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim ctrlkey = ordctrl.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault
        Dim strsql As String = "Select Municipio,MunIBGE,MunicipioNr from Municipio where Pais=@Pais and UF=@UF order by Municipio"
        Using strdp As New SqlClient.SqlDataAdapter(strsql, ETL.Global.SQLConnect)
            strdp.SelectCommand.Parameters.AddWithValue("@Pais", Me.Controls("Pais").Text)
            strdp.SelectCommand.Parameters.AddWithValue("@UF", Me.Controls("UF").Text)
            strdp.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = "Municipio"
        dtDados.PrimaryKey = {dtDados.Columns(ctrlkey.Name)}
        CType(dgDados, DataGridView).DataSource = dtDados
        CType(dgDados, DataGridView).EditMode = DataGridViewEditMode.EditProgrammatically
        For Each g As Control In ordctrl
            CType(dgDados, DataGridView).Columns(g.Name).Visible = g.Visible
            CType(dgDados, DataGridView).Columns(g.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(g, "format")
            CType(dgDados, DataGridView).Columns(g.Name).DefaultCellStyle.Alignment = CType(CInt(OForm.XETag.Attribute(g, "cola")), DataGridViewContentAlignment)
            CType(dgDados, DataGridView).Columns(g.Name).Width = CInt(g.Width + Val(OForm.XETag.Attribute(g, "colw")))
        Next
        ' The last visible column fills whatever width remains in the grid.
        Dim colsz As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        colsz.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
    ''' <summary>
    ''' Detaches the active text box's validation so an invalid entry can't block closing. Any error
    ''' from that is ignored.
    ''' </summary>
    Private Function MeClose(ByVal sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function
    Private Sub Municipios_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes the window handle in AGEMDI's DDE text and sets the menu button states for
        ' this form.
        AGEMDI.DDE.Text = CStr(CType(Me.Handle, Integer))
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    ''' <summary>
    ''' Removes the form's query registration, clears errors, drops the background image and access
    ''' flags, resets all menu buttons to 0, disposes the form and then calls ExitForm.
    ''' </summary>
    Private Sub Municipios_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Dispose()
        OForm.Funcs.ExitForm()
    End Sub
End Class
