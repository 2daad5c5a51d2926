' Builds Brazilian NF-e data and runs NF-e operations through ACBrLib's ACBrNFe component. It
' supplies status-code enums and comma-joined code lists, and it configures an ACBrNFe instance
' from the docseconfig table and a company row. It also maps order-item DataRows into ProdutoNFe
' objects, checks the SEFAZ service status, and cancels a note. Tributo.ProdutoItem computes each
' item's taxes and writes them back into the item row. NFeItem, DETItem and FCPTem later read
' those columns (VICMS, VFCP, BCICMS and others), so an item row must go through ProdutoItem
' before it is mapped. Configuracao prepares the ACBrNFe object that StatusServico and Cancelar
' call, and every database step uses the shared connection ETL.Global.SQLConnect.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Xml
Imports System.Xml.Linq
Imports ACBrLib.Core.DFe
Imports ACBrLib.Core.NFe
Imports ACBrLib.NFe

Public Class AGENFe
    ''' <summary>
    ''' Custom format that pads the number to three digits, so 100 gives "100", 0 gives "000" and -3
    ''' gives "-003"; the status-list functions below format every code with it.
    ''' </summary>
    Public Const FormatStatus As String = "{0:000}"
    ''' <summary>
    ''' Mixes three-digit SEFAZ cStat codes with values of 1 and below that mark local order states;
    ''' Carteira and Rascunho are the two values StatusCarteira returns.
    ''' </summary>
    Enum Retorno
        Faturado = 100
        Faturado_Fora_Prazo = 150
        Cancelado = 101
        Cancelado_Fora_Prazo = 151
        Denegado = 110

        Em_Processamento = 105
        Tamanho_Excedido = 214
        Vinculado = 135
        Rejeitado = 0
        Faturamento_Pendente = 1
        Carteira = -1
        Rascunho = -2
        Recebido = -3
        Não_Consta_SEFAZ = 217
        Consumo_Indevido = 656
    End Enum
    ''' <summary>
    ''' Codes checked when a sent batch is queried; 105 here has the same value as
    ''' Retorno.Em_Processamento.
    ''' </summary>
    Enum Envio
        Processado = 104
        Processamento = 105
        Não_Localizado = 106
        Problema_Recibo = 248
        Problema_CNPJ = 223
    End Enum

    ''' <summary>
    ''' cStat values returned for events and number voids; Cancelar treats 135 and 155 as a
    ''' successful cancellation.
    ''' </summary>
    Enum EventoRetorno
        Inutilização_Homologada = 102
        Lote_de_Evento_Processado = 128
        Evento_Registrado_e_Vinculado_NFe = 135
        Inutilização_Existente = 563
        Cancelamento_homologado_fora_de_prazo = 155
    End Enum
    ''' <summary>
    ''' NF-e event type codes; InsNFEvento writes Cancelamento (110111) into NFEventos.Evento and
    ''' also uses it in its duplicate check.
    ''' </summary>
    Enum Eventos
        Cancelamento = 110111
        Encerramento = 110112
        Novo_Condutor = 110114
        Registro_Passagem = 310620
        Carta_Correção = 110110
    End Enum

    ''' <summary>
    ''' Produces &lt;list&gt;&lt;y i="100" x="Faturado"/&gt;...&lt;/list&gt;, with each name's
    ''' underscores turned into spaces, e.g. "Faturado Fora Prazo". Enum.GetValues orders by the
    ''' unsigned value, so 0, 1 and the positive codes come first and -3, -2, -1 come last.
    ''' </summary>
    Public Shared Function XMLRetorno() As String
        Dim s As String = "<list>"
        For Each item As Integer In [Enum].GetValues(GetType(Retorno))
            ' Parse receives the integer as numeric text and returns the member with that value,
            ' whose name becomes the x attribute.
            s &= "<y i=""" & item & """ x=""" & [Enum].Parse(GetType(Retorno), item).ToString.Replace("_", " ") & """/>"
        Next
        Return s & "</list>"
    End Function
    ''' <summary>
    ''' Returns "100,150,101,151,105,-003": authorized and cancelled notes (inside and outside the
    ''' deadline), notes in processing, and Recebido.
    ''' </summary>
    Public Shared Function CreateInStatus() As String
        ' The With block is on the format constant, so .ToString inside it yields "{0:000}".
        With AGENFe.FormatStatus
            Dim aResult As List(Of String) = New List(Of String)
            aResult.Add(String.Format(.ToString, 100))
            aResult.Add(String.Format(.ToString, 150))
            aResult.Add(String.Format(.ToString, 101))
            aResult.Add(String.Format(.ToString, 151))
            aResult.Add(String.Format(.ToString, 105))
            aResult.Add(String.Format(.ToString, -3))
            Return String.Join(",", aResult)
        End With
    End Function
    ''' <summary>
    ''' Same first five codes as CreateInStatus, but ends with Rascunho, giving
    ''' "100,150,101,151,105,-002".
    ''' </summary>
    Public Shared Function StatusFatVendas() As String
        With AGENFe.FormatStatus
            Dim aResult As List(Of String) = New List(Of String)
            aResult.Add(String.Format(.ToString, 100))
            aResult.Add(String.Format(.ToString, 150))
            aResult.Add(String.Format(.ToString, 101))
            aResult.Add(String.Format(.ToString, 151))
            aResult.Add(String.Format(.ToString, 105))
            aResult.Add(String.Format(.ToString, -2))
            Return String.Join(",", aResult)
        End With
    End Function
    ''' <summary>
    ''' Returns "100,150", the two authorized states.
    ''' </summary>
    Public Shared Function StatusFaturado() As String
        With AGENFe.FormatStatus
            Dim aResult As List(Of String) = New List(Of String)
            aResult.Add(String.Format(.ToString, 100))
            aResult.Add(String.Format(.ToString, 150))
            Return String.Join(",", aResult)
        End With
    End Function

    ''' <summary>
    ''' Returns "-001,-002" (Carteira and Rascunho).
    ''' </summary>
    Public Shared Function StatusCarteira() As String
        With AGENFe.FormatStatus
            Dim aResult As List(Of String) = New List(Of String)
            aResult.Add(String.Format(.ToString, -1))
            aResult.Add(String.Format(.ToString, -2))
            Return String.Join(",", aResult)
        End With
    End Function
    ''' <summary>
    ''' Returns "-001,000,001,100,110,110".
    ''' </summary>
    Public Shared Function RomaneioStatus() As String
        With AGENFe.FormatStatus
            Dim aResult As List(Of String) = New List(Of String)
            aResult.Add(String.Format(.ToString, -1))
            aResult.Add(String.Format(.ToString, 0))
            aResult.Add(String.Format(.ToString, 1))
            aResult.Add(String.Format(.ToString, 100))
            aResult.Add(String.Format(.ToString, 110))
            aResult.Add(String.Format(.ToString, 110))
            Return String.Join(",", aResult)
        End With
    End Function

    ''' <summary>
    ''' Returns (configured, saveToDatabase). Item1 becomes True only after every setting is
    ''' applied. Item2 is taken from SalvarBDNFe before the output folder is created, so a folder
    ''' failure can return (False, True).
    ''' </summary>
    Shared Function Configuracao(NFe As ACBrNFe,
                                 drEmpresa As DataRow,
                                 DTEmissao As Date,
                                 tpAmb As Integer) As (Boolean, Boolean)
        Dim aResult = (False, False)
        ' Both null checks show the same message and return (False, False) before the component is
        ' touched.
        If NFe Is Nothing Then
            MessageBox.Show("Necessário sair e entrar no Formulário", "NFe Configuração")
            Return aResult
        ElseIf NFe.Config Is Nothing Then
            MessageBox.Show("Necessário sair e entrar no Formulário", "NFe Configuração")
            Return aResult
        End If
        ' Clears any notes already loaded in the component before it is reconfigured.
        NFe.LimparLista()

        Dim Sql As String = "Select PastaConfigNFe,PastaSaidaNFe,VersaoLayoutNFe,ValidarEsquema,TimeOut,SSLType,SSLCryptLib,SSLHttpLib,SSLXmlSignLib,LogNivelNFe,LogPathNFe,ViewWSNFe,SalvarWSNFe,SalvarArqNFe,WaitConsultaRetNFe,IntTentativasNFe,TentativasNFe,PastaEntradaNFe,SalvarBDNFe From docseconfig"
        Dim dtConfig As DataTable = DBSQL.Funcs.DTReturn(Nothing, Sql, Nothing)
        ' Only the first docseconfig row is used; an empty table returns (False, False) without a
        ' message.
        If dtConfig.Rows.Count = 0 Then Return aResult

        ' The config folder is always StartupPath\DFe\; the services ini and the schemas folder
        ' below are looked up under it.
        Dim PastaConfigNFe As String = Application.StartupPath.ToString & "\DFe\"
        Dim PastaSaidaNFe As String = dtConfig.Rows(0).Item("PastaSaidaNFe")
        Dim LogPathNFe As String = CStr(dtConfig.Rows(0).Item("LogPathNFe"))
        Dim PastaEntradaNFe As String = CStr(dtConfig.Rows(0).Item("PastaEntradaNFe"))

        ' PastaConfigNFe is built from the startup path and is never empty, so this test stops on
        ' an empty output folder.
        If PastaConfigNFe = "" Or PastaSaidaNFe = "" Then
            MessageBox.Show("Pastas de configuração não definidas.", "NF-e Configuração", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return aResult
        End If
        ' Any nonzero SalvarBDNFe converts to True; the same column later sets SalvarArq to its
        ' opposite.
        aResult.Item2 = dtConfig.Rows(0)("SalvarBDNFe")

        ' This guarantees exactly one trailing backslash, so "C:\NFe\\" and "C:\NFe" both become
        ' "C:\NFe\". A relative folder (the seeded "DFe\NFe\") is taken under the startup path, as
        ' PastaConfigNFe is.
        PastaSaidaNFe = Path.Combine(Application.StartupPath, PastaSaidaNFe.TrimEnd("\") & "\")
        ' An absolute folder such as D:\Logs\ is kept as written, because Path.Combine discards
        ' the first argument when the second is rooted.
        LogPathNFe = Path.Combine(Application.StartupPath, LogPathNFe.TrimEnd("\") & "\")
        PastaEntradaNFe = Path.Combine(Application.StartupPath, PastaEntradaNFe.TrimEnd("\") & "\")

        ' Notes go to <output>\XML\<PVendaNr>\<year>-<month> with the month unpadded, e.g.
        ' PVendaNr 3 and month 7 give "...\XML\3\<year>-7".
        Dim PastaEnvioNFE As String = PastaSaidaNFe & "XML\" & drEmpresa("PVendaNr") & "\" & Year(DTEmissao) & "-" & Month(DTEmissao)
        Try
            ' A folder that cannot be created shows the exception text and returns (False, Item2).
            If Not Directory.Exists(PastaEnvioNFE) Then Directory.CreateDirectory(PastaEnvioNFE)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "NF-e Configuração", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return aResult
        End Try

        With NFe.Config
            ' Responses come back as INI text; Cancelar depends on this when it parses the
            ' cancellation reply with ACBrIniFile.
            .Principal.TipoResposta = ACBrLib.Core.TipoResposta.INI
            ' A tpAmb of 1 selects production, and any other value, including 0, selects the
            ' homologation environment.
            If tpAmb = 1 Then
                .Ambiente = ACBrLib.Core.DFe.TipoAmbiente.taProducao
            Else
                .Ambiente = ACBrLib.Core.DFe.TipoAmbiente.taHomologacao
            End If
            .Principal.LogNivel = Convert.ToInt32(dtConfig.Rows(0)("LogNivelNFe"))
            .Principal.LogPath = LogPathNFe & "log.ini"

            .FormaEmissao = ACBrLib.Core.DFe.TipoEmissao.teNormal
            .ModeloDF = ACBrLib.Core.NFe.ModeloNFe.moNFe
            .AtualizarXMLCancelado = True
            .VersaoDF = ACBrLib.Core.NFe.VersaoNFe.ve400

            .ExibirErroSchema = dtConfig.Rows(0).Item("ValidarEsquema")
            .RetirarAcentos = True
            .RetirarEspacos = True
            .IdentarXML = True

            .Visualizar = CBool(dtConfig.Rows(0).Item("ViewWSNFe"))
            .SalvarWS = CBool(dtConfig.Rows(0).Item("SalvarWSNFe"))
            .SalvarGer = CBool(dtConfig.Rows(0).Item("SalvarArqNFe"))
            ' Files are saved to disk only when SalvarBDNFe is 0, the opposite of the Item2 flag
            ' returned to the caller.
            If CInt(dtConfig.Rows(0).Item("SalvarBDNFe")) = 0 Then
                .SalvarArq = True
            Else
                .SalvarArq = False
            End If
            .SSLType = CInt(dtConfig.Rows(0).Item("SSLType"))
            .Timeout = dtConfig.Rows(0).Item("TimeOut")
            ' Fixed at 5000 regardless of the configured TimeOut column.
            .TimeoutPorThread = 5000

            .AguardarConsultaRet = CInt(dtConfig.Rows(0).Item("WaitConsultaRetNFe"))
            .IntervaloTentativas = CInt(dtConfig.Rows(0).Item("IntTentativasNFe"))
            .Tentativas = CInt(dtConfig.Rows(0).Item("TentativasNFe"))

            .DFe.SSLCryptLib = Convert.ToInt32(dtConfig.Rows(0).Item("SSLCryptLib"))
            .DFe.SSLHttpLib = Convert.ToInt32(dtConfig.Rows(0).Item("SSLHttpLib"))
            .DFe.SSLXmlSignLib = Convert.ToInt32(dtConfig.Rows(0).Item("SSLXmlSignLib"))
            .IniServicos = PastaConfigNFe & "ACBrNFeServicos.ini"
            .PathSchemas = PastaConfigNFe & "Schemas\nfe\"

            ' Web service traffic and events share the same ws\ folder under the output path.
            .PathSalvar = PastaSaidaNFe & "ws\"
            .PathEvento = PastaSaidaNFe & "ws\"
            .Download.PathDownload = PastaEntradaNFe
            .Download.SepararPorNome = "1"

            ' All Separar* flags are off, so ACBr adds no subfolders and the folder layout comes
            ' only from PastaEnvioNFE; voids go to its Inutilizacao subfolder.
            .PathNFe = PastaEnvioNFE
            .PathInu = PastaEnvioNFE & "\Inutilizacao\"
            .SepararPorCNPJ = False
            .SepararPorModelo = False
            .SepararPorAno = False
            .SepararPorMes = False
            .SepararPorDia = False
            .SalvarApenasNFeProcessadas = True
            With .DANFe
                .TipoDANFE = ACBrLib.Core.NFe.TipoDANFE.tiRetrato
                .MostraSetup = True
                .MostraPreview = True
                .MostraStatus = True
                .ExpandeLogoMarca = False
                .NFe.LogoemCima = False
                .ExibeTotalTributosItem = False
                .ImprimeNomeFantasia = False
                .NFe.ExibeDadosDocReferenciados = True
                .NFe.ImprimeDetalhamentoEspecifico = True
                .QuebraLinhaEmDetalhamentos = False
                .NFe.ImprimeValor = ACBrLib.Core.NFe.ImprimeValor.iuComercialETributavel
                ' DBNull.ToString gives "", so a missing logo skips this block and leaves PathLogo
                ' untouched.
                If drEmpresa("LogoTipo").ToString <> "" Then
                    Dim readBytes() As Byte = CType(drEmpresa("LogoTipo"), Byte())
                    Using memoryStream As New System.IO.MemoryStream(readBytes)

                        Using imageFile As Image = Image.FromStream(memoryStream)

                        ' The image is redrawn on a white bitmap before saving as JPEG, so
                        ' transparent areas become white instead of undefined.
                        Using copyToRecreateImage As New Bitmap(imageFile.Width, imageFile.Height)
                        ' Cria ambiente para ajustes na imagem
                        Using DrawingEnvironment As Graphics = Graphics.FromImage(copyToRecreateImage)
                            DrawingEnvironment.Clear(Color.White)
                            DrawingEnvironment.DrawImage(imageFile, 0, 0, imageFile.Width, imageFile.Height)
                        End Using
                        ' Encontra a codificação .JPEG, para salvar o JPEG
                        Dim jpegEncoder As Imaging.ImageCodecInfo = Imaging.ImageCodecInfo.GetImageDecoders() _
                    .FirstOrDefault(Function(codec) codec.FormatID = Imaging.ImageFormat.Jpeg.Guid)

                        Dim encoderParameters As New Imaging.EncoderParameters(1)

                        ' Declara a qualidade desejada (75 é padrão)
                        encoderParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, 75L)
                        ' grava o arquivo ajustado

                        Dim savedPath As String = Application.StartupPath.ToString & "\\Temp\\Logo" & drEmpresa("PVendaNr") & ".JPG"
                        copyToRecreateImage.Save(savedPath, jpegEncoder, encoderParameters)
                        End Using
                        End Using
                    End Using

                    .PathLogo = Application.StartupPath.ToString & "\Temp\Logo" & drEmpresa("PVendaNr") & ".JPG"
                End If
            End With

            With .SoftwareHouse
                .CNPJ = "00000000000000"
                .NomeFantasia = "Sistemas Exemplo"
                .RazaoSocial = "Exemplo Sistemas e Tecnologia"
                .Responsavel = "Fulano de Tal"
                .Telefone = "0000-0000"
            End With
            ' Reached only after every setting above has been applied.
            aResult.Item1 = True
            Return aResult
        End With
    End Function

    ''' <summary>
    ''' Fills the ide group. Serie comes from the control named "serie" in the passed collection,
    ''' nNF starts at 1 and cNF is left empty. The "K" specifier appends the offset (e.g. -03:00)
    ''' only when dhEmi is Local or Utc; an Unspecified date gets no offset.
    ''' </summary>
    Shared Sub IDE(NFeIde As IdentificacaoNFe, ctrl As Forms.Control.ControlCollection, drEmpresa As DataRow, dhEmi As Date)
        With NFeIde
            .cNF = ""
            .mod = ModeloNFe.moNFe
            .Serie = ctrl("serie").Text
            .nNF = 1
            .dhEmi = dhEmi.ToString("yyyy-MM-ddTHH:mm:ssK")
            .tpEmis = TipoEmissao.teNormal
            .procEmi = ACBrLib.NFe.ProcessoEmissao.peAplicativoContribuinte
            .verProc = 2
        End With
    End Sub
    ''' <summary>
    ''' Enum values concatenate as plain numbers, giving "100,150,101,151,105,110" without the
    ''' three-digit padding of the lists above; it includes Denegado and omits Recebido.
    ''' </summary>
    Public Shared Function NaoRejeitado() As String
        Return AGENFe.Retorno.Faturado & "," & AGENFe.Retorno.Faturado_Fora_Prazo & "," & AGENFe.Retorno.Cancelado & "," & AGENFe.Retorno.Cancelado_Fora_Prazo & "," & AGENFe.Retorno.Em_Processamento & "," & AGENFe.Retorno.Denegado
    End Function

    ''' <summary>
    ''' Maps each item row into a ProdutoNFe. XEDRClass copies row columns into each group using the
    ''' matching element of XENFe as the map, and the ICMS group is then filled by the Tributo
    ''' method named after the row's CST. drItem must have at least one row, and XENFe must hold the
    ''' Item, IPI, PIS, COFINS, ICMS, ICMSPartilha, Anvisa and CST&lt;code&gt; elements that are
    ''' read.
    ''' </summary>
    Shared Function NFeItem(drItem() As DataRow,
                            XENFe As XElement,
                            DIFal As Integer,
                            CPDanfe As Integer,
                            Finalidade As Integer,
                            dtLote As DataTable) As List(Of ProdutoNFe)

        ' CallByName needs an object, so the Shared CST methods are reached through this instance.
        Dim cImp = New Tributo
        Dim aProd As New List(Of ProdutoNFe)
        ' DTFCP is optional; its presence is checked once on the first row's table, and FCP is
        ' skipped when the column is absent.
        Dim boFCP As Boolean = drItem(0).Table.Columns.Contains("DTFCP")
        For Each dri In drItem
            Dim cls = New ProdutoNFe
            AGEForms.AGEForm.XEDRClass(cls, dri, XENFe.Element("Item"))
            ' Runs after the generic mapping, so the product code, NCM and vTotTrib it sets
            ' override whatever XEDRClass copied.
            DETItem(dri, cls, CPDanfe, Finalidade)

            AGEForms.AGEForm.XEDRClass(cls.IPI, dri, XENFe.Element("IPI"))
            DETIPI(dri, cls.IPI, cls, Finalidade)

            AGEForms.AGEForm.XEDRClass(cls.PIS, dri, XENFe.Element("PIS"))
            AGEForms.AGEForm.XEDRClass(cls.COFINS, dri, XENFe.Element("COFINS"))
            AGEForms.AGEForm.XEDRClass(cls.ICMS, dri, XENFe.Element("ICMS"))
            Dim CST As String = "CST" & dri("CSTICMS").ToString
            ' CSTICMS "102" calls Tributo.CST102. A code without a matching CST method makes
            ' CallByName throw a MissingMemberException.
            CallByName(cImp, CST, CallType.Method, cls.ICMS, dri, XENFe.Element(CST))

            ' AndAlso keeps DTFCP from being read when the column does not exist.
            If boFCP AndAlso dri("DTFCP") = 1 Then Tributo.FCPTem(cls.ICMS, dri, XENFe.Element("ICMS"))
            ' DTDifal is read without a column check, so every item table must contain it.
            If dri("DTDifal") = 1 Then Tributo.ICMSPartilha(cls.ICMSUFDEST, dri, XENFe.Element("ICMSPartilha"), DIFal)

            ' A non-empty ANVISA code adds exactly one medicine entry built from the Anvisa map.
            If Not String.IsNullOrEmpty(dri("cProdANVISA").ToString) Then
                Dim med As New MedicamentoNFe
                AGEForms.AGEForm.XEDRClass(med, dri, XENFe.Element("Anvisa"))
                cls.Medicamento.Add(med)
            End If

            ' Lots are matched by the Item column. An item without lots, or a note whose lots were not
            ' read (an empty table without columns), gets an empty Rastro list.
            Dim _LoteRows = If(dtLote.Columns.Contains("Item"), dtLote.Select($"Item={dri("Item")}").ToList, New List(Of DataRow))
            ' Each lot row becomes one RastroNFe; cAgreg uses ToString so a null aggregation code
            ' becomes "".
            For Each rowParent In _LoteRows
                Dim lote As New RastroNFe With {
                    .nLote = rowParent("nLote"),
                    .dFab = rowParent("dFab"),
                    .dVal = rowParent("dVal"),
                    .qLote = rowParent("qLote"),
                    .cAgreg = rowParent("cAgreg").ToString
                }
                cls.Rastro.Add(lote)
            Next

            aProd.Add(cls)
        Next
        Return aProd
    End Function
    ''' <summary>
    ''' Adjusts fields that need rules rather than straight copying. CPDanfe picks the product code
    ''' (0 internal code, 1 barcode, 2 CodigoE, each falling back to Codigo), and any other value
    ''' keeps the mapped cProd. The NCM is cut to eight characters, and vTotTrib is summed from the
    ''' tax columns ProdutoItem wrote.
    ''' </summary>
    Private Shared Sub DETItem(dri As DataRow, cls As ProdutoNFe, CPDanfe As Integer, Finalidade As Integer)

        ' indEscala is set to the same value in both branches; CNPJFab and cBenef are filled only
        ' when a manufacturer CNPJ exists.
        If Not String.IsNullOrEmpty(dri("CNPJFab").ToString) Then
            cls.indEscala = ACBrLib.NFe.IndEscala.ieNaoRelevante
            cls.CNPJFab = dri("CNPJFab").ToString
            cls.cBenef = dri("cBenef").ToString
        Else
            cls.indEscala = ACBrLib.NFe.IndEscala.ieNaoRelevante
        End If

        Select Case True
            Case CPDanfe = 0
                cls.cProd = dri("Codigo").ToString
            Case CPDanfe = 1
                If Not String.IsNullOrEmpty(dri("CodigoBarra").ToString) Then
                    cls.cProd = dri("CodigoBarra").ToString
                Else
                    cls.cProd = dri("Codigo").ToString
                End If
            Case CPDanfe = 2
                If dri("CodigoE").ToString <> "" Then
                    cls.cProd = dri("CodigoE").ToString
                Else
                    cls.cProd = dri("Codigo").ToString
                End If
        End Select

        ' "0" and "00" become "00" for every Finalidade. Otherwise the first eight characters are
        ' taken, e.g. "8471301299" gives "84713012"; any other code shorter than eight characters
        ' makes Substring throw.
        Select Case Finalidade
            Case 2
                If dri("IPICodigo").ToString = "0" Or dri("IPICodigo").ToString = "00" Then
                    cls.NCM = "00"
                Else
                    cls.NCM = dri("IPICodigo").ToString.Substring(0, 8)
                End If
            Case Else
                If dri("IPICodigo").ToString = "0" Or dri("IPICodigo").ToString = "00" Then
                    cls.NCM = "00"
                ElseIf dri("IPICodigo").ToString.Substring(0, 8) = "00000000" Then
                    cls.NCM = "00"
                Else
                    cls.NCM = dri("IPICodigo").ToString.Substring(0, 8)
                End If
        End Select

        ' Adds ICMS, ICMS-ST, IPI, PIS, COFINS, FCP and FCP-ST, e.g. 18 + 0 + 5 + 1.65 + 7.60 + 2
        ' + 0 = 34.25.
        Dim vTotTrib As Decimal = dri("VICMS") + dri("VICMSST") + dri("VIPI") + dri("VPIS") + dri("VCOFINS") + dri("VFCP") + dri("VFCPST")
        cls.vTotTrib = vTotTrib

    End Sub
    ''' <summary>
    ''' Fills the IPI group. Under Finalidade 4 the group's IPI is zeroed and the rate and value
    ''' move to the product's pDevol and vIPIDevol; otherwise vIPI is the row's VIPI kept to at most
    ''' two decimals. qSelo is always 0.
    ''' </summary>
    Private Shared Sub DETIPI(dri As DataRow, cls As IPIProdutoNFe, clsx As ProdutoNFe, Finalidade As Integer)
        ' Builds "0.##": at most two decimals with trailing zeros dropped, so 12.3456 gives
        ' "12.35" and 5 gives "5".
        Dim natIPI As String = "0." & New String("#", 2)
        Select Case Finalidade
            Case 4
                cls.vIPI = 0
                ' A "%" IPI type zeroes the rate; any other type zeroes the per-unit value
                ' instead.
                If dri("TPAIPI") = "%" Then
                    cls.pIPI = 0
                Else
                    cls.vUnid = 0
                End If
                clsx.pDevol = CDec(dri("AIPI")).ToString(natIPI)
                clsx.vIPIDevol = CDec(dri("VIPI")).ToString(natIPI)
            Case Else
                ' Formatting then CDec both use the current culture, so the decimal separator
                ' round-trips and only the rounding to two places remains.
                cls.vIPI = CDec(CDec(dri("VIPI")).ToString(natIPI))
        End Select
        cls.qSelo = 0
    End Sub

    ''' <summary>
    ''' Returns True when SEFAZ answers 107. Any other code shows XMotivo and XObs and returns
    ''' False. When the call throws, the result depends only on AUTIOSQL.WebConnection, so True is
    ''' returned whenever that check passes.
    ''' </summary>
    Public Shared Function StatusServico(ACNFe As ACBrNFe) As Boolean
        Dim aResult As Boolean = False
        Try
            ' Status serviço
            ' 107 Serviço em Operação
            Dim retStatus As StatusServicoResposta = ACNFe.StatusServico()
            If retStatus.CStat <> 107 Then
                Dim SXObs As String = ""
                ' XObs may be Nothing, and it is replaced by "" so the message can still be built.
                If Not retStatus.XObs Is Nothing Then SXObs = retStatus.XObs
                MessageBox.Show(retStatus.XMotivo & vbCr & SXObs, "Status SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                aResult = True
            End If
        Catch ex As Exception
            If Not AUTIOSQL.WebConnection(True) Then
                MessageBox.Show("Não foi possível validar a conexão com a internet e consultar status dos serviços da SEFAZ", "Status SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                aResult = True
            End If
        End Try
        Return aResult
    End Function
    ''' <summary>
    ''' aEvento holds protocol, lot and receipt date-time, in that order. A protocol of "0" is
    ''' replaced with the current date and time before both the duplicate check and the insert.
    ''' </summary>
    Shared Function InsNFEvento(aEvento() As String, PVendaNr As Integer, ComprovanteTP As Integer, Serie As String, NFeNr As Double, cStat As String, xMotivo As String) As Boolean
        Dim aResult As Boolean = False
        If aEvento(0) = "0" Then aEvento(0) = Now.ToShortDateString & " " & Now.ToShortTimeString
        Dim EventoNFeNr As Integer
        Dim where As String = "PVendaNr=" & Aplicacao.DBNumber(PVendaNr) &
            " And ComprovanteTP=" & Aplicacao.DBNumber(ComprovanteTP) &
            " And ComprovanteSerie=@Serie" &
            " And ComprovanteNr=" & Aplicacao.DBNumber(NFeNr) &
            " And ComprovanteProtocolo=@Protocolo" &
            " And Evento='" & AGENFe.Eventos.Cancelamento & "'"

        ' One batch checks for an existing cancellation with the same order, type, series, number
        ' and protocol, and inserts only when none exists. @Serie and @Protocolo serve both parts.
        Dim Sql As String = "If Not Exists(Select 1 From NFEventos Where " & where & ")"
        Sql &= " Insert Into NFEventos (PVendaNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr,ComprovanteProtocolo,Evento,Lote,DhRecbto,ComprovanteCStatus,Texto,Cadastrado,UserCad)"
        Sql &= "Values(" & Aplicacao.DBNumber(PVendaNr) & "," & Aplicacao.DBNumber(ComprovanteTP) & ",@Serie," & Aplicacao.DBNumber(NFeNr) & ",@Protocolo,'" & AGENFe.Eventos.Cancelamento & "',@Lote,@DhRecbto,@cStat,@xMotivo,'" & Now.ToString("yyyyMMdd") & "'," & Aplicacao.DBNumber(AGEDeclares.EPC.UserNr) & ")"

        Using sqlCommand As New SqlClient.SqlCommand With {.CommandText = Sql, .Connection = ETL.Global.SQLConnect}
            ' If(x, String.Empty) turns Nothing into "" so AddWithValue never receives a null
            ' value.
            sqlCommand.Parameters.AddWithValue("@Serie", If(Serie, String.Empty))
            sqlCommand.Parameters.AddWithValue("@Protocolo", If(aEvento(0), String.Empty))
            sqlCommand.Parameters.AddWithValue("@Lote", If(aEvento(1), String.Empty))
            sqlCommand.Parameters.AddWithValue("@DhRecbto", If(aEvento(2), String.Empty))
            sqlCommand.Parameters.AddWithValue("@cStat", If(cStat, String.Empty))
            sqlCommand.Parameters.AddWithValue("@xMotivo", If(xMotivo, String.Empty))
            ' Returns 1 when a row is inserted. When a matching event already exists nothing is
            ' inserted, the count is not positive, the SQL is logged and False is returned.
            EventoNFeNr = sqlCommand.ExecuteNonQuery()
            If EventoNFeNr > 0 Then
                aResult = True
            Else
                DGCodes.AGESaveLog("AGENFe-InsNFEvento", Sql, "")
            End If
        End Using

        Return aResult
    End Function
    ''' <summary>
    ''' Sends the cancellation with a fresh lot number and reads cStat and xMotivo from the INI
    ''' reply. For 135 or 155 it marks the order cancelled in a transaction and then records the
    ''' event. The final message is shown for every reply, and True is returned only when the order
    ''' row was updated.
    ''' </summary>
    Shared Function Cancelar(NFE As ACBrNFe, PVendaNr As Integer, ComprovanteTP As Integer, Serie As String, NFNr As Double, Chave As String, CNPJ As String, justificativa As String) As Boolean
        Dim NomeSecao As String = "cancelamento"
        ' Val turns the counter text into a number, and text that does not start with digits gives
        ' 0.
        Dim Lote As Integer = Val(AUTIOSQL.Contadores(PVendaNr, "NFELote", 0, 1, Nothing))
        Dim Evento As Integer = 1
        Dim boOK As Boolean = False
        NFE.LimparListaEventos()
        ' Cancela NFE
        '61 - Não pode cancelar. NFe não esta autorizada.
        '626 - Já existe Cancelamento para esse NFe

        Dim retCanc As CancelamentoNFeResposta = New CancelamentoNFeResposta

        ' A failed call shows the exception text and returns False before any database change.
        Try
            retCanc = NFE.Cancelar(Chave, justificativa, CNPJ, Lote)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "NF-e Cancelar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return boOK
        End Try
        ' 101 is Retorno.Cancelado; stComp keeps it, so the order is stored as 101 whether SEFAZ
        ' answered 135 or 155.
        Dim aStatus As Integer = 101

        Dim stComp As Integer = aStatus
        Dim stXMotivo As String = ""
        Dim nProt As String = ""
        Dim dhRecbto As Date
        ' Parsing as INI relies on Configuracao having set TipoResposta to INI.
        Dim CancelConf = ACBrLib.Core.ACBrIniFile.Parse(retCanc.Resposta.ToString, Nothing)

        With CancelConf
            ' Section and key names are compared in lower case, so "Cancelamento" and "CStat"
            ' still match.
            Dim xRetEvento = (From x In CancelConf Where x.Name.ToLower = NomeSecao).FirstOrDefault
            aStatus = (From Entry In xRetEvento Where Entry.Key.ToLower = "cstat" Select Entry.Value).FirstOrDefault
            stXMotivo = (From Entry In xRetEvento Where Entry.Key.ToLower = "xmotivo" Select Entry.Value).FirstOrDefault
            ' The order is updated only for 135 and 155. Any other cStat leaves the database untouched and
            ' falls through to the message.
            If aStatus = EventoRetorno.Evento_Registrado_e_Vinculado_NFe OrElse aStatus = EventoRetorno.Cancelamento_homologado_fora_de_prazo Then
                nProt = (From Entry In xRetEvento Where Entry.Key.ToLower = "nprot" Select Entry.Value).FirstOrDefault
                nProt = nProt.Replace("'", "''")
                dhRecbto = (From Entry In xRetEvento Where Entry.Key.ToLower = "dhrecbto" Select Entry.Value).FirstOrDefault
                ' Sets Status to 0, writes 101 into both the text and numeric status columns, and
                ' stamps the user and today's date as yyyyMMdd. Only the row with the given order,
                ' type, series and note number is updated.
                Dim Sql As String = "UPDate PedidoVenda Set Status=0, ComprovanteCStatus='" & stComp & "',ComprovanteStatus=" & stComp & ",UserCancel=" & Aplicacao.DBNumber(AGEDeclares.EPC.UserNr) _
                    & ",CanceladoEm='" & Now.ToString("yyyyMMdd") & "'" _
                    & " Where PVendaNr=" & Aplicacao.DBNumber(PVendaNr) _
                    & " And ComprovanteTP=" & Aplicacao.DBNumber(ComprovanteTP) _
                    & " And ComprovanteSerie=@Serie" _
                    & " And ComprovanteNr=" & Aplicacao.DBNumber(NFNr)
                Dim SQTD As Integer = 0
                ' The shared connection must already be open for BeginTransaction. The update
                ' commits only when at least one row changed; zero rows or an exception roll back.
                Using Transaction As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                    Try
                        Using SQLCommand As New SqlClient.SqlCommand
                            SQLCommand.CommandText = Sql
                            SQLCommand.Connection = ETL.Global.SQLConnect
                            SQLCommand.Transaction = Transaction
                            SQLCommand.Parameters.AddWithValue("@Serie", If(Serie, String.Empty))
                            SQTD = SQLCommand.ExecuteNonQuery()
                            If SQTD > 0 Then
                                Transaction.Commit()
                            Else
                                Transaction.Rollback()
                            End If
                        End Using
                    Catch ex As Exception
                        Transaction.Rollback()
                        DGCodes.AGESaveLog("Gestão Fiscal-AGENFe_Cancelar", ex.Message, "Chave: " & Chave)
                        MessageBox.Show(ex.Message, "NF-e Cancelar", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End Using
                ' True only when the order row was updated; a committed update that later fails to
                ' record its event still returns True after the error message.
                boOK = SQTD > 0
                If SQTD > 0 Then
                    ' The event row receives the protocol, the lot as text and the receipt time
                    ' formatted as "yyyyMMdd HH:mm".
                    Dim aEvento() As String = {nProt, Lote, dhRecbto.ToString("yyyyMMdd HH:mm")}
                    If Not InsNFEvento(aEvento, PVendaNr, ComprovanteTP, Serie, NFNr, aStatus.ToString, stXMotivo) Then MessageBox.Show("Não foi possível Gravar Evento Cancelamento.", "NF-e Cancelar", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else

            End If
        End With
        ' Shown for accepted and rejected replies alike, e.g. "135 - <xMotivo>".
        MessageBox.Show(aStatus & " - " & stXMotivo, "NF-e Cancelar", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return boOK
    End Function
    ''' <summary>
    ''' Holds one Shared method per ICMS CST/CSOSN code, each copying row columns through its own
    ''' XML map, with NFeItem choosing among them by name. It also holds the FCP and DIFAL group
    ''' fillers, the item tax calculation, item validation and the CFOP explanation. A new code
    ''' needs a method named CST&lt;code&gt; and a matching element in the map XML.
    ''' </summary>
    Public Class Tributo
        Shared Sub CST00(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST10(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST20(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST30(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST40(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST41(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST50(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST51(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST60(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST70(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST90(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST101(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST102(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST103(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST300(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST400(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub

        ''' <summary>
        ''' The 2xx and 500/900 methods serve Simples Nacional CSOSN codes and work like the CST
        ''' methods above.
        ''' </summary>
        Shared Sub CST201(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST202(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST203(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST500(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        Shared Sub CST900(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
        End Sub
        ''' <summary>
        ''' After mapping, pICMSInterPart is overwritten with the DIFAL share passed by NFeItem,
        ''' e.g. 100 gives the whole share to the destination state.
        ''' </summary>
        Shared Sub ICMSPartilha(cls As ICMSUFDESTNFe, dri As DataRow, xe As XElement, DIFAL As Integer)
            AGEForms.AGEForm.XEDRClass(cls, dri, xe)
            cls.pICMSInterPart = DIFAL
        End Sub
        ''' <summary>
        ''' FCP fields are set only when VFCP is positive, and FCP-ST fields only when VFCPST is.
        ''' Each base is multiplied by the same factor ProdutoItem applied to its tax, e.g. BCICMS
        ''' 200 with DTICMS 1 gives vBCFCP 200, and DTICMS 0 gives 0.
        ''' </summary>
        Shared Sub FCPTem(cls As ICMSProdutoNFe, dri As DataRow, xe As XElement)
            If dri("VFCP") > 0 Then
                cls.vBCFCP = (dri("BCICMS") * dri("DTICMS"))
                cls.pFCP = dri("FCP")
                cls.vFCP = dri("VFCP")
            End If

            If dri("VFCPST") > 0 Then
                cls.vBCFCPST = (dri("BCICMSST") * dri("DTST"))
                cls.pFCPST = dri("FCPST")
                cls.vFCPST = dri("VFCPST")
            End If
        End Sub

        ''' <summary>
        ''' Computes every tax value for one item and writes it back into drItem. The order matters:
        ''' the IPI value feeds the ICMS base, own ICMS is subtracted from ICMS-ST and from the
        ''' PIS/COFINS bases, and ST feeds PIS/COFINS. Amounts round away from zero to
        ''' AGEDeclares.curDec places, and the DT* columns multiply the results as on/off factors.
        ''' </summary>
        Public Shared Sub ProdutoItem(drItem As DataRow,
                          drRemetente As DataRow,
                          drPedido As DataRow,
                          ColQtde As String,
                          vRateio As Decimal,
                          nDIFALDestino As Decimal)

            With drItem
                ' The caller names the quantity column, so one routine serves rows with different
                ' quantity fields.
                Dim Qtde = CDec(.Item(ColQtde))
                Dim QtdeEmb As Decimal = 1
                Dim FatorUNTrib As Decimal = CDec(.Item("FatorUNTrib"))
                ' A null package content leaves QtdeEmb at 1.
                If Not IsDBNull(.Item("Conteudoe")) Then
                    QtdeEmb = CDec(.Item("Conteudoe"))
                End If

                Dim nMVA As Decimal = CDec(.Item("MVA"))
                Dim vAICMSST As Decimal
                Dim nRB As Decimal = CDec(.Item("RB"))

                ' With MVA 0, DTST is forced to 0, which zeroes every ICMS-ST output below.
                .Item("DTST") = IIf(nMVA = 0, 0, .Item("DTST"))
                Dim nPrecoVenda As Decimal = CDec(.Item("PrecoVenda"))
                ' The unit discount is added back when the sender's dtDescontoNF is 1. With
                ' PrecoVendido 9, vDesconto 1 and Qtde 3, the unit price is 10, the product value
                ' 30 and nvDesconto 3 (plus vDescontoNC × 3).
                Dim nPrecoVendido As Decimal = CDec(.Item("PrecoVendido") + (.Item("vDesconto") * drRemetente!dtDescontoNF))

                Dim vPrecoProduto As Decimal
                Dim vPrecoOriginal As Decimal
                Dim nvDesconto As Decimal = CDec(((.Item("vDesconto") * drRemetente!dtDescontoNF) + .Item("vDescontoNC")) * Qtde)

                ' With a negative quantity neither branch runs, so both product values stay 0.
                If Qtde > 0 Then
                    vPrecoProduto = Math.Round((Qtde * nPrecoVendido), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                    vPrecoOriginal = Math.Round((Qtde * nPrecoVenda), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                ElseIf Qtde = 0 Then
                    vPrecoProduto = nPrecoVendido
                    vPrecoOriginal = nPrecoVenda
                End If
                .Item("PrecoFinal") = CDec(nPrecoVendido) * .Item("FatorEmb")
                .Item("tDesconto") = nvDesconto
                ' With dtUnTrib 1 the taxable unit price is divided by FatorUNTrib, so that factor
                ' must be nonzero.
                If .Item("dtUnTrib") = 1 Then
                    .Item("vUnTrib") = CDec(nPrecoVendido) / FatorUNTrib
                Else
                    .Item("vUnTrib") = CDec(nPrecoVendido)
                End If
                .Item("vOriginal") = vPrecoOriginal
                .Item("vMercadoria") = vPrecoProduto

                .Item("GPesoLiquido") = Math.Round(CDec(.Item("PesoLiquido") * Qtde), AGEDeclares.curDec.Peso, MidpointRounding.AwayFromZero)
                .Item("GPesoBruto") = Math.Round(CDec(.Item("PesoBruto") * Qtde), AGEDeclares.curDec.Peso, MidpointRounding.AwayFromZero)

                ' The two shares always add up to 100, e.g. a destination share of 80 leaves 20
                ' for the origin.
                .Item("DIFALDestino") = CDec(nDIFALDestino)
                .Item("DIFALOrigem") = CDec(100 - nDIFALDestino)

                ' Example: product 100, DTIBPTAX 1 and IBPTAX 30 give VIBPTAX 30.
                .Item("VIBPTAX") = Math.Round(CDec(vPrecoProduto * (drItem("DTIBPTAX") * drItem("IBPTAX")) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)

                'IPI
                Dim VBCIPI As Decimal = 0
                ' The IPI base adds the apportioned expenses when FSDBCIPI is set and subtracts
                ' the discount. VIPICRED here holds the base reduction (base × RB% × BRIPI), not
                ' the credit written to the VIPICRED column at the end; e.g. base 30, RB 10 and
                ' BRIPI 1 give 3, so BCIPI is 27.
                VBCIPI = vPrecoProduto + (vRateio * drRemetente!FSDBCIPI) - nvDesconto
                Dim VIPICRED As Decimal = Math.Round(CDec(((VBCIPI * nRB) / 100) * drItem("BRIPI")), AGEDeclares.curDec.Unitario, MidpointRounding.AwayFromZero)

                Dim BCIPI As Decimal
                BCIPI = Math.Round(VBCIPI - VIPICRED, AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)

                Dim nVIPI As Decimal
                ' For a "$" type the package content and quantity go to IPIValor; any other type
                ' passes 1 and 1.
                Select Case .Item("TPAIPI").ToString
                    Case "$"
                        nVIPI = CDec(Aplicacao.IPIValor(BCIPI, CDec(.Item("AIPI")), .Item("TPAIPI").ToString, QtdeEmb, Qtde))
                    Case Else
                        nVIPI = CDec(Aplicacao.IPIValor(BCIPI, CDec(.Item("AIPI")), .Item("TPAIPI").ToString, 1, 1))
                End Select
                .Item("BCIPI") = BCIPI
                .Item("TPAIPI") = .Item("TPAIPI")
                .Item("AIPI") = .Item("AIPI")
                ' Only the stored value is multiplied by DTIPI; the unmultiplied nVIPI still
                ' enters the ICMS, ST, PIS and COFINS bases below.
                .Item("VIPI") = nVIPI * (.Item("DTIPI"))

                'ICMS
                VBCIPI = vPrecoProduto + (vRateio * drRemetente!FSDBCICMS) - nvDesconto
                VIPICRED = Math.Round(CDec(((VBCIPI * nRB) / 100) * drItem("BRICMS")), AGEDeclares.curDec.Unitario, MidpointRounding.AwayFromZero)

                Dim BCICMS As Decimal
                BCICMS = Math.Round(VBCIPI - VIPICRED, AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                ' IPI enters the ICMS base only as far as the ICMSIPI factor allows.
                BCICMS += (nVIPI * (drItem("ICMSIPI")))
                Dim VICMSPROD As Decimal = Math.Round(CDec((BCICMS * drItem("AICMS")) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                .Item("AICMS") = .Item("AICMS")
                .Item("BCICMS") = BCICMS
                .Item("VICMS") = VICMSPROD * .Item("DTICMS")

                'ICMS-ST
                Dim BCICMSST As Decimal

                ' ST starts from the gross ICMS base with its own BRST reduction, adds IPI and is
                ' raised by the MVA. Example: base 100 and MVA 40 give 140; an internal rate of
                ' 18% gives 25.20, and own ICMS of 12 leaves 13.20.
                VIPICRED = Math.Round(CDec(((VBCIPI * nRB) / 100) * .Item("BRST")), AGEDeclares.curDec.Unitario, MidpointRounding.AwayFromZero)
                BCICMSST = Math.Round(VBCIPI - VIPICRED, AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)

                BCICMSST += (nVIPI * .Item("ICMSIPI"))

                ' The effective MVA (0 when DTST is 0) is what is written back to the MVA column.
                nMVA = nMVA * .Item("DTST")

                BCICMSST = Math.Round(BCICMSST + ((BCICMSST * nMVA) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)

                vAICMSST = Math.Round(CDec((BCICMSST * .Item("AICMSAInterna")) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)

                ' The subtraction happens only for a positive ST value and can go below zero, e.g.
                ' 25.20 − 30 = −4.80.
                If vAICMSST > 0 Then vAICMSST = Math.Round(vAICMSST - VICMSPROD, AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)

                .Item("BCICMSST") = BCICMSST * .Item("DTST")
                .Item("VICMSST") = vAICMSST * .Item("DTST")
                .Item("MVA") = nMVA

                'Calculos do PIS
                Dim vPISVal As Decimal
                Dim vPIS As Decimal
                Dim vRetPIS As Decimal
                ' The PIS base follows the same pattern with FSDBCPIS and BRPIS. It then removes
                ' own ICMS, adds IPI and adds ST according to the ICMSBCPIS, PISIPI and STBCPIS
                ' factors; the ST here is the value before the DTST factor.
                VBCIPI = vPrecoProduto + (vRateio * drRemetente!FSDBCPIS) - nvDesconto
                VIPICRED = Math.Round(CDec(((VBCIPI * nRB) / 100) * drItem("BRPIS")), AGEDeclares.curDec.Unitario, MidpointRounding.AwayFromZero)

                vPISVal = Math.Round(VBCIPI - VIPICRED, AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                vPISVal -= VICMSPROD * .Item("ICMSBCPIS")
                vPISVal += nVIPI * .Item("PISIPI")
                vPISVal += vAICMSST * .Item("STBCPIS")

                vPIS = Math.Round(CDec((vPISVal * .Item("APIS")) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                ' Withholding uses the order's rate, and the stored value is also multiplied by
                ' the order's RetPIS flag.
                vRetPIS = Math.Round(CDec((vPISVal * drPedido("ARetPIS")) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)

                .Item("BCPIS") = vPISVal
                .Item("VPIS") = vPIS * .Item("DTPIS")
                .Item("VRetPIS") = vRetPIS * .Item("DTPIS") * drPedido("RetPIS")

                'Calculos do COFINS
                Dim vCOFVal As Decimal
                Dim vCOFINS As Decimal
                Dim vRetCOFINS As Decimal

                ' Same steps as PIS, driven by the COFINS columns and the order's COFINS
                ' withholding rate and flag.
                VBCIPI = vPrecoProduto + (vRateio * drRemetente!FSDBCCOFINS) - nvDesconto
                VIPICRED = Math.Round(CDec(((VBCIPI * nRB) / 100) * drItem("BRCOFINS")), AGEDeclares.curDec.Unitario, MidpointRounding.AwayFromZero)

                vCOFVal = Math.Round(VBCIPI - VIPICRED, AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                vCOFVal -= VICMSPROD * .Item("ICMSBCCOFINS")
                vCOFVal += nVIPI * .Item("COFINSIPI")
                vCOFVal += vAICMSST * .Item("STBCCOFINS")

                vCOFINS = Math.Round(CDec((vCOFVal * .Item("ACOFINS")) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                vRetCOFINS = Math.Round(CDec((vCOFVal * drPedido("ARetCOFINS")) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)

                .Item("BCCOFINS") = vCOFVal
                .Item("VCOFINS") = vCOFINS * .Item("DTCOFINS")
                .Item("VRetCOFINS") = vRetCOFINS * .Item("DTCOFINS") * drPedido("RetCOFINS")

                'Difal
                Dim nAICMSAInterna As Decimal = CDec(.Item("AICMSAInterna"))
                Dim nAICMSIntere As Decimal = CDec(.Item("AICMSIntere"))
                Dim vDifalDestino As Decimal = 0
                Dim vDIFALOrigem As Decimal = 0
                Dim PercDIFALDestino As Decimal = nDIFALDestino
                Dim DTDifal As Integer = .Item("DTDifal")
                ' DIFAL applies only when the interstate and internal rates differ and the buyer
                ' is not a taxpayer. Example: BCICMS 1000, internal 18, interstate 12, DTDifal 1
                ' and destination share 100 give 60 to the destination and 0 to the origin.
                If nAICMSIntere <> nAICMSAInterna And Not drPedido("Contribuinte") Then
                    vDifalDestino = Math.Round(BCICMS * DTDifal * ((nAICMSAInterna - nAICMSIntere) / 100) * (PercDIFALDestino / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                    vDIFALOrigem = Math.Round(BCICMS * DTDifal * ((nAICMSAInterna - nAICMSIntere) / 100) * ((100 - PercDIFALDestino) / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                End If
                .Item("VDIFALDESTINO") = vDifalDestino
                .Item("VDIFALORIGEM") = vDIFALOrigem

                'FCP
                Dim nFCP As Decimal = CDec(.Item("FCP"))
                Dim nFCPST As Decimal = CDec(.Item("FCPST"))
                Dim vFCPST As Decimal = 0
                Dim vFCP As Decimal = 0
                ' Reads back the ST value just stored (already multiplied by DTST); FCP-ST is
                ' computed only when it is positive, while FCP is computed in both branches.
                Dim VICMSST As Decimal = CDec(.Item("VICMSST"))
                If VICMSST > 0 Then
                    vFCP = Math.Round(BCICMS * (nFCP / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                    vFCPST = Math.Round(BCICMSST * (nFCPST / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                Else
                    vFCP = Math.Round(BCICMS * (nFCP / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                End If
                .Item("VFCPST") = vFCPST
                .Item("VFCP") = vFCP

                'Créditos de IPI, ICMS, PIS e COFINS

                .Item("VIPICRED") = Math.Round(CDec(BCIPI * .Item("IPICRED") / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                .Item("VICMSCRED") = Math.Round(CDec(BCICMS * .Item("ICMSCRED") / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)
                .Item("VPISCRED") = Math.Round(CDec(vPISVal * .Item("PISCRED") / 100), 2, MidpointRounding.AwayFromZero)
                .Item("VCOFINSCRED") = Math.Round(CDec(vCOFVal * .Item("COFINSCRED") / 100), AGEDeclares.curDec.Total, MidpointRounding.AwayFromZero)

            End With
        End Sub
        ''' <summary>
        ''' Checks AICMS, CFOP and AICMSRInterna in that order and reports only the first one
        ''' missing, through the shared AGEDeclares.Mula.var. A missing CFOP returns False silently
        ''' with Mula.var = "CFOP"; the other cases show a message unless boMsg is False.
        ''' </summary>
        Public Shared Function ValidaItem(dritem As DataRow, drRemetente As DataRow, drAdquirente As DataRow, Optional boMsg As Boolean = True, Optional Itens As Integer = 0) As Boolean

            ' Cleared first so text left from an earlier call cannot make this item fail.
            AGEDeclares.Mula.var = ""
            'Valida Dados...
            Select Case True
                Case IsDBNull(dritem("AICMS"))
                    AGEDeclares.Mula.var = "ICMS não definido de " & drRemetente!UFR & " para " & drAdquirente!UFA & "." & vbCr & "Acesse o Menu Fiscal, opção ICMS-UF e cadastre a tributação correta." & vbCr & "Aproveite e verifique aliquota interna: " & drRemetente!UFR & " para " & drRemetente!UFR
                Case IsDBNull(dritem("CFOP"))
                    AGEDeclares.Mula.var = "CFOP"
                Case IsDBNull(dritem("AICMSRInterna"))
                    AGEDeclares.Mula.var = "ICMS Interno de " & drRemetente!UFR & " , não definida." & vbCr & "Acesse o Menu Fiscal, opção ICMS-UF e lançe a tributação correta."
            End Select

            If AGEDeclares.Mula.var <> "" Then
                If AGEDeclares.Mula.var <> "CFOP" Then If boMsg Then MsgBox(AGEDeclares.Mula.var, MsgBoxStyle.Information, "Validação do Item")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Builds a multi-line explanation of why no CFOP was found: movement type, tax regimes of
        ''' sender and buyer, operation and use, origin/destination scope, free-zone, own or
        ''' third-party product, origin description and ST/reduction/exemption flags. A failure
        ''' appends the exception text and logs the whole message.
        ''' </summary>
        Public Shared Function DetalhaCFOP(drPedido As DataRow,
                                           drItem As DataRow,
                                           drRemet As DataRow) As String

            Dim aResult As String = "CFOP não definido."
            Try
                ' A MovimentoNr outside 0-3 adds no movement line.
                Select Case drPedido("MovimentoNr")
                    Case 0
                        aResult &= vbCr & "Movimento: Entrada"
                    Case 1
                        aResult &= vbCr & "Movimento: Saída"
                    Case 2
                        aResult &= vbCr & "Movimento: Retorno"
                    Case 3
                        aResult &= vbCr & "Movimento: Devolução"
                End Select
                Dim Sql As String

                Sql = "Select Regime From RegimeTributario Where CRTNr="
                Using SQLCommand As New SqlClient.SqlCommand With {.CommandText = Sql & "@CRTNr", .Connection = ETL.Global.SQLConnect}
                    SQLCommand.Parameters.AddWithValue("@CRTNr", drPedido("CRTRNr"))
                    Using dr = SQLCommand.ExecuteReader(CommandBehavior.Default)
                        If dr.HasRows Then
                            dr.Read()
                            aResult &= vbCr & "Remetente...: " & dr.GetValue(0)
                        Else
                            aResult &= vbCr & "Remetente CRT: " & drRemet("CRTRNr") & ", não encontrado."
                        End If
                    End Using
                End Using

                ' Reuses the same regime query text, this time with the buyer's CRT from the
                ' order.
                Using SQLCommand As New SqlClient.SqlCommand With {.CommandText = Sql & "@CRTNr", .Connection = ETL.Global.SQLConnect}
                    SQLCommand.Parameters.AddWithValue("@CRTNr", drPedido("CRTANr"))
                    Using dr = SQLCommand.ExecuteReader(CommandBehavior.Default)
                        If dr.HasRows Then
                            dr.Read()
                            aResult &= vbCr & "   -   Adquirente: " & dr.GetValue(0)
                        Else
                            aResult &= vbCr & "   -   Adquirente CRT: " & drPedido("CRTANr") & ", não encontrado."
                        End If
                    End Using
                End Using
                aResult &= vbCr & "Operação.....: " & drItem("Operacao") & "   -   Uso.: " & drItem("Uso")
                Select Case True
                    ' Select Case True stops at the first match, so a different country reports
                    ' Internacional even when the UFs match; otherwise the same UF gives Estadual
                    ' and a different one Interestadual.
                    Case True = Not (drRemet("Paisr") = drPedido("Pais"))
                        aResult &= "   -   Origem/Destino: Internacional"
                    Case True = (drRemet("UFR") = drPedido("UFA"))
                        aResult &= "   -   Origem/Destino: Estadual"
                    Case True = Not (drRemet("UFR") = drPedido("UFA"))
                        aResult &= "   -   Origem/Destino: Interestadual"
                End Select
                ' On an entry (0) the free-zone flag is read from the sender; on every other
                ' movement it is read from the order.
                Select Case drPedido("MovimentoNr")
                    Case 0
                        If drRemet("ZF") = 1 Then aResult &= "   -   Zona Franca/ALC"
                    Case Else
                        If drPedido("ZF") = 1 Then aResult &= "   -   Zona Franca/ALC"
                End Select
                If drItem("FabricadoPor") = 1 Then
                    aResult &= vbCr & "Produto........: Próprio"
                Else
                    aResult &= vbCr & "Produto........: Terceiros"
                End If

                ' OrigemNr is converted to varchar so it compares with the textual Codigo column.
                Sql = "Select Descricao From TableList Where Nome='ProdOrigem' and Codigo=convert(varchar,@OrigemNr)"
                Using SQLCommand As New SqlClient.SqlCommand With {.CommandText = Sql, .Connection = ETL.Global.SQLConnect}
                    SQLCommand.Parameters.AddWithValue("@OrigemNr", drItem("OrigemNr"))
                    Using dr = SQLCommand.ExecuteReader(CommandBehavior.Default)
                        If dr.HasRows Then
                            dr.Read()
                            aResult &= "   -   Origem: " & dr.GetValue(0)
                        Else
                            aResult &= "   -   Origem: " & drItem("OrigemNr") & ", não encontrada."
                        End If
                    End Using
                End Using
                aResult &= vbCr
                ' Each flag part ends with "-" as a separator, and the final trim removes the one
                ' left on the last part.
                If drItem("STAntecipada") = 1 Then aResult &= "Substitição Tributária Antecipada   -"

                If drItem("MVA") > 0 Then aResult &= "   Sob Regime de Substitição Tributária   -"
                If drItem("RB") > 0 Then aResult &= "   Redução de Base   -"
                If drItem("ICMSIsento") > 0 Then aResult &= "   Isento"

            Catch ex As Exception
                aResult &= vbCr & ex.Message
                DGCodes.AGESaveLog("Fiscal-DetalhaCFOP", aResult, "")
            End Try

            ' Trailing dashes are removed first, then spaces, so "...Redução de Base   -" ends as
            ' "...Redução de Base".
            Return aResult.TrimEnd("-").TrimEnd(" ")
        End Function

    End Class
End Class
