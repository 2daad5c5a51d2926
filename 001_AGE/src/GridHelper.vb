Imports MeGrid
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Public Class GridHelper

    ' Colunas comuns à grid e ao datatable
    Public Shared Property ColsShared As List(Of String)

    ' Obter as COlunas da grid também no datable 
    Public Shared Sub GetColsInTable(dt As DataTable, dg As DataGridView)
        ' The Columns collection is not generic, so each item is cast to DataGridViewColumn before
        ' the LINQ filters are applied.
        Dim ColsInGrid = dg.Columns.Cast(Of Object).Select(Function(col) DirectCast(col, DataGridViewColumn))
        Dim qryColsInTable = ColsInGrid.Where(Function(col) dt.Columns.Contains(col.Name))
        ' Each call replaces the shared list with the names of grid columns that also exist in the
        ' table, kept in grid column order.
        ColsShared = qryColsInTable.Select(Function(x) x.Name).ToList
    End Sub

    ''' <summary>
    ''' Each horizontal alignment maps to its vertically centered cell alignment, and any other
    ''' value gives NotSet.
    ''' </summary>
    Public Shared Function TextColAlign(textAlign As HorizontalAlignment) As DataGridViewContentAlignment
        Select Case textAlign
            Case HorizontalAlignment.Left
                Return DataGridViewContentAlignment.MiddleLeft
            Case HorizontalAlignment.Right
                Return DataGridViewContentAlignment.MiddleRight
            Case HorizontalAlignment.Center
                Return DataGridViewContentAlignment.MiddleCenter
            Case Else
                Return DataGridViewContentAlignment.NotSet
        End Select
    End Function

    ' Pass the grid to JSON 
    Public Shared Function DataGridViewToJson(ByVal dgv As DataGridView) As String
        Dim rows = New List(Of Dictionary(Of String, Object))
        For Each row As DataGridViewRow In dgv.Rows
            ' The placeholder row for new entries is skipped, so only real rows become objects in
            ' the JSON array, each keyed by column name.
            If Not row.IsNewRow Then
                Dim dicRow = New Dictionary(Of String, Object)
                For Each cell As DataGridViewCell In row.Cells
                    dicRow.Add(dgv.Columns(cell.ColumnIndex).Name, cell.Value)
                Next
                rows.Add(dicRow)
            End If
        Next
        Return JsonConvert.SerializeObject(rows, Formatting.Indented)
    End Function

    'Obter ponterio para seguir movimento em drag and drop
    Public Shared Sub GetSetGridSyncDown(ByVal parentControl As Control)
        ' Every descendant control is visited. Each Grid with a nonzero IpSyncUp handle gets the
        ' grid that owns that handle pointed back at it through IpSyncDown, which makes the link
        ' two-way.
        For Each control As Control In parentControl.Controls
            If (TypeOf (control) Is Grid) Then
                Dim gridQuery As Grid = CType(control, Grid)
                If gridQuery.IpSyncUp <> IntPtr.Zero Then
                    Dim ParentGrid = CType(Control.FromHandle(gridQuery.IpSyncUp), Grid)
                    ParentGrid.IpSyncDown = gridQuery.Handle
                End If
            End If
            ' Recursion runs on every control, not only on grids, so grids inside nested
            ' containers are also reached.
            GetSetGridSyncDown(control)
        Next
    End Sub

    ' Substituir os valores do SQL
    Public Shared Sub ReplacePartColsSqlValue(ByRef texto As String, PartWith As String, cols As DataGridViewColumnCollection, dgr As DataGridViewRow)
        ' Group 1 of the PartWith pattern must capture a column name. For example, with the
        ' pattern "@(\w+)", the text "Id=@Id" and an Id cell holding 5, the result is "Id=5".
        Dim rgx As New Regex(PartWith)
        Dim mc As MatchCollection = rgx.Matches(texto)
        For Each mt As Match In mc
            If cols.Contains(mt.Groups(1).Value) Then
                Dim dgvcol = cols(mt.Groups(1).Value)
                ' The header cell's Tag must hold an XML element whose attributes type, kbtype,
                ' format and defvalue drive the formatting below.
                Dim xm = New XElement(XElement.Parse(dgvcol.HeaderCell.Tag.ToString))
                Dim VrCol As String = Convert.ToString(dgr.Cells(dgvcol.Name).Value)

                If xm.@type = "Boolean" AndAlso VrCol <> "" Then
                    texto = texto.Replace(mt.Value, VrCol)
                    Continue For
                End If

                If VrCol <> "" Then
                    ' Numeric text is parsed and then written with the invariant culture, so the
                    ' decimal separator is a period.
                    Select Case xm.@kbtype
                        Case "Int32", "Int64", "Double", "Decimal", "Float", "Number"
                            VrCol = CDec(VrCol).ToString(Globalization.CultureInfo.InvariantCulture)
                        Case "Date", "DateTime"
                            VrCol = CDate(VrCol).ToString(xm.@format, Globalization.CultureInfo.InvariantCulture)
                        Case "Time"
                            VrCol = CDec(VrCol).ToString(xm.@format, Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            ' Single quotes are doubled, but no surrounding quotes are added, so
                            ' those must already be in the text.
                            VrCol = VrCol.Replace("'", "''")
                    End Select
                ElseIf xm.Attribute("defvalue") IsNot Nothing Then
                    VrCol = xm.@defvalue
                Else
                    VrCol = "null"
                End If
                ' Replace substitutes every occurrence at once, so later matches with the same
                ' placeholder have nothing left to replace.
                texto = texto.Replace(mt.Value, VrCol)
            End If
        Next

    End Sub


End Class
