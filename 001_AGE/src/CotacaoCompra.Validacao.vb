' Validates and recalculates the item grid and header fields before a quotation is saved. Most
' routines share the FGrade grid, the dtItens table that buffers its rows, and the first rows of
' dtRemet and dtAdqui. RefreshGradeItem and UPBuffer map grid row indexes onto dtItens with an
' offset. CalcValorPedido reads its totals from grid row 0. VDDataEntry is the save gate: it runs
' the connection, user and series steps, then stops at the first check that fails.
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports AGE.DBSQL
Imports AGE.AGEDeclares
Imports AGE.Suprimentos
Imports Newtonsoft.Json

Partial Public Class CotacaoCompra
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False only when the configured query text is empty; in every other case it returns
    ''' True, even when no row comes back or the tax check fails. Those outcomes are shown on the
    ''' Codigo cell's tooltip and color instead.
    ''' </summary>
    Private Function RefreshGradeItem(nRow As Integer) As Boolean
        Dim Result As Boolean = True
        With FGrade
            .ClearSelection()
            ' The OperacaoNr header Tag must hold XML with a Get child whose query and number
            ' attributes pick the SQL; a missing Tag or a missing Get element throws.
            Dim XGet As XElement = XElement.Parse(.Columns("OperacaoNr").HeaderCell.Tag.ToString()).Element("Get")
            Dim Query() As String = DBSQL.Funcs.GetQuery(Me.Name, XGet.@query, XGet.@number)
            If Query(0) = "" Then
                Return False
            Else
                ' Keys is used only when the tax check reports the literal message "cfop".
                Dim Keys() As String = {Controls("MovimentoNr").Text, Controls("Operacao").Text, Controls("Uso").Text}
                Dim RowList As New List(Of DataRow)
                RowList.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
                ' Selecting the row and resetting the Codigo tooltip and color clears the error
                ' mark left by an earlier refresh.
                .Rows(nRow).Selected = True
                .Rows(nRow).Cells("Codigo").ToolTipText = ""
                .Rows(nRow).Cells("Codigo").Style.ForeColor = .RowsDefaultCellStyle.ForeColor
                Dim Table As New DataTable
                Dim Params As New List(Of SqlParameter)
                ' The parameters built from Query(1) are filled from the first rows of dtRemet and
                ' dtAdqui, which must exist.
                Params = StringDataRowParameters(Query(1), RowList)
                ' EditedFormattedValue reads a value still being edited; CDec throws if the cell
                ' is empty or not numeric.
                Params.Add(New SqlParameter("@ProdutoNr", CDec(FGrade.Rows(nRow).Cells("ProdutoNr").EditedFormattedValue)))
                Params.Add(New SqlParameter("@OperacaoNr", CDec(FGrade.Rows(nRow).Cells("OperacaoNr").EditedFormattedValue)))
                Params.Add(New SqlParameter("@UsoNr", CDec(FGrade.Rows(nRow).Cells("UsoNr").EditedFormattedValue)))
                Params.Add(New SqlParameter("@IPICodigo", FGrade.Rows(nRow).Cells("IPICodigo").FormattedValue))
                Using Adapter As New SqlDataAdapter(Query(0), ETL.[Global].SQLConnect)
                    Adapter.SelectCommand.Parameters.AddRange(Params.ToArray())
                    Adapter.Fill(Table)
                End Using
                If Table IsNot Nothing AndAlso Table.Rows.Count > 0 Then
                    ' Grid row nRow maps to dtItens row nRow - nRowItens, so with nRowItens = 1,
                    ' grid row 3 updates dtItens row 2.
                    Dim Row As DataRow = dtItens.Rows(nRow - nRowItens)
                    For Each Col As DataColumn In Table.Columns
                        ' Only result columns that also exist in dtItens are copied; extra query
                        ' columns are ignored.
                        If dtItens.Columns.Contains(Col.ColumnName) Then Row(Col.ColumnName) = Table.Rows(0)(Col.ColumnName)
                    Next
                    ' AcceptChanges keeps the refreshed values from being counted as pending edits
                    ' of the row.
                    Row.AcceptChanges()
                    If Not Fiscal.TributacaoItemValida(Row, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then
                        ' The tax check leaves its message in Mula.var; the message is then
                        ' cleared so that a later call does not reuse it.
                        If AGEDeclares.Mula.var.ToLower() = "cfop" Then AGEDeclares.Mula.var = Fiscal.DetalhaCFOP(Keys, Row, dtRemet.Rows(0), dtAdqui.Rows(0))
                        .Rows(nRow).Cells("Codigo").ToolTipText = AGEDeclares.Mula.var
                        AGEDeclares.Mula.var = ""
                        .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorStop
                        ' Every grid column must exist in dtItens, or the Row(name) lookup throws.
                        For Each GridCol As DataGridViewColumn In .Columns
                            .Rows(nRow).Cells(GridCol.Name).Value = Row(GridCol.Name)
                        Next
                        ' On an invalid item, CDCFOP is blanked and RecalLinha is skipped.
                        .Rows(nRow).Cells("CDCFOP").Value = Nothing
                    Else
                        For Each GridCol As DataGridViewColumn In .Columns
                            .Rows(nRow).Cells(GridCol.Name).Value = Row(GridCol.Name)
                        Next
                        RecalLinha(FGrade.Rows(nRow), 0)
                    End If
                    .Rows(nRow).Selected = False
                Else
                    ' An empty result keeps the item's old values and only marks Codigo.
                    .Rows(nRow).Cells("Codigo").ToolTipText = "CFOP Não encontrado."
                    .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorStop
                End If
            End If
        End With
        Return Result
    End Function

    Private Function PreSerie(sender As TextBox) As Boolean
        Return Pedidos.Preserie(Controls("Serie"), "PedidoCompra")
    End Function

    ''' <summary>
    ''' The day count is inclusive: issued 01/03 with forecast 05/03 gives 4 + 1 = 5 days. If
    ''' TempoReposicao is 7, then 5 &lt; 7 marks Produto with ColorStop, and the tooltip suggests
    ''' 01/03 + 7 = 08/03. VB's And evaluates all three conditions, and the check runs only when
    ''' both dates and ProdutoNr are filled.
    ''' </summary>
    Private Sub VDLeadTime(dgrv As DataGridViewRow, dr As DataRow)
        Dim Cell As DataGridViewCell = dgrv.Cells("Produto")
        Cell.Style.ForeColor = ColorFollow
        Cell.ToolTipText = ""
        If Controls("EmitidoEm").Text <> "" And Controls("PrevisaoEntrega").Text <> "" And Not dgrv.Cells("ProdutoNr").FormattedValue = "" Then
            If DateDiff("d", CDate(Controls("EmitidoEm").Text), CDate(Controls("PrevisaoEntrega").Text)) + 1 < dr("TempoReposicao") Then
                Cell.Style.ForeColor = ColorStop
                Cell.ToolTipText = "Data Pedido: " & Controls("EmitidoEm").Text & vbCr & "Lead Time: " & dr("TempoReposicao") & " dia(s)" & ControlChars.Cr & "Melhor Previsão: " & DateAdd(DateInterval.Day, CDbl(dr("TempoReposicao")), CDate(Controls("EmitidoEm").Text)).ToShortDateString()
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty manufacture date or an empty validity date passes. Otherwise the manufacture date
    ''' must not be later than dVal, and an equal date passes.
    ''' </summary>
    Private Function PosdFab(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim Result As Boolean = True
        Select Case True
            Case sender.Text = ""
            Case dgr.Cells("dVal").FormattedValue = ""
            Case Else
                Result = Date.Compare(CDate(sender.Text), CDate(dgr.Cells("dVal").FormattedValue)) <= 0
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' This mirrors PosdFab: validity must be on or after dFab, and an empty date on either side
    ''' passes.
    ''' </summary>
    Private Function PosdVal(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim Result As Boolean = True
        Select Case True
            Case sender.Text = ""
            Case dgr.Cells("dFab").FormattedValue = ""
            Case Else
                Result = Date.Compare(CDate(sender.Text), CDate(dgr.Cells("dFab").FormattedValue)) >= 0
        End Select
        Return Result
    End Function

    Private Sub SetGrupo()
        ' The group is computed only when both counterparty tables have a row; otherwise Grupo and
        ' Destino fall back to 0.
        If dtAdqui.Rows.Count > 0 And dtRemet.Rows.Count > 0 Then
            clsGrupo.SETGrupo(CInt(OForm.XETag.Text(Controls("MovimentoNr"))), CStr(dtAdqui.Rows(0)("Paisa")), CStr(dtRemet.Rows(0)("Paisr")), CStr(dtAdqui.Rows(0)("UFA")), CStr(dtRemet.Rows(0)("UFR")))
            Controls("Grupo").Text = CStr(clsGrupo.Grupo)
            Controls("Destino").Text = CStr(clsGrupo.Destino)
        Else
            Controls("Grupo").Text = "0"
            Controls("Destino").Text = CStr(0)
        End If
    End Sub

    Private Sub CalcValorPedido()
        ' SumMercadoria runs before grid row 0 is read, because row 0 supplies the merchandise,
        ' IPI, ICMS-ST and FCP-ST totals used below.
        SumMercadoria()
        Dim Frete As Decimal = CDec(OForm.Funcs.CtrlValue(Controls("Frete")))
        Dim Seguro As Decimal = CDec(OForm.Funcs.CtrlValue(Controls("Seguro")))
        Dim Acrescimos As Decimal = CDec(OForm.Funcs.CtrlValue(Controls("Acrescimos")))
        Dim DescontoNC As Decimal = CDec(OForm.Funcs.CtrlValue(Controls("DescontoNC")))
        If dtItens.Rows.Count > 0 Then
            With FGrade.Rows(0)
                Dim IPI As Double = CDbl(OForm.Funcs.CellValue(.Cells("vIpi")))
                Dim ICMSST As Double = CDbl(OForm.Funcs.CellValue(.Cells("vicmsst")))
                Dim FCPST As Double = CDbl(OForm.Funcs.CellValue(.Cells("VFCPST")))
                Dim Mercadoria As Double = CDbl(OForm.Funcs.CellValue(.Cells("vMercadoria")))
                ' DescontoNC is a percentage that applies only to merchandise. For example, with
                ' Mercadoria 1000, DescontoNC 5, Frete 20 and IPI 30, Desconto = 50 and VFiscal =
                ' 1000 - 50 + 20 + 30 = 1000.
                Dim Desconto As Decimal = CDec(Mercadoria * DescontoNC / 100)
                Controls("VDescontoNC").Text = FormatNumber(Desconto, AGEDeclares.curDec.Total, , TriState.False)
                Controls("VFiscal").Text = FormatNumber(Mercadoria - Desconto + Frete + Seguro + Acrescimos + IPI + ICMSST + FCPST, AGEDeclares.curDec.Total, , TriState.False)
                TTipForm.SetToolTip(Controls("VFiscal"), "Mercadoria: " & FormatNumber(Mercadoria, AGEDeclares.curDec.Total, , TriState.False) &
                                    vbCr & "(-) Desconto Incondicional Geral: " & FormatNumber(Desconto, AGEDeclares.curDec.Total, , TriState.False) &
                                    vbCr & "(+) Frete: " & FormatNumber(Frete, AGEDeclares.curDec.Total, , TriState.False) &
                                    vbCr & "(+) Seguro: " & FormatNumber(Seguro, AGEDeclares.curDec.Total, , TriState.False) &
                                    vbCr & "(+) Despesas Acessórias: " & FormatNumber(Acrescimos, AGEDeclares.curDec.Total, , TriState.False) &
                                    vbCr & "(+) IPI: " & FormatNumber(IPI, AGEDeclares.curDec.Total, , TriState.False) &
                                    vbCr & "(+) ICMS-ST: " & FormatNumber(ICMSST, AGEDeclares.curDec.Total, , TriState.False) &
                                    vbCr & "(+) FCP-ST: " & FormatNumber(FCPST, AGEDeclares.curDec.Total, , TriState.False))
            End With
        Else
            ' With no items, the discount is zero and the fiscal value is just freight, insurance
            ' and additional charges.
            Controls("VDescontoNC").Text = FormatNumber(0.0, AGEDeclares.curDec.Total, , TriState.False)
            Controls("VFiscal").Text = FormatNumber(Frete + Seguro + Acrescimos, AGEDeclares.curDec.Total, , TriState.False)
            TTipForm.SetToolTip(Controls("VFiscal"), "Mercadoria: 0,00" &
                                vbCr & "(+) Frete: " & FormatNumber(Frete, AGEDeclares.curDec.Total, , TriState.False) &
                                vbCr & "(+) Seguro: " & FormatNumber(Seguro, AGEDeclares.curDec.Total, , TriState.False) &
                                vbCr & "(+) Despesas Acessórias: " & FormatNumber(Acrescimos, AGEDeclares.curDec.Total, , TriState.False))
        End If
    End Sub

    Private Function CalcDescontoNC(sender As TextBox) As Boolean
        ' The value must pass VDGradeCodigo before CDec reads it. A discount of 100 or more is
        ' rejected, so 99.99 is the highest accepted value.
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

    Private Sub UpRow(dr As DataRow, dgr As DataGridViewRow)
        ' Cells are written in display order, skipping columns whose notify attribute contains
        ' ".nur.". Every remaining column name must exist in dr.
        Dim Cols = From Col In FGrade.Columns.OfType(Of DataGridViewColumn)().ToList()
                   Where Not OGrid.XECol.Attribute(Col, "notify").Contains(".nur.")
                   Order By Col.DisplayIndex
                   Select Col
        For Each GridCol As DataGridViewColumn In Cols
            dgr.Cells(GridCol.Name).Value = dr(GridCol.Name)
        Next
    End Sub

    Private Function UPBuffer(sender As DataGridViewCell) As Boolean
        Dim RowIdx As Integer = sender.RowIndex
        ' Grid row RowIdx maps to dtItens row RowIdx - 1, so the guard allows any RowIdx up to
        ' Rows.Count. A Nothing cell value is stored as DBNull; the function always returns True.
        If Not RowIdx > dtItens.Rows.Count Then
            Dim Value As Object = OGrid.XECol.CellValue(sender)
            If Value IsNot Nothing Then
                dtItens.Rows(RowIdx - 1)(sender.OwningColumn.Name) = Value
            Else
                dtItens.Rows(RowIdx - 1)(sender.OwningColumn.Name) = DBNull.Value
            End If
        End If
        Return True
    End Function

    Private Function VDActiveControl() As Boolean
        Dim Result As Boolean = True
        Select Case True
            ' A missing active control, or one whose type is not exactly TextBox (subclasses
            ' included), passes without checks.
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType() Is GetType(TextBox)
                Result = OForm.Funcs.VDActiveControl(CType(ActiveControl, TextBox))
                If Result Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ' On failure, the text is restored from the value kept in the control's "tag"
                    ' attribute.
                    ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
        Return Result
    End Function

    Private Function VDDataEntry() As Boolean
        Dim Result As Boolean = DBSQL.Funcs.CheckConnect()
        If Not Result Then Return Result
        Result = False
        SetUSer()
        PreSerie(CType(Controls("Serie"), TextBox))
        Result = False
        ' The CotacaoNr error is read before the checks run so that it can block the save later.
        Dim Msg As String = Noticia.GetError(Controls("CotacaoNr"))
        Dim HasMsg As Boolean = Msg <> ""
        ' The callleave handler on CotacaoNr is cleared while the checks move focus, so leaving
        ' that field does not run ClearPedido. It is restored afterwards.
        OForm.XETag.SetAttribute(Controls("CotacaoNr"), "callleave", "")
        ' The cases are tried in order and only up to the first true one. The checks further down,
        ' which have side effects such as messages and focus changes, run only when every earlier
        ' check passed. Result is True only when the Else case is reached.
        Select Case True
            Case Not clsAcesso.Gravar = 1
                MessageBox.Show("Usuário sem permissão de gravação.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Case Not VDActiveControl()
            Case HasMsg
                MessageBox.Show(Msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                ShowNoticia(Controls("CotacaoNr"), Msg)
                Controls("CotacaoNr").Focus()
            Case ExistNullValue()
            Case ExistNoticia(True)
            Case Not GetEventoPronto()
            Case Not VDGrid()
                Controls("Operacao").Focus()
            Case Else
                Result = True
        End Select
        OForm.XETag.SetAttribute(Controls("CotacaoNr"), "callleave", "ClearPedido")
        Return Result
    End Function

    Private Function ExistNullValue() As Boolean
        ' The search looks for the first top-level TextBox selected by its nullvalue attribute
        ' whose text is empty.
        Dim Ctrl As TextBox = CType(OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox)(), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault(), TextBox)
        Dim Found As Boolean = Ctrl IsNot Nothing
        If Not Found Then
            ' If no such box is found at the top level, the TextBoxes of BEntrega inside dkEntrega
            ' are searched the same way.
            With Controls("dkEntrega").Controls("BEntrega")
                Ctrl = CType(OForm.Controls.SelectCtrls(.Controls.OfType(Of TextBox)(), "nullvalue", True, {"0"}).Where(Function(X) X.Text = "").FirstOrDefault(), TextBox)
                Found = Ctrl IsNot Nothing
            End With
        End If
        If Found Then
            ' The caption of the empty control becomes the message title, and focus moves to that
            ' control. A True result stops VDDataEntry.
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(Ctrl), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(Ctrl)
        End If
        Return Found
    End Function
End Class
