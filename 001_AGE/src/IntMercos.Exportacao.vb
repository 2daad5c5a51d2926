' Sends the rows of the form's grid to the Mercos REST API as JSON, one POST per row, and writes
' each outcome back into the grid. WAExport and WAExportCliente walk the grid on the UI thread and
' build each flagged row's payload from column attributes. They block on an async sender for each
' row, so requests go strictly one at a time. MercosErrosGet turns a failed response into a short
' message. Both loops detach the RowEnter handler while they move the selection, then reattach it.
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports LandeDor.Models
Imports Newtonsoft.Json
Imports ACBrLib.NFe

Partial Public Class IntMercos
    Inherits Form

    ''' <summary>
    ''' Tries looser readings of the body in turn: fixed text for 404, the wait time for 429, a
    ''' MercosErro with per-field errors, a MercosErros with plain strings, and finally the raw
    ''' text. Each result is cut to 250 characters.
    ''' </summary>
    Private Function MercosErrosGet(result As Net.Http.HttpResponseMessage) As (erro As Boolean, msg As String)
        Dim erro As Boolean = True
        Dim StrJson As String = result.Content.ReadAsStringAsync().Result
        Dim message As (erro As Boolean, msg As String) = (False, "")
        Select Case result.StatusCode
            Case Net.HttpStatusCode.NotFound
                message.msg = "URL não encontrada."
            ' Unlike the default branch, this deserialization has no Try, so a body that does not
            ' parse raises to the caller.
            Case 429
                Dim responseret = JsonConvert.DeserializeObject(Of Mercos.MercosLimite)(StrJson)
                message.msg = "Limite de requisições atingido." + vbCr + $"Aguarde {responseret.tempo_ate_permitir_novamente} segundos e faça a integração novamente."
            Case Else
                Try
                    Dim responseError = JsonConvert.DeserializeObject(Of Mercos.MercosErro)(StrJson)
                    message.msg = responseError.mensagem & "  "
                    ' The erros list may be absent from the JSON. Each entry is appended as
                    ' 'campo':mensagem plus two spaces.
                    If responseError.erros IsNot Nothing Then
                        For Each responseMsg As Mercos.Erros In responseError.erros
                            message.msg &= $"'{responseMsg.campo}':{responseMsg.mensagem}" & "  "
                        Next
                    End If
                    If message.msg.Length > 250 Then
                        message.msg = message.msg.Substring(0, 250)
                    End If
                Catch ex As Exception
                    ' Reached when the body does not fit MercosErro. Here erros has no null guard,
                    ' so a missing list throws and falls to the raw-body branch.
                    Try
                        Dim responseErrors = JsonConvert.DeserializeObject(Of Mercos.MercosErros)(StrJson)
                        message.msg = responseErrors.mensagem & "  "
                        For Each responseMsg As String In responseErrors.erros
                            message.msg &= $"{responseMsg}" & "  "
                        Next
                        If message.msg.Length > 250 Then
                            message.msg = message.msg.Substring(0, 250)
                        End If
                    Catch ex1 As Exception
                        If StrJson.Length > 250 Then
                            StrJson = StrJson.Substring(0, 250)
                        End If
                        message.msg = StrJson.ToString
                    End Try
                End Try
        End Select
        ' The flag is True only when no message text was produced.
        erro = (message.msg = "")
        Return (erro, message.msg)
    End Function
    ''' <summary>
    ''' Posts one client payload and records the outcome in the given row. On success the returned
    ''' id goes to IDWWW and "Exportado" to msg; on failure the parsed error text goes to msg.
    ''' </summary>
    Private Function ProcessRequests(client As HttpClient, jsonString As String, dgr As DataGridViewRow) As Boolean
        Dim retId As Object = Nothing
        Dim retMsg As String = ""
        ' The request runs on a pool thread and reports through the captured retId and retMsg.
        ' Grid cells are written only after Wait, back on the calling thread.
        Dim requestTask = Task.Run(Async Function()
                                       Dim content = New StringContent(jsonString, System.Text.Encoding.UTF8, "application/json")
                                       Dim result = Await client.PostAsync("https://app.mercos.com/api/v1/clientes/", content)
                                       If result.IsSuccessStatusCode Then
                                           Dim StrJson As String = result.Content.ReadAsStringAsync().Result
                                           Dim response = JsonConvert.DeserializeObject(Of Mercos.ClientesResponse)(StrJson)
                                           retId = response.id
                                           retMsg = "Exportado"
                                           Return True
                                       Else
                                           Dim erro = MercosErrosGet(result)
                                           retMsg = erro.msg
                                           Return False
                                       End If
                                   End Function)
        ' Exceptions from the task surface here wrapped in an AggregateException.
        requestTask.Wait()
        If requestTask.Result Then
            dgr.Cells("IDWWW").Value = retId
        End If
        dgr.Cells("msg").Value = retMsg
        Return requestTask.Result
    End Function
    ''' <summary>
    ''' Exports each row flagged in Exportar as a flat JSON object keyed by each column's "id"
    ''' attribute. Rows whose msg already reads "Exportado" are skipped, so a rerun resumes after an
    ''' earlier stop. The loop stops at the first failed row. It returns False only when an
    ''' exception escapes.
    ''' </summary>
    Private Function WAExport(sender As Galdenix.Button) As Boolean
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        ' Detached so that selecting row by row does not fire DG_RowEnter. It is reattached and
        ' called once at the end.
        RemoveHandler FGrade.RowEnter, AddressOf DG_RowEnter
        Dim retorno As Boolean
        Dim jsonSerializerSettings = New JsonSerializerSettings
        jsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore
        'Campos do Grid 
        Dim ColunasGrade = FGrade.Columns.Cast(Of Object)().Select(Function(Col) CType(Col, DataGridViewColumn)).Where(Function(Col) OGrid.XECol.Attribute(Col, "id") <> "").ToList
        ' First column whose "insert" attribute contains ".msg."; its text is shown in the footer.
        ' If none matches, this is Nothing and the first row throws, which the Catch logs.
        Dim msgColuna = FGrade.Columns.Cast(Of Object)().Select(Function(Col) CType(Col, DataGridViewColumn)).Where(Function(Col) OGrid.XECol.Attribute(Col, "insert").Contains(".msg.")).FirstOrDefault
        Try
            ' using ensures that the HttpClient gets disposed
            Using client = New HttpClient()
                AGEWEB.SetHTTPClient(client, AGEMDI.Handle, Me.Controls("AToken").Text, Me.Controls("CToken").Text)
                FGrade.ClearSelection()
                For Each dgRow As DataGridViewRow In FGrade.Rows
                    dgRow.Selected = True
                    FGrade.FirstDisplayedScrollingRowIndex = dgRow.Index
                    Me.Controls("footer").Controls("Mensagem").Text = $"{dgRow.Cells(msgColuna.Name).FormattedValue}"
                    ' Rows are selected and scrolled into view before this check, so skipped rows
                    ' are still shown as the loop passes.
                    If Not CBool(dgRow.Cells("Exportar").Value) OrElse dgRow.Cells("msg").FormattedValue = "Exportado" Then Continue For
                    If dgRow.DataGridView.Columns.Contains("IDWWW") Then
                        Me.Controls.Item("IDWWW").Text = dgRow.Cells("IDWWW").FormattedValue
                    End If
                    ' Two columns with the same "id" attribute make ToDictionary throw, which ends
                    ' the export through the Catch.
                    Dim jsonDictionary = ColunasGrade.ToDictionary(Function(Col) OGrid.XECol.Attribute(Col, "id"), Function(col As DataGridViewColumn) dgRow.Cells(col.Name).Value)
                    Dim jsonString As String
                    ' Entries whose value is Nothing are left out instead of sent as null.
                    jsonString = JsonConvert.SerializeObject(jsonDictionary, jsonSerializerSettings)
                    Dim processRet As Boolean
                    ' Result blocks the UI thread until this row's request finishes.
                    processRet = Task.Run(Function() ProcessRequestsAsync(client, jsonString, dgRow)).Result
                    If Not processRet Then Exit For
                    dgRow.Selected = False
                Next
                retorno = True
            End Using

        Catch ex As Exception
            ' Task.Result wraps failures in an AggregateException, so the inner message carries
            ' the actual cause when present.
            If ex.InnerException Is Nothing Then
                DGCodes.AGESaveLog($"{Me.Name}-WAExport", ex.Message, "")
            Else
                DGCodes.AGESaveLog($"{Me.Name}-WAExport", ex.InnerException.Message, "")
            End If
            retorno = False
        End Try
        ' Runs after success or failure: selection returns to the first row, then DG_RowEnter
        ' refreshes the form for it.
        FGrade.ClearSelection()
        If FGrade.Rows.Count > 0 Then
            FGrade.Rows(0).Selected = True
            FGrade.FirstDisplayedScrollingRowIndex = 0
        End If
        AddHandler FGrade.RowEnter, AddressOf DG_RowEnter
        DG_RowEnter(FGrade, New DataGridViewCellEventArgs(0, 0))
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Return retorno
    End Function
    ''' <summary>
    ''' Same row loop as WAExport, but with a nested payload. The "idconta" columns form one
    ''' contact. The "idemail" and "idfone" columns form one email and one phone object, placed both
    ''' inside the contact and at the top level, each as a one-element array.
    ''' </summary>
    Private Function WAExportCliente(sender As Galdenix.Button) As Boolean
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        RemoveHandler FGrade.RowEnter, AddressOf DG_RowEnter
        Dim retorno As Boolean
        Dim linha As Integer = 0
        'Campos do Grid 
        Dim ColunasGrade = FGrade.Columns.Cast(Of Object)().Select(Function(Col) CType(Col, DataGridViewColumn)).Where(Function(Col) OGrid.XECol.Attribute(Col, "id") <> "").ToList
        Dim ColunasGradeEmails = FGrade.Columns.Cast(Of Object)().Select(Function(Col) CType(Col, DataGridViewColumn)).Where(Function(Col) OGrid.XECol.Attribute(Col, "idemail") <> "").ToList
        Dim ColunasGradeTelefones = FGrade.Columns.Cast(Of Object)().Select(Function(Col) CType(Col, DataGridViewColumn)).Where(Function(Col) OGrid.XECol.Attribute(Col, "idfone") <> "").ToList
        Dim ColunasGradeContas = FGrade.Columns.Cast(Of Object)().Select(Function(Col) CType(Col, DataGridViewColumn)).Where(Function(Col) OGrid.XECol.Attribute(Col, "idconta") <> "").ToList
        Dim msgColuna = FGrade.Columns.Cast(Of Object)().Select(Function(Col) CType(Col, DataGridViewColumn)).Where(Function(Col) OGrid.XECol.Attribute(Col, "insert").Contains(".msg.")).FirstOrDefault
        Try
            ' using ensures that the HttpClient gets disposed
            Using client = New HttpClient()
                AGEWEB.SetHTTPClient(client, AGEMDI.Handle, Me.Controls("AToken").Text, Me.Controls("CToken").Text)
                FGrade.ClearSelection()
                For Each dgRow As DataGridViewRow In FGrade.Rows
                    Me.Controls("footer").Controls("Mensagem").Text = $"{dgRow.Cells(msgColuna.Name).FormattedValue}"
                    dgRow.Selected = True
                    ' linha is 0 only for the first row, so later rows keep the previous row
                    ' visible above. Example: at row index 5 the first displayed row becomes 4.
                    FGrade.FirstDisplayedScrollingRowIndex = dgRow.Index - linha
                    ' The first case that is True runs. The two empty cases skip rows that are not
                    ' flagged or are already exported.
                    Select Case True
                        Case Not CBool(dgRow.Cells("Exportar").Value)
                        Case dgRow.Cells("msg").FormattedValue = "Exportado"
                        Case Else
                            Dim jsonDictionary = ColunasGrade.ToDictionary(Function(Col) OGrid.XECol.Attribute(Col, "id"), Function(col As DataGridViewColumn) dgRow.Cells(col.Name).Value)
                            Dim jsonDictionaryEmail = ColunasGradeEmails.ToDictionary(Function(Col) OGrid.XECol.Attribute(Col, "idemail"), Function(col As DataGridViewColumn) dgRow.Cells(col.Name).Value)
                            Dim jsonDictionaryTelefones = ColunasGradeTelefones.ToDictionary(Function(Col) OGrid.XECol.Attribute(Col, "idfone"), Function(col As DataGridViewColumn) dgRow.Cells(col.Name).Value)
                            Dim jsonDictionaryContas = ColunasGradeContas.ToDictionary(Function(Col) OGrid.XECol.Attribute(Col, "idconta"), Function(col As DataGridViewColumn) dgRow.Cells(col.Name).Value)
                            ' The same email and phone dictionaries are shared by the contact and
                            ' the top level, so both serialize alike.
                            jsonDictionaryContas.Add("emails", {jsonDictionaryEmail})
                            jsonDictionaryContas.Add("telefones", {jsonDictionaryTelefones})
                            jsonDictionary.Add("contatos", {jsonDictionaryContas})
                            jsonDictionary.Add("emails", {jsonDictionaryEmail})
                            jsonDictionary.Add("telefones", {jsonDictionaryTelefones})
                            Dim jsonString As String
                            ' No null-ignoring settings here, unlike WAExport, so empty values are
                            ' sent as JSON null.
                            jsonString = JsonConvert.SerializeObject(jsonDictionary)
                            ' The IDWWW column is not checked first, so a grid without it throws
                            ' and ends the export.
                            Me.Controls.Item("IDWWW").Text = dgRow.Cells("IDWWW").FormattedValue
                            Dim processRet As Boolean
                            processRet = Task.Run(Function() ProcessRequestsAsync(client, jsonString, dgRow)).Result
                            If Not processRet Then Exit For
                    End Select
                    ' Runs for skipped rows too, and linha becomes 1 after the first row.
                    dgRow.Selected = False
                    linha = 1
                Next
            End Using
            ' Set after the Using block, so an early exit on a failed row still returns True.
            retorno = True

        Catch ex As Exception
            If ex.InnerException Is Nothing Then
                DGCodes.AGESaveLog($"{Me.Name}-WAExport", ex.Message, "")
            Else
                DGCodes.AGESaveLog($"{Me.Name}-WAExport", ex.InnerException.Message, "")
            End If
            retorno = False
        End Try
        Me.Controls("footer").Controls("Mensagem").Text = ""
        FGrade.ClearSelection()
        If FGrade.Rows.Count > 0 Then
            FGrade.Rows(0).Selected = True
            FGrade.FirstDisplayedScrollingRowIndex = 0
        End If
        AddHandler FGrade.RowEnter, AddressOf DG_RowEnter
        DG_RowEnter(FGrade, New DataGridViewCellEventArgs(0, 0))
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Return retorno
    End Function
End Class
