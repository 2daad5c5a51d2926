' Billing form logic for sales orders: pick a fiscal document type, load the issuing company and
' its digital certificate, add orders to the in-memory dtPedido table after rule checks, and total
' each order from the item table DTItens. Most steps are driven by XML stored in control Tag
' properties. Attributes such as relation, query/number, error, notify and focusfound choose which
' controls are filled, which SQL runs and where messages appear. EscComprovante must fill
' dtComprovante before FATRegras reads its first row, and InitDTPedido must set dtPedido's key
' before FinddtPedido searches it. Messages are shown through the Noticia error provider.
Imports System.Security.Cryptography.X509Certificates
Imports AGEDeclares
Imports DBSQL.Funcs
Imports MeGrid
Imports OForm
Imports OGrid.Funcs

Partial Public Class FATVendas
    Inherits System.Windows.Forms.Form

#Region "Documento Fiscal"


    ''' <summary>
    ''' Recomputes every total on one order row from the DTItens rows of that order, so it must run
    ''' after the order's items are loaded.
    ''' </summary>
    Private Sub CalcTotalRowPedido(ByRef rowPedido As DataRow)
        With rowPedido
            ' DataTable.Compute filter that limits all sums below to the items of this order:
            ' Serie as a quoted string and PedidoNr formatted by Aplicacao.DBNumber.
            Dim filter As String = "Serie='" & .Item("Serie").ToString & "' And PedidoNr=" & Aplicacao.DBNumber(.Item("PedidoNr"))
            Dim vTTT, vPIS, vCOFINS, vRetPIS, vRetCOFINS, vFrete, vSeguro, vOutros, VLProd, vDESC, total, vSeg As Decimal
            Dim dbValue As Object
            vTTT = 0
            vFrete = 0
            vSeguro = 0
            vOutros = 0
            VLProd = 0
            vDESC = 0
            total = 0
            Dim frmatt As String = ""

            'Totaliza Merecadoria Conforme Imposto
            For Each dg As DataGridViewColumn In OGrid.Funcs.SelectCols(CType(Controls("dgDados"), Grid), "notify", {"1"})
                ' Each grid column flagged notify=1 carries XML in its header tag. It is summed
                ' into the order column of the same name, or from the item column named by
                ' aliasins when that attribute is set.
                vTTT = 0
                Dim Xml As XElement = XElement.Parse(CStr(dg.HeaderCell.Tag))
                frmatt = IIf(Xml.@aliasins = "", dg.Name, Xml.@aliasins)
                ' The where attribute is appended verbatim to the filter, so it must be a valid
                ' continuation of the expression, such as a leading And clause. Compute returns
                ' DBNull when no item matches, which leaves the column at 0.
                dbValue = DTItens.Compute("Sum(" & frmatt & ")", filter & Xml.@where)
                If Not IsDBNull(dbValue) Then
                    vTTT = CDec(Decimal.Parse(CStr(dbValue)).ToString)
                End If
                .Item(dg.Name) = vTTT
            Next

            ' Gross and net weights are recomputed from the items only when the order has no
            ' Romaneio (null or 0); otherwise the stored weights are kept.
            If IsDBNull(.Item("Romaneio")) OrElse .Item("Romaneio") = 0 Then
                vTTT = CDec(Decimal.Parse(CStr(DTItens.Compute("Sum(GPesoBruto)", filter))).ToString)
                .Item("PesoBruto") = vTTT

                vTTT = CDec(Decimal.Parse(CStr(DTItens.Compute("Sum(GPesoLiquido)", filter))).ToString)
                .Item("PesoLiquido") = vTTT
            End If

            ' Null freight, insurance, surcharge and rebate values count as 0. vPIS, vCOFINS and
            ' the retained taxes below are parsed without a null check.
            vFrete = Decimal.Parse(CStr(IIf(IsDBNull(.Item("Frete")), 0, .Item("Frete"))))       'A
            vSeguro = Decimal.Parse(CStr(IIf(IsDBNull(.Item("Seguro")), 0, .Item("Seguro"))))   'A
            vOutros = Decimal.Parse(CStr(IIf(IsDBNull(.Item("Acrescimos")), 0, .Item("Acrescimos"))))   'A
            vDESC = Decimal.Parse(CStr(IIf(IsDBNull(.Item("Abatimento")), 0, .Item("Abatimento"))))
            vPIS = Decimal.Parse(CStr(.Item("vPIS")))                     'A
            vCOFINS = Decimal.Parse(CStr(.Item("vCOFINS")))                 'A
            vRetPIS = Decimal.Parse(CStr(.Item("vRetPIS")))
            vRetCOFINS = Decimal.Parse(CStr(.Item("vRetCOFINS")))

            ' Goods value counts only items with IndTot=1, so items flagged otherwise add nothing
            ' to ValorNF.
            VLProd = Decimal.Parse(CStr(DTItens.Compute("Sum(vMercadoria)", filter & " and IndTot=1")))                    'O
            total = Decimal.Parse(CStr(.Item("tDesconto")))
            'Calculo Total Nota

            For Each idx As String In {"tDesconto", "ValorNF", "vFinanceiro", "VLBase"}
                ' These four columns may be ReadOnly in the bound table, and writing a ReadOnly
                ' DataColumn throws, so they are unlocked before the assignments below.
                .Table.Columns(idx).ReadOnly = False
            Next

            'Soma todos os Itens de Impostos que compoem o Valor Total da Nota,
            'Sob agrupamento do Pedido
            .Item("ValorNF") = Decimal.Add(Decimal.Add(Decimal.Add(Decimal.Add(Decimal.Add(Decimal.Add(VLProd - total,
                               CDec(.Item("VIPI"))),
                               CDec(.Item("VICMSST"))),
                               CDec(.Item("VFCPST"))),
                               vFrete),
                               vSeguro),
                               vOutros)

            'Soma todos os Itens de Impostos que compoem o Valor FINANCEIRO da Fatura
            'Desconsiderando o Valor de Impostos RETIDOS
            vSeg = (CDec(.Item("ValorNF")) - vDESC - vRetPIS - vRetCOFINS) * CInt(.Item("GeraFatura"))
            ' vFinanceiro = (ValorNF - Abatimento - vRetPIS - vRetCOFINS) × GeraFatura, so a
            ' GeraFatura of 0 zeroes it. Example: ValorNF 1100, Abatimento 10, retentions 6.50 and
            ' 30, GeraFatura 1 gives 1053.50. VLBase receives the same value. The ValorNF above is
            ' goods minus tDesconto plus IPI, ICMS-ST, FCP-ST, freight, insurance and surcharges.
            ' Example: 1000 - 50 + 100 + 30 + 0 + 20 gives 1100.
            .Item("vFinanceiro") = vSeg
            .Item("VLBase") = vSeg
        End With
    End Sub


    Private Sub ResizeCol()
        ' VB's CInt(True) is -1, so -CInt(vs.Visible) is 1 when the vertical scrollbar shows and 0
        ' otherwise. Example: LastCol 120 with a visible 17-pixel bar gives a width of 137.
        Dim vs As VScrollBar = dg.Controls.OfType(Of VScrollBar).SingleOrDefault
        With dg.Columns("ValorNF")
            .Width = LastCol + (vs.Width * (-CInt(vs.Visible)))
        End With
    End Sub

    Private Sub ClearGradeRelation()
        ' Empties the controls listed in CtrlsGrade and drops the selection in dgDados, used when
        ' an order fails the rules.
        OForm.Controls.ClearControls(CtrlsGrade)
        CType(Controls("dgdados"), Grid).ClearSelection()
    End Sub

    Private Sub SetTables()
        ' Starts dtEmpresa empty; PosPVendaNr later replaces it with a copy of the company row.
        dtEmpresa = New DataTable With {
            .TableName = "Empresa"
        }
        Dim xGet() As String = GetQuery(Me.Name, "DevCompra", "GetDocs")

        ' Only the first string returned by GetQuery, the SQL text, is kept.
        sqlDocRef = xGet(0)

    End Sub
    '2
    Private Function EscComprovante(sender As System.Windows.Forms.Control, dgr As DataGridViewRow) As Boolean
        For Each T As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "notify", False, "H.")
            T.Enabled = True
        Next
        ' Copies the chosen grid row into the controls named by the relation attribute of the
        ' sender's tag.
        Dim xE As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim enabledCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", True, xE.@relation)
        OForm.Funcs.DROfControls(enabledCtrls, dgr.DataBoundItem.Row)
        dtComprovante = New DataTable
        ' Clone copies only the schema and ImportRow adds the chosen row. This makes a one-row
        ' editable copy that FATRegras compares orders against through Rows(0).
        dtComprovante = DirectCast(dgr.DataGridView.DataSource, DataTable).Clone

        dtComprovante.ImportRow(dgr.DataBoundItem.Row)

        For Each c As DataColumn In dtComprovante.Columns
            c.ReadOnly = False
        Next
        Return True
    End Function

    '5
    Private Function EscPVenda(sender As System.Windows.Forms.Control, dgr As DataGridViewRow) As Boolean
        Dim xE As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim enabledCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", True, xE.@relation)

        OForm.Funcs.DROfControls(enabledCtrls, dgr.DataBoundItem.Row)
        ' ReadTable's result decides success. On failure the error icon is positioned and the
        ' related controls are cleared, so no partial selection remains.
        Dim enc As Boolean = OForm.Funcs.ReadTable(Controls("PVendaNr"))
        If Not enc Then
            PositionError(Controls("PVendaNr"))
            OForm.Controls.ClearControls(enabledCtrls)
        End If
        Return enc
    End Function

    Private Function PosPVendaNr(sender As System.Windows.Forms.TextBox, dt As DataTable) As Boolean
        Dim enc As Boolean = False
        Noticia.Clear()
        Dim v = True
        ' Comparing v (True) with the condition simply tests the condition. The PIN must be
        ' filled, and a certificate must exist either as a store reference (NFeCertificado) or as
        ' stored bytes (CertDigital).
        If v = (dt.Rows(0).Item("NFEPin").ToString = "") Then
            ShowNoticia(sender, "Empresa: " & sender.Text & vbCr & "Necessário informar senha do certificado." & vbCr & vbCr & "Acesse menu Administração -> Empresa e cadastre a senha do certificado")
        ElseIf v = ((dt.Rows(0).Item("NFeCertificado").ToString = "") And (dt.Rows(0).Item("CertDigital") Is DBNull.Value)) Then
            ShowNoticia(sender, "Empresa: " & sender.Text & vbCr & "Necessário informar certificado." & vbCr & vbCr & "Acesse menu Administração -> Empresa e cadastre certificado e senha")
        Else
            Mula.var = ""
            Owner.Controls("CallFunctions").Text = CStr(CInt(Me.Handle))
            ' The stored PIN is decoded only for loading the certificate and is blanked after both
            ' branches.
            Dim Pin As String = AUTIOSQL.DeCodpwds(dt.Rows(0).Item("NFePIN").ToString)
            Mula.var = ""
            ' An empty NFeCertificado means the certificate is built from the CertDigital bytes
            ' with the PIN. A wrong PIN or damaged bytes make the X509Certificate2 constructor
            ' throw, and the catch shows that message.
            If dt.Rows(0).Item("NFeCertificado").ToString = "" Then
                'Inicializando certificado A1
                Try
                    Dim bCertd As Byte() = CType(dt.Rows(0).Item("CertDigital"), Byte())
                    Me.NFeCert = New X509Certificate2(bCertd, Pin)
                    If Me.NFeCert IsNot Nothing Then
                        ' On success the company row is kept in dtEmpresa, pushed into the form's
                        ' controls, and its DIFALDestino is handed to clsPerson.
                        Me.dtEmpresa = dt.Copy
                        OForm.Funcs.DRControls(dt.Rows(0), Me)
                        Me.clsPerson.DIFALDestino = CInt(dtEmpresa.Rows(0).Item("DIFALDestino"))

                        enc = True
                    Else
                        ShowNoticia(sender, "Empresa: " & sender.Text & vbCr & "Certificado não encontrado.")
                    End If
                Catch ex As Exception
                    ShowNoticia(sender, "Certificado Empresa: " & sender.Text & vbCr & ex.Message)
                End Try
            Else
                ' A filled NFeCertificado makes AGEDocs.GetCertificado supply the certificate
                ' instead; Nothing is reported as not found in the Windows store.
                Me.NFeCert = AGEDocs.GetCertificado(dt.Rows(0).Item("NFeCertificado"))
                If Me.NFeCert IsNot Nothing Then
                    Me.dtEmpresa = dt.Copy
                    OForm.Funcs.DRControls(dt.Rows(0), Me)
                    Me.clsPerson.DIFALDestino = CInt(dtEmpresa.Rows(0).Item("DIFALDestino"))

                    enc = True
                Else
                    ShowNoticia(sender, "Empresa: " & sender.Text & vbCr & "Certificado não encontrado no repositório do Windows.")
                End If


            End If
            Pin = ""
        End If

        If enc Then
            For Each idx As String In {"Serie", "PedidoNr"}
                ' Serie and PedidoNr stay editable only for companies with FatRomaneio = 0. The
                ' focusfound attribute then points at the handle of the control that should get
                ' focus next.
                Me.Controls(idx).Enabled = dt.Rows(0).Item("FatRomaneio") = 0
            Next

            If dt.Rows(0).Item("FatRomaneio") = 0 Then
                OForm.XETag.SetAttribute(sender, "focusfound", CStr(CInt(Me.Controls("Serie").Handle)))
            Else
                OForm.XETag.SetAttribute(sender, "focusfound", CStr(CInt(Me.Controls("Serier").Handle)))
            End If

        End If
        Return enc
    End Function
    '6
    Private Function EscPedidoNr(sender As System.Windows.Forms.Control, dgr As DataGridViewRow) As Boolean

        ' Fills the related controls and reads PedidoNr's table. ReadTable's result is ignored, so
        ' this always reports success.
        Cursor = Cursors.WaitCursor

        Dim xE As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim enabledCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", True, xE.@relation)

        OForm.Funcs.DROfControls(enabledCtrls, dgr.DataBoundItem.Row)

        OForm.Funcs.ReadTable(Controls("PedidoNr"))
        Cursor = Cursors.Default
        Return True

    End Function

