' Partial form code for a payable document: it reacts to field lookups, computes the interest fee
' and amount due, fills the installment grid and cancels a document inside a database transaction.
' The handlers take a TextBox and its XElement settings, return a Boolean pass/fail and select
' sibling controls by XML attributes such as "relation" and "notify". posComprovanteNr loads the
' document and needs dtTeclado to hold the looked-up row, while posxComprovanteNr clears the
' fields, the grid and dtTeclado. DeleteForm reads the document keys that are still shown in the
' form's controls.
Imports System.Data.SqlClient

Partial Public Class Pagar
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Only when this field is empty and CTTransacao has text, the values are copied from the
    ''' controls sharing CTTransacao's relation into those sharing this element's relation, pairing
    ''' them by position. It always returns True.
    ''' </summary>
    Private Function preContas(sender As TextBox, elem As XElement) As Boolean
        If sender.Text = "" And Controls("CTTransacao").Text <> "" Then
            Dim cpos = XElement.Parse(Controls("CTTransacao").Tag)
            Dim ctrlssource = clsForm.SelectCtrls(Controls, "relation", cpos.@relation)
            Dim ctrlstarget = clsForm.SelectCtrls(Controls, "relation", elem.@relation)
            ' The loop count comes from the source list, so the target selection is indexed in the
            ' same order and needs at least as many controls.
            For n As Integer = 0 To ctrlssource.Count - 1
                ctrlstarget(n).Text = ctrlssource(n).Text
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Compound interest is applied to the financed part (note minus down payment), and the result
    ''' goes into VLTaxa and VLReceber.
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

        ' A failed parse leaves the variable at zero. A blank Ocorrencias therefore makes the
        ' factor 1 and the fee 0.
        Integer.TryParse(Controls("Ocorrencias").Text.ToString, nVezes)
        Double.TryParse(Controls("Juros").Text.ToString, nJuros)
        Double.TryParse(Controls("ComprovanteVl").Text.ToString, nVLNota)
        Double.TryParse(Controls("VLEntrada").Text.ToString, nEntrada)
        Double.TryParse(Controls("TributoRetido").Text.ToString, nVLRetencao)

        nVLInicial = Math.Round(nVLNota - nEntrada, 2)
        ' Worked example: note 1000, down payment 200, interest 2, occurrences 3 gives 800 ×
        ' 1.02^3 = 848.9664, rounded away from zero to 848.97, so the fee is 48.97.
        nVLCalc = Decimal.Round(CDec(nVLInicial * (CDec(1) + (nJuros / 100)) ^ nVezes), 2, MidpointRounding.AwayFromZero)

        Controls("VLTaxa").Text = FormatNumber(nVLCalc - nVLInicial, SDec.Total, , TriState.False, )
        ' The amount due is built on the full note value and not on the financed part. With the
        ' example above and a withholding of 10, it is 1000 + 48.97 − 10 = 1038.97.
        Controls("VLReceber").Text = FormatNumber(nVLNota + (nVLCalc - nVLInicial) - nVLRetencao, SDec.Total, , TriState.False, )

    End Sub

    ''' <summary>
    ''' Clears every control whose relation is "Doc" and lets the input continue.
    ''' </summary>
    Private Function posColaboradorNr(sender As TextBox, elem As XElement) As Boolean
        Dim Ctrls = clsForm.SelectCtrls(Controls, "relation", "Doc")
        clsCtrls.ClearCtrls(Ctrls)
        Return True
    End Function
    ''' <summary>
    ''' Clears the same "Doc" controls as posColaboradorNr but returns False.
    ''' </summary>
    Private Function posxColaboradorNr(sender As TextBox, elem As XElement) As Boolean
        Dim vldMethode As Boolean = False
        Dim Ctrls = clsForm.SelectCtrls(Controls, "relation", "Doc")
        clsCtrls.ClearCtrls(Ctrls)
        Return vldMethode
    End Function
    ''' <summary>
    ''' Runs after a document lookup. It refreshes the fee fields, rebuilds the grid with the
    ''' installment rows from a form query, then sets the cancelled label and the plan-change button
    ''' from the loaded data.
    ''' </summary>
    Private Function posComprovanteNr(sender As TextBox, elem As XElement) As Boolean
        Dim vldMethode As Boolean = True
        CalcTaxaDoc()
        InitGradeRows(302)
        cmdGerar.Enabled = False
        ' Cancellation state comes from the first row of dtTeclado. If there is no Cancelado
        ' column or the value is null, the label is hidden and the plan change stays off.
        If Not dtTeclado.Columns("Cancelado") Is Nothing AndAlso Not IsDBNull(dtTeclado.Rows(0).Item("Cancelado")) Then
            Select Case dtTeclado.Rows(0).Item("Cancelado")
                Case 0
                    Me.Controls("lbCancelado").Visible = False
                    TTipForm.SetToolTip(Me.Controls("lbCancelado"), "")
                Case 1
                    Me.Controls("lbCancelado").Visible = True
                    TTipForm.SetToolTip(Me.Controls("lbCancelado"), "Documento Cancelado em " & dtTeclado.Rows(0).Item("Atualizado") & " por " & dtTeclado.Rows(0).Item("UsuarioAlt"))
                    cmdTrocaPlano.Enabled = False
            End Select
        Else
            Me.Controls("lbCancelado").Visible = False
            cmdTrocaPlano.Enabled = False
        End If
        Dim nAcertc As Decimal = 0

        ' The installment query is named by the get/getcodigo attributes in cmdComercial's Tag. An
        ' empty query text makes the handler return False.
        Dim cPropomovel = XElement.Parse(cmdComercial.Tag)
        Dim aSQL As String() = clsGetTable.GetFormQuery(Name, cPropomovel.@get, cPropomovel.@getcodigo)
        If aSQL(0) = "" Then
            posComprovanteNr = Not vldMethode
            Exit Function
        End If

        Dim sSQL As String
        sSQL = clsValue.ReplaceCtrlString(Controls, aSQL(0), aSQL(1), 1, ":")
        ' DTReturn reports failure through vldMethode, and the handler stops before touching the
        ' grid when that happens.
        Dim rowsreturn As DataTable = clsGetTable.DTReturn(sSQL, Nothing, ETL.[Global].SQLConnect, False, False, vldMethode)
        If vldMethode = False Then
            posComprovanteNr = vldMethode
            Exit Function
        End If

        ' Returned rows are written into the grid starting at nRowItens. Each row is recalculated
        ' before the totals are summed.
        Dim RowIns As Integer = nRowItens
        For Each itens As DataRow In rowsreturn.Rows
            Aplicacao.dtrowTodgrow(itens, FGrade.Rows(RowIns))
            RecalLinha(FGrade.Rows(RowIns))
            RowIns = RowIns + 1
        Next
        SumRowsCols()

        clsCtrls.DGVActiveCell(FGrade, 0, "Parcela")
        clsCtrls.EnabledControls(clsForm.SelectControls(Controls, "PVendaNr", "cmdGerar", "notify", "9"), False)

        Dim ItemAcordo As DataGridViewRow
        ' Selects installments that already have a received date or a positive abatement.
        Dim qItens As IEnumerable(Of DataGridViewRow) = From rw As DataGridViewRow In FGrade.Rows
                                                        Where
                                                            Not rw.Cells("Parcela").FormattedValue = "" AndAlso
                                                            (Not rw.Cells("Recebidoem").FormattedValue = "" Or CDec(rw.Cells("Abatimento").FormattedValue) > 0)

        ItemAcordo = qItens.FirstOrDefault
        ' A plan change is allowed only when no installment has been received or abated and the
        ' document is not cancelled.
        cmdTrocaPlano.Enabled = ItemAcordo Is Nothing And Not Me.Controls("lbCancelado").Visible
        FGrade.Columns("DTRecorrencia").Visible = IIf(DirectCast(Me.Controls("Recorrente"), Windows.Forms.CheckBox).Checked, True, False)
        PaintDestque()

        ' The referenced-titles label is shown only when the loaded Comprovante is "Acordo".
        Me.Controls("lbTitulosRef").Visible = dtTeclado.Rows(0).Item("Comprovante") = "Acordo"
        Return vldMethode
    End Function

    ''' <summary>
    ''' Refuses the entry and clears the related fields when the company has no default bank
    ''' account.
    ''' </summary>
    Private Function posPvendaNr(sender As TextBox, elem As XElement) As Boolean
        If Me.Controls("BancoContaNr").Text = "" Then
            MessageBox.Show("Necessário informar banco padrão de pagamento no cadastro de empresa.", "Pagar", MessageBoxButtons.OK, MessageBoxIcon.Information)
            clsCtrls.ClearCtrls(clsForm.SelectCtrls(Me.Controls, "relation", elem.@relation))
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Highlights grid rows whose AcordoNr shows "-1". Their background color is read from the
    ''' rowdestaque attribute of that column header's Tag.
    ''' </summary>
    Private Sub PaintDestque()

        Dim ItensDestaque = From R In FGrade.Rows.OfType(Of DataGridViewRow).ToList Where R.Cells("AcordoNr").FormattedValue = "-1"
        If ItensDestaque.Count > 0 Then
            Dim Attrib = XElement.Parse(FGrade.Columns("AcordoNr").HeaderCell.Tag)
            ' The tooltip goes on the cell in the first column visible after scrolling, so it sits
            ' at the row's visible left edge.
            Dim nColumn As Integer = FGrade.FirstDisplayedScrollingColumnIndex
            For Each boRow As DataGridViewRow In ItensDestaque
                boRow.Cells(nColumn).ToolTipText = "Não faz parte do Total."
                boRow.DefaultCellStyle.BackColor = Drawing.ColorTranslator.FromHtml(Attrib.@rowdestaque)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Undoes a loaded document: it clears the controls notified by this relation, resets the
    ''' accounts, rebuilds an empty grid and restores the current user number.
    ''' </summary>
    Private Function posxComprovanteNr(sender As TextBox, elem As XElement) As Boolean
        'Limpar demais campos e grid
        clsCtrls.ClearCtrls(clsForm.SelectCtrls(Controls, "notify", elem.@relation))
        ResetContas()
        InitGradeRows(302)
        ' Dropping dtTeclado keeps later handlers such as posComprovanteNr from seeing a stale
        ' cancellation state.
        dtTeclado = Nothing
        Controls("UsuarioNr").Text = EPC.UserNr
        Return True
    End Function

    ''' <summary>
    ''' Always rejects the entry with an "existing document" message, the same way PosAcordoNr does
    ''' for agreements.
    ''' </summary>
    Private Function PosComissao(sender As TextBox, elem As XElement) As Boolean
        Dim vldMethod As Boolean
        vldMethod = False
        MessageBox.Show("Comprovante existente.", "Pagar-Comissão", MessageBoxButtons.OK, MessageBoxIcon.None)
        elem.@focusnfound = sender.Name    'Atribuição para retorno ao tabindex
        Return vldMethod
    End Function

    Private Function PosAcordoNr(sender As TextBox, elem As XElement) As Boolean
        Dim vldMethod As Boolean
        vldMethod = False
        MessageBox.Show("Comprovante existente.", "Pagar-Acordo", MessageBoxButtons.OK, MessageBoxIcon.None)
        elem.@focusnfound = sender.Name    'Atribuição para retorno ao tabindex
        Return vldMethod
    End Function

    ''' <summary>
    ''' Select Case True takes the first case that is true. The empty case accepts a blank value and
    ''' also keeps CDec from running on it. An abatement equal to the installment Valor passes,
    ''' while 150.01 against 150.00 is rejected.
    ''' </summary>
    Private Function PosVLAbater(Ctrl As TextBox, elem As XElement) As Boolean
        'Atribuir tag como 'status'
        '==0-Nulo
        '==1-Padrao
        '==2-Efetivar
        '==3-Load
        PosVLAbater = True
        Select Case True
            Case Ctrl.Text = ""
            Case CDec(Ctrl.Text) > CDec(FGrade.CurrentRow.Cells("Valor").FormattedValue)
                MessageBox.Show("Valor do abatimento deve ser menor igual a " & FGrade.CurrentRow.Cells("Valor").FormattedValue, "Pagar-Abatimentos", MessageBoxButtons.OK, MessageBoxIcon.None)
                PosVLAbater = False
        End Select
    End Function

    ''' <summary>
    ''' Accepts a blank date. Otherwise the abatement date must fall between the current row's
    ''' Emissao and today, both ends included.
    ''' </summary>
    Private Function PosDTAbater(Ctrl As TextBox, elem As XElement) As Boolean
        'Atribuir tag como 'status'
        '==0-Nulo
        '==1-Padrao
        '==2-Efetivar
        '==3-Load
        PosDTAbater = True
        Select Case True
            Case Ctrl.Text = ""
            Case CDate(Ctrl.Text) < CDate(FGrade.CurrentRow.Cells("Emissao").FormattedValue)
                MessageBox.Show("Data do abatimento deve ser maior igual a " & FGrade.CurrentRow.Cells("Emissao").FormattedValue, "Pagar-Abatimentos", MessageBoxButtons.OK, MessageBoxIcon.None)
                PosDTAbater = False
            ' ToShortDateString drops the time, so the whole of today is still allowed.
            Case CDate(Ctrl.Text) > CDate(Now.ToShortDateString)
                MessageBox.Show("Data do abatimento deve ser menor igual a " & Now.ToShortDateString, "Pagar-Abatimentos", MessageBoxButtons.OK, MessageBoxIcon.None)
                PosDTAbater = False
        End Select
    End Function

    ''' <summary>
    ''' The first-installment date needs an issue date and may not come before it. A blank first
    ''' date is accepted without further checks.
    ''' </summary>
    Private Function PosDTPrimeira(Ctrl As TextBox, elem As XElement) As Boolean
        'Atribuir tag como 'status'
        '==0-Nulo
        '==1-Padrao
        '==2-Efetivar
        '==3-Load
        PosDTPrimeira = True
        Select Case True
            Case Ctrl.Text = ""
            Case Me.Controls("ComprovanteDT").Text = ""
                MessageBox.Show("Necessário informar data de emissão.", "Pagar", MessageBoxButtons.OK, MessageBoxIcon.Information)
                PosDTPrimeira = False
            Case CDate(Ctrl.Text) < CDate(Me.Controls("ComprovanteDT").Text)
                MessageBox.Show("Data da primeira parcela não pode ser menor do que emissão do documento.", "Pagar", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                PosDTPrimeira = False
        End Select
    End Function

    ''' <summary>
    ''' Cancels the document by setting Cancelado=1 and, for commission documents, releases the
    ''' linked receivable titles. All of this runs in one transaction. It returns True only when a
    ''' cancellation was committed.
    ''' </summary>
    Private Function DeleteForm() As Boolean
        Dim Return_Value As Boolean

        Return_Value = False
        Dim cQuestion As String = ""
        Dim CUsuario As String = ""
        ' An already cancelled document only shows the cancellation tooltip text again.
        If Me.Controls("lbCancelado").Visible Then
            MessageBox.Show(TTipForm.GetToolTip(Me.Controls("lbCancelado")), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Return_Value
        End If
        Dim sSQL As String
        ' Looks for a purchase order linked to this document by type, series and number. Quotes
        ' are doubled before the text is inserted.
        sSQL = "Select PC.Serie,PC.PedidoNr From Pagar PG " &
                "Inner Join PedidoCompra PC On PC.PVendaNr=PG.PVendaNr And PC.ComprovanteTP=PG.ComprovanteTP And PC.ComprovanteSerie=PG.ComprovanteSerie And convert(varchar,PC.ComprovanteNr)=PG.ComprovanteNr " &
                "Where PG.ComprovanteTP=" & Val(Me.Controls("ComprovanteTP").Text) & " And PG.ComprovanteSerie='" & Me.Controls("ComprovanteSerie").Text.Replace("'", "''") & "' And PG.ComprovanteNr='" & Me.Controls("ComprovanteNr").Text.Replace("'", "''") & "'"
        Dim dtFMSCPRA As DataTable = AUTIOSQL.RetDataTable(sSQL, Nothing, Nothing, 0, False, False)
        Dim nCancel As Integer = 0
        ' Cancellation goes ahead only when the lookup gives back no table. Otherwise the purchase
        ' order series and number are shown as the reason for the block.
        If dtFMSCPRA Is Nothing Then
            If Val(Me.Controls("TComissao").Text) = 0 Then
                cQuestion = "Deseja realmente cancelar o Documento?"
            Else
                cQuestion = "Documento gerado via apuração de comissão. Ao continuar, a apuração será revertida!" & vbCr & vbCr & "Deseja realmente cancelar o Documento?"
            End If
            If MsgBox(cQuestion, vbQuestion + vbYesNo, "Pagar") = vbYes Then
                Using sqlTrasaction As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction
                    ' The update matches only while at least one installment in PGTitulos has no
                    ' received date. A fully received document gives 0 rows, and the else branch
                    ' rolls back.
                    sSQL = String.Format("UPDate Pagar Set Cancelado=1,{0} Where PagarNr={1}" & vbCrLf _
                                                            & " And (Select Count(*) from PGTitulos where Pagarnr={2} and recebidoem is null)>0",
                        AUTIOSQL.StringAudit(2), Aplicacao.DBNumber(Me.Controls("PagarNr").Text), Aplicacao.DBNumber(Me.Controls("PagarNr").Text))
                    nCancel = DGCodes.moInsertSql(sSQL, sqlTrasaction, Nothing)
                    If nCancel > 0 Then
                        ' TComissao picks the RCTitulos link column to reset: 1 for
                        ' ComissaoPagarNr, 2 for ComissaoPagarNrG, 3 for ComissaoPagarNrP. If no
                        ' title is released, the cancellation is rolled back as well, which leaves
                        ' nCancel at 0.
                        Select Case Me.Controls("TComissao").Text
                            Case "1"
                                sSQL = "UPDate RCTitulos Set ComissaoPagarNr=0 Where ComissaoPagarNr=" & Aplicacao.DBNumber(Me.Controls("PagarNr").Text)
                                nCancel = DGCodes.moInsertSql(sSQL, sqlTrasaction, Nothing)
                                If nCancel > 0 Then
                                    sqlTrasaction.Commit()
                                    MessageBox.Show("Apuração de comissão revertida e Documento cancelado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Else
                                    sqlTrasaction.Rollback()
                                    MessageBox.Show("Não foi possível reverter apuração de comissão do vendedor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            Case "2"
                                sSQL = "UPDate RCTitulos Set ComissaoPagarNrG=0 Where ComissaoPagarNrG=" & Aplicacao.DBNumber(Me.Controls("PagarNr").Text)
                                nCancel = DGCodes.moInsertSql(sSQL, sqlTrasaction, Nothing)
                                If nCancel > 0 Then
                                    sqlTrasaction.Commit()
                                    MessageBox.Show("Apuração de comissão revertida e Documento cancelado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Else
                                    sqlTrasaction.Rollback()
                                    MessageBox.Show("Não foi possível reverter apuração de comissão do gerente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            Case "3"
                                sSQL = "UPDate RCTitulos Set ComissaoPagarNrP=0 Where ComissaoPagarNrP=" & Aplicacao.DBNumber(Me.Controls("PagarNr").Text)
                                nCancel = DGCodes.moInsertSql(sSQL, sqlTrasaction, Nothing)
                                If nCancel > 0 Then
                                    sqlTrasaction.Commit()
                                    MessageBox.Show("Apuração de comissão revertida e Documento cancelado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Else
                                    sqlTrasaction.Rollback()
                                    MessageBox.Show("Não foi possível reverter apuração de comissão do promotor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            ' Any other TComissao value, a blank one included, commits the
                            ' cancellation alone.
                            Case Else
                                sqlTrasaction.Commit()
                                MessageBox.Show("Documento cancelado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                'Enviar mensagem para alerta, se existir
                                CUsuario = AUTIOSQL.EXECSQL("select email from alerta where processonr=2 and pvendanr=" & Aplicacao.DBNumber(Me.Controls("PvendaNr").Text), Nothing, "")
                                If CUsuario <> "" Then
                                    Infra.EmailAlerta("Contas a Pagar", "Pagar nº " & Me.Controls("PagarNr").Text, "Cancelamento Contas a Pagar", Me.Controls("PvendaNr").Text, CUsuario)
                                End If
                        End Select
                    Else
                        sqlTrasaction.Rollback()
                        MessageBox.Show("Não foi possível cancelar Documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Using
            End If
        Else
            MsgBox("Documento gerado por Compras." & vbCr & "Pedido:  " & dtFMSCPRA.Rows(0).Item("Serie") & "  " & dtFMSCPRA.Rows(0).Item("PedidoNr"), vbInformation, "Cancelamento Bloqueado")
            dtFMSCPRA.Clear()
        End If
        ' After a committed cancellation the input is reset. A form opened as a dialog (non-zero
        ' Hwnd) also returns to its caller.
        If nCancel > 0 Then
            CancelInput(dialogForms.Hwnd = IntPtr.Zero)
            If Not dialogForms.Hwnd = IntPtr.Zero Then
                ReturnCaller()
            End If
        End If
        Return nCancel > 0

    End Function

End Class
