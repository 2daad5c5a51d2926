Imports AGE.AGEForms
Imports System.Xml
Imports System.ComponentModel
Imports System.Reflection

Public Class UNFiscal
    Private boPaint As Boolean = False
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    Private nLastCol As Integer = 0
    Private nLastWidth As Integer = 0
    Private xmlForm As XmlElement
    Private dtGrade As DataTable
    Private clsForm As New AGEForm
    Private clsXML As New XMLForm
    Private clsKeyb As New KeyBoard
    Private clsCtrls As New FormControls
    Private drAcesso As DataRow
    Private clsAcesso As New AGEClass.Acessocls

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' Adds the well-known Win32 extended style WS_EX_COMPOSITED, so Windows paints the
            ' whole form and its children double-buffered, which reduces flicker when the grid and
            ' labels redraw.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Every keystroke passes through here before the focused control sees it. Returning True
    ''' consumes the key, and returning the base result lets normal processing continue. Mula.key is
    ''' reset first and then set to record which navigation key moved the focus.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Mula.key = 0

        Dim xctrl As Control

        Select Case True
            ' Verifica as teclas de função de acesso rápido
            Case keyData >= Keys.F1 And keyData < Keys.F10
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Delete Or keyData = Keys.Back ' Se o usuário apertar o KEY_DELETE não deixa apagar
                Return MyBase.ProcessCmdKey(msg, keyData)
            ' Keys.Back (8) Or Keys.LButton (1) gives 9, which is Keys.Tab, so this case matches
            ' Shift+Tab.
            Case keyData = (Keys.Back Or Keys.Shift Or Keys.LButton) ' Shift+Tab
                Mula.key = Keys.Tab
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        ' Se não for teclas de função então tenta capturar o controle para ver se pode tratar o código
        xctrl = Control.FromHandle(msg.HWnd)
        ' Handling depends on the type of the focused control. TextBoxes, grid editing cells and
        ' CheckBoxes get special handling; any other control falls through to the base handler.
        Select Case xctrl.GetType
            Case GetType(TextBox)
                With CType(xctrl, TextBox)
                    Select Case keyData
                        Case Keys.Tab, Keys.Return
                            ' Tab or Enter in a single-line TextBox moves to the next control in
                            ' tab order. Multiline boxes keep Enter for new lines.
                            If Not .Multiline Then
                                Mula.key = Keys.Enter
                                xctrl.Parent.SelectNextControl(xctrl, True, True, False, True)
                                Return True
                            End If
                        Case Keys.Down
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        Case Else
                            ' Each control's TabIndex is 1-based and matches the position of its
                            ' row node in xmlForm. For example, TabIndex 3 reads ChildNodes(2).
                            ' KeybTextBox returning True lets the key continue to the base
                            ' handler; False consumes it.
                            Dim boBrowse As Boolean = KeybTextBox(CType(xctrl, TextBox), New KeyEventArgs(keyData), xmlForm.ChildNodes(.TabIndex - 1)) ' Tratamento dentro do Textbox, deve tratar os eventos keydown
                            Return If(boBrowse, MyBase.ProcessCmdKey(msg, keyData), True)
                    End Select
                End With
            Case GetType(DataGridViewTextBoxEditingControl)
                ' Sucesso is set to True before the grid handler runs. If it is still True
                ' afterwards, the key counts as handled and is consumed.
                Mula.Sucesso = True
                Select Case CType(xctrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.Name.ToLower
                    Case "fgrade"
                        FGrade_KeyDown(FGrade, New KeyEventArgs(keyData))
                    Case Else
                        Return MyBase.ProcessCmdKey(msg, keyData)
                End Select
                Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
            Case GetType(CheckBox)
                If keyData = Keys.Enter Then
                    xctrl.Parent.SelectNextControl(xctrl, True, True, False, True)
                    Return True
                End If
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(ByVal Tecla As Keys)
        ' Ações possiveis na aplicação
        Select Case Tecla
            Case Keys.F1 ' Em todos os formularios, vai servir para HELP do sistema
                ' Builds a help search query from the form caption, with spaces replaced by '+' so
                ' that a multi-word title becomes one query term.
                System.Diagnostics.Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F3
                ' Rotina mando formar rotina explicita no código do formulário
                CancelInput()
        End Select
    End Sub

    ''' <summary>
    ''' Shared Click handler for buttons. The button's XML node names, in its callfunction
    ''' attribute, a private instance method that is found by reflection and called with the same
    ''' (sender, e) pair. Any exception is shown in a message box titled with the form caption.
    ''' </summary>
    Private Sub ClickObject(sender As Object, e As System.EventArgs)
        ' Função generica para Click em botões, vista que será uma rotina de atualização
        With xmlForm.ChildNodes(sender.TabIndex - 1)
            Dim xm As MethodInfo = Me.GetType.GetMethod(.Attributes("callfunction").InnerText, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.InvokeMethod)
            Try
                xm.Invoke(Me, {sender, e})
            Catch ex As Exception
                MessageBox.Show(ex.Message, Me.Text)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Looks up the XML node of the TextBox that is gaining focus and passes it with the LineFocus
    ''' marker to the shared focus routine.
    ''' </summary>
    Private Sub TextFocusGot(sender As Object, e As EventArgs)
        Dim xTxt As TextBox = CType(sender, TextBox)
        Dim xNode As XmlNode = xmlForm.ChildNodes(xTxt.TabIndex - 1)
        CtrlFocusGot(xTxt, e, LineFocus, xNode)
    End Sub

    Private Sub TextFocusLost(Sender As Object, e As EventArgs)
        ' Hides the focus marker before the shared lost-focus routine runs for the field being
        ' left.
        LineFocus.Visible = False
        Dim Tx As TextBox = CType(Sender, TextBox)
        Dim xNode As XmlNode = xmlForm.ChildNodes(Tx.TabIndex - 1)
        CtrlFocusLost(Tx, xNode)
    End Sub

    ''' <summary>
    ''' Setting e.Cancel to True keeps focus in the TextBox until TextBoxValidating accepts its
    ''' content against the field's XML node.
    ''' </summary>
    Private Sub ValidControl(sender As Object, e As CancelEventArgs)
        ' Rotina chamada para validar o conteudo de campos
        e.Cancel = Not TextBoxValidating(CType(sender, TextBox), xmlForm.ChildNodes(CType(sender, Control).TabIndex - 1) _
            , "get", "getcodigo")
    End Sub

    Private Sub UNFiscal_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Controla os menus e botões de acordo com o estado
        Dim XHwnd As IntPtr = Me.Handle
        ' Assigning the IntPtr to a String stores the window handle as its numeric text. That text
        ' is passed with the first cell of tbForms so the menu can track the active form.
        Dim xcaption As String = XHwnd
        SetWindowText(tbForms.Rows(0)(0), xcaption)
        MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    Private Sub UNFiscal_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If System.Diagnostics.Debugger.IsAttached Then ' Se estiver debugando o programa botão direito do mouse_DoubleClick abre o form de Manutenção
            If mula.prgActive = 0 Then
                Programador.DDE.Text = Me.Name & "," & Me.Name & ","
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releases the helper objects and data on close and calls ExitForm with the window handle as
    ''' an Int32. The handle is the same value that Load added to tbForms.
    ''' </summary>
    Private Sub UNFiscal_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Me.BackgroundImage = Nothing
        dtGrade = Nothing
        clsForm = Nothing
        clsCtrls = Nothing
        clsXML = Nothing
        clsKeyb = Nothing
        clsAcesso = Nothing
        ExitForm(Me.Handle.ToInt32)
        xmlForm = Nothing
    End Sub

    Private Sub UNFiscal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim xctrl As Control
        Dim xHwnd As IntPtr = Me.Handle
        ' The handle is registered before the access check, so it is registered even when the form
        ' closes right away.
        tbForms.Rows.Add(xHwnd) ' Adiciona o Handle do form para ser controlado no menu Windows
        ' Order matters: access is checked first, and only then does SetComps load xmlForm. The
        ' handler loop below needs xmlForm.
        If Not FormAcessos() Then 'Verifica Codin e Acessos do usuário ao programa
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        Else
            If Not SetComps() Then
                Me.Close()
                Exit Sub
            End If
        End If

        ' Centers the form in the MDI area. For example, an area 1000 wide and a form 600 wide
        ' give X = 200.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
        lbClose.Location = New Point(Me.Width - lbClose.Width - 1, 3)
        lbCaption.Location = New Point(2, 3) ' Posiciona os controles dentro do form
        lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height - 1)
        ' Each XML row node names its control in the datafield attribute. TextBoxes get the focus
        ' and validation handlers above; any other control gets the generic enter handler.
        For Each xNode As Xml.XmlNode In xmlForm
            xctrl = Me.Controls(xNode.Attributes("datafield").Value)
            Select Case xctrl.GetType
                Case GetType(TextBox)
                    AddHandler xctrl.Enter, AddressOf TextFocusGot
                    AddHandler xctrl.Leave, AddressOf TextFocusLost
                    AddHandler xctrl.Validating, AddressOf ValidControl
                Case Else
                    AddHandler xctrl.Enter, AddressOf clsCtrls.CtrlFocus
            End Select
        Next

        ' Builds one border label per element of the BorderBlue definition. Each label is named
        ' from the element's Name attribute, brought in front of the other controls and styled by
        ' XEControlsProp.
        Dim xeBorder As Linq.XElement = OForm.Controls.OpenXElement("BorderBlue", PathXML)
        With xeBorder
            For Each xn As Linq.XElement In xeBorder.Elements
                Dim lb As New Label
                With lb
                    .Name = xn.@Name
                    .Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
                    .Parent = Me
                    .BringToFront()
                End With
                OForm.Funcs.XEControlsProp(lb, xn, True)
            Next
        End With
    End Sub

    Private Function FormAcessos() As Boolean
        ' Use para verificar acessos do usuário, de acordo com seu Codin
        Dim oUser As New QSQL.UserApl
        Me.drAcesso = oUser.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, EPC.UserNr, Me.clsAcesso)
        ' Access requires both an access row for this form and user and a Ler value above zero.
        ' Because And does not short-circuit, clsAcesso.Ler is read even when no row was found.
        FormAcessos = (Me.drAcesso IsNot Nothing And Me.clsAcesso.Ler > 0)
    End Function

    ''' <summary>
    ''' Puts focus on UReduzida, then clears UReduzida and Medida. It always returns 1. It runs
    ''' after F3, after a successful insert and after any delete attempt.
    ''' </summary>
    Private Function CancelInput() As Integer
        ' Rotina se o usuário cancelar inclusão ou se foi sucesso a inclusão, limpa os campos, traz o Insert e foca no primeiro campo
        Dim Activecontrol As Integer = 1
        ' Limpar os campos 
        Me.Controls("UReduzida").Focus
        ClearCtrlsArray(Me.Controls, {"Medida", "UReduzida"})
        Return Activecontrol
    End Function

    ''' <summary>
    ''' Returns True only when the database connection is up and the form's XML definition was
    ''' found. On either failure it shows a message, and Load then closes the form.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim boRet As Boolean = False
        If CheckBDConect() Then
            xmlForm = OpenXMLElement(Me.Name)
            boRet = xmlForm IsNot Nothing
            If boRet Then
                XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
                With New AGEClass.DGVGreen
                    Dim FTemp As Font = .Font
                    .Font = Me.Font
                    GradeStyle(FGrade, "Green")
                    .Font = FTemp
                End With
                ' The grid is formatted from the row nodes whose notify attribute contains 'G'.
                ' This happens once before the data is bound and once after, with different option
                ' flags.
                XDGChangeFormatSource(FGrade, xmlForm.SelectNodes("//row[contains(@notify,'G')]"), 0, 1, 0, 1, 1, 0, 1)

                Dim xsql As String = "Select UReduzida,Medida From UNMedida Order By Medida"
                dtGrade = RetDataTable(xsql, Nothing, Nothing, 1, True, False)
                ' The primary key on UReduzida is what lets PosUPDate find an existing row with
                ' Rows.Find.
                dtGrade.PrimaryKey = {dtGrade.Columns("UReduzida")}
                FGrade.DataSource = dtGrade
                XDGChangeFormatSource(FGrade, xmlForm.SelectNodes("//row[contains(@notify,'G')]"), 0, 1, 0, 0, 1, 0, 1)

                nLastCol = FGrade.Columns("Medida").Index 'Controle de tamanho de colunas na grade, para uso sempre que preciso
                With Me.Controls("Medida")
                    ' The starting width of the Medida column comes from the notifybw attribute of
                    ' that field's XML node.
                    nLastWidth = xmlForm.ChildNodes(.TabIndex - 1).Attributes("notifybw").Value
                End With
                ResetLastCol(nLastCol)
                ' Habilita incluir?
                Me.Controls("cmdIns").Enabled = (clsAcesso.Gravar = 1)
            Else
                MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        Return boRet
    End Function

    Private Sub ResetLastCol(nCol As Integer)
        With FGrade
            Dim sc As VScrollBar = .Controls.OfType(Of VScrollBar)().SingleOrDefault()
            ' In VB arithmetic True is -1, so the column shrinks by the scrollbar width when the
            ' scrollbar is visible. For example, 300 + 17 * -1 = 283; when it is hidden the width
            ' stays 300.
            .Columns(nCol).Width = (nLastWidth + (sc.Width * sc.Visible))
        End With
    End Sub

    Private Sub InsertForm()
        ' Takes the fields marked for the UNMedida table. The nodes marked unmedida.key also form
        ' the WHERE clause.
        Dim Nodes As List(Of XmlNode) = xmlForm.SelectNodes("//row[@insert='unmedida' or @insert='unmedida.key']").Cast(Of XmlNode).ToList
        If VDUPDate(Nodes) Then
            Dim NodWhere As List(Of XmlNode) = xmlForm.SelectNodes("//row[@insert='unmedida.key']").Cast(Of XmlNode).ToList
            Using trans = SQLConnect.BeginTransaction
                ' Writes in one transaction: an UPDATE is tried first, and only if it affects zero
                ' rows is an INSERT built from the same nodes.
                Dim xret() As String = FormSqlUpdate(Me, Nodes, NodWhere, 0)
                Dim xsql As String = "UPDate UNMedida Set " & xret(0) & " where " & xret(1)
                Dim nret As Integer = moInsertSql(xsql, trans, Nothing)
                If nret = 0 Then
                    xret = FormSqlInsert(Me, Nodes, 0)
                    xsql = "Insert Into UNMedida(" & xret(0).ToString & ") Values(" & xret(1).ToString & ")"
                    nret = moInsertSql(xsql, trans, Nothing)
                End If
                If nret > 0 Then 'Foi tudo OK, grava
                    trans.Commit()
                    PosUPDate()
                    CancelInput()
                Else
                    trans.Rollback()
                    ' On failure the transaction is rolled back and mula.var is shown if it holds
                    ' an error text; otherwise a default message is shown. mula.var is cleared
                    ' afterwards in both outcomes.
                    MessageBox.Show(IIf(mula.var <> "", mula.var, "Não foi possível gravar Unidade."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    Me.Controls("UNMedida").Focus()
                End If
            End Using
            mula.var = ""
        End If
    End Sub

    Private Function VDUPDate(Nodes As List(Of XmlNode)) As Boolean
        VDUPDate = True
        ' VDUPDateForm returns the name of the first field that failed validation, or an empty
        ' string if all passed.
        Dim sCt As String = VDUPDateForm(Me, Nodes)
        If sCt <> "" Then ' Se não passou na validação vai emitir mensagem e dar o foco no controle
            If Not Me.Controls(sCt).Enabled Or Not Me.Controls(sCt).Visible Then ' Se estiver invisible está em uma pasta, pois só estes pode
                ' Focus cannot go to a disabled or hidden control, so it goes to the control named
                ' by that field's focusfound attribute instead.
                sCt = xmlForm.ChildNodes(Me.Controls(sCt).TabIndex - 1).Attributes("focusfound").InnerText ' NÃO passar pela validação, seus conteudos serão ignorados
            End If
            Me.Controls(sCt).Focus()
            VDUPDate = False
        End If
    End Function

    Private Sub PosUPDate()
        ' Rotina de pos update do insert de um registro, onde acertamos o grid e posicionamos no registro inserido
        Dim drNew As DataRow = dtGrade.NewRow
        ' Fills a detached row from the form fields. The unit code then decides between adding a
        ' copy of that row and overwriting the existing one.
        Me.clsForm.CtrlsDR(Me.Controls, drNew)
        Dim drOld As DataRow = dtGrade.Rows.Find(Me.Controls("UReduzida").Text)
        If drOld Is Nothing Then 'Incluindo
            dtGrade.Rows.Add(drNew.ItemArray)
        Else
            dtrowTodtrow(drNew, drOld, True)
        End If
        drOld = Nothing
        ResetLastCol(nLastCol)
        ' Re-sorts the view by unit code so that a newly added row takes its ordered place in the
        ' grid.
        dtGrade.DefaultView.Sort = "UReduzida"
    End Sub

    Private Sub DeleteForm()
        ' Exclusão de uma Unidade
        If Me.Controls("UReduzida").Text <> "" Then
            If MessageBox.Show("Deseja realmente excluir a Unidade?", "Exclusão", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                Cursor.Current = Cursors.WaitCursor
                Dim xRet As (String, String) = ("", "")
                Dim xSql As String = "Delete From UNMedida Where UReduzida=@UReduzida"
                Dim oParam As New List(Of SqlClient.SqlParameter)
                oParam.Add(New SqlClient.SqlParameter("@UReduzida", Me.Controls("UReduzida").Text))
                Dim arrBloq As New ArrayList
                ' Blocking query: if any Produto row still uses this unit, it returns a text
                ' naming that product, which DeleteRow returns as the message instead of deleting.
                arrBloq.Add("Select Top 1 Concat('Produto ',Codigo,', possuí esta Unidade') ret From Produto Where UReduzida=@UReduzida")
                xRet = DeleteRow(arrBloq, xSql, oParam)
                ' Item2 holds a fatal error text that is written to the log. Item1 holds the
                ' message for the user; an empty Item1 means the delete succeeded.
                If xRet.Item2 <> "" Then AGESaveLog("Unidade Fiscal - DeleteForm", xRet.Item2, "") 'Grava o erro fatal no Log de erros
                If xRet.Item1 = "" Then
                    Dim nRowRem As Integer = FGrade.CurrentRow.Index ' Pegando a linha do grid
                    With CType(FGrade.DataSource, DataTable) ' Guarda a tabela que gerou o grid
                        ' The grid may be sorted, so a grid row index can differ from the
                        ' DataTable index. The row is mapped through its DataBoundItem to find its
                        ' true position in the table.
                        Dim nRow As Integer = .Rows.IndexOf(CType(FGrade.Rows(nRowRem).DataBoundItem, DataRowView).Row) ' Pega a linha na tabela que vai ser apagada
                        dtGrade.Rows(nRow).Delete() '  Apaga a linha
                        ' AcceptChanges drops the deleted row entirely, so the table keeps no
                        ' pending deletion.
                        dtGrade.AcceptChanges() ' Aceita a linha apagada
                        ResetLastCol(nLastCol)
                    End With
                Else
                    MessageBox.Show(xRet.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    mula.var = ""
                End If
                CancelInput()
                Cursor.Current = Cursors.Default
            Else 'Se disser que não, volta o foco de onde estava
                Me.ActiveControl.Focus()
            End If
        End If
    End Sub

#Region " Form Grids Events"

    Private Sub FGrade_CellDoubleClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles FGrade.CellDoubleClick
        With FGrade
            ' Reads from the current cell rather than from e, so it also works when called with
            ' Nothing arguments, as the Delete key path does.
            Me.Controls("Medida").Text = .Rows(.CurrentCell.RowIndex).Cells("Medida").Value
            Me.Controls("UReduzida").Text = .Rows(.CurrentCell.RowIndex).Cells("UReduzida").Value
        End With
        Me.Controls("Medida").Focus() ' KeyDown Focus
    End Sub

#End Region

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf (Me.ActiveControl) Is TextBox Then
            ' Removes the Leave and Validating handlers from the active TextBox so that a failed
            ' validation cannot cancel the focus change and block closing the form.
            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl
        End If
        Me.Close()
    End Sub

#Region " Keydown Events "

    Private Sub FGrade_KeyDown(sender As Object, e As KeyEventArgs) Handles FGrade.KeyDown
        If FGrade.CurrentCell Is Nothing Then Exit Sub
        ' Delete requires the Excluir permission equal to 1. The selected row is first loaded into
        ' the fields because DeleteForm reads the unit code from UReduzida.
        If e.KeyCode = Keys.Delete And clsAcesso.Excluir = 1 Then
            FGrade_CellDoubleClick(Nothing, Nothing)
            DeleteForm()
        ElseIf e.KeyCode = Keys.Enter Then
            FGrade_CellDoubleClick(FGrade, New DataGridViewCellEventArgs(FGrade.CurrentCell.ColumnIndex, FGrade.CurrentCell.RowIndex))
            ' Suppressing the key stops the grid from also moving down a row after Enter has
            ' loaded the selected row into the fields.
            e.SuppressKeyPress = True
        End If
    End Sub

#End Region



    ' Movimento do Form
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the negated click point within the caption label. Adding it to the screen cursor
        ' position while dragging gives the new form location.
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            ' Control.MousePosition is in screen coordinates, so the form follows the cursor by
            ' the stored offset.
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub


#Region " Cell Focus and Paint"

    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        GradeCellEnter(sender, e)

    End Sub

    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        GradeCellLeave(sender, e)

    End Sub

    Private Sub FGrade_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles FGrade.CellPainting
        GradeCellPainting(sender, e)
    End Sub

#End Region

    Private Sub cmdIns_Click(sender As Object, e As EventArgs) Handles cmdIns.Click
        Select Case True
            Case Me.Controls("UReduzida").Text = ""
                Me.Controls("UReduzida").Focus()
            Case Me.Controls("Medida").Text = ""
                Me.Controls("Medida").Focus()
            Case Else
                InsertForm()
        End Select
    End Sub

    ''' <summary>
    ''' Reloads the form's XML definition and re-initializes every control from it, which clears all
    ''' the fields.
    ''' </summary>
    Private Sub XBrowse()
        ' Apagar todos os campos do formulário
        xmlForm = OpenXMLElement(Me.Name)
        XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
    End Sub
End Class
