' Sets which controls on a sales order form are enabled after an order number is loaded, and
' checks its date and series fields. PosPedidoNr fills the form and the shared tables dtPedido,
' dtRemet, dtAdqui and dtPlano from the first row of the fetched order, then loads items, events
' and referenced documents. TruePedidoNr reads dtPedido and the error state of the number box, and
' passes that error state to the Status routines to switch panels and command buttons.
' ShowComercial, SetbrVisoes and DGVVFCols move the marker bar beside the chosen view button and
' show only the grid columns whose "relation" tag matches that view.
Imports System.Data.SqlClient
Imports ACBrLib.Core.DFe
Imports ACBrLib.Core.Boleto
Imports ACBrLib.NFe
Imports ACBrLib.MDFe
Imports MeGrid
Imports AGE.OGrid
Imports AGE.ENum
Imports AGE.OForm
Imports AGE.RForm
Imports AGE.DBSQL
Imports AGE.ETL

Partial Public Class PedidoVenda
    Inherits Form

    Private Sub TruePedidoNr(sender As TextBox)
        ' An empty number means no order is loaded, so the form is left as it is.
        If sender.Text = "" Then Exit Sub
        ' An error notice on the number box counts as a failed load: it disables every control
        ' with a tab stop and is passed to the Status routines.
        Dim boErroNr As Boolean = Noticia.GetError(sender) <> ""
        For Each Cmd In {"cmdRetorno", "cmdSaldo"}
            DirectCast(Controls(Cmd), Galdenix.Button).BorderColor = Color.Transparent
        Next

        ' Controls with TabIndex 0 are excluded, so they keep their current state.
        For Each X In (From C In Controls.OfType(Of Control)() Where C.TabIndex > 0).ToList()
            X.Enabled = Not boErroNr
        Next
        ' With an error and a contract number present, focus moves to the caption label before
        ' BloqueioContrato runs.
        If boErroNr And Controls("ContratoNr").Text <> "" Then
            Controls("lbCaption").Focus()
            BloqueioContrato()
        End If

        ' The view and action buttons are re-enabled after the general disable above, so they stay
        ' usable even with an error; StatusSaldo and StatusRetorno, which run later, can still
        ' turn cmdSaldo and cmdRetorno off.
        For Each Cmd In {"cmdComercial", "cmdTributario", "cmdDocs", "cmdRecebedor", "cmdReport", "cmdRetorno", "cmdSaldo"}
            Controls(Cmd).Enabled = True
        Next
        Controls("cmdReport").Enabled = True

        ' The order-number dropdown is only usable for movement 1 orders that are not balance
        ' orders.
        Controls("DPPedidoNr").Enabled = dtPedido.Rows(0)("MovimentoNr").ToString = "1" And Not clsPerson.PedidoSaldo

        CheckTransporte()

        StatusTabelaPreco(boErroNr)
        StatusSaldo(boErroNr)
        StatusRetorno()
        StatusRecebedor(boErroNr)
        If boErroNr = False Then
            StatusPagamentos()
        End If
        SetbrVisoes(DirectCast(Controls("cmdComercial"), Galdenix.Button))

        ' The docs panel is disabled when InStatus contains the status written with three digits,
        ' e.g. status 5 becomes "005".
        Controls("dkDocs").Enabled = Not Controls("InStatus").Text.Contains(String.Format("{0:000}", dtPedido.Rows(0)("ComprovanteStatus")))
        Controls("lkTabelaPreco").Enabled = False

        ' Row 1 of the first displayed column becomes current when there is no current cell or the
        ' current cell is on row 0; any other row keeps its index.
        Dim cel = DirectCast(FGrade, DataGridView).CurrentCell
        If cel Is Nothing Then
            DirectCast(FGrade, DataGridView).CurrentCell = DirectCast(FGrade, DataGridView)(FGrade.FirstDisplayedCell.ColumnIndex, 1)
        Else
            DirectCast(FGrade, DataGridView).CurrentCell = DirectCast(FGrade, DataGridView)(FGrade.FirstDisplayedCell.ColumnIndex, IIf(cel.RowIndex = 0, 1, cel.RowIndex))
        End If
    End Sub
    Private Function PosPedidoNr(sender As TextBox, dt As DataTable) As Boolean
        ' Returns False when the order belongs to another seller, when copying into the side
        ' tables fails, or when items fail to load.
        Noticia.Clear()
        OForm.ext.LoadMoment(Me, True)
        For Each ctrPanel In Controls.OfType(Of Panel)()
            ClearControls(ctrPanel.Controls.OfType(Of Control))
        Next

        Dim boReturn As Boolean = True
        ' A fractional order number marks a balance order: 123.1 gives 0.1 > 0, so PedidoSaldo is
        ' True; 123 gives False.
        Dim decQt As Decimal = dt.Rows(0)("PedidoNr")
        clsPerson.PedidoSaldo = (decQt - Int(decQt)) > 0

        ' When a seller is logged in (loginVendedor > 0), an order from a different seller is
        ' rejected before any control is filled.
        If True = (AGEDeclares.loginVendedor > 0 And Controls("logVendedor").Text <> dt.Rows(0)("VendedorNr").ToString()) Then
            boReturn = False
        Else
            ' Only controls named after a column of dt are filled, taken from the main form, the
            ' delivery panel and the return panel, each in TabIndex order.
            Dim ctrsForm = Controls.OfType(Of Control)().ToList().Where(Function(Ctr) dt.Columns.Contains(Ctr.Name)).OrderBy(Function(Ctr) Ctr.TabIndex)
            Dim ctrsEntrega = Controls("dkEntrega").Controls("BEntrega").Controls.OfType(Of Control)().ToList().Where(Function(Ctr) dt.Columns.Contains(Ctr.Name)).OrderBy(Function(Ctr) Ctr.TabIndex)
            Dim ctrsRetorno = Controls("dkRetorno").Controls.OfType(Of Control)().ToList().Where(Function(Ctr) dt.Columns.Contains(Ctr.Name)).OrderBy(Function(Ctr) Ctr.TabIndex)
            DROfControls(ctrsForm.Concat(ctrsEntrega).Concat(ctrsRetorno), dt.Rows(0))
            Try
                dtPedido = New DataTable()
                ' dtPedido keeps a copy so dt can be disposed; the routines after this read only
                ' dtPedido.
                dtPedido = dt.Copy
                dt.Dispose()

                ' Each side table gets its schema from GetTable only while it has no columns, then
                ' is cleared and given one row copied from the order row.
                If (dtRemet.Columns.Count = 0) Then GetTable(Controls("PVendaNr"), dtRemet, "Get")
                dtRemet.Rows.Clear()
                Dim drNew As DataRow = dtRemet.NewRow
                dtrowTodtrow(dtPedido.Rows(0), drNew, False)
                dtRemet.Rows.Add(drNew)
                If (dtAdqui.Columns.Count = 0) Then
                    GetTable(Controls("ColaboradorNr"), dtAdqui, "Get")
                    ' AdquiPlanoNulls runs only when the schema is first built, so the plan
                    ' columns accept nulls before any row is added.
                    AdquiPlanoNulls()
                End If
                dtAdqui.Rows.Clear()
                Dim drCol As DataRow = dtAdqui.NewRow
                dtrowTodtrow(dtPedido.Rows(0), drCol, False)
                dtAdqui.Rows.Add(drCol)

                ' Without a plan, dtPlano is emptied so no plan row from an earlier order remains.
                If (Controls("Plano").Text <> "") Then
                    If (dtPlano.Columns.Count = 0) Then GetTable(Controls("Plano"), dtPlano, "Get")
                    dtPlano.Rows.Clear()
                    Dim drPlano As DataRow = dtPlano.NewRow
                    dtrowTodtrow(dtPedido.Rows(0), drPlano, False)
                    dtPlano.Rows.Add(drPlano)
                Else
                    dtPlano.Rows.Clear()
                End If

            Catch ex As Exception
                ' Any failure while copying stops the load here, before items, events and
                ' documents are fetched.
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                boReturn = False
                Return boReturn
            End Try

            GetEventos(Controls("pedidonr"))
            ' Grid enter/leave handling is off while the item rows are built; it is set back on
            ' only after a successful load.
            FGrade.EnterLeave = False
            If GetItens(0) = True Then
                InitGradeRows(0)
                ' Tooltips depend on the movement: 1 and 2 each have their own set, and any other
                ' value sets none.
                Select Case Controls("MovimentoNr").Text
                    Case "1"
                        SetToolTips()
                    Case "2"
                        SetToolTipr()
                End Select
                TTipForm.SetToolTip(Controls("Colaborador"), Controls("CNPJCPF").Text)
                TTipForm.SetToolTip(Controls("CDC"), dtPedido.Rows(0)("DSCDC").ToString)
                TTipForm.SetToolTip(Controls("Projeto"), dtPedido.Rows(0)("DSProjeto").ToString)
                VDCobranca()
                GetDocRef()

                boReturn = True
                FGrade.EnterLeave = True
            Else
                ' When items fail to load, ClearPedido resets the form and the load reports False.
                ClearPedido(sender)
                boReturn = False
            End If
        End If
        Return boReturn
    End Function
    Private Sub StatusRetorno()
        Dim bol As Boolean = False
        ' Return stays disabled unless the status and shipment date are set, the movement is 1, no
        ' return was made yet (InsertRetorno puts its number in NFENr) and the status is one of
        ' the two invoiced values.
        If dtPedido.Rows(0)("ComprovanteStatus") Is DBNull.Value Or dtPedido.Rows(0)("DTEmbarque") Is DBNull.Value Then
        Else
            If Not (dtPedido.Rows(0)("MovimentoNr") = 1) Then
            Else
                If Not (dtPedido.Rows(0)("NFENr") Is DBNull.Value) Then
                Else
                    bol = dtPedido.Rows(0)("ComprovanteStatus") = AGENFe.Retorno.Faturado Or dtPedido.Rows(0)("ComprovanteStatus") = AGENFe.Retorno.Faturado_Fora_Prazo
                End If
            End If
        End If

        ' Access is checked with Math.Abs, so a right stored as 1 or as -1 both allow the button.
        Controls("cmdRetorno").Enabled = bol And Math.Abs(drAcesso("cmdRetorno")) = 1
    End Sub
    Private Sub StatusSaldo(boNoticia As Boolean)
        ' For a balance order with no error, controls from Operacao's tab position onward are
        ' disabled, except PedidoNr, grids and panels; controls whose notify tag contains ".sd."
        ' are then enabled again.
        If boNoticia = False And clsPerson.PedidoSaldo = True Then
            For Each ctrenabled In (From X In Controls.OfType(Of Control)() Where X.TabIndex >= Controls("Operacao").TabIndex And X.TabIndex <> Controls("PedidoNr").TabIndex And ((TypeOf (X) Is DataGridView) = False And (TypeOf (X) Is Panel) = False)).ToList
                ctrenabled.Enabled = False
            Next
            For Each ctrdisabled In (From X In Controls.OfType(Of Control)() Where OForm.XETag.Attribute(X, "notify").Contains(".sd.")).ToList
                ctrdisabled.Enabled = True
            Next
            For Each Cmd In {"cmdComercial", "cmdTributario", "cmdDocs", "cmdRecebedor", "cmdReport", "cmdRetorno", "cmdSaldo"}
                Controls(Cmd).Enabled = True
            Next
            ' After the buttons are re-enabled, cmdSaldo ends disabled for a balance order.
            Controls("cmdSaldo").Enabled = False
        Else
            ' Otherwise cmdSaldo needs no error, a non-balance order, a movement other than 2, and
            ' an access value of 1 or -1.
            Controls("cmdSaldo").Enabled = Not boNoticia And Not clsPerson.PedidoSaldo And Not dtPedido.Rows(0)("MovimentoNr") = 2 And Math.Abs(drAcesso("cmdSaldo")) = 1
        End If
    End Sub
    Private Sub StatusTabelaPreco(boNoticia As Boolean)
        Dim bol As Boolean
        ' On error, bol is True and the related controls are disabled; otherwise they are disabled
        ' only when ProdTabela is checked and there is at least one item.
        If True = boNoticia Then bol = True Else bol = DirectCast(Controls("ProdTabela"), Galdenix.Check).Checked And dtItens.Rows.Count > 0

        ' The notify attribute of ProdTabela holds a comma-separated list; controls whose relation
        ' matches an entry are switched.
        Dim strCtrs As String() = OForm.XETag.Attribute(Controls("ProdTabela"), "notify").Split(New Char() {","c})
        For Each Ctr In OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "relation", True, strCtrs)
            Ctr.Enabled = Not bol
        Next

    End Sub
    Private Sub StatusRecebedor(boNoticia As Boolean)
        Dim bol As Boolean
        ' The delivery block is enabled only when the order number has no error.
        If True = boNoticia Then bol = False Else bol = True
        Controls("dkEntrega").Controls("BEntrega").Enabled = bol
    End Sub
    Private Sub AdquiPlanoNulls()
        For Each field In {"Plano", "FormaPagtoNr", "Descricao", "Qtde", "Unidade", "Ocorrencias", "ParcelaP", "UnidadePP", "LocalNrVD"}
            ' The plan and payment columns must accept nulls because dtAdqui rows are copied from
            ' orders that may have no plan.
            dtAdqui.Columns(field).AllowDBNull = True
        Next
    End Sub
    Private Sub GetDocRef()
        Dim dtDoc As New DataTable
        fgDocs.EnterLeave = False
        DirectCast(fgDocs, DataGridView).Rows.Clear()
        ' The query name and number come from the Get element of the cmdDocs tag XML; an empty SQL
        ' string leaves the grid empty.
        Dim xeDoc = XElement.Parse(Controls("cmdDocs").Tag.ToString).Element("Get")
        Dim strSQL() As String = GetQuery(Me.Name, xeDoc.@query, xeDoc.@number)
        If strSQL(0) = "" Then
            fgDocs.EnterLeave = True
            Exit Sub
        End If
        ' Parameters are built from the parameter list in strSQL(1) with no source rows.
        Dim strParams As List(Of SqlParameter) = StringDataRowParameters(strSQL(1), New List(Of DataRow))

        Using SqlDp As New SqlDataAdapter(strSQL(0), SQLConnect)
            SqlDp.SelectCommand.Parameters.AddRange(strParams.ToArray())
            SqlDp.Fill(dtDoc)
        End Using
        For Each Doc As DataRow In dtDoc.Rows
            ' Row values are added in column order, so the result columns must line up with the
            ' grid columns.
            DirectCast(fgDocs, DataGridView).Rows().Add(Doc.ItemArray)
        Next
        fgDocs.EnterLeave = True
    End Sub
    Private Function PosEmitidoEm(sender As TextBox) As Boolean
        ' Today's date is taken through its short-date text, which drops the time, so an emission
        ' date equal to today passes.
        Dim bol As Boolean = CDate(sender.Text) <= CDate(Now.ToShortDateString)
        If bol = False Then ShowNoticia(sender, "Emissão do pedido não pode ser maior que hoje(" & Now.ToShortDateString & ").") Else Noticia.SetError(sender, "")

        Return bol
    End Function

    Private Function PosPrevisaoEntrega(sender As TextBox) As Boolean
        Dim boPos As Boolean = True
        Noticia.SetError(sender, "")
        If Controls("EmitidoEm").Text <> "" Then
            ' DateDiff counts whole days, so a forecast on the emission day gives 0 and is
            ' accepted.
            boPos = DateDiff("d", CDate(Controls("EmitidoEm").Text), CDate(sender.Text)) >= 0
            If boPos = False Then
                ShowNoticia(sender, "Previsão deve ser maior ou igual Emissão.")
            Else
                ' Grid rows from nRowItens onward are paired with dtItens rows in order to
                ' recompute each item's lead time.
                Dim intRow As Integer = nRowItens
                For Each dr As DataRow In dtItens.Rows
                    VDLeadTime(DirectCast(FGrade, DataGridView).Rows(intRow), dr)
                    intRow += 1
                Next
            End If
        End If

        Return boPos
    End Function
    Private Function PosDTPrimeira(sender As TextBox) As Boolean
        Dim boPos As Boolean = False
        ' Without an emission date, boPos stays False and the field is flagged.
        If Controls("EmitidoEm").Text <> "" Then
            boPos = CDate(sender.Text) >= CDate(Controls("EmitidoEm").Text)
        End If
        If boPos = False Then ShowNoticia(sender, "Data da 1ª parcela deve ser maior ou igual Data de Emissão.") Else Noticia.SetError(sender, "")

        Return boPos
    End Function
    Private Function PrePedido(sender As TextBox) As Boolean
        ' Leaving the order-number box calls ClearPedido, and the series is filled in at the same
        ' time.
        OForm.XETag.SetAttribute(sender, "callleave", "ClearPedido")
        PreSerie(Controls("Serie"))
        Return True
    End Function
    Private Function PreSerie(sender As TextBox) As Boolean
        Dim xeSerie As XElement = XElement.Parse(Controls("Serie").Tag.ToString)
        ' The default series is read from Contadores only while the tag has no defaultvalue; later
        ' calls reuse the stored value.
        If xeSerie.@defaultvalue = "" Then
            Dim SQLComm As New SqlCommand()
            With SQLComm
                .CommandText = "Select Serie From Contadores Where PVendaNr=0 And Doc='PedidoVenda'"
                .Connection = SQLConnect
            End With

            Using SQLComm
                Try
                    xeSerie.@defaultvalue = SQLComm.ExecuteScalar
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Me.Text & " - Série", MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return False
                End Try
            End Using
        End If
        ' A series already typed is kept; the value used is written back into the tag attribute.
        Controls("Serie").Text = IIf(Controls("Serie").Text = "", xeSerie.@defaultvalue, Controls("Serie").Text)
        xeSerie.SetAttributeValue("tag", Controls("Serie").Text)
        Controls("Serie").Tag = xeSerie.ToString

        Return True
    End Function

    Private Function PreRNumero(sender As TextBox) As Boolean
        Dim bol As Boolean = True
        ' The focusfound target depends on whether the return panel is visible; TrueMotivo reads
        ' this attribute to move focus.
        If True = Controls("dkRetorno").Visible Then OForm.XETag.SetAttribute(sender, "focusfound", "NFEMotivo") Else OForm.XETag.SetAttribute(sender, "focusfound", "ECEP")
        Return True
    End Function
    Private Sub TrueMotivo(sender As TextBox)
        ' Focus moves only after the Enter key, and the search also covers nested controls.
        If ETL.Global.KeyEnter = True Then
            Dim xeParse = XElement.Parse(sender.Tag.ToString)
            Dim xe As XElement = New XElement(xeParse)
            Dim ctrfound As Control = Controls.Find(CStr(xe.Attribute("focusfound")), True).FirstOrDefault
            If Not ctrfound Is Nothing Then
                ctrfound.Focus()
            End If
        End If
    End Sub

    Private Function ShowComercial(sender As Galdenix.Button) As Boolean
        ' Focus leaves the grid before its columns are switched to the chosen view.
        Controls("lbCaption").Focus()
        DGVVFCols(OForm.XETag.Attribute(sender, "relation"))
        ShowControlForm(sender)
        SetbrVisoes(sender)

        FGrade.EnterLeave = False
        Dim cel = DirectCast(FGrade, DataGridView).CurrentCell
        If cel Is Nothing Then
            DirectCast(FGrade, DataGridView).CurrentCell = DirectCast(FGrade, DataGridView)(FGrade.FirstDisplayedCell.ColumnIndex, 1)
        Else
            DirectCast(FGrade, DataGridView).CurrentCell = DirectCast(FGrade, DataGridView)(FGrade.FirstDisplayedCell.ColumnIndex, IIf(cel.RowIndex = 0, 1, cel.RowIndex))
        End If
        Return True
    End Function
    Private Sub SetbrVisoes(cmd As Galdenix.Button)
        With Controls("brVisoes")
            ' The marker bar is sized and placed to match the pressed button, and its tag records
            ' which view is active.
            .Height = cmd.Height
            .Top = cmd.Location.Y
        End With
        OForm.XETag.SetAttribute(Controls("brVisoes"), "tag", cmd.Name)
        Controls("LineFocus").Visible = False
    End Sub
    Private Sub DGVVFCols(tagvalue As String)
        ' A pending cell edit is cancelled so it is not validated against a column that is about
        ' to be hidden.
        If DirectCast(FGrade, DataGridView).CurrentCell Is Nothing = False AndAlso DirectCast(FGrade, DataGridView).CurrentCell.IsInEditMode = True Then
            DirectCast(FGrade, DataGridView).CancelEdit()
            DirectCast(FGrade, DataGridView).EndEdit()
        End If
        ' The validation handler is detached while columns are hidden and shown, then attached
        ' again.
        RemoveHandler DirectCast(FGrade, DataGridView).CellValidating, AddressOf OGrid.Funcs.CellValidating
        Dim Cols = OGrid.Funcs.SelectCols(DirectCast(FGrade, DataGridView), "relation", New String() {tagvalue})
        For Each Col As DataGridViewColumn In DirectCast(FGrade, DataGridView).Columns
            ' Every column is hidden first, then only the columns matching the relation tag are
            ' shown.
            Col.Visible = False
        Next
        For Each Col In Cols
            Col.Visible = True
        Next

        AddHandler DirectCast(FGrade, DataGridView).CellValidating, AddressOf OGrid.Funcs.CellValidating

    End Sub
End Class
