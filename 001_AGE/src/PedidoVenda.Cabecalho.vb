' Holds the header-field handlers of the sales order form. Lookup selections (Esc*), post-read
' validators (Pos*), pre-entry hooks (Pre*) and clear handlers (EP*) copy values into controls
' found by name and into shared tables such as dtRemet, dtAdqui, dtPlano and dtItens. Most
' handlers then call GetEvento, ClearRelation or the price and total routines so that dependent
' fields stay consistent. Changing the price table re-prices every grid item and recomputes line
' values, freight apportionment and order totals. Several handlers write attributes such as
' focusfound or tag into the control's XML Tag to steer focus and remember values.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Drawing.Drawing2D
Imports ACBr.Net.DFe.Core.Serializer
Imports SysLibrary.Web
Imports AGE.Aplicacao
Imports System.Drawing.Printing
Imports ACBr.Net.Sintegra
Imports ETL

Partial Public Class PedidoVenda
    Inherits System.Windows.Forms.Form

    Private Function EscOperacao(sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        ' Reads the DataRow behind the chosen grid row rather than the cells, so columns that are
        ' not displayed are still available.
        With DirectCast(DirectCast(dgr.DataBoundItem, DataRowView).Row, DataRow)
            Me.Controls("Operacao").Text = .Item("Operacao")
            Me.Controls("OperacaoNr").Text = .Item("OperacaoNr")
        End With
        GetEvento(sender)
        Return True
    End Function
    Private Function EscUso(sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        With DirectCast(DirectCast(dgr.DataBoundItem, DataRowView).Row, DataRow)
            Me.Controls("Uso").Text = .Item("Uso")
            Me.Controls("UsoNr").Text = .Item("UsoNr")
        End With
        GetEvento(sender)
        Return True
    End Function
    Private Function EPPedidoCliente(ByVal sender As TextBox) As Boolean
        sender.Text = ""
        ' Only rows that hold a product lose their customer-order link; rows with a null ProdutoNr
        ' are left as they are.
        For Each rw As DataRow In dtItens.Rows
            If rw.Item("ProdutoNr") Is DBNull.Value Then
            Else
                rw.Item("PedidoCliente") = DBNull.Value
                rw.Item("nItemPed") = DBNull.Value
            End If
        Next
        ' Accepting changes makes the cleared links count as the current state rather than as
        ' pending edits.
        dtItens.AcceptChanges()
        Return True
    End Function
    Private Function EPPVenda(ByVal sender As TextBox) As Boolean
        ' Clearing the company data and the events resets everything derived from the previous
        ' company before ClearRelation empties the related controls.
        dtRemet.Rows.Clear()
        dtEventos.Rows.Clear()
        Me.Controls("Operacao").ForeColor = ColorText
        ClearRelation(sender)
        Return True
    End Function
    Private Function PosPVendaNr(ByVal sender As TextBox, ByVal dt As DataTable) As Boolean
        Dim pv = New With {.pvValido = True, .dto = dt}
        dtRemet = pv.dto.Copy
        ' Picks header controls whose Tag is XML without a DtoSource element, skips names starting
        ' with "dk" (the docked containers), and orders them by TabIndex so the first DataRow
        ' fills them in form order.
        Dim lCtrs = From Ctr As Control In Me.Controls.OfType(Of Control)().ToList Where Ctr.Tag IsNot Nothing AndAlso XElement.Parse(Ctr.Tag.ToString) IsNot Nothing AndAlso
                    XElement.Parse(Ctr.Tag).Element("DtoSource") Is Nothing AndAlso Ctr.Name.Substring(0, 2) <> "dk" Order By Ctr.TabIndex
        OForm.Funcs.DROfControls(lCtrs, pv.dto.Rows(0))
        GetEvento(DirectCast(sender, TextBox))
        ' Always true once the row is applied, because pvValido is never changed.
        Return pv.pvValido
    End Function
    Private Sub ClearRelationTransporte()
        Dim lCtrs = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control)(), "notify", False, {"en"})
        ' Transport mode "9" disables the related notify controls and clears them first. Any other
        ' value re-enables them without clearing.
        Dim bEnabled As Boolean = Me.Controls("Transporte").Text <> "9"
        If Not bEnabled Then OForm.Controls.ClearControls(lCtrs)
        For Each Ctr As Control In lCtrs
            Ctr.Enabled = bEnabled
        Next
    End Sub
    Private Function EscColaborador(ByVal sender As TextBox, ByVal dgr As DataGridViewRow) As Boolean
        ' Keeps the previous code so a failed read can restore it. The field then does not show a
        ' customer that was not loaded.
        Dim sColabNrRead As String = Me.Controls("ColaboradorNr").Text
        Me.Controls("ColaboradorNr").Text = dgr.Cells("ColaboradorNr").Value
        Dim bRead As Boolean = OForm.Funcs.ReadTable(Me.Controls("ColaboradorNr"))
        If Not bRead Then
            Me.Controls("ColaboradorNr").Text = sColabNrRead
            Return bRead
        End If
        Return bRead
    End Function
    Private Function PosColaboradorNr(ByVal sender As TextBox, ByVal dt As DataTable) As Boolean
        ' Starts invalid. Only the Case Else branch sets pvValido to True.
        Dim pv = New With {.pvValido = False, .dtq = dt}
        ' Tooltips are cleared first, so a rejected customer leaves no stale document or CDC text
        ' behind.
        TTipForm.SetToolTip(Me.Controls("Colaborador"), "")
        TTipForm.SetToolTip(Me.Controls("CDC"), "")
        Dim xeSender As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        ' Select Case True takes the first condition that holds. The order sets priority: missing
        ' company, suspended customer, exclusive table with items already in the grid, then
        ' overdue titles under the company's financial rule.
        Select Case True
            Case dtRemet.Rows.Count = 0
                ShowNoticia(sender, "Necessário informar empresa antes de selecionar cliente.")
            ' Only the first row of the returned table is checked.
            Case pv.dtq.Rows(0)("Suspenso") = 1
                ShowNoticia(sender, "Cliente suspenso.")
            Case pv.dtq.Rows(0)("ProdTabela").ToString = "1" And dtItens.Rows.Count > 0
                ShowNoticia(sender, "Troca de Cliente não permitida, Grade possui Produto(s) e " & Chr(13) & "Cliente " & sender.Text & ", possui Tabela exclusiva.")
            Case dtRemet.Rows(0)("RegraFinanceiraP") = 1 And pv.dtq.Rows(0)("TitulosAtrasados") > 0
                ShowNoticia(sender, "Cliente com pendência financeira.")
            Case Else
                ' The credit limit is checked only when the company applies the financial rule,
                ' the customer is credit-controlled and MovimentoNr is 1. A negative available
                ' credit rejects the customer before any field is filled.
                If (dtRemet.Rows(0)("RegraFinanceiraP") = 1 And pv.dtq.Rows(0)("ControlaCredito") = 1 And CDbl(Me.Controls("MovimentoNr").Text) = 1) Then
                    If CalCreditoCli(pv.dtq.Rows(0)("LimiteCredito")) < CDec(0) Then
                        ShowNoticia(sender, "Cliente sem Limite de Crédito.") : Return False
                    End If
                End If
                Dim lFixed = From Ctr As Control In Me.Controls.OfType(Of Control)().ToList Where Ctr.Tag IsNot Nothing AndAlso XElement.Parse(Ctr.Tag.ToString) IsNot Nothing AndAlso
                             XElement.Parse(Ctr.Tag).Element("DtoSource") Is Nothing AndAlso Ctr.Name.Substring(0, 2) <> "dk" Order By Ctr.TabIndex
                ' Controls inside the dkEntrega/BEntrega dock are not direct children of the form
                ' and are excluded by the "dk" filter, so they are gathered here and filled from
                ' the same row.
                Dim lDock = From Ctr In Me.Controls("dkEntrega").Controls("BEntrega").Controls.OfType(Of Control)().ToList Where Ctr.Tag IsNot Nothing AndAlso XElement.Parse(Ctr.Tag.ToString) IsNot Nothing Order By Ctr.TabIndex
                OForm.Funcs.DROfControls(lFixed.Concat(lDock), pv.dtq.Rows(0))

                ' Runs after the fill because the customer row may have just set Transporte.
                ClearRelationTransporte()

                dtAdqui = pv.dtq.Copy

                AdquiPlanoNulls()

                GetEvento(sender)

                ' The payment plans are reloaded for the new customer, then VDCobranca runs
                ' against them.
                GetTable(Me.Controls("Plano"), dtPlano)
                VDCobranca()

                TTipForm.SetToolTip(Me.Controls("Colaborador"), Me.Controls("CNPJCPF").Text)
                TTipForm.SetToolTip(Me.Controls("CDC"), pv.dtq.Rows(0).Item("DSCDC").ToString)
                ' A suspended salesperson only raises a notice on VendedorNr. It does not reject
                ' the customer.
                If pv.dtq.Rows(0).Item("Suspensoe") = 1 Then
                    ShowNoticia(Me.Controls("VendedorNr"), "Vendedor suspenso.")
                Else
                    ShowNoticia(Me.Controls("VendedorNr"), "")
                End If

                pv.pvValido = True
        End Select

        Return pv.pvValido

    End Function
    Private Sub TrueColaborador(ByVal sender As TextBox)
        ' A customer with an exclusive price table locks manual table selection.
        Dim Chk As Boolean = (DirectCast(Me.Controls("ProdTabela"), Galdenix.Check)).Checked
        For Each Deg As String In {"TabelaPrecoNr", "Tabela"}
            Me.Controls(Deg).Enabled = Not Chk
        Next
        ' The price table link is usable only when a table number is present.
        Me.Controls("lkTabelaPreco").Enabled = (Me.Controls("TabelaPrecoNr").Text <> "")
        ClearNoticia(Me.Controls("ColaboradorNr"))
    End Sub
    Private Function EPColaboradorNr(ByVal sender As TextBox) As Boolean
        dtAdqui.Rows.Clear()
        dtEventos.Rows.Clear()
        Me.Controls("Operacao").ForeColor = ColorText
        Me.Controls("lkColaborador").Visible = False
        ClearRelation(sender)
        ' Blanks the remembered value in the Tag's tag attribute, so the next entry is not treated
        ' as unchanged.
        Dim sTag As New XElement(XElement.Parse(sender.Tag.ToString))
        sTag.@tag = ""
        sender.Tag = sTag.ToString
        Me.Controls("lkTabelaPreco").Enabled = False
        TTipForm.SetToolTip(Me.Controls("Colaborador"), "")
        Return True
    End Function
    Private Function ClearVendedor(ByVal sender As Control) As Boolean
        ClearNoticia(Me.Controls("VendedorNr"))
        Return True
    End Function
    Private Sub PreTabela(ByVal nTab As String)
        ' With PedidoSaldo set, the price table is locked and its link hidden, whatever nTab is.
        If Not clsPerson.PedidoSaldo Then
            ' An empty PedidoNr means the order has not been saved yet. Only then may the table
            ' link be used.
            Dim bEdit As Boolean = (Me.Controls("PedidoNr").Text = "")
            Select Case nTab
                Case "1"
                    Me.Controls("TabelaPrecoNr").Enabled = False
                    Me.Controls("Tabela").Enabled = False
                    Me.Controls("lkTabelaPreco").Enabled = bEdit
                    Me.Controls("lkTabelaPreco").Visible = bEdit
                Case Else
                    ' For an ordinary table, the link also requires a table number. For example, a
                    ' new order with an empty TabelaPrecoNr shows the fields editable but hides
                    ' the link.
                    bEdit = (Me.Controls("PedidoNr").Text = "" And Me.Controls("TabelaPrecoNr").Text <> "")
                    Me.Controls("TabelaPrecoNr").Enabled = True
                    Me.Controls("Tabela").Enabled = True
                    Me.Controls("lkTabelaPreco").Enabled = bEdit
                    Me.Controls("lkTabelaPreco").Visible = bEdit
            End Select
        Else
            Me.Controls("TabelaPrecoNr").Enabled = False
            Me.Controls("Tabela").Enabled = False
            Me.Controls("lkTabelaPreco").Visible = False
        End If
    End Sub
    Private Function PosTabelaPrecoNr(ByVal sender As Control) As Boolean
        Dim pvOk As Boolean = True
        ' With items in the order, a table change re-prices them at once and disables the link. A
        ' failed re-pricing clears the related fields.
        If dtPedido.Rows.Count > 0 Then
            Me.Controls("lkTabelaPreco").Enabled = False
            pvOk = RefreshPrecos(Me.Controls("TabelaPrecoNr"))
            If Not pvOk Then ClearRelation(sender)
        Else
            Me.Controls("lkTabelaPreco").Enabled = GetEventoPronto()
        End If
        ' Stores the handle of the next control to focus: the table link when it is enabled,
        ' otherwise DTransporte.
        If Me.Controls("lkTabelaPreco").Enabled Then
            OForm.XETag.SetAttribute(sender, "focusfound", Me.Controls("lkTabelaPreco").Handle)
        Else
            OForm.XETag.SetAttribute(sender, "focusfound", Me.Controls("DTransporte").Handle)
        End If
        Return pvOk
    End Function
    Private Function VDGradeCodigo(ByVal sender As Control) As Boolean
        Dim rw As MeGrid.Grid = Me.Controls("dgDados")
        ' A Codigo cell colored ColorTip marks a product problem. Its tooltip text and code are
        ' shown, and the first one found blocks the caller.
        Dim cellFind = DGCodes.DGFindColColor(rw, rw.Columns("Codigo").Index, ColorTip)
        If cellFind IsNot Nothing Then
            ShowNoticia(sender, cellFind.ToolTipText & Environment.NewLine & "Código: " & cellFind.FormattedValue)
            Return False
        End If
        Return True
    End Function
    Private Function RefreshPrecos(ByVal TabelaNr As TextBox) As Boolean
        ' Re-pricing is refused while any grid code is flagged.
        Dim bCodeRed As Boolean = VDGradeCodigo(TabelaNr)
        If Not bCodeRed Then Return bCodeRed
        Dim sPreco As String
        ' Nulls become defaults: commissions 0 and discount limit 100. PrecoVendido starts equal
        ' to PrecoVenda and ADesconto starts at 0, so any earlier manual discount is dropped.
        sPreco = "
