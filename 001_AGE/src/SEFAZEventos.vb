''' <summary>
''' Maintains the SEFAZEventos table: each event has a Codigo, a Descricao and an Acao code that is
''' shown through its TableList description. At load, SetComps reads the "fmsefazeventos" XML
''' definition, and the field whose TabIndex is N is described by XML child N-1. It then loads every
''' event into dtGrade, which is bound to FGrade. Text boxes are wired to shared AGE.Aplicacao
''' focus, validation and keyboard routines. A browse grid, fgBrowse, fills a field, and
''' vtControlCall(0) records which field opened it. cmdIns saves by trying an UPDATE and then an
''' INSERT, grid Delete removes a row, and F3 clears the input fields.
''' </summary>
Public Class SEFAZEventos
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    Private vtControlCall() As String = {"", "", ""}

    Private nLastCol As Integer = 0
    Private nLastWidth As Integer = 0

    Private xmlForm As Xml.XmlElement
    Private dtGrade As DataTable

    Private clsAcesso As AGEClass.Acessocls
    Private clsKeyb As New AGEForms.KeyBoard
    Private clsCtrls As New AGEForms.FormControls
    Private clsForm As New AGEForms.AGEForm
    Private clsSql As New QSQL.AGEDelete

    Private clsAcao As New List(Of AGEClass.NFEventoAcao)

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim ncp As CreateParams = MyBase.CreateParams
            ' Adds an extended window style bit to the parameters Windows uses when it creates
            ' this form's handle.
            ncp.ExStyle = (ncp.ExStyle Or &H2000000)
            Return ncp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Mula.key is shared state reset on every key; the branches below set it to Tab or Enter
        ' so other code can tell how focus moved.
        AGEDeclares.Mula.key = 0
        Dim objCtrl As Control

        Select Case True
            ' Modifier keys add high bits to keyData, so only unmodified F2 to F9 match here; F1
            ' and F10 fall through. All of them are swallowed, but TeclasAcao acts only on F3.
            Case ((keyData > Keys.F1) And (keyData < Keys.F10))
                TeclasAcao(keyData)
                Return True

            Case ((keyData = Keys.Delete) Or (keyData = Keys.Back))
                Return MyBase.ProcessCmdKey(msg, keyData)

            ' LButton Or Back has the same value as Keys.Tab, so this case is Shift+Tab.
            Case (keyData = (Keys.LButton Or Keys.Back Or Keys.Shift))
                AGEDeclares.Mula.key = Keys.Tab
                Return MyBase.ProcessCmdKey(msg, keyData)

            Case Else
                objCtrl = Control.FromHandle(msg.HWnd)

                Select Case objCtrl.GetType
                    Case GetType(TextBox)
                        Dim posso As Boolean
                        Dim Current As TextBox = objCtrl
                        Select Case keyData
                            Case Keys.Tab, Keys.Enter
                                ' In a single-line box, Tab and Enter both move forward in tab
                                ' order. Multiline boxes fall through to default processing so
                                ' Enter can add a line.
                                If Current.Multiline = False Then
                                    AGEDeclares.Mula.key = Keys.Enter
                                    objCtrl.Parent.SelectNextControl(Current, True, True, False, True)
                                    Return True
                                End If

                            Case Keys.Down
                                ' The XML child at TabIndex-1 describes this box, and a non-empty
                                ' brwcodigo means Down opens its browse list.
                                If xmlForm.ChildNodes.Item(Current.TabIndex - 1).Attributes("brwcodigo").InnerText <> "" Then
                                    Call ClickDown(Current)
                                Else
                                    Return MyBase.ProcessCmdKey(msg, keyData)
                                End If

                            Case Else
                                ' KeybTextBox decides from the key and the field's XML node
                                ' whether the key may reach the box; False consumes it.
                                posso = AGE.Aplicacao.KeybTextBox(Current, New KeyEventArgs(keyData), xmlForm.ChildNodes.Item(Current.TabIndex - 1))
                                Return If(posso, MyBase.ProcessCmdKey(msg, keyData), True)
                        End Select
                    Case GetType(CheckBox)
                        If keyData = Keys.Enter Then
                            objCtrl.Parent.SelectNextControl(objCtrl, True, True, False, True)
                            Return True
                        End If

                End Select

                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()

        End Select
    End Sub

    Private Sub TextFocusGot(ByVal sender As Object, ByVal e As EventArgs)
        Dim CTRL As TextBox = sender
        AGE.Aplicacao.CtrlFocusGot(CTRL, e, LineFocus, xmlForm.ChildNodes.Item(CTRL.TabIndex - 1))
    End Sub

    Private Sub TextFocusLost(Sender As Object, e As EventArgs)
        Me.LineFocus.Visible = False

        Dim CTRL As TextBox = Sender
        AGE.Aplicacao.CtrlFocusLost(CTRL, xmlForm.ChildNodes.Item(CTRL.TabIndex - 1))
    End Sub

    Private Sub ValidControl(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Cancelling keeps focus in the box while TextBoxValidating rejects its value; the
        ' "get"/"getcodigo" attribute names tell it where to fetch related data.
        e.Cancel = AGE.Aplicacao.TextBoxValidating(sender, xmlForm.ChildNodes.Item(CType(sender, TextBox).TabIndex - 1), "get", "getcodigo") = False
    End Sub

    Private Sub ClickBrowse(Sender As Label, e As EventArgs)
        ' Browse labels are named "bw" plus the text box name (see Load), so stripping two
        ' characters gives the box; for example "bwAcao" gives "Acao".
        Dim Ctrl As TextBox = Me.Controls.Item(Sender.Name.ToString.Substring(2, Sender.Name.ToString.Length - 2))
        ClickDown(Ctrl)
    End Sub

    Private Sub ClickDown(ByVal sender As TextBox)
        ' The grid's Enter, Escape and LostFocus handlers use this name to find the box to return
        ' to.
        Me.vtControlCall(0) = sender.Name
        Dim Node As Xml.XmlNode = xmlForm.ChildNodes.Item(sender.TabIndex - 1)

        ' Puts the browse grid right after the calling box in tab order.
        Me.fgBrowse.TabIndex = sender.TabIndex + 1

        ' Detached while the browse opens so TextFocusLost does not run for this box, and
        ' reattached afterwards.
        RemoveHandler sender.Leave, AddressOf TextFocusLost
        Select Case sender.Name.ToLower
            Case "dacao"
                ' The action list is built once from the node's data and cached in clsAcao for
                ' later browses.
                If clsAcao.Count = 0 Then clsAcao = AGE.Aplicacao.DIMDTtoList(Of AGEClass.NFEventoAcao)(Node)

                fgBrowse.DataSource = clsAcao
                AGE.Aplicacao.ShowListBrowse(sender.Text, Node, fgBrowse)

            Case Else
                AGE.Aplicacao.ShowBrowse(fgBrowse, sender, Node, "browse", "brwcodigo", "")
        End Select
        AddHandler sender.Leave, AddressOf TextFocusLost
    End Sub

    Private Function CancelInput() As Integer
        ' Focus goes to Codigo before clearing, so input restarts at the first field.
        Me.Controls.Item("Codigo").Focus()

        ClearForm(Me.Controls.Item("Codigo"), cmdIns)
        Return 1
    End Function

    Private Sub ClearForm(sender As Control, senderx As Control)
        Dim nIniTab = sender.TabIndex
        Dim nEndTab = senderx.TabIndex

        ' Selects controls whose TabIndex lies between both controls, inclusive, leaving out
        ' grids, in tab order; for example Codigo at 1 and cmdIns at 5 give the controls with tab
        ' indexes 1 to 5.
        Dim Ctrls = Me.Controls.OfType(Of Control).ToList.Where(Function(Ctr) Ctr.TabIndex >= nIniTab And Ctr.TabIndex <= nEndTab And
                                                (Not TypeOf Ctr Is DataGridView)).OrderBy(Function(Ctr) Ctr.TabIndex)

        clsCtrls.ClearControls(Ctrls)
    End Sub

    Private Sub SEFAZEventos_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        Dim hwnd = tbForms.Rows.Item(0).Item(0)

        ' Writes this form's handle number, as text, into the title of the window whose handle is
        ' in the first row of tbForms.
        AGEDeclares.SetWindowText(hwnd, CStr(CInt(Me.Handle)))

        ' Access rights are read once per form instance; saving is enabled only when Gravar is
        ' non-zero.
        If clsAcesso Is Nothing Then
            Dim GetAcess As New QSQL.UserApl
            Call GetAcess.GetRotina(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, clsAcesso)
            cmdIns.Enabled = clsAcesso.Gravar <> 0
        End If

        AGE.Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub SEFAZEventos_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Acts only for user number -1000 and only when Mula.prgActive is 0.
        If EPC.UserNr = -1000 Then
            If Mula.prgActive = 0 Then
                Programador.DDE.Text = "fmsefazeventos," & Me.Name & ","
            End If
        End If
    End Sub

    Private Sub SEFAZEventos_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Unbinds the browse grid and drops references so the closed form holds no data.
        fgBrowse.DataSource = Nothing
        Me.BackgroundImage = Nothing
        AGE.Aplicacao.ExitForm(Me.Handle.ToInt32)

        clsAcesso = Nothing
        clsKeyb = Nothing
        clsCtrls = Nothing
        clsForm = Nothing
        clsSql = Nothing
        clsAcao = Nothing
        xmlForm = Nothing
        dtGrade = Nothing
    End Sub

    Private Sub SEFAZEventos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Records this form's handle in tbForms, which the Activated handler reads.
        AGEDeclares.tbForms.Rows.Add(Me.Handle)
        Dim ctrlw As Control
        Dim Row As Xml.XmlNode
        Dim clsEvt As AGEClass.AGESefazEvento

        Try
            ' Mula.Var may carry an event as JSON; if it does not parse, clsEvt stays Nothing and
            ' the form opens empty.
            clsEvt = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AGEClass.AGESefazEvento)(Mula.Var.ToString)
        Catch ex As Exception
            clsEvt = Nothing
            ex = Nothing
        Finally
            ' Cleared in every case so the payload is not read again by another form.
            AGEDeclares.Mula.Var = ""
        End Try

        If SetComps() = False Then
            Me.Close()
        Else
            ' Centres the form in mdiRect; for example a width of 1000 and a form width of 600
            ' give X = 200.
            Me.Location = New Point(CInt((mdiRect.Width - Me.Width) / 2), CInt((mdiRect.Height - Me.Height) / 2))
            Me.lbClose.Location = New Point(Me.Width - lbClose.Width - 1, 3)
            Me.lbCaption.Location = New Point(2, 3)
            Me.lbCaption.Size = New Point(Me.lbClose.Left - 2, Me.lbClose.Height - 1)

            ' Each XML row names its control in "datafield"; text boxes get the focus, leave and
            ' validating handlers, and other controls get only clsCtrls.CtrlFocus.
            For Each Row In xmlForm
                ctrlw = Me.Controls(Row.Attributes("datafield").Value)
                Select Case ctrlw.GetType
                    Case GetType(TextBox)
                        AddHandler ctrlw.Enter, AddressOf TextFocusGot
                        AddHandler ctrlw.Leave, AddressOf TextFocusLost
                        AddHandler ctrlw.Validating, AddressOf ValidControl

                        If Row.Attributes("browse").InnerText <> "" Then
                            AddHandler Me.Controls.Item("bw" & ctrlw.Name).Click, AddressOf ClickBrowse
                        End If
                    Case Else
                        AddHandler ctrlw.Enter, AddressOf clsCtrls.CtrlFocus
                End Select
            Next
            Me.lbCaption.SendToBack()

            ' Prefills Codigo and Descricao when the form was opened with an event.
            If Not clsEvt Is Nothing Then
                Me.Controls.Item("Codigo").Text = clsEvt.Codigo
                Me.Controls.Item("Descricao").Text = clsEvt.Mensagem
                clsEvt = Nothing
            End If
        End If
    End Sub

    Private Function UPDateForm() As Integer
        ' Columns to write are rows marked insert='sefazeventos' or 'sefazeventos.key'; the key
        ' rows alone form the WHERE clause.
        Dim vColInsert As List(Of Xml.XmlNode) = xmlForm.SelectNodes("//row[@insert='sefazeventos' or @insert='sefazeventos.key']").Cast(Of Xml.XmlNode).ToList
        Dim nRows As Integer = 0
        Dim Sql() As String
        Dim fsql As String

        If VDUPDate(vColInsert) = False Then Return nRows
        Dim vColWhere As List(Of Xml.XmlNode) = xmlForm.SelectNodes("//row[@insert='sefazeventos.key']").Cast(Of Xml.XmlNode).ToList

        Using sqlTrans As SqlClient.SqlTransaction = Global.ETL.Global.SQLConnect.BeginTransaction

            ' Tries an UPDATE first. If it changes no row, the record is new and the same columns
            ' are INSERTed within the same transaction.
            Sql = AUTIOSQL.FormSqlUpdate(Me, vColInsert, vColWhere, 0)

            fsql = "UPDate SefazEventos Set " & Sql(0) & " where " & Sql(1)
            nRows = DGCodes.moInsertSql(fsql, sqlTrans, Nothing)

            If nRows = 0 Then
                Sql = AUTIOSQL.FormSqlInsert(Me, vColInsert, 0)
                fsql = "Insert Into SefazEventos(" & Sql(0).ToString & ") Values(" & Sql(1).ToString & ")"
                nRows = DGCodes.moInsertSql(fsql, sqlTrans, Nothing)
            End If

            ' Commits only if a row was written; then the grid is updated and the input fields are
            ' cleared. On failure, any message left in Mula.Var is shown instead of the default.
            If nRows > 0 Then
                sqlTrans.Commit()
                PosUPDate()
                ClearForm(Me.Controls.Item("Codigo"), cmdIns)
            Else
                sqlTrans.Rollback()
                MessageBox.Show(IIf(AGEDeclares.Mula.Var <> "", AGEDeclares.Mula.Var, "Não foi possível gravar Evento."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If

            Me.Controls.Item("Codigo").Focus()
            sqlTrans.Dispose()
        End Using
        AGEDeclares.Mula.Var = ""
        Return nRows
    End Function

    Private Function VDUPDate(Nodes As List(Of Xml.XmlNode)) As Boolean
        Dim nRet As Boolean = True
        ' Sucesso is set to True before focus moves to the grid. That focus change runs the
        ' current box's Validating handler first, and the first case then checks whether Sucesso
        ' was cleared in the meantime.
        AGEDeclares.Mula.Sucesso = True
        FGrade.Focus()

        Select Case True
            Case AGEDeclares.Mula.Sucesso = False
                nRet = False

            Case AUTIOSQL.CheckBDConect() = False
                nRet = False

            Case Else
                Dim ctrlFocus As String
                ' VDUPDateForm returns the name of the first field that fails, or "" when every
                ' field passes.
                ctrlFocus = AGE.Aplicacao.VDUPDateForm(Me, Nodes)
                If ctrlFocus <> "" Then
                    If Not Me.Controls.Item(ctrlFocus).Enabled Or Not Me.Controls.Item(ctrlFocus).Visible Then
                        ' A disabled or hidden field cannot take focus, so its XML "focusfound"
                        ' attribute names the control to focus instead.
                        ctrlFocus = xmlForm.ChildNodes.Item(Me.Controls.Item(ctrlFocus).TabIndex - 1).Attributes("focusfound").InnerText
                    End If
                    Me.Controls.Item(ctrlFocus).Focus()
                    nRet = False
                End If
        End Select

        Return nRet
    End Function

    Private Sub PosUPDate()
        ' Builds the saved values into a new row and finds any existing row through the Codigo
        ' primary key set in SetComps. A new code adds the row; an existing one is overwritten in
        ' place.
        Dim rwCurr As DataRow = dtGrade.NewRow
        clsForm.CtrlsDR(Me.Controls, rwCurr)
        Dim rwFind = dtGrade.Rows.Find(New Object() {Me.Controls.Item("Codigo").Text})
        If rwFind Is Nothing Then
            dtGrade.Rows.Add(rwCurr.ItemArray)
        Else
            AGE.Aplicacao.dtrowTodtrow(rwCurr, rwFind, True)
        End If
        rwFind = Nothing
        dtGrade.DefaultView.Sort = "Codigo"
    End Sub

    Private Sub ResetLastCol(nCol As Integer)
        With FGrade
            Dim vsb = .Controls.OfType(Of VScrollBar).SingleOrDefault
            ' In VB, CInt(True) is -1, so a visible scrollbar narrows the column. For example, a
            ' width of 200 with a 17-pixel scrollbar gives 183, or 200 when the scrollbar is
            ' hidden.
            .Columns.Item(nCol).Width = nLastWidth + (vsb.Width * CInt(vsb.Visible))
        End With
    End Sub

    Private Function SetComps() As Boolean
        If AUTIOSQL.CheckBDConect = False Then Return False
        xmlForm = DGCodes.OpenXMLElement("fmsefazeventos")
        Dim Sucesso As Boolean = xmlForm IsNot Nothing

        If Sucesso = False Then
            MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML",
                            MessageBoxButtons.OK, MessageBoxIcon.None)
        Else
            ' Keeps the browse grid's designed height in its Tag.
            fgBrowse.Tag = fgBrowse.Height

            'Set Form
            AGE.Aplicacao.XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
            AGE.Aplicacao.GradeStyle(fgBrowse, "Green")
            AGE.Aplicacao.GradeStyle(FGrade, "Green")

            'Set Grade
            DGCodes.XDGChangeFormatSource(FGrade, xmlForm.SelectNodes("//row[@relation='sefazeventos']"), 0, 1, 0, 1, 1, 0, 1)
            With FGrade
                .Rows.Clear()
                .Rows.Add(15)
            End With
            nLastCol = FGrade.Columns.Item("Acao").Index
            Dim nIndex As Integer = Me.Controls.Item("Acao").TabIndex - 1

            ' The Acao column's width comes from the "notifybw" attribute of the Acao field's XML
            ' node.
            nLastWidth = xmlForm.ChildNodes.Item(nIndex).Attributes("notifybw").Value
            Dim sSql As String

            ' The inner join with TableList (Nome='NFEventoAcao') shows the action's description
            ' as Acao and keeps the numeric code as AcaoNr. Events whose code has no TableList
            ' entry are not listed.
            sSql = "Select EV.codigo,EV.Descricao,TL.Descricao Acao,EV.Acao AcaoNr " & _
                    "From SEFAZEventos EV,TableList TL where TL.codigo=EV.Acao And TL.Nome='NFEventoAcao' " & _
                    "order by EV.codigo"
            dtGrade = AUTIOSQL.RetDataTable(sSql, Nothing, Nothing, 1, True, False)

            ' Codigo is made the primary key so that PosUPDate can use Rows.Find.
            dtGrade.PrimaryKey = New DataColumn(0) {dtGrade.Columns.Item("Codigo")}
            FGrade.DataSource = dtGrade

            DGCodes.XDGChangeFormatSource(FGrade, xmlForm.SelectNodes("//row[@relation='sefazeventos']"), 0, 1, 0, 0, 1, 0, 1)

            ResetLastCol(nLastCol)
        End If
        Return Sucesso
    End Function

    Private Sub DeleteForm()
        If Me.Controls.Item("Codigo").Text <> "" Then
            If MessageBox.Show("Deseja realmente excluir o Evento?", "Exclusão", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                Cursor.Current = Cursors.WaitCursor

                Dim Codigo As String = Me.Controls.Item("Codigo").Text
                Dim nDel As Integer
                ' TBDelete must return a positive count before the row is deleted; single quotes
                ' in the code are doubled for the SQL literal.
                nDel = clsSql.TBDelete(Me, "SEFAZEventos", "Delete", Codigo)

                If nDel > 0 Then
                    Dim Sql As String = "Delete From SEFAZEventos Where Codigo='" & Me.Controls.Item("Codigo").Text.Replace("'", "''") & "'"
                    Dim nRow As Integer = DGCodes.moInsertSql(Sql, Nothing, Nothing)

                    If nRow > 0 Then
                        Dim nrRow As Integer
                        Dim xRow As Integer

                        ' The grid may be sorted, so the current grid row is mapped through its
                        ' DataRowView to its index in the table. FGrade_KeyDown loads that row
                        ' into the fields first, so it matches Codigo.
                        nrRow = FGrade.CurrentRow.Index
                        xRow = CType(FGrade.DataSource, DataTable).Rows.IndexOf(CType(FGrade.Rows.Item(nrRow).DataBoundItem, DataRowView).Row)

                        dtGrade.Rows.Item(xRow).Delete()
                        ' AcceptChanges removes the deleted row from the table at once.
                        dtGrade.AcceptChanges()

                        ResetLastCol(nLastCol)
                    End If
                End If
                ' Runs after any confirmed delete, whether or not it succeeded.
                CancelInput()
                Cursor.Current = Cursors.Default
            End If
        End If
    End Sub

    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        AGE.Aplicacao.GradeCellEnter(sender, e)
    End Sub

    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        AGE.Aplicacao.GradeCellLeave(sender, e)
    End Sub

    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        AGE.Aplicacao.GradeCellPainting(sender, e)
    End Sub

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click is handled the same way as pressing Enter.
        fgBrowse_KeyDown(sender, New KeyEventArgs(Keys.Return))
    End Sub

    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
        Dim nRet As Integer = 0

        Select Case e.KeyCode

            Case Keys.Enter
                ' Copies the chosen row into the form's fields. vtControlCall(0) is then cleared
                ' so the LostFocus handler does not restore the old text.
                DGCodes.DGRowToControls(Me, fgBrowse.CurrentRow)
                Dim CtrlTo As TextBox = Me.Controls.Item(vtControlCall(0))
                Dim Node As Xml.XmlNode = xmlForm.ChildNodes.Item(CtrlTo.TabIndex - 1)
                vtControlCall(0) = ""
                ' Validation is detached while DGExitBrowseForm returns to the field, so it does
                ' not fire during that step, and is reattached at the end.
                RemoveHandler CtrlTo.Validating, AddressOf Me.ValidControl
                DGCodes.DGExitBrowseForm(CtrlTo, Node)

                If Node.Attributes("focusnfoundbw").InnerText.ToString.ToLower = "get" Then
                    Dim CtrlGet As TextBox

                    ' When the node has no "get" attribute, the related data is fetched through
                    ' the control named by "getcodigo".
                    If Node.Attributes("get").InnerText = "" Then
                        CtrlGet = Me.Controls.Item(Node.Attributes("getcodigo").InnerText)
                    Else
                        CtrlGet = CtrlTo
                    End If
                    AGE.Aplicacao.XmlGetControls(CtrlGet, xmlForm.ChildNodes.Item(CtrlGet.TabIndex - 1), 1, Nothing, "get", "getcodigo")
                End If
                AddHandler CtrlTo.Validating, AddressOf Me.ValidControl

            Case Keys.Escape
                Select Case vtControlCall(0) <> ""
                    Case True
                        Dim CtrlTo As TextBox = Me.Controls.Item(vtControlCall(0))
                        vtControlCall(0) = ""
                        ' Escape restores the text held in the box's Tag and returns focus to it.
                        ' Without a calling box, focus simply moves on.
                        CtrlTo.Text = CtrlTo.Tag
                        CtrlTo.Focus()
                    Case Else
                        fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                End Select
            Case Else
                DGCodes.DGFindKey(fgBrowse, e)
        End Select
    End Sub

    Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus
        ' A name still recorded here means the browse closed without Enter, so the box's earlier
        ' text is restored from its Tag.
        If vtControlCall(0) <> "" Then
            Dim CtrlTo As TextBox = Me.Controls.Item(vtControlCall(0))
            CtrlTo.Text = CtrlTo.Tag
        End If
        fgBrowse.DataSource = Nothing
        fgBrowse.Visible = False
        ' Resets all three slots so the next browse starts clean.
        vtControlCall = {"", "", ""}
    End Sub

    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        AGE.Aplicacao.GradeCellEnter(sender, e)
    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        AGE.Aplicacao.GradeCellLeave(sender, e)
    End Sub

    Private Sub FGrade_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles FGrade.CellPainting
        AGE.Aplicacao.GradeCellPainting(sender, e)
    End Sub

    Private Sub FGrade_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellDoubleClick
        ' Loads the current grid row into the fields for editing.
        DGCodes.XDGGradeToControls(Me, FGrade, FGrade.CurrentRow.Index)
        Me.Controls.Item("Descricao").Focus()
    End Sub

    Private Sub FGrade_KeyDown(sender As Object, e As KeyEventArgs) Handles FGrade.KeyDown
        If FGrade.CurrentCell Is Nothing Then Exit Sub
        ' Delete works only when Excluir is 1. The loader ignores its arguments, so Nothing is
        ' passed.
        If (e.KeyCode = Keys.Delete And clsAcesso.Excluir = 1) Then
            FGrade_CellDoubleClick(Nothing, Nothing)
            DeleteForm()
        ElseIf e.KeyCode = Keys.Enter Then
            FGrade_CellDoubleClick(FGrade, New DataGridViewCellEventArgs(FGrade.CurrentCell.ColumnIndex, FGrade.CurrentCell.RowIndex))
            ' Stops the grid from also moving to the next row on Enter.
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub lbCaption_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the negated press point, so the label's click spot stays under the cursor. For
        ' example, a press at (30,10) with the mouse at (500,300) puts the form at (470,290).
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseMove
        If (isMouseDown) Then
            Dim mousePos As Point
            mousePos = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf (Me.ActiveControl) Is TextBox Then
            ' Detached so that closing the form does not run this box's focus-lost or validation
            ' handlers, which could cancel the close.
            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl
        End If
        Me.Close()
    End Sub

    Private Sub cmdIns_Click(sender As Object, e As EventArgs) Handles cmdIns.Click
        Call UPDateForm()
    End Sub

End Class
