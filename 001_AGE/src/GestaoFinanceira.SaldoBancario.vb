' Fills a running bank balance into a grid: row 0 is each column's opening balance, row 1 its
' movement, and row 2 the closing balance carried into the next column. The starting balance comes
' from the dialog's label or a SQL query, depending on which checkbox is ticked.
Imports System.Data.SqlClient
Imports AGE.ETL
Imports Galdenix
Imports MeGrid

Partial Public Class GestaoFinanceira
    Inherits System.Windows.Forms.Form

    Private Sub SaldoBancario(ByVal dgh As Grid, ByVal colInit As Integer, ByVal colstotal As Integer)
        Dim saldoBanco As Decimal = 0
        Dim tc = dgh.ColumnCount - 1

        ' With neither box checked, the start stays 0.
        If CType(Me.Controls("Dialog").Controls("cbProjetado"), Check).Checked Then
            'pegando do fluxo em caixa
            saldoBanco = Me.Controls("Dialog").Controls("lSaldo").Text
        ElseIf CType(Me.Controls("Dialog").Controls("cbRealizado"), Check).Checked Then
            Dim Query = DBSQL.Funcs.GetQuery(Me.Name, "GestaoFinanceira", "SaldoDia")

            ' An empty query exits before the grid changes.
            If Query(0) = "" Then Exit Sub

            Dim dt = New DataTable
            Using DataAdapter = New SqlDataAdapter(Query(0), SQLConnect)
                DataAdapter.SelectCommand.Parameters.AddWithValue("@De", CDate(Me.Controls("Dialog").Controls("De").Text))
                DataAdapter.Fill(dt)
            End Using

            If dt.Rows.Count > 0 Then
                saldoBanco = dt.Rows(0)("Saldo")
            Else
                saldoBanco = 0
            End If

        End If

        dgh.Rows(0).Cells(colInit).Value = saldoBanco
        dgh.Rows(2).Cells(colInit).Value = saldoBanco + dgh.Rows(1).Cells(colInit).Value

        ' The last colstotal columns are skipped; with 10 columns, colInit 1 and colstotal 2,
        ' columns 2 to 7 are filled.
        For i = colInit + 1 To tc - colstotal
            dgh.Rows(0).Cells(i).Value = dgh.Rows(2).Cells(i - 1).Value
            dgh.Rows(2).Cells(i).Value = dgh.Rows(2).Cells(i - 1).Value + dgh.Rows(1).Cells(i).Value
        Next
    End Sub

End Class
