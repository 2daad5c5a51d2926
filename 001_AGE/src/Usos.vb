' Runs a maintenance form for usage records in table CFOPUso, with an entry area of tagged
' controls above a read-only grid. Load checks access, then InitGrid builds a query from the
' controls named in the grid's "notify" attribute and fills dtDados. InsertGrid stamps the user
' and time fields, validates, and sends the form to InsertForm or EditForm inside one transaction
' that is committed only when a positive result comes back. PopGrid then mirrors the saved values
' into dtDados so the grid shows them without a reload. CheckExitForm and RestoreTextValidating
' are used as a pair around resets and closing, so that the shared text validation handlers do not
' run while focus leaves a TextBox.
Imports System.Data.SqlClient
Imports Galdenix
Imports MeGrid
Public Class Usos
    Private dtDados As New DataTable
    Private dgDados As Grid
    Private drAcesso As DataRow
    Private clsAcesso As New AGEClass.Acessocls
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' Adds an extended window style flag to the base parameters before the window is
            ' created.
            Dim oParam As CreateParams = MyBase.CreateParams
            oParam.ExStyle = oParam.ExStyle Or &H2000000
            Return oParam
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' Cases are tested in order and the first true one wins. Alt+F4 carries the Alt modifier
        ' bit, so its value is above F11 and it falls through to the second case rather than the
        ' first.
        Select Case True
            Case (keyData >= Keys.F1) And (keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(Controls("MeClose"))
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                System.Diagnostics.Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            ' Runs only under a debugger; it fills the DDE control of a new ETL.Programador with
            ' this form's name, written twice and comma-separated.
            Case Keys.F11 : If Debugger.IsAttached = True Then Dim oApp As New ETL.Programador : oApp.Controls("DDE").Text = Me.Name + "," + Me.Name + ","
            Case Else
        End Select
    End Sub
    Private Sub Usos_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    Private Function FormAcessos() As Boolean
        Dim uadd As New QSQL.UserApl : drAcesso = uadd.GetAcesso(AGEClass.APLcls.APLNr, Name, AGEDeclares.EPC.UserNr, clsAcesso)
        ' Access needs both a returned row and a positive Ler value from the filled access object.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
    Private Sub Usos_Load(sender As Object, e As EventArgs) Handles Me.Load
        If FormAcessos() = False Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Me.Close() : Exit Sub
        ElseIf OForm.Funcs.XESeletor(Me.Controls, Me.Name) = False Then
            Me.Close() : Exit Sub
        End If

        ' The search is recursive, so the grid is found even inside a container. Cancelling its
        ' DataError events keeps bad cell values from raising exceptions.
        dgDados = Me.Controls.Find("dgdados", True).FirstOrDefault : AddHandler dgDados.DataError, AddressOf DG_DataError
        ' Saving is enabled only when Gravar is exactly 1.
        Controls("GradeIns").Enabled = clsAcesso.Gravar = 1
        InitGrid()
    End Sub
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
    Private Sub CancelInput()
        ' The TextBox's validation handlers are detached first, so clearing the form does not fire
        ' validation on the value being abandoned. They are reattached once the reset is done.
        Dim ctr As Control = CheckExitForm()
        OForm.ext.LoadMoment(Me, True)
        If ctr IsNot Nothing Then RestoreTextValidating(ctr)
        ' Focus goes to the last visible, enabled, tab-stop TextBox in the form's collection
        ' order. LastOrDefault gives Nothing when there is none.
        Dim tx As Control = Me.Controls.OfType(Of TextBox).LastOrDefault(Function(txt) txt.Visible And txt.Enabled And txt.TabStop) : tx.Focus()
    End Sub
    ''' <summary>
    ''' Copies the clicked row into the entry controls named in the grid's "notify" attribute,
    ''' matching cells to controls by name. Check controls get the cell as Checked, and other
    ''' controls get it as Text. Focus then moves to the first control in tab order.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim Ctrls() As String = (OForm.XETag.Attribute(dgr.DataGridView, "notify")).Split(",")
        Dim OrdList As IOrderedEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, Ctrls).OrderBy(Function(X) X.TabIndex)
        For Each ctr As Control In OrdList
            If TypeOf ctr Is Check Then
                CType(ctr, Check).Checked = dgr.Cells(ctr.Name).FormattedValue
            Else
                ctr.Text = dgr.Cells(ctr.Name).FormattedValue
            End If
        Next
        OrdList.First.Focus()
    End Sub
    Private Function ReleaseCells(sender As DataGridViewRow) As Boolean
        ' Always allows entry. Its name matches the cellenter attribute that InitGrid writes into
        ' each header tag.
        Return True
    End Function
    Private Function InsertGrid(sender As Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        ' Item1 is the new key or affected-row count (0 means failure), Item2 is the message shown
        ' to the user, and Item3 is technical detail written to the log.
        Dim Ret As (Integer, String, String) = (0, "", "")
        Dim VDEntry As Boolean = True
        ' User and timestamp fields are stamped before validation, so they are already filled when
        ' the null-value check runs.
        SetUSer()
        VDEntry = VDDataEntry()
        If VDEntry = False Then Return False
        Using TRN As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
            ' An empty UsoNr means the record has not been saved yet, so it is inserted. Otherwise
            ' the record with that key is updated.
            If Me.Controls("UsoNr").Text = "" Then
                Ret = InsertForm(TRN)
            Else
                Ret = EditForm(TRN)
            End If
            Try
                ' If Commit or Rollback throws, the result is forced to 0 with a connection
                ' message, so the grid is not refreshed.
                If Ret.Item1 > 0 Then TRN.Commit() Else TRN.Rollback()
            Catch ex As Exception
                Ret.Item1 = 0 : Ret.Item2 = "Erro - Conexão Banco de Dados." : Ret.Item3 = ex.Message
                TRN.Dispose()
            End Try
        End Using
        If Not Ret.Item2 = "" Then MessageBox.Show(Ret.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        If Not Ret.Item3 = "" Then DGCodes.AGESaveLog(Me.Name + "-InsertGrid", Ret.Item2, Ret.Item3)
        ' PopGrid runs before CancelInput because it reads UsoNr and the other field values from
        ' the controls before they are reset.
        If Ret.Item1 > 0 Then
            PopGrid()
            CancelInput()
        End If
        Cursor.Current = Cursors.Default : Return True
    End Function
    Private Function InsertForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim NrIns As (Integer, String, String) = (0, "", "")
        Dim WhereCtrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u-"})
        Dim Prms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(WhereCtrls, Prms, False)
        Dim Ins As String = "Insert Into CFOPUso(", Values As String = ") Values("
        ' Column names come from each control's alias, and parameter names come from control
        ' names. These match the parameters built on the line above.
        For Each ctr In WhereCtrls : Ins += OForm.XETag.AliasIns(ctr) + "," : Values += "@" + ctr.Name + "," : Next
        Ins = Ins.TrimEnd(",") : Values = Values.TrimEnd(",") + ")"
        Dim SSQL As String = "Declare @ret as Decimal;" + vbCr
        ' The batch first looks for an existing row with the same Uso. With none, it inserts and
        ' returns the new identity. Otherwise it returns text such as "nº 12", which fails
        ' IsNumeric, so the duplicate message is shown and the transaction is rolled back.
        SSQL += "Select @ret=UsoNr From CFOPUso Where Uso=@Uso " + vbCr
        SSQL += "if @ret Is null begin " + vbCr + Ins + Values + vbCr
        SSQL += "  SELECT SCOPE_IDENTITY() ret end " + vbCr
        SSQL += " else Select Concat('nº ',@ret) ret "
        Try
            Dim SQLC2 As New SqlCommand With {.CommandText = SSQL, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
            Using SQLC = SQLC2
                SQLC.Parameters.AddRange(Prms.ToArray)
                Dim MsgBoxx = SQLC.ExecuteScalar
                If IsNumeric(MsgBoxx) = True Then
                    NrIns.Item1 = MsgBoxx
                    ' The new identity is written back into UsoNr, so a later save of the same
                    ' entry becomes an edit, and PopGrid can look up the row by this key.
                    Me.Controls("UsoNr").Text = NrIns.Item1
                Else
                    NrIns.Item2 = "Uso já cadastrad0 com o " + MsgBoxx.ToString
                End If
            End Using
        Catch ex As Exception
            NrIns.Item1 = 0 : NrIns.Item2 = "Não foi possível inserir Uso." : NrIns.Item3 = ex.Message
        End Try
        Return NrIns
    End Function
    Private Function EditForm(Trans As SqlTransaction) As (Integer, String, String)
        Dim NrUp As (Integer, String, String) = (0, "", "")
        ' The WHERE controls and the SET controls are chosen with different tag filters. Their
        ' parameters all go into one list, so a control matched by both filters would add a
        ' parameter twice.
        Dim WhereCtrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-"})
        Dim SetCtrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb+", "u+"})
        Dim Prms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(WhereCtrls, Prms, False) : DBSQL.Funcs.CtrlsParameters(SetCtrls, Prms, False)
        Dim SSQLU As String = "UPDate CFOPUso Set ", Where As String = " Where "
        For Each ctr In SetCtrls : SSQLU += OForm.XETag.AliasIns(ctr) + "=@" + ctr.Name + "," : Next
        For Each ctr In WhereCtrls : Where += OForm.XETag.AliasIns(ctr) + "=@" + ctr.Name + " And " : Next
        SSQLU = SSQLU.TrimEnd(",") : Where = Where.Substring(0, Where.Length - " And ".Length)
        Dim SSQL As String = "Declare @ret as Decimal;" + vbCr
        ' The duplicate check skips the record's own UsoNr, so saving it unchanged is not treated
        ' as a conflict.
        SSQL += "Select @ret=UsoNr From CFOPUso Where Uso=@Uso And Not UsoNr=@UsoNr " + vbCr
        SSQL += "if @ret Is null begin " + vbCr + SSQLU + Where + vbCr
        ' The result is the number of rows updated. If no row matches, the result is 0, the
        ' transaction is rolled back, and no message is shown because Item2 stays empty.
        SSQL += "  SELECT @@ROWCOUNT ret end " + vbCr
        SSQL += " else Select Concat('nº ',@ret) ret "
        Try
            Dim SQLC2 As New SqlCommand With {.CommandText = SSQL, .Connection = ETL.[Global].SQLConnect, .Transaction = Trans}
            Using SQLC = SQLC2
                SQLC.Parameters.AddRange(Prms.ToArray)
                Dim MsgBoxx = SQLC.ExecuteScalar
                If IsNumeric(MsgBoxx) = True Then
                    NrUp.Item1 = MsgBoxx
                Else
                    NrUp.Item2 = "Uso já cadastrado com o " + MsgBoxx.ToString
                End If
            End Using
        Catch ex As Exception
            NrUp.Item1 = 0 : NrUp.Item2 = "Não foi possível editar Uso." : NrUp.Item3 = ex.Message
        End Try
        Return NrUp
    End Function
    Private Function VDActiveControl() As Boolean
        Dim ctrlOK As Boolean = True
        Select Case True
            ' An empty case leaves ctrlOK True: there is nothing to validate when no control is
            ' active, or when the active control is not exactly a TextBox.
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                ctrlOK = OForm.Funcs.VDActiveControl(Me.ActiveControl)
                ' A TextBox that fails validation gets back the value stored in its "tag"
                ' attribute.
                If ctrlOK = False Then Me.ActiveControl.Text = OForm.XETag.Attribute(Me.ActiveControl, "tag")
            Case Else
        End Select
        Return ctrlOK
    End Function
    Private Function VDDataEntry() As Boolean
        Dim vdOK As Boolean = False
        ' Checks run in order and stop at the first failure: connection first, then the active
        ' control, then required fields. Only when all pass is the result True.
        Select Case True
            Case DBSQL.Funcs.CheckConnect() = False
            Case VDActiveControl() = False
            Case ExistNullValue() = True
            Case Else
                vdOK = True
        End Select
        Return vdOK
    End Function
    Private Function ExistNullValue() As Boolean
        Dim ok As Boolean = False
        ' Looks for the first empty TextBox among those picked by the "nullvalue" attribute
        ' filter. That field's caption titles the warning, and the field receives focus.
        Dim ctr As TextBox = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).FirstOrDefault(Function(X) X.Text = "")
        ok = ctr IsNot Nothing
        If ok = True Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(ctr), MessageBoxButtons.OK, MessageBoxIcon.None)
            AGEControls.SetFocusFound(ctr)
        End If
        Return ok
    End Function
    Private Sub PopGrid()
        Dim ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        ' Finds the row through the primary key that InitGrid set. A new record gets a row added,
        ' and an edited record has its existing row overwritten in place.
        Dim DRw As DataRow = dtDados.Rows.Find(CDec(Me.Controls("UsoNr").Text))
        If DRw Is Nothing Then
            DRw = dtDados.NewRow
            For Each ctr In ctrls : DRw(ctr.Name) = OForm.XETag.DbValue(ctr) : Next
            dtDados.Rows.Add(DRw)
        Else
            For Each ctr In ctrls : DRw(ctr.Name) = OForm.XETag.DbValue(ctr) : Next
        End If
    End Sub
    Private Sub SetUSer()
        For Each ctr As String In {"UserCad", "UserAlt"}
            Me.Controls(ctr).Text = ETL.[Global].keyUserNr.ToString
        Next
        ' Both creation and update stamps are set on every save, with millisecond precision in
        ' day/month/year format.
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    Private Sub InitGrid()
        dtDados.Rows.Clear()
        ' The grid's "notify" attribute lists the controls that become columns, ordered by
        ' TabIndex. The control whose "notify" contains ".order." sets the sort, and the one with
        ' ".key." becomes the primary key.
        Dim Ctrls() As String = (OForm.XETag.Attribute(dgDados, "notify")).Split(",")
        Dim OrdList As IOrderedEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, Ctrls).OrderBy(Function(X) X.TabIndex)
        Dim ctrSort As Control = OrdList.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order.")).FirstOrDefault
        Dim cKey As Control = OrdList.Where(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key.")).FirstOrDefault
        Dim SSQLs As String = "Select "
        For Each ctr In OrdList
            If TypeOf ctr Is Check Then
                ' Check controls are cast to BIT so they load as Boolean columns and bind to
                ' checkboxes.
                SSQLs += "Cast(" + ctr.Name + " As BIT) " + ctr.Name + ","
            Else
                SSQLs += ctr.Name + ","
            End If
        Next
        ' The table name comes from the grid's "insert" attribute. Rows are ordered by the sort
        ' control both in SQL and in DefaultView, so rows added later by PopGrid also appear in
        ' that order.
        SSQLs = SSQLs.TrimEnd(",", vbNullChar) : SSQLs += " From " + OForm.XETag.Attribute(dgDados, "insert") + " Where UsoNr>-1 Order By " + ctrSort.Name
        Using dAPT As New SqlDataAdapter(SSQLs, ETL.[Global].SQLConnect)
            dAPT.Fill(dtDados)
        End Using
        dtDados.DefaultView.Sort = ctrSort.Name
        dtDados.PrimaryKey = New DataColumn() {dtDados.Columns(cKey.Name)}
        dgDados.DataSource = dtDados : dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each ctr As Control In OrdList
            dgDados.Columns(ctr.Name).Visible = ctr.Visible
            dgDados.Columns(ctr.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(ctr, "format")
            dgDados.Columns(ctr.Name).DefaultCellStyle.Alignment = OForm.XETag.Attribute(ctr, "cola")
            ' Column width is the control's width plus the optional "colw" attribute. Val turns a
            ' missing value into 0.
            dgDados.Columns(ctr.Name).Width = ctr.Width + Val(OForm.XETag.Attribute(ctr, "colw"))
            Dim colTag As String = "<row maxlength='5' cellenter='ReleaseCells' />"
            dgDados.Columns(ctr.Name).HeaderCell.Tag = colTag
        Next
        Dim Lastcol As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column fills the remaining width.
        Lastcol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub
    ''' <summary>
    ''' Returns the active TextBox after detaching its validation handlers, and returns Nothing for
    ''' any other control or when none is active.
    ''' </summary>
    Private Function CheckExitForm() As Control
        Dim ctrl As Control = Me.ActiveControl
        If ctrl Is Nothing Then
            Return Nothing
        End If
        Select Case ctrl.GetType
            Case GetType(TextBox)
                RemoveHandler ctrl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ctrl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
            Case Else
                Return Nothing
        End Select
    End Function
    Private Function MeClose(sender As Button) As Boolean
        Try
            ' Errors from detaching the handlers are ignored, so the form still closes.
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function
    Private Sub Usos_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Releases the form's stored query, background image and access object, and calls
        ' MenuBotoes with all zero arguments after closing.
        OForm.Funcs.DelFormquery(Me.Name.ToString) : Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Dispose() : OForm.Funcs.ExitForm()
    End Sub
End Class
