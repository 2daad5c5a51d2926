Partial Public Class Receber
    Inherits System.Windows.Forms.Form

#Region "Form Functions"
    ''' <summary>
    ''' Loads the receivable's instalments into the grid once the document number has been found. If
    ''' the command's query is empty it returns False, because Not bResult is False while bResult is
    ''' still True. If the row query fails it returns that failure. Reads from the grid go through
    ''' DTRowTodGrow and RecalLinha. The method then sets the totals, the plan-change button, the
    ''' cancelled label and the highlighted rows. It needs dtTeclado to hold at least one row.
    ''' </summary>
    Private Function posComprovanteNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim bResult As Boolean = True
        ' The document's row the ReceberNr look-up read: entering the grid below runs the look-ups of
        ' the fields it filled, which replace dtTeclado.
        Dim dtDocumento As DataTable = dtTeclado
        ' The fee and amount-to-receive fields are recalculated from the document fields before
        ' the grid is rebuilt.
        CalcTaxaDoc()
        ' Resets the grid to 302 empty rows with handlers detached, so rows left over from an
        ' earlier document never mix with this one.
        InitGradeRows(302)
        cmdGerar.Enabled = False
        Dim cmd As XElement = XElement.Parse(cmdComercial.Tag)
        Dim sqlq() As String = clsGetTable.GetFormQuery(Name, _
                                                        cmd.@get, _
                                                        cmd.@getcodigo)
        ' The query text and its control map come from the form's query store, keyed by the get
        ' and getcodigo attributes of cmdComercial's tag.
        If sqlq(0) = "" Then Return Not bResult
        Dim sql As String = clsValue.ReplaceCtrlString(Controls, sqlq(0), sqlq(1), 1, ":") 'Sub preenche grade
        Dim dtcomprovante As DataTable = clsGetTable.DTReturn(sql, Nothing, SQLConnect, False, False,
                                                                   bResult)
        If bResult = False Then Return bResult
        ' Instalments fill the grid from index nRowItens on; the rows above it, including the
        ' totals row 0, are not overwritten.
        Dim nrow As Integer = nRowItens
        For Each r As DataRow In dtcomprovante.Rows
            DTRowTodGrow(r, FGrade.Rows(nrow))
            RecalLinha(FGrade.Rows(nrow))
            nrow = nrow + 1
        Next
        SumRowsCols()
        clsCtrls.DGVActiveCell(FGrade, 0, "Parcela")  'Seta no Inicio a partir da linha informada
        ' The order number, the generate button and the controls tagged notify 9 are locked while
        ' a saved document is shown.
        clsCtrls.EnabledControls(clsForm.SelectControls(Controls, "PVendaNr", "cmdGerar", "notify", "9"), False)
        'Habilita Trocaplano se não houver recebimento
        Dim linhas = From rw As DataGridViewRow In FGrade.Rows
                     Where Not (rw.Cells("Parcela").FormattedValue = "") AndAlso
                         (Not (rw.Cells("Recebidoem").FormattedValue = "") Or
                         CDec(rw.Cells("Abatimento").FormattedValue) > 0)
                     Select rw
        ' The plan can be changed only while no instalment row has a RecebidoEm date or an
        ' Abatimento above zero. For example, one row with Abatimento 50 disables the button.
        cmdTrocaPlano.Enabled = linhas.FirstOrDefault Is Nothing

        If dtDocumento.Columns("Cancelado") IsNot Nothing Then
            ' Only 0 and 1 are handled. Any other value leaves the label and cmdTrocaPlano as they
            ' were.
            Select Case dtDocumento.Rows(0)("Cancelado")
                Case 0
                    Controls("lbCancelado").Visible = False
                    TTipForm.SetToolTip(Controls("lbCancelado"), "")
                Case 1
                    Controls("lbCancelado").Visible = True
                    TTipForm.SetToolTip(Controls("lbCancelado"), "Documento Cancelado em " &
                                        dtDocumento.Rows(0)("Atualizado") & " por " &
                                        dtDocumento.Rows(0)("UsuarioAlt"))
                    ' A cancelled document also blocks the plan change, even when the grid check
                    ' above allowed it.
                    cmdTrocaPlano.Enabled = False
            End Select
        Else
            ' When the query has no Cancelado column, the label is hidden and plan change stays
            ' off.
            Controls("lbCancelado").Visible = False
            cmdTrocaPlano.Enabled = False
        End If
        ' The recurrence date column is shown only when the Recorrente box is ticked.
        FGrade.Columns("DTRecorrencia").Visible = IIf(CType(Controls("Recorrente"), CheckBox).Checked, True, False)
        ' The referenced-titles label is shown only for documents whose Comprovante is exactly
        ' "Acordo".
        Controls("lbTitulosRef").Visible = (dtDocumento.Rows(0)("Comprovante") = "Acordo")
        PaintDestque()
        Return bResult
    End Function
    Private Function posPvendaNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        ' A receivable needs a default receiving bank account. Without one, the controls related
        ' to this order are cleared and the lookup fails.
        If Controls("BancoContaNr").Text = "" Then
            MessageBox.Show("Necessário informar banco padrão de recebimento no cadastro de empresa.", _
            "Receber", MessageBoxButtons.OK, MessageBoxIcon.Information)
            clsCtrls.ClearCtrls(clsForm.SelectCtrls(Controls, "relation", elem.@relation))
            Return False
        End If
        Return True
    End Function
    Private Sub PaintDestque()
        With FGrade
            ' Rows whose AcordoNr shows -1 are the discount rows that cmdAbater inserts. They get
            ' a highlight colour and a tooltip.
            Dim linhas = From Element In .Rows.OfType(Of DataGridViewRow)().ToList
                         Where Element.Cells("AcordoNr").FormattedValue = "-1"
            If linhas.Count > 0 Then
                Dim xe As XElement
                ' The highlight colour is an HTML colour string taken from the rowdestaque
                ' attribute in the AcordoNr header tag.
                xe = XElement.Parse(.Columns("AcordoNr").HeaderCell.Tag)
                ' The tooltip goes on the cell of the first column scrolled into view, so it shows
                ' wherever the grid is scrolled.
                Dim idx As Integer = .FirstDisplayedScrollingColumnIndex
                For Each elem As DataGridViewRow In linhas
                    elem.Cells(idx).ToolTipText = "Não faz parte do Total."
                    elem.DefaultCellStyle.BackColor = ColorTranslator.FromHtml(xe.@rowdestaque)
                Next
            End If
        End With
    End Sub
    ''' <summary>
    ''' Runs when the document lookup does not find a record. It clears the related notify controls
    ''' and resets the default accounts and the grid. It also drops dtTeclado, which
    ''' posComprovanteNr reads.
    ''' </summary>
    Private Function posxComprovanteNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Controls, "notify", elem.@relation))
        ResetContas()
        InitGradeRows(302)
        dtTeclado = Nothing
        Return True
    End Function
    ''' <summary>
    ''' An existing agreement number is rejected. The method always returns False, and it records
    ''' this box as the element's focusnfound target.
    ''' </summary>
    Private Function PosAcordoNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim bResult As Boolean = False
        MessageBox.Show("Comprovante existente.", "Receber-Acordo", MessageBoxButtons.OK, MessageBoxIcon.None)
        elem.@focusnfound = sender.Name
        Return bResult
    End Function
    ''' <summary>
    ''' An empty value passes here; cmdAbater still requires it later. The discount may equal the
    ''' current row's Valor but not exceed it, the same limit cmdAbater checks before saving.
    ''' </summary>
    Private Function PosVLAbater(ByVal Ctrl As TextBox, ByVal elem As XElement) As Boolean
        Dim bResult As Boolean = True
        With FGrade
            Select Case True
                Case Ctrl.Text = ""
                Case CDec(Ctrl.Text) > CDec(.CurrentRow.Cells("Valor").FormattedValue)
                    MessageBox.Show("Valor do abatimento deve ser menor igual a.: " & .CurrentRow.Cells("Valor").FormattedValue,
                                "Receber-Abatimentos", MessageBoxButtons.OK, MessageBoxIcon.None)
                    bResult = False
            End Select
        End With
        Return bResult
    End Function
    ''' <summary>
    ''' The discount date must lie between the current instalment's Emissao and today, both
    ''' inclusive. The first matching Case wins, so an empty box passes.
    ''' </summary>
    Private Function PosDTAbater(ByVal Ctrl As TextBox, ByVal elem As XElement) As Boolean
        Dim bResult As Boolean = True
        With FGrade
            Select Case True
                Case Ctrl.Text = ""
                Case CDate(Ctrl.Text) < CDate(.CurrentRow.Cells("Emissao").FormattedValue)
                    MessageBox.Show("Data do abatimento deve ser maior igual a.: " & .CurrentRow.Cells("Emissao").FormattedValue,
                                "Receber-Abatimentos", MessageBoxButtons.OK, MessageBoxIcon.None)
                    bResult = False
                ' Today's short date string is converted back to a date, which drops the time of
                ' day. Any time today therefore still counts as not later than today.
                Case CDate(Ctrl.Text) > CDate(Now.ToShortDateString)
                    MessageBox.Show("Data do abatimento deve ser menor igual a.: " + Now.ToShortDateString,
                                "Receber-Abatimentos", MessageBoxButtons.OK, MessageBoxIcon.None)
                    bResult = False
            End Select

        End With
        Return bResult
    End Function
    ''' <summary>
    ''' The first-instalment date must not be before the document's issue date. That issue date must
    ''' be filled before this check can pass; an empty first date is accepted.
    ''' </summary>
    Private Function PosDTPrimeira(ByVal Ctrl As TextBox, ByVal elem As XElement) As Boolean
        Select Case True
            Case Ctrl.Text = ""
            Case Controls("ComprovanteDT").Text = ""
                MessageBox.Show("Necessário informar data de emissão.", "Receber", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            Case CDate(Ctrl.Text) < CDate(Controls("ComprovanteDT").Text)
                MessageBox.Show("Data da primeira parcela não pode ser menor do que emissão do documento.",
                                "Receber", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Cancels the receivable by setting Cancelado=1 rather than deleting rows. The function
    ''' returns False on every path, and a document that is already cancelled is left alone.
    ''' </summary>
    Private Function DeleteForm() As Boolean
        Dim bResult As Boolean = False
        Dim strEmails As String = ""
        If Val(Controls("cancelado").Text) = 1 Then Return bResult
        ' Looks for the sales order that generated this receivable by matching type, series and
        ' number. The order's numeric ComprovanteNr is converted to text to compare with the
        ' receivable's.
        Dim sSql = "Select PD.Serie,PD.PedidoNr " & _
                   "From Receber RC " & _
                   "Inner Join PedidoVenda PD On PD.PVendaNr=RC.PVendaNr And " & _
                   "PD.ComprovanteTP=RC.ComprovanteTP And " & _
                   "PD.ComprovanteSerie=RC.ComprovanteSerie And " & _
                   "convert(varchar,PD.ComprovanteNr)=RC.ComprovanteNr " & _
                   "Where RC.ComprovanteTP=" & Val(Controls("ComprovanteTP").Text) & " And " & _
                   "RC.ComprovanteSerie='" & Controls("ComprovanteSerie").Text.Replace("'", "''") & "' And " & _
                   "RC.ComprovanteNr='" & Controls("ComprovanteNr").Text.Replace("'", "''") & "'"
        Dim dtPedido As DataTable = RetDataTable(sSql, Nothing, Nothing, 0, False, False)
        ' A Nothing result from RetDataTable is treated as "no linked sales order", so cancelling
        ' is allowed. Otherwise the order's series and number are shown and the cancellation is
        ' blocked.
        If dtPedido Is Nothing Then
            If MsgBox("Deseja realmente cancelar o recebimento?", vbYesNo + vbQuestion, "Receber") = vbYes Then
                ' The subquery limits the update to receivables that still have at least one
                ' instalment with no recebidoem date. A fully received receivable updates no row
                ' and so is rolled back with the error message.
                sSql = String.Format("UPDate Receber Set Cancelado=1,{0} Where ReceberNr={1}" & vbCrLf & _
                                     " And (Select Count(*) from RCTitulos where ReceberNr={2} and recebidoem is null)>0", StringAudit(2),
                                     DBNumber(Controls("ReceberNr").Text),
                                     DBNumber(Controls("ReceberNr").Text))
                Using Trans As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
                    Dim nEfetivadas As Integer = moInsertSql(sSql,
                                                             Trans, Nothing)
                    If nEfetivadas > 0 Then
                        Trans.Commit()
                        MessageBox.Show("Recebimento cancelado com sucesso!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' Alert addresses come from the alerta table for process 2 and this sales
                        ' order. An e-mail is sent only when that lookup returns a non-empty
                        ' string.
                        strEmails = EXECSQL("select email from alerta where processonr=2 and pvendanr=" & DBNumber(Controls("PvendaNr").Text), Nothing, "")
                        If strEmails <> "" Then
                            'Send a Mail to e-mail
                            Infra.EmailAlerta("Contas a Receber", "Receber nº " + Controls("ReceberNr").Text,
                                                               "Cancelamento Contas a Receber",
                                                               Controls("PvendaNr").Text,
                                                               strEmails)
                        End If
                        ' After a successful cancel the form is reset for new input, with focus on
                        ' ColaboradorNr.
                        CancelInput(True)
                    Else
                        Trans.Rollback()
                        MessageBox.Show("Não foi possível cancelar Recebimento.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Using
            End If
        Else
            MessageBox.Show("Recebimento gerado por Vendas." & vbCr & _
                            "Pedido.: " & dtPedido.Rows(0)("Serie") & "  " & dtPedido.Rows(0)("PedidoNr"),
                            "Cancelamento Bloqueado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            dtPedido.Clear()
            dtPedido = Nothing
        End If
        Controls("ReceberNr").Focus()
        Return bResult
    End Function
    ''' <summary>
    ''' Gets the next bank-movement counter inside the caller's transaction through an output
    ''' parameter. It returns the number, a message for the user and a detail for logging. On any
    ''' failure the number stays 0 and one of the two texts is set.
    ''' </summary>
    Private Function ContarOperacao(ByVal Trans As SqlClient.SqlTransaction,
                                    ByVal Contador As String) As (Integer, String, String)
        Dim result As (Integer, String, String) = (0, "", "")
        Dim prms As New List(Of SqlClient.SqlParameter)
        Dim sParams As String
        sParams = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"},
                                                {0, 0, Contador, 1, 0},
                                                prms)
        Try
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand With {.CommandText = sParams, .Connection = SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(prms.ToArray)
                cmd.ExecuteNonQuery()
                Dim ctdr As Object = cmd.Parameters("@Contador").Value
                If ctdr Is Nothing Then
                    result.Item2 = "Falha na contagem de Movimento Bancário."
                Else
                    ' The output value is converted through Decimal before Int32, so a numeric or
                    ' decimal column type is accepted.
                    result.Item1 = Convert.ToInt32(Convert.ToDecimal(ctdr))
                End If
            End Using
        Catch ex As Exception
            result.Item2 = "Não foi possível Contar Movimento Bancário"
            result.Item3 = String.Format("Contador Operação Bancária-{0}", ex.Message)
        End Try
        Return result
    End Function
#End Region
#Region "Grade, contas padrão e cálculos (como em Pagar)"
    ''' <summary>
    ''' Rebuilds the grid columns from the "GRCRComercial" layout with sorting turned off, then
    ''' returns whether that layout loaded.
    ''' </summary>
    Private Function InitGrade() As Boolean
        Dim bofunc As Boolean = True

        With FGrade
            Call .Rows.Clear()
            ' CellEnter locks or unlocks each cell through LiberaCelula. Only the totals row starts
            ' read-only (InitGradeRows): Mono keeps every cell of a read-only row read-only whatever the
            ' cell says, so no installment could be typed or picked.

            With New AGEGrid.DGV
                bofunc = .XmlDGV(FGrade, "GRCRComercial", 1, DataGridViewColumnSortMode.NotSortable, 0)
            End With

            .ColumnHeadersHeight += 3

            ' The handler draws the separator line under the totals row on every repaint.
            AddHandler FGrade.RowPostPaint, AddressOf DG_RowPostPaint
        End With 'FGrade

        Return bofunc
    End Function
    ''' <summary>
    ''' Recreates the grid as nRows empty rows, with row 0 as the frozen, read-only totals row and
    ''' the Parcela column frozen.
    ''' </summary>
    Private Sub InitGradeRows(ByVal nRows As Integer)
        With FGrade
            ' RowEnter and CellEnter are detached while rows are cleared and added, so rebuilding
            ' does not run the per-cell locking logic on rows that are half built.
            RemoveHandler FGrade.RowEnter, AddressOf FGrade_RowEnter
            RemoveHandler FGrade.CellEnter, AddressOf FGrade_CellEnter

            Call .Rows.Clear()
            Call .Rows.Add(nRows)

            .Rows(0).Frozen = True
            .Rows(0).ReadOnly = True
            .Columns("Parcela").Frozen = True
            Call .ClearSelection()
            .Rows(0).Selected = True

            AddHandler FGrade.RowEnter, AddressOf FGrade_RowEnter
            AddHandler FGrade.CellEnter, AddressOf FGrade_CellEnter
        End With 'FGrade
    End Sub
    Private Sub DG_RowPostPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowPostPaintEventArgs)
        ' Only row 0, the totals row, gets the light-blue line at its bottom edge. The line stops
        ' short of the vertical scrollbar.
        If e.RowIndex = 0 Then
            Dim ogrid As DataGridView = sender
            Dim vscrollbar As VScrollBar = ogrid.Controls.OfType(Of VScrollBar)().SingleOrDefault()
            ' line pen  
            Dim linePen As New Pen(Color.LightBlue, 2)
            ' The point where the line starts
            Dim p1 As New Point(0, e.RowBounds.Bottom - 1)
            ' The point where the line ends
            Dim p2 As New Point(ogrid.Width - vscrollbar.Width, e.RowBounds.Bottom - 1)
            ' Draw the line  
            e.Graphics.DrawLine(linePen, p1, p2)
        End If
    End Sub
    ''' <summary>
    ''' Loads the RecPag code, then copies each CT-related control's current text into the
    ''' defaltvalue attribute of its tag. ResetContas later restores the controls from that
    ''' attribute.
    ''' </summary>
    Private Sub GetContasPadrao()
        ' Contas ACOs
        Dim aElem As String
        Dim xelem As XElement

        aElem = Me.Controls("RecPag").Tag
        xelem = XDocument.Parse(aElem).Elements.FirstOrDefault

        Call clsCtrls.TextGetCodigo(Me.Controls("RecPag"), xelem)

        For Each Ctl As Control In clsForm.SelectCtrls(Me.Controls, "relation", {"CT"})
            xelem = XDocument.Parse(Ctl.Tag).Elements.FirstOrDefault
            xelem.SetAttributeValue("defaltvalue", Ctl.Text)
            Ctl.Tag = xelem.ToString
        Next 'Ctl
    End Sub
    Private Sub VisualFind_Click(sender As Object, e As EventArgs) Handles VisualFind.Click
        ' Works only when the active control is a grid's text editing box. It brings that grid
        ' forward and sends F10 to open the lookup list.
        Dim dgv As DataGridView = CType(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView

        dgv.BringToFront()
        Call clsDGV.CellBrowse(dgv, New KeyEventArgs(Keys.F10))

        Return
    End Sub

    ''' <summary>
    ''' Puts the form back to a blank new-entry state. It cancels any pending cell edit, clears the
    ''' notify-9 controls from ColaboradorNr on, and restores defaults and accounts. It also
    ''' disables the receive, discount and plan-change buttons and puts the current user back in
    ''' UsuarioNr.
    ''' </summary>
    Private Sub CancelInput(Optional ByVal boFocus As Boolean = True)
        Controls("lbCancelado").Visible = False
        ModoInsert = 0

        With FGrade
            If .IsCurrentCellDirty Then            ' Cancela alteração na linha corrente
                Call .CancelEdit()
            End If 'IsCurrentCellDirty
        End With
        Dim oCtrls As IEnumerable(Of Control) = clsForm.SelectControls(Me.Controls, Me.Controls("ColaboradorNr").Name, Me.Controls.Count - 1, "notify", "9")
        Call clsCtrls.ClearCtrls(oCtrls)

        Call InitDefault()
        dtTitulos = Nothing

        cmdBaixarS.Enabled = False
        cmdabatimento.Enabled = False
        cmdTrocaPlano.Enabled = False
        clsCtrls.MCControls(clsForm.SelectControls(Me.Controls, 1, Me.Controls.Count - 1, "notify", "::"))

        SetbrVisoes(cmdComercial)
        ResetContas()

        Me.Controls("UsuarioNr").Text = AGEDeclares.EPC.UserNr

        If True = boFocus Then
            Call Me.Controls("ColaboradorNr").Focus()
        End If
    End Sub
    ''' <summary>
    ''' Restores every CT-related control to the defaltvalue that GetContasPadrao stored in its tag.
    ''' </summary>
    Private Sub ResetContas()
        For Each Ctl As Control In clsForm.SelectCtrls(Me.Controls, "relation", {"CT"})
            Dim xelem As XElement = XDocument.Parse(Ctl.Tag).Elements.FirstOrDefault
            Ctl.Text = xelem.@defaltvalue
        Next 'Ctl
    End Sub
    ''' <summary>
    ''' Sets the receivable type to 1 and rebuilds the grid. Only the columns of cmdComercial's
    ''' relation are shown, and the side marker is placed next to that button.
    ''' </summary>
    Private Sub InitDefault()
        'Titulos a Receber
        Me.Controls("RECPAG").Text = "1"

        Call InitGradeRows(302)

        Dim xField As XElement = XElement.Parse(cmdComercial.Tag)
        Call DGVVFCols(xField)

        Call SetbrVisoes(cmdComercial)
        FGrade.Rows(0).Selected = True
    End Sub
    Private Sub fgBrowse_DoubleClick(sender As Object, e As EventArgs) Handles fgBrowse.DoubleClick
        ' A double-click on the lookup list acts like pressing Enter in it.
        Call clsCtrls.DGVNavKeyDown(sender, New KeyEventArgs(Keys.Return))
    End Sub
    Private Sub fgBrowse_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgBrowse.GotFocus
        Dim elem As XElement
        elem = XElement.Parse(sender.tag)

        ' The Leave handler is removed before it is added, so repeated focus on the list never
        ' attaches TxtLost more than once.
        If TypeOf Me.Controls(elem.Attribute("datafield").Value) Is TextBox Then
            RemoveHandler Me.Controls(elem.Attribute("datafield").Value).Leave, AddressOf clsCtrls.TxtLost
            AddHandler Me.Controls(elem.Attribute("datafield").Value).Leave, AddressOf clsCtrls.TxtLost
        End If 'TypeOf Me.Controls('  
    End Sub
    ''' <summary>
    ''' Marks the active view with a 2-pixel bar beside the button and stores that button's name in
    ''' the bar's tag.
    ''' </summary>
    Private Sub SetbrVisoes(cmd As Control)
        Me.brVisoes.Tag = cmd.Name
        Me.brVisoes.Size = New Point(2, cmd.Size.Height)
        Me.brVisoes.Location = New Point(2, cmd.Location.Y + 1)
        brVisoes.BringToFront()
    End Sub
    ''' <summary>
    ''' Hides every grid column, then shows only those whose relation attribute matches the
    ''' element's relation. CellValidating is detached meanwhile, so moving the current cell off a
    ''' hidden column does not run validation.
    ''' </summary>
    Private Sub DGVVFCols(elem As XElement)
        ' Limpa codificações e visualização
        RemoveHandler Me.FGrade.CellValidating, AddressOf clsDGV.CellValidating
        For Each col As DataGridViewColumn In Me.FGrade.Columns
            col.Visible = False
        Next 'col
        For Each col As DataGridViewColumn In clsDGV.SelectCols(FGrade, "relation", {elem.Attribute("relation").Value})
            col.Visible = True
        Next
        AddHandler Me.FGrade.CellValidating, AddressOf clsDGV.CellValidating
    End Sub
    ''' <summary>
    ''' Writes column totals into row 0. Columns tagged notify 1 are summed; if their notify
    ''' attribute contains "I", only rows from nRowItens on are summed. For example, instalments of
    ''' 100, 200 and 300 give 600. Columns tagged notify 2 get a count of the rows from nRowItens on
    ''' that have a non-empty value.
    ''' </summary>
    Private Sub SumRowsCols()
        ' Processa Somatórios das colunas da grade de titulos
        For Each oCol As DataGridViewColumn In clsDGV.SelectCols(FGrade, "notify", {"1"}) ' Colunas com valores totais 
            Dim xelem As XElement = XElement.Parse(oCol.HeaderCell.Tag) 'Busca Atributos
            Dim boIns As Boolean = xelem.Attribute("notify").Value.Contains("I") 'Totais de Titulos Inseridos
            Dim nTotalCol As Decimal = 0                'zerar contador de colunas Completas
            Select Case True
                Case True = boIns 'Totais de Titulos Inseridos
                    nTotalCol = Aggregate row As DataGridViewRow In Me.FGrade.Rows Where row.Index > nRowItens - 1 Into Sum(CDec(row.Cells(oCol.Index).Value)) 'Conta Titulos completos
                Case Else 'Totais de Titulos Gerados
                    nTotalCol = Aggregate row As DataGridViewRow In Me.FGrade.Rows Where row.Index < nRowItens - 1 Into Sum(CDec(row.Cells(oCol.Index).Value))
            End Select 'True = boIns 'Totais de Titulos Inseridos
            Me.FGrade.Rows(0).Cells(oCol.Index).Value = nTotalCol
        Next 'oCol
        'Contador de linhas completas
        For Each oCol As DataGridViewColumn In clsDGV.SelectCols(FGrade, "notify", {"2"})
            Dim count As Integer = 0                'zerar contador de colunas Completas
            count = (From row As DataGridViewRow In Me.FGrade.Rows.Cast(Of Object) Where row.index > nRowItens - 1 AndAlso row.Cells(oCol.Index).FormattedValue <> "").ToList.Count
            Me.FGrade.Rows(0).Cells(oCol.Index).Value = count

        Next 'oCol
    End Sub
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' A double-click on the caption centres the form inside the main window's area.
        Me.Location = New Point(CInt((AGEDeclares.mdiRect.Width - Me.Width) / 2), CInt((AGEDeclares.mdiRect.Height - Me.Height) / 2))
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the press point as a negative offset, so while dragging the form's corner stays
        ' the same distance from the cursor.
        Me.mouseOffset = New Point(-e.X, -e.Y)
        Me.isMouseDown = True

    End Sub
    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If Me.isMouseDown Then
            ' Get the new location and
            ' window to the desired location.
            Dim mousePos As Point = Control.MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            ' The new location is the cursor's screen position shifted back by the press point.
            Me.Location = mousePos
        End If

    End Sub
    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        Me.isMouseDown = False

    End Sub

    Private Sub FGrade_Scroll(sender As Object, e As ScrollEventArgs) Handles FGrade.Scroll
        ' Scrolling closes the lookup list and drops the editing button. Any pending edit is
        ' cancelled, so no value is picked for a cell that has moved.
        VisualFind.Visible = False

        If True = Me.fgBrowse.Visible Then
            fgBrowse.DataSource = Nothing
            fgBrowse.Rows.Clear()
            fgBrowse.Visible = False

            FGrade.CancelEdit()
            FGrade.EndEdit()
        End If 'True = Me.fgBrowse.Visible

    End Sub
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' The active box's Leave and Validating handlers are detached first, so closing does not
        ' trigger a lookup or a validation of a half-typed value.
        If TypeOf (Me.ActiveControl) Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, New System.ComponentModel.CancelEventHandler(AddressOf clsCtrls.TextValidating)
        End If ' TypeOf Me.ActiveControl Is TextBox

        RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating

        Me.Close()
    End Sub
    Private Sub fgBrowse_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles fgBrowse.PreviewKeyDown
        Dim boTab As Boolean = False

        ' Tab and Shift+Tab are both handled here. Other keys are left to the list.
        Select Case e.KeyData
            Case Keys.Tab
                boTab = True
            Case Keys.Tab + Keys.Shift
                boTab = True
        End Select 'e.KeyData

        If True = boTab Then
            Dim elem As XElement
            elem = XElement.Parse(fgBrowse.Tag)

            If TypeOf Me.Controls(elem.Attribute("datafield").Value) Is DataGridView Then
                With CType(Me.Controls(elem.Attribute("datafield").Value), DataGridView)
                    ' The editing box is set back to the cell's stored value, undoing what was
                    ' typed for the lookup. Mula.key is set to Escape, or to -27 when plain Tab
                    ' returns focus to the editor.
                    .editingcontrol.text = .currentcell.value
                    AGEDeclares.Mula.key = Keys.Escape
                    If e.KeyData = Keys.Tab Then
                        .editingcontrol.focus()
                        AGEDeclares.Mula.key = -27
                    End If ' e.KeyData = Keys.Tab 
                End With
            End If 'TypeOf Me.Controls(
        End If 'True = boTab
    End Sub

    ''' <summary>
    ''' Works out the first due date from the issue date and the payment plan. DTPrimeira is cleared
    ''' when either field is empty. After the plan offset, a weekday or avoided-days rule, a weekend
    ''' rule and the holiday calendar may each push the date forward.
    ''' </summary>
    Private Sub CalcDTPrimeira()
        If Not (Me.Controls("ComprovanteDT").Text = "") And Not (Me.Controls("Plano").Text = "") Then
            Dim fin As New Financeira.Parcelas
            ' Define a data de partida do pagto baseado na Compra + antecedencia comercial
            Dim aData As Date = fin.ForaTempo(CDate(Me.Controls("comprovanteDT").Text), Me.Controls("Skip").Text)
            ' Ajusta dia de pagamento
            aData = fin.DiaPrimeira(aData, Me.Controls("UnidadePP").Text, CInt(Me.Controls("ParcelaP").Text))

            ' Selecionar dia de Pagamento da Semana
            Select Case True
                ' Select Case True takes only the first rule that holds. A set DiaSemana therefore
                ' wins over DiasRes. With the default weekday numbering (Sunday = 1), a Wednesday
                ' and DiaSemana 6 move the date two days to Friday.
                Case Not (Me.Controls("DiaSemana").Text = "")
                    Do While Not (DatePart(DateInterval.Weekday, aData) = CInt(Me.Controls("DiaSemana").Text))
                        aData = DateAdd(DateInterval.Day, 1, aData)
                    Loop  'DiaSemana
                Case Not (Me.Controls("DiasRes").Text = "")
                    ' Commas wrap both the list and the day number, so day 1 does not match 11.
                    ' With DiasRes "10,11", day 10 moves to 12.
                    Dim compareValue As String = "," & Me.Controls("DiasRes").Text & ","
                    While compareValue.IndexOf("," & aData.Day & ",") > -1
                        aData = DateAdd(DateInterval.Day, 1, aData)
                    End While 'DiasRes
                Case Else 'Default
            End Select ' Not (Me.Controls("DiaSemana").Text = "")

            Dim nFTFDS As Integer = OForm.XETag.Text(Me.Controls("FDS"))
            Dim bJust As Boolean
            If Not (nFTFDS = 0) Then
                aData = fin.FinalSemana(aData, nFTFDS)
            End If

            'Filtra Feriado
            Dim tb_Feriados As DataTable = New DataTable

            ' Processa na List apenas um Feriado copletamente indesejado
            Dim Sqlcmd As String
            ' Loads up to seven holiday days on or after the candidate date from the company
            ' calendar. Dia is the primary key, so Rows.Find can look a date up directly.
            Sqlcmd = String.Format("Select Top 7 Dia from FeriadoItem Where CalendarioNr={0} And Dia>='{1:yyyyMMdd}'",
                                   CDec(Me.Controls("CalendarioNr").Text),
                                   aData)


            Using SQLdta As New SqlClient.SqlDataAdapter(Sqlcmd, ETL.Global.SQLConnect)
                SQLdta.Fill(tb_Feriados)
            End Using 'SQLdta

            tb_Feriados.PrimaryKey = New DataColumn() {tb_Feriados.Columns("Dia")} 'Defina o PK de acordo com suas necessidades

            bJust = False
            Dim myRow As DataRow
            ' Moves forward one day at a time while the date is a loaded holiday.
            Do
                'Procure por um Dia
                With tb_Feriados
                    myRow = .Rows.Find(aData)

                End With ' tb_Feriados.Rows

                If myRow Is Nothing Then
                    Exit Do
                End If 'myRow Is Nothing

                aData = DateAdd(DateInterval.Day, 1, aData)
                bJust = True

            Loop ' Until myRow Is Nothing

            ' When a holiday moved the date, the weekend rule is applied again, since the new day
            ' may fall on a weekend.
            If Not (nFTFDS = 0) And True = bJust Then
                aData = fin.FinalSemana(aData, nFTFDS)
            End If

            Me.Controls("DTPrimeira").Text = aData
        Else
            Me.Controls("DTPrimeira").Text = ""
        End If 'Not (Me.Controls("ComprovanteDT").Text = "") And Not (Me.Controls("Plano").Text = "") Then

    End Sub
    ''' <summary>
    ''' Computes compound interest on the amount financed. For example, note 1000, down payment 200,
    ''' 2% and 3 periods: 800 × 1.02³ = 848.9664, rounded to 848.97. This gives a fee of 48.97 and,
    ''' with no retained tax, 1048.97 to receive. Fields that do not parse count as zero.
    ''' </summary>
    Private Sub CalcTaxaDoc()
        '--- calcular taxa e o valor
        Dim nVezes As Integer = 0
        Dim nJuros As Decimal = 0
        Dim nVLNota As Decimal = 0
        Dim nEntrada As Decimal = 0
        Dim nVLInicial As Decimal = 0
        Dim nVLCalc As Decimal = 0
        Dim nVLRetencao As Decimal = 0

        Integer.TryParse(Controls("Ocorrencias").Text.ToString, nVezes)
        Double.TryParse(Controls("Juros").Text.ToString, nJuros)
        Double.TryParse(Controls("ComprovanteVl").Text.ToString, nVLNota)
        Double.TryParse(Controls("VLEntrada").Text.ToString, nEntrada)
        Double.TryParse(Controls("TributoRetido").Text.ToString, nVLRetencao)

        nVLInicial = Math.Round(nVLNota - nEntrada, 2)
        ' Rounding uses two places with midpoints away from zero, so the fee shown matches the
        ' total to the cent.
        nVLCalc = Decimal.Round(CDec(nVLInicial * (CDec(1) + (nJuros / 100)) ^ nVezes), 2, MidpointRounding.AwayFromZero)

        Controls("VLTaxa").Text = FormatNumber(nVLCalc - nVLInicial, SDec.Total, , TriState.False, )
        ' The amount to receive starts from the full note value, not the value less the down
        ' payment. The fee is added and the retained tax is subtracted.
        Controls("VLReceber").Text = FormatNumber(nVLNota + (nVLCalc - nVLInicial) - nVLRetencao, SDec.Total, , TriState.False, )

    End Sub
#End Region
End Class
