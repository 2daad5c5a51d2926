Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Xml
Imports AGE.Comercial
Imports AGE.Aplicacao
Imports AGE.AGEForms
Imports AGE.AGEGrid
Imports AGE.AGETables

''' <summary>
''' Popup lookup form: one of ShowBrowse, BackDoor or BackDoorXml fills fgBrowse and records the
''' calling control, then shows the form modally; the user's choice is then written back to that
''' control or its form by Escolha, or cancelled by ResetCaller.
''' </summary>
Public Class EFBrowse
    ''' <summary>
    ''' Window handle of the control that opened the popup. ResetCaller and Escolha resolve it back
    ''' to a Control through Control.FromHandle, so it must be set before ShowDialog.
    ''' </summary>
    Private HwnCall As IntPtr
    ''' <summary>
    ''' Screen bounds computed by the show methods and applied in EFBrowse_Load, so each show method
    ''' fills it before calling ShowDialog.
    ''' </summary>
    Private FRect As New Rectangle
    Private clsDGV As New DGV

    ''' <summary>
    ''' Escape cancels and restores the caller, Return accepts the current row, and Up/Down leave
    ''' navigation to the grid's default handling; any other key is passed to DGCodes.DGFindKey with
    ''' the grid.
    ''' </summary>
    Private Sub fgBrowse_KeyDown(sender As Object, e As KeyEventArgs) Handles fgBrowse.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                ResetCaller()
                Me.Close()
            Case Keys.Return
                Escolha()
                Me.Close()
            Case Keys.Up, Keys.Down
                Exit Sub
            Case Else
                DGCodes.DGFindKey(fgBrowse, e)
        End Select

    End Sub

    ''' <summary>
    ''' Undoes the lookup on cancel. BackDoor and BackDoorXml store the caller's own XML element in
    ''' fgBrowse.Tag, while ShowBrowse stores an element named Browse, so the element's name tells
    ''' which kind of caller is being reset.
    ''' </summary>
    Private Sub ResetCaller()
        Dim eBrowse As XElement = XElement.Parse(CType(fgBrowse.Tag, String))
        ' Non-Browse caller: its text goes back to the value held in its tag attribute, and
        ' focusfoundbw="exit" is written so the caller can see that the lookup was abandoned.
        If eBrowse.Name <> "Browse" Then
            Dim hCall As Control = Control.FromHandle(HwnCall)
            hCall.Text = eBrowse.@tag
            eBrowse.@focusfoundbw = "exit"
            hCall.Tag = eBrowse.ToString ' grava flag informando para o caller
        ElseIf eBrowse.@focusfound IsNot Nothing Then
            eBrowse.@focusfound = "exit"
            Control.FromHandle(HwnCall).Tag = eBrowse.ToString ' grava flag informando para o caller
        End If
    End Sub

    ''' <summary>
    ''' Unbinds the grid so the table loaded for this popup is released when the form closes.
    ''' </summary>
    Private Sub EFBrowse_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        fgBrowse.DataSource = Nothing

    End Sub

    ''' <summary>
    ''' Applies the bounds computed before ShowDialog; without them the form opens at its designer
    ''' size and position.
    ''' </summary>
    Private Sub EFBrowse_Load(sender As Object, e As EventArgs) Handles Me.Load

        Size = FRect.Size
        Location = FRect.Location

        'ajusta coluna lastcolumn da grade 
        Dim col As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(fgBrowse).Last
        col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Dim vsbar As VScrollBar = fgBrowse.Controls.OfType(Of VScrollBar).SingleOrDefault
        ' Converting True to Int32 gives -1, and Abs makes it 1, so sbWidth is the scrollbar width
        ' when the bar is visible and 0 when it is hidden.
        Dim sbWidth As Integer = (vsbar.Width * Math.Abs(CType(vsbar.Visible, Int32)))
        BackColor = fgBrowse.ColumnHeadersDefaultCellStyle.SelectionBackColor
        lbClose.ForeColor = fgBrowse.ColumnHeadersDefaultCellStyle.ForeColor
        lbClose.Height = fgBrowse.ColumnHeadersHeight - 2
        ' Places the close label at the top right of the grid, left of any vertical scrollbar, 2
        ' pixels inside the edges.
        lbClose.Location = New Point(Me.Width - lbClose.Width - sbWidth - 2, fgBrowse.Top + 2)

    End Sub

    ''' <summary>
    ''' Opens the popup from a query configured for the calling form: the caller's Tag XML names the
    ''' query (browse, brwcodigo), the captions and widths (xmlbrowse), the footer formats (formato)
    ''' and the offsets (brwleft, brwtop).
    ''' </summary>
    Public Sub BackDoor(ctrlcall As Control, HwCall As IntPtr)
        Dim eCtrl As New XElement(XElement.Parse(CStr(ctrlcall.Tag)))
        Dim dg As DataGridView = fgBrowse
        Dim clsTbl As New GetTables
        Dim ColStr As String()
        Dim clsFld As New AGEValue
        Dim sSQL As String
        Dim strWidth As String

        ' When the Tag root has no browse attribute, the settings are read from its Browse child
        ' element.
        If eCtrl.@browse Is Nothing Then
            eCtrl = eCtrl.Element("Browse")
        End If
        ' ColStr(0) is the SQL text and ColStr(1) goes to both replace helpers; an empty SQL text
        ' ends without showing the popup.
        ColStr = clsTbl.GetFormQuery(Control.FromHandle(HwCall).Name, eCtrl.@browse, eCtrl.@brwcodigo)
        If ColStr(0) = "" Then
            GoTo xExit
        End If

        ' A grid editing control fills placeholders from the form controls first and then from its
        ' grid's current row cells; other callers use the form controls only. Both use ":" as the
        ' marker argument.
        If ctrlcall.GetType Is GetType(DataGridViewTextBoxEditingControl) Then
            sSQL = clsFld.ReplaceCtrlString(Control.FromHandle(HwCall).Controls, ColStr(0), ColStr(1), 1, ":")
            sSQL = clsDGV.ReplaceCellsString(CType(ctrlcall, DataGridViewTextBoxEditingControl).EditingControlDataGridView.CurrentRow, sSQL, _
                                             ColStr(1), 1, ":")
        Else
            sSQL = clsFld.ReplaceCtrlString(Control.FromHandle(HwCall).Controls, ColStr(0), ColStr(1), 1, ":")
        End If

        ' Rewrites wildcard sequences left by the substitution: "'_%" becomes "%'" and a doubled
        ' "%%" collapses to a single "%".
        sSQL = Regex.Replace(sSQL, "'_%", "%'", RegexOptions.IgnoreCase)
        sSQL = Regex.Replace(sSQL, "%%", "%", RegexOptions.IgnoreCase)
        Dim dt As DataTable = AUTIOSQL.RetDataTable(sSQL, Nothing, Nothing, 0, False, False)
        ' HwnCall and dg.Tag must be set before ResetCaller, because it reads both to restore the
        ' caller when no table comes back.
        If dt Is Nothing Then
            HwnCall = ctrlcall.Handle
            dg.Tag = eCtrl.ToString
            ResetCaller()
            GoTo xExit
        End If

        ' Fully unbinds and clears the grid so no columns from an earlier lookup remain before the
        ' new table is bound.
        GradeStyle(fgBrowse, "Blue")
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dt

        'oculta todas colunas e, depois exibi a partir do elemento view
        For Each col As DataGridViewColumn In dg.Columns
            col.Visible = False
        Next

        ' xmlbrowse is read as caption,width pairs, e.g. "Code,60,Name,200.2"; pair k applies to
        ' data column k, and columns beyond the pairs stay hidden.
        Dim Caption As String() = eCtrl.@xmlbrowse.Split(CChar(","))
        Dim CaptionsLen As Integer = Caption.Length
        ' Height limit of 15 rows; rowsCnt adds one row's worth of space for the header.
        Dim brwHeight As Integer = 15 * dg.RowTemplate.Height
        Dim rowsCnt As Integer = dt.Rows.Count + 1
        Dim i As Integer
        Dim c As Integer = 0
        Dim jj As DataGridViewColumn
        Dim nWidth As Decimal
        Dim brwWidth As Integer
        Dim vMax As Integer
        Dim bMax As Boolean
        Dim j As Integer
        Dim wMax As Integer

        For i = 0 To Caption.Length - 1 Step 2
            strWidth = Caption(i + 1)
            ' The integer part of the width is the pixel width: "200.2" gives vMax 200.
            vMax = CInt(Fix(Val(strWidth)))
            jj = dg.Columns(c)
            Select Case dt.Columns(jj.Name).DataType
                Case GetType(Date)
                    jj.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    jj.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    jj.ValueType = GetType(Date)

                Case GetType(Integer), GetType(Double), GetType(Decimal)
                    jj.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                    jj.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    ' The tenths digit of the width sets the decimal places of numeric columns:
                    ' "200.2" gives (200.2 - 200) * 10 = 2, so the format is "N2"; "200" gives
                    ' "N0".
                    nWidth = CDec(Math.Round((Val(Caption(i + 1)) - vMax) * 10))
                    jj.DefaultCellStyle.Format = "N" & Int(nWidth)
                    jj.ValueType = GetType(Decimal)

                Case Else
                    jj.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                    jj.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                    jj.ValueType = GetType(String)
            End Select

            brwWidth += vMax
            jj.HeaderText = Caption(i)
            jj.Width = vMax
            ' A width of 0 hides the column. j and wMax end up holding the last column with a
            ' positive width, which is re-applied after the loop.
            jj.Visible = (vMax > 0)
            bMax = (vMax > 0)
            If bMax Then
                j = jj.Index
                wMax = vMax
            End If
            c += 1
        Next

        ' formato holds one code per caption pair: 1 puts a row count, 2 a sum of the formatted
        ' values, and 3 a distinct-value count in the header tooltip. Any other code adds nothing.
        Dim FieldsFormat = eCtrl.@formato.Split(","c)
        ' Codes are applied only when their count equals the number of pairs, e.g. 2 pairs need
        ' exactly 2 codes; otherwise no tooltips are set.
        If FieldsFormat.Length = Caption.Length / 2 Then
            For i = 0 To FieldsFormat.Length - 1
                Dim col As DataGridViewColumn = fgBrowse.Columns(i)
                Select Case FieldsFormat(i)
                    Case "1"
                        Dim cnt = From r As DataGridViewRow
                                       In fgBrowse.Rows
                                       Select r.Cells(col.Index).Value
                        col.HeaderCell.ToolTipText = "Qtde.: " & cnt.Count
                    Case "2"
                        Dim total = From RowTotal As DataGridViewRow
                                         In fgBrowse.Rows
                                         Select CDec(RowTotal.Cells(col.Index).EditedFormattedValue)
                        col.HeaderCell.ToolTipText = "Soma.: " & total.Sum
                    Case "3"
                        Dim cntDist = From r As DataGridViewRow
                                       In fgBrowse.Rows
                                       Select r.Cells(col.Index).Value
                        col.HeaderCell.ToolTipText = "Qtde distinta.: " & cntDist.Distinct.Count

                End Select
            Next
        End If

        ' Shrinks short lists: with a 22-pixel row the limit is 330; 5 rows give rowsCnt 6, and
        ' 132 < 330, so the height becomes 132 plus the header height.
        If dg.RowTemplate.Height * rowsCnt < brwHeight Then
            brwHeight = (dg.RowTemplate.Height * rowsCnt) + dg.ColumnHeadersHeight
        End If
        ' Sets the last positive-width column back to its configured width.
        dg.Columns(j).Width = wMax
        Dim loc As Point = ctrlcall.PointToScreen(New Point(0, 0))
        Dim workArea As Rectangle = Screen.FromControl(ctrlcall).WorkingArea
        Dim szscr As Size = workArea.Size
        ' A negative brwtop opens the popup above the control; brwtop is then added again at
        ' FRect.Y, which lifts it further.
        If CDbl(eCtrl.@brwtop) < 0 Then
            loc.Y = loc.Y - brwHeight
        Else
            ' The popup is moved up by the overflow: loc.Y 900, brwtop 20, height 200 and screen
            ' 1040 give 1120 >= 1040, so loc.Y = 900 - 80 = 820, FRect.Y = 840, and the bottom
            ' edge lands at 1040.
            If loc.Y + CDbl(eCtrl.@brwtop) + brwHeight >= szscr.Height Then
                loc.Y = CInt(loc.Y + (szscr.Height - (loc.Y + CDbl(eCtrl.@brwtop) + brwHeight)))
            End If
        End If
        FRect.X = CInt(loc.X + CDbl(eCtrl.@brwleft))
        FRect.Y = CInt(loc.Y + CDbl(eCtrl.@brwtop))
        FRect.Size = New Size(brwWidth, brwHeight)
        dg.Tag = eCtrl.ToString
        HwnCall = ctrlcall.Handle
        ' ShowDialog blocks until Escolha or ResetCaller has run and the form has closed.
        ShowDialog(CType(ctrlcall.Parent, IWin32Window))

xExit:
        dg = Nothing
    End Sub

    ''' <summary>
    ''' Opens the popup using the caller Tag's Browse child. It either runs the named query with the
    ''' form's control values as SQL parameters or shows dtbrowse directly; Mov is used only when
    ''' choosing the default decimal places.
    ''' </summary>
    Public Sub ShowBrowse(ctrlcall As Control, HwCall As IntPtr, Optional dtbrowse As DataTable = Nothing, Optional Mov As Integer = 1)
        Dim CtrlType As Type
        Dim eOwn As XElement = XElement.Parse(CStr(ctrlcall.Tag))
        Dim Caption As String()
        Dim ColWidth As String()
        Dim ColWidthNum As String()
        Dim ColCalcs As String()
        Dim DGHeight As Integer
        Dim brwHeight As Integer
        Dim c1 As Integer
        Dim hasResults As Boolean = True
        Dim eBrowse As XElement = eOwn.Element("Browse")
        Dim eGrid As XElement = Nothing
        ' A form control named GridStyle, when present, has its Tag parsed as grid settings.
        If ctrlcall.FindForm.Controls("GridStyle") IsNot Nothing Then
            eGrid = XElement.Parse(CType(ctrlcall.FindForm.Controls("GridStyle").Tag, String))
        End If
        Dim clsNode As New Nodes
        Dim Xml As XAttribute

        If dtbrowse Is Nothing Then
            ' qry(0) is the SQL text and qry(1) is a comma list of control names whose values
            ' become the command parameters.
            Dim qry As String() = DBSQL.Funcs.GetQuery(Me.Name, eBrowse.@query, eBrowse.@number)
            If qry(0) = "" Then
                GoTo xExit
            End If

            CtrlType = ctrlcall.GetType
            ' A caller of this label type keeps its text; for others, string and char values get a
            ' trailing "%" unless they already contain one, which makes a partial entry act as a
            ' prefix pattern.
            If CtrlType Is GetType(Galdenix.Label) Then
            Else
                Dim eCtrlCall As New XElement(XElement.Parse(CStr(ctrlcall.Tag)))
                Select Case eCtrlCall.@vbtype.ToLower
                    Case "string", "char"
                        If ctrlcall.Text.IndexOf("%") = -1 Then
                            ctrlcall.Text += "%"
                        End If
                End Select
            End If

            Dim frmCall As Form = ctrlcall.FindForm
            Dim ctrledits As New List(Of Control)
            Dim ctrlNames As String() = qry(1).Split(","c)
            Dim ctrl As Control
            For Each xCtrl As String In ctrlNames
                ' Controls are searched in nested containers too; names not found are skipped
                ' without error.
                ctrl = (frmCall.Controls.Find(xCtrl, True).FirstOrDefault)
                If ctrl IsNot Nothing Then
                    ctrledits.Add(ctrl)
                End If
            Next

            Dim sqlParams As New List(Of SqlClient.SqlParameter)
            AGEControls.CtrlsToParameters(ctrledits, sqlParams, False)
            Dim dt As New DataTable
            Using cmd As SqlCommand = New SqlCommand() With {.CommandText = qry(0), .Connection = ETL.[Global].SQLConnect, .Transaction = Nothing}
                Try
                    cmd.Parameters.AddRange(sqlParams.ToArray)
                    ' A failed query is only logged; the table stays empty, so hasResults becomes
                    ' False and the popup is not shown.
                    dt.Load(cmd.ExecuteReader)
                Catch ex As Exception
                    DGCodes.AGESaveLog(ctrlcall.FindForm.Name, ex.Message, cmd.CommandText)
                End Try
                hasResults = (dt IsNot Nothing AndAlso dt.Rows.Count > 0)
            End Using
            ' Removes the "%" added above so the caller shows what the user typed; with no rows
            ' the text is cleared instead.
            ctrlcall.Text = ctrlcall.Text.TrimEnd("%"c)
            If Not hasResults Then
                ctrlcall.Text = ""
                GoTo xExit
            End If
            fgBrowse.DataSource = Nothing
            fgBrowse.Columns.Clear()
            fgBrowse.Rows.Clear()
            fgBrowse.Size = New Size(CInt(eBrowse.@width), CInt(eBrowse.@height))
            For Each jj As DataColumn In dt.Columns
                ' Relaxes the loaded columns' null and read-only limits before the table is bound
                ' to the grid.
                jj.AllowDBNull = True
                jj.ReadOnly = False
            Next


            fgBrowse.DataSource = dt

            'oculta todas colunas e, depois exibi a partir do elemento view
            For Each jj As DataColumn In dt.Columns
                fgBrowse.Columns(jj.ColumnName).Visible = False
            Next
        Else
            fgBrowse.DataSource = Nothing
            fgBrowse.Columns.Clear()
            fgBrowse.Rows.Clear()
            fgBrowse.Size = New Size(CInt(eBrowse.@width), CInt(eBrowse.@height))
            fgBrowse.DataSource = dtbrowse
            For Each jj As DataColumn In dtbrowse.Columns
                fgBrowse.Columns(jj.ColumnName).Visible = False
            Next
        End If

        ' Unlike BackDoor's fixed "Blue", the style comes from the Browse element.
        GradeStyle(fgBrowse, eBrowse.@style)

        Caption = eBrowse.@captions.Split(","c)
        ColWidth = eBrowse.@colwidth.Split(","c)
        ' Without a calcs attribute every column gets code 0: 3 captions give "0,0,0," trimmed to
        ' "0,0,0".
        If eBrowse.Attribute("calcs") IsNot Nothing Then
            ColCalcs = eBrowse.@calcs.Split(","c)
        Else
            Dim s As String = String.Join("", Enumerable.Repeat("0,", Caption.Length)).TrimEnd(","c)
            ColCalcs = s.Split(","c)
        End If

        For c0 As Integer = 0 To Caption.Length - 1
            Dim coln As String = fgBrowse.Columns(c0).Name
            ' Appending ".0" guarantees a second part after the split: "80" gives {"80","0"} and 0
            ' decimals; "80.2" gives {"80","2","0"} and 2 decimals; "80." gives an empty second
            ' part, so the decimal attribute is used instead.
            ColWidth(c0) &= ".0"
            ColWidthNum = ColWidth(c0).Split("."c)
            fgBrowse.Columns(coln).Visible = CInt(ColWidthNum(0)) > 0
            fgBrowse.Columns(coln).Width = CInt(ColWidthNum(0))
            fgBrowse.Columns(coln).HeaderText = Caption(c0)
            ColAlign(CType(fgBrowse.DataSource, DataTable).Columns(coln).DataType, fgBrowse.Columns(coln))
            Dim dplaces As Integer = 0
            If True = IsNumeric(ColWidthNum(1)) Then
                dplaces = CInt(ColWidthNum(1))
            Else
                dplaces = clsNode.GetDecimal(Mov, eBrowse.@decimal)
            End If
            ' Each header cell carries its calcs code and decimal places as XML, which is passed
            ' to clsDGV.SelectCols below together with the attribute name "calcs".
            fgBrowse.Columns(coln).HeaderCell.Tag = "<row calcs='" & ColCalcs(c0) & "' decimal='" & dplaces & "'/>"
            Select Case CType(fgBrowse.DataSource, DataTable).Columns(coln).DataType
                Case GetType(Integer), GetType(Decimal), GetType(Double), GetType(Single)
                    fgBrowse.Columns(coln).DefaultCellStyle.Format = "N" & dplaces
            End Select
            c1 += 1
        Next

        ' Height needed by all rows plus the header and a 2-pixel border; the configured height is
        ' capped to it so short lists leave no empty space.
        DGHeight = fgBrowse.ColumnHeadersHeight + (fgBrowse.Rows.Count * fgBrowse.RowTemplate.Height) + 2


        brwHeight = CInt(eBrowse.@height)
        If brwHeight > DGHeight Then
            brwHeight = DGHeight
        End If
        Dim loc As Point = ctrlcall.PointToScreen(New Point(0, 0))
        Dim workArea As Rectangle = Screen.FromControl(ctrlcall).WorkingArea
        Dim szscr As Size = workArea.Size
        ' Position 0 opens the popup above the control, raised by its height plus dy; any other
        ' value opens it below, shifted by dy, or moved up by the overflow when its bottom would
        ' pass the screen height.
        Select Case CInt(eBrowse.@position)
            Case 0
                loc.Y = loc.Y - (brwHeight + CInt(eBrowse.@dy))
            Case Else

                If loc.Y + CDbl(eBrowse.@dy) + brwHeight >= szscr.Height Then
                    loc.Y = CInt(loc.Y + (szscr.Height - (loc.Y + CDbl(eBrowse.@dy) + brwHeight)))
                Else
                    loc.Y += CInt(eBrowse.@dy)
                End If
        End Select
        FRect.X = CInt(loc.X + CDbl(eBrowse.@dx))
        FRect.Y = loc.Y
        FRect.Size = New Size(CInt(eBrowse.@width), brwHeight)
        ' The caller's name is added to the Browse element as "chamador", so the XML stored in
        ' fgBrowse.Tag identifies which control opened it.
        Xml = New XAttribute("chamador", ctrlcall.Name.ToString)
        eBrowse.Add(Xml)
        fgBrowse.Tag = eBrowse.ToString
        HwnCall = ctrlcall.Handle

        ' Totals are computed only when calcs is configured, over the columns whose header codes
        ' are 1 to 5.
        If eBrowse.Attribute("calcs") IsNot Nothing Then
            Dim c2 = clsDGV.SelectCols(fgBrowse, "calcs", {"1", "2", "3", "4", "5"})
            AGEControls.SumDGVDS(CType(fgBrowse.DataSource, DataTable), c2, Nothing)
        End If

        fgBrowse.Visible = True
        ShowDialog(CType(ctrlcall.Parent, IWin32Window))
