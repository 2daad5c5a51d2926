' Decides whether a record may be deleted by running a chain of check queries, returning 1 to
' allow it and 0 to block it. The check text is a semicolon list of query/message pairs. The first
' query that returns a table blocks the delete and shows its message, with :column: tokens filled
' from that table's first row.
Namespace QSQL
Public Class AGEDelete
    Public Function TBDelete(Frm As Form, Nome As String, Numero As String, pwhere As String) As Integer
        Dim sql As String
        Dim igo As Integer = 0
        Dim chktab As String()
        chktab = Aplicacao.Arraysetconsulta(Nome, Numero)
        If chktab(0) = "" Then Return 0
        Dim agv As New AGE.AGEForms.AGEValue
        sql = agv.ReplaceCtrlString(Frm.Controls, chktab(0), chktab(1), 1, ":")
        If chktab(1) = "" Then sql = Aplicacao.MeWhereReplace(Frm, sql, chktab(1))
        If sql = "" Then Return igo
        sql = Replace(sql, vbCrLf, "")
        chktab = Split(sql, ";")
        Dim iFin As Integer = chktab.Length - 1
        ' A trailing semicolon leaves an empty last item. For example, "q1;m1;q2;m2;" gives iFin
        ' 3, which is odd, so the pairs at 0 and 2 run. An even iFin means a query has no message,
        ' and the check returns 0.
        If chktab(iFin) = "" Then iFin = iFin - 1
        Dim Fin = iFin Mod 2
        If Fin = 0 Then Return igo
        Dim Dig As Integer = 0
        igo = 1
        Try
            For Dig = 0 To iFin Step 2
                sql = Replace(chktab(Dig), ":parg:", pwhere, 1, -1, CompareMethod.Text)
                If AUTIOSQL.sqlSecurity(sql) > 0 Then igo = 0 : Exit For
                Dim dts As DataTable = AUTIOSQL.RetDataTable(sql, Nothing, Nothing, 0, False, False)
                If Not dts Is Nothing Then
                    For Each col As DataColumn In dts.Columns
                        chktab(Dig + 1) = Replace(chktab(Dig + 1), ":" & col.ColumnName & ":", CStr(dts.Rows(0).Item(col.Ordinal)), 1, -1, CompareMethod.Text)
                    Next
                    MessageBox.Show(chktab(Dig + 1), Frm.Text)
                    igo = 0 : Exit For
                End If
                If Not AGEDeclares.Mula.var = "" Then AGEDeclares.Mula.var = "" : igo = 0 : Exit For
            Next
        Catch ex As Exception
            ex = Nothing
            igo = 0
        End Try
        Return igo
    End Function
End Class
End Namespace
