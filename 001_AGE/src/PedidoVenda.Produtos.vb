' Handles product entry on the sales order form: looking up a code typed into a grid row, checking
' edits to packaging price, unit price and discount, deleting item rows, spreading freight,
' insurance and surcharges over the items, and loading the operation events that switch the
' payment controls on or off. Item data lives in dtItens, one DataRow per item, beside the
' FGrade/dgDados grid rows. Loops over dtItens pair each item with grid rows counted from
' nRowItens, while several handlers find an item at grid index minus one. After items change, the
' usual sequence is SumRowsCols, RatearFrete, RecalItens when apportioning succeeded, SumRowsCols
' again and finally CalcValorPedido. The buyer, remitter, event and plan tables (dtAdqui, dtRemet,
' dtEventos, dtPlano) are read through their first row and must be loaded before these handlers
' run.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Galdenix
Imports Frags.Rotina
Imports System.Xml.Linq
Imports MeGrid
Imports AGE.EComercial.PedidoVendaClass
Imports AGE.TabelaPrecos
Imports DBSQL.Funcs
Imports OGrid.Funcs
Imports ETL.[Global]
Imports Aplicacao
Imports AGEDeclares
Imports OForm


Partial Public Class PedidoVenda
    Inherits System.Windows.Forms.Form