xExit:
    End Sub

    ''' <summary>
    ''' Aligns a column and sets its value type from the data type: dates centered,
    ''' Integer/Double/Decimal right-aligned with centered headers, everything else left-aligned and
    ''' treated as string.
    ''' </summary>
    Private Sub ColAlign(T As Type, col As DataGridViewColumn)
        Select Case T
            Case GetType(Date)
                col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                col.ValueType = GetType(Date)
            Case GetType(Integer), GetType(Double), GetType(Decimal)
                col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                col.ValueType = GetType(Decimal)
            Case Else
                col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                col.ValueType = GetType(String)
        End Select
    End Sub

    ''' <summary>
    ''' Builds an unbound grid from the XML held in the caller's xmlbrowse attribute:
    ''' view/header/row entries define the columns and view/dados/row entries supply comma-separated
    ''' row values.
    ''' </summary>
    Public Sub BackDoorXml(ctrlcall As Control, HwCall As IntPtr)
        Dim dg As DataGridView = fgBrowse
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim eCtrl As XElement = XElement.Parse(CType(ctrlcall.Tag, String))
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(eCtrl.@xmlbrowse.ToString)
        Dim xm = xmlDoc.SelectNodes("view/header/row")
        Dim i As Integer = 0
        Dim wMax As Integer
        Dim align As HorizontalAlignment
        Dim xTotal As Integer
        For Each row As XmlElement In xm
            wMax = CInt(Val(row.Attributes("width").InnerText))
            ' align is read as a HorizontalAlignment number, Left 0, Right 1, Center 2; a missing
            ' or non-numeric value gives 0 and so left alignment.
            align = CType(CInt(Val(row.Attributes("align").InnerText)), HorizontalAlignment)

            dg.Columns.Add(row.Attributes("name").InnerText, row.Attributes("caption").InnerText)
            dg.Columns(i).Width = wMax
            ' Zero-width columns are hidden but still take their position in each row's
            ' comma-separated values.
            dg.Columns(i).Visible = wMax > 0
            Select Case align
                Case HorizontalAlignment.Left
                    dg.Columns(i).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                    dg.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                Case HorizontalAlignment.Right
                    dg.Columns(i).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                    dg.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case HorizontalAlignment.Center
                    dg.Columns(i).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End Select
            i += 1
            xTotal += wMax
        Next
        Dim y As Integer = 0
        xm = xmlDoc.SelectNodes("view/dados/row")
        For Each row As XmlElement In xm
            ' Values are split on commas and assigned to the columns in order, so a value cannot
            ' itself contain a comma.
            dg.Rows.Add(row.Attributes("value").InnerText.Split(","c).ToArray)
            y += 1
        Next
        ' Height covers every row with no cap, plus the header and 2 pixels; the width is the sum
        ' of the column widths.
        Dim brwHeight As Integer = (y * dg.RowTemplate.Height) + dg.ColumnHeadersHeight + 2
        Dim loc As Point = ctrlcall.PointToScreen(New Point(0, 0))
        Dim workArea As Rectangle = Screen.FromControl(ctrlcall).WorkingArea
        Dim szscr As Size = workArea.Size
        If CDbl(eCtrl.@brwtop) < 0 Then
            loc.Y = loc.Y - brwHeight
        Else
            If loc.Y + CDbl(eCtrl.@brwtop) + brwHeight >= szscr.Height Then
                loc.Y = CInt(loc.Y + (szscr.Height - (loc.Y + CDbl(eCtrl.@brwtop) + brwHeight)))
            End If
        End If
        FRect.X = CInt(loc.X + CDbl(eCtrl.@brwleft))
        FRect.Y = CInt(loc.Y + CDbl(eCtrl.@brwtop))
        FRect.Size = New Size(xTotal, brwHeight)
        dg.Tag = eCtrl.ToString
        HwnCall = ctrlcall.Handle
        GradeStyle(fgBrowse, "Blue")
        ShowDialog(CType(ctrlcall.Parent, IWin32Window))
        dg = Nothing
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ResetCaller()
        Me.Close()
    End Sub

    Private Sub fgBrowse_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellEnter
        clsDGV.CellEnter(sender, e)
    End Sub

    Private Sub fgBrowse_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles fgBrowse.CellLeave
        clsDGV.CellLeave(CType(sender, DataGridView), e)
    End Sub

    Private Sub fgBrowse_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles fgBrowse.CellPainting
        clsDGV.CellPainting(CType(sender, DataGridView), e)
    End Sub

    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        Escolha()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Applies the current row to the caller. The path depends on whether the caller is a grid
    ''' editing control, whose settings are in a Browse element, or a plain control.
    ''' </summary>
    Private Sub Escolha()
        Dim hCall As Control = Control.FromHandle(HwnCall)
        Dim eAttr As XElement = XElement.Parse(CType(hCall.Tag, String))
        ' Same fallback as BackDoor: the Browse child is used when the root has no browse
        ' attribute, so ShowBrowse callers reach the Browse branch below.
        If eAttr.@browse Is Nothing Then
            eAttr = eAttr.Element("Browse")
        End If
        Select Case True
            Case TypeOf hCall Is DataGridViewTextBoxEditingControl
                Dim dg As DataGridView = CType(hCall, DataGridViewTextBoxEditingControl).EditingControlDataGridView
                ' A missing focusnfoundbw also takes the "" branch, because VB treats Nothing as
                ' equal to "" in string comparison.
                Select Case eAttr.@focusnfoundbw
                    Case ""
                        ' Puts the selected row's relation column into the edited cell and copies
                        ' the row into the grid's current row through DGCodes.DGRowToDGRow.
                        hCall.Text = CStr(fgBrowse.CurrentRow.Cells(eAttr.@relation).Value)
                        DGCodes.DGRowToDGRow(dg.CurrentRow, fgBrowse.CurrentRow)
                    Case Else
                        Try
                            ' Calls the named non-public instance method on the grid's parent,
                            ' matched without regard to case, passing the current cell and the
                            ' settings; its Boolean result decides which focus target is recorded.
                            Dim xB As Boolean = CBool(dg.Parent.GetType().InvokeMember(eAttr.@focusnfoundbw, _
                                                                      BindingFlags.InvokeMethod Or _
                                                                      BindingFlags.IgnoreCase Or _
                                                                      BindingFlags.Instance Or _
                                                                      BindingFlags.NonPublic, _
                                                                      Nothing, _
                                                                      dg.Parent, _
                                                                      New Object() {dg.CurrentCell, eAttr}))
                            dg.RefreshEdit()
                            ' True keeps focusfoundbw; False replaces it with focusnfound. The
                            ' settings are then written back to the caller's Tag for it to read.
                            eAttr.@focusfoundbw = CStr(IIf(xB, eAttr.@focusfoundbw, eAttr.@focusnfound))
                            hCall.Tag = eAttr.ToString
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, _
                                            "Chamadas de Funções",
                                            MessageBoxButtons.OK, _
                                            MessageBoxIcon.None)
                        End Try
                End Select
            Case eAttr.Name = "Browse"
                ' Without callfound the row's values are copied into the owner form's controls and
                ' focus moves on; with it the owner's named method receives the row instead.
                Select Case eAttr.@callfound
                    Case Nothing, ""
                        Dim clsCB As New FormControls
                        clsCB.DGRowControls(Owner.Controls, fgBrowse.CurrentRow)
                        ' Focus goes to the control named in focusfound, searched in nested
                        ' containers; with no such attribute it moves to the next tab stop after
                        ' the caller.
                        If eAttr.Attribute("focusfound") IsNot Nothing Then
                            Dim nextctrl As Control = (hCall.FindForm.Controls.Find(eAttr.@focusfound, True).FirstOrDefault)
                            If nextctrl IsNot Nothing Then
                                nextctrl.Select()
                            End If
                        Else
                            hCall.Parent.SelectNextControl(hCall, True, True, True, True)
                        End If
                    Case Else
                        Owner.GetType().InvokeMember(eAttr.@callfound, _
                                                        BindingFlags.InvokeMethod Or _
                                                        BindingFlags.IgnoreCase Or _
                                                        BindingFlags.Instance Or _
                                                        BindingFlags.NonPublic, _
                                                        Nothing, _
                                                        Owner, _
                                                        New Object() {fgBrowse.CurrentRow})
                End Select

            Case Else
                Dim clsCB As New FormControls
                clsCB.DGRowControls(Owner.Controls, fgBrowse.CurrentRow)
                ' Validation is switched off while values and focus are moved, so the caller's
                ' validation does not run mid-update; it is switched back on at the end.
                hCall.CausesValidation = False
                Select Case eAttr.@focusnfoundbw
                    Case "get"
                        Try
                            Dim Atualizou As Boolean
                            ' An empty or missing get attribute loads through the TextBox named by
                            ' getcodigo in the caller's container, and that box's focusfound is
                            ' copied into the caller's settings; otherwise the caller itself is
                            ' loaded.
                            If eAttr.@get = "" Then
                                Dim xGet As TextBox = CType(hCall.Parent.Controls(eAttr.@getcodigo), TextBox)
                                Dim eGetAttr As XElement = XElement.Parse(CType(xGet.Tag, String))
                                Atualizou = clsCB.TextGetCodigo(xGet, eGetAttr)
                                eAttr.@focusfoundbw = eGetAttr.@focusfound
                                hCall.Tag = eAttr.ToString
                            Else
                                Atualizou = clsCB.TextGetCodigo(CType(hCall, TextBox), XElement.Parse(CType(hCall.Tag, String)))
                            End If

                        Catch ex As Exception
                            MessageBox.Show(ex.Message,
                                        "Get/Foco",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.None)
                        End Try
                    ' Any other non-empty value names a method on the caller's parent that
                    ' receives the caller and its settings; when the attribute is missing, Nothing
                    ' <> "" is False and no method is called.
                    Case Is <> ""
                        Try
                            hCall.Parent.GetType().InvokeMember(eAttr.@focusnfoundbw, _
                                                            BindingFlags.InvokeMethod Or _
                                                            BindingFlags.IgnoreCase Or _
                                                            BindingFlags.Instance Or _
                                                            BindingFlags.NonPublic, _
                                                            Nothing, _
                                                            hCall.Parent, _
                                                            New Object() {hCall, eAttr})
                            hCall.Tag = eAttr.ToString
                        Catch ex As Exception
                            MessageBox.Show(ex.Message,
                                            "Chamadas de Funções",
                                            MessageBoxButtons.OK,
                                            MessageBoxIcon.None)
                        End Try
                End Select
                ' Restores validation even when the invoked method failed, because the Catch
                ' blocks above handle the error.
                hCall.CausesValidation = True
        End Select

    End Sub

End Class
