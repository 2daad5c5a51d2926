' Reads many values in one round trip by pivoting rows into columns: Personalizacao per PersonalNr
' from Personal, or Serie per Doc from Contadores. Each name in the comma-separated argument
' becomes a column, and the single resulting row is returned. Any failure, including a result with
' no row, gives Nothing.
Namespace QSQL
Public Class Personal
    Public Function NPersonal(Arg As String) As DataRow
        Dim sql As String = "Select Linha,"
        Dim sqlin As String = ""
        Dim cols As String()
        cols = Arg.Split(",")
        For I As Integer = 0 To cols.Length - 1
            ' Names are bracket-quoted with ] doubled. Spaces are kept, so "A, B" yields the
            ' columns [A] and [ B].
            sqlin = sqlin & "[" & cols(I).Replace("]", "]]") & "],"
        Next
        sqlin = sqlin.TrimEnd(",")
        For I As Integer = 0 To cols.Length - 1
            sql = sql & "Max([" & cols(I).Replace("]", "]]") & "]) [" & cols(I).Replace("]", "]]") & "],"
        Next
        sql = sql.TrimEnd(",")
        sql = sql & " From(" & vbCr
        sql = sql & " Select 1 Linha," & sqlin & vbCr
        sql = sql & " From Personal" & vbCr
        sql = sql & " PIVOT(Max(Personalizacao) For PersonalNr  In(" & sqlin & ")) As P" & vbCr
        ' The pivot still groups by the table's other columns, so it can give several rows. The
        ' outer Max with Group By on the constant Linha folds them into one row; for example, Arg
        ' "A,B" selects Max([A]) [A],Max([B]) [B].
        sql = sql & ") X Group By Linha"
        Dim dt As DataTable
        Try
            dt = AUTIOSQL.RetDataTable(sql, Nothing, Nothing, 1, False, False)
            Return dt.Rows(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function NSeries(Arg As String) As DataRow
        Dim sql As String = "Select nRow,"
        Dim sqlin As String = ""
        Dim cols As String()
        cols = Arg.Split(",")
        For I As Integer = 0 To cols.Length - 1
            sqlin = sqlin & "[" & cols(I).Replace("]", "]]") & "],"
        Next
        sqlin = sqlin.TrimEnd(",")
        For I As Integer = 0 To cols.Length - 1
            sql = sql & "Max([" & cols(I).Replace("]", "]]") & "]) [" & cols(I).Replace("]", "]]") & "],"
        Next
        sql = sql.TrimEnd(",")
        sql = sql & " From(" & vbCr
        sql = sql & " Select 1 nRow," & sqlin & vbCr
        sql = sql & " From Contadores" & vbCr
        sql = sql & " PIVOT(Max(Serie) For Doc  In(" & sqlin & ")) As P" & vbCr
        sql = sql & ") X Group By nRow"
        Dim dt As DataTable
        Try
            dt = AUTIOSQL.RetDataTable(sql, Nothing, Nothing, 1, False, False)
            Return dt.Rows(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
End Namespace
