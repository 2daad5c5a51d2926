Imports System.Windows.Forms
Imports System.Xml
Imports AGE.AGEForms
Imports Newtonsoft


Partial Module Aplicacao
    ''' <summary>
    ''' Returns False to keep focus in the control. Nothing is checked unless the text changed
    ''' against Tag, compared case-insensitively and, for lookups, after ClearString with the node's
    ''' unformat setting. An unchanged field only gets the Enter-key focus move and the final Tag
    ''' reset.
    ''' </summary>
    Public Function TextBoxValidating(ctrl As TextBox, Node As XmlNode, Optional tagGet As String = "get", Optional tagCodigo As String = "getcodigo") As Boolean
        Dim Valid As Boolean = True
        Dim siFoco As Integer
        With ctrl
            If .Text <> "" Then
                Select Case Node.Attributes("vbtype").InnerText.ToLower
                    Case "decimal", "double", "integer"
                        ' A lone comma or a text made only of apostrophes counts as empty input.
                        ' Exit Function leaves the implicit result at its default, False.
                        If .Text = "," Then
                            .Text = ""
                            .Tag = ""
                            Exit Function
                        End If
                    Case "string"
                        If .Text = New String("'"c, .Text.Length) Then
                            .Text = ""
                            .Tag = ""
                            Exit Function
                        End If
                End Select
                ' The key and both focus attributes are saved first because XmlGetControls and the
                ' invoked form methods may overwrite them; each path below puts the saved values
                ' back.
                siFoco = Mula.key
                Dim FocusFound As String = Node.Attributes("focusfound").InnerText
                Dim FocusNFound As String = Node.Attributes("focusnfound").InnerText
                If Node.Attributes(tagGet).InnerText <> "" Then
                    Dim sUnFormat As String = Node.Attributes("unformat").InnerText
                    If Not (ctrl.Tag Is Nothing) Then
                        If ClearString(.Tag.ToString, sUnFormat).ToLower <> ClearString(.Text, sUnFormat).ToLower Then
                            ' Passes 0 when the last key was Enter and -1 otherwise.
                            If Not XmlGetControls(ctrl, Node, If(Mula.key = Keys.Enter, 0, -1), Nothing, tagGet, tagCodigo) Then
                                ' The lookup may have written a new not-found target into
                                ' focusnfound; it is read here and the original is restored at
                                ' once. Focus is then allowed to leave only if there is no target
                                ' or the target comes later in tab order, e.g. target TabIndex 5
                                ' versus this control's 3 gives True.
                                Dim ZeroFound As String = Node.Attributes("focusnfound").InnerText
                                Node.Attributes("focusnfound").Value = FocusNFound
                                If ZeroFound = "" Then
                                    Return Valid
                                ElseIf ctrl.Parent.Controls(ZeroFound).TabIndex > ctrl.TabIndex Then
                                    Return Valid
                                Else
                                    Return False
                                End If
                            Else
                                ' On success the target the lookup put in focusfound gets focus. A
                                ' grid target also gets its current cell set to row 0 of its first
                                ' visible column.
                                Dim ZeroFound As String = Node.Attributes("focusfound").InnerText
                                Node.Attributes("focusfound").Value = FocusFound
                                If ZeroFound <> "" Then
                                    ctrl.Parent.Controls(ZeroFound).Focus()
                                    If TypeOf ctrl.Parent.Controls(ZeroFound) Is DataGridView Then
                                        Dim dc As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(DirectCast(ctrl.Parent.Controls(ZeroFound), DataGridView)).FirstOrDefault
                                        DirectCast(ctrl.Parent.Controls(ZeroFound), DataGridView).CurrentCell = DirectCast(ctrl.Parent.Controls(ZeroFound), DataGridView)(dc.Index, 0)
                                    End If
                                    Return True
                                Else
                                    Return True
                                End If
                            End If
                        End If
                    End If
                ElseIf Node.Attributes("callfunction").InnerText <> "" Then
                    ' With no lookup configured, a changed value runs the method named in
                    ' callfunction. If the parent has a control named CallFunctions, the name is
                    ' written to its Text instead of being invoked here.
                    If Not (ctrl.Tag Is Nothing) AndAlso .Tag.ToString.ToLower <> .Text.ToLower Then
                        ' Sucesso is preset to True, so only the invoked method or a thrown
                        ' exception can make the field invalid.
                        Mula.Sucesso = True
                        If ctrl.Parent.Controls("CallFunctions") IsNot Nothing Then
                            ctrl.Parent.Controls("CallFunctions").Text = Node.Attributes("callfunction").InnerText
                        Else
                            Try
                                ' Late-bound call of a non-public instance method on the parent,
                                ' matched case-insensitively, with the text box as its only
                                ' argument.
                                ctrl.Parent.GetType().InvokeMember(Node.Attributes("callfunction").InnerText,
                                                     Reflection.BindingFlags.Instance Or Reflection.BindingFlags.InvokeMethod Or
                                                     Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.IgnoreCase,
                                                     Nothing, ctrl.Parent, New Object() {ctrl})
                            Catch ex As Exception
                                MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
                                Mula.Sucesso = False
                            End Try
                        End If
                        Valid = Mula.Sucesso

                        If Not Valid Then
                            ' If the called method changed focusfound, the original is restored
                            ' and key is set to -1, and only Tag is cleared. Otherwise the
                            ' rejected text is wiped as well. Either way focus stays here.
                            If FocusFound <> Node.Attributes("focusfound").InnerText Then
                                Node.Attributes("focusfound").Value = FocusFound
                                Mula.key = -1
                                ctrl.Tag = ""
                                Return Valid
                            Else
                                ctrl.Text = ""
                                ctrl.Tag = ""
                                Return Valid
                            End If
                        End If
                    End If
                End If
                ' Restores the key that XmlGetControls may have replaced. Enter then moves to the
                ' enabled focusfound control, and the key is reset so a later validation does not
                ' act on the same Enter.
                Mula.key = siFoco
                If Mula.key = Keys.Enter Then
                    If Node.Attributes("focusfound").InnerText.ToString <> "" Then
                        If ctrl.Parent.Controls(Node.Attributes("focusfound").InnerText.ToString).Enabled Then ctrl.Parent.Controls(Node.Attributes("focusfound").InnerText.ToString).Focus()
                    End If
                    Mula.key = Nothing
                End If
                Node.Attributes("focusfound").Value = FocusFound
            ElseIf Node.Attributes("callfunctionx").InnerText <> "" And Not ctrl.Tag = "" Then
                ' Despite its name, this holds the original focusnfound value, which is restored
                ' after callfunctionx runs.
                Dim FocusFound As String = Node.Attributes("focusnfound").InnerText.ToString
                If ctrl.Parent.Controls("CallFunctions") IsNot Nothing Then
                    ctrl.Parent.Controls("CallFunctions").Text = Node.Attributes("callfunctionx").InnerText
                Else
                    Try
                        ctrl.Parent.GetType().InvokeMember(Node.Attributes("callfunctionx").InnerText,
                                                                 Reflection.BindingFlags.Instance Or Reflection.BindingFlags.InvokeMethod Or
                                                                 Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.IgnoreCase,
                                                                 Nothing, ctrl.Parent, New Object() {ctrl})
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
                    End Try
                End If
                Dim MeFocus As String = Node.Attributes("focusnfound").InnerText.ToString
                Node.Attributes("focusnfound").Value = FocusFound
                ' A new non-empty target set by the method wins. For example, "txtA" changed to
                ' "txtB" focuses txtB. An untouched "txtA" yields "" and no focus move. When the
                ' method cleared it, the original target is still used.
                Select Case FocusFound.ToLower <> MeFocus.ToLower And MeFocus <> ""
                    Case True
                        FocusFound = MeFocus
                    Case False
                        If FocusFound = MeFocus Then FocusFound = ""
                End Select

                If Not FocusFound = "" AndAlso ctrl.Parent.Controls(FocusFound).Enabled Then ctrl.Parent.Controls(FocusFound).Focus()

            Else
                ' With nothing to validate, focus only jumps to focusfound when that control lies
                ' earlier in tab order.
                If Node.Attributes("focusfound").InnerText <> "" Then
                    Dim FocusName As String = Node.Attributes("focusfound").InnerText
                    With ctrl.Parent.Controls(FocusName)
                        If .TabIndex < ctrl.TabIndex Then .Focus()
                    End With
                End If
            End If
            ' Every path that reaches here clears Tag, so the next validation treats any non-empty
            ' text as changed.
            .Tag = ""
        End With
        ' Valid can only be True here, because every False outcome returns earlier.
        Return Valid
    End Function
    ''' <summary>
    ''' Ini and Fim are inclusive indexes into the node list. A field's browse button, named "bw"
    ''' plus the field name, follows the field's Enabled state.
    ''' </summary>
    Public Sub XMLEnabled(Frm As Form, xml As XmlNodeList, Ini As Integer, Fim As Integer, TF As Boolean)
        Dim iCont As Integer
        For iCont = Ini To Fim
            Frm.Controls(xml(iCont).Attributes("datafield").InnerText).Enabled = TF
            If xml(iCont).Attributes("browse").InnerText <> "" Then
                Frm.Controls("bw" & xml(iCont).Attributes("datafield").InnerText).Enabled = TF
            End If
        Next
    End Sub
    ''' <summary>
    ''' When showing, a field becomes visible only if its width attribute is positive, so zero-width
    ''' fields stay hidden. aCtrls follow TF, while xCtrls always take the opposite state.
    ''' </summary>
    Public Sub NodesMeVisible(Frm As Control.ControlCollection, ByVal Nodes As XmlNodeList, TF As Boolean, ByVal aCtrls As Array, ByVal xCtrls As Array)
        Dim sCampo As String = ""
        Dim dWidth As Decimal
        Dim iX As Integer
        Dim iY As Integer
        For Each X As XmlNode In Nodes
            sCampo = X.Attributes("datafield").Value.ToString
            dWidth = X.Attributes("width").Value
            If TF Then
                Frm(sCampo).Visible = dWidth > 0
            Else
                Frm(sCampo).Visible = TF
            End If
            Frm(sCampo).BringToFront()
        Next
        For iY = 0 To aCtrls.Length - 1
            Frm.Item(aCtrls(iY)).BringToFront()
            Frm.Item(aCtrls(iY)).visible = TF
        Next
        For iX = 0 To xCtrls.Length - 1
            Frm.Item(xCtrls(iX)).Visible = Not TF
        Next
    End Sub
    ''' <summary>
    ''' Nodes with width 0 or less are skipped entirely and keep their current visibility.
    ''' </summary>
    Public Sub XMLTFVisible(Frm As Form, NodeList As List(Of XmlNode), TF As Boolean)
        Dim Campo As String = ""
        For Each n As XmlNode In NodeList
            If n.Attributes("width").Value > 0 Then
                Campo = n.Attributes("datafield").Value.ToString
                Frm.Controls(Campo).Visible = TF
                Frm.Controls(Campo).BringToFront()
                If n.Attributes("browse").InnerText <> "" Then
                    Frm.Controls("bw" & Campo).Visible = TF
                    Frm.Controls("bw" & Campo).BringToFront()
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Select Case on GetType matches exact types only, so controls derived from TextBox, Label or
    ''' CheckBox are left untouched. Labels whose datatype is "label" keep their text.
    ''' </summary>
    Public Sub NodesMeClear(Frm As Control.ControlCollection, ByVal Nodes As XmlNodeList, ByVal aCtrls As Array)
        Dim sCampo As String = ""
        For Each node As XmlNode In Nodes
            sCampo = node.Attributes("datafield").Value.ToString
            Dim c = Frm(sCampo)
            Select Case c.GetType
                Case GetType(TextBox)
                    c.Text = ""
                    c.Tag = ""
                Case GetType(Label)
                    If node.Attributes("datatype").InnerText.ToLower <> "label" Then c.Text = ""
                Case GetType(CheckBox)
                    DirectCast(c, CheckBox).Checked = False
            End Select
        Next
        Dim iCont As Integer
        For iCont = 0 To aCtrls.Length - 1
            ' Extra controls get the same clearing, except that labels are not handled in this
            ' list.
            Dim ctrl = CType(Frm.Item(aCtrls(iCont)), Control)
            Select Case ctrl.GetType
                Case GetType(TextBox)
                    ctrl.Text = ""
                    ctrl.Tag = ""
                Case GetType(CheckBox)
                    DirectCast(ctrl, CheckBox).Checked = False
            End Select
        Next
    End Sub
    Public Sub XMLClearControls(Frm As Form, NodeList As List(Of XmlNode))
        Dim Campo As String = ""
        For Each n As XmlNode In NodeList
            Campo = n.Attributes("datafield").Value.ToString
            Select Case Frm.Controls(Campo).GetType
                Case GetType(TextBox)
                    Frm.Controls(Campo).Text = ""
                    Frm.Controls(Campo).Tag = ""
                Case GetType(CheckBox)
                    DirectCast(Frm.Controls(Campo), CheckBox).Checked = False
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Fields and aCtrls take TF, and xCtrls take the opposite. Nothing depends on the control type
    ''' here.
    ''' </summary>
    Public Sub NodesMeEnabled(Frm As Control.ControlCollection, ByVal Nodes As XmlNodeList, TF As Boolean, ByVal aCtrls As Array, ByVal xCtrls As Array)
        Dim sCampo As String = ""
        For Each X As XmlNode In Nodes
            sCampo = X.Attributes("datafield").Value.ToString
            Dim c = Frm(sCampo)
            c.Enabled = TF
        Next
        For Index = 0 To aCtrls.Length - 1
            Frm.Item(aCtrls(Index)).Enabled = TF
        Next
        For Index = 0 To xCtrls.Length - 1
            Frm.Item(xCtrls(Index)).Enabled = Not TF
        Next
    End Sub
    Public Sub XMLTFEnabled(Frm As Form, NodeList As List(Of XmlNode), TF As Boolean)
        Dim Campo As String = ""
        For Each n As XmlNode In NodeList
            Campo = n.Attributes("datafield").Value.ToString
            ' For text boxes, the browse button's visibility follows TF, not its Enabled state.
            ' Controls of any type other than the four listed are left unchanged.
            Select Case Frm.Controls(Campo).GetType
                Case GetType(TextBox)
                    Frm.Controls(Campo).Enabled = TF
                    If n.Attributes("browse").InnerText <> "" Then
                        Frm.Controls("bw" & Campo).Visible = TF
                    End If
                Case GetType(CheckBox), GetType(CButtonLib.CButton), GetType(AGEButton)
                    Frm.Controls(Campo).Enabled = TF
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Empty or Nothing input gives "0". Otherwise the number is read with CultureUser's separators
    ''' and written with CultureBD's. For example, "1,5" under a comma-decimal user culture becomes
    ''' "1.5" if the BD culture uses a period.
    ''' </summary>
    Public Function DBNumber(Number As Object) As String
        If String.IsNullOrEmpty(Number) Then Return "0"
        Return Decimal.Parse(Number, CultureUser).ToString(CultureBD)
    End Function
    Public Function UserDec(Number As Object) As Decimal
        Dim ret As Decimal
        ' Empty input yields 0. The outer Convert.ToDecimal receives a Decimal already, so the
        ' value comes from Decimal.Parse under CultureUser.
        If String.IsNullOrEmpty(Number) Then
            ret = 0
        Else
            ret = Convert.ToDecimal(Decimal.Parse(Number, CultureUser), CultureUser)
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Returns the text between the first case-insensitive match of Chave and the next "]". For
    ''' example, msg "[cod=42]" with Chave "cod=" gives ini 2 and fin 8, and Substring(5, 2) returns
    ''' "42". It returns "" if either is missing.
    ''' </summary>
    Public Function ParseMsgs(msg As String, Chave As String) As String
        Dim ini As Integer = InStr(1, msg, Chave, vbTextCompare)
        Dim iChave As Integer = Chave.Length
        If ini > 0 Then
            Dim fin As Integer = InStr(ini, msg, "]")
            If fin > 0 Then
                Return msg.Substring(ini + iChave - 1, fin - ini - iChave)
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Exit For leaves only the inner loop. When several Elemento elements hold a child named sItem
    ''' (case-insensitive), the last one's text is returned; with no match the result is "".
    ''' </summary>
    Public Function retItemNode(ByRef Doc As XmlDocument, ByRef Elemento As String, ByRef sItem As String) As String
        Dim Ret As String = ""
        Dim xNode As XmlNodeList = Doc.GetElementsByTagName(Elemento)
        For eCont = 0 To xNode.Count - 1
            For iCont = 0 To xNode(eCont).ChildNodes.Count - 1
                If xNode(eCont).ChildNodes(iCont).Name.ToLower = sItem.ToLower Then
                    Ret = xNode(eCont).ChildNodes(iCont).InnerText
                    Exit For
                End If
            Next
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' True means the key is accepted. KeyData includes modifiers, so the navigation and
    ''' Ctrl+C/Ctrl+V cases match only those exact combinations.
    ''' </summary>
    Public Function KeybTextBox(sender As TextBox, e As KeyEventArgs, xNode As XmlNode) As Boolean
        Dim bAccept As Boolean = False
        Select Case e.KeyData
            Case Keys.End, Keys.Home, Keys.Left, Keys.Up, Keys.Right, Keys.Down
                Return True
            Case Keys.Control + Keys.C
                My.Computer.Clipboard.Clear()
                If sender.Text <> "" Then
                    My.Computer.Clipboard.SetText(sender.Text)

                End If
                Return False
            Case Keys.Control + Keys.V
                ' The pasted text is stripped of the unformat characters and trimmed of
                ' whitespace, since an empty Char array trims whitespace. It is then cut to
                ' MaxLength. Non-string types take it only if it is numeric. Tag is reset so
                ' validation later sees the value as changed.
                Dim sCopy As String = My.Computer.Clipboard.GetText
                If sCopy <> "" Then
                    sCopy = ClearString(sCopy, xNode.Attributes("unformat").InnerText.ToLower)
                    sCopy = sCopy.TrimStart(New Char() {}).TrimEnd(New Char() {})
                    If sender.MaxLength < sCopy.Length Then sCopy = sCopy.Substring(0, sender.MaxLength)
                    Select Case xNode.Attributes("vbtype").InnerText.ToLower
                        Case "string", "char"
                            sender.Text = sCopy
                        Case Else
                            If IsNumeric(sCopy) Then sender.Text = sCopy
                    End Select
                    sender.Tag = ""
                    sCopy = ""
                End If
                Return False
            Case Else
                Select Case xNode.Attributes("vbtype").InnerText.ToLower
                    Case "integer", "double", "decimal", "date", "number"
                        If e.Shift Then Return False
                        ' iXc is the number of characters after the comma, or -1 if there is none.
                        ' iXs is the allowed decimal places, and Val gives 0 for a non-numeric
                        ' attribute.
                        Dim iXc = StrReverse(sender.Text).IndexOf(",")
                        Dim iXs As Integer = CInt(Val(xNode.Attributes("decimal").Value))
                        If iXc = -1 And iXs > 0 And Not (e.KeyCode = Keys.Oemcomma Or e.KeyCode = Keys.Decimal) Then
                            ' Space is reserved for the comma and the decimals. For example, with
                            ' MaxLength 10 and 2 decimals, a comma-less text stops at 7 characters
                            ' unless the key is a comma.
                            If sender.TextLength = (sender.MaxLength - (iXs + 1)) Then
                                bAccept = False
                                Return bAccept
                            End If
                        End If
                        ' D0-D9 are the top-row digits and NumPad0-NumPad9 the numpad digits.
                        If ((e.KeyCode >= Keys.D0 And e.KeyCode <= Keys.D9) Or (e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9)) Or e.KeyCode = Keys.Oemcomma Or e.KeyCode = Keys.Decimal Then
                            Dim xSelectAll = (sender.SelectionLength = sender.TextLength)
                            Select Case True
                                ' A comma is refused when no decimals are allowed. A second comma,
                                ' or a digit once the decimals are full (e.g. "12,34" with 2
                                ' decimals gives iXc 2), is accepted only when the whole text is
                                ' selected, whatever the caret position.
                                Case (e.KeyCode = Keys.Oemcomma) And iXs = 0
                                    bAccept = False
                                Case (e.KeyCode = Keys.Oemcomma) And iXc > -1
                                    bAccept = xSelectAll
                                Case (e.KeyCode = Keys.Decimal) And iXs = 0
                                    bAccept = False
                                Case (e.KeyCode = Keys.Decimal) And iXc > -1
                                    bAccept = xSelectAll
                                Case (iXc >= iXs)
                                    bAccept = xSelectAll
                                Case Not xSelectAll And sender.TextLength = sender.MaxLength
                                    bAccept = False
                                Case Else
                                    bAccept = True
                            End Select
                        Else
                            ' Other keys are refused for numeric types. The exception is type
                            ' "number", which accepts a minus sign only as the first character.
                            If xNode.Attributes("vbtype").InnerText.ToLower = "number" Then
                                bAccept = (e.KeyCode = Keys.OemMinus Or e.KeyCode = Keys.Subtract) And (sender.Text = "")
                            End If
                        End If
                    Case "keyconta"
                        ' The result of KeyContas is inverted to give acceptance.
                        bAccept = Not KeyContas(sender, e)
                    Case Else
                        bAccept = True
                End Select
        End Select
        Return bAccept
    End Function
    Public Function SetGetNode(Node As XmlNode, Optional tagGet As String = "get", Optional tagCodigo As String = "getcodigo") As Boolean
        Dim Retorno = True
        ' Only a get attribute that does not already contain "select " (case-insensitive) is
        ' filled by xmlsetconsulta. A failure shows a message naming the node's caption and
        ' returns False.
        If InStr(1, Node.Attributes(tagGet).InnerText, "select ", vbTextCompare) = 0 Then
            If Not xmlsetconsulta(Node, tagGet, tagCodigo) Then
                Retorno = False
                MessageBox.Show("Não encontrada Consulta de " & Node.Attributes("caption").InnerText, "Dicionário Consulta", MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        End If
        Return Retorno
    End Function
End Module
