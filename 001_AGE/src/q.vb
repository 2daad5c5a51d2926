' A Windows form that edits one route record (table Rotas) and its itinerary, kept in the tree
' tvEstru at levels 0 to 4. Those levels match the Pais, UF, Municipio, Regiao and Bairro fields.
' On load it checks access rights and builds its controls from the XML element xmlForm: child node
' i describes the control whose TabIndex is i + 1, and that mapping drives focus, validation, the
' browse grid fgBrowse and handlers invoked by name through reflection. F5 saves the Rotas row in
' a transaction and then writes one Roteiros row per tree node. GetEstru rebuilds the tree from
' those rows.
#Region "Framework"
Option Explicit On
#End Region

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports AGE.Comercial
Imports AGE.AGEDevs

Public Class q
    Inherits Form
#Region "Declares"
    Private drAcesso As DataRow
    ''' <summary>
    ''' Filled by GetAcesso in FormAcessos. Its Ler value gates opening the form, Gravar gates F5
    ''' saving and Excluir gates F7.
    ''' </summary>
    Private clsAcesso As New AGEClass.Acessocls
    ''' <summary>
    ''' Drag state for moving the form by its caption label. It is set on MouseDown, used on
    ''' MouseMove and cleared on MouseUp.
    ''' </summary>
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    ''' <summary>
    ''' Element 0 holds the name of the textbox that opened fgBrowse, so the grid can copy values
    ''' back to it or restore its text. An empty string means no textbox is waiting.
    ''' fgBrowse_LostFocus resets all three elements.
    ''' </summary>
    Private vtControlCall() As String = {"", "", ""}
    ''' <summary>
    ''' Child node at index TabIndex - 1 holds the attributes (browse, get, callfunction,
    ''' focusfound, lock, relation and others) for the control with that TabIndex. Every handler
    ''' below depends on this offset.
    ''' </summary>
    Private xmlForm As Xml.XmlElement
    Private xmlGrade As Xml.XmlElement
    Private clsTables = New AGE.AGETables.PopTables
    Private clsCtrls As New AGE.AGEForms.FormControls
    Private clsForm As New AGE.AGEForms.AGEForm
    Private clsLoteMinimo As New LoteMinimo
    Private clsKeyb As New AGE.AGEForms.KeyBoard
    Private clsCellType As New Keyb.DGCellType
    Private clsQuery As New AGEClass.QueryAcesso
    Private clsImage As New AGEFileIO.ControlFile
#End Region


#Region "Tecla enter"
    ''' <summary>
    ''' Records in Mula.key which navigation key was handled: Tab for Shift+Tab, Enter for Enter or
    ''' Tab in a single-line textbox, and 0 otherwise.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Mula.key = 0
        Select Case True
            ' The range holds F2 through F9 only. These keys are always consumed, even F2, F4 and
            ' F6, which TeclasAcao ignores. A modifier such as Shift adds high bits that push the
            ' value past F10, so Shift+F5 falls through to normal handling.
            Case (keyData > Keys.F1 And keyData < Keys.F10)
                TeclasAcao(keyData)
                Return True
            ' Delete and Backspace go straight to the base class, so clsKeyb never sees them.
            Case (keyData = Keys.Delete Or keyData = Keys.Back)
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case (keyData = (Keys.Shift Or Keys.Tab))
                Mula.key = Keys.Tab
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select

        ' The control that owns the message's window handle. GetType is compared exactly, so a
        ' class derived from TextBox or CheckBox takes none of the branches below.
        Dim Ctr = Control.FromHandle(msg.HWnd)
        Dim CtrlType = Ctr.[GetType]
        Select Case True

            Case CtrlType = GetType(TextBox)
                Dim txtBox = CType(Ctr, TextBox)
                Select Case keyData

                    ' In a single-line box, Enter and Tab both move forward in the parent's tab
                    ' order, wrapping at the end. A multiline box falls through to the base call
                    ' at the end, so Enter still inserts a new line.
                    Case Keys.Enter, Keys.Tab
                        If txtBox.Multiline = False Then
                            Mula.key = Keys.Enter
                            Ctr.Parent.SelectNextControl(txtBox, True, True, False, True)
                            Return True
                        End If

                    ' Down opens the browse grid only when the field's node has a brwcodigo query.
                    ' After ClickDown, control reaches the base call at the end, so the key is
                    ' processed there as well.
                    Case Keys.Down
                        If xmlForm.ChildNodes(txtBox.TabIndex - 1).Attributes("brwcodigo").InnerText <> "" Then
                            ClickDown(txtBox)
                        Else
                            Return MyBase.ProcessCmdKey(msg, keyData)
                        End If
                    Case Else
                        ' KeybTxtBox returning True lets the key continue to the base class. False
                        ' consumes it.
                        Dim bReturn = clsKeyb.KeybTxtBox(txtBox, New KeyEventArgs(keyData))
                        Return If(bReturn, MyBase.ProcessCmdKey(msg, keyData), True)
                End Select

            Case CtrlType = GetType(CheckBox)
                If keyData = Keys.Enter Then
                    Ctr.Parent.SelectNextControl(Ctr, True, True, False, True)
                    Return True
                End If

        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function
    ''' <summary>
    ''' F3 clears the form and F8 and F9 both run CheckF9. F7 and F5 run only when the access flag
    ''' is exactly 1.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)

        Select Case Tecla
            Case Keys.F3 : CancelInput()
            Case Keys.F7 : If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5 : If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F8, Keys.F9 : CheckF9()
        End Select

    End Sub
    ''' <summary>
    ''' Shows the hint label lNivel with the field's caption. FocusGot and TextFocusLost hide it
    ''' again.
    ''' </summary>
    Private Sub PreNivel(sender As TextBox)
        Dim Indice = sender.TabIndex - 1
        Dim node = xmlForm.ChildNodes(Indice)
        Controls("lNivel").Text = "F9-Inserir " & node.Attributes("caption").InnerText
        CType(Controls("lNivel"), Label).AutoSize = True
        Controls("lNivel").Visible = True
    End Sub

    Private Sub InsNivel(sender As Object, e As EventArgs)
        CheckF9()
    End Sub

    ''' <summary>
    ''' Acts only on a non-empty active textbox whose node has from="f9". It looks the value up
    ''' through the node's get query and, on success, adds the text to tvEstru at the level given by
    ''' the node's where attribute.
    ''' </summary>
    Private Sub CheckF9()
        If TryCast(ActiveControl, TextBox) Is Nothing Then : Exit Sub : End If
        Dim txtForm = CType(ActiveControl, TextBox)
        If txtForm.Text = "" Then : Exit Sub : End If

        Dim Ind = ActiveControl.TabIndex - 1
        Dim node = xmlForm.ChildNodes(Ind)
        If node.Attributes("from").InnerText = "f9" Then
            If Aplicacao.SetGetNode(node, "get", "getcodigo") Then
                Dim Where = CInt(node.Attributes("where").Value)
                Dim CallFunction = node.Attributes("callfunction").InnerText
                ' callfunction is blanked while the lookup runs and restored after it. Anything
                ' that reads that attribute during XmlGetControls therefore sees it empty.
                node.Attributes("callfunction").Value = ""
                Dim ssql = Aplicacao.MeWhereReplace(Me, node.Attributes("get").InnerText, node.Attributes("getcodigo").InnerText)
                If Aplicacao.XmlGetControls(txtForm, node, 1, Nothing, "get", "getcodigo") Then
                    Dim Nodx As TreeNode = Nothing
                    ' The Pais field is handled by PosPais, which adds its own root node. Nodx
                    ' stays Nothing, so no second insert happens.
                    Select Case txtForm.Name.ToLower
                        Case "pais" : Call PosPais(txtForm)
                        Case Else
                            Nodx = tvEstru.SelectedNode
                    End Select

                    If Nodx IsNot Nothing Then
                        Dim Node01 As New TreeNode
                        ' Where is the target level. With Where = 2 and a UF node (level 1)
                        ' selected, the text becomes its child. With a Municipio node (level 2)
                        ' selected, it becomes a sibling under the same UF. At any other level
                        ' nothing is added to the tree, and Node01 stays a detached node.
                        If Nodx.Level = Where - 1 Then
                            Node01 = Nodx.Nodes.Add(txtForm.Text)
                        ElseIf Nodx.Level = Where Then
                            Node01 = Nodx.Parent.Nodes.Add(txtForm.Text)
                        End If

                        ' Level-2 nodes carry the municipality number in Tag. TVGetIndex copies it
                        ' back into MunicipioNr when the node is selected.
                        If Where = 2 Then : Node01.Tag = MunicipioNr.Text : End If
                        tvEstru.ExpandAll()
                        ' Clears the field, or its relation group, so the next entry can be typed.
                        ' This happens only when the node's lock value allows it.
                        Call TextDoubleClick(txtForm, New EventArgs)
                    End If
                End If
                node.Attributes("callfunction").Value = CallFunction
            End If
        End If

    End Sub
#End Region

#Region "Funções"
    Private Sub ClickBrowse(Sender As Label, e As EventArgs)
        ' The browse label's name is "bw" plus the textbox name, as wired in Rota_Load. Dropping
        ' the first two characters of "bwUF" gives "UF".
        Dim ctltxt = CType(Controls(Mid(Sender.Name.ToString, 3, Sender.Name.ToString.Length - 2)), TextBox)
        Call ClickDown(ctltxt)
    End Sub

    ''' <summary>
    ''' Records the caller for fgBrowse_KeyDown and fgBrowse_LostFocus and puts the grid right after
    ''' the caller in tab order. While ShowBrowse runs, a Leave on the textbox does not reach
    ''' TextFocusLost. The handler is attached again afterwards.
    ''' </summary>
    Private Sub ClickDown(sender As TextBox)
        vtControlCall(0) = sender.Name
        Dim dataNode = xmlForm.ChildNodes(sender.TabIndex - 1)
        fgBrowse.TabIndex = sender.TabIndex + 1
        RemoveHandler sender.Leave, AddressOf TextFocusLost
        Call Aplicacao.ShowBrowse(Me.fgBrowse, sender, dataNode, "browse", "brwcodigo", "")
        AddHandler sender.Leave, AddressOf TextFocusLost
    End Sub

