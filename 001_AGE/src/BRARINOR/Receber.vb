' A Windows form for receivable documents, written as handlers that take a TextBox and its
' XElement settings and return False to reject the input. posComprovanteNr loads the document's
' installments into FGrade from a query named in cmdComercial's Tag, recalculates them and sets
' the highlight, cancellation label and plan-change button from grid contents and the dtTeclado
' row; posxComprovanteNr undoes that state. DeleteForm cancels the receivable in a transaction
' unless a sales order is linked to it, then may send alert e-mails. ContarOperacao reads a
' counter inside a caller's transaction and reports failures in its returned tuple.
Imports AGE
Imports System.Data.SqlClient
Imports BRARINOR.BRARINORTables
Imports BRARINOR.BRARINORForms
Imports ETL.[Global]

Namespace Global.BRARINOR
Partial Public Class Receber
    Inherits System.Windows.Forms.Form

#Region "Class/Sub Level"
    ''' <summary>
    ''' First grid row that posComprovanteNr fills; query rows are written from here downward.
    ''' </summary>
    Dim nRowItens As Integer
    Dim clsGetTable As GetTables
    Dim clsForm As BRARINORForms.BRARINORForm
    Dim clsCtrls As BRARINORForms.FormControls
    Dim clsValue As BRARINORValue
    ''' <summary>
    ''' Shows the cancellation date and user on lbCancelado.
    ''' </summary>
    Dim TTipForm As ToolTip

    Friend WithEvents FGrade As System.Windows.Forms.DataGridView
    Friend WithEvents cmdComercial As BRARINOR.BRARINORForms.BRARINORButton
    Friend WithEvents cmdTrocaPlano As BRARINOR.BRARINORForms.BRARINORButton
    Friend WithEvents cmdGerar As BRARINORForms.BRARINORButton
    Friend WithEvents lbCancelado As System.Windows.Forms.Label
    Friend WithEvents lbTitulosRef As System.Windows.Forms.Label