#Region "DG-Desabilitados"
    ''' <summary>
    ''' Gets the query name and number from the "Geti" element of the sender's XML Tag, then runs
    ''' the query for the typed code. sqls(0) is the SQL text and sqls(1) lists the parameters
    ''' filled from the remitter and buyer rows. Returns False when the query is empty, nothing is
    ''' found, quantity or price is not positive, or CalcRowItem rejects the row. Failure messages
    ''' are left in the "msg" attribute of the sender's Tag.
    ''' </summary>
    Private Function GetCodigo(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim ret As Boolean = False
        Dim ocelement As XElement = New XElement(XElement.Parse(sender.Tag.ToString()))
        Dim xc As XElement = New XElement(ocelement.Element("Geti"))
        Dim sqls() As String = GetQuery(Name, xc.@query, xc.@number)
        If sqls(0) = "" Then
            Return ret
        End If
        Dim xWhere As String = " Where PD.Codigo=@CodigoPesquisa And PE.HVenda=1 And PE.Suspenso=0"
        ' The price-table filter is added only when the buyer row has ProdTabela = 1 and a price
        ' table number has been entered.
        If dtAdqui.Rows(0)!ProdTabela = 1 And Me.Controls("TabelaPrecoNr").Text <> "" Then
            xWhere &= " And TI.TabelaPrecoNr=" & DBNumber(Me.Controls("TabelaPrecoNr").Text)
        End If
        ' The @xWhere placeholder in the stored query text is replaced by the filter. The price
        ' table number is written into the SQL text through DBNumber, while the code itself is
        ' bound as the @CodigoPesquisa parameter.
        sqls(0) = Replace(sqls(0), "@xWhere", xWhere)
        Me.Controls("xWhere").Text = ""
        Dim drs As New List(Of DataRow)
        Dim lsps As New List(Of SqlParameter)
        ' Both tables must already hold a first row, because Rows(0) is read directly.
        drs.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
        lsps = StringDataRowParameters(sqls(1), drs)
        ' EditedFormattedValue is read so the code still being typed in the cell is used before
        ' the edit is committed.
        lsps.Add(New SqlParameter("@CodigoPesquisa", CStr(dgr.Cells("Codigo").EditedFormattedValue)))
        Dim dtCCod As New DataTable
        Using da As New SqlDataAdapter(sqls(0), SQLConnect)
            da.SelectCommand.Parameters.AddRange(lsps.ToArray)
            da.Fill(dtCCod)
        End Using
        Dim nLote As Integer = 0
        Dim row As Integer = dgr.Index
        ' Only the first returned row is used, even when the code matches several.
        ret = dtCCod IsNot Nothing AndAlso dtCCod.Rows.Count > 0
        If Not ret Then Return ret
        ' Both values must be above zero. For example, Qtde 0 gives the minimum-lot message, and
        ' Qtde 5 with PrecoVenda 0 gives the zero-price message.
        Dim qok As Boolean = dtCCod.Rows(0)!Qtde > 0 And dtCCod.Rows(0)!PrecoVenda > 0
        If qok Then
            ' Prices are rounded to curDec.Unitario decimals before CalcRowItem sees them. With 2
            ' decimals, 12.3456 becomes 12.35.
            dtCCod.Rows(0)!PrecoVenda = Math.Round(CDec(dtCCod.Rows(0)!PrecoVenda), curDec.Unitario)
            dtCCod.Rows(0)!PrecoVendido = Math.Round(CDec(dtCCod.Rows(0)!PrecoVendido), curDec.Unitario)
            ret = CalcRowItem(dtCCod.Rows(0), dgr)
            If ret Then
                ' While dtItens still has no columns, the lookup result is copied so it supplies
                ' both the schema and the first item.
                If dtItens.Columns.Count = 0 Then
                    dtItens = dtCCod.Copy
                Else
                    ' An item already exists at index row-1 only when Rows.Count > row-1. For grid
                    ' row 3 with 2 items, 2 > 2 is false, so the row is appended. With 3 items,
                    ' index 2 is overwritten column by column, and only for columns dtItens has.
                    Dim InRange As Boolean = dtItens.Rows.Count > row - 1
                    If Not InRange Then
                        dtItens.ImportRow(dtCCod.Rows(0))
                    Else
                        For Each col As DataColumn In dtCCod.Columns
                            If dtItens.Columns.Contains(col.ColumnName) Then
                                dtItens.Rows(row - 1)(col.ColumnName) = dtCCod.Rows(0)(col.ColumnName)
                            End If
                        Next
                    End If
                End If
                ' Every grid column name must also be a column of the lookup result, or the
                ' indexer throws.
                For Each dgrcol As DataGridViewColumn In dgr.DataGridView.Columns
                    dgr.Cells(dgrcol.Name).Value = dtCCod.Rows(0)(dgrcol.Name)
                Next
                SumRowsCols(FGrade, dtItens, nRowItens - 1)
                If RatearFrete(0) Then
                    RecalItens()
                    SumRowsCols(FGrade, dtItens, nRowItens - 1)
                End If
                VDLeadTime(dgr, dtCCod.Rows(0))
                CalcValorPedido()
            Else
                ' CalcRowItem left its reason as the Codigo cell tooltip. The reason is moved into
                ' the sender's Tag, and the cell tip and colour are reset.
                ocelement.SetAttributeValue("msg", dgr.Cells("Codigo").ToolTipText)
                sender.Tag = ocelement.ToString
                dgr.Cells("Codigo").ToolTipText = ""
                dgr.Cells("Codigo").Style.ForeColor = dgr.DefaultCellStyle.ForeColor
            End If
            dtCCod.Clear()
            dtCCod = Nothing
        Else
            If dtCCod.Rows(0)!Qtde = 0 Then
                ocelement.SetAttributeValue("msg", "Lote Mínimo igual a Zero.")
                sender.Tag = ocelement.ToString
                ret = False
            Else
                ocelement.SetAttributeValue("msg", "Não é possivel inserir produto com Preço de Venda R$ 0,00.")
                sender.Tag = ocelement.ToString
                ret = False
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Converts a packaging price into a unit price by dividing by EmbFator, rounding to the
    ''' "decimal" attribute of the PrecoVendido header Tag. For example, 120 / 12 gives 10.00, and
    ''' 100 / 3 gives 33.33 at 2 decimals. Acceptance is then left to PosPrecoVendido.
    ''' </summary>
    Private Function PosPrecoEmb(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim nDec As Integer = XElement.Parse(dgr.Cells("PrecoVendido").OwningColumn.HeaderCell.Tag).@decimal
        Dim nPrecoEmb = CDec(sender.Text)
        Dim nPrecoVend As Decimal = Math.Round(CDec(nPrecoEmb / dgr.Cells("EmbFator").Value), nDec)
        ' The item row is found here at grid index minus nRowItens.
        Dim xItem As DataRow = dtItens.Rows(dgr.Index - nRowItens)
        xItem("PrecoEmb") = nPrecoEmb
        dgr.Cells("PrecoVendido").Value = nPrecoVend
        xItem("PrecoVendido") = nPrecoVend
        Return PosPrecoVendido(dgr)
    End Function
    ''' <summary>
    ''' Fiscal.PrecoVendidoValida checks the new unit price against the item, buyer and first event
    ''' row. On success the price is stored, ADesconto is copied from the item row to the grid, the
    ''' line is recalculated and both tips are cleared.
    ''' </summary>
    Private Function PosPrecoVendido(dgr As DataGridViewRow) As Boolean
        Dim nPrecoVend As Decimal = dgr.Cells("PrecoVendido").Value
        Dim drwItens As DataRow = dtItens.Rows(dgr.Index - 1)
        Dim xret As Boolean = Fiscal.PrecoVendidoValida(drwItens, dtAdqui.Rows(0), dtEventos.Rows(0), nPrecoVend, dgr.DataGridView.Columns(ColQtde).Name, clsPerson.VMC, 0, False)
        If xret Then
            drwItens("PrecoVendido") = nPrecoVend
            dgr.Cells("ADesconto").Value = drwItens("ADesconto")
            RecalLinha(dgr, 0)
            ResetCellTips(dgr.Cells("ADesconto"))
            ResetCellTips(dgr.Cells("PrecoVendido"))
        Else
            ' A pending Mula.var message is moved into the PrecoEmb header Tag. Mula.var is then
            ' emptied so the same text is not carried into the next check.
            If Mula.var <> "" Then
                Dim xElement As XElement = New XElement(XElement.Parse(FGrade.Columns("PrecoEmb").HeaderCell.Tag.ToString()))
                xElement.SetAttributeValue("msg", Mula.var)
                FGrade.Columns("PrecoEmb").HeaderCell.Tag = xElement.ToString()
                Mula.var = ""
            End If
        End If
        Return xret
    End Function
    ''' <summary>
    ''' Discards the current cell edit and always reports success.
    ''' </summary>
    Private Function EVRow(dgrv As DataGridViewRow) As Boolean
        dgrv.DataGridView.CancelEdit()
        Return True
    End Function
    ''' <summary>
    ''' The commission rule runs first with nAcre starting at 0, then Fiscal.DescontoItem checks the
    ''' entered discount against the item's Qtde. Only an accepted discount is stored, recalculated
    ''' and has its tip and grid colour reset. The implicit Decimal conversion of sender.Text throws
    ''' on non-numeric text.
    ''' </summary>
    Private Function PosDesconto(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim Row = dtItens.Rows(dgr.Index - 1)
        Dim nDescEntrada As Decimal = sender.Text
        Dim nAcre As Decimal = 0
        Dim xret As Boolean = False

        Fiscal.ComissaoItemRegra(Row, dtAdqui.Rows(0), dtEventos.Rows(0), nAcre, 0, 0)

        xret = Fiscal.DescontoItem(Row, "Qtde", nDescEntrada, nAcre, clsPerson.VMC, 1)
        If xret Then
            Row("ADesconto") = nDescEntrada
            RecalLinha(dgr, 0)
            dgr.Cells("ADesconto").ToolTipText = ""
            CType(Me.Controls("dgDados"), Grid).ChangeForeColor(dgr.DataGridView.RowsDefaultCellStyle.ForeColor)
        End If
        Return xret
    End Function
#End Region
    ''' <summary>
    ''' Prepares the form for a new order built from the loaded one. It clears the "insert" controls
    ''' matched by ".CF.", stamps today's date and recomputes the delivery forecast. It re-enables
    ''' plan and payment controls, reruns the lead-time check for every item and empties the
    ''' documents grid. EmitidoEm is set before PrePrevisaoEntrega and VDLeadTime because both
    ''' compare against it.
    ''' </summary>
    Private Sub CarteiraFaturado()
        Me.Controls("DIFALDestino").Text = clsPerson.DIFALDestino
        Me.Controls("PedidoNr").ForeColor = ColorText
        Me.Controls("PrevisaoEntrega").ForeColor = ColorText
        TTipForm.SetToolTip(Me.Controls("PedidoNr"), "")
        TTipForm.SetToolTip(Me.Controls("PrevisaoEntrega"), "")
        Dim ct As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".CF."})
        OForm.Controls.ClearControls(ct)

        'mexer no EmitidoEm nunca mais
        Me.Controls("EmitidoEm").Text = Now.ToShortDateString

        PrePrevisaoEntrega(Me.Controls("PrevisaoEntrega"))

        Me.Controls("PrevisaoEntrega").Text = XETag.Formated(Me.Controls("PrevisaoEntrega"), True, Nothing)

        Dim xctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, {"plano", ".fp."})
        For Each Ctrl As Control In xctrls
            Ctrl.Enabled = True
        Next
        Dim rnumber As Integer = dtItens.Rows.Count - 1
        Dim rowChange As Integer = nRowItens
        ' Items are paired with grid rows starting at nRowItens.
        For Each RowItem As DataRow In dtItens.Rows
            VDLeadTime(FGrade.Rows(rowChange), RowItem)
            rowChange += 1
        Next
        fgDocs.Rows.Clear()

    End Sub
    ''' <summary>
    ''' The status is formatted to three digits, so 5 becomes "005", and matched against
    ''' CreateInStatus. When the status is not in that list, the order is duplicated at once.
    ''' Otherwise the user must confirm, and then the remitter, buyer, events, plan and items are
    ''' read again. Declining returns True without changing anything.
    ''' </summary>
    Private Function DupPedido(sender As Galdenix.Button) As Boolean
        Me.Controls("lbCaption").Focus()
        If Not AGENFe.CreateInStatus().Contains(String.Format("{0:000}", CDec(XETag.Text(Me.Controls("ComprovanteStatus"))))) Then
            Noticia.Clear()
            CarteiraFaturado()
            ext.LoadMoment(Me, False)
        Else
            If MessageBox.Show("O AGE irá efetuar a releitura do Pedido e liberar sua Edição." & vbCr & vbCr & "Confirma a duplicação do Pedido?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Noticia.Clear()
                CarteiraFaturado()
                dtEventos.Rows.Clear()
                GetTable(Me.Controls("PVendaNr"), dtRemet, "Get")
                GetTable(Me.Controls("ColaboradorNr"), dtAdqui, "Get")
                GetEventos(Me.Controls("Operacao"))
                GetTable(Me.Controls("Plano"), dtPlano, "Get")
                ext.LoadMoment(Me, False)
                GetItens(0)
            Else
                Return True
            End If
        End If

        ' Both paths end here: the order number is cleared, the series goes back to its default
        ' and duplication is switched off.
        Me.Controls("Serie").Text = XETag.Attribute(Me.Controls("Serie"), "defaultvalue")
        Me.Controls("PedidoNr").Text = ""
        Me.Controls("Duplicar").Text = "0"
        Me.Controls("DPPedidoNr").Enabled = False

        Dim notify As String = XETag.Attribute(Me.Controls("Seguro"), "notify")
        Dim ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "notify", False, {notify})
        ' Controls sharing the notify value of Seguro are editable only when Transporte is not
        ' "9".
        Dim Enable As Boolean = Me.Controls("Transporte").Text <> "9"

        For Each Ctrl As Control In ctrls
            Ctrl.Enabled = Enable
        Next

        Return True
    End Function
    ''' <summary>
    ''' Runs after a freight-related field is validated by VDGradeCodigo. It calls RatearFrete with
    ''' Chamador 1, so apportioning happens even when all three amounts are zero. CalcValorPedido
    ''' runs whenever validation passed, even if apportioning failed.
    ''' </summary>
    Private Function Rateio(sender As TextBox) As Boolean
        Dim ret As Boolean = VDGradeCodigo(sender)
        If Not ret Then Return ret
        ret = RatearFrete(1)
        If dtItens.Rows.Count > 0 Then
            If ret Then
                RecalItens()
                SumRowsCols(FGrade, dtItens, nRowItens - 1)
            End If
        End If
        CalcValorPedido()
        Return ret
    End Function
    ''' <summary>
    ''' With no items it returns True at once. Amounts go through TryParse, so blank or invalid text
    ''' counts as 0. With Chamador 0, apportioning happens only when the sum is positive; for
    ''' example, freight 10 plus surcharge 5 gives 15. Otherwise it returns False and callers skip
    ''' recalculation.
    ''' </summary>
    Private Function RatearFrete(Chamador As Integer) As Boolean
        If dtItens.Rows.Count = 0 Then
            Return True
        End If
        Dim vFrete As Decimal = 0
        Dim vSeguro As Decimal = 0
        Dim vAcrescimos As Decimal = 0
        Decimal.TryParse(Me.Controls("Frete").Text, vFrete)
        Decimal.TryParse(Me.Controls("Seguro").Text, vSeguro)
        Decimal.TryParse(Me.Controls("Acrescimos").Text, vAcrescimos)
        Dim Rateiar As Boolean = False
        If Chamador = 1 Then
            Rateiar = True
        Else
            Rateiar = (vFrete + vSeguro + vAcrescimos) > 0
        End If

        If Rateiar Then
            Dim TVMerc As Decimal = 0
            Dim TVPeso As Decimal = 0

            ' Only items with Qtde > 0 count. When none match, Compute returns DBNull, its
            ' ToString is empty and TryParse leaves the total at 0.
            Decimal.TryParse(dtItens.Compute("Sum([vMercadoria])", "Qtde>0").ToString, TVMerc)
            Decimal.TryParse(dtItens.Compute("Sum([GPesoBruto])", "Qtde>0").ToString, TVPeso)

            Dim coSomas As Decimal() = {vFrete, vSeguro, vAcrescimos, TVMerc, TVPeso}
            Dim oRateio As New Frete.Rateio
            Dim MsgItem As String = ""
            ' On failure, the error tip is put on the first item's Codigo cell in ColorTip.
            ' DeleteRow looks for that colour before apportioning again.
            If Not oRateio.Ratear(dtItens, coSomas, clsPerson.FormaRateio) Then
                FGrade.Rows(nRowItens).Cells("Codigo").Style.ForeColor = ColorTip
                FGrade.Rows(nRowItens).Cells("Codigo").ToolTipText = "Não foi possível ratear Frete."
                Return False
            End If

            Dim nRow As Integer = nRowItens
            For Each rati As DataRow In dtItens.Rows
                For Each xcol As String In {"vfFrete", "vfSeguro", "vfAcrescimos"}
                    FGrade.Rows(nRow).Cells(xcol).Value = rati(xcol)
                Next
                nRow += 1
            Next

            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Each item's freight, insurance and surcharge shares are added and rounded away from zero to
    ''' curDec.Total decimals. For example, 1.005 becomes 1.01 at 2 decimals. The sum is passed to
    ''' CalcLinha with the matching grid row.
    ''' </summary>
    Private Sub RecalItens()
        Dim nRow As Integer = nRowItens
        For Each RowDT As DataRow In dtItens.Rows
            Dim vTot As Decimal = Math.Round(CDec(RowDT("vffrete") + RowDT("vfseguro") + RowDT("vfacrescimos")), curDec.Total, MidpointRounding.AwayFromZero)
            CalcLinha(RowDT, FGrade.Rows(nRow), vTot)
            nRow += 1
        Next

    End Sub
    Private Sub DG_Dados_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        Dim dgdados As Grid = Me.Controls("dgdados")

        Select Case e.KeyData
            Case Keys.Delete And clsPerson.ModoInsert = 0 And clsAcesso.Excluir = 1 And Not clsPerson.PedidoSaldo And (dgdados.CurrentRow.Cells("ProdutoNr").Value IsNot Nothing)
                ' Deletion is refused while the three-digit status code appears in the InStatus
                ' text.
                If Not Me.Controls("InStatus").Text.Contains(String.Format("{0:000}", CDec(XETag.Text(Me.Controls("ComprovanteStatus"))))) Then
                    ' EnterLeave is off during removal and restored afterwards. Focus then returns
                    ' to the same column on whichever row becomes current.
                    dgdados.EnterLeave = False
                    Dim nColuna As Integer = dgdados.CurrentCell.ColumnIndex
                    DeleteRow(dgdados)
                    dgdados.EnterLeave = True
                    dgdados.CurrentCell = dgdados(nColuna, dgdados.CurrentRow.Index)
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Stops if ExistNoticia(False) reports a pending notice. AcceptChanges removes the deleted row
    ''' physically, so later items move up in step with the grid. Freight is apportioned again only
    ''' when no Codigo cell shows ColorTip. An empty row is appended at the end to keep the grid's
    ''' row count.
    ''' </summary>
    Private Sub DeleteRow(dg As DataGridView)
        If ExistNoticia(False) Then Exit Sub
        Dim row As Integer = dg.CurrentRow.Index
        dtItens.Rows(row - 1).Delete()
        dtItens.AcceptChanges()
        dg.Rows.Remove(dg.CurrentRow)
        SumRowsCols(dg, dtItens, nRowItens - 1)

        Dim ctsError As Boolean = DGCodes.DGFindColColor(FGrade, FGrade.Columns("Codigo").Index, ColorTip) IsNot Nothing
        If Not ctsError Then
            If RatearFrete(0) Then
                RecalItens()
                SumRowsCols(FGrade, dtItens, nRowItens - 1)
            End If
        End If
        CalcValorPedido()
        dg.Rows.Add()
    End Sub
    ''' <summary>
    ''' The Produto cell tip is always reset first. The check needs both dates and a product, and
    ''' counts days inclusively. Issued day 1 with forecast day 5 gives 4+1 = 5, which is below a
    ''' lead time of 7, so the cell is flagged and "Melhor Previsão" shows issue date plus 7 days. A
    ''' lead time of 5 is not flagged.
    ''' </summary>
    Private Sub VDLeadTime(dgrv As DataGridViewRow, dr As DataRow)
        Dim dgrvc As DataGridViewCell = dgrv.Cells("Produto")
        dgrvc.Style.ForeColor = ColorText
        dgrvc.ToolTipText = ""
        If Me.Controls("EmitidoEm").Text <> "" And Me.Controls("PrevisaoEntrega").Text <> "" And Not dgrv.Cells("ProdutoNr").FormattedValue = "" Then
            If DateDiff("d", CDate(Me.Controls("EmitidoEm").Text), CDate(Me.Controls("PrevisaoEntrega").Text)) + 1 < dr!TempoReposicao Then
                dgrvc.Style.ForeColor = ColorTip
                dgrvc.ToolTipText = "Data Pedido: " & Me.Controls("EmitidoEm").Text & vbCr & "Lead Time: " & dr!TempoReposicao & vbCr &
                                                   "Melhor Previsão: " & DateAdd(DateInterval.Day, dr!TempoReposicao, CDate(Me.Controls("EmitidoEm").Text)).ToShortDateString

            End If
        End If
    End Sub
    ''' <summary>
    ''' Items are refreshed with "E" when the change came from PVendaNr and with "F" for any other
    ''' sender.
    ''' </summary>
    Private Sub GetEvento(sender As TextBox)
        GetEventos(sender)

        Select Case sender.Name.ToLower
            Case "pvendanr"
                RefreshItens("E")
                Exit Sub
        End Select
        RefreshItens("F")

    End Sub
    ''' <summary>
    ''' True when every TextBox or Label selected by "insert" with "EV." has text. An empty
    ''' selection also yields True.
    ''' </summary>
    Private Function GetEventoPronto() As Boolean
        Dim xCtrls As IEnumerable(Of Control) = XETag.ControlsEntry(Me.Controls.OfType(Of Control), New List(Of Control), {"TextBox", "Label"}, "insert", {"EV."}, "[")
        Return xCtrls.All(Function(X) X.Text <> "")
    End Function
    ''' <summary>
    ''' A pending PedidoNr error stops it with False. Incomplete event keys return True without
    ''' loading, so callers are not blocked. When events are found, CPFiscal is copied only for a
    ''' new order, that is with PedidoNr empty. When none are found, a notice names the movement
    ''' ("1" means Saída, anything else Retorno) and False is returned.
    ''' </summary>
    Private Function GetEventos(sender As TextBox) As Boolean
        If Noticia.GetError(Me.Controls("PedidoNr")) <> "" Then Return False
        SetGrupo()
        Dim EventoProd As Boolean = GetEventoPronto()

        If Not EventoProd Then Return True
        GetTable(Me.Controls("OperacaoNr"), dtEventos, "Get")
        If dtEventos.Rows.Count > 0 Then
            If Me.Controls("PedidoNr").Text = "" Then Me.Controls("CPFiscal").Text = dtEventos.Rows(0)("CPFiscal").ToString
            StatusPagamentos()
        Else
            Dim sMovimento = "Movimento: " & IIf(Me.Controls("MovimentoNr").Text = "1", "Saída", "Retorno")
            ShowNoticia(Me.Controls("Operacao"), sMovimento & vbCr & "Operação.....: " & Me.Controls("Operacao").Text & " - Uso: " & Me.Controls("Uso").Text & vbCr & "Não definido em Operação Eventos")
            EventoProd = False
        End If
        Return EventoProd
    End Function

    ''' <summary>
    ''' Controls sharing the "relation" value of Plano or FormaPagto are enabled only when
    ''' GeraFatura = 1 on the first event row. When they are disabled their text is cleared and
    ''' "nullvalue" is set to "1" on Plano and FormaPagtoNr. The notice on Operacao is cleared in
    ''' both cases.
    ''' </summary>
    Private Sub StatusPagamentos()
        Dim xPlano As XElement = XElement.Parse(Me.Controls("Plano").Tag)
        Dim xFPgto As XElement = XElement.Parse(Me.Controls("FormaPagto").Tag)
        Dim rPlano As String = xPlano.Attribute("relation").Value.ToString
        Dim rPgto As String = xFPgto.Attribute("relation").Value.ToString
        Dim ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, {rPlano, rPgto})
        Dim VPgto As Boolean = dtEventos.Rows(0)("GeraFatura") = 1
        For Each Ctrl As Control In ctrls
            Ctrl.Enabled = VPgto
            Ctrl.Text = IIf(Not VPgto, "", Ctrl.Text)
        Next
        XETag.SetAttribute(Me.Controls("Plano"), "nullvalue", IIf(Not VPgto, "1", "0"))
        XETag.SetAttribute(Me.Controls("FormaPagtoNr"), "nullvalue", IIf(Not VPgto, "1", "0"))
        Noticia.SetError(Me.Controls("Operacao"), "")
    End Sub
End Class
