' Helpers of PedidoVenda that only BRARINOR/PedidoVenda.vb held (there in namespace BRARINOR with AGE renamed):
' brought into AGE.PedidoVenda with the AGE names put back; BRARINOR/PedidoVenda.vb stays out of the build.
Partial Public Class PedidoVenda
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Reacts to a row picked in a lookup grid. The grid's tag holds, in its chamador attribute,
    ''' the handle of the control that opened the lookup. The controls in that caller's panel that
    ''' share its relation attribute are cleared, the picked row is copied into the form's controls,
    ''' and focus then moves past the caller.
    ''' </summary>
    Private Function EscEntrega(sender As Control, dgr As DataGridViewRow) As Boolean

        Dim xETagG As XElement = New XElement(XElement.Parse(dgr.DataGridView.Tag))
        ' The handle is stored as text in the tag, so it is read as Long and turned into an IntPtr
        ' before Control.FromHandle can find the caller.
        Dim xChild As Control = Control.FromHandle(CType(CLng(xETagG.@chamador), IntPtr))
        Dim xETag As XElement = New XElement(XElement.Parse(xChild.Tag))
        Dim xPanel As Panel = xChild.Parent
        Dim FControls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(xPanel.Controls.OfType(Of Control), "relation", False, xETag.@relation)

        ' Clearing first means that fields the picked row does not fill are left empty instead of
        ' keeping the values of an earlier choice.
        OForm.Controls.ClearControls(FControls)
        OGrid.Funcs.DGRowControls(dgr, Me.Controls)
        ' The arguments are forward, tab stops only, nested containers and wrap, so focus goes to
        ' the next tab stop after the caller and wraps around within the panel.
        xPanel.SelectNextControl(xChild, True, True, False, True)

        Return True
    End Function

    ''' <summary>
    ''' Runs after a lookup returns dt. The sender's related fields are cleared first. Then each
    ''' column of dt is written, from its first row, into the control of the same name in the
    ''' sender's panel, so each column name is expected to match a control there.
    ''' </summary>
    Private Function PosEntrega(sender As TextBox, dt As DataTable) As Boolean
        Dim xPanel As Panel
        Dim xPrefix As String

        ClearRelation(sender)

        xPanel = sender.Parent
        ' The prefix is the first character of the sender's name. A sender named "ABairro" gives
        ' "A", so "ACEP" is blanked unless the sender is itself that CEP field.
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
    ''' Copies the first result row into both the grid row being edited and its data row. Grid rows
    ''' sit one position after dtItens rows, so grid row 4 writes dtItens row 3.
    ''' </summary>
    Private Function PosLocalNr(sender As DataGridViewTextBoxEditingControl, dt As DataTable) As Boolean
        Dim nRow As Integer = sender.EditingControlRowIndex
        For Each xDC As DataColumn In dt.Columns
            Me.FGrade.Rows(nRow).Cells(xDC.ColumnName).Value = dt.Rows(0)(xDC.ColumnName)
            dtItens.Rows(nRow - 1)(xDC.ColumnName) = dt.Rows(0)(xDC.ColumnName)
        Next
        ' The editing control keeps its own text, so it is set as well. sender.Name must be one of
        ' dt's columns.
        sender.Text = dt.Rows(0)(sender.Name).ToString
        Return True
    End Function

    ''' <summary>
    ''' Clears every sibling control that shares the sender's relation attribute, then removes the
    ''' error notices of those siblings.
    ''' </summary>
    Private Sub ClearRelation(sender As TextBox)
        Dim xETag As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim spControls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(sender.Parent.Controls.OfType(Of Control), "relation", False, xETag.Attribute("relation").Value)

        OForm.Controls.ClearControls(spControls)
        ClearRelationNoticia(spControls)
    End Sub
    Private Sub ClearRelationNoticia(Ctrls As IEnumerable(Of Control))
        ' SetError is reset only on controls whose tag has a non-empty error attribute.
        Dim dxControls As IEnumerable(Of Control) = Ctrls.Where(Function(X) OForm.XETag.Attribute(X, "error") <> "")
        For Each xC As Control In dxControls
            Noticia.SetError(xC, "")
        Next
    End Sub

    ''' <summary>
    ''' Clears the sender's related fields like ClearRelation does, but shows no notices. It also
    ''' empties the tag attribute, so the next entry is not compared against a stored value.
    ''' </summary>
    Private Function ClearEntrega(sender As TextBox) As Boolean
        Dim xPanel As Panel
        Dim xPrefix As String

        Dim xETag As XElement = New XElement(XElement.Parse(sender.Tag))
        Dim xRelation As String = xETag.@relation
        xPanel = sender.Parent

        Dim spControls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(xPanel.Controls.OfType(Of Control), "relation", False, xRelation)
        OForm.Controls.ClearControls(spControls)

        ' xETag is a separate element, so the reset counts only once it is written back to
        ' sender.Tag.
        xETag.@tag = ""
        sender.Tag = xETag.ToString
        xPrefix = sender.Name.First
        If Not sender.Name.Contains(xPrefix & "CEP") Then
            xPanel.Controls(xPrefix & "CEP").Text = ""
        End If
        Return True
    End Function

    ''' <summary>
    ''' Removes each character listed in the unformat attribute before the check. If unformat were
    ''' "./-", the text "12.345.678/0001-00" would be checked as "12345678000100".
    ''' </summary>
    Private Function PosCNPJ(sender As TextBox) As Boolean
        Dim xETag As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim cCGC As String = sender.Text
        Dim xErr As Boolean

        For Each xC As Char In xETag.@unformat
            cCGC = cCGC.Replace(xC, "")
        Next
        xErr = AGEDocs.CheckCgc(cCGC, 0)
        ' A True result from CheckCgc clears the notice. On False a notice is shown, and the False
        ' is returned so the caller can reject the entry.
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
    ''' Counts the titles with no RecebidoEm for the PagadorNr in the first dtAdqui row, and shows
    ''' lkColaborador when the count is not zero. It returns True when the customer has open titles.
    ''' </summary>
    Private Function VDCobranca() As Boolean

        Dim ctrls As Control.ControlCollection = Me.Controls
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
    ''' Re-reads every item with the query named in the Geti element of the Codigo header tag, using
    ''' parameters taken from the first dtRemet and dtAdqui rows. Values in the columns tagged for
    ''' nGrupo survive the re-read. Items whose taxation fails are flagged with ColorTip. If any
    ''' item is flagged, RecalItens is skipped, but the totals are still summed.
    ''' </summary>
    Private Sub RefreshItens(nGrupo As String)
        Dim xErr As Boolean = False
        Dim xTitulo As Boolean

        ' These exits come before the wait cursor is set, so there is no cursor to restore.
        If Not GetEventoPronto() Then Exit Sub
        If dtEventos.Rows.Count = 0 Then Exit Sub
        If dtItens.Rows.Count = 0 Then Exit Sub

        Cursor.Current = Cursors.WaitCursor
        xTitulo = False
        With Me.FGrade
            .ClearSelection()
            Dim xETgCol As XElement = XElement.Parse(.Columns("Codigo").HeaderCell.Tag.ToString).Element("Geti")

            Dim xQuery As String() = DBSQL.Funcs.GetQuery(Name, xETgCol.@query, xETgCol.@number)

            If xQuery(0) = "" Then Exit Sub
            ' These are the columns whose notify attribute matches nGrupo or ".x."; their item
            ' values are kept over those the query returns.
            Dim aCols As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "notify", {nGrupo, ".x."})

            Dim dRow As DataRow
            Dim nRowIT As Integer

            Dim xCFOP As String() = {Controls("MovimentoNr").Text, Controls("Operacao").Text, Controls("Uso").Text}
            Dim xDRs As New List(Of DataRow)
            xDRs.AddRange(New DataRow() {dtRemet.Rows(0), dtAdqui.Rows(0)})
            For Each dRow In dtItens.Rows
                ' Grid rows are offset by one from dtItens, so item 0 is shown in grid row 1.
                nRowIT = dtItens.Rows.IndexOf(dRow) + 1
                .Rows(nRowIT).Selected = True
                .Rows(nRowIT).Cells("Codigo").ToolTipText = ""
                .Rows(nRowIT).Cells("Codigo").Style.ForeColor = .RowsDefaultCellStyle.ForeColor

                Dim wP As String = " Where PD.Codigo=@pCodigoItem And PE.HVenda=1 and PE.Suspenso=0"
                ' Only group "T" with a chosen price table narrows the query to that table. The
                ' item code itself goes in through the @pCodigoItem parameter.
                If nGrupo = "T" And Controls("TabelaPrecoNr").Text <> "" Then
                    wP &= " And TI.TabelaPrecoNr=" & Aplicacao.DBNumber(Controls("TabelaPrecoNr").Text)
                End If
                Dim xSqlD As String = xQuery(0)
                xSqlD = Replace(xSqlD, "@xWhere", wP)
                Controls("xWhere").Text = ""
                Dim dtTempItens As New DataTable
                Dim initialParams As New List(Of SqlClient.SqlParameter)
                initialParams = StringDataRowParameters(xQuery(1), xDRs)
                initialParams.Add(New SqlClient.SqlParameter("@pCodigoItem", dRow("codigo").ToString))
                Using sda As New SqlClient.SqlDataAdapter(xSqlD, ETL.Global.SQLConnect)
                    sda.SelectCommand.Parameters.AddRange(initialParams.ToArray)
                    sda.Fill(dtTempItens)
                End Using

                If dtTempItens IsNot Nothing AndAlso dtTempItens.Rows.Count > 0 Then
                    For Each xDC As DataGridViewColumn In aCols
                        ' Copying the kept columns into the fetched row first means the loop below
                        ' writes them back unchanged.
                        dtTempItens.Rows(0)(xDC.Name) = dRow(xDC.Name)
                    Next
                    For Each xDC As DataColumn In dtTempItens.Columns
                        If dtItens.Columns.Contains(xDC.ColumnName) Then
                            dRow(xDC.ColumnName) = dtTempItens.Rows(0)(xDC.ColumnName)
                        End If
                    Next
                    ' AcceptChanges marks the row Unchanged, so the refreshed values are not
                    ' tracked as edits.
                    dRow.AcceptChanges()
                    If Not Fiscal.TributacaoItemValida(dRow, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then
                        ' Mula.var carries the validation message. When it is just "cfop",
                        ' DetalhaCFOP replaces it with a detailed text built from MovimentoNr,
                        ' Operacao and Uso.
                        If AGEDeclares.Mula.var.ToLower = "cfop" Then
                            AGEDeclares.Mula.var = Fiscal.DetalhaCFOP(xCFOP, dRow, dtRemet.Rows(0), dtAdqui.Rows(0))
                        End If
                        .Rows(nRowIT).Cells("CDCFOP").Value = Nothing
                        .Rows(nRowIT).Cells("Codigo").ToolTipText = AGEDeclares.Mula.var
                        .Rows(nRowIT).Cells("Codigo").Style.ForeColor = ColorTip
                        xTitulo = True
                    End If

                    ' Resetting Mula.var after each item keeps one item's message from reaching
                    ' the next.
                    AGEDeclares.Mula.var = ""
                Else
                    .Rows(nRowIT).Cells("Codigo").ToolTipText = "Não encontrado"
                    .Rows(nRowIT).Cells("Codigo").Style.ForeColor = ColorTip
                End If
                ' Every grid column is filled from dRow, so each grid column name must exist in
                ' dtItens.
                For Each xDC As DataGridViewColumn In .Columns
                    .Rows(nRowIT).Cells(xDC.Name).Value = dRow(xDC.Name)
                Next
                .Rows(nRowIT).Selected = False
            Next

        End With

        If Not xTitulo Then
            RecalItens()
        End If
        OGrid.Funcs.SumRowsCols(FGrade, dtItens, nRowItens - 1)
        CalcValorPedido()
        AGEDeclares.Mula.var = ""
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Refreshes one grid row with the query named in the Get element of the OperacaoNr header tag.
    ''' It returns False only when that query text is empty.
    ''' </summary>
    Private Function RefreshGradeItem(nRow As Integer) As Boolean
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
            ' EditedFormattedValue includes an edit in progress. An empty cell makes CDec throw.
            sParams.Add(New SqlClient.SqlParameter("@ProdutoNr", CDec(Me.FGrade.Rows(nRow).Cells("ProdutoNr").EditedFormattedValue)))
            sParams.Add(New SqlClient.SqlParameter("@OperacaoNr", CDec(Me.FGrade.Rows(nRow).Cells("OperacaoNr").EditedFormattedValue)))
            sParams.Add(New SqlClient.SqlParameter("@UsoNr", CDec(Me.FGrade.Rows(nRow).Cells("UsoNr").EditedFormattedValue)))
            sParams.Add(New SqlClient.SqlParameter("@IPICodigo", Me.FGrade.Rows(nRow).Cells("IPICodigo").FormattedValue))
            Using sda As New SqlClient.SqlDataAdapter(xQuery(0), ETL.Global.SQLConnect)
                sda.SelectCommand.Parameters.AddRange(sParams.ToArray)
                sda.Fill(xDTItens)
            End Using

            If xDTItens IsNot Nothing AndAlso xDTItens.Rows.Count > 0 Then
                ' The data row is nRow - nRowItens. With nRowItens 1, grid row 3 maps to dtItens
                ' row 2.
                Dim xDRItens As DataRow = dtItens.Rows(nRow - nRowItens)
                For Each xDC As DataColumn In xDTItens.Columns
                    If dtItens.Columns.Contains(xDC.ColumnName) Then
                        xDRItens(xDC.ColumnName) = xDTItens.Rows(0)(xDC.ColumnName)
                    End If
                Next
                xDRItens.AcceptChanges()
                If Not Fiscal.TributacaoItemValida(xDRItens, dtRemet.Rows(0), dtAdqui.Rows(0), False, 0) Then
                    If AGEDeclares.Mula.var.ToLower = "cfop" Then
                        AGEDeclares.Mula.var = Fiscal.DetalhaCFOP(xCFOP, xDRItens, dtRemet.Rows(0), dtAdqui.Rows(0))
                    End If
                    .Rows(nRow).Cells("Codigo").ToolTipText = AGEDeclares.Mula.var
                    AGEDeclares.Mula.var = ""
                    .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorTip
                    For Each xDC As DataGridViewColumn In .Columns
                        .Rows(nRow).Cells(xDC.Name).Value = xDRItens(xDC.Name)
                    Next
                    ' CDCFOP is cleared after the copy loop, so it stays empty even though the
                    ' loop just wrote it.
                    .Rows(nRow).Cells("CDCFOP").Value = Nothing
                Else
                    For Each xDC As DataGridViewColumn In .Columns
                        .Rows(nRow).Cells(xDC.Name).Value = xDRItens(xDC.Name)
                    Next
                    ' Only a row whose taxation is valid is recalculated.
                    RecalLinha(Me.FGrade.Rows(nRow), 0)
                End If
                .Rows(nRow).Selected = False
            Else
                .Rows(nRow).Cells("Codigo").ToolTipText = "CFOP Não encontrado."
                .Rows(nRow).Cells("Codigo").Style.ForeColor = ColorTip
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' The label shows the AGENFe.Retorno name for cStat with underscores turned into spaces, plus
    ''' " / Embarcado" when DTEmbarque has a value. The code is matched against InStatus as three
    ''' digits, so 5 is looked for as "005".
    ''' </summary>
    Private Sub SetStatus(cStat As Integer)
        If dtPedido.Rows(0)("DTEmbarque").ToString = "" Then
            Me.Controls("DPedidoStatus").Text = System.Enum.Parse(GetType(AGENFe.Retorno), cStat).ToString.Replace("_", " ")
        Else
            Me.Controls("DPedidoStatus").Text = System.Enum.Parse(GetType(AGENFe.Retorno), cStat).ToString.Replace("_", " ") & " / Embarcado"
        End If

        If Me.Controls("InStatus").Text.Contains(String.Format("{0:000}", cStat)) Then
            ShowNoticia(Me.Controls("PedidoNr"), "Status: " & Me.Controls("DPedidoStatus").Text)
        ElseIf cStat = -1 Then

            Noticia.SetError(Me.Controls("PedidoNr"), "")
        ElseIf cStat = -2 Then

            Noticia.SetError(Me.Controls("PedidoNr"), "")
        Else
            ' Any other status shows the name of value 0 and puts MsgStatus in the tooltip. This
            ' branch drops the " / Embarcado" suffix.
            cStat = 0
            Controls("DPedidoStatus").Text = System.Enum.Parse(GetType(AGENFe.Retorno), cStat).ToString.Replace("_", " ")
            TTipForm.SetToolTip(Controls("DPedidoStatus"), dtPedido.Rows(0)("MsgStatus").ToString)

        End If
    End Sub
    ''' <summary>
    ''' Sets insert mode 0 and the sale caption, then the status. If the status left no notice on
    ''' PedidoNr, the checks run in order: Romaneio, then PedidoNre with MovimentoNr 1, then QLotes.
    ''' The first one that holds shows a blocking notice.
    ''' </summary>
    Private Sub SetToolTips()
        clsPerson.ModoInsert = 0
        Controls("lbCaption").Text = "Saída - Pedido"
        Dim cErr As String

        Dim cStat As Integer = 0
        If Not IsDBNull(dtPedido.Rows(0)("ComprovanteStatus")) Then
            cStat = CInt(dtPedido.Rows(0)("ComprovanteStatus"))
        End If

        SetStatus(cStat)

        cErr = Noticia.GetError(Me.Controls("PedidoNr"))
        If cErr = "" Then
            If Val(Me.Controls("Romaneio").Text) > 0 Then
                ShowNoticia(Me.Controls("PedidoNr"), "Pedido possuí Romaneio" & vbCr & "Edição bloqueada")
            ElseIf Not dtPedido.Rows(0)("PedidoNre") = "" And dtPedido.Rows(0)("MovimentoNr") = 1 Then
                ShowNoticia(Me.Controls("PedidoNr"), dtPedido.Rows(0)("PedidoNre").ToString & vbCr & "Edição bloqueada")
            ElseIf dtPedido.Rows(0)("QLotes") > 0 Then
                ShowNoticia(Me.Controls("PedidoNr"), "Lote(s) definidos" & vbCr & "Edição bloqueada")
            Else
            End If
        ElseIf Not IsDBNull(dtPedido.Rows(0)("NFeNr")) Then
            ShowNoticia(Me.Controls("PedidoNr"), cErr & vbCr & "Retorno: " & dtPedido.Rows(0)("NFeSerie") & " - " & dtPedido.Rows(0)("NFeNr"))
        End If

    End Sub

    ''' <summary>
    ''' Sets return mode 2 and shows a blocking notice. Every top-level panel is then hidden.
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
    Private Function ShowDocs(sender As Galdenix.Button) As Boolean
        ' Focus moves to the caption label before the documents view is shown.
        Me.Controls("lbCaption").Focus()
        ShowControlForm(sender)
        SetbrVisoes(sender)
        Return True
    End Function
End Class
