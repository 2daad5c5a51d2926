' Sends the form's requests to a remote JSON API over HttpClient and hands the results to handler
' methods on this form. The handlers are chosen at run time by name, from XML attributes on a
' button or on the current view's Tag. GET imports pass the response body to a handler. POST sends
' pass the response and the grid row's DataRow to a handler. On HTTP 429 or 504 responses, the
' posting methods wait five seconds and retry, for three attempts in all.
Imports System.Net.Http
Imports System.Reflection
Imports System.Windows.Forms.Control
Imports System.Xml

Imports AGE.AGEWEB

Imports ACBrLib.NFe
Imports CAWA

Partial Public Class IntMercos
    Inherits System.Windows.Forms.Form

#Region "Cadastro Personalizados"
    ''' <summary>
    ''' Finds the last object in the returned array whose "nome" is "Integrado". It queues either a
    ''' plain create body or one carrying "excluido": false. It also records that object's id in
    ''' idwww, or clears idwww when no match exists. Since an item is always added, the result is
    ''' true.
    ''' </summary>
    Private Function GetCustom(result As String) As Boolean
        Dim ser As New Newtonsoft.Json.JsonSerializerSettings With {
            .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        }
        Dim jsonObject As List(Of Newtonsoft.Json.Linq.JObject) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Newtonsoft.Json.Linq.JObject))(result, ser)
        Dim jobj As Newtonsoft.Json.Linq.JObject = jsonObject.LastOrDefault(Function(j) j("nome") IsNot Nothing AndAlso j("nome").ToString = "Integrado")
        If jobj Is Nothing Then
            listCustons.Add("{""nome"": ""Integrado""}")
            idwww = Nothing
        Else
            listCustons.Add("{""nome"": ""Integrado"",""excluido"": false}")
            idwww = CDec(jobj("id").ToString)
        End If

        Return listCustons.Count > 0
    End Function
#End Region

    ''' <summary>
    ''' Attempts run at p = 0, 1 and 2, so a throttled request is tried three times. The result is
    ''' the success flag of the last attempt.
    ''' </summary>
    Private Async Function PostStatusCustom(client As HttpClient, uri As String, jsonString As String) As Task(Of Boolean)
        Dim sr As String = String.Empty
        Dim retr As Boolean = True
        Dim p As Integer = 0
        Dim resp As HttpResponseMessage
        Do
            resp = Await client.PostAsync(uri, (New StringContent(jsonString, System.Text.Encoding.UTF8, "application/json")))
            retr = resp.IsSuccessStatusCode
            Select Case True
                Case resp.IsSuccessStatusCode
                    resp.Dispose()
                    Exit Do
                Case resp.StatusCode = CType(429, System.Net.HttpStatusCode) Or resp.StatusCode = System.Net.HttpStatusCode.GatewayTimeout
                    resp.Dispose()
                    ' Thread.Sleep holds the calling thread for the five seconds, unlike the
                    ' Task.Delay used in PostUri.
                    System.Threading.Thread.Sleep(5000)
                Case Else
                    resp.Dispose()
                    Exit Do
            End Select
            p += 1
        Loop Until p > 2

        Return retr
    End Function

