Imports System.Text
Imports AGE.AGETables

Partial Public Class FATVendas
    Inherits System.Windows.Forms.Form


#Region "Mensagem Fiscal"
    Private Function GetmsgFiscal(ByVal rowPedido As DataRow,
                          ByVal DTI As DataTable) As Integer

        ' The result is always 1, so callers learn nothing from it; the real output is the
        ' MSGFiscal column written into rowPedido at the end.
        Dim r = 1
        Dim msgcolaborador As New StringBuilder("", 4096)
        Dim CpSitTrbFed As String = ""
        Dim cpSitTbrEst As String = ""


        ' The column is emptied first, so if a later step throws, the row is left with an empty
        ' message rather than an earlier one.
        rowPedido("MSgFiscal") = ""


        Dim poptab As New PopTables

        If Not rowPedido("MovimentoNr") = 2 And Val(rowPedido("Romaneio").ToString) = 0 Then
        End If

        ' The message starts with the return reason for movement 2, then the series and order
        ' number, for example "Pedido: A-1234".
        If rowPedido("MovimentoNr") = 2 Then msgcolaborador.Append("Motivo Retorno: " & rowPedido("NFeMotivo").ToString & " - ")
        msgcolaborador.Append("Pedido: " & rowPedido("Serie").ToString & "-" & rowPedido("PedidoNr").ToString)

        If Not IsDBNull(rowPedido("Romaneio")) Then
            If rowPedido("Romaneio").ToString <> "0" Then msgcolaborador.Append(" - Romaneio: " & rowPedido("SerieRomaneio").ToString & "-" & rowPedido("Romaneio").ToString)
        End If
        If Not IsDBNull(rowPedido("PedidoCliente")) Then
            If Not rowPedido("PedidoCliente").ToString = "" Then msgcolaborador.Append(" - Seu Pedido: " & rowPedido("PedidoCliente").ToString)
        End If

        ' The emptiness test is on the company's CDMSGFiscal column, but the text appended is its
        ' MSGFiscal column.
        If Not dtEmpresa.Rows(0)("CDMSGFiscal").ToString = "" Then msgcolaborador.Append(" " & dtEmpresa.Rows(0)("MSGFiscal").ToString.TrimEnd({" "c}))
        If Not rowPedido("CPFiscal").ToString = "" Then msgcolaborador.Append(" " & rowPedido("CPFiscal").ToString.TrimEnd({" "c}))
        msgcolaborador.Append(" ")

        ' The item rows' MSGFiscal texts are gathered here. This must happen before the loops
        ' below null that column on every item.
        Dim txtAgrupado As String = poptab.AgrupaColuna(DTI, ("MSGFiscal"), vbCr, 5000)


        msgcolaborador.Append(vbCr & txtAgrupado)


        ' Movement 0 also clears Marca and Especie on each item; other movements clear only
        ' MSGFiscal.
        If rowPedido("MovimentoNr") = 0 Then
            For Each row As DataRow In DTI.Rows
                row("MSGFiscal") = DBNull.Value
                row("Marca") = DBNull.Value
                row("Especie") = DBNull.Value
            Next
        Else
            For Each row As DataRow In DTI.Rows
                row("MSGFiscal") = DBNull.Value
            Next
        End If

        'Creditamento

        If Not "23".Contains(rowPedido("FinalidadeNr").ToString) Then

            ' Purposes whose text is 2 or 3 skip the whole block. tgs counts how many credit
            ' placeholders the message already holds.
            Dim tgs As Integer = 0, tg As String
            Dim vl As String = ""

            ' ParseMsgs returns the template text between "{credicms}[" and its "]". The whole
            ' placeholder is then replaced by the filled template, or removed when the ICMS credit
            ' rate is not positive. For example, "{credicms}[Crédito :credicms:]" with vicmscred
            ' 150 becomes "Crédito R$ 150" followed by two decimals in the current culture's
            ' format.
            tg = Aplicacao.ParseMsgs(msgcolaborador.ToString, "{credicms}[")
            vl = ""
            If Not tg = "" Then
                If rowPedido("icmscred") > 0 Then
                    vl = tg.Replace(":credicms:", "R$ " & FormatNumber(rowPedido("vicmscred"), 2))
                    vl = vl.Replace(":acredicms:", FormatNumber(rowPedido("icmscred"), 2) & "%")
                End If

                msgcolaborador.Replace("{credicms}[" & tg & "]", vl)
                vl = ""
                tgs += 1
            End If
            tg = Aplicacao.ParseMsgs(msgcolaborador.ToString, "{credipi}[")
            If Not tg = "" Then
                If rowPedido("ipicred") > 0 Then
                    vl = tg.Replace(":credipi:", FormatNumber(rowPedido("ipicred"), 2) & "% = R$ " & FormatNumber(rowPedido("vipicred"), 2))
                End If

                msgcolaborador.Replace("{credipi}[" & tg & "]", vl)
                vl = ""
                tgs += 1
            End If
            tg = Aplicacao.ParseMsgs(msgcolaborador.ToString, "{credpis}[")
            If Not tg = "" Then
                If rowPedido("piscred") > 0 Then
                    vl = tg.Replace(":credpis:", FormatNumber(rowPedido("piscred"), 2) & "% = R$ " & FormatNumber(rowPedido("vpiscred"), 2))
                End If

                msgcolaborador.Replace("{credpis}[" & tg & "]", vl)
                vl = ""
                tgs += 1
            End If
            tg = Aplicacao.ParseMsgs(msgcolaborador.ToString, "{credcofins}[")
            If Not tg = "" Then
                If rowPedido("cofinscred") > 0 Then
                    vl = tg.Replace(":credcofins:", FormatNumber(rowPedido("cofinscred"), 2) & "% = R$ " & FormatNumber(rowPedido("vcofinscred"), 2))
                End If

                msgcolaborador.Replace("{credcofins}[" & tg & "]", vl)
                vl = ""
                tgs += 1
            End If

            ' A fixed credit summary is appended only when the message had no credit placeholder
            ' and at least one credit amount is positive. Each tax appears only if its rate is
            ' above zero.
            If tgs = 0 And rowPedido("vicmscred") + rowPedido("vipicred") + rowPedido("vpiscred") + rowPedido("vcofinscred") > 0 Then
                msgcolaborador.Append(" Creditamento")
                If rowPedido("icmscred") > 0 Then
                    msgcolaborador.Append(" ICMS: " & FormatNumber(rowPedido("icmscred"), 2) & "% = R$ " & FormatNumber(rowPedido("vicmscred"), 2))
                End If
                If rowPedido("ipicred") > 0 Then
                    msgcolaborador.Append(" IPI: " & FormatNumber(rowPedido("ipicred"), 2) & "% = R$ " & FormatNumber(rowPedido("vipicred"), 2))
                End If
                If rowPedido("piscred") > 0 Then
                    msgcolaborador.Append(" PIS: " & FormatNumber(rowPedido("piscred"), 2) & "% = R$ " & FormatNumber(rowPedido("vpiscred"), 2))
                End If
                If rowPedido("cofinscred") > 0 Then
                    msgcolaborador.Append(" COFINS: " & FormatNumber(rowPedido("cofinscred"), 2) & "% = R$ " & FormatNumber(rowPedido("vcofinscred"), 2))
                End If
            End If

            'Impostos dos produtos

            tgs = 0

            ' A positive IBPT value takes precedence. The {ibptax} placeholder is filled, or a
            ' default sentence is appended. In that case the itemised taxes, retentions and return
            ' IPI are not written at all.
            If rowPedido("VIBPTAX") > 0 Then
                tg = Aplicacao.ParseMsgs(msgcolaborador.ToString, "{ibptax}[")
                vl = ""
                If Not tg = "" Then
                    vl = tg.Replace(":ibptax:", FormatCurrency(rowPedido("VIBPTAX"), 2))
                    msgcolaborador.Replace("{ibptax}[" & tg & "]", vl)
                    tgs += 1
                Else
                    msgcolaborador.Append(" Valor aproximado dos impostos: " & FormatCurrency(rowPedido("VIBPTAX"), 2) & " Fonte IBPT.")
                    tgs += 1
                End If
            Else

                ' When there is no IBPT value, the {impostos} template is filled field by field.
                ' If it is absent, a default listing is appended instead.
                tg = Aplicacao.ParseMsgs(msgcolaborador.ToString, "{impostos}[")
                vl = ""
                If Not tg = "" Then
                    vl = tg.Replace(":vicms:", FormatCurrency(rowPedido("vicms"), 2))
                    ' For purpose 4, the IPI slot shows zero, and the real IPI is appended
                    ' separately as "IPI Devolução". This matches DETTotal, which moves IPI to
                    ' vIPIDevol.
                    If rowPedido("FinalidadeNr") = 4 Then
                        vl = vl.Replace(":vipi:", FormatCurrency(0.00, 2))
                        msgcolaborador.Append(" IPI Devolução: " & FormatCurrency(rowPedido("vipi"), 2))
                    Else
                        vl = vl.Replace(":vipi:", FormatCurrency(rowPedido("vipi"), 2))
                    End If
                    vl = vl.Replace(":vicmsst:", FormatCurrency(rowPedido("vicmsst"), 2))
                    vl = vl.Replace(":vpis:", FormatCurrency(rowPedido("vpis"), 2))
                    vl = vl.Replace(":vcofins:", FormatCurrency(rowPedido("vcofins"), 2))
                    vl = vl.Replace(":vfcp:", FormatCurrency(rowPedido("vfcp"), 2))
                    vl = vl.Replace(":vfcpst:", FormatCurrency(rowPedido("vfcpst"), 2))
                    msgcolaborador.Replace("{impostos}[" & tg & "]", vl)
                Else

                    msgcolaborador.Append(" Impostos - ICMS: " & FormatCurrency(rowPedido("vicms"), 2))
                    If rowPedido("FinalidadeNr") = 4 Then
                        msgcolaborador.Append(" IPI: " & FormatCurrency(0.00, 2))
                    Else
                        msgcolaborador.Append(" IPI: " & FormatCurrency(rowPedido("vipi"), 2))
                    End If
                    msgcolaborador.Append(" ICMS-ST: " & FormatCurrency(rowPedido("vicmsst"), 2))

                    msgcolaborador.Append(" FCP: " & FormatCurrency(rowPedido("vfcp"), 2) & " FCP-ST: " & FormatCurrency(rowPedido("vfcpst"), 2))


                    ' Retained PIS replaces the plain PIS figure. The {retpis} placeholder is
                    ' filled only when vretpis is positive; otherwise vl is still empty, so the
                    ' placeholder is removed.
                    If rowPedido("RetPIS") > 0 Then
                        tg = Aplicacao.ParseMsgs(msgcolaborador.ToString, "{retpis}[")
                        If Not tg = "" Then
                            If rowPedido("vretpis") > 0 Then vl = tg.Replace(":vretpis:", "R$ " & FormatNumber(rowPedido("vretpis"), 2))
                            msgcolaborador.Replace("{retpis}[" & tg & "]", vl)
                            vl = ""
                        Else
                            msgcolaborador.Append(" PIS Retido na Fonte: " & FormatCurrency(rowPedido("vretpis"), 2))
                        End If
                    Else
                        msgcolaborador.Append(" PIS: " & FormatCurrency(rowPedido("vpis"), 2))
                    End If

                    ' COFINS follows the same pattern as PIS, using {retcofins} and vretcofins.
                    If rowPedido("RetCOFINS") > 0 Then
                        tg = Aplicacao.ParseMsgs(msgcolaborador.ToString, "{retcofins}[")
                        If Not tg = "" Then
                            If rowPedido("vretcofins") > 0 Then vl = tg.Replace(":vretcofins:", "R$ " & FormatNumber(rowPedido("vretcofins"), 2))
                            msgcolaborador.Replace("{retcofins}[" & tg & "]", vl)
                            vl = ""
                        Else
                            msgcolaborador.Append(" COFINS Retido na Fonte: " & FormatCurrency(rowPedido("vretcofins"), 2))
                        End If
                    Else
                        msgcolaborador.Append(" COFINS: " & FormatCurrency(rowPedido("vcofins"), 2))
                    End If
                    ' In the default listing, the return IPI is appended after all other taxes.
                    If rowPedido("FinalidadeNr") = 4 Then msgcolaborador.Append(" IPI Devolução: " & FormatCurrency(rowPedido("vipi"), 2))
                End If
            End If


            ' An empty protocol removes its placeholder and appends nothing.
            Dim stProtocolo As String = rowPedido("STProtocolo").ToString
            tg = Aplicacao.ParseMsgs(msgcolaborador.ToString, "{stprotocolo}[")
            vl = ""
            If Not tg = "" Then
                If Not stProtocolo = "" Then
                    vl = tg.Replace(":stprotocolo:", stProtocolo)
                End If
                msgcolaborador.Replace("{stprotocolo}[" & tg & "]", vl)
                vl = ""
            Else
                If Not stProtocolo = "" Then
                    msgcolaborador.Append(" ST Protocolo-:" & stProtocolo)
                End If
            End If

            ' The {abatimento} placeholder is only processed when the abatement amount is
            ' positive.
            If rowPedido("Abatimento") > 0 Then
                tg = Aplicacao.ParseMsgs(msgcolaborador.ToString, "{abatimento}[")
                If Not tg = "" Then
                    vl = tg.Replace(":abatimento:", "R$ " & FormatNumber(rowPedido("abatimento"), 2))
                    msgcolaborador.Replace("{abatimento}[" & tg & "]", vl)
                    vl = ""
                End If
            End If
            tg = ""
            vl = ""

        End If


        ' The payment form is compared case-insensitively. The code is only added when a document
        ' number exists.
        If rowPedido("FormaPagto").ToString.ToLower = "boleto" And Not IsDBNull(rowPedido("ComprovanteNr")) Then
            Dim numeroDoc As Integer = CInt(rowPedido("ComprovanteNr")) 'Numero doc.
            Dim numeroColaborador As Integer = CInt(rowPedido("ColaboradorNr"))
            Dim chave As Integer = 65716931
            Dim codigoSeguranca As Integer
            ' The product is computed in Long so that large numbers cannot overflow Integer before
            ' the modulo. The sum always fits in Integer. For example, document 1200 and
            ' collaborator 35 give 42000 + 65716931 = 65758931.
            codigoSeguranca = CInt((CLng(numeroDoc) * numeroColaborador) Mod 99999999 + (chave) Mod 99999999)
            msgcolaborador.Append(" - CÓDIGO DE SEGURANÇA BOLETO: " & codigoSeguranca)
        End If

        ' Carriage returns and line feeds are removed, so lines joined by vbCr run straight
        ' together. For example, "A" & vbCr & "B" is stored as "AB".
        rowPedido("MSGFiscal") = msgcolaborador.ToString.Replace(vbCr, "").Replace(vbLf, "")


        msgcolaborador.Clear()

        Return r

    End Function

#End Region


End Class
