' Manages the item grid of a purchase quotation form. It loads item rows from a configured query
' into the DataTable dtItens and mirrors them into the grid FGrade, splits freight, insurance and
' surcharges across items, and inserts the items inside a transaction supplied by the caller. It
' also copies products selected in another form's grid. The table and the grid are kept in step by
' a fixed offset: data row k sits at grid row nRowItens + k, so every loop that walks both
' advances a grid index together with the table. GetItens sets ColQtde, which InsItens later
' reads. The browse helpers read the user's choice back from the "choice" attribute of the form's
' own Tag XML.
Imports System.Data.SqlClient
Imports Galdenix
Imports MeGrid

Partial Public Class CotacaoCompra
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds one parameterized INSERT and executes it once for each item with a nonzero quantity.
    ''' The header values come from text boxes tagged "insert" (prefix "pv-") and the item values
    ''' from grid columns tagged "insert" (prefix "PI."). Returns the affected count of the last
    ''' insert with an empty message, or 0 with a message naming the failing product.
    ''' </summary>
    Private Function InsItens(Trans As SqlTransaction, Optional Table As String = "PedidoCItem") As (Integer, String)
        Dim Ret As (nTrans As Integer, xMess As String) = (0, "")
        ' Serie and PedidoNr take their values from the header parameters in ParamBy. Each grid
        ' column then appends its alias and its @ parameter in the same loop, which keeps column
        ' and value positions aligned.
        Dim cmdTextI As String = "Insert Into " & Table & "(Serie,PedidoNr,"
        Dim cmdTextV As String = ") Values(@Serie,@PedidoNr,"
        Dim ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "insert", False, {"pv-"})
        Dim ParamBy As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctrls, ParamBy, False)

        Dim Cols As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(Me.Controls("dgDados"), "insert", {"PI."})
        For Each Col In Cols
            Dim sAlias As String = OGrid.XECol.AliasIns(Col)
            cmdTextI &= sAlias & ","
            cmdTextV &= "@" & Col.Name & ","
        Next

        ' Chr(44) is a comma. For example "Insert Into PedidoCItem(Serie,PedidoNr,Codigo," loses
        ' its trailing comma, and the values list is then closed with ")".
        cmdTextI = cmdTextI.Trim(Chr(44))
        cmdTextV = cmdTextV.Trim(Chr(44)) & ")"
        Dim nItem As Integer = 0
        Dim nRow As Integer = 1
        Dim sCodigo As String = ""
        ' Starts one row early because the loop increments before use, so the first DataRow maps
        ' to grid row nRowItens.
        Dim nRowGrade As Integer = nRowItens - 1
        Dim Qtde As String = FGrade.Columns(ColQtde).Name.ToString
        Dim ParamBr As New List(Of SqlParameter)
        Try
            Using cmd As SqlCommand = New SqlCommand() With {
                .CommandText = cmdTextI & cmdTextV,
                .Connection = ETL.[Global].SQLConnect,
                .Transaction = Trans
            }
                For Each row As DataRow In dtItens.Rows
                    nRowGrade += 1
                    ' A skipped row has already advanced nRowGrade, so the offset stays aligned.
                    ' nRow does not advance, so Item numbers have no gaps. For example, quantities
                    ' 2, 0, 5 give Items 1 and 2 on grid rows nRowItens and nRowItens+2.
                    If FGrade.Rows(nRowGrade).Cells(Qtde).Value = 0 Then Continue For

                    FGrade.Rows(nRowGrade).Cells("Item").Value = nRow
                    For Each Col In Cols
                        ParamBr.Add(New SqlParameter("@" & Col.Name, OGrid.XECol.DBCellValue(FGrade.Rows(nRowGrade).Cells(Col.Name))))
                    Next
                    ' The header parameters are re-added on every iteration because
                    ' Parameters.Clear at the end of the iteration removes them. The per-row
                    ' values are rebuilt from the current grid cells.
                    cmd.Parameters.AddRange(ParamBy.Concat(ParamBr).ToArray)

                    Ret.nTrans = cmd.ExecuteNonQuery
                    ' A zero count stops the loop. Rows inserted before it stay in the
                    ' transaction, and committing or rolling back is left to the caller that owns
                    ' Trans.
                    If Ret.nTrans = 0 Then
                        Ret.xMess = "Não foi possível Inserir Produto: " & FGrade.Rows(nRowGrade).Cells("Produto").FormattedValue
                        Exit For
                    End If
                    nRow += 1
                    cmd.Parameters.Clear()
                    ParamBr.Clear()
                Next
            End Using
        Catch es As Exception
            ' The message names the product on the grid row being processed and appends the
            ' exception text after a carriage return.
            Ret.nTrans = 0
            Ret.xMess = "Não foi possível Inserir Produto: " & FGrade.Rows(nRowGrade).Cells("Produto").FormattedValue + Chr(13) + es.Message
        End Try

        Return Ret
    End Function
    ''' <summary>
    ''' Chooses the "Get" node, or "GetFaturado" once the document counts as issued, from the Tag
    ''' XML of cmdComercial. A document counts as issued when its status code is in CreateInStatus
    ''' or a receipt date exists. Returns False only when the query text is empty, and True
    ''' otherwise, including when no rows come back.
    ''' </summary>
    Private Function GetItens(Optional First As Integer = 0) As Boolean
        GetItens = True
        ' The status is formatted to three digits before the lookup, so a status of 5 is checked
        ' as "005".
        Dim Emitido = AGENFe.CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Me.Controls("ComprovanteStatus"))))) Or Not IsDBNull(dtPedido.Rows(0)("DTRecebimento"))
        Dim xCmdGet As String = ""
        Dim xCodigo As String = ""
        Select Case True
            Case Not Emitido
                xCmdGet = "Get"

            Case Emitido
                xCmdGet = "GetFaturado"
        End Select

        Dim node = XElement.Parse(Me.Controls("cmdComercial").Tag).Element(xCmdGet)
        ' cmd(0) holds the SQL text and cmd(1) the parameter specification resolved below.
        Dim cmd = DBSQL.Funcs.GetQuery(Name, node.@query, node.@number)
        If cmd(0) = "" Then Return False

        dtItens.Rows.Clear()
        FGrade.Rows.Clear()
        ColQtde = FGrade.Columns("Qtde").Index
        Dim dtRows = New List(Of DataRow)
        Dim ParamBr As New List(Of SqlParameter)

        ' Only when First is 0 are parameters resolved against the first rows of dtRemet and
        ' dtAdqui; otherwise the row list stays empty.
        If First = 0 Then dtRows.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
        ParamBr = StringDataRowParameters(cmd(1), dtRows)

        Using da As New SqlDataAdapter(cmd(0), ETL.[Global].SQLConnect)
            da.SelectCommand.Parameters.AddRange(ParamBr.ToArray)
            da.Fill(dtItens)
        End Using

        Dim Nofound As Boolean = dtItens.Rows.Count = 0
        With FGrade
            ' Adds one grid row per item plus ItensRows extra rows. The grid and its view columns
            ' are prepared even when the query returns nothing, before the early return.
            .Rows.Add(dtItens.Rows.Count + ItensRows)
            .Rows(0).Frozen = True
            .Rows(0).DividerHeight = 2
            FGrade.Visible = True
        End With
        DGVVFCols(OForm.XETag.Attribute(Me.Controls("cmdComercial"), "relation"))
        SetbrVisoes(Me.Controls("cmdComercial"))

        If Nofound Then Return True

        With FGrade
            Dim nRow As Integer = nRowItens
            If Not Emitido Then Me.Controls("DIFALDestino").Text = clsPerson.DIFALDestino

            For Each row As DataRow In dtItens.Rows
                For Each col As DataGridViewColumn In .Columns
                    ' Every grid column is read from the DataRow column of the same name, so each
                    ' grid column needs a matching column in dtItens.
                    .Rows(nRow).Cells(col.Name).Value = row(col.Name)
                Next
                ' Only documents not yet issued are recalculated; issued ones keep their stored
                ' values.
                If Not Emitido Then CalcRowItem(row, .Rows(nRow))
                nRow += 1
            Next
            ' RatearFrete(0) splits the charges only when freight, insurance and surcharges add up
            ' to more than zero, and the items are recalculated only if that split succeeded.
            If Not Emitido Then If RatearFrete(0) Then RecalItens()
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            CalcValorPedido()
        End With
    End Function
    ''' <summary>
    ''' Prepares the form for a new issue from the current items. It clears header controls tagged
    ''' ".cf.", sets today's issue date, recomputes the delivery forecast, blanks the receipt date
    ''' and sets the status to -1. It then enables payment-plan controls, recomputes each item's due
    ''' dates and empties the documents grid.
    ''' </summary>
    Private Sub CarteiraFaturado()
        Me.Controls("DIFALDestino").Text = clsPerson.DIFALDestino
        Me.Controls("CotacaoNr").ForeColor = ColorFollow
        Me.Controls("PrevisaoEntrega").ForeColor = ColorFollow
        TTipForm.SetToolTip(Me.Controls("CotacaoNr"), "")
        TTipForm.SetToolTip(Me.Controls("PrevisaoEntrega"), "")

        Dim Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {".cf."})
        OForm.Controls.ClearControls(Ctrls)

        Me.Controls("EmitidoEm").Text = Now.ToShortDateString
        PrePrevisaoEntrega(Me.Controls("PrevisaoEntrega"))
        ' Re-applies the tag's display format to the delivery forecast text.
        Me.Controls("PrevisaoEntrega").Text = OForm.XETag.Formated(Me.Controls("PrevisaoEntrega"), True, Nothing)
        Me.Controls("DTRecebimento").Text = ""
        Me.Controls("ComprovanteStatus").Text = -1

        For Each ctrl In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, {"plano", ".fp."})
            ctrl.Enabled = True
        Next

        'Vencimento do Itens
        Dim pedido As Integer = dtItens.Rows.Count - 1
        Dim pRow As Integer = nRowItens
        ' Uses the same offset walk as the other loops: item k is at grid row nRowItens + k.
        For Each row In dtItens.Rows
            VDLeadTime(FGrade.Rows(pRow), row)
            pRow += 1
        Next
        fgDocs.Rows.Clear()
    End Sub
    ''' <summary>
    ''' With Chamador 1 the split always runs, so zero charges overwrite earlier shares; with any
    ''' other value it runs only when the charges add up to more than zero. Returns True when there
    ''' are no items, and False when the split is skipped or when Rateio fails, in which case the
    ''' Codigo cell of the first item row is flagged.
    ''' </summary>
    Private Function RatearFrete(Chamador As Integer) As Boolean
        If dtItens.Rows.Count = 0 Then Return True

        Dim Frete, Seguro, Acrescimos, vMerc, PesoBruto As Decimal
        decimal.TryParse(Me.Controls("Frete").Text, Frete)
        decimal.TryParse(Me.Controls("Seguro").Text, Seguro)
        decimal.TryParse(Me.Controls("Acrescimos").Text, Acrescimos)
        Dim Execute As Boolean = False
        Select Case Chamador
            Case 1
                Execute = True

            Case Else
                Execute = Frete + Seguro + Acrescimos > 0
        End Select

        If Not Execute Then Return False

        ' Only rows with Qtde>0 count toward the bases. With no matching row, Compute returns
        ' DBNull, whose empty text fails to parse and leaves the value at 0.
        decimal.TryParse(dtItens.Compute("Sum([vMercadoria])", "Qtde>0").ToString, vMerc)
        decimal.TryParse(dtItens.Compute("Sum([GPesoBruto])", "Qtde>0").ToString, PesoBruto)
        Dim mvItemTot As String = ""

        ' The order matters to Ratear: the three charges come first, followed by the merchandise
        ' total and the gross weight used as bases.
        Dim values() As Decimal = {Frete, Seguro, Acrescimos, vMerc, PesoBruto}
        Dim rRateio = New AGE.Frete.Rateio

        If Not rRateio.Ratear(dtItens, values, clsPerson.FormaRateio) Then
            FGrade.Rows(nRowItens).Cells("Codigo").Style.ForeColor = ColorStop
            FGrade.Rows(nRowItens).Cells("Codigo").ToolTipText = "Não foi possível ratear Frete."
            Return False
        End If

        Dim nRowGrade As Integer = nRowItens
        For Each row As DataRow In dtItens.Rows
            ' Shows in the grid the vf share columns that Ratear left in dtItens, row by row using
            ' the item offset.
            For Each ValCol In {"vfFrete", "vfSeguro", "vfAcrescimos"}
                FGrade.Rows(nRowGrade).Cells(ValCol).Value = row(ValCol)
            Next
            nRowGrade += 1
        Next

        Return True
    End Function
    ''' <summary>
    ''' A positive down payment must be strictly less than VFiscal. For example, 100 against a
    ''' VFiscal of 100 fails and shows a notice, while empty or zero text passes.
    ''' </summary>
    Private Function PosvlEntrada(sender As TextBox) As Boolean
        Dim Ret As Boolean = True
        If sender.Text <> "" Then
            If CDec(sender.Text) > 0 Then
                Ret = CDec(sender.Text) < CDec(Me.Controls("VFiscal").Text)
                If Not Ret Then ShowNoticia(sender, "Valor da Entrada deve ser menor que Valor do Pedido.")
            End If
        End If

        Return Ret
    End Function
    ''' <summary>
    ''' Returns False at once when there are no items. Otherwise it loads browse data through
    ''' GetTable with "Browse" and opens the browse only when that data has rows.
    ''' </summary>
    Private Function ShowDTBrowse(sender As Control) As Boolean
        Select Case True
            Case dtItens.Rows.Count = 0
                Return False
        End Select

        Dim dt = New DataTable
        GetTable(sender, dt, "Browse")
        Dim Ret As Boolean = dt.Rows.Count > 0
        If Ret Then
            Dim xStyle = New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

            Dim Browse = New ETL.ETLBrowse With {.ShowInTaskbar = False}

            Browse.ShowBrowse(sender, xStyle, dt)
            Browse.Dispose()
            Dim xAnlise = New XElement(XElement.Parse(Tag.ToString))
            ' The browse result is read from the "choice" attribute of the form's Tag XML,
            ' compared with the text "true".
            Ret = xAnlise.Attribute("choice").Value = "true"
        End If

        dt.Clear()
        dt.Dispose()

        Return Ret
    End Function
    ''' <summary>
    ''' Reads three personal settings by code in one call. If no row comes back, the clsPerson
    ''' values stay unchanged; a field that fails to parse is set to 0 by TryParse.
    ''' </summary>
    Private Sub GetParametros()
        Dim qPerson = New QSQL.Personal
        Dim rowPerson As DataRow = qPerson.NPersonal("1005,5700,6400")
        If Not rowPerson Is Nothing Then
            Integer.TryParse(rowPerson("1005").ToString, clsPerson.DiasEntrega)
            Integer.TryParse(rowPerson("5700").ToString, clsPerson.FormaRateio)
            Integer.TryParse(rowPerson("6400").ToString, clsPerson.DIFALDestino)
        End If
    End Sub
    ''' <summary>
    ''' Works like ShowDTBrowse but with no preloaded table and no item-count check.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim xStyle = New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

        Dim Browse = New ETL.ETLBrowse With {.ShowInTaskbar = False}
        Browse.ShowBrowse(sender, xStyle, Nothing)
        Browse.Dispose()
        Dim xAnlise = New XElement(XElement.Parse(Tag.ToString))
        Return xAnlise.Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Opens a browse for a grid cell editor. The choice is read from the form's Tag in the same
    ''' way.
    ''' </summary>
    Private Function ShowCellBrowse(sender As DataGridViewTextBoxEditingControl) As Boolean
        Dim xStyle = New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))

        OGrid.Funcs.ShowBrowse(sender, xStyle, Nothing)
        Dim xAnlise = New XElement(XElement.Parse(Tag.ToString))
        Return xAnlise.Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Runs after a transport choice. It copies the chosen row into the form's controls, applies
    ''' the transport rule and forces the charge split with Chamador 1. On success it sets
    ''' focusfound to the Frete control's handle; otherwise it leaves focusfound blank. Always
    ''' returns True.
    ''' </summary>
    Private Function EscTransporte(sender As TextBox, dgr As DataGridViewRow) As Boolean
        Dim sNode As New XElement(XElement.Parse(sender.Tag))

        OGrid.Funcs.DGRowControls(dgr, Me.Controls)

        ClearRelationTransporte()
        If RatearFrete(1) Then
            If dtItens.Rows.Count > 0 Then
                RecalItens()
                OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            End If
            sNode.Element("Browse").SetAttributeValue("focusfound", Me.Controls("Frete").Handle)
        Else
            sNode.Element("Browse").SetAttributeValue("focusfound", "")
        End If

        sender.Tag = sNode.ToString
        CalcValorPedido()
        Return True
    End Function
    Private Sub ClearRelation(sender As TextBox)
        Dim sNode As New XElement(XElement.Parse(sender.Tag.ToString))
        ' Clears the sibling controls whose relation tag matches the sender's "relation" attribute
        ' and removes their error marks.
        Dim Ctrls = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control), "relation", False, {sNode.Attribute("relation").Value})
        OForm.Controls.ClearControls(Ctrls)
        For Each ctrl In Ctrls
            Noticia.SetError(ctrl, "")
        Next
    End Sub
    Private Sub ClearRelationTransporte()
        ' When Transporte is "9", the controls tagged notify "en" are cleared and disabled. Any
        ' other value enables them and keeps their contents.
        Dim Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", False, {"en"})
        Dim b As Boolean = Me.Controls("Transporte").Text <> "9"
        If Not b Then OForm.Controls.ClearControls(Ctrls)

        For Each ctrl In Ctrls
            ctrl.Enabled = b
        Next
    End Sub
    Private Function EntregaClose(sender As Galdenix.Button) As Boolean
        sender.Parent.Parent.Visible = False
        ' bindfocus is a comma-separated list of names. The first control in the list that is
        ' visible receives focus through its handle.
        Dim SetFocus = OForm.XETag.Attribute(sender, "bindfocus").Split(Chr(44))
        Dim sFound = (From C In SetFocus
                      Where Me.Controls.Find(C, True).FirstOrDefault.Visible = True).FirstOrDefault
        Dim ctrl = Me.Controls.Find(sFound, True).FirstOrDefault
        sender.GoFocus = CInt(ctrl.Handle)
        Me.Controls("lineFocus").Visible = False
        Return True
    End Function
    Private Sub GetPedido(Hwnd As IntPtr)
        dialogForms.Item1 = Hwnd

        ' If reading by CotacaoNr fails, the number is blanked before the form is positioned.
        Dim vNum As Boolean = OForm.Funcs.ReadTable(Me.Controls("CotacaoNr"))
        If Not vNum Then Me.Controls("CotacaoNr").Text = ""
        'ESTA rotina usada qdo menu pede operação com Pedido, nas demais situações é Browse
        PositionForm(Hwnd)
    End Sub
    Private Sub PositionForm(Hwnd As IntPtr)
        Dim fParehnt As System.Windows.Forms.Form = Control.FromHandle(Hwnd)

        Dim nDisplay As Integer = Screen.AllScreens.Length
        ' With two or more screens, the form is centered on the second screen and the parent form
        ' is not moved. For example, on a 1920x1080 screen an 800x600 form is placed at offset
        ' (560, 240).
        If nDisplay > 1 Then
            Dim scs As Screen = Screen.AllScreens(1)
            Me.Location = scs.Bounds.Location _
                          + New Size((scs.Bounds.Size.Width - Me.Width) / 2, (scs.Bounds.Size.Height - Me.Height) / 2)
            Exit Sub
        End If

        ' On a single screen this form docks top-right of the primary work area, and the parent
        ' form docks bottom-left.
        Dim nTelaW As Integer = Screen.PrimaryScreen.WorkingArea.Size.Width
        Me.Location = New Point(nTelaW - Me.Width, 0)

        Dim nTelaH As Integer = Screen.PrimaryScreen.WorkingArea.Size.Height
        fParehnt.Location = New Point(0, nTelaH - fParehnt.Height)
    End Sub
    ''' <summary>
    ''' Public entry point that shows the wait cursor while products are copied into the grid.
    ''' </summary>
    Public Sub InvokePopulateProdutos(gradeOrigem As DataGridView, ocodigo As String, oqtde As String, oprecoVendido As String)
        Me.Cursor = Cursors.WaitCursor
        PopulateProdutos(gradeOrigem, ocodigo, oqtde, oprecoVendido)
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Validates each selected source code through GetCodigo, using a detached TextBox that carries
    ''' the Codigo column's header tag. Accepted products get their quantity, and an optional sold
    ''' price, and are then recalculated. Rejected products are marked red in the source grid and
    ''' reported together in one message.
    ''' </summary>
    Private Sub PopulateProdutos(gradeOrigem As DataGridView, ocodigo As String, oqtde As String, oprecoVendido As String)
        'PO -> Pedido
        Dim Cod As New TextBox With {.Name = "Codigo", .Tag = FGrade.Columns("Codigo").HeaderCell.Tag}

        Dim SelectionCount As Integer = gradeOrigem.SelectedRows.Count
        Dim i As Integer = FGrade.Rows.Count 'ponteiro da grade Destino
        Dim nItens As Integer = 0

        ' Index of the first grid row with an empty code cell. FirstOrDefault gives 0 when there
        ' is none, which is then treated as "append after the last row".
        Dim FirstRows As Integer = (From row In FGrade.Rows.Cast(Of Object)().Select(Function(r) CType(r, DataGridViewRow))
                                    Where row.Cells("Codigo").Value Is Nothing
                                    Select row.Index).FirstOrDefault

        'cotação
        If FirstRows = 0 Then
            FirstRows = i
            FGrade.Rows.Add(SelectionCount)
        Else
            ' Adds SelectionCount rows when the rows from the first empty one to the end number
            ' fewer than SelectionCount+1. For example, with 10 rows, the first empty at 8 and 3
            ' selected, 2 < 4, so 3 rows are added.
            If i - FirstRows < SelectionCount + 1 Then
                FGrade.Rows.Add(SelectionCount)
            Else

            End If
        End If

        ' Processes rows in ascending source index order rather than selection order, so the items
        ' follow the source grid's order.
        Dim xlist As List(Of Integer) = (From ro As DataGridViewRow In gradeOrigem.SelectedRows
                                         Select ro.Index).ToList
        xlist.Sort()
        For Each SelecRowIndex As Integer In xlist
            Dim ogRow As DataGridViewRow = gradeOrigem.Rows(SelecRowIndex)
            Dim dgr As DataGridViewRow = FGrade.Rows(FirstRows)
            Cod.Text = ogRow.Cells(ocodigo).Value
            If GetCodigo(Cod, dgr) Then
                ' Grid row FirstRows maps to dtItens index FirstRows - nRowItens. For example,
                ' with nRowItens 1 and FirstRows 3, the DataRow at index 2 is updated.
                Dim nTargOrder = FirstRows - nRowItens
                dtItens.Rows(nTargOrder)("Qtde") = ogRow.Cells(oqtde).Value
                If oprecoVendido <> "" Then dtItens.Rows(nTargOrder)("PrecoVendido") = ogRow.Cells(oprecoVendido).Value
                CalcLinha(dtItens.Rows(nTargOrder), FGrade.Rows(FirstRows), 0D)
                ' Only accepted products advance the target row, so a rejection leaves no gap.
                FirstRows += 1
            Else
                ogRow.Cells(ocodigo).Style.ForeColor = Color.Red
                ogRow.Cells(ocodigo).ToolTipText = "Produto não disponível para Compra"
                nItens += 1
            End If
        Next

        If dtItens.Rows.Count > 0 Then
            OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
            CalcValorPedido()
        End If
        If nItens > 0 Then
            ' The message gives the number of rejected products and names the source form and the
            ' header of its code column.
            Dim msg As String = String.Format("{0} produto(s) não inserido(s) na grade itens.{1}
Verifique na grade do formulário {2}, os comentários na coluna {3}", nItens, Chr(13), gradeOrigem.FindForm.Text, gradeOrigem.Columns(ocodigo).HeaderText)
            MessageBox.Show(msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            ' Any exception from CheckExitForm is ignored, and the form then closes regardless.
            CheckExitForm()
        Catch ex As Exception
        End Try

        Me.Close()
        Return True
    End Function
End Class
