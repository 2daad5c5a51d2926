' Maintains the product rows linked to one collaborator in the ProdColaborador table, using a grid
' backed by an in-memory DataTable. On load the form checks the user's access flags, builds the
' table and grid columns from the controls tagged as grid notifiers, and stamps the current user
' number. Entering a collaborator number reloads its products with a parameterised join. Each save
' runs one transactional SQL batch that inserts or updates the row, then mirrors the entered
' values into the DataTable keyed by Codigo. Deleting removes the database row and then the
' matching table row.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Galdenix
Imports AGEClass
Imports DBSQL
Imports FragsComps
Imports OForm
Imports ETL
Public Class ProdColaborador

#Region "Variaveis de Controle"
    ''' <summary>
    ''' Holds the per-control validation messages that ExistNoticia scans before a save; ShowNoticia
    ''' and ClearNoticia set and reset it.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Dim TTipForm As ToolTip
    ''' <summary>
    ''' Grid source whose primary key is the Codigo column, so PopGrid can look rows up with
    ''' Rows.Find; InitGrid replaces this instance, which is why the grid is bound only there.
    ''' </summary>
    Private dtDados As New DataTable
    Private dgDados As MeGrid.Grid
    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission flags filled by FormAcessos: Ler gates opening the form, Gravar enables the
    ''' insert button, and Excluir gates RemoveRow.
    ''' </summary>
    Private clsAcesso As New Acessocls
#End Region

#Region "Form Base"
#Region "CreatePramsProcKey"
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            ' Starts from the base parameters and ORs one extra extended-style flag into them, so
            ' the styles the base class already set are kept.
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Shift+Enter matches a case with no body, so it falls through to the base handler like
        ' any unlisted key.
        Select Case keyData
            Case Keys.Shift Or Keys.Enter
            Case Keys.Tab
                Dim c As Control = FromHandle(msg.HWnd)
                ' The check uses the exact runtime type, so controls derived from TextBox are not
                ' routed to the tab helpers and fall through to the base handler.
                If c.GetType Is GetType(TextBox) Then Return TextTabEnter(DirectCast(c, TextBox))
            Case Keys.Shift Or Keys.Tab
                Dim c As Control = FromHandle(msg.HWnd)
                If c.GetType Is GetType(TextBox) Then Return TextShiftTab(DirectCast(c, TextBox))
            ' Every key from F1 to F11 is consumed here, even those TeclasAcao does not act on, so
            ' none of them reaches the base handling.
            Case Keys.F1 To Keys.F11
                TeclasAcao(keyData)
                Return True
            Case Keys.Control Or Keys.V
                Dim c As Control = FromHandle(msg.HWnd)
                If c.GetType Is GetType(TextBox) Then Return FragsComps.KeyBoard.KeybPaste(DirectCast(c, TextBox))
            Case Keys.Control Or Keys.C
                Dim c As Control = FromHandle(msg.HWnd)
                If c.GetType Is GetType(TextBox) Then Return FragsComps.KeyBoard.KeybCopy(c)
            Case Keys.Alt Or Keys.F4
                ' Alt+F4 is routed through MeClose so the active text box's validation handlers
                ' are detached before the form closes.
                MeClose(CType(Controls("MeClose"), Galdenix.Button))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' F1 opens a help search whose term is the form caption with spaces replaced by
                ' plus signs.
                Dim str As String = "https://help.example/support/search/solutions?sortBy=relevance&term="
                Process.Start(str + Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim f As New ETL.Programador
                    ' Only runs when a debugger is attached; it writes the form name, twice and
                    ' comma separated, into the helper form's DDE control.
                    f.Controls("DDE").Text = Name & "," & Name & ","
                End If
        End Select
    End Sub
    Private Function FormAcessos() As Boolean
        Dim cAcesso As New QSQL.UserApl
        ' Looks up this form's rights for the application and the logged user and fills clsAcesso
        ' as a side effect; the form opens only when a row comes back and read permission is above
        ' zero.
        drAcesso = cAcesso.GetAcesso(APLcls.APLNr, Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function
#End Region
#Region "DefaultButtons"
    Private Sub ProdColaborador_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Access and selector checks run before any control lookup, so a refused user never
        ' triggers grid or table setup.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close() : Exit Sub
        End If
        If XESeletor(Me.Controls, Me.Name) = False Then Me.Close() : Exit Sub
        ' The grid is searched recursively because it may sit inside a container; InitGrid relies
        ' on this reference, so the lookup must stay ahead of it.
        dgDados = CType(Me.Controls.Find("dgdados", True).FirstOrDefault, MeGrid.Grid)
        AddHandler dgDados.DataError, AddressOf DG_DataError

        ' Only a Gravar value of exactly 1 enables the insert button; any other value leaves it
        ' disabled.
        Me.Controls("GradeIns").Enabled = If(clsAcesso.Gravar = 1, True, False)

        '-------------- Leituras Extras --------------
        InitGrid()
        '---------------------------------------------
        SetUSer()
    End Sub

    Private Function ShowBrowse(sender As Control) As Boolean
        ' The browse definition is the XML stored in the Tag of the GridStyle label.
        Dim xmlFind As New XElement(XElement.Parse(CStr(DirectCast(Controls("GridStyle"), Label).Tag)))

        Dim F As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        F.ShowBrowse(sender, xmlFind, Nothing)
        F.Dispose()

        ' Reads the sender's Tag again after the dialog closes, because the browse writes its
        ' result into it; only a choice attribute of "true" counts as a selection.
        Dim xml As New XElement(XElement.Parse(sender.Tag.ToString))
        Return xml.Element("Browse").Attribute("choice").Value = "true"
    End Function
    Private Sub DG_DblClick(dgr As DataGridViewRow)
        ' The grid's notify attribute lists the insert categories whose controls mirror grid
        ' columns; each matching control is filled from the cell with the same name.
        Dim keyNotyfy As String() = XETag.Attribute(dgr.DataGridView, "notify").Split(","c)
        Dim ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control)(), "insert", False, keyNotyfy).OrderBy(Function(X) X.TabIndex)
        For Each ctrl In ctrls
            If TypeOf ctrl Is Galdenix.Check Then
                ' Check boxes take the raw cell value, and other controls take the formatted text,
                ' so the grid's display format carries over to the inputs.
                DirectCast(ctrl, Galdenix.Check).Checked = CBool(dgr.Cells(ctrl.Name).Value)
            Else
                ctrl.Text = CStr(dgr.Cells(ctrl.Name).FormattedValue)
            End If
        Next
        ctrls.First.Focus()
    End Sub
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Cancelling stops grid data errors from being raised, so bad cell values do not interrupt
        ' the user.
        e.Cancel = True
    End Sub
#End Region
#Region "Transações do Form"
    Private Function EscColaborador(sender As TextBox) As Boolean
        PosColaboradorNr(Controls("ColaboradorNr"))
        Return True
    End Function
    Private Function ClearColaborador(sender As Control) As Boolean
        CancelInput(False)
        Return True
    End Function
    Private Function PosColaboradorNr(sender As Control) As Boolean
        ' Keeps the values of every text box sharing this control's relation, clears all text
        ' boxes, then restores the kept values, so only the collaborator's related fields survive
        ' the reset.
        Dim tRelation = XETag.Attribute(sender, "relation")
        Dim arrSource = (From T In Controls.OfType(Of TextBox)()
                         Where XETag.Attribute(T, "relation").Contains(tRelation)
                         Select T.Name, T.Text).ToArray
        OForm.Controls.ClearControls(Controls.OfType(Of TextBox)())
        For Each item In arrSource
            Controls(item.Name).Text = item.Text
        Next

        ' The rows come out ordered by product code, which matches the Codigo sort that InitGrid
        ' sets on the table's default view.
        Dim strSQL = "select PC.ProdutoNr,PD.Codigo,PD.Produto,PC.CodigoE,PC.CodigoEII from ProdColaborador PC inner join Produto PD on PD.ProdutoNr=PC.ProdutoNr
 where PC.ColaboradorNr=@ColaboradorNr order by PD.Codigo"
        dtDados.Rows.Clear()
        Using daProdutos As New SqlDataAdapter(strSQL, SQLConnect)
            ' The collaborator number is converted with CDec, so its text must already hold a
            ' valid number by the time this runs.
            daProdutos.SelectCommand.Parameters.Add(New SqlParameter("@ColaboradorNr", CDec(sender.Text)))
            daProdutos.Fill(dtDados)
        End Using
        Return True
    End Function
#End Region
#Region "Dados (DML)"
    Private Function InsertGrid(sender As Galdenix.Button) As Boolean
        Dim CodeError As (intErr As Integer, strMessage As String, strLogMessage As String) = (0, "", "")
        Cursor.Current = Cursors.WaitCursor
        ' Stamps the user number again before validating, because clearing the inputs since the
        ' load may have emptied that field.
        SetUSer()
        ' When validation fails it returns at once; the checks it calls have already shown their
        ' own messages.
        Select Case VDDataEntry()
            Case False : Return False
            Case Else
                CodeError = UpInsForm()
                If CodeError.strMessage <> "" Then MessageBox.Show(CodeError.strMessage, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                If CodeError.strLogMessage <> "" Then AGESaveLog(Me.Name & "-InsertGrid", CodeError.strMessage, CodeError.strLogMessage)
                ' The grid is updated only after a write that succeeded, which keeps the in-memory
                ' rows in step with the database.
                If CodeError.intErr > 0 Then PopGrid()
                Cursor.Current = Cursors.Default : Return True
        End Select
    End Function
    Private Function UpInsForm() As (intErr As Integer, strMessage As String, strLogMessage As String)
        Dim CodeError As (intErr As Integer, strMessage As String, strLogMessage As String) = (1, "", "")
        ' Takes the controls whose insert attribute is .tb-, .tb+ or .fk-; all of them become
        ' INSERT columns and parameters, and only the .tb+ ones are rewritten by the UPDATE.
        Dim ARRinsert As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control)(), "insert", False, {".tb-", ".tb+", ".fk-"})
        Dim ARRUpdate = (From x In ARRinsert Where XETag.Attribute(x, "insert") = ".tb+").ToList
        Dim aParameters As New List(Of SqlParameter)
        CtrlsParameters(ARRinsert, aParameters, False)
        Dim strSet As String = "UPDate ProdColaborador Set "
        Dim strWhere As String = " Where ColaboradorNr=@ColaboradorNr And ProdutoNr=@ProdutoNr"
        For Each ctl In ARRUpdate
            ' Each column name comes from XETag.AliasIns and the parameter from the control name;
            ' with two .tb+ controls A and B the clause ends as "aliasA=@A,aliasB=@B," and the
            ' trailing comma is trimmed on the next line.
            strSet += $"{XETag.AliasIns(ctl)}=@{ctl.Name},"
        Next
        strSet = strSet.TrimEnd(","c)
        Dim StrInto As String = "Insert Into ProdColaborador("
        Dim StrValues As String = ") Values("
        For Each ctl In ARRinsert
            StrInto += $"{XETag.AliasIns(ctl)},"
            StrValues += $"@{ctl.Name},"
        Next
        StrInto = StrInto.TrimEnd(","c)
        StrValues = StrValues.TrimEnd(","c) + ")"
        ARRinsert = Enumerable.Empty(Of Control)()

        ' One batch looks for an existing row with the same collaborator and product and sets @ret
        ' to it; a null @ret runs the INSERT, otherwise the UPDATE, and both sets of columns share
        ' the same parameter list.
        Dim strUpIns = $"Declare @ret as Decimal;{ControlChars.Cr} Select @ret=ProdutoNr From ProdColaborador Where ColaboradorNr=@ColaboradorNr And ProdutoNr=@ProdutoNr
 if @ret Is Null begin {StrInto + StrValues}{ControlChars.Cr} SELECT @@ROWCOUNT ret end{ControlChars.Cr} else begin {strSet + strWhere}{ControlChars.Cr} Select @@ROWCOUNT ret end"
        ' The transaction runs on the shared connection, which VDDataEntry has already checked
        ' through CheckConnect before this is reached.
        Using scb As SqlTransaction = SQLConnect.BeginTransaction
            Try
                Dim cmd As New SqlCommand With {
                    .CommandText = strUpIns,
                    .Connection = SQLConnect,
                    .Transaction = scb
                }
                Using cmd
                    cmd.Parameters.AddRange(aParameters.ToArray)
                    ' ExecuteNonQuery returns the number of rows the INSERT or UPDATE touched, so
                    ' zero is treated as a failed write and raised as a DataException.
                    CodeError.intErr = CType(cmd.ExecuteNonQuery(), Integer)
                    If CodeError.intErr = 0 Then
                        Throw New AGEClass.DataException("Não foi possível gravar Produto(s).")
                    End If
                End Using
                scb.Commit()
            Catch errorAge As AGEClass.DataException
                ' A DataException carries a message meant for the user, while any other exception
                ' gets a generic message and keeps its text only for the log; both paths roll back
                ' and set the count to zero.
                scb.Rollback() : CodeError.intErr = 0 : CodeError.strMessage = errorAge.Message
            Catch ex As Exception
                scb.Rollback() : CodeError.intErr = 0 : CodeError.strLogMessage = ex.Message
                CodeError.strMessage = "Não foi possível gravar Produto(s)."
            End Try
        End Using
        Return CodeError
    End Function
    Private Sub PopGrid()
        ' Uses .fk+ instead of the .fk- set used for the SQL, so the grid row gets the display
        ' fields such as Codigo, not the ones that are only written.
        Dim ctrls = (OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control)(), "insert", False, {".tb-", ".tb+", ".fk+"}))
        ' Looks up the row by the Codigo primary key; a new code adds a row, and a code already
        ' listed has its existing row overwritten in place.
        Dim drEach = dtDados.Rows.Find(New Object() {Me.Controls("Codigo").Text})
        If drEach Is Nothing Then
            drEach = dtDados.NewRow
            For Each ctl In ctrls
                drEach(ctl.Name) = XETag.DbValue(ctl)
            Next
            dtDados.Rows.Add(drEach)
        Else
            For Each ctl In ctrls
                drEach(ctl.Name) = XETag.DbValue(ctl)
            Next
        End If
        ' Clears only the controls in Codigo's relation group, so the collaborator stays selected
        ' for the next product entry.
        ClearRelation(Controls("Codigo"))
        Controls("Codigo").Focus()
    End Sub
    Private Sub ClearRelation(sender As TextBox)
        Dim XE As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim strRelation = XE.Attribute("relation").Value
        ' Only siblings inside the same parent container whose relation matches the sender's are
        ' cleared.
        Dim ctrls = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control)(), "relation", False, {strRelation})
        OForm.Controls.ClearControls(ctrls)
    End Sub
    Private Sub RemoveRow(dgr As DataGridViewRow)
        If clsAcesso.Excluir = 0 Then Exit Sub
        If CheckConnect() = False Then Exit Sub
        If MessageBox.Show("Confirma exclusão do(s) código(s)?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.None) = DialogResult.No Then Exit Sub
        ' Loads the chosen row into the input controls first, because the DELETE parameters are
        ' read from the ColaboradorNr and ProdutoNr text boxes.
        DG_DblClick(dgr)

        Dim strRemove As String = "Delete From ProdColaborador Where ColaboradorNr=@ColaboradorNr And ProdutoNr=@ProdutoNr"
        Dim aParameters As New List(Of SqlParameter) From {New SqlParameter("@ColaboradorNr", CDec(Me.Controls("ColaboradorNr").Text)),
            New SqlParameter("@ProdutoNr", CDec(Me.Controls("ProdutoNr").Text))}
        Dim arrQuerys As New ArrayList()
        Dim CodeError As (message As String, logmessage As String) = ("", "")
        ' The empty query list is passed in, and the delete goes through the shared DeleteRow
        ' helper with the two key parameters.
        CodeError = DeleteRow(arrQuerys, strRemove, aParameters)

        ' The table row is removed only when both messages are empty; any message leaves the grid
        ' untouched.
        If CodeError.message & CodeError.logmessage = "" Then
            Dim drEach = DirectCast(dgr.DataBoundItem, DataRowView).Row
            dtDados.Rows.Remove(drEach)
            ClearRelation(Me.Controls("Codigo"))
        Else
            If CodeError.logmessage <> "" Then AGESaveLog($"{Name}-RemoveRow", CodeError.logmessage, "")
        End If
        If CodeError.message <> "" Then
            MessageBox.Show(CodeError.message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Me.ActiveControl.Focus()
        End If
    End Sub
#End Region

#Region "Validações"
    Private Sub CancelInput(Optional focus As Boolean = True)
        '------- Anteciação do CheckExitForm
        Dim Cancelctrl As Control = CheckExitForm()
        Noticia.Clear()
        ext.LoadMoment(Me, True)
        dtDados.Rows.Clear()
        If Cancelctrl IsNot Nothing Then RestoreTextValidating(CType(Cancelctrl, TextBox))

        If focus Then
            ' Focus goes to the last visible, enabled text box that is a tab stop, in the order of
            ' the Controls collection.
            Controls.OfType(Of TextBox).Where(Function(c) c.Visible And c.Enabled And c.TabStop).LastOrDefault.Focus()
        End If
    End Sub
    Private Function CheckExitForm() As Control
        ' Returns the text box it detached so the caller can reattach its handlers; for any other
        ' control nothing is detached and Nothing is returned.
        If Me.ActiveControl Is Nothing Then Return Nothing
        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf TextValidated
                Return Me.ActiveControl
            Case Else : Return Nothing
        End Select
    End Function
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf TextValidating
        AddHandler sender.Validated, AddressOf TextValidated
    End Sub

    Private Sub InitGrid()
        ' Grid columns come from the same notify categories as DG_DblClick, ordered by TabIndex,
        ' so the column order follows the input order.
        Dim keyNotyfy As String() = XETag.Attribute(dgDados, "notify").Split(","c)
        Dim ARRinsert = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control)(), "insert", False, keyNotyfy)
        Dim ctrls = (From X In ARRinsert Order By X.TabIndex)

        dtDados = New DataTable
        dtDados = ControlsCreateTable(ctrls)
        dtDados.DefaultView.Sort = "Codigo"
        ' The Codigo primary key is what PopGrid's Rows.Find searches on, so the table must
        ' contain a Codigo column.
        dtDados.PrimaryKey = {dtDados.Columns("Codigo")}

        With dgDados
            .DataSource = dtDados
            .EditMode = DataGridViewEditMode.EditProgrammatically
            For Each ctrl In ctrls
                Dim celHeader = XETag.AliasIns(ctrl)
                .Columns(celHeader).Visible = ctrl.Visible
                .Columns(celHeader).DefaultCellStyle.Format = XETag.Attribute(ctrl, "format")
                .Columns(celHeader).DefaultCellStyle.Alignment = CInt(XETag.Attribute(ctrl, "cola"))
                ' Each column is as wide as its input control plus the colw attribute; Val treats
                ' an empty attribute as 0, so a 120-pixel control with colw "30" gives 150.
                .Columns(celHeader).Width = ctrl.Width + Val(XETag.Attribute(ctrl, "colw"))
            Next
        End With
        Dim coltxt As DataGridViewColumn = dgDados.VisibleColumns.LastOrDefault
        ' The last visible column takes up whatever width the other columns leave free.
        coltxt.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub
    Private Function VDActiveControl() As Boolean
        Dim switch As Boolean = True
        ' Select Case True runs the first case that holds; with no active control, or an active
        ' button, the result stays True.
        Select Case True
            Case Me.ActiveControl Is Nothing
            Case Me.ActiveControl.GetType Is GetType(TextBox)
                switch = OForm.Funcs.VDActiveControl(CType(Me.ActiveControl, TextBox))
                If switch Then
                    Noticia.SetError(Me.ActiveControl, "")
                Else
                    ' On failure the control's text is reset to the value stored in its tag
                    ' attribute of the same name.
                    Me.ActiveControl.Text = XETag.Attribute(Me.ActiveControl, "tag")
                End If
            Case Me.ActiveControl.GetType Is GetType(Button)
        End Select
        Return switch
    End Function
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        ' From the controls that XETag.ControlsEntry returns, keeps the first one that still
        ' carries an ErrorProvider message; that message is shown under the control's caption.
        Dim ctrlEx = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control),
                                         {"TextBox", "Label"},
                                         "nullvalue", {"0"}, "[").
            Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault

        Dim nEx As Boolean = ctrlEx IsNot Nothing
        If nEx And showmsg Then
            MessageBox.Show(Noticia.GetError(ctrlEx), XETag.Caption(ctrlEx), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf ctrlEx Is TextBox Then FocusControl(ctrlEx)
        End If
        Return nEx
    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        Dim strError = XETag.Attribute(sender, "error")
        ' Adds the defaults so two numbers are always present: an empty error attribute gives
        ' "3,2", meaning alignment 3 and padding 2, while "1,5" gives "1,5,3,2" and only the first
        ' two values, 1 and 5, are used.
        strError += ",3,2"
        Dim ErrorAlign() As String = strError.TrimStart(","c).Split(","c)
        Noticia.SetIconAlignment(sender, CType(Convert.ToInt32(ErrorAlign(0)), ErrorIconAlignment))
        Noticia.SetIconPadding(sender, Convert.ToInt32(ErrorAlign(1)))
        Noticia.SetError(sender, CStr(msg))
    End Sub
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    Private Sub FocusControl(sender As Control)
        Select Case True
            ' A hidden or disabled control cannot take focus directly, so that case is passed to
            ' SetFocusFound.
            Case sender.Visible And sender.Enabled
                sender.Focus()
            Case Else
                SetFocusFound(sender)
        End Select
    End Sub
    Private Function ExistNullValue() As Boolean
        Dim ex As Boolean = False
        ' Finds the first text box whose nullvalue attribute is "0" and whose text is empty,
        ' meaning a required field that was left blank.
        Dim ctrlEx = CType(OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox),
                                   "nullvalue", True, {"0"}).
            Where(Function(X) X.Text = "").FirstOrDefault(), TextBox)
        ex = ctrlEx IsNot Nothing
        If ex Then
            MessageBox.Show("Necessário informar.", XETag.Caption(ctrlEx), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(ctrlEx)
        End If
        Return ex
    End Function
    Private Function VDDataEntry() As Boolean
        Dim switch As Boolean = False
        ' The checks run in order and stop at the first failure: connection, then active-control
        ' validation, then required fields, then pending error messages.
        Select Case True
            Case CheckConnect() = False
            Case VDActiveControl() = False
            Case ExistNullValue() = True
            Case ExistNoticia(True) = True
            Case Else
                switch = True
        End Select
        Return switch
    End Function
    Private Sub SetUSer()
        For Each ctrlName In {"UsuarioNr"}
            ' The user number is written both as the control's text and as its defaultvalue
            ' attribute.
            XETag.SetAttribute(Me.Controls(ctrlName), "defaultvalue", keyUserNr.ToString)
            Me.Controls(ctrlName).Text = keyUserNr.ToString
        Next
    End Sub
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            ' Detaching validation handlers is best effort; any error is ignored so the form still
            ' closes.
            CheckExitForm()
        Catch ex As Exception
        End Try
        Me.Close()
        Return True
    End Function
#End Region
#End Region

#Region "LbTransparent"
    Private Sub ProdColaborador_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this form's window handle through the MDI parent's DDE control each time the
        ' form becomes active.
        AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub
#End Region

#Region "Form Close"
    Private Sub ProdColaborador_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Closing removes this form's query registration, clears the error marks and resets the
        ' menu button flags set on activation, before the form is disposed and ExitForm is called.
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
