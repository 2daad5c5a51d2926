' Builds the invoice side of the sales form. It loads every order tied to a shipping manifest
' (romaneio) and validates invoice dates and times. It clears dependent lookup fields when the
' carrier changes, loads and validates order items into DTItens, and groups products by line and
' tax attributes. Control Tags hold XML whose query, number and relation attributes pick the
' stored SQL and the groups of related controls. PosRomaneio passes each order it finds to
' PosGetPedido and collects their errors. GetItens leaves its error text in AGEDeclares.Mula.Var
' for the caller to read.
Imports AGE.EComercial
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class FATVendas
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Lists the orders of the romaneio typed in sender, loads each one through the stored Get
    ''' query and passes it to PosGetPedido. Failures are gathered into one message the user may
    ''' copy. Every exit path returns False, and the normal path ends by clearing Serie, PedidoNr
    ''' and sender.
    ''' </summary>
    Private Function PosRomaneio(sender As TextBox, dt As DataTable) As Boolean
        PosRomaneio = False
        Me.Cursor = Cursors.WaitCursor
        SetUsuario() 'posiciona usuario corrente.
        ' Formats each code to three digits, so strOnly becomes "100,101,110".
        Dim strOnlyTP As New List(Of String) From {String.Format("{0:000}", 100),
                                                String.Format("{0:000}", 101),
                                                String.Format("{0:000}", 110)}
        Dim strOnly As String = String.Join(",", strOnlyTP)
        'localiza se exitir um pedido - notas caso contrário será um fantasma.
        Dim onlyVisible As String = String.Format(" And CharIndex(Format(IsNull(ComprovanteStatus,-1),'000'),'{0}')=0", strOnly)
        'Exclui registros Cancelados ou Devolvidos no romaneio ou se já  enviado.
        Dim SQLPedido As String = String.Format("Select Serie,PedidoNr From PedidoVenda Where PVendaNr={0}
 And SerieRomaneio=@SerieRomaneio And Romaneio={1}{2} Order By Serie,PedidoNr",
                                              DBNumber(Me.Controls.Item("PVendaNr").Text),
                                              DBNumber(sender.Text), onlyVisible)
        Dim dtPedidos As New DataTable

        Using daPedidos As New SqlDataAdapter(SQLPedido, ETL.[Global].SQLConnect)
            daPedidos.SelectCommand.Parameters.AddWithValue("@SerieRomaneio", Me.Controls.Item("Serier").Text)
            daPedidos.Fill(dtPedidos)
        End Using
        ' With no orders for the romaneio, the function returns False after restoring the cursor
        ' and shows no message.
        If dtPedidos.Rows.Count = 0 Then
            Me.Cursor = Cursors.Default
            Exit Function
        End If
        ' GetQuery returns an array whose first element is the SQL text; an empty first element
        ' means no query was found, so processing stops.
        Dim pathNode As XElement = XElement.Parse(CStr(Me.Controls.Item("PedidoNr").Tag)).Element("Get")
        Dim GetPedido() As String = DBSQL.Funcs.GetQuery(Me.Name, pathNode.@query, pathNode.@number)
        If GetPedido(0) = "" Then
            Me.Cursor = Cursors.Default
            Return False
        End If
        'remove o romaneio do where
        GetPedido(0) = Replace(GetPedido(0), "and not isnull(PV.Romaneio,0)>0", "")
        Dim sbmsg As New StringBuilder("", 50)
        For Each rowRS As DataRow In dtPedidos.Rows
            OForm.Funcs.DRControls(rowRS, Me)
            'filtra o pedido
            Dim dtP As New DataTable
            Dim Params As List(Of System.Data.SqlClient.SqlParameter) = StringDataRowParameters("PVendaNr,xWhere,InStatus", New List(Of DataRow), False)
            Params.Add(New SqlParameter("@Serie", rowRS.Item("Serie")))
            Params.Add(New SqlParameter("@PedidoNr", rowRS.Item("PedidoNr")))
            Params.Add(New SqlParameter("@UsuarioNr", CDec(Me.Controls("UsuarioNr").Text)))
            Params.Add(New SqlParameter("@ComprovanteTP", CDec(Me.Controls("ComprovanteTP").Text)))
            Using daPedido As New SqlDataAdapter(GetPedido(0), ETL.[Global].SQLConnect)
                daPedido.SelectCommand.Parameters.AddRange(Params.ToArray)
                daPedido.Fill(dtP)
                If dtP.Rows.Count > 0 Then
                    OForm.Funcs.DROfControls({Me.Controls.Item("Serie"), Me.Controls.Item("PedidoNr")}, rowRS)
                    ' An error is recorded only when Noticia holds one for sender. Clearing it
                    ' afterwards stops that error from being appended again for the next order.
                    If Not PosGetPedido(sender, dtP) Then
                        Dim err As String = Noticia.GetError(sender)
                        If "" <> err Then
                            sbmsg.Append("Pedido: " & rowRS.Item("PedidoNr") & " - Serie: " & rowRS.Item("Serie") & vbCr & err & vbCr)
                            Noticia.Clear()
                        End If
                    End If
                Else
                    ' An order listed on the romaneio but not returned by the stored query is
                    ' reported instead of silently skipped.
                    sbmsg.Append("Pedido: " & rowRS.Item("PedidoNr") & " - Serie: " & rowRS.Item("Serie") & ", não encontrado." & vbCr)
                End If
            End Using
            Params.Clear()
        Next
        Me.Cursor = Cursors.Default
        If sbmsg.ToString <> "" Then
            ' The collected messages are shown once, after every order has been tried; answering
            ' Yes replaces the clipboard contents with them.
            If MessageBox.Show($"Deseja copiar a mensagem abaixo?{vbCr}{sbmsg.ToString}", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                Clipboard.Clear()
                Clipboard.SetText(sbmsg.ToString)
            End If
        End If
        Me.Controls.Item("Serie").Text = ""
        Me.Controls.Item("PedidoNr").Text = ""
        sender.Text = ""
        Return False
    End Function

    Private Function PosNFEmissao(sender As TextBox) As Boolean
        ' Compares against today's date at midnight, so any time today passes and tomorrow fails.
        ' The local Boolean named Noticia hides the Noticia member used elsewhere in the class.
        Dim Noticia As Boolean = CDate(sender.Text) > CDate(Now.ToShortDateString)
        ClearNoticia(sender)
        If Noticia Then ShowNoticia(sender, $"Emissão deve ser menor/igual a {Now.ToString("dd/MM/yyyy")}")
        Return Not Noticia
    End Function

    ''' <summary>
    ''' Passes when NFEmissao is empty. Otherwise the exit date must not be earlier than the issue
    ''' date, so an equal date passes.
    ''' </summary>
    Private Function PosNFSaida(sender As TextBox) As Boolean
        Dim Noticia As Boolean = True
        ClearNoticia(sender)
        If Me.Controls("NFEmissao").Text <> "" Then
            If CDate(Me.Controls("NFEmissao").Text) > CDate(sender.Text) Then
                ShowNoticia(sender, $"Saída deve ser maior/igual a {Me.Controls("NFEmissao").Text}")
                Noticia = False
            End If
        End If
        Return Noticia
    End Function
    ''' <summary>
    ''' Fills an empty field with today's date as eight digits with no separators.
    ''' </summary>
    Private Sub PreNFEmissao(sender As TextBox)
        If sender.Text = "" Then
            sender.Text = DateTime.Now.ToString("ddMMyyyy")
        End If
    End Sub
    Private Sub PreNFSaida(sender As TextBox)
        If sender.Text = "" Then
            sender.Text = DateTime.Now.ToString("ddMMyyyy")
        End If
    End Sub
    ''' <summary>
    ''' Builds HHmm by left-padding hour and minute to two digits, so 9:05 becomes "0905".
    ''' PreNFHoraSaida repeats the same logic.
    ''' </summary>
    Private Sub PreNFHora(sender As TextBox)
        If sender.Text = "" Then
            Dim Hora As String = DateTime.Now.Hour
            Dim Min As String = DateTime.Now.Minute
            sender.Text = New String("0"c, 2 - Hora.Length) & Hora & New String("0"c, 2 - Min.Length) & Min
        End If
    End Sub
    Private Sub PreNFHoraSaida(sender As TextBox)
        If sender.Text = "" Then
            Dim Hora As String = DateTime.Now.Hour
            Dim Min As String = DateTime.Now.Minute
            sender.Text = New String("0"c, 2 - Hora.Length) & Hora & New String("0"c, 2 - Min.Length) & Min
        End If
    End Sub

    ''' <summary>
    ''' Reads the relation attribute from sender's Tag and clears the controls in the same parent
    ''' container that carry that relation. Always returns True.
    ''' </summary>
    Private Function ClearRelation(sender As TextBox) As Boolean
        Dim nDoc As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim Apaga = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control),
            "relation", False, {nDoc.Attribute("relation").Value})
        OForm.Controls.ClearControls(Apaga)
        Return True
    End Function

    ''' <summary>
    ''' Same clearing as ClearRelation, but it searches the form's own Controls for any tag name and
    ''' value.
    ''' </summary>
    Private Sub ClearTag(tag As String, value As String)
        'limpa o controle relation
        Dim Apaga = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), tag, False, {value})
        'limpa os filhos com relation
        OForm.Controls.ClearControls(Apaga)
    End Sub

    ''' <summary>
    ''' Clears the controls that share ChapaVeiculo's relation, so vehicle data from a previously
    ''' chosen carrier does not remain.
    ''' </summary>
    Private Function PosTransportadoraNr(sender As TextBox) As Boolean
        Dim nDoc As XElement = XElement.Parse(Controls.Item("ChapaVeiculo").Tag.ToString)
        Me.ClearTag("relation", nDoc.@relation)
        Return True
    End Function

    'Função de sucesso da consulta, ao sair do controle
    Private Function EscTransportadora(sender As Control, dgr As DataGridViewRow) As Boolean
        ' Copies the chosen grid row into the controls of sender's relation, then clears the
        ' vehicle group, because a new carrier invalidates the old vehicle.
        Dim nDoc As New XElement(XElement.Parse(sender.Tag.ToString))
        'Pega os controles com o relation
        Dim Cols = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", True,
                                        {nDoc.@relation})
        OForm.Funcs.DROfControls(Cols, dgr.DataBoundItem.Row)
        ClearRelation(Me.Controls.Item("ChapaVeiculo"))
        Return True
    End Function

    'Função de sucesso da consulta, ao sair do controle
    Private Function PosTransportadora(sender As TextBox) As Boolean
        Dim nDoc As XElement = XElement.Parse(Controls.Item("ChapaVeiculo").Tag.ToString)
        Me.ClearTag("relation", nDoc.@relation)
        Return True
    End Function
    'Função de sucesso da consulta, ao sair do controle Carteira
    Private Function EscCarteira(sender As Control, dgr As DataGridViewRow) As Boolean
        ' After filling the Carteira controls from the chosen row, DTConta is reloaded with the
        ' "Geti" query for the new selection.
        Dim nDoc As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim cols = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", True,
                                        {nDoc.@relation})
        OForm.Funcs.DROfControls(cols, dgr.DataBoundItem.Row)
        GetTable(sender, DTConta, New List(Of DataRow), "Geti")
        Return True
    End Function

    ''' <summary>
    ''' Gross weight defaults to net weight only while gross is still empty.
    ''' </summary>
    Private Function PosPeso(sender As TextBox) As Boolean
        If Me.Controls("PesoBruto").Text = "" Then
            Me.Controls("PesoBruto").Text = Me.Controls("PesoLiquido").Text
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns 1 when the order's items were validated and appended to DTItens. It returns 0 when
    ''' the query is missing, the order has no items or any item fails a check. On a failed check
    ''' the reason is left in AGEDeclares.Mula.Var.
    ''' </summary>
    Private Function GetItens(rowPedido As DataRow) As Integer
        GetItens = 0
        ' True only for movement 1 with purpose 1; the traceable-lot check below applies only to
        ' such orders.
        Dim CampoPrincipal As Boolean = (rowPedido("MovimentoNr") = 1 And
                                         rowPedido("FinalidadeNr") = 1)
        Dim GetTP As String = "Get"
        AGEDeclares.Mula.Var = ""
        ' Purpose 2 or 3 uses GetFaturado. Otherwise movement 2 uses GetRetorno, movement 0 uses
        ' GetEntrada, and anything else keeps Get. For example, purpose 1 with movement 2 gives
        ' GetRetorno.
        Select Case rowPedido.Item("FinalidadeNr").ToString
            Case "2", "3"
                GetTP = "GetFaturado"
            Case Else
                Select Case True
                    Case (rowPedido("MovimentoNr") = 2)
                        GetTP = "GetRetorno"
                    Case (rowPedido("MovimentoNr") = 0)
                        GetTP = "GetEntrada"
                End Select
        End Select
        Dim pathNode As XElement = XElement.Parse(CStr(Me.Controls.Item("GetPedido").Tag)).Element(GetTP)
        'obtem o sql
        Dim GetPedido() As String = DBSQL.Funcs.GetQuery(Me.Name, pathNode.@query, pathNode.@number)
        If GetPedido(0) = "" Then Exit Function
        Dim rows As New List(Of DataRow)
        ' The parameter names listed in GetPedido(1) are filled from the company row and the order
        ' row.
        rows.AddRange({dtEmpresa.Rows(0), rowPedido})
        Dim params As List(Of SqlParameter) = StringDataRowParameters(GetPedido(1), rows, False)
        Dim dtPedido As New DataTable
        Using daPedido As New SqlDataAdapter(GetPedido(0), ETL.[Global].SQLConnect)
            daPedido.SelectCommand.Parameters.AddRange(params.ToArray)
            daPedido.Fill(dtPedido)
            'pedido vazio
            If dtPedido.Rows.Count = 0 Then Exit Function
            ' The first item that fails aborts the whole order. Nothing reaches DTItens, because
            ' copying happens only after the loop.
            For Each rowItem As DataRow In dtPedido.Rows
                'como e um pedido faturado, deve usar o preço de custo
                If CBool(rowPedido("UsaPrecoCusto")) Then
                    rowItem("PrecoVenda") = rowItem("PrecoCusto")
                End If
                AGEDeclares.Mula.Var = ""
                'Verifica se é uma Entrada de Mercadoria por NFe.
                If CBool(dtComprovante.Rows(0)("EhNFe") = 1 And rowItem("HNFe") = False) Then
                    AGEDeclares.Mula.Var = "Pedido: " & Me.Controls("PedidoNr").Text & vbCr & "Produto: " & rowItem("Produto") & ", não está habilitado a ser utilizado em NF-e."
                    Exit Function
                End If
                'se o item controla validade e é rastreável
                If rowItem("ControlaValidade") And rowItem("Rastro") = 1 And CampoPrincipal Then
                    AGEDeclares.Mula.Var = $"{rowItem("Codigo").ToString} - {rowItem("Produto").ToString}{vbCr}" & "Verificar Lote, Data de Fabricação e Validade (Produto Rastreável)."
                    Exit Function
                End If
                If rowPedido("EPedidoCliente") = 1 And rowItem("PedidoCliente").ToString = "" Then
                    AGEDeclares.Mula.Var = $"Colaborador exige preenchimento do campo Pedido Cliente!{vbCr}Pedido {Me.Controls("Serie").Text} - {Me.Controls("PedidoNr").Text}"
                    Exit Function
                End If
                ' When ValidaItem fails with the bare text "cfop" in Mula.Var, that text is
                ' replaced with DetalhaCFOP's explanation.
                If Not AGENFe.Tributo.ValidaItem(rowItem, dtEmpresa.Rows(0), rowItem, False, 0) Then
                    If AGEDeclares.Mula.Var.ToLower = "cfop" Then AGEDeclares.Mula.Var = AGENFe.Tributo.DetalhaCFOP(rowPedido, rowItem, dtEmpresa.Rows(0))
                    Exit Function
                End If
                'Monta Objeto se não for Entrada(Compra)
                If Not "23".Contains(rowPedido("FinalidadeNr").ToString) Then
                    Dim bcICMSST As Decimal = rowItem("vfFrete") + rowItem("vfSeguro") + rowItem("vfAcrescimos")
                    AGENFe.Tributo.ProdutoItem(rowItem, dtEmpresa.Rows(0), rowPedido, "Qtde", bcICMSST, CDec(clsPerson.DIFALDestino))
                End If
            Next
        End Using
        ' Accepting changes marks the rows Unchanged, and ImportRow keeps that state in DTItens.
        dtPedido.AcceptChanges()
        ' The first order copies structure and rows, keys them by Serie, PedidoNr and Item, and
        ' relaxes null and read-only limits. Later orders are imported into that keyed table.
        If DTItens.Columns.Count = 0 Then
            DTItens = dtPedido.Copy
            DTItens.PrimaryKey = {DTItens.Columns("Serie"),
                DTItens.Columns("PedidoNr"), DTItens.Columns("Item")}
            For Each Col As DataColumn In DTItens.Columns
                Col.AllowDBNull = True
                Col.ReadOnly = False
            Next
        Else
            For Each row As DataRow In dtPedido.Rows
                DTItens.ImportRow(row)
            Next
        End If
        ' Totals and the fiscal message are computed from this order's rows before the temporary
        ' table is emptied.
        CalcTotalRowPedido(rowPedido)
        GetmsgFiscal(rowPedido, dtPedido)
        dtPedido.Clear()
        Return 1
    End Function

    ''' <summary>
    ''' Groups product rows on ten key columns. The first row of each key adds a group row whose
    ''' non-summed values come from that row, with Codigo and Produto set to the line. The CampoSoma
    ''' columns are summed over every matching row, and later rows with the same key are skipped by
    ''' Find.
    ''' </summary>
    Private Function AgrupaLinha(dtProdutos As DataTable) As DataTable
        Dim dtGroup As New DataTable
        For Each Col As DataColumn In dtProdutos.Columns
            dtGroup.Columns.Add(Col.ColumnName, Col.DataType)
        Next
        dtGroup.PrimaryKey = {dtGroup.Columns("PedidoCliente"), dtGroup.Columns("LinhaNrx"),
                              dtGroup.Columns("PrecoVendido"), dtGroup.Columns("CFOP"),
                              dtGroup.Columns("CSTIPI"), dtGroup.Columns("CSTICMS"),
                              dtGroup.Columns("CSTPIS"), dtGroup.Columns("CSTCOFINS"),
                              dtGroup.Columns("IPICodigo"), dtGroup.Columns("UReduzida")}
        Dim Pos As Integer = 0, Qtd As Integer = 0
        Dim CampoSoma() = {"Qtde", "vMercadoria", "BCIPI", "VIPI",
            "BCICMS", "VICMS", "BCICMSST", "VICMSST", "BCPIS", "VPIS", "BCCOFINS", "VCOFINS", "VIPICRED",
            "VICMSCRED", "VPISCRED", "VCOFINSCRED", "VIBPTAX", "VDIFALOrigem",
            "VDIFALDestino", "VFCP", "VFCPST",
            "GPesoLiquido", "GPesoBruto", "vfFrete", "vfSeguro", "vfAcrescimos"}
        Dim MaxArr As Integer = CampoSoma.Length - 1
        For Each row As DataRow In dtProdutos.Rows
            Dim sbWhere As New StringBuilder("", 50)
            ' Single quotes are doubled for the Select filter literals, a null PedidoCliente
            ' compares as '', and CFOP is inserted unquoted as a number.
            sbWhere.Append("IsNull(PedidoCliente,'')='" & row("PedidoCliente").ToString.Replace("'", "''") & "' And ")
            sbWhere.Append("LinhaNrx='" & row("LinhaNrx").ToString.Replace("'", "''") & "' And ")
            sbWhere.Append("PrecoVendido=" & DBNumber(row("PrecoVendido")) & " And ")
            sbWhere.Append("CFOP=" & row("CFOP") & " And ")
            sbWhere.Append("CSTIPI='" & row("CSTIPI").ToString.Replace("'", "''") & "' And ")
            sbWhere.Append("CSTICMS='" & row("CSTICMS").ToString.Replace("'", "''") & "' And ")
            sbWhere.Append("CSTPIS='" & row("CSTPIS").ToString.Replace("'", "''") & "' And ")
            sbWhere.Append("CSTCOFINS='" & row("CSTCOFINS").ToString.Replace("'", "''") & "' And ")
            sbWhere.Append("IPICodigo='" & row("IPICodigo").ToString.Replace("'", "''") & "' And ")
            sbWhere.Append("UReduzida='" & row("UReduzida").ToString.Replace("'", "''") & "'")
            Dim nrows As DataRow() = dtProdutos.Select(sbWhere.ToString())
            If nrows Is Nothing OrElse nrows.Count <= 0 Then
                Continue For
            End If
            ' PedidoCliente is searched as text because the group row stores it through ToString
            ' below, so null and empty values share a group.
            Dim rowx = dtGroup.Rows.Find({row("PedidoCliente").ToString,
                                          row("LinhaNrx"), row("PrecoVendido"),
                                          row("CFOP"), row("CSTIPI"), row("CSTICMS"),
                                          row("CSTPIS"), row("CSTCOFINS"), row("IPICodigo"), row("UReduzida")})
            If rowx Is Nothing Then
                dtGroup.Rows.Add(row.ItemArray)
                Pos = dtGroup.Rows.Count - 1
                dtGroup.Rows(Pos)("PedidoCliente") = row("PedidoCliente").ToString
                dtGroup.Rows(Pos)("Codigo") = row("LinhaNrx")
                dtGroup.Rows(Pos)("Produto") = row("Linha")
                ' ItemArray copied the first row's amounts, so they are zeroed before summing.
                ' Otherwise that row would count twice: rows with Qtde 2 and 3 give 5 only after
                ' zeroing.
                For I As Integer = 0 To MaxArr
                    dtGroup.Rows(Pos).Item(CampoSoma(I)) = 0
                Next
                For Each rowCalc In nrows
                    For I As Integer = 0 To MaxArr
                        dtGroup.Rows(Pos).Item(CampoSoma(I)) += rowCalc.Item(CampoSoma(I))
                    Next
                Next
            End If
        Next
        dtGroup.AcceptChanges()
        ' Only the DefaultView is sorted; the Rows collection keeps the order in which groups were
        ' added.
        dtGroup.DefaultView.Sort = "PedidoCliente,LinhaNrx,PrecoVendido,CFOP,IPICodigo ASC"
        Return dtGroup
    End Function

End Class
