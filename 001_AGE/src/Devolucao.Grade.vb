' Part of a Windows Forms form that keeps the item grid FGrade and the document grid fgDocs in
' step with the tables dtItens, dtRemet, dtAdqui, dtEventos and dtPlano for an entry or return
' document. Loading an order in PosPedidoNr copies its first row into the sender, buyer and plan
' tables, looks up the operation event and then loads items. Row edits go through CalcRowItem or
' RecalLinha, which rebuild freight, taxes and discount and then the totals. The Release functions
' decide whether the grid may be edited. The shared Mula.var carries validation messages between
' the called helpers, so it is cleared before and after each use.
Imports Fragments
Imports AGEClass
Imports AGECtrl
Imports Galdenix

Imports PVGradeHelper

Partial Public Class Devolucao
    Inherits Form

    ' Data Tables

    ' Acesso Class

#Region "Controls Events"
#End Region

#Region "Grade Events"


    ''' <summary>
    ''' Validates one item and recalculates it, returning whether it is ready (Producao) and any
    ''' message to show (Noticia). The grid row stays selected during the work, presumably for the
    ''' helpers that read the selection.
    ''' </summary>
    Private Function CalcRowItem(dri As DataRow, dgr As DataGridViewRow) As (Producao As Boolean, Noticia As String)
        Dim Retorne As (Producao As Boolean, Noticia As String)

        Retorne = (False, "")

        dgr.Selected = True

        ' Clear the shared message slot so a message left by an earlier call cannot be mistaken
        ' for a failure of this item.
        Mula.var = ""
        If Not TributacaoItemValida(dri, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then
            ' A "cfop" marker means the tax check failed on the fiscal code, so a detailed message
            ' is built from the movement, operation and use fields instead.
            If Mula.var.ToLower = "cfop" Then
                Dim reg As String() = {Controls("MovimentoNr").Text,
                                   Controls("Operacao").Text,
                                   Controls("Uso").Text}
                Retorne.Noticia = DetalhaCFOP(reg, dri, dtRemet.Rows(0), dtAdqui.Rows(0))
            Else
                Retorne.Noticia = Mula.var
            End If

            ' On a tax failure only the discount is refreshed; freight and taxes are left as they
            ' were.
            CalcDesconto(dri)
        Else

            ' The price check reports problems through Mula.var. The line is recalculated even
            ' when that check sets a message, but Producao stays False.
            PrecoVendidoValida(dri, dtAdqui.Rows(0), dtEventos.Rows(0), dri("PrecoVendido"), "Qtde", clsPerson.VMC, 0, False)

            If Mula.var <> "" Then
                Retorne.Noticia = Mula.var
            Else
                Retorne.Producao = True
            End If

            CalcLinha(dri, dgr, 0)

        End If

        Mula.var = ""

        dgr.Selected = False

        Return Retorne

    End Function
    ''' <summary>
    ''' Recalculates one edited grid row, then the totals row, and then the order value. The data
    ''' row is taken one grid row above, at dgr.Index - 1, matching the +1 offset used in
    ''' CalcDesconto.
    ''' </summary>
    Private Sub RecalLinha(dgr As DataGridViewRow, Optional ZeraSaldo As Integer = 0)

        Dim dR As DataRow

        dR = dtItens.Rows(dgr.Index - 1)

        CalcLinha(dR, dgr, 0)

        SumRowsCols(FGrade, dtItens, nRowItens - 1)

        ' When RatearFrete reports that freight was spread over the items, every item's share
        ' changes, so all items are recalculated and summed again.
        If RatearFrete(0) Then
            RecalItens()
            SumRowsCols(FGrade, dtItens, nRowItens - 1)
        End If

        CalcValorPedido()

    End Sub
    ''' <summary>
    ''' Rebuilds one item in a fixed order. Freight comes first because TributacaoItem takes vRateio
    ''' and the freight values, then the discount, then the copy to the grid. AcceptChanges leaves
    ''' the row unmodified, so later change checks do not count recalculated values as user edits.
    ''' </summary>
    Private Sub CalcLinha(dri As DataRow, dgr As DataGridViewRow, vRateio As Decimal)
        ' dri - DataRow ItemDetalheRow
        ' dgr - DataGridViewRow
        ' vRateio - Valor do Rateio

        FreteItem(dri, dtEventos.Rows(0), dgr.DataGridView.Columns(ColQtde).Name)
        TributacaoItem(dri, dtRemet.Rows(0), dtAdqui.Rows(0), dgr.DataGridView.Columns(ColQtde).Name, vRateio, Controls("DIFALDestino").Text)

        CalcDesconto(dri)

        DataRowGridRow(dri, dgr)

        dri.AcceptChanges()

    End Sub
    ''' <summary>
    ''' Recalculates every item after freight apportionment. Grid rows are matched to data rows
    ''' starting at grid row nRowItens.
    ''' </summary>
    Private Sub RecalItens()

        Dim rValores As Decimal
        Dim Index As Integer

        Index = nRowItens
        For Each drP As DataRow In dtItens.Rows
            ' Freight, insurance and surcharges are summed and rounded half away from zero; with
            ' EDec.Total equal to 2, 1.005 + 0 + 0 becomes 1.01. The sum is passed to
            ' TributacaoItem as the item's apportioned value.
            rValores = Decimal.Round(drP("vffrete") + drP("vfseguro") + drP("vfacrescimos"), EDec.Total, MidpointRounding.AwayFromZero)

            FreteItem(drP, dtEventos.Rows(0), "Qtde")
            ' Unlike CalcLinha, the DIFAL value comes from clsPerson, not from the DIFALDestino
            ' text box; InitDefault sets both to the same value.
            TributacaoItem(drP, dtRemet.Rows(0), dtAdqui.Rows(0), "Qtde", rValores, clsPerson.DIFALDestino)

            dtrowTodgrow(drP, FGrade.Rows(Index))

            Index += 1

        Next

        dtItens.AcceptChanges()

    End Sub
    ''' <summary>
    ''' The discount is (PrecoVenda - PrecoVendido) x Qtde, rounded half away from zero. For
    ''' example, 12.50 list, 12.00 sold and 3 units give 1.50. Selling above list gives a negative
    ''' discount. The grid row used is the data row index + 1.
    ''' </summary>
    Private Sub CalcDesconto(ByVal dr As DataRow)

        dr("VDesconto") = Decimal.Round((dr("PrecoVenda") - dr("PrecoVendido")) * dr("Qtde"), curDec.Total, MidpointRounding.AwayFromZero)
        FGrade.Rows(dr.Table.Rows.IndexOf(dr) + 1).Cells("VDesconto").Value = dr("VDesconto")

    End Sub
    ''' <summary>
    ''' Sets the status fields, loads parameters and maps the dkEntrega panel's window handle to the
    ''' cmdRecebedor button's handle. It always returns True.
    ''' </summary>
    Private Function SetComps() As Boolean

        Dim retorne As Boolean = True

        Controls("InStatus").Text = CreateInStatus()
        Controls("ChaveStatus").Text = CStr(100)

        GetParametros()

        panelAcionadores = New Dictionary(Of IntPtr, IntPtr) From {{Controls("dkEntrega").Handle, Controls("cmdRecebedor").Handle}}

        Return retorne

    End Function
    ''' <summary>
    ''' Returns True when grid editing must be blocked. Select Case True stops at the first
    ''' condition that holds, and only Case Else reaches Return False. The checks are, in order: an
    ''' open notice on Operacao or PedidoNr, an empty Codigo, a Codigo shown in ColorStop,
    ''' incomplete document fields, incomplete event keys, and Gravar permission not equal to 1.
    ''' </summary>
    Private Function ReleaseGrade(sender As DataGridViewRow) As Boolean

        Dim rowIndex As Integer = sender.DataGridView.CurrentCell.RowIndex

        Select Case True
            Case ExistNoticia(False)
            Case sender.Cells("Codigo").Value Is Nothing
            Case sender.Cells("Codigo").Style.ForeColor = ColorStop
            Case Not DocsPronto(False)
            Case Not GetEventoPronto()
            Case Not (clsAcesso.Gravar = 1)
            Case Else
                Return False
        End Select

        Return True

    End Function
    ''' <summary>
    ''' Same blocking rule as ReleaseGrade, but it also blocks when the row has no ProdutoNr;
    ''' ReleaseQtde applies the identical rule.
    ''' </summary>
    Private Function ReleaseCells(sender As DataGridViewRow) As Boolean

        Select Case True
            Case ReleaseGrade(sender)
            Case sender.Cells("ProdutoNr").Value Is Nothing
            Case Else
                Return False
        End Select

        Return True

    End Function
    Private Function ReleaseQtde(sender As DataGridViewRow) As Boolean
        Select Case True
            Case ReleaseGrade(sender)
            Case sender.Cells("ProdutoNr").Value Is Nothing
            Case Else
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Returns True when there is no EhNFe flag or the current cell's column already has a value.
    ''' For an NF-e (EhNFe = 1) it returns True only when Comprovante has text. For other documents
    ''' it returns True only when ComprovanteNr is empty.
    ''' </summary>
    Private Function PreComprovanteDT(dgrv As DataGridViewRow) As Boolean

        Dim dr As DataRow = CType(dgrv.DataBoundItem, DataRowView).Row

        If dr("EhNFe") Is DBNull.Value Then
            Return True
        ElseIf Not dr(dgrv.DataGridView.CurrentCell.OwningColumn.Name) Is DBNull.Value Then
            Return True
        ElseIf dr("EhNFe") = 1 Then
            Return Not dgrv.Cells("Comprovante").FormattedValue = ""
        Else
            Return dgrv.Cells("ComprovanteNr").FormattedValue = ""
        End If

    End Function
    ''' <summary>
    ''' Returns True when the current column does not belong to the row's document kind. The
    ''' column's "relation" attribute is checked for ".nfe." when EhNFe is 1, and for ".nf."
    ''' otherwise. A null EhNFe always returns True.
    ''' </summary>
    Private Function DocsEntry(dgrv As DataGridViewRow) As Boolean

        Dim dr As DataRow = CType(dgrv.DataBoundItem, DataRowView).Row

        Dim strRelation As String = ""

        Select Case True
            Case dgrv.Cells("EhNFe").Value Is DBNull.Value
                Return True
            Case dgrv.Cells("EhNFe").Value = 1
                strRelation = ".nfe."
            Case Else
                strRelation = ".nf."
        End Select

        Return (Not OGrid.XECol.Attribute(
            dgrv.DataGridView.CurrentCell.OwningColumn, "relation").Contains(strRelation))

    End Function
