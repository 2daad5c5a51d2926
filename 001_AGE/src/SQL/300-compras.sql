-- Purchasing: purchase orders (PedidoCompra and its items), saved by the order screen as
-- drafts (ComprovanteStatus -2) until GestaoCompras releases them (-1) and by the quotation screen
-- straight into the portfolio (-1), requisitions (ReqCompra), the numbering of both (Contadores) and
-- the stored queries of the purchasing screens (FormQuery).

-- An order of a company (PVendaNr) to a supplier (ColaboradorNr), movement 0 (entry), numbered per
-- serie from Contadores; a balance order takes a fraction of the original number (1520.01).
-- Order numbers are float, like the counter they come from: a whole one reads 1520, as the code
-- joins and compares it (Concat(Serie, PedidoNr), file names, filters), not 1520.00.
-- SerieE and PedidoNrE name the entry order generated from it (ShowNFEntrada), DTRecebimento its receipt.
CREATE TABLE PedidoCompra (
    Serie smallint NOT NULL,
    PedidoNr float NOT NULL,
    PVendaNr int NOT NULL,
    MovimentoNr int NOT NULL,
    FinalidadeNr int NULL,
    OperacaoNr int NULL,
    UsoNr int NULL,
    ColaboradorNr int NULL,
    CompradorNr int NULL,
    UsuarioNr int NULL,
    EmitidoEm datetime NULL,
    PrevisaoEntrega datetime NULL,
    DTPrimeira datetime NULL,
    TabelaPrecoNr int NULL,
    Plano nvarchar(30) NULL,
    FormaPagtoNr int NULL,
    VLEntrada decimal(18, 2) NULL,
    Transporte int NULL,
    TransportadoraNr int NULL,
    Frete decimal(18, 2) NULL,
    Seguro decimal(18, 2) NULL,
    Acrescimos decimal(18, 2) NULL,
    DescontoNC decimal(9, 2) NULL,
    VDescontoNC decimal(18, 2) NULL,
    VFiscal decimal(18, 2) NULL,
    VMercadoria decimal(18, 2) NULL,
    VOriginal decimal(18, 2) NULL,
    VDesconto decimal(18, 2) NULL,
    BCICMS decimal(18, 2) NULL,
    VICMS decimal(18, 2) NULL,
    BCICMSST decimal(18, 2) NULL,
    VICMSST decimal(18, 2) NULL,
    VIPI decimal(18, 2) NULL,
    VPIS decimal(18, 2) NULL,
    VCOFINS decimal(18, 2) NULL,
    VFCP decimal(18, 2) NULL,
    VFCPST decimal(18, 2) NULL,
    VIBPTAX decimal(18, 2) NULL,
    PesoLiquido decimal(18, 4) NULL,
    PesoBruto decimal(18, 4) NULL,
    Volume decimal(18, 3) NULL,
    VolumeNr nvarchar(20) NULL,
    Especie nvarchar(60) NULL,
    Marca nvarchar(60) NULL,
    Notas nvarchar(max) NULL,
    DIFALDestino decimal(9, 2) NULL,
    CDCNr int NULL,
    ProjetoNr int NULL,
    cCodLog int NULL,
    eCodLog int NULL,
    ENumero nvarchar(10) NULL,
    EComplemento nvarchar(60) NULL,
    rCodLog int NULL,
    RNumero nvarchar(10) NULL,
    RComplemento nvarchar(60) NULL,
    CDPerfil int NULL,
    GeraFatura int NULL,
    GeraEstoque int NULL,
    DestNatOP int NULL,
    NatOp nvarchar(60) NULL,
    ComprovanteStatus int NULL,
    Status int NULL,
    ComprovanteTP int NULL,
    ComprovanteSerie nvarchar(5) NULL,
    ComprovanteNr nvarchar(20) NULL,
    ComprovanteDT date NULL,
    FaturadoEm datetime NULL,
    UserFat int NULL,
    SerieE smallint NULL,
    PedidoNrE float NULL,
    DTRecebimento datetime NULL,
    TransacaoNr int NULL,
    LiberadoCEm datetime NULL,
    LiberadoCPor int NULL,
    CanceladoEm datetime NULL,
    UserCancel int NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_PedidoCompra PRIMARY KEY (Serie, PedidoNr)
)
GO
CREATE INDEX IX_PedidoCompra_Colaborador ON PedidoCompra (ColaboradorNr)
GO
-- The items of an order, numbered 1, 2… (Item) as the order screen saves them. Inspecao: the item is
-- inspected on receipt (its product has quality specifications); InspecaoEnt writes its inspection
-- (Inspecionado 1 released, 2 rejected; day, time as hhmm, inspector, stock occurrence).
CREATE TABLE PedidoCItem (
    Serie smallint NOT NULL,
    PedidoNr float NOT NULL,
    Item int NOT NULL,
    ProdutoNr int NOT NULL,
    ITProduto nvarchar(120) NULL,
    OperacaoNr int NULL,
    UsoNr int NULL,
    CFOP int NULL,
    CDCFOP int NULL,
    Embalagem nvarchar(30) NULL,
    EmbFator decimal(18, 6) NULL,
    EmbTranspNr int NULL,
    QtdeEmb decimal(18, 3) NULL,
    Qtde decimal(18, 3) NOT NULL,
    PrecoEmb decimal(18, 4) NULL,
    PrecoVenda decimal(18, 4) NULL,
    PrecoVendido decimal(18, 4) NULL,
    ADesconto decimal(9, 2) NULL,
    ADescontoNC decimal(9, 2) NULL,
    VDesconto decimal(18, 2) NULL,
    VMercadoria decimal(18, 2) NULL,
    VOriginal decimal(18, 2) NULL,
    BCICMS decimal(18, 2) NULL,
    AICMS decimal(9, 2) NULL,
    VICMS decimal(18, 2) NULL,
    BCICMSST decimal(18, 2) NULL,
    VICMSST decimal(18, 2) NULL,
    BCIPI decimal(18, 2) NULL,
    AIPI decimal(9, 2) NULL,
    VIPI decimal(18, 2) NULL,
    BCPIS decimal(18, 2) NULL,
    VPIS decimal(18, 2) NULL,
    BCCOFINS decimal(18, 2) NULL,
    VCOFINS decimal(18, 2) NULL,
    VFCP decimal(18, 2) NULL,
    VFCPST decimal(18, 2) NULL,
    VDIFALDestino decimal(18, 2) NULL,
    VDIFALOrigem decimal(18, 2) NULL,
    vfFrete decimal(18, 2) NULL,
    vfSeguro decimal(18, 2) NULL,
    vfAcrescimos decimal(18, 2) NULL,
    IndTot int NULL,
    Inspecao int NULL,
    Inspecionado int NULL,
    dtInspecao date NULL,
    hInspecao int NULL,
    InspetorNr int NULL,
    OcorrenciaNr decimal(18, 0) NULL,
    CONSTRAINT PK_PedidoCItem PRIMARY KEY (Serie, PedidoNr, Item)
)
GO

-- A purchase requisition of a company: its products (ReqCItem) asked by a user for a date, numbered
-- per serie from Contadores; Status 1 open, 2 sent for approval, 3 in quotation, 4 rejected,
-- 5 approved (RCStatus).
CREATE TABLE ReqCompra (
    Serie smallint NOT NULL,
    RCNr int NOT NULL,
    PVendaNr int NOT NULL,
    UsuarioNr int NULL,
    EmitidoEm datetime NULL,
    PrevisaoEntrega datetime NULL,
    ProjetoNr int NULL,
    Notas nvarchar(max) NULL,
    Status int NOT NULL DEFAULT 1,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_ReqCompra PRIMARY KEY (Serie, RCNr)
)
GO
CREATE TABLE ReqCItem (
    Serie smallint NOT NULL,
    RCNr int NOT NULL,
    Item int NOT NULL,
    ProdutoNr int NOT NULL,
    ITProduto nvarchar(120) NULL,
    Qtde decimal(18, 3) NOT NULL,
    CONSTRAINT PK_ReqCItem PRIMARY KEY (Serie, RCNr, Item)
)
GO

-- Order and requisition numbers: serie 1 of documents PedidoCompra and ReqCompra (read with PVendaNr 0).
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'PedidoCompra', 1, N'Pedido de Compra', N'1'),
    (0, 1, 'ReqCompra', 1, N'Requisição de Compra', N'1')
