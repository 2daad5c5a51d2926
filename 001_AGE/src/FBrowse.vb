Imports System.Drawing.Text
Imports System.Linq
Imports System.Text.RegularExpressions

Public Class FBrowse
    ''' <summary>
    ''' Handle of the control that opened the browse; BackDoor and BackDoorXml set it before
    ''' ShowDialog, and ResetCaller and Escolha turn it back into the control with
    ''' Control.FromHandle.
    ''' </summary>
    Private HwnCall As System.IntPtr
    ''' <summary>
    ''' Screen bounds computed by BackDoor or BackDoorXml before ShowDialog; FBrowse_Load applies
    ''' them, because Load runs only once the dialog opens.
    ''' </summary>
    Private FRect As New Drawing.Rectangle
    Private clsDGV As New AGEGrid.DGV

    ''' <summary>
    ''' Escape restores the caller and closes, Return accepts the current row and closes, and any
    ''' other key except Up and Down goes to DGFindKey.
    ''' </summary>
    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                ResetCaller()
                Me.Close()
            Case Keys.Return
                Escolha()
                Me.Close()
            ' Empty on purpose, so the arrow keys keep the grid's own row navigation and never
            ' reach DGFindKey.
            Case Keys.Up, Keys.Down
            Case Else
                DGFindKey(fgBrowse, e)
        End Select

    End Sub

    ''' <summary>
    ''' Return picks the row as in fgBrowse_KeyDown: Mono's grid takes Return as its own key (the next
    ''' row) before KeyDown sees it.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Only Return is intercepted; returning True marks the key as handled, so the grid never
        ' sees it and does not move to the next row.
        If keyData <> Keys.Return Then Return MyBase.ProcessCmdKey(msg, keyData)
        fgBrowse_KeyDown(fgBrowse, New KeyEventArgs(keyData))
        Return True
    End Function

    ''' <summary>
    ''' Uses the grid's Tag, a copy of the caller's XML, so fgBrowse.Tag and HwnCall must be set
    ''' first. It writes the tag attribute back as the caller's text, marks focusfoundbw as "exit"
    ''' and stores the XML on the caller again.
    ''' </summary>
    Private Sub ResetCaller()
        Dim xml As XElement = XElement.Parse(fgBrowse.Tag.ToString)

        Control.FromHandle(HwnCall).Text = xml.@tag
        xml.@focusfoundbw = "exit"
        Control.FromHandle(HwnCall).Tag = xml.ToString
    End Sub

    ''' <summary>
    ''' Unbinds the result table so the grid no longer holds it once the dialog is closed.
    ''' </summary>
    Private Sub FBrowse_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        fgBrowse.DataSource = Nothing
    End Sub

    Private Sub FBrowse_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Size = FRect.Size
        Me.Location = New System.Drawing.Point(FRect.X, FRect.Y)

        ' CInt(True) is -1 in VB, so Abs gives 1 when the scroll bar is visible and 0 when hidden;
        ' a visible bar 17 wide counts as 17, a hidden one as 0.
        Dim verticalScrollBar As VScrollBar = fgBrowse.Controls().OfType(Of VScrollBar)().SingleOrDefault()
        Dim verticalScrollBarWidth As Integer = verticalScrollBar.Width * Math.Abs(CInt(verticalScrollBar.Visible))
        ' The last visible column stretches to fill any width the form has beyond the summed
        ' column widths.
        Dim ultcol As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(fgBrowse).Last
        ultcol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        lbClose.BackColor = fgBrowse.ColumnHeadersDefaultCellStyle.BackColor
        lbClose.Height = fgBrowse.ColumnHeadersHeight - 4
        ' Puts the close label at the right end of the header row, just left of the vertical
        ' scroll bar when one is showing.
        lbClose.Location = New System.Drawing.Point(Me.Width - lbClose.Width - verticalScrollBarWidth - 2, fgBrowse.Top + 2)
        lbClose.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    End Sub


    ''' <summary>
    ''' Parses the caller's Tag XML and asks GetFormQuery for a query keyed by the calling form's
    ''' name and the browse and brwcodigo attributes. An empty query leaves without showing
    ''' anything. If a table comes back, the grid is built and sized, the form is placed near the
    ''' caller and shown modally; otherwise the caller is reset at once.
    ''' </summary>
    Public Sub BackDoor(ctrlcall As Control, HwCall As System.IntPtr)
        With fgBrowse
            Dim wlar As Integer
            Dim wcol As Integer
            Dim wwidth As Integer
            Dim xml As XElement = XElement.Parse(ctrlcall.Tag.ToString)

            Dim gtbs As New AGETables.GetTables
            ' wquery(0) is the SQL text; wquery(1) is passed along as the second argument of both
            ' placeholder replacements.
            Dim wquery As String() = gtbs.GetFormQuery(Control.FromHandle(HwCall).Name, xml.@browse, xml.@brwcodigo)
            If wquery(0) = "" Then
                Exit Sub
            End If

            Dim wform As New AGEForms.AGEValue
            Dim wstrSQL As String
            ' For a grid cell editor, the current row of the editing grid fills placeholders after
            ' the form's own controls have done so.
            If ctrlcall.GetType = GetType(DataGridViewTextBoxEditingControl) Then
                wstrSQL = wform.ReplaceCtrlString(Control.FromHandle(HwCall).Controls, wquery(0), wquery(1), 1, ":")
                wstrSQL = clsDGV.ReplaceCellsString(DirectCast(ctrlcall, DataGridViewTextBoxEditingControl).EditingControlDataGridView.CurrentRow, wstrSQL, wquery(1), 1, ":")
            Else
                wstrSQL = wform.ReplaceCtrlString(Control.FromHandle(HwCall).Controls, wquery(0), wquery(1), 1, ":")
            End If
            ' Turns "'_%" into "%'" and then collapses "%%" to "%"; for example, "'ab'_%" becomes
            ' "'ab%'". The characters % and _ have no special meaning in these regex patterns.
            wstrSQL = Regex.Replace(wstrSQL, "'_%", "%'", RegexOptions.IgnoreCase)
            wstrSQL = Regex.Replace(wstrSQL, "%%", "%", RegexOptions.IgnoreCase)

            Dim TabFtr As DataTable = AUTIOSQL.RetDataTable(wstrSQL, Nothing, Nothing, 0, False, False)
            If TabFtr IsNot Nothing Then
                GradeStyle(fgBrowse, "Blue")
                ' Clears any earlier binding and columns so a second call starts from an empty
                ' grid.
                .DataSource = Nothing
                .Rows.Clear()
                .Columns.Clear()
                ' Mono enters the first cell as the list binds (CellEnter reads the grid's Tag as XML).
                .Tag = xml.ToString
                .DataSource = TabFtr
                ' Every generated column starts hidden; only those named in xmlbrowse with a width
                ' above zero become visible again, and columns past the list stay hidden.
                For Each clm As DataGridViewColumn In .Columns
                    clm.Visible = False
                Next

                ' xmlbrowse is a comma list of caption,width pairs, and pair n configures column
                ' n; "Code,80,Name,200" sets the first two columns.
                Dim waxlabs() As String = xml.@xmlbrowse.Split(","c)
                Dim wstcl As Integer = waxlabs.Length

                Dim wpagesize As Integer = 15 * .RowTemplate.Height
                Dim wregisters As Integer = TabFtr.Rows.Count + 1
                Dim wsumwidth As Decimal
                Dim wcolidx As Integer = 0
                Dim whidxvis As Integer
                Dim whwvislarg As Integer
                For wlar = 0 To waxlabs.Length - 1 Step 2
                    ' The integer part of the width entry is the pixel width; for numeric columns
                    ' its first decimal digit becomes the number of decimals, so "80.2" gives
                    ' width 80 and format "N2".
                    wwidth = CInt(Fix(Val(waxlabs(wlar + 1))))
                    With .Columns(wcolidx)
                        Select Case TabFtr.Columns(.Name).DataType
                            Case GetType(DateTime)
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                                .ValueType = GetType(DateTime)
                            Case GetType(Integer), GetType(Double), GetType(Decimal)
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                                Dim wdec As Decimal = (Val(waxlabs(wlar + 1)) - wwidth) * 10
                                .DefaultCellStyle.Format = "N" & Conversion.Int(wdec)
                                .ValueType = GetType(Decimal)
                            Case Else
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                                .ValueType = GetType(String)
                        End Select
                        ' Adds up every width entry, including the zero widths of hidden columns,
                        ' to give the form width used at the end.
                        wcol += wwidth
                        .HeaderText = waxlabs(wlar)
                        ' Width 0 means hidden; a column cannot be narrower than its MinimumWidth.
                        If wwidth > 0 Then .Width = wwidth
                        .Visible = wwidth > 0
                        ' Remembers the last visible column and its width, so that width can be
                        ' set on it again after the summary tooltips are built.
                        If wwidth > 0 Then
                            whidxvis = .Index
                            whwvislarg = wwidth
                        End If

                    End With
                    wcolidx += 1
                Next

                ' formato holds one code per column: 1 puts the row count, 2 the sum and 3 the
                ' count of distinct values in the header tooltip. It is used only when its length
                ' equals the number of pairs; an odd number of xmlbrowse entries never matches.
                Dim waxform() As String = xml.@formato.Split(","c)
                If waxform.Length = waxlabs.Length / 2 Then
                    For wlar = 0 To waxform.Length - 1
                        Dim wform2Br As String = waxform(wlar)
                        Dim wformRu As DataGridViewColumn = fgBrowse.Columns(wlar)
                        Select Case wform2Br
                            Case "1"
                                ' Select keeps one entry per row, null values included, so this is
                                ' the grid's row count.
                                Dim wcntrow As Integer = fgBrowse.Rows().OfType(Of DataGridViewRow).Select(Function(r) r.Cells(wformRu.Index).Value).Count
                                wformRu.HeaderCell.ToolTipText = "Qtde.: " & wcntrow
                            Case "2"
                                ' Cells whose formatted value is empty count as 0, so blank cells
                                ' do not stop the sum.
                                Dim wsumrow As Decimal = fgBrowse.Rows().OfType(Of DataGridViewRow)().Sum(Function(r) If(String.IsNullOrEmpty(CStr(r.Cells(wformRu.Index).EditedFormattedValue)), 0D, CDec(r.Cells(wformRu.Index).EditedFormattedValue)))
                                wformRu.HeaderCell.ToolTipText = "Soma.: " & wsumrow
                            Case "3"
                                Dim wdistrrow As Integer = fgBrowse.Rows().OfType(Of DataGridViewRow)().Select(Function(r) r.Cells(wformRu.Index).Value).Distinct.Count
                                wformRu.HeaderCell.ToolTipText = "Qtde distinta.: " & wdistrrow
                        End Select
                    Next
                End If

                If (.RowTemplate.Height * wregisters) < wpagesize Then
                    wpagesize = .RowTemplate.Height * wregisters + .ColumnHeadersHeight
                End If
                .Columns(whidxvis).Width = whwvislarg
                Dim wscrnpos As Point = ctrlcall.PointToScreen(New Point(0, 0))
                Dim vBounds As Rectangle = Screen.FromControl(ctrlcall).WorkingArea
                Dim scsize As Size = vBounds.Size

                ' The form starts at 12 rows plus the header. If the visible rows plus the header
                ' are shorter, it shrinks to that total plus 2.
                Dim whor As Integer = (fgBrowse.RowTemplate.Height * 12) + fgBrowse.ColumnHeadersHeight
                Me.Height = whor + 0
                Me.Invalidate(True)
                Dim wtots As Integer = fgBrowse.Rows.GetRowsHeight(DataGridViewElementStates.Visible)
                wtots += (fgBrowse.ColumnHeadersHeight)
                If wtots < whor Then
                    Me.Height = wtots + 2
                    Me.Invalidate(True)
                End If

                ' The final form height replaces the earlier page size and is the height used to
                ' place the form.
                whor = Me.Height
                wpagesize = whor
                ' A negative brwtop opens the list above the control: Y moves up by the full
                ' height, and brwtop is added later as an extra offset. Otherwise a list reaching
                ' the working area's height is pushed up by the overflow. With Y=700, brwtop=20,
                ' height=300 and screen height 900, Y becomes 580 and the final top is 600.
                If xml.@brwtop < 0 Then
                    wscrnpos.Y -= wpagesize
                Else
                    If (wscrnpos.Y + xml.@brwtop + wpagesize) >= scsize.Height Then
                        wscrnpos.Y += (scsize.Height - (wscrnpos.Y + xml.@brwtop + wpagesize))
                    End If
                End If
                FRect.X = wscrnpos.X + xml.@brwleft
                FRect.Y = wscrnpos.Y + xml.@brwtop
                ' The width is the summed column widths from the xmlbrowse loop, so the columns
                ' fit without horizontal slack.
                FRect.Size = New Drawing.Size(wcol, whor)

                .Tag = xml.ToString
                Me.HwnCall = ctrlcall.Handle
                ' Blocks until the dialog closes; Load applies FRect when the form first appears.
                Me.ShowDialog(ctrlcall.Parent)
            Else
                ' No table came back, so the caller is restored and marked "exit" without the
                ' dialog being shown.
                Me.HwnCall = ctrlcall.Handle
                .Tag = xml.ToString
                ResetCaller()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds the grid straight from inline XML in xmlbrowse instead of a query. The header rows
    ''' give name, caption, width and align, and the data rows give comma-separated values.
    ''' Placement then follows the same rules as BackDoor.
    ''' </summary>
    Public Sub BackDoorXml(ctrlcall As Control, HwCall As System.IntPtr)
        With fgBrowse
            .DataSource = Nothing
            .Rows.Clear()
            .Columns.Clear()
            Dim wcol As Integer = 0
            Dim wwidth As Integer
            Dim wflagalign As HorizontalAlignment
            Dim xml As XElement = XElement.Parse(ctrlcall.Tag.ToString)

            Dim xmlDom As New Xml.XmlDocument
            xmlDom.LoadXml(xml.@xmlbrowse.ToString)

            Dim widxcol As Integer = 0
            Dim lstcols As Xml.XmlNodeList = xmlDom.SelectNodes("view/header/row")
            For Each xmlDomRow As Xml.XmlElement In lstcols
                wwidth = Val(xmlDomRow.Attributes("width").InnerText)
                ' The align number is read as a HorizontalAlignment value: 0 is Left, 1 is Right
                ' and 2 is Center.
                wflagalign = Val(xmlDomRow.Attributes("align").InnerText)
                .Columns.Add(xmlDomRow.Attributes("name").InnerText, xmlDomRow.Attributes("caption").InnerText)
                .Columns(widxcol).Width = wwidth
                .Columns(widxcol).Visible = wwidth > 0
                Select Case wflagalign
                    Case HorizontalAlignment.Left
                        .Columns(widxcol).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                        .Columns(widxcol).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                    Case HorizontalAlignment.Right
                        .Columns(widxcol).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                        .Columns(widxcol).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    Case HorizontalAlignment.Center
                        .Columns(widxcol).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                        .Columns(widxcol).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                End Select
                widxcol += 1
                wcol += wwidth
            Next

            Dim widxrow As Integer = 0
            Dim lstrows As Xml.XmlNodeList = xmlDom.SelectNodes("view/dados/row")
            For Each xmlDomRow As Xml.XmlElement In lstrows
                ' Each value attribute is split on commas into cells in column order, so a comma
                ' inside a value starts a new cell.
                .Rows.Add(xmlDomRow.Attributes("value").InnerText.Split(","c).ToArray)
                widxrow += 1
            Next

            ' The height fits every row exactly: 3 rows of 22 pixels with a 25-pixel header give 2
            ' + 66 + 25 = 93.
            Dim whor As Integer = 2 + ((widxrow * .RowTemplate.Height) + .ColumnHeadersHeight)

            Dim wscrnpos As Point = ctrlcall.PointToScreen(New Point(0, 0))
            Dim vBounds As Rectangle = Screen.FromControl(ctrlcall).WorkingArea
            Dim scsize As Size = vBounds.Size

            If xml.@brwtop < 0 Then
                wscrnpos.Y -= whor
            Else
                If (wscrnpos.Y + xml.@brwtop + whor) >= scsize.Height Then
                    wscrnpos.Y += (scsize.Height - (wscrnpos.Y + xml.@brwtop + whor))
                End If
            End If

            FRect.X = wscrnpos.X + xml.@brwleft
            FRect.Y = wscrnpos.Y + xml.@brwtop
            FRect.Size = New Drawing.Size(wcol, whor)

            .Tag = xml.ToString
            Me.HwnCall = ctrlcall.Handle
            GradeStyle(fgBrowse, "Blue")
            Me.ShowDialog(ctrlcall.Parent)
        End With
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ResetCaller()
        Me.Close()
    End Sub

    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        clsDGV.CellEnter(sender, e)
    End Sub

    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        clsDGV.CellLeave(sender, e)
    End Sub

    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        clsDGV.CellPainting(sender, e)
    End Sub


    ''' <summary>
    ''' A double-click accepts the current row just as Return does.
    ''' </summary>
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        Escolha()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Passes the chosen row back to the caller. A grid cell editor either takes the relation value
    ''' and the row, or has a named method on the grid's parent called. Any other control has the
    ''' row copied into the owner's controls and then may run a follow-up action.
    ''' </summary>
    Private Sub Escolha()
        Dim ctrlcall As Control = Control.FromHandle(HwnCall)
        Dim xml As XElement = XElement.Parse(ctrlcall.Tag.ToString)
        Select Case True
            Case TypeOf (ctrlcall) Is DataGridViewTextBoxEditingControl
                Dim DGView = DirectCast(ctrlcall, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                ' With no focusnfoundbw, the relation column's value goes into the editor text and
                ' the whole row is copied into the editing grid's current row.
                Select Case xml.@focusnfoundbw
                    Case Is <> ""
                    Case Else
                        ctrlcall.Text = fgBrowse.CurrentRow().Cells(xml.@relation).Value
                        DGRowToDGRow(DGView.CurrentRow, fgBrowse.CurrentRow)
                        Exit Select
                End Select
                If xml.@focusnfoundbw <> "" Then
                Try
                    ' Calls the method named by focusnfoundbw on the grid's parent form, ignoring
                    ' case and including non-public members, with the current cell and the XML. A
                    ' True result keeps focusfoundbw; False replaces it with the focusnfound
                    ' value.
                    Dim wfoco As Boolean = DGView.Parent.[GetType]().InvokeMember(xml.@focusnfoundbw, System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.NonPublic, Nothing, DGView.Parent, New Object() {DGView.CurrentCell, xml})
                    DGView.RefreshEdit()
                    xml.@focusfoundbw = DirectCast(IIf(wfoco, xml.@focusfoundbw, xml.@focusnfound), String)
                    ' Writes the XML back so the caller's Tag keeps the updated focus attribute.
                    ctrlcall.Tag = xml.ToString
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
                Finally
                End Try
                End If

            Case Else
                Dim fcnt As New AGEForms.FormControls
                ' Copies the chosen row's values into the owner form's controls before any
                ' follow-up action runs.
                fcnt.DGRowControls(Owner.Controls(), fgBrowse.CurrentRow)

                ctrlcall.CausesValidation = False
                Select Case True
                    Case xml.@focusnfoundbw = "get"
                        Try
                            Dim wget As Boolean
                            ' With an empty get attribute, the sibling TextBox named by getcodigo
                            ' runs the code lookup; otherwise the caller runs it with its own XML.
                            If xml.@<get> = "" Then
                                Dim txtbx As TextBox = ctrlcall.Parent.Controls(xml.@getcodigo)
                                wget = fcnt.TextGetCodigo(txtbx, XElement.Parse(txtbx.Tag))
                            Else
                                wget = fcnt.TextGetCodigo(ctrlcall, XElement.Parse(ctrlcall.Tag.ToString))
                            End If
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Get/Foco", MessageBoxButtons.OK, MessageBoxIcon.None)
                        Finally
                        End Try
                    Case xml.@focusnfoundbw <> ""
                        Try
                            ' The named method on the caller's parent receives the caller and the
                            ' same XML object, and the Tag is rewritten so any change the method
                            ' made to that object is kept.
                            ctrlcall.Parent.[GetType]().InvokeMember(xml.@focusnfoundbw, System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.NonPublic, Nothing, ctrlcall.Parent, New Object() {ctrlcall, xml})
                            ctrlcall.Tag = xml.ToString
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
                        Finally
                        End Try
                End Select
                ctrlcall.CausesValidation = True
        End Select

    End Sub


    Private Sub fgBrowse_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellContentClick

    End Sub


End Class