#Region "WA"
    Private Async Function WAImport(sender As Galdenix.Button) As Task(Of Boolean)
        Dim rt As Boolean = False
        Dim rastreio As (Boolean, String) = (False, "")
        ' The endpoint is the MEProd base followed by the button's "uri" attribute.
        Dim uri As String = $"{clsurl.MEProd}{OForm.XETag.Attribute(sender, "uri")}"

        Using client As New HttpClient
            AGEWEB.SetHTTPClient(client, My.Forms.AGEMDI.Handle, Me.Controls("AToken").Text, Me.Controls("CToken").Text)
            Using resp As HttpResponseMessage = Await client.GetAsync(uri)
                If resp.IsSuccessStatusCode Then
                    Dim result As String = Await resp.Content.ReadAsStringAsync
                    ' An empty body or an empty JSON array counts as no data, and the handler is
                    ' not called.
                    If String.IsNullOrWhiteSpace(result) OrElse result = "[]" Then
                        MessageBox.Show("Nenhum dado foi retornado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If

                    Dim method As String = OForm.XETag.Attribute(sender, "popgrid")
                    ' The "popgrid" attribute names a non-public instance method of this form,
                    ' matched without regard to case. Its signature must match Func(Of String,
                    ' Task(Of Boolean)), or CreateDelegate fails.
                    Dim mInfo As MethodInfo = Me.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    Dim xFunc As Func(Of String, Task(Of Boolean)) = CType([Delegate].CreateDelegate(GetType(Func(Of String, Task(Of Boolean))), Me, mInfo), Func(Of String, Task(Of Boolean)))

                    rt = Await xFunc(result)
                    Return rt
                Else
                    ' MercosErrosGet supplies both the return value and the message text. The
                    ' message is shown only when that text is non-empty.
                    rastreio = MercosErrosGet(resp)
                End If
            End Using
        End Using
        If rastreio.Item2 <> "" Then MessageBox.Show(rastreio.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return rastreio.Item1
    End Function

    ''' <summary>
    ''' A row with a non-blank IDWWW is updated through PutURI. A blank IDWWW, or a grid without
    ''' that column, leads to a POST.
    ''' </summary>
    Private Async Function ProcessRequestsAsync(client As HttpClient, jsonString As String, dgr As DataGridViewRow) As Task(Of Boolean)
        If dgr.DataGridView.Columns.Contains("IDWWW") Then
            If dgr.Cells("IDWWW").FormattedValue.ToString = "" Then
                Return Await PostUri(client, jsonString, dgr)
            Else
                Return Await PutURI(client, jsonString, dgr)
            End If
        Else
            Return Await PostUri(client, jsonString, dgr)
        End If

    End Function

    Private Async Function PostUri(client As HttpClient, jsonString As String, dgr As DataGridViewRow) As Task(Of Boolean)
        Dim drow As DataRow = dgr.DataBoundItem.Row
        ' The current view's Tag holds XML whose uri, insert and table attributes give the
        ' endpoint, the handler name and the table name passed to the handler.
        Dim lx As New XElement(XElement.Parse(CType(curVisao, Control).Tag.ToString))

        Dim uri As String = $"{clsurl.MEProd}{lx.@uri}"
        Dim method As String = lx.@insert
        Dim fu As String = lx.@table
        Dim sr As String = String.Empty
        Dim retr As Boolean = True

        Dim resp As New HttpResponseMessage
        Dim p As Integer = 0
        Do
            resp = Await client.PostAsync(uri, (New StringContent(jsonString, System.Text.Encoding.UTF8, "application/json")))
            Select Case True
                Case resp.IsSuccessStatusCode

                    Dim mInfo As MethodInfo = Me.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    ' The insert handler must take (HttpResponseMessage, DataRow, String) and
                    ' return Boolean.
                    Dim xFunc As Func(Of HttpResponseMessage, DataRow, String, Boolean) = CType([Delegate].CreateDelegate(GetType(Func(Of HttpResponseMessage, DataRow, String, Boolean)), Me, mInfo), Func(Of HttpResponseMessage, DataRow, String, Boolean))

                    retr = xFunc(resp, drow, fu)
                    If Not retr Then
                        ' When the handler reports failure, the message it left in the row's "msg"
                        ' column becomes the exception text.
                        Throw New InvalidOperationException(drow("msg").ToString)
                    End If

                    Return retr
                Case resp.StatusCode = CType(429, System.Net.HttpStatusCode) Or resp.StatusCode = System.Net.HttpStatusCode.GatewayTimeout
                    Await Task.Delay(5000)
                Case Else
                    Exit Do
            End Select
            p += 1
        Loop Until p > 2

        ' This is reached after a non-retryable status or a third throttled reply. MercosErrosPost
        ' then gets that last response.
        Return MercosErrosPost(resp, drow)

    End Function

#End Region
End Class
