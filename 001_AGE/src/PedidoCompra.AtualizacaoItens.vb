' Refreshes purchase-order item rows from database queries and keeps the grid, the item table and
' the order totals in step. Item data lives in dtItens and is copied into FGrade, where item rows
' sit below row 0, from which CalcValorPedido reads the summed values. RefreshItens reloads every
' item and RefreshGradeItem reloads one row. Both take a SQL text and its parameter spec from XML
' in a column header's Tag, copy the first result row into the item, run the tax check, and mark
' failures with ColorStop and a tooltip. The tax check hands its message back through the shared
' AGEDeclares.Mula.var, which is cleared after each use. The remaining members check dates and
' discounts, set group and destination, and compute the fiscal total.
Imports AGE.EComercial
Imports MeGrid
Imports System.Data.SqlClient

Partial Public Class PedidoCompra
    Inherits Form


    ''' <summary>
    ''' Reloads every item of the order from the product query, with nGrupo selecting which columns
    ''' are protected and whether the price table filter applies. If no item fails the tax check,
    ''' all items are recalculated. The totals row and the order value are refreshed in either case.
    ''' </summary>
    Private Sub RefreshItens(ByVal nGrupo As String)
        Dim nControl = 0

        ' Each test exits when its condition holds: the event is not ready, there are no events,
        ' or there are no items.
        If Not GetEventoPronto() Then Exit Sub
        If dtEventos.Rows.Count = 0 Then Exit Sub
        If dtItens.Rows.Count = 0 Then Exit Sub
        ' The wait cursor is set only after the early exits, so those exits leave the cursor
        ' unchanged.
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor

        Dim rRefresh As Boolean = False
        With FGrade
            .ClearSelection()
            ' The header Tag of the Codigo column must hold XML with a Geti element whose query
            ' and number attributes locate the stored query. Element 0 of the result is the SQL
            ' text and element 1 is the parameter spec.
            Dim xRoot = Xml.Linq.XElement.Parse(.Columns("Codigo").HeaderCell.Tag.ToString).Element("Geti")
            Dim myQuery() As String = DBSQL.Funcs.GetQuery(Name,
                                                      xRoot.@query,
                                                      xRoot.@number)
            If myQuery(0) = "" Then Exit Sub
            ' The columns returned here keep the item's own values. They are written over the
            ' query result before it is copied back, so the query cannot change them.
            Dim xCols = OGrid.Funcs.SelectCols(FGrade,
                                               "notify",
                                               nGrupo,
                                               ".x.")
            Dim xParamento() = {Me.Controls("MovimentoNr").Text,
                                Me.Controls("Operacao").Text,
                                Me.Controls("Uso").Text}
            Dim LDT As New List(Of DataRow)
            ' Parameters named in the query spec are resolved against the first remitter row and
            ' the first acquirer row, so both tables need at least one row.
            LDT.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
            For Each drItem As DataRow In dtItens.Rows
                ' Grid rows are offset by one from dtItens. Item 0 is grid row 1, because row 0 is
                ' not an item.
                Dim nRowItem As Integer = dtItens.Rows.IndexOf(drItem) + 1
                .Rows(nRowItem).Selected = True
                .Rows(nRowItem).Cells("Codigo").ToolTipText = ""
                ' The colour is reset to row 0's colour so that a warning from an earlier refresh
                ' does not remain when the item now passes.
                .Rows(nRowItem).Cells("Codigo").Style.ForeColor = .Rows(0).Cells("Codigo").Style.ForeColor
                Dim xxWhere As String = " Where PD.Codigo=@PDCodigo And PE.HCompra=1 and PE.Suspenso=0"
                ' nGrupo is a String, so VB converts it for the numeric comparison with 4. The
                ' price table number passes through Aplicacao.DBNumber before it is concatenated
                ' into the filter.
                If nGrupo = 4 And Me.Controls("TabelaPrecoNr").Text <> "" Then
                    xxWhere &= " And TI.TabelaPrecoNr=" & Aplicacao.DBNumber(Me.Controls("TabelaPrecoNr").Text)
                End If
                Dim myCommand As String = myQuery(0)
                ' The query text carries an @xWhere placeholder that is replaced textually. The
                ' filter keeps only products that are purchasable and not suspended, matched on
                ' @PDCodigo.
                myCommand = Replace(myCommand, "@xWhere", xxWhere)
                Me.Controls("xWhere").Text = ""

                Dim dtD As New DataTable
                Dim ListParameters As New List(Of SqlParameter)
                ListParameters = StringDataRowParameters(myQuery(1), LDT)
                ListParameters.Add(New SqlParameter("@PDCodigo", CStr(.Rows(nRowItem).Cells("codigo").FormattedValue & "")))
                DBSQL.Funcs.ClipDeclare(ListParameters)
                Using sqlAdapter As New SqlClient.SqlDataAdapter(myCommand, ETL.Global.SQLConnect)
                    sqlAdapter.SelectCommand.Parameters.AddRange(ListParameters.ToArray)
                    sqlAdapter.Fill(dtD)
                End Using

                If Not (dtD Is Nothing) Then
                    If dtD.Rows.Count > 0 Then
                        For Each colD As DataGridViewColumn In xCols
                            ' The protected columns go into the first result row before the
                            ' copy-back below. The loop at 65 then writes the item's own values
                            ' back unchanged.
                            dtD.Rows(0)(colD.Name) = drItem(colD.Name)
                        Next
                        ' Only columns that also exist in dtItens are copied. Extra query columns
                        ' are ignored, and item columns that are missing from the result keep
                        ' their values.
                        For Each colD As DataColumn In dtD.Columns
                            If dtItens.Columns.Contains(colD.ColumnName) Then
                                drItem(colD.ColumnName) = dtD.Rows(0)(colD.ColumnName)
                            End If
                        Next
                        ' AcceptChanges marks the refreshed row as unmodified.
                        drItem.AcceptChanges()
                        If Not Fiscal.TributacaoItemValida(drItem, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then
                            ' When the failure reason is only "cfop", it is replaced with the
                            ' detailed CFOP explanation before it is shown as the tooltip.
                            If AGEDeclares.Mula.var.ToLower = "cfop" Then AGEDeclares.Mula.var = Fiscal.DetalhaCFOP(xParamento, drItem, dtRemet.Rows(0), dtAdqui.Rows(0))
                            .Rows(nRowItem).Cells("Codigo").ToolTipText = AGEDeclares.Mula.var
                            .Rows(nRowItem).Cells("Codigo").Style.ForeColor = ColorStop
                            ' Any failing item sets rRefresh, and that suppresses RecalItens after
                            ' the loop.
                            rRefresh = True
                        End If
                        AGEDeclares.Mula.var = ""
                    Else
                        .Rows(nRowItem).Cells("Codigo").ToolTipText = "Não encontrado"
                        .Rows(nRowItem).Cells("Codigo").Style.ForeColor = ColorStop
                    End If
                    ' Every grid column name must exist in dtItens, because the whole visible row
                    ' is rewritten from the item row. This also happens when the product was not
                    ' found.
                    For Each Col As DataGridViewColumn In .Columns
                        .Rows(nRowItem).Cells(Col.Name).Value = drItem(Col.Name)
                    Next
                Else
                    .Rows(nRowItem).Cells("Codigo").Style.ForeColor = ColorStop
                End If
                .Rows(nRowItem).Selected = False
                nRowItem += 1
            Next
        End With
        If Not rRefresh Then RecalItens()
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        CalcValorPedido()
        AGEDeclares.Mula.var = ""
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Refreshes one grid row from the operation query after its product, operation, use or IPI
    ''' code has changed. It returns False only when no query is configured. Every other path
    ''' returns True, including a failed tax check.
    ''' </summary>
    Private Function RefreshGradeItem(ByVal nRow As Integer) As Boolean
        Dim bLoop As Boolean = True
        With FGrade
            .ClearSelection()
            ' The query definition comes from the Get element in the OperacaoNr header Tag, not
            ' from the Codigo column that RefreshItens uses.
            Dim xRoot = Xml.Linq.XElement.Parse(.Columns("OperacaoNr").HeaderCell.Tag.ToString).Element("Get")
            Dim myQuery() As String = DBSQL.Funcs.GetQuery(Name, xRoot.@query,
                                                     xRoot.@number)
            If myQuery(0) = "" Then Return False
            Dim xParamento() = {Me.Controls("MovimentoNr").Text,
                                Me.Controls("Operacao").Text,
                                Me.Controls("Uso").Text}
            Dim LDT As New List(Of DataRow)
            LDT.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
            .Rows(nRow).Selected = True
            .Rows(nRow).Cells("Codigo").ToolTipText = ""
            .Rows(nRow).Cells("Codigo").Style.ForeColor = .RowsDefaultCellStyle.ForeColor
            Dim dtD As New DataTable
            Dim ListParameters As New List(Of SqlParameter)
            ListParameters = StringDataRowParameters(myQuery(1), LDT)
            ' EditedFormattedValue is used so that a value still being typed in the cell counts.
            ' CDec fails if any of these three cells is empty or not numeric.
            ListParameters.Add(New SqlParameter("@ProdutoNr", CDec(FGrade.Rows(nRow).Cells("ProdutoNr").EditedFormattedValue)))
            ListParameters.Add(New SqlParameter("@OperacaoNr", CDec(FGrade.Rows(nRow).Cells("OperacaoNr").EditedFormattedValue)))
            ListParameters.Add(New SqlParameter("@UsoNr", CDec(FGrade.Rows(nRow).Cells("UsoNr").EditedFormattedValue)))
            ListParameters.Add(New SqlParameter("@IPICodigo", FGrade.Rows(nRow).Cells("IPICodigo").FormattedValue))
            Using sqlAdapter As New SqlClient.SqlDataAdapter(myQuery(0), ETL.Global.SQLConnect)
                sqlAdapter.SelectCommand.Parameters.AddRange(ListParameters.ToArray)
                sqlAdapter.Fill(dtD)
            End Using
            ' The grid row is mapped back to dtItens by subtracting nRowItens, the grid index of
            ' the first item row.
            Dim drItemRefresh As DataRow = dtItens.Rows.Item(nRow - nRowItens)
            If Not (dtD Is Nothing) Then
                If dtD.Rows.Count > 0 Then
                    For Each colD As DataColumn In dtD.Columns
                        If dtItens.Columns.Contains(colD.ColumnName) Then
                            drItemRefresh(colD.ColumnName) = dtD.Rows(0)(colD.ColumnName)
                        End If
                    Next
                    drItemRefresh.AcceptChanges()
                    If Not Fiscal.TributacaoItemValida(drItemRefresh, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then
                        If AGEDeclares.Mula.var.ToLower = "cfop" Then AGEDeclares.Mula.var = Fiscal.DetalhaCFOP(xParamento, drItemRefresh, dtRemet.Rows(0), dtAdqui.Rows(0))
                        .Rows(nRow).Cells("Codigo").ToolTipText = AGEDeclares.Mula.var
                        AGEDeclares.Mula.var = ""
                        .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorStop
                        For Each Col As DataGridViewColumn In .Columns
                            .Rows(nRow).Cells(Col.Name).Value = drItemRefresh(Col.Name)
                        Next
                        ' On a tax failure the row is shown with its refreshed values, but the
                        ' CDCFOP cell is cleared, and the row is left selected because of the
                        ' early return.
                        .Rows(nRow).Cells("CDCFOP").Value = Nothing
                        Return bLoop
                    Else
                        For Each col As DataGridViewColumn In .Columns
                            .Rows(nRow).Cells(col.Name).Value = drItemRefresh(col.Name)
                        Next
                        ' Only a row that passes the tax check is recalculated.
                        RecalLinha(FGrade.Rows(nRow), 0)
                    End If
                Else
                    .Rows(nRow).Cells("Codigo").ToolTipText = "CFOP Não encontrado."
                    .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorStop
                End If
                .Rows(nRow).Selected = False
            Else
                .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorStop
            End If
        End With
        Return bLoop
    End Function

    ''' <summary>
    ''' Counts the payable titles with no RecebidoEm for the remitter's ColaboradorNr, and shows the
    ''' lkColaborador control when any exist. The count is returned as a Boolean, so any nonzero
    ''' count gives True.
    ''' </summary>
    Private Function VDPagadoria() As Boolean
        Dim nControl As Integer = AUTIOSQL.EXECSQL("SELECT count(*) Titulos From " & _
                                              "PGTitulos RT," & _
                                              "Pagar RC " & _
                                              "where " & _
                                              "RC.PagarNr=RT.PagarNr And " & _
                                              "RT.RecebidoEm Is Null " & _
                                              "And RC.ColaboradorNr=" & dtRemet.Rows(0)("ColaboradorNr"), Nothing, "0")
        Try
            If nControl <> 0 Then
                Me.Controls("lkColaborador").Enabled = True
                Me.Controls("lkColaborador").Visible = True
            Else
                Me.Controls("lkColaborador").Visible = False
            End If
        Catch ex As Exception
            ex = Nothing
            Me.Controls("lkColaborador").Visible = False
        End Try
        Return nControl
    End Function

    Private Function PreSerie(sender As TextBox) As Boolean
        ' The sender argument is ignored. The check always runs on the Serie control.
        Return Pedidos.Preserie(Me.Controls("Serie"), "PedidoCompra")
    End Function

    Private Sub VDLeadTime(ByVal dgrv As DataGridViewRow, ByVal dr As DataRow)
        ' Colour and tooltip are reset first, so a warning clears once the dates satisfy the lead
        ' time.
        Dim dgrc = dgrv.Cells("Produto")
        dgrc.Style.ForeColor = ColorFollow
        dgrc.ToolTipText = ""
        If Me.Controls("EmitidoEm").Text <> "" And
            Me.Controls("PrevisaoEntrega").Text <> "" And
            Not (dgrv.Cells("ProdutoNr").FormattedValue = "") Then
            ' Days are counted inclusively: issued on day 1 with delivery on day 5 gives 4 + 1 = 5
            ' days. A 7-day lead time is then flagged, and the best forecast shown is issue date +
            ' 6, which is day 7.
            If DateDiff("d", CDate(Me.Controls("EmitidoEm").Text), CDate(Me.Controls("PrevisaoEntrega").Text)) + 1 < dr("TempoReposicao") Then
                dgrc.Style.ForeColor = ColorStop
                dgrc.ToolTipText = "Data Pedido: " & Me.Controls("EmitidoEm").Text &
                    vbCr & "Lead Time: " & dr("TempoReposicao") & " dia(s)" & vbCr &
                    "Melhor Previsão: " & (DateAdd(DateInterval.Day, dr("TempoReposicao") - 1, CDate(Me.Controls("EmitidoEm").Text)).ToShortDateString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks that a manufacturing date does not fall after the row's validity date. An empty date
    ''' on either side passes. For example, a manufacturing date of the 10th against a validity date
    ''' of the 9th fails, and the 9th against the 9th passes.
    ''' </summary>
    Private Function PosdFab(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        Dim Result As Boolean = True
        With sender
            If .Text = "" Then Return Result
            If Not (dgr.Cells("dVal").FormattedValue = "") Then
                Result = CDate(.Text) <= CDate(dgr.Cells("dVal").FormattedValue)
            End If
        End With
        Return Result
    End Function

    ''' <summary>
    ''' The mirror check of PosdFab: a validity date must not come before the row's manufacturing
    ''' date. An empty value on either side passes.
    ''' </summary>
    Private Function PosdVal(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        Dim Result As Boolean = True
        With sender
            If .Text = "" Then Return Result
            If Not (dgr.Cells("dFab").FormattedValue = "") Then
                Result = CDate(.Text) >= CDate(dgr.Cells("dFab").FormattedValue)
            End If
        End With
        Return Result
    End Function
    ''' <summary>
    ''' The group and destination depend on the movement tag and on the country and state of both
    ''' parties. Until both party tables have a row, both fields fall back to 0.
    ''' </summary>
    Private Sub SetGrupo()
        If dtAdqui.Rows.Count > 0 And dtRemet.Rows.Count > 0 Then
            clsGrupo.SETGrupo(OForm.XETag.Text(Me.Controls("MovimentoNr")), dtAdqui.Rows(0)("Paisa"), dtRemet.Rows(0)("Paisr"), dtAdqui.Rows(0)("UFA"), dtRemet.Rows(0)("UFR"))
            Me.Controls("Grupo").Text = clsGrupo.Grupo
            Me.Controls("Destino").Text = clsGrupo.Destino
        Else
            Me.Controls("Grupo").Text = "0"
            Me.Controls("Destino").Text = 0
        End If
    End Sub

    ''' <summary>
    ''' SumMercadoria runs first so that the totals in grid row 0 are current before they are read.
    ''' </summary>
    Private Sub CalcValorPedido()
        SumMercadoria()
        Dim nFrete As Decimal = OForm.Funcs.CtrlValue(Me.Controls("Frete"))
        Dim nSeguro As Decimal = OForm.Funcs.CtrlValue(Me.Controls("Seguro"))
        Dim nAcres As Decimal = OForm.Funcs.CtrlValue(Me.Controls("Acrescimos"))
        Dim nDescNC As Decimal = OForm.Funcs.CtrlValue(Me.Controls("DescontoNC"))
        If dtItens.Rows.Count > 0 Then
            With FGrade.Rows(0)
                Dim nIPI As Double = OForm.Funcs.CellValue(.Cells("vIpi"))
                Dim nICMSST As Double = OForm.Funcs.CellValue(.Cells("vicmsst"))
                Dim nFCPST As Double = OForm.Funcs.CellValue(.Cells("VFCPST"))
                Dim nMercadoria As Double = OForm.Funcs.CellValue(.Cells("vMercadoria"))

                ' The general unconditional discount is a percentage of the goods value only. For
                ' example, goods of 1000 with a 5% discount give 50. With freight 20, IPI 30 and
                ' nothing else, VFiscal is 1000 - 50 + 20 + 30 = 1000.
                Dim vComDescNC As Decimal = nMercadoria * nDescNC / 100
                Me.Controls("VDescontoNC").Text = FormatNumber(vComDescNC, AGEDeclares.curDec.Total, , TriState.False, )
                Me.Controls("VFiscal").Text = FormatNumber(nMercadoria - vComDescNC + nFrete + nSeguro + nAcres + nIPI + nICMSST + nFCPST, AGEDeclares.curDec.Total, , TriState.False, )
                TTipForm.SetToolTip(Me.Controls("VFiscal"), "Mercadoria: " & FormatNumber(nMercadoria, AGEDeclares.curDec.Total, , TriState.False, ) & vbCr &
                                    "(-) Desconto Incondicional Geral: " & FormatNumber(vComDescNC, AGEDeclares.curDec.Total, , TriState.False, ) & vbCr &
                                    "(+) Frete: " & FormatNumber(nFrete, AGEDeclares.curDec.Total, , TriState.False, ) & vbCr &
                                    "(+) Seguro: " & FormatNumber(nSeguro, AGEDeclares.curDec.Total, , TriState.False, ) & vbCr &
                                    "(+) Despesas Acessórias: " & FormatNumber(nAcres, AGEDeclares.curDec.Total, , TriState.False, ) & vbCr &
                                    "(+) IPI: " & FormatNumber(nIPI, AGEDeclares.curDec.Total, , TriState.False, ) & vbCr &
                                    "(+) ICMS-ST: " & FormatNumber(nICMSST, AGEDeclares.curDec.Total, , TriState.False, ) & vbCr &
                                    "(+) FCP-ST: " & FormatNumber(nFCPST, AGEDeclares.curDec.Total, , TriState.False, ))
            End With
        Else
            ' Without items, the fiscal value is only freight plus insurance plus accessory
            ' expenses, and the discount shown is zero.
            Me.Controls("VDescontoNC").Text = FormatNumber(0.0, AGEDeclares.curDec.Total, , TriState.False, )
            Me.Controls("VFiscal").Text = FormatNumber(nFrete + nSeguro + nAcres, AGEDeclares.curDec.Total, , TriState.False, )
            TTipForm.SetToolTip(Me.Controls("VFiscal"), "Mercadoria: 0,00" & vbCr &
                                "(+) Frete: " & FormatNumber(nFrete, AGEDeclares.curDec.Total, , TriState.False, ) & vbCr &
                                "(+) Seguro: " & FormatNumber(nSeguro, AGEDeclares.curDec.Total, , TriState.False, ) & vbCr &
                                "(+) Despesas Acessórias: " & FormatNumber(nAcres, AGEDeclares.curDec.Total, , TriState.False, ))
        End If
    End Sub

    ''' <summary>
    ''' The field must first pass VDGradeCodigo. After that it must be below 100, so 99.99 is
    ''' accepted and 100 is rejected with a notice. The order value is recomputed only on
    ''' acceptance.
    ''' </summary>
    Private Function CalcDescontoNC(ByVal sender As TextBox) As Boolean
        Dim Result As Boolean = VDGradeCodigo(sender)
        If Result Then
            If CDec(sender.Text) < 100 Then
                CalcValorPedido()
            Else
                ShowNoticia(sender, "Desconto deve ser inferior a 100%")
                Result = False
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Copies a data row into a grid row in column display order, skipping columns whose notify
    ''' attribute contains ".nur.". Every other grid column must have a same-named column in dr.
    ''' </summary>
    Private Sub UpRow(dr As DataRow, dgr As DataGridViewRow)
        Dim tCols = From Col As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn).ToList
                   Where Not OGrid.XECol.Attribute(Col, "notify").Contains(".nur.")
                   Order By Col.DisplayIndex
                   Select Col

        For Each Col As DataGridViewColumn In tCols
            dgr.Cells(Col.Name).Value = dr(Col.Name)
        Next
    End Sub
End Class
