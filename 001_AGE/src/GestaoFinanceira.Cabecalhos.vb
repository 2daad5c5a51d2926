' Formats and paints the column headers of the financial pivot grids, and handles expanding,
' collapsing and finding account rows. SQL placeholders are filled with period columns from
' QueryPivot, and the resulting numeric headers are then rewritten as date or week labels. When
' clsPesquisa.colspan exceeds one, each period owns a run of adjacent columns that share one
' header, and HeaderCellPaint draws that run on dgHeader as a single merged cell. The scroll and
' key handlers store the last horizontal direction in keyDirection, which the painter reads, and
' ResizeCol keeps one column the same width in FGrade and dgHeader.
Imports FCod = AGEDeclares.EPC.FCod
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.Reflection
Imports Microsoft.Win32
Imports MeGrid

Partial Public Class GestaoFinanceira
    Inherits System.Windows.Forms.Form

#Region "Variaveis Class"
#End Region
#Region "Metodos de Formatação - Coluna MOVIMENTO"
    ''' <summary>
    ''' Replaces numeric headers with weekly ranges. The first week starts at the "De" date and ends
    ''' on the Saturday of that week, because DayOfWeek counts Sunday as 0. Each later week runs
    ''' from Sunday to Saturday. For example, if De is a Wednesday, the first label covers Wednesday
    ''' to Saturday. Each group of colSpan columns gets one label, which is copied to the other
    ''' columns of the group.
    ''' </summary>
    Private Sub WeekDayHeaderColumns(ByVal obGrade As Grid, ByVal ColIni As Integer)
        ' The last column is skipped when its header is not numeric, such as a total column.
        Dim Col As Integer = obGrade.Columns.Count() - 1
        If Not IsNumeric(obGrade.Columns(Col).HeaderText) Then
            Col -= 1
        End If

        Dim WeekDayDe As Date = CDate(Me.Controls("Dialog").Controls("De").Text)
        Dim WeekDayIni As Date = WeekDayDe.AddDays(-1 * WeekDayDe.DayOfWeek)
        Dim WeekDayEnd As Date = WeekDayIni.AddDays(6)
        Dim i As Integer = ColIni
        Dim colSpan As Integer = IIf(clsPesquisa.colspan > 1, clsPesquisa.colspan, 1)
        For i = ColIni To Col Step colSpan
            If IsNumeric(obGrade.Columns(i).HeaderText) Then
                obGrade.Columns(i).HeaderText = WeekDayDe.ToString("dd/MM") & "-" & WeekDayEnd.ToString("dd/MM")
                obGrade.Columns(i).ToolTipText = WeekDayDe.ToString("dd/MM/yyyy") + " á " + WeekDayEnd.ToString("dd/MM/yyyy")
                For ii As Integer = 1 To colSpan - 1
                    obGrade.Columns(i + ii).HeaderText = obGrade.Columns(i).HeaderText
                    obGrade.Columns(i + ii).ToolTipText = obGrade.Columns(i).ToolTipText
                Next
                WeekDayDe = WeekDayEnd.AddDays(1)
                WeekDayEnd = WeekDayDe.AddDays(6)
            End If
        Next
        ' After the For loop, i is one step past the last visited column. With a span of 1, i - 1
        ' is the last labelled column. With a larger span, the offset used is doubled to 2 * span.
        If colSpan > 1 Then colSpan += colSpan
        ' Keeps the first six characters ("dd/MM-") and replaces the week's end with the "Ate"
        ' date. The column must already hold a rewritten label, or Substring throws.
        Dim s As String = obGrade.Columns(i - colSpan).HeaderText.Substring(0, 6) + CDate(Me.Controls("Dialog").Controls("Ate").Text).ToString("dd/MM")
        obGrade.Columns(i - colSpan).HeaderText = s
        ' The tooltip splits on spaces into start, "á" and end, so index 2 is the end date that
        ' gets replaced.
        Dim ArrStr() As String = obGrade.Columns(i - colSpan).ToolTipText.Split(" "c)
        ArrStr(2) = Me.Controls("Dialog").Controls("Ate").Text
        obGrade.Columns(i - colSpan).ToolTipText = String.Format("{0} á {1}", ArrStr(0), ArrStr(2))
    End Sub

    ''' <summary>
    ''' Rewrites eight-digit yyyyMMdd headers as dd/MM/yyyy and copies each label across its group
    ''' of colspan columns. ParseExact throws on any numeric header that is not a valid date in that
    ''' format.
    ''' </summary>
    Private Sub DiaMesAnoHeader(ByVal obGrade As Grid, ByVal ColIni As Integer)
        Dim Col As Integer = obGrade.Columns.Count() - 1
        If Not IsNumeric(obGrade.Columns(Col).HeaderText) Then
            Col -= 1
        End If
        Dim i As Integer = ColIni
        Dim ops As Integer = IIf(clsPesquisa.colspan > 1, clsPesquisa.colspan, 1)
        For i = ColIni To Col Step ops
            If IsNumeric(obGrade.Columns(i).HeaderText) Then
                Dim DiaMes As Date = Nothing
                DiaMes = Date.ParseExact(obGrade.Columns(i).HeaderText, "yyyyMMdd", CultureInfo.InvariantCulture)
                obGrade.Columns(i).HeaderText = DiaMes.ToString("dd/MM/yyyy")
                For ii As Integer = 1 To ops - 1
                    obGrade.Columns(i + ii).HeaderText = obGrade.Columns(i).HeaderText
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Records whether the last horizontal scroll moved right or left. HeaderCellPaint uses this to
    ''' decide which way to shift a group that has scrolled out of view. An unchanged value keeps
    ''' the previous direction.
    ''' </summary>
    Private Sub FGrade_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs)
        If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then
            If e.NewValue > lastScrollValue Then
                keyDirection = Keys.Right
            ElseIf e.NewValue < lastScrollValue Then
                keyDirection = Keys.Left
            End If
            lastScrollValue = e.NewValue
        End If
    End Sub

    Private Sub DG_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        CType(sender, MeGrid.Grid).ClearSelection()
    End Sub
    Private Sub DG_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' KeyData includes modifier keys, so Shift+Right is stored as a value that never equals
        ' Keys.Right in HeaderCellPaint.
        keyDirection = e.KeyData
    End Sub

    ''' <summary>
    ''' Paints each group of colspan columns as one merged header cell. Columns up to and including
    ''' the fixed column keep normal painting.
    ''' </summary>
    Private Sub HeaderCellPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs)
        If clsPesquisa.colspan < 2 Then
            Exit Sub
        End If
        If e.ColumnIndex <= dgHeader.Columns(clsPesquisa.fixedcol).index Then
            Exit Sub
        End If

        Dim p As String = dgHeader.Columns(e.ColumnIndex).Name
        ' Follower columns of a group are named after the lead column with trailing underscores,
        ' so trimming them yields the lead column's name.
        p = p.TrimEnd("_"c)
        Dim nColIndex = dgHeader.Columns(p).Index
        Try
            ' If the clipped width differs from the full width, the column is only partly visible,
            ' and the offset is pulled back by one column width. If the lead column is off screen,
            ' the grid scrolls one width in the last recorded direction.
            Dim WColResize As Integer = dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, True).Width
            If (dgHeader.GetColumnDisplayRectangle(e.ColumnIndex, False).Width <> WColResize) Then
                dgHeader.HorizontalScrollingOffset -= WColResize
            ElseIf (Not dgHeader.Columns(p).Displayed) Then
                If (keyDirection = Keys.Right) Then
                    dgHeader.HorizontalScrollingOffset += WColResize
                ElseIf (keyDirection = Keys.Left) Then
                    dgHeader.HorizontalScrollingOffset -= WColResize
                End If
            End If
            Dim r As Rectangle = dgHeader.GetCellDisplayRectangle(nColIndex, -1, True)
            Dim bw As Integer = dgHeader.GetCellDisplayRectangle(e.ColumnIndex, -1, True).Width
            r.X += 0
            r.Y += 1
            r.Height -= 2
            ' The merged rectangle starts at the lead header and spans the whole group. For
            ' example, a width of 80 and colspan 3 give 239 pixels. The grid-colour fill is one
            ' pixel wider, leaving a separator line on the right.
            r.Width = bw * clsPesquisa.colspan - 1
            Dim PaintRect = New Rectangle(r.X, r.Top, r.Width + 1, r.Height)
            Using gridBrush As New SolidBrush(dgHeader.GridColor)
                e.Graphics.FillRectangle(gridBrush, PaintRect)
            End Using
            Using backBrush As New SolidBrush(dgHeader.Columns(nColIndex).HeaderCell.Style.BackColor)
                e.Graphics.FillRectangle(backBrush, r)
            End Using
            r.Y += 1
            Dim flags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak
            TextRenderer.DrawText(e.Graphics, dgHeader.Columns(nColIndex).HeaderText, dgHeader.ColumnHeadersDefaultCellStyle.Font, r, dgHeader.ColumnHeadersDefaultCellStyle.ForeColor, flags)
        Catch ex As Exception
            ' Any failure while painting leaves the header with whatever has been drawn so far.
            Exit Sub
        End Try
    End Sub

    Private Function MountPTCols(ByVal ColSpan As Integer, ByVal sql As String, ByVal nTempo As Integer, Optional ByVal Comando As String = "") As String
        Dim result As String = ""
        Dim nDate As Integer, nMod As Integer
        Dim nCols As String() = Nothing
        Dim des As String = ""
        With Me.Controls("Dialog")
            If ColSpan = 1 Then
                nMod = -1
                If CType(.Controls("Dia"), Galdenix.Check).Checked Then
                    sql = Replace(sql, "@ptCols", QueryPivot.PTAnoMesDia(CDate(.Controls("De").Text), CDate(.Controls("Ate").Text)), 1, -1, CompareMethod.Binary)
                    nDate = DateDiff("d", .Controls("De").Text, .Controls("Ate").Text) + 1
                ElseIf CType(.Controls("Semana"), Galdenix.Check).Checked Then
                    sql = Replace(sql, "@ptCols", QueryPivot.PTSemana(CDate(.Controls("De").Text), CDate(.Controls("Ate").Text)), 1, -1, CompareMethod.Binary)
                    nDate = DateDiff("ww", .Controls("De").Text, .Controls("Ate").Text) + 1
                ElseIf CType(.Controls("Mes"), Galdenix.Check).Checked Then
                    sql = Replace(sql, "@ptCols", QueryPivot.PTMes(CDate(Aplicacao.FormataDados(.Controls("De").Text, "dd/MM/yyyy", "date", 0)), CDate(Aplicacao.FormataDados(.Controls("Ate").Text, "dd/MM/yyyy", "date", 0))), 1, -1, CompareMethod.Binary)
                    nDate = DateDiff("m", Aplicacao.FormataDados(.Controls("De").Text, "dd/MM/yyyy", "date", 0), Aplicacao.FormataDados(.Controls("Ate").Text, "dd/MM/yyyy", "date", 0)) + 1
                End If
            Else
                ReDim nCols(ColSpan + 1)

                QueryPivot.PTColSpan(CDate(.Controls("De").Text), CDate(.Controls("Ate").Text), nTempo, ColSpan, nCols, Comando)
                For Lint As Integer = 1 To ColSpan
                    ' The numbered placeholders are replaced before the plain "@ptCols", because
                    ' that shorter text would also match the start of "@ptCols1" and corrupt it.
                    ' Replace with count -1 replaces every match, case-sensitively.
                    sql = Replace(sql, String.Format("@ptCols{0}", Lint), nCols(Lint), 1, -1, CompareMethod.Binary)
                Next
                sql = Replace(sql, "@ptCols", nCols(0), 1, -1, CompareMethod.Binary)
                des = ""
                nCols = Nothing
            End If
        End With
        result = sql
        Return result
    End Function
#End Region
    ''' <summary>
    ''' Runs a comma-separated list of non-public instance methods by name, matched
    ''' case-insensitively, each with no arguments. It stops at the first one that returns False.
    ''' Any of these give False: an unknown name, an ambiguous overload, a result that cannot be
    ''' cast, or an exception thrown inside a method. Names are not trimmed, so a space after a
    ''' comma prevents a match.
    ''' </summary>
    Private Function CallMetodos(ByVal calls As String) As Boolean
        Dim retValue As Boolean = True
        Dim listCall() As String = calls.Split(","c)
        Try
            For Each call_metodo As String In listCall
                Dim _inf As MethodInfo = Me.GetType().GetMethod(call_metodo, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.InvokeMethod Or BindingFlags.NonPublic)
                retValue = _inf.Invoke(Me, New Object() {})
                If Not retValue Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            retValue = False
        End Try
        Return retValue
    End Function
    ''' <summary>
    ''' Sets dgHeader's container to the header height plus every row height, plus one pixel.
    ''' </summary>
    Private Sub AjustedgHeader()
        Dim headerH As Integer = dgHeader.ColumnHeadersHeight
        For Each rw As DataGridViewRow In dgHeader.Rows
            headerH += rw.Height
        Next
        dgHeader.Parent.Height = headerH + 1
        If Not (clsPesquisa.colresize = "") Then
            ' A WColResize of 0 means the base width has not been captured yet. The first width of
            ' the resizable column is kept, so later resizes always start from it.
            If WColResize = 0 Then
                WColResize = FGrade.Columns(clsPesquisa.colresize).Width
            End If
            ResizeCol()
        End If
    End Sub
#Region "Subrotinas - Interno"
    ''' <summary>
    ''' Narrows the resizable column by the vertical scrollbar's width when it is visible
    ''' (Convert.ToInt32(True) is 1), so the columns still fit. The width is then copied to dgHeader
    ''' so the headers stay aligned. BorderHeader fills the gap above the scrollbar and shows only
    ''' while the scrollbar does.
    ''' </summary>
    Private Sub ResizeCol()
        ' SingleOrDefault throws if the grid holds more than one VScrollBar.
        Dim s1 As VScrollBar = FGrade.Controls.OfType(Of VScrollBar)().SingleOrDefault()
        Dim scrollWidth As Integer = s1.Width * Convert.ToInt32(s1.Visible)
        FGrade.Columns(clsPesquisa.colresize).Width = (WColResize - scrollWidth)
        Dim borderHead As System.Windows.Forms.Control = Me.Controls.Find("BorderHeader", True).FirstOrDefault()
        dgHeader.Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width
        If (scrollWidth <> 0) Then
            borderHead.Width = Math.Abs(scrollWidth)
        End If
        borderHead.Visible = s1.Visible
    End Sub

    ''' <summary>
    ''' Toggles the rows below the current account. Accounts whose code already has the full FConta
    ''' length have no children and are ignored. The next row decides the action: a visible child
    ''' means hide, a hidden child means show, and anything else, including the last row, does
    ''' nothing.
    ''' </summary>
    Private Sub BoomContas()
        With FGrade
            Dim sConta As String = CType(.CurrentRow.Cells("ContaContabil").FormattedValue, String)
            Dim tSubStr As Integer = sConta.Length
            If tSubStr <> AGEDeclares.EPC.FConta.Length Then
                Dim tRows As Integer = .Rows.Count - 1
                Dim CurrentIndex As Integer = .CurrentRow.Index
                Dim Visible As Boolean = True
                Select Case True
                    Case CurrentIndex = tRows
                        Exit Sub
                    Case .Rows(CurrentIndex + 1).Cells("ContaContabil").FormattedValue.ToString().StartsWith(sConta, StringComparison.Ordinal) And .Rows(CurrentIndex + 1).Visible
                        Visible = False
                    Case .Rows(CurrentIndex + 1).Cells("ContaContabil").FormattedValue.ToString().StartsWith(sConta, StringComparison.Ordinal) And Not .Rows(CurrentIndex + 1).Visible
                        Visible = True
                    Case Else
                        Exit Sub
                End Select
                CurrentIndex += 1
                Do While .Rows(CurrentIndex).Cells("ContaContabil").FormattedValue.ToString().Length > tSubStr
                    If .Rows(CurrentIndex).Cells("ContaContabil").FormattedValue.ToString().Substring(0, tSubStr) = sConta Then
                        .Rows(CurrentIndex).Visible = Visible
                        CurrentIndex += 1
                        If CurrentIndex > tRows Then
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                ' Hiding or showing rows can make the vertical scrollbar appear or disappear, so
                ' the column widths are adjusted again.
                ResizeCol()
            End If
        End With
    End Sub

    Private Sub RepaintNode(ByVal NodeLen As Integer)
        For Each rw As DataGridViewRow In FGrade.Rows
            If rw.Cells("ContaContabil").Value.ToString().Length = NodeLen Then
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves the current cell to column nCol of the first row whose ContaContabil equals Conta. If
    ''' no row matches, the grid is left with no current cell, but it still receives focus.
    ''' </summary>
    Private Sub FindConta(ByVal Conta As String, ByVal nCol As Integer)
        FGrade.CurrentCell = Nothing
        Dim drPlan As DataGridViewRow = FGrade.Rows.Cast(Of Object)().Select(Function(r) DirectCast(r, DataGridViewRow)).Where(Function(r) CStr(r.Cells("ContaContabil").Value) = Conta).FirstOrDefault()
        If Not drPlan Is Nothing Then
            FGrade.CurrentCell = FGrade(nCol, drPlan.Index)
        End If
        FGrade.Focus()
    End Sub
#End Region
End Class
