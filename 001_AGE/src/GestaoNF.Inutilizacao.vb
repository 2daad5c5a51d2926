' Sends NF-e emails for the rows selected in the grid and voids the invoice number of the current
' row, talking to SEFAZ through an ACBrNFe instance. NFeConfig builds that instance from the
' company row in dtEmpresa (certificate, PIN) and checks service status through SEFAZStatus;
' EDANFE and InutilizaSefaz each get one, use it and then close and dispose it. InutilizaNFe asks
' for confirmation, runs InutilizaSefaz for NF-e rows, and clears the order's invoice fields with
' UPCancelar only after that step succeeds. Database writes share ETL.Global.SQLConnect and commit
' only when a row was affected.
Imports System.Data.SqlClient
Imports System.Xml
Imports ACBrLib.NFe
Imports ACBrLib.Core.DFe
Imports ACBrLib.Core.Mail
Imports System.Xml.Serialization
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Reporting.WinForms
Imports System.Text

Partial Public Class GestaoNF
    Inherits System.Windows.Forms.Form

#Region " FATURAMENTO "

#Region " EDANFE "
    ''' <summary>
    ''' Returns False when the SMTP settings are incomplete, the template can't be read or NFeConfig
    ''' fails; otherwise it returns True once the loop ends, even if some or all sends failed.
    ''' </summary>
    Private Function EDANFE(Sender As Galdenix.Button) As Boolean
        Cursor.Current = Cursors.WaitCursor
        Dim Result As Boolean = False
        ' Settings come from the PVenda row of the header's PVendaNr; only the first returned row
        ' is read.
        Dim QRYMsg As String = "Select NomeCurto,SMTPDFe,SMTPAutentDFe,PortaSMTPDFe,EMailDFe,PWDEmailDFe,SMTPTLSDfe From PVenda " &
            "Where PVendaNr=" & OForm.Funcs.DBNumber(Me.Controls("Header").Controls("PVendaNr"))

        Dim dtSMTP As New DataTable

        Using da As New SqlDataAdapter(QRYMsg, ETL.Global.SQLConnect)
            da.Fill(dtSMTP)
        End Using

        ' Cases are tested in order and the first true one wins, so the row-count test must come
        ' first: the later cases index Rows(0) and would throw on an empty table.
        Select Case True
            Case dtSMTP.Rows.Count = 0
                MessageBox.Show("Não foi possível obter dados de configuração do e-mail",
                "Faturamento", MessageBoxButtons.OK)
            Case dtSMTP.Rows(0)("SMTPDFe").ToString = ""
                MessageBox.Show("Empresa sem SMTP cadastrado." & Chr(13) & Chr(13) & "Não será possível enviar e-mail(s).",
                Me.Text, MessageBoxButtons.OK)
            Case dtSMTP.Rows(0)("PortaSMTPDFE").ToString = ""
                MessageBox.Show("Empresa sem Porta SMTP cadastrada." & Chr(13) & Chr(13) & "Não será possível enviar e-mail(s).",
                Me.Text, MessageBoxButtons.OK)
            Case dtSMTP.Rows(0)("EMailDFe").ToString = ""
                MessageBox.Show("Empresa sem e-mail de envio cadastrado." & Chr(13) & Chr(13) & "Não será possível enviar e-mail(s).",
                Me.Text, MessageBoxButtons.OK)
            Case Else
                Dim Layout As String = ""
                Try
                    ' The template file name is taken from the clicked button's "file" attribute,
                    ' under the HTML folder beside the executable.
                    Layout = File.ReadAllText(Application.StartupPath.ToString & "\\" & "HTML" & "\\" &
                                              OForm.XETag.Attribute(Sender, "file"))
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK)
                    Return False
                End Try

                Dim OK As Boolean
                ' NFeConfig also queries SEFAZ status, so each run starts with a web service call;
                ' on any failure it has already disposed the instance and OK stays False.
                Dim ACNFe As ACBrNFe = NFeConfig(OK)

                If Not OK Then Return False

                With ACNFe.Config.Email
                    .Nome = dtSMTP.Rows(0)("NomeCurto").ToString
                    .Servidor = dtSMTP.Rows(0)("SMTPDFe").ToString
                    .Porta = dtSMTP.Rows(0)("PortaSMTPDFe").ToString
                    ' CBool on the stored text accepts Boolean words or numbers; any other text,
                    ' including an empty one, throws here outside any Try.
                    .SSL = CBool(dtSMTP.Rows(0)("SMTPAutentDFe").ToString)
                    .Conta = dtSMTP.Rows(0)("EMailDFe").ToString
                    .Usuario = dtSMTP.Rows(0)("EMailDFe").ToString

                    .TLS = CBool(dtSMTP.Rows(0)("SMTPTLSDfe").ToString)
                    .IsHTML = True
                    .Confirmacao = True
                    .Priority = MessPriority.MP_high
                    .Codificacao = MimeChar.UTF_8
                    ' The stored password is decoded only after Mula.var is reset and this form's
                    ' handle is written to the owner's CallFunctions control, and Mula.var is
                    ' reset again afterwards; NFeConfig keeps the same order for the certificate
                    ' PIN.
                    AGEDeclares.Mula.var = ""
                    Owner.Controls.Item("CallFunctions").Text = CStr(CInt(Me.Handle))
                    .Senha = AUTIOSQL.DeCodpwds(dtSMTP.Rows(0)("PWDEmailDFe").ToString)
                    AGEDeclares.Mula.var = ""
                End With
                dtSMTP.Dispose()

                Dim ContaEmail As Integer = 0
                ' Only rows flagged EhNFe = 1 that have a non-null EMails cell are sent; other
                ' selected rows are passed over without a message.
                For Each r As DataGridViewRow In FGrade.SelectedRows.Cast(Of DataGridViewRow).Where(Function(linha) linha.Cells("EhNFe").Value = 1 And Not IsDBNull(linha.Cells("EMails").Value))
                    Dim dc As DataRow = (CType(r.DataBoundItem, DataRowView)).Row

                    ' Each row starts from the untouched template, so tags replaced for one
                    ' invoice don't leak into the next.
                    Dim mensagemHTML As String = Layout
                    '--> Substituir as TAGs pelos respectivos campos
                    mensagemHTML = mensagemHTML.Replace("@PVenda", dtEmpresa.Rows(0)("xNome"))
                    mensagemHTML = mensagemHTML.Replace("@NFEmissao", dc.Item("ComprovanteDT"))
                    mensagemHTML = mensagemHTML.Replace("@ComprovanteSerie", dc.Item("ComprovanteSerie"))
                    mensagemHTML = mensagemHTML.Replace("@ComprovanteNr", dc.Item("ComprovanteNr"))
                    mensagemHTML = mensagemHTML.Replace("@ComprovanteChave", dc.Item("ComprovanteChave"))

                    ' With NatOp "Venda", series 1 and number 123 the subject becomes "Nota Fiscal
                    ' Eletrônica - Venda: 1 - 123".
                    Dim AssuntoEmail As String = "Nota Fiscal Eletrônica - " & dc.Item("NatOp") & ": " &
                        dc.Item("ComprovanteSerie") & " - " & dc.Item("ComprovanteNr")

                    ' XMLInBD 1 reads the XML from PedidoVXML; XMLInBD 0 reads it from disk, but
                    ' only when PastaXML is reachable. Any other value, or an unreachable folder,
                    ' skips the row and leaves no mark.
                    If CInt(dc.Item("XMLInBD")) = 1 Then
                        Dim dtXMLBanco As New DataTable
                        Dim QRYXMLBanco As String = "Select ComprovanteXML From PedidoVXML Where Serie=@Serie And PedidoNr=@PedidoNr"

                        Using daXB As New SqlDataAdapter(QRYXMLBanco, ETL.Global.SQLConnect)
                            daXB.SelectCommand.Parameters.AddWithValue("@Serie", dc.Item("Serie"))
                            daXB.SelectCommand.Parameters.AddWithValue("@PedidoNr", dc.Item("PedidoNr"))
                            daXB.Fill(dtXMLBanco)
                        End Using

                        If dtXMLBanco.Rows.Count > 0 Then
                            Try
                                ' The stored XML is compressed, so the first column of the first
                                ' matching row is decompressed before ACBr loads it.
                                ACNFe.CarregarXML(AGECompress.StringCompressor.DecompressString(dtXMLBanco.Rows(0).Item(0)))

                                ACNFe.EnviarEmail(dc.Item("Emails"), dc.Item("ComprovanteChave"), True, AssuntoEmail, mensagemHTML, Nothing, Nothing)
                                ContaEmail += 1
                            Catch ex As Exception
                                MessageBox.Show(ex.Message)
                                ' The first failed send in the database branch ends the whole
                                ' loop. The disk branch does the same.
                                Exit For
                            End Try

                        End If
                    ElseIf CInt(dc.Item("XMLInBD")) = 0 And AGEFileIO.ControlFile.FolderAcess(PastaXML) Then
                        ' Files are grouped as PastaXML + "XML\" + PVendaNr + "\" + year + "-" +
                        ' month; Month is not zero-padded, so for PVendaNr 3 in May the folder
                        ' ends in "XML\3\<year>-5\".
                        Dim PastaDoc As String = String.Format("{0}XML\{1}\{2}-{3}\", PastaXML,
                            CInt(r.Cells("PVendaNr").Value), Year(r.Cells("ComprovanteDT").Value), Month(r.Cells("ComprovanteDT").Value))

                        ' The file name is the access key followed by "-nfe.xml".
                        Dim ArquivoNFe As String = String.Format("{0}{1}-nfe.xml", PastaDoc, r.Cells("ComprovanteChave").Value)

                        If File.Exists(ArquivoNFe) Then
                            Dim XMLDoc As New StringBuilder("", 1024)

                            Using read As New StreamReader(ArquivoNFe)
                                XMLDoc.Append(read.ReadToEnd)
                            End Using

                            Try
                                ACNFe.CarregarXML(XMLDoc.ToString)

                                ACNFe.EnviarEmail(dc.Item("Emails"), dc.Item("ComprovanteChave"), True, AssuntoEmail, mensagemHTML, Nothing, Nothing)
                                XMLDoc.Clear()
                                ContaEmail += 1
                            Catch ex As Exception
                                MessageBox.Show(ex.Message)
                                Exit For
                            End Try
                        Else
                            ' A missing file is flagged on the row itself with a red cell and a
                            ' tooltip holding the path searched; the loop goes on and the row
                            ' isn't counted.
                            r.Cells("ComprovanteNr").Style.BackColor = Color.Red
                            r.Cells("ComprovanteNr").ToolTipText = $"Documento não encontrado{vbCr}{ArquivoNFe}"
                        End If
                    End If
                Next

                ' ContaEmail counts only sends that returned without an exception, so after an
                ' Exit For it shows how many went out before the failure.
                MessageBox.Show(ContaEmail & " E-Mail(s) enviado(s).", Me.Text, MessageBoxButtons.OK)
                ACNFe.Close()
                ACNFe.Dispose()
                Result = True
        End Select
        Cursor.Current = Cursors.Default
        Return Result
    End Function

    ''' <summary>
    ''' Builds an ACBrNFe with its configuration held in memory. bo is set only by the SEFAZ check
    ''' at the end; the certificate failure paths return Nothing without touching it, so callers
    ''' rely on their OK variable starting as False.
    ''' </summary>
    Private Function NFeConfig(ByRef bo As Boolean) As ACBrNFe
        ' Joining the short date and time with ":00" and converting back to Date drops the
        ' seconds; Hora then carries local time with its offset, for example "...T14:05:00-03:00".
        Dim DHAtual As Date = Now.ToShortDateString & " " & Now.ToShortTimeString & ":00"
        Dim Hora As String = DHAtual.ToString("yyyy-MM-ddTHH:mm:sszzz")

        Dim ACNFe As New ACBrNFe("[Memory]", "")

        AGENFe.Configuracao(ACNFe, dtEmpresa.Rows.Item(0), Hora, CInt(dtEmpresa.Rows.Item(0)("NFeAmbiente")))
        ACNFe.Config.DFe.VerificarValidade = False

        ' Certificate sources are tried in order: stored PFX bytes (sent as Base64), then a lookup
        ' by NFeCertificado whose serial number is used; with neither, the instance is disposed
        ' and Nothing is returned.
        Select Case True
            Case Not IsDBNull(dtEmpresa.Rows.Item(0)("CertDigital"))
                Dim PFXByte As Byte() = dtEmpresa.Rows(0)("CertDigital")
                Dim ArqCertDig As String = Convert.ToBase64String(PFXByte, 0, PFXByte.Length)

                ACNFe.Config.DFe.DadosPFX = ArqCertDig

            Case dtEmpresa.Rows.Item(0)("NFeCertificado").ToString <> ""
                Dim Certificado As X509Certificate2 = AGEDocs.GetCertificado(dtEmpresa.Rows.Item(0)("NFeCertificado"))

                If Certificado IsNot Nothing Then
                    ACNFe.Config.DFe.NumeroSerie = Certificado.SerialNumber.ToString
                Else
                    ACNFe.Close()
                    ACNFe.Dispose()
                    MessageBox.Show("Certificado não valido",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Return Nothing
                End If
            Case Else
                ACNFe.Close()
                ACNFe.Dispose()
                MessageBox.Show("Certificado não valido",
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Return Nothing
        End Select

        AGEDeclares.Mula.var = ""
        Owner.Controls.Item("CallFunctions").Text = CStr(CInt(Me.Handle))
        Dim PinCert As String = AUTIOSQL.DeCodpwds(dtEmpresa.Rows.Item(0)("NFePIN").ToString)

        ACNFe.Config.DFe.Senha = PinCert
        ' The decoded PIN is kept in a local only long enough to hand it to the configuration.
        PinCert = ""
        AGEDeclares.Mula.var = ""
        bo = SEFAZStatus(ACNFe)
        If Not bo Then
            ACNFe.Close()
            ACNFe.Dispose()
            Return Nothing
        End If
        Return ACNFe

    End Function

    ''' <summary>
    ''' Status 107 passes silently; any other status shows XMotivo and clears ACBr's list.
    ''' RetWebServices is set to False only in the Catch, when the call itself throws.
    ''' </summary>
    Private Function SEFAZStatus(ACNFe As ACBrNFe) As Boolean
        Dim RetWebServices As Boolean = True
        Try
            Dim ret As New StatusServicoResposta

            ret = ACNFe.StatusServico()

            Select Case ret.CStat
                Case 107
                Case Else
                    MessageBox.Show(ret.XMotivo,
                        "Mensagem SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    ACNFe.LimparLista()
                    Return RetWebServices
            End Select
        Catch ex As Exception
            ACNFe.LimparLista()
            MessageBox.Show(ex.Message,
                "Mensagem SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            RetWebServices = False
        End Try
        Return RetWebServices
    End Function

    ''' <summary>
    ''' Declining the prompt, whose default button is No, leaves IRN at (False, ""), so nothing
    ''' changes and False is returned.
    ''' </summary>
    Private Function InutilizaNFe() As Boolean
        Dim Retorno As Boolean = False
        Dim IRN As (Retorno As Boolean, Mensagem As String) = (False, "")
        Dim CurrR As DataGridViewRow = Me.FGrade.CurrentRow

        If MsgBox("O status do Pedido " & CurrR.Cells("PedidoNr").Value & " será alterado para carteira e o número de " &
                  CurrR.Cells("Apelido").Value & " " & CurrR.Cells("ComprovanteNr").Value & " será inutilizado." & Chr(13) & Chr(13) &
                  "Confirma a mudança de status?",
                  vbQuestion + vbYesNo + vbDefaultButton2, "Gestão de Documentos Fiscais") = vbYes Then

            Dim dr As DataRow = (CType(Me.FGrade.CurrentRow.DataBoundItem, DataRowView)).Row
            Dim msgR As String = ""
            If dr.Item("EhNFe") = 1 Then
                IRN = InutilizaSefaz(dr)
                msgR = IRN.Mensagem
                ' For NF-e rows the order is cleared only after SEFAZ accepted the voiding; rows
                ' that aren't NF-e go straight to UPCancelar.
                If IRN.Retorno Then
                    IRN = UPCancelar(dr)
                End If
            Else
                IRN = UPCancelar(dr)
            End If
            ' msgR keeps the SEFAZ message because IRN is overwritten by UPCancelar's result, so
            ' both messages can be shown together.
            If IRN.Mensagem <> "" Or msgR <> "" Then
                MessageBox.Show($"{IRN.Mensagem}{vbCr}{msgR}", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End If
        End If

        CurrR = Nothing

        Return IRN.Retorno

    End Function

    ''' <summary>
    ''' Voids a single number at SEFAZ (start and end are both ComprovanteNr) for the current year.
    ''' Status 102 stores the returned XML in NFEInutilizada; 563 is taken as already voided and
    ''' counts as success; any other status fails with XMotivo as the message.
    ''' </summary>
    Private Function InutilizaSefaz(dr As DataRow) As (Retorno As Boolean, Mensagem As String)

        Dim OK As Boolean
        Dim ACNFe As ACBrNFe = NFeConfig(OK)
        If Not OK Then Return (False, "")
        Dim RetInutilizar As (Retorno As Integer, Mensagem As String) = (0, "")

        ' With a ComprovanteStatus of N the justification becomes "Inutilizacao devido
        ' rejeicao-N".
        Dim MotivoInutiliza As String = "Inutilizacao devido rejeicao-" & dr("ComprovanteStatus").ToString

        Try

            Dim ret As InutilizarNFeResposta =
                    ACNFe.Inutilizar(dtEmpresa.Rows.Item(0)("CNPJCPF"),
                                     MotivoInutiliza,
                                     Year(Now),
                                     dr("Modelo"),
                                     dr("ComprovanteSerie"),
                                     dr("ComprovanteNr"),
                                     dr("ComprovanteNr"))

            RetInutilizar.Mensagem = ret.XMotivo
            Select Case ret.CStat
                Case 102 'Sucesso
                    ' ret.NomeArquivo points to the XML file ACBr saved for this voiding; its text
                    ' is what gets stored in the XML column.
                    Dim XMLString As String = File.ReadAllText(ret.NomeArquivo)

                    Dim QIn As String
                    QIn = "Insert Into NFEInutilizada(PVendaNr,ComprovanteTP,Serie,NumIni,NumFim,Justificativa,XML) " &
                        "Values(@PVendaNr,@ComprovanteTP,@Serie,@NumIni,@NumFim,@Justificativa,@XML)"
                    Dim listInutiliza As New List(Of SqlParameter)
                    listInutiliza.Add(New SqlParameter("@PVendaNr", dr("PVendaNr")))
                    listInutiliza.Add(New SqlParameter("@ComprovanteTP", dr("ComprovanteTP")))
                    listInutiliza.Add(New SqlParameter("@Serie", dr("ComprovanteSerie")))
                    listInutiliza.Add(New SqlParameter("@NumIni", dr("ComprovanteNr")))
                    listInutiliza.Add(New SqlParameter("@NumFim", dr("ComprovanteNr")))
                    listInutiliza.Add(New SqlParameter("@Justificativa", MotivoInutiliza))
                    listInutiliza.Add(New SqlParameter("@XML", XMLString))

                    Using transaction As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                        Using cmd As New SqlCommand
                            cmd.CommandText = QIn
                            cmd.Connection = ETL.Global.SQLConnect
                            cmd.Transaction = transaction

                            Try
                                cmd.Parameters.AddRange(listInutiliza.ToArray)
                                RetInutilizar.Retorno = cmd.ExecuteNonQuery()
                            Catch ex As Exception
                                RetInutilizar.Mensagem += vbCr & ex.Message
                            End Try
                        End Using
                        ' An insert that throws leaves Retorno at 0, so this branch also rolls
                        ' back after an exception.
                        If RetInutilizar.Retorno > 0 Then
                            transaction.Commit()
                        Else
                            transaction.Rollback()
                            RetInutilizar.Mensagem += vbCr & "Não foi possível Gravar Inutilização na Tabela NFEInutilizada."
                        End If
                    End Using
                    ' Success is forced once SEFAZ returned 102, even if the insert failed; the
                    ' insert error then only travels in the message.
                    RetInutilizar.Retorno = 1
                Case 563 'Já inutilizado
                    RetInutilizar.Retorno = 1
            End Select
        Catch ex As Exception
            RetInutilizar.Mensagem = ex.Message
        End Try

        ACNFe.Close()
        ACNFe.Dispose()
        Return (RetInutilizar.Retorno > 0, RetInutilizar.Mensagem)
    End Function

    ''' <summary>
    ''' Returns the order to an uninvoiced state: every invoice column on the PedidoVenda row for
    ''' Serie and PedidoNr is cleared, and ComprovanteStatus is set to -1.
    ''' </summary>
    Private Function UPCancelar(dr As DataRow) As (Retorno As Boolean, Mensagem As String)
        Dim RetInutilizar As (Retorno As Integer, Mensagem As String) = (0, "")

        Dim ComprovanteStatus As Integer = -1
        Dim QUp As New StringBuilder
        QUp.Append("Update PedidoVenda Set ComprovanteTP=NULL,ComprovanteSerie=NULL,ComprovanteNr=NULL,ComprovanteDT=NULL,")
        QUp.Append(String.Format("ComprovanteSaida=NULL,ComprovanteTEmissao=NULL,ComprovanteHEmissao=NULL,ComprovanteHSaida=NULL,ComprovanteStatus={0},", ComprovanteStatus))
        QUp.Append("ComprovanteChave=NULL,ComprovanteProtocolo=NULL,ComprovanteRecibo=NULL where Serie=@Serie And PedidoNr=@PedidoNr")

        Dim listUpdate As New List(Of SqlParameter)
        listUpdate.Add(New SqlParameter("@Serie", dr("Serie")))
        listUpdate.Add(New SqlParameter("@PedidoNr", dr("PedidoNr")))
        Using transaction As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
            Using cmd As New SqlCommand
                cmd.CommandText = QUp.ToString
                cmd.Connection = ETL.Global.SQLConnect
                cmd.Transaction = transaction
                Try
                    cmd.Parameters.AddRange(listUpdate.ToArray)
                    RetInutilizar.Retorno = cmd.ExecuteNonQuery()
                    ' Zero rows means no order matched, so nothing is committed and a message is
                    ' returned; a thrown error leaves the transaction uncommitted, and disposing
                    ' it rolls it back.
                    If RetInutilizar.Retorno = 0 Then
                        transaction.Rollback()
                        RetInutilizar.Mensagem = "Não foi possível Cancelar Pedido."
                    Else
                        transaction.Commit()
                    End If
                Catch ex As Exception
                    RetInutilizar.Mensagem = ex.Message
                End Try
            End Using
        End Using

        ' Success means at least one row was updated and committed.
        Return (RetInutilizar.Retorno > 0, RetInutilizar.Mensagem)
    End Function
#End Region

#End Region

End Class