#End Region

#Region "Grade Members"

    ''' <summary>
    ''' Returns True when no TextBox tagged as a ".doc." notify field is left empty. With focus set,
    ''' the first empty one found receives focus.
    ''' </summary>
    Private Function DocsPronto(Optional ByVal focus As Boolean = False) As Boolean
        Dim otb As Control = XETag.ControlsEntry(
            Me.Controls.OfType(Of Control),
            New List(Of Control),
            New String() {"TextBox"},
            "notify",
            New String() {".doc."}, "[").
            Where(Function(X) XETag.Text(X) = "").FirstOrDefault
        If focus And Not otb Is Nothing Then otb.Focus()
        Return otb Is Nothing
    End Function

    ''' <summary>
    ''' Builds both grids from their layouts while EnterLeave is off, so setup does not fire row
    ''' events. Row nRowItens - 1 is frozen and read-only because SumRowsCols writes the totals
    ''' there. The last visible column of fgDocs fills the remaining width, which needs at least one
    ''' visible column.
    ''' </summary>
    Private Sub InitGrade(nRows As Integer)

        Dim dgTCol As DataGridViewColumn

        With FGrade

            .EnterLeave = False

            XERowColumns(FGrade, "grdvcomercial", 1, 0)

            .Columns("Codigo").Frozen = True
            .Rows.Add(ItensRows)
            .Rows(0).DividerHeight = 2

            .Columns("Codigo").Frozen = True
            .Rows(nRowItens - 1).Frozen = True
            .Rows(nRowItens - 1).ReadOnly = True

        End With

        XERowColumns(fgDocs, "grdevdocs", 1, 0)

        dgTCol = fgDocs.VisibleColumns.LastOrDefault
        dgTCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

    End Sub
    ''' <summary>
    ''' Rows.Clear drops row settings, so the frozen, read-only totals row and its divider are
    ''' applied again after refilling. EnterLeave is left off; PosPedidoNr turns it back on after a
    ''' successful load.
    ''' </summary>
    Private Sub ResetGridItens(rows As Integer)

        With FGrade
            .EnterLeave = False
            .Rows.Clear()
            .Rows.Add(rows)
            .Rows(nRowItens - 1).Frozen = True
            .Rows(nRowItens - 1).DividerHeight = 2
            .Rows(nRowItens - 1).ReadOnly = True
        End With

    End Sub
    Private Sub ResetGridDocs()

        With fgDocs
            .EnterLeave = False
            .Rows.Clear()
            .EnterLeave = True
        End With

    End Sub
    ''' <summary>
    ''' Returns at once when fgDocs has no rows, so an empty form is not reset twice. Otherwise it
    ''' clears items, grids, panel fields and relations, reloads the form state and reapplies
    ''' defaults. It always returns True.
    ''' </summary>
    Private Function ClearPedido(sender As TextBox) As Boolean

        If fgDocs.RowCount = 0 Then Return True

        dtItens.Rows.Clear()

        ResetGridItens(ItensRows)
        ResetGridDocs()


        For Each pnl As Panel In Me.Controls.OfType(Of Panel)
            ClearControls(pnl.Controls.OfType(Of Control))
        Next

        ClearRelation(sender)

        OForm.ext.LoadMoment(Me, True)

        InitPadroes()
        InitDefault()

        Return True

    End Function
    ''' <summary>
    ''' When the active control is exactly a TextBox (no subclass), its validation handlers are
    ''' detached so that clearing the form does not validate it. It is returned so the caller can
    ''' attach them again.
    ''' </summary>
    Private Function CheckExitForm() As Control

        If Me.ActiveControl Is Nothing Then Return Nothing

        Select Case Me.ActiveControl.GetType
            Case GetType(TextBox)
                RemoveHandler Me.ActiveControl.Validating, AddressOf TextValidating
                RemoveHandler Me.ActiveControl.Validated, AddressOf TextValidated

                Return Me.ActiveControl

        End Select

        Return Nothing

    End Function
    ''' <summary>
    ''' Resets the whole form for a new entry. The handlers detached by CheckExitForm are restored
    ''' only at the end, after focus has moved to Operacao, so leaving the old box does not trigger
    ''' validation.
    ''' </summary>
    Private Sub CancelInput()

        Dim ctr As Control

        ctr = CheckExitForm()

        dtPedido.Rows.Clear()
        dtItens.Rows.Clear()

        ResetGridItens(ItensRows)
        ResetGridDocs()

        Noticia.Clear()
        TTipForm.RemoveAll()

        OForm.ext.LoadMoment(Me, True)

        clsPerson.PedidoSaldo = False
        clsPerson.ModoInsert = 0

        InitPadroes()
        InitDefault()

        PreSerie(Controls("Serie"))

        With Me.Controls("dkDocs").Controls("Body")
            ' The DocIns button's click action is reset to the "defaultvalue" stored in its tag.
            CType(.Controls("DocIns"), Galdenix.Button).OnClick = XETag.Attribute(.Controls("DocIns"), "defaultvalue")
        End With

        Me.Controls("Operacao").Focus()

        SetbrVisoes(Me.Controls("cmdDocs"))

        If Not ctr Is Nothing Then
            RestoreTextValidating(ctr)
        End If

    End Sub
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf TextValidating
        AddHandler sender.Validated, AddressOf TextValidated

    End Sub