Select ProdutoNr,PrecoVenda,PrecoVenda PrecoVendido,IsNull(Comissao,0) Comissao,IsNull(ComissaoP,0) ComissaoP,IsNull(ComissaoG,0) ComissaoG,
IsNull(DescontoLimite,100) DescontoLimite,0 ADesconto From TabelaPrecoItem Where TabelaPrecoNr={0}
 And PVendaNr={1} Order By ProdutoNr"
        sPreco = String.Format(sPreco, OForm.Funcs.DBNumber(TabelaNr), OForm.Funcs.DBNumber(Me.Controls("PVendaNr")))
        Dim dt As DataTable = New DataTable
        Using da As New SqlDataAdapter(sPreco, SQLConnect)
            da.Fill(dt)
        End Using
        ' An empty table leaves every item untouched and returns False.
        Dim lDel As Boolean = dt.Rows.Count > 0
        If Not lDel Then
            ShowNoticia(TabelaNr, "Tabela não possuí Produtos")
        Else
            ' The key on ProdutoNr lets Rows.Find match each item to its table price.
            dt.PrimaryKey = New DataColumn() {dt.Columns("ProdutoNr")}
            For Each rwItens As DataRow In dtItens.Rows
                ' Grid rows sit one below their data rows. The item at dtItens index 0 is shown in
                ' FGrade row 1.
                Dim iRow As Integer = dtItens.Rows.IndexOf(rwItens) + 1
                FGrade.Rows(iRow).Cells("VMercadoria").Style.ForeColor = FGrade.RowsDefaultCellStyle.ForeColor
                FGrade.Rows(iRow).Cells("VMercadoria").ToolTipText = ""
                Dim rwFind = dt.Rows.Find(rwItens("ProdutoNr"))
                If rwFind IsNot Nothing Then
                    For Each colPrecos As DataColumn In dt.Columns
                        ' Every query column is copied to the item, and to the grid cell where the
                        ' grid has that column.
                        rwItens.Item(colPrecos.ColumnName) = rwFind.Item(colPrecos.ColumnName)
                        If FGrade.Columns.Contains(colPrecos.ColumnName) Then FGrade.Rows(iRow).Cells(colPrecos.ColumnName).Value = rwItens.Item(colPrecos.ColumnName)
                    Next
                Else
                    ' A product missing from the table falls back to the company's own product
                    ' price. Its value cell is then colored ColorTip, with a tooltip naming the
                    ' table and company.
                    Dim sPrecos As String = "Select PrecoVenda,PrecoVenda PrecoVendido,Comissao,ComissaoP,ComissaoG,DescontoLimite,0 ADesconto" _
                        & " From ProdutoEmpresa Where ProdutoNr=" & rwItens.Item("ProdutoNr").ToString & " And PVendaNr=" & OForm.Funcs.DBNumber(Me.Controls("PVendaNr"))
                    Dim dtEmp As New DataTable
                    Using da As New SqlDataAdapter(sPrecos, SQLConnect)
                        da.Fill(dtEmp)
                    End Using
                    For Each rw As DataColumn In dtEmp.Columns
                        rwItens.Item(rw.ColumnName) = dtEmp.Rows(0).Item(rw.ColumnName)
                        If FGrade.Columns.Contains(rw.ColumnName) Then FGrade.Rows(iRow).Cells(rw.ColumnName).Value = rwItens.Item(rw.ColumnName)
                    Next
                    FGrade.Rows(iRow).Cells("VMercadoria").Style.ForeColor = ColorTip
                    FGrade.Rows(iRow).Cells("VMercadoria").ToolTipText = "Não consta na Tabela: " & Me.Controls("Tabela").Text & Environment.NewLine & "Empresa: " & Me.Controls("PVendaNr").Text
                End If
                FGrade.Rows(iRow).Cells("ADesconto").Style.ForeColor = FGrade.RowsDefaultCellStyle.ForeColor
                FGrade.Rows(iRow).Cells("ADesconto").ToolTipText = ""
                ' Each line is recomputed after its prices change, and its discount styling is
                ' reset first.
                CalcLinha(rwItens, FGrade.Rows(iRow), 0)
            Next rwItens
            ' Freight apportionment runs after all lines are priced. When it returns True, the
            ' items are recalculated before the grid sums and order total are refreshed.
            If RatearFrete(0) Then RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            CalcValorPedido()
            dt.Clear()
            dt.Dispose()

        End If
        Return lDel
    End Function
    Private Function PrePrevisaoEntrega(ByVal sender As TextBox) As Boolean
        Dim lRet As Boolean = True
        ' Fills the forecast only when the issue date is known and the field is still empty, so a
        ' typed value is kept. For example, with DiasEntrega set to 7, the forecast is the issue
        ' date plus 7 days, with slashes removed by ClearString.
        If Me.Controls("EmitidoEm").Text <> "" And sender.Text = "" Then
            sender.Text = ClearString(DateAdd(DateInterval.Day, clsPerson.DiasEntrega, CDate(Me.Controls("EmitidoEm").Text)), "/")
            Dim sTag As New XElement(XElement.Parse(sender.Tag))
            ' Also stored in the Tag's tag attribute as the field's remembered value.
            sTag.@tag = sender.Text
            sender.Tag = sTag.ToString
        End If
        Return lRet
    End Function
    Private Function EscPlano(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        OGrid.Funcs.DGRowControls(dgr, Me.Controls)
        Dim dgView As DataGridView = DirectCast(dgr, DataGridViewRow).DataGridView
        ' When dtPlano already has columns, it is replaced with an empty clone of the grid's
        ' table. It then holds only the chosen plan row.
        If dtPlano.Columns.Count > 0 Then dtPlano = CType(dgView.DataSource, DataTable).Clone
        dtPlano.Rows.Clear()
        Dim rw As DataRow = DirectCast(dgView.CurrentRow.DataBoundItem, DataRowView).Row
        dtPlano.Rows.Add(rw.ItemArray)
        dgView = Nothing
        ' The non-cash discount depends on the selected plan, so it is recalculated after each
        ' plan change.
        CalcDescontoNC(Me.Controls("DescontoNC"))
        Return True
    End Function
    Private Function PosPlano(ByVal sender As TextBox, ByVal dt As DataTable) As Boolean
        Dim Valid As Boolean = True
        dtPlano = dt.Copy
        CalcDescontoNC(Me.Controls("DescontoNC"))
        Return Valid
    End Function
#Region "Inicializações"
    Private Sub SetUSer()
        ' These user fields default to the logged-in user number through their Tag's defaultvalue
        ' attribute.
        For Each pv As String In {"UsuarioNr", "UserCad", "UserAlt"}
            OForm.XETag.SetAttribute(Me.Controls(pv), "defaultvalue", keyUserNr.ToString)
        Next
        ' Both timestamps carry milliseconds and start equal for a new record.
        Me.Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Me.Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub
    Private Sub GetTable(ByVal sender As Control, ByVal dt As DataTable, Optional ByVal eGet As String = "Get")
        ' The control's Tag names the query in the child element named by eGet (default "Get"),
        ' through its query and number attributes.
        Dim dtSender As XElement = XElement.Parse(sender.Tag)
        ' The table is emptied first, so an empty query still leaves dt cleared.
        dt.Rows.Clear()
        Dim qrState As XElement = dtSender.Element(eGet)
        ' Element 0 is the SQL text. Element 1 is the parameter spec, with "Form" meaning a :Form:
        ' token to replace with the quoted form name.
        Dim sQuery As String() = DBSQL.Funcs.GetQuery(Me.Name, qrState.@query, qrState.@number)
        If sQuery(0) = "" Then Exit Sub
        Dim lParameters As List(Of SqlParameter) = StringDataRowParameters(sQuery(1), New List(Of DataRow))
        If sQuery(1) = "Form" Then
            sQuery(0) = sQuery(0).Replace(":Form:", "'" & Me.Name & "'")
        End If
        Using da As New SqlDataAdapter(sQuery(0), SQLConnect)
            da.SelectCommand.Parameters.AddRange(lParameters.ToArray)
            da.Fill(dt)
        End Using
    End Sub
    Private Function AptoCalculos() As Boolean
        ' Calculations are blocked while any grid code is marked red or the operation field has an
        ' error.
        Dim cellError As DataGridViewCell = DGCodes.DGFindColColor(FGrade, FGrade.Columns("Codigo").Index, Color.Red)
        If cellError IsNot Nothing Then
            Return False
        ElseIf Noticia.GetError(Me.Controls("Operacao")) <> "" Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Function EscTransporte(sender As TextBox, dgr As DataGridViewRow) As Boolean
        Dim xeContainer As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        OGrid.Funcs.DGRowControls(dgr, Me.Controls)
        ClearRelationTransporte()
        ' When calculations are blocked, only the transport fields change: no apportionment or
        ' focus change happens.
        If AptoCalculos() Then
            ' After freight is apportioned, focus goes next to Seguro. Otherwise it goes to
            ' DescontoNC.
            If RatearFrete(1) Then
                If dtItens.Rows.Count > 0 Then
                    RecalItens()
                    OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                End If
                xeContainer.Element("Browse").SetAttributeValue("focusfound", "Seguro")
            Else
                xeContainer.Element("Browse").SetAttributeValue("focusfound", "DescontoNC")
            End If
            ' The rewritten Tag carries the new focusfound value.
            sender.Tag = xeContainer.ToString
            CalcValorPedido()
        End If
        Return True
    End Function
    Private Function PosvlEntrada(ByVal sender As TextBox) As Boolean
        Dim lContinue As Boolean = True
        Noticia.SetError(sender, "")
        ' An empty, zero or negative down payment is accepted without comparison.
        If sender.Text = "" OrElse CDec(sender.Text) <= 0 Then Return True
        ' The down payment must be strictly below the fiscal total. With VFiscal 100, an entry of
        ' 100 is rejected and 99.99 passes.
        lContinue = CDec(sender.Text) < CDec(Me.Controls("VFiscal").Text)
        If Not lContinue Then ShowNoticia(sender, "Valor da Entrada deve ser menor que Valor do Pedido.")
        Return lContinue
    End Function
    Private Function EscComprovante(ByVal sender As Control, ByVal dgr As DataGridViewRow) As Boolean
        Dim fg As MeGrid.Grid = DirectCast(Me.Controls("fgDocs"), MeGrid.Grid)
        ' Copies the chosen document type into the current fgDocs row before its cells are
        ' reconfigured.
        OGrid.Funcs.DGRowDGRow(dgr, fg.CurrentRow)
        Dim xeSender As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim Ro As String
        Dim CoReadOnly As String
        ' Electronic documents are identified by their access key: series and number become
        ' read-only and the key is editable. For other documents the key is cleared and locked,
        ' and series and number become editable.
        If dgr.Cells("EhNFE").Value = 1 Then
            xeSender.Attribute("focusfound").Value = "ComprovanteChave"
            xeSender.Attribute("nullvalue").Value = "0"
            Ro = "true" : CoReadOnly = ""
        Else
            fg.CurrentRow.Cells("ComprovanteChave").Value = DBNull.Value
            xeSender.Attribute("focusfound").Value = "ComprovanteSerie"
            xeSender.Attribute("nullvalue").Value = "1"
            Ro = "" : CoReadOnly = "true"
        End If
        For Each attCell As String In {"ComprovanteSerie", "ComprovanteNr"}
            Dim eAtributeCell As XElement
            ' Each cell Tag is XML holding a readonly flag. A new one is created when the cell has
            ' no Tag yet.
            If fg.CurrentRow.Cells(attCell).Tag IsNot Nothing Then
                eAtributeCell = New XElement(XElement.Parse(fg.CurrentRow.Cells(attCell).Tag.ToString))
                eAtributeCell.SetAttributeValue("readonly", Ro)
            Else
                eAtributeCell = New XElement(XElement.Parse("<row readonly='" & Ro & "' />"))
            End If
            fg.CurrentRow.Cells(attCell).Tag = eAtributeCell.ToString
        Next
        Dim eAtributeChave As XElement
        If fg.CurrentRow.Cells("ComprovanteChave").Tag IsNot Nothing Then
            eAtributeChave = New XElement(XElement.Parse(fg.CurrentRow.Cells("ComprovanteChave").Tag.ToString))
        Else
            eAtributeChave = New XElement(XElement.Parse("<row readonly='" & CoReadOnly & "' />"))
        End If
        eAtributeChave.SetAttributeValue("readonly", CoReadOnly)
        fg.CurrentRow.Cells("ComprovanteChave").Tag = eAtributeChave.ToString
        ' Stores the chosen focus target and null value back in the sender's Tag.
        sender.Tag = xeSender.ToString
        Return True
    End Function
#End Region
End Class
