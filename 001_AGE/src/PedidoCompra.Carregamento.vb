' Loads and maintains a purchase order form: it resets defaults, handles picks from grid lookups,
' and fills the form when an order number is confirmed. Each lookup handler writes the picked
' values both to the FGrade row and to the matching dtItens row; grid row n maps to table row n -
' nRowItens. PosPedidoNr copies the returned order row into the controls, into dtPedido, and into
' the one-row tables dtAdqui, dtRemet and dtPlano, then loads events, items and document
' references. TruePedidoNr then enables or disables controls from the error state and the dtPedido
' contents, so it relies on PosPedidoNr having filled dtPedido first.
Imports System.ComponentModel
Imports Frag3s.Computador
Imports Frag3s.Mensagem
Imports Frags.Entities
Imports Frags.Reports
Imports Frags.Repository
Imports Frags.Windows
Imports Microsoft.Reporting.WinForms

Partial Public Class PedidoCompra
    Inherits Form

    ''' <summary>
    ''' Zeroes the discount and fiscal totals using curDec.Total decimal places and creates a fresh
    ''' InStatus. It also resets the clsPerson mode flags so no insert, table or balance mode
    ''' carries over from a previous order.
    ''' </summary>
    Private Sub InitDefault()
        Noticia.Clear()
        Controls("lbCaption").Text = "Entrada - Pedido"

        Controls("DescontoNC").Text = FormatNumber(0, curDec.Total, , TriState.False)
        Controls("VDescontoNC").Text = FormatNumber(0, curDec.Total, , TriState.False)
        Controls("VFiscal").Text = FormatNumber(0, curDec.Total, , TriState.False)
        Controls("DIFALDestino").Text = clsPerson.DIFALDestino
        Controls("InStatus").Text = AGENFe.CreateInStatus()
        ' Stores the generated status as the control's "defaultvalue" tag attribute, so later
        ' clears can restore this value instead of blanking it.
        OForm.XETag.SetAttribute(Controls("InStatus"), "defaultvalue", Controls("InStatus").Text)
        Controls("MovimentoNr").Text = OForm.XETag.Text(Controls("MovimentoNr"))
        Controls("FinalidadeNr").Text = OForm.XETag.Text(Controls("FinalidadeNr"))

        TTipForm.SetToolTip(Controls("lkColaborador"), "Título(s) Aberto(s)")

        clsPerson.ModoInsert = 0
        clsPerson.SobTabela = False
        clsPerson.PedidoSaldo = False
    End Sub

    ''' <summary>
    ''' Looks for a Codigo cell marked with ColorStop. If one is found, its tooltip and code are
    ''' shown as a notice and False stops validation; True means no code is flagged.
    ''' </summary>
    Private Function VDGradeCodigo(ByVal sender As Control) As Boolean
        With DirectCast(Controls("dgDados"), MeGrid.Grid)
            Dim cel = DGCodes.DGFindColColor(Controls("dgDados"), .Columns("Codigo").Index, ColorStop)
            If Not cel Is Nothing Then
                ShowNoticia(sender, cel.ToolTipText & Environment.NewLine _
                                & "Código: " & cel.FormattedValue)
                Return False
            End If
        End With
        Return True
    End Function

    Private Function EscCodigo(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        ' The dgr argument is ignored; the code is validated against the grid's current row.
        Return GetCodigo(sender, FGrade.CurrentRow)
    End Function

    Private Function EscProduto(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        ' Builds a throwaway control that carries the edited code and the Codigo header tag, so
        ' GetCodigo validates it as if the code had been typed into the column.
        Dim ocb As New Control(dgr.Cells("Codigo").EditedFormattedValue)
        ocb.Tag = FGrade.Columns("Codigo").HeaderCell.Tag
        Dim blRetorno = GetCodigo(ocb, FGrade.CurrentRow)
        ' On failure with a message, copies that message into the Browse element of the sender's
        ' XML tag. This requires sender.Tag to hold XML with a Browse child.
        If Not blRetorno And OForm.XETag.Attribute(ocb, "msg") <> "" Then
            Dim XE As New XElement(XElement.Parse(CType(sender.Tag, String)))
            XE.Element("Browse").SetAttributeValue("msg", OForm.XETag.Attribute(ocb, "msg"))
            sender.Tag = XE.ToString
        End If
        Return blRetorno
    End Function

    Private Function PosProduto(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean

        ' Only rows whose EditaDescr value is 1 take the typed description. Here the table row is
        ' one behind the grid row: grid row 3 writes table row 2. The method always returns True.
        Dim editanr = OGrid.XECol.CellValue(dgr.Cells("EditaDescr"))
        If editanr = 1 Then
            dgr.Cells("ITProduto").Value = sender.Text
            dtItens.Rows(dgr.Index - 1)("ITProduto") = sender.Text
            dtItens.Rows(dgr.Index - 1)("Produto") = sender.Text
        End If

        Return True
    End Function

    Private Function EscEmbalagem(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        Dim rwGrade = FGrade.CurrentRow
        Dim nRwCurrent = rwGrade.Index
        rwGrade.Cells("Embalagem").Value = dgr.Cells("Embalagem").Value
        rwGrade.Cells("EmbFator").Value = dgr.Cells("EmbFator").Value
        rwGrade.Cells("EmbTranspNr").Value = dgr.Cells("EmbTranspNr").Value
        ' Derives the packaged quantity and price from the chosen factor. For example, Qtde 24
        ' with EmbFator 12 gives QtdeEmb 2, and PrecoVendido 1.50 gives PrecoEmb 18.
        rwGrade.Cells("QtdeEmb").Value = rwGrade.Cells("Qtde").Value / dgr.Cells("EmbFator").Value
        rwGrade.Cells("PrecoEmb").Value = rwGrade.Cells("PrecoVendido").Value * dgr.Cells("EmbFator").Value
        ' Mirrors the grid values into dtItens, offset by nRowItens, so the table matches what is
        ' shown.
        dtItens(nRwCurrent - nRowItens)("Embalagem") = rwGrade.Cells("Embalagem").Value
        dtItens(nRwCurrent - nRowItens)("EmbFator") = rwGrade.Cells("EmbFator").Value
        dtItens(nRwCurrent - nRowItens)("EmbTranspNr") = rwGrade.Cells("EmbTranspNr").Value
        dtItens(nRwCurrent - nRowItens)("QtdeEmb") = rwGrade.Cells("QtdeEmb").Value
        dtItens(nRwCurrent - nRowItens)("PrecoEmb") = rwGrade.Cells("PrecoEmb").Value

        Return True
    End Function

    Private Function EscGOperacao(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean

        Cursor = Cursors.WaitCursor
        Dim n = FGrade.CurrentRow.Index
        FGrade.Rows(n).Cells("Operacao").Value = dgr.Cells("Operacao").Value
        FGrade.Rows(n).Cells("OperacaoNr").Value = dgr.Cells("OperacaoNr").Value
        dtItens(n - nRowItens)("Operacao") = dgr.Cells("Operacao").Value
        dtItens(n - nRowItens)("OperacaoNr") = dgr.Cells("OperacaoNr").Value

        ' After the operation changes, RefreshGradeItem recomputes row n, and its result becomes
        ' the lookup's result.
        Dim blRetorno = RefreshGradeItem(n)
        Cursor = Cursors.Default
        Return blRetorno
    End Function

    Private Function EscGUso(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        Cursor = Cursors.WaitCursor

        Dim n = FGrade.CurrentRow.Index
        FGrade.Rows(n).Cells("Uso").Value = dgr.Cells("Uso").Value
        FGrade.Rows(n).Cells("UsoNr").Value = dgr.Cells("UsoNr").Value
        dtItens(n - nRowItens)("Uso") = dgr.Cells("Uso").Value
        dtItens(n - nRowItens)("UsoNr") = dgr.Cells("UsoNr").Value

        ' Same flow as EscGOperacao, but for the Uso columns.
        Dim blRetorno = RefreshGradeItem(n)
        Cursor = Cursors.Default
        Return blRetorno
    End Function

    Private Function PosIndTot(ByVal sender As DataGridViewCell, ByVal dgr As DataGridViewRow) As Boolean

        ' A row without a product cannot be marked. The checkbox is forced back to False, and
        ' RefreshEdit redraws the cell that is still being edited.
        If dgr.Cells("ProdutoNr").FormattedValue = "" Then
            sender.Value = False
            FGrade.RefreshEdit()
            Return False
        End If
        Dim n = FGrade.CurrentRow.Index
        ' Stores the edited (not yet committed) check state, then recomputes the merchandise sum
        ' and the order value.
        dtItens(n - nRowItens)("IndTot") = sender.EditedFormattedValue
        SumMercadoria()
        CalcValorPedido()

        Return True
    End Function

    Private Function GetEventoPronto() As Boolean

        ' Picks the controls tagged "ev." under the insert attribute. All returns True when every
        ' one has text, and also when none are found.
        Dim Campos = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {"ev."})
        Return Campos.All(Function(X) X.Text <> "")

    End Function

    Private Function GetEvento(ByVal sender As TextBox) As Boolean
        GetEventos(sender)
        ' The PVendaNr field refreshes items with mode 1, and any other field uses mode 2. The
        ' result of GetEventos is not used here.
        Select Case sender.Name.ToLower
            Case "pvendanr"
                RefreshItens(1)
            Case Else
                RefreshItens(2)
        End Select
        Return True
    End Function

    Private Function GetEventos(ByVal sender As TextBox) As Boolean
        ' Stops when the order number already carries an error.
        If Noticia.GetError(Controls("PedidoNr")) <> "" Then Return False
        SetGrupo()

        Dim blRetorno = GetEventoPronto()
        ' Incomplete event fields are not an error: the method returns True without loading
        ' anything.
        If Not blRetorno Then Return True

        GetTable(Controls("OperacaoNr"), dtEventos, "Get")

        If dtEventos.Rows.Count > 0 Then
            StatusPagamentos()
        Else
            ' The notice names the movement as Entrada when MovimentoNr is "0" and Devolução
            ' otherwise, plus the operation and use that have no events.
            Dim msg As String = "Movimento: " & IIf(Controls("MovimentoNr").Text = "0", "Entrada", "Devolução")
            ShowNoticia(Controls("Operacao"), msg _
                        & vbCr & "Operação.....: " & Controls("Operacao").Text _
                        & " - Uso: " & Controls("Uso").Text _
                        & vbCr & "Não definido em Operação Eventos")
            blRetorno = False
        End If
        Return blRetorno
    End Function


    Private Sub StatusPagamentos()

        ' Each tag's "relation" attribute names a group of controls; both groups are switched
        ' together below.
        Dim contrRelationPlano = XElement.Parse(CType(Controls("Plano").Tag, String))
        Dim contrRelationPagto = XElement.Parse(CType(Controls("FormaPagto").Tag, String))

        Dim Campos = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "relation", False,
                            {contrRelationPlano.Attribute("relation").Value.ToString,
                            contrRelationPagto.Attribute("relation").Value.ToString})

        ' Only the first event row decides. When GeraFatura is 1, the controls stay enabled with
        ' their text; otherwise they are disabled and blanked, and the "nullvalue" attributes flip
        ' from "0" to "1".
        Dim blEnable = dtEventos(0)("GeraFatura") = 1
        For Each ctr In Campos
            ctr.Enabled = blEnable
            ctr.Text = IIf(blEnable, ctr.Text, "")
        Next

        OForm.XETag.SetAttribute(Controls("Plano"), "nullvalue", IIf(blEnable, "0", "1"))
        OForm.XETag.SetAttribute(Controls("FormaPagtoNr"), "nullvalue", IIf(blEnable, "0", "1"))
        Noticia.SetError(Controls("Operacao"), "")
    End Sub

    Private Sub InitGradeRows(ByVal nRows As Integer)

        With FGrade
            Dim XE As XElement = XElement.Parse(CType(.Columns("Qtde").HeaderCell.Tag, String))
            ' Rewrites the Qtde header's "focusfound" attribute to PrecoVendido and resets its
            ' caption; the nRows argument does not affect the result.
            XE.@focusfound = "PrecoVendido"
            .Columns("Qtde").HeaderCell.Tag = XE.ToString
            .Columns("Qtde").HeaderText = "Qtde"
        End With
    End Sub

    Private Function PosPedidoNr(sender As TextBox, dt As DataTable) As Boolean
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)

        ' Clears every panel's controls and the document grid before loading, so no values from
        ' the previous order remain.
        For Each Pnl As Panel In Controls.OfType(Of Panel)
            OForm.Controls.ClearControls(Pnl.Controls.OfType(Of Control))
        Next
        fgDocs.Rows.Clear()

        Dim blRetorno As Boolean
        blRetorno = True
        Dim d As Decimal
        d = CDec(dt.Rows(0)("PedidoNr"))
        ' The order counts as a balance order when PedidoNr has a fractional part. For example,
        ' 1234.5 leaves 0.5 > 0, so it is True, while 1234 is False.
        clsPerson.PedidoSaldo = d - Int(d) > 0

        ' Matches controls to columns by name, in TabIndex order, including those inside
        ' dkEntrega/BEntrega. DROfControls fills them from row 0, so dt must have at least one
        ' row.
        Dim Camps = (From Ctr As Control In Controls.OfType(Of Control)().ToList Where dt.Columns.Contains(Ctr.Name) Order By Ctr.TabIndex)
        Dim CampsDtrow = (From Ctr As Control In Controls("dkEntrega").Controls("BEntrega").Controls.OfType(Of Control)().ToList Where dt.Columns.Contains(Ctr.Name) Order By Ctr.TabIndex)

        OForm.Funcs.DROfControls(Camps.Concat(CampsDtrow), dt.Rows(0))

        Try

            dtPedido = New DataTable
            ' Keeps a copy in dtPedido so the incoming table can be disposed; later code reads
            ' only dtPedido.
            dtPedido = dt.Copy
            dt.Dispose()

            ' Each schema is fetched once, when the table has no columns yet. After that, the
            ' table is reduced to a single row copied from the order row.
            If dtAdqui.Columns.Count = 0 Then GetTable(Controls("PVendaNr"), dtAdqui, "Get")
            dtAdqui.Rows.Clear()
            Dim RofA As DataRow = dtAdqui.NewRow
            dtrowTodtrow(dtPedido.Rows(0), RofA, False)
            dtAdqui.Rows.Add(RofA)

            ' An empty PedidoStatusE defaults to -2.
            If Controls("PedidoStatusE").Text = "" Then Controls("PedidoStatusE").Text = -2

            If dtRemet.Columns.Count = 0 Then
                GetTable(Controls("ColaboradorNr"), dtRemet, "Get")
                ' Null handling for the sender's plan runs only on the first schema load, not on
                ' every order.
                RemetPlanoNulls()
            End If
            dtRemet.Rows.Clear()
            Dim RofR As DataRow = dtRemet.NewRow
            dtrowTodtrow(dtPedido.Rows(0), RofR, False)
            dtRemet.Rows.Add(RofR)
            Controls("FEndereco").Text = dtRemet.Rows(0)("FEndereco").ToString

            ' The plan table gets a row only when the order has a plan; otherwise it is emptied.
            If Controls("Plano").Text <> "" Then
                If dtPlano.Columns.Count = 0 Then GetTable(Controls("Plano"), dtPlano, "Get")
                dtPlano.Rows.Clear()
                Dim RofP As DataRow = dtPlano.NewRow
                dtrowTodtrow(dtPedido.Rows(0), RofP, False)
                dtPlano.Rows.Add(RofP)
            Else
                dtPlano.Rows.Clear()
            End If

        Catch ex As Exception
            ' A load failure shows the message and returns False before events and items are
            ' touched.
            MessageBox.Show(ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.None)
            blRetorno = False
            Return blRetorno
        End Try

        ' The result is not used, so missing events do not stop the item load.
        GetEventos(Controls("pedidonr"))
        ' Grid enter/leave handling is off while items load. It is turned back on only on the
        ' success path; on failure the order is cleared.
        FGrade.EnterLeave = False

        If GetItens(0) Then
            InitGradeRows(0)
            ' Tooltips are set only for movement "0"; case "2" deliberately does nothing.
            Select Case Controls("MovimentoNr").Text
                Case "0"
                    SetToolTips()
                Case "2"
            End Select
            TTipForm.SetToolTip(Controls("Colaborador"), Controls("CNPJCPF").Text)
            TTipForm.SetToolTip(Controls("CDC"), dtPedido.Rows(0)("DSCDC").ToString)
            TTipForm.SetToolTip(Controls("Projeto"), dtPedido.Rows(0)("DSProjeto").ToString)
            VDPagadoria()
            GetDocRef()
            blRetorno = True
            FGrade.EnterLeave = True
        Else
            ClearPedido(sender)
            blRetorno = False
        End If
        Return blRetorno
    End Function

    Private Sub TruePedidoNr(ByVal sender As TextBox)
        ' An empty order number leaves the form as it is.
        If sender.Text = "" Then Exit Sub
        Dim blError As Boolean = Noticia.GetError(sender) <> ""

        For Each p As String In {"cmdSaldo"}
            DirectCast(Controls(p), Galdenix.Button).BorderColor = Color.Transparent
        Next

        ' Controls tagged ".en." follow the error state, while the command buttons below are
        ' enabled regardless of it.
        Dim lstCtrs = (From Ctr As Control In Controls.OfType(Of Control)
                       Where Not Ctr.Tag Is Nothing AndAlso (InStr(Ctr.Tag.ToString, ".en."))).ToList
        For Each Ctr In lstCtrs
            Ctr.Enabled = Not blError
        Next

        For Each v In {"cmdComercial", "cmdTributario", "cmdDocs", "cmdRecebedor", "cmdNFEntrada", "cmdReport", "cmdSaldo", "cmdEmail"}
            Controls(v).Enabled = True
        Next
        Controls("cmdReport").Enabled = True

        ' The copy action needs an existing order with movement "0" that is not a balance order.
        Controls("DPPedidoNr").Enabled = dtPedido.Rows.Count > 0 AndAlso dtPedido.Rows(0)("MovimentoNr").ToString = "0" And Not clsPerson.PedidoSaldo

        CheckTransporte()
        StatusSaldo(blError)
        StatusRecebedor(blError)
        If Not blError Then StatusPagamentos()
        SetbrVisoes(Controls("cmdComercial"))
        DirectCast(Controls("ContribuinteICMS"), Galdenix.Check).Enabled = False

        Dim blSerie As Boolean = False
        clsPerson.ModoInsert = 0
        ' The first true case wins. With no order, blSerie stays False and ModoInsert stays 0.
        ' With no series, number or receipt date, NF entry is allowed. Otherwise ModoInsert
        ' becomes 2.
        Select Case True
            Case dtPedido.Rows.Count = 0
            Case dtPedido.Rows(0)("SerieE") Is DBNull.Value And dtPedido.Rows(0)("PedidoNrE") Is DBNull.Value And dtPedido.Rows(0)("DTRecebimento") Is DBNull.Value
                blSerie = True
            Case Else
                clsPerson.ModoInsert = 2
        End Select
        Controls("cmdNFEntrada").Enabled = blSerie
        ' Documents are locked when InStatus contains the order's ComprovanteStatus as three
        ' digits; for example, status 5 is searched as "005".
        Controls("dkDocs").Enabled = dtPedido.Rows.Count = 0 OrElse Not Controls("InStatus").Text.Contains(String.Format("{0:000}", dtPedido.Rows(0)("ComprovanteStatus")))

        ' Keeps the first displayed column and never leaves row 0 selected: RowIndex 0 becomes 1,
        ' and 4 stays 4.
        Dim cslctd = FGrade.CurrentCell
        If cslctd Is Nothing Then
            FGrade.CurrentCell = FGrade.Item(FGrade.FirstDisplayedCell.ColumnIndex, 1)
        Else
            FGrade.CurrentCell = FGrade.Item(FGrade.FirstDisplayedCell.ColumnIndex, IIf(cslctd.RowIndex = 0, 1, cslctd.RowIndex))
        End If
    End Sub

    Private Sub CheckTransporte()
        Dim blError As Boolean = Noticia.GetError(Controls("PedidoNr")) <> ""
        ' The "notify" controls tagged ".en." are enabled only when Transporte is not "9" and the
        ' order number has no error.
        Dim blRetorno As Boolean = Controls("Transporte").Text <> "9" And Not blError

        Dim Tr = ".en."
        Dim Campos = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "notify", False, {Tr})
        For Each ctr In Campos
            ctr.Enabled = blRetorno
        Next
    End Sub
End Class