#End Region

#Region "Validação"

    Private Sub ShowNoticia(sender As Object, msg As Object)
        ' The control's error attribute is padded with the defaults 3,2 and a leading comma is
        ' trimmed. An empty attribute gives alignment 3 (MiddleRight) with padding 2, while "5,1"
        ' becomes "5,1,3,2" and uses 5 and 1.
        Dim x As String = OForm.XETag.Attribute(CType(sender, Control), "error") & ",3,2"
        Dim d() As String = x.TrimStart(CChar(",")).Split(CChar(","))
        'enderço da imagem no tipo de icone
        Noticia.SetIconAlignment(CType(sender, Control), CType(Convert.ToInt32(d(0)), ErrorIconAlignment))
        'distancia (x,y) da imagem do icone naquele ponto
        Noticia.SetIconPadding(CType(sender, Control), CInt(Convert.ToInt32(d(1))))
        Noticia.SetError(CType(sender, Control), CStr(msg))
    End Sub

    Private Function ClearNoticia(sender As Control) As Boolean
        ' Clears only this control's message and always returns True.
        Noticia.SetError(sender, "")
        Return True
    End Function

#End Region

#Region "getTables"

    '7
    Private Function PosPedidoNr(sender As System.Windows.Forms.TextBox, dt As DataTable) As Boolean
        '-> Próximo
        Cursor = Cursors.WaitCursor

        '->Get após ação de controle
        Dim b As Boolean
        ' The result of PosGetPedido is discarded. The order fields are then blanked for the next
        ' entry, and the function always returns False.
        b = PosGetPedido(sender, dt)

        sender.Text = ""
        Me.Controls("SerieR").Text = ""
        Me.Controls("Romaneio").Text = ""
        Cursor = Cursors.Default
        Return False

    End Function

    Private Function PosGetPedido(sender As System.Windows.Forms.TextBox, dt As DataTable) As Boolean
        '-> Próximo
        Noticia.Clear()

        ' An order already in dtPedido (same Serie and PedidoNr) returns False at once, so it is
        ' never added twice.
        Dim FindSrv As Boolean = FinddtPedido()

        If FindSrv Then Return Not FindSrv

        ' Rule failures show the message on the sender and clear the grid relation before anything
        ' is disabled.
        Dim exError As String = FATRegras(dt.Rows(0))
        If exError <> "" Then
            ShowNoticia(sender, exError)
            ClearGradeRelation()
            Return False
        End If

        ' Once an order has passed the rules, the document type and the sales-point fields are
        ' locked, so orders added later share them.
        For Each idx In {"Comprovantex", "PVendaNr", "PVenda"}
            Controls(idx).Enabled = False
        Next
        For Each col As DataColumn In dt.Columns
            col.ReadOnly = False
        Next

        ' The row is added only when GetItens returns exactly 1. Otherwise dt is cleared, and the
        ' message left in Mula.var, or a default text, is shown.
        Dim xitens As Integer = GetItens(dt.Rows(0))
        If xitens = 1 Then
            dtPedido.ImportRow(dt.Rows(0))
            FindSrv = True
        Else
            dt.Clear()
            dt.Dispose()
            FindSrv = False
            exError = IIf(Mula.var <> "", Mula.var, "Não foi possível ler Itens do Pedido.")
            ShowNoticia(sender, exError)
        End If

        ' The nf.-flagged controls are enabled whenever dtPedido holds at least one order, even
        ' after this attempt failed.
        If dtPedido.Rows.Count > 0 Then
            Dim ctrlNF = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", True, "nf.")
            For Each c As Control In ctrlNF
                c.Enabled = True
            Next
        End If
        Return FindSrv
    End Function
    Private Sub PositionError(sender As Control)
        'Verifica se tem geterror
        Dim x As String = OForm.XETag.Attribute(sender, "error") & ",0,0"
        ' Same parsing as ShowNoticia but with defaults 0,0. Only icon placement is set here; the
        ' message itself is not.
        Dim d() As String = x.TrimStart(CChar(",")).Split(CChar(","))
        'enderço da imagem no tipo de icone
        Noticia.SetIconAlignment(sender, CType(Convert.ToInt32(d(0)), ErrorIconAlignment))
        'distancia (x,y) da imagem do icone naquele ponto
        Noticia.SetIconPadding(sender, CInt(Convert.ToInt32(d(1))))

    End Sub

    Private Sub GetTable(sender As Control, dt As DataTable, drs As List(Of DataRow), Optional eGet As String = "Get")

        ' Rows are cleared first, so an empty SQL text from GetQuery leaves dt empty rather than
        ' stale.
        dt.Rows.Clear()

        Dim xGet As XElement = XElement.Parse(CStr(sender.Tag)).Element(eGet)
        ' The eGet child (default Get) of the sender tag names the query. xs(0) is the SQL and
        ' xs(1) is a comma list of parameter names.
        Dim xs() As String = GetQuery(Me.Name, xGet.@query, xGet.@number)
        If xs(0) = "" Then Exit Sub

        ' The SQL text is rewritten by DoisPontosToParameters before the parameters built below
        ' are bound.
        xs(0) = DBSQL.Funcs.DoisPontosToParameters(xs(0))

        'Atualiza Constroi parametros
        Dim prs As List(Of SqlClient.SqlParameter) = StringDataRowParameters(xs(1), drs)
        ' backdoor para name
        If xs(1) = "Form" Then
            xs(0) = xs(0).Replace(":Form:", "'" & Me.Name & "'")
        End If
        ' Fill opens and closes the connection itself if it is closed. Existing columns of dt are
        ' reused and missing ones are added.
        Using dAdapter As New SqlClient.SqlDataAdapter(xs(0), ETL.[Global].SQLConnect)
            dAdapter.SelectCommand.Parameters.AddRange(prs.ToArray)
            dAdapter.Fill(dt)
        End Using
    End Sub

    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow), Optional skipControl As Boolean = False) As List(Of SqlClient.SqlParameter)
        Dim ctrs As New List(Of Control)
        ' Each name is resolved once, in priority order: a form control found anywhere in the
        ' control tree, then the first row whose table has that column, then DBNull. Example:
        ' "Serie,PedidoNr,Data" with a Serie control and a row holding PedidoNr gives the control
        ' value, the row value and a null.
        Dim ss As String() = Qry.Split(CChar(","))
        Dim prs As New List(Of SqlClient.SqlParameter)
        Dim ctr As Control
        If Not skipControl Then
            For Each s In ss
                ctr = Me.Controls.Find(s, True).FirstOrDefault
                If ctr IsNot Nothing Then
                    ctrs.Add(ctr)
                    ' Reassigning ss does not disturb the loop, because For Each enumerates the
                    ' array it started with; later passes see only the names still unresolved.
                    ss = ss.Where(Function(z) z <> s).ToArray
                End If
            Next
            DBSQL.Funcs.CtrlsParameters(ctrs, prs, False)
        End If
        For Each r In Rows
            For Each s In ss
                If r.Table.Columns.Contains(s) Then
                    prs.Add(New SqlClient.SqlParameter("@" & s, r.Item(s)))
                    ss = ss.Where(Function(z) z <> s).ToArray
                End If
            Next
        Next
        For Each s In ss
            prs.Add(New SqlClient.SqlParameter("@" & s, DBNull.Value))
        Next
        Return prs
    End Function

    Private Sub InitDTPedido()
        Dim xpr As XElement = XElement.Parse(CStr(Me.Controls("PedidoNr").Tag))
        ' The Geti query is run with parameters taken from controls only, since the row list is
        ' empty. It loads dtPedido's schema and starting rows.
        Dim xt As XElement = xpr.Element("Geti")
        Dim xGet As XElement = xt
        Dim xs() As String = GetQuery(Me.Name, xGet.@query, xGet.@number)
        If xs(0) = "" Then Exit Sub
        dtPedido.Rows.Clear()
        Dim prs As New List(Of SqlClient.SqlParameter)
        prs = StringDataRowParameters(xs(1), New List(Of DataRow))

        Using dAdapter As New SqlClient.SqlDataAdapter(xs(0), ETL.[Global].SQLConnect)
            dAdapter.SelectCommand.Parameters.AddRange(prs.ToArray)
            dAdapter.Fill(dtPedido)
        End Using

        ' The Geti element is removed from the PedidoNr tag after it has run, so the tag no longer
        ' carries that query.
        xt.Remove() 'Query Selector já agregado
        With Me.Controls("PedidoNr")
            .Tag = xpr.ToString
        End With

        ' Serie plus PedidoNr becomes the key that FinddtPedido's Rows.Find needs; Find throws on
        ' a table without a primary key.
        dtPedido.PrimaryKey = {dtPedido.Columns("Serie"), dtPedido.Columns("PedidoNr")}

    End Sub

    Private Function FinddtPedido() As Boolean
        Dim r As Boolean = False
        If dtPedido.Rows.Count > 0 Then
            ' The control texts are passed as key values and converted to the key column types by
            ' Find. An empty table skips the search and gives False.
            Dim drPedido As DataRow = dtPedido.Rows.Find({Controls("Serie").Text, Controls("PedidoNr").Text})
            r = drPedido IsNot Nothing
        End If
        Return r
    End Function


