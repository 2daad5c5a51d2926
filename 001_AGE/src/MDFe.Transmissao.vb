' Builds, signs and sends an electronic cargo manifest (MDFe) from the form's panels and grids,
' then records the authority's reply in the database and on screen. Transmitir validates the form
' and calls ValidaMDFe, which fills a Manifesto through the AGEMDFe helpers, loads it into the
' shared ACMDFE component and sends it. ValidarRetorno then reads the reply and sets the shared
' nStatus field. The Condicao functions read nStatus to decide which actions are allowed.
' InsControlsGrid, dblclickGrid and ClickAddClose copy data between a panel's text boxes and its
' grid, and close those panels.
Imports System.Xml.Linq
Imports LandeDor.FuncoesBD
Imports ACBrLib.MDFe
Imports ACBrLib.Core
Imports ACBrLib.Core.Eventos

Partial Public Class MDFe
    Inherits Form

    ''' <summary>
    ''' Returns True only when UPDateForm succeeded and a send was attempted. Every other path,
    ''' including a validation message or a send for a number that already exists, returns False.
    ''' </summary>
    Private Function Transmitir(sender As Galdenix.Button) As Boolean
        Dim dkNFe As Panel = Me.Controls("dkNFE")

        ' These are the statuses CondicaoTransmitir also blocks, so a manifest in one of them is
        ' never sent again.
        Select Case nStatus
            Case 100, 101, 132
                Return False
        End Select

        Cursor.Current = Cursors.WaitCursor

        Dim dtCorrente As DateTime = Now()

        ' The emission time shown uses the format held in the "formato" attribute of the control's
        ' Tag XML, so that Tag must parse as XML.
        dkNFe.Controls("dhEmi").Text = dtCorrente.ToString(XElement.Parse(dkNFe.Controls("dhEmi").Tag).@formato)

        calcTotais()

        Dim fgCarregamento As MeGrid.Grid = Me.Controls.Find("fgCarregamento", True).FirstOrDefault
        Dim fgcondutores As MeGrid.Grid = Me.Controls.Find("fgcondutores", True).FirstOrDefault

        ' Cases are tested in order and only the first true one runs. So UPDateForm is called only
        ' when every check above passes and MDFeNr is empty. When MDFeNr is already filled, the
        ' manifest is sent without saving the form.
        Select Case True
            Case dtDocs.Rows.Count = 0
                MessageBox.Show("Necessário inserir ao menos uma Nota Fiscal", "Validação MDFe")
            Case dtVeiculo Is Nothing
                MessageBox.Show("Tabela Veiculo não definida", "Validação MDFe")
            Case dtTransportadora Is Nothing
                MessageBox.Show("Tabela Transportadora não definida", "Validação MDFe")
            ' The grid checks look only at the first row, so a blank first row fails even if later
            ' rows hold data.
            Case FGrade.Rows(0).Cells("ComprovanteNr").FormattedValue = ""
                MessageBox.Show("Necessário pesquisar/inserir NFs.", "Validação MDFe")
            Case fgCarregamento.Rows(0).Cells(0).FormattedValue = ""
                MessageBox.Show("Necessário informar ao menos um Município de Carregamento.", "Validação Percurso")
            Case fgcondutores.Rows(0).Cells(0).FormattedValue = ""
                MessageBox.Show("Necessário informar ao menos um condutor.", "Validação Condutores")
            ' A receipt without a status means an earlier send is still waiting, and sending again
            ' is refused until it has been queried.
            Case (dkNFe.Controls("Recibo").Text <> "" And dkNFe.Controls("Status").Text = "")
                MessageBox.Show("Não definido, click em Consultar Recibo.", "Status Recibo")
            Case Me.Controls("MDFeNr").Text <> ""
                ValidaMDFe(dtCorrente)
            Case UPDateForm()
                ValidaMDFe(dtCorrente)
                Return True
        End Select

        Cursor.Current = Cursors.Default

        Return False
    End Function

    ''' <summary>
    ''' Returns 0 when the issuing company's CNPJ equals the carrier's CNPJCPF, otherwise 1. The
    ''' result is passed to VeiculoTracao as the vehicle-owner indicator.
    ''' </summary>
    Private Function ProprietarioVeiculo() As Integer
        Return IIf(dtEmpresa.Rows(0)("CNPJ") = dtTransportadora.Rows(0)("CNPJCPF"), 0, 1)
    End Function

    Private Sub ValidaMDFe(dhEmi As DateTime)
        ' Starts False and is handed to Configuracao. Its value then reaches ValidarRetorno, where
        ' it decides whether the compressed XML row is written and what XMLInBD is set to.
        Dim bSalvarXML As Boolean = False

        ' The component is created once and reused. If clearing its list fails, it is closed,
        ' disposed and rebuilt, so every send starts from an empty list.
        If ACMDFE Is Nothing Then
            ACMDFE = New ACBrLib.MDFe.ACBrMDFe("[Memory]", "")
        Else
            Try
                ACMDFE.LimparLista()
            Catch ex As Exception
                ACMDFE.Close()
                ACMDFE.Dispose()
                ACMDFE = New ACBrLib.MDFe.ACBrMDFe("[Memory]", "")
            End Try
        End If

        AGEMDFe.Configuracao(ACMDFE, dtEmpresa.Rows(0), dhEmi, Val(Me.Controls("tpAmb").Text), bSalvarXML)
        AGEMDFe.ConfigCertificado(ACMDFE, dtEmpresa.Rows(0), NFeCert, AGEMDI.Handle)

        ' If the service status check fails, nothing is built or sent.
        If AGEMDFe.StatusServico(ACMDFE) = False Then
            ACMDFE.LimparLista()
            Exit Sub
        End If

        ' The following calls each fill one part of the manifest from the form, in the order the
        ' AGEMDFe helpers expect: identification, main product, issuer, loading and route
        ' municipalities, insurance, seals, documents, road modal and totals.
        Dim miMDFe As New Manifesto

        AGEMDFe.IDE(miMDFe.Identificacao, Controls, dtEmpresa.Rows(0), dhEmi, TipoTransporte)

        AGEMDFe.PedidoProdutos(miMDFe.ProdPred, Controls("Serie").Text, Controls("MDFeNr").Text, dtEmpresa.Rows(0), Controls("tpCarga").Text, TipoTransporte, dtDocs.Rows.Count)

        AGEMDFe.Emitente(miMDFe.Emitente, dtEmpresa.Rows(0))

        With Controls("dkCarregamento")
            miMDFe.InfMunCarrega.AddRange(AGEMDFe.MunCarrega(CType(.Controls("fgCarregamento"), MeGrid.Grid)))
            miMDFe.InfPercurso.AddRange(AGEMDFe.Percurso(CType(.Controls("fgPercurso"), MeGrid.Grid)))
        End With

        With Controls("dkSeguros")
            Dim IfSeg As MeGrid.Grid = CType(.Controls("fgSeguros"), MeGrid.Grid)
            miMDFe.Seg.AddRange(AGEMDFe.Seguro(IfSeg, dtEmpresa.Rows(0)("CNPJ")))
        End With

        With Controls("dklacres")
            miMDFe.Lacres.AddRange(AGEMDFe.Lacres(CType(.Controls("fgLacres"), MeGrid.Grid)))
        End With

        AGEMDFe.Doc(miMDFe.InfDoc, dtDocs, Val(Me.Controls("tpEmit").Text), TVUnidades)

        Dim ModalRodo As New ModalRodoMDFe

        Dim fgContratantes As MeGrid.Grid = Me.Controls("dkContratantes").Controls("fgContratantes")
        Dim fgCiots As MeGrid.Grid = Me.Controls("dkContratantes").Controls("fgciot")
        Dim fgPedagios As MeGrid.Grid = Me.Controls("dkPedagios").Controls("fgPedagios")

        AGEMDFe.ModalRodo(ModalRodo, dtTransportadora.Rows(0), fgContratantes, fgCiots, fgPedagios)

        With Me.Controls("dkCondutores")
            AGEMDFe.VeiculoTracao(ModalRodo.VeicTracao, dtVeiculo.Rows(0), CType(.Controls("fgCondutores"), MeGrid.Grid), ProprietarioVeiculo(), dtTransportadora.Rows(0))

            ModalRodo.Reboque.AddRange(AGEMDFe.Reboque(CType(.Controls("fgReboques"), MeGrid.Grid)))
        End With

        With Me.Controls("dkNFe")
            AGEMDFe.Total(miMDFe.Tot, .Controls("qDocs").Text, .Controls("qCarga").Text, .Controls("vCarga").Text, Me.Controls("tpEmit").Text)
        End With

        ' The road modal is attached only after its vehicle, drivers and trailers are filled.
        miMDFe.Modal = ModalRodo

        Try
            ACMDFE.CarregarManifesto(miMDFe)

            ' ou utilize o método abaixo para validar todas as regras de negócio antes de assinar
            Dim vErros = ACMDFE.ValidarRegrasdeNegocios()

            ' A non-empty business-rule result stops the process before signing. Only the error
            ' text is shown, and ValidarRetorno is not called.
            If vErros <> "" Then
                MessageBox.Show(vErros)
            Else
                ' Neste ponto o XML deve estar incluido na lista e validado
                ' Assine o arquivo
                ACMDFE.Assinar()

                ' Então Valide o XML com o Schema
                ACMDFE.Validar()

                Dim Resposta As New ACBrLib.Core.DFe.EnvioRetornoResposta
                ' Envio qual será o lote a ser enviado
                ' True aguarda o processamento síncrono para retornar o protocolo de autorização
                Resposta = ACMDFE.Enviar(1, True, True)

                ' Runs while the manifest is still in ACMDFE's list, so ValidarRetorno can read it
                ' with ObterXml(0). The list is cleared only afterwards.
                ValidarRetorno(Resposta, bSalvarXML)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        ACMDFE.LimparLista()

        miMDFe = Nothing

    End Sub

    Private Sub ValidarRetorno(Resposta As ACBrLib.Core.DFe.EnvioRetornoResposta, SaveBD As Boolean)
        ' 105 is the default. When the reply or its Envio part is missing, cStat stays 105 and
        ' nStatus becomes 0, and the 105 branch below still marks the documents as delivered.
        Dim cStat As Integer = 105
        Dim xMotivo As String = ""
        Dim nProt As String = ""
        Dim nRecibo As String = Resposta?.Envio?.NRec
        Dim chaveDFE As String = ""

        Select Case True
            Case Resposta Is Nothing
                xMotivo = "Aguardando resposta da SEFAZ."
                nStatus = 0
            Case Resposta.Envio Is Nothing
                xMotivo = "Aguardando resposta da SEFAZ."
                nStatus = 0
            ' When the lot status is 100, cStat, nStatus, protocol and key come from the
            ' per-document item response. Any other lot status sets nStatus to 0 and keeps the
            ' lot's cStat and reason.
            Case Resposta.Envio.CStat = 100
                Dim ItemResp As New ACBrLib.Core.DFe.RetornoItemResposta
                ItemResp = Resposta.Envio.ItemResposta
                cStat = ItemResp.cStat
                xMotivo = ItemResp.xMotivo
                nStatus = cStat
                nProt = ItemResp.nProt
                chaveDFE = ItemResp.chDFe
            Case Else
                xMotivo = Resposta.Envio.XMotivo
                cStat = Resposta.Envio.CStat
                nStatus = 0
        End Select

        ' Item1 holds rows affected, Item2 the message shown to the user, and Item3 the detail for
        ' the log.
        Dim ExecException As (Integer, String, String) = (0, "", "")

        ' CInt(True) is -1 in VB, so Math.Abs turns SaveBD into 1 or 0 for XMLInBD.
        Dim SqlQuery As String = String.Format("UPDate MDFe Set Status={0},XMLInBD={1},UserAlt={2},Atualizado ='{3:yyyyMMdd HH:mm:ss.fff}'", nStatus, Math.Abs(CInt(SaveBD)), Aplicacao.DBNumber(AGEDeclares.EPC.UserNr), Now)

        ' Protocol and access key are written only when the reply carried them, so a rejected send
        ' does not blank values already stored.
        If nProt <> "" Then
            SqlQuery &= ",Protocolo=@Protocolo"
        End If

        If chaveDFE <> "" Then
            SqlQuery &= ",ChaveAcesso=@ChaveAcesso"
        End If

        SqlQuery &= String.Format(" Where PVendaNr={0} And Serie =@Serie And MDFeNr={1}", Aplicacao.DBNumber(Me.Controls("PVendaNr").Text), Aplicacao.DBNumber(Me.Controls("MDFeNr").Text))

        Using tr = ETL.[Global].SQLConnect.BeginTransaction
            Try
                Using cmd = New SqlClient.SqlCommand With {.CommandText = SqlQuery, .Connection = ETL.[Global].SQLConnect, .Transaction = tr}
                    ' Both parameters are always added. The statement uses them only when the
                    ' matching placeholders were appended above.
                    cmd.Parameters.AddWithValue("@Protocolo", nProt)
                    cmd.Parameters.AddWithValue("@ChaveAcesso", chaveDFE)
                    cmd.Parameters.AddWithValue("@Serie", Me.Controls("Serie").Text)
                    ExecException.Item1 = cmd.ExecuteNonQuery
                    ' An update that matches no row is treated as a failure. The transaction is
                    ' rolled back and the message is shown but not logged, because Item3 stays
                    ' empty.
                    If ExecException.Item1 = 0 Then
                        Throw New AGEClass.DataException($"Não foi possível atualizar MDFe{ControlChars.Cr}Chave: {chaveDFE} - Protocolo: {nProt} - Recibo: {nRecibo}")
                    End If
                End Using
                tr.Commit()
            Catch ex As AGEClass.DataException
                tr.Rollback()
                ExecException.Item1 = 0
                ExecException.Item2 = ex.Message
            Catch ex As Exception
                tr.Rollback()
                ExecException.Item1 = 0
                ExecException.Item2 = $"Não foi possível atualizar MDFe{ControlChars.Cr}Chave: {chaveDFE} - Protocolo: {nProt} - Recibo: {nRecibo}"
                ExecException.Item3 = $"{ex.Message}{ControlChars.Cr}{SqlQuery}"
            End Try

            ' Only unexpected exceptions fill Item3, so only they reach the log.
            If ExecException.Item3 <> "" Then DGCodes.AGESaveLog($"{Name}-ValidarRetorno", ExecException.Item2, ExecException.Item3)
        End Using

        If ExecException.Item1 > 0 Then
            ' The reason text is cut to 250 characters only when the status update succeeded.
            If xMotivo.Length > 250 Then xMotivo = xMotivo.Substring(0, 250)
        End If

        Select Case cStat
            ' For 100 or 105, every document in dtDocs is marked as delivered in memory, whether
            ' or not the XML row below is saved.
            Case 105, 100
                For Each Doc As DataRow In dtDocs.Rows
                    Doc("Entregue") = True
                Next

                If SaveBD Then
                    Dim SqlxmlMDFe As String

                    ' The XML insert runs outside the status transaction. The outer Try catches
                    ' failures while building or compressing the XML, and the inner Try catches
                    ' database failures.
                    Try
                        SqlxmlMDFe = String.Format("Insert Into MDFeXML(PVendaNr,Serie,MDFeNr,XML) Values({0},@Serie,
{1},@XML)", Aplicacao.DBNumber(Me.Controls("PVendaNr").Text), Aplicacao.DBNumber(Me.Controls("MDFeNr").Text))

                        Dim XMLComprimido As String = AGECompress.StringCompressor.CompressString(ACMDFE.ObterXml(0))

                        Try
                            Using cmd As New SqlClient.SqlCommand With {.CommandText = SqlxmlMDFe, .Connection = ETL.[Global].SQLConnect}
                                cmd.Parameters.AddWithValue("@Serie", Me.Controls("Serie").Text)
                                cmd.Parameters.AddWithValue("@XML", XMLComprimido)
                                ExecException.Item1 = cmd.ExecuteNonQuery()
                                If ExecException.Item1 = 0 Then
                                    Throw New AGEClass.DataException($"MDFe {Me.Controls("Serie").Text} - {Me.Controls("MDFeNr").Text}, não foi possível gravar XML")
                                End If
                            End Using
                        Catch ex As AGEClass.DataException
                            ExecException.Item2 = ex.Message
                        Catch ex As Exception
                            ExecException.Item1 = 0
                            ExecException.Item2 = $"MDFe {Me.Controls("Serie").Text} - {Me.Controls("MDFeNr").Text}, não foi possível gravar XML"
                            ExecException.Item3 = $"{ex.Message}{ControlChars.Cr}{SqlxmlMDFe}{ControlChars.Cr}{ACMDFE.ObterXml(0)}"
                        End Try

                    Catch ex As Exception
                        ExecException.Item1 = 0
                        ExecException.Item2 = $"MDFe {Me.Controls("Serie").Text} - {Me.Controls("MDFeNr").Text}, não foi possível gravar XML"
                        ExecException.Item3 = ex.Message
                    End Try

                    If ExecException.Item3 <> "" Then DGCodes.AGESaveLog($"{Name}-ValidarRetorno", ExecException.Item2, ExecException.Item3)

                End If
        End Select

        ' Printing is enabled only at status 100, the same test CondicaoAprovado uses.
        Me.Controls("cmdImprimir").Enabled = (nStatus = 100)

        With Me.Controls("dkNFe")
            ' nStatus is converted to text and parsed as an AGEMDFe.Retorno member. Underscores in
            ' the member name are shown as spaces.
            .Controls("StatusD").Text = [Enum].Parse(GetType(AGEMDFe.Retorno), nStatus).ToString.Replace("_", " ")
            .Controls("MsgSefaz").Text = xMotivo
            .Controls("Status").Text = nStatus
            .Controls("ChaveAcesso").Text = chaveDFE
            .Controls("Protocolo").Text = nProt
            .Controls("XMLInBD").Text = Math.Abs(CInt(SaveBD))
        End With

        ToolsButtons()

        ShowPanel(CType(Me.Controls("Tools").Controls("opNFe"), Galdenix.Button))

        AGEMDFe.VDTBSefazmsg(cStat, xMotivo)

        ' The final message joins the authority's code and reason with any database error from
        ' Item2.
        MessageBox.Show($"{cStat} -{xMotivo}{ControlChars.Cr}{ExecException.Item2}", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    Private Function CondicaoAprovado() As Boolean
        Return (nStatus = 100)
    End Function

    ''' <summary>
    ''' Returns True only for status -1 or 0. InsControlsGrid uses it to refuse grid edits once the
    ''' manifest has any other status.
    ''' </summary>
    Private Function CondicaoCarteira() As Boolean
        Dim bEnabled As Boolean = True
        Select Case nStatus
            Case -1, 0
            Case Else
                bEnabled = False
        End Select
        Return bEnabled
    End Function

    ''' <summary>
    ''' Returns False for 100, 101 and 132, matching the guard at the start of Transmitir.
    ''' </summary>
    Private Function CondicaoTransmitir() As Boolean
        Dim bEnabled As Boolean = True
        Select Case nStatus
            Case 100, 101, 132
                bEnabled = False
            Case Else
        End Select
        Return bEnabled
    End Function

    ''' <summary>
    ''' Returns True only for 100, 101 and 132, the same statuses that block transmission.
    ''' </summary>
    Private Function CondicaoImprimir() As Boolean
        Dim bEnabled As Boolean = True
        Select Case nStatus
            Case 100, 101, 132
            Case Else
                bEnabled = False
        End Select
        Return bEnabled
    End Function

    ''' <summary>
    ''' Returns False only when both the access key and the receipt are empty, since a query needs
    ''' at least one of them.
    ''' </summary>
    Private Function CondicaoConsultar() As Boolean
        Dim bEnabled As Boolean = True
        Dim Pn As Control = Me.Controls("dkNFe")
        Select Case True
            Case Pn.Controls("ChaveAcesso").Text = "" And Pn.Controls("Recibo").Text = ""
                bEnabled = False
            Case Else
        End Select
        Return bEnabled
    End Function

    ''' <summary>
    ''' Copies the panel's text boxes into a grid row. Returns False only when the current status
    ''' forbids edits. A missing required field also returns True, but only moves focus.
    ''' </summary>
    Private Function InsControlsGrid(sender As Galdenix.Button) As Boolean
        Dim Pn As Panel = sender.Parent

        Dim IfGrid As MeGrid.Grid = Pn.Controls(OForm.XETag.Attribute(sender, "grid"))

        Dim NotifyRelation As String = OForm.XETag.Attribute(IfGrid, "notifyrelation")

        ' Only text boxes whose "relation" tag matches the grid's notifyrelation take part.
        Dim Controls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Pn.Controls.OfType(Of TextBox), "relation", False, NotifyRelation)

        ' Finds the first empty text box, in tab order, whose nullvalue attribute is "0". While
        ' any exists, nothing is inserted and that box is named in GoFocus.
        Dim Ctrl As TextBox = Controls.OrderBy(Function(C) C.TabIndex).Where(Function(X) X.Text = "" And OForm.XETag.Attribute(X, "nullvalue") = "0").FirstOrDefault

        Select Case True
            Case Ctrl IsNot Nothing

                sender.GoFocus = Ctrl.Name

            Case CondicaoCarteira() <> True

                Return False

            Case Else

                With IfGrid

                    Dim nRows As Integer = 0

                    Dim ColCount As String = OForm.XETag.Attribute(IfGrid, "colcount")
                    Dim FindRow As String() = OForm.XETag.Attribute(IfGrid, "findrow").Split(","c)

                    ' A row matches when every column named in findrow equals the text box of the
                    ' same name. A match is overwritten in place and keeps its number.
                    Dim Rw As DataGridViewRow = .Rows.OfType(Of DataGridViewRow).Where(Function(R) FindRow.All(Function(F) R.Cells(F).FormattedValue = Pn.Controls(F).Text)).FirstOrDefault

                    Dim bExist As Boolean = Rw IsNot Nothing

                    If ColCount = "" Then
                        ColCount = "Item"
                    End If

                    If bExist = False Then
                        ' New rows get the maximum of the numbering column plus one. Blank cells
                        ' count as 0 through Val, so with Items 1 and 2 and a blank row, the next
                        ' number is 3. The first row with a blank number cell receives the data.
                        nRows = .Rows.OfType(Of DataGridViewRow).Max(Function(R) Val(R.Cells(ColCount).Value)) + 1
                        Rw = .Rows.OfType(Of DataGridViewRow).Where(Function(R) R.Cells(ColCount).FormattedValue = "").FirstOrDefault
                    Else
                        nRows = Rw.Cells(ColCount).Value
                    End If

                    ' The grid is expected to hold preset blank rows. When none is left, the
                    ' insertion limit message is shown.
                    If Rw IsNot Nothing Then

                        Pn.Controls(ColCount).Text = nRows

                        For Each Ctl As Control In Controls
                            Rw.Cells(Ctl.Name).Value = Ctl.Text
                        Next

                        ' New rows on a manifest that already has a number are checked by
                        ' IIControlsGrid. On a message, the row is removed and a blank one added
                        ' back, so the grid keeps its row count.
                        If Me.Controls("MDFeNr").Text <> "" And bExist = False Then
                            Dim Msg As String = IIControlsGrid(Rw, bExist = False)
                            If Msg <> "" Then
                                .Rows.Remove(Rw)
                                .Rows.Add()
                                MessageBox.Show(Msg, Me.Text, MessageBoxButtons.OK)
                            End If
                        End If
                    Else
                        MessageBox.Show("Limite de Inserção esgotado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    End If
                End With
                ' The text boxes are cleared whenever an insertion was attempted, even when it
                ' failed the limit or IIControlsGrid check.
                OForm.Controls.ClearControls(Controls)
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Does the reverse of InsControlsGrid: loads the double-clicked row into the related text
    ''' boxes and focuses the first of them.
    ''' </summary>
    Private Sub dblclickGrid(dgr As DataGridViewRow)
        Dim Pn As Panel = dgr.DataGridView.Parent

        Dim NotifyRelation As String = OForm.XETag.Attribute(dgr.DataGridView, "notifyrelation")

        Dim Controls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Pn.Controls.OfType(Of TextBox), "relation", False, NotifyRelation)

        OGrid.Funcs.DGRowOfControls(dgr, Controls)

        Controls.First.Focus()

    End Sub

    ''' <summary>
    ''' Hides the button's panel and focuses the control whose window handle is stored in the
    ''' panel's "focusfound" tag attribute.
    ''' </summary>
    Private Function ClickAddClose(sender As Galdenix.Button) As Boolean
        sender.Parent.Visible = False
        Dim focusctrl As String = OForm.XETag.Attribute(sender.Parent, "focusfound")
        Control.FromHandle(CLng(focusctrl)).Focus()
        Return True
    End Function

End Class
