' Fills chart series and data tables for the financial form from SQL queries and grouped result
' lists, and switches the form back from the chart panel to the data view. Queries come from
' Funcs.GetQuery by form name and the element's query and number attributes; the first item is the
' SQL text and, in GetTable, the second is a comma-separated list of parameter names. The binding
' functions catch every exception, show it in a message box captioned with the series or chart
' name, and return False so callers can tell whether binding succeeded.
Imports DBSQL
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Partial Public Class GestaoFinanceira
    Inherits System.Windows.Forms.Form

    Private Function BindChartGroupList(xe As XElement, ChartSerie As DataVisualization.Charting.Series) As Boolean
        Try
            Dim Lists = ResultChartGroupList(xe)
            ' With TopRows, the counter starts at 1 and is checked after each point, so TopRows=3
            ' adds exactly three points across all groups; zero or a negative value still adds one
            ' point.
            If xe.Attribute("TopRows") IsNot Nothing Then
                Dim TopRows As Integer = CInt(xe.@TopRows)
                Dim i = 1
                For Each X In Lists
                    For Each p In X.Item2
                        ChartSerie.Points.AddXY(p.Item1, p.Item2)
                        i += 1
                        If i > TopRows Then
                            Return True
                        End If
                    Next
                Next
            Else
                For Each X In Lists
                    For Each p In X.Item2
                        ChartSerie.Points.AddXY(p.Item1, p.Item2)
                    Next
                Next
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    Private Function BindSeriesRowsGroupList(xeSerie As XElement, ChartSerie As DataVisualization.Charting.Chart) As Boolean
        Try
            Dim xeBindings As XElement = xeSerie.Element("Bindings")
            Dim Lists = ResultChartGroupList(xeBindings)
            ' One series is created per grouped pair, named by its X value, and h tracks its index
            ' so the style from xeSerie is applied to it before its single point is added.
            Dim h As Integer = 0
            For Each X In Lists
                For Each P In X.Item2
                    ChartSerie.Series.Add(P.Item1)
                    AGEControls.XESetSerie(xeSerie, ChartSerie.Series(h))
                    ChartSerie.Series(h).Points.AddXY(P.Item1, P.Item2)
                    h += 1
                Next
            Next
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function


    Private Sub GetTableChart(e As XElement, dt As DataTable)
        dt.Rows.Clear()
        Dim Qry() As String = Funcs.GetQuery(Me.Name, e.@query, e.@number)
        If Qry(0) = "" Then Exit Sub
        ' The :Wherex: placeholder in the SQL text is replaced with WhereModelo before the adapter
        ' is built.
        Qry(0) = Qry(0).Replace(":Wherex:", WhereModelo)
        Using sqlDT As New SqlDataAdapter(Qry(0), ETL.Global.SQLConnect)
            sqlDT.SelectCommand.Parameters.AddRange(ListParsPesquisa.ToArray)
            Try
                sqlDT.Fill(dt)
            Finally
                ' Clearing in Finally detaches the shared search parameters even when Fill fails,
                ' because a SqlParameter cannot belong to two parameter collections and later
                ' queries reuse them.
                sqlDT.SelectCommand.Parameters.Clear()
            End Try
        End Using
    End Sub
    Private Function BindChartTable(BindChart As String(), ChartSerie As DataVisualization.Charting.Series) As Boolean
        Try
            ' The binding text is "X field,Y field,...,table": for "Mes,Total,Vendas", X is Mes, Y
            ' is Total, and the view comes from dsChart table Vendas.
            Dim s() As String = BindChart(0).Split(","c)
            Dim t = s.Count - 1
            ChartSerie.Points.DataBind(dsChart.Tables(s(t)).DefaultView, s(0), s(1), Nothing)
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, ChartSerie.Name, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function
    Private Function CopyRowsTable(rows As Object) As DataTable
        Dim Dt As New DataTable
        Dt = dtPesquisa.Clone
        ' The rows argument is an inclusive last index clamped to the final row: rows=5 copies six
        ' rows, and rows=20 on ten rows copies all ten; on an empty table the loop never runs and
        ' an empty clone is returned.
        If CInt(rows) >= dtPesquisa.Rows.Count Then
            rows = dtPesquisa.Rows.Count - 1
        End If
        For x = 0 To CInt(rows)
            Dt.ImportRow(dtPesquisa.Rows(x))
        Next
        Return Dt
    End Function
    Private Sub GetTable(e As XElement, dt As DataTable)
        dt.Rows.Clear()
        Dim Qry() As String = Funcs.GetQuery(Me.Name, e.@query, e.@number)
        If Qry(0) = "" Then Exit Sub
        ' An empty row list is passed, so parameter names that match no form control become DBNull
        ' parameters.
        Dim p As List(Of SqlParameter) = StringDataRowParameters(Qry(1), New List(Of DataRow))
        Funcs.ClipDeclare(p)
        Using sqlDT As New SqlDataAdapter(Qry(0), ETL.Global.SQLConnect)
            sqlDT.SelectCommand.Parameters.AddRange(p.ToArray)
            sqlDT.Fill(dt)
        End Using
    End Sub

    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlParameter)
        Dim Ctrs As New List(Of Control)
        Dim ListObjects() As String = Qry.Split(","c)

        For Each x In ListObjects
            ' Controls are searched through all nested containers; names that match one are
            ' dropped from the list so they are not also filled from rows or as nulls.
            Dim CT As Control = Me.Controls.Find(x, True).FirstOrDefault
            If CT IsNot Nothing Then
                Ctrs.Add(CT)
                ListObjects = ListObjects.Where(Function(w) w IsNot x).ToArray
            End If
        Next

        Dim sqlParameters As New List(Of System.Data.SqlClient.SqlParameter)
        Funcs.CtrlsParameters(Ctrs, sqlParameters, False)
        For Each row In Rows
            For Each c In ListObjects
                If row.Table.Columns.Contains(c) Then
                    sqlParameters.Add(New System.Data.SqlClient.SqlParameter("@" & c, row.Item(c)))
                    ' A matched column is removed so later rows cannot add a second parameter with
                    ' the same name.
                    ListObjects = ListObjects.Where(Function(w) w IsNot c).ToArray
                End If
            Next
        Next

        For Each c In ListObjects
            sqlParameters.Add(New System.Data.SqlClient.SqlParameter("@" & c, DBNull.Value))
        Next
        Return sqlParameters
    End Function

    Private Function HClose(sender As Galdenix.Button) As Boolean
        ' Panels are looked up by name, so PChart, and Result with its PHeader and PDados
        ' children, must exist on the form.
        Me.Controls("PChart").Visible = False
        Me.Controls("Result").Controls("PHeader").Visible = True
        Me.Controls("Result").Controls("PDados").Visible = True
        Return True
    End Function
End Class
