' Event handlers for the items grid of a sales order form, which keep each grid row in step with
' its DataRow in dtItens. The Release functions answer Boolean questions about a row, such as
' whether its product, cells or quantity may be changed, by running checks in a fixed order. The
' Pos and Esc handlers write edited or picked values into both the grid cells and the matching
' DataRow. Most of them then call RecalLinha, which runs CalcLinha, refreshes the totals row at
' index nRowItens - 1, may re-split freight and finally recomputes the order value. The shared
' state is FGrade, dtItens, nRowItens and clsPerson.ModoInsert.
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports LandeDor
Imports Microsoft.ReportingServices.RdlExpressions.ExpressionHostObjectModel
Imports Microsoft.Reporting.WinForms
Imports System.Math

Partial Public Class PedidoVenda
    Inherits Form

#Region "Objetos"

#End Region

    ''' <summary>
    ''' The checks run in order and the first match wins. ReleaseGrade comes first, then insert
    ''' mode, then whether the brVisoes tag, compared in lower case, is something other than
    ''' "cmdcomercial". A row with EditaDescr = 1 gives False, and any other row gives True only
    ''' when its Codigo has non-empty text.
    ''' </summary>
    Private Function ReleaseProduto(sender As DataGridViewRow) As Boolean
        ' The Tag of brVisoes must hold XML with a "tag" attribute. It is parsed before any check
        ' runs, so bad XML fails even when ReleaseGrade alone would have decided.
        Dim SupressItemNew = XElement.Parse(Me.Controls("brVisoes").Tag.ToString)

        If True = ReleaseGrade(sender) Then Return True
        If True = (clsPerson.ModoInsert = 1) Then Return True
        If True = (SupressItemNew.Attribute("tag").Value.ToLower <> "cmdcomercial") Then Return True
        If True = (sender.Cells("EditaDescr").Value = 1) Then Return False

        Return Not sender.Cells("Codigo").FormattedValue = ""
    End Function

    ''' <summary>
    ''' The first two checks match ReleaseProduto. After them, only a row with no ProdutoNr value
    ''' gives True.
    ''' </summary>
    Private Function ReleaseCells(sender As DataGridViewRow) As Boolean
        If True = ReleaseGrade(sender) Then Return True
        If True = (clsPerson.ModoInsert = 1) Then Return True
        Return sender.Cells("ProdutoNr").Value Is Nothing
    End Function

    ''' <summary>
    ''' Unlike the other Release checks, insert mode returns False before anything else.
    ''' </summary>
    Private Function ReleaseQtde(sender As DataGridViewRow) As Boolean
        If True = (clsPerson.ModoInsert = 1) Then Return False
        ' The status text goes through CDec and is padded to three digits before the lookup, so 5
        ' becomes "005" and 100 stays "100". Text that is not numeric makes CDec throw.
        If True = AGENFe.CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Me.Controls("ComprovanteStatus"))))) Then Return True
        If True = ReleaseGrade(sender) Then Return True

        Return sender.Cells("ProdutoNr").Value Is Nothing
    End Function

    Private Function PosQtdeEmb(sender As Control, dgr As DataGridViewRow) As Boolean
        ' The number of decimal places comes from the "decimal" attribute of the XML in the Tag of
        ' the Qtde column header.
        Dim decQtde As Integer = CInt(XElement.Parse(dgr.Cells("Qtde").OwningColumn.HeaderCell.Tag).@decimal)
        Dim dblQtdeEmb As Decimal = sender.Text
        ' Decimal.Round without a mode rounds a midpoint to even. For example, 2.5 packages with
        ' EmbFator 12 and 0 decimals gives 30, while a product of 2.5 would round to 2. This
        ' differs from the AwayFromZero rounding in CalcLinha.
        Dim dblQtde = Decimal.Round(dblQtdeEmb * dgr.Cells("EmbFator").Value, decQtde)

        Dim dr As DataRow = dtItens.Rows(dgr.Index - nRowItens)
        dr("QtdeEmb") = dblQtdeEmb
        dgr.Cells("Qtde").Value = dblQtde
        dr("Qtde") = dblQtde

        ' PosQtde then validates and recalculates using the unit quantity just stored.
        Return PosQtde(dgr)

    End Function

    ''' <summary>
    ''' The quantity must pass the minimum and multiple lot rules, and in insert mode it must also
    ''' not exceed QTPedido.
    ''' </summary>
    Private Function PosQtde(dgr As DataGridViewRow) As Boolean
        Dim dblQtde As Decimal = dgr.Cells("Qtde").Value
        Dim dr As DataRow = dtItens.Rows(dgr.Index - 1)
        Dim zResult As (bValido As Boolean, sMensagem As String) = (True, "")

        zResult = clsLoteMinimo.LoteMinMensagem(dblQtde, dr("LoteMinimo"), dr("LoteMultiplo"))
        Dim sColQtde As String = "Qtde"

        ' An over-limit quantity in insert mode is rejected while keeping the lot check's message.
        ' When that message is empty, no box is shown and the tips are simply reset.
        If zResult.bValido Then
            If clsPerson.ModoInsert = 1 Then
                If dblQtde > dr("QTPedido") Then
                    zResult.bValido = False
                End If
            End If
        Else
            ' In insert mode a zero quantity overrides a failed lot check. It is stored,
            ' recalculated and returned as valid, skipping the AcceptChanges and the message
            ' below.
            If clsPerson.ModoInsert = 1 And dblQtde = 0 Then
                dr(sColQtde) = dblQtde
                RecalLinha(dgr)
                ResetCellTips(dgr.Cells("Qtde"))
                zResult.bValido = True
                Return zResult.bValido
            End If
        End If

        ' Only a valid quantity reaches the DataRow, so after a rejection the table keeps its
        ' previous Qtde.
        If zResult.bValido Then
            dr(sColQtde) = dblQtde
            RecalLinha(dgr)
        End If

        ' The row is marked unchanged whether or not the quantity was accepted.
        dr.AcceptChanges()

        ' A non-empty message is shown even when the quantity was valid.
        If zResult.sMensagem <> "" Then
            MessageBox.Show(zResult.sMensagem, Me.Text, MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        Else
            ResetCellTips(dgr.Cells("Qtde"))
        End If
        Return zResult.bValido
    End Function
    Private Function SetTips(sender As Control, Tip As String) As Boolean
        TTipForm.SetToolTip(sender, Tip)
        Return True
    End Function
    Private Function ClearSenderTip(sender As TextBox) As Boolean
        ClearRelation(sender)
        TTipForm.SetToolTip(sender, "")
        Return True
    End Function
    ''' <summary>
    ''' Casting to MeGrid.Grid requires the cell to belong to that grid type. The cell tip is
    ''' cleared and the grid's default fore colour is passed to ChangeForeColor.
    ''' </summary>
    Private Sub ResetCellTips(cell As DataGridViewCell)
        Dim Grid = DirectCast(cell.DataGridView, MeGrid.Grid)
        cell.ToolTipText = ""
        Grid.ChangeForeColor(Grid.DefaultCellStyle.ForeColor)
    End Sub
    Private Sub RecalLinha(dgr As DataGridViewRow, Optional ZeraSaldo As Integer = 0)

        Dim dr As DataRow = dtItens.Rows(dgr.Index - 1)
        dr.AcceptChanges()
        CalcLinha(dr, dgr, 0)
        ' The totals row sits at grid index nRowItens - 1, just above the first item row.
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        ' When RatearFrete(0) returns True, every item is recalculated and the totals are summed
        ' again before the order value.
        If RatearFrete(0) Then
            RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        End If
        CalcValorPedido()
    End Sub
    ''' <summary>
    ''' Volume and the tax-unit quantity and price are set first, then the discount. Commission,
    ''' freight and taxes follow through Fiscal, using the first row of dtAdqui, dtEventos and
    ''' dtRemet, and UpRow finally copies the results to the grid.
    ''' </summary>
    Private Sub CalcLinha(dri As DataRow, dgr As DataGridViewRow, ByVal vRateio As Decimal)
        ' Partial packages round up, so 2.1 packages gives a Volume of 3.
        dri.Item("Volume") = Ceiling(dri("QtdeEmb"))
        ' For example, Qtde 10 with FatorUNTrib 12 gives a qTrib of 120, and PrecoVendido 60
        ' divided by 12 gives a vUnTrib of 5. Both use curDec.Unitario decimals, with midpoints
        ' rounded away from zero.
        dri("qTrib") = Decimal.Round(dri("Qtde") * dri("FatorUNTrib"), AGEDeclares.curDec.Unitario, MidpointRounding.AwayFromZero)
        dri("vUnTrib") = Decimal.Round(dri("PrecoVendido") / dri("FatorUNTrib"), AGEDeclares.curDec.Unitario, MidpointRounding.AwayFromZero)
        CalcDesconto(dri, dgr)
        Fiscal.ComissaoItem(dri, dtAdqui.Rows(0), dtEventos.Rows(0), dgr.DataGridView.Columns(ColQtde).Name)
        Fiscal.FreteItem(dri, dtEventos.Rows(0), dgr.DataGridView.Columns(ColQtde).Name)
        Fiscal.TributacaoItem(dri, dtRemet.Rows(0), dtAdqui.Rows(0), dgr.DataGridView.Columns(ColQtde).Name, vRateio, Me.Controls("DIFALDestino").Text)
        UpRow(dri, dgr)
        dri.AcceptChanges()
    End Sub

    Private Sub SumMercadoria()
        Dim row As Integer = nRowItens - 1
        ' Only rows whose IndTot is true count toward the merchandise total.
        Dim dcMerc = dtItens.AsEnumerable().Where(Function(dr) Convert.ToBoolean(dr("IndTot"))).Sum(Function(dr) Convert.ToDecimal(dr("VMercadoria")))
        FGrade.Rows(row).Cells("VMercadoria").Value = dcMerc
    End Sub
    Private Sub UpRow(dr As DataRow, dgr As DataGridViewRow)
        ' Every column whose "notify" attribute lacks ".nur." is copied, so dtItens needs a column
        ' of the same name for each one. The DisplayIndex order only sets the order of assignment.
        For Each Coluna In FGrade.Columns.OfType(Of DataGridViewColumn).ToList.Where(Function(Col) Not OGrid.XECol.Attribute(Col, "notify").Contains(".nur.")).OrderBy(Function(Col) Col.DisplayIndex).Select(Function(Col) Col)
            dgr.Cells(Coluna.Name).Value = dr(Coluna.Name)
        Next
    End Sub
    ''' <summary>
    ''' For example, PrecoVenda 100, PrecoVendido 90 and ADescontoNC 5 give 10 plus 4.5 per unit, so
    ''' a Qtde of 3 makes a tDesconto of 43.5. A negative price discount is floored at 0, and a row
    ''' with IndTot false gets no discount at all.
    ''' </summary>
    Private Sub CalcDesconto(dr As DataRow, dgr As DataGridViewRow)
        Dim dcDesconto As Decimal = dr("PrecoVenda") - dr("PrecoVendido")
        Dim dcDescontoNC As Decimal = (dr("ADescontoNC") * dr("PrecoVendido")) / 100
        If Not Convert.ToBoolean(dr("IndTot")) Then
            dcDesconto = 0
            dcDescontoNC = 0
        Else
            If dcDesconto < 0 Then dcDesconto = 0
        End If

        dr("VDesconto") = Decimal.Round(dcDesconto, AGEDeclares.curDec.Desconto, MidpointRounding.AwayFromZero)
        dgr.Cells("VDesconto").Value = dr("VDesconto")

        dr("VDescontoNC") = Decimal.Round(dcDescontoNC, AGEDeclares.curDec.Desconto, MidpointRounding.AwayFromZero)
        dgr.Cells("VDescontoNC").Value = dr("VDescontoNC")

        dr("tDesconto") = Decimal.Round((dcDescontoNC + dcDesconto) * dr("Qtde"), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
        dgr.Cells("tDesconto").Value = dr("tDesconto")
    End Sub
    Private Function EscCodigo(sender As Control, dgr As DataGridViewRow) As Boolean
        ' The lookup runs on FGrade.CurrentRow, and dgr is not used. Any "msg" attribute left in
        ' the sender's Tag XML is then shown, and its text is cleared.
        Dim erg As Boolean = GetCodigo(sender, FGrade.CurrentRow)
        Dim xTag As XElement = XElement.Parse(sender.Tag.ToString)
        If Not xTag.Attribute("msg") Is Nothing Then
            MessageBox.Show(xTag.@msg, Me.Text, MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            xTag.@msg = ""
            sender.Tag = xTag.ToString
        End If
        Return erg
    End Function
    Private Function EscProduto(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim dgvdados = DirectCast(Me.Controls("dgdados"), MeGrid.Grid)
        Dim CodigoTemp = dgvdados.CurrentRow.Cells("Codigo").Value
        ' The picked Codigo is placed in the current row of dgdados for GetCodigo to use, and the
        ' old value is restored below if the lookup fails.
        dgvdados.CurrentRow.Cells("Codigo").Value = dgr.Cells("Codigo").Value
        Dim erg As Boolean = GetCodigo(sender, dgvdados.CurrentRow)
        Dim xTag As XElement = XElement.Parse(sender.Tag.ToString)
        If Not xTag.Attribute("msg") Is Nothing Then
            MessageBox.Show(xTag.@msg, Me.Text, MessageBoxButtons.OK,
                          MessageBoxIcon.Information)
            xTag.@msg = ""
            sender.Tag = xTag.ToString
        End If
        If Not erg Then
            dgvdados.CurrentRow.Cells("Codigo").Value = CodigoTemp
        End If
        Return erg
    End Function

    Private Function EscLocal(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim Row = FGrade.CurrentRow
        Dim row_idx As Integer = Row.Index
        Row.Cells("LocalNr").Value = dgr.Cells("LocalNr").Value
        Row.Cells("Local").Value = dgr.Cells("Local").Value
        dtItens(row_idx - nRowItens)("LocalNr") = Row.Cells("LocalNr").Value
        dtItens(row_idx - nRowItens)("Local") = Row.Cells("Local").Value
        Row = Nothing
        Return True
    End Function

    Private Function EscEmbalagem(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim Row = FGrade.CurrentRow
        Dim row_idx As Integer = Row.Index
        Row.Cells("Embalagem").Value = dgr.Cells("Embalagem").Value
        Row.Cells("EmbFator").Value = dgr.Cells("EmbFator").Value
        Row.Cells("EmbTranspNr").Value = dgr.Cells("EmbTranspNr").Value
        ' For example, Qtde 24 with EmbFator 12 gives a QtdeEmb of 2, and a PrecoVendido of 5
        ' gives a PrecoEmb of 60.
        Row.Cells("QtdeEmb").Value = Row.Cells("Qtde").Value / dgr.Cells("EmbFator").Value
        Row.Cells("PrecoEmb").Value = Row.Cells("PrecoVendido").Value * dgr.Cells("EmbFator").Value
        dtItens(row_idx - nRowItens)("Embalagem") = Row.Cells("Embalagem").Value
        dtItens(row_idx - nRowItens)("EmbFator") = Row.Cells("EmbFator").Value
        dtItens(row_idx - nRowItens)("EmbTranspNr") = Row.Cells("EmbTranspNr").Value
        dtItens(row_idx - nRowItens)("QtdeEmb") = Row.Cells("QtdeEmb").Value
        dtItens(row_idx - nRowItens)("PrecoEmb") = Row.Cells("PrecoEmb").Value
        Row = Nothing
        Return True
    End Function
    Private Function EscGOperacao(sender As Control, dgr As DataGridViewRow) As Boolean
        Me.Cursor = Cursors.WaitCursor
        Dim row_idx As Integer = FGrade.CurrentRow.Index
        FGrade.Rows(row_idx).Cells("Operacao").Value = dgr.Cells("Operacao").Value
        FGrade.Rows(row_idx).Cells("OperacaoNr").Value = dgr.Cells("OperacaoNr").Value
        dtItens(row_idx - nRowItens)("Operacao") = dgr.Cells("Operacao").Value
        dtItens(row_idx - nRowItens)("OperacaoNr") = dgr.Cells("OperacaoNr").Value
        ' Changing the operation calls RefreshGradeItem for the row, and its result becomes the
        ' handler's result. The wait cursor covers that call.
        Dim erg As Boolean = RefreshGradeItem(row_idx)
        Me.Cursor = Cursors.Default
        Return erg
    End Function

    Private Function EscGUso(sender As Control, dgr As DataGridViewRow) As Boolean
        Me.Cursor = Cursors.WaitCursor
        Dim row_idx As Integer = FGrade.CurrentRow.Index
        FGrade.Rows(row_idx).Cells("Uso").Value = dgr.Cells("Uso").Value
        FGrade.Rows(row_idx).Cells("UsoNr").Value = dgr.Cells("UsoNr").Value
        dtItens(row_idx - nRowItens)("Uso") = dgr.Cells("Uso").Value
        dtItens(row_idx - nRowItens)("UsoNr") = dgr.Cells("UsoNr").Value
        ' This follows the same path as EscGOperacao, but for the usage fields.
        Dim erg As Boolean = RefreshGradeItem(row_idx)
        Me.Cursor = Cursors.Default
        Return erg
    End Function
    ' CUIDADO COM ESTE CÓDIGO

    Private Function PosIndTot(sender As DataGridViewCell, dgr As DataGridViewRow) As Boolean
        ' A row with no product cannot be flagged, so the checkbox is forced back to False. Exit
        ' Function then returns False.
        If dgr.Cells("ProdutoNr").FormattedValue = "" Then
            sender.Value = False
            FGrade.RefreshEdit()
            Exit Function
        End If

        Dim row_idx As Integer = FGrade.CurrentRow.Index
        ' EditedFormattedValue holds the checkbox state still being edited, which may differ from
        ' the cell's Value.
        dtItens(row_idx - nRowItens)("IndTot") = sender.EditedFormattedValue
        Dim dr = dtItens.Rows(dgr.Index - 1)
        RecalLinha(dgr)
        ' RecalLinha has already computed the order value once. SumMercadoria then refreshes the
        ' merchandise total, and the order value is computed again to include it.
        SumMercadoria()
        CalcValorPedido()

        Return True
    End Function

    Private Sub DG_NewRow(hwnd As IntPtr, e As DataGridViewCellEventArgs)
        Dim Grid = DirectCast(Control.FromHandle(hwnd), MeGrid.Grid)
        Dim lastRow As Integer = Grid.Rows.Count - 1
        ' Editing the last row appends another, so a blank row always remains at the bottom. The
        ' handle must belong to a MeGrid.Grid.
        If lastRow = e.RowIndex Then Grid.Rows.Add(1)
        ' The report button is enabled only while dtItens has at least one row.
        Me.Controls("cmdReport").Enabled = dtItens.Rows.Count > 0
    End Sub

End Class
