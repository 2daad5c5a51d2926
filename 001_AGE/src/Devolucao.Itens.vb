' Partial form code that reloads the item grid from the database, recalculates each item and the
' order totals, and checks the whole form before it is saved as a new or an existing order.
' `dtItens` holds one data row per item. `FGrade` shows that data row one grid row lower, and grid
' row 0 is read as the totals row. Most methods use `Select Case True`: the first case that is
' true runs, and empty cases just stop the chain. `UPDateForm` is the entry point for saving. It
' calls `VDDataEntry`, which runs its checks in a fixed order (`VDActiveControl`,
' `ExistNullValue`, `ValidaFunctions`, `VDGrid`) before the insert or edit runs.
Imports System.Linq
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports DBSQL.Consts
Imports System.Data.SqlClient
Imports AGECompress
Imports ACBrLib.DFe
Imports FragsCheck
Imports FragButton
Imports AGE.EComercial
Imports AGE.AGEDeclares
Imports MeClass
Imports OForm
Imports AGEControls

Partial Public Class Devolucao
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Re-runs the item query for every row of `dtItens`, one product code at a time, and copies
    ''' each result back into that row. It then recalculates the row, spreads freight if needed and
    ''' refreshes the order values. Nothing happens if there is no connection, if `GetEventoPronto`
    ''' fails, or if items or events are empty.
    ''' </summary>
    Private Sub RefreshItens(ByVal sender As System.Windows.Forms.Control)
        Cursor = Windows.Forms.Cursors.WaitCursor
        Dim boIsConnect As Boolean = DBSQL.Funcs.CheckConnect
        Select Case True
            Case False = boIsConnect
            Case False = GetEventoPronto()
            Case dtItens.Rows.Count = 0, dtEventos.Rows.Count = 0
            Case Else
                With FGrade
                    .ClearSelection()
                    ' The query name and number are taken from the `query` and `number` attributes
                    ' of the `Geti` element, read from the XML in the `Codigo` column header tag.
                    Dim xEGeti As XElement = XElement.Parse(.Columns("Codigo").HeaderCell.Tag.ToString).Element("Geti")
                    Dim arSQL() As String = DBSQL.Funcs.GetQuery(Name, xEGeti.@query, xEGeti.@number)

                    'Se não encontrou SQL... anula a pesquisa
                    If arSQL(0) = "" Then Cursor = Windows.Forms.Cursors.Default : Return

                    Dim arXTagValue() As String = {Controls("MovimentoNr").Text, Controls("Operacao").Text, Controls("Uso").Text}

                    Dim ltDatas As New List(Of DataRow)
                    ' Values for the parameters listed in `arSQL(1)` come from the first rows of
                    ' `dtRemet` and `dtAdqui`, so both tables must contain at least one row when
                    ' this runs.
                    ltDatas.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})

                    Dim dt As New DataTable
                    Dim SQLParameters As New List(Of SqlParameter)
                    SQLParameters = StringDataRowParameters(arSQL(1), ltDatas)
                    ' This text takes the place of the `@xWhere` placeholder in the query. If
                    ' `TabelaPrecoNr` is "3", the filter becomes " Where PD.Codigo=@Codigo And
                    ' TI.TabelaPrecoNr=@TabelaPrecoNr". If it is empty, only the code filter
                    ' remains.
                    Dim xWhere As String = " Where PD.Codigo=@Codigo"
                    If Not Controls("TabelaPrecoNr").Text = "" Then _
                        xWhere &= " And TI.TabelaPrecoNr=@TabelaPrecoNr"

                    Dim SQL As String = Replace(arSQL(0), "@xWhere", xWhere)
                    xWhere = ""
                    Dim itemResult As (Boolean, String) = (False, "")
                    Dim ltSqlParameters As New List(Of SqlParameter)

                    Try
                        ' One adapter serves every item. At the end of each pass its parameters,
                        ' the `@Codigo` list and the result table are all cleared, so every `Fill`
                        ' starts empty and holds exactly one `@Codigo`.
                        Using dataAdapter As New SqlDataAdapter(SQL, ETL.[Global].SQLConnect)
                            For Each rw As DataRow In dtItens.Rows
                                ' Data row 0 is shown on grid row 1, because grid row 0 is kept
                                ' for totals.
                                Dim nLin As Integer = dtItens.Rows.IndexOf(rw) + 1
                                .Rows(nLin).Selected = True
                                .Rows(nLin).Cells("Codigo").ToolTipText = ""
                                ' Takes the colour from the totals row, so an item flagged on an
                                ' earlier refresh loses its mark before it is checked again.
                                .Rows(nLin).Cells("Codigo").Style.ForeColor = .Rows(0).Cells("Codigo").Style.ForeColor

                                ltSqlParameters.Add(New SqlClient.SqlParameter("@Codigo", .Rows(nLin).Cells("Codigo").Value))

                                dataAdapter.SelectCommand.Parameters.AddRange(SQLParameters.Concat(ltSqlParameters).ToArray)
                                dataAdapter.Fill(dt)

                                If dt.Rows.Count > 0 Then
                                    ' Values in the `colsNoUp` columns are first copied from the
                                    ' current row into the query result. The full copy below
                                    ' therefore writes those values back unchanged instead of
                                    ' replacing them with database values.
                                    For Each nCol In colsNoUp
                                        dt.Rows(0).Item(FGrade.Columns(nCol).Name) = rw.Item(FGrade.Columns(nCol).Name)
                                    Next

                                    For Each xCol As DataColumn In dt.Columns
                                        If dtItens.Columns.Contains(xCol.ColumnName) Then
                                            rw.Item(xCol.ColumnName) = dt.Rows(0).Item(xCol.ColumnName)
                                        End If
                                    Next
                                    ' Marks the refreshed row as unchanged, so the values loaded
                                    ' here do not count as user edits.
                                    rw.AcceptChanges()

                                    ' `CalcRowItem` returns a success flag and a message. On
                                    ' failure, the message becomes the `Codigo` tooltip and the
                                    ' cell is painted with `ColorStop`.
                                    itemResult = CalcRowItem(rw, .Rows(nLin))
                                    If Not itemResult.Item1 Then
                                        .Rows(nLin).Cells("Codigo").ToolTipText = itemResult.Item2
                                        .Rows(nLin).Cells("Codigo").Style.ForeColor = ColorStop
                                    End If
                                Else
                                    ' A code the query does not return keeps its old data and is
                                    ' only flagged.
                                    .Rows(nLin).Cells("Codigo").ToolTipText = "Não encontrado"
                                    .Rows(nLin).Cells("Codigo").Style.ForeColor = ColorStop
                                End If
                                ' Runs in both the found and the not-found case, so the grid
                                ' always shows the row's `colsNoUp` values.
                                For Each nCol In colsNoUp
                                    .Rows(nLin).Cells(nCol).Value = rw.Item(FGrade.Columns(nCol).Name)
                                Next

                                .Rows(nLin).Selected = False
                                nLin += 1

                                dt.Rows.Clear()
                                dataAdapter.SelectCommand.Parameters.Clear()
                                ltSqlParameters.Clear()
                            Next
                        End Using

                        ' After all rows, the totals are summed. If `RatearFrete(0)` returns true,
                        ' freight has been spread, so the items are recalculated and summed again
                        ' before `CalcValorPedido` reads the totals row.
                        Noticia.SetError(sender, "")
                        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                        If RatearFrete(0) Then
                            RecalItens()
                            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
                        End If
                        CalcValorPedido()
                    Catch ex As Exception
                        ShowNoticia(sender, ex.Message)
                    End Try
                End With
        End Select
        Cursor = Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Ignores the sender and calls the same `Preserie` as `PreSerie`, with the `Serie` control and
    ''' "PedidoVenda".
    ''' </summary>
    Private Function PrePedido(ByVal sender As System.Windows.Forms.TextBox) As Boolean
        PrePedido = Pedidos.Preserie(Me.Controls("Serie"), "PedidoVenda")
    End Function
    Private Function PreSerie(ByVal sender As System.Windows.Forms.TextBox) As Boolean
        PreSerie = Pedidos.Preserie(Me.Controls("Serie"), "PedidoVenda")
    End Function

    ''' <summary>
    ''' Refills grid row `nRow` from data row `nRow - 1` when a product is set. In every other case
    ''' it clears the current grid row, which is not necessarily row `nRow`.
    ''' </summary>
    Private Sub ResetRow(ByVal nRow As Integer)
        If Not dtItens Is Nothing Then
            If dtItens.Rows.Count > nRow - 1 Then
                If Not String.IsNullOrEmpty(FGrade.Rows(nRow).Cells("ProdutoNr").Value) Then
                    ' Grid row nRow maps to data row nRow - 1. A row with no product, or with no
                    ' matching data row, is cleared instead.
                    Aplicacao.dtrowTodgrow(dtItens.Rows(nRow - 1), FGrade.Rows(nRow))
                Else
                    DGRowClear(FGrade.CurrentRow, 0, 0)
                End If
            Else
                DGRowClear(FGrade.CurrentRow, 0, 0)
            End If
        Else
            DGRowClear(FGrade.CurrentRow, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Accepts the value when it or the row's `dVal` is empty. Otherwise the date typed as `dFab`
    ''' must be on or before `dVal`: a `dFab` one day after `dVal` returns False, and equal dates
    ''' pass.
    ''' </summary>
    Private Function PosdFab(ByVal sender As Windows.Forms.Control, ByVal dgr As DataGridViewRow) As Boolean
        PosdFab = True
        Select Case True
            Case sender.Text = "", dgr.Cells("dVal").FormattedValue = ""
            Case Else : PosdFab = CDate(sender.Text) <= CDate(dgr.Cells("dVal").FormattedValue)
        End Select
    End Function

    ''' <summary>
    ''' Mirror of `PosdFab`: a typed validity date must be on or after the row's `dFab`. An empty
    ''' value on either side is accepted.
    ''' </summary>
    Private Function PosdVal(ByVal sender As Windows.Forms.Control, ByVal dgr As DataGridViewRow) As Boolean
        PosdVal = True
        Select Case True
            Case sender.Text = "", dgr.Cells("dFab").FormattedValue = ""
            Case Else : PosdVal = CDate(sender.Text) >= CDate(dgr.Cells("dFab").FormattedValue)
        End Select
    End Function

    ''' <summary>
    ''' `clsGrupo` derives `Grupo` and `Destino` from the movement number and from the country and
    ''' state of the first `dtAdqui` and `dtRemet` rows. If either table is empty, both fields are
    ''' set to 0.
    ''' </summary>
    Private Sub SetGrupo()
        If dtAdqui.Rows.Count > 0 And dtRemet.Rows.Count > 0 Then
            clsGrupo.SETGrupo(CInt(XETag.Text(Controls("MovimentoNr"))), CStr(dtAdqui.Rows(0).Item("Paisa")), CStr(dtRemet.Rows(0).Item("Paisr")),
                CStr(dtAdqui.Rows(0).Item("UFA")), CStr(dtRemet.Rows(0).Item("UFR")))
            Controls("Grupo").Text = clsGrupo.Grupo
            Controls("Destino").Text = clsGrupo.Destino
        Else
            Controls("Grupo").Text = "0"
            Controls("Destino").Text = 0
        End If
    End Sub

    ''' <summary>
    ''' Builds `VFiscal` from the item totals in grid row 0 plus the form-level charges. Example:
    ''' mercadoria 200 with `DescontoNC` 5 gives a discount of 10, and adding frete 15 gives 205
    ''' before IPI, ICMS-ST and FCP-ST. The tooltip does not list the discount.
    ''' </summary>
    Private Sub CalcValorPedido()
        Dim vFrete As Decimal = CDec(OForm.Funcs.CtrlValue(Controls("Frete")))
        Dim vSeguro As Decimal = CDec(OForm.Funcs.CtrlValue(Controls("Seguro")))
        Dim vAcessorias As Decimal = CDec(OForm.Funcs.CtrlValue(Controls("Acrescimos")))
        Dim vDescontoNC As Decimal = CDec(OForm.Funcs.CtrlValue(Controls("DescontoNC")))
        Select Case True
            Case dtItens.Rows.Count > 0
                With FGrade.Rows(0)
                    Dim vIpi As Double = CDbl(OForm.Funcs.CellValue(.Cells("vIpi")))
                    Dim vIcmsST As Double = CDbl(OForm.Funcs.CellValue(.Cells("vicmsst")))
                    Dim vFCPST As Double = CDbl(OForm.Funcs.CellValue(.Cells("VFCPST")))

                    Dim vMercadoria As Double = CDbl(OForm.Funcs.CellValue(.Cells("vMercadoria")))
                    ' `DescontoNC` is a percentage of the goods value, not an amount.
                    Dim vDescontoItem As Decimal = vMercadoria * vDescontoNC / 100
                    Controls("VMercadoria").Text = FormatNumber(vMercadoria, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False)
                    Controls("VFiscal").Text = FormatNumber(vMercadoria -
                                                   vDescontoItem +
                                                   vFrete +
                                                   vSeguro +
                                                   vAcessorias +
                                                   vIpi +
                                                   vIcmsST +
                                                   vFCPST, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False)
                    TTipForm.SetToolTip(Controls("VFiscal"), "Mercadoria: " & FormatNumber(vMercadoria, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False) &
                                                    vbCr & "(+) Frete: " & FormatNumber(vFrete, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False) &
                                                    vbCr & "(+) Seguro: " & FormatNumber(vSeguro, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False) &
                                                    vbCr & "(+) Despesas Acessórias: " & FormatNumber(vAcessorias, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False) &
                                                    vbCr & "(+) IPI: " & FormatNumber(vIpi, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False) &
                                                    vbCr & "(+) ICMS-ST: " & FormatNumber(vIcmsST, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False) &
                                                    vbCr & "(+) FCP-ST: " & FormatNumber(vFCPST, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False))
                End With
            ' With no items, `VFiscal` is only frete plus seguro plus acessórias, and the discount
            ' and taxes are left out.
            Case Else
                Controls("VMercadoria").Text = FormatNumber(0.0, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False)
                Controls("VFiscal").Text = FormatNumber(vFrete + vSeguro + vAcessorias, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False)
                TTipForm.SetToolTip(Controls("VFiscal"), "Mercadoria: 0,00" &
                                                    vbCr & "(+) Frete: " & FormatNumber(vFrete, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False) &
                                                    vbCr & "(+) Seguro: " & FormatNumber(vSeguro, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False) &
                                                    vbCr & "(+) Despesas Acessórias: " & FormatNumber(vAcessorias, AGEDeclares.curDec.Total, TriState.UseDefault, TriState.False))
        End Select
    End Sub

    ''' <summary>
    ''' Copies the `colsUp` and `colsPedido` columns from the data row to the grid row, matching
    ''' each cell by the name of its owning column.
    ''' </summary>
    Private Sub DataRowGridRow(ByVal dr As DataRow, ByVal dgr As DataGridViewRow)
        For Each nCol In colsUp.Concat(colsPedido)
            dgr.Cells(nCol).Value = dr(dgr.Cells(nCol).OwningColumn.Name)
        Next
    End Sub

    ''' <summary>
    ''' Only a control whose exact type is `TextBox` is validated; any other control, or none,
    ''' passes. On failure, the text is restored from the control's "tag" attribute.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        VDActiveControl = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType Is GetType(TextBox)
                VDActiveControl = OForm.Funcs.VDActiveControl(ActiveControl)
                If VDActiveControl Then
                    Noticia.SetError(ActiveControl, "")
                Else : ActiveControl.Text = OForm.XETag.Attribute(ActiveControl, "tag")
                End If
            Case Else
        End Select
    End Function

    ''' <summary>
    ''' Returns False at once if there is no connection. Otherwise it runs the checks in order, and
    ''' the first failing check shows its message or sets focus and leaves the result False.
    ''' `PedidoNr`'s "callleave" attribute is emptied while the checks run and restored afterwards,
    ''' whether they pass or fail.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        VDDataEntry = DBSQL.Funcs.CheckConnect()
        If Not VDDataEntry Then Exit Function
        VDDataEntry = False
        Cursor = Windows.Forms.Cursors.WaitCursor
        SetUSer()
        PreSerie(Controls("Serie"))
        ' The notice on `PedidoNr` is read before any check runs, so a pending error there blocks
        ' saving.
        Dim strNoticia As String = Noticia.GetError(Controls("PedidoNr"))
        Dim isNoticia As Boolean = (strNoticia <> "")
        Dim xCall As String = OForm.XETag.Attribute(Controls("PedidoNr"), "callleave")
        OForm.XETag.SetAttribute(Controls("PedidoNr"), "callleave", "")
        Select Case True
            Case False = VDActiveControl()
            Case isNoticia
                MessageBox.Show(strNoticia, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Controls("PedidoNr").Focus()
            Case ExistNullValue()
            Case ExistNoticia(True)
            Case False = ValidaFunctions()
            Case False = GetEventoPronto()
            Case dtEventos.Rows.Count = 0
                MessageBox.Show("Tabela Operação Eventos, vazia.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' An enabled `cmdAgrupa` button is taken to mean the products have not been loaded
            ' yet.
            Case Controls("cmdAgrupa").Enabled
                MessageBox.Show("Necessário 'Carregar' produto(s).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Controls("cmdAgrupa").Focus()
            Case False = VDGrid()
                If FGrade.Visible Then
                    FGrade.Focus()
                Else : Controls("dkDocs").Controls("Body").Controls("Doc").Focus()
                End If
            Case fgDocs.Rows.Count = 0
                MessageBox.Show("Nenhum Documento Referênciado informado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case Else
                VDDataEntry = True
        End Select
        OForm.XETag.SetAttribute(Controls("PedidoNr"), "callleave", xCall)
        Cursor = Windows.Forms.Cursors.Default
    End Function

    ''' <summary>
    ''' Moves focus to the caption label first, then builds handle-keyed maps. Validators are set
    ''' for `EmitidoEm`, `PrevisaoEntrega` and the delivery `ECNPJCPF` field. `ECNPJCPF` is linked
    ''' to `cmdRecebedor`, whose action is `ShowRecebedor`. `ValidaFormFunctions` evaluates all of
    ''' them.
    ''' </summary>
    Private Function ValidaFunctions() As Boolean
        Controls("lbCaption").Focus()
        Dim dicBtAction As New Dictionary(Of IntPtr, ActiveParent) From
            {
                {Controls("cmdRecebedor").Handle, AddressOf ShowRecebedor}
            }
        Dim dicValidate As New Dictionary(Of IntPtr, ValidaControl) From
            {
                {Controls("EmitidoEm").Handle, AddressOf PosEmitidoEm},
                {Controls("PrevisaoEntrega").Handle, AddressOf PosPrevisaoEntrega}
            }

        Dim dicDicValidate As New Dictionary(Of IntPtr, IntPtr)
        With Controls("dkEntrega")
            dicValidate.Add(.Controls("ECNPJCPF").Handle, AddressOf PosCNPJ)
            dicDicValidate.Add(.Controls("ECNPJCPF").Handle, Controls("cmdRecebedor").Handle)
        End With

        Return ValidaFormFunctions(dicValidate, dicDicValidate, dicBtAction)
    End Function

    ''' <summary>
    ''' Fails when grid row `nRowItens` has no product or when the `Qtde` of row `nRowItens - 1` is
    ''' zero. Otherwise it looks for the first `Codigo` cell painted red, shows that cell's tooltip
    ''' and code, and makes it the current cell.
    ''' </summary>
    Private Function VDGrid() As Boolean
        VDGrid = False
        With FGrade
            Select Case True
                Case .Rows(nRowItens).Cells("ProdutoNr").FormattedValue = ""
                    MessageBox.Show("Nenhum produto informado", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Case CDec(FGrade.Rows(nRowItens - 1).Cells("Qtde").FormattedValue) = 0
                    MessageBox.Show("Nenhuma Qtde a Devolver", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Case Else
                    Dim FCell As DataGridViewCell = DGFindColColor(FGrade, .Columns("Codigo").Index, Color.Red)
                    If FCell Is Nothing Then
                        VDGrid = True
                    Else
                        MessageBox.Show(FCell.ToolTipText & vbCr & "Código: " & FCell.FormattedValue, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                        .CurrentCell = FCell
                        FCell = Nothing
                    End If
            End Select
        End With
    End Function
    Private Function ExistNullValue() As Boolean
        Dim PA As Panel = Me.Controls("dkEntrega")
        ' Looks only at text boxes placed directly on the form or on the `dkEntrega` panel. The
        ' first one that has `nullvalue` "0" and empty text is reported.
        Dim TT As TextBox = (From X As TextBox In Controls.OfType(Of TextBox).Concat(PA.Controls.OfType(Of TextBox))
                             Where OForm.XETag.Attribute(X, "nullvalue") = "0" And X.Text = ""
                             Select X).FirstOrDefault
        ExistNullValue = Not TT Is Nothing
        If ExistNullValue Then
            MessageBox.Show("Necessário informar.", OForm.XETag.Caption(TT), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocoControl(TT, panelAcionadores)
        End If
    End Function

    ''' <summary>
    ''' Saves the form once `VDDataEntry` and `DocsPronto` pass. An empty `PedidoNr` means insert;
    ''' otherwise it edits, then the series is cleared and filled again. If `DocsPronto` fails, the
    ''' tuple stays (False, "", ""), so nothing is shown or logged and the result is False.
    ''' </summary>
    Private Function UPDateForm(Optional ByVal boCancel As Boolean = True) As Boolean
        Cursor = Windows.Forms.Cursors.WaitCursor
        SetUSer()
        PreSerie(Controls("Serie"))
        Dim ltStrings As (Boolean, String, String) = (False, "", "")
        Select Case True
            Case False = VDDataEntry() : Return False
            Case False = DocsPronto(True)
            Case Controls("PedidoNr").Text = "" : ltStrings = InsertForm()
            Case Else
                ltStrings = EditForm()
                Controls("Serie").Text = ""
                PreSerie(Controls("Serie"))
        End Select
        Cursor = Windows.Forms.Cursors.Default
        If ltStrings.Item2 <> "" Then MessageBox.Show(ltStrings.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        ' A non-empty third item triggers a log entry with both the message and the detail. The
        ' message itself is shown whenever it is not empty.
        If ltStrings.Item3 <> "" Then AGESaveLog(String.Format("{0} - UPDateForm", Name), ltStrings.Item2, ltStrings.Item3)
        ' `CancelInput` runs only when the save succeeded and the caller did not pass False.
        If boCancel Then If ltStrings.Item1 Then CancelInput() 'Grava atributos do Form
        Return ltStrings.Item1
    End Function

End Class
