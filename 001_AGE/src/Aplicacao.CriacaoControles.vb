' Lays out a Windows Forms form from a list of XML field nodes. It creates text boxes, labels and
' check boxes, or it moves controls that already exist under the node's datafield name. Fragment
' nodes become Galdenix labels or buttons styled by OForm.Funcs.XEControlsProp, while every other
' node is read for position, size, colors, font, alignment, format and lock flags. The function
' also writes into the XML: it stores each node's resolved decimal count and numeric format, and
' adds an mcve attribute holding the control's final visible and enabled state. A node's position
' in the list becomes its TabIndex, so document order is tab order.
Imports System.IO
Imports System.Xml
Partial Module Aplicacao

    ''' <summary>
    ''' Mov is passed to GetNodeDecimal to resolve decimals. With drawXml = 1, browse text boxes are
    ''' narrowed and no browse label is added. With lbVisual = 1, browse labels show the VisualFind
    ''' image. The return value is 1 whenever the loop completes; missing attributes or malformed
    ''' color strings raise exceptions instead.
    ''' </summary>
    Public Function XmlInitControls(ByVal Frm As System.Windows.Forms.Form, ByVal Nodes As XmlNodeList, _
                                    Optional ByVal Mov As Integer = 1, Optional ByVal drawXml As Integer = 0, Optional ByVal lbVisual As Integer = 0) As Integer
        ' Used only to resolve each node's decimal count through GetNodeDecimal.
        Dim class_nodes As New AGE.Comercial.Nodes
        ' i counts every node, fragments included, and becomes TabIndex. rget is 1 when the node
        ' reuses a control already on the form; this stops a second Controls.Add and keeps the
        ' existing font when the node gives none. largura is Decimal because its fractional part
        ' acts as a hide flag.
        Dim i As Integer = 0, top As Integer = 0, left As Integer = 0, height As Integer = 0,
            largura As Decimal, field As String = "", decimais As Integer = 0, focus As Integer = 0, rget As Integer = 0
        Dim FindSize As Size
        Dim tbString As System.Windows.Forms.TextBox, tbChar As System.Windows.Forms.Label,
            tbLabel As System.Windows.Forms.Label, tbCheck As System.Windows.Forms.CheckBox, node As XmlNode, atr As XmlAttribute,
            myXControl As System.Windows.Forms.Control, myXElement As XElement, fldLabel As Galdenix.Label, fldButton As Galdenix.Button
        ' The wait cursor stays on for the whole build and is restored only at the normal end of
        ' the function.
        Cursor.Current = Cursors.WaitCursor
        ' FindSize is the browse button size. It is copied from a VisualFind control if the form
        ' has one, else it is 16 by 18 pixels; browse text boxes and their "bw" labels are sized
        ' from it.
        If Not Frm.Controls("VisualFind") Is Nothing Then FindSize = Frm.Controls("VisualFind").Size Else FindSize = New Size(16, 18)

        For Each node In Nodes
            i += 1
            ' Fragment nodes are recognised by an optional type attribute. Nodes without it go to
            ' the field branch, which requires top, left, width, height and datafield attributes.
            If Not node.Attributes("type") Is Nothing AndAlso node.Attributes("type").Value = "fraglabel" Then
                fldLabel = New Galdenix.Label
                Frm.Controls.Add(fldLabel)
                fldLabel.BringToFront()
                ' Parsing the node's OuterXml gives a standalone element detached from the
                ' XmlDocument, so removing children below leaves the source node untouched.
                myXElement = New XElement(XElement.Parse(node.OuterXml))
                OForm.Funcs.XEControlsProp(fldLabel, myXElement, True)
                fldLabel.Tag = myXElement.ToString
            ElseIf Not node.Attributes("type") Is Nothing AndAlso node.Attributes("type").Value = "fragbutton" Then
                fldButton = New Galdenix.Button
                Frm.Controls.Add(fldButton)
                fldButton.BringToFront()
                myXElement = New XElement(XElement.Parse(node.OuterXml))
                OForm.Funcs.XEControlsProp(fldButton, myXElement, True)
                ' A Box child styles the button's inner BoxLabel control and is then removed, so
                ' the XML stored in Tag describes only the button itself.
                If myXElement.Element("Box") IsNot Nothing Then
                    Dim myXElementyBox As XElement = myXElement.Element("Box")
                    OForm.Funcs.XEControlsProp(fldButton.Controls("BoxLabel"), myXElementyBox, True)
                    myXElementyBox.Remove()
                End If
                fldButton.Tag = myXElement.ToString
            Else
                ' TryParse writes 0 on failure, so a non-numeric top, left, width or height
                ' becomes 0 rather than keeping the previous node's value.
                Integer.TryParse(node.Attributes("top").InnerText, top)
                Integer.TryParse(node.Attributes("left").InnerText, left)
                Decimal.TryParse(node.Attributes("width").InnerText, largura)
                Integer.TryParse(node.Attributes("height").InnerText, height)
                field = node.Attributes("datafield").Value
                ' The mcve attribute is added now and filled in after the type branch;
                ' SetNamedItem replaces any mcve already on the node.
                atr = node.OwnerDocument.CreateAttribute("mcve")
                node.Attributes.SetNamedItem(atr)
                rget = 0

                ' A zero width becomes 0.01, whose fractional part hides the control: CInt(0.01)
                ' is 0, so largura - CInt(largura) is 0.01, not 0. Likewise width "120" shows a
                ' control 120 wide, while "120.5" hides it, and CInt's banker's rounding gives it
                ' a width of 120.
                If largura = 0 Then largura += 0.01
                Select Case node.Attributes("vbtype").InnerText.ToString.ToLower
                    ' All these types share one text box path. Later steps differ only in
                    ' disabling shortcuts for non-string types and in choosing the numeric format.
                    Case "string", "char", "double", "decimal", "number", "integer", "date", "datetime", "keyconta"
                        Dim atrProp As XmlAttribute
                        ' A new text box takes its font, colors, border and multiline setting from
                        ' the node; a reused one keeps its own styling and only has its visibility
                        ' updated here.
                        If Frm.Controls(field) Is Nothing Then
                            tbString = New System.Windows.Forms.TextBox With {
                                .Name = field,
                                .Visible = largura - CInt(largura) = 0,
                                .BorderStyle = BorderStyle.None
                            }
                            atrProp = node.Attributes.GetNamedItem("font")
                            If Not atrProp Is Nothing AndAlso atrProp.InnerText <> "" Then
                                Dim fontConv As New FontConverter
                                tbString.Font = CType(fontConv.ConvertFromString(atrProp.InnerText), Font)
                            Else
                                tbString.Font = Keyb.BoxText.Font
                            End If
                            atrProp = node.Attributes.GetNamedItem("backcolor")
                            ' The Keyb.BoxText colors are passed as the fallback used when the
                            ' node gives no color.
                            CtrlBackColor(tbString, atrProp, Keyb.BoxText.ColorBack)
                            atrProp = node.Attributes.GetNamedItem("forecolor")
                            CtrlForeColor(tbString, atrProp, Keyb.BoxText.ColorFore)
                            atrProp = node.Attributes.GetNamedItem("border")
                            ' Only a border value of -1 gives a 3D border; any other value leaves
                            ' BorderStyle.None.
                            If Not atrProp Is Nothing Then If Val(atrProp.InnerText) = -1 Then tbString.BorderStyle = BorderStyle.Fixed3D
                            atrProp = node.Attributes.GetNamedItem("multline")
                            If Not atrProp Is Nothing Then
                                ' Any non-zero multline value enables multiline. The vertical
                                ' scroll bar is set whenever the attribute is present, even when
                                ' it is 0.
                                tbString.Multiline = Not Val(atrProp.InnerText) = 0
                                tbString.ScrollBars = ScrollBars.Vertical
                            End If
                        Else
                            tbString = Frm.Controls(field)
                            rget = 1
                            tbString.Visible = largura - CInt(largura) = 0
                        End If

                        Select Case node.Attributes("vbtype").InnerText.ToString.ToLower
                            Case "char", "double", "decimal", "number", "integer", "date", "datetime", "keyconta"
                                ' Turning off ShortcutsEnabled removes the built-in clipboard
                                ' shortcuts and context menu for every non-string field type.
                                tbString.ShortcutsEnabled = False
                        End Select

                        tbString.Location = New Point(left, top)
                        ' A non-empty browse attribute marks a lookup field. With drawXml = 1 the
                        ' box is shortened by the browse width and no label is made. Otherwise the
                        ' box keeps its full width and a label named "bw" plus the datafield is
                        ' placed beside it.
                        Select Case True
                            Case (node.Attributes("browse").InnerText <> "" And drawXml = 1)
                                tbString.Size = New Point(CInt(largura) - FindSize.Width, height)
                            Case (node.Attributes("browse").InnerText <> "")
                                tbString.Size = New Point(CInt(largura), height)

                                tbChar = New System.Windows.Forms.Label
                                tbChar.Name = "bw" & field
                                ' Borderless boxes get the label just past their right edge at the
                                ' same top. Bordered boxes get it inset inside the right edge, one
                                ' pixel lower and two pixels shorter. Example: left 10, width 100,
                                ' FindSize 16 wide and no border gives x = 111; with Fixed3D, x =
                                ' 10 + 100 - 17 = 93 at top + 1.
                                tbChar.Location = New Point(CInt(IIf(tbString.BorderStyle = BorderStyle.None, left + largura + 1, left + largura - (FindSize.Width + 1))), CInt(IIf(tbString.BorderStyle = BorderStyle.None, top, top + 1)))
                                tbChar.Size = New Point(FindSize.Width, CInt(IIf(tbString.BorderStyle = BorderStyle.None, tbString.Height, tbString.Height - 2)))
                                tbChar.Cursor = Cursors.Hand
                                tbChar.Parent = Frm

                                Select Case True
                                    ' The label uses the box's back color and the VisualFind image
                                    ' when lbVisual is 1 or notifybw contains "V"; otherwise it is
                                    ' transparent with no image.
                                    Case (lbVisual = 1 Or node.Attributes("notifybw").InnerText.Contains("V"))
                                        tbChar.BackColor = tbString.BackColor
                                        If Not Frm.Controls("VisualFind") Is Nothing Then tbChar.Image = CType(Frm.Controls("VisualFind"), System.Windows.Forms.Label).Image
                                    Case Else
                                        tbChar.BackColor = Color.Transparent
                                End Select

                                tbChar.TabIndex = i
                                tbChar.Visible = tbString.Visible
                                ' When a label with this name already exists, only its location
                                ' and size are updated. The new label is discarded, so its image,
                                ' color and visibility are not applied to the existing one.
                                If Frm.Controls(tbChar.Name) Is Nothing Then
                                    Frm.Controls.Add(tbChar)
                                Else
                                    Frm.Controls(tbChar.Name).Location = tbChar.Location
                                    Frm.Controls(tbChar.Name).Size = tbChar.Size
                                End If
                                ' Tag is cleared only on this path; the other paths leave Tag as
                                ' it was.
                                tbString.Tag = ""
                            Case Else
                                tbString.Size = New Point(CInt(largura), height)
                        End Select

                        CtrlTextAlign(tbString, node.Attributes("alinha").InnerText)
                        ' Unrecognised or empty ucase values fall back to Normal casing.
                        Select Case node.Attributes("ucase").InnerText.ToLower
                            Case "normal"
                                tbString.CharacterCasing = CharacterCasing.Normal
                            Case "upper"
                                tbString.CharacterCasing = CharacterCasing.Upper
                            Case "lower"
                                tbString.CharacterCasing = CharacterCasing.Lower
                            Case Else
                                tbString.CharacterCasing = CharacterCasing.Normal
                        End Select
                        tbString.MaxLength = CInt(Val(node.Attributes(("tamanho")).Value))

                        ' The resolved count replaces the node's decimal attribute, so later reads
                        ' of the node get the resolved value rather than the raw text.
                        decimais = class_nodes.GetNodeDecimal(Mov, node.Attributes("decimal").InnerText)
                        node.Attributes("decimal").Value = decimais

                        ' Decimal-style types always get the format "N" plus the decimal count,
                        ' e.g. 2 decimals gives "N2", and an empty unformat defaults to ".".
                        ' Integer fields keep "hh:mm", "00000-000", an empty format and any format
                        ' starting with a digit; any other format becomes "N" plus the decimal
                        ' count.
                        Select Case node.Attributes("vbtype").InnerText.ToLower
                            Case "double", "decimal", "float", "number"
                                node.Attributes("formato").Value = "N" & decimais
                                If node.Attributes("unformat").InnerText = "" Then node.Attributes("unformat").Value = "."
                            Case "integer"
                                Select Case node.Attributes("formato").InnerText.ToLower
                                    Case "hh:mm", "00000-000"
                                    Case Else
                                        If node.Attributes("formato").InnerText <> "" Then
                                            If Not IsNumeric(node.Attributes("formato").InnerText.Substring(0, 1)) Then
                                                node.Attributes("formato").Value = "N" & decimais
                                            End If
                                        End If
                                        If node.Attributes("unformat").InnerText = "" Then node.Attributes("unformat").Value = "."
                                End Select
                        End Select
                        ' The lock value is found by its position in these strings, and index 0
                        ' counts as false. "0" gives an editable box with a tab stop, "1" gives
                        ' read-only without a tab stop, and "2" and "4" give read-only with a tab
                        ' stop. "X", an empty value and any other text give an editable box
                        ' without a tab stop, since IndexOf of an empty string is 0 and of absent
                        ' text is -1.
                        tbString.ReadOnly = "X124".IndexOf(node.Attributes("lock").InnerText) > 0
                        tbString.TabStop = "X024".IndexOf(node.Attributes("lock").InnerText) > 0

                        ' The format and unformat strings are carried on the accessibility
                        ' properties. Datatype, defaultvalue and nullvalue are added to the
                        ' autocomplete source in that order, which fixes them at positions 0, 1
                        ' and 2.
                        tbString.AccessibleDescription = node.Attributes("formato").InnerText
                        tbString.AccessibleName = node.Attributes("unformat").InnerText
                        tbString.AutoCompleteCustomSource.Clear()
                        tbString.AutoCompleteCustomSource.Add(node.Attributes("datatype").InnerText)
                        tbString.AutoCompleteCustomSource.Add(node.Attributes("defaultvalue").InnerText)
                        tbString.AutoCompleteCustomSource.Add(node.Attributes("nullvalue").InnerText)
                        tbString.TabIndex = i
                        ' A reused control is already on the form, so only a newly created box is
                        ' added.
                        If rget = 0 Then Frm.Controls.Add(tbString)

                    ' Labels and panels both produce a plain Label; a reused control under that
                    ' name must be a Label, or the CType fails.
                    Case "label", "panel"
                        If Frm.Controls(field) Is Nothing Then
                            tbLabel = New System.Windows.Forms.Label With {
                                .Name = field,
                                .BorderStyle = BorderStyle.None,
                                .CausesValidation = False
                        }
                        Else
                            tbLabel = CType(Frm.Controls(field), System.Windows.Forms.Label)
                            rget = 1
                        End If

                        Dim atrBorder As XmlAttribute = node.Attributes.GetNamedItem("border")
                        If Not atrBorder Is Nothing Then
                            ' Here the border text must be exactly "-1", unlike the text box
                            ' check, which uses Val.
                            If atrBorder.InnerText = "-1" Then tbLabel.BorderStyle = BorderStyle.Fixed3D
                        End If

                        ' A non-empty callfunction attribute only changes the cursor to a hand
                        ' here.
                        If node.Attributes("callfunction").InnerText <> "" Then
                            tbLabel.Cursor = Cursors.Hand
                        End If

                        'cor da fonte'
                        Dim rgb As System.Drawing.Color
                        rgb = Nothing
                        Dim atrF As XmlAttribute = node.Attributes.GetNamedItem("forecolor")
                        Dim rgbLabel As String()
                        ' Colors are "R,G,B" decimal triplets, e.g. "255,0,0" for red; fewer than
                        ' three parts or non-numeric parts throw.
                        If Not atrF Is Nothing AndAlso atrF.InnerText <> "" Then
                            rgbLabel = atrF.InnerText.Split(CChar(","))
                            rgb = Color.FromArgb(CInt(rgbLabel(0)), CInt(rgbLabel(1)), CInt(rgbLabel(2)))
                        Else
                            rgb = Frm.ForeColor
                        End If

                        'cor do Label'
                        Dim rgbback As System.Drawing.Color
                        rgbback = Nothing
                        Dim atrback As XmlAttribute = node.Attributes.GetNamedItem("backcolor")
                        Dim rgbbacklbl As String()
                        If Not atrback Is Nothing AndAlso atrback.InnerText <> "" Then
                            rgbbacklbl = atrback.InnerText.Split(CChar(","))
                            rgbback = Color.FromArgb(CInt(rgbbacklbl(0)), CInt(rgbbacklbl(1)), CInt(rgbbacklbl(2)))
                        Else
                            rgbback = Color.Transparent
                        End If

                        ' When datatype equals vbtype, the label is a caption. It shows the
                        ' caption text and uses the node font, or the form font for new labels
                        ' only. Its colors default to the form fore color on a transparent back.
                        ' Otherwise its font comes from Keyb.BoxLabel, and its colors fall back to
                        ' Keyb.BoxLabel unless the node gives them.
                        If node.Attributes("datatype").InnerText.ToLower = node.Attributes("vbtype").InnerText.ToLower Then
                            tbLabel.Text = node.Attributes("caption").InnerText

                            Dim atrf1 As XmlAttribute = node.Attributes.GetNamedItem("font")
                            If Not atrf1 Is Nothing AndAlso atrf1.InnerText <> "" Then
                                Dim fontConv As New FontConverter
                                tbLabel.Font = CType(fontConv.ConvertFromString(atrf1.InnerText), Font)
                            ElseIf rget = 0 Then
                                tbLabel.Font = Frm.Font
                            End If

                            tbLabel.BackColor = rgbback
                            tbLabel.ForeColor = rgb
                        Else
                            tbLabel.Font = Keyb.BoxLabel.Font
                            If Not atrback Is Nothing AndAlso atrback.InnerText <> "" Then
                                tbLabel.BackColor = rgbback
                            Else
                                tbLabel.BackColor = Keyb.BoxLabel.ColorBack
                            End If
                            If Not atrF Is Nothing AndAlso atrF.InnerText <> "" Then
                                tbLabel.ForeColor = rgb
                            Else
                                tbLabel.ForeColor = Keyb.BoxLabel.ColorFore
                            End If
                        End If

                        tbLabel.Visible = largura - CInt(largura) = 0
                        tbLabel.Location = New Point(left, top)
                        tbLabel.Size = New Point(CInt(largura), height)
                        ' An alinha of "0" or empty, "1" or "2" gives middle left, middle right or
                        ' middle center.
                        Select Case node.Attributes("alinha").InnerText.ToLower
                            Case "0", ""
                                tbLabel.TextAlign = ContentAlignment.MiddleLeft
                            Case "1"
                                tbLabel.TextAlign = ContentAlignment.MiddleRight
                            Case "2"
                                tbLabel.TextAlign = ContentAlignment.MiddleCenter
                            ' Other alinha values are read as a number: the whole part becomes the
                            ' top padding and the first decimal picks the top alignment. Example:
                            ' "3.1" gives Colum 3 and n 0.1, so TopLeft with top padding 3; "5"
                            ' gives TopCenter with padding 5.
                            Case Else
                                Dim Colum As Integer = CInt(Math.Abs(Val(node.Attributes("alinha").InnerText))),
                                Girar As Double = Math.Abs(Val(node.Attributes("alinha").InnerText)), n As Decimal = Math.Round(CDec(Girar - Colum), 2, MidpointRounding.AwayFromZero)
                                Select Case True
                                    Case n = 0
                                        tbLabel.TextAlign = ContentAlignment.TopCenter
                                    Case n = 0.1D
                                        tbLabel.TextAlign = ContentAlignment.TopLeft
                                    Case n = 0.2D
                                        tbLabel.TextAlign = ContentAlignment.TopRight
                                End Select
                                With tbLabel.Margin
                                    ' The new padding copies left, right and bottom from the
                                    ' label's Margin, not from its existing Padding.
                                    tbLabel.Padding = New Padding(.Left, Colum, .Right, .Bottom)
                                End With
                        End Select

                        ' Decimals are resolved the same way as for text boxes, but the format
                        ' choice below keys on datatype instead of vbtype.
                        decimais = class_nodes.GetNodeDecimal(Mov, node.Attributes("decimal").InnerText)
                        node.Attributes("decimal").Value = decimais

                        Select Case node.Attributes("datatype").InnerText.ToLower
                            Case "double", "decimal", "float", "number"
                                node.Attributes("formato").Value = "N" & decimais
                                If node.Attributes("unformat").InnerText = "" Then node.Attributes("unformat").Value = "."

                            ' Unlike the text box path, every integer format other than "hh:mm"
                            ' and "00000-000" is replaced, including empty and digit-led ones.
                            Case "integer"
                                Select Case node.Attributes("formato").InnerText.ToLower
                                    Case "hh:mm", "00000-000"
                                    Case Else
                                        node.Attributes("formato").Value = "N" & decimais
                                        If node.Attributes("unformat").InnerText = "" Then node.Attributes("unformat").Value = "."
                                End Select
                        End Select
                        tbLabel.AccessibleDescription = node.Attributes("formato").InnerText
                        tbLabel.AccessibleName = node.Attributes("unformat").InnerText
                        ' For labels, Tag holds the datatype string.
                        tbLabel.Tag = node.Attributes("datatype").InnerText
                        ' Only a lock value of 1 disables the label. Val reads leading digits, so
                        ' "1" and "1x" both disable, while "X" or an empty value read as 0.
                        tbLabel.Enabled = Not Val(node.Attributes("lock").InnerText) = 1
                        tbLabel.TabIndex = i
                        If rget = 0 Then Frm.Controls.Add(tbLabel)

                    Case "checkbox"
                        If Frm.Controls(field) Is Nothing Then
                            tbCheck = New System.Windows.Forms.CheckBox With {
                                .Name = field,
                                .FlatStyle = FlatStyle.Standard
                            }
                            tbCheck.BackColor = Color.Transparent
                            tbCheck.ForeColor = Frm.ForeColor
                            tbCheck.Visible = largura - CInt(largura) = 0
                            ' A new check box shows the caption only when datatype and vbtype
                            ' match exactly, case included, unlike the label test, which
                            ' lowercases both.
                            If node.Attributes("datatype").InnerText = node.Attributes("vbtype").InnerText Then tbCheck.Text = node.Attributes("caption").InnerText
                        Else
                            tbCheck = CType(Frm.Controls(field), System.Windows.Forms.CheckBox)
                            rget = 1
                            tbCheck.Visible = largura - CInt(largura) = 0
                        End If

                        Dim atrb As XmlAttribute = node.Attributes.GetNamedItem("backcolor")
                        ' Colors are applied to new and reused boxes alike, falling back to a
                        ' transparent back color and the form's fore color.
                        CtrlBackColor(tbCheck, atrb, Color.Transparent)
                        Dim atrc As XmlAttribute = node.Attributes.GetNamedItem("forecolor")
                        CtrlForeColor(tbCheck, atrc, Frm.ForeColor)
                        CtrlTextAlign(tbCheck, node.Attributes("alinha").InnerText)

                        Dim atrf2 As XmlAttribute = node.Attributes.GetNamedItem("font")
                        If Not atrf2 Is Nothing AndAlso atrf2.InnerText <> "" Then
                            Dim fontConv As New FontConverter
                            tbCheck.Font = CType(fontConv.ConvertFromString(atrf2.InnerText), Font)
                        ElseIf rget = 0 Then
                            tbCheck.Font = Frm.Font
                        End If

                        tbCheck.Location = New Point(left, top)
                        tbCheck.Size = New Point(CInt(largura), height)
                        ' A lock value of 1 both disables the box and removes it from the tab
                        ' order.
                        tbCheck.Enabled = Not Val(node.Attributes("lock").InnerText) = 1
                        tbCheck.TabStop = Not Val(node.Attributes("lock").InnerText) = 1
                        tbCheck.TabIndex = i
                        If rget = 0 Then Frm.Controls.Add(tbCheck)

                    ' Checked list boxes are never created here. One with the datafield name must
                    ' already be on the form, and only its bounds, visibility and tab index are
                    ' set.
                    Case "checkedlistbox"
                        Frm.Controls(field).Location = New Point(left, top)
                        Frm.Controls(field).Size = New Point(CInt(largura), height)
                        Frm.Controls(field).Visible = largura - CInt(largura) = 0
                        Frm.Controls(field).TabIndex = i

                    ' A form node configures Frm itself. A datafield containing a dot after its
                    ' first character is treated as an image file name under Recursos in the
                    ' startup folder; if the file exists, it becomes the background and the form
                    ' takes the image's size. Otherwise a positive width sets the form size.
                    Case "form"
                        Dim fname As String
                        If field.IndexOf(".") > 0 Then
                            fname = Application.StartupPath & "\Recursos\" & field
                            If File.Exists(fname) Then
                                Frm.BackgroundImage = Image.FromFile(fname)
                                Frm.Size = New Point(Frm.BackgroundImage.Width, Frm.BackgroundImage.Height)
                            End If
                        Else
                            If CInt(largura) > 0 Then Frm.Size = New Point(CInt(largura), height)
                        End If
                        ' Renaming datafield to lbClose points the final state lookup at that
                        ' control, so the form must have a control with that name.
                        node.Attributes("datafield").Value = "lbClose"
                        If Not node.Attributes.GetNamedItem("backcolor") Is Nothing AndAlso node.Attributes("backcolor").InnerText <> "" Then
                            Dim rgbFrm() As String
                            rgbFrm = node.Attributes("backcolor").InnerText.Split(CChar(","))
                            Frm.BackColor = Color.FromArgb(CInt(rgbFrm(0)), CInt(rgbFrm(1)), CInt(rgbFrm(2)))
                        End If

                    ' Any other vbtype positions an existing control named by datafield. The
                    ' fallback colors passed are the control's own current ones.
                    Case Else
                        myXControl = Frm.Controls(field)
                        myXControl.Visible = largura - CInt(largura) = 0
                        myXControl.Location = New Point(left, top)
                        myXControl.Size = New Point(CInt(largura), height)
                        myXControl.TabIndex = i
                        Dim atrc As XmlAttribute = node.Attributes.GetNamedItem("backcolor")
                        CtrlBackColor(myXControl, atrc, myXControl.BackColor)
                        Dim atrf3 As XmlAttribute = node.Attributes.GetNamedItem("forecolor")
                        CtrlForeColor(myXControl, atrf3, myXControl.ForeColor)
                        ' As with check boxes, lock 1 disables the control and takes it out of the
                        ' tab order.
                        myXControl.Enabled = Not Val(node.Attributes("lock").InnerText) = 1
                        myXControl.TabStop = Not Val(node.Attributes("lock").InnerText) = 1

                End Select
                ' This records the state as two digits, visible then enabled; "10" means shown but
                ' disabled. The control is looked up by datafield after the Select, so for a form
                ' node this reads lbClose (renamed above). Fragment nodes never get this
                ' attribute.
                atr.Value = CStr(Math.Abs(CInt(CBool(Frm.Controls(node.Attributes("datafield").Value).Visible)))) & CStr(Math.Abs(CInt(CBool(Frm.Controls(node.Attributes("datafield").Value).Enabled))))
            End If
        Next

        ' Assigning to the function name sets the return value, which is 1 whenever the loop
        ' finishes.
        XmlInitControls = 1
        Cursor.Current = Cursors.Default
    End Function

End Module
