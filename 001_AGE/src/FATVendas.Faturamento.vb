' Bills the sales orders loaded in dtPedido, either by sending them to SEFAZ as one NF-e batch
' through ACNFe or by marking them approved directly in the database. FaturaClick picks the path
' from the EhNFe flag, then re-enables the relevant controls. Both paths end each order in
' UPFiscalPedido, which writes the fiscal fields to PedidoVenda and, for approved statuses, stores
' the XML and updates the items. After a successful save, DesdobraParcelas or DeleteReceber
' adjusts receivables. ACNFe's XML list is assumed to be in the same order as the dtPedido rows
' and the SEFAZ response items.
Imports System.IO
Imports ACBrLib.Core.DFe
Imports OForm
Imports DBSQL
Imports ETL
Imports AGEDeclares

Partial Public Class FATVendas
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' GrvXML decides whether UPFiscalPedido inserts the compressed XML into PedidoVXML and what it
    ''' writes to XMLInBD.
    ''' </summary>
    Private parametros As (DivCNPJ As Boolean, GrvXML As Boolean)
    'Tabelas
    Private Sub FGrade_RowEnter(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' Header clicks and an empty order table have no row to load into the editing controls.
        If e.RowIndex < 0 Then Exit Sub
        If dtPedido.Rows.Count = 0 Then Exit Sub
        ' Grid editing is allowed only once both the bill and DANFE buttons are disabled.
        If Controls("cmdFaturar").Enabled = True Then Exit Sub
        If Controls("cmdDanfe").Enabled = True Then Exit Sub

        Dim Row As DataRow = dg.Rows(e.RowIndex).DataBoundItem.Row
        DROfControls(CtrlsGrade, Row)
        ' Orders with a positive Romaneio or Transporte "9" are shown but locked, and the edit
        ' button is disabled as well.
        Dim bEhOS = UserDec(Row("Romaneio").ToString) > 0 Or Row("Transporte").ToString = "9"
        For Each Ctl In CtrlsGrade
            Ctl.Enabled = Not bEhOS
        Next
        Controls("cmdEditar").Enabled = Not bEhOS
        ' The fiscal message control follows the validate button's enabled state.
        Controls("msgfiscal").Enabled = Controls("cmdValidar").Enabled

    End Sub
    ''' <summary>
    ''' Rebuilds the ACNFe list so it holds only the notes whose order row ended as Faturado or
    ''' Faturado_Fora_Prazo, relying on list position i matching dtPedido row i.
    ''' </summary>
    Private Sub CarregaNFeAprovadas()
        Dim qtde = dtPedido.Rows.Count - 1
        Dim XML As New List(Of String)
        ' Every XML is copied out first, because ObterXml reads from the list that LimparLista
        ' empties next.
        For i = 0 To qtde
            XML.Add(ACNFe.ObterXml(i))
        Next
        ACNFe.LimparLista()
        For i = 0 To qtde
            If dtPedido.Rows(i)("ComprovanteStatus") = Retorno.Faturado Or
                dtPedido.Rows(i)("ComprovanteStatus") = Retorno.Faturado_Fora_Prazo Then
                ACNFe.CarregarXML(XML(i))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs the billing path chosen by the first dtComprovante row, then re-enables controls and
    ''' moves focus; it returns True whatever the outcome.
    ''' </summary>
    Private Function FaturaClick(ByVal sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        sender.Enabled = False
        'Cria-se o arquivo para transmissao foco da NFE
        Dim bErrAut = False
        Dim ColParams As String()
        With dtComprovante
            If .Rows(0)("EhNFe") = 1 Then
                bErrAut = NFeFatura()
                ' When NFeFatura returns True the button stays disabled and the approved XMLs are
                ' reloaded. When it returns False the button is enabled again and the ACNFe list
                ' is cleared.
                sender.Enabled = bErrAut = False
                ColParams = {"bo", "afat."}
                If bErrAut Then CarregaNFeAprovadas() Else ACNFe.LimparLista()
            Else
                NFFatura()
                ColParams = {"bo"}
            End If
        End With
        ' Controls matched by "relation" with these parameters are re-enabled; the NF-e path adds
        ' "afat." to the set.
        Dim ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, ColParams)
        For Each Ctrl In ctrls
            Ctrl.Enabled = True
        Next
        ' Find the control with the lowest TabIndex
        Dim firstControl As Control = Me.Controls.OfType(Of Galdenix.Button).
                        OrderBy(Function(C) C.TabIndex).
                        Where(Function(C) C.Enabled AndAlso C IsNot sender).
                        FirstOrDefault()
        ' Focus goes to the enabled Galdenix button with the lowest TabIndex, excluding the button
        ' that started billing.
        sender.GoFocus = firstControl.Handle
        CType(Me.Controls("dgDados"), MeGrid.Grid).Columns("MsgStatus").Visible = True
        Cursor.Current = Cursors.Default
        FaturaClick = True
    End Function
    'Fatura para BD
    Private Sub NFFatura()
        If CheckConnect() = False Then Exit Sub
        Controls("cmdFaturar").Enabled = False
        Controls("cmdPDANFE").Enabled = False
        For Each dtRow As DataRow In dtPedido.Rows
            dtRow("ComprovanteRecibo") = ""
            dtRow("ComprovanteProtocolo") = Now.ToShortDateString + " " + Now.ToShortTimeString
            dtRow("ComprovanteStatus") = Retorno.Faturado
            dtRow("ComprovanteStatusX") = "Aprovado"
            dtRow("MSGStatus") = "Aprovado"

            Dim UPFPOK = UPFiscalPedido(dtRow, "")
            If UPFPOK Then
                ' Because Not binds looser than =, this reads "MovimentoNr is not 2 and GeraFatura
                ' is 1". MovimentoNr 2 instead removes receivables.
                If Not dtRow("MovimentoNr") = 2 And dtRow("GeraFatura") = 1 Then
                    DesdobraParcelas(dtRow)
                ElseIf dtRow("MovimentoNr") = 2 Then
                    DeleteReceber(dtRow)
                End If
                Controls("cmdEtiqueta").Enabled = True
            Else
                ' If the database update failed, the row's in-memory edits are undone so the grid
                ' matches the database.
                dtRow.RejectChanges()
            End If
        Next
    End Sub
    'Fatura NFe
    Private Function NFeFatura() As Boolean
        Dim LastNFeNr As String, mError As String
        'Cria-se o arquivo para transmissao foco da NFE
        'Status de lote
        If Not CheckConnect() Then Return False
        If Not SEFAZStatus() Then Return False
        'Lote NFe
        Using trans As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            ' The next NFELote counter is taken inside its own transaction. A non-numeric result
            ' is an error text, which is shown to the user, and the counter change is rolled back.
            LastNFeNr = Contadores(Controls("PVendaNr").Text, "NFELote", 0, 1, trans)
            If IsNumeric(LastNFeNr) Then trans.Commit() Else trans.Rollback()
        End Using
        If Not IsNumeric(LastNFeNr) Then
            MessageBox.Show(LastNFeNr, "Contadores", MessageBoxButtons.OK)
            Return False
        End If
        'Envio da PNFe
        Dim Result As New EnvioRetornoResposta
        Try
            Result = ACNFe.Enviar(LastNFeNr, False, False, True)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Falha Comunicação SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End Try

        ' A missing response or return is treated as done, with no rows updated.
        If Result Is Nothing Then Return True
        If Result.Retorno Is Nothing Then Return True
        'Verifica se Aprovada
        If Result.Retorno.CStat = 104 Or Result.Retorno.CStat = 105 Then
            Dim NFEAprov As String = Result.Envio.NRec
            Dim NFeNrX As String
            Dim IndexNFe As Integer = 0
            For Each resp In Result.Retorno.Items
                ' Converting through Int32 drops leading zeros, so the nine key digits of the
                ' number compare numerically with ComprovanteNr.
                NFeNrX = Convert.ToInt32(resp.chDFe.Substring(25, 9))
                Dim rows = dtPedido.AsEnumerable.Where(Function(row) CInt(row("ComprovanteNr")) = NFeNrX)
                ' The first dtPedido row whose ComprovanteNr equals that number receives the
                ' receipt, protocol and status.
                Dim NFEUpdate As DataRow = rows.Select(Function(row) row).FirstOrDefault
                NFEUpdate("ComprovanteRecibo") = NFEAprov
                NFEUpdate("ComprovanteProtocolo") = resp.nProt
                NFEUpdate("ComprovanteStatus") = resp.cStat
                NFEUpdate("ComprovanteStatusX") = RetornaStatus(resp.cStat, resp.xMotivo)
                NFEUpdate("MsgStatus") = resp.xMotivo

                ' The XML is taken by response position, so Retorno.Items must follow the order in
                ' which notes were loaded.
                Dim UPFPOK = UPFiscalPedido(NFEUpdate, ACNFe.ObterXml(IndexNFe))
                ' Receivables change only for cStat 100 and only after the order was saved.
                If UPFPOK And resp.cStat = 100 Then
                    If Not NFEUpdate("MovimentoNr") = 2 And NFEUpdate("GeraFatura").ToString = "1" Then
                        DesdobraParcelas(NFEUpdate)
                    ElseIf NFEUpdate("MovimentoNr") = 2 Then
                        DeleteReceber(NFEUpdate)
                    End If
                End If
                'Insert NFEvento
                InsNFEvento(NFEUpdate, "000001", LastNFeNr)
                IndexNFe += 1
            Next
        Else
            mError = "Não ocorreu nenhum retorno da SEFAZ."
            For Each dtRow As DataRow In dtPedido.Rows
                dtRow("ComprovanteStatus") = Retorno.Em_Processamento
                ' The order is stored as Em_Processamento, and its status text is built from 105
                ' with the fixed message.
                dtRow("ComprovanteStatusX") = RetornaStatus(105, mError)
                dtRow("MsgStatus") = mError
                Dim UPFPOK = UPFiscalPedido(dtRow, "")
                'Insert NFEvento
                InsNFEvento(dtRow, "000001", LastNFeNr)
            Next
        End If
        NFeFatura = True
    End Function
    ''' <summary>
    ''' Codes 100, 105, 110 and 150 keep their value. Any other code is passed to VDTBSefazmsg and
    ''' replaced by 0.
    ''' </summary>
    Private Function RetornaStatus(ByVal cStat As Integer, ByVal Motivo As String) As String
        Select Case cStat
            Case 100, 105, 110, 150
            Case Else
                AGEDFe.VDTBSefazmsg(cStat.ToString, Motivo, 1)
                cStat = 0
        End Select
        ' The integer is parsed as a Retorno value and its member name returned with spaces, so a
        ' code mapped to Faturado_Fora_Prazo gives "Faturado Fora Prazo".
        Return [Enum].Parse(GetType(Retorno), cStat).ToString.Replace("_", " ")
    End Function
    ''' <summary>
    ''' Writes one order's fiscal data to PedidoVenda in a transaction and returns False only if
    ''' that write fails. XML storage, file replication and item updates that fail are only logged.
    ''' </summary>
    Private Function UPFiscalPedido(ByVal row As DataRow, ByVal xml As String) As Boolean
        ' The column sets are built once, on the first call. They keep only the dtPedido and
        ' DTItens columns that also exist in PedidoVenda and PedidoVItem, read from queries used
        ' just for their schema.
        If TBPedido.Columns.Count = 0 Then
            Dim dtPC = New DataTable
            Using dadPC = New SqlClient.SqlDataAdapter("Select * From PedidoVenda Where Serie='-1' And PedidoNr=0", SQLConnect)
                dadPC.Fill(dtPC)
            End Using
            Dim dtPIC = New DataTable
            Using dadPIC = New SqlClient.SqlDataAdapter("Select * From PedidoVItem Where Serie='-1' And PedidoNr=0", SQLConnect)
                dadPIC.Fill(dtPIC)
            End Using

            For Each colsource As DataColumn In dtPedido.Columns
                If dtPC.Columns(colsource.ColumnName) Is Nothing Then Continue For
                Dim newColumn As New DataColumn With {
                    .ColumnName = colsource.ColumnName,
                    .DataType = colsource.DataType,
                    .AllowDBNull = colsource.AllowDBNull
                }
                TBPedido.Columns.Add(newColumn)
            Next
            For Each colsource As DataColumn In DTItens.Columns
                If dtPIC.Columns(colsource.ColumnName) Is Nothing Then Continue For
                Dim newColumn As New DataColumn With {
                    .ColumnName = colsource.ColumnName,
                    .DataType = colsource.DataType,
                    .AllowDBNull = colsource.AllowDBNull
                }
                TBItens.Columns.Add(newColumn)
            Next
            dtPC.Dispose()
            dtPIC.Dispose()
        End If
        ' The status is formatted to three digits, so 5 becomes "005". If CreateInStatus does not
        ' contain it, the status becomes Rejeitado.
        If CreateInStatus().Contains(String.Format("{0:000}", CDec(row("ComprovanteStatus")))) = False Then
            row("ComprovanteStatus") = Retorno.Rejeitado
        End If
        row("vFiscal") = row("ValorNF")
        'TP Emissão
        row("ComprovanteTEmissao") = 1
        row("ComprovanteDT") = CDate(Controls("NFEmissao").Text)
        row("ComprovanteHEmissao") = Controls("NFHora").Text.Replace(":", "")
        row("ComprovanteSaida") = CDate(Controls("NFSaida").Text)
        row("ComprovanteHSaida") = Controls("NFHoraSaida").Text.Replace(":", "")
        row("DIFALDestino") = clsPerson.DIFALDestino

        row("UserAlt") = EPC.UserNr
        row("Atualizado") = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        'Faturamento
        row("UserFat") = EPC.UserNr
        row("FaturadoEm") = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        ' CInt(True) is -1, so Abs turns the flag into 1, and False into 0.
        row("XMLInBD") = Math.Abs(CInt((parametros.GrvXML)))
        Dim Update As String = "UPDate PedidoVenda Set "
        Dim listParameter = New List(Of SqlClient.SqlParameter)
        For Each TbCol As DataColumn In TBPedido.Columns
            listParameter.Add(New SqlClient.SqlParameter("@" + TbCol.ColumnName, row(TbCol.ColumnName)))
            Update += TbCol.ColumnName + "=@" + TbCol.ColumnName + ","
        Next
        ' The WHERE clause reuses the @Serie and @PedidoNr parameters from the SET list, so both
        ' columns must be among the copied ones.
        Update = Update.TrimEnd(",") + " Where Serie=@Serie And PedidoNr=@PedidoNr"
        Dim dd = (rc:=0, msg:="", log:="")
        Using trans As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            Try
                Using updCmd As New SqlClient.SqlCommand With {
                .CommandText = Update,
                .Connection = SQLConnect,
                .Transaction = trans
            }
                    updCmd.Parameters.AddRange(listParameter.ToArray())
                    dd.rc = updCmd.ExecuteNonQuery()
                    ' Zero affected rows means the order was not found. This raises DataException,
                    ' whose message is kept without logging.
                    If dd.rc = 0 Then
                        Throw New AGEClass.DataException(String.Format("Não foi possível atualizar Pedido {0}-{1}", row("Serie"), row("PedidoNr")))
                    End If
                End Using
                trans.Commit()
            Catch de As AGEClass.DataException
                trans.Rollback()
                dd.rc = 0
                dd.msg = de.Message
            Catch ex As Exception
                trans.Rollback()
                dd.rc = 0
                dd.msg = String.Format("Não foi atualizar Pedido {0}-{1}", row("Serie"), row("PedidoNr"))
                dd.log = ex.Message
            End Try
        End Using
        ' Only unexpected exceptions carry a log text, so only they are written to the log with
        ' the SQL.
        If dd.log <> "" Then AGESaveLog("FAtVendas-UPFiscalPedido", $"{dd.msg}{vbCr}{dd.log}", Update)
        ' Se possue Xml na tabela, grv Xml NF-e
        Dim vStatus As New List(Of String) From {
            String.Format("{0:000}", 100),
            String.Format("{0:000}", 150),
            String.Format("{0:000}", 110)
        }
        Dim res As String = String.Join(",", vStatus)
        ' Ok is True only for statuses 100, 150 and 110. It gates XML storage, replication and
        ' item updates.
        Dim Ok = res.Contains(String.Format("{0:000}", row("ComprovanteStatus")))
        If parametros.GrvXML And Ok Then
            Dim UpdXML As String = "Insert Into PedidoVXML (Serie,PedidoNr,ComprovanteXML,Cadastrado,UserCad) Values(@Serie,@PedidoNr,@ComprovanteXML,@Cadastrado,@UserCad)"
            ' The XML insert runs outside the order transaction, and its failure does not change
            ' the return value.
            Try
                Using updCmd As New SqlClient.SqlCommand With {.CommandText = UpdXML, .Connection = SQLConnect}
                    updCmd.Parameters.AddWithValue("@Serie", row("Serie"))
                    updCmd.Parameters.AddWithValue("@PedidoNr", row("PedidoNr"))
                    updCmd.Parameters.AddWithValue("@ComprovanteXML", AGECompress.StringCompressor.CompressString(xml))
                    updCmd.Parameters.AddWithValue("@Cadastrado", CDate(Now.ToString("dd/MM/yyyy HH:mm:ss.fff")))
                    updCmd.Parameters.AddWithValue("@UserCad", keyUserNr)
                    Dim rcXML = updCmd.ExecuteNonQuery()
                    If rcXML = 0 Then
                        Throw New Exception(String.Format("Não inserido XML Pedido {0}-{1}", row("Serie"), row("PedidoNr")))
                    End If
                End Using
            Catch ex As Exception
                AGESaveLog("FATVendas-UPPedidoFiscal", ex.Message, xml)
            End Try
        End If
        'Grava XML para transferência
        If Not row("NFeReplicate") = "" And Ok Then
            If HasWritePermission(row("NFeReplicate").ToString) Then
                ' The trailing backslash is trimmed, so the folder works with or without one. The
                ' file is named after ComprovanteChave.
                Dim sFile = String.Format("{0}\{1}-NFe.xml", row("NFEReplicate").ToString.TrimEnd("\"), row("ComprovanteChave"))
                File.WriteAllText(sFile, xml)
            End If
        End If
        If dd.rc = 0 Then Return False
        ' Orders that are not approved are saved, but their items are left untouched.
        If Ok = False Then Return True
        Dim DRItens As DataRow() = DTItens.Select("Serie='" & row("Serie") & "' And PedidoNr=" & DBNumber(row("PedidoNr")))
        Dim UpdItens As String = "UPDate PedidoVItem Set "
        For Each TbCol As DataColumn In TBItens.Columns
            UpdItens += TbCol.ColumnName + "=@" + TbCol.ColumnName + ","
        Next
        UpdItens = UpdItens.TrimEnd(",") + " Where Serie=@Serie And PedidoNr=@PedidoNr And Item=@Item"
        Try
            Using updCmd As New SqlClient.SqlCommand With {.CommandText = UpdItens, .Connection = SQLConnect}
                ' One command is reused for every item, so its parameters are cleared after each
                ' run. The first failing item stops the rest, and the error is logged.
                For Each DRI In DRItens
                    For Each n In {"Comissao", "Comissaog", "Comissaop"}
                        If DTItens.Columns.Contains(n) = False Then Continue For
                        ' Null commission values are sent as "0".
                        If IsDBNull(DRI(n)) Then DRI(n) = "0"
                    Next
                    Dim listParamItens As New List(Of SqlClient.SqlParameter)
                    For Each TbCol As DataColumn In TBItens.Columns
                        listParamItens.Add(New SqlClient.SqlParameter("@" + TbCol.ColumnName, DRI(TbCol.ColumnName)))
                    Next
                    updCmd.Parameters.AddRange(listParamItens.ToArray())
                    dd.rc = updCmd.ExecuteNonQuery()
                    updCmd.Parameters.Clear()
                    If dd.rc = 0 Then
                        Throw New Exception(String.Format("Não atualizado Pedido/Item {0}-{1}:{2}", row("Serie"), row("PedidoNr"), DRI("Item")))
                    End If
                    ' Items flagged SuspenderFat also mark their product as suspended for this
                    ' PVendaNr.
                    If DRI("SuspenderFat") Then
                        Dim SpendUpd As String = "Update ProdutoEmpresa Set Suspenso=1 Where PVendaNr=@PVendaNr And ProdutoNr=@ProdutoNr"
                        Using updCmd1 As New SqlClient.SqlCommand With {.CommandText = SpendUpd, .Connection = SQLConnect}
                            updCmd1.Parameters.AddWithValue("@PVendaNr", row("PVendaNr"))
                            updCmd1.Parameters.AddWithValue("@ProdutoNr", DRI("ProdutoNr"))
                            dd.rc = updCmd1.ExecuteNonQuery()
                            If dd.rc = 0 Then
                                Throw New Exception(String.Format("Não atualizado produto suspenso {0}-{1}:{2}", row("Serie"), row("PedidoNr"), DRI("Item")))
                            End If
                        End Using
                    End If
                Next
            End Using
        Catch ex As Exception
            AGESaveLog("FATVendas-UPPedidoFiscal-Itens", ex.Message, "")
        End Try
        Return True
    End Function
End Class
