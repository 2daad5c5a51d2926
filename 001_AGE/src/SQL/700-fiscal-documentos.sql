-- Fiscal documents: invoicing of sales orders into NF-e (FATVendas), the NF-e management
-- (GestaoNF), voided number ranges (InutilizaSeqNFe), the NF-e addressed to the company (ConsultaDFe)
-- and the MDF-e; their events, counters, settings and stored queries. DocsEConfig (710) holds the
-- DF-e settings; its row is seeded there.

-- The events of the documents: authorization (000001), cancellation, CC-e, the manifests... each
-- with the authority's protocol and answer.
CREATE TABLE NFEventos (
    PVendaNr int NOT NULL,
    ComprovanteTP int NULL,
    ComprovanteSerie nvarchar(10) NULL,
    ComprovanteNr decimal(18, 0) NULL,
    ComprovanteProtocolo nvarchar(30) NULL,
    ComprovanteTEmissao int NULL,
    ComprovanteCStatus int NULL,
    Evento nvarchar(30) NULL,
    Lote nvarchar(20) NULL,
    Data date NULL,
    Hora int NULL,
    DhRecbto nvarchar(30) NULL,
    Texto nvarchar(max) NULL,
    XML nvarchar(max) NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO
CREATE INDEX IX_NFEventos_Documento ON NFEventos (PVendaNr, ComprovanteSerie, ComprovanteNr)
GO

-- Numbers of the NF-e (document 'nfe', serie 1) and of the lots sent to the authority (serie 0) of
-- the company of the first start.
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES
(1, 1, 'nfe', 1, N'Nota Fiscal Eletrônica', N'4'), (1, 0, 'NFELote', 1, N'Lote de NF-e', N'4')
GO

-- Invoicing (FATVendas): the document kinds, the company (with its certificate and the DF-e
-- environment), the orders not yet invoiced (InStatus: the statuses left out), their items with
-- the taxes of their CFOP rules, the default receivable accounts, the DANFE kinds, the company's
-- accounts the boletos are issued from (carteiras; conta, its columns mapped by ACBrBoleto.xml),
-- the installments of an order's boletos and the documents an order refers to (DevCompra/GetDocs).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'FATVendas', N'comprovantes', N'Documentos fiscais', N'Select CP.ComprovanteTP, CP.Comprovante Comprovantex, Case When CP.apelido = ''nfe'' Then 1 Else 0 End EhNFe,
 CP.apelido ContadorE, CP.apelido ContadorS, 0 Seriee, 0 Series, CP.TituloTP TituloTp
 From Comprovantes CP Where Exists (Select 1 From Contadores K Where K.Doc = CP.apelido) And CP.Comprovante Like Concat(IsNull(@Comprovantex, ''''), ''%'')
 Order By CP.ComprovanteTP', N'Comprovantex'),
(N'FATVendas', N'empresa', N'Empresa emitente', N'Select PV.PVendaNr, PV.PVenda, PV.PVenda xNome, PV.NomeCurto, Replace(Replace(Replace(PV.CNPJCPF, ''.'', ''''), ''/'', ''''), ''-'', '''') CNPJ, PV.CNPJCPF, PV.IERG, PV.IM,
 PV.NFePIN, PV.NFeCertificado, PV.NFeTCertificado, PV.CertDigital, PV.Logotipo LogoTipo, PV.BancoContaNr, PV.EmailDFe,
 Cast(IsNull((Select Max(Personalizacao) From Personal Where PersonalNr = 6400 And PVendaNr = 0), ''100'') As int) DIFALDestino,
 0 FatRomaneio, PV.RegraFinanceiraP RegraFinanceiraF, 0 dtDescontoNF, 0 ContadorNFe, N'''' CDMSGFiscal, N'''' MSGFiscal,
 PV.FSDBCIPI, PV.FSDBCICMS, PV.FSDBCPIS, PV.FSDBCCOFINS, PV.CRTRNr, RT.CRT, PV.ZF,
 IsNull(M.UF, '''') UFR, IsNull(M.Pais, '''') Paisr, U.UFIBGE cUFR, U.UFIBGE UFC, M.MunIBGE cMun, M.Municipio xMun, Concat(E.Logradouro, '' '', E.Endereco) xLgr,
 PV.Numeroc nro, PV.Complementoc xCpl, E.Bairro xBairro, Format(E.CEP, ''00000000'') CEP, DC.NFeAmbiente
 From PVenda PV Cross Join DocsEConfig DC Left Join Endereco E On E.CodLog = PV.CodLogc Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Left Join UFS U On U.Pais = M.Pais And U.UF = M.UF Left Join RegimeTributario RT On RT.CRTNr = PV.CRTRNr
 Where PV.PVendaNr = @PVendaNr And PV.PVendaNr In (Select PVendaNr From UsuarioPVenda Where UsuarioNr = @UsuarioNr)', N'PVendaNr,UsuarioNr'),
(N'FATVendas', N'empresas', N'Empresas do usuário', N'Select PV.PVendaNr, PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr = PV.PVendaNr
 Where UP.UsuarioNr = @UsuarioNr Order By PV.PVendaNr', N'UsuarioNr'),
(N'FATVendas', N'pedidos', N'Pedidos a faturar da empresa', N'Select PV.Serie, PV.PedidoNr, C.Colaborador Cliente, PV.EmitidoEm Emissao, PV.VFiscal Valor
 From PedidoVenda PV Inner Join Colaborador C On C.ColaboradorNr = PV.ColaboradorNr
 Where PV.PVendaNr = @PVendaNr And PV.MovimentoNr In (1, 2) And PV.ComprovanteNr Is Null And IsNull(PV.Romaneio, 0) = 0
   And CharIndex(Format(IsNull(PV.ComprovanteStatus, -1), ''000''), @InStatus) = 0 Order By PV.Serie, PV.PedidoNr', N'PVendaNr,InStatus'),
(N'FATVendas', N'pedido', N'Pedido a faturar com cliente, entrega, transporte e plano de pagamento', N'Select PV.Serie, PV.PedidoNr, PV.PVendaNr, PV.MovimentoNr, IsNull(PV.FinalidadeNr, 1) FinalidadeNr, PV.OperacaoNr, PV.UsoNr,
 PV.ColaboradorNr, C.Colaborador, IsNull(C.NomeCurto, C.Colaborador) NomeCurto, Replace(Replace(Replace(C.CNPJCPF, ''.'', ''''), ''/'', ''''), ''-'', '''') DCNPJCPF,
 C.IERG, C.Emails EMails, Cast(C.ContribuinteICMS As int) Contribuinte, C.STProtocolo, 0 Suspenso, 0 UsaPrecoCusto, 0 EPedidoCliente,
 IsNull(M.UF, '''') UFA, IsNull(M.Pais, '''') Pais, C.CRTNr CRTANr, EP.CRTRNr, Case When IsNull(C.ZFMALC, '''') = '''' Then 0 Else 1 End ZF,
 RU.UFIBGE cUFR, R.MunIBGE cMunFG, Case When IsNull(M.Pais, '''') <> IsNull(R.Pais, '''') Then 3 When IsNull(M.UF, '''') = IsNull(R.UF, '''') Then 1 Else 2 End Destino,
 Case When C.ContribuinteICMS = 1 Then 0 Else 1 End indFinal,
 Concat(E.Logradouro, '' '', E.Endereco) DxLgr, C.Numeroc Dnro, C.Complementoc DxCpl, E.Bairro DxBairro, M.MunIBGE DcMun, M.Municipio DxMun, Format(E.CEP, ''00000000'') DCEP, C.Fone Dfone,
 IsNull(C.CodLogc, 0) CodLogc, IsNull(C.Numeroc, '''') Numeroc, IsNull(PV.eCodLog, IsNull(C.CodLogc, 0)) ECodLog, IsNull(PV.ENumero, IsNull(C.Numeroc, '''')) ENumero, PV.EComplemento,
 Concat(EE.Logradouro, '' '', EE.Endereco) ExLgr, EE.Bairro ExBairro, EM.MunIBGE EcMun, EM.Municipio ExMun, EM.UF EUF, Format(EE.CEP, ''00000000'') ECEP,
 PV.rCodLog RCodLog, PV.RNumero, PV.RComplemento, Concat(RE.Logradouro, '' '', RE.Endereco) RxLgr, RE.Bairro RxBairro, RM.MunIBGE RcMun, RM.Municipio RxMun, RM.UF RUF, Format(RE.CEP, ''00000000'') RCEP,
 PV.DTPrimeira, PV.Plano, PP.Ocorrencias, PP.Qtde, PP.Unidade, PP.ParcelaP, PP.UnidadePP, PP.Juros, PP.Rateio, PP.FDS, PV.FormaPagtoNr, FP.FormaPagto,
 Case When FP.FormaPagto Like ''Boleto%'' Then ''15'' When FP.FormaPagto Like ''Dinheiro%'' Then ''01'' When FP.FormaPagto Like ''Pix%'' Then ''17'' Else ''99'' End tPag,
 Cast(IsNull(PV.VLEntrada, 0) As decimal(18, 2)) VLEntrada, PV.ColaboradorNr PagadorNr, PV.CDCNr, PV.ProjetoNr, Cast(0 As decimal(18, 2)) TributoRetido,
 PV.Transporte, PV.TransportadoraNr, TR.Colaborador Transportadora, IsNull(Replace(Replace(Replace(TR.CNPJCPF, ''.'', ''''), ''/'', ''''), ''-'', ''''), '''') TRCNPJCPF,
 TR.IERG TRIE, Concat(TE.Logradouro, '' '', TE.Endereco, '' '', TR.Numeroc) TRxEnder, TM.Municipio TRxMun, TM.UF TRUF, PV.ChapaVeiculo, VE.UF UFChapa,
 PV.Frete, PV.Seguro, PV.Acrescimos, Cast(0 As decimal(18, 2)) Abatimento, PV.PesoLiquido, PV.PesoBruto, PV.Volume, PV.Especie, PV.Marca, PV.PedidoCliente, PV.CPFiscal, N'''' MSGFiscal,
 PV.VMercadoria, PV.VFiscal, PV.VIPI, PV.BCICMS, PV.VICMS, PV.BCICMSST, PV.VICMSST, PV.VFCP, PV.VFCPST, PV.VPIS, PV.VCOFINS, Cast(0 As decimal(18, 2)) VRetPIS, Cast(0 As decimal(18, 2)) VRetCOFINS,
 Cast(0 As decimal(18, 2)) VOriginal, Cast(0 As decimal(18, 2)) tDesconto, Cast(0 As decimal(18, 2)) VIBPTAX, Cast(0 As decimal(18, 2)) VDIFALDestino, Cast(0 As decimal(18, 2)) VDIFALOrigem,
 Cast(0 As decimal(18, 2)) ValorNF, Cast(0 As decimal(18, 2)) vFinanceiro, Cast(0 As decimal(18, 2)) VLBase,
 Cast(0 As decimal(9, 2)) icmscred, Cast(0 As decimal(9, 2)) ipicred, Cast(0 As decimal(9, 2)) piscred, Cast(0 As decimal(9, 2)) cofinscred,
 Cast(0 As decimal(18, 2)) vicmscred, Cast(0 As decimal(18, 2)) vipicred, Cast(0 As decimal(18, 2)) vpiscred, Cast(0 As decimal(18, 2)) vcofinscred,
 0 RetPIS, Cast(0 As decimal(9, 2)) ARetPIS, 0 RetCOFINS, Cast(0 As decimal(9, 2)) ARetCOFINS, PV.DIFALDestino,
 IsNull(PV.CDPerfil, 0) CDPerfil, Cast(Null As int) CTTransacaoNr, Cast(Null As int) CTJuroMultaNr, Cast(Null As int) CTDescontoNr, Cast(Null As int) CTTaxaNr,
 IsNull(PV.GeraFatura, 0) GeraFatura, IsNull(PV.FATLinha, 0) FATLinha, 0 ProdLoteNFe, 0 CPDanfe, IsNull(PV.DestNatOP, 0) DestNatOP, IsNull(PV.NatOp, OP.Operacao) NatOp,
 IsNull(CL.ControlaCredito, 0) ControlaCredito, Cast(IsNull(CL.LimiteCredito, 0) As decimal(18, 2)) LimiteCredito, IsNull(PV.LiberadoRegras, 0) LiberadoRegras,
 (Select Count(*) From RCTitulos RT Inner Join Receber RC On RC.ReceberNr = RT.ReceberNr Where RC.ColaboradorNr = PV.ColaboradorNr And RC.Cancelado = 0
   And RT.RecebidoEm Is Null And RT.Vencimento < Cast(GetDate() As date)) TitulosAtrasados,
 (Select Count(*) From PedidoDocRef DR Where DR.PVendaNr = PV.PVendaNr And DR.Serie = PV.Serie And DR.PedidoNr = PV.PedidoNr And DR.MovimentoNr = PV.MovimentoNr) qDocRef,
 Right(Concat(''0000000'', Cast(Cast(PV.PedidoNr * 100 As bigint) % 100000000 As varchar(20))), 8) cNF,
 IsNull(PV.ComprovanteStatus, -1) ComprovanteStatus, N'''' ComprovanteStatusx, PV.ComprovanteTP, CP.Comprovante, PV.ComprovanteSerie, PV.ComprovanteNr, PV.ComprovanteChave,
 PV.ComprovanteDT, PV.ComprovanteHEmissao, PV.ComprovanteSaida, PV.ComprovanteHSaida, PV.ComprovanteProtocolo, PV.ComprovanteRecibo, PV.ComprovanteTEmissao, PV.MsgStatus,
 PV.NFESerie, PV.NFENr, PV.NFEMotivo NFeMotivo, PV.SerieRomaneio, PV.Romaneio, N'''' NFeReplicate, Cast(0 As bit) Alerta,
 PV.UserAlt, PV.Atualizado, PV.UserFat, PV.FaturadoEm, PV.XMLInBD
 From PedidoVenda PV
 Inner Join Colaborador C On C.ColaboradorNr = PV.ColaboradorNr
 Left Join Cliente CL On CL.ColaboradorNr = PV.ColaboradorNr
 Left Join Endereco E On E.CodLog = C.CodLogc Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Left Join PVenda EP On EP.PVendaNr = PV.PVendaNr Left Join Endereco ER On ER.CodLog = EP.CodLogc Left Join Municipio R On R.MunicipioNr = ER.MunicipioNr
 Left Join UFS RU On RU.Pais = R.Pais And RU.UF = R.UF
 Left Join Endereco EE On EE.CodLog = IsNull(PV.eCodLog, C.CodLogc) Left Join Municipio EM On EM.MunicipioNr = EE.MunicipioNr
 Left Join Endereco RE On RE.CodLog = PV.rCodLog Left Join Municipio RM On RM.MunicipioNr = RE.MunicipioNr
 Left Join Colaborador TR On TR.ColaboradorNr = PV.TransportadoraNr Left Join Endereco TE On TE.CodLog = TR.CodLogc Left Join Municipio TM On TM.MunicipioNr = TE.MunicipioNr
 Left Join Veiculos VE On VE.ColaboradorNr = PV.TransportadoraNr And VE.ChapaVeiculo = PV.ChapaVeiculo
 Left Join PlanoPagto PP On PP.Plano = PV.Plano Left Join FormaPagto FP On FP.FormaPagtoNr = PV.FormaPagtoNr
 Left Join OperacaoCVP OP On OP.MovimentoNr = PV.MovimentoNr And OP.OperacaoNr = PV.OperacaoNr
 Left Join Comprovantes CP On CP.ComprovanteTP = PV.ComprovanteTP
 Where PV.Serie = @Serie And PV.PedidoNr = @PedidoNr And PV.PVendaNr = @PVendaNr And PV.MovimentoNr In (1, 2)
   And PV.PVendaNr In (Select PVendaNr From UsuarioPVenda Where UsuarioNr = @UsuarioNr)
   And CharIndex(Format(IsNull(PV.ComprovanteStatus, -1), ''000''), @InStatus) = 0 and not isnull(PV.Romaneio,0)>0', N'Serie,PedidoNr,PVendaNr,UsuarioNr,InStatus'),
(N'FATVendas', N'itens', N'Itens do pedido com os tributos da regra de CFOP', N'Select IT.Serie, IT.PedidoNr, IT.Item, PD.ProdutoNr, PD.Codigo, PD.CodigoBarra, N'''' CodigoE, IsNull(IT.ITProduto, PD.Produto) Produto, IsNull(IT.ITProduto, PD.Produto) ITProduto,
 IsNull(PD.UNCom, PD.UReduzida) UNCom, PD.UReduzida, IsNull(PD.LinhaNr, 0) LinhaNrx, LN.Linha, PD.CEST, PD.Marca, Cast(Null As nvarchar(60)) Especie, Cast(Null As nvarchar(max)) MSGFiscal,
 1 HNFe, IsNull(PD.ControlaValidade, 0) ControlaValidade, 0 Rastro, N'''' CNPJFab, IC.cBenef, Cast(Null As nvarchar(20)) cProdANVISA, 0 SuspenderFat,
 IT.Embalagem, Cast(IsNull(IT.EmbFator, 1) As decimal(18, 6)) FatorEmb, Cast(IT.QtdeEmb As decimal(18, 3)) QtdeEmb, Cast(IT.Qtde As decimal(18, 3)) Qtde,
 Cast(IT.PrecoVenda As decimal(18, 4)) PrecoVenda, Cast(IT.PrecoVendido As decimal(18, 4)) PrecoVendido, Cast(IsNull(PE.PrecoCusto, 0) As decimal(18, 4)) PrecoCusto, Cast(0 As decimal(18, 4)) PrecoFinal,
 Cast(IT.ADesconto As decimal(9, 2)) ADesconto, Cast(IT.ADescontoNC As decimal(9, 2)) ADescontoNC, Cast(0 As decimal(18, 4)) VDesconto, Cast(0 As decimal(18, 4)) VDescontoNC, Cast(0 As decimal(18, 2)) tDesconto,
 Cast(IsNull(IT.Comissao, 0) As decimal(9, 2)) Comissao, Cast(IsNull(IT.Comissaog, 0) As decimal(9, 2)) Comissaog, Cast(IsNull(IT.Comissaop, 0) As decimal(9, 2)) Comissaop,
 IsNull(IT.IndTot, 1) IndTot, PD.Origem OrigemNr, IsNull(PE.Fabricadopor, 0) FabricadoPor, @UFA UFA,
 OP.OperacaoNr, OP.Operacao, US.UsoNr, US.Uso, CF.CFOP, Cast(NullIf(Concat(CF.Grupo, CF.Codigo), '''') As int) CDCFOP, CF.CSTICMS, CF.CSTIPI, CF.CSTPIS, CF.CSTCOFINS,
 IsNull(CF.DTICMS, 0) DTICMS, IsNull(CF.DTIPI, 0) DTIPI, IsNull(CF.DTST, 0) DTST, IsNull(CF.DTPIS, 0) DTPIS, IsNull(CF.DTCOFINS, 0) DTCOFINS, IsNull(CF.DTFCP, 0) DTFCP, IsNull(CF.DIFALTem, 0) DTDifal,
 IsNull(CF.ICMSIPI, 0) ICMSIPI, Cast(IsNull(CF.APIS, 0) As decimal(9, 4)) APIS, Cast(IsNull(CF.ACOFINS, 0) As decimal(9, 4)) ACOFINS,
 PD.IPICodigo, IsNull(PD.TPAIPI, IsNull(TX.TPAIPI, ''%'')) TPAIPI, Cast(IsNull(PD.IPI, IsNull(TX.AIPI, 0)) As decimal(9, 4)) AIPI,
 Case When A.ContribuinteICMS = 1 Then IU.AICMSC Else IsNull(IU.AICMSN, IU.AICMSC) End AICMS, Cast(IsNull(IU.AICMSC, 0) As decimal(9, 2)) AICMSIntere,
 IR.AICMSC AICMSRInterna, Cast(IsNull(IA.AICMSC, 0) As decimal(9, 2)) AICMSAInterna,
 Cast(IsNull(IC.MVA, 0) As decimal(9, 4)) MVA, Cast(IsNull(IC.RB, 0) As decimal(9, 4)) RB, IsNull(CF.BRIPI, 0) BRIPI, IsNull(CF.BRICMS, 0) BRICMS, IsNull(CF.BRST, 0) BRST, IsNull(CF.BRPIS, 0) BRPIS, IsNull(CF.BRCOFINS, 0) BRCOFINS,
 IsNull(CF.ICMSBCPIS, 0) ICMSBCPIS, IsNull(CF.PISIPI, 0) PISIPI, IsNull(CF.STBCPIS, 0) STBCPIS, IsNull(CF.ICMSBCCOFINS, 0) ICMSBCCOFINS, IsNull(CF.COFINSIPI, 0) COFINSIPI, IsNull(CF.STBCCOFINS, 0) STBCCOFINS,
 Cast(PE.STAntecipada As int) STAntecipada, IsNull(IC.Isento, 0) ICMSIsento,
 IsNull(CF.DTIBPTAX, 0) DTIBPTAX, Cast(IsNull(TX.IBPTAX, 0) As decimal(9, 4)) IBPTAX, Cast(IsNull(IC.FCP, 0) As decimal(9, 4)) FCP, Cast(IsNull(IC.FCPST, 0) As decimal(9, 4)) FCPST,
 Cast(IsNull(CF.IPICRED, 0) As decimal(9, 4)) IPICRED, Cast(IsNull(CF.ICMSCRED, IsNull(IC.ICMSCRED, 0)) As decimal(9, 4)) ICMSCRED, Cast(IsNull(CF.PISCRED, 0) As decimal(9, 4)) PISCRED, Cast(IsNull(CF.COFINSCRED, 0) As decimal(9, 4)) COFINSCRED,
 Cast(IsNull(PD.ConteudoE, 1) As decimal(18, 6)) Conteudoe, Cast(IsNull(NullIf(PD.FatorUNTrib, 0), 1) As decimal(18, 6)) FatorUNTrib, 0 dtUnTrib, Cast(0 As decimal(18, 4)) vUnTrib,
 Cast(IsNull(PD.PesoLiquido, 0) As decimal(18, 4)) PesoLiquido, Cast(IsNull(PD.PesoBruto, 0) As decimal(18, 4)) PesoBruto, Cast(0 As decimal(18, 4)) GPesoLiquido, Cast(0 As decimal(18, 4)) GPesoBruto,
 Cast(0 As decimal(18, 2)) VOriginal, Cast(0 As decimal(18, 2)) VMercadoria, Cast(0 As decimal(18, 2)) BCIPI, Cast(0 As decimal(18, 2)) VIPI,
 Cast(0 As decimal(18, 2)) BCICMS, Cast(0 As decimal(18, 2)) VICMS, Cast(0 As decimal(18, 2)) BCICMSST, Cast(0 As decimal(18, 2)) VICMSST,
 Cast(0 As decimal(18, 2)) BCPIS, Cast(0 As decimal(18, 2)) VPIS, Cast(0 As decimal(18, 2)) VRetPIS, Cast(0 As decimal(18, 2)) BCCOFINS, Cast(0 As decimal(18, 2)) VCOFINS, Cast(0 As decimal(18, 2)) VRetCOFINS,
 Cast(0 As decimal(9, 2)) DIFALDestino, Cast(0 As decimal(9, 2)) DIFALOrigem, Cast(0 As decimal(18, 2)) VIBPTAX, Cast(0 As decimal(18, 2)) VDIFALDESTINO, Cast(0 As decimal(18, 2)) VDIFALORIGEM,
 Cast(0 As decimal(18, 2)) VFCP, Cast(0 As decimal(18, 2)) VFCPST, Cast(0 As decimal(18, 2)) VIPICRED, Cast(0 As decimal(18, 2)) VICMSCRED, Cast(0 As decimal(18, 2)) VPISCRED, Cast(0 As decimal(18, 2)) VCOFINSCRED,
 Cast(IsNull(IT.vfFrete, 0) As decimal(18, 2)) vfFrete, Cast(IsNull(IT.vfSeguro, 0) As decimal(18, 2)) vfSeguro, Cast(IsNull(IT.vfAcrescimos, 0) As decimal(18, 2)) vfAcrescimos,
 IT.LocalNr, IT.PedidoCliente, IT.nItemPed, IT.cAgreg
 From PedidoVItem IT Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr
 Inner Join ProdutoEmpresa PE On PE.ProdutoNr = PD.ProdutoNr And PE.PVendaNr = @PVendaNr
 Inner Join (Select ColaboradorNr, Cast(ContribuinteICMS As int) ContribuinteICMS, CRTNr CRTANr From Colaborador) A On A.ColaboradorNr = @ColaboradorNr
 Left Join Linha LN On LN.LinhaNr = PD.LinhaNr
 Left Join TIPI TX On TX.IPICodigo = PD.IPICodigo
 Left Join ICMSUF IU On IU.UFR = @UFR And IU.UFA = @UFA
 Left Join ICMSUF IR On IR.UFR = @UFR And IR.UFA = @UFR
 Left Join ICMSUF IA On IA.UFR = @UFA And IA.UFA = @UFA
 Left Join OperacaoCVP OP On OP.MovimentoNr = @MovimentoNr And OP.OperacaoNr = IT.OperacaoNr
 Left Join CFOPUso US On US.UsoNr = IT.UsoNr
 Left Join ICMSIncentivos IC On IC.CRTNr = @CRTRNr And IC.UFR = @UFR And IC.IPICodigo = PD.IPICodigo And IC.UFA = @UFA
 Outer Apply (Select Top 1 R.CFOP, R.Grupo, R.Codigo, R.CSTICMS, R.CSTIPI, R.CSTPIS, R.CSTCOFINS, R.DTICMS, R.DTIPI, R.DTST, R.DTPIS, R.DTCOFINS, R.DTFCP, R.DIFALTem, R.ICMSIPI, R.APIS, R.ACOFINS,
   R.BRIPI, R.BRICMS, R.BRST, R.BRPIS, R.BRCOFINS, R.ICMSBCPIS, R.PISIPI, R.STBCPIS, R.ICMSBCCOFINS, R.COFINSIPI, R.STBCCOFINS, R.DTIBPTAX, R.IPICRED, R.ICMSCRED, R.PISCRED, R.COFINSCRED From CFOP R
   Where R.MovimentoNr = @MovimentoNr And R.OperacaoNr In (OP.OperacaoNr, -1) And R.UsoNr In (US.UsoNr, -1) And R.DestinoNr = @Destino
     And R.CRTRNr In (@CRTRNr, -1) And R.CRTANr In (A.CRTANr, -1) And R.FabricadoPor In (IsNull(PE.Fabricadopor, 0), -1)
     And R.STAntecipada In (Cast(PE.STAntecipada As int), -1) And R.RST In (Case When IsNull(IC.MVA, 0) > 0 Then 1 Else 0 End, -1)
     And R.BRICMS In (Case When IsNull(IC.RB, 0) > 0 Then 1 Else 0 End, -1) And R.ICMSIsento In (IsNull(IC.Isento, 0), -1)
   Order By R.OperacaoNr Desc, R.UsoNr Desc, R.CRTRNr Desc, R.CRTANr Desc, R.FabricadoPor Desc, R.STAntecipada Desc, R.RST Desc, R.BRICMS Desc, R.ICMSIsento Desc) CF
 Where IT.Serie = @Serie And IT.PedidoNr = @PedidoNr Order By IT.Item', N'Serie,PedidoNr,PVendaNr,ColaboradorNr,UFR,UFA,CRTRNr,MovimentoNr,Destino'),
(N'FATVendas', N'perfil', N'Contas padrão dos títulos a receber', N'Select CTTransacaoNr, CTJuroMultaNr, CTDescontoNr, CTTaxaNr From ContasPadrao Where MovimentoNr = @MovimentoNr', N'MovimentoNr'),
(N'FATVendas', N'transportadora', N'Transportadora', N'Select ColaboradorNr TransportadoraNr, Colaborador Transportadora From Colaborador Where ColaboradorNr = @TransportadoraNr', N'TransportadoraNr'),
(N'FATVendas', N'veiculo', N'Veículo da transportadora', N'Select ChapaVeiculo, UF UFChapa From Veiculos Where ColaboradorNr = @TransportadoraNr And ChapaVeiculo = @ChapaVeiculo', N'TransportadoraNr,ChapaVeiculo'),
(N'FATVendas', N'romaneio', N'Romaneio da empresa', N'Select Top 1 SerieRomaneio Serier, Romaneio From PedidoVenda Where PVendaNr = @PVendaNr And SerieRomaneio = @Serier And Romaneio = @Romaneio', N'PVendaNr,Serier,Romaneio'),
(N'FATVendas', N'etiquetas', N'Etiquetas', N'Select EtiquetaNr, Etiqueta, N''FATVendas;etqpedido'' Query From Etiqueta Order By Etiqueta', N'PVendaNr'),
(N'FATVendas', N'etqpedido', N'Etiquetas dos itens do pedido (os valores entram no texto da consulta)', N'Select PD.Produto, PD.Codigo, IsNull(PD.CodigoBarra, PD.Codigo) CodigoBarra, E.Contador + Row_Number() Over (Order By IT.Item) Contador
 From PedidoVItem IT Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr Inner Join Etiqueta E On E.EtiquetaNr = @EtiquetaNr
 Where IT.Serie = @Serie And IT.PedidoNr = Cast(Replace(''@PedidoNr'', '','', ''.'') As decimal(12, 2))', N'Serie,PedidoNr'),
(N'FATVendas', N'danfes', N'Modelos de DANFE', N'Select 0 ImpressaoDANFE, N''Retrato'' DANFE Union All Select 1, N''Paisagem''', N'PVendaNr'),
(N'FATVendas', N'carteiras', N'Contas da empresa que emitem os boletos', N'Select BC.BancoContaNr CarteiraNr, BC.BancoNr BancoNrb, BC.ContaBancaria ContaBancariab From BancoConta BC
 Where BC.PVendaNr = @PVendaNr And (@CarteiraNr Is Null Or BC.BancoContaNr = @CarteiraNr) Order By BC.BancoNr, BC.ContaBancaria', N'PVendaNr,CarteiraNr'),
(N'FATVendas', N'conta', N'Conta dos boletos e seus dados de cobrança', N'Select BC.BancoContaNr BancoContaNrb, IsNull(BC.BOFormaPagtoNr,-1) BOFormaPagtoNr, Right(Concat(''000'', BC.BancoNr),3) [Banco.Numero], BC.ContaBancaria [Conta.Conta], BC.Cedente [Cedente.Nome], BC.CNPJCedente [Cedente.CNPJCPF], BC.AgenciaNr [Cedente.Agencia], BC.AgenciaDV [Cedente.AgenciaDigito], BC.ContaBancaria [Cedente.Conta], BC.ContaDV [Cedente.ContaDigito], IsNull(BC.CodigoCedente, Concat(BC.AgenciaNr, BC.ContaBancaria)) [Cedente.CodigoCedente], BC.Convenio [Cedente.Convenio], BC.Carteira [Cedente.Carteira]
 From BancoConta BC Where BC.BancoContaNr = @CarteiraNr', N'CarteiraNr'),
(N'FATVendas', N'boleto', N'Parcelas e pagador dos boletos de um pedido (o código de segurança é o da mensagem da nota)', N'Select RT.ReceberNr, RT.Parcela, R.PVendaNr, IsNull(BC.BancoNr,0) BancoNr, IsNull(RT.NossoNum,0) NossoNumero, IsNull(RT.Complemento, N''Não receber após 30 dias do vencimento.'') Mensagem, (Cast(PV.ComprovanteNr As bigint) * PV.ColaboradorNr) % 99999999 + 65716931 nCodigoSeg, Concat(T.TituloAP, '' '', RT.TituloNr) [Titulo.NumeroDocumento], RT.Emissao [Titulo.DataDocumento], RT.Vencimento [Titulo.Vencimento], RT.Valor+IsNull(RT.OutrosAcrescimos,0)-IsNull(RT.Abatimento,0) [Titulo.ValorDocumento], Round(RT.Valor*IsNull(RT.JuroDia,0)/100,2) [Titulo.ValorMoraJuros], N''Pagável em qualquer banco até o vencimento'' [Titulo.LocalPagamento], C.Colaborador [Sacado.Nome], C.CNPJCPF [Sacado.CNPJCPF], C.EMailC [Sacado.Email], C.Numeroc [Sacado.Numero]
 From PedidoVenda PV Inner Join Receber R On R.PedidoSerie = PV.Serie And R.PedidoNr = PV.PedidoNr Inner Join RCTitulos RT On RT.ReceberNr = R.ReceberNr Left Join BancoConta BC On BC.BancoContaNr = RT.BancoContaNr
 Left Join Titulos T On T.TituloTP = RT.TituloTP Left Join Colaborador C On C.ColaboradorNr = R.ColaboradorNr
 Where PV.Serie = @Serie And PV.PedidoNr = @PedidoNr Order By RT.ReceberNr, RT.Parcela', N'Serie,PedidoNr'),
(N'DevCompra', N'GetDocs', N'Documentos referenciados do pedido', N'Select DocChave refNFe, DocModelo mod, DocSerie serie, DocNumero nNF From PedidoDocRef
 Where PVendaNr = @PVendaNr And Serie = @Serie And PedidoNr = @PedidoNr And MovimentoNr = @MovimentoNr Order By DocumentoNr', N'PVendaNr,Serie,PedidoNr,MovimentoNr')
GO

-- NF-e management (GestaoNF): the movements, the collaborators, the history and the printable
-- events of a document, the order of an invoice without receivables (getPedido, its Where is
-- appended) and the searches. A search's number is the sum of the qnumber of the filled filters
-- (company 1, collaborator 2, operations 4, uses 8, statuses 16; the codes of the checked lists
-- come as "001,002"); each names the model row NF, whose :Wherex: it fills; the movement and the
-- period are in the model.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'GestaoNF', N'movimentos', N'Movimentos', N'Select Descricao ES, Cast(Codigo As int) MovimentoNr From TableList Where Nome = ''movimentos'' And Codigo In (''1'', ''2'') And Descricao Like Concat(IsNull(@ES, ''''), ''%'') Order By Codigo', N'ES'),
(N'GestaoNF', N'colaborador', N'Colaborador', N'Select Colaborador From Colaborador Where ColaboradorNr = @ColaboradorNr', N'ColaboradorNr'),
(N'GestaoNF', N'colaboradores', N'Colaboradores pelo nome', N'Select ColaboradorNr, Colaborador From Colaborador Where Colaborador Like @Colaborador Order By Colaborador', N'Colaborador'),
(N'GestaoNF', N'historico', N'Eventos do documento', N'Select Evento, Data, Hora, ComprovanteProtocolo, ComprovanteCStatus, Texto From NFEventos
 Where PVendaNr = @PVendaNr And ComprovanteSerie = @ComprovanteSerie And ComprovanteNr = @ComprovanteNr Order By Cadastrado', N'PVendaNr,ComprovanteSerie,ComprovanteNr'),
(N'GestaoNF', N'evento', N'Evento do documento para impressão', N'Select Top 1 XML From NFEventos
 Where PVendaNr = @PVendaNr And ComprovanteTP = @ComprovanteTP And ComprovanteSerie = @ComprovanteSerie And ComprovanteNr = @ComprovanteNr
   And Evento In (Cast(@Evento As nvarchar(10)), Case @Evento When 110110 Then ''teCCe'' When 110111 Then ''teCancelamento'' End) Order By Cadastrado Desc', N'PVendaNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr,Evento'),
(N'GestaoNF', N'getPedido', N'Pedido faturado para os títulos a receber', N'Select PV.Serie, PV.PedidoNr, PV.PVendaNr, PV.ColaboradorNr, PV.ColaboradorNr PagadorNr, IsNull(C.NomeCurto, C.Colaborador) NomeCurto,
 PV.ComprovanteTP, PV.ComprovanteSerie, PV.ComprovanteNr, PV.ComprovanteDT, PV.VFiscal vFinanceiro, PV.VMercadoria, Cast(IsNull(PV.VLEntrada, 0) As decimal(18, 2)) VLEntrada,
 PV.Plano, PV.DTPrimeira, PV.FormaPagtoNr, PV.CDCNr, PV.ProjetoNr, PP.Ocorrencias, PP.Qtde, PP.Unidade, PP.ParcelaP, PP.UnidadePP, PP.Juros, PP.Rateio, PP.FDS,
 CP.TituloTP, EP.BancoContaNr
 From PedidoVenda PV Inner Join Colaborador C On C.ColaboradorNr = PV.ColaboradorNr Inner Join PVenda EP On EP.PVendaNr = PV.PVendaNr
 Left Join PlanoPagto PP On PP.Plano = PV.Plano Left Join Comprovantes CP On CP.ComprovanteTP = PV.ComprovanteTP', N''),
(N'GestaoNF', N'NF', N'Documentos fiscais de venda (modelo)', N'Select PV.PVendaNr, PV.Serie, PV.PedidoNr, PV.MovimentoNr, PV.ComprovanteTP, CP.apelido Apelido, Case When CP.apelido = ''nfe'' Then 1 Else 0 End EhNFe,
 PV.ComprovanteSerie, PV.ComprovanteNr, PV.ComprovanteDT, PV.ComprovanteHEmissao, PV.ComprovanteChave, PV.ComprovanteProtocolo, PV.ComprovanteRecibo, PV.ComprovanteStatus,
 Case PV.ComprovanteStatus When 100 Then N''Faturado'' When 150 Then N''Faturado Fora Prazo'' When 101 Then N''Cancelado'' When 151 Then N''Cancelado Fora Prazo''
   When 110 Then N''Denegado'' When 105 Then N''Em Processamento'' When 1 Then N''Faturamento Pendente'' When 0 Then N''Rejeitado'' Else N'''' End Situacao,
 PV.ColaboradorNr, C.Colaborador, C.Emails EMails, OP.Operacao, PV.VFiscal ValorNF, IsNull(PV.GeraFatura, 0) GeraFatura, IsNull(PV.GeraEstoque, 0) GeraEstoque,
 IsNull(PV.XMLInBD, 0) XMLInBD, IsNull(PV.NatOp, OP.Operacao) NatOp, PV.NFEChave, PV.Romaneio, PV.SerieRomaneio, PV.MDFeNr MDFENr, PV.DTEmbarque, PV.OEmbarque,
 0 ContratoNr, 0 ContratoSerie, 0 OcorrenciaNr, 0 PagarNr, 0 Pago,
 (Select Max(Cast(E.Lote As int)) From NFEventos E Where E.PVendaNr = PV.PVendaNr And E.ComprovanteSerie = PV.ComprovanteSerie And E.ComprovanteNr = PV.ComprovanteNr And E.Evento = ''teCCe'') CCe,
 (Select Max(R.ComprovanteNr) From PedidoVenda R Where R.PVendaNr = PV.PVendaNr And R.MovimentoNr = 2 And R.NFEChave = PV.ComprovanteChave And IsNull(R.ComprovanteStatus, -1) In (100, 150)) RComprovanteNr
 From PedidoVenda PV Inner Join Colaborador C On C.ColaboradorNr = PV.ColaboradorNr
 Left Join Comprovantes CP On CP.ComprovanteTP = PV.ComprovanteTP
 Left Join OperacaoCVP OP On OP.MovimentoNr = PV.MovimentoNr And OP.OperacaoNr = PV.OperacaoNr
 Where PV.ComprovanteNr Is Not Null And PV.MovimentoNr = @MovimentoNr And PV.PVendaNr In (Select PVendaNr From UsuarioPVenda Where UsuarioNr = @UsuarioNr)
   And (@EmissaoDe Is Null Or PV.ComprovanteDT >= @EmissaoDe) And (@EmissaoAte Is Null Or PV.ComprovanteDT < DateAdd(day, 1, @EmissaoAte)) And :Wherex:
 Order By PV.ComprovanteDT, PV.ComprovanteSerie, PV.ComprovanteNr', N'')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam, Modelo)
SELECT N'GestaoNF', Concat(E.b + C.b + O.b + U.b + S.b, ''), Concat(N'Documentos fiscais: filtros ', E.b + C.b + O.b + U.b + S.b),
 Concat(Case When E.b = 1 Then 'PV.PVendaNr = @PVendaNr And ' Else '' End, Case When C.b = 2 Then 'PV.ColaboradorNr = @ColaboradorNr And ' Else '' End,
  Case When O.b = 4 Then 'CharIndex(Concat('','', Format(PV.OperacaoNr, ''000''), '',''), Concat('','', @OperacaoNr, '','')) > 0 And ' Else '' End,
  Case When U.b = 8 Then 'CharIndex(Concat('','', Format(PV.UsoNr, ''000''), '',''), Concat('','', @UsoNr, '','')) > 0 And ' Else '' End,
  Case When S.b = 16 Then 'CharIndex(Concat('','', Format(PV.ComprovanteStatus, ''000''), '',''), Concat('','', @StatusNr, '','')) > 0 And ' Else '' End, '1 = 1'),
 N'MovimentoNr,UsuarioNr,EmissaoDe,EmissaoAte,PVendaNr,ColaboradorNr,OperacaoNr,UsoNr,StatusNr',
 Concat('{"layout":"GNFNotas","header":"Documentos Fiscais - [ES]', Case When E.b = 1 Then ' - [PVenda]' Else '' End, Case When C.b = 2 Then ' - [Colaborador]' Else '' End,
  Case When O.b = 4 Then ' - [HOperacao]' Else '' End, Case When U.b = 8 Then ' - [HUso]' Else '' End,
  '","fixedcol":"ComprovanteNr","colresize":"Colaborador","rowtotal":1,"xorder":",ComprovanteNr","botoeira":"Cancelar,CCe,Imprimir,EMail,Consulta,Historico,XML,Excel,cmdReport"}'),
 N'NF'
FROM (SELECT 0 b UNION ALL SELECT 1) E CROSS JOIN (SELECT 0 b UNION ALL SELECT 2) C CROSS JOIN (SELECT 0 b UNION ALL SELECT 4) O
 CROSS JOIN (SELECT 0 b UNION ALL SELECT 8) U CROSS JOIN (SELECT 0 b UNION ALL SELECT 16) S
GO

-- The number ranges of the NF-e a company voided at the authority (InutilizaSeqNFe), with the
-- authority's XML when DocsEConfig keeps the XML in the database.
CREATE TABLE NFEInutilizada (
    PVendaNr int NOT NULL,
    Modelo int NOT NULL,
    Serie int NOT NULL,
    NumIni int NOT NULL,
    NumFim int NOT NULL,
    Justificativa nvarchar(255) NOT NULL,
    XML nvarchar(max) NULL,
    UserCad int NULL,
    Cadastrado datetime NOT NULL DEFAULT GETDATE(),
    CONSTRAINT PK_NFEInutilizada PRIMARY KEY (PVendaNr, Modelo, Serie, NumIni)
)
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'InutilizaSeqNFe', N'1', N'Faixas inutilizadas da empresa', N'Select Serie, NumIni, NumFim, Justificativa, Modelo From NFEInutilizada Where PVendaNr = @PVendaNr Order By Cadastrado', N'PVendaNr')
GO

-- NF-e addressed to the company (ConsultaDFe): the last NSU read from the authority per company
-- (document 'NSU'), the kinds of the recipient's manifest (1 confirmation, 2 awareness, 3 unknown
-- operation, 4 operation not performed), the entries already downloaded.
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (1, 0, 'NSU', 0, N'Último NSU da distribuição de DF-e', N'4')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'ConsultaDFe', N'nsu', N'Último NSU da empresa', N'Select Contador From Contadores Where PVendaNr = @PVendaNr And Doc = ''NSU''', N'PVendaNr'),
(N'ConsultaDFe', N'entradas', N'NF-e de interesse já baixadas (@ISerie, @TSerie, @INF, @TNF: posições da chave)', N'Select NE.PVendaNr, NE.ComprovanteChave, NE.ComprovanteSerie, NE.ComprovanteNr, NE.ComprovanteDT, NE.ValorNF, NE.Colaborador, NE.CNPJCPF, NE.ComprovanteProtocolo,
 NE.PedidoSerie, NE.PedidoNr, TL.Evento Manifestado, NE.Manifesto, Cast(Null As nvarchar(255)) MSGEvento, NE.Status,
 Case When NE.Status = @Vinculado Then N''Vinculado'' When NE.Status Is Null Then N'''' Else N''Rejeitado'' End StatusX
 From NFEntrada NE Left Join (Select 1 EventoNr, N''Confirmação da Operação'' Evento Union All Select 2, N''Ciência da Emissão'' Union All Select 3, N''Desconhecimento da Operação'' Union All Select 4, N''Operação não Realizada'') TL On TL.EventoNr = NE.Manifesto
 Where NE.PVendaNr = @PVendaNr Order By NE.ComprovanteDT', N'PVendaNr'),
(N'ConsultaDFe', N'evento', N'Manifestação pelo número', N'Select Evento From (Select 1 EventoNr, N''Confirmação da Operação'' Evento Union All Select 2, N''Ciência da Emissão'' Union All Select 3, N''Desconhecimento da Operação'' Union All Select 4, N''Operação não Realizada'') X Where EventoNr = @EventoNr', N'EventoNr'),
(N'ConsultaDFe', N'eventos', N'Manifestações', N'Select EventoNr, Evento From (Select 1 EventoNr, N''Confirmação da Operação'' Evento Union All Select 2, N''Ciência da Emissão'' Union All Select 3, N''Desconhecimento da Operação'' Union All Select 4, N''Operação não Realizada'') X Order By EventoNr', N'Evento')
GO

-- Borrowed until 300-compras.sql holds it: the NF-e received by a company (purchase entries), as
-- the recipient's manifest downloads them from the authority.
CREATE TABLE NFEntrada (
    PVendaNr int NOT NULL,
    ComprovanteChave nvarchar(44) NOT NULL,
    ComprovanteSerie nvarchar(5) NULL,
    ComprovanteNr decimal(12, 0) NULL,
    ComprovanteDT datetime NULL,
    ValorNF decimal(18, 2) NULL,
    Colaborador nvarchar(100) NULL,
    CNPJCPF nvarchar(20) NULL,
    ComprovanteProtocolo nvarchar(30) NULL,
    ComprovanteXML nvarchar(max) NULL,
    PedidoSerie nvarchar(5) NULL,
    PedidoNr float NULL,
    Manifesto int NULL,
    Status int NULL,
    CONSTRAINT PK_NFEntrada PRIMARY KEY (ComprovanteChave)
)
GO

-- ConfigDFe: the single DocsEConfig row on the screen; the XML and web-service folders follow the
-- output folder (the engines write there).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'ConfigDFe', N'1', N'Configuração dos documentos fiscais eletrônicos', N'Select Top 1 PastaConfigNFe, PastaSaidaNFe, Concat(PastaSaidaNFe, ''XML\'') XMLNFe, Concat(PastaSaidaNFe, ''WS\'') WSNFe, PastaEntradaNFe, LogPathNFe,
 VersaoLayoutNFe, NFeAmbiente, LogNivelNFe, TimeOutNFe, TentativasNFe, IntTentativasNFe, WaitConsultaRetNFe, PCancelamentoNFe, PCorrecaoNFe,
 ValidarEsquemaNFe, ConexaoSeguraNFe, ViewWSNFe, SalvarWSNFe, SalvarArqNFe, SalvarBDNFe,
 PastaSaidaMDFe, Concat(PastaSaidaMDFe, ''XML\'') XMLMDFe, Concat(PastaSaidaMDFe, ''WS\'') WSMDFe, LogPathMDFe, VersaoMDFe, VersaoManualMDFe,
 LogNivelMDFe, TentativasMDFe, IntTentativasMDFe, WaitConsultaRetMDFe, ViewWSMDFe, SalvarWSMDFe, SalvarArqMDFe, SalvarBDMDFe,
 TimeOut, ValidarEsquema, SSLType, SSLCryptLib, SSLHttpLib, SSLXmlSignLib From DocsEConfig', N'')
GO

-- MDF-e (MDFe, GestaoMDFe): the manifest of a company (PVendaNr, Serie, MDFeNr), its documents
-- (NF-e keys), their transport and load units, the towns of loading and unloading, the route's
-- states, the contractors, CIOT, drivers, trailers, tolls, insurance and seals (the screen's
-- grids name their tables), the events (cancellation, closing, driver) and the authorized XML.
CREATE TABLE MDFe (
    PVendaNr int NOT NULL,
    Serie smallint NOT NULL,
    MDFeNr decimal(12, 0) NOT NULL,
    UFDestino nvarchar(2) NULL,
    tpCarga nvarchar(2) NULL,
    TransportadoraNr int NULL,
    ChapaVeiculo nvarchar(8) NULL,
    tpEmit int NULL,
    Modal int NULL,
    tpAmb int NULL,
    tpTransp int NULL,
    VersaoMDFe nvarchar(10) NULL,
    dhEmi datetime NULL,
    qDocs int NULL,
    qCarga decimal(18, 4) NULL,
    vCarga decimal(18, 2) NULL,
    Notas nvarchar(max) NULL,
    ChaveAcesso nvarchar(44) NULL,
    Protocolo nvarchar(30) NULL,
    Recibo nvarchar(30) NULL,
    Status int NULL,
    XMLInBD int NULL,
    Justificativa nvarchar(255) NULL,
    DTFimViagem datetime NULL,
    cMunFimViagem nvarchar(7) NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_MDFe PRIMARY KEY (PVendaNr, Serie, MDFeNr)
)
GO
CREATE TABLE MDFeDocs (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Item int NOT NULL, ChaveAcesso nvarchar(44) NULL, indReentrega int NULL,
    CONSTRAINT PK_MDFeDocs PRIMARY KEY (PVendaNr, Serie, MDFeNr, Item))
GO
CREATE TABLE MDFeUnidTransp (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, ItemDoc int NOT NULL, Item int NOT NULL,
    tpUnidTransp nvarchar(2) NULL, idUnidTransp nvarchar(20) NULL,
    Lacre1 nvarchar(20) NULL, Lacre2 nvarchar(20) NULL, Lacre3 nvarchar(20) NULL, Lacre4 nvarchar(20) NULL, Lacre5 nvarchar(20) NULL,
    Lacre6 nvarchar(20) NULL, Lacre7 nvarchar(20) NULL, Lacre8 nvarchar(20) NULL, Lacre9 nvarchar(20) NULL, Lacre10 nvarchar(20) NULL,
    CONSTRAINT PK_MDFeUnidTransp PRIMARY KEY (PVendaNr, Serie, MDFeNr, ItemDoc, Item))
GO
CREATE TABLE MDFeUnidCarga (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, ItemDoc int NOT NULL, ItemTransp int NOT NULL, Item int NOT NULL,
    tpUnidCarga nvarchar(2) NULL, idUnidCarga nvarchar(20) NULL,
    Lacre1 nvarchar(20) NULL, Lacre2 nvarchar(20) NULL, Lacre3 nvarchar(20) NULL, Lacre4 nvarchar(20) NULL, Lacre5 nvarchar(20) NULL,
    Lacre6 nvarchar(20) NULL, Lacre7 nvarchar(20) NULL, Lacre8 nvarchar(20) NULL, Lacre9 nvarchar(20) NULL, Lacre10 nvarchar(20) NULL,
    CONSTRAINT PK_MDFeUnidCarga PRIMARY KEY (PVendaNr, Serie, MDFeNr, ItemDoc, ItemTransp, Item))
GO
CREATE TABLE MDFeMunCarrega (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Item int NOT NULL, UFC nvarchar(2) NULL, Municipioc nvarchar(60) NULL, MUNIBGEC int NULL)
GO
CREATE TABLE MDFeMunDescarga (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Item int NOT NULL, cMunDescarga nvarchar(7) NULL)
GO
CREATE TABLE MDFePercurso (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Item int NOT NULL, UFPer nvarchar(2) NULL)
GO
CREATE TABLE MDFeContratante (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Item int NOT NULL, Contratante nvarchar(60) NULL, CNPJCPFCT nvarchar(20) NULL)
GO
CREATE TABLE MDFeCIOT (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Item int NOT NULL, CIOT nvarchar(12) NULL, CNPJCPFCIOT nvarchar(20) NULL)
GO
CREATE TABLE MDFeCondutor (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Item int NOT NULL, Condutor nvarchar(60) NULL, CPF nvarchar(14) NULL)
GO
CREATE TABLE MDFeReboque (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, ChapaVeiculo nvarchar(8) NOT NULL, Renavam nvarchar(11) NULL,
    Tara int NULL, CapKG int NULL, CapM3 int NULL, TpCar nvarchar(2) NULL, UF nvarchar(2) NULL)
GO
CREATE TABLE MDFeValePedagio (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Item int NOT NULL, CNPJForn nvarchar(20) NULL, CNPJPg nvarchar(20) NULL,
    nCompra nvarchar(20) NULL, vValePed decimal(18, 2) NULL)
GO
CREATE TABLE MDFeSeguro (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Item int NOT NULL, CNPJCPFResp nvarchar(20) NULL, xSeg nvarchar(30) NULL,
    CNPJSeg nvarchar(20) NULL, nApol nvarchar(20) NULL, nAver nvarchar(40) NULL)
GO
CREATE TABLE MDFeLacres (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Item int NOT NULL, Lacre nvarchar(20) NULL)
GO
CREATE TABLE MDFeEventos (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, Protocolo nvarchar(30) NULL, Evento nvarchar(10) NULL, Lote int NULL,
    DhRecbto datetime NULL, CStatus nvarchar(5) NULL, Texto nvarchar(max) NULL)
GO
CREATE TABLE MDFeXML (PVendaNr int NOT NULL, Serie smallint NOT NULL, MDFeNr decimal(12, 0) NOT NULL, XML nvarchar(max) NULL,
    CONSTRAINT PK_MDFeXML PRIMARY KEY (PVendaNr, Serie, MDFeNr))
GO
-- The MDF-e numbers of the company of the first start (document 'MDFeNr', serie 1).
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (1, 1, 'MDFeNr', 1, N'Manifesto Eletrônico de Documentos Fiscais', N'4')
GO
-- The manifest screen's queries: the company with its certificate and address, the transport
-- kinds, the carrier and its vehicles, the authorized NF-e of the company's orders for a state
-- not yet in a manifest (pesquisa) or of one order (pedido) or in the manifest (documentos), the
-- units and the grids of a saved manifest.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'MDFe', N'empresa', N'Empresa emitente', N'Select PV.PVendaNr, PV.PVenda, PV.PVenda xNome, PV.NomeCurto, IsNull(PV.NomeCurto, PV.PVenda) xFant, Replace(Replace(Replace(PV.CNPJCPF, ''.'', ''''), ''/'', ''''), ''-'', '''') CNPJ,
 Replace(Replace(PV.IERG, ''.'', ''''), ''-'', '''') IE, PV.NFePIN, PV.NFeCertificado, PV.CertDigital, PV.Logotipo LogoTipo, IsNull(PV.Email, '''') Email, '''' Telefones,
 PV.SMTP, PV.PortaSMTP, PV.SMTPAutent, Concat(E.Logradouro, '' '', E.Endereco) xLgr, IsNull(PV.Numeroc, '''') Nro, IsNull(PV.Complementoc, '''') xCpl, IsNull(E.Bairro, '''') xBairro,
 Cast(M.MunIBGE As nvarchar(7)) cMun, M.Municipio xMun, E.CEP, M.UF, M.UF UFC,
 IsNull((Select Min(K.Serie) From Contadores K Where K.PVendaNr = PV.PVendaNr And K.Doc = ''MDFeNr''), 1) Serie
 From PVenda PV Left Join Endereco E On E.CodLog = PV.CodLogc Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Where PV.PVendaNr = @PVendaNr', N'PVendaNr'),
(N'MDFe', N'empresas', N'Empresas', N'Select PVendaNr, NomeCurto PVenda From PVenda Order By PVendaNr', N''),
(N'MDFe', N'tpemit', N'Tipo de emitente', N'Select tpEmitD From (Select 1 tpEmit, N''Prestador de serviço de transporte'' tpEmitD Union All Select 2, N''Transportador de carga própria'') T Where T.tpEmit = @tpEmit', N'tpEmit'),
(N'MDFe', N'modal', N'Modal', N'Select ModalD From (Select 1 Modal, N''Rodoviário'' ModalD Union All Select 2, N''Aéreo'' Union All Select 3, N''Aquaviário'' Union All Select 4, N''Ferroviário'') T Where T.Modal = @Modal', N'Modal'),
(N'MDFe', N'transportadora', N'Transportadora', N'Select C.ColaboradorNr TransportadoraNr, C.Colaborador Transportadora, Replace(Replace(Replace(C.CNPJCPF, ''.'', ''''), ''/'', ''''), ''-'', '''') CNPJCPF,
 Replace(Replace(C.IERG, ''.'', ''''), ''-'', '''') IERG, M.UF, Cast(Null As nvarchar(8)) ANTT, Case When Len(Replace(Replace(Replace(C.CNPJCPF, ''.'', ''''), ''/'', ''''), ''-'', '''')) = 14 Then 1 Else 2 End tpTransp
 From Colaborador C Left Join Endereco E On E.CodLog = C.CodLogc Left Join Municipio M On M.MunicipioNr = E.MunicipioNr Where C.ColaboradorNr = @TransportadoraNr', N'TransportadoraNr'),
(N'MDFe', N'transportadoras', N'Transportadoras', N'Select ColaboradorNr TransportadoraNr, Colaborador Transportadora From Colaborador Where ColaboradorNr In (Select ColaboradorNr From Veiculos) Order By Colaborador', N''),
(N'MDFe', N'veiculo', N'Veículo', N'Select Top 1 V.ChapaVeiculo, Concat(V.ChapaVeiculo, '' - '', V.UF, '' RENAVAM '', V.Renavam) VeiculoD, V.UF, V.Renavam, V.TpRod, V.TpCar, IsNull(V.Tara, 0) Tara, IsNull(V.CapKG, 0) CapKG, IsNull(V.CapM3, 0) CapM3
 From Veiculos V Where V.ChapaVeiculo = @ChapaVeiculo Order By Case When V.ColaboradorNr = @TransportadoraNr Then 0 Else 1 End', N'ChapaVeiculo,TransportadoraNr'),
(N'MDFe', N'veiculos', N'Veículos', N'Select ChapaVeiculo, UF, Renavam From Veiculos Where ColaboradorNr = IsNull(@TransportadoraNr, ColaboradorNr) Order By ChapaVeiculo', N'TransportadoraNr'),
(N'MDFe', N'pesquisa', N'NF-e autorizadas para a UF sem MDF-e', N'Select Row_Number() Over (Order By PV.ComprovanteSerie, PV.ComprovanteNr) ItemDoc, PV.Serie, PV.PedidoNr, PV.ComprovanteSerie, PV.ComprovanteNr, PV.ComprovanteChave, PV.ComprovanteDT,
 IsNull(CL.NomeCurto, CL.Colaborador) NomeCurto, CL.Colaborador, M.UF, Cast(M.MunIBGE As nvarchar(7)) cMunDescarga, M.Municipio xMunDescarga, IsNull(PV.VFiscal, 0) VMercadoria, IsNull(PV.PesoBruto, 0) PesoBruto, Cast(0 As bit) Entregue,
 MC.UF UFC, MC.Municipio Municipioc, MC.MunIBGE MunIbgec
 From PedidoVenda PV Inner Join Colaborador CL On CL.ColaboradorNr = PV.ColaboradorNr Inner Join Endereco E On E.CodLog = PV.eCodLog Inner Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Inner Join PVenda EP On EP.PVendaNr = PV.PVendaNr Left Join Endereco EC On EC.CodLog = EP.CodLogc Left Join Municipio MC On MC.MunicipioNr = EC.MunicipioNr
 Where PV.PVendaNr = @PVendaNr And M.UF = @UFDestino And PV.ComprovanteStatus = 100 And PV.MDFeNr Is Null And PV.MovimentoNr = 1', N'PVendaNr,UFDestino'),
(N'MDFe', N'pedido', N'NF-e autorizada do pedido', N'Select 0 ItemDoc, PV.Serie, PV.PedidoNr, PV.ComprovanteSerie, PV.ComprovanteNr, PV.ComprovanteChave, PV.ComprovanteDT,
 IsNull(CL.NomeCurto, CL.Colaborador) NomeCurto, CL.Colaborador, M.UF, Cast(M.MunIBGE As nvarchar(7)) cMunDescarga, M.Municipio xMunDescarga, IsNull(PV.VFiscal, 0) VMercadoria, IsNull(PV.PesoBruto, 0) PesoBruto, Cast(0 As bit) Entregue,
 MC.UF UFC, MC.Municipio Municipioc, MC.MunIBGE MunIbgec
 From PedidoVenda PV Inner Join Colaborador CL On CL.ColaboradorNr = PV.ColaboradorNr Inner Join Endereco E On E.CodLog = PV.eCodLog Inner Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Inner Join PVenda EP On EP.PVendaNr = PV.PVendaNr Left Join Endereco EC On EC.CodLog = EP.CodLogc Left Join Municipio MC On MC.MunicipioNr = EC.MunicipioNr
 Where PV.PVendaNr = @PVendaNr And PV.Serie = @AddSerie And PV.PedidoNr = @AddPedidoNr And PV.ComprovanteStatus = 100 And PV.MDFeNr Is Null', N'PVendaNr,AddSerie,AddPedidoNr'),
(N'MDFe', N'mdfe', N'MDF-e', N'Select MD.* From MDFe MD Where MD.PVendaNr = @PVendaNr And MD.Serie = @Serie And MD.MDFeNr = @MDFeNr', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'documentos', N'NF-e do MDF-e', N'Select D.Item ItemDoc, PV.Serie, PV.PedidoNr, PV.ComprovanteSerie, PV.ComprovanteNr, PV.ComprovanteChave, PV.ComprovanteDT,
 IsNull(CL.NomeCurto, CL.Colaborador) NomeCurto, CL.Colaborador, M.UF, Cast(M.MunIBGE As nvarchar(7)) cMunDescarga, M.Municipio xMunDescarga, IsNull(PV.VFiscal, 0) VMercadoria, IsNull(PV.PesoBruto, 0) PesoBruto, Cast(IsNull(D.indReentrega, 0) As bit) Entregue,
 MC.UF UFC, MC.Municipio Municipioc, MC.MunIBGE MunIbgec
 From MDFeDocs D Inner Join PedidoVenda PV On PV.ComprovanteChave = D.ChaveAcesso Inner Join Colaborador CL On CL.ColaboradorNr = PV.ColaboradorNr
 Inner Join Endereco E On E.CodLog = PV.eCodLog Inner Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Inner Join PVenda EP On EP.PVendaNr = PV.PVendaNr Left Join Endereco EC On EC.CodLog = EP.CodLogc Left Join Municipio MC On MC.MunicipioNr = EC.MunicipioNr
 Where D.PVendaNr = @PVendaNr And D.Serie = @Serie And D.MDFeNr = @MDFeNr Order By D.Item', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'unidades', N'Unidades de transporte e de carga', N'Select ItemDoc, ITTrans, ITCarga, UnidTransp, tpUnidTransp, idUnidTransp, UnidCarga, tpUnidCarga, idUnidCarga,
 Lacre1, Lacre2, Lacre3, Lacre4, Lacre5, Lacre6, Lacre7, Lacre8, Lacre9, Lacre10 From (
 Select Item ItemDoc, Cast(Null As int) ITTrans, Cast(Null As int) ITCarga, N'''' UnidTransp, N'''' tpUnidTransp, N'''' idUnidTransp, N'''' UnidCarga, N'''' tpUnidCarga, N'''' idUnidCarga,
 N'''' Lacre1, N'''' Lacre2, N'''' Lacre3, N'''' Lacre4, N'''' Lacre5, N'''' Lacre6, N'''' Lacre7, N'''' Lacre8, N'''' Lacre9, N'''' Lacre10 From MDFeDocs Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr
 Union All Select ItemDoc, Item, Null, tpUnidTransp, tpUnidTransp, idUnidTransp, N'''', N'''', N'''', IsNull(Lacre1, N''''), IsNull(Lacre2, N''''), IsNull(Lacre3, N''''), IsNull(Lacre4, N''''), IsNull(Lacre5, N''''),
 IsNull(Lacre6, N''''), IsNull(Lacre7, N''''), IsNull(Lacre8, N''''), IsNull(Lacre9, N''''), IsNull(Lacre10, N'''') From MDFeUnidTransp Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr
 Union All Select ItemDoc, ItemTransp, Item, N'''', N'''', N'''', tpUnidCarga, tpUnidCarga, idUnidCarga, IsNull(Lacre1, N''''), IsNull(Lacre2, N''''), IsNull(Lacre3, N''''), IsNull(Lacre4, N''''), IsNull(Lacre5, N''''),
 IsNull(Lacre6, N''''), IsNull(Lacre7, N''''), IsNull(Lacre8, N''''), IsNull(Lacre9, N''''), IsNull(Lacre10, N'''') From MDFeUnidCarga Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr) U
 Order By ItemDoc, ITTrans, ITCarga', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'unidtransp', N'Tipo da unidade de transporte', N'Select Cast(@UnidTransp As nvarchar(2)) tpUnidTransp From (Select 1 X) T Where @UnidTransp Between 1 And 7', N'UnidTransp'),
(N'MDFe', N'unidcarga', N'Tipo da unidade de carga', N'Select Cast(@UnidCarga As nvarchar(2)) tpUnidCarga From (Select 1 X) T Where @UnidCarga Between 1 And 4', N'UnidCarga'),
(N'MDFe', N'carregamento', N'Municípios de carregamento', N'Select UFC, Municipioc, MUNIBGEC, Item From MDFeMunCarrega Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr Order By Item', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'percurso', N'UFs do percurso', N'Select UFPer, Item ITDescarrega From MDFePercurso Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr Order By Item', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'contratantes', N'Contratantes', N'Select Contratante, CNPJCPFCT, Item From MDFeContratante Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr Order By Item', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'ciot', N'CIOT', N'Select CIOT, CNPJCPFCIOT, Item ITCIOT From MDFeCIOT Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr Order By Item', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'condutores', N'Condutores', N'Select Condutor, CPF, Item From MDFeCondutor Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr Order By Item', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'reboques', N'Reboques', N'Select ChapaVeiculo ChapaReboque, Renavam, Tara, CapKG capKg, CapM3 capm3, TpCar tpCar, UF From MDFeReboque Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'pedagios', N'Vale-pedágio', N'Select CNPJForn, CNPJPg CNPJCPFPg, nCompra, vValePed, Item From MDFeValePedagio Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr Order By Item', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'seguros', N'Seguros', N'Select CNPJCPFResp, xSeg, CNPJSeg, nApol, nAver, Item From MDFeSeguro Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr Order By Item', N'PVendaNr,Serie,MDFeNr'),
(N'MDFe', N'lacres', N'Lacres', N'Select Lacre, Item From MDFeLacres Where PVendaNr = @PVendaNr And Serie = @Serie And MDFeNr = @MDFeNr Order By Item', N'PVendaNr,Serie,MDFeNr')
GO
-- GestaoMDFe (search screen): company (1, 2) look-ups and the charts of a view (20, none). A view's
-- search is Consulta GestaoMDFe, Numero <view>_<sum of the filled filters' qnumber> (1 company),
-- its Query the Where that replaces :Wherex: in its model (O_<view>).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam, Modelo) VALUES
('GestaoMDFe', '1', N'Empresa do usuário', N'Select PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where PV.PVendaNr=@PVendaNr And UP.UsuarioNr=@UsuarioNr', 'PVendaNr,UsuarioNr', NULL, NULL),
('GestaoMDFe', '2', N'Empresas do usuário', N'Select PV.PVendaNr, PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where UP.UsuarioNr=@UsuarioNr Order By PV.PVendaNr', 'UsuarioNr', NULL, NULL),
('GestaoMDFe', '20', N'Gráficos da pesquisa', N'Select Grafico, XMLChart From (Select Cast(Null As nvarchar(60)) Grafico, Cast(Null As nvarchar(60)) XMLChart, Cast(Null As nvarchar(60)) Grupo) X Where Grupo=@ChartGroup', 'ChartGroup', NULL, NULL),
('GestaoMDFe', 'O_Manifestos', N'Manifestos (modelo)', N'Select MD.Serie, MD.MDFeNr, MD.dhEmi, MD.UFDestino, TR.Colaborador Transportadora, MD.ChapaVeiculo, MD.qDocs, MD.qCarga, MD.vCarga, Case When MD.Status = 135 Then N''Vinculado'' Else IsNull(TL.Descricao, N''Gravado'') End Situacao, MD.ChaveAcesso
 From MDFe MD Left Join Colaborador TR On TR.ColaboradorNr=MD.TransportadoraNr Left Join TableList TL On TL.Nome=''MDFeStatus'' And TL.Codigo=Cast(MD.Status As nvarchar(20))
 Where (@De Is Null Or Cast(MD.dhEmi As date)>=@De) And (@Ate Is Null Or Cast(MD.dhEmi As date)<=@Ate) And :Wherex: Order By MD.Serie, MD.MDFeNr', '', NULL, NULL),
('GestaoMDFe', 'Manifestos_1', N'Manifestos da empresa', N'MD.PVendaNr=@PVendaNr', 'PVendaNr,De,Ate', N'{"layout":"GRMDFeManifestos","header":"Manifestos - [PVenda] [De] a [Ate]","fixedcol":"MDFeNr","rowtotal":1,"colresize":"Transportadora","xorder":",MDFeNr","chart":"Manifestos","botoeira":"cmdNova,cmdExcel"}', N'O_Manifestos')
GO
