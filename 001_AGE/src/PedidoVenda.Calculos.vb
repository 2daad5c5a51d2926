' Loads an order's item lines into the FGrade grid and the dtItens table, then recalculates each
' line's tax, price and the order totals. GetItens and GetTabelaPreco both choose a query from XML
' held in a control's Tag, build its parameters with StringDataRowParameters and fill dtItens.
' They then copy each row into the grid from nRowItens onward, run CalcRowItem per row, prorate
' freight and finish with SumRowsCols and CalcValorPedido. Grid row 0 is the totals row that
' CalcValorPedido reads. Row 0 of dtRemet and dtAdqui supplies party data, and Mula.var carries
' the messages left by the Fiscal checks.
Imports System.Data.SqlClient
Imports sysSD = System.Data
Imports FuncoesGlobais
Imports FuncoesCaixa
Imports FuncoesLotes
Imports Painel
Imports MeGrid
Imports System.Xml.Linq
Imports System.Text
Imports System.Text.RegularExpressions  'para poder trabalhar com regexp

Partial Public Class PedidoVenda
    Inherits System.Windows.Forms.Form

#Region "Itens Nota"
    ''' <summary>
    ''' Returns False only when the chosen query has no SQL; the grid is then left as it was, since
    ''' clearing happens after that check.
    ''' </summary>
    Private Function GetItens(Optional First As Integer = 0) As Boolean
        ' The status tag is formatted to three digits before the lookup, so a status of 5 is
        ' searched as "005"; a match means the order is already invoiced.
        Dim isFaturado As Boolean = AGE.AGENFe.CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Controls("ComprovanteStatus")))))
        Dim nameQry = "", Err = ""

        ' The first true case wins: an invoiced order uses GetFaturado whatever its movement, and
        ' otherwise movement "2" picks GetRetorno.
        Select Case True
            Case Not isFaturado And Controls("MovimentoNr").Text <> "2"
                nameQry = "Get"
            Case Not isFaturado And Controls("MovimentoNr").Text = "2"
                nameQry = "GetRetorno"
            Case isFaturado
                nameQry = "GetFaturado"
        End Select

        ' The Tag of cmdComercial holds XML whose child named after the case carries the query and
        ' number attributes; qry(0) comes back as the SQL and qry(1) as a comma-separated list of
        ' parameter names.
        Dim xe = XElement.Parse(Controls("cmdComercial").Tag).Element(nameQry)
        Dim qry = DBSQL.Funcs.GetQuery(Name, xe.@query, xe.@number)
        If qry(0) = "" Then Return False

        dtItens.Rows.Clear()
        FGrade.Rows.Clear() : ColQtde = FGrade.Columns("Qtde").Index
        Dim poss = New List(Of DataRow), prms = New List(Of SqlParameter)
        ' With a nonzero First no data rows are offered, so every parameter name that is not a
        ' control on the form is sent as DBNull.
        If First = 0 Then poss.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
        prms = StringDataRowParameters(qry(1), poss)
        Using da As New SqlDataAdapter(qry(0), ETL.[Global].SQLConnect)
            da.SelectCommand.Parameters.AddRange(prms.ToArray)
            da.Fill(dtItens)
        End Using
        Dim NoRecord As Boolean = dtItens.Rows.Count = 0
        With FGrade
            ' Adds one grid row per item plus ItensRows more; row 0 stays frozen as the totals row
            ' read by CalcValorPedido.
            .Rows.Add(dtItens.Rows.Count + ItensRows)
            .Rows(0).Frozen = True
            .Rows(0).DividerHeight = 2
            .Visible = True
        End With

        ' Columns and views are set up even when the query returned nothing, which is why this
        ' comes before the empty-result return.
        DGVVFCols(OForm.XETag.Attribute(Controls("cmdComercial"), "relation"))
        SetbrVisoes(Controls("cmdComercial"))
        If NoRecord Then Return True

        ' Item rows start at nRowItens; ItensSe counts the lines CalcRowItem rejected.
        Dim RowN1 = nRowItens, ItensSe As Integer = 0
        With FGrade
            If Not isFaturado Then Controls("DIFALDestino").Text = clsPerson.DIFALDestino
            For Each drg As DataRow In dtItens.Rows
                For Each dgc As DataGridViewColumn In .Columns
                    ' Every grid column name must also be a dtItens column, or reading drg by that
                    ' name fails.
                    .Rows(RowN1).Cells(dgc.Name).Value = drg(dgc.Name)
                Next
                ' Invoiced orders keep their stored values and are not recalculated line by line.
                If Not isFaturado Then If Not CalcRowItem(drg, .Rows(RowN1)) Then ItensSe += 1
                RowN1 += 1
            Next

            ' Freight is prorated only when no line was rejected, and RecalItens runs only when
            ' RatearFrete reports a change.
            If Not isFaturado And ItensSe = 0 Then If RatearFrete(0) Then RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            CalcValorPedido()
        End With

        Return True
    End Function
    ''' <summary>
    ''' Only acts on an NF-e document (DocNFE "1"); otherwise the date is accepted. CompareNFeData
    ''' returns the verdict in Item1 and an optional message in Item2, which is shown before
    ''' returning.
    ''' </summary>
    Private Function PosDocData(sender As TextBox) As Boolean
        With CType(sender.Parent, Panel)
            If .Controls("DocNFE").Text <> "1" Then Return True
            Dim vReturn = Pedidos.CompareNFeData(.Controls("DocChave").Text, sender.Text)
            If vReturn.Item2 <> "" Then MessageBox.Show(vReturn.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return vReturn.Item1
        End With
    End Function
    Private Function EscDocChave(sender As TextBox) As Boolean
        ' The date comes from the key only for an NF-e; without one, Tab passes through the disabled key
        ' and the date EscDoc opened stays open.
        If sender.Parent.Controls("DocNFe").Text = "1" Then sender.Parent.Controls("DocData").Enabled = False
        Return True
    End Function
    ''' <summary>
    ''' Returns True only for a 44-digit numeric key; any other text falls into the empty cases and
    ''' leaves the result False.
    ''' </summary>
    Private Function PosDocChave(sender As TextBox) As Boolean
        Dim ExitFunction As Boolean = False

        Select Case True
            Case Not IsNumeric(sender.Text)
            Case Not sender.Text.Length = 44
            Case Else
                Dim due = CType(sender.Parent, Panel)
                Dim dta As New DataTable
                ' Looks the key up with the Geti query; a hit copies the stored document into the
                ' panel.
                GetTable(sender, dta, "Geti")
                If dta.Rows.Count > 0 Then
                    ' Only columns mapped as elements are copied, each to the panel control with
                    ' the same name.
                    Dim Crls = (From T In dta.Columns Select CType(T, DataColumn)).
                                            Where(Function(C) C.ColumnMapping = sysSD.MappingType.Element).
                                            Select(Function(F) CType(due.Controls.Find(F.ColumnName, True).FirstOrDefault, Control)).ToList

                    OForm.Funcs.DROfControls(Crls, dta.Rows(0))

                    ' The date came from the stored document, so it is locked.
                    due.Controls("DocData").Enabled = False
                Else
                    With due
                        ' With no stored document, series and number are cut from the key: series
                        ' from characters 23 to 25 and number from 26 to 34, so a number slice
                        ' "000001234" becomes 1234 before formatting by the control's tag.
                        .Controls("DocSerie").Text = sender.Text.Substring(22, 3)
                        Dim nfNumero = CDec(sender.Text.Substring(25, 9))
                        .Controls("DocNumero").Text = OForm.XETag.Formated(.Controls("DocNumero"), False, nfNumero)
                        .Controls("DocData").Text = ""
                        ' The date is cleared and unlocked for manual entry because the key does
                        ' not supply it here.
                        .Controls("DocData").Enabled = True
                    End With
                End If
                ExitFunction = True
        End Select
        Return ExitFunction
    End Function
    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow)) As List(Of SqlParameter)
        Dim ctrs = New List(Of Control)
        Dim elms = Qry.Split(",")
        For Each elmto In elms
            Dim Elmx = Controls.Find(elmto, True).FirstOrDefault
            If Elmx IsNot Nothing Then
                ctrs.Add(Elmx)
                ' The loop keeps walking the array it started with, so reassigning elms only
                ' shrinks what the later passes see.
                elms = elms.Where(Function(T) T <> elmto).ToArray
            End If
        Next
        Dim prms = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctrs, prms, False)

        For Each poss In Rows
            For Each elmto In elms
                If poss.Table.Columns.Contains(elmto) Then
                    prms.Add(New SqlParameter("@" & elmto, poss(elmto)))
                    ' Removing the name here makes earlier rows win over later ones, so dtRemet
                    ' takes precedence over dtAdqui when both carry the column.
                    elms = elms.Where(Function(T) T <> elmto).ToArray
                End If
            Next
        Next
        For Each elmto In elms
            prms.Add(New SqlParameter("@" & elmto, DBNull.Value))
        Next

        Return prms
    End Function
    ''' <summary>
    ''' Reloads every item from the chosen price table, replacing the grid. An empty table number
    ''' only moves focus to that field and returns True. Missing event data, or any code cell still
    ''' flagged in ColorTip by CalcRowItem, stops the load and shows the reason.
    ''' </summary>
    Private Function GetTabelaPreco(sender As Galdenix.Button) As Boolean
        Select Case True
            Case Controls("TabelaPrecoNr").Text = ""
                sender.GoFocus = CStr(CInt(Controls("TabelaPrecoNr").Handle))
                Return True
            Case Not GetEventoPronto()
                MessageBox.Show("Dados faltantes para esta ação.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
        End Select
        Dim pvgc As DataGridViewCell = DGCodes.DGFindColColor(FGrade, FGrade.Columns("Codigo").Index, ColorTip)
        If pvgc IsNot Nothing Then
            MessageBox.Show(pvgc.ToolTipText & vbCr & "Código: " & pvgc.FormattedValue, Text)
            Return False
        End If

        Dim xelx = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim xe = XElement.Parse(FGrade.Columns("Codigo").HeaderCell.Tag.ToString).Element("Geti")
        Dim qry = DBSQL.Funcs.GetQuery(Name, xe.@query, xe.@number)
        If qry(0) = "" Then Return True

        ' The query's @xWhere placeholder is replaced with a filter on the price table number and
        ' the @PVendaNr parameter; the xWhere control is only a scratch holder and is emptied
        ' right after.
        Controls("xWhere").Text = " Where TI.TabelaPrecoNr=" & Aplicacao.DBNumber(Controls("TabelaPrecoNr").Text) & " And TI.PVendaNr=@PVendaNr"
        qry(0) = Replace(qry(0), "@xWhere", Controls("xWhere").Text)
        Controls("xWhere").Text = ""

        Dim poss = New List(Of DataRow), prms = New List(Of SqlParameter)
        ' Both party rows are always offered here, unlike GetItens where First can leave them out.
        poss.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
        prms = StringDataRowParameters(qry(1), poss)
        FGrade.EnterLeave = False
        dtItens.Rows.Clear()
        FGrade.Rows.Clear()
        Using da As New SqlDataAdapter(qry(0), ETL.[Global].SQLConnect)
            da.SelectCommand.Parameters.AddRange(prms.ToArray)
            da.Fill(dtItens)
        End Using
        Dim NoRecord As Boolean = dtItens.Rows.Count = 0
        With FGrade
            .Rows.Add(dtItens.Rows.Count + ItensRows)
            .Rows(0).Frozen = True
            .Rows(0).DividerHeight = 2
            .Visible = True
        End With

        If NoRecord Then Return True
        Dim Gradex = False, RowN1 = nRowItens
        With FGrade
            Controls("DIFALDestino").Text = clsPerson.DIFALDestino
            For Each drg As DataRow In dtItens.Rows
                For Each dgc As DataGridViewColumn In .Columns
                    .Rows(RowN1).Cells(dgc.Name).Value = drg(dgc.Name)
                Next
                ' Rejected lines are not counted here, so freight proration below runs regardless
                ' of them.
                CalcRowItem(drg, .Rows(RowN1))
                RowN1 += 1
            Next
            If RatearFrete(0) Then RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            CalcValorPedido()
        End With

        Return True
    End Function

#Region "Regras do Pedido"
    ''' <summary>
    ''' Prepares one item and shows the outcome on its grid row, returning False when the item's
    ''' taxation fails Fiscal.TributacaoItemValida. Mula.var is cleared first and then read as the
    ''' message the Fiscal calls leave. The row is selected only while the calculation runs.
    ''' </summary>
    Private Function CalcRowItem(dri As DataRow, dgr As DataGridViewRow) As Boolean
        Dim RetTrue As Boolean = True

        dgr.Selected = True
        Mula.var = ""
        ' Both prices become the cost rounded to curDec.Unitario places; Decimal.Round rounds
        ' halves to even, so 10.125 at two places gives 10.12.
        If dtEventos.Rows(0)("UsaPrecoCusto") Then
            'se o pedido usar o preço de custo.
            dri("PrecoVenda") = Decimal.Round(CDec(dri("PrecoCusto")), curDec.Unitario)
            dri("PrecoVendido") = Decimal.Round(CDec(dri("PrecoCusto")), curDec.Unitario)
        End If

        If Not Fiscal.TributacaoItemValida(dri, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then
            ' A "cfop" message, in any case, is replaced by the detailed explanation from
            ' DetalhaCFOP, and the row's CFOP cell is cleared.
            If Mula.var.ToLower = "cfop" Then
                Dim aCFOP = {Controls("MovimentoNr").Text, Controls("Operacao").Text, Controls("Uso").Text}
                Mula.var = Fiscal.DetalhaCFOP(aCFOP, dri, dtRemet.Rows(0), dtAdqui.Rows(0))
                dgr.Cells("CDCFOP").Value = Nothing
            End If

            dgr.Cells("Codigo").ToolTipText = Mula.var
            dgr.Cells("Codigo").Style.ForeColor = ColorTip
            ' A rejected line still gets its discount computed but skips the full CalcLinha.
            CalcDesconto(dri, dgr)
            RetTrue = False
        Else
            Fiscal.PrecoVendidoValida(dri, dtAdqui.Rows(0), dtEventos.Rows(0), dri("PrecoVendido"), "Qtde", clsPerson.VMC, 0, False)
            If Mula.var <> "" Then
                dgr.Cells("ADesconto").ToolTipText = Mula.var
                Mula.var = ""
                dgr.Cells("ADesconto").Style.ForeColor = ColorTip
            End If
            CalcLinha(dri, dgr, 0D)
        End If
        Mula.var = ""
        ' Lead time is not checked for movement "2".
        If Controls("MovimentoNr").Text <> "2" Then VDLeadTime(dgr, dri)
        dgr.Selected = False

        Return RetTrue
    End Function
    ''' <summary>
    ''' Fills the fiscal total, the general discount value and the contribution margin from the
    ''' header fields and the totals in grid row 0, after SumMercadoria refreshes them.
    ''' </summary>
    Private Sub CalcValorPedido()
        SumMercadoria()
        Dim Frete As Decimal = OForm.Funcs.CtrlValue(Controls("Frete"))
        Dim Seguro As Decimal = OForm.Funcs.CtrlValue(Controls("Seguro"))
        Dim Acrescimos As Decimal = OForm.Funcs.CtrlValue(Controls("Acrescimos"))
        Dim DescontoNC As Decimal = OForm.Funcs.CtrlValue(Controls("DescontoNC"))

        If dtItens.Rows.Count > 0 Then
            With FGrade.Rows(0)
                Dim IPI As Double = OForm.Funcs.CellValue(.Cells("vIpi"))
                Dim ICMS_ST As Double = OForm.Funcs.CellValue(.Cells("vicmsst"))
                Dim FCP_ST As Double = OForm.Funcs.CellValue(.Cells("VFCPST"))
                Dim Mercadoria As Double = OForm.Funcs.CellValue(.Cells("vMercadoria"))
                Dim vOriginal As Double = OForm.Funcs.CellValue(.Cells("vOriginal"))

                ' The general discount is a percentage of the goods: 1000 at 5 gives 50, and with
                ' freight 20 and IPI 30 the fiscal total is 1000 - 50 + 20 + 30 = 1000.
                Dim vDescontoNC = CDec(Mercadoria * CType(DescontoNC, Double) / 100)
                Controls("VDescontoNC").Text = FormatNumber(vDescontoNC, curDec.Total, , TriState.False)

                Controls("VFiscal").Text = FormatNumber(Mercadoria - vDescontoNC + Frete + Seguro + Acrescimos + IPI + ICMS_ST + FCP_ST, curDec.Total, , TriState.False)
                TTipForm.SetToolTip(Controls("VFiscal"), "Mercadoria: " & FormatNumber(Mercadoria, curDec.Total, , TriState.False) & vbCr &
                                                         "(-) Desconto Incondicional Geral: " & FormatNumber(vDescontoNC, curDec.Total, , TriState.False) & vbCr &
                                                         "(+) Frete: " & FormatNumber(Frete, curDec.Total, , TriState.False) & vbCr &
                                                         "(+) Seguro: " & FormatNumber(Seguro, curDec.Total, , TriState.False) & vbCr &
                                                         "(+) Despesas Acessórias: " & FormatNumber(Acrescimos, curDec.Total, , TriState.False) & vbCr &
                                                         "(+) IPI: " & FormatNumber(IPI, curDec.Total, , TriState.False) & vbCr &
                                                         "(+) ICMS-ST: " & FormatNumber(ICMS_ST, curDec.Total, , TriState.False) & vbCr &
                                                         "(+) FCP-ST: " & FormatNumber(FCP_ST, curDec.Total, , TriState.False))
                If Mercadoria <> 0 And vOriginal <> 0 Then
                    ' Margin is discounted goods over original value: (1000 - 50) * 100 / 1200
                    ' gives 79.17.
                    Controls("MCPedido").Text = FormatNumber((Mercadoria - vDescontoNC) * 100 / vOriginal, 2)
                    ' The warning label appears only when VMC is 1 and the margin is below the
                    ' sender's LimiteMC.
                    If clsPerson.VMC = 1 And Controls("MCPedido").Text < dtRemet.Rows(0)("LimiteMC") Then
                        Controls("lbMCPedido").Visible = True
                        TTipForm.SetToolTip(Controls("lbMCPedido"), "Margem de Contribuição = " & Controls("MCPedido").Text & "%")
                    Else
                        Controls("lbMCPedido").Visible = False
                        TTipForm.SetToolTip(Controls("lbMCPedido"), "")
                    End If
                Else
                    Controls("lbMCPedido").Visible = False
                    If dtPedido IsNot Nothing AndAlso dtPedido.Rows.Count > 0 Then
                        Controls("MCPedido").Text = dtPedido.Rows(0)("LimiteMC")
                    Else
                        Controls("MCPedido").Text = "100"
                    End If
                End If
            End With
        Else
            ' Without items the fiscal total is just freight, insurance and additional expenses.
            Controls("VDescontoNC").Text = FormatNumber(0, curDec.Total, , TriState.False)
            Controls("VFiscal").Text = FormatNumber(Frete + Seguro + Acrescimos, curDec.Total, , TriState.False)
            TTipForm.SetToolTip(Controls("VFiscal"), "Mercadoria: 0,00" & vbCr &
                                                     "(+) Frete: " & FormatNumber(Frete, curDec.Total, , TriState.False) & vbCr &
                                                     "(+) Seguro: " & FormatNumber(Seguro, curDec.Total, , TriState.False) & vbCr &
                                                     "(+) Despesas Acessórias: " & FormatNumber(Acrescimos, curDec.Total, , TriState.False))
        End If
    End Sub
    ''' <summary>
    ''' Applies a general discount percentage to every item, rejecting 100 or more; an empty field
    ''' is read as zero. VDGradeCodigo must pass first or nothing is changed.
    ''' </summary>
    Private Function CalcDescontoNC(sender As TextBox) As Boolean
        If sender.Text = "" Then sender.Text = "0,00"
        Dim RetTrue As Boolean = VDGradeCodigo(sender)
        If RetTrue Then
            If CDec(sender.Text) < 100 Then
                If dtItens.Rows.Count > 0 Then
                    Dim DescontoNC = CDec(sender.Text)
                    Dim nRow As Integer = nRowItens
                    For Each drw As DataRow In dtItens.Rows
                        drw("ADescontoNC") = DescontoNC
                        ' The value goes to both the table row and its grid row so that CalcLinha
                        ' sees the same discount on each.
                        FGrade.Rows(nRow).Cells("ADescontoNC").Value = DescontoNC
                        CalcLinha(drw, FGrade.Rows(nRow), 0D)
                        nRow += 1
                    Next
                    OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                    ' Totals are summed again after proration because RecalItens changes the
                    ' lines.
                    If RatearFrete(0) Then RecalItens() : OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                End If
                CalcValorPedido()
                Noticia.SetError(sender, "")
            Else
                ShowNoticia(sender, "Desconto deve ser inferior a 100%")
                RetTrue = False
            End If

        End If
        Return RetTrue
    End Function

    ''' <summary>
    ''' Sets Grupo and Destino from movement, countries and states; both party rows are required,
    ''' and without them the values fall back to 0.
    ''' </summary>
    Private Sub SetGrupo()
        If dtAdqui.Rows.Count > 0 And dtRemet.Rows.Count > 0 Then
            clsGrupo.SETGrupo(OForm.XETag.Text(Controls("MovimentoNr")), dtAdqui.Rows(0)("Paisa"), dtRemet.Rows(0)("Paisr"), dtAdqui.Rows(0)("UFA"), dtRemet.Rows(0)("UFR"))
            Controls("Grupo").Text = clsGrupo.Grupo
            Controls("Destino").Text = clsGrupo.Destino
        Else
            Controls("Grupo").Text = "0"
            Controls("Destino").Text = 0
        End If
    End Sub
#End Region
#End Region
End Class
