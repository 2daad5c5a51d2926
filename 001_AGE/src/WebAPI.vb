Imports System.Net.Http

Namespace Global.Galdenix
    ''' <summary>
    ''' HTTP calls of the integrations (Mercos and the other web APIs).
    ''' </summary>
    Public Module WebAPI
        ''' <summary>
        ''' Sends one request (SendAsync) on a client set up by AGEWEB.SetHTTPClient. The body of a successful answer goes
        ''' to each handler, and their results together are returned; a failure is logged with the time since startDate
        ''' and returns False.
        ''' </summary>
        Public Async Function IntegrationAPIHttpAsync(client As HttpClient, startDate As Date, verb As String, url As String, body As String, handlers As Dictionary(Of String, AGE.PosGetAsync)) As Task(Of Boolean)
            Dim resp As HttpResponseMessage = Await SendAsync(client, verb, url, body)
            If Not resp.IsSuccessStatusCode Then
                AGE.DGCodes.AGESaveLog($"WebAPI-{verb}", $"{CInt(resp.StatusCode)} {resp.ReasonPhrase} ({Now - startDate})", url)
                Return False
            End If
            Dim result As String = Await resp.Content.ReadAsStringAsync()
            Dim ok As Boolean = True
            For Each handler As AGE.PosGetAsync In handlers.Values
                ok = handler(result) And ok
            Next
            Return ok
        End Function

        ''' <summary>
        ''' Sends one request (JSON body when given); 429 and 504 answers wait 5 seconds and try again, three attempts at most.
        ''' </summary>
        Public Async Function SendAsync(client As HttpClient, verb As String, url As String, body As String) As Task(Of HttpResponseMessage)
            Dim resp As HttpResponseMessage = Nothing
            For tentativa As Integer = 1 To 3
                Using req As New HttpRequestMessage(New HttpMethod(verb), url)
                    If body <> "" Then req.Content = New StringContent(body, System.Text.Encoding.UTF8, "application/json")
                    resp = Await client.SendAsync(req)
                End Using
                If resp.StatusCode <> CType(429, Net.HttpStatusCode) And resp.StatusCode <> Net.HttpStatusCode.GatewayTimeout Then Exit For
                If tentativa < 3 Then Await Task.Delay(5000)
            Next
            Return resp
        End Function
    End Module
End Namespace
