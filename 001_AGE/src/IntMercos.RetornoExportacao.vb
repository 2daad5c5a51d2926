' Exports the rows of the FGrade grid to the Mercos web API and records each result back in the
' grid's bound rows and in local SQL tables. WAExportClienteTabela walks the grid, turns each
' eligible row into a JSON body and hands it with one shared HttpClient to ProcessRequestsAsync.
' MercosErrosPost turns a failed HTTP response into text in the row's msg column. UpExport,
' UpPedidoTipo and UpImagem store the ID and date from the response headers through parameterized
' SQL, and each writes "Exportado" into msg on success. Rows already showing "Exportado" are
' skipped on later runs, so a new run resends only the rows that failed.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports OGrid

Partial Public Class IntMercos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True when the loop finishes or stops early because a row's request returned False.
    ''' Returns False only when an exception was caught and logged.
    ''' </summary>
    Private Function WAExportClienteTabela(sender As Galdenix.Button) As Boolean
        Me.Cursor = Cursors.WaitCursor
        ' Detached so that selecting each row during the export does not run DG_RowEnter for every
        ' row. It is attached again after the loop.
        RemoveHandler FGrade.RowEnter, AddressOf DG_RowEnter
        Dim Retorno, newRecord As Boolean
        Dim actualFirstDisplayedScrollingRowIndex As Integer = 0
        ' Columns with an "id" attribute become top-level JSON keys. Columns with "idtab" supply
        ' the tabelas_liberadas values. ColId is the first column whose "insert" attribute
        ' contains ".msg.", and its value is shown in the footer.
        Dim ListColsWeb As List(Of DataGridViewColumn) = (From Col As DataGridViewColumn In FGrade.Columns.Cast(Of Object)() Where XECol.Attribute(Col, "id") <> "").ToList
        Dim ListColsTab As List(Of DataGridViewColumn) = (From Col As DataGridViewColumn In FGrade.Columns.Cast(Of Object)() Where XECol.Attribute(Col, "idtab") <> "").ToList
        Dim ColId = (From Col As DataGridViewColumn In FGrade.Columns.Cast(Of Object)() Where XECol.Attribute(Col, "insert").Contains(".msg.")).FirstOrDefault
        Try
            Using client As New HttpClient()
                ' One client with the AToken and CToken values serves every request in the loop.
                AGEWEB.SetHTTPClient(client, AGEMDI.Handle, Me.Controls("AToken").Text, Me.Controls("CToken").Text)

                FGrade.ClearSelection()
                For Each row As DataGridViewRow In FGrade.Rows
                    Me.Controls("footer").Controls("Mensagem").Text = $"{row.Cells(ColId.Name).FormattedValue}"
                    row.Selected = True
                    ' The offset is 0 for the first row and 1 afterward, so later rows keep the
                    ' previous row visible above them. For example, row 5 gives a first displayed
                    ' row of 4.
                    FGrade.FirstDisplayedScrollingRowIndex = row.Index - actualFirstDisplayedScrollingRowIndex
                    ' Select Case True takes the first true branch. Unchecked rows and rows
                    ' already marked "Exportado" are unselected without any request being sent.
                    Select Case True
                        Case Not CBool(row.Cells("Exportar").Value)
                        Case row.Cells("msg").FormattedValue = "Exportado"
                        Case Else
                            ' A duplicate "id" or "idtab" attribute value makes ToDictionary
                            ' throw, and the Catch then ends the whole export.
                            Dim DictWeb As Dictionary(Of String, Object) = ListColsWeb.ToDictionary(Function(Col) XECol.Attribute(Col, "id"), Function(Col) row.Cells(Col.Name).FormattedValue)
                            Dim DictTab As Dictionary(Of String, Object) = ListColsTab.ToDictionary(Function(Col) XECol.Attribute(Col, "idtab"), Function(Col) row.Cells(Col.Name).FormattedValue)
                            ' Only the values of DictTab are sent. For example, id columns "nome"
                            ' and "cnpj" plus idtab cells 3 and 7 give
                            ' {"nome":…,"cnpj":…,"tabelas_liberadas":[3,7]}.
                            DictWeb.Add("tabelas_liberadas", DictTab.Select(Function(X) X.Value))
                            Dim jsonContent As String = JsonConvert.SerializeObject(DictWeb)

                            If row.DataGridView.Columns.Contains("IDWWW") Then Me.Controls("IDWWW").Text = row.Cells("IDWWW").FormattedValue
                            ' Result blocks the UI thread until the request finishes. Running the
                            ' call through Task.Run keeps its continuations off the form's
                            ' synchronization context.
                            Retorno = Task.Run(Function() ProcessRequestsAsync(client, jsonContent, row)).Result
                            ' When ProcessRequestsAsync returns False, no further rows are sent. The
                            ' row is left selected until ClearSelection below.
                            If Not Retorno Then Exit For
                    End Select
                    row.Selected = False
                    actualFirstDisplayedScrollingRowIndex = 1
                Next
            End Using
            newRecord = True
        Catch ex As Exception
            ' Failures from Task.Result arrive wrapped in an AggregateException, so the inner
            ' message is logged when there is one.
            If ex.InnerException IsNot Nothing Then
                Call DGCodes.AGESaveLog($"{Me.Name}-WAExport", ex.InnerException.Message, "")
            Else
                Call DGCodes.AGESaveLog($"{Me.Name}-WAExport", ex.Message, "")
            End If
            newRecord = False
        End Try
        Me.Controls("footer").Controls("Mensagem").Text = ""
        FGrade.ClearSelection()
        ' This runs outside the Try, so row 0 is only touched when the grid holds rows.
        If FGrade.Rows.Count > 0 Then
            FGrade.Rows.Item(0).Selected = True
            FGrade.FirstDisplayedScrollingRowIndex = 0
        End If
        AddHandler FGrade.RowEnter, AddressOf DG_RowEnter
        ' Attaching the handler again raises no event, so it is called once by hand for row 0.
        If FGrade.Rows.Count > 0 Then Call DG_RowEnter(FGrade, New DataGridViewCellEventArgs(0, 0))
        Me.Cursor = Cursors.Default
        Return newRecord
    End Function

    ''' <summary>
    ''' Returns False only for 404 and 429, which makes the caller stop sending further rows. Every
    ''' other status returns True after a message is written to msg.
    ''' </summary>
    Private Function MercosErrosPost(result As HttpResponseMessage, dr As DataRow) As Boolean
        Dim bresult As Boolean = True
        Dim strResult = result.Content.ReadAsStringAsync.Result
        Select Case result.StatusCode
            Case HttpStatusCode.NotFound
                dr("msg") = "URL/URI não encontrada."
                bresult = False
            Case 429
                Dim resposta = JsonConvert.DeserializeObject(Of Mercos.MercosLimite)(strResult)
                ' The cursor is reset so the rate-limit box is not shown under the wait cursor.
                ' The wait time comes from the MercosLimite body.
                Windows.Forms.Cursor.Current = Cursors.Default
                MessageBox.Show($"Limite de envio atingido.{Chr(13)}Aguarde {resposta.tempo_ate_permitir_novamente} segundos e faça a integração novamente.", "Integração Mercos", MessageBoxButtons.OK, MessageBoxIcon.None)
                bresult = False
            Case Else
                ' The body is read three ways in turn, and a failed parse or null access falls
                ' through to the next way: MercosErro with field/message pairs, then MercosErros
                ' with plain strings, then the raw text.
                Try
                    Dim resposta = JsonConvert.DeserializeObject(Of Mercos.MercosErro)(strResult)
                    Dim betterMemo As String = resposta.mensagem & "  "
                    If resposta.erros IsNot Nothing Then
                        For Each Erro As Mercos.Erros In resposta.erros
                            ' For example, mensagem "Erro" with one entry campo "cnpj", mensagem
                            ' "inválido" gives "Erro  'cnpj':inválido  ".
                            betterMemo = betterMemo & $"'{Erro.campo}':{Erro.mensagem}  "
                        Next
                    End If
                    ' Each of the three paths cuts the message to 250 characters before it is
                    ' stored in msg.
                    If betterMemo.Length > 250 Then
                        betterMemo = betterMemo.Substring(0, 250)
                    End If
                    dr("msg") = betterMemo
                Catch ex As Exception
                    Try
                        Dim resposta = JsonConvert.DeserializeObject(Of Mercos.MercosErros)(strResult)
                        Dim betterMemo As String = resposta.mensagem & "  "
                        For Each str As String In resposta.erros
                            betterMemo = betterMemo & $"{str}  "
                        Next
                        If betterMemo.Length > 250 Then
                            betterMemo = betterMemo.Substring(0, 250)
                        End If
                        dr("msg") = betterMemo
                    Catch exi As Exception
                        If strResult.Length > 250 Then
                            strResult = strResult.Substring(0, 250)
                        End If
                        dr("msg") = strResult.ToString
                    End Try
                End Try
        End Select
        Return bresult
    End Function

    ''' <summary>
    ''' When the MeusPedidosID header is present, IDWWW and DTWWW both come from the response.
    ''' Otherwise only DTWWW is set, to the local time, and IDWWW keeps its current value.
    ''' </summary>
    Private Function UpExport(result As HttpResponseMessage, dr As DataRow, tableInsert As String) As Boolean
        If result.Headers.Contains("MeusPedidosID") Then
            Dim MercosDT As String = result.Headers.GetValues("Date").First
            Dim MeusPedidosID As String = result.Headers.GetValues("MeusPedidosID").First ' MercosID
            dr("IDWWW") = MeusPedidosID
            dr("DTWWW") = CDate(MercosDT).ToString("dd/MM/yyyy HH:mm:ss")
        Else
            ' Formatting Now and parsing it back drops the sub-second part.
            dr("DTWWW") = CDate(Now.ToString("dd/MM/yyyy HH:mm:ss"))
        End If
        Return UpdateExport(dr, tableInsert)
    End Function
    ''' <summary>
    ''' Updates IDWWW and DTWWW in tableInsert for the record matched by every grid column whose
    ''' "insert" attribute contains ".tb-". Success needs at least one affected row, and any
    ''' exception counts as failure. Either way, msg is set.
    ''' </summary>
    Private Function UpdateExport(dr As DataRow, tableInsert As String) As Boolean
        Dim Retorno As Boolean
        Dim Update As String = $"Update {tableInsert} Set IDWWW=@IDWWW,DTWWW=@DTWWW"
        Dim ListSqlParameter As New List(Of SqlParameter)
        Dim Affected As Integer = 0

        For Each strCol As String In {"IDWWW", "DTWWW"}
            ListSqlParameter.Add(New SqlParameter($"@{strCol}", dr(strCol)))
        Next

        Dim Where As String = " Where "

        Dim ListColsTab As List(Of DataGridViewColumn) = (From Col As DataGridViewColumn In FGrade.Columns.Cast(Of Object)() Where XECol.Attribute(Col, "insert").Contains(".tb-")).ToList
        For Each Col As DataGridViewColumn In ListColsTab
            ' For example, key columns Codigo and Loja build " Where Codigo=@Codigo And Loja=@Loja
            ' And ".
            Where = Where & $"{Col.Name}=@{Col.Name} And "
            ListSqlParameter.Add(New SqlParameter($"@{Col.Name}", dr(Col.Name)))
        Next
        ' Removes the trailing " And " left by the loop.
        Where = Where.Substring(0, Where.Length - $" And ".Length)

        Try
            Dim Command As New SqlCommand
            Command.CommandText = Update & Where
            Command.Connection = ETL.[Global].SQLConnect

            ' Disposing the command does not close the shared connection from
            ' ETL.Global.SQLConnect.
            Using (Command)
                Command.Parameters.AddRange(ListSqlParameter.ToArray)
                Affected = Command.ExecuteNonQuery()
            End Using
            Retorno = Affected > 0
        Catch ex As Exception
            Retorno = False
        End Try

        Dim ColId = (From Col As DataGridViewColumn In FGrade.Columns.Cast(Of Object)() Where XECol.Attribute(Col, "insert").Contains(".msg.")).FirstOrDefault

        If Not Retorno Then
            dr("msg") = $"UPExport, não foi possível gravar {tableInsert}-{ColId.Name}:{dr(ColId.Name)}. Mercos{dr("IDWWW")} - {dr("DTWWW")}"
        Else
            dr("msg") = "Exportado"
        End If

        Return Retorno
    End Function
    ''' <summary>
    ''' Writes to WWWopUso. A null IDWWW marks a first export: the row is inserted with the ID from
    ''' the header. Otherwise the existing IDWWW is kept and used as the update key. Both paths read
    ''' the Date header.
    ''' </summary>
    Private Function UpPedidoTipo(result As HttpResponseMessage, dr As DataRow, tableInsert As String) As Boolean
        Dim MeusPedidosID As String
        Dim MercosDT As String = result.Headers.GetValues("Date").First
        Dim Retorno As Boolean
        Dim newRecord As String
        If IsDBNull(dr("IDWWW")) Then
            newRecord = "Insert Into WWWopUso(OperacaoNr,UsoNr,Descricao,IDWWW,DTWWW) Values(@OperacaoNr,@UsoNr,@Descricao,@IDWWW,@DTWWW)"
            MeusPedidosID = result.Headers.GetValues("MeusPedidosID").First ' MercosID
        Else
            MeusPedidosID = dr("IDWWW")
            newRecord = "Update WWWOpUso Set DTWWW=@DTWWW,Descricao=@Descricao Where IDWWW=@IDWWW"
        End If
        dr("IDWWW") = MeusPedidosID
        dr("DTWWW") = CDate(MercosDT).ToString("dd/MM/yyyy HH:mm:ss")

        Dim ListSqlParameter As New List(Of SqlParameter)
        Dim Affected As Integer = 0
        ' Values are read after IDWWW and DTWWW were written to the row, so the database gets the
        ' same ID and date the row now shows.
        For Each strCol As String In {"OperacaoNr", "UsoNr", "Descricao", "IDWWW", "DTWWW"}
            ListSqlParameter.Add(New SqlParameter($"@{strCol}", dr(strCol)))
        Next

        Try
            Dim Command As New SqlCommand
            Command.CommandText = newRecord
            Command.Connection = ETL.[Global].SQLConnect

            Using (Command)
                Command.Parameters.AddRange(ListSqlParameter.ToArray)
                Affected = Command.ExecuteNonQuery()
            End Using
            Retorno = Affected > 0
        Catch ex As Exception
            Retorno = False
        End Try

        If Not Retorno Then
            dr("msg") = $"UPPedidoTipo, não foi possível gravar {dr("Descricao")}. Mercos{MeusPedidosID} - {MercosDT}"
        Else
            dr("msg") = "Exportado"
        End If

        Return Retorno
    End Function


    ''' <summary>
    ''' Works like UpExport with UpdateExport, but on the image columns. The header ID is used only
    ''' when no IDWWWImagem is stored yet, and the Date header is always required.
    ''' </summary>
    Private Function UpImagem(result As HttpResponseMessage, dr As DataRow, tableInsert As String) As Boolean
        Dim MercosID As String
        Dim MercosDT As String = result.Headers.GetValues("Date").First
        If IsDBNull(dr("IDWWWImagem")) Then
            MercosID = result.Headers.GetValues("MeusPedidosID").First
        Else
            MercosID = dr("IDWWWImagem") ' MercosID
        End If
        dr("IDWWWImagem") = MercosID
        ' The server's Date header is stored as a dd/MM/yyyy HH:mm:ss string.
        dr("DTWWWImagem") = CDate(MercosDT).ToString("dd/MM/yyyy HH:mm:ss")

        Dim Retorno As Boolean
        Dim Update As String = $"Update {tableInsert} Set IDWWWImagem=@IDWWWImagem,DTWWWImagem=@DTWWWImagem"
        Dim ListSqlParameter As New List(Of SqlParameter)
        Dim Affected As Integer = 0

        For Each strCol As String In {"IDWWWImagem", "DTWWWImagem"}
            ListSqlParameter.Add(New SqlParameter($"@{strCol}", dr(strCol)))
        Next

        Dim Where As String = " Where "

        ' The WHERE clause is built from the same ".tb-" key columns as in UpdateExport.
        Dim ListColsTab As List(Of DataGridViewColumn) = (From Col As DataGridViewColumn In FGrade.Columns.Cast(Of Object)() Where XECol.Attribute(Col, "insert").Contains(".tb-")).ToList
        For Each Col As DataGridViewColumn In ListColsTab
            Where = Where & $"{Col.Name}=@{Col.Name} And "
            ListSqlParameter.Add(New SqlParameter($"@{Col.Name}", dr(Col.Name)))
        Next
        Where = Where.Substring(0, Where.Length - $" And ".Length)

        Try
            Dim Command As New SqlCommand
            Command.CommandText = Update & Where
            Command.Connection = ETL.[Global].SQLConnect

            Using (Command)
                Command.Parameters.AddRange(ListSqlParameter.ToArray)
                Affected = Command.ExecuteNonQuery()
            End Using
            Retorno = Affected > 0
        Catch ex As Exception
            Retorno = False
        End Try

        Dim ColId = (From Col As DataGridViewColumn In FGrade.Columns.Cast(Of Object)() Where XECol.Attribute(Col, "insert").Contains(".msg.")).FirstOrDefault
        ' On failure, the message names the table, the key value from the ".msg." column and the
        ' Mercos ID and date, so the row can be found again.
        If Not Retorno Then
            dr("msg") = $"UPImagem, não foi possível gravar {tableInsert}-{ColId.Name}:{dr(ColId.Name)}. Mercos{MercosID} - {MercosDT}"
        Else
            dr("msg") = "Exportado"
        End If

        Return Retorno
    End Function

End Class
