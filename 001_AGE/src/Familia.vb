' Windows Forms screen that lists rows of the Familia table in a grid and lets the user insert,
' edit and delete them. On load it checks the user's access, then InitGrid builds a SELECT from
' controls picked by the grid's tag attributes and fills dtDados, which has a primary key for
' later lookups. DG_DblClick copies a grid row into the entry controls. InsertGrid validates, then
' runs InsertForm or EditForm in one transaction depending on whether FamiliaNr is empty, and
' PopGrid mirrors the saved values into dtDados. CancelInput resets the entry controls after each
' save or delete.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports AGEClass
Public Class Familia
    ''' <summary>
    ''' Holds per-control validation messages; ExistNoticia scans it before saving, and CancelInput
    ''' and FormClosed clear it.
    ''' </summary>
    Dim Noticia As New ErrorProvider
    Private TTipForm As ToolTip
    ''' <summary>
    ''' Backing table of the grid, shared by InitGrid (fill), PopGrid (add or update) and RemoveRow
    ''' (remove), so the grid follows database changes without a reload.
    ''' </summary>
    Dim dtDados As New DataTable
    Dim dgDados As MeGrid.Grid
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Permission flags filled by FormAcessos; Ler gates opening, Gravar enables the insert button,
    ''' Excluir gates deletion.
    ''' </summary>
    Dim clsAcesso As New Acessocls
    ''' <summary>
    ''' Alt+F4 carries the Alt modifier bit, so its value is above Keys.F11 and it misses the first
    ''' case and reaches the second; other modified F-keys fall through to the base handling.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As System.Windows.Forms.Keys) As Boolean
        Select Case True
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.F4 Or Keys.Alt)
                MeClose(Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' Opens a support search for the form caption, with spaces turned into + for the
                ' query string.
                Process.Start("https://suporte.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    ' Runs only under an attached debugger.
                    Dim Debug As ETL.Programador = New ETL.Programador
                    Debug.Controls("DDE").Text = Name & "," & Name & ","
                End If
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' Order matters: the access check runs before any control setup, and the grid must be found
    ''' before its handler is attached and InitGrid binds it.
    ''' </summary>
    Private Sub Familia_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close()
            Exit Sub
        End If
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name) Then
            Me.Close()
        Else
            dgDados = Me.Controls.Find("dgdados", True).FirstOrDefault
            AddHandler dgDados.DataError, AddressOf DG_DataError
            ' The insert button is enabled only when Gravar is exactly 1.
            Controls("GradeIns").Enabled = If(clsAcesso.Gravar = 1, True, False)
            ' Kept as the button's state for CancelInput (LoadMoment), so clearing does not enable it.
            OForm.XETag.SetAttribute(Controls("GradeIns"), "e", Controls("GradeIns").Enabled)
            InitGrid()
        End If
    End Sub

    ''' <summary>
    ''' Fills each entry control from the grid cell of the same name: check controls get Checked,
    ''' all others get the cell's FormattedValue, so display formatting carries into the text. Focus
    ''' then goes to the lowest TabIndex control; an empty selection would make First throw.
    ''' </summary>
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        Dim Eclick As String() = OForm.XETag.Attribute(dgr.DataGridView, "notify").Split(",")
        Dim SelCtrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, Eclick).OrderBy(Function(X) X.TabIndex)

        For Each ctrl In SelCtrls
            If TypeOf ctrl Is Galdenix.Check Then CType(ctrl, Galdenix.Check).Checked = dgr.Cells(ctrl.Name).Value Else ctrl.Text = dgr.Cells(ctrl.Name).FormattedValue
        Next
        SelCtrls.First.Focus()
    End Sub

    ''' <summary>
    ''' Exits silently when delete permission is 0 or there is no connection. Delete runs only after
    ''' the user confirms.
    ''' </summary>
    Private Sub RemoveRow(dgr As DataGridViewRow)
        If clsAcesso.Excluir = 0 Then
            Exit Sub
        End If
        If Not DBSQL.Funcs.CheckConnect() Then
            Exit Sub
        End If
        If MessageBox.Show("Confirma exclusão da Família?", Me.Text, MessageBoxButtons.YesNo) = DialogResult.No Then
            Exit Sub
        End If
        ' Loads the row into the controls first, because the delete key is read back from the
        ' FamiliaNr text box.
        DG_DblClick(dgr)
        Dim strSqlDel As String = "Delete From Familia Where FamiliaNr=@FamiliaNr"
        Dim Parms As New List(Of SqlParameter)
        Parms.Add(New SqlParameter("@FamiliaNr", CType(Controls("FamiliaNr").Text, Decimal)))
        Dim Verificas As New ArrayList
        ' Each check query runs before the delete; a Produto row still pointing at this FamiliaNr
        ' yields a text such as "Codigo 15, contém esta Linha", returned as the user message that
        ' blocks deletion.
        Verificas.Add("Select Top 1 Concat('Codigo ',Codigo,', contém esta Linha') ret From Produto Where FamiliaNr=@FamiliaNr")
        Dim msg As (String, String) = ("", "")
        msg = DBSQL.Funcs.DeleteRow(Verificas, strSqlDel, Parms)

        ' Both parts empty means the delete went through, so the row is also dropped from dtDados
        ' and the inputs reset. A technical error text is logged, and any user message is shown.
        If msg.Item1 + msg.Item2 = "" Then
            Dim RowDelete As DataRow = CType(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(RowDelete)
            CancelInput()
        ElseIf msg.Item2 <> "" Then
            DGCodes.AGESaveLog("Familia - RemoveRow", msg.Item2, "")
        End If
        If msg.Item1 <> "" Then
            MessageBox.Show(msg.Item1, Me.Text)
            Me.ActiveControl.Focus()
        End If
    End Sub

    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Handling this event keeps the grid from raising its default data-error dialog for cells
        ' it cannot format or parse.
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Detaches the validation handlers of a focused text box before LoadMoment resets the form, so
    ''' clearing values does not trigger validation, then reattaches them. Focus goes to the last
    ''' visible, enabled tab-stop TextBox in control-collection order.
    ''' </summary>
    Private Sub CancelInput()
        Dim ClrvRead As Control = CheckExitForm()
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        If ClrvRead IsNot Nothing Then
            RestoreTextValidating(ClrvRead)
        End If

        Controls.OfType(Of TextBox).LastOrDefault(Function(c) c.Visible And c.Enabled And c.TabStop).Focus()
    End Sub
    ''' <summary>
    ''' Returns the active control only when it is exactly a TextBox, with its validation handlers
    ''' already removed; the caller must reattach them.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If Me.ActiveControl Is Nothing Then Return Nothing
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return Me.ActiveControl
            Case Else

                Return Nothing
        End Select
    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

    ''' <summary>
    ''' GetAcesso fills clsAcesso as a side effect; access is granted only when a row comes back and
    ''' Ler is above zero.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim UApl As New QSQL.UserApl
        drAcesso = UApl.GetAcesso(APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        Return If(drAcesso IsNot Nothing And clsAcesso.Ler > 0, True, False)
    End Function
    Private Function InsertForm(Trans As SqlTransaction) As (Ret As Integer, Msg As String, Err As String)
        Dim Ret As (Integer, String, String) = (0, "", "")
        Dim FieldsIns = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+", "u-"})
        Dim Parms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(FieldsIns, Parms, False)

        Dim StrInsert As String = "Insert Into Familia("
        Dim StrValues As String = ") Values("
        For Each ctrl In FieldsIns
            StrInsert &= OForm.XETag.AliasIns(ctrl) & ","
            StrValues &= "@" & ctrl.Name & ","
        Next
        StrInsert = StrInsert.TrimEnd(",")
        StrValues = StrValues.TrimEnd(",") & ")"

        ' One batch checks the name and inserts only if it is free. On a duplicate it returns text
        ' instead of a number: if "X" already exists as FamiliaNr 12, the scalar is "nº 12" and
        ' the message becomes "Família já cadastrada com o nº 12" with a return code of 0, so
        ' InsertGrid rolls back.
        Dim SqlGetFamilia As String = "Declare @ret as Decimal;" & vbCr
        SqlGetFamilia &= "Select @ret=FamiliaNr From Familia Where Familia=@Familia " & vbCr
        SqlGetFamilia &= "if @ret Is null begin " & vbCr
        SqlGetFamilia &= StrInsert & StrValues & vbCr
        SqlGetFamilia &= "  SELECT SCOPE_IDENTITY() ret end " & vbCr
        SqlGetFamilia &= " else Select Concat('nº ',@ret) ret "
        Try
            Using sqlInsert As New SqlCommand
                sqlInsert.CommandText = SqlGetFamilia
                sqlInsert.Connection = ETL.Global.SQLConnect
                sqlInsert.Transaction = Trans
                With sqlInsert
                    .Parameters.AddRange(Parms.ToArray)
                    Dim Resultado As Object = .ExecuteScalar()
                    Select Case True
                        Case IsNumeric(Resultado)
                            Ret.Item1 = Resultado
                            ' Writing the new identity into FamiliaNr lets PopGrid find or add the
                            ' grid row by key.
                            Controls("FamiliaNr").Text = Ret.Item1
                        Case Else
                            Ret.Item2 = "Família já cadastrada com o " & Resultado.ToString
                    End Select
                End With
            End Using
        Catch ex As Exception
            Ret.Item1 = 0
            Ret.Item2 = "Não foi possível inserir Família."
            Ret.Item3 = ex.Message
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Controls selected with ".tb-" form the WHERE clause and those with ".tb+"/"u+" the SET list;
    ''' both lists feed one parameter collection.
    ''' </summary>
    Private Function EditForm(Trans As SqlTransaction) As (Ret As Integer, Msg As String, Err As String)
        Dim Ret As (Integer, String, String) = (0, "", "")
        Dim wCtrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-"})
        Dim sCtrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb+", "u+"})
        Dim Parms As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(wCtrls, Parms, False)
        DBSQL.Funcs.CtrlsParameters(sCtrls, Parms, False)
        Dim CmmdUpdate As String = "UPDate Familia Set "
        Dim CmmdWhere = " Where "
        For Each ctrl In sCtrls
            CmmdUpdate &= OForm.XETag.AliasIns(ctrl) & "=@" & ctrl.Name & ","
        Next
        For Each ctrl In wCtrls
            CmmdWhere &= OForm.XETag.AliasIns(ctrl) & "=@" & ctrl.Name & " And "
        Next
        CmmdUpdate = CmmdUpdate.TrimEnd(",")
        ' Strips the trailing " And " left by the loop.
        CmmdWhere = CmmdWhere.Substring(0, CmmdWhere.Length - " And ".Length)
        Dim SqlGetFamilia As String = "Declare @ret as Decimal;" & vbCr
        ' The duplicate check skips the row being edited, so keeping the same name is allowed.
        SqlGetFamilia &= "Select @ret=FamiliaNr From Familia Where Familia=@Familia And Not FamiliaNr=@FamiliaNr " & vbCr
        SqlGetFamilia &= "if @ret Is null begin " & vbCr
        SqlGetFamilia &= CmmdUpdate & CmmdWhere & vbCr
        ' @@ROWCOUNT is the number of rows updated; if the WHERE matches nothing it is 0,
        ' InsertGrid rolls back and no message is shown.
        SqlGetFamilia &= "  SELECT @@ROWCOUNT ret end " & vbCr
        SqlGetFamilia &= " else Select Concat('nº ',@ret) ret "
        Try
            Using sqlEdit As New SqlCommand
                sqlEdit.CommandText = SqlGetFamilia
                sqlEdit.Connection = ETL.Global.SQLConnect
                sqlEdit.Transaction = Trans
                With sqlEdit
                    .Parameters.AddRange(Parms.ToArray)
                    Dim Resultado As Object = .ExecuteScalar()
                    Select Case True
                        Case IsNumeric(Resultado)
                            Ret.Item1 = Resultado
                        Case Else
                            Ret.Item2 = "Família já cadastrada com o " & Resultado.ToString
                    End Select
                End With
            End Using
        Catch ex As Exception
            Ret.Item1 = 0
            Ret.Item2 = "Não foi possível editar Família."
            Ret.Item3 = ex.Message
        End Try
        Return Ret
    End Function
    ''' <summary>
    ''' Looks up the row by the primary key set in InitGrid, using the FamiliaNr text; a missing key
    ''' adds a new row, otherwise the existing row's columns are overwritten from the controls.
    ''' </summary>
    Private Sub PopGrid()
        Dim CtrlsList = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".tb-", ".tb+"})
        Dim DrGrid As DataRow = dtDados.Rows.Find(CType(Controls("FamiliaNr").Text, Decimal))
        If DrGrid Is Nothing Then
            DrGrid = dtDados.NewRow
            For Each ctrl In CtrlsList
                DrGrid(ctrl.Name) = OForm.XETag.DbValue(ctrl)
            Next
            dtDados.Rows.Add(DrGrid)
        Else
            For Each ctrl In CtrlsList
                DrGrid(ctrl.Name) = OForm.XETag.DbValue(ctrl)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Stamps both user fields with the current user as their default value, and both timestamps
    ''' with the current time to the millisecond, before validation and SQL parameter building.
    ''' </summary>
    Private Sub SetUSer()
        Dim au() As String = {"UserCad", "UserAlt"}
        For Each ctrlU In au
            OForm.XETag.SetAttribute(Controls(ctrlU), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    ''' <summary>
    ''' An empty FamiliaNr means a new record, any other value an edit. The transaction commits only
    ''' for a positive code; duplicates, update counts of zero and exceptions roll back.
    ''' </summary>
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim Ret As (cod As Integer, Msg As String, Err As String) = (0, "", "")

        SetUSer()

        If Not VDDataEntry() Then
            Return False
        End If
        Using sqlTrans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            Select Case Controls("FamiliaNr").Text
                Case ""
                    Ret = InsertForm(sqlTrans)
                Case Else
                    Ret = EditForm(sqlTrans)
            End Select
            Try
                Select Case Ret.cod
                    Case > 0
                        sqlTrans.Commit()
                    Case Else
                        sqlTrans.Rollback()
                End Select
            Catch ex As Exception
                Ret.cod = 0
                Ret.Msg = "Erro - Conexão Banco de Dados."
                Ret.Err = ex.Message
                sqlTrans.Dispose()
            End Try

        End Using
        If Ret.Msg <> "" Then MessageBox.Show(Ret.Msg, Me.Text)
        If Ret.Err <> "" Then DGCodes.AGESaveLog(Name & "-InsertGrid", Ret.Msg, Ret.Err)
        ' The grid and inputs are refreshed only after a commit, so a failed save leaves the
        ' user's typed values in place.
        If Ret.cod > 0 Then
            PopGrid()
            CancelInput()
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' Validates the focused text box; on failure its text is restored from its "tag" attribute. No
    ''' active control or a non-TextBox counts as valid.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim ret As Boolean = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType Is GetType(TextBox)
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
    ''' Checks run in order and stop at the first failure: connection, focused control,
    ''' required-empty fields, then pending error messages.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        Dim Ret As Boolean = False
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
                Exit Function
            Case Not VDActiveControl()
                Exit Function
            Case ExistNullValue()
                Exit Function
            Case ExistNoticia()
                Exit Function
            Case Else
                Ret = True
        End Select
        Return Ret
    End Function
    ''' <summary>
    ''' Looks only at TextBox and Label entry controls; the first one holding an error message is
    ''' reported under its caption, and only text boxes get focus.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim ClrvRead As Control = OForm.XETag.ControlsEntry(Controls.OfType(Of Control),
                                                        New List(Of Control),
                                                        New String() {"TextBox", "Label"},
                                                        "nullvalue", {"0"}, "[").
            Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        ExistNoticia = ClrvRead IsNot Nothing
        If ExistNoticia And showmsg Then
            MessageBox.Show(Noticia.GetError(ClrvRead), OForm.XETag.Caption(ClrvRead), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf ClrvRead Is TextBox Then
                FocusControl(ClrvRead)
            End If
        End If
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The error attribute's first two numbers win; an empty attribute gives ",3,2", trimmed to
        ' "3,2", so alignment 3 (MiddleRight) and padding 2, while "4,6" gives "4,6,3,2" and uses
        ' 4 and 6.
        Dim Ntc As String = OForm.XETag.Attribute(sender, "error") & ",3,2" 'Não mudar posição 3,2 - Conta o tamanho da tag {AlignError} + 5
        Dim svg As String() = Ntc.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, Convert.ToInt32(svg(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(svg(1)))
        Noticia.SetError(sender, msg)
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    ''' <summary>
    ''' Finds the first text box that SelectCtrls returns for nullvalue "0" and that is still empty,
    ''' warns under its caption and moves focus to it.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        ExistNullValue = False
        Dim txtVazio As TextBox = OForm.Controls.SelectCtrls(Controls.OfType(Of TextBox), "nullvalue", True, {"0"}).
            Where(Function(X) X.Text = "").FirstOrDefault
        ExistNullValue = txtVazio IsNot Nothing
        If ExistNullValue Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(txtVazio))
            FocusControl(txtVazio)
        End If
    End Function
    ''' <summary>
    ''' Read-only, hidden or disabled controls cannot take focus, so the sibling named by the
    ''' "focusfound" attribute gets it instead, if visible and enabled.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Dim IsText As Boolean = sender.GetType Is GetType(TextBox)
        Select Case True
            Case IsText And sender.Visible And sender.Enabled AndAlso Not CType(sender, TextBox).ReadOnly
                sender.Focus()
            Case Not IsText And sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                Dim Lastctrl As String = OForm.XETag.Attribute(sender, "focusfound")
                If Lastctrl <> "" Then
                    Dim ctrlFocus As Control = sender.Parent.Controls(Lastctrl)
                    If ctrlFocus.Visible And ctrlFocus.Enabled Then ctrlFocus.Focus()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Columns come from the controls matched by the grid's "notify" attribute. The control tagged
    ''' ".order." sets the sort, and the one tagged ".key." becomes the primary key that PopGrid's
    ''' Rows.Find depends on. Check controls are cast to BIT so they bind as booleans.
    ''' </summary>
    Private Sub InitGrid()
        dtDados.Rows.Clear()
        Dim Eclick As String() = OForm.XETag.Attribute(dgDados, "notify").Split(",")
        Dim SelCtrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, Eclick).OrderBy(Function(X) X.TabIndex)
        Dim Ordem = SelCtrls.FirstOrDefault(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".order."))
        Dim Campo = SelCtrls.FirstOrDefault(Function(X) OForm.XETag.Attribute(X, "notify").Contains(".key."))
        Dim StrDgDados As String = "Select "
        For Each ctrl In SelCtrls
            If TypeOf ctrl Is Galdenix.Check Then
                StrDgDados &= "Cast(" & ctrl.Name & " As BIT) " & ctrl.Name & ","
            Else
                StrDgDados &= ctrl.Name & ","
            End If
        Next
        ' The table name comes from the grid's "insert" attribute.
        StrDgDados = StrDgDados.TrimEnd(",", vbNullChar) & " From " & OForm.XETag.Attribute(dgDados, "insert") & " Order By " & Ordem.Name
        Using Adapter As SqlDataAdapter = New SqlDataAdapter(StrDgDados, ETL.Global.SQLConnect)
            Adapter.Fill(dtDados)
        End Using

        dtDados.DefaultView.Sort = Ordem.Name
        dtDados.PrimaryKey = {dtDados.Columns(Campo.Name)}
        dgDados.DataSource = dtDados
        dgDados.EditMode = DataGridViewEditMode.EditProgrammatically
        For Each ctrl In SelCtrls
            dgDados.Columns(ctrl.Name).Visible = ctrl.Visible
            dgDados.Columns(ctrl.Name).DefaultCellStyle.Format = OForm.XETag.Attribute(ctrl, "format")
            dgDados.Columns(ctrl.Name).DefaultCellStyle.Alignment = CType(OForm.XETag.Attribute(ctrl, "cola"), Integer)
            ' Column width is the control's width plus the optional "colw" offset; Val turns a
            ' missing value into 0.
            dgDados.Columns(ctrl.Name).Width = ctrl.Width + Val(OForm.XETag.Attribute(ctrl, "colw"))
        Next
        Dim ColWhidth As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column stretches to fill the leftover grid width.
        ColWhidth.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            ' Removing the focused box's validation handlers keeps its validation from running
            ' during Close; any error here is ignored so the form still closes.
            CheckExitForm()
        Catch ex As Exception

        End Try
        Me.Close()
        Return True
    End Function

    Private Sub Familia_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this form's window handle to the main window's DDE control each time the form
        ' is activated.
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
    ''' <summary>
    ''' Releases form state, resets the menu buttons and then calls the shared exit routine.
    ''' </summary>
    Private Sub Familia_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        clsAcesso = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

End Class
