' Cancels the document selected in the GestaoNF grid, either a purchase entry or a sales invoice,
' and records the cancellation in SQL Server. AddCancelar reads the reason and deadline from the
' cancel panel and picks a path: CancelaEntrada for entries, CancelaSefaz for electronic invoices
' (sent as an ACBr cancellation event before any database change), or CancelaNF for non-electronic
' ones. Each path runs its updates in one SqlTransaction on the shared SQLConnect, commits only
' when every step touched rows, and returns a (check, message) pair. All paths read the grid's
' current row, so the selection must not change during the call.
Imports System.Data.SqlClient
Imports ACBrLib.Core.DFe
Imports ACBrLib.NFe
Imports AGEDeclares
Imports MeGrid
Imports AGENFe
Imports ETL.[Global]

Partial Public Class GestaoNF
    Inherits Form

    ''' <summary>
    ''' Returns True only when the chosen cancellation path succeeded. On success it hides and
    ''' clears the cancel panel and reruns the search so the grid reflects the new status.
    ''' </summary>
    Private Function AddCancelar(sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim Res As (check As Boolean, message As String) = (False, "")
        ' The sign of this deadline value picks the stored status later in CancelaTables and
        ' CancelaCompra: 0 or more gives Retorno.Cancelado, and a negative value such as -1 gives
        ' Retorno.Cancelado_Fora_Prazo.
        Dim PrazoCancelar As Decimal = sender.Parent.Controls("PrazoCancelar").Text
        Dim Justificativa As String = sender.Parent.Controls("Motivo").Text
        ' Each non-overlapping pair of spaces becomes one space, so four spaces shrink to two, and
        ' CR-LF pairs are removed entirely before trimming and the length test.
        Justificativa = Justificativa.Replace("  ", " ").Replace(vbCrLf, "")
        Justificativa = Justificativa.TrimStart(" ").TrimEnd(" ")
        ' The 18-character minimum is checked after cleanup, so a reason padded with spaces or
        ' line breaks can still be rejected.
        If Justificativa.Length < 18 Then
            Res.message = "Justificativa de Cancelamento deve ter pelo menos 18 caracteres."
        Else
            ' A zero movement number means the header holds a purchase entry. Any other value is a
            ' sales document, split by the row's EhNfe flag.
            Dim MovimentoNr As Integer = OForm.XETag.Text(Me.Controls("Header").Controls("MovimentoNr"))
            If MovimentoNr = 0 Then
                Res = CancelaEntrada(Justificativa, PrazoCancelar)
            Else
                If FGrade.CurrentRow.Cells("EhNfe").Value = 1 Then
                    ' When there is no connection, Res keeps (False, ""), so no message box
                    ' appears and the function returns False.
                    If DBSQL.Funcs.CheckConnect() Then
                        Res = CancelaSefaz(Justificativa, FGrade.CurrentRow, OForm.XETag.Attribute(sender.Parent, "insert"), PrazoCancelar)
                    End If
                Else
                    Res = CancelaNF(Justificativa, PrazoCancelar)
                End If
            End If
        End If
        Cursor.Current = Cursors.Default
        ' Messages are shown for both success and failure; for an electronic invoice the success
        ' text is the authority's reply.
        If Res.message <> "" Then
            MessageBox.Show(Res.message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        If Res.check Then
            dgHeader.Focus()
            Dim EditPnl As Panel = Me.Controls("Result").Controls("NFeCancelar")
            EditPnl.Visible = False
            OForm.Controls.ClearControls(EditPnl.Controls.OfType(Of TextBox))
            GetPesquisa(Me.Controls("Dialog").Controls("cmdPesquisar"))
        End If
        Return Res.check
    End Function
    ''' <summary>
    ''' Cancels a purchase entry in three ordered steps sharing one transaction: the purchase order,
    ''' then payables, then stock. Each step runs only if the previous one succeeded, and any
    ''' failure rolls back all of them.
    ''' </summary>
    Private Function CancelaEntrada(Justifica As String, Tempo As Decimal) As (check As Boolean, message As String)
        Dim Res As (check As Boolean, message As String) = (False, "")
        Using Transacao As SqlTransaction = SQLConnect.BeginTransaction
            Res = CancelaCompra(Transacao, Justifica, Tempo)
            If Res.check Then
                Res = CancelaPagar(Transacao)
                ' Stock is reversed only for entries with GeraEstoque = 1 and a positive
                ' OcorrenciaNr. Otherwise the payables result alone decides the commit.
                If Res.check And CInt(FGrade.CurrentRow.Cells("GeraEstoque").Value) = 1 And CInt(FGrade.CurrentRow.Cells("OcorrenciaNr").Value) > 0 Then
                    Res = CancelaEstoque(Transacao)
                End If
            End If
            If Res.check Then
                Transacao.Commit()
            Else
                Transacao.Rollback()
            End If
        End Using
        Return Res
    End Function
    ''' <summary>
    ''' Marks a non-electronic sale as cancelled, deletes its contract plan link if present, and
    ''' reverses the financial records when the row generates an invoice. Res.affected is carried
    ''' from step to step, and its final value decides commit or rollback.
    ''' </summary>
    Private Function CancelaNF(Justifica As String, Tempo As Decimal) As (check As Boolean, message As String)
        Dim Comand As String = ""
        Dim Res As (affected As Integer, message As String) = (0, "")
        Dim SqlUpdates As String() = CancelaTables(Tempo)
        Using Transacao As SqlTransaction = SQLConnect.BeginTransaction
            ' Statement 0 from CancelaTables needs @ComprovanteSerie bound here; the series values
            ' are sent as parameters rather than built into the SQL text.
            Using SqlUpdate As New SqlCommand With {.CommandText = SqlUpdates(0), .Connection = SQLConnect, .Transaction = Transacao}
                Try
                    SqlUpdate.Parameters.AddWithValue("@ComprovanteSerie", Convert.ToString(FGrade.CurrentRow.Cells("ComprovanteSerie").Value))
                    Res.affected = SqlUpdate.ExecuteNonQuery
                    If Res.affected > 0 Then
                        Using SqlUpdate1 As New SqlCommand With {.CommandText = SqlUpdates(1), .Connection = SQLConnect, .Transaction = Transacao}
                            SqlUpdate1.Parameters.AddWithValue("@ContratoSerie", Convert.ToString(FGrade.CurrentRow.Cells("ContratoSerie").Value))
                            SqlUpdate1.Parameters.AddWithValue("@SeriePedido", Convert.ToString(FGrade.CurrentRow.Cells("Serie").Value))
                            ' With no linked contract (ContratoNr 0) the delete is skipped and
                            ' Res.affected still holds the PedidoVenda count, so the check below
                            ' passes.
                            If FGrade.CurrentRow.Cells("ContratoNr").Value > 0 Then Res.affected = SqlUpdate1.ExecuteNonQuery
                            ' When a contract is linked, its delete must remove at least one row or the
                            ' whole cancellation is rolled back.
                            If Res.affected = 0 Then
                                Res.message = "Não foi possível Atualizar Contrato."
                            Else
                                If FGrade.CurrentRow.Cells("GeraFatura").Value = 1 Then
                                    ' ReverteFinanceiro's affected count replaces the running one,
                                    ' so a reversal that touches no rows rolls back the whole
                                    ' cancellation.
                                    Res = ReverteFinanceiro(Transacao, FGrade.CurrentRow, ".rv.")
                                End If
                            End If
                        End Using
                    Else
                        Res.message = "Não foi possível Atualizar Pedido de Venda."
                    End If
                    If Res.affected = 0 Then
                        Transacao.Rollback()
                    Else
                        Transacao.Commit()
                    End If
                Catch ex As Exception
                    ' No explicit rollback happens here; disposing an uncommitted SqlTransaction
                    ' at the end of the Using block rolls it back.
                    Res.message = ex.Message
                    Res.affected = 0
                End Try
            End Using
        End Using
        Return (Res.affected > 0, Res.message)
    End Function
    Private Function CancelaTables(Tempo As Decimal) As String()
        Dim Comprovante As Integer = IIf(Tempo >= 0, Retorno.Cancelado, Retorno.Cancelado_Fora_Prazo)
        Dim row As DataGridViewRow = FGrade.CurrentRow
        ' Numeric keys are embedded through Aplicacao.DBNumber, while the series string is a
        ' parameter. The timestamp is written in the yyyyMMdd HH:mm:ss text form.
        Dim SqlUpdate As String = "Update PedidoVenda Set ComprovanteStatus=" & Comprovante & ",UserCancel=" & EPC.UserNr & ",CanceladoEm='" & Now.ToString("yyyyMMdd HH:mm:ss") & "' Where PVendaNr=" & Aplicacao.DBNumber(Me.Controls("Header").Controls("PVendaNr").Text) & " And ComprovanteSerie=@ComprovanteSerie" & " And ComprovanteNr=" & Aplicacao.DBNumber(row.Cells("ComprovanteNr").Value) & " And ComprovanteTP=" & Aplicacao.DBNumber(row.Cells("ComprovanteTP").Value)
        Dim SqlUpdate1 As String = "Delete from Contratovplan Where serie=@ContratoSerie" & " And ContratoNr=" & Aplicacao.DBNumber(row.Cells("ContratoNr").Value) & " And SeriePedido=@SeriePedido And PedidoNr=" & Aplicacao.DBNumber(row.Cells("PedidoNr").Value)
        Return {SqlUpdate, SqlUpdate1}
    End Function
    ''' <summary>
    ''' Sends a cancellation event for the row's electronic invoice, then records the event and
    ''' cancels the sale locally. The database is touched only after the event itself comes back
    ''' with status 135 or 155. If configuration fails (Check False), it returns (False, "") without
    ''' contacting the service.
    ''' </summary>
    Private Function CancelaSefaz(Justifica As String, row As DataGridViewRow, insert As String, Tempo As Decimal) As (check As Boolean, message As String)
        Dim Check As Boolean
        Dim ACBrNFe As ACBrNFe = NFeConfig(Check)
        If Not Check Then Return (False, "")
        Dim Res As (affected As Integer, message As String) = (0, "")
        SetUSer()
        Dim MovimentoNr As Integer = Me.Controls("Header").Controls("MovimentoNr").Text
        ' The event time is rebuilt from the short date and short time strings with ":00"
        ' appended, so seconds are dropped. It is then formatted with the local UTC offset (zzz)
        ' as the event requires.
        Dim dhEvento As String = CDate(Now.ToShortDateString & " " & Now.ToShortTimeString & ":00").ToString("yyyy-MM-ddTHH:mm:sszzz")
        With row
            Dim Evento As New ACBrLib.NFe.EventoCancelamento With {
                    .dhEvento = dhEvento,
                    .xJust = Justifica,
                    .chNFe = row.Cells("ComprovanteChave").FormattedValue,
                    .nProt = row.Cells("ComprovanteProtocolo").FormattedValue,
                    .tpEvento = TipoEventoNFe.teCancelamento,
                    .nSeqEvento = 1,
                    .cOrgao = 35,
                    .CNPJ = dtEmpresa.Rows(0)("CNPJCPF")}
            ACBrNFe.CarregarEvento(Evento)
            Try
                Dim retorno As EventoResposta = ACBrNFe.EnviarEvento(1)
                ' Any lot status other than 128 skips all database work and returns the service's
                ' reason with check False.
                Select Case retorno.CStat
                    Case 128
                        ' Retorno de Lote de Eventos: 128 - Lote de Evento Processado
                        Dim eventoRet As EventoItemResposta = retorno.Items(0)
                        Res.message = eventoRet.XMotivo
                        ' An event status other than 135 or 155 falls to the empty Case Else.
                        ' Res.affected stays 0, so the caller gets False with the event's XMotivo
                        ' as the message.
                        Select Case True
                            Case eventoRet.CStat = 135 Or eventoRet.CStat = 155
                                Dim SqlInsert As String = "Insert Into NFEventos(PVendaNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr,ComprovanteProtocolo,Evento,ComprovanteTEmissao,Lote,Data,Hora,ComprovanteCStatus,Texto,XML,Cadastrado,UserCad) Values(@PVendaNr,@ComprovanteTP,@ComprovanteSerie,@ComprovanteNr,@ComprovanteProtocolo,@Evento,@ComprovanteTEmissao,@Lote,@Data,@Hora,@ComprovanteCStatus,@Texto,@XML,@Cadastrado,@UserCad)"
                                Dim collection As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert", {insert})
                                Dim ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls("Dialog").Controls.OfType(Of TextBox), "insert", False, {"u-"})
                                ' Parameters from the dialog text boxes are gathered first, and
                                ' the event fields are appended after them to fill the NFEventos
                                ' insert.
                                Dim Params As List(Of SqlParameter) = New List(Of SqlParameter)() : DBSQL.Funcs.CtrlsParameters(ctrls, Params, False)
                                ' The underlying DataRow is read for GeraFatura below, rather than
                                ' the grid cell.
                                Dim RowDataDic As DataRow = DirectCast(row.DataBoundItem, DataRowView).Row
                                Params.Add(New SqlParameter("@PVendaNr", Aplicacao.DBNumber(.Cells("PVendaNr").Value)))
                                Params.Add(New SqlParameter("@ComprovanteTP", .Cells("ComprovanteTP").Value))
                                Params.Add(New SqlParameter("@ComprovanteSerie", .Cells("ComprovanteSerie").Value))
                                Params.Add(New SqlParameter("@ComprovanteNr", Aplicacao.DBNumber(.Cells("ComprovanteNr").Value)))
                                Params.Add(New SqlParameter("@ComprovanteProtocolo", eventoRet.nProt))
                                Params.Add(New SqlParameter("@Evento", Evento.tpEvento.ToString))
                                Params.Add(New SqlParameter("@ComprovanteTEmissao", 1))
                                Params.Add(New SqlParameter("@Lote", eventoRet.nSeqEvento))
                                Params.Add(New SqlParameter("@Data", CDate(Evento.dhEvento.ToShortDateString)))
                                ' The stored hour is the short time with the colon removed, so
                                ' 14:37 becomes the integer 1437.
                                Params.Add(New SqlParameter("@Hora", CInt(Evento.dhEvento.ToShortTimeString.Replace(":", ""))))
                                Params.Add(New SqlParameter("@ComprovanteCStatus", eventoRet.CStat))
                                Params.Add(New SqlParameter("@Texto", Evento.xJust))
                                Params.Add(New SqlParameter("@XML", eventoRet.XML))
                                Dim SqlUpdates As String() = CancelaTables(Tempo)
                                ' The event insert, sale update, contract delete, return reset and
                                ' financial reversal all share this transaction. Because the event
                                ' is already registered with the authority at this point, a local
                                ' failure leaves only the message to report it.
                                Using Transacao As SqlTransaction = SQLConnect.BeginTransaction
                                    Using CmdInsert As New SqlCommand With {.CommandText = SqlInsert, .Connection = SQLConnect, .Transaction = Transacao}
                                        Try
                                            CmdInsert.Parameters.AddRange(Params.ToArray)
                                            Res.affected = CmdInsert.ExecuteNonQuery
                                        Catch ex As Exception
                                            Res.message = ex.Message
                                        End Try
                                    End Using
                                    ' This early return bypasses the Close and Dispose at the end
                                    ' of the method, so the component is released here as well.
                                    If Res.affected = 0 Then
                                        Transacao.Rollback()
                                        ACBrNFe.Close()
                                        ACBrNFe.Dispose()
                                        Return (False, "Não foi possível Inserir Evento Cancelamento.")
                                    Else
                                        Res.message = eventoRet.XMotivo
                                        Using SqlUpdate As New SqlCommand With {.CommandText = SqlUpdates(0), .Connection = SQLConnect, .Transaction = Transacao}
                                            Try
                                                SqlUpdate.Parameters.AddWithValue("@ComprovanteSerie", Convert.ToString(FGrade.CurrentRow.Cells("ComprovanteSerie").Value))
                                                Res.affected = SqlUpdate.ExecuteNonQuery
                                                If Res.affected = 0 Then
                                                    Transacao.Rollback()
                                                    Res.message = "Não foi possível Atualizar Pedido de Venda."
                                                Else
                                                    ' As in CancelaNF, without a contract the
                                                    ' PedidoVenda row count carries forward and
                                                    ' satisfies the next check.
                                                    If row.Cells("ContratoNr").Value > 0 Then
                                                        Using SqlUpdate1 As New SqlCommand With {.CommandText = SqlUpdates(1), .Connection = SQLConnect, .Transaction = Transacao}
                                                            SqlUpdate1.Parameters.AddWithValue("@ContratoSerie", Convert.ToString(FGrade.CurrentRow.Cells("ContratoSerie").Value))
                                                            SqlUpdate1.Parameters.AddWithValue("@SeriePedido", Convert.ToString(FGrade.CurrentRow.Cells("Serie").Value))
                                                            Res.affected = SqlUpdate1.ExecuteNonQuery
                                                            If Res.affected = 0 Then
                                                                Res.message = "Não foi possível Atualizar Contrato."
                                                            End If
                                                        End Using
                                                    End If
                                                    If Res.affected > 0 Then
                                                        ' Movement number 2 also clears the NFE fields and
                                                        ' resets ComprovanteStatus to -1 on the PedidoVenda
                                                        ' row matching the NFEChave cell. Its financial
                                                        ' reversal uses the ".rvr." tag instead of ".rv.".
                                                        If MovimentoNr = 2 Then
                                                            Dim SqlUpdate12 As String = "UPDate PedidoVenda Set ComprovanteStatus=-1,NFESerie=NULL,NFENr=NULL,NFEMotivo=NULL,NFEChave=NULL Where PVendaNr=" & Aplicacao.DBNumber(.Cells("PVendaNr").Value) & " And ComprovanteChave=@NFEChave"
                                                            Using CmdUpdate12 As New SqlCommand With {.CommandText = SqlUpdate12, .Connection = SQLConnect, .Transaction = Transacao}
                                                                CmdUpdate12.Parameters.AddWithValue("@NFEChave", Convert.ToString(.Cells("NFEChave").Value))
                                                                Res.affected = CmdUpdate12.ExecuteNonQuery
                                                                If Res.affected = 0 Then
                                                                    Res.message = "Não foi possível Atualizar Retorno Pedido de Venda."
                                                                Else
                                                                    If RowDataDic.Item("GeraFatura") = 1 Then
                                                                        ' The reversal's result becomes Res, so its affected
                                                                        ' count alone decides the commit below.
                                                                        Res = ReverteFinanceiro(Transacao, row, ".rvr.")
                                                                    End If
                                                                End If
                                                            End Using
                                                        Else
                                                            If RowDataDic.Item("GeraFatura") = 1 Then
                                                                Res = ReverteFinanceiro(Transacao, row, ".rv.")
                                                            End If
                                                        End If
                                                        If Res.affected > 0 Then
                                                            Transacao.Commit()
                                                            ' The message is reset to the authority's reason
                                                            ' because ReverteFinanceiro may have replaced it.
                                                            Res.message = eventoRet.XMotivo
                                                        Else
                                                            Transacao.Rollback()
                                                        End If
                                                    Else
                                                        Transacao.Rollback()
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                Res.message = ex.Message
                                                Res.affected = 0
                                            End Try
                                        End Using
                                    End If
                                End Using
                            Case Else
                        End Select
                    Case Else
                        Res.message = retorno.XMotivo
                End Select
            Catch ex As Exception
                Res.message = ex.Message
                Res.affected = 0
            End Try
            ACBrNFe.Close()
            ACBrNFe.Dispose()
        End With
        ' Success is reported only when the last step in the chain touched at least one row.
        Return (Res.affected > 0, Res.message)
    End Function
    ''' <summary>
    ''' Marks the selected purchase order as cancelled inside the caller's transaction. Status comes
    ''' from the deadline sign, and the notes become "Cancelado: " followed by the reason. An X is
    ''' appended to the series, so series 1 becomes 1X. Returns False with a message when no row
    ''' matches or the command throws.
    ''' </summary>
    Private Function CancelaCompra(Trans As SqlTransaction, Justifica As String, Tempo As Decimal) As (check As Boolean, message As String)
        Dim SqlUpdate As String
        Dim Afetados As Integer = 0
        Dim result As String = ""
        Dim Comprovante As Integer = IIf(Tempo >= 0, Retorno.Cancelado, Retorno.Cancelado_Fora_Prazo)
        With FGrade.CurrentRow
            ' Keys are taken from EditedFormattedValue, so they reflect any pending edit in the
            ' grid cells.
            SqlUpdate = "Update PedidoCompra Set ComprovanteStatus=" & Comprovante & ",notas=concat('Cancelado: ',@Justifica),comprovanteserie=concat(comprovanteserie,'X')" & ",UserCancel=" & EPC.UserNr & ",CanceladoEm='" & Now.ToString("yyyyMMdd HH:mm:ss") & "' Where PVendaNr=" & Aplicacao.DBNumber(.Cells("PVendaNr").EditedFormattedValue) & " And PedidoNr=" & Aplicacao.DBNumber(.Cells("PedidoNr").EditedFormattedValue) & " And Serie=@Serie"
            Using CmdUpdate As New SqlCommand With {.CommandText = SqlUpdate, .Connection = SQLConnect, .Transaction = Trans}
                Try
                    CmdUpdate.Parameters.AddWithValue("@Justifica", Justifica)
                    CmdUpdate.Parameters.AddWithValue("@Serie", Convert.ToString(.Cells("Serie").EditedFormattedValue))
                    Afetados = CmdUpdate.ExecuteNonQuery
                    If Afetados = 0 Then result = "Não foi possível atualizar Pedido de Compra."
                Catch ex As Exception
                    result = ex.Message
                    Afetados = 0
                End Try
            End Using
        End With
        Return (Afetados > 0, result)
    End Function
    ''' <summary>
    ''' Cancels the entry's payable and appends X to its series, but only when none of its PGTitulos
    ''' installments has RecebidoEm set. One paid installment makes the update touch no rows, and
    ''' that failure rolls back the whole entry cancellation.
    ''' </summary>
    Private Function CancelaPagar(Trans As SqlTransaction) As (check As Boolean, message As String)
        Dim SqlUpdate As String
        Dim Afetados As Integer = 0
        Dim result As String = ""
        With FGrade.CurrentRow
            ' Only rows that generate an invoice and have a positive PagarNr have a payable to
            ' cancel.
            If .Cells("GeraFatura").Value = 1 And .Cells("PagarNr").Value > 0 Then
                SqlUpdate = "UPDate Pagar Set Cancelado=1" & ",comprovanteserie=concat(comprovanteserie,'X')" & ",UserAlt=" & Aplicacao.DBNumber(EPC.UserNr) & ",Atualizado='" & Now.ToString("yyyyMMdd HH:mm:ss") & "' Where PagarNr=" & Aplicacao.DBNumber(.Cells("PagarNr").Value) & " And (select COUNT(Parcela) Pago from PGTitulos PGT where PGT.PagarNr=" & Aplicacao.DBNumber(.Cells("PagarNr").Value) & " and not PGT.RecebidoEm is null)=0"
                Using CmdUpdate As New SqlCommand With {.CommandText = SqlUpdate, .Connection = SQLConnect, .Transaction = Trans}
                    Try
                        Afetados = CmdUpdate.ExecuteNonQuery
                        If Afetados = 0 Then result = "Não foi possível atualizar Contas a Pagar."
                    Catch ex As Exception
                        result = ex.Message
                        Afetados = 0
                    End Try
                End Using
            Else
                ' With no payable involved, a count of 1 is forced so the step reports success and
                ' CancelaEntrada continues.
                Afetados = 1
            End If
        End With
        Return (Afetados > 0, result)
    End Function
End Class
