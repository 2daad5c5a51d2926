' Imports sales orders from a JSON response into the order grid FGrade and the item grid dgItens,
' and saves each one through InsertPedido. Each order is filled in this sequence: values from the
' header controls, its "extras" entries, its own JSON properties, then the order query. Next, each
' of its items is filled from the order row, the item's JSON properties and the item query, before
' the order is inserted. Column "insert" and "query" tag attributes decide which grid columns take
' JSON values and which become SQL parameters. The JSON keys and the queries come from the XML in
' curVisao.Tag.
Imports ACBrLib.NFe
Imports AGE.EComercial
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Xml.XPath

Partial Public Class IntMercos
    Inherits Form


    ''' <summary>
    ''' Returns False only when the connection check fails or the list holds no orders. Otherwise it
    ''' returns True, even if every order failed, since each failure is recorded in that order's Msg
    ''' cell.
    ''' </summary>
    Private Function PopPedidos(response As String) As Task(Of Boolean)

        If DBSQL.Funcs.CheckConnect() = False Then Return Task.FromResult(False)
        ' dtItens is built once, from the ".pvi+" item columns; later calls keep its columns and
        ' only drop its rows.
        If dtItens.Columns.Count = 0 Then
            Dim dc = (From col As DataGridViewColumn In dgItens.Columns
                      Where OGrid.XECol.Attribute(col, "insert").Contains(".pvi+")).ToList

            dtItens =
                OGrid.Funcs.ColsCreateTable(dc, True)
        Else
            dtItens.Rows.Clear()
        End If

        Pedidos.Preserie(Me.Controls("Serie"), "PedidoVenda")


        ' The KeyJson element's keyitens attribute names the order property that holds the array
        ' of items.
        Dim E = New XElement(XElement.Parse(curVisao.Tag.ToString).Element("KeyJson"))
        Dim KeyPedidos As String = E.@keypedidos
        Dim KeyItens As String = E.@keyitens

        ' Null JSON values are left out rather than kept as null tokens.
        Dim jsonSettings As New JsonSerializerSettings With
            {
                .NullValueHandling = NullValueHandling.Ignore
            }

        ' Faz o parse da string JSON para uma lista de JObjects
        Dim json As List(Of JObject) = JsonConvert.DeserializeObject(Of List(Of JObject))(response, jsonSettings)
        ExisteNoAge(json)
        ' An empty list resets the cursor and stops before any grid row is added.
        If json.Count = 0 Then

            Me.Cursor = Cursors.Default
            Return Task.FromResult(False)
        End If

        Dim jChave = New HashSet(Of String)(From p In json.First.Properties Select p.Name)

        ' Contains matches any tag that includes ".pv+", while ColExtra below needs the header
        ' control's tag to equal ".pv+" exactly.
        Dim ColPed As List(Of String) = (From col As DataGridViewColumn In FGrade.Columns
                         Where OGrid.XECol.Attribute(col, "insert").Contains(".pv+")
                         Select col.Name).ToList

        Dim jsPed As HashSet(Of String) = New HashSet(Of String)
        For Each pd As JObject In json.First.Value(Of Object)(KeyItens)
            jsPed.UnionWith(From p In pd.Properties Select p.Name)
        Next

        Dim ColItem As List(Of String) = (From col As DataGridViewColumn In dgItens.Columns
                         Where OGrid.XECol.Attribute(col, "insert").Contains(".pvi+")
                         Select col.Name).ToList


        Dim ePedido As XElement = New XElement(XElement.Parse(curVisao.Tag.ToString).Element("GetPedido"))
        ' Only the first string returned by GetQuery is used, as the command text for each order.
        Dim xPedido() As String = DBSQL.Funcs.GetQuery(Me.Name, ePedido.@query, ePedido.@number)
        ' Columns whose "query" tag holds ".p" become the order query's parameters, named "@" plus
        ' the column name.
        Dim colPid As List(Of Integer) = (From col As DataGridViewColumn In FGrade.Columns
                        Where OGrid.XECol.Attribute(col, "query").Contains(".p")
                        Select col.Index).ToList

        Dim eItem As XElement = New XElement(XElement.Parse(curVisao.Tag.ToString).Element("GetItens"))
        Dim xItem() As String = DBSQL.Funcs.GetQuery(Me.Name, eItem.@query, eItem.@number)
        Dim colPrd As List(Of Integer) = (From col As DataGridViewColumn In dgItens.Columns
                        Where OGrid.XECol.Attribute(col, "query").Contains(".p")
                        Select col.Index).ToList

        Dim ColExtra As List(Of Control) = New List(Of Control)
        With Me.Controls("Header")
            ColExtra = (From C As Control In .Controls Where OForm.XETag.Attribute(C, "insert") = ".pv+").ToList
        End With

        ' All rows are added before the loop, so row id lines up with the order's position in the
        ' JSON list.
        Me.FGrade.Rows.Add(json.Count)
        Dim id As Integer = 0
        ' The parameters start as DBNull, and the same objects are added to cmd below. Whatever
        ' ColsParameters writes into ParamPedido for a row is therefore what the next
        ' ExecuteReader sends.
        Dim ParamPedido As New List(Of SqlClient.SqlParameter)
        For Each Pd As Integer In colPid
            ParamPedido.Add(
            New SqlClient.SqlParameter($"@{FGrade.Columns(Pd).Name}", DBNull.Value))
        Next

        Dim retInsert As (lRet As Integer, Msg As String, Msglog As String) = (0, "", "")
        Dim Msg As String = ""

        Using cmd = New SqlClient.SqlCommand
            cmd.CommandText = xPedido(0)
            cmd.Connection = ETL.Global.SQLConnect

            cmd.Parameters.AddRange(ParamPedido.ToArray)
            For Each Pedido As JObject In json
                For Each C As Control In ColExtra
                    ' The same header values, converted to Decimal, are copied into every imported
                    ' order.
                    FGrade.Rows(id).Cells(C.Name).Value = CDec(C.Text)
                Next

                ' An extras entry such as {"nome":"PedidoCliente","valor":"123"} puts "123" in
                ' PedidoCliente. A same-named order property copied in the next loop overwrites
                ' it.
                If Pedido.ContainsKey("extras") Then
                    Dim Extra As JToken = Pedido("extras")
                    Dim TokPv = Extra.FirstOrDefault(Function(j) (j("nome") IsNot Nothing AndAlso j("nome").ToString = "PedidoCliente"))
                    If TokPv IsNot Nothing Then
                        FGrade.Rows(id).Cells("PedidoCliente").Value = TokPv("valor").ToString
                    End If
                    Dim TokPreviEntre = Extra.FirstOrDefault(Function(j) (j("nome") IsNot Nothing AndAlso j("nome").ToString = "PrevisaoEntrega"))
                    If TokPreviEntre IsNot Nothing Then
                        FGrade.Rows(id).Cells("PrevisaoEntrega").Value = TokPreviEntre("valor").ToString
                    End If
                End If

                ' Only the ".pv+" columns the order holds as properties take their value from it; the
                ' others (series, number, company, operation...) are filled by the header and the
                ' order's query.
                For Each ped As String In ColPed.Where(Function(p) Pedido.ContainsKey(p))
                    FGrade.Rows(id).Cells(ped).Value = Pedido.Property(ped).Value
                Next

                ' When neither the extras nor the order gave a delivery date, it becomes the
                ' current time plus DiasEntrega days; for example, 5 gives now plus five days.
                If FGrade.Rows(id).Cells("PrevisaoEntrega").FormattedValue = "" Then
                    FGrade.Rows(id).Cells("PrevisaoEntrega").Value =
                    DateAdd(DateInterval.Day, clsPerson.DiasEntrega, Now)
                End If
                OGrid.Funcs.ColsParameters(FGrade.Rows(id), colPid, ParamPedido)

                Try
                    ' Every column the query returns must match an FGrade column by name. If
                    ' several rows come back, the last one's values stay in the cells.
                    Using rd As SqlClient.SqlDataReader = cmd.ExecuteReader
                        If rd.HasRows = False Then _
                            Throw New AGEClass.DataException($"{FGrade.Columns("id").HeaderText}, erro de leitura({eItem.@query}-{eItem.@number})")

                        While rd.Read
                            For c As Integer = 0 To rd.FieldCount - 1
                                Dim Col As String = rd.GetName(c)
                                ' Unless the column's tag has nullvalue="1", a NULL from the query
                                ' rejects the whole order with a DataException naming that column.
                                If OGrid.XECol.Attribute(FGrade.Columns(Col), "nullvalue") <> "1" Then
                                    If IsDBNull(rd(Col)) Then
                                        Throw New AGEClass.DataException($"{Col}, não encontrado.")
                                    Else
                                        FGrade.Rows(id).Cells(Col).Value = rd(Col)
                                    End If
                                Else
                                    FGrade.Rows(id).Cells(Col).Value = rd(Col)
                                End If


                            Next
                        End While
                    End Using

                    Dim Itens As JToken = Pedido(KeyItens)
                    Dim ct As Integer = 0

                    ' dgItens holds only the current order's items, one row per item, before that
                    ' order is inserted.
                    Me.dgItens.Rows.Clear()
                    Me.dgItens.Rows.Add(Itens.Count)

                    Dim ParamItens As New List(Of SqlClient.SqlParameter)
                    For Each Pd As Integer In colPrd
                        ParamItens.Add(
        New SqlClient.SqlParameter($"@{dgItens.Columns(Pd).Name}", DBNull.Value))
                    Next
                    Using cmdp = New SqlClient.SqlCommand
                        cmdp.CommandText = xItem(0)
                        cmdp.Connection = ETL.Global.SQLConnect

                        cmdp.Parameters.AddRange(ParamItens.ToArray)

                        ' Each item row inherits the order's number, client, operation and use;
                        ' the order's DescontoNC goes into the item's ADescontoNC.
                        For Each Item As JToken In Itens
                            Me.dgItens.Rows(ct).Cells("PVendaNr").Value = FGrade.Rows(id).Cells("PVendaNr").Value
                            Me.dgItens.Rows(ct).Cells("cliente_id").Value = FGrade.Rows(id).Cells("cliente_id").Value
                            Me.dgItens.Rows(ct).Cells("PedidoCliente").Value = FGrade.Rows(id).Cells("PedidoCliente").Value
                            Me.dgItens.Rows(ct).Cells("ADescontoNC").Value = FGrade.Rows(id).Cells("DescontoNC").Value
                            Me.dgItens.Rows(ct).Cells("OperacaoNr").Value = FGrade.Rows(id).Cells("OperacaoNr").Value
                            Me.dgItens.Rows(ct).Cells("UsoNr").Value = FGrade.Rows(id).Cells("UsoNr").Value


                            ' Item numbers are 1-based, so the third item gets 3.
                            Me.dgItens.Rows(ct).Cells("nItemPed").Value = ct + 1
                            ' As for the order, only the columns the item holds are taken from it.
                            For Each prd In ColItem.Where(Function(p) CType(Item, JObject).ContainsKey(p))
                                Me.dgItens.Rows(ct).Cells(prd).Value = CType(Item, JObject).Value(Of Object)(prd)
                            Next

                            OGrid.Funcs.ColsParameters(Me.dgItens.Rows(ct), colPrd, ParamItens)

                            ' Values returned by the item query overwrite any JSON value copied
                            ' into a cell of the same name.
                            Using rp As SqlClient.SqlDataReader = cmdp.ExecuteReader
                                While rp.Read
                                    For c As Integer = 0 To rp.FieldCount - 1
                                        Me.dgItens.Rows(ct).Cells(rp.GetName(c)).Value = rp(c)
                                    Next
                                End While
                            End Using

                            ct += 1
                        Next
                    End Using

                    ' The order is marked Importado and WAPostCustomParam runs only when lRet is
                    ' positive. Otherwise a non-empty Msglog is saved to the log.
                    retInsert = InsertPedido(FGrade.Rows(id))
                    If retInsert.lRet > 0 Then
                        FGrade.Rows(id).Cells("Importado").Value = True
                        ' The order's JSON "id" is converted to Decimal before being passed on.
                        Dim lcId = Convert.ToDecimal(Pedido.Property("id").Value)
                        WAPostCustomParam(lcId)
                    ElseIf retInsert.Msglog <> "" Then
                        DGCodes.AGESaveLog("IntMercos-PopPedidos", retInsert.Msglog, "")

                    End If
                    FGrade.Rows(id).Cells("Msg").Value = retInsert.Msg

                Catch ex As AGEClass.DataException
                    FGrade.Rows(id).Cells("Msg").Value = ex.Message
                Catch ex As Exception
                    FGrade.Rows(id).Cells("Msg").Value = "Ocorreu um erro de validação"
                    DGCodes.AGESaveLog("IntMercos-PopPedidos", ex.Message, "")
                End Try
                ' id advances even after a failure, so the next order is written to its own row.
                id += 1

            Next


        End Using

        ' After every order is processed, the header grid is restyled and its totals row
        ' recalculated.
        ChangedgHeaderBorder()
        AjustedgHeader()

        OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)

        ' All work has already run on the calling thread; the task is returned already completed.
        Return Task.FromResult(True)
    End Function


End Class
