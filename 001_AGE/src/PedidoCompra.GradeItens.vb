' Handles the item grid of a purchase order. GetCodigo looks up a typed product code with a
' configured query and runs the row through CalcRowItem, which uses CalcLinha and CalcDesconto. It
' then stores the row in dtItens, copies it to the FGrade row and refreshes totals, freight
' apportionment and the order value. Item grid row N maps to dtItens row N-1, because row 0 of
' FGrade is frozen by ResetGrade. The Release functions return True when any of their conditions
' holds, and share ReleaseGrade's checks. ClearPedido and CancelInput rebuild the form and grid
' through ResetGrade, InitPadroes and the form's default loaders.
Partial Public Class PedidoCompra
    Inherits Form

    Private Function GetCodigo(ByVal sender As Control, dgr As DataGridViewRow) As Boolean
        Dim Retorno As Boolean = False

        ' The sender's Tag holds XML whose Geti element names the query and its number; GetQuery
        ' returns the SQL text in slot 0 and a parameter list in slot 1.
        Dim xTagBox As Xml.Linq.XElement = New Xml.Linq.XElement(Xml.Linq.XElement.Parse(sender.Tag.ToString))
        Dim xTag As Xml.Linq.XElement = New Xml.Linq.XElement(xTagBox.Element("Geti"))
        Dim qryCodigo() As String = DBSQL.Funcs.GetQuery(Me.Name, xTag.@query, xTag.@number)

        ' An empty query text means nothing is configured for this code field, so the lookup fails
        ' without touching the grid.
        If qryCodigo(0) = "" Then Return False
        ' Single quotes in the typed code are doubled so the code stays a single SQL string
        ' literal.
        Dim SQLWhere As String = " Where PD.Codigo='" & sender.Text.Replace("'", "''") & "' And PE.HCompra=1 and PE.Suspenso=0"

        Dim Table = "TabelaPrecoNr"
        ' The price-table filter is added only when a table is chosen and it is not "-1".
        If (Me.Controls(Table).Text <> "") And (Me.Controls(Table).Text <> "-1") Then SQLWhere += " And TI." & Table & "=" & DBNumber(Me.Controls(Table).Text)
        ' The query text carries the placeholder @xWhere, which is replaced by the built filter.
        qryCodigo(0) = Replace(qryCodigo(0), "@xWhere", SQLWhere)
        Controls("xWhere").Text = ""

        Dim dRows As New List(Of DataRow)
        Dim pms As New List(Of SqlClient.SqlParameter)
        ' Query parameters are filled from the first row of dtRemet and the first row of dtAdqui,
        ' so both tables must already hold a row here.
        dRows.AddRange(New DataRow() {dtRemet.Rows(0), dtAdqui.Rows(0)})
        pms = StringDataRowParameters(qryCodigo(1), dRows)

        Dim dtCodigo As DataTable = New DataTable
        Using AdpCodigo As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(qryCodigo(0), ETL.Global.SQLConnect)
            AdpCodigo.SelectCommand.Parameters.AddRange(pms.ToArray)
            AdpCodigo.Fill(dtCodigo)
        End Using
        Dim xRow = 0, grdRow = dgr.Index

        Retorno = (Not dtCodigo Is Nothing) AndAlso dtCodigo.Rows.Count > 0
        If Retorno = True Then
            ' Both quantity and sale price must be above zero. And evaluates both sides, so a null
            ' in either column fails here, not later.
            Dim CalcItem As Boolean = ((dtCodigo.Rows(0).Item("Qtde") > 0) And (dtCodigo.Rows(0).Item("PrecoVenda") > 0))
            If CalcItem = True Then
                ' Prices are rounded to the unit-price decimals before tax and discount math, so
                ' later totals start from the displayed values.
                dtCodigo.Rows(0).Item("PrecoVenda") = Decimal.Round(dtCodigo.Rows(0).Item("PrecoVenda"), curDec.Unitario)
                dtCodigo.Rows(0).Item("PrecoVendido") = Decimal.Round(dtCodigo.Rows(0).Item("PrecoVendido"), curDec.Unitario)
                Retorno = CalcRowItem(dtCodigo.Rows(0), dgr)
                If Retorno = True Then
                    If dtItens.Columns.Count = 0 Then
                        dtItens = dtCodigo.Copy
                    Else
                        ' Grid row 3 maps to data row 2. If dtItens holds 2 rows, 2 <= 2 is true
                        ' and the result is appended as index 2. Otherwise the existing row 2 is
                        ' overwritten column by column, and only columns that both tables share
                        ' are copied.
                        If dtItens.Rows.Count <= grdRow - 1 Then
                            dtItens.ImportRow(dtCodigo.Rows(0))
                        Else
                            For Each dc As DataColumn In dtCodigo.Columns
                                If dtItens.Columns.Contains(dc.ColumnName) Then dtItens.Rows(grdRow - 1).Item(dc.ColumnName) = dtCodigo.Rows(0).Item(dc.ColumnName)
                            Next
                        End If
                    End If
                    ' Every grid column name must exist in the query result, because DataRow.Item
                    ' by name throws for an unknown column.
                    For Each gc As DataGridViewColumn In dgr.DataGridView.Columns
                        dgr.Cells(gc.Name).Value = dtCodigo.Rows(0).Item(gc.Name)
                    Next
                    ' Totals are summed into the grid's summary row (nRowItens - 1). When
                    ' RatearFrete reports apportioned freight, every item is recalculated and the
                    ' totals are summed again.
                    OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                    If RatearFrete(0) = True Then
                        RecalItens()
                        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                    End If
                    CalcValorPedido()
                Else
                    ' When the tax check fails, CalcRowItem has put its message in the Codigo
                    ' tooltip; the message moves into the sender's Tag msg attribute, and the
                    ' cell's tooltip and colour are reset.
                    xTagBox.SetAttributeValue("msg", dgr.Cells("Codigo").ToolTipText)
                    sender.Tag = xTagBox.ToString
                    dgr.Cells("Codigo").ToolTipText = ""
                    dgr.Cells("Codigo").Style.ForeColor = dgr.DefaultCellStyle.ForeColor
                End If
                dtCodigo.Clear()
                dtCodigo = Nothing
            Else
                xTagBox.SetAttributeValue("msg", "Não é possivel inserir produto com Preço de Compra R$ 0,00.")
                sender.Tag = xTagBox.ToString
                Retorno = False
            End If
        End If

        Return Retorno
    End Function

    Private Function CalcRowItem(dri As DataRow, dgr As DataGridViewRow) As Boolean
        Dim Retorno As Boolean = True
        dgr.Selected = True
        'Vérifica se o CFOP esta ok com a tributação correta
        'Essa tributação depende de realmente qual operação sera efetuada.
        Mula.Var = ""
        ' Mula.Var acts as a shared message channel: the Fiscal calls write their messages into
        ' it. It is cleared before the check and again after it, so no old message leaks into a
        ' later row.
        If Not Fiscal.TributacaoItemValida(dri, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then
            ' A bare "cfop" message is replaced by a detailed one built from the movement,
            ' operation and use fields.
            If Mula.Var.ToLower = "cfop" Then
                Dim CFOPParam() As String = {Controls("MovimentoNr").Text, Controls("Operacao").Text, Controls("Uso").Text}
                Mula.Var = Fiscal.DetalhaCFOP(CFOPParam, dri, dtRemet.Rows(0), dtAdqui.Rows(0))
            End If
            dgr.Cells("Codigo").ToolTipText = Mula.Var
            ' A ColorStop Codigo cell makes ReleaseGrade return True for the whole grid until the
            ' colour is cleared.
            dgr.Cells("Codigo").Style.ForeColor = ColorStop

            ' The discount is still computed on an invalid row so its discount columns stay
            ' consistent, but the row is reported as failed.
            CalcDesconto(dri, dgr)
            Retorno = False
        Else
            ' PrecoVendidoValida may leave a warning in Mula.Var; it is shown on the discount cell
            ' but does not fail the row.
            Fiscal.PrecoVendidoValida(dri, dtAdqui.Rows(0), dtEventos.Rows(0), dri.Item("PrecoVendido"), "Qtde", Convert.ToInt32(clsPerson.VMC), 0, False)
            If Mula.Var <> "" Then
                dgr.Cells("ADesconto").ToolTipText = Mula.Var
                Mula.Var = ""
                dgr.Cells("ADesconto").Style.ForeColor = ColorStop
            End If
            CalcLinha(dri, dgr, 0)
        End If
        Mula.Var = ""
        ' The lead time is computed only when the MovimentoNr tag text is "0".
        If OForm.XETag.Text(Controls("MovimentoNr")) = "0" Then VDLeadTime(dgr, dri)
        dgr.Selected = False
        Return Retorno
    End Function

    Private Sub RecalLinha(ByVal dgr As DataGridViewRow, Optional ZeraSaldo As Integer = 0)
        ' The row's pending changes are accepted before recalculation, so the edit becomes the new
        ' baseline.
        Dim dr As DataRow = dtItens.Rows(dgr.Index - 1)
        dr.AcceptChanges()
        CalcLinha(dr, dgr, 0)
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        If RatearFrete(0) = True Then
            RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        End If
        CalcValorPedido()
    End Sub

    Private Sub CalcLinha(ByVal dri As DataRow, ByVal dgr As DataGridViewRow, ByVal vRateio As Decimal)
        ' Volume counts whole packages, rounded up: a QtdeEmb of 2.3 gives 3.
        dri.Item("Volume") = Math.Ceiling(dri.Item("QtdeEmb"))
        ' Freight is computed before taxes, then the discount, and only then is the row pushed to
        ' the grid with UpRow; TributacaoItem may depend on the freight values.
        Fiscal.FreteItem(dri, dtEventos.Rows(0), dgr.DataGridView.Columns(ColQtde).Name)
        Fiscal.TributacaoItem(dri, dtRemet.Rows(0), dtAdqui.Rows(0), dgr.DataGridView.Columns(ColQtde).Name, vRateio, Controls("DIFALDestino").Text)
        CalcDesconto(dri, dgr)
        UpRow(dri, dgr)
        dri.AcceptChanges()
    End Sub

    Private Sub SumMercadoria()
        Dim grdRow As Integer = nRowItens - 1
        ' Only rows whose IndTot flag is true count toward the merchandise total in the summary
        ' row.
        Dim nValor = dtItens.AsEnumerable.Where(Function(dr) Convert.ToBoolean(dr.Item("IndTot"))).Sum(Function(dr) Convert.ToDecimal(dr.Item("VMercadoria")))
        FGrade.Rows(grdRow).Cells("VMercadoria").Value = nValor
    End Sub

    Private Sub RecalItens()
        ' The grid index starts at nRowItens and advances once per dtItens row, so rows are
        ' written back in table order.
        Dim grdRow As Integer = nRowItens
        ' Without an event row there are no freight rules to apply, so nothing is recalculated.
        If dtEventos.Rows.Count = 0 Then Exit Sub
        For Each dr As DataRow In dtItens.Rows
            ' The apportioned amount is freight, insurance and surcharges, rounded away from zero.
            ' For example, 1.005 at two decimals gives 1.01.
            Dim ValorRateio As Decimal = Decimal.Round(CDec(dr.Item("vffrete") + dr.Item("vfseguro") + dr.Item("vfacrescimos")), EDec.Total, MidpointRounding.AwayFromZero)
            Fiscal.FreteItem(dr, dtEventos.Rows(0), "Qtde")
            Fiscal.TributacaoItem(dr, dtRemet.Rows(0), dtAdqui.Rows(0), "Qtde", ValorRateio, clsPerson.DIFALDestino)
            dtrowTodgrow(dr, FGrade.Rows(grdRow))
            grdRow += 1
        Next
        dtItens.AcceptChanges()
    End Sub
    Private Sub CalcDesconto(dr As DataRow, dgr As DataGridViewRow)
        ' The unit discount is list price minus sold price, floored at zero. With PrecoVenda 10,
        ' PrecoVendido 8, ADescontoNC 5 and Qtde 3: VPrc is 2, VPrcNC is 0.4, and tDesconto is (2
        ' + 0.4) * 3 = 7.2.
        Dim VPrc As Decimal = dr("PrecoVenda") - dr("PrecoVendido")
        Dim VPrcNC As Decimal = (dr("ADescontoNC") * dr("PrecoVendido")) / 100
        If VPrc < 0 Then
            VPrc = 0
        End If
        dr("VDesconto") = Decimal.Round(VPrc, curDec.Desconto, MidpointRounding.AwayFromZero)
        dgr.Cells("VDesconto").Value = dr("VDesconto")
        dr("VDescontoNC") = Decimal.Round(VPrcNC, curDec.Desconto, MidpointRounding.AwayFromZero)
        dgr.Cells("VDescontoNC").Value = dr("VDescontoNC")
        dr("tDesconto") = Decimal.Round(CDec((VPrcNC + VPrc) * dr("Qtde")), curDec.Total, MidpointRounding.AwayFromZero)
        dgr.Cells("tDesconto").Value = dr("tDesconto")
    End Sub

    Private Function SetComps() As Boolean
        ' Both status fields are set before GetParametros runs.
        Controls("InStatus").Text = CreateInStatus()
        Controls("ChaveStatus").Text = StatusFaturado()

        GetParametros()

        Return True
    End Function

    ''' <summary>
    ''' Returns True as soon as any condition holds, and False only when none does.
    ''' </summary>
    Private Function ReleaseGrade(sender As DataGridViewRow) As Boolean
        Dim curCell As DataGridViewCell = sender.DataGridView.CurrentCell
        Dim rowData As Integer = curCell.RowIndex
        ' Each check stands alone, so their order only decides which one answers first.
        If Controls("dkEntrega").Visible Then Return True
        If rowData < 1 Then Return True
        ' A row after the second can be edited only when the row above it has a code, so items are
        ' entered without gaps.
        If (rowData > 1) And (sender.DataGridView.Rows(rowData - 1).Cells("Codigo").Value Is Nothing) Then Return True
        If clsPerson.PedidoSaldo = True Then Return True
        If Not GetEventoPronto() Then Return True
        ' The ComprovanteStatus tag value is formatted to three digits (5 becomes "005") and
        ' looked up in the CreateInStatus text.
        If CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Controls("ComprovanteStatus"))))) Then Return True
        If clsPerson.ModoInsert = 2 Then Return True
        If Not clsAcesso.Gravar = 1 Then Return True
        If ExistNoticia(False) Then Return True
        If Me.Controls("MovimentoNr").Text = "3" Then Return True
        ' Any Codigo cell flagged with ColorStop by CalcRowItem makes this return True.
        If DGFindColColor(sender.DataGridView, sender.DataGridView.Columns("Codigo").Index, ColorStop) IsNot Nothing Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Applies most of ReleaseGrade's conditions, but also needs a ProductNr on the current row and
    ''' tests MovimentoNr "2" instead of "3". It does not look for ColorStop cells.
    ''' </summary>
    Private Function ReleaseOpUso(sender As DataGridViewRow) As Boolean
        Dim curCell As DataGridViewCell = sender.DataGridView.CurrentCell
        Dim rowData As Integer = curCell.RowIndex
        If Controls("dkEntrega").Visible Then Return True
        If rowData < 1 Then Return True
        If (rowData > 1) And (sender.DataGridView.Rows(rowData - 1).Cells("Codigo").Value Is Nothing) Then Return True
        If FGrade.Rows(rowData).Cells("ProdutoNr").Value Is Nothing Then Return True
        If clsPerson.PedidoSaldo = True Then Return True
        If Not GetEventoPronto() Then Return True
        If CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Controls("ComprovanteStatus"))))) Then Return True
        If (clsPerson.ModoInsert = 2) Or (Me.Controls("MovimentoNr").Text = "2") Then Return True
        If Not clsAcesso.Gravar = 1 Then Return True
        If ExistNoticia(False) Then Return True
        Return False
    End Function
    Private Function ReleaseCodigo(sender As DataGridViewRow) As Boolean
        If ReleaseGrade(sender) Then Return True
        If clsPerson.ModoInsert = 1 Then Return True
        Dim xTags As Xml.Linq.XElement = New Xml.Linq.XElement(Xml.Linq.XElement.Parse(Me.Controls("brVisoes").Tag.ToString))
        ' Returns False only when the brVisoes tag attribute "tag" equals "cmdcomercial", ignoring
        ' case.
        Return xTags.Attribute("tag").Value.ToLower <> "cmdcomercial"
    End Function
    Private Function ReleaseProduto(sender As DataGridViewRow) As Boolean
        Dim xTags As Xml.Linq.XElement = New Xml.Linq.XElement(Xml.Linq.XElement.Parse(Me.Controls("brVisoes").Tag.ToString))
        If ReleaseGrade(sender) Then Return True
        If clsPerson.ModoInsert = 1 Then Return True
        If xTags.Attribute("tag").Value.ToLower <> "cmdcomercial" Then Return True
        ' A row whose EditaDescr is 1 returns False at this point. Otherwise the result is True
        ' whenever Codigo has text; Not applies to the whole comparison.
        If sender.Cells("EditaDescr").Value = 1 Then Return False
        Return Not sender.Cells("Codigo").FormattedValue = ""
    End Function
    Private Function ReleaseCells(sender As DataGridViewRow) As Boolean
        If ReleaseGrade(sender) Then Return True
        If clsPerson.ModoInsert = 1 Then Return True
        Return sender.Cells("ProdutoNr").Value Is Nothing
    End Function
    Private Function ReleaseQtde(sender As DataGridViewRow) As Boolean
        ' Insert mode 1 returns False before ReleaseGrade is consulted, so none of its conditions
        ' apply here.
        If clsPerson.ModoInsert = 1 Then Return False
        If ReleaseGrade(sender) Then Return True
        Return sender.Cells("ProdutoNr").Value Is Nothing
    End Function
    Private Function PosQtdeEmb(ByVal sender As Control, dgr As DataGridViewRow) As Boolean
        ' The number of decimals for Qtde comes from the decimal attribute of the Qtde column
        ' header's Tag XML.
        Dim qDec = Convert.ToInt32(XElement.Parse(dgr.Cells("Qtde").OwningColumn.HeaderCell.Tag).@decimal)
        Dim vQtdeEmb = sender.Text
        Dim vEmbFator As Decimal = dgr.Cells("EmbFator").Value
        ' Quantity equals packages times the pack factor. With 2.5 packages, a factor of 5 and 0
        ' decimals, 12.5 rounds to 12 under Decimal.Round's default to-even rule.
        Dim prcQtdeEmb As Decimal = vQtdeEmb * vEmbFator
        prcQtdeEmb = Decimal.Round(prcQtdeEmb, qDec)
        ' The data row is located by subtracting nRowItens from the grid index, while PosQtde
        ' subtracts 1.
        Dim dr As DataRow = dtItens.Rows(dgr.Index - nRowItens)
        dr.Item("QtdeEmb") = vQtdeEmb
        dgr.Cells("Qtde").Value = prcQtdeEmb
        dr.Item("Qtde") = prcQtdeEmb
        Return PosQtde(dgr)
    End Function

    Private Function PosQtde(ByVal dgr As DataGridViewRow) As Boolean
        Dim nvQtde As Decimal = dgr.Cells("Qtde").Value
        Dim dr As DataRow = dtItens.Rows(dgr.Index - 1)
        Dim ColQtde = "Qtde"
        'Válido apenas para digitação QTDePedida/LoteMinimo (Inclusão...)
        Dim Ret As Boolean = clsLoteMinimo.LoteMin(nvQtde, dr.Item("LoteMinimo"), dr.Item("LoteMultiplo"))

        If Ret = True Then
            If clsPerson.ModoInsert = 1 Then
                ' In insert mode 1, a quantity that passes the lot check is still rejected if it
                ' exceeds QTPedido.
                If nvQtde > dr.Item("QTPedido") Then
                    Ret = False
                End If
            End If
        Else
            ' In insert mode 1, zero is accepted even when the lot check fails, and the row is
            ' recalculated with it.
            If clsPerson.ModoInsert = 1 And nvQtde = 0 Then
                dr.Item(ColQtde) = nvQtde
                RecalLinha(dgr)
                Ret = True
                Return Ret
            End If
        End If

        If Ret = True Then
            dr.Item(ColQtde) = nvQtde
            RecalLinha(dgr)
        End If

        ' Runs whether or not the value was accepted, so a rejected entry leaves no pending change
        ' on the row.
        dr.AcceptChanges()
        Return Ret
    End Function

    Private Function ReleaseValor(sender As DataGridViewRow) As Boolean
        If clsPerson.ModoInsert = 1 Then Return True
        If CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Controls("ComprovanteStatus"))))) Then Return True
        ' In balance mode the value is open unless an earlier check has already returned True,
        ' because ReleaseGrade would otherwise return True for PedidoSaldo.
        If clsPerson.PedidoSaldo Then Return False
        If ReleaseGrade(sender) Then Return True
        Return sender.Cells("ProdutoNr").Value Is Nothing
    End Function

    Private Sub ResetGrade()
        dtItens.Rows.Clear()
        With FGrade
            .EnterLeave = False
            .Rows.Clear()
            ' The grid is rebuilt with ItensRows rows; row 0 is frozen and set off by a divider.
            .Rows.Add(ItensRows)
            .Rows.Item(0).Frozen = True
            .Columns("Codigo").Frozen = True
            .Rows(0).DividerHeight = 2

            Dim Qtde As XElement
            Qtde = XElement.Parse(.Columns("QtdeEmb").HeaderCell.Tag)
            ' The QtdeEmb header Tag loses its defaultvalue and focusfound attributes, and
            ' QTPedidoEmb loses its relation attribute.
            Qtde.SetAttributeValue("defaultvalue", "")
            Qtde.SetAttributeValue("focusfound", "")
            .Columns("QtdeEmb").HeaderCell.Tag = Qtde.ToString

            Dim xPedidoEmb As XElement
            xPedidoEmb = XElement.Parse(.Columns("QTPedidoEmb").HeaderCell.Tag)
            xPedidoEmb.SetAttributeValue("relation", "")
            .Columns("QTPedidoEmb").HeaderCell.Tag = xPedidoEmb.ToString
            .EnterLeave = True
        End With
        With fgDocs
            .EnterLeave = False
            .Rows.Clear()
            .EnterLeave = True
        End With
    End Sub

    Private Function ClearPedido(ByVal sender As TextBox) As Boolean
        Dim SerieTab As Integer = Controls("Serie").TabIndex
        ' TextBoxes tagged resiste="true", except the one sharing Serie's TabIndex, keep their
        ' text across the reset.
        Dim y = From T As TextBox In Controls.OfType(Of TextBox)() Where T.TabIndex <> SerieTab AndAlso OForm.XETag.Attribute(T, "resiste") = "true"

        ' ToArray takes the snapshot now; a deferred query would read the texts only after the
        ' reset had cleared them.
        Dim xCtrlRes = (From T In y Select T.Name, T.Text).ToArray

        ClearNoticia(sender)
        ResetGrade()

        OForm.ext.LoadMoment(Me, True)
        InitPadroes()
        InitDefault()
        DGVVFCols(OForm.XETag.Attribute(Controls("cmdComercial"), "relation"))
        SetbrVisoes(Controls("cmdComercial"))
        ' The saved texts are restored last, after the defaults have been loaded.
        For Each c In xCtrlRes
            Controls(c.Name).Text = c.Text
        Next
        Return True
    End Function

    Private Sub CancelInput(Optional foco As Boolean = True)
        Cursor.Current = Cursors.Default

        ' The control returned here is captured before the reset, and its validation handlers are
        ' attached again at the end.
        Dim xCampo As Control = CheckExitForm()
        ResetGrade()

        Noticia.Clear()

        OForm.ext.LoadMoment(Me, True)


        dtPedido.Rows.Clear()
        dtRemet.Rows.Clear()
        ' Balance mode and insert mode return to their neutral values, which the Release functions
        ' test.
        clsPerson.PedidoSaldo = False
        clsPerson.ModoInsert = 0

        OForm.ext.LoadMoment(Me, True)

        InitPadroes()
        InitDefault()
        ' Serie goes back to the defaultvalue attribute from its Tag XML.
        Controls("Serie").Text = XElement.Parse(Controls("Serie").Tag).Attribute("defaultvalue").Value

        DGVVFCols(OForm.XETag.Attribute(Controls("cmdComercial"), "relation"))
        SetbrVisoes(Controls("cmdComercial"))
        If foco = True Then Controls("Operacao").Focus()

        If Not xCampo Is Nothing Then RestoreTextValidating(CType(xCampo, TextBox))
    End Sub
    Private Sub RestoreTextValidating(sender As TextBox)
        ' Removing Leave before adding it keeps a handler that is already attached from being
        ' attached twice.
        RemoveHandler sender.Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler sender.Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

    Private Sub InitPadroes()
        Controls("PedidoNr").ForeColor = ColorFollow
        Controls("Operacao").ForeColor = ColorFollow
        Controls("PrevisaoEntrega").ForeColor = ColorFollow
        Controls("PedidoStatus").Text = ""
        Dim xCtrl() = {"PedidoNr", "PrevisaoEntrega", "Colaborador", "CDC", "VFiscal", "PedidoStatus", "Projeto"}
        For Each c In xCtrl
            TTipForm.SetToolTip(Controls(c), "")
        Next
        ' cmdSaldo takes the same back colour as cmdComercial.
        Controls("cmdSaldo").BackColor = Controls("cmdComercial").BackColor
    End Sub
End Class