#End Region

#Region "Outros"

#Region "Noticias Erros e Avisos"

    ''' <summary>
    ''' Returns True when Operacao or PedidoNr holds a notice. With showmsg set, the first one found
    ''' is shown in a message box and receives focus.
    ''' </summary>
    Private Function ExistNoticia(Optional ByVal showmsg As Boolean = True) As Boolean

        Dim ctrs As New List(Of TextBox)
        Dim ctr As TextBox

        ctrs.Add(Controls("Operacao"))
        ctrs.Add(Controls("PedidoNr"))

        ctr = ctrs.Where(Function(T) Noticia.GetError(T) <> "").FirstOrDefault
        ExistNoticia = Not (ctr Is Nothing)

        If ExistNoticia And showmsg Then
            MessageBox.Show(Noticia.GetError(ctr), XETag.Caption(ctr), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf ctr Is TextBox Then SetFocusFound(ctr)
        End If

    End Function
    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The "error" tag attribute gives icon alignment and padding, and ",3,2" supplies
        ' defaults. An empty attribute gives ",3,2", trimmed to alignment 3 and padding 2. "1,4"
        ' gives alignment 1 and padding 4. "1" alone gives alignment 1 and padding 3.
        Dim stralign As String = XETag.Attribute(sender, "error") & ",3,2"
        Dim straling() As String = stralign.TrimStart(",").Split(",")


        Noticia.SetIconAlignment(sender, Convert.ToInt32(straling(0)))
        Noticia.SetIconPadding(sender, Convert.ToInt32(straling(1)))
        Noticia.SetError(sender, msg)

    End Sub
    Private Sub ClearNoticia(sender As Control)
        Noticia.SetError(sender, "")
    End Sub

#End Region

    Private Sub InitPadroes()

        Noticia.Clear()
        Controls("PedidoStatus").Text = ""

        For Each ctrl In New String() {"Colaborador", "CDC", "VFiscal", "PedidoStatus", "Projeto"}
            TTipForm.SetToolTip(Controls(ctrl), "")
        Next

    End Sub
    ''' <summary>
    ''' Zeroes the totals using curDec.Total decimals, restores the movement and purpose numbers
    ''' from their tag text, and resets the insert and balance flags.
    ''' </summary>
    Private Sub InitDefault()

        Noticia.Clear()

        Controls("DescontoNC").Text = FormatNumber(0, curDec.Total)
        Controls("VMercadoria").Text = FormatNumber(0, curDec.Total)
        Controls("VFiscal").Text = FormatNumber(0, curDec.Total)
        Controls("DIFALDestino").Text = clsPerson.DIFALDestino

        Controls("MovimentoNr").Text = XETag.Text(Controls("MovimentoNr"))
        Controls("FinalidadeNr").Text = XETag.Text(Controls("FinalidadeNr"))

        TTipForm.SetToolTip(Controls("lkColaborador"), "Título(s) Aberto(s)")

        clsPerson.ModoInsert = 0
        clsPerson.SobTabela = False
        clsPerson.PedidoSaldo = False

    End Sub
    ''' <summary>
    ''' Finds the first Codigo cell in dgDados painted ColorStop. If one exists, its tooltip and
    ''' code are shown as a notice and False is returned; otherwise the notice is cleared.
    ''' </summary>
    Private Function VDGradeCodigo(sender As Control) As Boolean

        Dim dgx As MeGrid.Grid = CType(Controls("dgDados"), MeGrid.Grid)
        Dim dgcell As DataGridViewCell = DGCodes.DGFindColColor(dgx, dgx.Columns("Codigo").Index, ColorStop)

        If dgcell IsNot Nothing Then
            ShowNoticia(sender, dgcell.ToolTipText & Environment.NewLine & "Código: " & dgcell.FormattedValue)
            Return False
        End If

        Noticia.SetError(sender, "")
        Return True

    End Function
    ''' <summary>
    ''' True when every event key field selected by "ev." has text. All also returns True when no
    ''' field matches.
    ''' </summary>
    Private Function GetEventoPronto() As Boolean

        Dim evt = SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, "ev.")

        Return evt.All(Function(X) X.Text <> "")

    End Function
    ''' <summary>
    ''' Always returns True; items are refreshed only when GetEvento succeeds.
    ''' </summary>
    Private Overloads Function GetEventos(sender As Control) As Boolean
        Dim enBol As Boolean
        enBol = GetEvento(sender)
        If enBol Then RefreshItens(sender)
        Return True
    End Function
    Private Function GetEvento(sender As TextBox) As Boolean

        SetGrupo()

        Dim evtPronto As Boolean = GetEventoPronto()

        ' With event keys incomplete it returns True without a lookup, so a partly filled form is
        ' not treated as an error.
        If Not evtPronto Then Return True

        GetTable(Controls("OperacaoNr"), dtEventos, "Get")

        If dtEventos.Rows.Count > 0 Then
            Dim strPlano = XElement.Parse(Controls("Plano").Tag).Attribute("relation").Value.ToString
            Dim strPagto = XElement.Parse(Controls("FormaPagto").Tag).Attribute("relation").Value.ToString

            Dim ctrs As IEnumerable(Of Control) = SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, strPlano, strPagto)
            ' Plan and payment fields are enabled only when the event has GeraFatura = 1.
            ' Otherwise they are disabled and emptied so no billing data is kept.
            Dim blFatura As Boolean = dtEventos.Rows(0)("GeraFatura") = 1

            For Each ctr In ctrs
                ctr.Enabled = blFatura
                ctr.Text = IIf(Not blFatura, "", ctr.Text)
            Next

            Noticia.SetError(Controls("Operacao"), "")

        Else

            ' MovimentoNr "0" is described as "Entrada" and any other value as "Devolução" in the
            ' missing-event notice.
            Dim msg As String = "Movimento: " & IIf(Controls("MovimentoNr").Text = "0", "Entrada", "Devolução")

            ShowNoticia(Controls("Operacao"), msg & vbCr & "Operação.....: " & Controls("Operacao").Text & " - Uso: " & Controls("Uso").Text & vbCr & "Não definido em Operação Eventos")

            evtPronto = False

        End If

        Return evtPronto

    End Function
    ''' <summary>
    ''' Loads a chosen order from the first row of dt. Every control with a non-empty string tag
    ''' must hold well-formed XML, because the tags are parsed before the try block. Only controls
    ''' whose tag has a relation containing ".ve." are taken, from the form and the dkEntrega panel,
    ''' in tab order.
    ''' </summary>
    Private Function PosPedidoNr(sender As TextBox, dt As DataTable) As Boolean
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        ' LoadMoment cleared the user too, which the company look-up (PVendaNr) reads.
        SetUSer()
        For Each pnl As Panel In Me.Controls.OfType(Of Panel)
            ClearControls(pnl.Controls.OfType(Of Control))
        Next
        Dim lnPedido As Decimal = dt.Rows(0)("PedidoNr")

        Dim pedCtrs = Me.Controls.OfType(Of Control)().ToList.
                      Where(Function(X) X.Tag <> "" AndAlso X.Tag.GetType Is GetType(String)).
                      Where(Function(X) XElement.Parse(X.Tag).HasAttributes AndAlso
                                        XElement.Parse(X.Tag).Attribute("relation") IsNot Nothing).
                      Where(Function(X) X.Tag.Contains(".ve.")).
                      OrderBy(Function(Ctr) Ctr.TabIndex)

        Dim envCtrs = Me.Controls("dkEntrega").Controls.OfType(Of Control)().ToList.
                      Where(Function(X) X.Tag <> "" AndAlso X.Tag.GetType Is GetType(String)).
                      Where(Function(X) XElement.Parse(X.Tag).HasAttributes AndAlso
                                        XElement.Parse(X.Tag).Attribute("relation") IsNot Nothing).
                      Where(Function(X) X.Tag.Contains(".ve.")).
                      OrderBy(Function(Ctr) Ctr.TabIndex)

        DROfControls(pedCtrs.Concat(envCtrs), dt.Rows(0))

        Try
            dtPedido = New DataTable
            dtPedido = dt.Copy
            ' dt is disposed after copying, so callers must not use it again.
            dt.Dispose()

            ' Each lookup table gets its schema from GetTable only the first time it has no
            ' columns. After that it is cleared and given one row copied from the order.
            If dtRemet.Columns.Count = 0 Then GetTable(Controls("PVendaNr"), dtRemet, "Get")
            dtRemet.Rows.Clear()

            Dim drQ = dtRemet.NewRow
            dtrowTodtrow(dtPedido.Rows(0), drQ, False)
            dtRemet.Rows.Add(drQ)

            If dtAdqui.Columns.Count = 0 Then GetTable(Controls("ColaboradorNr"), dtAdqui, "Get")
            dtAdqui.Rows.Clear()

            drQ = dtAdqui.NewRow
            dtrowTodtrow(dtPedido.Rows(0), drQ, False)
            dtAdqui.Rows.Add(drQ)

            If Controls("Plano").Text <> "" Then
                If dtPlano.Columns.Count = 0 Then GetTable(Controls("Plano"), dtPlano, "Get")
                dtPlano.Rows.Clear()

                drQ = dtPlano.NewRow
                dtrowTodtrow(dtPedido.Rows(0), drQ, False)
                dtPlano.Rows.Add(drQ)
            Else

                dtPlano.Rows.Clear()

            End If

            Noticia.SetError(Controls("PedidoNr"), "")

        Catch ex As Exception
            ' Any failure while building the tables is shown on PedidoNr and stops the load with
            ' False.
            ShowNoticia(Controls("PedidoNr"), ex.Message)
            Return False
        End Try


        FGrade.EnterLeave = False
        If GetEvento(Controls("Operacao")) Then
            If GetItens(0) Then
                SetToolTips()

                'Delegar tooltip ao Colaborador do Pedido
                TTipForm.SetToolTip(Controls("Colaborador"), Controls("CNPJCPF").Text)

                'Delegar tooltip ao CDC
                TTipForm.SetToolTip(Controls("CDC"), dtPedido.Rows(0)("DSCDC").ToString)

                'Delegar tooltip ao Projeto
                TTipForm.SetToolTip(Controls("Projeto"), dtPedido.Rows(0)("DSProjeto").ToString)

                GetDocRef()

                FGrade.EnterLeave = True

                ShowComercial(Controls("cmdComercial"))

                Return True

            Else

                ' When the items cannot be loaded, the whole order is cleared and False is
                ' returned.
                ClearPedido(sender)

                Return False

            End If


        Else

            ' When GetEvento returns False, the order stays but the item grid is emptied, and the
            ' function still returns True.
            dtItens.Rows.Clear()
            FGrade.Rows.Clear()
            FGrade.Rows.Add(ItensRows)
            FGrade.Rows(0).DividerHeight = 2

            Return True

        End If

    End Function
    ''' <summary>
    ''' Locks the order once PedidoNr has a value: every TextBox or Label whose TabIndex runs from
    ''' Operacao's up to NotasF's, both included, is disabled. For example, with indexes 5 and 20,
    ''' controls 5 through 20 are disabled. The listed command buttons are then enabled.
    ''' </summary>
    Private Sub TruePedidoNr(sender As TextBox)

        If sender.Text = "" Then

            Return

        End If

        Dim retbl As List(Of Type) = New List(Of Type) From {GetType(TextBox), GetType(Label)}

        Dim evento As Integer = Controls("Operacao").TabIndex - 1
        Dim faturas As Integer = Controls("NotasF").TabIndex + 1

        Dim ctrs As List(Of Control) = Me.Controls.OfType(Of Control) _
            .Where(Function(Ctr) retbl.Contains(Ctr.GetType) _
            AndAlso Ctr.TabIndex > evento AndAlso Ctr.TabIndex < faturas).ToList

        ' The flag is True when PedidoNr has a notice, and it is passed to CheckTransporte and
        ' StatusRecebedor.
        Dim isntError As Boolean = Noticia.GetError(Controls("PedidoNr")) <> ""

        For Each ctr As Control In ctrs
            ctr.Enabled = False
        Next

        For Each ctr In {"cmdDocs", "cmdComercial", "cmdTributario", "cmdRecebedor", "cmdReport", "popqtde"}
            Controls(ctr).Enabled = True
        Next

        Controls("cmdAgrupa").Enabled = False
        Controls("dkDocs").Controls("Body").Enabled = False

        CheckTransporte(isntError)

        StatusRecebedor(isntError)

    End Sub
#End Region

End Class
