' Drives a Windows Forms sales-order screen: delivery-address lookups, CNPJ checks, an
' open-receivables warning, re-pricing and tax checks of item lines, and status notices on the
' order number. Controls carry XML in their Tag property, and the code reads its attributes
' (relation, error, unformat, chamador, query, number) to find related fields and the stored SQL
' to run. The order header lives in dtPedido and the item lines in dtItens, which mirror rows of
' the FGrade grid at an offset. The first rows of dtRemet and dtAdqui feed query parameters and
' the fiscal validation. Noticia shows both error text and plain notices beside controls.
Imports AGE
Imports ACBrLib.Core.DFe
Imports BRARINOR.EComercial
Imports ACBrLib.Core
Imports ACBrLib.Core.NFe
Imports AGENFe.NotaFiscal
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports BRARINOR.EComercial.EBoleto
Imports MeGrid

Namespace Global.BRARINOR
Partial Public Class PedidoVenda
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds both validation errors and informational notices; SetToolTips reads its text on
    ''' PedidoNr to decide which notice to show.
    ''' </summary>
    Private Noticia As ErrorProvider
    ''' <summary>
    ''' Offset between FGrade rows and dtItens rows: RefreshGradeItem maps grid row nRow to item row
    ''' nRow - nRowItens, and totals are summed from grid row nRowItens - 1.
    ''' </summary>
    Private nRowItens As Integer
    ''' <summary>
    ''' Fore color for Codigo cells whose item was not found or failed the tax check; the refresh
    ''' methods reset it to the grid default first.
    ''' </summary>
    Private ColorTip As System.Drawing.Color
    ''' <summary>
    ''' Only row 0 of dtPedido, dtRemet and dtAdqui is ever read, so each must hold at least one row
    ''' before the methods below run.
    ''' </summary>
    Private dtPedido, dtItens, dtEventos, dtRemet, dtAdqui As DataTable
    Private clsPerson As EComercial.PVPerson
    Private TTipForm As ToolTip
    ''' <summary>
    ''' Item grid; cell names must match dtItens column names, because values are copied between
    ''' them by name.
    ''' </summary>
    Private FGrade As MeGrid.Grid

    ''' <summary>
    ''' Runs when a row is picked from a lookup grid: the grid's Tag names the calling control
    ''' through its window handle in the chamador attribute. The method clears that control's
    ''' related fields, fills the form from the row, then moves focus past the caller. It always
    ''' returns True.
    ''' </summary>
    Private Function EscEntrega(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim xErr As Boolean = True

        Dim xETagG As XElement = New XElement(XElement.Parse(dgr.DataGridView.Tag))
        ' The handle is stored as a number in the XML, so it is converted back to an IntPtr to
        ' find the live control.
        Dim xChild As Control = Control.FromHandle(CType(CLng(xETagG.@chamador), IntPtr))
        Dim xETag As XElement = New XElement(XElement.Parse(xChild.Tag))
        Dim xPanel As Panel = xChild.Parent
        Dim FControls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(xPanel.Controls.OfType(Of Control), "relation", False, xETag.@relation)

        OForm.Controls.ClearControls(FControls)
        OGrid.Funcs.DGRowControls(dgr, Me.Controls)
        xPanel.SelectNextControl(xChild, True, True, False, True)

        Return xErr
    End Function

    ''' <summary>
    ''' Fills the delivery fields from row 0 of dt after a lookup; every column of dt must name a
    ''' control in the sender's panel, and dt must have at least one row.
    ''' </summary>
    Private Function PosEntrega(sender As TextBox, dt As DataTable) As Boolean
        Dim xPanel As Panel
        Dim xPrefix As String

        ClearRelation(sender)

        xPanel = sender.Parent
        ' The first character of the sender's name is the group prefix; for example, a sender
        ' whose name starts with "E" blanks "ECEP" unless the sender itself is that CEP field.
        xPrefix = sender.Name.First
        If Not sender.Name.Contains(xPrefix & "CEP") Then
            xPanel.Controls(xPrefix & "CEP").Text = ""
        End If

        Dim aControls As New List(Of Control)
        For Each dtColumn As DataColumn In dt.Columns
            aControls.Add(xPanel.Controls(dtColumn.ColumnName))
        Next

        OForm.Funcs.DROfControls(aControls.AsEnumerable, dt.Rows(0))

        Return True
    End Function

    ''' <summary>
    ''' Writes a looked-up row into the grid row being edited and into the matching item row, which
    ''' sits one below it in dtItens. It then shows the lookup's value for the editing column, so dt
    ''' must contain a column named like the editing control.
    ''' </summary>
    Private Function PosLocalNr(sender As DataGridViewTextBoxEditingControl, dt As DataTable) As Boolean
        Dim nRow As Integer = sender.EditingControlRowIndex
        For Each xDC As DataColumn In dt.Columns
            Me.FGrade.Rows(nRow).Cells(xDC.ColumnName).Value = dt.Rows(0)(xDC.ColumnName)
            dtItens.Rows(nRow - 1)(xDC.ColumnName) = dt.Rows(0)(xDC.ColumnName)
        Next
        sender.Text = dt.Rows(0)(sender.Name).ToString
        Return True
    End Function


    ''' <summary>
    ''' Blanks every sibling control whose Tag has the same relation value as the sender, then
    ''' clears their error marks.
    ''' </summary>
    Private Sub ClearRelation(sender As TextBox)
        Dim xETag As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim spControls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control), "relation", False, xETag.Attribute("relation").Value)

        OForm.Controls.ClearControls(spControls)
        ClearRelationNoticia(spControls)
    End Sub
    Private Sub ClearRelationNoticia(Ctrls As IEnumerable(Of Control))
        ' Only controls whose Tag has a non-empty error attribute get their mark cleared.
        Dim dxControls As IEnumerable(Of Control) = Ctrls.Where(Function(X) OForm.XETag.Attribute(X, "error") <> "")
        For Each xC As Control In dxControls
            Noticia.SetError(xC, "")
        Next
    End Sub


    ''' <summary>
    ''' Same sibling clearing as ClearRelation, but it keeps the error marks and empties the
    ''' sender's own tag attribute, writing the XML back into its Tag.
    ''' </summary>
    Private Function ClearEntrega(sender As TextBox) As Boolean
        Dim xPanel As Panel
        Dim xPrefix As String

        Dim xETag As XElement = New XElement(XElement.Parse(sender.Tag))
        Dim xRelation As String = xETag.@relation
        xPanel = sender.Parent

        Dim spControls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(xPanel.Controls.OfType(Of Control), "relation", False, xRelation)
        OForm.Controls.ClearControls(spControls)

        xETag.@tag = ""
        sender.Tag = xETag.ToString
        xPrefix = sender.Name.First
        If Not sender.Name.Contains(xPrefix & "CEP") Then
            xPanel.Controls(xPrefix & "CEP").Text = ""
        End If
        Return True
    End Function


    Private Function PosCNPJ(sender As TextBox) As Boolean
        Dim xETag As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim cCGC As String = sender.Text
        Dim xErr As Boolean

        ' Each character listed in the Tag's unformat attribute is stripped before checking; with
        ' ".-/" listed, "12.345.678/0001-90" becomes "12345678000190".
        For Each xC As Char In xETag.@unformat
            cCGC = cCGC.Replace(xC, "")
        Next
        ' The check result is both the return value and the switch between clearing the mark and
        ' showing the "CNPJ Incorreto" notice.
        xErr = BRARINORDocs.CheckCgc(cCGC, 0)
        If xErr Then
            Noticia.SetError(sender, "")
        Else
            ShowNoticia(sender, sender.Text & ", CNPJ Incorreto.")
        End If

        Return xErr
    End Function

    Private Sub TrueCNPJ(sender As TextBox)
        Noticia.SetError(sender, "")
    End Sub

    ''' <summary>
    ''' Counts receivable titles not yet received for the payer in dtAdqui and shows the
    ''' lkColaborador link when any exist; returns True when the count is non-zero.
    ''' </summary>
    Private Function VDCobranca() As Boolean

        Dim ctrls As Control.ControlCollection = Me.Controls
        ' The query runs before the Try, so a failure here propagates to the caller; the Try only
        ' guards the lkColaborador lookup, hiding it if that fails.
        Dim pedidosAtraso As Integer = CInt(AUTIOSQL.EXECSQL("SELECT count(*) Titulos From RCTitulos RT,Receber RC where RC.ReceberNr= RT.ReceberNr And RT.RecebidoEm Is Null And RC.ColaboradorNr = " & dtAdqui.Rows(0)("PagadorNr"), Nothing, "0"))
        Try
            If pedidosAtraso <> 0 Then
                ctrls.Item("lkColaborador").Enabled = True
                ctrls.Item("lkColaborador").Visible = True
            Else
                ctrls.Item("lkColaborador").Visible = False
            End If
        Catch ex As Exception
            ex = Nothing
            ctrls.Item("lkColaborador").Visible = False
        End Try

        Return pedidosAtraso <> 0


    End Function

    ''' <summary>
    ''' Re-queries every item line for price and tax data and checks each line's taxation. nGrupo
    ''' selects which notify-tagged columns keep their current values.
    ''' </summary>
    Private Sub RefreshItens(nGrupo As String)
        Dim xErr As Boolean = False
        Dim xTitulo As Boolean
        Dim cErr As Boolean = True

        ' cErr is True, so each test exits when its condition holds: event not ready, no events,
        ' or no items.
        If cErr = Not GetEventoPronto() Then Exit Sub
        If cErr = (dtEventos.Rows.Count = 0) Then Exit Sub
        If cErr = (dtItens.Rows.Count = 0) Then Exit Sub

        Cursor.Current = Cursors.WaitCursor
        xTitulo = False
        With Me.FGrade
            .ClearSelection()
            ' The Geti element of the Codigo header Tag names the stored query; GetQuery returns
            ' the SQL in element 0 and the parameter list in element 1.
            Dim xETgCol As XElement = XElement.Parse(.Columns("Codigo").HeaderCell.Tag.ToString).Element("Geti")

            Dim xQuery As String() = DBSQL.Funcs.GetQuery(Name, xETgCol.@query, xETgCol.@number)

            If xQuery(0) = "" Then Exit Sub
            ' Columns tagged notify with nGrupo or ".x." are copied from the current item into the
            ' fetched row before the merge, so the fetched data never overwrites them.
            Dim aCols As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "notify", {nGrupo, ".x."})

            Dim dRow As DataRow
            Dim nRowIT As Integer

            Dim xCFOP As String() = {Controls("MovimentoNr").Text, Controls("Operacao").Text, Controls("Uso").Text}
            Dim xDRs As New List(Of DataRow)
            xDRs.AddRange(New DataRow() {dtRemet.Rows(0), dtAdqui.Rows(0)})
            For Each dRow In dtItens.Rows
                ' Grid rows are one below their dtItens index, so item 0 is shown on grid row 1.
                nRowIT = dtItens.Rows.IndexOf(dRow) + 1
                .Rows(nRowIT).Selected = True
                .Rows(nRowIT).Cells("Codigo").ToolTipText = ""
                .Rows(nRowIT).Cells("Codigo").Style.ForeColor = .RowsDefaultCellStyle.ForeColor

                Dim wP As String = " Where PD.Codigo=@pCodigoItem And PE.HVenda=1 and PE.Suspenso=0"
                ' Only for group "T" with a price table entered is the search restricted to that
                ' table; otherwise any price entry for the code matches.
                If nGrupo = "T" And Controls("TabelaPrecoNr").Text <> "" Then
                    wP &= " And TI.TabelaPrecoNr=" & Aplicacao.DBNumber(Controls("TabelaPrecoNr").Text)
                End If
                Dim xSqlD As String = xQuery(0)
                xSqlD = Replace(xSqlD, "@xWhere", wP)
                Controls("xWhere").Text = ""
                Dim dtTempItens As New DataTable
                Dim initialParams As New List(Of SqlClient.SqlParameter)
                ' Parameters named in xQuery(1) take their values from the two header rows, and
                ' the item code is then added as @pCodigoItem.
                initialParams = StringDataRowParameters(xQuery(1), xDRs)
                initialParams.Add(New SqlClient.SqlParameter("@pCodigoItem", dRow("codigo").ToString))
                Using sda As New SqlClient.SqlDataAdapter(xSqlD, ETL.Global.SQLConnect)
                    sda.SelectCommand.Parameters.AddRange(initialParams.ToArray)
                    sda.Fill(dtTempItens)
                End Using

                If dtTempItens IsNot Nothing AndAlso dtTempItens.Rows.Count > 0 Then
                    For Each xDC As DataGridViewColumn In aCols
                        dtTempItens.Rows(0)(xDC.Name) = dRow(xDC.Name)
                    Next
                    For Each xDC As DataColumn In dtTempItens.Columns
                        If dtItens.Columns.Contains(xDC.ColumnName) Then
                            dRow(xDC.ColumnName) = dtTempItens.Rows(0)(xDC.ColumnName)
                        End If
                    Next
                    ' Accepting changes here marks the merged values as original before the tax
                    ' check reads the row.
                    dRow.AcceptChanges()
                    If Not Fiscal.TributacaoItemValida(dRow, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then
                        ' After a failed check, the reason is read from the shared Mula.var; the
                        ' bare word "cfop" is swapped for a detailed text built from movement,
                        ' operation and use.
                        If BRARINORDeclares.Mula.var.ToLower = "cfop" Then
                            BRARINORDeclares.Mula.var = Fiscal.DetalhaCFOP(xCFOP, dRow, dtRemet.Rows(0), dtAdqui.Rows(0))
                        End If
                        .Rows(nRowIT).Cells("CDCFOP").Value = Nothing
                        .Rows(nRowIT).Cells("Codigo").ToolTipText = BRARINORDeclares.Mula.var
                        .Rows(nRowIT).Cells("Codigo").Style.ForeColor = ColorTip
                        xTitulo = True
                    End If

                    ' Cleared after each item, so the next item's check never sees a stale reason.
                    BRARINORDeclares.Mula.var = ""
                Else
                    .Rows(nRowIT).Cells("Codigo").ToolTipText = "Não encontrado"
                    .Rows(nRowIT).Cells("Codigo").Style.ForeColor = ColorTip
                End If
                ' Every grid column is refreshed from the item row, so any grid column without a
                ' same-named dtItens column would fail here.
                For Each xDC As DataGridViewColumn In .Columns
                    .Rows(nRowIT).Cells(xDC.Name).Value = dRow(xDC.Name)
                Next
                .Rows(nRowIT).Selected = False
            Next

        End With

        ' Recalculation is skipped when any item failed the tax check, but the totals and order
        ' value are always recomputed.
        If Not xTitulo Then
            RecalItens()
        End If
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        CalcValorPedido()
        BRARINORDeclares.Mula.var = ""
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Refreshes one grid line after its product, operation or use changes, using the query named
    ''' by the Get element of the OperacaoNr header. It returns False only when no query is found,
    ''' otherwise True.
    ''' </summary>
    Private Function RefreshGradeItem(nRow As Integer) As Boolean
        Dim xErr As Boolean = True
        With Me.FGrade
            .ClearSelection()
            Dim xETgCol As XElement = XElement.Parse(.Columns("OperacaoNr").HeaderCell.Tag.ToString).Element("Get")
            Dim xQuery As String() = DBSQL.Funcs.GetQuery(Name, xETgCol.@query, xETgCol.@number)

            If xQuery(0) = "" Then Return False
            Dim xCFOP As String() = {Me.Controls("MovimentoNr").Text, Me.Controls("Operacao").Text, Me.Controls("Uso").Text}

            Dim xDRs As New List(Of DataRow)
            xDRs.AddRange(New DataRow() {dtRemet.Rows(0), dtAdqui.Rows(0)})

            .Rows(nRow).Selected = True
            .Rows(nRow).Cells("Codigo").ToolTipText = ""
            .Rows(nRow).Cells("Codigo").Style.ForeColor = .RowsDefaultCellStyle.ForeColor

            Dim xDTItens As New DataTable()

            Dim sParams As New List(Of SqlClient.SqlParameter)
            sParams = StringDataRowParameters(xQuery(1), xDRs)
            ' EditedFormattedValue picks up the value still being typed, so the query sees the
            ' edit before it is committed; empty cells make CDec throw.
            sParams.Add(New SqlClient.SqlParameter("@ProdutoNr", CDec(Me.FGrade.Rows(nRow).Cells("ProdutoNr").EditedFormattedValue)))
            sParams.Add(New SqlClient.SqlParameter("@OperacaoNr", CDec(Me.FGrade.Rows(nRow).Cells("OperacaoNr").EditedFormattedValue)))
            sParams.Add(New SqlClient.SqlParameter("@UsoNr", CDec(Me.FGrade.Rows(nRow).Cells("UsoNr").EditedFormattedValue)))
            sParams.Add(New SqlClient.SqlParameter("@IPICodigo", Me.FGrade.Rows(nRow).Cells("IPICodigo").FormattedValue))
            Using sda As New SqlClient.SqlDataAdapter(xQuery(0), ETL.Global.SQLConnect)
                sda.SelectCommand.Parameters.AddRange(sParams.ToArray)
                sda.Fill(xDTItens)
            End Using

            If xDTItens IsNot Nothing AndAlso xDTItens.Rows.Count > 0 Then
                ' The grid row is mapped to its item through the nRowItens offset, unlike
                ' RefreshItens, which uses a fixed offset of one.
                Dim xDRItens As DataRow = dtItens.Rows(nRow - nRowItens)
                For Each xDC As DataColumn In xDTItens.Columns
                    If dtItens.Columns.Contains(xDC.ColumnName) Then
                        xDRItens(xDC.ColumnName) = xDTItens.Rows(0)(xDC.ColumnName)
                    End If
                Next
                xDRItens.AcceptChanges()
                If Not Fiscal.TributacaoItemValida(xDRItens, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then
                    If BRARINORDeclares.Mula.var.ToLower = "cfop" Then
                        BRARINORDeclares.Mula.var = Fiscal.DetalhaCFOP(xCFOP, xDRItens, dtRemet.Rows(0), dtAdqui.Rows(0))
                    End If
                    .Rows(nRow).Cells("CDCFOP").Value = Nothing
                    .Rows(nRow).Cells("Codigo").ToolTipText = BRARINORDeclares.Mula.var
                    BRARINORDeclares.Mula.var = ""
                    .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorTip
                    For Each xDC As DataGridViewColumn In .Columns
                        .Rows(nRow).Cells(xDC.Name).Value = xDRItens(xDC.Name)
                    Next
                Else
                    For Each xDC As DataGridViewColumn In .Columns
                        .Rows(nRow).Cells(xDC.Name).Value = xDRItens(xDC.Name)
                    Next
                    ' Only a line that passes the tax check is recalculated; a failing line keeps
                    ' its values but loses its CDCFOP.
                    RecalLinha(Me.FGrade.Rows(nRow), 0)
                End If
                .Rows(nRow).Selected = False
            Else
                .Rows(nRow).Cells("Codigo").ToolTipText = "CFOP Não encontrado."
                .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorTip
            End If
        End With
        Return xErr
    End Function


    ''' <summary>
    ''' Shows the AGENFe.Retorno name for cStat with underscores as spaces, adding "/ Embarcado"
    ''' once DTEmbarque is filled.
    ''' </summary>
    Private Sub SetStatus(cStat As Integer)
        Dim xErr As Boolean
        If dtPedido.Rows(0)("DTEmbarque").ToString = "" Then
            Me.Controls("DPedidoStatus").Text = System.Enum.Parse(GetType(AGENFe.Retorno), cStat).ToString.Replace("_", " ")
        Else
            Me.Controls("DPedidoStatus").Text = System.Enum.Parse(GetType(AGENFe.Retorno), cStat).ToString.Replace("_", " ") & " / Embarcado"
        End If

        xErr = True
        ' xErr is True, so the first true condition wins. A status whose three-digit code, such as
        ' "005" for 5, appears in InStatus raises a notice; -1 and -2 clear the mark; any other
        ' status falls back to 0 with MsgStatus as tooltip.
        If xErr = Me.Controls("InStatus").Text.Contains(String.Format("{0:000}", cStat)) Then
            ShowNoticia(Me.Controls("PedidoNr"), "Status: " & Me.Controls("DPedidoStatus").Text)
        ElseIf xErr = (cStat = -1) Then

            Noticia.SetError(Me.Controls("PedidoNr"), "")
        ElseIf xErr = (cStat = -2) Then

            Noticia.SetError(Me.Controls("PedidoNr"), "")
        Else
            cStat = 0
            Controls("DPedidoStatus").Text = System.Enum.Parse(GetType(AGENFe.Retorno), cStat).ToString.Replace("_", " ")
            TTipForm.SetToolTip(Controls("DPedidoStatus"), dtPedido.Rows(0)("MsgStatus").ToString)

        End If
    End Sub
    ''' <summary>
    ''' Sets up the screen for an outgoing order and then decides which edit-blocking notice to
    ''' show.
    ''' </summary>
    Private Sub SetToolTips()
        clsPerson.ModoInsert = 0
        Controls("lbCaption").Text = "Saída - Pedido"
        Dim xErr As Boolean
        Dim cErr As String

        Dim cStat As Integer = 0
        If Not IsDBNull(dtPedido.Rows(0)("ComprovanteStatus")) Then
            cStat = CInt(dtPedido.Rows(0)("ComprovanteStatus"))
        End If

        SetStatus(cStat)

        cErr = Noticia.GetError(Me.Controls("PedidoNr"))
        ' The blocking checks run only when SetStatus left no mark on PedidoNr; romaneio, then
        ' linked order with MovimentoNr 1, then defined lots, and the first match wins.
        If cErr = "" Then
            xErr = True
            If xErr = (Val(Me.Controls("Romaneio").Text) > 0) Then
                ShowNoticia(Me.Controls("PedidoNr"), "Pedido possuí Romaneio" & vbCr & "Edição bloqueada")
            ElseIf xErr = (Not dtPedido.Rows(0)("PedidoNre") = "" And dtPedido.Rows(0)("MovimentoNr") = 1) Then
                ShowNoticia(Me.Controls("PedidoNr"), dtPedido.Rows(0)("PedidoNre").ToString & vbCr & "Edição bloqueada")
            ElseIf xErr = (dtPedido.Rows(0)("QLotes") > 0) Then
                ShowNoticia(Me.Controls("PedidoNr"), "Lote(s) definidos" & vbCr & "Edição bloqueada")
            Else
            End If
        ElseIf Not IsDBNull(dtPedido.Rows(0)("NFeNr")) Then
            ShowNoticia(Me.Controls("PedidoNr"), cErr & vbCr & "Retorno: " & dtPedido.Rows(0)("NFeSerie") & " - " & dtPedido.Rows(0)("NFeNr"))
        End If

    End Sub

    ''' <summary>
    ''' Return orders get insert mode 2, a fixed blocked notice, and all panels placed directly on
    ''' the form hidden; nested panels are left as they are.
    ''' </summary>
    Private Sub SetToolTipr()
        Dim cStat As Integer = 0
        If Not IsDBNull(dtPedido.Rows(0)("ComprovanteStatus")) Then
            cStat = CInt(dtPedido.Rows(0)("ComprovanteStatus"))
        End If
        SetStatus(cStat)
        clsPerson.ModoInsert = 2
        Controls("lbCaption").Text = "Retorno - Pedido"
        ShowNoticia(Me.Controls("PedidoNr"), "Pedido de Retorno" & vbCr & "Edição bloqueada")

        For Each xP As Panel In Me.Controls.OfType(Of Panel)()
            xP.Visible = False
        Next

    End Sub
    ''' <summary>
    ''' Puts focus on lbCaption, opens the form linked to the button and updates the views; it
    ''' always returns True.
    ''' </summary>
    Private Function ShowDocs(sender As Galdenix.Button) As Boolean
        Me.Controls("lbCaption").Focus()
        ShowControlForm(sender)
        SetbrVisoes(sender)
        Return True
    End Function
End Class
End Namespace
