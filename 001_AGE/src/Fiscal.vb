' Supports sales orders and electronic fiscal documents. It maps status codes for the electronic
' transport manifest (MDF-e) and the electronic invoice (NF-e) to labels, and looks up SEFAZ
' return messages and event actions in database tables. It also records MDF-e events and computes
' values on order item DataRows: taxes, DIFAL, FCP, credits, commission, freight and discount
' limits. Row values flow through shared column names. For example, DescontoItem and
' PrecoVendidoValida set PrecoVendido and ADesconto, and TributacaoItem and ComissaoItem then read
' them. Messages go back to callers through Mula.var, and decimal places come from curDec.
Imports Newtonsoft

Module Fiscal

    '+----------------------------------------+
    '| Status Validos para MDFe
    '+----------------------------------------+
    Private Class MDFeEventos
        ''' <summary>
        ''' The event type codes are instance fields, so a New instance is needed to read them.
        ''' </summary>
        Public Encerrado As Integer = 110112
        Public Cancelado As Integer = 110111
        Public Condutor As Integer = 110114
    End Class

    '+----------------------------------------+
    '| Manifestacao eventos para o DFe
    '+----------------------------------------+
    Private Class MDFeSefaz
        ''' <summary>
        ''' These are plain instance fields like the other status holders, read through an instance.
        ''' </summary>
        Public Aprovado As Integer = 0
        Public Cancelado As Integer = 1
    End Class

    '+----------------------------------------+
    '| Status de Rejeição pela SEFAZ
    '+----------------------------------------+
    Private Class MDFeRejeicao
        ''' <summary>
        ''' The rejection code is read through an instance, like the other code holders.
        ''' </summary>
        Public NaoConstaBaseSefaz As Integer = 217
    End Class

    ''' <summary>
    ''' VDMDFeStatus reads these fields. PopMDFeStatus also lists every public field here by
    ''' reflection, so a field added to this class becomes a new row in that grid.
    ''' </summary>
    Public Class MDFeStatus
        Public Autorizado As Integer = 100
        Public Cancelado As Integer = 101
        Public Encerrado As Integer = 132
        Public Enviado As Integer = 103
        Public Processamento As Integer = 105
        ''' <summary>
        ''' VDMDFeStatus returns Rejeitado for any code it does not match. It never returns Gravado,
        ''' but PopMDFeStatus still lists Gravado as a row.
        ''' </summary>
        Public Rejeitado As Integer = -1
        Public Gravado As Integer = 0
    End Class

    ''' <summary>
    ''' Returns a two-element array {code, label}. Codigo is compared against the integer fields, so
    ''' it must be numeric text. For example, "103" (Enviado) yields {"105", "Processamento"}.
    ''' </summary>
    Public Function VDMDFeStatus(ByVal Codigo As String) As String()
        Dim dh As New MDFeStatus
        Dim ret(1) As String
        Select Case Codigo
            ' Enviado and Processamento both report as Processamento, so the caller sees one
            ' in-progress state.
            Case dh.Enviado, dh.Processamento
                ret(0) = dh.Processamento
                ret(1) = "Processamento"
            Case dh.Autorizado
                ret(0) = dh.Autorizado
                ret(1) = "Autorizado"
            Case dh.Cancelado
                ret(0) = dh.Cancelado
                ret(1) = "Cancelado"
            Case dh.Encerrado
                ret(0) = dh.Encerrado
                ret(1) = "Encerrado"
            ' Every other code falls here, including 0 and -1, and yields {"-1", "Rejeitado"}.
            Case Else
                ret(0) = dh.Rejeitado
                ret(1) = "Rejeitado"
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Loops until a SEFAZMSG row exists for this code with Evento 2 and a status listed under
    ''' MDFeStatus in TableList. A modal message box is shown between attempts.
    ''' </summary>
    Private Function VDTBSefazmsg(Codigo As String, Msg As String) As String()
        Dim ret As String = ""
        Do
            ' Single quotes in Codigo are doubled so the value stays inside its SQL string
            ' literal.
            ret = EXECSQL("Select SF.Status,SF.Mensagem From SEFAZMSG SF,TableList TL Where TL.Nome='MDFeStatus' and TL.Codigo=SF.Status And SF.Evento=2 and SF.Codigo='" & Replace(Codigo, "'", "''") & "'")
            If ret = "" Then
                MessageBox.Show("Mensagem Retorno Sefaz não cadastrada." & Chr(13) & _
                                "Cadastrar mensagem para continuar processamento.", "SEFAZ Mensagem", MessageBoxButtons.OK, MessageBoxIcon.None)
                Dim aac As New AGEClass.AGESefazMsg
                aac.Evento = "MDF-e"
                aac.EventoNr = 2
                aac.Codigo = Codigo
                aac.Mensagem = Msg
                ' Mula.var receives a JSON copy of the missing message (event, number, code, text)
                ' before the query is retried.
                Mula.var = Json.JsonConvert.SerializeObject(aac)
            End If
        Loop While ret = ""
        ' Splits the returned string on tab characters and returns the pieces.
        Return ret.Split(vbTab)
    End Function

    ''' <summary>
    ''' Works the same way as VDTBSefazmsg, but looks up SEFAZEventos by the numeric event code.
    ''' That code is appended to the SQL without quotes. The message box here is shown after
    ''' Mula.var is filled.
    ''' </summary>
    Private Function VDTBSefazEvento(tpEvento As Decimal, xEvento As String) As String()
        Dim ret As String = ""
        Do
            ret = EXECSQL("Select SE.Acao, SE.Descricao From SEFAZEventos SE Where SE.Codigo=" & tpEvento)
            If ret = "" Then
                Dim aac As New AGEClass.AGESefazEvento
                aac.Codigo = tpEvento
                aac.Mensagem = xEvento
                ' Stores the JSON of the missing event in Mula.var before the query repeats.
                Mula.var = Json.JsonConvert.SerializeObject(aac)
                MessageBox.Show("Evento Retorno Sefaz não cadastrado." & Chr(13) & _
                                "Cadastrar Evento para continuar processamento.", "SEFAZ Evento", MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        Loop While ret = ""
        Return ret.Split(vbTab)
    End Function

    ''' <summary>
    ''' Inserts one MDFeEventos row. It returns True only when moInsertSql reports more than zero.
    ''' dhRegEvento must be text that CDate can parse.
    ''' </summary>
    Public Function InsMDFeEvento(PVendaNr As Double, MDFeSerie As String, MDFeNr As Double, _
                                  dhRegEvento As String, Protocolo As String, Evento As String, _
                                  Lote As String, Status As String, Texto As String) As Boolean
        Dim ret As Boolean = False
        Dim cSQL As String = ""
        Dim lOk As Boolean = True

        ' Parsing twice through the short date string drops the time part, leaving only the date.
        Dim nData As Date = CDate(CDate(dhRegEvento).ToShortDateString)
        ' The time becomes digits only. With a 24-hour short time pattern, 14:35 becomes 1435, and
        ' that number is inserted unquoted into Hora.
        Dim nHora As String = CDate(dhRegEvento).ToShortTimeString.Replace(":", "")

        ' Text values have their single quotes doubled. Numeric values and Hora are appended as
        ' they are, and Data is written as yyyy-MM-dd.
        cSQL = "Insert into MDFeEventos (PVendaNr,Serie,MDFeNr,Protocolo,Evento,Lote,Hora,Data,CStatus,Texto) " & _
               "Values (" & PVendaNr & ",'" & Replace(MDFeSerie, "'", "''") & "'," & MDFeNr & ",'" & Replace(Protocolo, "'", "''") & "','" & Replace(Evento, "'", "''") & "','" & Replace(Lote, "'", "''") & "'," & nHora & ",'" & nData.ToString("yyyy-MM-dd") & "','" & Replace(Status, "'", "''") & "','" & Replace(Texto, "'", "''") & "')"

        Dim ig As Integer = moInsertSql(cSQL)
        ' Any count above zero counts as success. Zero or a negative count leaves False.
        If ig > 0 Then ret = True
        Return ret
    End Function

    ''' <summary>
    ''' Computes all tax values for one item row and writes them back to it. Each tax starts from
    ''' vMercadoria plus the remetente's share of vRateio, minus the non-commercial discount. An RB
    ''' reduction is then applied, followed by tax-specific adds and subtracts. The order of the
    ''' sections matters: ICMS-ST reuses the ICMS working base, PIS and COFINS use the ICMS, IPI and
    ''' ST amounts, and FCP reads the VICMSST just stored.
    ''' </summary>
    Public Sub TributacaoItem(drItem As DataRow, drRemetente As DataRow, drAdquirente As DataRow, _
                    ColQtde As String, vRateio As Decimal, nDIFALDestino As Decimal)
        With drItem

            Dim nQtde As Decimal = .Item(ColQtde)
            Dim nAConte As Decimal = 1
            ' The unit content defaults to 1 when Conteudoe is null. It is only passed to IPIValor
            ' for the "$" IPI type.
            If Not IsDBNull(.Item("Conteudoe")) Then nAConte = .Item("Conteudoe")
            Dim aMVA As Decimal = .Item("MVA")
            Dim aDesc As Decimal
            Dim aIcms As Decimal
            Dim vUnit As Decimal
            Dim vIcms As Decimal : Dim vPIS As Decimal
            Dim vCOFINS As Decimal : Dim vIcmsSt As Decimal
            Dim vBAUX1 As Decimal : Dim vBIPIAUX As Decimal
            Dim vBCIPI As Decimal : Dim vBCST As Decimal
            Dim vBCPIS As Decimal : Dim vBCCOFINS As Decimal : Dim Rbs As Decimal
            Dim vOriginal As Decimal : Dim vMercadoria As Decimal
            Dim vFCP As Decimal : Dim vFCPST As Decimal
            Dim nDTDifal As Integer

            aDesc = 0
            Rbs = .Item("RB")
            ' With no MVA, DTST is forced to 0, which zeroes the stored ST base and value further
            ' down.
            .Item("DTST") = IIf(aMVA = 0, 0, .Item("DTST"))
            vUnit = .Item("PrecoVenda")
            Dim vVendido As Decimal = .Item("PrecoVendido")
            vOriginal = 0
            vMercadoria = 0
            Dim vDescNCPU As Decimal
            ' vDescontoNC is per unit, so it is scaled by quantity. For example, 0.50 × 10 units =
            ' 5.00 off each tax base.
            vDescNCPU = .Item("vDescontoNC") * nQtde

            ' Quantity above zero gives totals. Quantity zero keeps the unit list price in
            ' vOriginal. A negative quantity matches neither case, so both values stay 0.
            Select Case True
                Case nQtde > 0
                    vMercadoria = Decimal.Round(nQtde * vVendido, curDec.Total, MidpointRounding.AwayFromZero)
                    vOriginal = Decimal.Round(nQtde * vUnit, curDec.Total, MidpointRounding.AwayFromZero)
                Case nQtde = 0
                    vMercadoria = 0
                    vOriginal = vUnit
            End Select
            .Item("vOriginal") = vOriginal
            .Item("vMercadoria") = vMercadoria

            ' Gross and net weights are quantity times the unit weight, rounded to curDec.Peso.
            .Item("GPesoLiquido") = Decimal.Round(nQtde * .Item("PesoLiquido"), curDec.Peso, MidpointRounding.AwayFromZero)
            .Item("GPesoBruto") = Decimal.Round(nQtde * .Item("PesoBruto"), curDec.Peso, MidpointRounding.AwayFromZero)
            '*****************+
            '*** DIFAL
            '*****************+
            .Item("DIFALDestino") = nDIFALDestino
            ' The DIFAL shares always sum to 100. For example, a destination share of 80 stores 20
            ' for origin.
            .Item("DIFALOrigem") = 100 - nDIFALDestino

            ' DTIBPTAX times IBPTAX acts as the percentage applied to vMercadoria. For example, 1
            ' × 13.45 on 1000.00 gives 134.50.
            .Item("VIBPTAX") = Decimal.Round(((vMercadoria * (drItem.Item("DTIBPTAX") * drItem.Item("IBPTAX"))) / 100), curDec.Total, MidpointRounding.AwayFromZero)

            '*****************+
            '*** IPI
            '*****************+
            vBIPIAUX = 0
            ' The IPI base adds the freight/expense apportionment vRateio only as far as the
            ' FSDBCIPI factor allows, then removes the non-commercial discount.
            vBIPIAUX = vMercadoria + (vRateio * drRemetente.Item("FSDBCIPI")) - vDescNCPU

            ' The reduction is base × RB% × BRIPI. With a base of 1000, RB 20 and BRIPI 1, aDesc
            ' is 200, so BCIPI is 800. BRIPI 0 means no reduction.
            aDesc = Decimal.Round(vBIPIAUX * Rbs / 100 * drItem.Item("BRIPI"), curDec.Unitario, MidpointRounding.AwayFromZero)
            vBCIPI = Decimal.Round(vBIPIAUX - aDesc, curDec.Total, MidpointRounding.AwayFromZero)
            Dim vIpi As Decimal
            ' Only the "$" IPI type passes the content and quantity to IPIValor. Every other type
            ' passes 1 as the fourth argument.
            Select Case .Item("TPAIPI").ToString
                Case "$"
                    vIpi = IPIValor(vBCIPI, CDec(.Item("AIPI")), .Item("TPAIPI").ToString, nAConte, nQtde)
                Case Else
                    vIpi = IPIValor(vBCIPI, CDec(.Item("AIPI")), .Item("TPAIPI").ToString, 1)
            End Select

            .Item("BCIPI") = vBCIPI
            .Item("TPAIPI") = .Item("TPAIPI")
            .Item("AIPI") = .Item("AIPI")
            ' The stored IPI is multiplied by DTIPI, so a zero there stores no IPI while BCIPI is
            ' still kept.
            .Item("VIPI") = vIpi * .Item("DTIPI")

            '*****************+
            '*** ICMS
            '*****************+
            vBIPIAUX = vMercadoria + (vRateio * drRemetente.Item("FSDBCICMS")) - vDescNCPU

            ' In this section, vIcms holds the ICMS base and aIcms the ICMS amount. vIcms is used
            ' again later as the base for DIFAL, FCP and the ICMS credit.
            aDesc = Decimal.Round(vBIPIAUX * Rbs / 100 * drItem.Item("BRICMS"), curDec.Unitario, MidpointRounding.AwayFromZero)
            vIcms = Decimal.Round(vBIPIAUX - aDesc, curDec.Total, MidpointRounding.AwayFromZero)
            ' IPI joins the ICMS base only in proportion to ICMSIPI. For example, a base of 800
            ' plus IPI of 40 with ICMSIPI 1 gives 840.
            vIcms = vIcms + (vIpi * drItem.Item("ICMSIPI"))
            ' With AICMS 18, a base of 840 yields an aIcms of 151.20. This is the amount later
            ' subtracted from ST and from the PIS/COFINS bases.
            aIcms = Decimal.Round(vIcms * drItem.Item("AICMS") / 100, curDec.Total, MidpointRounding.AwayFromZero)
            .Item("AICMS") = .Item("AICMS")
            .Item("BCICMS") = vIcms
            .Item("VICMS") = aIcms * .Item("DTICMS")

            '*****************+
            '*** ICMS-ST
            '*****************+
            vBCST = 0
            vIcmsSt = 0

            ' ST starts from vBIPIAUX as left by the ICMS section, not from a separate ST base. It
            ' applies its own BRST reduction.
            aDesc = Decimal.Round(vBIPIAUX * Rbs / 100 * .Item("BRST"), curDec.Unitario, MidpointRounding.AwayFromZero)
            vBCST = Decimal.Round(vBIPIAUX - aDesc, curDec.Total, MidpointRounding.AwayFromZero)
            vBCST = vBCST + (vIpi * .Item("ICMSIPI"))

            aMVA = aMVA * .Item("DTST")
            ' MVA is applied after the reduction and IPI. For example, an ST base of 1000 with an
            ' effective MVA of 40 becomes 1400.
            vBCST = Decimal.Round(vBCST + (vBCST * aMVA / 100), curDec.Total, MidpointRounding.AwayFromZero)
            vIcmsSt = Decimal.Round(vBCST * .Item("AICMSAInterna") / 100, curDec.Total, MidpointRounding.AwayFromZero)
            ' The item's own ICMS is subtracted only when the gross ST is positive. For example,
            ' 1400 at 18% gives 252.00, and minus 151.20 leaves 100.80.
            If vIcmsSt > 0 Then
                vIcmsSt = Decimal.Round(vIcmsSt - aIcms, curDec.Total, MidpointRounding.AwayFromZero)
            End If
            .Item("BCICMSST") = vBCST * .Item("DTST")
            .Item("VICMSST") = vIcmsSt * .Item("DTST")
            ' MVA is overwritten with MVA × DTST, so a later call reads this effective value.
            .Item("MVA") = aMVA

            '*****************+
            '*** PIS-NOVO
            '*****************+
            vBCPIS = 0
            vBAUX1 = 0
            vPIS = 0

            ' PIS is rebuilt from vMercadoria with its own apportionment factor, FSDBCPIS.
            vBIPIAUX = vMercadoria + (vRateio * drRemetente.Item("FSDBCPIS")) - vDescNCPU

            aDesc = Decimal.Round(vBIPIAUX * Rbs / 100 * drItem.Item("BRPIS"), curDec.Unitario, MidpointRounding.AwayFromZero)
            vBCPIS = Decimal.Round(vBIPIAUX - aDesc, curDec.Total, MidpointRounding.AwayFromZero)

            ' The ICMS-, IPI- and ST-factor columns decide whether each of those amounts is
            ' removed from or added to the PIS base.
            vBCPIS = vBCPIS - (aIcms * .Item("ICMSBCPIS"))
            vBCPIS = vBCPIS + (vIpi * .Item("PISIPI"))
            vBCPIS = vBCPIS + (vIcmsSt * .Item("STBCPIS"))

            vBAUX1 = Decimal.Round(vBCPIS * .Item("APIS") / 100, curDec.Total, MidpointRounding.AwayFromZero)
            ' The retention uses the adquirente's rate. The stored value also needs both the
            ' item's DTPIS and the adquirente's RetPIS to be non-zero.
            vPIS = Decimal.Round(vBCPIS * drAdquirente.Item("ARetPIS") / 100, curDec.Total, MidpointRounding.AwayFromZero)
            .Item("BCPIS") = vBCPIS
            .Item("VPIS") = vBAUX1 * .Item("DTPIS")
            .Item("VRetPIS") = (vPIS * .Item("DTPIS")) * drAdquirente.Item("RetPIS")

            '*****************+
            '*** COFINS
            '*****************+
            vBCCOFINS = 0
            vBAUX1 = 0
            vCOFINS = 0

            ' COFINS repeats the PIS steps using the COFINS-specific columns.
            vBIPIAUX = vMercadoria + (vRateio * drRemetente.Item("FSDBCCOFINS")) - vDescNCPU

            aDesc = Decimal.Round(vBIPIAUX * Rbs / 100 * drItem.Item("BRCOFINS"), curDec.Unitario, MidpointRounding.AwayFromZero)
            vBCCOFINS = Decimal.Round(vBIPIAUX - aDesc, curDec.Total, MidpointRounding.AwayFromZero)
            vBCCOFINS = vBCCOFINS - (aIcms * .Item("ICMSBCCOFINS"))
            vBCCOFINS = vBCCOFINS + (vIpi * .Item("COFINSIPI"))
            vBCCOFINS = vBCCOFINS + (vIcmsSt * .Item("STBCCOFINS"))

            vBAUX1 = Decimal.Round(vBCCOFINS * .Item("ACOFINS") / 100, curDec.Total, MidpointRounding.AwayFromZero)
            vCOFINS = Decimal.Round(vBCCOFINS * drAdquirente.Item("ARetCOFINS") / 100, curDec.Total, MidpointRounding.AwayFromZero)
            .Item("BCCOFINS") = vBCCOFINS
            .Item("VCOFINS") = vBAUX1 * .Item("DTCOFINS")
            ' COFINS retention follows the same rule as PIS: rate from the adquirente, gated by
            ' DTCOFINS and RetCOFINS.
            .Item("VRetCOFINS") = vCOFINS * .Item("DTCOFINS") * drAdquirente.Item("RetCOFINS")

            '
            Dim aICMSST As Decimal = .Item("AICMSAInterna")
            Dim aICMSintere As Decimal = .Item("AICMSIntere")
            Dim vDestino As Decimal = 0
            Dim vOrigem As Decimal = 0
            Dim nDifalPTRD As Decimal = nDIFALDestino
            nDTDifal = .Item("DTDifal")
            ' DIFAL is computed only when the interstate rate differs from the internal rate and
            ' the adquirente is not an ICMS contributor. Otherwise both values stay 0.
            If aICMSintere <> aICMSST And Not drAdquirente.Item("ContribuinteICMS") Then
                ' Base × DTDifal × rate difference × share. For example, 1000 × 1 × (18 − 12)% =
                ' 60, and with a destination share of 100 that gives 60 for destination and 0 for
                ' origin.
                vDestino = Decimal.Round(((vIcms * nDTDifal) * ((aICMSST - aICMSintere) / 100)) * (nDifalPTRD / 100), curDec.Total, MidpointRounding.AwayFromZero)
                vOrigem = Decimal.Round(((vIcms * nDTDifal) * ((aICMSST - aICMSintere) / 100)) * ((100 - nDifalPTRD) / 100), curDec.Total, MidpointRounding.AwayFromZero)
            End If
            '
            .Item("VDIFALDESTINO") = vDestino
            .Item("VDIFALORIGEM") = vOrigem
            '
            Dim aFCP As Decimal = .Item("FCP")
            Dim aFCPST As Decimal = .Item("FCPST")
            vFCPST = 0
            vFCP = 0
            '
            If CDec(.Item("VICMSST")) > 0 Then
                vFCP = Decimal.Round((vIcms * (aFCP / 100)), curDec.Total, MidpointRounding.AwayFromZero)
                vFCPST = Decimal.Round((vBCST * (aFCPST / 100)), curDec.Total, MidpointRounding.AwayFromZero)
            Else
                vFCP = Decimal.Round((vIcms * (aFCP / 100)), curDec.Total, MidpointRounding.AwayFromZero)
            End If
            .Item("VFCPST") = vFCPST
            .Item("VFCP") = vFCP
            '
            .Item("VIPICRED") = Decimal.Round(vBCIPI * .Item("IPICRED") / 100, curDec.Total, MidpointRounding.AwayFromZero)
            .Item("VICMSCRED") = Decimal.Round(vIcms * .Item("ICMSCRED") / 100, curDec.Total, MidpointRounding.AwayFromZero)
            .Item("VPISCRED") = Decimal.Round(vBCPIS * .Item("PISCRED") / 100, 2, MidpointRounding.AwayFromZero)
            .Item("VCOFINSCRED") = Decimal.Round(vBCCOFINS * .Item("COFINSCRED") / 100, curDec.Total, MidpointRounding.AwayFromZero)

        End With
        '*****************+
        '*** Fim
        '*****************+
    End Sub

    ''' <summary>
    ''' Gets the three commission rates, lowers the main rate for a discount above the limit, and
    ''' stores rates and values on the row. It always returns 0.
    ''' </summary>
    Public Function ComissaoItem(drItem As DataRow, drCliente As DataRow, drEventos As DataRow, ColQtde As String) As Integer
        Dim GeraComissao As Integer = drEventos.Item("GeraComissao")
        Dim GeraFrete As Integer = drEventos.Item("GeraFrete")

        Dim ret As Integer = 0
        Dim aCom As Decimal
        Dim aComGer As Decimal
        Dim aComPro As Decimal

        ' The rates come back through the ByRef arguments, with client values taking precedence
        ' over item values.
        ComissaoItemRegra(drItem, drCliente, drEventos, aCom, aComGer, aComPro)

        With drItem
            Dim aDesc As Decimal
            aDesc = 0
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++
            If Not String.IsNullOrEmpty(.Item("ADesconto").ToString) Then aDesc = .Item("ADesconto")
            Dim nQtde As Decimal = .Item(ColQtde) : Dim nVenda As Decimal = .Item("PrecoVendido")
            Dim vTotal As Decimal = Decimal.Round(nQtde * nVenda, curDec.Total, MidpointRounding.AwayFromZero)
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++
            If aDesc > 0 And Math.Abs(aCom) > 0 Then
                If .Item("DescontoLimite") > 0 Then
                    If .Item("DescontoLimite") < aDesc Then
                        aCom = Decimal.Round(aCom - ((aDesc - .Item("DescontoLimite")) * .Item("CoefReducao")), curDec.Comissao, MidpointRounding.AwayFromZero)
                    End If
                End If
            End If
            .Item("Comissao") = aCom
            ' Value = line total × rate% × IndTot. For example, 2000 × 2% × 1 = 40.00.
            .Item("VComissao") = Decimal.Round(((vTotal * aCom) / 100) * .Item("IndTot"), curDec.Comissao, MidpointRounding.AwayFromZero)
            '
            .Item("Comissaog") = aComGer
            .Item("VComissaog") = Decimal.Round(((vTotal * aComGer) / 100) * .Item("IndTot"), curDec.Comissao, MidpointRounding.AwayFromZero)
            '
            .Item("Comissaop") = aComPro
            .Item("VComissaop") = Decimal.Round(((vTotal * aComPro) / 100) * .Item("IndTot"), curDec.Comissao, MidpointRounding.AwayFromZero)
        End With

        Return ret
    End Function

    ''' <summary>
    ''' Each rate comes from the client row when it is not null, otherwise from the item row.
    ''' </summary>
    Public Sub ComissaoItemRegra(drItem As DataRow, drCliente As DataRow, drEventos As DataRow, ByRef nComissao As Decimal, ByRef nComissaog As Decimal, ByRef nComissaop As Decimal)
        '
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++
        If Not IsDBNull(drCliente.Item("Comissao")) Then
            nComissao = drCliente.Item("Comissao")
        Else
            nComissao = drItem.Item("Comissao")
        End If
        If Not IsDBNull(drCliente.Item("ComissaoGerente")) Then
            nComissaog = drCliente.Item("ComissaoGerente")
        Else
            nComissaog = drItem.Item("Comissaog")
        End If
        If Not IsDBNull(drCliente.Item("ComissaoPromotor")) Then
            nComissaop = drCliente.Item("ComissaoPromotor")
        Else
            nComissaop = drItem.Item("Comissaop")
        End If
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++
        nComissao = CDec(nComissao)
        nComissaog = CDec(nComissaog)
        nComissaop = CDec(nComissaop)
    End Sub

    ''' <summary>
    ''' Stores the freight percentage and its value for the row, always returning 0.
    ''' </summary>
    Public Function FreteItem(drItem As DataRow, drEventos As DataRow, ColQtde As String) As Integer
        Dim ret As Integer = 0

        Dim nFrete As Decimal = IIf(IsDBNull(drItem.Item("Frete")), 0, drItem.Item("Frete"))
        Dim GeraFrete As Integer = drEventos.Item("GeraFrete")

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim nQtde As Decimal = drItem.Item(ColQtde) : Dim nVenda As Decimal = drItem.Item("PrecoVendido")
        If nQtde = 0 Then nQtde = 0

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim vTotal As Decimal = Decimal.Round(nQtde * nVenda, curDec.Total, MidpointRounding.AwayFromZero)
        drItem.Item("Frete") = nFrete
        ' For example, a line total of 2000 with Frete 1.5 gives a VFrete of 30.00.
        drItem.Item("VFrete") = Decimal.Round((vTotal * nFrete) / 100, curDec.Total, MidpointRounding.AwayFromZero)

        Return ret
    End Function

    ''' <summary>
    ''' Applies a percentage discount to PrecoVenda and stores the result in PrecoVendido. It
    ''' returns 1 on success. It returns 0 when the discount is rejected, and then PrecoVendido is
    ''' left as it was.
    ''' </summary>
    Public Function DescontoItem(drItem As DataRow, ColQtde As String, nDesconto As Decimal, _
                 nComissao As Decimal, VMC As Integer, Optional msg As Integer = 1) As Integer
        Dim ret As Integer = 0

        With drItem
            Dim nQtde As Decimal = .Item(ColQtde)
            ' A zero discount restores the list price and counts as success.
            If nDesconto = 0 Then
                .Item("PrecoVendido") = .Item("PrecoVenda")
                ret = 1
                Return ret
            End If
            Dim nVenda As Decimal = .Item("PrecoVenda") : Dim nVendido As Decimal = .Item("PrecoVendido")

            '+++++++++++++++++++++++++++++++++++++++++++++++++++++
            If Convert.ToDouble(nDesconto) > 99.99 Then
                ' Discounts above 99.99 are refused. msg = 1 shows the message, and the function
                ' exits returning 0.
                If msg = 1 Then MessageBox.Show("Desconto deve ser inferior a 100%", "Pedido de Venda", MessageBoxButtons.OK)
                .Item("PrecoVendido") = nVendido
                Exit Function
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++
            Dim dComissao As Decimal = .Item("DescontoLimite")
            If CDec(.Item("CoefReducao").ToString) > 0 Then
                dComissao = Decimal.Round(.Item("DescontoLimite") + (Math.Abs(nComissao) / .Item("CoefReducao")), curDec.Comissao, MidpointRounding.AwayFromZero)
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++
            If nDesconto > dComissao And VMC = 0 Then
                .Item("PrecoVendido") = nVendido

                ' The minimum price shown is the list price at the ceiling. For example, 50.00 at
                ' 12% gives 44.00.
                nVenda = (nVenda * (100 - dComissao)) / 100
                If msg = 1 Then MessageBox.Show("Desconto acima do permitido.", "Preço Mínimo = R$" & FormatNumber(nVenda, curDec.Unitario, TriState.True, TriState.False, TriState.UseDefault), MessageBoxButtons.OK)
                Exit Function
            End If
            ' The discount always applies to PrecoVenda, not the current PrecoVendido, so repeated
            ' calls do not compound.
            nVendido = Decimal.Round(nVenda - ((nVenda * nDesconto) / 100), curDec.Unitario, MidpointRounding.AwayFromZero)
            .Item("PrecoVendido") = nVendido
            ret = 1
        End With

        Return ret
    End Function

    ''' <summary>
    ''' Checks an item's fiscal data in a fixed order and stops at the first failure. The failure
    ''' text goes into Mula.var, and the function returns False.
    ''' </summary>
    Public Function TributacaoItemValida(rowvd As DataRow, drRemetente As DataRow, drAdquirente As DataRow, Optional boMsg As Boolean = True, Optional Itens As Integer = 0) As Boolean
        ' Mula.var is cleared first, so any text left in it afterwards means the item failed a
        ' check.
        Mula.var = ""
        Dim lOk As Boolean = True
        With rowvd
            Select Case True
                ' Inside a Case, "lOk = (...)" compares rather than assigns. Because lOk stays
                ' True, the Case matches exactly when the condition holds.
                Case _
                lOk = (.Item("Suspenso") = 1 And Itens = 0)
                    ' A suspended product fails only when Itens is 0.
                    Mula.var = "Produto " & rowvd.Item("Codigo").ToString & " Suspenso."
                Case _
                lOk = IsDBNull(.Item("AICMS"))
                    Mula.var = "ICMS não definido de " & drRemetente.Item("UFR") & " para " & drAdquirente.Item("UFA") & "." & Chr(13) & _
                    "Acesse o Menu Fiscal, opção ICMS-UF e cadastre a tributação correta." & Chr(13) & _
                    "Aproveite e verifique aliquota interna.: " & drRemetente.Item("UFR") & " para " & drRemetente.Item("UFR")
                Case _
                lOk = IsDBNull(.Item("CFOP"))
                    Mula.var = "CFOP"
                Case _
                lOk = IsDBNull(.Item("AICMSRInterna"))
                    Mula.var = "ICMS Interno de " & drRemetente.Item("UFR") & " , não definida." & Chr(13) & _
                    "Acesse o Menu Fiscal, opção ICMS-UF e lançe a tributação correta."
            End Select
        End With
        ' Any message fails the item. A missing CFOP returns False without a message box and
        ' leaves "CFOP" in Mula.var for the caller.
        If Mula.var <> "" Then
            If Mula.var <> "CFOP" Then
                If boMsg Then MsgBox(Mula.var, MsgBoxStyle.Information, "Validação do Item")
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a multi-line text explaining why a CFOP could not be resolved. drPedido(0) gives the
    ''' movement type, and the remaining lines come from the regimes, operation, geography, product
    ''' origin and tax flags.
    ''' </summary>
    Public Function DetalhaCFOP(drPedido As Array, drItem As DataRow, drRemet As DataRow, drAdqui As DataRow) As String
        Dim ret As String = "CFOP não definido."
        Dim cSQL As String
        Dim ds As DataTable
        Try
            'Movimento
            Select Case drPedido(0)
                ' Movement types 0 to 3 map to Entrada, Saída, Retorno and Devolução. Any other
                ' value adds no line.
                Case 0 : ret += Chr(13) & "Movimento.: Entrada"
                Case 1 : ret += Chr(13) & "Movimento.: Saída"
                Case 2 : ret += Chr(13) & "Movimento.: Retorno"
                Case 3 : ret += Chr(13) & "Movimento.: Devolução"
            End Select
            'Regime
            cSQL = "Select Regime From RegimeTributario Where CRTNr="
            ds = New DataTable
            ' The same query prefix is completed with the remetente's regime number and then the
            ' adquirente's. If either lookup has no row, the code goes to the Catch block.
            ds = RetDataTable(cSQL & drRemet("CRTRNr"))
            ret += Chr(13) & "Remetente...: " & ds.Rows(0).Item(0)
            ds = RetDataTable(cSQL & drAdqui("CRTANr"))
            ret += "   -   Adquirente.: " & ds.Rows(0).Item(0)
            'Operação
            ret += Chr(13) & "Operação.....: " & drItem.Item("Operacao") & "   -   Uso.: " & drItem.Item("Uso")
            'Origem/Destina
            Select Case True
                ' A country mismatch takes precedence. Otherwise, the same UF means Estadual and a
                ' different UF means Interestadual.
                Case Not (drRemet.Item("Paisr") = drAdqui.Item("Paisa"))
                    ret += "   -   Origem/Destino.: Internacional"
                Case drRemet.Item("UFR") = drAdqui.Item("UFA")
                    ret += "   -   Origem/Destino.: Estadual"
                Case Not (drRemet.Item("UFR") = drAdqui.Item("UFA"))
                    ret += "   -   Origem/Destino.: Interestadual"
            End Select
            'Zona Franca
            Select Case drPedido(0)
                ' On an Entrada, the Zona Franca flag is checked on the remetente. On every other
                ' movement it is checked on the adquirente.
                Case 0
                    If drRemet.Item("ZF") = 1 Then
                        ret += "   -   Zona Franca/ALC"
                    End If
                Case Else
                    If drAdqui.Item("ZF") = 1 Then
                        ret += "   -   Zona Franca/ALC"
                    End If
            End Select
            'Produto próprio?
            If drItem.Item("FabricadoPor") = 1 Then
                ret += Chr(13) & "Produto........: Próprio"
            Else
                ret += Chr(13) & "Produto........: Terceiros"
            End If
            'Origem
            ds = RetDataTable("Select Descricao From TableList Where Nome='ProdOrigem' and Codigo=convert(varchar," & drItem.Item("OrigemNr") & ")")
            ' The product origin description is looked up in TableList under ProdOrigem.
            ret += "   -   Origem.: " & ds.Rows(0).Item(0)
            ds = Nothing
            '
            ret += Chr(13)
            'Redução MVA Isento
            If drItem.Item("STAntecipada") = 1 Then ret += "Substitição Tributária Antecipada   -"
            ' The flags append segments that end with "   -". The final trim removes the trailing
            ' dash that the last segment leaves.
            If drItem.Item("MVA") > 0 Then ret += "   Sob Regime de Substitição Tributária   -"
            If drItem.Item("RB") > 0 Then ret += "   Redução de Base   -"
            If drItem.Item("ICMSIsento") > 0 Then ret += "   Isento"
        Catch ex As Exception
            ' Any failure appends the exception text, logs the whole text, and still returns the
            ' partial description.
            ret += Chr(13) & ex.Message
            DGCodes.AGESaveLog("Fiscal-DetalhaCFOP", ret)
        End Try

        ' The dash is trimmed before the spaces. For example, "Redução de Base   -" ends as
        ' "Redução de Base".
        Return ret.TrimEnd("-").TrimEnd(" ")
    End Function

    ''' <summary>
    ''' Validates a typed sale price by turning it into a discount against PrecoVenda and checking
    ''' that discount against the ceiling. It stores ADesconto and recalculates commission. It
    ''' returns 1 when accepted and 0 otherwise.
    ''' </summary>
    Public Function PrecoVendidoValida(drItem As DataRow, drCliente As DataRow, drEventos As DataRow, vVendido As Decimal, ColQtde As String, VMC As Integer, Optional msg As Integer = 1, Optional ReleaseZero As Boolean = False) As Integer
        Dim ret As Integer = 0
        Mula.var = ""
        With drItem
            Dim nVenda As Decimal = .Item("PrecoVenda")
            Dim nQtde As Decimal = .Item(ColQtde)
            ' A zero list price is replaced by the typed price and saved. This means the discount
            ' is 0 and the division below never divides by zero.
            If nVenda = 0 Then nVenda = vVendido
            .Item("PrecoVenda") = nVenda
            Dim nDesconto As Decimal
            Dim nDescMax As Decimal
            Dim nComissao As Decimal
            Dim nComissaoG As Decimal
            Dim nComissaoP As Decimal
            Select Case True

                ' A zero price is accepted only when ReleaseZero is True, with ADesconto set to 0.
                Case vVendido = 0 And ReleaseZero = True
                    .Item("ADesconto") = 0
                    ret = 1
                Case vVendido = 0 And ReleaseZero = False
                    Mula.var = "Valor do Produto deve ser maior que Zero."

                Case Else

                    ' For example, a list price of 50 and a sale price of 44 give a discount of
                    ' 12. A price above the list price gives a negative result, which is clamped
                    ' to 0.
                    nDesconto = Decimal.Round(100 - ((vVendido / nVenda) * 100), curDec.Desconto, MidpointRounding.AwayFromZero)
                    If nDesconto < 0 Then nDesconto = 0
                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++
                    If Convert.ToDouble(nDesconto) > 99.99 Then
                        Mula.var = "Desconto deve ser inferior a 100%"
                    Else
                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++
                        nDescMax = .Item("DescontoLimite")
                        ' The ceiling is raised by the commission only when CoefReducao is
                        ' positive. It uses the same rates as ComissaoItem and rounds with
                        ' curDec.Desconto.
                        If CDec(.Item("CoefReducao").ToString) > 0 Then
                            ComissaoItemRegra(drItem, drCliente, drEventos, nComissao, nComissaoG, nComissaoP)
                            nDescMax = Decimal.Round(.Item("DescontoLimite") + (Math.Abs(nComissao) / .Item("CoefReducao")), curDec.Desconto, MidpointRounding.AwayFromZero)
                        End If
                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++
                        If nDesconto > nDescMax And VMC = 0 Then
                            nVenda = (nVenda * (100 - nDescMax)) / 100
                            ' In silent mode (msg = 0), an over-limit discount is still stored and
                            ' commission is recalculated, but the function returns 0 with the
                            ' message left in Mula.var.
                            If msg = 0 Then
                                .Item("ADesconto") = nDesconto
                                ComissaoItem(drItem, drCliente, drEventos, ColQtde)
                            End If
                            Mula.var = "Desconto acima do permitido." & Chr(13) & "Preço Mínimo = R$" & FormatNumber(nVenda, curDec.Unitario, TriState.True, TriState.False, TriState.UseDefault)
                        Else
                            ' An accepted discount is stored before ComissaoItem runs, because
                            ' ComissaoItem reads ADesconto.
                            .Item("ADesconto") = nDesconto
                            ComissaoItem(drItem, drCliente, drEventos, ColQtde)
                            ret = 1
                        End If
                    End If
            End Select
        End With
        ' When msg is 1, the message is shown and then cleared. Otherwise it stays in Mula.var for
        ' the caller.
        If msg = 1 And Mula.var <> "" Then
            MessageBox.Show(Mula.var, "Pedido de Venda", MessageBoxButtons.OK)
            Mula.var = ""
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Unlike the other code holders, these fields are Shared and can be read without an instance.
    ''' </summary>
    Public Class NFeCancel
        Public Shared Cancelado As Integer = 102
        Public Shared NoEdit As String = "X0149"
    End Class

    ''' <summary>
    ''' VDNFeStatus compares incoming codes against these fields.
    ''' </summary>
    Public Class NFeStatus
        Public Autorizado As Integer = 100
        Public Cancelado As Integer = 101
        Public Enviado As Integer = 103
        Public Processado As Integer = 104
        Public Processamento As Integer = 105
        Public Denegado As Integer = 110
        Public Rejeitado As Integer = -1
    End Class

    ''' <summary>
    ''' The NF-e event type codes are instance fields, so an instance is needed to read them.
    ''' </summary>
    Public Class NFeEventos
        Public Cancelado As Integer = 110111
        Public SCancelado As Integer = 110112
    End Class

    ''' <summary>
    ''' VDNFeStatus returns one of these two strings as the third element of its result.
    ''' </summary>
    Public Class NFColor
        Public Destaque As String = "229,115,115"
        Public Normal As String = "0,0,0"
    End Class

    ''' <summary>
    ''' Rebuilds the grid with one row per public field of MDFeStatus (name, value), sizes it to its
    ''' rows, and shows it at the given position with focus.
    ''' </summary>
    Public Sub PopMDFeStatus(obGrade As DataGridView, nWidth As Integer, nLeft As Integer, nTop As Integer)
        Dim dh As New MDFeStatus
        With obGrade
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("Status", "Status")
            .Columns("Status").Width = nWidth
            .Columns.Add("StatusNr", "Nº")
            .Columns("StatusNr").Visible = False
            ' GetFields returns public fields without a guaranteed order, so row order is not
            ' fixed by declaration order.
            Dim field As System.Reflection.FieldInfo() = dh.[GetType]().GetFields()
            For index As Int16 = 0 To field.Length - 1
                Dim finfo As System.Reflection.FieldInfo = field(index)
                .Rows.Add(finfo.Name, finfo.GetValue(dh))
            Next
            ' For example, seven fields with 22-pixel rows give a height of 8 × 22 + 3 = 179.
            .Size = New Size(nWidth, (.Rows.Count + 1) * .RowTemplate.Height + 3)
            .Location = New Point(nLeft, nTop)
            .Visible = True
            .Focus()
        End With
    End Sub

    ''' <summary>
    ''' Returns {code, label, color}. For example, "104" gives {"104", "Recebido", Destaque}. Codigo
    ''' must be numeric text because it is compared against integer fields.
    ''' </summary>
    Public Function VDNFeStatus(ByVal Codigo As String) As String()
        Dim dh As New NFeStatus
        Dim cc As New NFColor
        ' Destaque is the default color. Only Autorizado switches it to Normal.
        Dim ret() As String = {"", "", cc.Destaque}
        Select Case Codigo
            Case dh.Enviado, dh.Processamento
                ret(0) = dh.Processamento
                ret(1) = "Processamento"
            Case dh.Processado
                ret(0) = dh.Processado
                ret(1) = "Recebido"
            Case dh.Autorizado
                ret(0) = dh.Autorizado
                ret(1) = "Autorizado"
                ret(2) = cc.Normal
            Case dh.Cancelado
                ret(0) = dh.Cancelado
                ret(1) = "Cancelado"
            Case dh.Denegado
                ret(0) = dh.Denegado
                ret(1) = "Denegado"
            Case Else
                ret(0) = dh.Rejeitado
                ret(1) = "Rejeitado"
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Works like the MDF-e lookup, but for Evento 1 with statuses listed under NFStatus, and
    ''' returns three pieces including the TableList description.
    ''' </summary>
    Public Function VDNFSefazmsg(Codigo As String, Msg As String, Optional sForm As String = "") As String()
        Dim ret As String = ""
        Do
            ' Single quotes in Codigo are doubled before it goes into the SQL literal.
            ret = EXECSQL("Select SF.Status,SF.Mensagem,TL.Descricao From SEFAZMSG SF,TableList TL Where TL.Nome='NFStatus' and TL.Codigo=SF.Status And SF.Evento=1 and SF.Codigo='" & Replace(Codigo, "'", "''") & "'")
            If ret = "" Then
                MessageBox.Show("Mensagem Retorno Sefaz não cadastrada." & Chr(13) & _
                                "Cadastrar mensagem para continuar processamento.", "SEFAZ Mensagem", _
                                MessageBoxButtons.OK, MessageBoxIcon.None)
                Dim aac As New AGEClass.AGESefazMsg
                aac.Evento = "Nota Fiscal Eletrônica"
                aac.EventoNr = 1
                aac.Codigo = Codigo
                aac.Mensagem = Msg
                Mula.var = Json.JsonConvert.SerializeObject(aac)
                ' For "gestaonf", Continue Do jumps to the Loop While test. Since ret is still
                ' empty, the query runs again, just as it does for any other form.
                Select Case sForm.ToLower
                    Case "gestaonf"
                        Continue Do
                End Select
            End If
        Loop While ret = ""
        ' The result is split on tab characters into its pieces.
        Return ret.Split(vbTab)
    End Function

End Module
