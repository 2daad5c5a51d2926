' Sends one grid row's JSON to a remote endpoint by HTTP PUT and routes the outcome. The target
' URI, the name of a result handler and a table name are read from XML in the current view's Tag.
' On success, a handler found by reflection processes the response. Status 429 or gateway timeout
' waits five seconds and tries again. Any other failure, or retries running out, passes the last
' response to MercosErrosPost.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class IntMercos
    Inherits System.Windows.Forms.Form

    Private Async Function PutURI(client As HttpClient, jsonString As String, dgr As DataGridViewRow) As Task(Of Boolean)

        Dim row As DataRow = dgr.DataBoundItem.Row
        Dim ConTag As New XElement(XElement.Parse(curVisao.Tag.ToString))
        Dim URIPut As String = $"{clsurl.MEProd}{ConTag.@uriput}"
        Dim insert As String = ConTag.@insert
        Dim tbl As String = ConTag.@table
        Dim ctrs As New List(Of Control)
        ctrs.Add(Controls("IDWWW"))
        ' Bracketed placeholders in the URI are filled from the IDWWW control's value.
        AGEControls.ReplaceQueryPartWithControlValue(URIPut, "\[([^]]+)\]", ctrs)
        Dim requerstString As String = String.Empty

        Dim msgRow As Boolean = True

        Dim response As Net.Http.HttpResponseMessage = New HttpResponseMessage()
        Dim tentativas As Integer = 0
        Do
            response = Await client.PutAsync(URIPut, New StringContent(jsonString, Encoding.UTF8, "application/json"))

            If response.IsSuccessStatusCode Then
                ' The insert attribute must name a non-public instance method with signature
                ' (HttpResponseMessage, DataRow, String) As Boolean, or CreateDelegate fails.
                Dim methodInfo As System.Reflection.MethodInfo = Me.GetType().GetMethod(insert, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                Dim repostGet As Func(Of HttpResponseMessage, DataRow, String, Boolean) = DirectCast([Delegate].CreateDelegate(GetType(Func(Of HttpResponseMessage, DataRow, String, Boolean)), Me, methodInfo), Func(Of HttpResponseMessage, DataRow, String, Boolean))

                msgRow = repostGet.Invoke(response, row, tbl)

                ' A False handler result becomes an exception carrying the row's msg column, so
                ' this branch only ever returns True.
                If Not msgRow Then Throw New InvalidOperationException(row("msg").ToString)
                Return msgRow
            ElseIf response.StatusCode = CType(429, HttpStatusCode) Or response.StatusCode = HttpStatusCode.GatewayTimeout Then
                Await Task.Delay(5000)
            Else
                Exit Do
            End If
            tentativas += 1
        Loop Until (tentativas > 2)
        Return MercosErrosPost(response, row)
    End Function

End Class
