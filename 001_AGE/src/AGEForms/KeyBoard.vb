' Filters keystrokes and handles clipboard copy and paste for form text boxes, and handles Enter
' and Space for check boxes. KeybTxtBox is the entry point for text boxes. It lets navigation keys
' through, sends Ctrl+C and Ctrl+V to KeybCopy and KeybPaste, and checks any other key against
' Keyb.Num.Tipo and Keyb.Num.Dec. KeybPaste reads the box's Tag as an XML element whose attributes
' give the value type, format and characters to strip. It writes that element back into the Tag
' after each paste. KeybCheckBox moves focus on Enter and toggles the box on Space.
Imports System.Globalization

Namespace AGEForms
Public Class KeyBoard
    Private Sub KeybCopy(Text As String)
        ' The clipboard is cleared first, so copying an empty box leaves it empty; SetText is
        ' skipped because it rejects an empty string.
        My.Computer.Clipboard.Clear()
        If Text <> "" Then
            My.Computer.Clipboard.SetText(Text)
        End If
    End Sub

    Private Sub KeybPaste(sender As TextBox)
        Dim Text As String = My.Computer.Clipboard.GetText()
        Dim tipo As String
        If Text = "" Or sender.Tag Is Nothing Then Exit Sub

        ' An empty Tag means no type rules apply, so the clipboard text is pasted as is.
        If sender.Tag = "" Then
            sender.Text = Text
        Else
            Dim xlin As XElement = XElement.Parse(sender.Tag)
            Dim Unformat As String = xlin.@unformat

            Text = Aplicacao.ClearString(Text, Unformat)
            Text = Text.TrimStart().TrimEnd()
            ' Truncates to the box's MaxLength; with MaxLength 5, "123456" becomes "12345".
            If sender.MaxLength < Text.Length Then
                Text = Text.Substring(0, sender.MaxLength)
            End If
            tipo = xlin.@vbtype.ToLower
            If tipo = "double" OrElse tipo = "decimal" OrElse tipo = "integer" OrElse tipo = "number" OrElse tipo = "float" Then
                ' Non-numeric text is not pasted, and the tag attribute keeps its value.
                If IsNumeric(Text) Then
                    If xlin.@datatype.ToLower <> "string" Then
                        ' For a non-string datatype, numeric text is parsed as a Decimal with
                        ' currency symbols and exponents allowed, and the parsed value is assigned
                        ' to the box.
                        Dim n As Decimal = Decimal.Parse(Text, NumberStyles.Currency Or NumberStyles.AllowExponent)
                        sender.Text = n
                        xlin.@tag = ""
                    Else
                        sender.Text = Text
                        xlin.@tag = ""
                    End If
                End If
            ElseIf tipo = "date" Then
                Dim dt As String = Aplicacao.FormataDados(Text, xlin.@formato, xlin.@vbtype, 0)
                ' Only the formatted value is checked as a date; the box still receives the
                ' unformatted Text.
                If IsDate(dt) Then
                    sender.Text = Text
                    xlin.@tag = ""
                End If
            Else
                sender.Text = Text
                xlin.@tag = ""
            End If
            ' The element is stored back even when the paste was rejected.
            sender.Tag = xlin.ToString
        End If

    End Sub

    Public Function KeybTxtBox(sender As TextBox, e As KeyEventArgs) As Boolean

        Dim hand As Boolean = False
        Select Case e.KeyData
            Case Keys.End, Keys.Home, Keys.Left, Keys.Up, Keys.Right, Keys.Down
                hand = True
            Case Keys.Control Or Keys.C
                KeybCopy(sender.Text)
            Case Keys.Control Or Keys.V
                KeybPaste(sender)
            Case Else
                ' Here hand is still False, so Shift combinations return True.
                If e.Shift Then Return Not hand
                Select Case Keyb.Num.Tipo
                    Case "double", "decimal", "number"
                        Dim dec As Integer = Keyb.Num.Dec
                        ' Searching the reversed text gives the count of characters after the last
                        ' comma: "12,34" reverses to "43,21", where the comma is at index 2.
                        Dim virg As Integer = StrReverse(sender.Text).IndexOf(",")
                        Dim isavirg As Boolean = (e.KeyCode = Keys.Oemcomma Or e.KeyCode = Keys.Decimal)
                        If virg = -1 And dec > 0 And Not isavirg Then
                            ' This keeps room for the comma and decimals: with MaxLength 10 and
                            ' Dec 2, a key is refused once the text reaches 7 characters, unless
                            ' all of it is selected.
                            If sender.TextLength = sender.MaxLength - (dec + 1) And sender.SelectionLength <> sender.TextLength Then
                                hand = False
                                Return hand
                            End If
                        End If
                        Dim isNumber As Boolean = ((e.KeyCode >= Keys.D0 And e.KeyCode <= Keys.D9) Or (e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9)) Or e.KeyCode = Keys.Oemcomma Or e.KeyCode = Keys.Decimal
                        If isNumber Then
                            Dim SelAll As Boolean = sender.SelectionLength = sender.TextLength
                            Select Case True
                                Case e.KeyCode = Keys.Oemcomma And dec = 0
                                    hand = False
                                Case e.KeyCode = Keys.Oemcomma And virg > -1
                                    hand = SelAll
                                Case e.KeyCode = Keys.Decimal And dec = 0
                                    hand = False
                                Case e.KeyCode = Keys.Decimal And virg > -1
                                    hand = SelAll
                                ' Once Dec decimals are typed, a further digit is accepted only if
                                ' it replaces the whole selected text.
                                Case virg >= dec
                                    hand = SelAll
                                Case Else
                                    hand = True
                            End Select
                        Else
                            ' A minus sign is accepted only as the first character, and only when
                            ' Tipo is "number".
                            hand = ((e.KeyCode = Keys.OemMinus Or e.KeyCode = Keys.Subtract) And sender.Text = "" And Keyb.Num.Tipo = "number")
                        End If
                    Case "integer", "date"
                        hand = ((e.KeyCode >= Keys.D0 And e.KeyCode <= Keys.D9) Or (e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9))

                    Case "keyconta"
                        hand = Not Aplicacao.KeyContas(sender, e)

                    Case Else
                        hand = True
                End Select

        End Select
        Return hand
    End Function

    Public Function KeybCheckBox(sender As CheckBox, e As KeyEventArgs) As Boolean
        Dim hand As Boolean = False
        Select Case e.KeyData
            Case Keys.Enter
                ' Moves focus forward among tab stops and nested children, wrapping to the first
                ' control after the last.
                sender.Parent.SelectNextControl(sender, True, True, False, True)
                hand = True
            Case Keys.Space
                ' The Tag must hold XML here; its callfunction attribute decides whether the click
                ' handler runs.
                Dim xlin As XElement = XElement.Parse(sender.Tag)
                sender.Checked = Not sender.Checked
                If xlin.@callfunction <> "" Then
                    'clique do mouse
                    Dim fc As FormControls = New FormControls()
                    fc.ClickControl(sender, New EventArgs())
                End If
                hand = False
            Case Else
                hand = True
        End Select

        Return hand
    End Function

End Class
End Namespace
