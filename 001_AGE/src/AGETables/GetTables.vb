Namespace AGETables
    ''' <summary>
    ''' Stored queries (table FormQuery) and data tables for the forms.
    ''' </summary>
    Public Class GetTables
        ''' <summary>Returns { Query, Componentes, JSONParam } of the stored query Consulta/Numero.</summary>
        Public Function GetFormQuery(Chamador As String, Consulta As String, Numero As String) As String()
            Return DBSQL.Funcs.GetQuery(Chamador, Consulta, Numero)
        End Function

        ''' <summary>Runs a select; Ok tells whether it returned rows. An empty result keeps the columns.</summary>
        Public Function DTReturn(sql As String, Transaction As SqlClient.SqlTransaction, Conn As SqlClient.SqlConnection,
                                 Editavel As Boolean, AtribNull As Boolean, ByRef Ok As Boolean) As DataTable
            Dim dt As DataTable = RetDataTable(sql, Transaction, Conn, 1, Editavel, AtribNull)
            Ok = dt IsNot Nothing AndAlso dt.Rows.Count > 0
            Return dt
        End Function

        ''' <summary>Drops the form's stored queries from the cache when the form closes.</summary>
        Public Sub DelFormQuery(Form As String)
            OForm.Funcs.DelFormquery(Form)
        End Sub
    End Class
End Namespace