#End Region
#Region "Form Functions"
    ''' <summary>
    ''' Order matters: taxes are recalculated and the grid is rebuilt before rows are written, and
    ''' Gerar stays disabled afterwards. Returns False, leaving the grid empty, when no query text
    ''' is configured.
    ''' </summary>
    Private Function posComprovanteNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim bResult As Boolean = True
        CalcTaxaDoc()
        InitGradeRows(302)
        cmdGerar.Enabled = False
        ' cmdComercial.Tag must hold XML with get and getcodigo attributes, or Parse throws.
        Dim cmd As XElement = XElement.Parse(cmdComercial.Tag)
        Dim sqlq() As String = clsGetTable.GetFormQuery(Name, _
                                                        cmd.@get, _
                                                        cmd.@getcodigo)
        If sqlq(0) = "" Then Return Not bResult
        ' The query text sqlq(0) is resolved against the form's controls, using sqlq(1), before it
        ' runs.
        Dim sql As String = clsValue.ReplaceCtrlString(Controls, sqlq(0), sqlq(1), 1, ":") 'Sub preenche grade
        Dim dtcomprovante As DataTable = clsGetTable.DTReturn(sql, Nothing, SQLConnect, False, False,
                                                                   bResult)
        ' bResult goes to DTReturn as its last argument and is checked again here, so a failed
        ' read stops before the grid is touched.
        If bResult = False Then Return bResult
        ' One grid row per returned DataRow; FGrade.Rows(nrow) throws if the grid has fewer rows
        ' than nRowItens plus the result count.
        Dim nrow As Integer = nRowItens
        For Each r As DataRow In dtcomprovante.Rows
            DTRowTodGrow(r, FGrade.Rows(nrow))
            RecalLinha(FGrade.Rows(nrow))
            nrow = nrow + 1
        Next
        ' Totals are summed only after every row has been recalculated.
        SumRowsCols()
        clsCtrls.DGVActiveCell(FGrade, 0, "Parcela")  'Seta no Inicio a partir da linha informada
        clsCtrls.EnabledControls(clsForm.SelectControls(Controls, "PVendaNr", "cmdGerar", "notify", "9"), False)
        'Habilita Trocaplano se não houver recebimento
        Dim linhas = From rw As DataGridViewRow In FGrade.Rows
                     Where Not (rw.Cells("Parcela").FormattedValue = "") AndAlso
                         (Not (rw.Cells("Recebidoem").FormattedValue = "") Or
                         CDec(rw.Cells("Abatimento").FormattedValue) > 0)
                     Select rw
        ' Plan change is allowed only when no row with a Parcela has a Recebidoem date or an
        ' Abatimento above zero. Rows with blank Parcela are skipped, and AndAlso keeps their
        ' Abatimento from being converted. Example: parcel 1 unpaid with 0 abatement and parcel 2
        ' paid gives False.
        cmdTrocaPlano.Enabled = linhas.FirstOrDefault Is Nothing

        ' Without a Cancelado column the label is hidden and plan change is blocked. Value 1 shows
        ' the label and also blocks it. Any other value matches no Case and keeps the state set
        ' above.
        If dtTeclado.Columns("Cancelado") IsNot Nothing Then
            Select Case dtTeclado.Rows(0)("Cancelado")
                Case 0
                    Controls("lbCancelado").Visible = False
                    TTipForm.SetToolTip(Controls("lbCancelado"), "")
                Case 1
                    Controls("lbCancelado").Visible = True
                    TTipForm.SetToolTip(Controls("lbCancelado"), "Documento Cancelado em " &
                                        dtTeclado.Rows(0)("Atualizado") & " por " &
                                        dtTeclado.Rows(0)("UsuarioAlt"))
                    cmdTrocaPlano.Enabled = False
            End Select
        Else
            Controls("lbCancelado").Visible = False
            cmdTrocaPlano.Enabled = False
        End If
        ' The recurrence date column is visible only while Recorrente is checked.
        FGrade.Columns("DTRecorrencia").Visible = IIf(CType(Controls("Recorrente"), CheckBox).Checked, True, False)
        ' Needs at least one row in dtTeclado, even when the Cancelado column is absent.
        Controls("lbTitulosRef").Visible = (dtTeclado.Rows(0)("Comprovante") = "Acordo")
        PaintDestque()
        Return bResult
    End Function
    ''' <summary>
    ''' Rejects the order number when no default bank account is loaded, and clears the controls
    ''' that share elem's relation.
    ''' </summary>
    Private Function posPvendaNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim bResult As Boolean = True
        If Controls("BancoContaNr").Text = "" Then
            MessageBox.Show("Necessário informar banco padrão de recebimento no cadastro de empresa.", _
            "Receber", MessageBoxButtons.OK, MessageBoxIcon.Information)
            clsCtrls.ClearCtrls(clsForm.SelectCtrls(Controls, "relation", elem.@relation))
            Return Not bResult
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' Rows whose AcordoNr shows "-1" get the rowdestaque colour from the AcordoNr header Tag and a
    ''' tooltip saying they are not in the total. The Tag is parsed only when such rows exist.
    ''' </summary>
    Private Sub PaintDestque()
        With FGrade
            Dim linhas = From Element In .Rows.OfType(Of DataGridViewRow)().ToList
                         Where Element.Cells("AcordoNr").FormattedValue = "-1"
            If linhas.Count > 0 Then
                Dim xe As XElement
                xe = XElement.Parse(.Columns("AcordoNr").HeaderCell.Tag)
                ' The tooltip goes on the leftmost visible scrolling column as of this call.
                Dim idx As Integer = .FirstDisplayedScrollingColumnIndex
                For Each elem As DataGridViewRow In linhas
                    elem.Cells(idx).ToolTipText = "Não faz parte do Total."
                    elem.DefaultCellStyle.BackColor = ColorTranslator.FromHtml(xe.@rowdestaque)
                Next
            End If
        End With
    End Sub
    ''' <summary>
    ''' Resets the form after the document number changes: it clears notify controls and accounts,
    ''' rebuilds the grid and drops dtTeclado.
    ''' </summary>
    Private Function posxComprovanteNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim bResult As Boolean = True
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Controls, "notify", elem.@relation))
        ResetContas()
        InitGradeRows(302)
        dtTeclado = Nothing
        Return bResult
    End Function
    ''' <summary>
    ''' Always rejects the input and sets focusnfound to the sender's name in elem.
    ''' </summary>
    Private Function PosAcordoNr(ByVal sender As TextBox, ByVal elem As XElement) As Boolean
        Dim bResult As Boolean = False
        MessageBox.Show("Comprovante existente.", "Receber-Acordo", MessageBoxButtons.OK, MessageBoxIcon.None)
        elem.@focusnfound = sender.Name
        Return bResult
    End Function
    ''' <summary>
    ''' Empty text passes. A value above the current row's Valor is rejected; equality passes.
    ''' Example: Valor 100,00 with 150 is rejected, with 100 it is accepted.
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
    ''' Empty text passes; otherwise the date must lie between the row's Emissao and today,
    ''' inclusive.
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
                ' Comparing with the short date ignores the time of day, so today's date is
                ' accepted.
                Case CDate(Ctrl.Text) > CDate(Now.ToShortDateString)
                    MessageBox.Show("Data do abatimento deve ser menor igual a.: " + Now.ToShortDateString,
                                "Receber-Abatimentos", MessageBoxButtons.OK, MessageBoxIcon.None)
                    bResult = False
            End Select

        End With
        Return bResult
    End Function
    ''' <summary>
    ''' Empty text passes. The emission date must be filled, and the first installment may equal it
    ''' but not come before it.
    ''' </summary>
    Private Function PosDTPrimeira(ByVal Ctrl As TextBox, ByVal elem As XElement) As Boolean
        Dim bResult As Boolean = True
        Select Case True
            Case Ctrl.Text = ""
            Case Controls("ComprovanteDT").Text = ""
                MessageBox.Show("Necessário informar data de emissão.", "Receber", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return Not bResult
            Case CDate(Ctrl.Text) < CDate(Controls("ComprovanteDT").Text)
                MessageBox.Show("Data da primeira parcela não pode ser menor do que emissão do documento.",
                                "Receber", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return Not bResult
        End Select
        Return bResult
    End Function
    ''' <summary>
    ''' Always returns False. Does nothing for a document already cancelled, and refuses when a
    ''' sales order is linked.
    ''' </summary>
    Private Function DeleteForm() As Boolean
        Dim bResult As Boolean = False
        Dim strEmails As String = ""
        If Val(Controls("cancelado").Text) = 1 Then Return bResult
        ' Quotes are doubled in the text fields and ComprovanteTP goes through Val. The order's
        ' numeric ComprovanteNr is converted to varchar to match the receivable's.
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
        ' A Nothing result is treated as no linked order, so cancellation may go ahead.
        If dtPedido Is Nothing Then
            If MsgBox("Deseja realmente cancelar o recebimento?", vbYesNo + vbQuestion, "Receber") = vbYes Then
                ' The UPDATE changes a row only while at least one RCTitulos title of this
                ' receivable has no recebidoem. A fully received document affects zero rows and
                ' goes to rollback.
                sSql = String.Format("UPDate Receber Set Cancelado=1,{0} Where ReceberNr={1}" & vbCrLf & _
                                     " And (Select Count(*) from RCTitulos where ReceberNr={2} and recebidoem is null)>0", StringAudit(2),
                                     DBNumber(Controls("ReceberNr").Text),
                                     DBNumber(Controls("ReceberNr").Text))
                Using Trans As SqlTransaction = SQLConnect.BeginTransaction
                    Dim nEfetivadas As Integer = moInsertSql(sSql,
                                                             Trans, Nothing)
                    If nEfetivadas > 0 Then
                        Trans.Commit()
                        MessageBox.Show("Recebimento cancelado com sucesso!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' Alert addresses are read only after commit, so a mail problem cannot
                        ' undo the cancellation.
                        strEmails = EXECSQL("select email from alerta where processonr=2 and pvendanr=" & DBNumber(Controls("PvendaNr").Text), Nothing, "")
                        If strEmails <> "" Then
                            'Send a Mail to e-mail
                            Infra.EmailAlerta("Contas a Receber", "Receber nº " + Controls("ReceberNr").Text,
                                                               "Cancelamento Contas a Receber",
                                                               Controls("PvendaNr").Text,
                                                               strEmails)
                        End If
                        ' Clears the form once the cancellation is saved.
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
            ' Releases the order lookup before reporting the block.
            dtPedido.Clear()
            dtPedido = Nothing
        End If
        ' Every path except the early return for cancelled documents returns focus to ReceberNr.
        Controls("ReceberNr").Focus()
        Return bResult
    End Function
    ''' <summary>
    ''' Returns (counter, user message, error detail). Item1 stays 0 on any failure, and exceptions
    ''' are caught rather than rethrown, so callers must check Item2.
    ''' </summary>
    Private Function ContarOperacao(ByVal Trans As SqlClient.SqlTransaction,
                                    ByVal Contador As String) As (Integer, String, String)
        Dim result As (Integer, String, String) = (0, "", "")
        Dim prms As New List(Of SqlClient.SqlParameter)
        Dim sParams As String
        ' Only the document name and the count flag of 1 carry data; the other inputs are zero.
        sParams = DBSQL.Funcs.CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"},
                                                {0, 0, Contador, 1, 0},
                                                prms)
        Try
            ' Runs on the shared connection inside the caller's transaction, so the count commits
            ' or rolls back with it.
            Using cmd As SqlCommand = New SqlCommand With {.CommandText = sParams, .Connection = SQLConnect, .Transaction = Trans}
                cmd.Parameters.AddRange(prms.ToArray)
                cmd.ExecuteNonQuery()
                ' The counter comes back through the @Contador parameter after execution.
                Dim ctdr As Object = cmd.Parameters("@Contador").Value
                If ctdr Is Nothing Then
                    result.Item2 = "Falha na contagem de Movimento Bancário."
                Else
                    ' The value is converted through Decimal first, so a returned 42.0 becomes 42.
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
End Class
End Namespace
