' Imports a sales order and its items into the database inside one SQL transaction, and sets up
' the grid of pending imports with a matching header grid that shows totals. InsertPedido reserves
' an order number through a counter command, inserts the header row, then inserts one item row per
' grid line. Every step shares the same transaction, so a failure at any step undoes all of them.
' ExisteNoAge drops orders whose ids are already stored and reports each one back to the web
' service through WAPostCustomParam. The header-sizing helpers keep dgHeader's height and its
' resizable column in line with FGrade's scrollbars.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports OForm
Imports OGrid
Imports OGrid.Funcs
Partial Public Class IntMercos
    Inherits Form

    ''' <summary>
    ''' Returns (rows affected, message for the user, technical detail). On any failure Item1 is 0.
    ''' Item3 is filled only for exceptions that are not DataException.
    ''' </summary>
    Private Function InsertPedido(dgr As DataGridViewRow) As (Integer, String, String)
        Dim xReturn As (Integer, String, String)

        ' Serie and DTWWW are written into the row before the parameters are built, so their
        ' values go into the insert.
        dgr.Cells("Serie").Value = Controls("Serie").Text
        dgr.Cells("DTWWW").Value = Now.ToShortDateString

        ' Takes the first item row with a non-empty price table id and copies it to the header; if
        ' there is none, TabelaPrecoNr keeps its current value.
        Dim ctl = From row As DataGridViewRow In dgItens.Rows Where CBool(Not row.Cells("tabela_preco_id").FormattedValue = "") Select row.Cells("tabela_preco_id")
        Dim dgc = ctl.FirstOrDefault
        If dgc IsNot Nothing Then
            dgr.Cells("TabelaPrecoNr").Value = dgc.Value
        End If

        'PedidoVenda
        Dim cmp = From col As DataGridViewColumn In FGrade.Columns Where XECol.Attribute(col, "insert").Contains(".pv+") Select col.Index
        Dim prj = cmp.ToList
        Dim lpvparam As New List(Of SqlClient.SqlParameter)
        ColsParameters(dgr, prj, lpvparam)
        ' The column list and the placeholder list below come from the same parameter list in the
        ' same order, so each column lines up with its value. Each parameter name without "@" must
        ' match a FGrade column name.
        Dim Fields = String.Join(",", lpvparam.Select(Function(p) $"{XECol.AliasIns(FGrade.Columns(p.ParameterName.TrimStart("@")))}"))
        Dim VLRS = String.Join(",", lpvparam.Select(Function(p) $"{p.ParameterName}"))

        'PedidoVItem
        Dim cmpi = From col As DataGridViewColumn In dgItens.Columns Where XECol.Attribute(col, "insert").Contains(".pvi+") Select col.Index
        Dim prji = cmpi.ToList
        Dim lpviparam As New List(Of SqlClient.SqlParameter)
        For Each index In prji
            ' Item parameters start as DBNull placeholders and are created only once. The command
            ' at 89 holds these same objects, so each row's values must reach them before it runs.
            lpviparam.Add(New SqlClient.SqlParameter($"@{dgItens.Columns(index).Name}", DBNull.Value))
        Next
        Dim itFields = String.Join(",", lpviparam.Select(Function(p) $"{XECol.AliasIns(dgItens.Columns(p.ParameterName.TrimStart("@")))}"))
        Dim itVLRS = String.Join(",", lpviparam.Select(Function(p) $"{p.ParameterName}"))

        xReturn = (0, "", "")

        Dim lparam As New List(Of SqlClient.SqlParameter)


        Dim prmPVendaNr As SqlClient.SqlParameter

        ' The counter call is built with @PVendaNr=0, @Serie from the form, @Doc="PedidoVenda",
        ' @Contar=1 and @Contador=0; @Contador is read back at 56 as the new order number.
        Dim cmdText As String = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, {0, Controls("Serie").Text, "PedidoVenda", 1, 0}, lparam)

        ' Counter, header and every item share this transaction, so an exception at any step rolls
        ' all of them back.
        Using tx = ETL.Global.SQLConnect.BeginTransaction
            Try
                Using Ct = New SqlClient.SqlCommand With {.CommandText = cmdText, .Connection = ETL.Global.SQLConnect, .Transaction = tx}
                    Ct.Parameters.AddRange(lparam.ToArray)
                    Ct.ExecuteNonQuery()

                    dgr.Cells("PedidoNr").Value = Ct.Parameters("@Contador").Value.ToString

                    ' An empty counter result raises DataException, whose text is shown to the
                    ' user.
                    If dgr.Cells("PedidoNr").FormattedValue = "" Then
                        Throw New AGEClass.DataException("Falha na contagem de Pedido de Venda")
                    Else
                        ' Needs a "@PedidoNr" parameter, so the PedidoNr column must carry the
                        ' ".pv+" insert tag. Otherwise prmPVendaNr is Nothing and the next line
                        ' throws into the generic Catch.
                        prmPVendaNr = lpvparam.FirstOrDefault(Function(p) p.ParameterName = "@PedidoNr")
                        prmPVendaNr.Value = CDec(dgr.Cells("PedidoNr").FormattedValue)
                    End If
                End Using

                Dim CmdPV As New SqlClient.SqlCommand With {
                        .CommandText = $"Insert Into PedidoVenda({Fields}) Values({VLRS})",
                        .Connection = ETL.Global.SQLConnect,
                        .Transaction = tx
                        }
                Using Cmd = CmdPV

                    Cmd.Parameters.AddRange(lpvparam.ToArray)
                    xReturn.Item1 = Cmd.ExecuteNonQuery()
                    ' No rows inserted is treated as a data failure, so the whole transaction is
                    ' rolled back.
                    If xReturn.Item1 = 0 Then
                        Throw New AGEClass.DataException($"Não foi possível inserir Pedido {dgr.Cells("PedidoNr").FormattedValue}")
                    End If

                End Using

                Dim CmdPVItens = New SqlClient.SqlCommand With {
                         .CommandText = $"Insert Into PedidoVItem({itFields}) Values({itVLRS})",
                         .Connection = ETL.Global.SQLConnect,
                         .Transaction = tx
                         }

                Using Cmd = CmdPVItens

                    Cmd.Parameters.AddRange(lpviparam.ToArray)

                    ' Each item takes Serie and PedidoNr from the header and a 1-based Item number
                    ' from its row index; the third row (index 2) gets Item 3.
                    For Each dgItem As DataGridViewRow In dgItens.Rows
                        dgItem.Cells("Serie").Value = dgr.Cells("Serie").Value
                        dgItem.Cells("PedidoNr").Value = dgr.Cells("PedidoNr").Value
                        dgItem.Cells("Item").Value = dgItem.Index + 1
                        ColsParameters(dgItem, prji, lpviparam)
                        xReturn.Item1 = Cmd.ExecuteNonQuery()
                        If xReturn.Item1 = 0 Then
                            Throw New AGEClass.DataException($"Não foi possível inserir Pedido {dgr.Cells("PedidoNr").FormattedValue}")
                        End If
                    Next
                End Using
                tx.Commit()
            Catch ex As AGEClass.DataException
                tx.Rollback()
                xReturn.Item1 = 0
                xReturn.Item2 = ex.Message
            Catch ex As Exception
                tx.Rollback()
                xReturn.Item1 = 0
                xReturn.Item2 = "Não foi possível inserir Pedido"
                xReturn.Item3 = $"{Name}-InsertForm{ControlChars.Cr}{ex.Message}"
            End Try
        End Using
        InsertPedido = xReturn

    End Function

    ''' <summary>
    ''' Resolves a type name with Type.GetType and caches the result. Names that cannot be resolved
    ''' are cached as String, so later lookups skip the failed resolve.
    ''' </summary>
    Private Function GetCachedType(tipo As String) As Type
        If typeCache.ContainsKey(tipo) Then
            Return typeCache(tipo)
        End If

        Dim foundType As Type = System.Type.GetType(tipo)
        If foundType IsNot Nothing Then
            typeCache(tipo) = foundType
        Else
            foundType = GetType(String)
            typeCache(tipo) = foundType
        End If

        Return foundType
    End Function

    ''' <summary>
    ''' Null or empty text becomes DBNull. Other text is converted with Convert.ChangeType: "12"
    ''' with "System.Int32" gives 12, and with an unknown type name stays "12". Text that does not
    ''' parse throws.
    ''' </summary>
    Private Function ConvertValue(value As String, tipo As String) As Object
        If String.IsNullOrEmpty(value) Then
            Return DBNull.Value
        Else
            Dim targetType As Type = GetCachedType(tipo)
            Return Convert.ChangeType(value, targetType)
        End If
    End Function

    ''' <summary>
    ''' Rebuilds FGrade and dgHeader from the sender's layout attributes. Returns False without
    ''' changing the grids when no company is loaded.
    ''' </summary>
    Private Function GetImportacoes(ByVal sender As Galdenix.Button, Optional initdtPesquisa As Boolean = False) As Boolean

        With Controls("footer")
            .Controls("Mensagem").Text = "Informações"
        End With

        If dtEmpresa.Rows.Count = 0 Then
            MessageBox.Show("Necessário informar Empresa.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Cursor = Cursors.Default
            Return False
        End If

        clsPesquisa.ClassInit()

        clsPesquisa.layout = XETag.Attribute(sender, "layout")
        clsPesquisa.fixedcol = XETag.Attribute(sender, "fixedcol")
        clsPesquisa.colresize = XETag.Attribute(sender, "colresize")
        clsPesquisa.rowtotal = 1

        WColResize = 0

        HGrade.Text = clsPesquisa.header

        FGrade.Parent.Visible = True
        dgHeader.Parent.Visible = FGrade.Parent.Visible

        Controls("Result").Controls("Tools").Enabled = True

        FGrade.DataSource = Nothing
        FGrade.Rows.Clear()
        FGrade.Columns.Clear()
        FGrade.EnterLeave = False

        dgHeader.Rows.Clear()
        dgHeader.Columns.Clear()
        dgHeader.EnterLeave = False

        Dim init As Integer = 1

        ' With initdtPesquisa, a new table is built from the layout and bound before the columns
        ' are set up, and init is 0 instead of 1.
        If initdtPesquisa Then
            dtPesquisa = New DataTable
            dtPesquisa = DBSQL.Funcs.SQLCreateTable(clsPesquisa.layout)
            FGrade.DataSource = dtPesquisa
            init = 0
        End If

        dgHeader.ScrollBars = ScrollBars.None
        XERowColumns(FGrade, clsPesquisa.layout, init, 0)

        ' Header columns are cloned in display order so they line up with FGrade. Both grids are
        ' read-only, and header columns cannot be sorted.
        For Each Col In FGrade.Columns.OfType(Of DataGridViewColumn).OrderBy(Function(X) X.DisplayIndex)
            dgHeader.Columns.Add(Col.Clone)
            dgHeader.Columns(Col.Name).SortMode = DataGridViewColumnSortMode.NotSortable
            dgHeader.Columns(Col.Name).ReadOnly = True

            FGrade.Columns(Col.Name).ReadOnly = True

        Next

        ' rowtotal is 1, so one totals row is added. SumRowsCols targets row index rowtotal-1 = 0,
        ' and only when data rows exist.
        For r = 1 To clsPesquisa.rowtotal
            dgHeader.Rows.Add()
        Next

        If clsPesquisa.rowtotal > 0 And dtPesquisa.Rows.Count > 0 Then
            SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
        End If

        dgHeader.Columns(clsPesquisa.fixedcol).Frozen = True
        FGrade.Columns(clsPesquisa.fixedcol).Frozen = True

        Dim defvl As Integer = Convert.ToInt32(XETag.Attribute(HGrade, "defaultvalue"))

        ' When there is no horizontal bar, the clipped part of the last shown row is taken off the
        ' height. A 22-pixel row with 15 pixels visible lowers defvl by 7.
        Dim HBar As HScrollBar = FGrade.Controls.OfType(Of HScrollBar).SingleOrDefault
        If Not HBar.Visible Then
            Dim LastRow As Integer = MeGrid.Grid.LastDisplayedRowOf(FGrade)
            If LastRow > -1 Then
                Dim YHight As Integer = FGrade.GetRowDisplayRectangle(LastRow, True).Height
                defvl -= (FGrade.Rows(LastRow).Height - YHight)
            End If
        End If

        HGrade.Parent.Height = defvl

        TTForm.SetToolTip(HGrade, clsPesquisa.layout)

        ' Saves the resizable column's full width as the baseline that dgDadosColResize shrinks
        ' from.
        clsPesquisa.wcolresize = FGrade.Columns(clsPesquisa.colresize).Width

        ChangedgHeaderBorder()

        FollowMe.Top = sender.Top + 2
        FollowMe.Visible = True

        Dim cActiv = XETag.Attribute(sender, "activate")
        With Controls("Result").Controls("Tools")
            ' Hides every button in Tools and then shows only the one named by "activate", whose
            ' click target comes from "callactivate".
            For Each ctl As Galdenix.Button In .Controls.OfType(Of Galdenix.Button)
                ctl.Visible = False
            Next
            .Controls(cActiv).Visible = True
            CType(.Controls(cActiv), Galdenix.Button).OnClick = XETag.Attribute(sender, "callactivate")
        End With

        DG_LostFocus(dgHeader, EventArgs.Empty)

        curVisao = sender
        Return True
    End Function

    ''' <summary>
    ''' Queries which order ids already exist in PedidoVenda. Each match is posted back as imported
    ''' and removed from the list, so only new orders remain.
    ''' </summary>
    Private Sub ExisteNoAge(listaPedidos As List(Of JObject))

        Dim id = From obj As JObject In listaPedidos
                 Select Convert.ToDecimal(obj.Property("id").Value)

        Dim lstIds = id.ToList

        Dim listaIds As String = String.Join(",", lstIds)

        Dim query As String = $"SELECT IDWWW FROM PedidoVenda WHERE IDWWW IN ({listaIds})"

        Dim hashIDWWW As New HashSet(Of Decimal)

        Using Cmd = New SqlClient.SqlCommand(query, ETL.Global.SQLConnect)
            Using rdr = Cmd.ExecuteReader()
                While rdr.Read()
                    hashIDWWW.Add(Convert.ToDecimal(rdr("IDWWW")))
                End While
            End Using
        End Using

        If hashIDWWW.Count > 0 Then

            ' Walks backward so RemoveAt does not shift entries not yet visited. With ids 5,7,9
            ' and 7 already stored, 7 is posted and the list becomes 5,9.
            For i = listaPedidos.Count - 1 To 0 Step -1
                Dim objAge = listaPedidos(i)

                Dim IDWWW = Convert.ToDecimal(objAge.Property("id").Value)

                Dim resWAExisteNoAge As Boolean = hashIDWWW.Contains(IDWWW)
                If resWAExisteNoAge Then
                    WAPostCustomParam(IDWWW)
                    listaPedidos.RemoveAt(i)
                End If
            Next

        End If

        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' With a vertical scrollbar, BarHeader fills the gap above it. Without one, BorderRight is
    ''' shown instead, at twice the header panel's height.
    ''' </summary>
    Private Sub ChangedgHeaderBorder()

        Dim barV As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).FirstOrDefault
        Dim barVis As Boolean = barV.Visible

        With dgHeader.Parent
            .Controls("BarHeader").Visible = barVis
            .Parent.Controls("BorderRight").Height = .Height * 2
            .Parent.Controls("BorderRight").Visible = Not barVis
        End With

    End Sub

    ''' <summary>
    ''' Panel height is the column header height plus every row height plus 1 pixel. The resizable
    ''' column is then adjusted.
    ''' </summary>
    Private Sub AjustedgHeader()

        Dim vAlertHeight As Integer = dgHeader.ColumnHeadersHeight

        For Each irow As DataGridViewRow In dgHeader.Rows
            vAlertHeight += irow.Height
        Next

        dgHeader.Parent.Height = vAlertHeight + 1
        dgDadosColResize()

    End Sub

    ''' <summary>
    ''' Narrows the resizable column by the vertical scrollbar's width when the bar is shown, and
    ''' copies that width to the header. A 200-pixel baseline with a 17-pixel bar gives 183.
    ''' </summary>
    Private Sub dgDadosColResize()
        Dim barV As VScrollBar = FGrade.Controls.OfType(Of VScrollBar).FirstOrDefault
        Dim barVis As Boolean = barV.Visible
        Dim barWidth As Integer = barV.Width
        Dim BarMult As Integer = CInt(IIf(barVis, 1, 0))

        FGrade.Columns(clsPesquisa.colresize).Width = clsPesquisa.wcolresize - (BarMult * barWidth)
        dgHeader.Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width
    End Sub

    Private Function WAPostCustomParam(id As Object) As Boolean
        Dim resultado As Boolean = True

        Using client As New HttpClient
            AGEWEB.SetHTTPClient(client, My.Forms.AGEMDI.Handle, Controls("AToken").Text, Controls("CToken").Text)

            ' The body sets status_id to idIntegrado with the note "Importado". Null values are
            ' left out of the JSON by the serializer settings.
            Dim body As New Dictionary(Of String, Object) From {
                {"status_id", idIntegrado},
                {"anotacao", "Importado"}
            }
            Dim settings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}
            Dim json As String = JsonConvert.SerializeObject(body, settings)
            Dim url As String = $"{clsurl.MEProd}pedidos/{id}/status"

            ' The post runs on the thread pool while the caller blocks on Wait. The result is
            ' whether the response had a success status code; a failed request surfaces as an
            ' exception from Wait.
            Dim tsk As Task(Of Boolean) = Task.Run(Async Function()
                                                        Using content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")
                                                            Dim response = Await client.PostAsync(url, content)
                                                            Return response.IsSuccessStatusCode
                                                        End Using
                                                    End Function)
            tsk.Wait()
            resultado = tsk.Result
        End Using

        Return resultado
    End Function

End Class