GO
-- Stored queries of the order screen (PedidoCompra.xml names them by number). The company is the
-- acquirer (A: UFA, CRTANr) and the supplier the sender (R: UFR, CRTRNr) of the order's taxes.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'PedidoCompra', N'1', N'Pedido de compra com empresa, fornecedor e entrega', N'Select PC.*, OP.Operacao, US.Uso, MF.DTransporte, TR.Colaborador Transportadora, PP.Descricao, FP.FormaPagto, CP.Colaborador Comprador,
 CD.CDC, CD.DSCDC, PJ.Projeto, PJ.DSProjeto,
 Format(EE.CEP, ''00000-000'') ECEP, Concat(EE.Logradouro, '' '', EE.Endereco) EEndereco, EE.Bairro EBairro, EM.Municipio EMunicipio, EM.UF EUF,
 Format(RE.CEP, ''00000-000'') RCEP, Concat(RE.Logradouro, '' '', RE.Endereco) REndereco, RE.Bairro RBairro, RM.Municipio RMunicipio, RM.UF RUF, A.*, R.*
 From PedidoCompra PC
 Inner Join (Select PV.PVendaNr, PV.PVenda, PV.NomeCurto, IsNull(M.UF, '''') UFA, IsNull(M.Pais, '''') Paisa, PV.CRTRNr CRTANr, Cast(1 As bit) ContribuinteICMS,
   0 ZF, 0 RetPIS, Cast(0 As decimal(9, 2)) ARetPIS, 0 RetCOFINS, Cast(0 As decimal(9, 2)) ARetCOFINS,
   Cast(Null As decimal(9, 2)) Comissao, Cast(Null As decimal(9, 2)) ComissaoGerente, Cast(Null As decimal(9, 2)) ComissaoPromotor
   From PVenda PV Left Join Endereco E On E.CodLog = PV.CodLogc Left Join Municipio M On M.MunicipioNr = E.MunicipioNr) A On A.PVendaNr = PC.PVendaNr
 Inner Join (Select C.ColaboradorNr, C.Colaborador, dbo.FMPessoa(C.Pessoa, C.CNPJCPF) CNPJCPF, C.IERG, C.EMailC EmailC,
   IsNull(M.UF, '''') UFR, IsNull(M.Pais, '''') Paisr, C.CRTNr CRTRNr, 1 FSDBCIPI, 1 FSDBCICMS, 1 FSDBCPIS, 1 FSDBCCOFINS,
   Case When IsNull(C.ZFMALC, '''') = '''' Then 0 Else 1 End ZF, 0 Suspenso, 0 Suspensoe, F.CompradorNr, CP.Colaborador Comprador,
   F.CDCNr, CD.CDC, CD.DSCDC, Concat(E.Logradouro, '' '', E.Endereco, '', '', C.Numeroc, '' - '', M.Municipio, ''/'', M.UF) FEndereco,
   F.FormaPagtoNr, FP.FormaPagto, Cast(Null As nvarchar(30)) Plano, Cast(Null As nvarchar(100)) Descricao, Cast(Null As int) Qtde, Cast(Null As nvarchar(10)) Unidade,
   Cast(Null As int) Ocorrencias, Cast(Null As int) ParcelaP, Cast(Null As nvarchar(10)) UnidadePP, C.CodLogc cCodLog
   From Colaborador C Inner Join Fornecedor F On F.ColaboradorNr = C.ColaboradorNr
   Left Join Endereco E On E.CodLog = C.CodLogc Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
   Left Join Colaborador CP On CP.ColaboradorNr = F.CompradorNr Left Join CDC CD On CD.CDCNr = F.CDCNr
   Left Join FormaPagto FP On FP.FormaPagtoNr = F.FormaPagtoNr) R On R.ColaboradorNr = PC.ColaboradorNr
 Left Join OperacaoCVP OP On OP.MovimentoNr = PC.MovimentoNr And OP.OperacaoNr = PC.OperacaoNr
 Left Join CFOPUso US On US.UsoNr = PC.UsoNr
 Left Join (Select 0 Transporte, N''Por conta do emitente'' DTransporte Union All Select 1, N''Por conta do destinatário''
 Union All Select 2, N''Por conta de terceiros'' Union All Select 9, N''Sem transporte'') MF On MF.Transporte = PC.Transporte
 Left Join Colaborador TR On TR.ColaboradorNr = PC.TransportadoraNr
 Left Join PlanoPagto PP On PP.Plano = PC.Plano
 Left Join FormaPagto FP On FP.FormaPagtoNr = PC.FormaPagtoNr
 Left Join Colaborador CP On CP.ColaboradorNr = PC.CompradorNr
 Left Join CDC CD On CD.CDCNr = PC.CDCNr
 Left Join Projeto PJ On PJ.ProjetoNr = PC.ProjetoNr
 Left Join Endereco EE On EE.CodLog = PC.eCodLog Left Join Municipio EM On EM.MunicipioNr = EE.MunicipioNr
 Left Join Endereco RE On RE.CodLog = PC.rCodLog Left Join Municipio RM On RM.MunicipioNr = RE.MunicipioNr
 Where PC.Serie = @Serie And PC.PedidoNr = @PedidoNr And PC.PVendaNr In (Select PVendaNr From UsuarioPVenda Where UsuarioNr = @UsuarioNr)', N'Serie,PedidoNr,UsuarioNr'),
(N'PedidoCompra', N'2', N'Empresa do pedido (adquirente)', N'Select PV.PVendaNr, PV.PVenda, PV.NomeCurto, IsNull(M.UF, '''') UFA, IsNull(M.Pais, '''') Paisa, PV.CRTRNr CRTANr, Cast(1 As bit) ContribuinteICMS,
 0 ZF, 0 RetPIS, Cast(0 As decimal(9, 2)) ARetPIS, 0 RetCOFINS, Cast(0 As decimal(9, 2)) ARetCOFINS,
 Cast(Null As decimal(9, 2)) Comissao, Cast(Null As decimal(9, 2)) ComissaoGerente, Cast(Null As decimal(9, 2)) ComissaoPromotor
 From PVenda PV Left Join Endereco E On E.CodLog = PV.CodLogc Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Where PV.PVendaNr = @PVendaNr And PV.PVendaNr In (Select PVendaNr From UsuarioPVenda Where UsuarioNr = @UsuarioNr)', N'PVendaNr,UsuarioNr'),
(N'PedidoCompra', N'3', N'Fornecedor do pedido (remetente)', N'Select C.ColaboradorNr, C.Colaborador, dbo.FMPessoa(C.Pessoa, C.CNPJCPF) CNPJCPF, C.IERG, C.EMailC EmailC,
 IsNull(M.UF, '''') UFR, IsNull(M.Pais, '''') Paisr, C.CRTNr CRTRNr, C.ContribuinteICMS, 1 FSDBCIPI, 1 FSDBCICMS, 1 FSDBCPIS, 1 FSDBCCOFINS,
 Case When IsNull(C.ZFMALC, '''') = '''' Then 0 Else 1 End ZF, 0 Suspenso, 0 Suspensoe, F.CompradorNr, CP.Colaborador Comprador,
 F.CDCNr, CD.CDC, CD.DSCDC, Concat(E.Logradouro, '' '', E.Endereco, '', '', C.Numeroc, '' - '', M.Municipio, ''/'', M.UF) FEndereco,
 F.FormaPagtoNr, FP.FormaPagto, Cast(Null As nvarchar(30)) Plano, Cast(Null As nvarchar(100)) Descricao, Cast(Null As int) Qtde, Cast(Null As nvarchar(10)) Unidade,
 Cast(Null As int) Ocorrencias, Cast(Null As int) ParcelaP, Cast(Null As nvarchar(10)) UnidadePP, C.CodLogc cCodLog
 From Colaborador C Inner Join Fornecedor F On F.ColaboradorNr = C.ColaboradorNr
 Left Join Endereco E On E.CodLog = C.CodLogc Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Left Join Colaborador CP On CP.ColaboradorNr = F.CompradorNr Left Join CDC CD On CD.CDCNr = F.CDCNr
 Left Join FormaPagto FP On FP.FormaPagtoNr = F.FormaPagtoNr
 Where C.ColaboradorNr = @ColaboradorNr', N'ColaboradorNr'),
(N'PedidoCompra', N'4', N'Fornecedores pelo nome', N'Select C.ColaboradorNr, C.Colaborador, dbo.FMPessoa(C.Pessoa, C.CNPJCPF) CNPJCPF, M.UF
 From Colaborador C Inner Join Fornecedor F On F.ColaboradorNr = C.ColaboradorNr
 Left Join Endereco E On E.CodLog = C.CodLogc Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Where C.Colaborador Like @Colaborador Order By C.Colaborador', N'Colaborador'),
(N'PedidoCompra', N'5', N'Operações comerciais do movimento', N'Select OperacaoNr, Operacao From OperacaoCVP Where MovimentoNr = @MovimentoNr And comercial = 1 And Operacao Like @Operacao Order By Operacao', N'MovimentoNr,Operacao'),
(N'PedidoCompra', N'6', N'Operação pelo nome', N'Select OperacaoNr, Operacao From OperacaoCVP Where MovimentoNr = @MovimentoNr And comercial = 1 And Operacao = @Operacao', N'MovimentoNr,Operacao'),
(N'PedidoCompra', N'7', N'Usos de CFOP', N'Select UsoNr, Uso From CFOPUso Where UsoNr > 0 And Uso Like @Uso Order By Uso', N'Uso'),
(N'PedidoCompra', N'8', N'Uso pelo nome', N'Select UsoNr, Uso From CFOPUso Where UsoNr > 0 And Uso = @Uso', N'Uso'),
(N'PedidoCompra', N'9', N'Eventos da operação', N'Select OE.*, OE.GeraFinanceiro GeraFatura, 0 CDPerfil, 0 DestNatOP, OP.Operacao NatOp
 From OperacaoEvento OE Inner Join OperacaoCVP OP On OP.MovimentoNr = OE.MovimentoNr And OP.OperacaoNr = OE.OperacaoNr
 Where OE.PVendaNr = @PVendaNr And OE.MovimentoNr = @MovimentoNr And OE.OperacaoNr = @OperacaoNr And OE.UsoNr = @UsoNr', N'PVendaNr,MovimentoNr,OperacaoNr,UsoNr'),
(N'PedidoCompra', N'10', N'Comprador', N'Select ColaboradorNr CompradorNr, Colaborador Comprador From Colaborador Where ColaboradorNr = @CompradorNr And EhEquipe = 1 And Comprar = 1', N'CompradorNr'),
(N'PedidoCompra', N'13', N'Plano de pagamento', N'Select * From PlanoPagto Where Plano = @Plano', N'Plano'),
(N'PedidoCompra', N'14', N'Planos de pagamento', N'Select Plano, Descricao, Qtde, Unidade, Ocorrencias, ParcelaP, UnidadePP, DescontoNC, Juros From PlanoPagto Where Plano Like @Plano Order By Plano', N'Plano'),
(N'PedidoCompra', N'15', N'Forma de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Where FormaPagtoNr = @FormaPagtoNr', N'FormaPagtoNr'),
(N'PedidoCompra', N'16', N'Formas de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Order By FormaPagto', N''),
(N'PedidoCompra', N'17', N'Modalidades de frete', N'Select 0 Transporte, N''Por conta do emitente'' DTransporte Union All Select 1, N''Por conta do destinatário''
 Union All Select 2, N''Por conta de terceiros'' Union All Select 9, N''Sem transporte''', N''),
(N'PedidoCompra', N'18', N'Modalidade de frete', N'Select Transporte, DTransporte From (Select 0 Transporte, N''Por conta do emitente'' DTransporte Union All Select 1, N''Por conta do destinatário''
 Union All Select 2, N''Por conta de terceiros'' Union All Select 9, N''Sem transporte'') X Where Transporte = @Transporte', N'Transporte'),
(N'PedidoCompra', N'19', N'Transportadora', N'Select ColaboradorNr TransportadoraNr, Colaborador Transportadora From Colaborador Where ColaboradorNr = @TransportadoraNr', N'TransportadoraNr'),
(N'PedidoCompra', N'20', N'Endereço de entrega pelo CEP', N'Select Top 1 E.CodLog eCodLog, Format(E.CEP, ''00000-000'') ECEP, Concat(E.Logradouro, '' '', E.Endereco) EEndereco, E.Bairro EBairro, M.Municipio EMunicipio, M.UF EUF
 From Endereco E Inner Join Municipio M On M.MunicipioNr = E.MunicipioNr Where E.CEP = @ECEP Order By E.CodLog', N'ECEP'),
(N'PedidoCompra', N'21', N'Endereço de retirada pelo CEP', N'Select Top 1 E.CodLog rCodLog, Format(E.CEP, ''00000-000'') RCEP, Concat(E.Logradouro, '' '', E.Endereco) REndereco, E.Bairro RBairro, M.Municipio RMunicipio, M.UF RUF
 From Endereco E Inner Join Municipio M On M.MunicipioNr = E.MunicipioNr Where E.CEP = @RCEP Order By E.CodLog', N'RCEP')
GO
-- The products of an order: 22 one product by code (@xWhere: code, purchasable, not suspended),
-- 23 the saved items. Both give the columns the item grid and the tax calculation (Fiscal) read;
-- the CFOP rule is the most specific one for movement, operation, use, destination and regimes.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes)
SELECT N'PedidoCompra', V.Numero, V.Descricao, Concat(N'Select PD.ProdutoNr, PD.Codigo, ', V.Colunas, N',
 OP.OperacaoNr, OP.Operacao, US.UsoNr, US.Uso, Cast(0 As int) EditaDescr, IsNull(PD.UNCom, PD.UReduzida) UNCom, Cast(1 As decimal(18, 3)) LoteMinimo, Cast(1 As decimal(18, 3)) LoteMultiplo,
 IsNull(PE.TempoReposicao, 0) TempoReposicao, Cast(IsNull(PE.PrecoCusto, 0) As decimal(18, 4)) PrecoCusto, Cast(100 As decimal(9, 2)) DescontoLimite, Cast(0 As decimal(9, 4)) CoefReducao,
 Cast(0 As decimal(9, 2)) Comissao, Cast(0 As decimal(9, 2)) Comissaog, Cast(0 As decimal(9, 2)) Comissaop, Cast(0 As decimal(18, 2)) VComissao, Cast(0 As decimal(18, 2)) VComissaog, Cast(0 As decimal(18, 2)) VComissaop,
 Cast(Null As nvarchar(60)) Especie, PD.Marca, Cast(0 As decimal(9, 2)) Frete, Cast(0 As decimal(18, 2)) VFrete, Cast(PE.Suspenso As int) Suspenso, PD.Origem OrigemNr, IsNull(PE.Fabricadopor, 0) FabricadoPor,
 CF.CFOP, Cast(Concat(CF.Grupo, CF.Codigo) As int) CDCFOP, CF.CSTICMS, CF.CSTIPI, CF.CSTPIS, CF.CSTCOFINS,
 IsNull(CF.DTICMS, 0) DTICMS, IsNull(CF.DTIPI, 0) DTIPI, IsNull(CF.DTST, 0) DTST, IsNull(CF.DTPIS, 0) DTPIS, IsNull(CF.DTCOFINS, 0) DTCOFINS, IsNull(CF.DIFALTem, 0) DTDifal,
 IsNull(CF.ICMSIPI, 0) ICMSIPI, Cast(IsNull(CF.APIS, 0) As decimal(9, 4)) APIS, Cast(IsNull(CF.ACOFINS, 0) As decimal(9, 4)) ACOFINS,
 PD.IPICodigo, IsNull(PD.TPAIPI, IsNull(TX.TPAIPI, ''%'')) TPAIPI, Cast(IsNull(PD.IPI, IsNull(TX.AIPI, 0)) As decimal(9, 4)) AIPI,
 IU.AICMSC AICMS, Cast(IsNull(IU.AICMSC, 0) As decimal(9, 2)) AICMSIntere, IR.AICMSC AICMSRInterna, Cast(IsNull(IA.AICMSC, 0) As decimal(9, 2)) AICMSAInterna,
 Cast(IsNull(IC.MVA, 0) As decimal(9, 4)) MVA, Cast(IsNull(IC.RB, 0) As decimal(9, 4)) RB, IsNull(CF.BRIPI, 0) BRIPI, IsNull(CF.BRICMS, 0) BRICMS, IsNull(CF.BRST, 0) BRST, IsNull(CF.BRPIS, 0) BRPIS, IsNull(CF.BRCOFINS, 0) BRCOFINS,
 IsNull(CF.ICMSBCPIS, 0) ICMSBCPIS, IsNull(CF.PISIPI, 0) PISIPI, IsNull(CF.STBCPIS, 0) STBCPIS, IsNull(CF.ICMSBCCOFINS, 0) ICMSBCCOFINS, IsNull(CF.COFINSIPI, 0) COFINSIPI, IsNull(CF.STBCCOFINS, 0) STBCCOFINS,
 Cast(PE.STAntecipada As int) STAntecipada, IsNull(IC.Isento, 0) ICMSIsento,
 IsNull(CF.DTIBPTAX, 0) DTIBPTAX, Cast(IsNull(TX.IBPTAX, 0) As decimal(9, 4)) IBPTAX, Cast(IsNull(IC.FCP, 0) As decimal(9, 4)) FCP, Cast(IsNull(IC.FCPST, 0) As decimal(9, 4)) FCPST,
 Cast(IsNull(CF.IPICRED, 0) As decimal(9, 4)) IPICRED, Cast(IsNull(CF.ICMSCRED, IsNull(IC.ICMSCRED, 0)) As decimal(9, 4)) ICMSCRED, Cast(IsNull(CF.PISCRED, 0) As decimal(9, 4)) PISCRED, Cast(IsNull(CF.COFINSCRED, 0) As decimal(9, 4)) COFINSCRED,
 Cast(IsNull(PD.ConteudoE, 1) As decimal(18, 6)) Conteudoe, Cast(IsNull(NullIf(PD.FatorUNTrib, 0), 1) As decimal(18, 6)) FatorUNTrib, Cast(0 As decimal(18, 4)) qTrib, Cast(0 As decimal(18, 4)) vUnTrib,
 Cast(IsNull(PD.PesoLiquido, 0) As decimal(18, 4)) PesoLiquido, Cast(IsNull(PD.PesoBruto, 0) As decimal(18, 4)) PesoBruto, Cast(0 As decimal(18, 4)) GPesoLiquido, Cast(0 As decimal(18, 4)) GPesoBruto, Cast(0 As decimal(18, 3)) Volume,
 Cast(0 As decimal(18, 2)) VRetPIS, Cast(0 As decimal(18, 2)) VRetCOFINS, Cast(0 As decimal(9, 2)) DIFALDestino, Cast(0 As decimal(9, 2)) DIFALOrigem,
 Cast(0 As decimal(18, 2)) VIPICRED, Cast(0 As decimal(18, 2)) VICMSCRED, Cast(0 As decimal(18, 2)) VPISCRED, Cast(0 As decimal(18, 2)) VCOFINSCRED
 ', V.Origem, N'
 Inner Join ProdutoEmpresa PE On PE.ProdutoNr = PD.ProdutoNr And PE.PVendaNr = @PVendaNr
 Inner Join (Select PVendaNr, CRTRNr CRTANr From PVenda) A On A.PVendaNr = @PVendaNr
 Left Join TIPI TX On TX.IPICodigo = PD.IPICodigo
 Left Join ICMSUF IU On IU.UFR = @UFR And IU.UFA = @UFA
 Left Join ICMSUF IR On IR.UFR = @UFR And IR.UFA = @UFR
 Left Join ICMSUF IA On IA.UFR = @UFA And IA.UFA = @UFA
 Left Join OperacaoCVP OP On OP.MovimentoNr = @MovimentoNr And OP.OperacaoNr = ', V.Operacao, N'
 Left Join CFOPUso US On US.UsoNr = ', V.Uso, N'
 Left Join ICMSIncentivos IC On IC.CRTNr = @CRTRNr And IC.UFR = @UFR And IC.IPICodigo = PD.IPICodigo And IC.UFA = @UFA
 Outer Apply (Select Top 1 R.CFOP, R.Grupo, R.Codigo, R.CSTICMS, R.CSTIPI, R.CSTPIS, R.CSTCOFINS, R.DTICMS, R.DTIPI, R.DTST, R.DTPIS, R.DTCOFINS, R.DIFALTem, R.ICMSIPI, R.APIS, R.ACOFINS,
   R.BRIPI, R.BRICMS, R.BRST, R.BRPIS, R.BRCOFINS, R.ICMSBCPIS, R.PISIPI, R.STBCPIS, R.ICMSBCCOFINS, R.COFINSIPI, R.STBCCOFINS, R.DTIBPTAX, R.IPICRED, R.ICMSCRED, R.PISCRED, R.COFINSCRED From CFOP R
   Where R.MovimentoNr = @MovimentoNr And R.OperacaoNr In (OP.OperacaoNr, -1) And R.UsoNr In (US.UsoNr, -1) And R.DestinoNr = @Destino
     And R.CRTRNr In (@CRTRNr, -1) And R.CRTANr In (A.CRTANr, -1) And R.FabricadoPor In (IsNull(PE.Fabricadopor, 0), -1)
     And R.STAntecipada In (Cast(PE.STAntecipada As int), -1) And R.RST In (Case When IsNull(IC.MVA, 0) > 0 Then 1 Else 0 End, -1)
     And R.BRICMS In (Case When IsNull(IC.RB, 0) > 0 Then 1 Else 0 End, -1) And R.ICMSIsento In (IsNull(IC.Isento, 0), -1)
   Order By R.OperacaoNr Desc, R.UsoNr Desc, R.CRTRNr Desc, R.CRTANr Desc, R.FabricadoPor Desc, R.STAntecipada Desc, R.RST Desc, R.BRICMS Desc, R.ICMSIsento Desc) CF
 ', V.Fim), V.Componentes
FROM (SELECT N'22' Numero, N'Produto para o pedido (@xWhere: código, compra, não suspenso)' Descricao,
 N'PD.Produto, PD.Produto ITProduto, Cast(0 As int) Item, IsNull(PD.Embalagem, IsNull(PD.UNCom, PD.UReduzida)) Embalagem, Cast(1 As decimal(18, 6)) EmbFator, Cast(Null As int) EmbTranspNr,
 Cast(1 As decimal(18, 3)) QtdeEmb, Cast(1 As decimal(18, 3)) Qtde, Cast(0 As decimal(18, 3)) QTPedidoEmb, Cast(0 As decimal(18, 3)) QTPedido,
 Cast(IsNull(PE.PrecoCusto, 0) As decimal(18, 4)) PrecoVenda, Cast(IsNull(PE.PrecoCusto, 0) As decimal(18, 4)) PrecoVendido, Cast(IsNull(PE.PrecoCusto, 0) As decimal(18, 4)) PrecoEmb,
 Cast(0 As decimal(9, 2)) ADesconto, Cast(IsNull(@DescontoNC, 0) As decimal(9, 2)) ADescontoNC, Cast(0 As decimal(18, 2)) VDesconto, Cast(0 As decimal(18, 2)) VDescontoNC, Cast(0 As decimal(18, 2)) tDesconto,
 Cast(1 As int) IndTot, Cast(0 As decimal(18, 2)) vOriginal, Cast(0 As decimal(18, 2)) VMercadoria, Cast(0 As decimal(18, 2)) BCIPI, Cast(0 As decimal(18, 2)) VIPI,
 Cast(0 As decimal(18, 2)) BCICMS, Cast(0 As decimal(18, 2)) VICMS, Cast(0 As decimal(18, 2)) BCICMSST, Cast(0 As decimal(18, 2)) VICMSST, Cast(0 As decimal(18, 2)) BCPIS, Cast(0 As decimal(18, 2)) VPIS,
 Cast(0 As decimal(18, 2)) BCCOFINS, Cast(0 As decimal(18, 2)) VCOFINS, Cast(0 As decimal(18, 2)) VFCP, Cast(0 As decimal(18, 2)) VFCPST, Cast(0 As decimal(18, 2)) VIBPTAX,
 Cast(0 As decimal(18, 2)) VDIFALDESTINO, Cast(0 As decimal(18, 2)) VDIFALORIGEM, Cast(0 As decimal(18, 2)) vfFrete, Cast(0 As decimal(18, 2)) vfSeguro, Cast(0 As decimal(18, 2)) vfAcrescimos,
 Case When Exists (Select 1 From EspQualidade EQ Where EQ.ProdutoNr = PD.ProdutoNr) Then 1 Else 0 End Inspecao' Colunas,
 N'From Produto PD' Origem, N'@OperacaoNr' Operacao, N'@UsoNr' Uso, N'@xWhere' Fim, N'PVendaNr,UFR,UFA,CRTRNr,MovimentoNr,OperacaoNr,UsoNr,Destino,DescontoNC' Componentes
 UNION ALL SELECT N'23', N'Itens do pedido',
 N'IsNull(IT.ITProduto, PD.Produto) Produto, IsNull(IT.ITProduto, PD.Produto) ITProduto, IT.Item, IT.Embalagem, Cast(IT.EmbFator As decimal(18, 6)) EmbFator, IT.EmbTranspNr,
 Cast(IT.QtdeEmb As decimal(18, 3)) QtdeEmb, Cast(IT.Qtde As decimal(18, 3)) Qtde, Cast(IT.QtdeEmb As decimal(18, 3)) QTPedidoEmb, Cast(IT.Qtde As decimal(18, 3)) QTPedido,
 Cast(IT.PrecoVenda As decimal(18, 4)) PrecoVenda, Cast(IT.PrecoVendido As decimal(18, 4)) PrecoVendido, Cast(IT.PrecoEmb As decimal(18, 4)) PrecoEmb,
 Cast(IT.ADesconto As decimal(9, 2)) ADesconto, Cast(IT.ADescontoNC As decimal(9, 2)) ADescontoNC, Cast(IT.VDesconto As decimal(18, 2)) VDesconto, Cast(0 As decimal(18, 2)) VDescontoNC,
 Cast(IT.VDesconto * IT.Qtde As decimal(18, 2)) tDesconto, IsNull(IT.IndTot, 1) IndTot, Cast(IT.VOriginal As decimal(18, 2)) vOriginal, Cast(IT.VMercadoria As decimal(18, 2)) VMercadoria,
 Cast(IT.BCIPI As decimal(18, 2)) BCIPI, Cast(IT.VIPI As decimal(18, 2)) VIPI, Cast(IT.BCICMS As decimal(18, 2)) BCICMS, Cast(IT.VICMS As decimal(18, 2)) VICMS,
 Cast(IT.BCICMSST As decimal(18, 2)) BCICMSST, Cast(IT.VICMSST As decimal(18, 2)) VICMSST, Cast(IT.BCPIS As decimal(18, 2)) BCPIS, Cast(IT.VPIS As decimal(18, 2)) VPIS,
 Cast(IT.BCCOFINS As decimal(18, 2)) BCCOFINS, Cast(IT.VCOFINS As decimal(18, 2)) VCOFINS, Cast(IT.VFCP As decimal(18, 2)) VFCP, Cast(IT.VFCPST As decimal(18, 2)) VFCPST, Cast(0 As decimal(18, 2)) VIBPTAX,
 Cast(IT.VDIFALDestino As decimal(18, 2)) VDIFALDESTINO, Cast(IT.VDIFALOrigem As decimal(18, 2)) VDIFALORIGEM,
 Cast(IT.vfFrete As decimal(18, 2)) vfFrete, Cast(IT.vfSeguro As decimal(18, 2)) vfSeguro, Cast(IT.vfAcrescimos As decimal(18, 2)) vfAcrescimos, IsNull(IT.Inspecao, 0) Inspecao',
 N'From PedidoCItem IT Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr', N'IT.OperacaoNr', N'IT.UsoNr', N'Where IT.Serie = @Serie And IT.PedidoNr = @PedidoNr Order By IT.Item',
 N'Serie,PedidoNr,PVendaNr,UFR,UFA,CRTRNr,MovimentoNr,Destino') V
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'PedidoCompra', N'24', N'Produtos de compra pelo código ou descrição', N'Select PD.Codigo, PD.Produto, PD.UReduzida, IsNull(PE.PrecoCusto, 0) PrecoVenda
 From Produto PD Inner Join ProdutoEmpresa PE On PE.ProdutoNr = PD.ProdutoNr And PE.PVendaNr = @PVendaNr
 Where PE.HCompra = 1 And PE.Suspenso = 0 And (PD.Codigo Like @Codigo Or PD.Produto Like @Codigo) Order By PD.Codigo', N'Codigo,PVendaNr'),
(N'PedidoCompra', N'25', N'Documentos referenciados do pedido', N'Select Doc, DocumentoNr, DocNFe, DocChave, DocModelo, DocSerie, DocNumero, DocData From PedidoDocRef
 Where PVendaNr = @PVendaNr And MovimentoNr = @MovimentoNr And Serie = @Serie And PedidoNr = @PedidoNr Order By DocumentoNr', N'PVendaNr,MovimentoNr,Serie,PedidoNr'),
(N'PedidoCompra', N'26', N'Documento pela chave', N'Select Top 1 DocModelo, DocSerie, DocNumero, DocData From PedidoDocRef Where DocChave = @DocChave', N'DocChave'),
(N'PedidoCompra', N'27', N'Títulos em aberto do fornecedor', N'Select PG.PagarNr, PT.Parcela, PT.Vencimento, PT.Valor From PGTitulos PT Inner Join Pagar PG On PG.PagarNr = PT.PagarNr
 Where PG.ColaboradorNr = @ColaboradorNr And PG.Cancelado = 0 And PT.RecebidoEm Is Null Order By PT.Vencimento', N'ColaboradorNr'),
(N'PedidoCompra', N'29', N'Relatórios do pedido', N'Select Descricao, Report, Params From Relatorio Where Form = :Form: Order By Descricao', N'Form'),
(N'PedidoCompra', N'30', N'Pedido de compra (relatório: cabeçalho)', N'Select PC.Serie, PC.PedidoNr, PC.EmitidoEm, PC.PrevisaoEntrega, PV.PVenda, C.Colaborador Fornecedor, dbo.FMPessoa(C.Pessoa, C.CNPJCPF) CNPJCPF,
 CP.Colaborador Comprador, PC.Plano, PC.VMercadoria, PC.Frete, PC.VIPI, PC.VFiscal, PC.Notas
 From PedidoCompra PC Inner Join PVenda PV On PV.PVendaNr = PC.PVendaNr Inner Join Colaborador C On C.ColaboradorNr = PC.ColaboradorNr
 Left Join Colaborador CP On CP.ColaboradorNr = PC.CompradorNr Where PC.Serie = :Serie: And PC.PedidoNr = :PedidoNr:', N'Serie,PedidoNr'),
(N'PedidoCompra', N'31', N'Pedido de compra (relatório: itens)', N'Select IT.Item, PD.Codigo, IsNull(IT.ITProduto, PD.Produto) Produto, IT.Embalagem, IT.Qtde, IT.PrecoVendido, IT.VIPI, IT.VMercadoria
 From PedidoCItem IT Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr Where IT.Serie = :Serie: And IT.PedidoNr = :PedidoNr: Order By IT.Item', N'Serie,PedidoNr')
GO

-- Purchase invoicing (FATCompras): a released order (-1) that bills (GeraFatura) with its company's
-- bank and holiday calendar, the invoice document, the plan, cost centre, project, payment form and
-- the payables' default accounts (ContasPadrao 2).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'FATCompras', N'1', N'Pedido de compra a faturar', N'Select PC.Serie, PC.PedidoNr, PC.PVendaNr, PV.NomeCurto PVenda, PC.ColaboradorNr, C.Colaborador, PC.VFiscal ComprovanteVl, PC.VFiscal vFinanceiro,
 PC.Plano, PP.Descricao, PP.Juros, PC.DTPrimeira, PC.DTPrimeira oDTPrimeira, PC.VLEntrada, Cast(0 As decimal(18, 2)) VLReceber, Cast(0 As decimal(18, 2)) TributoRetido,
 PC.FormaPagtoNr, FP.FormaPagto, PC.CDCNr, CD.CDC, IsNull(CD.DSCDC, '''') DSCDC, PC.ProjetoNr, PJ.Projeto, PJ.DSProjeto, BC.BancoNr, PV.BancoContaNr, PV.CalendarioNr,
 PC.ComprovanteTP, CP.Comprovante, CP.TituloTP, PC.ComprovanteSerie, PC.ComprovanteNr, IsNull(PC.ComprovanteDT, Cast(GetDate() As date)) ComprovanteDT
 From PedidoCompra PC Inner Join PVenda PV On PV.PVendaNr = PC.PVendaNr Inner Join Colaborador C On C.ColaboradorNr = PC.ColaboradorNr
 Left Join BancoConta BC On BC.BancoContaNr = PV.BancoContaNr Left Join PlanoPagto PP On PP.Plano = PC.Plano Left Join FormaPagto FP On FP.FormaPagtoNr = PC.FormaPagtoNr
 Left Join CDC CD On CD.CDCNr = PC.CDCNr Left Join Projeto PJ On PJ.ProjetoNr = PC.ProjetoNr Left Join Comprovantes CP On CP.ComprovanteTP = PC.ComprovanteTP
 Where PC.Serie = @Serie And PC.PedidoNr = @PedidoNr And PC.ComprovanteStatus = -1 And PC.GeraFatura = 1
   And PC.PVendaNr In (Select PVendaNr From UsuarioPVenda Where UsuarioNr = @UsuarioNr)', N'Serie,PedidoNr,UsuarioNr'),
(N'FATCompras', N'2', N'Plano de pagamento', N'Select * From PlanoPagto Where Plano = @Plano', N'Plano'),
(N'FATCompras', N'3', N'Planos de pagamento', N'Select Plano, Descricao, Ocorrencias, Juros From PlanoPagto Where Plano Like @Plano Order By Plano', N'Plano'),
(N'FATCompras', N'4', N'Documento', N'Select Comprovante, TituloTP From Comprovantes Where ComprovanteTP = @ComprovanteTP And TituloTP Is Not Null', N'ComprovanteTP'),
(N'FATCompras', N'5', N'Documentos', N'Select ComprovanteTP, Comprovante, TituloTP From Comprovantes Where TituloTP Is Not Null Order By ComprovanteTP', N''),
(N'FATCompras', N'6', N'Centro de custo', N'Select CDCNr, CDC, DSCDC From CDC Where CDC = @CDC And Suspenso = 0', N'CDC'),
(N'FATCompras', N'7', N'Centros de custo', N'Select CDCNr, CDC, DSCDC From CDC Where Suspenso = 0 And CDC Like @CDC Order By CDC', N'CDC'),
(N'FATCompras', N'8', N'Projeto', N'Select ProjetoNr, Projeto, DSProjeto From Projeto Where Projeto = @Projeto', N'Projeto'),
(N'FATCompras', N'9', N'Forma de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Where FormaPagtoNr = @FormaPagtoNr', N'FormaPagtoNr'),
(N'FATCompras', N'10', N'Formas de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Order By FormaPagto', N''),
(N'FATCompras', N'11', N'Contas padrão dos títulos a pagar', N'Select CP.CTTransacaoNr, T.ContaContabil CTTransacao, CP.CTJuroMultaNr, J.ContaContabil CTJuroMulta,
 CP.CTDescontoNr, D.ContaContabil CTDesconto, CP.CTTaxaNr, X.ContaContabil CTTaxa
 From ContasPadrao CP Left Join PlanoConta T On T.ContaContabilNr = CP.CTTransacaoNr Left Join PlanoConta J On J.ContaContabilNr = CP.CTJuroMultaNr
 Left Join PlanoConta D On D.ContaContabilNr = CP.CTDescontoNr Left Join PlanoConta X On X.ContaContabilNr = CP.CTTaxaNr Where CP.MovimentoNr = 2', N'PVendaNr'),
(N'FATCompras', N'12', N'Conta de transação', N'Select ContaContabilNr CTTransacaoNr From PlanoConta Where Plano = ''0'' And ContaContabil = @CTTransacao', N'CTTransacao'),
(N'FATCompras', N'13', N'Conta de juros e multa', N'Select ContaContabilNr CTJuroMultaNr From PlanoConta Where Plano = ''0'' And ContaContabil = @CTJuroMulta', N'CTJuroMulta'),
(N'FATCompras', N'14', N'Conta de desconto', N'Select ContaContabilNr CTDescontoNr From PlanoConta Where Plano = ''0'' And ContaContabil = @CTDesconto', N'CTDesconto'),
(N'FATCompras', N'15', N'Conta de taxa', N'Select ContaContabilNr CTTaxaNr From PlanoConta Where Plano = ''0'' And ContaContabil = @CTTaxa', N'CTTaxa')
GO

-- Purchase requisition (ReqCompra): company, requisition with its items, products to buy, projects.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'ReqCompra', N'1', N'Empresa do usuário', N'Select PV.PVendaNr, PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr = PV.PVendaNr
 Where PV.PVendaNr = @PVendaNr And UP.UsuarioNr = @UsuarioNr', N'PVendaNr,UsuarioNr'),
(N'ReqCompra', N'2', N'Requisição de compra', N'Select RC.PVendaNr, PV.NomeCurto PVenda, RC.Serie, RC.RCNr, U.Nome Solicitante, RC.EmitidoEm, RC.PrevisaoEntrega,
 RC.ProjetoNr, PJ.Projeto, RC.Notas, RC.Status
 From ReqCompra RC Inner Join PVenda PV On PV.PVendaNr = RC.PVendaNr Left Join Usuarios U On U.UsuarioNr = RC.UsuarioNr Left Join Projeto PJ On PJ.ProjetoNr = RC.ProjetoNr
 Where RC.Serie = @Serie And RC.RCNr = @RCNr And RC.PVendaNr In (Select PVendaNr From UsuarioPVenda Where UsuarioNr = @UsuarioNr)', N'Serie,RCNr,UsuarioNr'),
(N'ReqCompra', N'3', N'Itens da requisição', N'Select IT.Serie, IT.RCNr, IT.Item, IT.ProdutoNr, PD.Codigo, IsNull(IT.ITProduto, PD.Produto) Produto, IT.ITProduto, IsNull(PD.UNCom, PD.UReduzida) UNCom,
 IT.Qtde, Cast(0 As int) EditaDescr, Cast(1 As decimal(18, 3)) LoteEMinimo, Cast(1 As decimal(18, 3)) LoteMultiploE
 From ReqCItem IT Inner Join ReqCompra RC On RC.Serie = IT.Serie And RC.RCNr = IT.RCNr Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr
 Where RC.PVendaNr = @PVendaNr And IT.Serie = @Serie And IT.RCNr = @RCNr Order By IT.Item', N'PVendaNr,Serie,RCNr'),
(N'ReqCompra', N'4', N'Produto de compra pelo código', N'Select PD.ProdutoNr, PD.Codigo, PD.Produto, IsNull(PD.UNCom, PD.UReduzida) UNCom, Cast(0 As int) EditaDescr,
 Cast(1 As decimal(18, 3)) LoteEMinimo, Cast(1 As decimal(18, 3)) LoteMultiploE
 From Produto PD Inner Join ProdutoEmpresa PE On PE.ProdutoNr = PD.ProdutoNr And PE.PVendaNr = @PVendaNr
 Where PD.Codigo = @Codigo And PE.HCompra = 1 And PE.Suspenso = 0', N'Codigo,PVendaNr'),
(N'ReqCompra', N'5', N'Produto de compra pela descrição', N'Select PD.ProdutoNr, PD.Codigo, PD.Produto, IsNull(PD.UNCom, PD.UReduzida) UNCom, Cast(0 As int) EditaDescr,
 Cast(1 As decimal(18, 3)) LoteEMinimo, Cast(1 As decimal(18, 3)) LoteMultiploE
 From Produto PD Inner Join ProdutoEmpresa PE On PE.ProdutoNr = PD.ProdutoNr And PE.PVendaNr = @PVendaNr
 Where PD.Produto = @Produto And PE.HCompra = 1 And PE.Suspenso = 0', N'Produto,PVendaNr'),
(N'ReqCompra', N'6', N'Produtos de compra', N'Select PD.Codigo, PD.Produto, IsNull(PD.UNCom, PD.UReduzida) UNCom
 From Produto PD Inner Join ProdutoEmpresa PE On PE.ProdutoNr = PD.ProdutoNr And PE.PVendaNr = @PVendaNr
 Where PE.HCompra = 1 And PE.Suspenso = 0 And (PD.Codigo Like @Codigo Or PD.Produto Like @Codigo) Order By PD.Codigo', N'Codigo,PVendaNr'),
(N'ReqCompra', N'7', N'Produtos de compra pela descrição', N'Select PD.Codigo, PD.Produto, IsNull(PD.UNCom, PD.UReduzida) UNCom
 From Produto PD Inner Join ProdutoEmpresa PE On PE.ProdutoNr = PD.ProdutoNr And PE.PVendaNr = @PVendaNr
 Where PE.HCompra = 1 And PE.Suspenso = 0 And PD.Produto Like @Produto Order By PD.Produto', N'Produto,PVendaNr'),
(N'ReqCompra', N'8', N'Projeto', N'Select ProjetoNr, Projeto, DSProjeto From Projeto Where Projeto = @Projeto', N'Projeto'),
(N'ReqCompra', N'9', N'Projetos', N'Select ProjetoNr, Projeto, DSProjeto From Projeto Where Projeto Like @Projeto Order By Projeto', N'Projeto')
GO

-- Purchase management (GestaoCompras): look-ups of its filters, the label types and the labels of an
-- order's items (ETQ: PrintETQ's Query cell names ETQPedido; the screen writes the selected order's
-- Serie and PedidoNr into it), and the searches. A search's number is view_n[_status]: the view (PD
-- orders, PR products bought, FN purchases by supplier, RQ products of the requisitions sent for
-- approval), n the sum of the qnumber of the filled filters (company 1, supplier 2, buyer 4,
-- operations 8, uses 16; RQ takes the company only) and the status typed (0 drafts, 1 in portfolio,
-- 2 invoiced, 5 cancelled; its codes come in @InStatus; only a search of the drafts releases). Each
-- search row holds its filters' WHERE and names its view's model row (Modelo), whose :Wherex: it
-- fills; the period (De, Ate) is in every model; the chart of a search is XML\CH<layout>.xml
-- (JSONParam chart).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'GestaoCompras', N'Empresa', N'Empresa', N'Select PVenda From PVenda Where PVendaNr = @PVendaNr', N'PVendaNr'),
(N'GestaoCompras', N'Fornecedor', N'Fornecedor', N'Select C.Colaborador From Colaborador C Inner Join Fornecedor F On F.ColaboradorNr = C.ColaboradorNr Where C.ColaboradorNr = @ColaboradorNr', N'ColaboradorNr'),
(N'GestaoCompras', N'Fornecedores', N'Fornecedores pelo nome', N'Select C.ColaboradorNr, C.Colaborador From Colaborador C Inner Join Fornecedor F On F.ColaboradorNr = C.ColaboradorNr Where C.Colaborador Like @Colaborador Order By C.Colaborador', N'Colaborador'),
(N'GestaoCompras', N'Comprador', N'Comprador', N'Select Colaborador Comprador From Colaborador Where ColaboradorNr = @CompradorNr And EhEquipe = 1 And Comprar = 1', N'CompradorNr'),
(N'GestaoCompras', N'Situacao', N'Situação dos pedidos', N'Select pdStatus From (Select 0 pdStatusNr, N''Rascunhos'' pdStatus Union All Select 1, N''Em carteira'' Union All Select 2, N''Faturados'' Union All Select 5, N''Cancelados'') S Where pdStatusNr = @pdStatusNr', N'pdStatusNr'),
(N'GestaoCompras', N'Situacoes', N'Situações dos pedidos', N'Select 0 pdStatusNr, N''Rascunhos'' pdStatus Union All Select 1, N''Em carteira'' Union All Select 2, N''Faturados'' Union All Select 5, N''Cancelados''', N''),
(N'GestaoCompras', N'ETQ', N'Etiquetas', N'Select EtiquetaNr, Etiqueta, N''GestaoCompras;ETQPedido'' Query From Etiqueta Order By Etiqueta', N'UsuarioNr'),
(N'GestaoCompras', N'ETQPedido', N'Etiquetas dos itens do pedido', N'Select PD.Codigo, IsNull(PD.CodigoBarra, PD.Codigo) CodigoBarra, IsNull(IT.ITProduto, PD.Produto) Produto, IT.Qtde,
 Cast(ET.Contador + Row_Number() Over (Order By IT.Item) As int) Contador
 From PedidoCItem IT Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr Cross Join Etiqueta ET
 Where ET.EtiquetaNr = @EtiquetaNr And IT.Serie = @Serie And IT.PedidoNr = Cast(Replace(''@PedidoNr'', '','', ''.'') As decimal(12, 2)) Order By IT.Item', N'Serie,PedidoNr'),
(N'GestaoCompras', N'PD', N'Pedidos de compra (modelo)', N'Select PC.Serie, PC.PedidoNr, PC.EmitidoEm, PC.PrevisaoEntrega, PC.PVendaNr, PC.ColaboradorNr, C.Colaborador, CP.Colaborador Comprador,
 OP.Operacao, PC.VMercadoria, PC.VFiscal, PC.ComprovanteNr, PC.ComprovanteStatus, Case PC.ComprovanteStatus When -2 Then N''Rascunho'' When -1 Then N''Carteira''
 When 100 Then N''Faturado'' When 150 Then N''Faturado Fora Prazo'' When 101 Then N''Cancelado'' When 151 Then N''Cancelado Fora Prazo'' Else N'''' End Situacao
 From PedidoCompra PC Inner Join Colaborador C On C.ColaboradorNr = PC.ColaboradorNr Left Join Colaborador CP On CP.ColaboradorNr = PC.CompradorNr
 Left Join OperacaoCVP OP On OP.MovimentoNr = PC.MovimentoNr And OP.OperacaoNr = PC.OperacaoNr
 Where (@De Is Null Or PC.EmitidoEm >= @De) And (@Ate Is Null Or PC.EmitidoEm < DateAdd(day, 1, @Ate)) And :Wherex:
 Order By PC.EmitidoEm, PC.Serie, PC.PedidoNr', N''),
(N'GestaoCompras', N'PR', N'Produtos comprados (modelo)', N'Select PD.Codigo, PD.Produto, IsNull(PD.UNCom, PD.UReduzida) UNCom, Sum(IT.Qtde) Qtde, Sum(IT.VMercadoria) VMercadoria,
 Cast(Sum(IT.VMercadoria) / NullIf(Sum(IT.Qtde), 0) As decimal(18, 4)) PrecoVendido, Count(Distinct Concat(PC.Serie, ''-'', PC.PedidoNr)) Pedidos
 From PedidoCompra PC Inner Join PedidoCItem IT On IT.Serie = PC.Serie And IT.PedidoNr = PC.PedidoNr Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr
 Where (@De Is Null Or PC.EmitidoEm >= @De) And (@Ate Is Null Or PC.EmitidoEm < DateAdd(day, 1, @Ate)) And :Wherex:
 Group By PD.Codigo, PD.Produto, IsNull(PD.UNCom, PD.UReduzida) Order By PD.Codigo', N''),
(N'GestaoCompras', N'FN', N'Compras por fornecedor (modelo)', N'Select PC.ColaboradorNr, C.Colaborador, Count(*) Pedidos, Sum(PC.VMercadoria) VMercadoria, Sum(PC.VFiscal) VFiscal,
 Min(PC.EmitidoEm) Primeiro, Max(PC.EmitidoEm) Ultimo
 From PedidoCompra PC Inner Join Colaborador C On C.ColaboradorNr = PC.ColaboradorNr
 Where (@De Is Null Or PC.EmitidoEm >= @De) And (@Ate Is Null Or PC.EmitidoEm < DateAdd(day, 1, @Ate)) And :Wherex:
 Group By PC.ColaboradorNr, C.Colaborador Order By C.Colaborador', N''),
(N'GestaoCompras', N'RQ', N'Produtos das requisições (modelo)', N'Select PD.Codigo, PD.Produto, IsNull(PD.UNCom, PD.UReduzida) UNCom, Sum(IT.Qtde) Qtde, Count(Distinct PC.RCNr) Requisicoes,
 Min(PC.PrevisaoEntrega) Necessaria
 From ReqCompra PC Inner Join ReqCItem IT On IT.Serie = PC.Serie And IT.RCNr = PC.RCNr Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr
 Where PC.Status = 2 And (@De Is Null Or PC.EmitidoEm >= @De) And (@Ate Is Null Or PC.EmitidoEm < DateAdd(day, 1, @Ate)) And :Wherex:
 Group By PD.Codigo, PD.Produto, IsNull(PD.UNCom, PD.UReduzida) Order By PD.Codigo', N'')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam, Modelo)
SELECT N'GestaoCompras', Concat(V.Visao, '_', E.b + C.b + D.b + O.b + U.b, S.Sufixo), Concat(V.Titulo, ': filtros ', E.b + C.b + D.b + O.b + U.b, S.Sufixo),
 Concat(Case When E.b = 1 Then 'PC.PVendaNr = @PVendaNr And ' Else '' End, Case When C.b = 2 Then 'PC.ColaboradorNr = @ColaboradorNr And ' Else '' End,
  Case When D.b = 4 Then 'PC.CompradorNr = @CompradorNr And ' Else '' End,
  Case When O.b = 8 Then 'CharIndex(Concat('','', Format(PC.OperacaoNr, ''000''), '',''), Concat('','', @OperacaoNr, '','')) > 0 And ' Else '' End,
  Case When U.b = 16 Then 'CharIndex(Concat('','', Format(PC.UsoNr, ''000''), '',''), Concat('','', @UsoNr, '','')) > 0 And ' Else '' End,
  Case When S.Sufixo <> '' Then 'CharIndex(Concat('','', Format(PC.ComprovanteStatus, ''000''), '',''), Concat('','', @InStatus, '','')) > 0 And ' Else '' End, '1 = 1'),
 N'PVendaNr,ColaboradorNr,CompradorNr,OperacaoNr,UsoNr,De,Ate,InStatus',
 Concat('{"layout":"', V.Layout, '","header":"', V.Titulo, Case When E.b = 1 Then ' - [PVenda]' Else '' End, Case When C.b = 2 Then ' - [Colaborador]' Else '' End,
  Case When D.b = 4 Then ' - [Comprador]' Else '' End, Case When O.b = 8 Then ' - [HOperacao]' Else '' End, Case When U.b = 16 Then ' - [HUso]' Else '' End,
  Case When S.Sufixo <> '' Then ' - [pdStatus]' Else '' End, '","fixedcol":"', V.Fixa, '","rowtotal":1,"xorder":",', V.Fixa, '","botoeira":"', V.Botoes, Case When V.Visao = 'PD' And S.Sufixo = '_0' Then ',cmdLiberaCarteira' Else '' End, '","chart":"CH', V.Layout, '"}'),
 V.Visao
FROM (SELECT 'PD' Visao, N'Pedidos de Compra' Titulo, 'GCPedidos' Layout, 'PedidoNr' Fixa, 'cmdOrigem,cmdExcel,cmdChart,cmdEtiqueta' Botoes
      UNION ALL SELECT 'PR', N'Produtos Comprados', 'GCProdutos', 'Produto', 'cmdExcel,cmdChart,cmdIntegrar'
      UNION ALL SELECT 'FN', N'Compras por Fornecedor', 'GCFornecedores', 'Colaborador', 'cmdExcel,cmdChart'
      UNION ALL SELECT 'RQ', N'Produtos Requisitados', 'GCRequisicoes', 'Produto', 'cmdExcel,cmdChart,cmdIntegrar') V
 CROSS JOIN (SELECT 0 b UNION ALL SELECT 1) E CROSS JOIN (SELECT 0 b UNION ALL SELECT 2) C
 CROSS JOIN (SELECT 0 b UNION ALL SELECT 4) D CROSS JOIN (SELECT 0 b UNION ALL SELECT 8) O CROSS JOIN (SELECT 0 b UNION ALL SELECT 16) U
 CROSS JOIN (SELECT '' Sufixo UNION ALL SELECT '_0' UNION ALL SELECT '_1' UNION ALL SELECT '_2' UNION ALL SELECT '_5') S
 WHERE V.Visao <> 'RQ' Or (C.b + D.b + O.b + U.b = 0 And S.Sufixo = '')
GO

-- Purchase quotation (CotacaoCompra): a quotation is a purchase order (PedidoCompra, numbered as
-- one) that enters the portfolio (-1) when saved; its look-ups and items are the order screen's
-- queries (the dictionary names them), CotacaoNr finds it by number with all the order's data.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes)
SELECT N'CotacaoCompra', N'1', N'Cotação (pedido de compra) com empresa, fornecedor e entrega',
 Replace(Replace(Query, N'Select PC.*,', N'Select PC.*, PC.PedidoNr CotacaoNr,'), N'PC.PedidoNr = @PedidoNr', N'PC.PedidoNr = @CotacaoNr'), N'Serie,CotacaoNr,UsuarioNr'
FROM FormQuery WHERE Consulta = N'PedidoCompra' AND Numero = N'1'
GO

-- Incoming inspection (InspecaoEnt, old-style; :name: takes the control's value): company (1, 2),
-- the items to inspect of the company's received orders (3: invoiced by FATCompras or with a receipt
-- date, inspected on receipt and not yet inspected), their products' quality specifications (4), the
-- inspector (5, 6), the receipt's document already in stock under the inspection (7), stock locations
-- (8, 9). Setting 8100 is the location that takes the rejected items.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'InspecaoEnt', N'1', N'Empresa do usuário', N'Select PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where PV.PVendaNr=:PVendaNr: And UP.UsuarioNr=:UsuarioNr:', N'PVendaNr,UsuarioNr'),
(N'InspecaoEnt', N'2', N'Empresas do usuário', N'Select PV.PVendaNr, PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where UP.UsuarioNr=:UsuarioNr: Order By PV.PVendaNr', N'UsuarioNr'),
(N'InspecaoEnt', N'3', N'Itens recebidos a inspecionar', N'Select PC.Serie, PC.PedidoNr, IT.Item PedidoItem, C.Colaborador Fornecedor, PD.Codigo, IsNull(IT.ITProduto, PD.Produto) Produto, PD.UReduzida,
 IT.Qtde, Cast(Null As int) LocalNr, '''' nLote, Cast(IsNull(IT.PrecoVendido, 0) As decimal(18, 4)) PrecoCusto, Cast(IT.Qtde * IsNull(IT.PrecoVendido, 0) As decimal(18, 4)) CustoTotal,
 Cast(0 As bit) Inspecionado, Cast(0 As bit) Liberado, IT.ProdutoNr, Cast(Null As decimal(18, 0)) OcorrenciaNr, Cast(Null As int) Item
 From PedidoCompra PC Inner Join PedidoCItem IT On IT.Serie=PC.Serie And IT.PedidoNr=PC.PedidoNr Inner Join Produto PD On PD.ProdutoNr=IT.ProdutoNr
 Left Join Colaborador C On C.ColaboradorNr=PC.ColaboradorNr
 Where PC.PVendaNr=:PVendaNr: And (PC.DTRecebimento Is Not Null Or PC.ComprovanteStatus In (100, 150)) And IT.Inspecao=1 And IsNull(IT.Inspecionado, 0)=0
 Order By PC.Serie, PC.PedidoNr, IT.Item', N'PVendaNr'),
(N'InspecaoEnt', N'4', N'Especificações de qualidade dos itens a inspecionar', N'Select EQ.ProdutoNr, EQ.Item, EQ.Especificacao, EQ.Metodo, EQ.Instrumento, EQ.Unidade, EQ.ValorMin, EQ.ValorMax
 From EspQualidade EQ Where EQ.ProdutoNr In (Select IT.ProdutoNr From PedidoCompra PC Inner Join PedidoCItem IT On IT.Serie=PC.Serie And IT.PedidoNr=PC.PedidoNr
 Where PC.PVendaNr=:PVendaNr: And (PC.DTRecebimento Is Not Null Or PC.ComprovanteStatus In (100, 150)) And IT.Inspecao=1 And IsNull(IT.Inspecionado, 0)=0)
 Order By EQ.ProdutoNr, EQ.Item', N'PVendaNr'),
(N'InspecaoEnt', N'5', N'Inspetor', N'Select Nome Inspetor From Usuarios Where UsuarioNr=:InspetorNr: And Excluido=0', N'InspetorNr'),
(N'InspecaoEnt', N'6', N'Inspetores', N'Select UsuarioNr InspetorNr, Nome Inspetor From Usuarios Where Excluido=0 Order By Nome', N''),
(N'InspecaoEnt', N'7', N'Documento do recebimento já lançado no estoque', N'Select MV.OcorrenciaNr DocEstoque From MVEstoque MV Where MV.PVendaNr=:PVendaNr: And MV.OperacaoNr=:OperacaoNr: And MV.ComprovanteNr=:ComprovanteNr:', N'PVendaNr,OperacaoNr,ComprovanteNr'),
(N'InspecaoEnt', N'8', N'Local de estoque', N'Select LocalNr From EstoqueLocal Where LocalNr=:LocalNr: And Suspenso=0', N'LocalNr'),
(N'InspecaoEnt', N'9', N'Locais de estoque', N'Select LocalNr, Local From EstoqueLocal Where Suspenso=0 Order By Local', N'')
GO
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo) VALUES
(8100, 0, '', N'Local de estoque dos itens rejeitados na inspeção de entrada', 'Int32', N'Compras')
GO
