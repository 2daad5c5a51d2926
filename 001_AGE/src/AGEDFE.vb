''' <summary>
''' Inserts a message into SEFAZMSG for an event number and code, but only when no row with that
''' event and code exists yet. A null code is stored as an empty string. Any failure is logged
''' through DGCodes.AGESaveLog along with the SQL text and is not rethrown.
''' </summary>
Public Class AGEDFe

    Public Shared Sub VDTBSefazmsg(Codigo As String, Msg As String, nEvento As Integer)
        Dim Where = "Evento=@Evento And Codigo=@Codigo"
        Dim Req = "If Not Exists(Select 1 From SEFAZMSG Where " & Where & ")"
        Req = Req & " Insert SEFAZMSG (Evento,Codigo,Mensagem) Values(@Evento"
        Req = Req & ",@Codigo,@Mensagem)"
        Try
            Using cmd As New SqlClient.SqlCommand With {.CommandText = Req, .Connection = ETL.Global.SQLConnect}
                cmd.Parameters.AddWithValue("@Evento", nEvento)
                cmd.Parameters.AddWithValue("@Codigo", If(Codigo, ""))
                cmd.Parameters.AddWithValue("@Mensagem", Msg)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            DGCodes.AGESaveLog("VDTBSefazmsg", ex.Message, Req)
        End Try
    End Sub

End Class
