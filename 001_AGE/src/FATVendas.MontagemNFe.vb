' Builds electronic invoices (NF-e) for a batch of sales orders with the ACBrLib component and
' checks them before sending. InitACBrNFe must run first: it loads the XNFe mapping, creates or
' resets ACNFe, sets issuer, certificate and password, checks the service status and writes the
' emission timestamp into the dhEmi control. ValidaNFe then walks dtPedido and builds one
' NotaFiscal per order into the shared ACNotaFiscal, mapping columns through XEDRClass and the
' XNFe elements. The DET helpers fill the parts of that note that need logic. Each finished note
' is loaded into ACNFe, and the whole list is then checked against business rules, signed and
' validated.
Imports ACBrLib.Core.Config
Imports ACBrLib.Core
Imports ACBrLib.Core.DFe
Imports ACBrLib.Core.NFe
Imports ACBrLib.NFe
Imports System.Text
Imports System.Data.SqlClient
Imports ETL

Partial Public Class FATVendas
    Inherits System.Windows.Forms.Form

    Private Function InitACBrNFe() As ValueTuple(Of Boolean, Boolean)
        Dim a As Boolean = True
        ' Default result (False, False), so every early Exit Function reports failure.
        InitACBrNFe = New ValueTuple(Of Boolean, Boolean)(False, False)
        XNFe = DGCodes.OpenXElement("ACBrNFe")
        If XNFe Is Nothing Then
            MessageBox.Show("Dicionário NFe não encontrado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            DGCodes.AGESaveLog("FATVendas-InitACBRNfe", "Dicionário NFe não encontrado.", "")
            Exit Function
        End If
        ' Joins the date and hour:minute fields, adds ":00" seconds and reformats to ISO 8601 with
        ' the local offset (e.g. ...T14:30:00-03:00); CDate throws if either field is not a valid
        ' date or time.
        Dim fdtdoc As String = (CDate(Me.Controls("NFEmissao").Text & " " & Me.Controls("NFHora").Text & ":00")).ToString("yyyy-MM-ddTHH:mm:sszzz")
        If ACNFe Is Nothing Then
            ' "[Memory]" keeps the library configuration in memory instead of an ini file.
            ACNFe = New ACBrNFe("[Memory]", "")
        Else
            ' Reuses the existing instance by clearing its loaded notes; if clearing throws, the
            ' instance is closed, disposed and replaced by a fresh one.
            Try
                ACNFe.LimparLista()
            Catch
                ACNFe.Close()
                ACNFe.Dispose()
                ACNFe = New ACBrNFe("[Memory]", "")
            End Try
        End If
        ' Item1 is the success flag used by the callers; Item2 comes from Configuracao and is kept
        ' unchanged by the status check below.
        InitACBrNFe = AGENFe.Configuracao(ACNFe, dtEmpresa.Rows(0), CDate(fdtdoc), CInt(Me.Controls("NFeAmbiente").Text))
        If Not InitACBrNFe.Item1 Then
            ACNFe.LimparLista()
            ACNotaFiscal = Nothing
            Exit Function
        Else
            AGEForms.AGEForm.XEDRClass(ACNFe.Config.Emissor, dtEmpresa.Rows(0), XNFe.Element("Emissor"))
            ACNFe.Config.DFe.VerificarValidade = False
            ' A certificate stored in the company row is passed as base64 PFX data; otherwise the
            ' certificate is selected by the serial number of NFeCert.
            If Not IsDBNull(dtEmpresa.Rows(0)("CertDigital")) Then
                Dim bytes As Byte() = dtEmpresa.Rows(0)("CertDigital")
                Dim base64 As String = Convert.ToBase64String(bytes, 0, bytes.Length)
                ACNFe.Config.DFe.DadosPFX = base64
            Else
                ACNFe.Config.DFe.NumeroSerie = NFeCert.SerialNumber.ToString
            End If
            ' Mula.var is set before the PIN is decoded and cleared right after, so it only holds
            ' this value during the decode call.
            AGEDeclares.Mula.var = AGEDeclares.AGECOManus
            Owner.Controls("CallFunctions").Text = Me.Handle
            Dim P As String = AUTIOSQL.DeCodpwds(dtEmpresa.Rows(0)("NFePIN").ToString)
            ACNFe.Config.DFe.Senha = P
            P = ""
            AGEDeclares.Mula.var = ""
            ' Overwrites only the success flag with the service status result.
            InitACBrNFe.Item1 = SEFAZStatus()
            If InitACBrNFe.Item1 = False Then
                ACNFe.LimparLista()
                ACNotaFiscal = Nothing
                Exit Function
            End If
            ' ValidaNFe reads this control back as the emission time of every note in the batch.
            Me.Controls("dhEmi").Text = fdtdoc
        End If
    End Function

    ''' <summary>
    ''' Returns the limit minus the credit already used, e.g. limit 1000 with 350 used gives 650;
    ''' the result goes negative when usage exceeds the limit.
    ''' </summary>
    Private Function CalCreditoCli(ColaboradorNr As Integer, vLimite As Decimal) As Decimal
        CalCreditoCli = Nothing
        Dim vApontado As Decimal = Nothing
        Dim Recebimentos = AGE.Financeira.Credito.GetCliCredUtilizado(ColaboradorNr)
        vApontado = vLimite - Recebimentos
        Return vApontado
    End Function

    Private Function ValidaNFe() As Boolean
        Me.Cursor = Cursors.WaitCursor
        Dim nfc As Integer = 0
        Dim nV As Integer = 0
        dg.EnterLeave = False
        ' Controls whose values are copied into every order row before mapping.
        Dim ins_ctrl As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, New String() {"rw."})
        'Verificar Lote
        Dim sqlLote As New StringBuilder
        sqlLote.Append("Select PVI.Item,PL.nLote,PL.Qtde qLote,ET.dFab,ET.dVal,PVI.cAgreg")
        sqlLote.AppendLine(" from PedidoVItem PVI Inner Join PedidoLote PL on PL.Serie=PVI.Serie and PL.PedidoNr=PVI.PedidoNr and PL.Item=PVI.Item")
        sqlLote.AppendLine(" Outer Apply (select TOP 1 nlote,dfab,dval from Estoque ET where ET.ProdutoNr=PVI.ProdutoNr and ET.nLote=PL.nLote) ET")
        sqlLote.Append(" Where PVI.Serie=@Serie and PVI.PedidoNr=@PedidoNr Order By Item,nLote")
        Dim DvDRT As DataGridViewCell
        For Each DR As DataRow In dtPedido.Rows
            nV = dtPedido.Rows.IndexOf(DR)
            dg.Rows(nV).Cells("PedidoNr").Style.ForeColor = ColorCell
            dg.Rows(nV).Cells("PedidoNr").ToolTipText = ""
            ' Orders with a status above 1 are queried by access key first. Only a returned status
            ' of 217 falls through to building the note. A missing reply, any other status or an
            ' exception marks the row red and skips it.
            If DR("ComprovanteStatus") IsNot DBNull.Value AndAlso DR("ComprovanteStatus") > 1 Then
                Try
                    Dim ConsultarChave As New ACBrLib.NFe.ConsultaNFeResposta
                    ConsultarChave = Nothing
                    ConsultarChave = ACNFe.Consultar(DR("ComprovanteChave").ToString, True)
                    Select Case True
                        Case IsNothing(ConsultarChave)
                            dg.Rows(nV).Cells("PedidoNr").Style.ForeColor = Color.Red
                            dg.Rows(nV).Cells("Alerta").Value = True
                            DR("MSGStatus") = "Nenhuma resposta da SEFAZ."
                            Continue For
                        Case ConsultarChave.CStat = 217
                        Case Else
                            DR("ComprovanteStatus") = ConsultarChave.CStat
                            ' Parses the status code into the Retorno enum name and shows
                            ' underscores as spaces.
                            DR("ComprovanteStatusX") = [Enum].Parse(GetType(AGENFe.Retorno), ConsultarChave.CStat).ToString.Replace("_", " ")
                            DR("MSGStatus") = ConsultarChave.XMotivo
                            dg.Rows(nV).Cells("PedidoNr").Style.ForeColor = Color.Red
                            dg.Rows(nV).Cells("Alerta").Value = True
                            ' For statuses in this set, the new status is also written to
                            ' PedidoVenda. If no row matches Serie and PedidoNr, only the message
                            ' shows the failure.
                            If ConsultarChave.CStat = 100 Or ConsultarChave.CStat = 150 Or ConsultarChave.CStat = 101 Or ConsultarChave.CStat = 110 Then '100	Aprovado,150 Aprovada Fora de Prazo
                                Dim SqlUP = "UPDate PedidoVenda Set ComprovanteStatus=" & ConsultarChave.CStat & " Where Serie=@Serie And PedidoNr=@PedidoNr"
                                Using sqlc As New System.Data.SqlClient.SqlCommand
                                    sqlc.CommandText = SqlUP
                                    sqlc.Connection = SQLConnect
                                    sqlc.Parameters.Add(New SqlParameter("Serie", DR("Serie")))
                                    sqlc.Parameters.Add(New SqlParameter("PedidoNr", DR("PedidoNr")))
                                    Dim nlin As Integer = sqlc.ExecuteNonQuery
                                    If nlin = 0 Then
                                        DR("MSGStatus") = "Não foi possível Atualizar Status do Pedido."
                                    End If
                                End Using
                            End If
                            Continue For
                    End Select
                Catch ex As Exception
                    dg.Rows(nV).Cells("PedidoNr").Style.ForeColor = Color.Red
                    dg.Rows(nV).Cells("Alerta").Value = True
                    DR("MSGStatus") = ex.Message
                    Continue For
                End Try
            End If
            For Each ctrl As Control In ins_ctrl
                ' Copies each selected control's database value into the column named by its
                ' insert alias.
                DR(OForm.XETag.AliasIns(ctrl)) = OForm.XETag.DbValue(Me.Controls(ctrl.Name))
            Next

            ACNotaFiscal = New NotaFiscal
            AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Identificacao, DR, XNFe.Element("IDE"))
            DETIdentificacao(DR, CDate(Me.Controls("dhEmi").Text))
            AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Emitente, dtEmpresa.Rows(0), XNFe.Element("Emitente"))
            AGEForms.AGEForm.XEDRClass(ACNotaFiscal.InfIntermed, DR, XNFe.Element("Intermediario"))
            ' When MovimentoNr is 2, the recipient is the company itself, filled from the company
            ' row through the EDestinatario mapping.
            If Not (DR("MovimentoNr") = 2) Then
                AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Destinatario, DR, XNFe.Element("Destinatario"))
                DETDestinatario(DR)
            Else
                AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Destinatario, dtEmpresa.Rows(0), XNFe.Element("EDestinatario"))
                DETDestinatario(dtEmpresa.Rows(0))
            End If
            If DR("Destino") = 3 Then
                AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Exporta, DR, XNFe.Element("Exporta"))
            End If
            ' The delivery group is added only when the delivery street code or number differs
            ' from the order's ECodLog or ENumero.
            If Not (DR("CodLogc") = DR("ECodLog")) Or Not (DR("Numeroc") = DR("ENumero")) Then
                AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Entrega, DR, XNFe.Element("Entrega"))
            End If
            ' The Frete mapping is always applied. Carrier identity is then added only for an
            ' external carrier whose CNPJ/CPF differs from the company's.
            AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Transportador, DR, XNFe.Element("Frete"))
            If Not IsDBNull(DR("TransportadoraNr")) AndAlso Not DR("TRCNPJCPF") = dtEmpresa.Rows(0)("CNPJ") Then
                AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Transportador, DR, XNFe.Element("Transportador"))
                DETTransportador(DR)
            End If

            Dim Vol As New VolumeNFe
            AGEForms.AGEForm.XEDRClass(Vol, DR, XNFe.Element("Volume"))
            ACNotaFiscal.Volumes.Add(Vol)
            If Not IsDBNull(DR("RCodLog")) Then
                AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Retirada, DR, XNFe.Element("Retirada"))
            End If

            AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Compra, DR, XNFe.Element("Compra"))
            AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Fatura, DR, XNFe.Element("Fatura"))

            Dim ipg As New PagamentoNFe
            AGEForms.AGEForm.XEDRClass(ipg, DR, XNFe.Element("Pagamento"))
            ACNotaFiscal.Pagamentos.Add(ipg)


            ' Installments are generated only when GeraFatura and MovimentoNr are both 1.
            ' GerarParcelas fills dtTitulos, and each title becomes a duplicate numbered "001",
            ' "002", and so on.
            If Val(DR("GeraFatura")) = 1 And Val(DR("MovimentoNr")) = 1 Then
                GerarParcelas(DR)
                Dim quant As Integer = dtTitulos.Rows.Count
                If quant > 0 Then
                    Dim iDup As Integer = 1
                    For Each rw As DataRow In dtTitulos.Rows
                        Dim ides As New DuplicataNFe With {.nDup = iDup.ToString("000")}
                        AGEForms.AGEForm.XEDRClass(ides, rw, XNFe.Element("Duplicata"))
                        ACNotaFiscal.Duplicatas.Add(ides)
                        iDup += 1
                    Next
                End If
            End If
            ' Serie is quoted as text, while PedidoNr goes through DBNumber, so the filter selects
            ' only this order's items from DTItens.
            Dim filterItens As String = "Serie='" & DR("Serie").ToString & "' And PedidoNr=" & DBNumber(DR("PedidoNr"))
            Dim rows() As DataRow
            ' With FATLinha 1, items are grouped by AgrupaLinha first; CopyToDataTable requires at
            ' least one matching item, since it throws on an empty selection.
            If DR("FATLinha") = 1 Then
                Dim dt As New DataTable
                dt = DTItens.Select(filterItens).CopyToDataTable
                dt = AgrupaLinha(dt)
                rows = dt.Select()
            Else
                rows = DTItens.Select(filterItens)
            End If

            Dim dtLote As New DataTable
            ' Lot data is read only for ungrouped items of orders with ProdLoteNFe 1; otherwise
            ' NFeItem receives an empty table.
            If DR("ProdLoteNFe") = 1 And DR("FATLinha") = 0 Then
                Dim PrmLote As New List(Of SqlParameter) From {
                    New SqlParameter("Serie", DR("Serie")),
                    New SqlParameter("PedidoNr", DR("PedidoNr"))}
                Using sta As New SqlDataAdapter(sqlLote.ToString, SQLConnect)
                    sta.SelectCommand.Parameters.AddRange(PrmLote.ToArray)
                    sta.Fill(dtLote)
                    sta.SelectCommand.Parameters.Clear()
                End Using
            End If
            ' NFeItem turns the item rows into product entries, using the Produto mapping, DIFAL
            ' destination, CPDanfe, purpose and lots.
            ACNotaFiscal.Produtos.AddRange(AGENFe.NFeItem(rows, XNFe.Element("Produto"), clsPerson.DIFALDestino, DR("CPDanfe"), DR("FinalidadeNr"), dtLote))
            dtLote.Rows.Clear()
            ' Totals are recalculated on the order row before the Total group is mapped from it.
            CalcTotalRowPedido(DR)
            AGEForms.AGEForm.XEDRClass(ACNotaFiscal.Total, DR, XNFe.Element("Total"))
            DETTotal(DR)
            ACNotaFiscal.DadosAdicionais.infCpl = DR("msgfiscal").ToString
            If DR("qDocRef") > 0 Then
                DETNFRef(DR, XNFe.Element("NFRef"))
            End If
            ' When ContadorNFe is 1, an authorised XML reader taken from the company row is added.
            If dtEmpresa.Rows(0)("ContadorNFe") = 1 Then
                Dim e = New AutXML
                AGEForms.AGEForm.XEDRClass(e, dtEmpresa.Rows(0), XNFe.Element("AutXML"))
                ACNotaFiscal.AutXML.Add(e)
            End If
            AGEForms.AGEForm.XEDRClass(ACNotaFiscal.InfRespTec, DR, XNFe.Element("Responsavel"))

            ACNFe.CarregarNFe(ACNotaFiscal)
            ' nfc grows only for invoices actually loaded, so it stays aligned with the
            ' component's list even when orders are skipped. The note is saved in the engine's
            ' folder of the month's notes (PathNFe).
            ACNFe.GravarXml(nfc, DR("PedidoNr").ToString & ".xml", "")
            nfc = nfc + 1
        Next
        ' Any order marked red during the loop yields a non-null cell here, which makes the
        ' function return False.
        DvDRT = DGCodes.DGFindColColor(dg, dg.Columns("PedidoNr").Index, Color.Red)

        Try
            ' Business-rule errors are shown and force a failure result. Signing and schema
            ' validation run only when there are none.
            Dim Erro As String = ACNFe.ValidarRegrasdeNegocios
            If Erro <> "" Then
                MessageBox.Show(Erro)
                ' Pointing DvDRT at a real cell guarantees the False result even if no order row
                ' was red.
                DvDRT = dg.Rows(0).Cells(0)
            Else
                ACNFe.Assinar()
                ACNFe.Validar()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            ' On an exception, all loaded notes are discarded so the next attempt starts empty.
            ACNFe.LimparLista()
            ACNotaFiscal = Nothing
            DvDRT = dg.Rows(0).Cells(0)
        End Try

        dg.EnterLeave = True
        Me.Cursor = Cursors.Default
        Return DvDRT Is Nothing
    End Function

    ''' <summary>
    ''' Only status 107 counts as success. Any other status shows the returned reason, clears the
    ''' loaded notes and returns False. An exception shows its message and returns False without
    ''' clearing.
    ''' </summary>
    Private Function SEFAZStatus() As Boolean
        Dim a As Boolean = True
        Try
            Dim StatusS As New StatusServicoResposta
            StatusS = ACNFe.StatusServico()
            Select Case True
                Case StatusS.CStat = 107
                Case Else
                    MessageBox.Show(StatusS.XMotivo, "Mensagem SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ACNFe.LimparLista()
                    ACNotaFiscal = Nothing
                    Return False
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Mensagem SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Information)
            a = False
        End Try
        Return a
    End Function

    ''' <summary>
    ''' Loads the referenced documents for the order with sqlDocRef, using the PVendaNr, Serie,
    ''' PedidoNr and MovimentoNr values of the row as parameters. Each result row is mapped into an
    ''' NFRef added to the identification group.
    ''' </summary>
    Private Sub DETNFRef(dr As DataRow, e As XElement)
        Dim flds As String = "PVendaNr,Serie,PedidoNr,MovimentoNr"
        Dim Rows As New List(Of DataRow) From {dr}
        Dim prmFD As List(Of SqlParameter) = StringDataRowParameters(flds, New List(Of DataRow)(New DataRow() {dr}), True)
        Dim dt As New DataTable
        Using sdar As New SqlDataAdapter(sqlDocRef, SQLConnect)
            sdar.SelectCommand.Parameters.AddRange(prmFD.ToArray)
            sdar.Fill(dt)
        End Using
        For Each row As DataRow In dt.Rows
            Dim nfir As New NFRef
            AGEForms.AGEForm.XEDRClass(nfir, row, e)
            ACNotaFiscal.Identificacao.NFref.Add(nfir)
        Next
    End Sub

    Private Sub DETIdentificacao(dr As DataRow, dhEmi As Date)
        ' Departure date and time are formatted the same way as the emission time in InitACBrNFe.
        Dim dsai As String = (CDate(Me.Controls("NFSaida").Text & " " & Me.Controls("NFHoraSaida").Text & ":00")).ToString("yyyy-MM-ddTHH:mm:sszzz")
        With ACNotaFiscal.Identificacao
            .dhEmi = dhEmi
            .dhSaiEnt = CDate(dsai)
            ' MovimentoNr Mod 2 gives the note type, e.g. movement 1 gives 1 and 2 gives 0.
            ' SetProp converts the value to the property's type.
            .tpNF = AGEForms.AGEForm.SetProp(.GetType().GetProperty("tpNF"), dr("MovimentoNr") Mod 2, XElement.Parse("<row />"))
            .[mod] = ModeloNFe.moNFe
            .tpEmis = TipoEmissao.teNormal
            .tpAmb = AGEForms.AGEForm.SetProp(.GetType().GetProperty("tpAmb"), Me.Controls("NFeAmbiente").Text, XElement.Parse("<row />"))
        End With
    End Sub

    Private Sub DETDestinatario(dr As DataRow)
        Dim ER As String = ""
        With ACNotaFiscal.Destinatario
            ' Taxpayers flagged 1 are exempt when IERG reads ISENTO (any case), otherwise
            ' contributors; everyone else is a non-contributor.
            If dr("Contribuinte") = 1 Then
                If dr("IERG").ToString.ToUpper = "ISENTO" Then
                    .indIEDest = IndicadorIE.inIsento
                Else
                    .indIEDest = IndicadorIE.inContribuinte
                End If
            Else
                .indIEDest = IndicadorIE.inNaoContribuinte
            End If
            ' In the test environment the recipient name is replaced by the fixed no-fiscal-value
            ' text. Otherwise DestNatOP 0 uses the customer name and any other value uses NatOp.
            If ACNotaFiscal.Identificacao.tpAmb = TipoAmbiente.taHomologacao Then
                .xNome = "NF-E EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL"
            ElseIf dr("DestNatOP") = 0 Then
                .xNome = dr("Colaborador").ToString
            Else
                .xNome = dr("NatOp").ToString
            End If
        End With
    End Sub

    Private Sub DETTransportador(dr As DataRow)
        Dim ER As String = ""
        ' Plate and plate state are set only when Destino is 1 and a plate is present.
        If dr("Destino") = 1 And Not IsDBNull(dr("ChapaVeiculo")) Then
            ACNotaFiscal.Transportador.Placa = dr("ChapaVeiculo").ToString
            ACNotaFiscal.Transportador.UFPlaca = dr("UFChapa").ToString
        End If
    End Sub

    ''' <summary>
    ''' Parses the value with the bank number format and formats it with up to dec optional
    ''' decimals: with dec 2, 12.5 gives "12.5" and 3 gives "3". Unparsable input gives "0".
    ''' </summary>
    Private Function DecValue(value As Object,
                              dec As Integer) As Object
        Dim _Value As Decimal
        Dim dcf As String
        dcf = "0." & New String("#", dec)
        Decimal.TryParse(value, Globalization.NumberStyles.Number, Financeira.Bancos.NumberFormatInfo, _Value)
        Return _Value.ToString(dcf)
    End Function

    Private Sub DETTotal(dr As DataRow)
        With ACNotaFiscal.Total
            ' With FinalidadeNr 4, the IPI amount is reported as returned IPI and vIPI is zeroed;
            ' otherwise it stays in vIPI.
            If dr("FinalidadeNr") = 4 Then
                .vIPI = 0
                .vIPIDevol = DecValue(dr("VIPI"), 2)
            Else
                .vIPI = dr("VIPI")
                .vIPIDevol = 0
            End If
            ' Sums the seven tax columns: ICMS 18, IPI 5, PIS 1.65, COFINS 7.6 and the others 0
            ' give 32.25.
            Dim vTotTrib As Decimal = dr("VICMS") + dr("VICMSST") + dr("VIPI") + dr("VPIS") + dr("VCOFINS") + dr("VFCP") + dr("VFCPST")
            .vTotTrib = DecValue(vTotTrib, 2)
        End With
    End Sub

End Class
