' Builds, submits and tracks MDF-e manifests through an ACBrLib.MDFe component, keeping results in
' SQL Server tables over the shared ETL.Global.SQLConnect connection. Configuracao runs first for
' each job: it clears the component's document and event lists, reads docseconfig, creates the
' monthly XML folder and sets paths, environment, retries and DAMDFe output, after which
' ConfigCertificado supplies certificate and password. The group fillers copy values from company
' and vehicle DataRows, form controls, grids and a TreeView into the component's object model, and
' the list helpers turn every grid row whose key cell is filled into one entry. AddCondutor,
' Cancelar and Encerrar send events and, on reply code 135, write to the MDFe and MDFeEventos
' tables. ConsultaChave and StatusServico query the service and report through message boxes.
Imports System.Data.SqlClient
Imports ACBrLib.Core.DFe
Imports ACBrLib.MDFe
Imports FragsComps

Public Class AGEMDFe

    ''' <summary>
    ''' Status values that this code writes to the MDFe.Status column: Cancelar stores Cancelado and
    ''' Encerrar stores Encerrado. Rejeitado (0) is what ConsultaChave stores when the returned code
    ''' is not on the NaoRejeitado list.
    ''' </summary>
    Public Enum Retorno
        Autorizado = 100
        Cancelado = 101
        Encerrado = 132
        Em_Processamento = 105
        Vinculado = 135
        Rejeitado = 0 '"Contate o administrador!"
        Carteira = -1
    End Enum

    ''' <summary>
    ''' Reply codes used when sending. Autorizado (100) and Processamento (105) make up part of the
    ''' NaoRejeitado list.
    ''' </summary>
    Public Enum Envio
        Autorizado = 100
        Processado = 104
        Processamento = 105 ' "Pendente de Processamento - Somente Pre-Autorização!"
        Não_Localizado = 106
        Problema_Recibo = 248
        Problema_CNPJ = 223
    End Enum

    ''' <summary>
    ''' Event type codes. Each is written as quoted text into MDFeEventos.Evento, and AddCondutor
    ''' counts the earlier Novo_Condutor rows to number its next event.
    ''' </summary>
    Public Enum Eventos As Integer
        Cancelamento = 110111
        Encerramento = 110112
        Novo_Condutor = 110114
        Registro_Passagem = 310620
    End Enum

    ''' <summary>
    ''' Maps a status name to its Retorno value after turning spaces into underscores, so "Em
    ''' Processamento" becomes Em_Processamento and then 105. The match is case-sensitive, and a
    ''' name with no matching member makes Enum.Parse throw.
    ''' </summary>
    Public Shared Function VStatus(ByVal Status As String) As Integer
        Return [Enum].Parse(GetType(Retorno), Status.Replace(" ", "_"))
    End Function

        ''' <summary>
        ''' Returns False when docseconfig has no rows or the output folder cannot be created.
        ''' Otherwise it fills MDFE.Config and returns True. The ByRef SaveBD gives the caller the
        ''' SalvarBDMDFe flag. Both lists are cleared first, so documents or events loaded in an
        ''' earlier run are never sent again.
        ''' </summary>
        Public Shared Function Configuracao(ByVal MDFE As ACBrLib.MDFe.ACBrMDFe, ByVal drEmpresa As DataRow, ByVal DTEmissao As Date, ByVal tpAmb As Integer, Optional ByRef SaveBD As Boolean = False) As Boolean
            MDFE.LimparLista()
            MDFE.LimparListaEventos()

            ' Reads the whole docseconfig table, but only its first row is used below.
            Dim Comando As String = "Select PastaSaidaMDFe,ValidarEsquema,TimeOut,SSLType,SSLCryptLib,SSLHttpLib,SSLXmlSignLib,LogNivelMDFe,LogPathMDFe," &
                                "ViewWSMDFe,SalvarWSMDFe,SalvarArqMDFe,WaitConsultaRetMDFe,IntTentativasMDFe,TentativasMDFe,SalvarBDMDFe From docseconfig"
            Dim DTM As New DataTable
            Using DA As New SqlDataAdapter(Comando, ETL.Global.SQLConnect)
                DA.Fill(DTM)
            End Using

            If DTM Is Nothing OrElse DTM.Rows.Count = 0 Then
                Return False
            End If

            ' Base folder under the executable that holds the services INI file and the MDFe
            ' schema folder set further down.
            Dim PathSchemas As String = Application.StartupPath.ToString & "\DFe\"
            ' TrimEnd followed by one backslash leaves exactly one trailing separator, whether the
            ' stored path ends in "\" or not: "D:\Out" and "D:\Out\" both become "D:\Out\". A
            ' relative folder (the seeded "DFe\MDFe\") is taken under the startup path.
            Dim PathSalvar As String = IO.Path.Combine(Application.StartupPath, DTM.Rows(0)("PastaSaidaMDFe").ToString.TrimEnd("\") & "\")
            ' Path.Combine returns its second argument unchanged when that argument is rooted, so
            ' an absolute log folder replaces the startup path instead of being nested under it.
            Dim PathLog As String = IO.Path.Combine(Application.StartupPath, DTM.Rows(0)("LogPathMDFe").ToString.TrimEnd("\") & "\")

            ' Per-company, per-month folder for generated XML. With PathSalvar "D:\Out\" and
            ' PVendaNr 3, a March emission gives "D:\Out\XML\3\<year>-3". The month is not
            ' zero-padded, so October gives "-10".
            Dim PathMDFE As String = String.Format("{0}XML\{1}\{2}-{3}", PathSalvar, drEmpresa("PVendaNr"), Year(DTEmissao), Month(DTEmissao))
            Try
                ' CreateDirectory also creates any missing parent folders. A failure returns False
                ' before any Config property is set, although the lists were already cleared
                ' above.
                If Not IO.Directory.Exists(PathMDFE) Then
                    IO.Directory.CreateDirectory(PathMDFE)
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "MDFe Configuração")
                Return False
            End Try

            ' Assigned by implicit conversion from the database value, so a DBNull here throws.
            SaveBD = DTM.Rows(0)("SalvarBDMDFe")

            With MDFE.Config

                .Principal.TipoResposta = 0

                ' Only tpAmb 1 selects Ambiente 0; every other value, including 0, selects
                ' Ambiente 1.
                If tpAmb = 1 Then
                    .Ambiente = 0
                Else
                    .Ambiente = 1
                End If

                .Principal.LogNivel = Convert.ToInt32(DTM.Rows(0)("LogNivelMDFe"))
                .Principal.LogPath = PathLog + "log.ini"
                .FormaEmissao = 0

                .VersaoDF = 1

                .ExibirErroSchema = DTM.Rows(0)("ValidarEsquema")
                .RetirarAcentos = True
                .RetirarEspacos = True
                .IdentarXML = True
                .Visualizar = DTM.Rows(0)("ViewWSMDFe")
                .SalvarWS = DTM.Rows(0)("SalvarWSMDFe")
                .SalvarGer = DTM.Rows(0)("SalvarArqMDFe")
                ' Files are saved by the component only when database saving is off: SalvarBDMDFe
                ' 0 gives SalvarArq True, and any other value gives False.
                If CInt(DTM.Rows(0)("SalvarBDMDFe")) = 0 Then
                    .SalvarArq = True
                Else
                    .SalvarArq = False
                End If
                .SSLType = DTM.Rows(0)("SSLType")
                .Timeout = DTM.Rows(0)("TimeOut")

                ' Fixed value, separate from the configurable TimeOut read above.
                .TimeoutPorThread = 5000

                .AguardarConsultaRet = DTM.Rows(0)("WaitConsultaRetMDFe")
                .IntervaloTentativas = DTM.Rows(0)("IntTentativasMDFe")
                .Tentativas = DTM.Rows(0)("TentativasMDFe")

                .DFe.SSLCryptLib = Convert.ToInt32(DTM.Rows(0)("SSLCryptLib"))
                .DFe.SSLHttpLib = Convert.ToInt32(DTM.Rows(0)("SSLHttpLib"))
                .DFe.SSLXmlSignLib = Convert.ToInt32(DTM.Rows(0)("SSLXmlSignLib"))

                .IniServicos = PathSchemas & "ACBrMDFeServicos.ini"
                .PathSchemas = PathSchemas & "Schemas\MDFe\"
                ' Web-service traffic and event files go to the same ws subfolder, while manifests
                ' go to the monthly folder built above.
                .PathSalvar = PathSalvar & "ws\"
                .PathEvento = PathSalvar & "ws\"
                .PathMDFe = PathMDFE

                ' All automatic subfolder splitting is off, because PathMDFE already separates
                ' output by company and month.
                .SepararPorCNPJ = False
                .SepararPorModelo = False
                .SepararPorAno = False
                .SepararPorMes = False
                .SepararPorDia = False

                ' A DBNull logo converts to "" and skips this block. A byte array never converts
                ' to "", so any stored logo is processed.
                If Not drEmpresa("LogoTipo").ToString = "" Then
                    Dim imageBytes As Byte() = Nothing
                    imageBytes = drEmpresa("LogoTipo")

                    Using ms As New System.IO.MemoryStream(imageBytes)
                        Dim oImage As Drawing.Image = Drawing.Image.FromStream(ms)
                        ' The logo is redrawn at its own size onto a bitmap cleared to white, so
                        ' any transparent areas come out white in the JPEG, which cannot store
                        ' transparency.
                        Dim oSmallBitmap As New Drawing.Bitmap(oImage.Width, oImage.Height)
                        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(oSmallBitmap)
                            g.Clear(Drawing.Color.White)
                            g.DrawImage(oImage, 0, 0, oImage.Width, oImage.Height)
                        End Using

                        ' Finds the JPEG codec by its format GUID and saves at quality 75.
                        Dim jpgEncoder As Drawing.Imaging.ImageCodecInfo = Drawing.Imaging.ImageCodecInfo.GetImageDecoders().FirstOrDefault(Function(codec) codec.FormatID = Drawing.Imaging.ImageFormat.Jpeg.Guid)
                        Dim myEncoder As System.Drawing.Imaging.Encoder = Drawing.Imaging.Encoder.Quality
                        Dim myEncoderParameters As New Drawing.Imaging.EncoderParameters(1)
                        Dim myEncoderParameter As New Drawing.Imaging.EncoderParameter(myEncoder, 75L)
                        myEncoderParameters.Param(0) = myEncoderParameter

                        ' One file per PVendaNr, so companies do not overwrite each other's logo.
                        ' The Temp folder is not created here, so it must already exist for Save
                        ' to succeed.
                        Dim spath As String = Application.StartupPath.ToString & "\\Temp\\Logo" & drEmpresa("PVendaNr") & ".JPG"
                        oSmallBitmap.Save(spath, jpgEncoder, myEncoderParameters)

                    End Using
                    ' Points the DAMDFe at the JPEG just written, not at the original stored
                    ' bytes.
                    .DAMDFe.PathLogo = Application.StartupPath.ToString & "\Temp\Logo" & drEmpresa("PVendaNr") & ".JPG"
                End If

                .DAMDFe.TipoDAMDFe = 1
                .DAMDFe.MostraSetup = False
                .DAMDFe.MostraPreview = True
                .DAMDFe.MostraStatus = False
                .DAMDFe.ExpandeLogoMarca = False

                ' Software-house identification is fixed in code and not read from docseconfig.
                With .SoftwareHouse
                    .CNPJ = "00000000000000"
                    .NomeFantasia = "Nova Sistemas"
                    .RazaoSocial = "Nova Sistemas Informática Ltda."
                    .Responsavel = "Fulano de Tal"
                    .Telefone = "90000-0000"
                End With

            End With

            Return True
        End Function

        ''' <summary>
        ''' Call after Configuracao. A certificate stored in CertDigital wins and is passed as
        ''' base64 PFX data. Only when that column is DBNull is NFeCert's serial number used, so
        ''' NFeCert must then be non-null. The password comes from NFePIN, decoded by
        ''' AGEWEB.DeCodpwds with the value PermissaoAcesso returns for Hwnd.
        ''' </summary>
        Public Shared Sub ConfigCertificado(ByVal MDFE As ACBrLib.MDFe.ACBrMDFe, ByVal drEmpresa As DataRow, ByVal NFeCert As Security.Cryptography.X509Certificates.X509Certificate2, ByVal Hwnd As IntPtr)

        With MDFE.Config

            ' The component is told not to check certificate validity, so an expired certificate
            ' is not rejected at this step.
            .DFe.VerificarValidade = False

            If Not IsDBNull(drEmpresa("CertDigital")) Then
                Dim cert As Byte() = drEmpresa("CertDigital")
                Dim pvKchaveprivada As String = Convert.ToBase64String(cert, 0, cert.Length)
                .DFe.DadosPFX = pvKchaveprivada
            Else
                .DFe.NumeroSerie = NFeCert.SerialNumber.ToString()
            End If

            .DFe.Senha = AGEWEB.DeCodpwds(drEmpresa("NFePIN").ToString, AGEWEB.PermissaoAcesso(Hwnd))

        End With
    End Sub

    ''' <summary>
    ''' Copies the company's trade name, legal name and CNPJ into the emitter settings, and blanks
    ''' the responsible person and email.
    ''' </summary>
    Public Shared Sub Emissor(sender As ACBrLib.Core.Config.EmissorConfig(Of ACBrMDFe), ByVal drEmpresa As DataRow)
        With sender
            .NomeFantasia = drEmpresa("xFant")
            .RazaoSocial = drEmpresa("xNome")
            .CNPJ = drEmpresa("CNPJ")
            .Responsavel = ""
            .Email = ""
        End With
    End Sub

    ''' <summary>
    ''' Fills SMTP settings from the company row and the current user's stored login, found by
    ''' EPC.UserNr. When the user has no row in Usuarios, it exits and leaves sender unchanged.
    ''' </summary>
    Public Shared Sub EMail(sender As ACBrLib.Core.Config.EmailConfig(Of ACBrMDFe), ByVal drEmpresa As DataRow)

        Dim Comando As String = "Select EMail,PWD From Usuarios Where UsuarioNr=" & EPC.UserNr
        Dim DTM As New DataTable
        Using DA As New SqlDataAdapter(Comando, ETL.Global.SQLConnect)
            DA.Fill(DTM)
        End Using

        If DTM Is Nothing OrElse DTM.Rows.Count = 0 Then
            Exit Sub
        End If

        With sender
            .Nome = drEmpresa("NomeCurto")
            .Conta = DTM.Rows(0)("EMail")
            .Usuario = DTM.Rows(0)("EMail")
            AGEMDI.Controls("CallFunctions").Text = "SendEmail"
            ' The stored PWD is decoded through AUTIOSQL.DeCodpwds before use.
            .Senha = AUTIOSQL.DeCodpwds(DTM.Rows(0)("PWD"))
            .Servidor = drEmpresa("SMTP")
            .Porta = drEmpresa("PortaSMTP")
            .SSL = drEmpresa("SMTPAutent")
            .Confirmacao = True
            .IsHTML = True
        End With
    End Sub

    Public Shared Sub InfMDFE(infMDFE As InfMDFe, versao As String)
        With infMDFE
            ' Sets the layout version written on the manifest's root group.
            .Versao = versao
        End With
    End Sub
    ''' <summary>
    ''' Fills the manifest identification group. The state code is the first two characters of the
    ''' company's municipality code ("3512345" gives "35"), while series, number and destination
    ''' state come from the controls named "serie", "MdfeNr" and "UFDestino". cMDF is always
    ''' "00000001".
    ''' </summary>
    Public Shared Sub IDE(MDFIde As IdeMDFe, ctrl As Control.ControlCollection, drEmpresa As DataRow, dhEmi As DateTime, tpTransp As Integer)
        With MDFIde
            .cUF = Strings.Left(drEmpresa("cMun"), 2)
            .tpEmit = 2 'Prestador de Serviço de Transporte
            .tpTransp = tpTransp
            .mod = "58"
            .serie = ctrl("serie").Text
            .nMDF = ctrl("MdfeNr").Text
            .cMDF = "00000001"
            .modal = 1
            ' The "K" specifier writes the time-zone offset: a Local time yields something like
            ' "2000-01-02T08:30:00-03:00", a Utc time ends in "Z", and an Unspecified kind writes
            ' nothing.
            .dhEmi = dhEmi.ToString("yyyy-MM-ddTHH:mm:ssK")
            .tpEmis = 0
            .procEmi = 0
            .verProc = "2"
            .UFIni = drEmpresa("UFC")
            .UFFim = ctrl("UFDestino").Text
        End With
    End Sub

    ''' <summary>
    ''' Fills the predominant-product group from the orders linked to this manifest. The query
    ''' groups items by product and sorts by sold value, largest first, and TOP 1 keeps the product
    ''' with the highest total. The MAX aggregates only collapse each product's group to one value.
    ''' With no linked orders it exits and leaves prodPred unchanged.
    ''' </summary>
    Public Shared Sub PedidoProdutos(prodPred As ProdPredMDFe, serie As String, MDFeNr As Double, drEmpresa As DataRow, tpCarga As String, tpTransp As Integer, NFs As Integer)
        Dim Comando As String = "select top 1 max(PD.Produto) xProd,max(PD.CodigoBarra) cEAN,max(PD.IPICodigo) NCM, max(ED.CEP) CEP From PedidoVenda PV" &
            " Inner Join PedidoVItem PVI on PVI.Serie=PV.Serie And PVI.PedidoNr=PV.PedidoNr" &
            " Inner Join Endereco ED on ED.CodLog = PV.ECodLog Inner Join Produto PD on PD.ProdutoNr=PVI.ProdutoNr" &
            " where PV.PvendaNr=" & DBNumber(drEmpresa("PVendaNr")) & " And PV.SerieMDFe=@Serie And PV.MDFeNr=" & DBNumber(MDFeNr) &
            " Group by PVI.ProdutoNr order by SUM(PVI.PrecoVendido*PVI.Qtde) desc"
            Dim DT As New DataTable
            Using DA As New SqlDataAdapter(Comando, ETL.Global.SQLConnect)
                ' A Nothing series is bound as "" so the parameter always has a value.
                DA.SelectCommand.Parameters.AddWithValue("@Serie", If(serie, ""))
                DA.Fill(DT)
            End Using

        If DT Is Nothing OrElse DT.Rows.Count = 0 Then Exit Sub

        With prodPred
            .tpCarga = tpCarga
            .xProd = DT.Rows(0)("xProd") 'Produto Mais Vendido (1ª Item)
            .cEAN = DT.Rows(0)("cEAN").ToString 'codigo de Barras
            .NCM = DT.Rows(0)("NCM") 'Unico para todos os Produtos
            ' Load and unload CEPs are set only for a single-document manifest with tpTransp other
            ' than 0. "Not" applies to the comparison, so this reads NFs = 1 And tpTransp <> 0.
            If NFs = 1 And Not tpTransp = 0 Then
                .InfLocalCarrega.CEP = FormataDados(drEmpresa("CEP"), "00000000", "string", 0) 'Base na Empresa e destino Primeiro Item
                ' Both CEPs pass through FormataDados with the eight-digit mask; the unload CEP is
                ' the delivery address of the top product's order.
                .InfLocalDescarrega.CEP = FormataDados(DT.Rows(0)("CEP"), "00000000", "string", 0) 'Base no Clinte do Produto Mais Vendido (1ª Item)
            End If
        End With

        DT.Clear()
        DT.Dispose()

    End Sub

    ''' <summary>
    ''' Returns one load municipality per grid row whose MUNIBGEC cell shows text, in grid order.
    ''' Blank rows are dropped.
    ''' </summary>
    Public Shared Function MunCarrega(ByVal fgCarrega As DataGridView) As List(Of InfMunCarregaMDFe)
        Dim reg As New List(Of InfMunCarregaMDFe)

        ' The Cast/Select pair turns the untyped row collection into DataGridViewRow so LINQ can
        ' filter it. Each list helper below uses the same pattern.
        Dim CIOT As List(Of DataGridViewRow) = fgCarrega.Rows.Cast(Of Object).Select(Function(row) CType(row, DataGridViewRow)).Where(Function(row) row.Cells("MUNIBGEC").FormattedValue <> "").ToList()
        For Each row In CIOT
            Dim Carrega As New InfMunCarregaMDFe With {
                    .cMunCarrega = row.Cells("MUNIBGEC").FormattedValue,
                    .xMunCarrega = row.Cells("Municipioc").FormattedValue}
            reg.Add(Carrega)
        Next
        Return reg
    End Function
    ''' <summary>
    ''' Returns the transit states in grid order, so reordering the grid reorders the route.
    ''' </summary>
    Public Shared Function Percurso(ByVal Grade As DataGridView) As List(Of InfPercurso)
        Dim reg As New List(Of InfPercurso)

        Dim CIOT As List(Of DataGridViewRow) = Grade.Rows.Cast(Of Object).Select(Function(row) CType(row, DataGridViewRow)).Where(Function(row) row.Cells("UFPer").FormattedValue <> "").ToList()
        For Each row In CIOT
            Dim CP As New InfPercurso With {.UFPer = row.Cells("UFPer").FormattedValue}
            reg.Add(CP)
        Next
        Return reg
    End Function

    ''' <summary>
    ''' Copies the company address and contacts into the emitter group, with CEP passed through
    ''' FormataDados and the phone through ClearValue with the characters "()- ".
    ''' </summary>
    Public Shared Sub Emitente(MDFEmitente As EmitMDFe, drEmpresa As DataRow)
        With MDFEmitente
            .CNPJCPF = drEmpresa("CNPJ")
            .IE = drEmpresa("IE")
            .xNome = drEmpresa("xNome")
            .xFant = drEmpresa("xFant")
            .xLgr = drEmpresa("xLgr")
            .nro = drEmpresa("Nro")
            .xCpl = drEmpresa("xCpl")
            .xBairro = drEmpresa("xBairro")
            .cMun = drEmpresa("cMun")
            .xMun = drEmpresa("xMun")
            .CEP = KeyBoard.FormataDados(drEmpresa("CEP").ToString, "00000000", "String", "")
            .UF = drEmpresa("UF")
            .fone = KeyBoard.ClearValue(drEmpresa("Telefones").ToString, "()- ")
            .email = drEmpresa("Email")
        End With
    End Sub
    ''' <summary>
    ''' For each distinct unloading municipality in dsDoc, adds one InfNFe per access key found in
    ''' that municipality. It then attaches transport units from the TreeView: each child of a
    ''' document's node is one transport unit, and each grandchild is one cargo unit inside it.
    ''' </summary>
    Public Shared Sub Doc(MDFDoc As InfDocMDFe, dsDoc As DataTable, tpEmit As Integer, TVUnidade As TreeView)
        With MDFDoc

            'agrupar municipio
            Dim Municipios As DataTable = MDFEAgrupaMunicipios(dsDoc)
            ' Municipios is walked in its Rows order, which is first-appearance order, not the
            ' view sort set in MDFEAgrupaMunicipios.
            For Each row As DataRow In Municipios.Rows
                Dim infMun As New InfMunDescargaMDFe
                infMun.cMunDescarga = row("cMunDescarga")
                infMun.xMunDescarga = row("xMunDescarga")
                ' The code is placed inside quotes in the filter, so matching is by string value.
                Dim dRows As DataRow() = dsDoc.Select("cMunDescarga='" & row("cMunDescarga") & "'")
                For Each r As DataRow In dRows
                    Dim doc As New InfNFeMDFe With {
                            .chNFe = r("ComprovanteChave")
                            }
                    infMun.InfNFe.Add(doc)

                    ' With searchAllChildren False, only the top-level nodes are searched, so each
                    ' document's node must be a root node whose Name equals ItemDoc.
                    Dim NFe As TreeNode = TVUnidade.Nodes.Find(r("ItemDoc"), False).FirstOrDefault()
                    For Each Item1 As TreeNode In NFe.Nodes
                        ' The Tag must hold one XML element as a string. Attribute returns Nothing
                        ' for an absent attribute, so idUnidTransp, tpUnidTransp and all ten Lacre
                        ' attributes must exist, even when some are empty.
                        Dim xmlTransp As New Xml.Linq.XElement(Xml.Linq.XElement.Parse(Item1.Tag))
                        Dim infUnid As New InfUnidTranspMDFe With {
                            .idUnidTransp = xmlTransp.Attribute("idUnidTransp").Value,
                            .tpUnidTransp = xmlTransp.Attribute("tpUnidTransp").Value
                        }

                        ' Only non-empty seals are added, keeping the order Lacre1 to Lacre10.
                        For Each lac As String In {"Lacre1", "Lacre2", "Lacre3", "Lacre4", "Lacre5", "Lacre6", "Lacre7", "Lacre8", "Lacre9", "Lacre10"}
                            If Not xmlTransp.Attribute(lac).Value = "" Then infUnid.lacUnidTransp.Add(New LacreMDFe With {.nLacre = xmlTransp.Attribute(lac).Value})
                        Next

                        For Each Item2 As TreeNode In Item1.Nodes
                            Dim xml2 As New Xml.Linq.XElement(Xml.Linq.XElement.Parse(Item2.Tag))
                            Dim infUnidCarga As New InfUnidCargaMDFe With {
                                .idUnidCarga = xml2.Attribute("idUnidCarga").Value,
                                .tpUnidCarga = xml2.Attribute("tpUnidCarga").Value}

                            For Each lac As String In {"Lacre1", "Lacre2", "Lacre3", "Lacre4", "Lacre5", "Lacre6", "Lacre7", "Lacre8", "Lacre9", "Lacre10"}
                                If Not xml2.Attribute(lac).Value = "" Then infUnidCarga.lacUnidCarga.Add(New LacreMDFe With {.nLacre = xml2.Attribute(lac).Value})
                            Next

                            infUnid.infUnidCarga.Add(infUnidCarga)
                        Next
                        doc.InfUnidTransp.Add(infUnid)
                    Next
                Next
                .infMunDescarga.Add(infMun)
            Next
        End With
    End Sub
    ''' <summary>
    ''' Returns one insurance entry, with one endorsement, per grid row whose responsible CNPJ/CPF
    ''' is filled. respSeg is 1 when the cleaned document equals CNPJEmpresa and 2 otherwise. For
    ''' example, "12.345.678/0001-90" is cleaned to "12345678000190", so CNPJEmpresa must already be
    ''' digits only to match.
    ''' </summary>
    Public Shared Function Seguro(ByVal Grade As DataGridView, CNPJEmpresa As String) As List(Of SeguroMDFe)
        Dim reg As New List(Of SeguroMDFe)

        Dim CIOT As List(Of DataGridViewRow) = Grade.Rows.Cast(Of Object).Select(Function(row) CType(row, DataGridViewRow)).Where(Function(row) row.Cells("CNPJCPFResp").FormattedValue <> "").ToList()
        Dim CPF As String = ""
        For Each row In CIOT
            CPF = ClearString(row.Cells("CNPJCPFResp").FormattedValue, ".-/ ")
            Dim CP As New SeguroMDFe With {
                .respSeg = IIf(CNPJEmpresa = CPF, 1, 2),
                .CNPJCPF = CPF,
                .xSeg = row.Cells("xSeg").FormattedValue,
                .CNPJ = ClearString(row.Cells("CNPJSeg").FormattedValue, ".-/ "),
                .nApol = row.Cells("nApol").FormattedValue
            }

            CP.Averb.Add(New AverbacaoMDFe With {.nAver = row.Cells("nAver").FormattedValue})
            reg.Add(CP)
        Next

        Return reg
    End Function

    ''' <summary>
    ''' Returns one seal per grid row with a non-empty Lacre cell, in grid order.
    ''' </summary>
    Public Shared Function Lacres(ByVal Grade As DataGridView) As List(Of LacreMDFe)
        Dim reg As New List(Of LacreMDFe)

        Dim CIOT As List(Of DataGridViewRow) = Grade.Rows.Cast(Of Object).Select(Function(row) CType(row, DataGridViewRow)).Where(Function(row) row.Cells("Lacre").FormattedValue <> "").ToList()
        For Each row In CIOT
            Dim CP As New LacreMDFe With {.nLacre = row.Cells("Lacre").FormattedValue}
            reg.Add(CP)
        Next
        Return reg
    End Function

    ''' <summary>
    ''' Fills the road-modal group. It sets RNTRC from the carrier, then adds CIOT, toll-voucher and
    ''' contractor entries from their grids, each grid skipping rows whose document cell is blank.
    ''' </summary>
    Public Shared Sub ModalRodo(InfModal As ModalRodoMDFe, drTransportadora As DataRow, fgContratantes As DataGridView, fgCIOT As DataGridView, fgPedagios As DataGridView)
        With InfModal

            ' Substring(0, 8) throws when a non-null ANTT has fewer than eight characters.
            ' VeiculoTracao uses Strings.Left instead, which accepts shorter values.
            If Not IsDBNull(drTransportadora("ANTT")) Then .InfANTT.RNTRC = drTransportadora("ANTT").ToString.Substring(0, 8)

            Dim CIOT As List(Of DataGridViewRow) = fgCIOT.Rows.Cast(Of Object).Select(Function(row) CType(row, DataGridViewRow)).Where(Function(row) row.Cells("CNPJCPFCIOT").FormattedValue <> "").ToList()
            Dim CPFCIOT As String = ""
            For Each row In CIOT
                CPFCIOT = ClearString(row.Cells("CNPJCPFCIOT").FormattedValue, ".-/ ")
                Dim CP As New InfCIOTMDFe With {.CIOT = row.Cells("CIOT").FormattedValue, .CNPJCPF = CPFCIOT}
                .InfANTT.InfCIOT.Add(CP)
            Next

            Dim ped As List(Of DataGridViewRow) = fgPedagios.Rows.Cast(Of Object).Select(Function(row) CType(row, DataGridViewRow)).Where(Function(row) row.Cells("CNPJCPFPg").FormattedValue <> "").ToList()
            For Each row In ped
                Dim Pedagio As New DispMDFe With {.CNPJForn = ClearString(row.Cells("CNPJForn").FormattedValue, ".-/ "),
                                              .CNPJPg = ClearString(row.Cells("CNPJCPFPg").FormattedValue, ".-/ "),
                                              .nCompra = row.Cells("nCompra").FormattedValue,
                                              .vValePed = Decimal.Parse(row.Cells("vValePed").FormattedValue.Replace(".", "").Replace(",", "."), Globalization.CultureInfo.InvariantCulture)}
                .InfANTT.valePed.disp.Add(Pedagio)
            Next

            Dim fgCont As List(Of DataGridViewRow) = fgContratantes.Rows.Cast(Of Object).Select(Function(row) CType(row, DataGridViewRow)).Where(Function(row) row.Cells("CNPJCPFCT").FormattedValue <> "").ToList()
            For Each row In fgCont
                Dim Contratante As New InfContratanteMDFe With {.CNPJCPF = ClearString(row.Cells("CNPJCPFCT").FormattedValue, ".-/ "),
                                                                .xNome = row.Cells("Contratante").FormattedValue}
                .InfANTT.InfContratante.Add(Contratante)
            Next
        End With
    End Sub
    ''' <summary>
    ''' Fills the traction-vehicle group. The plate doubles as the internal code, and Val turns
    ''' non-numeric tare or capacity into 0. The owner block is filled from the carrier only when
    ''' Proprietario is 1, always as tpProp 2. Drivers come from rows with a CPF.
    ''' </summary>
    Public Shared Sub VeiculoTracao(veiculo As VeicTracaoMDFe, drVeiculo As DataRow, fgCondutores As DataGridView, Proprietario As Integer, drTransportadora As DataRow)
        With veiculo
            .cInt = drVeiculo("ChapaVeiculo")
            .placa = drVeiculo("ChapaVeiculo")
            .tara = Val(drVeiculo("Tara"))
            .capKG = Val(drVeiculo("CapKG"))
            .capM3 = Val(drVeiculo("CapM3"))
            .RENAVAM = drVeiculo("Renavam")
            If Proprietario = 1 Then
                .Proprietario.CNPJCPF = ClearString(drTransportadora("CNPJCPF"), ".-/ ")
                .Proprietario.RNTRC = Strings.Left(drTransportadora("ANTT").ToString, 8)
                .Proprietario.xNome = drTransportadora("Transportadora")
                .Proprietario.IE = drTransportadora("IERG")
                .Proprietario.UFProp = drTransportadora("UF")
                .Proprietario.tpProp = 2 'Empresa
            End If
            Dim fgCond As List(Of DataGridViewRow) = fgCondutores.Rows.Cast(Of Object).Select(Function(row) CType(row, DataGridViewRow)).Where(Function(row) row.Cells("CPF").FormattedValue <> "").ToList()
            For Each row In fgCond
                Dim Condutor As New CondutorMDFe() With {.xNome = row.Cells("Condutor").FormattedValue, .CPF = ClearString(row.Cells("CPF").FormattedValue, ".-/ ")}
                .Condutor.Add(Condutor)
            Next
            ' Vehicle body and wheel codes are passed through FormataDados with a two-digit mask.
            .tpRod = FormataDados(drVeiculo("tpRod"), "00", "string", 0)
            .tpCar = FormataDados(drVeiculo("tpCar"), "00", "string", 0)
            .UF = drVeiculo("UF")
        End With
    End Sub
    ''' <summary>
    ''' Returns one trailer per row with a plate. Unlike VeiculoTracao, tpCar is taken from the cell
    ''' as shown, without the two-digit mask.
    ''' </summary>
    Public Shared Function Reboque(ByVal Grade As DataGridView) As List(Of ReboqueMDFe)
        Dim reg As New List(Of ReboqueMDFe)

        Dim CIOT As List(Of DataGridViewRow) = Grade.Rows.Cast(Of Object).Select(Function(row) CType(row, DataGridViewRow)).Where(Function(row) row.Cells("ChapaReboque").FormattedValue <> "").ToList()
        For Each row In CIOT
            Dim CP As New ReboqueMDFe
            With CP
                .cInt = row.Cells("ChapaReboque").FormattedValue
                .placa = row.Cells("ChapaReboque").FormattedValue
                .RENAVAM = row.Cells("Renavam").FormattedValue
                .tara = Val(row.Cells("Tara").FormattedValue)
                .capKG = Val(row.Cells("capKg").FormattedValue)
                .capM3 = Val(row.Cells("capm3").FormattedValue)
                .tpCar = row.Cells("tpCar").FormattedValue
                .UF = row.Cells("UF").FormattedValue
            End With
            reg.Add(CP)
        Next
        Return reg
    End Function
    ''' <summary>
    ''' The document count goes to qNFe when tpEmit is 2, and to qCTe for any other value. The unit
    ''' code is always "01".
    ''' </summary>
    Public Shared Sub Total(Total As TotalMDFe, qDocs As Integer, qCarga As Double, vCarga As Double, tpEmit As Integer)
        With Total
            If tpEmit = 2 Then
                .qNFe = Val(qDocs)
            Else
                .qCTe = Val(qDocs)
            End If
            .vCarga = vCarga
            .cUnid = "01"
            .qCarga = qCarga
        End With
    End Sub

    ''' <summary>
    ''' Sends a driver-inclusion event and, on reply 135, logs it once in MDFeEventos. It returns
    ''' True only for 135. The lot number comes from Contadores for "MDFeLote", and nSeqEvento is
    ''' one more than the Novo_Condutor rows already logged for this manifest, so two earlier
    ''' inclusions give 3.
    ''' </summary>
    Public Shared Function AddCondutor(ByVal MDFE As ACBrLib.MDFe.ACBrMDFe, ByVal PVendaNr As Integer, ByVal Serie As String, ByVal MDFeNr As Double, ByVal Chave As String, ByVal Nome As String,
                            ByVal CPF As String, ByVal CNPJ As String) As Boolean

        Dim idLote As Integer = Val(Contadores(PVendaNr, "MDFeLote", 0, 1, Nothing))                               'Número Lote Enviado
        Dim nSeqEvento As Integer = Val(EXECSQL("select count(Evento) Eventos from MDFeEventos where PvendaNr=" & PVendaNr & " and Serie='" & If(Serie, "").Replace("'", "''") & "' and MDFeNr=" & MDFeNr & " And Evento='" & Eventos.Novo_Condutor & "'", Nothing, "")) + 1

        Dim Retorno As Boolean = False
        Dim CodEvento As Integer = Eventos.Novo_Condutor

        MDFE.LimparListaEventos()

        CNPJ = KeyBoard.ClearValue(CNPJ, "-./ ")
        CPF = KeyBoard.ClearValue(CPF, "-./ ")

        Dim eve As New EventoIncCondutor With {
        .nSeqEvento = nSeqEvento,
        .chMDFe = Chave,
        .xNome = Nome,
        .CNPJ = CNPJ,
        .CPF = CPF,
        .dhEvento = Date.Now,
        .cOrgao = 35}

        ' The event is loaded, then re-read as INI text. When the text has no "CNPJCPF" key, every
        ' "CNPJ" is renamed to it. The list is cleared and reloaded from that text, so only the
        ' renamed version is sent.
        MDFE.CarregarEvento(eve)
        Dim eveTXT As String = eve.ToString
        If Not eveTXT.Contains("CNPJCPF") Then eveTXT = eveTXT.Replace("CNPJ", "CNPJCPF")

        MDFE.LimparListaEventos()
        MDFE.CarregarEventoINI(eveTXT)

        Try
            Dim resposta As New EventoResposta
            ' Only the first response item is read. An empty Items collection throws and ends in
            ' the catch below with False.
            resposta = MDFE.EnviarEvento(idLote)
            Dim item As New EventoItemResposta
            item = resposta.Items(0)
            Dim cStat As Integer = item.CStat
            Dim xMotivo As String = item.XMotivo

            Select Case True
                ' The insert runs only if no row exists with this protocol and event code, so
                ' repeating a successful call leaves one row. xMotivo is replaced by a text naming
                ' the CPF, which is then stored and shown. True is returned even if the insert
                ' writes nothing.
                Case cStat = 135
                    Retorno = True
                    Dim nProt As String = item.nProt
                    Dim DTREvento As DateTime = item.dhRegEvento
                    xMotivo = "Inclusão de Condutor - " & CPF
                    Dim Condicao As String = "PVendaNr=" & DBNumber(PVendaNr) & " And Serie=@Serie And MDFeNr=" & DBNumber(MDFeNr) & " And Protocolo=@Protocolo And Evento='" & CodEvento & "'"
                    Dim Comando As String = "If Not Exists(Select 1 From MDFeEventos Where " & Condicao & ")"
                    Comando += " Insert Into MDFeEventos (PVendaNr,Serie,MDFeNr,Protocolo,Evento,Lote,DhRecbto,CStatus,Texto) Values("
                    Comando += DBNumber(PVendaNr) & ",@Serie," & DBNumber(MDFeNr) & ",@Protocolo,'" & CodEvento & "'," & idLote & ",'" & DTREvento.ToString("yyyyMMdd HH:mm") & "','" & cStat.ToString & "',@Texto)"
                    Dim sqlC As New SqlCommand
                    sqlC.CommandText = Comando
                    sqlC.Connection = ETL.Global.SQLConnect
                    sqlC.Parameters.AddWithValue("@Serie", If(Serie, ""))
                    sqlC.Parameters.AddWithValue("@Protocolo", If(nProt, ""))
                    sqlC.Parameters.AddWithValue("@Texto", If(xMotivo, ""))
                    Using command As SqlCommand = sqlC
                        Dim i As Integer = command.ExecuteNonQuery
                        If i = 0 Then
                            MessageBox.Show("Não foi possível Gravar Evento Adicionar Condutor.", "MDFe Cancelar", MessageBoxButtons.OK, MessageBoxIcon.Error)

                        End If
                    End Using
                Case Else

            End Select

            ' Shown for every reply code, not only for success.
            MessageBox.Show(cStat & " - " & xMotivo, "MDFe Adicionar Condutor", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "MDFe Adicionar Condutor", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Retorno
        End Try

        Return Retorno

    End Function
    ''' <summary>
    ''' Cancels through the component and, on reply 135, sets the MDFe row to Cancelado with the
    ''' justification, then logs the event. It returns True only when the local row was updated, so
    ''' a cancellation the service accepted but that matched no local row returns False. Any
    ''' exception from the component returns False at once.
    ''' </summary>
    Public Shared Function Cancelar(ByVal MDFE As ACBrLib.MDFe.ACBrMDFe, ByVal PVendaNr As Integer, ByVal Serie As String, ByVal MDFeNr As Double, ByVal Chave As String, ByVal CNPJ As String,
                             ByVal protocolo As String, ByVal justificativa As String) As Boolean

        Dim idLote As Integer = Val(Contadores(PVendaNr, "MDFeLote", 0, 1, Nothing))                               'Número Lote Enviado
        Dim nSeqEvento As Integer = Val(EXECSQL("select count(Evento) Eventos from MDFeEventos where PvendaNr=" & PVendaNr & " and Serie='" & If(Serie, "").Replace("'", "''") & "' and MDFeNr=" & MDFeNr, Nothing, "")) + 1

        Dim Retorno As Boolean = False
        Dim CodEvento As Integer = Eventos.Cancelamento

        MDFE.LimparListaEventos()

        Dim resp As New CancelamentoMDFeResposta
        Try
            resp = MDFE.Cancelar(Chave, justificativa, CNPJ, idLote)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "MDFe Cancelar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Retorno
        End Try

        Dim cStat As Integer = resp.CStat
        Dim xMotivo As String = resp.XMotivo

        Dim AvStatus As Integer = AGEMDFe.Retorno.Cancelado
        Dim nProt As String = ""
        Select Case True
            Case cStat = 135
                nProt = resp.nProt
                ' Quotes are doubled because the protocol is placed directly as a literal in the
                ' event SQL below, not passed as a parameter.
                nProt = nProt.Replace("'", "''")
                Dim DTREvento As DateTime = resp.DhRecbto
                Dim Comando As String = "UPDate MDFe Set Status=" & AvStatus & ",Justificativa='" & justificativa.Replace("'", "''") & "',UserAlt=" & DBNumber(EPC.UserNr) & ",Atualizado='" & Now.ToString("yyyyMMdd") & "'"
                Comando += " Where PVendaNr=" & DBNumber(PVendaNr) & " And Serie=@Serie And MDFeNr=" & DBNumber(MDFeNr)

                Dim i As Integer = 0
                ' The transaction runs on the shared connection, which must already be open. Each
                ' command on it must have its Transaction set, as done below. Nothing is committed
                ' unless at least one row changes.
                Using transaction As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
                    Try
                        Dim sql As New SqlCommand
                        sql.CommandText = Comando
                        sql.Connection = ETL.Global.SQLConnect
                        sql.Transaction = transaction
                        sql.Parameters.AddWithValue("@Serie", If(Serie, ""))

                        Using command As SqlCommand = sql
                            i = command.ExecuteNonQuery()
                            If i > 0 Then
                                transaction.Commit()
                            Else
                                transaction.Rollback()
                            End If
                        End Using

                    Catch ex As Exception
                        transaction.Rollback()
                        DGCodes.AGESaveLog("MDFe Cancelar", ex.Message, "Chave.: " & Chave & " - Protocolo.: " & protocolo)
                        MessageBox.Show(ex.Message, "MDFe Cancelar", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End Using

                Retorno = (i > 0)

                ' The event is logged only after the status update committed. The later reuse of i
                ' does not change the value already returned.
                If i > 0 Then
                    Dim Condicao As String = "PVendaNr=" & DBNumber(PVendaNr) & " And Serie=@Serie And MDFeNr=" & DBNumber(MDFeNr) & " And Protocolo='" & nProt & "' And Evento='" & CodEvento & "'"
                    Dim Comando2 As String = "If Not Exists(Select 1 From MDFeEventos Where " & Condicao & ")"
                    Comando2 += " Insert Into MDFeEventos (PVendaNr,Serie,MDFeNr,Protocolo,Evento,Lote,DhRecbto,CStatus,Texto) Values("
                    Comando2 += DBNumber(PVendaNr) & ",@Serie," & DBNumber(MDFeNr) & ",'" & nProt & "','" & CodEvento & "'," & idLote & ",'" & DTREvento.ToString("yyyyMMdd HH:mm") & "','" & cStat.ToString & "',@Texto)"
                    Dim sqlC As New SqlCommand
                    sqlC.CommandText = Comando2
                    sqlC.Connection = ETL.Global.SQLConnect
                    sqlC.Parameters.AddWithValue("@Serie", If(Serie, ""))
                    sqlC.Parameters.AddWithValue("@Texto", If(xMotivo, ""))
                    Using command As SqlCommand = sqlC
                        i = command.ExecuteNonQuery
                        If i = 0 Then
                            MessageBox.Show("Não foi possível Gravar Evento Cancelamento.", "MDFe Cancelar", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End Using
                End If

            Case Else

        End Select

        MessageBox.Show(cStat & " - " & xMotivo, "MDFe Cancelar", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Return Retorno
    End Function
    ''' <summary>
    ''' Sends a closing event for the given municipality and date, and on reply 135 sets the MDFe
    ''' row to Encerrado with the trip end date and municipality, then logs the event. The return is
    ''' set True as soon as 135 arrives, before the database work, so it does not depend on the
    ''' update. The event sequence is always 1.
    ''' </summary>
    Public Shared Function Encerrar(ByVal MDFE As ACBrLib.MDFe.ACBrMDFe, ByVal ChaveAcesso As String, ByVal Protocolo As String, ByVal DtEncerramento As String, ByVal UF As String, ByVal cMun As String,
                            ByVal PVendaNr As Double, ByVal MDFeSerie As String, ByVal MDFeNr As Double, ByVal CNPJ As String) As Boolean

        Dim idLote As Integer = Val(Contadores(PVendaNr, "MDFeLote", 0, 1, Nothing))                               'Número Lote Enviado
        Dim nseq As Integer = 1                                                                     'Numero Sequencial do Evento

        Dim Retorno As Boolean = False
        Dim CodEvento As Integer = Eventos.Encerramento

        MDFE.LimparListaEventos()

        cMun = cMun.Replace(".", "")
        ' Dots are removed first, so "35.03208" becomes "3503208" and cUF 35. A code shorter than
        ' two characters makes Substring throw before anything is sent.
        Dim cUF As Integer = cMun.Substring(0, 2)

        Dim eve As New EventoEncerramento With {
            .chMDFe = ChaveAcesso,
            .cMun = cMun,
            .CNPJ = CNPJ,
            .cOrgao = 35,
            .cUF = cUF,
            .dhEvento = DateTime.Now,
            .dtEnc = DtEncerramento,
            .nProt = Protocolo,
            .nSeqEvento = nseq}

        MDFE.CarregarEvento(eve)
        Dim eveTXT As String = eve.ToString
        If Not eveTXT.Contains("CNPJCPF") Then eveTXT = eveTXT.Replace("CNPJ", "CNPJCPF")

        MDFE.LimparListaEventos()
        MDFE.CarregarEventoINI(eveTXT)

        Dim resposta As New EventoResposta
        Try
            resposta = MDFE.EnviarEvento(idLote)
            Dim item As New EventoItemResposta
            item = resposta.Items(0)
            Dim cStat As Integer = item.CStat
            Dim xMotivo As String = item.XMotivo

            Select Case True
                Case cStat = 135
                    Retorno = True
                    Dim AvStatus As Integer = AGEMDFe.Retorno.Encerrado
                    Dim nProt As String = item.nProt
                    Dim DTREvento As DateTime = item.dhRegEvento
                    ' DtEncerramento is parsed with Convert.ToDateTime under the current culture,
                    ' so it must be a date string that culture accepts.
                    Dim Comando As String = "UPDate MDFe Set Status=" & AvStatus & ",UserAlt=" & DBNumber(EPC.UserNr) & ",Atualizado='" & Now.ToString("yyyyMMdd") & "',DTFimViagem='" & Convert.ToDateTime(DtEncerramento).ToString("yyyyMMdd") & "',cMunFimViagem=@cMun"
                    Comando += " Where PVendaNr=" & DBNumber(PVendaNr) & " And Serie=@Serie And MDFeNr=" & DBNumber(MDFeNr)

                    Dim i As Integer = 0

                    Using transaction As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
                        Try

                            Dim sql As New SqlCommand
                            sql.CommandText = Comando
                            sql.Connection = ETL.Global.SQLConnect
                            sql.Transaction = transaction
                            sql.Parameters.AddWithValue("@cMun", If(cMun, ""))
                            sql.Parameters.AddWithValue("@Serie", If(MDFeSerie, ""))

                            Using command As SqlCommand = sql
                                i = command.ExecuteNonQuery()
                                If i > 0 Then
                                    transaction.Commit()
                                Else
                                    transaction.Rollback()
                                End If
                            End Using

                        Catch ex As Exception
                            transaction.Rollback()
                            DGCodes.AGESaveLog("MDF-e Encerrar", ex.Message, "Chave: " & ChaveAcesso & " - Protocolo: " & Protocolo)
                            MessageBox.Show(ex.Message, "MDF-e Encerrar", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End Using

                    If i > 0 Then
                        Dim Condicao As String = "PVendaNr=" & DBNumber(PVendaNr) & " And Serie=@Serie And MDFeNr=" & DBNumber(MDFeNr) & " And Protocolo=@Protocolo And Evento='" & CodEvento & "'"
                        Dim Comando2 As String = "If Not Exists(Select 1 From MDFeEventos Where " & Condicao & ")"
                        Comando2 += " Insert Into MDFeEventos (PVendaNr,Serie,MDFeNr,Protocolo,Evento,Lote,DhRecbto,CStatus,Texto) Values("
                        Comando2 += DBNumber(PVendaNr) & ",@Serie," & DBNumber(MDFeNr) & ",@Protocolo,'" & CodEvento & "'," & idLote & ",'" & DTREvento.ToString("yyyyMMdd HH:mm") & "','" & cStat.ToString & "',@Texto)"
                        Dim sqlC As New SqlCommand
                        sqlC.CommandText = Comando2
                        sqlC.Connection = ETL.Global.SQLConnect
                        sqlC.Parameters.AddWithValue("@Serie", If(MDFeSerie, ""))
                        sqlC.Parameters.AddWithValue("@Protocolo", If(nProt, ""))
                        sqlC.Parameters.AddWithValue("@Texto", If(xMotivo, ""))
                        Using command As SqlCommand = sqlC
                            i = command.ExecuteNonQuery()
                            If i = 0 Then
                                MessageBox.Show("Não foi possível Gravar Evento Encerramento.", "MDF-e Encerrar", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                        End Using
                    End If

                Case Else

            End Select
            MessageBox.Show(cStat & " - " & xMotivo, "MDF-e Encerramento", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "MDF-e Encerramento", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Retorno
        End Try

        Return Retorno

    End Function
    ''' <summary>
    ''' Adds a message for Evento 2 under the given code only when none exists; an existing message
    ''' is not updated. Failures are logged with the SQL text and shown, and not rethrown.
    ''' </summary>
    Public Shared Sub VDTBSefazmsg(Codigo As String, Msg As String)
        Dim Condicao As String = "Evento=2 And Codigo=@Codigo"
        Dim Comando As String = "If Not Exists(Select 1 From SEFAZMSG Where " & Condicao & ")"
        Comando += " Insert SEFAZMSG (Evento,Codigo,Mensagem) Values(2,@Codigo,'" & Msg.Replace("'", "''") & "')"

        Try
            Dim sqlC As New SqlCommand
            sqlC.CommandText = Comando
            sqlC.Connection = ETL.Global.SQLConnect
            sqlC.Parameters.AddWithValue("@Codigo", If(Codigo, ""))
            Using command As SqlCommand = sqlC
                command.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            DGCodes.AGESaveLog("VDTBSefazmsg", ex.Message, Comando)
            MessageBox.Show(ex.Message, "Atualização Mensagem SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the service reports code 107; any other reply shows XMotivo and any
    ''' XObs and returns False. If the query throws, the result depends on WebConnection(True): a
    ''' reachable connection still returns True, and an unreachable one shows an error and returns
    ''' False.
    ''' </summary>
    Public Shared Function StatusServico(ACMDFe As ACBrMDFe) As Boolean
        Dim retorno As Boolean = False
        Try
            Dim StatSrv As StatusServicoResposta = ACMDFe.StatusServico
            If Not StatSrv.CStat = 107 Then
                Dim Verso As String = ""
                If Not StatSrv.XObs Is Nothing Then Verso = StatSrv.XObs
                MessageBox.Show(StatSrv.XMotivo & Chr(13) & Verso, "Status SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                retorno = True
            End If
        Catch ex As Exception
            If Not WebConnection(True) Then
                MessageBox.Show("Não foi possível validar a conexão com a internet e consultar status dos serviços da SEFAZ", "Status SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                retorno = True
            End If
        End Try
        Return retorno
    End Function
    ''' <summary>
    ''' Queries the manifest by access key and stores the status and protocol in the MDFe row. A
    ''' returned code not in NaoRejeitado is stored as 0 (Rejeitado). It returns the stored status,
    ''' or -1 when the query or the update fails.
    ''' </summary>
    Public Shared Function ConsultaChave(MDFE As ACBrLib.MDFe.ACBrMDFe, ChaveAcesso As String, PVendaNr As Double, MDFeSerie As String, MDFeNr As Double) As Integer
        Dim Retorno As Boolean = False

        Dim resp As New ConsultaMDFeResposta
        Dim Status As Integer
        Try
            resp = MDFE.Consultar(ChaveAcesso, False)
            Status = resp.CStat
            Dim nProtocolo As String = resp.NProt

            Dim Permitidos As String = NaoRejeitado()

            If Not Permitidos.Contains(Status.ToString) Then
                Status = 0
            End If

            ' Unlike the cancel and close updates, this timestamp keeps the time down to
            ' milliseconds.
            Dim Comando As String = "UPDate MDFe Set Status=" & (Status) & ",Protocolo=@Protocolo,UserAlt=" & DBNumber(EPC.UserNr) & ",Atualizado='" & Now.ToString("yyyyMMdd HH:mm:ss.fff") & "'"
            Comando += " Where PVendaNr=" & DBNumber(PVendaNr) & " And Serie=@Serie And MDFeNr=" & DBNumber(MDFeNr)

            Dim i As Integer = 0
            Using transaction As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
                Try
                    Dim sql As New SqlCommand
                    sql.CommandText = Comando
                    sql.Connection = ETL.Global.SQLConnect
                    sql.Transaction = transaction
                    sql.Parameters.AddWithValue("@Protocolo", If(nProtocolo, ""))
                    sql.Parameters.AddWithValue("@Serie", If(MDFeSerie, ""))

                    Using command As SqlCommand = sql
                        i = command.ExecuteNonQuery()
                        If i > 0 Then
                            transaction.Commit()
                        Else
                            transaction.Rollback()
                        End If
                    End Using

                Catch ex As Exception
                    transaction.Rollback()
                    DGCodes.AGESaveLog("MDFe Atualiza Status", ex.Message, "Chave: " & ChaveAcesso)
                    MessageBox.Show(ex.Message, "MDF-e Atualiza Status", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Status = -1
                End Try
            End Using

            ' Shows the raw reply code, not the possibly remapped value that was stored.
            MessageBox.Show("Status retornado pela SEFAZ: " & resp.CStat & " - " & resp.XMotivo, "MDF-e Consulta Status", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "MDF-e Consulta Status", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Status = -1
        End Try

        Return Status
    End Function
    ''' <summary>
    ''' Builds the comma list "100,101,132,105" that ConsultaChave tests with String.Contains.
    ''' </summary>
    Public Shared Function NaoRejeitado() As String
        Return Envio.Autorizado & "," & Retorno.Cancelado & "," & Retorno.Encerrado & "," & Envio.Processamento
    End Function
    ''' <summary>
    ''' Returns one row per distinct pair of unloading municipality name and code. The Key fields
    ''' give the anonymous type value equality, so rows with the same pair fall into one group.
    ''' </summary>
    Public Shared Function MDFEAgrupaMunicipios(ByVal dtPesquisa As DataTable) As DataTable
        Dim Agrupa = From row In dtPesquisa.AsEnumerable()
                     Group row By Name = New With {Key .xMunDescarga = row.Item("xMunDescarga"), Key .cMunDescarga = row.Item("cMunDescarga")} Into NameGroup = Group
                     Select New With {.xMunDescarga = Name.xMunDescarga, .cMunDescarga = Name.cMunDescarga}

        Dim dtRetorno As New DataTable
        dtRetorno.Columns.Add("xMunDescarga")
        dtRetorno.Columns.Add("cMunDescarga")

        Dim I As Integer = 0
        For Each par In Agrupa
            dtRetorno.Rows.Add()
            dtRetorno.Rows(I).Item("xMunDescarga") = par.xMunDescarga
            dtRetorno.Rows(I).Item("cMunDescarga") = par.cMunDescarga
            I += 1
        Next

        ' Only DefaultView is sorted. Rows keeps first-appearance order, which is what Doc
        ' iterates.
        dtRetorno.DefaultView.Sort = "xMunDescarga"

        Return dtRetorno
    End Function

End Class
