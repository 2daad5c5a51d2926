' Handles editing of the item lines in the purchase-quotation grid. It decides whether a cell may
' be edited, accepts quantity, packaging, description, operation and use entries, and recalculates
' line and order totals. The grid FGrade and the table dtItens are kept in step by position: grid
' rows from nRowItens onward hold items, and the row just above them holds the totals that
' SumRowsCols and SumMercadoria write. Entry handlers write the new value to both grid and table,
' then call RecalLinha or RefreshGradeItem, and RecalLinha can fan out to RecalItens before
' CalcValorPedido. ResetGrade, InitPadroes and InitDefault return the form to its starting state
' for ClearPedido and CancelInput.
Imports System.ComponentModel
Imports System.Xml.Linq
Imports FragLabel
Imports FragButton
Imports FragsCheck
Imports FenvaRa

Imports System.Data.SqlClient
Imports AcbrLib.NFe
Imports AGEFin.Fin

Imports OGrid
Imports MeGrid
Imports Galdenix
Imports OForm
Imports AGEDeclares
Imports System.Numerics

Partial Public Class CotacaoCompra
    Inherits System.Windows.Forms.Form

    'Datatable permanentes para todo o ciclo de pedido 

    'Classe de perrmissão da operação pela finalidade/finnota2/tipoimportação 

    Private Sub RecalLinha(dgr As DataGridViewRow, Optional ZeraSaldo As Integer = 0)

        'Recálculo do Saldo
        With dtItens.Rows(dgr.Index - 1)
            ' Recalculates one edited line and then the order. The grid row maps to the data row
            ' by subtracting one, so the first item grid row is data row 0. Pending changes are
            ' accepted first. After CalcLinha the totals row is re-summed, and when RatearFrete(0)
            ' reports that freight was reapportioned, every line is recomputed and summed again,
            ' so lines other than the edited one are refreshed too.
            .AcceptChanges()

            CalcLinha(dtItens.Rows(dgr.Index - 1), dgr, 0)
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)

            If RatearFrete(0) Then
                RecalItens()
                OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            End If

            CalcValorPedido()

        End With

    End Sub


    ''' <summary>
    ''' Recomputes one item row in place: volumes, freight share, taxes and discounts, then copies
    ''' the row to the grid and accepts its changes. Volumes round the package count up, so 2.3
    ''' packages gives 3. The quantity column name is read from the grid at ColQtde and the DIFAL
    ''' setting from the DIFALDestino text box, whereas RecalItens uses fixed values for both.
    ''' </summary>
    Private Sub CalcLinha(dri As DataRow, dgr As DataGridViewRow, vRateio As Decimal)

        'Cálculo da Quantidade de Volumes
        dri.Item("Volume") = Math.Ceiling(dri("QtdeEmb"))

        'Cálculo do Rateio de Frete 
        Fiscal.FreteItem(dri, dtEventos.Rows(0), dgr.DataGridView.Columns(ColQtde).Name)

        'Cálculo da Tributação 
        Fiscal.TributacaoItem(dri, dtRemet.Rows(0), dtAdqui.Rows(0), dgr.DataGridView.Columns(ColQtde).Name,
                       vRateio, Me.Controls("DIFALDestino").Text)

        CalcDesconto(dri, dgr)

        'Update do DataGridViewRow 
        UpRow(dri, dgr)

        ' Accepting clears the row's modified state, so the next edit starts from these computed
        ' values.
        dri.AcceptChanges()

    End Sub

    Private Sub SumMercadoria()

        ' Only rows flagged IndTot count toward the merchandise total; with 100 in a flagged row
        ' and 50 in an unflagged one, the totals row gets 100.
        Dim vTotItens As Decimal = (From dr As DataRow In dtItens
                                    Where Convert.ToBoolean(dr.Item("IndTot"))
                                    Select Convert.ToDecimal(dr("VMercadoria"))
                          ).Sum()

        'Cabeçalho do Pedido 
        FGrade.Rows(nRowItens - 1).Cells("VMercadoria").Value = vTotItens

    End Sub

    Private Sub RecalItens()

        ' F walks grid rows from the first item row and advances once per data row, so the loop
        ' relies on table order matching grid order.
        Dim F As Integer = nRowItens, vOutros As Decimal

        ' Without an events row, dtEventos.Rows(0) would raise, so nothing is recalculated.
        If dtEventos.Rows.Count = 0 Then Exit Sub

        'Início da Row do Pedido 
        For Each dri As DataRow In dtItens.Rows

            ' The line's freight, insurance and surcharges are summed and rounded half away from
            ' zero to EDec.Total places, then passed to the tax calculation as the apportioned
            ' amount. Unlike CalcLinha, the quantity column is always "Qtde" and the DIFAL setting
            ' comes from clsPerson.
            vOutros = Decimal.Round(dri("vffrete") + dri("vfseguro") + dri("vfacrescimos"), EDec.Total,
                                      MidpointRounding.AwayFromZero)

            'Cálculo do Rateio de Frete 
            Fiscal.FreteItem(dri, dtEventos.Rows(0), "Qtde")

            'Cálculo da Tributação 
            Fiscal.TributacaoItem(dri, dtRemet.Rows(0), dtAdqui.Rows(0), "Qtde", vOutros,
                           clsPerson.DIFALDestino)

            'Update do DataGridViewRow 
            Aplicacao.dtrowTodgrow(dri, FGrade.Rows(F))

            F = F + 1

        Next
        dtItens.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Derives per-unit and line discounts. The plain discount is list price minus sold price, and
    ''' the NC discount is ADescontoNC percent of the sold price. Example: PrecoVenda 10,
    ''' PrecoVendido 9, ADescontoNC 5 and Qtde 4 give VDesconto 1, VDescontoNC 0.45 and tDesconto (1
    ''' + 0.45) × 4 = 5.80.
    ''' </summary>
    Private Sub CalcDesconto(dr As DataRow, dgr As DataGridViewRow)

        Dim vDesconto As Decimal = dr("PrecoVenda") - dr("PrecoVendido")
        Dim vDescontoNC As Decimal = (dr("ADescontoNC") * dr("PrecoVendido")) / 100

        ' A sale above list price would give a negative difference, which is recorded as no
        ' discount.
        If vDesconto < 0 Then vDesconto = 0

        dr("VDesconto") = Decimal.Round(vDesconto, curDec.Desconto, MidpointRounding.AwayFromZero)
        dgr.Cells("VDesconto").Value = dr("VDesconto")

        dr("VDescontoNC") = Decimal.Round(vDescontoNC, curDec.Desconto, MidpointRounding.AwayFromZero)
        dgr.Cells("VDescontoNC").Value = dr("VDescontoNC")

        ' The line total uses the unrounded unit values and rounds once to curDec.Total places,
        ' half away from zero.
        dr("tDesconto") = Decimal.Round((vDescontoNC + vDesconto) * dr("Qtde"), curDec.Total, MidpointRounding.AwayFromZero)
        dgr.Cells("tDesconto").Value = dr("tDesconto")

    End Sub

    ''' <summary>
    ''' Always returns True after filling the status fields from AGENFE and loading parameters.
    ''' </summary>
    Private Function SetComps() As Boolean

        SetComps = True

        Controls("InStatus").Text = AGENFE.CreateInStatus() 'Pre-visão
        Controls("ChaveStatus").Text = AGENFE.StatusFaturado() 'Faturado
        GetParametros()

    End Function


    ''' <summary>
    ''' Returns True when line editing must be blocked. The result starts False, and each test exits
    ''' as soon as one holds, so later tests run only when earlier ones pass.
    ''' </summary>
    Private Function ReleaseGrade(sender As DataGridViewRow) As Boolean

        Dim dgvCell As DataGridViewCell = sender.DataGridView.CurrentCell

        Dim nRow As Integer = dgvCell.RowIndex

        'Bloqueia a Edição de Linhas da Tabela 
        ReleaseGrade = ReleaseGrade Or Controls("dkEntrega").Visible
        If ReleaseGrade Then Exit Function

        ' Row 0 is the frozen totals row, so it is never editable; this test also guarantees that
        ' nRow - 1 is a valid index for the next test.
        ReleaseGrade = ReleaseGrade Or (nRow < 1)
        If ReleaseGrade Then Exit Function

        ' A line can be edited only if the row above it already has a code, except the first item
        ' row. And evaluates both sides, which works here because nRow is at least 1.
        ReleaseGrade = ReleaseGrade Or (nRow > 1 And sender.DataGridView.Rows(nRow - 1).Cells("Codigo").Value Is Nothing)
        If ReleaseGrade Then Exit Function

        ReleaseGrade = ReleaseGrade Or (GetEventoPronto() = False)
        If ReleaseGrade Then Exit Function

        'Bloqueio na Geração de NFe 
        ReleaseGrade = ReleaseGrade Or (AGENFE.CreateInStatus().Contains(String.Format("{0:000}", CDec(XETag.Text(Controls("ComprovanteStatus"))))))
        ' The preceding test formats the comprovante status with three digits (5 becomes "005")
        ' and looks it up in the pre-view status list from AGENFE; CDec raises if the status text
        ' is not numeric.
        If ReleaseGrade Then Exit Function

        ReleaseGrade = ReleaseGrade Or (clsPerson.ModoInsert = 2)
        If ReleaseGrade Then Exit Function

        ReleaseGrade = ReleaseGrade Or (clsAcesso.Gravar <> 1)
        If ReleaseGrade Then Exit Function

        ReleaseGrade = ReleaseGrade Or (ExistNoticia(False))
        If ReleaseGrade Then Exit Function

        ReleaseGrade = ReleaseGrade Or (Controls("MovimentoNr").Text = "3") 'Devolução 
        If ReleaseGrade Then Exit Function

        ' A code cell painted ColorStop anywhere in the grid blocks every line, not just the
        ' flagged one.
        ReleaseGrade = ReleaseGrade Or (DGCodes.DGFindColColor(sender.DataGridView, sender.DataGridView.Columns("Codigo").Index, ColorStop) IsNot Nothing)
        If ReleaseGrade Then Exit Function

    End Function

    ''' <summary>
    ''' Applies the same gating as ReleaseGrade to the operation and use cells, with different
    ''' tests. The current row must already hold a product, and purchase movements (MovimentoNr "2")
    ''' are blocked. Neither the return movement nor ColorStop cells are checked.
    ''' </summary>
    Private Function ReleaseOpUso(sender As DataGridViewRow) As Boolean

        Dim dgvCell As DataGridViewCell = sender.DataGridView.CurrentCell

        Dim nRow As Integer = dgvCell.RowIndex

        'Bloqueia a Edição de Linhas da Tabela 
        ReleaseOpUso = ReleaseOpUso Or Controls("dkEntrega").Visible
        If ReleaseOpUso Then Exit Function

        ReleaseOpUso = ReleaseOpUso Or (nRow < 1)
        If ReleaseOpUso Then Exit Function

        ReleaseOpUso = ReleaseOpUso Or (nRow > 1 And sender.DataGridView.Rows(nRow - 1).Cells("Codigo").Value Is Nothing)
        If ReleaseOpUso Then Exit Function

        ReleaseOpUso = ReleaseOpUso Or (FGrade.Rows(nRow).Cells("ProdutoNr").Value Is Nothing)
        If ReleaseOpUso Then Exit Function

        ReleaseOpUso = ReleaseOpUso Or (GetEventoPronto() = False)
        If ReleaseOpUso Then Exit Function

        'Bloqueio na Geração de NFe 
        ReleaseOpUso = ReleaseOpUso Or (AGENFE.CreateInStatus().Contains(String.Format("{0:000}", CDec(XETag.Text(Controls("ComprovanteStatus"))))))
        If ReleaseOpUso Then Exit Function

        ReleaseOpUso = ReleaseOpUso Or (clsPerson.ModoInsert = 2 Or Controls("MovimentoNr").Text = "2") 'Compra 
        If ReleaseOpUso Then Exit Function

        ReleaseOpUso = ReleaseOpUso Or (clsAcesso.Gravar <> 1)
        If ReleaseOpUso Then Exit Function

        ReleaseOpUso = ReleaseOpUso Or (ExistNoticia(False))
        If ReleaseOpUso Then Exit Function

    End Function

    ''' <summary>
    ''' ReleaseCodigo is set True before the comparison, so the If exits with True exactly when
    ''' ReleaseGrade blocks. Otherwise the code cell is editable only when the brVisoes tag
    ''' attribute, compared in lower case, is cmdcomercial.
    ''' </summary>
    Private Function ReleaseCodigo(sender As DataGridViewRow) As Boolean

        ReleaseCodigo = True
        If ReleaseCodigo = ReleaseGrade(sender) Then Exit Function

        Dim xTag As XElement = New XElement(XElement.Parse(Controls("brVisoes").Tag.ToString()))

        ReleaseCodigo = (xTag.Attribute("tag").Value.ToLower() <> "cmdcomercial") 'Pedidos de Compra 

    End Function

    ''' <summary>
    ''' Uses the same True-comparison pattern. The cell is blocked when the grid is blocked or the
    ''' view is not cmdcomercial. A row with EditaDescr 1 is editable whatever its code; otherwise
    ''' the product cell stays open only while the code cell is empty.
    ''' </summary>
    Private Function ReleaseProduto(sender As DataGridViewRow) As Boolean

        Dim xTag As XElement = New XElement(XElement.Parse(Controls("brVisoes").Tag.ToString()))

        ReleaseProduto = True
        If ReleaseProduto = ReleaseGrade(sender) Then Exit Function

        If ReleaseProduto = (xTag.Attribute("tag").Value.ToLower() <> "cmdcomercial") Then Exit Function 'Pedidos de Compra 

        ' ReleaseProduto is still True here, so this returns False (editable) exactly when
        ' EditaDescr is 1.
        If ReleaseProduto = (sender.Cells("EditaDescr").Value = 1) Then Return False

        ReleaseProduto = Not (sender.Cells("Codigo").FormattedValue = "")

    End Function

    ''' <summary>
    ''' Blocks the cell when the grid is blocked or the row has no product yet.
    ''' </summary>
    Private Function ReleaseCells(sender As DataGridViewRow) As Boolean

        'Bloqueia a Edição de Linhas da Tabela 
        ReleaseCells = True
        If ReleaseCells = ReleaseGrade(sender) Then Exit Function

        ReleaseCells = sender.Cells("ProdutoNr").Value Is Nothing

    End Function

    ''' <summary>
    ''' Applies the same rule as ReleaseCells to the quantity column.
    ''' </summary>
    Private Function ReleaseQtde(sender As DataGridViewRow) As Boolean

        'Bloqueia a Edição de Linhas da Tabela 
        ReleaseQtde = True
        If ReleaseQtde = ReleaseGrade(sender) Then Exit Function

        ReleaseQtde = (sender.Cells("ProdutoNr").Value Is Nothing)

    End Function


    ''' <summary>
    ''' Converts a package count typed in sender into units. The decimal places come from the
    ''' "decimal" attribute in the Qtde header tag, and Decimal.Round without a mode rounds half to
    ''' even. Example: 2.5 packages with EmbFator 12 gives Qtde 30. Both values are stored in grid
    ''' and table before PosQtde validates them.
    ''' </summary>
    Private Function PosQtdeEmb(sender As Control, dgr As DataGridViewRow) As Boolean

        Dim nDec As Integer = XElement.Parse(dgr.Cells("Qtde").OwningColumn.HeaderCell.Tag).@<decimal>,
            vSoma As Decimal = sender.Text, vSoma1 As Decimal

        vSoma1 = Decimal.Round((vSoma * dgr.Cells("EmbFator").Value), nDec)

        With dtItens.Rows(dgr.Index - nRowItens)
            .Item("QtdeEmb") = vSoma
            dgr.Cells("Qtde").Value = vSoma1
            .Item("Qtde") = vSoma1
        End With

        Return PosQtde(dgr)

    End Function

    ''' <summary>
    ''' Validates the grid quantity against the item's minimum and multiple lot through
    ''' clsLoteMinimo, and in ModoInsert 1 also against the ordered quantity QTPedido. Only an
    ''' accepted quantity is written to the data row and recalculated; the result tells the caller
    ''' whether the entry stands.
    ''' </summary>
    Private Function PosQtde(dgr As DataGridViewRow) As Boolean

        Dim vSoma As Decimal = dgr.Cells("Qtde").Value

        With dtItens.Rows(dgr.Index - 1)

            PosQtde = clsLoteMinimo.LoteMin(vSoma, .Item("LoteMinimo"), .Item("LoteMultiplo"))

            If PosQtde Then
                If clsPerson.ModoInsert = 1 Then
                    If vSoma > .Item("QTPedido") Then PosQtde = False
                End If
            Else
                ' A zero quantity fails the lot test but is still accepted in ModoInsert 1, so a
                ' line can be cleared. It is written, recalculated and returns True at once.
                If clsPerson.ModoInsert = 1 And vSoma = 0 Then

                    .Item("Qtde") = vSoma

                    'Recálculo do Saldo
                    RecalLinha(dgr)
                    PosQtde = True

                    Exit Function

                End If
            End If


            If PosQtde Then

                .Item("Qtde") = vSoma

                'Recálculo do Saldo
                RecalLinha(dgr)

            End If

            ' The row's changes are accepted on both paths that reach this point.
            .AcceptChanges()

        End With

    End Function

    ''' <summary>
    ''' Blocks the cell first when the comprovante status is in the pre-view list, then when
    ''' ReleaseGrade blocks, and otherwise only while the row has no product. Each If compares
    ''' against True, so it exits with True.
    ''' </summary>
    Private Function ReleaseValor(sender As DataGridViewRow) As Boolean

        ReleaseValor = True
        'Bloqueio na Geração de NFe 
        If ReleaseValor = (AGENFE.CreateInStatus().Contains(String.Format("{0:000}", CDec(XETag.Text(Controls("ComprovanteStatus")))))) Then Exit Function

        If ReleaseValor = ReleaseGrade(sender) Then Exit Function

        ReleaseValor = sender.Cells("ProdutoNr").Value Is Nothing

    End Function

    ''' <summary>
    ''' Rebuilds both grids empty, with EnterLeave turned off while rows are cleared and added and
    ''' back on afterward. FGrade gets ItensRows blank rows with row 0 and the Codigo column frozen.
    ''' The QtdeEmb header tag loses its defaultvalue and focusfound settings.
    ''' </summary>
    Private Sub ResetGrade()

        dtItens.Rows.Clear()

        With FGrade

            .EnterLeave = False
            .Rows.Clear()
            .Rows.Add(ItensRows)
            .Rows(0).Frozen = True
            .Columns("Codigo").Frozen = True
            .Rows(0).DividerHeight = 2

            Dim xCol1 As XElement = XElement.Parse(.Columns("QtdeEmb").HeaderCell.Tag)
            xCol1.SetAttributeValue("defaultvalue", "")
            xCol1.SetAttributeValue("focusfound", "")
            .Columns("QtdeEmb").HeaderCell.Tag = xCol1.ToString()
            .EnterLeave = True
        End With

        With fgDocs

            .EnterLeave = False
            .Rows.Clear()
            .EnterLeave = True

        End With

    End Sub

    ''' <summary>
    ''' Clears the order but keeps the header. Every top-level text box whose TabIndex is at most
    ''' that of Serie is saved before the reset and written back after InitDefault, so those values
    ''' win over the defaults. Always returns True.
    ''' </summary>
    Private Function ClearPedido(sender As TextBox) As Boolean

        Dim nTabSerie As Integer = Me.Controls("Serie").TabIndex

        Dim TxtDefault = (From T As TextBox In Me.Controls.OfType(Of TextBox)
                          Where T.TabIndex <= nTabSerie
                          Select T.Name, T.Text
                         ).ToArray()

        ClearNoticia(sender)

        ResetGrade()

        ext.LoadMoment(Me, True)

        'Init padroes
        InitPadroes()
        InitDefault()

        'Ajusta os campos moeda 
        DGVVFCols(XETag.Attribute(Controls("cmdComercial"), "relation"))
        SetbrVisoes(Controls("cmdComercial"))

        'Re-Ajusta as especificações da tag 
        For Each dtf In TxtDefault

            Controls(dtf.Name).Text = dtf.Text

        Next

        Return True

    End Function

    ''' <summary>
    ''' Abandons the current entry. CheckExitForm yields the control being left, the grids and order
    ''' tables are emptied, and ModoInsert returns to 0. Serie goes back to the defaultvalue in its
    ''' tag, focus moves to Operacao, and that control's text handlers are reattached at the end.
    ''' </summary>
    Private Sub CancelInput()

        Dim ctrl As Control

        System.Windows.Forms.Cursor.Current = Cursors.Default

        ctrl = CheckExitForm()

        ResetGrade()

        Noticia.Clear()
        ext.LoadMoment(Me, True)
        dtPedido.Rows.Clear()
        dtRemet.Rows.Clear()

        clsPerson.ModoInsert = 0
        ext.LoadMoment(Me, True)

        'Init padroes
        InitPadroes()
        InitDefault()

        'Ajusta Serie 
        Controls("Serie").Text = XElement.Parse(Controls("Serie").Tag).Attribute("defaultvalue").Value

        Controls("Operacao").Focus()

        'Ajusta os campos moeda 
        DGVVFCols(XETag.Attribute(Controls("cmdComercial"), "relation"))
        SetbrVisoes(Controls("cmdComercial"))

        If Not ctrl Is Nothing Then RestoreTextValidating(ctrl)

    End Sub

    ''' <summary>
    ''' Leave is removed before being added, so that handler is not subscribed twice; Validating and
    ''' Validated are added without removal.
    ''' </summary>
    Private Sub RestoreTextValidating(sender As TextBox)

        RemoveHandler sender.Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler sender.Leave, AddressOf OForm.Funcs.TextLeave
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated

    End Sub

    ''' <summary>
    ''' Colors the cotação number and delivery forecast with ColorFollow, clears the status text and
    ''' blanks the tooltips of seven fields.
    ''' </summary>
    Private Sub InitPadroes()

        'Atualiza Descrições do ToolTip 
        Controls("CotacaoNr").ForeColor = ColorFollow
        Controls("PrevisaoEntrega").ForeColor = ColorFollow

        Controls("PedidoStatus").Text = ""

        For Each c As String In (New String() _
                {"CotacaoNr", "PrevisaoEntrega", "Colaborador", "CDC", "VFiscal", "PedidoStatus", "Projeto"})

            TTipForm.SetToolTip(Controls(c), "")

        Next

    End Sub

    ''' <summary>
    ''' Sets the NC discount and fiscal value fields to zero with curDec.Total decimals, takes DIFAL
    ''' from clsPerson, and resets ModoInsert and SobTabela.
    ''' </summary>
    Private Sub InitDefault()

        'Não possui Desconto de NC nas saídas mas apenas nas entradas 
        Noticia.Clear()

        'Não possui DescontoNC nesse modelo 
        Controls("DescontoNC").Text = FormatNumber(0.0, curDec.Total, , TriState.False)
        Controls("VDescontoNC").Text = FormatNumber(0.0, curDec.Total, , TriState.False)

        'Valor zerado, pois obrigatório para NFe futura 
        Controls("VFiscal").Text = FormatNumber(0.0, curDec.Total, , TriState.False)

        Controls("DIFALDestino").Text = clsPerson.DIFALDestino

        'Pré-visão 
        Controls("InStatus").Text = AGENFE.CreateInStatus()
        ' The pre-view status is also stored as the tag's defaultvalue, so the default follows the
        ' value just set.
        XETag.SetAttribute(Controls("InStatus"), "defaultvalue", Controls("InStatus").Text)

        'Finalidade é obtida do Default e não do Último registro 
        Controls("MovimentoNr").Text = XETag.Text(Controls("MovimentoNr"))
        Controls("FinalidadeNr").Text = XETag.Text(Controls("FinalidadeNr"))

        clsPerson.ModoInsert = 0
        clsPerson.SobTabela = False

    End Sub

    ''' <summary>
    ''' Fails validation while any code in the data grid is painted ColorStop, showing that cell's
    ''' tooltip and code in a notice.
    ''' </summary>
    Private Function VDGradeCodigo(sender As Control) As Boolean

        Dim dgr As Grid = Me.Controls("dgDados"), DGCell As DataGridViewCell

        DGCell = DGCodes.DGFindColColor(dgr, dgr.Columns("Codigo").Index, ColorStop)
        If DGCell IsNot Nothing Then
            ShowNoticia(sender, DGCell.ToolTipText & Environment.NewLine & "Código: " & DGCell.FormattedValue)
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Delegates to GetCodigo for the current row; dgr is not used.
    ''' </summary>
    Private Function EscCodigo(sender As Control, dgr As DataGridViewRow) As Boolean

        EscCodigo = GetCodigo(sender, FGrade.CurrentRow)

    End Function

    ''' <summary>
    ''' Runs the code lookup as if the edited code had been typed into a control: a temporary
    ''' Control takes the code as its text and the Codigo header tag as its tag. When the lookup
    ''' fails with a message, the message is copied into the Browse element of sender's tag.
    ''' </summary>
    Private Function EscProduto(sender As Control, dgr As DataGridViewRow) As Boolean

        Dim xCtrl As Control = New Control(dgr.Cells("Codigo").EditedFormattedValue)
        xCtrl.Tag = FGrade.Columns("Codigo").HeaderCell.Tag

        EscProduto = GetCodigo(xCtrl, FGrade.CurrentRow)

        If Not EscProduto And XETag.Attribute(xCtrl, "msg") <> "" Then
            Dim xTag As XElement = New XElement(XElement.Parse(sender.Tag))
            xTag.Element("Browse").SetAttributeValue("msg", XETag.Attribute(xCtrl, "msg"))
            sender.Tag = xTag.ToString()
        End If

    End Function

    ''' <summary>
    ''' When the row allows a free description (EditaDescr 1), the typed text becomes both ITProduto
    ''' and Produto; otherwise nothing changes. Always returns True.
    ''' </summary>
    Private Function PosProduto(sender As Control, dgr As DataGridViewRow) As Boolean

        Dim vVal As Object = XECol.CellValue(dgr.Cells("EditaDescr"))

        If vVal = 1 Then
            dgr.Cells("ITProduto").Value = sender.Text
            dtItens.Rows(dgr.Index - 1).Item("ITProduto") = sender.Text
            dtItens.Rows(dgr.Index - 1).Item("Produto") = sender.Text
        End If

        Return True

    End Function
    ''' <summary>
    ''' Copies the packaging picked in dgr into the current row and derives package quantity and
    ''' price from its factor. Example: Qtde 24, PrecoVendido 3 and EmbFator 12 give QtdeEmb 2 and
    ''' PrecoEmb 36. All five values are then mirrored to the data row at F - nRowItens.
    ''' </summary>
    Private Function EscEmbalagem(sender As Control, dgr As DataGridViewRow) As Boolean

        Dim dgRow As DataGridViewRow = FGrade.CurrentRow, F As Integer = dgRow.Index

        With dgRow
            .Cells("Embalagem").Value = dgr.Cells("Embalagem").Value
            .Cells("EmbFator").Value = dgr.Cells("EmbFator").Value
            .Cells("EmbTranspNr").Value = dgr.Cells("EmbTranspNr").Value

            .Cells("QtdeEmb").Value = .Cells("Qtde").Value / dgr.Cells("EmbFator").Value
            .Cells("PrecoEmb").Value = .Cells("PrecoVendido").Value * dgr.Cells("EmbFator").Value

            'GRIDToDatatable Embalagem 
            dtItens(F - nRowItens).Item("Embalagem") = .Cells("Embalagem").Value
            dtItens(F - nRowItens).Item("EmbFator") = .Cells("EmbFator").Value
            dtItens(F - nRowItens).Item("EmbTranspNr") = .Cells("EmbTranspNr").Value
            dtItens(F - nRowItens).Item("QtdeEmb") = .Cells("QtdeEmb").Value
            dtItens(F - nRowItens).Item("PrecoEmb") = .Cells("PrecoEmb").Value

        End With

        Return True

    End Function

    ''' <summary>
    ''' Copies the chosen operation into the current grid row and data row, then refreshes the line
    ''' through RefreshGradeItem and returns its result, showing a wait cursor meanwhile.
    ''' </summary>
    Private Function EscGOperacao(sender As Control, dgr As DataGridViewRow) As Boolean

        Cursor = Cursors.WaitCursor

        Dim dgRow As DataGridViewRow = FGrade.CurrentRow, F As Integer = dgRow.Index

        FGrade.Rows(F).Cells("Operacao").Value = dgr.Cells("Operacao").Value
        FGrade.Rows(F).Cells("OperacaoNr").Value = dgr.Cells("OperacaoNr").Value

        dtItens(F - nRowItens).Item("Operacao") = dgr.Cells("Operacao").Value
        dtItens(F - nRowItens).Item("OperacaoNr") = dgr.Cells("OperacaoNr").Value

        EscGOperacao = RefreshGradeItem(F)

        Cursor = Cursors.Default

    End Function

    ''' <summary>
    ''' Does the same as EscGOperacao for the use fields Uso and UsoNr.
    ''' </summary>
    Private Function EscGUso(sender As Control, dgr As DataGridViewRow) As Boolean

        Cursor = Cursors.WaitCursor

        Dim dgRow As DataGridViewRow = FGrade.CurrentRow, F As Integer = dgRow.Index

        FGrade.Rows(F).Cells("Uso").Value = dgr.Cells("Uso").Value
        FGrade.Rows(F).Cells("UsoNr").Value = dgr.Cells("UsoNr").Value

        dtItens(F - nRowItens).Item("Uso") = dgr.Cells("Uso").Value
        dtItens(F - nRowItens).Item("UsoNr") = dgr.Cells("UsoNr").Value

        EscGUso = RefreshGradeItem(F)

        Cursor = Cursors.Default

    End Function

End Class
