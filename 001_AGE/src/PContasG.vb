' Maintains a managerial chart of accounts in an MDI child form, driven by XML descriptions of the
' form fields and of the accounts grid. Load checks the user's access, reads both XML descriptions
' and the account mask, fills FGrade from the PlanoConta query, and wires focus, validation and
' browse handlers to each control the form XML names. Each text box finds its own XML node by
' position: the node at index TabIndex - 1 describes the control with that TabIndex, so tab order
' and node order must stay aligned. Typing an account code validates it against the mask and its
' parent account, then either loads the existing row or clears the fields for a new one. Saving
' runs in a transaction that inserts or updates PlanoConta and then patches dtGrade in memory
' instead of reloading it. The browse grid fgBrowse is shared by all text boxes, and
' vtControlCall(0) holds the name of the text box that opened it.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports ETL
Public Class PContasG
    ''' <summary>
    ''' Access row returned by GetAcesso in FormAcessos; Load closes the form when it is missing.
    ''' </summary>
    Dim drAcesso As DataRow
    ''' <summary>
    ''' Permission flags (Ler, Gravar, Excluir) filled by GetAcesso; they gate loading, saving,
    ''' deleting and the menu buttons.
    ''' </summary>
    Dim clsAcesso As AGEClass.Acessocls
    ''' <summary>
    ''' Default row back colour of FGrade, captured in SetComps so PaintGrade can restore it on rows
    ''' below the second level.
    ''' </summary>
    Dim colorRow As Color
    ''' <summary>
    ''' Slot 0 holds the name of the text box whose browse grid is open, or "" when none is;
    ''' ClickDown sets it, and the Enter or Escape path and fgBrowse_LostFocus clear it.
    ''' </summary>
    Dim vtControlCall(2) As String
    Dim isMouseDown As Boolean = False
    Dim mouseOffset As Point
    ''' <summary>
    ''' Table bound to FGrade; its primary key is ContaContabilNr, so PosEdit can find rows and
    ''' PosInsert and the delete path can change them without a reload.
    ''' </summary>
    Dim dtGrade As DataTable
    Dim FMConta As String = ""
    ''' <summary>
    ''' Form field descriptions; the node at index TabIndex - 1 belongs to the control with that
    ''' TabIndex.
    ''' </summary>
    Dim xmlForm As XmlElement
    ''' <summary>
    ''' Column descriptions for FGrade, read from the "grpcontasg" XML.
    ''' </summary>
    Dim xmlGrade As XmlElement

    Dim clsForm As New AGEForms.FormControls
    Dim clsXML As New AGEForms.XMLForm
    Dim clsLoteMinimo As New Comercial.LoteMinimo
    Dim clsKeyb As New AGEForms.KeyBoard
    Dim clsRotina As New QSQL.UserApl

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ClassStyle = cp.ClassStyle
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' Routes keys before the focused control sees them; returning True swallows the key.
    ''' AGEDeclares.Mula.key is reset first and then records Tab or Enter, so other code can tell
    ''' how focus moved.
    ''' </summary>
    Protected Overloads Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        AGEDeclares.Mula.key = 0
        Dim activeCtr As Control
        ' Only F1 to F9 are routed to TeclasAcao and swallowed. A modifier adds bits to keyData
        ' and puts it outside this range.
        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Delete Or keyData = Keys.Back Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        ElseIf keyData = (Keys.Shift Or Keys.Tab) Then
            AGEDeclares.Mula.key = Keys.Tab
            Return MyBase.ProcessCmdKey(msg, keyData)
        Else
            ' The control is taken from the message's window handle, which is the control that
            ' actually received the key.
            activeCtr = FromHandle(msg.HWnd)
            Dim CtrlType As Type = activeCtr.GetType()
            If CtrlType = GetType(TextBox) Then
                Dim Txb As TextBox = activeCtr
                Select Case keyData
                    ' Return and Tab on a single-line text box act as "next field"; on a multiline
                    ' box they fall through to normal handling.
                    Case Keys.Return, Keys.Tab
                        If Not Txb.Multiline Then
                            AGEDeclares.Mula.key = Keys.Enter
                            activeCtr.Parent.SelectNextControl(Txb, True, True, False, True)
                            Return True
                        End If
                    ' Down arrow opens the browse grid only when the field's XML node has a
                    ' brwcodigo; after ClickDown the key still reaches the base handler at the
                    ' end.
                    Case Keys.Down
                        If xmlForm.ChildNodes(Txb.TabIndex - 1).Attributes("brwcodigo").InnerText <> "" Then
                            Me.ClickDown(Txb)
                        Else
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        End If
                    Case Else
                        ' KeybTextBox decides per XML node whether the key may pass; False
                        ' swallows it.
                        Dim SELECT_S As Boolean
                        SELECT_S = KeybTextBox(Txb, New KeyEventArgs(keyData), xmlForm.ChildNodes(Txb.TabIndex - 1))
                        Return If(SELECT_S, MyBase.ProcessCmdKey(msg, keyData), True)
                End Select
            ElseIf CtrlType = GetType(CheckBox) OrElse CtrlType = GetType(RadioButton) Then
                If keyData = Keys.Enter Then
                    activeCtr.Parent.SelectNextControl(activeCtr, True, True, False, True)
                    Return True
                End If
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                ' F1 opens a help search whose search term is the form caption with spaces
                ' replaced by "+".
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
        End Select
    End Sub

    ''' <summary>
    ''' Each activation publishes the window handle on the DDE label and sets the shared menu
    ''' buttons from the save and delete permissions.
    ''' </summary>
    Private Sub PContasG_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CStr(CInt(Me.Handle))
        MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, 0)
        Me.cmdGravar.Enabled = IIf(clsAcesso.Gravar = 1, True, False)
    End Sub

    Private Sub PContasG_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Only for user number -1000 is the form name written twice to the programmer window's DDE
        ' label.
        If EPC.UserNr = (-1000) Then Programador.DDE.Text = Me.Name & "," & Me.Name & ","
    End Sub

    ''' <summary>
    ''' Releases the form's references, clears the clipboard and resets the shared menu buttons to
    ''' all zeros before disposing and notifying the form manager.
    ''' </summary>
    Private Sub PContasG_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        My.Computer.Clipboard.Clear()
        clsAcesso = Nothing
        dtGrade = Nothing
        Me.fgBrowse.DataSource = Nothing
        clsForm = Nothing
        clsLoteMinimo = Nothing
        clsKeyb = Nothing
        clsAcesso = Nothing
        clsXML = Nothing
        xmlForm = Nothing
        Me.BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' A fresh UserApl looks up this form's access row for the current application and user; the
    ''' form may open only when a row exists and Ler is above zero.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim clsRotina As New QSQL.UserApl
        drAcesso = clsRotina.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    ''' <summary>
    ''' Order matters: access check, then the XML descriptions (SetComps), then the mask
    ''' (GetParametros) and the grid (LoadContas); handlers are wired last, after XmlInitControls
    ''' has set up the controls.
    ''' </summary>
    Private Sub PContasG_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If
        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
        ' Plano "1" is the plan the save query filters on and the plan for which delete clears
        ' ContaContabilNrg references.
        Me.Controls("Plano").Text = "1"
        GetParametros()
        LoadContas()

        Dim activeCtr As Control
        ' Every XML node must name an existing control in its datafield attribute; the control
        ' type decides which handlers are attached.
        For Each xmlNode As XmlNode In xmlForm
            activeCtr = Me.Controls.Item(xmlNode.Attributes("datafield").Value)
            Dim CtrlType As Type = activeCtr.GetType()
            If CtrlType = GetType(TextBox) Then
                AddHandler activeCtr.Enter, AddressOf TextFocusGot
                AddHandler activeCtr.Leave, AddressOf TextFocusLost
                AddHandler activeCtr.Validating, AddressOf ValidControl
                AddHandler activeCtr.DoubleClick, AddressOf TextDoubleClick
                ' A browse button is the label named "bw" plus the text box name, for example
                ' bwContaContabil for ContaContabil.
                If xmlNode.Attributes("browse").InnerText <> "" Then AddHandler Me.Controls("bw" & activeCtr.Name).Click, AddressOf ClickBrowse
            ElseIf CtrlType = GetType(Label) Then
                If xmlNode.Attributes("callfunction").Value <> "" Then
                    ' Labels with a callfunction get the same cursor as lbClose and call
                    ' ClickObject when clicked.
                    activeCtr.Cursor = Me.lbClose.Cursor
                    AddHandler activeCtr.MouseClick, AddressOf ClickObject
                End If
            ElseIf CtrlType = GetType(CheckBox) Then
                AddHandler activeCtr.Enter, AddressOf FocusGot
                If xmlNode.Attributes("callfunction").Value <> "" Then AddHandler activeCtr.Click, AddressOf ClickObject
            Else
                AddHandler activeCtr.Enter, AddressOf FocusGot
            End If
        Next
        ' Adds one label per element of the "BorderBlue" XML on top of the form, each with a fixed
        ' row descriptor in its Tag, and lets XEControlsProp set its properties from the element.
        Dim xmlDoc = OForm.Controls.OpenXElement("BorderBlue", PathXML)
        For Each Ele In xmlDoc.Elements
            Dim lbw As New Label
            lbw.Name = Ele.Attribute("Name")
            lbw.Tag = "<row relation='' notify='' mcve='VE' nullvalue='1' insert=''/>"
            With lbw
                .Parent = Me
                .BringToFront()
                OForm.Funcs.XEControlsProp(lbw, Ele, True)
            End With
        Next
    End Sub

    Private Sub ClickBrowse(sender As Label, e As EventArgs)
        ' Drops the two-character "bw" prefix to reach the text box, so "bwDescricao" yields the
        ' Descricao control.
        Dim txb As TextBox = Me.Controls.Item(sender.Name.ToString.Substring(2, sender.Name.ToString.Length - 2))
        ClickDown(txb)
    End Sub

    ''' <summary>
    ''' Opens fgBrowse for a text box and records the box in vtControlCall(0) so the Enter and
    ''' Escape paths can return to it.
    ''' </summary>
    Private Sub ClickDown(sender As TextBox)
        vtControlCall(0) = sender.Name
        Dim xmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        ' Puts the browse grid right after the text box in the tab order.
        Me.fgBrowse.TabIndex = (sender.TabIndex + 1)
        ' The Leave handler is detached while the grid takes focus, so CtrlFocusLost does not run
        ' for the box during the browse; it is attached again afterwards.
        RemoveHandler sender.Leave, AddressOf TextFocusLost
        ShowBrowse(Me.fgBrowse, sender, xmlNode, "browse", "brwcodigo", "")
        AddHandler sender.Leave, AddressOf TextFocusLost
    End Sub
    ''' <summary>
    ''' Calls, by reflection, the non-public instance method named in the node's callfunction
    ''' attribute (case ignored), passing sender and e.
    ''' </summary>
    Private Sub ClickObject(sender As Object, e As EventArgs)
        Dim xmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        Dim callFunction As MethodInfo = Me.GetType().GetMethod(xmlNode.Attributes("callfunction").InnerText, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
        Try
            ' The called method may change focusfound; that value is used once to focus a control
            ' and then the original value is restored.
            Dim vtFocus As String = xmlNode.Attributes("focusfound").InnerText
            callFunction.Invoke(Me, New Object() {sender, e})
            Dim sFocus As String = xmlNode.Attributes("focusfound").InnerText
            If sFocus <> "" Then
                Me.Controls.Item(sFocus).Focus()
            End If
            xmlNode.Attributes("focusfound").Value = vtFocus
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the one-pixel LineFocus under the focused control with the same width; it stays hidden
    ''' for grids.
    ''' </summary>
    Private Sub FocusGot(sender As Object, e As EventArgs)
        Me.LineFocus.Location = New Point(sender.Location.X + 0, sender.Location.Y + sender.Size.Height + 1)
        Me.LineFocus.Size = New Point(sender.Size.Width - 0, 1)
        Me.LineFocus.Visible = If(TypeOf sender Is DataGridView, False, True)
    End Sub

    Private Sub TextFocusGot(sender As Object, e As EventArgs)
        Dim txb As TextBox = sender
        CtrlFocusGot(txb, e, Me.LineFocus, xmlForm.ChildNodes(txb.TabIndex - 1))
    End Sub
    Private Sub TextFocusLost(Sender As Object, e As EventArgs)
        Me.LineFocus.Visible = False
        Dim txb As TextBox = Sender
        CtrlFocusLost(txb, xmlForm.ChildNodes(txb.TabIndex - 1))
    End Sub
    ''' <summary>
    ''' The text box cannot lose focus while TextBoxValidating returns False for its XML node.
    ''' </summary>
    Private Sub ValidControl(ByVal sender As Object, ByVal e As CancelEventArgs)
        e.Cancel = Not TextBoxValidating(CType(sender, TextBox), xmlForm.ChildNodes(CType(sender, TextBox).TabIndex - 1), "get", "getcodigo")
    End Sub
    ''' <summary>
    ''' Double-click clears a field only when its lock attribute is contained in "03", for example
    ''' "0" or "3".
    ''' </summary>
    Private Sub TextDoubleClick(sender As TextBox, e As EventArgs)
        Dim xmlNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        If Not "03".Contains(xmlNode.Attributes("lock").InnerText) Then Exit Sub
        ' With a relation, every control whose node shares that relation is cleared; otherwise
        ' only this box's text and tag.
        If xmlNode.Attributes("relation").InnerText <> "" Then
            Dim nList As XmlNodeList = xmlForm.SelectNodes("//row[@relation='" & xmlNode.Attributes("relation").InnerText & "']")
            NodesMeClear(Me.Controls, nList, {})
        Else
            sender.Text = ""
            sender.Tag = ""
        End If
        ' The optional callfunctionx method is called by reflection with only the text box as
        ' argument.
        If xmlNode.Attributes("callfunctionx").InnerText <> "" Then
            Dim callFunction As MethodInfo = Me.GetType().GetMethod(xmlNode.Attributes("callfunctionx").InnerText, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
            Try
                callFunction.Invoke(Me, New Object() {sender})
            Catch ex As Exception
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when the database connection works and both XML descriptions load; only
    ''' then are the controls and both grids styled.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim bOK As Boolean = False
        If CheckBDConect() Then
            SetDecimais()
            xmlForm = OpenXMLElement(Me.Name)
            xmlGrade = OpenXMLElement("grpcontasg")
            bOK = (xmlForm IsNot Nothing And xmlGrade IsNot Nothing)
            If Not bOK Then
                MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", MessageBoxButtons.OK, MessageBoxIcon.None)
            Else
                XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 1)
                GradeStyle(FGrade, "Green")
                colorRow = FGrade.RowsDefaultCellStyle.BackColor
                GradeStyle(fgBrowse, "Green")
                ' fgBrowse's starting height is kept in its Tag.
                Me.fgBrowse.Tag = Me.fgBrowse.Height
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        Return bOK
    End Function
    ''' <summary>
    ''' Reads the account mask from parameter "2010". Example: mask "9.99.999" gives TMConta.Text 8
    ''' and MaxLength 8, keeps the mask in TMConta.Tag for validation, and sets Nivelx to 3.
    ''' </summary>
    Private Function GetParametros() As Boolean
        Dim bOK As Boolean = True
        Dim clsPersonal As New QSQL.Personal
        Dim drMasc As DataRow = clsPersonal.NPersonal("2010")
        If drMasc IsNot Nothing Then
            Me.TMConta.Text = drMasc("2010").ToString.Length
            Me.TMConta.Tag = drMasc("2010").ToString
            Me.ContaContabil.MaxLength = TMConta.Text
            Me.Nivelx.Text = GetNiveis(drMasc("2010").ToString)
        Else
            MessageBox.Show("Não encontrado Formato de Conta(s)", "Menu Tabela/Parâmetros", MessageBoxButtons.OK, MessageBoxIcon.None)
            bOK = False
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Adds the lengths of all mask segments except the last. Example: "9.99.999" splits into 9,
    ''' 99, 999; the loop runs i = 1 and 0 and returns 2 + 1 = 3. A mask without dots returns 0.
    ''' </summary>
    Private Function GetNiveis(Formato As String) As Integer
        Dim bRet As Integer = 0
        Dim MaskN() As String = Split(Formato, ".", -1, CompareMethod.Text)
        For i = UBound(MaskN) - 1 To 0 Step -1
            bRet = bRet + Len(MaskN(i))
        Next
        MaskN = Nothing
        Return bRet
    End Function

    ''' <summary>
    ''' Rebinds FGrade to a new table from the PlanoConta "Gerencial" query, sorted by account code;
    ''' with an empty query the grid is left unbound and formatted as such.
    ''' </summary>
    Private Sub LoadContas()
        Me.FGrade.DataSource = Nothing
        Dim sSQL As String = GETDBQuery("PlanoConta", "Gerencial", 0, Nothing)
        If dtGrade IsNot Nothing Then dtGrade.Clear()
        If sSQL <> "" Then
            dtGrade = RetDataTable(sSQL, Nothing, Nothing, 1, True, True)
            ' The key on ContaContabilNr is what PosEdit's Rows.Find searches.
            dtGrade.PrimaryKey = {dtGrade.Columns("ContaContabilNr")}
            ' Sorting by code places each account right after its parent, which VDNivel relies on
            ' to find children.
            dtGrade.DefaultView.Sort = "ContaContabil Asc"
            With Me.FGrade
                .Rows.Clear()
                .DataSource = dtGrade

                DGxmlChangeVisible(Me.FGrade, xmlGrade.ChildNodes, True, "")
                Dim recordWidth As Integer = 0
                Dim lastColumn As Integer = 0
                Dim colWidth As Integer = 0
                ' The Descricao header tag gives the XML node index for that column; its XML width
                ' is applied to the column before PaintGrade and written back afterwards.
                lastColumn = .Columns("Descricao").HeaderCell.Tag
                colWidth = xmlGrade.ChildNodes(lastColumn).Attributes("width").Value
                recordWidth = colWidth
                .Columns("Descricao").Width = colWidth
                xmlGrade.ChildNodes(lastColumn).Attributes("width").Value = colWidth
                sSQL = ""
                PaintGrade()
                xmlGrade.ChildNodes(lastColumn).Attributes("width").Value = recordWidth
            End With
            XDGChangeFormatSource(Me.FGrade, xmlGrade.ChildNodes, 0, 1, 0, 0, 1, 0, 0)
        Else
            With Me.FGrade
                .DataSource = Nothing
            End With
            XDGChangeFormatSource(Me.FGrade, xmlGrade.ChildNodes, 0, 1, 0, 1, 1, 0, 0)
        End If
        DGResetLastCol(xmlGrade.ChildNodes, FGrade)
    End Sub

    ''' <summary>
    ''' Shades rows by depth, counting the dot-separated segments of the code: "1" is dark grey,
    ''' "1.02" light grey, deeper codes keep colorRow.
    ''' </summary>
    Private Sub PaintGrade()
        For Each row As DataGridViewRow In Me.FGrade.Rows
            Select Case CType(row.Cells("ContaContabil").FormattedValue.Split("."), String()).Length
                Case 1
                    row.DefaultCellStyle.BackColor = Color.FromArgb(221, 221, 221)
                Case 2
                    row.DefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245)
                Case Else
                    row.DefaultCellStyle.BackColor = Me.colorRow
            End Select
        Next
    End Sub

    ''' <summary>
    ''' RecPag follows the first digit of the account code, for example "2.01" sets "2"; an empty
    ''' code sets 1.
    ''' </summary>
    Private Sub ContaContabil_TextChanged(sender As Object, e As EventArgs) Handles ContaContabil.TextChanged
        If Me.ContaContabil.Text <> "" Then
            RecPag.Text = Me.ContaContabil.Text.Substring(0, 1)
        Else
            RecPag.Text = 1
        End If
    End Sub

    ''' <summary>
    ''' Detaches the active text box's Leave and Validating handlers, so focus-lost handling and
    ''' field validation do not run while the form closes.
    ''' </summary>
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf TextFocusLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf ValidControl
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks the typed code against the mask, segment by segment. Example: mask "9.99.999" and
    ''' code "1.02" rebuild the mask to "9.99"; both have length 4, so the format is accepted. The
    ''' parent is the code minus its last segment, "1".
    ''' </summary>
    Private Sub ContaContabil_Validating(sender As Object, e As CancelEventArgs) Handles ContaContabil.Validating
        If Me.ContaContabil.Text = "" Then Exit Sub
        Dim contas() As String = Split(Me.ContaContabil.Text, ".", -1, CompareMethod.Text)
        Dim masks As String() = Split(Me.TMConta.Tag, ".", -1, CompareMethod.Text)
        Dim i As Integer = 0
        Dim Cont As Integer = contas.Length - 1
        Dim lenNewConta As Integer = 0
        Dim contaSuperior As String = ""
        Dim conta As String = ""
        Dim mask As String = ""
        ' After the loop i equals the number of segments; only as many mask segments are used as
        ' the code has.
        For i = 0 To Cont
            conta &= contas(i) & "."
            If i <= UBound(masks) Then mask &= masks(i) & "."
        Next
        mask = mask.Substring(0, mask.Length - 1)
        conta = conta.Substring(0, conta.Length - 1)
        If conta.Length = mask.Length Then
            ' For a single segment the parent is the code itself, so a new first-level account is
            ' accepted as long as its format is right.
            If i > 1 Then
                contaSuperior = Me.ContaContabil.Text.Substring(0, conta.Length - contas(i - 1).Length - 1)
            Else
                contaSuperior = conta
            End If
            ' A found parent allows the code; if the code itself exists its row fills the form,
            ' otherwise the fields from Descricao on are cleared for a new account.
            lenNewConta = GetConta(contaSuperior)
            If lenNewConta > -1 Then
                lenNewConta = GetConta(Me.ContaContabil.Text)
                If lenNewConta > -1 Then
                    XDGGradeToControls(Me, FGrade, lenNewConta)
                Else
                    ClearForm(Me.Controls("Descricao"))
                End If
            ElseIf contaSuperior.Length <> contas(i - 1).Length Then
                MessageBox.Show("Conta não possui antecessora.", "Plano de Contas Gerencial", MessageBoxButtons.OK, MessageBoxIcon.None)
                CancelInput()
            Else
                ClearForm(Me.Controls("Descricao"))
            End If
        Else
            ' Example: "1.2" against "9.99" gives lengths 3 and 4, so the format is rejected and
            ' focus stays on the field.
            MessageBox.Show("Conta não esta no formato definido.", "Conta Contábil", MessageBoxButtons.OK, MessageBoxIcon.None)
            e.Cancel = True
        End If

        If e.Cancel Then CancelInput()
    End Sub

    ''' <summary>
    ''' Returns the FGrade row index of the first row whose displayed code equals Conta exactly, or
    ''' -1 when there is none.
    ''' </summary>
    Private Function GetConta(Conta As String) As Integer
        Dim rowIndex As Integer = -1
        Dim hasRows As List(Of DataGridViewRow) = (From r As DataGridViewRow In Me.FGrade.Rows
                                                      Where r.Cells("ContaContabil").FormattedValue.ToString() = Conta
                                                      Select r).ToList()
        If hasRows.Count > 0 Then
            Dim cell As DataGridViewCell = hasRows.First().Cells("ContaContabil")
            rowIndex = cell.RowIndex
        End If
        hasRows.Clear()
        hasRows = Nothing
        Return rowIndex
    End Function

    Private Sub FGrade_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellEnter
        GradeCellEnter(sender, e)
    End Sub
    Private Sub FGrade_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles FGrade.CellLeave
        GradeCellLeave(sender, e)
    End Sub

    Private Sub FGrade_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles FGrade.CellPainting
        ' Cell painting is skipped until the grid has a current cell.
        If Me.FGrade.CurrentCell Is Nothing Then Exit Sub
        GradeCellPainting(sender, e)
    End Sub
    ''' <summary>
    ''' Loads the current grid row into the fields and returns focus to the account code.
    ''' </summary>
    Private Sub FGrade_DoubleClick(sender As Object, e As EventArgs) Handles FGrade.DoubleClick
        XDGGradeToControls(Me, FGrade, Me.FGrade.CurrentRow.Index)
        Me.ContaContabil.Focus()
    End Sub

    ''' <summary>
    ''' Delete removes the current account only with delete permission and when VDNivel allows it;
    ''' the row is first loaded into the fields so that ContaContabilNr holds its number.
    ''' </summary>
    Private Sub FGrade_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles FGrade.KeyDown
        If e.KeyCode = Keys.Delete And clsAcesso.Excluir = 1 And Me.FGrade.CurrentRow IsNot Nothing Then
            If VDNivel() Then
                XDGGradeToControls(Me, FGrade, Me.FGrade.CurrentRow.Index)
                If Me.Controls("ContaContabilNr").Text <> "" Then
                    If MessageBox.Show("Deseja realmente excluir a Conta?", "Exclusão", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        ' SQLDelete must return 1 for the local table to change.
                        If SQLDelete(Me, "PlanoConta", "DeleteG", CInt(Me.Controls("ContaContabilNr").Text),
                                     CInt(Me.Controls("ContaContabilNr").Text)) = 1 Then
                            ' In plan "1", rows that pointed to the deleted account through
                            ' ContaContabilNrg have that reference set to Null.
                            If Me.Plano.Text = "1" Then
                                Dim sSQL As String = "UPDate PlanoConta Set ContaContabilNrg=Null" & " Where ContaContabilNrg=" & DBNumber((Me.Controls("ContaContabilNr").Text))
                                EXECSQL(sSQL, Nothing, "")
                            End If
                            ' The bound DataRow is removed and accepted, so the grid updates
                            ' without a reload; PaintGrade then recolours the remaining rows.
                            Dim rowx As DataRow = Me.FGrade.Rows(Me.FGrade.CurrentRow.Index).DataBoundItem.Row
                            dtGrade.Rows.Remove(rowx)
                            dtGrade.AcceptChanges()
                            PaintGrade()
                            CancelInput()
                        End If
                    Else
                        Me.FGrade.Focus()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refuses deletion of the codes "1" and "2" and of any account that has children. Because the
    ''' grid is sorted by code, a child follows its parent: for "1.02" followed by "1.02.001", the
    ''' next row contains the current code, so the result is False.
    ''' </summary>
    Private Function VDNivel() As Boolean
        Dim bOK As Boolean = True
        With Me.FGrade.CurrentRow
            If (.Cells("ContaContabil").FormattedValue = "1") = True Then
                bOK = False : GoTo Sair
            ElseIf (.Cells("ContaContabil").FormattedValue = "2") = True Then
                bOK = False : GoTo Sair
            ElseIf (True = (.Index < Me.FGrade.Rows.Count - 1)) Then
                If (Me.FGrade.Rows(.Index + 1).Cells("ContaContabil").FormattedValue.ToString.IndexOf(.Cells("ContaContabil").FormattedValue)) > -1 Then
                    bOK = False : GoTo Sair
                End If
            End If
Sair:
        End With
        Return bOK
    End Function

    ''' <summary>
    ''' Puts focus on the account code and clears every field from it onward; returns 1.
    ''' </summary>
    Private Function CancelInput() As Integer
        Dim FuncNr As Integer = 1
        ContaContabil.Focus()
        ClearForm(ContaContabil)
        Return FuncNr
    End Function

    ''' <summary>
    ''' Clears the non-grid controls whose TabIndex lies from the sender's TabIndex up to the number
    ''' of XML nodes, in tab order. ClearForm(Descricao) therefore keeps the typed account code.
    ''' </summary>
    Private Sub ClearForm(sender As Control)
        Dim TabIndexIni As Integer = sender.TabIndex
        Dim TabIndexEnd As Integer = xmlForm.ChildNodes.Count
        Dim Ctls = (From Ctr As Control In Me.Controls.OfType(Of Control)().ToList() Where Ctr.TabIndex >= TabIndexIni And Ctr.TabIndex <= TabIndexEnd And TypeOf Ctr IsNot DataGridView Order By Ctr.TabIndex)
        clsForm.ClearControls(Ctls)
    End Sub
    ''' <summary>
    ''' Returns (success flag, message for the user, technical detail for the log). The columns come
    ''' from nodes whose insert attribute is "planoconta", case ignored.
    ''' </summary>
    Private Function InserirForm(Transaction As SqlTransaction) As ValueTuple(Of Integer, String, String)
        Dim clsRet As New ValueTuple(Of Integer, String, String)(0, "", "")
        Dim nodeList As New List(Of XmlNode)(From T As XmlNode In xmlForm Where T.Attributes("insert").InnerText.ToLower = "planoconta")
        Dim cmpex As String() = FormSqlInsert(Me, nodeList, 0)
        Dim sSQL As String = "Insert Into PlanoConta (" & cmpex(0).ToString & ")" & " Values(" & cmpex(1).ToString & ")"
        Dim sSQLx As String
        ' SELECT SCOPE_IDENTITY runs in the same batch and returns the new row's identity.
        sSQLx = String.Format("{0}{1} SELECT SCOPE_IDENTITY() ret", sSQL, Chr(13)) ' Retorno da Inclusao
        Try
            Dim myComm As New SqlClient.SqlCommand
            myComm.CommandText = sSQLx
            myComm.Connection = SQLConnect
            myComm.Transaction = Transaction
            Using (myComm)
                Dim ret = myComm.ExecuteScalar
                If IsNumeric(ret) Then
                    clsRet.Item1 = 1
                    ' The new number goes into ContaContabilNr so that PosInsert copies it into
                    ' the grid row.
                    Me.Controls("ContaContabilNr").Text = CDec(ret)
                Else
                    clsRet.Item1 = 0
                    Throw (New AGEClass.DataException("Não foi possível inserir Conta."))
                End If
            End Using
        Catch mex As AGEClass.DataException
            clsRet.Item1 = 0
            clsRet.Item2 = mex.Message
        Catch ex As Exception
            clsRet.Item1 = 0
            clsRet.Item3 = ex.Message
            clsRet.Item2 = "Não foi possível inserir Conta."
        End Try
        cmpex = Nothing
        sSQL = ""
        Return clsRet
    End Function
    ''' <summary>
    ''' Builds the UPDATE with SET from the "planoconta" nodes and WHERE from the "planoconta.key"
    ''' nodes; a non-empty AGEDeclares.Mula.var becomes the message even when rows were updated.
    ''' </summary>
    Private Function EditarForm(Transaction As SqlTransaction) As ValueTuple(Of Integer, String, String)
        Dim clsRet As New ValueTuple(Of Integer, String, String)(0, "", "")
        Dim nodeList As New List(Of XmlNode)(From T As XmlNode In xmlForm Where T.Attributes("insert").InnerText.ToLower = "planoconta")
        Dim nodeWhere As New List(Of XmlNode)(From T As XmlNode In xmlForm Where T.Attributes("insert").InnerText.ToLower = "planoconta.key")
        Dim cmpex As String() = FormSqlUpdate(Me, nodeList, nodeWhere, 0)
        Dim sSQL As String = "UPDate PlanoConta Set " & cmpex(0).ToString & " Where " & cmpex(1).ToString
        clsRet.Item1 = DGCodes.moInsertSql(sSQL, Transaction, Nothing)
        If clsRet.Item1 = 0 Or AGEDeclares.Mula.var <> "" Then
            clsRet.Item2 = IIf(AGEDeclares.Mula.var <> "", AGEDeclares.Mula.var, "Não foi possível editar Conta Contábil")
        End If
        sSQL = ""
        cmpex = Nothing
        Return clsRet
    End Function
    ''' <summary>
    ''' Adds the saved fields as a new row of dtGrade and accepts it, then clears the input and
    ''' recolours, since the new row may be first or second level.
    ''' </summary>
    Private Sub PosInsert()
        Dim dRow As DataRow = dtGrade.NewRow
        FormToDataRow(dRow, Me, xmlForm.ChildNodes, Nothing, Nothing, False)
        dtGrade.Rows.Add(dRow)
        dtGrade.AcceptChanges()
        DGCodes.DGResetLastCol(xmlGrade.ChildNodes, FGrade)
        CancelInput()
        PaintGrade()
    End Sub
    ''' <summary>
    ''' Updates the dtGrade row found by primary key with the saved fields; nothing changes when the
    ''' number is not in the table.
    ''' </summary>
    Private Sub PosEdit()
        Dim FindData As DataRow = dtGrade.Rows.Find(New Object() {Me.Controls("ContaContabilNr").Text})
        If FindData IsNot Nothing Then
            FormToDataRow(FindData, Me, xmlForm.ChildNodes, Nothing, Nothing, False)
        End If
        FindData = Nothing
        CancelInput()
    End Sub

#Region "Browse"
    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        GradeCellEnter(sender, e)
    End Sub
    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        GradeCellLeave(sender, e)
    End Sub
    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        GradeCellPainting(sender, e)
    End Sub

    ''' <summary>
    ''' Double-click on the browse grid takes the same path as Enter.
    ''' </summary>
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        fgBrowse_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    ''' <summary>
    ''' Leaving the browse without a choice restores the text box from its Tag when the Tag has a
    ''' value; the grid is then unbound, hidden and moved to TabIndex 0, and all three slots of
    ''' vtControlCall are emptied.
    ''' </summary>
    Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus
        If vtControlCall(0) <> "" Then
            Dim txb As TextBox = Me.Controls(vtControlCall(0))
            If txb.Tag.ToString <> "" Then
                txb.Text = txb.Tag
            End If
        End If
        Me.fgBrowse.DataSource = Nothing
        Me.fgBrowse.Visible = False
        Me.fgBrowse.TabIndex = 0
        vtControlCall = {"", "", ""}
    End Sub

#End Region

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Keeps the press point inside the caption as a negative offset. Example: a press at (10,
        ' 5) stores (-10, -5), and the mouse at (300, 200) then moves the form to (290, 195).
        mouseOffset = New Point((-e.X), (-e.Y))
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    ''' <summary>
    ''' Reloads the form XML and runs XmlInitControls again with its last argument set to 0.
    ''' </summary>
    Private Sub XBrowse()
        xmlForm = OpenXMLElement(Me.Name)
        XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
    End Sub

    Private Sub fgBrowse_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles fgBrowse.KeyDown
        Dim fi As Integer = 0
        Select Case e.KeyCode
            ' Copies the chosen row into the fields and empties vtControlCall(0), so the LostFocus
            ' handler does not restore the old text.
            Case Keys.Enter
                DGRowToControls(Me, Me.fgBrowse.CurrentRow)
                Dim txb As TextBox = Me.Controls(vtControlCall(0))
                Dim xmlNode = xmlForm.ChildNodes(txb.TabIndex - 1)
                vtControlCall(0) = ""
                ' Validation is detached while DGExitBrowseForm returns focus to the text box,
                ' then attached again.
                RemoveHandler txb.Validating, AddressOf ValidControl
                DGExitBrowseForm(txb, xmlNode)
                ' With focusnfoundbw "get", related fields are fetched, starting from the
                ' getcodigo control when the node has no get attribute and from the text box
                ' itself otherwise.
                If xmlNode.Attributes("focusnfoundbw").InnerText.ToString.ToLower = "get" Then
                    Dim ctrGet As TextBox
                    If xmlNode.Attributes("get").InnerText = "" Then
                        ctrGet = Me.Controls(xmlNode.Attributes("getcodigo").InnerText)
                    Else
                        ctrGet = txb
                    End If
                    XmlGetControls(ctrGet, xmlForm.ChildNodes(ctrGet.TabIndex - 1), 1, Nothing, "get", "getcodigo")
                End If
                AddHandler txb.Validating, AddressOf ValidControl
            ' Escape restores the text box's previous value from its Tag and focuses it; without a
            ' calling box, focus moves to the next control.
            Case Keys.Escape
                Select Case vtControlCall(0) <> ""
                    Case True
                        Dim txb As TextBox = Me.Controls(vtControlCall(0))
                        vtControlCall(0) = ""
                        If txb.Tag.ToString <> "" Then txb.Text = txb.Tag
                        txb.Focus()
                    Case False
                        fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                End Select
            Case Else
                DGFindKey(fgBrowse, e)
        End Select
    End Sub

    ''' <summary>
    ''' Requires save permission, a live connection, an account code and a description; an empty
    ''' field receives focus instead of being saved.
    ''' </summary>
    Private Sub cmdGravar_Click(sender As Object, e As EventArgs) Handles cmdGravar.Click
        ' -------------------------------------------------------------------------
        '       CONSISTENCIAS ANTES DE GRAVAR
        ' -------------------------------------------------------------------------
        If clsAcesso.Gravar <> 1 Then Exit Sub
        If Not CheckBDConect() Then Exit Sub
        If Me.ContaContabil.Text = "" Then
            Me.ContaContabil.Focus()
        ElseIf Me.Controls("Descricao").Text = "" Then
            Me.Controls("Descricao").Focus()
        Else
            Dim ClsRet As New ValueTuple(Of Integer, String, String)(0, "", "")
            ' Inside one transaction, an existing row with the same Plano and code is updated and
            ' a missing one is inserted; the transaction is committed only when the result flag is
            ' above zero, otherwise it is rolled back.
            Using Transaction As SqlTransaction = SQLConnect.BeginTransaction
                Dim sSQL As String = "Select ContaContabilNr From PlanoConta Where Plano=@Plano" &
                                        " And ContaContabil=@ContaContabil"
                Dim getDT As Object = Nothing
                Using myComm As New SqlCommand(sSQL, SQLConnect, Transaction)
                    myComm.Parameters.AddWithValue("@Plano", Me.Plano.Text)
                    myComm.Parameters.AddWithValue("@ContaContabil", Me.ContaContabil.Text)
                    getDT = myComm.ExecuteScalar()
                End Using
                If getDT Is Nothing OrElse IsDBNull(getDT) Then
                    ClsRet = InserirForm(Transaction)
                    If ClsRet.Item1 > 0 Then
                        Transaction.Commit()
                        PosInsert()
                    Else
                        Transaction.Rollback()
                    End If
                Else
                    ' The found number is put in ContaContabilNr so that the UPDATE's key and
                    ' PosEdit's lookup use it.
                    Me.Controls("ContaContabilNr").Text = getDT
                    ClsRet = EditarForm(Transaction)
                    If ClsRet.Item1 > 0 Then
                        Transaction.Commit()
                        PosEdit()
                    Else
                        Transaction.Rollback()
                    End If
                End If
                getDT = Nothing : sSQL = ""
            End Using
            ' Technical detail is logged; the user message is shown after the transaction has
            ' ended.
            If ClsRet.Item3 <> "" Then
                AGESaveLog($"{Me.Name}-cmdGravar_click", ClsRet.Item2, ClsRet.Item3)
            End If
            If ClsRet.Item2 <> "" Then MessageBox.Show(ClsRet.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub cmdExportar_Click(sender As Object, e As EventArgs) Handles cmdExportar.Click
        ' Exports the accounts grid to a spreadsheet titled "Plano de Contas Gerencial".
        AGEDocs.ExpExcelFull(Me.FGrade, "Plano de Contas Gerencial", "", 0, Nothing)
    End Sub
End Class
