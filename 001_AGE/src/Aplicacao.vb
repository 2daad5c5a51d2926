' Helpers for DataGridView grids and for TextBox fields whose rules come from XML: grid styling,
' current-cell highlighting and scrolling, selected-cell borders, and per-field focus, formatting
' and validation. GradeCellEnter and GradeCellLeave work as a pair. One puts a per-cell selection
' color on the entered cell and the other returns it to the grid default, so the alternating-row
' selection colors set by GradeStyle serve as the current-cell highlight. CtrlFocusGot,
' CtrlFocusLost and TextBoxValidar share state through Mula.key, Mula.Sucesso and each TextBox's
' Tag, which holds the field's value as it stood when focus arrived. Numeric-entry settings are
' copied into Keyb.Num from either a field's XML node or a grid column's header Tag.
Imports System.Reflection

Partial Module Aplicacao

    Private clsForm As New AGEForms.AGEForm
    Private clsCSource As New AGEClass.ACSource

    ''' <summary>
    ''' Returns True only when every name in aCols resolves in dtcols. It stops at the first missing
    ''' name and shows one message for it, and an empty aCols yields True.
    ''' </summary>
    Public Function ExistColTable(ByVal dtcols As DataColumnCollection, ByVal aCols As Array) As Boolean
        Dim i As Integer
        ExistColTable = True
        For i = 0 To aCols.Length - 1
            If dtcols(aCols(i)) Is Nothing Then
                ExistColTable = False
                MessageBox.Show("Coluna.: " & aCols(i) & ", não definida na Grade.", "Validação de Dados")
                Exit For
            End If
        Next

    End Function

    Public Sub GradeStyle(ByVal [sender] As DataGridView, ByVal Style As String)
        ' DoubleBuffered is a non-public property of the grid, so reflection is used to set it to
        ' True, which reduces flicker when the grid repaints.
        sender.GetType().InvokeMember(
                "DoubleBuffered",
                BindingFlags.SetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic,
                Nothing,
                sender,
                New Object() {True}
                )

        With sender

            ' The match ignores case, and any value other than "blue" gets the green palette.
            Select Case Style.ToLower
                Case "blue"

                    .BackgroundColor = DGVBlue.BackgroundColor
                    .GridColor = DGVBlue.GridColor
                    .BorderStyle = BorderStyle.None

                    .DefaultCellStyle.BackColor = DGVBlue.DCSBackColor
                    .DefaultCellStyle.ForeColor = DGVBlue.DCSForeColor
                    .DefaultCellStyle.SelectionBackColor = DGVBlue.DCSSelectionBackColor
                    .DefaultCellStyle.SelectionForeColor = DGVBlue.DCSSelectionForeColor
                    .DefaultCellStyle.Font = DGVBlue.Font

                    .ColumnHeadersDefaultCellStyle.BackColor = DGVBlue.CHDCSBackColor
                    .ColumnHeadersDefaultCellStyle.ForeColor = DGVBlue.CHDCSForeColor
                    .ColumnHeadersDefaultCellStyle.SelectionBackColor = DGVBlue.CHDCSSelectionBackColor
                    .ColumnHeadersDefaultCellStyle.SelectionForeColor = DGVBlue.CHDCSSelectionForeColor
                    .ColumnHeadersDefaultCellStyle.Font = DGVBlue.Font

                    .RowsDefaultCellStyle.BackColor = DGVBlue.RDCSBackColor
                    .RowsDefaultCellStyle.ForeColor = DGVBlue.RDCSForeColor
                    .RowsDefaultCellStyle.SelectionBackColor = DGVBlue.RDCSSSelectionBackColor
                    .RowsDefaultCellStyle.SelectionForeColor = DGVBlue.RDCSSSelectionForeColor
                    .RowsDefaultCellStyle.Font = DGVBlue.Font

                    .RowTemplate.DefaultCellStyle.SelectionBackColor = DGVBlue.DCSSelectionBackColor
                    .RowTemplate.DefaultCellStyle.BackColor = DGVBlue.DCSBackColor

                    ' A grid named fgbrowse gives alternating rows the normal selection color.
                    ' Since GradeCellEnter paints the current cell with the alternating selection
                    ' color, that grid shows no separate current-cell color.
                    If sender.Name.ToLower <> "fgbrowse" Then
                        .AlternatingRowsDefaultCellStyle.SelectionBackColor = DGVBlue.ARCSSelectionBackColor
                    Else
                        .AlternatingRowsDefaultCellStyle.SelectionBackColor = DGVBlue.DCSSelectionBackColor
                    End If
                    .AlternatingRowsDefaultCellStyle.SelectionForeColor = DGVBlue.ARCSSelectionForeColor


                    .EnableHeadersVisualStyles = False

                Case Else

                    .BackgroundColor = DGVGreen.BackgroundColor
                    .GridColor = DGVGreen.GridColor
                    .BorderStyle = BorderStyle.None

                    .DefaultCellStyle.BackColor = DGVGreen.DCSBackColor
                    .DefaultCellStyle.ForeColor = DGVGreen.DCSForeColor
                    .DefaultCellStyle.SelectionBackColor = DGVGreen.DCSSelectionBackColor
                    .DefaultCellStyle.SelectionForeColor = DGVGreen.DCSSelectionForeColor
                    .DefaultCellStyle.Font = DGVGreen.Font

                    .ColumnHeadersDefaultCellStyle.BackColor = DGVGreen.CHDCSBackColor
                    .ColumnHeadersDefaultCellStyle.ForeColor = DGVGreen.CHDCSForeColor
                    .ColumnHeadersDefaultCellStyle.SelectionBackColor = DGVGreen.CHDCSSelectionBackColor
                    .ColumnHeadersDefaultCellStyle.SelectionForeColor = DGVGreen.CHDCSSelectionForeColor
                    .ColumnHeadersDefaultCellStyle.Font = DGVGreen.Font

                    .RowsDefaultCellStyle.BackColor = DGVGreen.RDCSBackColor
                    .RowsDefaultCellStyle.ForeColor = DGVGreen.RDCSForeColor
                    .RowsDefaultCellStyle.SelectionBackColor = DGVGreen.RDCSSSelectionBackColor
                    .RowsDefaultCellStyle.SelectionForeColor = DGVGreen.RDCSSSelectionForeColor
                    .RowsDefaultCellStyle.Font = DGVGreen.Font

                    .RowTemplate.DefaultCellStyle.SelectionBackColor = DGVGreen.DCSSelectionBackColor
                    .RowTemplate.DefaultCellStyle.BackColor = DGVGreen.DCSBackColor

                    ' Same fgbrowse rule as in the blue branch.
                    If sender.Name.ToLower <> "fgbrowse" Then
                        .AlternatingRowsDefaultCellStyle.SelectionBackColor = DGVGreen.ARCSSelectionBackColor
                    Else
                        .AlternatingRowsDefaultCellStyle.SelectionBackColor = DGVGreen.DCSSelectionBackColor
                    End If
                    .AlternatingRowsDefaultCellStyle.SelectionForeColor = DGVGreen.ARCSSelectionForeColor

                    .EnableHeadersVisualStyles = False

            End Select

        End With
    End Sub

    Public Sub GradeCellEnter(ByVal [sender] As DataGridView, ByVal e As DataGridViewCellEventArgs)
        Dim indicatorMinimum As HScrollBar
        Dim firstColumn, lastColumn, firstDisplayedColumn As DataGridViewColumn
        Dim firstColDisplayedIndex As Integer
        With sender

            ' A column needs scrolling when its clipped display width is zero (not on screen) or
            ' differs from its full display width (partly cut off). The offset then moves right by
            ' the column's full width.
            If sender.GetColumnDisplayRectangle(e.ColumnIndex, True).Width = 0 Or
                Not sender.GetColumnDisplayRectangle(e.ColumnIndex, False).Width = sender.GetColumnDisplayRectangle(e.ColumnIndex, True).Width Then

                sender.HorizontalScrollingOffset += sender.Columns(e.ColumnIndex).Width
            End If

            ' The grid's own horizontal scrollbar supplies the Minimum and Maximum used below as
            ' the scroll offsets for the first and last columns.
            indicatorMinimum = .Controls.OfType(Of HScrollBar)().SingleOrDefault()

            firstColumn = MeGrid.Grid.VisibleColumnsOf(sender).FirstOrDefault
            lastColumn = MeGrid.Grid.VisibleColumnsOf(sender).LastOrDefault

            ' When no column is currently displayed, the first visible column stands in for the
            ' first displayed one.
            firstDisplayedColumn = sender.Columns.GetFirstColumn(DataGridViewElementStates.Displayed, DataGridViewElementStates.None)
            firstColDisplayedIndex = firstColumn.Index
            If Not firstDisplayedColumn Is Nothing Then
                firstColDisplayedIndex = firstDisplayedColumn.Index
            End If

            ' Clears the highlight from the row's first displayed cell before highlighting the
            ' entered cell. When both are the same cell, the later assignment wins, so the entered
            ' cell keeps the highlight.
            .Rows(e.RowIndex).Cells(firstColDisplayedIndex).Style.SelectionBackColor = .DefaultCellStyle.SelectionBackColor
            .Rows(e.RowIndex).Cells(firstColDisplayedIndex).Style.SelectionForeColor = .DefaultCellStyle.SelectionForeColor

            ' The entered cell's own style overrides the grid default until GradeCellLeave
            ' restores it.
            .Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor = .AlternatingRowsDefaultCellStyle.SelectionBackColor
            .Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionForeColor = .AlternatingRowsDefaultCellStyle.SelectionForeColor

            ' Entering the first or last visible column, compared by lowercase name, snaps the
            ' scroll fully left or right. If both names match, only the first case runs.
            Select Case .Columns(e.ColumnIndex).Name.ToLower
                Case firstColumn.Name.ToLower
                    .HorizontalScrollingOffset = indicatorMinimum.Minimum
                Case lastColumn.Name.ToLower
                    .HorizontalScrollingOffset = indicatorMinimum.Maximum
            End Select

        End With
    End Sub

    ''' <summary>
    ''' Undoes the per-cell colors that GradeCellEnter set on the cell being left.
    ''' </summary>
    Public Sub GradeCellLeave(ByVal [sender] As DataGridView, ByVal e As DataGridViewCellEventArgs)
        With sender
            .Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor = .DefaultCellStyle.SelectionBackColor
            .Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionForeColor = .DefaultCellStyle.SelectionForeColor
        End With
    End Sub

    Public Sub GradeCellPainting(ByVal [sender] As DataGridView, ByVal e As DataGridViewCellPaintingEventArgs)

        Dim MarginLeft As Integer = 1
        Dim MarginTop As Integer = 1
        Dim MarginRight As Integer = 3
        Dim MarginBottom As Integer = 3
        Dim LineWidth As Integer = 2

        ' Only selected cells get custom painting. Other cells fall through to the grid's default
        ' painting because Handled stays False.
        If (e.State And DataGridViewElementStates.Selected) = DataGridViewElementStates.Selected Then
            e.Paint(e.CellBounds, DataGridViewPaintParts.All)

            Using border As Pen = New Pen(sender.DefaultCellStyle.SelectionBackColor, LineWidth)

                ' The border is inset. For a cell at (0,0) sized 100 by 20, the rectangle is drawn
                ' at (1,1) with size 97 by 17, using a 2 pixel pen in the grid's selection color.
                e.Graphics.DrawRectangle(border, e.CellBounds.X + MarginLeft,
                                  e.CellBounds.Y + MarginTop,
                                  e.CellBounds.Width - MarginRight,
                                  e.CellBounds.Height - MarginBottom)

            End Using

            ' Marks the cell as painted so the grid does not paint over the border.
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Expects the header cell Tag to be an XML element string. Its vbtype, tamanho, decimal and
    ''' browse attributes become the numeric-entry settings in Keyb.Num.
    ''' </summary>
    Public Sub ElemColTag(ByVal Col As DataGridViewColumn)
        Dim ColumnSelected As XElement
        ColumnSelected = XElement.Parse(CType(Col.HeaderCell.Tag, String))

        Keyb.Num.Tipo = ColumnSelected.@vbtype.ToLower
        ' Val gives 0 for text that does not start with a number.
        Keyb.Num.Tam = Val(ColumnSelected.@tamanho)
        Keyb.Num.Dec = Val(ColumnSelected.@decimal)
        ' Brw is True only when the browse attribute has text.
        Keyb.Num.Brw = (ColumnSelected.@browse <> "")
    End Sub

    Public Sub CtrlFocusGot(ByVal sender As TextBox, ByVal e As System.EventArgs, ByVal LineFocus As Label, ByVal Node As Xml.XmlNode)
        Dim SizeHeigth As Integer = AGEClass.LNFocus.dx
        Dim Adjust As Integer = 2

        LineFocus.BringToFront()

        ' The focus line sits one pixel below the TextBox and starts dx pixels in from its left
        ' edge.
        LineFocus.Location = New Point(sender.Location.X + SizeHeigth, sender.Location.Y + sender.Size.Height + 1)

        If (sender.Multiline) Then SizeHeigth += 1
        Dim AdjustBrowse As Integer = 0
        ' A field with a browse attribute stretches the line across its sibling control named "bw"
        ' plus the TextBox name, less one pixel.
        If Node.Attributes("browse").InnerText <> "" Then AdjustBrowse += sender.Parent.Controls("bw" + sender.Name).Width - 1

        LineFocus.Size = New Point(sender.Size.Width + AdjustBrowse - (SizeHeigth * Adjust), 1)

        Dim NodeAction As Xml.XmlAttribute = Node.Attributes.GetNamedItem("sigaction")

        If NodeAction IsNot Nothing Then
            If NodeAction.InnerText <> "" Then
                ' The sigaction value names the control to show. The control whose Text decides
                ' its visibility has the same name without its first two characters, so "xxName"
                ' is checked against "Name".
                Dim sNameCtrl As String = NodeAction.InnerText.Substring(2, NodeAction.InnerText.Length - 2)
                ' Errors here, such as a missing control, are ignored and leave visibility
                ' unchanged.
                Try
                    sender.Parent.Controls(NodeAction.Value).Visible = (sender.Parent.Controls(sNameCtrl).Text <> "")
                    sender.Parent.Controls(NodeAction.Value).BringToFront()
                Catch ex As Exception
                End Try

            End If

        End If

        Keyb.Num.Tipo = Node.Attributes("vbtype").InnerText.ToLower
        Keyb.Num.Tam = CType(Node.Attributes("tamanho").Value, Integer)
        Keyb.Num.Dec = CType(Node.Attributes("decimal").Value, Integer)

        ' Mula.key is -1 when CtrlFocusLost has just forced focus back after a failed check. That
        ' return only resets the key and skips prevalidation and the new Tag baseline, so the
        ' field stays flagged as unvalidated.
        If Mula.key = -1 Then
            Mula.key = 0
        Else
            Mula.key = 0
            If (Node.Attributes.GetNamedItem("prevalidated") IsNot Nothing) Then
                If Node.Attributes("prevalidated").InnerText.ToString <> "" Then
                    ' When the parent has a CallFunctions control, the callfunction attribute is
                    ' written to its Text instead of the prevalidated method being invoked
                    ' directly.
                    If sender.Parent.Controls("CallFunctions") IsNot Nothing Then
                        sender.Parent.Controls("CallFunctions").Text = Node.Attributes("callfunction").InnerText
                    Else
                        Try
                            ' Preset to True so the invoked method can report failure by setting
                            ' it False, which ends this handler before the text and Tag are
                            ' prepared. An exception is only shown, and handling goes on unless
                            ' Sucesso was set False.
                            Mula.Sucesso = True
                            ' Calls a non-public instance method on the TextBox's parent, named by
                            ' the prevalidated attribute and matched ignoring case, with the
                            ' TextBox as its only argument.
                            sender.Parent.GetType().InvokeMember(Node.Attributes("prevalidated").InnerText,
                            BindingFlags.Instance Or BindingFlags.InvokeMethod Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase,
                            Nothing, sender.Parent, New Object() {sender})
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Chamadas de Funções")
                        End Try
                        If Not Mula.Sucesso Then Exit Sub
                    End If
                End If

            End If

            Dim ShouldnotBeClear As Boolean = True


            ' An empty field whose defaultvalue is now gets today's short date. Its Tag is left
            ' empty, so TextBoxValidar treats the filled-in date as a change that must still be
            ' confirmed.
            If Node.Attributes("defaultvalue").InnerText.ToLower = "now" And sender.Text = "" Then
                sender.Text = Now.ToShortDateString
                ShouldnotBeClear = False
            End If

            sender.Text = ClearString(sender.Text, Node.Attributes("unformat").InnerText)
            ' Tag keeps the text as it stood on entry, and TextBoxValidar compares against it when
            ' focus leaves.
            sender.Tag = IIf(ShouldnotBeClear, sender.Text, "")

            If (sender.BorderStyle = BorderStyle.None) Then
                LineFocus.Visible = True
            End If

            ' Any lock value other than "0" puts the caret after the last character.
            If Node.Attributes("lock").InnerText <> "0" Then
                sender.SelectionStart = sender.TextLength
                sender.SelectionLength = sender.TextLength
            End If

            ' Mula.var holds the control name only while Programador.DDE.Text is assigned and is
            ' cleared right after. Any error there is ignored.
            If Mula.prgActive = 1 Then
                Try
                    Mula.var = sender.Name
                    Programador.DDE.Text = "findcontrol"
                    Mula.var = ""
                Catch ex As Exception
                End Try
            End If

        End If

    End Sub

    Public Sub CtrlFocusLost(ByVal txtBox As TextBox, ByVal Node As Xml.XmlNode)
        Dim NodeAction As Xml.XmlAttribute
        Dim sformato As String
        Dim sUnFormat As String

        ' On a failed check, focus goes back to the field with Mula.key set to -1 so CtrlFocusGot
        ' skips its setup. Tag is cleared, except when TextBoxValidar set -2 for a cleared field;
        ' then the earlier value is kept.
        If Not TextBoxValidar(txtBox, Node) Then
            If Not Mula.key = -2 Then
                Mula.key = -1
                txtBox.Tag = ""
                txtBox.Focus()
            Else
                Mula.key = -1
                txtBox.Focus()
            End If

        Else
            sformato = Node.Attributes("formato").InnerText
            sUnFormat = Node.Attributes("unformat").InnerText

            If sformato <> "" And txtBox.Text <> "" Then
                ' FormataDados can set Sucesso False to reject the text. Focus then returns to the
                ' field with Sucesso reset, and since Mula.key is not set to -1 here, CtrlFocusGot
                ' runs its full setup again.
                Mula.Sucesso = True
                txtBox.Text = FormataDados(ClearString(txtBox.Text, sUnFormat), sformato, Node.Attributes("vbtype").InnerText, CType(Node.Attributes("tamanho").InnerText, Integer))
                If Not Mula.Sucesso Then
                    Mula.Sucesso = True
                    txtBox.Focus()
                End If
            End If

        End If

        ' The sigaction control shown by CtrlFocusGot is hidden on every focus loss, whether or
        ' not the text passed.
        NodeAction = CType(Node.Attributes.GetNamedItem("sigaction"), Xml.XmlAttribute)

        If NodeAction IsNot Nothing Then
            If NodeAction.InnerText <> "" Then
                txtBox.Parent.Controls(NodeAction.Value).Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the field may be left. Fields with an empty get attribute always pass.
    ''' Otherwise a change from Tag, text with an empty Tag, or clearing a field that had a value is
    ''' rejected unless Mula.key holds Keys.Enter.
    ''' </summary>
    Public Function TextBoxValidar(ByVal ctrl As TextBox, ByVal Node As Xml.XmlNode) As Boolean
        TextBoxValidar = False
        If Node.Attributes("get").InnerText <> "" Then
            If ctrl.Tag = "" And ctrl.Text = "" Then
                TextBoxValidar = False
            ElseIf Not ctrl.Tag = "" And ctrl.Text = "" Then
                ' A cleared field with an earlier value is flagged unless Mula.key is Keys.Enter. Key -2
                ' marks this case so its Tag is kept below and in CtrlFocusLost, and the erased
                ' value still counts as a change next time.
                If Not Mula.key = Keys.Enter Then
                    TextBoxValidar = True
                    Mula.key = -2
                Else
                    TextBoxValidar = False
                End If
            ElseIf Not ctrl.Tag = "" And Not ctrl.Tag = ctrl.Text Then
                ' Example: Tag "123" and Text "124" are rejected when Mula.key is not Enter and
                ' pass when it is. Equal Tag and Text match no branch and pass.
                If Not Mula.key = Keys.Enter Then
                    TextBoxValidar = True
                End If
            ElseIf ctrl.Tag = "" And ctrl.Text <> "" Then
                If Not Mula.key = Keys.Enter Then
                    TextBoxValidar = True
                End If
            End If
            ' Here the local result means "rejected". It is inverted below, so callers get False
            ' on rejection, together with Sucesso False and a message naming the control.
            If TextBoxValidar Then
                MessageBox.Show("Necessário validar(TAB ou Enter)." + vbCr + "(" + ctrl.Name + ")",
                    Node.Attributes("caption").InnerText)
                ctrl.Focus()
                ' With Tag cleared, any non-empty text counts as a change on the next check until
                ' the field is confirmed with Enter.
                If (Not Mula.key = -2) Then ctrl.Tag = ""
                TextBoxValidar = False
                Mula.Sucesso = False
            Else
                TextBoxValidar = True
            End If
        Else
            TextBoxValidar = True
        End If

    End Function

End Module