#End Region

#Region "Eventos DBFrHome"


    ''' <summary>
    ''' Draws LineFocus as a 1-pixel underline just below the control, except under a grid.
    ''' </summary>
    Private Sub FocusGot(sender As Object, e As EventArgs)
        LineFocus.Location = New Point(sender.Location.X + 0, sender.Location.Y + sender.Size.Height + 1)
        LineFocus.Size = New Point(sender.Size.Width - 0, 1)
        LineFocus.Visible = (TypeOf sender Is DataGridView) = False
        Controls("lNivel").Visible = False
    End Sub

    Private Sub TextFocusGot(sender As Object, e As EventArgs)
        Dim txtForm = CType(sender, TextBox)
        Call Aplicacao.CtrlFocusGot(txtForm, e, LineFocus, xmlForm.ChildNodes(txtForm.TabIndex - 1))
    End Sub

    Private Sub TextFocusLost(Sender As Object, e As EventArgs)
        LineFocus.Visible = False
        Dim txtForm = CType(Sender, TextBox)
        Call Aplicacao.CtrlFocusLost(txtForm, xmlForm.ChildNodes(txtForm.TabIndex - 1))
        Controls("lNivel").Visible = False

    End Sub

    ''' <summary>
    ''' Focuses a control by name and puts the caret at the end of any text, leaving nothing
    ''' selected. Any exception, such as a name with no matching control, is swallowed.
    ''' </summary>
    Private Sub FocoControls(sFoco As String)
        Try
            Dim objCtrl = Controls(sFoco)
            objCtrl.Focus()
            If TypeOf objCtrl Is TextBox Then
                Dim textBox = CType(objCtrl, TextBox)
                textBox.SelectionStart = textBox.TextLength
                textBox.SelectionLength = textBox.TextLength
            End If
        Catch ex As Exception : ex = Nothing
        End Try

    End Sub

    Private Sub ValidControl(sender As Object, e As CancelEventArgs)
        ' Cancelling keeps focus in the textbox while TextBoxValidating reports the value as
        ' invalid.
        e.Cancel = Not (Aplicacao.TextBoxValidating(CType(sender, TextBox), xmlForm.ChildNodes(CType(sender, TextBox).TabIndex - 1), "get", "getcodigo"))
    End Sub

    ''' <summary>
    ''' Runs the non-public instance method named in the clicked label's callfunction attribute,
    ''' passing (sender, e). That method may change focusfound: focus then goes to the new value,
    ''' and the original value is put back. A redirect therefore lasts for one click only.
    ''' </summary>
    Private Sub ClickObject(sender As Object, e As EventArgs)
        Dim nod = xmlForm.ChildNodes(sender.TabIndex - 1)
        Dim objFunc = Me.GetType.GetMethod(nod.Attributes("callfunction").InnerText, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod)
        Try
            Dim sFoco = nod.Attributes("focusfound").InnerText
            ' An unknown method name leaves objFunc as Nothing, so Invoke throws and the message
            ' box shows the error. An exception from the invoked method arrives wrapped by
            ' reflection, and that wrapper's message is what is shown.
            objFunc.Invoke(Me, New Object() {sender, e})
            Dim sFocox = nod.Attributes("focusfound").InnerText
            If sFocox <> "" Then : Controls(sFocox).Focus() : End If
            nod.Attributes("focusfound").Value = sFoco

        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End Try

    End Sub

    Private Sub TextDoubleClick(sender As TextBox, e As EventArgs)

        Dim nod = xmlForm.ChildNodes(sender.TabIndex - 1)
        ' Only lock values that occur inside "03", such as "0" or "3", allow the field to be
        ' cleared by double-click.
        If ("03".Contains(nod.Attributes("lock").InnerText)) Then
            If nod.Attributes("relation").InnerText <> "" Then
                ' Clears every field sharing this node's relation value, so a code and its
                ' description are emptied together. A field without a relation loses only its own
                ' Text and Tag.
                Dim nodes = xmlForm.SelectNodes("//row[@relation='" & nod.Attributes("relation").InnerText & "']")
                Call Aplicacao.NodesMeClear(Me.Controls, nodes, New Object() {})
            Else
                sender.Text = ""
                sender.Tag = ""
            End If

            If nod.Attributes("callfunctionx").InnerText <> "" Then
                ' Found case-insensitively and called with the textbox as its only argument,
                ' unlike callfunction, which receives (sender, e).
                Dim objFunc = Me.GetType.GetMethod(nod.Attributes("callfunctionx").InnerText, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod)
                Try
                    objFunc.Invoke(Me, New Object() {sender})
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End Try
            End If


        End If

    End Sub

    ''' <summary>
    ''' Renames the route in place. Apostrophes are removed from the name rather than escaped. On a
    ''' positive return, Tag takes the new name so later restores from Tag use it, and focus moves
    ''' to the clicked label's focusfound control.
    ''' </summary>
    Private Sub EditarRota(sender As Object, e As EventArgs)
        Dim cmdSQL = "UPDate Rotas Set Rota='" & Rota.Text.Replace("'", "") & "' Where RotaNr=" & Aplicacao.DBNumber(RotaNr.Text)
        Dim iReturn = moInsertSql(cmdSQL, Nothing, Nothing)
        If iReturn > 0 Then
            Try
                Rota.Tag = Rota.Text
                Dim Indice = CType(sender, Label).TabIndex - 1
                Dim objNode = xmlForm.ChildNodes(Indice)
                Controls(objNode.Attributes("focusfound").InnerText).Focus()
            Catch ex As Exception : ex = Nothing
            End Try
        End If
    End Sub

    Private Function DeleteForm() As Integer
        Return 0
    End Function

#End Region

#Region "Eventos Form"

    Private Sub Rota_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this window's handle through AGEMDI.DDE and sets the MDI toolbar buttons from
        ' this form's access flags each time it is activated.
        AGEMDI.DDE.Text = CStr(CInt(Handle))
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, 0)
    End Sub

    Private Sub Rota_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Runs only under a debugger, and only when Mula.prgActive is 0. It sends the form name to
        ' Programador.DDE.
        If Debugger.IsAttached Then
            If Mula.prgActive = 0 Then
                Programador.DDE.Text = Me.Name & "," & Me.Name & ","
            End If
        End If
    End Sub

    Private Sub Rota_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' Unregisters the form query, clears the clipboard, drops references, resets the menu
        ' buttons, disposes the form and then calls ExitForm.
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        My.Computer.Clipboard.Clear()
        fgBrowse.DataSource = Nothing
        clsTables = Nothing
        clsCtrls = Nothing
        clsForm = Nothing
        clsLoteMinimo = Nothing
        clsKeyb = Nothing
        clsCellType = Nothing
        clsAcesso = Nothing
        clsQuery = Nothing
        xmlForm = Nothing
        xmlGrade = Nothing
        clsAcesso = Nothing
        Me.BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    Private Function FormAcessos() As Boolean
        Dim objUserApl As New QSQL.UserApl
        ' GetAcesso fills clsAcesso for this application, form name and user, and returns the
        ' access row.
        drAcesso = objUserApl.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(EPC.UserNr), clsAcesso)

        ' And evaluates both sides. The result is True only when a row was found and Ler is
        ' positive.
        Return (drAcesso IsNot Nothing) And (clsAcesso.Ler > 0)
    End Function

    Private Sub Rota_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Access is checked before SetComps, so a user without read rights never loads the XML or
        ' wires the controls.
        If FormAcessos() = False Then
            MessageBox.Show("Acesso não autorizado", Text, 0, MessageBoxIcon.Exclamation)
            Me.Close()
            Exit Sub
        End If

        If SetComps() = False Then
            Close()
            Exit Sub
        End If
        ' Centres the form in mdiRect. With a client width of 1000 and a form width of 600, X =
        ' 200.
        Me.Location = New Point(CInt((mdiRect.Width - Me.Width) / 2), CInt((mdiRect.Height - Me.Height) / 2))
        ' Every node's datafield must name a direct child control. A missing name gives Nothing
        ' and fails at obj.GetType.
        For Each node As Xml.XmlNode In xmlForm.ChildNodes
            Dim obj = Controls(node.Attributes("datafield").Value)
            Select Case obj.GetType
                Case GetType(TextBox)
                    AddHandler obj.Enter, AddressOf TextFocusGot
                    AddHandler obj.Leave, AddressOf TextFocusLost
                    AddHandler obj.Validating, AddressOf ValidControl
                    AddHandler obj.DoubleClick, AddressOf TextDoubleClick
                    ' A non-empty browse attribute means a label named "bw" plus the textbox name
                    ' exists, and its click opens the grid.
                    If node.Attributes("browse").InnerText <> "" Then
                        AddHandler Controls("bw" & obj.Name).Click, AddressOf ClickBrowse
                    End If

                Case GetType(Label)
                    ' A label with a callfunction gets lbClose's cursor and becomes clickable
                    ' through ClickObject. Every other control type only gets the focus underline.
                    If node.Attributes("callfunction").Value <> "" Then
                        obj.Cursor = lbClose.Cursor
                        AddHandler obj.MouseClick, AddressOf ClickObject
                    End If

                Case Else
                    AddHandler obj.Enter, AddressOf FocusGot
            End Select
        Next
        lbCaption.SendToBack()
    End Sub

    Private Sub CancelInput()
        ' Clears from Rota through Bairro in tab order and empties the tree, which returns the
        ' form to a blank new entry.
        ClearForm(Controls("Rota"), Bairro)
        tvEstru.Nodes.Clear()
        Rota.Focus()
    End Sub

    Private Sub ClearForm(sender As Control, senderx As Control)
        Dim ctls = Controls.OfType(Of Control).ToList()
        ' Clears the form's direct child controls whose TabIndex lies between the two bounds
        ' inclusive, in tab order, leaving grids and trees alone. ClearForm(UF, Bairro) clears UF,
        ' Municipio, Regiao and Bairro only because the tab order places them in that sequence.
        clsCtrls.ClearControls(From Ctr As Control In ctls Where Ctr.TabIndex >= sender.TabIndex And Ctr.TabIndex <= senderx.TabIndex And Not (TypeOf Ctr Is DataGridView) And Not (TypeOf Ctr Is TreeView) Order By Ctr.TabIndex)
    End Sub

    ''' <summary>
    ''' Returns False when the database check fails or no XML definition exists for this form name.
    ''' Rota_Load then closes the form.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim lReturn = False
        If CheckBDConect() Then
            xmlForm = OpenXMLElement(Me.Name)
            lReturn = xmlForm IsNot Nothing

            If lReturn = False Then
                MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML", 0, MessageBoxIcon.None)
            Else
                Call Aplicacao.XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
                ' Stores the grid's designed height in its Tag.
                fgBrowse.Tag = fgBrowse.Height
                Aplicacao.GradeStyle(fgBrowse, "Green")
            End If
        End If

        Return lReturn
    End Function