#End Region

#Region "Faturamento"

    Private Function FATRegras(drPedido As DataRow) As String
        Dim exError As String = ""
        Dim ImPV As String = "Pedido: " & drPedido.Item("PedidoNr").ToString
        Dim x As String
        ' The checks are tried in order and only the first match is reported: status
        ' Em_Processamento, suspended collaborator when MovimentoNr is 1, a document type
        ' different from dtComprovante's, and then a missing financial account.
        If drPedido.Item("ComprovanteStatus").ToString = CInt(AGENFe.Retorno.Em_Processamento).ToString Then
            exError = "Pedido pendente de Consulta Fiscal." & vbCr & "Menu Fiscal - Gestão de Documento Fiscal"
        ElseIf (drPedido.Item("MovimentoNr") = 1) And (drPedido.Item("Suspenso") = 1) Then
            exError = "Colaborador Suspenso" & vbCr & drPedido.Item("ColaboradorNr").ToString & " - " & drPedido.Item("NomeCurto").ToString
        ElseIf (drPedido.Item("ComprovanteTP") IsNot DBNull.Value) AndAlso (drPedido.Item("ComprovanteTP").ToString <> dtComprovante.Rows(0).Item("ComprovanteTP").ToString) Then
            'Documento já foi faturado
            exError = "Pedido com Documento Fiscal '" & drPedido.Item("Comprovante").ToString & "' pendente de faturamento." & vbCr &
                      "Para faturar como '" & dtComprovante.Rows(0).Item("Comprovantex").ToString & "', acesse Gestão de Documentos Fiscais e realize o cancelamento do documento original."
        ElseIf Not VDContas(drPedido) Then
            exError = "Perfil Financeiro - Contas Financeira não encontrada."
        End If

        drPedido.Table.Columns("ComprovanteStatusx").ReadOnly = False
        ' Runs even when a rule failed. The status number becomes its enum name with spaces for
        ' underscores. A number with no matching member parses back as digits, so the name of
        ' member 0 is used instead.
        x = [Enum].Parse(GetType(AGENFe.Retorno), CStr(drPedido.Item("ComprovanteStatus"))).ToString.Replace("_", " ")
        If IsNumeric(x) Then
            x = [Enum].Parse(GetType(AGENFe.Retorno), 0).ToString.Replace("_", " ")
        End If
        drPedido.Item("ComprovanteStatusx") = x
        ' Returns "" when the order passes. Otherwise it returns "Pedido: <number>", a carriage
        ' return and the message.
        Return IIf(exError = "", "", ImPV & vbCr & exError)
    End Function

    '8
    Private Function EscRomaneio(sender As System.Windows.Forms.Control, dgr As DataGridViewRow) As Boolean
        Dim xE As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim enabledCtrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", True, xE.@relation)
        OForm.Funcs.DROfControls(enabledCtrls, dgr.DataBoundItem.Row)
        ' Same selection pattern as EscPVenda, but a failed read of Romaneio is only returned,
        ' with no error icon or clearing.
        Dim enc As Boolean = OForm.Funcs.ReadTable(Controls("Romaneio"))
        Return enc
    End Function

#End Region

End Class
