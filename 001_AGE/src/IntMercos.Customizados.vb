' Extends the IntMercos form with steps that sync the local database with the Mercos web API. Grid
' handlers toggle the Exportar flag and show each row's msg, while UpVendedores and the UpCliente
' methods write web ids back into local tables and record each row's outcome in its msg column
' instead of throwing. PosPVendaNr must succeed first: it fills dtEmpresa, the token controls and
' the base URL in clsurl.MEProd that CustomExtras and CustomIntegrado rely on. Those two run a GET
' whose handler fills listCustons with JSON bodies still missing on the server, then POST them
' through NovoCustomizadoHttpAsync, blocking on each task.
Imports ETL
Imports System.Net.Http
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.Common
Imports System.Configuration
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports MeGrid.GridHelperExtensions
Imports System.Reflection
Imports FenvaRa.ObjectExtensions

Partial Public Class IntMercos
    Inherits Form

    ''' <summary>
    ''' Walks every grid row and copies the web id and admin flag onto the matching team seller,
    ''' matched by e-mail; each row gets its own transaction so one bad row leaves the others
    ''' committed. Returns False only when the connection check fails; per-row failures end up in
    ''' msg.
    ''' </summary>
    Private Function UpVendedores(sender As Galdenix.Button) As Boolean
        If DBSQL.Funcs.CheckConnect = False Then Return False
        Cursor.Current = Cursors.WaitCursor
        Dim sqlUp As String = "Update colaborador Set EqIDWWW=@id,EqAdmWWW=@administrador Where EhEquipe=1 And Vender=1 And EMailC=@email"
        Dim i As Integer = 0
        Dim nReg As Integer = 0
        FGrade.ClearSelection()
        FGrade.EnterLeave = False
        For Each dr As DataGridViewRow In FGrade.Rows
            dr.Selected = True
            ' i is 0 for the first row and 1 afterwards, so row 0 scrolls to index 0 and later
            ' rows sit one below the top with the previous row still visible.
            FGrade.FirstDisplayedScrollingRowIndex = dr.Index - i
            Dim row As DataRow = dr.DataBoundItem.Row
            ' Clears the previous run's message so a row imported earlier shows an empty msg
            ' rather than a stale error.
            row("msg") = ""
            i = 1
            ' Rows already flagged Importado are skipped, so pressing the button again only
            ' retries rows that failed.
            If Not CBool(row("Importado")) Then
                'Atualizar dados do vendedor
                Using tran As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
                    Try
                        Using cmdUpdate As New SqlCommand() With {.CommandText = sqlUp, .Connection = ETL.Global.SQLConnect, .Transaction = tran}
                            ' The parameter names double as DataRow column names, so the row must
                            ' have id, administrador and email columns.
                            For Each val As String In {"id", "administrador", "email"}
                                cmdUpdate.Parameters.AddWithValue(String.Format("@{0}", val), row(val))
                            Next
                            nReg = cmdUpdate.ExecuteNonQuery
                            ' The update has already run when the count is checked; throwing here
                            ' makes the Catch roll back, so an e-mail shared by 2 sellers leaves
                            ' neither changed.
                            Select Case True
                                Case nReg = 0
                                    Throw New AGEClass.DataException(String.Format("AGE - EMail {0}, não encontrado.", dr.Cells("email").FormattedValue))
                                Case nReg > 1
                                    Throw New AGEClass.DataException(String.Format("AGE possuí {0}, EMails {1}. Necessário ser exclusivo.", nReg, dr.Cells("email").FormattedValue))
                            End Select
                            dr.Selected = False
                        End Using
                        ' Importado is set only after the commit, so a rolled-back row stays
                        ' eligible for the next run.
                        tran.Commit()
                        row("Importado") = True
                    Catch ex As AGEClass.DataException
                        tran.Rollback()
                        row("msg") = ex.Message
                    Catch ex As Exception
                        tran.Rollback()
                        row("msg") = String.Format("Não foi possível atualizar {0}", dr.Cells("nome").FormattedValue)
                        DGCodes.AGESaveLog(String.Format("{0}-UpVendedores", Name), row("msg"), ex.Message)
                    End Try
                End Using
            End If
            ' Deselects even when an exception skipped the deselect inside the Using block.
            dr.Selected = False
        Next
        ' After the loop the view returns to the first row with only it selected.
        FGrade.ClearSelection()
        If FGrade.Rows.Count > 0 Then
            FGrade.Rows(0).Selected = True
            FGrade.FirstDisplayedScrollingRowIndex = 0
        End If
        Cursor.Current = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' Copies the row's usuario_id into VendedorNrWWW of the given table for the row's
    ''' ColaboradorNr, with no transaction. Always returns True; success or the reason for failure
    ''' is written to dr("msg").
    ''' </summary>
    Private Function UpClienteVendedor(result As HttpResponseMessage, dr As DataRow, tableInsert As String) As Boolean
        Dim sqlUp As String = String.Format("Update {0} Set VendedorNrWWW=@usuario_id Where ColaboradorNr=@ColaboradorNr", tableInsert)
        Dim listparam As New List(Of SqlParameter)
        Dim nparam As Integer = 0
        For Each val As String In {"usuario_id", "ColaboradorNr"}
            listparam.Add(New SqlParameter(String.Format("@{0}", val), dr(val)))
        Next
        'Atualizar dados do WebAPI
        Try

            Using cmdUpdate As New SqlCommand() With {.CommandText = sqlUp, .Connection = ETL.Global.SQLConnect}
                cmdUpdate.Parameters.AddRange(listparam.ToArray)
                nparam = cmdUpdate.ExecuteNonQuery
                ' Zero affected rows means no local record has that ColaboradorNr, reported as a
                ' business message rather than logged.
                If nparam = 0 Then Throw New AGEClass.DataException(String.Format("AGE - Vendedor {0}, não atualizado.", dr("Vendedor")))
            End Using
            dr("msg") = "Exportado"
        Catch ex As AGEClass.DataException
            dr("msg") = ex.Message
        Catch ex As Exception
            dr("msg") = String.Format("AGE - Vendedor {0}, não atualizado.", dr("Vendedor"))
            DGCodes.AGESaveLog(String.Format("{0}-UpClienteVendedor", Name), dr("msg"), ex.Message)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same pattern as UpClienteVendedor, but stores Tabela_ID in TabelaPrecoWWW; always returns
    ''' True and reports through dr("msg").
    ''' </summary>
    Private Function UpClienteTabela(result As HttpResponseMessage, dr As DataRow, tableInsert As String) As Boolean
        Dim sqlUp As String = String.Format("Update {0} Set TabelaPrecoWWW=@Tabela_ID Where ColaboradorNr=@ColaboradorNr", tableInsert)
        Dim listparam As New List(Of SqlParameter)
        Dim nparam As Integer = 0
        For Each val As String In {"Tabela_ID", "ColaboradorNr"}
            listparam.Add(New SqlParameter(String.Format("@{0}", val), dr(val)))
        Next
        'Atualizar Tabela
        Try

            Using cmdUpdate As New SqlCommand() With {.CommandText = sqlUp, .Connection = ETL.Global.SQLConnect}
                cmdUpdate.Parameters.AddRange(listparam.ToArray)
                nparam = cmdUpdate.ExecuteNonQuery
                If nparam = 0 Then Throw New AGEClass.DataException(String.Format("AGE - Tabela {0}, não atualizada.", dr("Tabela")))
            End Using
            dr("msg") = "Exportado"
        Catch ex As AGEClass.DataException
            dr("msg") = ex.Message
        Catch ex As Exception
            dr("msg") = String.Format("AGE - Tabela {0}, não atualizada.", dr("Tabela"))
            DGCodes.AGESaveLog(String.Format("{0}-UpClienteTabela", Name), dr("msg"), ex.Message)
        End Try
        Return True
    End Function
    Private Sub DG_LostFocus(sender As Object, e As EventArgs)
        DirectCast(sender, MeGrid.Grid).ClearSelection()
    End Sub
    ''' <summary>
    ''' Shows the entered row's msg in the footer's Mensagem control; RowIndex is negative for
    ''' header clicks.
    ''' </summary>
    Private Sub DG_RowEnter(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then
            Return
        End If
        With Controls("footer")
            .Controls("Mensagem").Text = FGrade.Rows(e.RowIndex).Cells("msg").FormattedValue
        End With
    End Sub
    ''' <summary>
    ''' Clicking the Exportar cell of the header grid flips it and pushes the new value into the
    ''' data rows rather than the grid cells.
    ''' </summary>
    Private Sub DGH_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then
            Return
        End If
        If dgHeader.Columns(e.ColumnIndex).Name = "Exportar" Then
            dgHeader.CurrentCell.Value = Not dgHeader.CurrentCell.Value
            Dim id As Boolean = dgHeader.CurrentCell.Value
            ' With more than one row selected only those rows change; with zero or one selected,
            ' every row of dtPesquisa is set.
            If FGrade.SelectedRows.Count > 1 Then
                For Each dr As DataGridViewRow In FGrade.SelectedRows
                    Dim row As DataRow = dr.DataBoundItem.Row
                    row("Exportar") = id
                Next
            Else
                For Each row As DataRow In dtPesquisa.Rows
                    row("Exportar") = id
                Next
            End If
        End If
    End Sub
    Private Sub DG_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then
            Return
        End If
        If FGrade.Columns(e.ColumnIndex).Name = "Exportar" Then
            FGrade.CurrentCell.Value = Not FGrade.CurrentCell.Value
        End If
    End Sub
    ''' <summary>
    ''' Opens the browse dialog configured by the XML kept in the GridStyle label's Tag, then reads
    ''' the choice attribute from the sender's Tag XML as it stands after the dialog closes.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim tName As New XElement(XElement.Parse(DirectCast(Controls("GridStyle"), Label).Tag))
        Dim cbrowse As New ETLBrowse With {
            .ShowInTaskbar = False
        }
        Call cbrowse.ShowBrowse(sender, tName, Nothing)
        cbrowse.Dispose()
        Dim xtag As New XElement(XElement.Parse(sender.Tag.ToString()))
        Return (xtag.Element("Browse").Attribute("choice").Value = "true")
    End Function
    ''' <summary>
    ''' Clearing dtEmpresa makes CustomExtras and CustomIntegrado refuse to run until PosPVendaNr
    ''' loads a company again.
    ''' </summary>
    Private Function EPPVendaNr(sender As Control) As Boolean
        dtEmpresa.Rows.Clear()
        Return True
    End Function
    ''' <summary>
    ''' Accepts the company lookup result only when both tokens are filled; only the first row of dt
    ''' is used.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        Dim ret As Boolean = False
        If dt.Rows(0)("CToken") = "" Then
            MessageBox.Show("Não cadastrado Token Mercos.", "Menu Administração/Integração API", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return ret
        End If
        If dt.Rows(0)("AToken") = "" Then
            MessageBox.Show("Não cadastrado Token Aplicação.", "Menu Administração/Integração API", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return ret
        End If
        ' dtEmpresa gets a copy so later changes to dt do not alter the stored company.
        dtEmpresa = dt.Copy()
        Controls("Header").Controls("PVenda").Text = dt.Rows(0)("PVenda")
        Controls("CToken").Text = dt.Rows(0)("CToken")
        Controls("AToken").Text = dt.Rows(0)("AToken")
        IndPres = dt.Rows(0)("IndPres")
        TransacaoNr = dt.Rows(0)("TransacaoNr")
        idIntegrado = dt.Rows(0)("Integrado")
        clsurl.MEProd = dt.Rows(0)("URL").ToString
        ' TrimEnd removes every trailing slash before one is appended, so a base ending in "//" or
        ' in none ends in exactly one, and endpoint paths from the button tags can be appended
        ' directly.
        clsurl.MEProd = clsurl.MEProd.TrimEnd("/") & "/"
        ResetPesquisa()
        With Controls("Header")
            ' Copies each column of the first row into the header control with the same name;
            ' columns without a matching control are ignored.
            Call OForm.Funcs.DROfControls(dt.Columns.Cast(Of DataColumn)() _
                                          .Where(Function(c) .Controls(c.ColumnName) IsNot Nothing) _
                                           .Select(Function(c) .Controls(c.ColumnName)) _
                                           .ToList, dt.Rows(0))
        End With
        ret = True
        Return ret
    End Function
    ''' <summary>
    ''' Creates the custom fields PrevisaoEntrega and PedidoCliente on the server when the GET shows
    ''' they are missing. The returned value is the result of the last POST, or False when the GET
    ''' step gave False.
    ''' </summary>
    Private Function CustomExtras(sender As Galdenix.Button) As Boolean
        If dtEmpresa.Rows.Count = 0 Then
            MessageBox.Show("Necessário informar Empresa.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Cursor = Cursors.WaitCursor
        Dim ret As Boolean = False
        Dim result As Boolean = False
        ' dico stays empty, so a successful POST returns True without any response handler.
        Dim xurl As New With {.Url = String.Format("{0}{1}", clsurl.MEProd, OForm.XETag.Attribute(sender, "uri")),
            .dico = New Dictionary(Of HttpResponseMessage, PosPostPut),
            .urlGet = String.Format("{0}{1}", clsurl.MEProd, OForm.XETag.Attribute(sender, "uriget")),
            .dicoGet = New Dictionary(Of String, PosGetAsync) From {{"", New PosGetAsync(AddressOf GetExtras)}}
        }
        Dim getlista As New List(Of Control) From {Controls("alterado_apos")}
        ' Bracketed parts of the GET path, as matched by the pattern, are replaced with the value
        ' of the alterado_apos control.
        AGEControls.ReplaceQueryPartWithControlValue(xurl.urlGet, "\[([^]]+)\]", getlista)
        listCustons.Clear()
        Dim listCustomAdd As New List(Of String)
        Using clientHttp As New HttpClient
            AGEWEB.SetHTTPClient(clientHttp, AGEMDI.Handle, Controls("AToken").Text, Controls("CToken").Text)
            ' Task.Run puts the async call on a pool thread, so its awaits do not try to resume on
            ' the UI thread that Wait is blocking.
            Dim taskGet As Task(Of Boolean) = Task.Run(Function() Galdenix.WebAPI.IntegrationAPIHttpAsync(clientHttp, StartDate, "GET", xurl.urlGet, "", xurl.dicoGet))
            taskGet.Wait()
            result = taskGet.Result
            If result Then
                For Each custom As String In listCustons
                    Dim taskNew As Task(Of Boolean) = Task.Run(Function() NovoCustomizadoHttpAsync(clientHttp, xurl.Url, custom, xurl.dico))
                    taskNew.Wait()
                    ret = taskNew.Result
                    If ret Then
                        ' The field name for the summary is read back from the JSON body that was
                        ' posted, not from the server response.
                        Dim retRead As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(custom)
                        Dim retData As String = retRead.Item("nome").ToString
                        listCustomAdd.Add(retData)
                    End If
                Next
            Else
                ret = result
            End If
        End Using
        Cursor = Cursors.Default
        Select Case True
            ' False here means GetExtras found nothing to add, which is reported as the fields
            ' already existing.
            Case result = False
                MessageBox.Show("Campos já existem no Mercos", "Campos Extras", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case listCustomAdd.Count > 0
                Dim msg As String = String.Join(",", listCustomAdd)
                MessageBox.Show(String.Format("Campo(s) inserido(s){0}{1}", Chr(13), msg), "Campos Extras", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case Else
                MessageBox.Show("Nenhum campo foi inserido", "Campos Extras", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Response handler of the GET: queues a creation body for each of the two fields whose nome is
    ''' absent. For example, if only PedidoCliente exists, one body, for PrevisaoEntrega, is queued
    ''' and True is returned; if both exist, False.
    ''' </summary>
    Private Function GetExtras(result As String) As Boolean
        Dim setting As New JsonSerializerSettings With {
           .NullValueHandling = NullValueHandling.Ignore
        }
        Dim listCustoms As List(Of JObject) = JsonConvert.DeserializeObject(Of List(Of JObject))(result, setting)
        ' Entries without a nome property are skipped instead of failing the comparison.
        Dim getcontent As JObject = listCustoms.FirstOrDefault(Function(j) (j("nome") IsNot Nothing) AndAlso (j("nome").ToString = "PrevisaoEntrega"))
        If getcontent Is Nothing Then
            listCustons.Add("{""tipo"": ""1"",""nome"": ""PrevisaoEntrega"",""obrigatorio"": false,""exibir_para_cliente"": true}")
        End If
        getcontent = New JObject
        getcontent = listCustoms.FirstOrDefault(Function(j) (j("nome") IsNot Nothing) AndAlso (j("nome").ToString = "PedidoCliente"))
        If getcontent Is Nothing Then
            listCustons.Add("{""tipo"": ""0"",""nome"": ""PedidoCliente"",""obrigatorio"": false,""exibir_para_cliente"": true}")
        End If
        Return (listCustons.Count > 0)
    End Function
    ''' <summary>
    ''' Ensures the Integrado status exists on the server and its id is stored locally. A nonzero
    ''' idwww after the GET is saved through UpCustomIntegrado; otherwise the body in listCustons(0)
    ''' is posted and PosCustomIntegrado saves the id the server returns.
    ''' </summary>
    Private Function CustomIntegrado(sender As Galdenix.Button) As Boolean
        If dtEmpresa.Rows.Count = 0 Then
            MessageBox.Show("Necessário informar Empresa.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Cursor = Cursors.WaitCursor
        Dim ret As Boolean = False
        Dim result As Boolean = False
        Dim xurl As New With {.dicoGet = New Dictionary(Of String, PosGetAsync) From {{"", New PosGetAsync(AddressOf GetCustom)}},
            .urlGet = String.Format("{0}{1}", clsurl.MEProd, OForm.XETag.Attribute(sender, "uriget"))
        }
        Dim getlista As New List(Of Control) From {Controls("alterado_apos")}
        AGEControls.ReplaceQueryPartWithControlValue(xurl.urlGet, "\[([^]]+)\]", getlista)
        listCustons.Clear()
        Dim listIntegradoAdd As New List(Of String)
        Using clientHttp As New HttpClient
            AGEWEB.SetHTTPClient(clientHttp, AGEMDI.Handle, Controls("AToken").Text, Controls("CToken").Text)
            Dim taskGet As Task(Of Boolean) = Task.Run(Function() Galdenix.WebAPI.IntegrationAPIHttpAsync(clientHttp, StartDate, "GET", xurl.urlGet, "", xurl.dicoGet))
            taskGet.Wait()
            result = taskGet.Result
            Controls("IDWWW").Text = idwww
            Select Case True
                ' If saving the known id fails, execution leaves the Select without trying Case
                ' Else and result, now False, leads to the "already exist" message.
                Case Not (idwww = 0)
                    result = UpCustomIntegrado(idwww.ToString)
                    If result Then
                        MessageBox.Show("Status atualizado no AGE", "Status Customizados", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Cursor = Cursors.Default
                        Return True
                    End If
                Case Else
                    ' The key is only a placeholder; NovoCustomizadoHttpAsync uses just the
                    ' dictionary's values, passing them the real response.
                    Dim xurlIntegrado As New With {.dico = New Dictionary(Of HttpResponseMessage, PosPostPut) From {{New HttpResponseMessage, AddressOf PosCustomIntegrado}},
                        .Url = String.Format("{0}{1}", clsurl.MEProd, OForm.XETag.Attribute(sender, "uri"))
                    }
                    ' The body posted to create the status is the one GetCustom built for it.
                    Dim taskNew As Task(Of Boolean) = Task.Run(Function() NovoCustomizadoHttpAsync(clientHttp, xurlIntegrado.Url, listCustons(0), xurlIntegrado.dico))
                    taskNew.Wait()
                    ret = taskNew.Result
                    If ret Then listIntegradoAdd.Add("Integrado")
            End Select
        End Using
        Cursor = Cursors.Default
        Select Case True
            Case result = False
                MessageBox.Show("Status já existem no Mercos", "Status Customizados", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case listIntegradoAdd.Count > 0
                Dim msg As String = String.Join(",", listIntegradoAdd)
                MessageBox.Show(String.Format("Status 'Integrado' inserido{0}{1}", Chr(13), msg), "Status Customizados", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case Else
                MessageBox.Show("Nenhum Status foi inserido", "Status Customizados", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Writes the status id into the Integrado column of the WebAPI row whose Aplicacao equals the
    ''' name of the first public instance field that reflection returns for AGEWEB.Mobile.
    ''' </summary>
    Private Function UpCustomIntegrado(retid As String) As Boolean
        Dim objcls As New AGEWEB.Mobile
        Dim tp As Type = objcls.GetType
        Dim t As FieldInfo() = tp.GetFields(BindingFlags.Public Or BindingFlags.Instance)
        Dim Aplicacao As String = ""
        For Each prop As FieldInfo In t
            Aplicacao = prop.Name
            Exit For
        Next
        Dim sqlUp As String = "Update WebAPI Set Integrado=@Integrado Where Aplicacao=@Aplicacao"
        Dim msg As String = ""
        Dim i As Integer = 0
        'Atualizar Integrado no AGE
        Try
            Using cmdUpdate As New SqlCommand() With {.CommandText = sqlUp, .Connection = ETL.Global.SQLConnect}
                cmdUpdate.Parameters.AddWithValue("@Integrado", retid)
                cmdUpdate.Parameters.AddWithValue("@Aplicacao", Aplicacao)
                i = cmdUpdate.ExecuteNonQuery
            End Using
            If i > 0 Then
                msg = "Status 'Integrado' gravado com sucesso"
            Else
                msg = String.Format("Não foi possível atualizar id {0} no AGE", retid)
            End If
        Catch ex As Exception
            msg = String.Format("Não foi possível atualizar id {0} no AGE{1}{2}", retid, Chr(13), ex.Message)
        End Try
        ' msg is never empty here, so a failure (no row updated or an exception) is only logged
        ' while a success is shown to the user.
        If (i = 0) And (msg <> "") Then
            DGCodes.AGESaveLog(String.Format("{0}-PosCustomIntegrado", Name), msg, sqlUp)
        Else
            MessageBox.Show(msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return (i > 0)
    End Function
    ''' <summary>
    ''' The new status id comes from the MeusPedidosID response header, using its first value.
    ''' </summary>
    Private Function PosCustomIntegrado(result As HttpResponseMessage) As Boolean
        Dim MeusPedidosID As String = result.Headers.GetValues("MeusPedidosID").First
        Return UpCustomIntegrado(MeusPedidosID)
    End Function
    ''' <summary>
    ''' The moment a request starts (IntegrationAPIHttpAsync logs a failure with the time it took).
    ''' </summary>
    Private ReadOnly Property StartDate As Date
        Get
            ' Each read returns the current time, so the value is taken when the call's arguments
            ' are evaluated inside the task.
            Return Now
        End Get
    End Property
    ''' <summary>
    ''' Posts a new custom field or status (WebAPI.SendAsync retries 429 and 504). On success
    ''' each handler of dico gets the response and their results together are returned; a failure is logged and gives False.
    ''' </summary>
    Private Async Function NovoCustomizadoHttpAsync(client As HttpClient, url As String, jsonString As String, dico As Dictionary(Of HttpResponseMessage, PosPostPut)) As Task(Of Boolean)
        Dim resp As HttpResponseMessage = Await Galdenix.WebAPI.SendAsync(client, "POST", url, jsonString)
        If Not resp.IsSuccessStatusCode Then
            ' The log records the server's error message together with the JSON body that was
            ' rejected.
            DGCodes.AGESaveLog($"{Name}-NovoCustomizado", MercosErrosGet(resp).msg, jsonString)
            Return False
        End If
        Dim ret As Boolean = True
        For Each pos As PosPostPut In dico.Values
            ' And rather than AndAlso, with the handler called first, runs every handler even
            ' after one returns False; any False makes the overall result False.
            ret = pos(resp) And ret
        Next
        Return ret
    End Function
End Class