#End Region

#Region "Rotina 01 - Propriedades"

    ''' <summary>
    ''' Clears every field below Pais and adds a new root node. Unlike the other levels, this adds
    ''' no check for an existing root with the same text.
    ''' </summary>
    Private Sub PosPais(sender As TextBox)
        Call ClearForm(UF, Bairro)
        GPSLocal.Text = "País"
        Call NodeInsert(0, sender.Text)
    End Sub

    ''' <summary>
    ''' The Posx variants only clear the lower fields and blank GPSLocal. They leave the tree
    ''' unchanged.
    ''' </summary>
    Private Sub PosxPais(sender As TextBox)
        Call ClearForm(UF, Bairro)
        GPSLocal.Text = ""
    End Sub

    Private Sub PosUF(sender As TextBox)
        ClearForm(Municipio, Bairro)
        ' The text is saved first because selecting the Pais node below raises AfterSelect.
        ' TVGetIndex then clears UF through Bairro, including this box, and the saved text is
        ' written back afterwards.
        Dim SubNode As String = sender.Text
        Dim Nod01 = GetNivel(0, Pais.Text)
        If Nod01 IsNot Nothing Then
            tvEstru.SelectedNode = Nod01
            ' The node is added only when GetNivel finds no UF with this text under the selected
            ' country, so re-entering a UF does not duplicate it.
            If GetNivel(1, SubNode) Is Nothing Then : Call NodeInsert(1, SubNode) : End If
            sender.Text = SubNode
            GPSLocal.Text = "UF"
        End If
    End Sub

    Private Sub PosxUF(sender As TextBox)
        Call ClearForm(Municipio, Bairro)
        GPSLocal.Text = ""
    End Sub

    Private Sub PosMunicipio(sender As TextBox)
        Call ClearForm(Regiao, Bairro)

        Dim SubNode As String = sender.Text
        ' The municipality number is saved before selecting the UF node, because that selection
        ' runs TVGetIndex and clears the lower fields.
        Dim Mun As String = MunicipioNr.Text
        Dim Nod01 = GetNivel(1, UF.Text)

        If Nod01 IsNot Nothing Then
            tvEstru.SelectedNode = Nod01
            ' A new municipality is added only when it is not already under the selected UF.
            If GetNivel(2, SubNode) Is Nothing Then
                GPSLocal.Text = "Município"
                Call NodeInsert(2, SubNode)
                MunicipioNr.Text = Mun
                Dim tvSelect = tvEstru.SelectedNode
                tvSelect.Tag = Mun
            End If
        End If

    End Sub
    Private Sub PosxMunicipio(sender As TextBox)
        Call ClearForm(Regiao, Bairro)
        GPSLocal.Text = ""
    End Sub

    Private Sub PosRegiao(sender As TextBox)
        Call ClearForm(Bairro, Bairro)
        Dim SubNode As String = sender.Text
        Dim Nod01 = GetNivel(2, Municipio.Text)
        If Nod01 IsNot Nothing Then
            tvEstru.SelectedNode = Nod01
            ' Only a Regiao not yet under the selected Municipio is inserted.
            If GetNivel(3, SubNode) Is Nothing Then
                GPSLocal.Text = "Região"
                Call NodeInsert(3, SubNode)
            End If
        End If
    End Sub
    Private Sub PosxRegiao(sender As TextBox)
        Call ClearForm(Bairro, Bairro)
        GPSLocal.Text = ""
    End Sub

    Private Sub PosBairro(sender As TextBox)
        Dim SubNode As String = sender.Text
        Dim Nod01 = GetNivel(3, Regiao.Text)
        If Nod01 IsNot Nothing Then
            tvEstru.SelectedNode = Nod01
            ' The Bairro is added only when the selected Regiao has no child with this text.
            If GetNivel(4, SubNode) Is Nothing Then
                GPSLocal.Text = "Bairro"
                Call NodeInsert(4, SubNode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks an anchor: the selected node, or the first root when nothing is selected. Level 0
    ''' always adds a new root. A level equal to the anchor's adds a sibling, and a deeper level
    ''' adds a child of the anchor. With an empty tree only level 0 can be inserted, and a level
    ''' above the anchor's (other than 0) adds nothing.
    ''' </summary>
    Private Sub NodeInsert(nNivel As Integer, Valor As String)
        Dim tvNode As TreeNode = Nothing
        Dim NewNode As New TreeNode
        With tvEstru
            Select Case True
                Case (.Nodes.Count = 0)
                Case (.SelectedNode Is Nothing)
                    tvNode = .Nodes(0)
                Case Else
                    tvNode = .SelectedNode
            End Select

            Select Case True
                Case (nNivel = 0) : NewNode = .Nodes.Add(Valor)
                ' Sibling case: an anchor at level 2 and nNivel = 2 put the new node under the
                ' anchor's parent.
                Case (nNivel = tvNode.Level) : NewNode = tvNode.Parent.Nodes.Add(Valor)
                Case (nNivel > tvNode.Level)
                    ' Searching for the anchor's own text and level finds the anchor itself,
                    ' because GetNivel starts at the selected node. Any deeper level is then added
                    ' as a direct child. nNivel = 4 on a level-1 anchor still yields a level-2
                    ' node.
                    Dim nod01 = GetNivel(tvNode.Level, tvNode.Text)
                    If nod01 IsNot Nothing Then
                        NewNode = tvNode.Nodes.Add(Valor)
                    End If

            End Select
            .ExpandAll()
        End With
    End Sub

    ''' <summary>
    ''' Looks only at the selected node and the siblings after it, or at the first root and its
    ''' siblings when nothing is selected; a selected node above the level sought is searched
    ''' from its first child. Earlier siblings are not searched. A match needs both text and
    ''' level. Returns Nothing on an empty tree or when nothing matches.
    ''' </summary>
    Private Function GetNivel(nNivel As Integer, Valor As String) As TreeNode
        Dim vtreeNode As TreeNode = Nothing

        With tvEstru
            Dim tvNode As TreeNode
            Select Case True
                Case (.Nodes.Count = 0)
                    Return vtreeNode
                Case (.SelectedNode Is Nothing)
                    tvNode = .Nodes(0)
                Case Else
                    tvNode = .SelectedNode
            End Select
            ' Descends only one level. A selected UF (level 1) searched for level 2 starts at its
            ' first child. Searched for level 3, the search starts at the level-2 children and
            ' never matches.
            If tvNode.Level < nNivel AndAlso tvNode.Nodes.Count > 0 Then tvNode = tvNode.Nodes(0)
            Do
                ' Walks only forward through NextNode. It stops at the first node whose text and
                ' level both match.
                If tvNode.Text = Valor And tvNode.Level = nNivel Then
                    vtreeNode = tvNode
                    Exit Do
                End If
                tvNode = tvNode.NextNode
            Loop While tvNode IsNot Nothing

        End With
        Return vtreeNode
    End Function

    ''' <summary>
    ''' Clears the fields from PontoPartida through FreteMin, empties the tree and sets
    ''' Mula.Sucesso.
    ''' </summary>
    Private Sub ClearEstru(sender As TextBox)
        Call ClearForm(PontoPartida, FreteMin)
        tvEstru.Nodes.Clear()
        Mula.Sucesso = True
    End Sub


#End Region

#Region "Eventos-FM Navegador"

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' The Tag marks that the form was closed through its own close label.
        lbClose.Tag = "sair"
        Me.Close()
    End Sub

    Private Sub GPSLocal_KeyDown(sender As Object, e As KeyEventArgs) Handles GPSLocal.KeyDown
        If e.KeyCode = Keys.Down Then
            ' Fills fgBrowse through SetGPSLocal and places it directly above GPSLocal with a
            ' 2-pixel gap. vtControlCall is not set on this path, so Escape just moves to the next
            ' control.
            AGEDocs.SetGPSLocal(fgBrowse, {100, 0, 103}, 7, -1)
            fgBrowse.Location = New Point(GPSLocal.Left, GPSLocal.Top - fgBrowse.Height - 2)
            fgBrowse.Visible = True
            fgBrowse.Focus()
        End If
    End Sub

    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        Call Aplicacao.GradeCellEnter(sender, e)
    End Sub

    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        Call Aplicacao.GradeCellLeave(sender, e)
    End Sub

    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        Call Aplicacao.GradeCellPainting(sender, e)
    End Sub

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click is treated exactly like Enter on the current row.
        Call fgBrowse_KeyDown(sender, New KeyEventArgs(Keys.Enter))
    End Sub

    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown

        Dim indice = 0
        Select Case e.KeyCode
            Case Keys.Enter
                ' Copies the chosen row into the form's controls, then finishes the call recorded
                ' by ClickDown.
                Call DGRowToControls(Me, fgBrowse.CurrentRow)
                Dim txtCtrl = CType(Controls(vtControlCall(0)), TextBox)
                Dim Node = xmlForm.ChildNodes(txtCtrl.TabIndex - 1)
                ' Cleared before focus leaves the grid, so fgBrowse_LostFocus does not overwrite
                ' the new value with the old Tag text.
                vtControlCall(0) = ""
                ' While the values are resolved and the grid closes, a Validating raised on the
                ' textbox does not reach ValidControl. The handler is attached again at the end.
                RemoveHandler txtCtrl.Validating, AddressOf ValidControl
                ' With focusnfoundbw = "get", the node's get query fills the related fields. An
                ' empty get means the control named in getcodigo does the lookup instead of the
                ' caller.
                If Node.Attributes("focusnfoundbw").InnerText.ToString.ToLower = "get" Then
                    Dim txtget As TextBox
                    If Node.Attributes("get").InnerText = "" Then
                        txtget = CType(Controls(Node.Attributes("getcodigo").InnerText), TextBox)
                    Else
                        txtget = txtCtrl
                    End If
                    Call Aplicacao.XmlGetControls(txtget, xmlForm.ChildNodes(txtget.TabIndex - 1), 1, Nothing, "get", "getcodigo")
                End If
                Call DGExitBrowseForm(txtCtrl, Node)
                AddHandler txtCtrl.Validating, AddressOf ValidControl

            Case Keys.Escape
                ' With no caller, Escape moves on in tab order. With a caller, its text reverts to
                ' the last accepted value in Tag, if any, and it gets focus back.
                Select Case vtControlCall(0).ToLower
                    Case "" : fgBrowse.SelectNextControl(fgBrowse, True, True, False, True)
                    Case Else
                        Dim txtCtrl = CType(Controls(vtControlCall(0)), TextBox)
                        vtControlCall(0) = ""
                        If txtCtrl.Tag.ToString <> "" Then : txtCtrl.Text = txtCtrl.Tag : End If
                        txtCtrl.Focus()
                End Select
            Case Else
                ' Every other key goes to DGFindKey with the grid.
                Call DGFindKey(fgBrowse, e)
        End Select

    End Sub

    Private Sub fgBrowse_LostFocus(sender As Object, e As EventArgs) Handles fgBrowse.LostFocus

        ' Reached when the grid loses focus without a choice: the caller's text goes back to its
        ' Tag value. Afterwards the grid is unbound, hidden and reset, and all three vtControlCall
        ' slots are emptied.
        If vtControlCall(0) <> "" Then
            Dim ctlTbox = CType(Controls(vtControlCall(0)), TextBox)
            If ctlTbox.Tag.ToString <> "" Then : ctlTbox.Text = ctlTbox.Tag : End If
        End If

        fgBrowse.DataSource = Nothing
        fgBrowse.Visible = False
        fgBrowse.TabIndex = 0
        vtControlCall = {"", "", ""}

    End Sub

    Private Sub tvEstru_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvEstru.AfterSelect
        Call TVGetIndex()
    End Sub

    ''' <summary>
    ''' Fills the level fields from the selected node. It first clears the fields below the node's
    ''' level, then walks up to the root, writing each ancestor into its field and Tag. For a
    ''' level-3 node it sets Regiao, then Municipio (with MunicipioNr from that node's Tag), then
    ''' UF, and Pais last.
    ''' </summary>
    Private Sub TVGetIndex()
        With tvEstru
            If .SelectedNode IsNot Nothing Then
                Dim tvNode = .SelectedNode

                curNivel.Text = CStr(tvNode.Level)

                ' curNivel.Text is a string compared with integer cases, so VB converts it. A
                ' level-4 selection clears nothing here because Bairro is overwritten below.
                Select Case curNivel.Text
                    Case 0 : ClearForm(UF, Bairro)
                    Case 1 : ClearForm(Municipio, Bairro)
                    Case 2 : ClearForm(Regiao, Bairro)
                    Case 3 : ClearForm(Bairro, Bairro)
                End Select

                Do
                    curNivel.Text = CStr(tvNode.Level)
                    Select Case curNivel.Text
                        Case 0 : Exit Do
                        Case 1
                            UF.Text = tvNode.Text
                            UF.Tag = UF.Text
                        Case 2
                            Municipio.Text = tvNode.Text
                            Municipio.Tag = Municipio.Text
                            MunicipioNr.Text = tvNode.Tag
                        Case 3
                            Regiao.Text = tvNode.Text
                            Regiao.Tag = Regiao.Text
                        Case 4
                            Bairro.Text = tvNode.Text
                            Bairro.Tag = Bairro.Text
                    End Select
                    tvNode = tvNode.Parent
                Loop While tvNode.Parent IsNot Nothing
                Pais.Text = tvNode.Text
            End If
        End With

    End Sub

    Private Sub tvEstru_DoubleClick(sender As Object, e As EventArgs) Handles tvEstru.DoubleClick
        With tvEstru
            If .SelectedNode Is Nothing Then : Exit Sub : End If
            ' Levels 2 and 3 build the same kind of directions URL from the selected node and its
            ' earlier siblings.
            If .SelectedNode.Level = 2 Then
                Dim Nod As TreeNode = .SelectedNode
                Mula.var = ""
                ' Walks backward through PrevNode, prepending each stop, so stops run in sibling
                ' order up to the selected one. Siblings A, B, C under parent P with C selected
                ' give "A+-+P/B+-+P/C+-+P/". PontoPartida is added at both ends, and the URL is
                ' opened with the system's default handler.
                Do
                    Mula.var = Nod.Text & "+-+" & Nod.Parent.Text & "/" & Mula.var
                    Nod = Nod.PrevNode
                Loop While Nod IsNot Nothing
                Mula.var = "https://www.google.com.br/maps/dir/" & PontoPartida.Text & "/" & Mula.var & PontoPartida.Text
                System.Diagnostics.Process.Start(Mula.var)
                Mula.var = ""
            ElseIf .SelectedNode.Level = 3 Then
                Dim Nod As TreeNode = .SelectedNode
                Mula.var = ""
                Do
                    Mula.var = Nod.Text & "+-+" & Nod.Parent.Text & "/" & Mula.var
                    Nod = Nod.PrevNode
                Loop While Nod IsNot Nothing
                Mula.var = "https://www.google.com.br/maps/dir/" & PontoPartida.Text & "/" & Mula.var & PontoPartida.Text
                System.Diagnostics.Process.Start(Mula.var)
                Mula.var = ""
            End If
        End With
    End Sub

    Private Sub tvEstru_KeyDown(sender As Object, e As KeyEventArgs) Handles tvEstru.KeyDown
        With tvEstru : If .Nodes.Count = 0 Then : Exit Sub : End If : End With
        ' Delete removes the selected node together with its subtree.
        If e.KeyCode = Keys.Delete Then
            tvEstru.SelectedNode.Remove()
        ElseIf e.Control And e.KeyCode = Keys.Down Then
            With tvEstru
                ' Ctrl+Down moves the node one place down by inserting a clone, with its subtree,
                ' after the next sibling and then removing the original. [A, B, C] with A selected
                ' becomes [A, B, A', C] and then [B, A', C].
                Dim copied = CType(tvEstru.SelectedNode.Clone, TreeNode)
                If .SelectedNode.NextNode IsNot Nothing Then
                    .SelectedNode.Parent.Nodes.Insert(.SelectedNode.NextNode.Index + 1, copied)
                    .SelectedNode.Remove()
                    .SelectedNode = copied
                    .SelectedNode.ExpandAll()
                End If

            End With
        ElseIf e.Control And e.KeyCode = Keys.Up Then
            With tvEstru
                Dim copied = CType(tvEstru.SelectedNode.Clone, TreeNode)
                If .SelectedNode.PrevNode IsNot Nothing Then
                    ' Ctrl+Up inserts the clone before the previous sibling and then removes the
                    ' original. [A, B, C] with C selected becomes [A, C', B].
                    .SelectedNode.Parent.Nodes.Insert(.SelectedNode.PrevNode.Index, copied)
                    .SelectedNode.Remove()
                    .SelectedNode = copied
                    .SelectedNode.ExpandAll()
                End If
            End With
        End If
    End Sub

    Private Function UPDateForm() As Boolean
        Dim bReturn As Boolean = False
        ' Nothing is written unless VDUPDate passes, and it fails whenever the tree is empty.
        If VDUPDate() = False Then : Return bReturn : End If
        Dim iReturn As Integer = 0
        Dim objReg = New ValueTuple(Of Integer, String, String)(0, "", "")
        ' InserirForm saves the Rotas row first and writes the resulting RotaNr into the form. The
        ' Roteiros rows below need that number.
        objReg = InserirForm()

        iReturn = objReg.Item1
        If iReturn > 0 Then
            Dim contador = 0
            Dim txtnivel = ""
            ' Nodes are visited depth-first in pre-order. contador numbers them 0, 1, 2 and so on,
            ' and GetEstru reads rows back in that order.
            For Each Node As TreeNode In GetAllodes(tvEstru.Nodes)
                Select Case Node.Level
                    ' Nivel is the comma-separated path of sibling indexes from the root. The
                    ' second child of the first UF under the first country is "0,0,1".
                    Case 0 : txtnivel = Node.Index
                    Case 1 : txtnivel = Node.Parent.Index & "," & Node.Index
                    Case 2 : txtnivel = Node.Parent.Parent.Index & "," & Node.Parent.Index & "," & Node.Index
                    Case 3 : txtnivel = Node.Parent.Parent.Parent.Index & "," & Node.Parent.Parent.Index & "," & Node.Parent.Index & "," & Node.Index
                    Case 4 : txtnivel = Node.Parent.Parent.Parent.Parent.Index & "," & Node.Parent.Parent.Parent.Index & "," & Node.Parent.Parent.Index & "," & Node.Parent.Index & "," & Node.Index
                End Select

                Dim cmdSql = (String.Format("UPDate Roteiros Set Nivel='{0}',Descricao = '{1}' Where RotaNr={2} And Contador={3}", txtnivel, Node.Text.Replace("'", "''"), CDec(RotaNr.Text), contador))
                ' An existing row with this RotaNr and Contador is updated. When the update
                ' changes nothing, a new row is inserted. These statements run one at a time
                ' through moInsertSql, outside the transaction used by InserirForm.
                iReturn = moInsertSql(cmdSql, Nothing, Nothing)
                If iReturn = 0 Then
                    cmdSql = (String.Format("Insert Roteiros(RotaNr,Nivel,Contador,Descricao) Values({0},'{1}',{2},'{3}')", Aplicacao.DBNumber(RotaNr.Text), txtnivel, contador, Node.Text.Replace("'", "''")))
                    Call moInsertSql(cmdSql, Nothing, Nothing)
                End If
                contador += 1
            Next
            ' Deletes rows left over from a larger earlier tree. With 5 nodes, contador ends at 5
            ' and rows with Contador > 4 are removed.
            Dim cmdSQLx = String.Format("Delete Roteiros where RotaNr={0} And Contador>{1}", Aplicacao.DBNumber(RotaNr.Text), contador - 1)
            Call moInsertSql(cmdSQLx, Nothing, Nothing)
            Call CancelInput()
            bReturn = True

        Else
            ' Item3 holds the technical error and is logged. Item2 is the message shown to the
            ' user.
            If objReg.Item3 <> "" Then
                AGESaveLog(String.Format("{0}-UPDateForm", Name), objReg.Item2, objReg.Item3)
            End If

            If objReg.Item2 <> "" Then : MessageBox.Show(objReg.Item2, Text, 0, MessageBoxIcon.Information) : End If

        End If

        Return bReturn

    End Function


    Private Function VDUPDate() As Boolean
        Dim bReturn As Boolean = False
        If AUTIOSQL.CheckBDConect = False Then
            Return bReturn
        End If

        ' An empty tree blocks the save and sends focus to Rota.
        If tvEstru.Nodes.Count = 0 Then : Call Me.Controls("Rota").Focus()
        Else
            ' Mula.Sucesso is set before focusing the tree and read after it. Code that runs on
            ' that focus change can therefore set it False and stop the save.
            Mula.Sucesso = True : tvEstru.Focus() : bReturn = Mula.Sucesso
        End If
        If bReturn Then
            Dim xmlNodes = xmlForm.SelectNodes("//row[@insert='rotas' or @insert='rotas.key']").Cast(Of Xml.XmlNode).ToList()
            ' VDUPDateForm returns the name of a Rotas field that needs attention. When that
            ' control is disabled or hidden, focus goes to the control named in its node's
            ' focusfound instead.
            Dim fcFocus = Aplicacao.VDUPDateForm(Me, xmlNodes)
            If fcFocus <> "" Then
                If Controls(fcFocus).Enabled = False Or Controls(fcFocus).Visible = False Then
                    fcFocus = xmlForm.ChildNodes(Controls(fcFocus).TabIndex - 1).Attributes("focusfound").InnerText
                End If
                Controls(fcFocus).Focus() : bReturn = False
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns (1, "", "") on success. On failure Item1 is 0, Item2 holds the user message and, for
    ''' unexpected errors, Item3 holds the exception text.
    ''' </summary>
    Private Function InserirForm() As ValueTuple(Of Integer, String, String)
        Dim ret = New ValueTuple(Of Integer, String, String)(0, "", "")
        Dim xmlNodes = xmlForm.SelectNodes("//row[@insert='rotas']").Cast(Of Xml.XmlNode).ToList()
        Dim xml_Key = xmlForm.SelectNodes("//row[@insert='rotas.key']").Cast(Of Xml.XmlNode).ToList
        Dim Updt = AUTIOSQL.FormSqlUpdate(Me, xmlNodes, xml_Key, 1)
        Dim cmdSQL = "UPDate Rotas Set " & Updt(0) & " where " & Updt(1)
        Dim _Ins = AUTIOSQL.FormSqlInsert(Me, xmlNodes, 1)
        Dim cmdInsert = "Insert Into Rotas(" & _Ins(0).ToString & ") Values(" & _Ins(1).ToString & ")"
        ' One batch looks up RotaNr by the key condition. If none exists it inserts and returns
        ' SCOPE_IDENTITY(); otherwise it updates that row and returns the existing number. Either
        ' way the scalar is the route number.
        Dim CommandSQL = String.Format("Declare @ret as Decimal;{0} Select @ret=RotaNr From Rotas Where {1}{2} if @ret Is null begin{3}" & vbCrLf & " {4}{5} SELECT SCOPE_IDENTITY() ret end else begin{6} {7}{8} Select @ret ret end", vbCr, Updt(1), vbCr, vbCr, cmdInsert, vbCr, vbCr, cmdSQL, vbCr)

        Using trn As SqlTransaction = SQLConnect.BeginTransaction
            Try
                Using sqlCmd As New SqlCommand With {.CommandText = CommandSQL, .Connection = SQLConnect, .Transaction = trn}
                    Dim rt = sqlCmd.ExecuteScalar()

                    Select Case True
                        ' A numeric scalar means success, and it becomes the form's RotaNr.
                        ' Anything else raises DataException, which rolls back with that message.
                        Case IsNumeric(rt)
                            ret.Item1 = 1
                            Me.Controls("RotaNr").Text = CStr(CDec(rt))
                        Case Else : ret.Item1 = 0 : Throw New AGEClass.DataException("Não foi possível inserir Rota.")
                    End Select

                End Using

                trn.Commit()
            Catch ex As AGEClass.DataException
                trn.Rollback() : ret.Item1 = 0 : ret.Item2 = ex.Message
            Catch ex As Exception
                ' Any other failure also rolls back. It keeps the exception text for the log and
                ' shows a generic message.
                trn.Rollback() : ret.Item1 = 0 : ret.Item3 = ex.Message : ret.Item2 = "Não foi possível inserir Rota."
            End Try
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' Flattens the tree depth-first, each node followed by its whole subtree. UPDateForm's
    ''' counters depend on this order.
    ''' </summary>
    Private Function GetAllodes(node As TreeNodeCollection) As List(Of TreeNode)
        Dim list = New List(Of TreeNode)
        For Each child As TreeNode In node
            list.Add(child)
            list.AddRange(GetAllodes(child.Nodes))
        Next
        Return list
    End Function

    Private Sub GetEstru(sender As Control)
        Dim LDadosNivel As String
        Dim dadosNivel() As String
        Dim nod01 As TreeNode = Nothing
        If RotaNr.Text = "" Then : Exit Sub : End If
        Dim dtNodes = New DataTable
        ' Rows ordered by Contador come back in the same pre-order UPDateForm wrote them.
        dtNodes = AUTIOSQL.RetDataTable("Select * From Roteiros Where RotaNr=" & Aplicacao.DBNumber(RotaNr.Text) & " Order By Contador", Nothing, Nothing, 1, False, False)
        If dtNodes Is Nothing Then
            MsgBox("Não foi possível recuperar os dados da Rota.", MsgBoxStyle.Information, "Roteiros")
            Exit Sub
        End If
        tvEstru.Nodes.Clear()
        Dim txtnivel = ""
        Dim curIndice = 0
        Dim curSubIndice = 0
        Dim curSubSubIndice = 0
        Dim curSubSubSubIndice = 0
        For Each dtRow As DataRow In dtNodes.Rows
            LDadosNivel = dtRow("Nivel").ToString
            dadosNivel = Split(LDadosNivel, ",", -1, CompareMethod.Text)

            ' Only the number of comma-separated parts is used, which gives the depth. The index
            ' values themselves are ignored. Each node is attached to the most recent node of the
            ' level above, tracked in the cur index variables. Rows "0", "0,0", "0,0,0", "0,0,1"
            ' put two municipalities under the one UF.
            Select Case UBound(dadosNivel)
                Case 0
                    ' Each level's field and Tag are overwritten row by row, so after the loop
                    ' they show the last node read at that level.
                    nod01 = tvEstru.Nodes.Add(dtRow("Descricao"))
                    Pais.Text = nod01.Text
                    Pais.Tag = Pais.Text
                    curIndice = nod01.Index
                Case Else
                    Dim nod02 As TreeNode
                    nod02 = Nothing
                    Select Case UBound(dadosNivel)
                        Case 1
                            txtnivel = dtRow("Descricao").ToString
                            nod01 = tvEstru.Nodes(curIndice).Nodes.Add(txtnivel)
                            UF.Text = nod01.Text
                            UF.Tag = UF.Text
                            curSubIndice = nod01.Index
                        Case 2
                            txtnivel = dtRow("Descricao").ToString
                            nod01 = tvEstru.Nodes(curIndice).Nodes(curSubIndice).Nodes.Add(txtnivel)
                            Municipio.Text = nod01.Text
                            Municipio.Tag = Municipio.Text
                            curSubSubIndice = nod01.Index
                            ' For each municipality, the lookup refills MunicipioNr, and that
                            ' number is stored in the node's Tag for TVGetIndex.
                            Call Aplicacao.xmlControlGet(Municipio, xmlForm.ChildNodes(Municipio.TabIndex - 1), 0, 1, 0, Nothing)
                            nod01.Tag = MunicipioNr.Text
                        Case 3
                            txtnivel = dtRow("Descricao").ToString
                            nod01 = tvEstru.Nodes(curIndice).Nodes(curSubIndice).Nodes(curSubSubIndice).Nodes.Add(txtnivel)
                            Regiao.Text = nod01.Text
                            Regiao.Tag = Regiao.Text
                            curSubSubSubIndice = nod01.Index
                        Case 4
                            txtnivel = dtRow("Descricao").ToString
                            nod01 = tvEstru.Nodes(curIndice).Nodes(curSubIndice).Nodes(curSubSubIndice).Nodes(curSubSubSubIndice).Nodes.Add(txtnivel)
                            Bairro.Text = nod01.Text
                            Bairro.Tag = Bairro.Text
                    End Select
            End Select
        Next

        ' Expands the last root and every branch under its direct children.
        tvEstru.Nodes(curIndice).Expand()
        Dim nodeCount = tvEstru.Nodes(curIndice).GetNodeCount(False) - 1
        For i = 0 To nodeCount
            nod01 = tvEstru.Nodes(curIndice).Nodes(i)
            nod01.ExpandAll()
        Next


        dtNodes.Clear()
        dtNodes = Nothing
        dadosNivel = Nothing
        LDadosNivel = ""
    End Sub


    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        Me.Location = New Point(CInt((mdiRect.Width - Me.Width) / 2), CInt((mdiRect.Height - Me.Height) / 2))
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the negated click point inside the caption. Adding it to the screen cursor
        ' position on each move keeps the grabbed point under the cursor.
        mouseOffset = New Point(-e.X, -e.Y) 'Get the offset from the window corner to the cursor      
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then 'Changes the window position
            Dim mousePos As Point = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Me.Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False 'Releases the window
    End Sub

    Private Sub cmdDown_Click(sender As Object, e As EventArgs) Handles cmdDown.Click
        ' The arrow and Control flags give KeyCode Down with Control set, which is the Ctrl+Down
        ' branch in tvEstru_KeyDown.
        tvEstru_KeyDown(tvEstru, New KeyEventArgs(Keys.Down Or Keys.Control))
    End Sub

    Private Sub cmdUp_Click(sender As Object, e As EventArgs) Handles cmdUp.Click
        tvEstru_KeyDown(tvEstru, New KeyEventArgs(Keys.Up Or Keys.Control))
    End Sub

    Private Sub cmdNavegador_Click(sender As Object, e As EventArgs) Handles cmdNavegador.Click
        ' Reloads the tree from the saved Roteiros rows, then opens URLRota when it is not empty.
        Call GetEstru(sender)
        If URLRota.Text = "" Then : Exit Sub : End If
        Process.Start(URLRota.Text.ToString)
    End Sub

    Private Sub XBrowse()
        ' Reloads the XML definition and sets up the controls again.
        xmlForm = OpenXMLElement(Me.Name)
        Call Aplicacao.XmlInitControls(Me, xmlForm.ChildNodes, 1, 0, 0)
    End Sub

#End Region


End Class
