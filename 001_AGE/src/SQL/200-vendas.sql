-- Sales: orders (PedidoVenda, its items, referenced documents and XML), price tables,
-- markup tables, commissions and returns; the numbering of orders (Contadores) and the stored
-- queries of the sales screens (FormQuery).

-- An order: a sale (MovimentoNr 1) or a return (2) of a company (PVendaNr) to a customer, numbered
-- per serie from Contadores; a balance order takes a fraction of the original number (1520.01).
-- Order numbers are float, like the counter they come from: a whole one reads 1520, as the code
-- joins and compares it (Concat(Serie, PedidoNr), file names, filters), not 1520.00.
CREATE TABLE PedidoVenda (
    Serie smallint NOT NULL,
    PedidoNr float NOT NULL,
    PVendaNr int NOT NULL,
    MovimentoNr int NOT NULL,
    FinalidadeNr int NULL,
    OperacaoNr int NULL,
    UsoNr int NULL,
    ColaboradorNr int NULL,
    VendedorNr int NULL,
    GerenteNr int NULL,
    UsuarioNr int NULL,
    EmitidoEm datetime NULL,
    PrevisaoEntrega datetime NULL,
    DTPrimeira datetime NULL,
    TabelaPrecoNr int NULL,
    Plano nvarchar(20) NULL,
    FormaPagtoNr int NULL,
    VLEntrada decimal(18, 2) NULL,
    Transporte int NULL,
    TransportadoraNr int NULL,
    ChapaVeiculo nvarchar(10) NULL,
    Frete decimal(18, 2) NULL,
    Seguro decimal(18, 2) NULL,
    Acrescimos decimal(18, 2) NULL,
    DescontoNC decimal(9, 2) NULL,
    VDescontoNC decimal(18, 2) NULL,
    VFiscal decimal(18, 2) NULL,
    VMercadoria decimal(18, 2) NULL,
    VOriginal decimal(18, 2) NULL,
    VDesconto decimal(18, 2) NULL,
    VIPI decimal(18, 2) NULL,
    BCICMS decimal(18, 2) NULL,
    VICMS decimal(18, 2) NULL,
    BCICMSST decimal(18, 2) NULL,
    VICMSST decimal(18, 2) NULL,
    VFCP decimal(18, 2) NULL,
    VFCPST decimal(18, 2) NULL,
    VPIS decimal(18, 2) NULL,
    VCOFINS decimal(18, 2) NULL,
    VComissao decimal(18, 2) NULL,
    PesoLiquido decimal(18, 4) NULL,
    PesoBruto decimal(18, 4) NULL,
    Volume decimal(18, 3) NULL,
    VolumeNr nvarchar(20) NULL,
    Especie nvarchar(60) NULL,
    Marca nvarchar(60) NULL,
    PedidoCliente nvarchar(20) NULL,
    CPFiscal nvarchar(max) NULL,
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
    -- The CNPJ of who receives the goods (a return's delivery data).
    ECNPJCPF nvarchar(18) NULL,
    CDPerfil int NULL,
    GeraFatura int NULL,
    GeraEstoque int NULL,
    GeraComissao int NULL,
    GeraFrete int NULL,
    FATLinha int NULL,
    DestNatOP int NULL,
    NatOp nvarchar(60) NULL,
    ComprovanteStatus int NULL,
    ComprovanteTP int NULL,
    ComprovanteSerie nvarchar(5) NULL,
    ComprovanteNr decimal(12, 0) NULL,
    ComprovanteChave nvarchar(44) NULL,
    ComprovanteModelo nvarchar(5) NULL,
    ComprovanteCStatus int NULL,
    ComprovanteDT datetime NULL,
    ComprovanteHEmissao nvarchar(10) NULL,
    ComprovanteHSaida nvarchar(10) NULL,
    ComprovanteSaida datetime NULL,
    ComprovanteProtocolo nvarchar(20) NULL,
    ComprovanteRecibo nvarchar(20) NULL,
    ComprovanteTEmissao int NULL,
    MsgStatus nvarchar(max) NULL,
    NFESerie smallint NULL,
    NFENr float NULL,
    NFEChave nvarchar(44) NULL,
    NFEMotivo nvarchar(255) NULL,
    Status int NULL,
    TransacaoNr int NULL,
    CanceladoEm datetime NULL,
    UserCancel int NULL,
    LiberadoCEm datetime NULL,
    LiberadoCPor int NULL,
    LiberadoRegras int NULL,
    LiberadoREm datetime NULL,
    LiberadoRPor int NULL,
    Reservado int NULL,
    Entregue int NULL,
    FreteCusto decimal(18, 2) NULL,
    DTEmbarque datetime NULL,
    SerieOEmbarque smallint NULL,
    OEmbarque decimal(12, 0) NULL,
    SerieRomaneio smallint NULL,
    Romaneio decimal(12, 0) NULL,
    RomaneioItem int NULL,
    SerieMDFe smallint NULL,
    MDFeNr decimal(12, 0) NULL,
    IDWWW nvarchar(60) NULL,
    -- Purchasing: the purchase order an entry order was generated from (PedidoCompra's
    -- ShowNFEntrada) and whether its taxes are calculated by the program (CalcAut = 1).
    SerieC smallint NULL,
    PedidoNrC float NULL,
    CalcAut int NULL,
    -- Invoicing (FATVendas): who invoiced the order and when, and whether its XML is in PedidoVXML.
    UserFat int NULL,
    FaturadoEm datetime NULL,
    XMLInBD int NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_PedidoVenda PRIMARY KEY (Serie, PedidoNr)
)
GO
CREATE INDEX IX_PedidoVenda_Colaborador ON PedidoVenda (ColaboradorNr)
GO
-- The items of an order, numbered 1, 2… (Item) as the order screen saves them. The entry order a
-- purchase order generates (ShowNFEntrada) takes its items' Inspecao too (inspected on receipt).
CREATE TABLE PedidoVItem (
    Serie smallint NOT NULL,
    PedidoNr float NOT NULL,
    Item int NOT NULL,
    ProdutoNr int NOT NULL,
    ITProduto nvarchar(120) NULL,
    OperacaoNr int NULL,
    UsoNr int NULL,
    CFOP int NULL,
    CDCFOP int NULL,
    LocalNr int NULL,
    -- The item's lot when one was given (the cost update of GestaoVendas keeps those items' cost).
    nLote nvarchar(30) NULL,
    Embalagem nvarchar(30) NULL,
    EmbFator decimal(18, 6) NULL,
    EmbTranspNr int NULL,
    QtdeEmb decimal(18, 3) NULL,
    Qtde decimal(18, 3) NOT NULL,
    PrecoEmb decimal(18, 4) NULL,
    PrecoVenda decimal(18, 4) NULL,
    PrecoVendido decimal(18, 4) NULL,
    PrecoCusto decimal(18, 4) NULL,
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
    Comissao decimal(9, 2) NULL,
    VComissao decimal(18, 2) NULL,
    Comissaog decimal(9, 2) NULL,
    VComissaog decimal(18, 2) NULL,
    Comissaop decimal(9, 2) NULL,
    VComissaop decimal(18, 2) NULL,
    IndTot int NULL,
    PedidoCliente nvarchar(20) NULL,
    nItemPed int NULL,
    cAgreg nvarchar(20) NULL,
    Inspecao int NULL,
    CONSTRAINT PK_PedidoVItem PRIMARY KEY (Serie, PedidoNr, Item)
)
GO
-- Documents an order refers to (an NF-e by its key, or a paper NF by serie and number).
CREATE TABLE PedidoDocRef (
    PVendaNr int NOT NULL,
    MovimentoNr int NOT NULL,
    Serie smallint NOT NULL,
    PedidoNr float NOT NULL,
    ColaboradorNr int NULL,
    DocumentoNr int NOT NULL,
    Doc nvarchar(60) NULL,
    DocNFe int NULL,
    DocChave nvarchar(44) NULL,
    DocModelo nvarchar(5) NULL,
    DocSerie nvarchar(5) NULL,
    DocNumero decimal(12, 0) NULL,
    DocData datetime NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_PedidoDocRef PRIMARY KEY (PVendaNr, MovimentoNr, Serie, PedidoNr, DocumentoNr)
)
GO
-- The NF-e XML of an invoiced order.
CREATE TABLE PedidoVXML (
    Serie smallint NOT NULL,
    PedidoNr float NOT NULL,
    ComprovanteXML nvarchar(max) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    CONSTRAINT PK_PedidoVXML PRIMARY KEY (Serie, PedidoNr)
)
GO
-- Price tables: a table's products and their prices per company.
CREATE TABLE TabelaPreco (
    TabelaPrecoNr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Tabela nvarchar(60) NOT NULL,
    Suspensa int NOT NULL DEFAULT 0,
    -- The table's id in the Mercos store when it was sent there (a delete then reaches the store).
    IDWWW nvarchar(60) NULL,
    DTWWW datetime NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO
CREATE TABLE TabelaPrecoItem (
    TabelaPrecoNr int NOT NULL,
    PVendaNr int NOT NULL,
    ProdutoNr int NOT NULL,
    PrecoVenda decimal(18, 4) NOT NULL DEFAULT 0,
    Comissao decimal(9, 2) NULL,
    ComissaoG decimal(9, 2) NULL,
    ComissaoP decimal(9, 2) NULL,
    DescontoLimite decimal(9, 2) NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    PRIMARY KEY (TabelaPrecoNr, PVendaNr, ProdutoNr)
)
GO
-- Markup tables: a multiplier (1 + the sum of its items' rates, e.g. taxes and margin) that a
-- product's sale price can come from (ProdutoEmpresa.MarkupNr).
CREATE TABLE Markup (
    MarkupNr int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Markup nvarchar(60) NOT NULL,
    Suspenso int NOT NULL DEFAULT 0,
    Arredondar int NOT NULL DEFAULT 0,
    Multiplicador decimal(18, 4) NOT NULL DEFAULT 1,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO
CREATE TABLE MarkupItem (
    MarkupNr int NOT NULL,
    Item int NOT NULL,
    Descricao nvarchar(60) NOT NULL,
    Aliquota decimal(9, 4) NOT NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    PRIMARY KEY (MarkupNr, Item)
)
GO
-- Order numbers: serie 1 of document PedidoVenda (the order screen reads them with PVendaNr 0).
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'PedidoVenda', 1, N'Pedido de Venda', N'0')
GO
-- Settings the order screen reads: delivery days, margin check, freight split (1 = by value, 0 = by
-- gross weight) and the share of DIFAL due to the destination state.
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo) VALUES
(1005, 0, '1', N'Dias para previsão de entrega do pedido', 'Int32', N'Vendas'),
(1007, 0, '0', N'Validar margem de contribuição do pedido (1 = sim)', 'Int32', N'Vendas'),
(5700, 0, '1', N'Forma de rateio do frete (0 = peso bruto, 1 = valor)', 'Int32', N'Vendas'),
(6400, 0, '100', N'Percentual do DIFAL para o estado de destino', 'Int32', N'Vendas')
GO

-- Stored queries of the order screen (PedidoVenda.xml names them by number). The items (23) carry
-- the values saved with them: an invoiced order shows them (GetFaturado), an open one recalculates them.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'PedidoVenda', N'1', N'Pedido de venda com empresa, cliente e entrega', N'Select PV.*, OP.Operacao, US.Uso, MF.DTransporte, VD.Colaborador Vendedor, TP.Tabela, PP.Descricao, FP.FormaPagto, TR.Colaborador Transportadora,
 Format(EE.CEP, ''00000-000'') ECEP, Concat(EE.Logradouro, '' '', EE.Endereco) EEndereco, EE.Bairro EBairro, EM.Municipio EMunicipio, EM.UF EUF,
 Format(RE.CEP, ''00000-000'') RCEP, Concat(RE.Logradouro, '' '', RE.Endereco) REndereco, RE.Bairro RBairro, RM.Municipio RMunicipio, RM.UF RUF,
 Cast(0 As int) QLotes, N'''' PedidoNre, R.*, A.*
 From PedidoVenda PV
 Inner Join (Select PV.PVendaNr, PV.PVenda, PV.NomeCurto, IsNull(M.UF, '''') UFR, IsNull(M.Pais, '''') Paisr, PV.CRTRNr,
 PV.FSDBCIPI, PV.FSDBCICMS, PV.FSDBCPIS, PV.FSDBCCOFINS, PV.LimiteMC, PV.RegraFinanceiraP, PV.ZF
 From PVenda PV
 Left Join Endereco E On E.CodLog = PV.CodLogc
 Left Join Municipio M On M.MunicipioNr = E.MunicipioNr) R On R.PVendaNr = PV.PVendaNr
 Inner Join (Select C.ColaboradorNr, C.Colaborador, dbo.FMPessoa(C.Pessoa, C.CNPJCPF) CNPJCPF, C.IERG,
 IsNull(M.UF, '''') UFA, IsNull(M.Pais, '''') Paisa, C.CRTNr CRTANr, C.ContribuinteICMS,
 Case When IsNull(C.ZFMALC, '''') = '''' Then 0 Else 1 End ZF, 0 Suspenso,
 Cast(IsNull(CL.ProdTabela, 0) As int) ProdTabela, IsNull(CL.ControlaCredito, 0) ControlaCredito,
 Cast(IsNull(CL.LimiteCredito, 0) As decimal(18, 2)) LimiteCredito, C.ColaboradorNr PagadorNr,
 (Select Count(*) From RCTitulos RT Inner Join Receber RC On RC.ReceberNr = RT.ReceberNr
   Where RC.ColaboradorNr = C.ColaboradorNr And RC.Cancelado = 0 And RT.RecebidoEm Is Null
     And RT.Vencimento < Cast(GetDate() As date)) TitulosAtrasados,
 CL.CDCNr, Cast(Null As nvarchar(100)) DSCDC, Cast(Null As nvarchar(100)) DSProjeto,
 Cast(Null As decimal(9, 2)) Comissao, Cast(Null As decimal(9, 2)) ComissaoGerente, Cast(Null As decimal(9, 2)) ComissaoPromotor,
 0 RetPIS, Cast(0 As decimal(9, 2)) ARetPIS, 0 RetCOFINS, Cast(0 As decimal(9, 2)) ARetCOFINS,
 CL.VendedorNr, VD.Colaborador Vendedor, 0 Suspensoe, VD.GerenteNr,
 CL.TabelaPrecoNr, TP.Tabela, Cast(IsNull(CL.DescontoNC, 0) As decimal(9, 2)) DescontoNC,
 Cast(Null As nvarchar(30)) Plano, Cast(Null As nvarchar(100)) Descricao, Cast(Null As int) Qtde, Cast(Null As nvarchar(10)) Unidade,
 Cast(Null As int) Ocorrencias, Cast(Null As int) ParcelaP, Cast(Null As nvarchar(10)) UnidadePP,
 CL.FormaPagtoNr, FP.FormaPagto, Cast(Null As int) LocalNrVD,
 CL.TransportadoraNr, TR.Colaborador Transportadora,
 C.CodLogc cCodLog, EE.CodLog eCodLog, Format(EE.CEP, ''00000-000'') ECEP, Concat(EE.Logradouro, '' '', EE.Endereco) EEndereco,
 EE.Bairro EBairro, EM.Municipio EMunicipio, EM.UF EUF,
 Case When C.CodLoge Is Null Then C.Numeroc Else C.Numeroe End ENumero,
 Case When C.CodLoge Is Null Then C.Complementoc Else C.Complementoe End EComplemento,
 IsNull(Convert(nvarchar(10), IsNull(FN.CompradorNr, CL.VendedorNr)), '''') CompradorNr, C.CNPJCPF ECNPJCPF
 From Colaborador C
 Left Join Cliente CL On CL.ColaboradorNr = C.ColaboradorNr
 Left Join Fornecedor FN On FN.ColaboradorNr = C.ColaboradorNr
 Left Join Endereco E On E.CodLog = C.CodLogc
 Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Left Join Endereco EE On EE.CodLog = IsNull(C.CodLoge, C.CodLogc)
 Left Join Municipio EM On EM.MunicipioNr = EE.MunicipioNr
 Left Join Colaborador VD On VD.ColaboradorNr = CL.VendedorNr
 Left Join Colaborador TR On TR.ColaboradorNr = CL.TransportadoraNr
 Left Join TabelaPreco TP On TP.TabelaPrecoNr = CL.TabelaPrecoNr
 Left Join FormaPagto FP On FP.FormaPagtoNr = CL.FormaPagtoNr) A On A.ColaboradorNr = PV.ColaboradorNr
 Left Join OperacaoCVP OP On OP.MovimentoNr = Case When PV.MovimentoNr In (0, 3) Then 0 Else 1 End And OP.OperacaoNr = PV.OperacaoNr
 Left Join CFOPUso US On US.UsoNr = PV.UsoNr
 Left Join (Select 0 Transporte, N''Por conta do emitente'' DTransporte Union All Select 1, N''Por conta do destinatário''
 Union All Select 2, N''Por conta de terceiros'' Union All Select 3, N''Próprio, por conta do remetente''
 Union All Select 4, N''Próprio, por conta do destinatário'' Union All Select 9, N''Sem transporte'') MF On MF.Transporte = PV.Transporte
 Left Join Colaborador VD On VD.ColaboradorNr = PV.VendedorNr
 Left Join TabelaPreco TP On TP.TabelaPrecoNr = PV.TabelaPrecoNr
 Left Join PlanoPagto PP On PP.Plano = PV.Plano
 Left Join FormaPagto FP On FP.FormaPagtoNr = PV.FormaPagtoNr
 Left Join Colaborador TR On TR.ColaboradorNr = PV.TransportadoraNr
 Left Join Endereco EE On EE.CodLog = PV.eCodLog
 Left Join Municipio EM On EM.MunicipioNr = EE.MunicipioNr
 Left Join Endereco RE On RE.CodLog = PV.rCodLog
 Left Join Municipio RM On RM.MunicipioNr = RE.MunicipioNr
 Where PV.Serie = @Serie And PV.PedidoNr = @PedidoNr', N'Serie,PedidoNr'),
(N'PedidoVenda', N'2', N'Empresa do pedido (remetente)', N'Select R.* From (Select PV.PVendaNr, PV.PVenda, PV.NomeCurto, IsNull(M.UF, '''') UFR, IsNull(M.Pais, '''') Paisr, PV.CRTRNr,
 PV.FSDBCIPI, PV.FSDBCICMS, PV.FSDBCPIS, PV.FSDBCCOFINS, PV.LimiteMC, PV.RegraFinanceiraP, PV.ZF
 From PVenda PV
 Left Join Endereco E On E.CodLog = PV.CodLogc
 Left Join Municipio M On M.MunicipioNr = E.MunicipioNr) R
 Where R.PVendaNr = @PVendaNr And R.PVendaNr In (Select PVendaNr From UsuarioPVenda Where UsuarioNr = @UsuarioNr)', N'PVendaNr,UsuarioNr'),
(N'PedidoVenda', N'3', N'Cliente do pedido (adquirente)', N'Select A.* From (Select C.ColaboradorNr, C.Colaborador, dbo.FMPessoa(C.Pessoa, C.CNPJCPF) CNPJCPF, C.IERG,
 IsNull(M.UF, '''') UFA, IsNull(M.Pais, '''') Paisa, C.CRTNr CRTANr, C.ContribuinteICMS,
 Case When IsNull(C.ZFMALC, '''') = '''' Then 0 Else 1 End ZF, 0 Suspenso,
 Cast(IsNull(CL.ProdTabela, 0) As int) ProdTabela, IsNull(CL.ControlaCredito, 0) ControlaCredito,
 Cast(IsNull(CL.LimiteCredito, 0) As decimal(18, 2)) LimiteCredito, C.ColaboradorNr PagadorNr,
 (Select Count(*) From RCTitulos RT Inner Join Receber RC On RC.ReceberNr = RT.ReceberNr
   Where RC.ColaboradorNr = C.ColaboradorNr And RC.Cancelado = 0 And RT.RecebidoEm Is Null
     And RT.Vencimento < Cast(GetDate() As date)) TitulosAtrasados,
 CL.CDCNr, Cast(Null As nvarchar(100)) DSCDC, Cast(Null As nvarchar(100)) DSProjeto,
 Cast(Null As decimal(9, 2)) Comissao, Cast(Null As decimal(9, 2)) ComissaoGerente, Cast(Null As decimal(9, 2)) ComissaoPromotor,
 0 RetPIS, Cast(0 As decimal(9, 2)) ARetPIS, 0 RetCOFINS, Cast(0 As decimal(9, 2)) ARetCOFINS,
 CL.VendedorNr, VD.Colaborador Vendedor, 0 Suspensoe, VD.GerenteNr,
 CL.TabelaPrecoNr, TP.Tabela, Cast(IsNull(CL.DescontoNC, 0) As decimal(9, 2)) DescontoNC,
 Cast(Null As nvarchar(30)) Plano, Cast(Null As nvarchar(100)) Descricao, Cast(Null As int) Qtde, Cast(Null As nvarchar(10)) Unidade,
 Cast(Null As int) Ocorrencias, Cast(Null As int) ParcelaP, Cast(Null As nvarchar(10)) UnidadePP,
 CL.FormaPagtoNr, FP.FormaPagto, Cast(Null As int) LocalNrVD,
 CL.TransportadoraNr, TR.Colaborador Transportadora,
 C.CodLogc cCodLog, EE.CodLog eCodLog, Format(EE.CEP, ''00000-000'') ECEP, Concat(EE.Logradouro, '' '', EE.Endereco) EEndereco,
 EE.Bairro EBairro, EM.Municipio EMunicipio, EM.UF EUF,
 Case When C.CodLoge Is Null Then C.Numeroc Else C.Numeroe End ENumero,
 Case When C.CodLoge Is Null Then C.Complementoc Else C.Complementoe End EComplemento,
 IsNull(Convert(nvarchar(10), IsNull(FN.CompradorNr, CL.VendedorNr)), '''') CompradorNr, C.CNPJCPF ECNPJCPF
 From Colaborador C
 Left Join Cliente CL On CL.ColaboradorNr = C.ColaboradorNr
 Left Join Fornecedor FN On FN.ColaboradorNr = C.ColaboradorNr
 Left Join Endereco E On E.CodLog = C.CodLogc
 Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Left Join Endereco EE On EE.CodLog = IsNull(C.CodLoge, C.CodLogc)
 Left Join Municipio EM On EM.MunicipioNr = EE.MunicipioNr
 Left Join Colaborador VD On VD.ColaboradorNr = CL.VendedorNr
 Left Join Colaborador TR On TR.ColaboradorNr = CL.TransportadoraNr
 Left Join TabelaPreco TP On TP.TabelaPrecoNr = CL.TabelaPrecoNr
 Left Join FormaPagto FP On FP.FormaPagtoNr = CL.FormaPagtoNr) A Where A.ColaboradorNr = @ColaboradorNr', N'ColaboradorNr'),
(N'PedidoVenda', N'4', N'Clientes pelo nome', N'Select C.ColaboradorNr, C.Colaborador, dbo.FMPessoa(C.Pessoa, C.CNPJCPF) CNPJCPF, M.UF
 From Colaborador C Inner Join Cliente CL On CL.ColaboradorNr = C.ColaboradorNr
 Left Join Endereco E On E.CodLog = C.CodLogc Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Where C.Colaborador Like @Colaborador Order By C.Colaborador', N'Colaborador'),
(N'PedidoVenda', N'5', N'Operações comerciais do movimento', N'Select OperacaoNr, Operacao From OperacaoCVP Where MovimentoNr = Case When @MovimentoNr In (0, 3) Then 0 Else 1 End And comercial = 1 And Operacao Like @Operacao Order By Operacao', N'MovimentoNr,Operacao'),
(N'PedidoVenda', N'6', N'Operação pelo nome', N'Select OperacaoNr, Operacao From OperacaoCVP Where MovimentoNr = Case When @MovimentoNr In (0, 3) Then 0 Else 1 End And comercial = 1 And Operacao = @Operacao', N'MovimentoNr,Operacao'),
(N'PedidoVenda', N'7', N'Usos de CFOP', N'Select UsoNr, Uso From CFOPUso Where Uso Like @Uso Order By Uso', N'Uso'),
(N'PedidoVenda', N'8', N'Uso pelo nome', N'Select UsoNr, Uso From CFOPUso Where Uso = @Uso', N'Uso'),
(N'PedidoVenda', N'9', N'Eventos da operação', N'Select OE.*, OE.GeraFinanceiro GeraFatura, 0 UsaPrecoCusto, 0 CDPerfil, 0 FATLinha, 0 DestNatOP, OP.Operacao NatOp, N'''' CPFiscal
 From OperacaoEvento OE Inner Join OperacaoCVP OP On OP.MovimentoNr = Case When OE.MovimentoNr In (0, 3) Then 0 Else 1 End And OP.OperacaoNr = OE.OperacaoNr
 Where OE.PVendaNr = @PVendaNr And OE.MovimentoNr = @MovimentoNr And OE.OperacaoNr = @OperacaoNr And OE.UsoNr = @UsoNr', N'PVendaNr,MovimentoNr,OperacaoNr,UsoNr'),
(N'PedidoVenda', N'10', N'Vendedor', N'Select ColaboradorNr VendedorNr, Colaborador Vendedor, GerenteNr From Colaborador Where ColaboradorNr = @VendedorNr And EhEquipe = 1 And Vender = 1', N'VendedorNr'),
(N'PedidoVenda', N'11', N'Tabela de preço', N'Select TabelaPrecoNr, Tabela From TabelaPreco Where TabelaPrecoNr = @TabelaPrecoNr And Suspensa = 0', N'TabelaPrecoNr'),
(N'PedidoVenda', N'12', N'Tabelas de preço', N'Select TabelaPrecoNr, Tabela From TabelaPreco Where Suspensa = 0 Order By Tabela', N''),
(N'PedidoVenda', N'13', N'Plano de pagamento', N'Select * From PlanoPagto Where Plano = @Plano', N'Plano'),
(N'PedidoVenda', N'14', N'Planos de pagamento', N'Select Plano, Descricao, Qtde, Unidade, Ocorrencias, ParcelaP, UnidadePP, DescontoNC, Juros From PlanoPagto Where Plano Like @Plano Order By Plano', N'Plano'),
(N'PedidoVenda', N'15', N'Forma de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Where FormaPagtoNr = @FormaPagtoNr', N'FormaPagtoNr'),
(N'PedidoVenda', N'16', N'Formas de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Order By FormaPagto', N''),
(N'PedidoVenda', N'17', N'Modalidades de frete', N'Select 0 Transporte, N''Por conta do emitente'' DTransporte Union All Select 1, N''Por conta do destinatário''
 Union All Select 2, N''Por conta de terceiros'' Union All Select 3, N''Próprio, por conta do remetente''
 Union All Select 4, N''Próprio, por conta do destinatário'' Union All Select 9, N''Sem transporte''', N''),
(N'PedidoVenda', N'18', N'Modalidade de frete', N'Select Transporte, DTransporte From (Select 0 Transporte, N''Por conta do emitente'' DTransporte Union All Select 1, N''Por conta do destinatário''
 Union All Select 2, N''Por conta de terceiros'' Union All Select 3, N''Próprio, por conta do remetente''
 Union All Select 4, N''Próprio, por conta do destinatário'' Union All Select 9, N''Sem transporte'') X Where Transporte = @Transporte', N'Transporte'),
(N'PedidoVenda', N'19', N'Transportadora', N'Select ColaboradorNr TransportadoraNr, Colaborador Transportadora From Colaborador Where ColaboradorNr = @TransportadoraNr', N'TransportadoraNr'),
(N'PedidoVenda', N'20', N'Endereço de entrega pelo CEP', N'Select Top 1 E.CodLog eCodLog, Format(E.CEP, ''00000-000'') ECEP, Concat(E.Logradouro, '' '', E.Endereco) EEndereco, E.Bairro EBairro, M.Municipio EMunicipio, M.UF EUF
 From Endereco E Inner Join Municipio M On M.MunicipioNr = E.MunicipioNr Where E.CEP = @ECEP Order By E.CodLog', N'ECEP'),
(N'PedidoVenda', N'21', N'Endereço de retirada pelo CEP', N'Select Top 1 E.CodLog rCodLog, Format(E.CEP, ''00000-000'') RCEP, Concat(E.Logradouro, '' '', E.Endereco) REndereco, E.Bairro RBairro, M.Municipio RMunicipio, M.UF RUF
 From Endereco E Inner Join Municipio M On M.MunicipioNr = E.MunicipioNr Where E.CEP = @RCEP Order By E.CodLog', N'RCEP'),
(N'PedidoVenda', N'22', N'Produto para o pedido (@xWhere: código, empresa e tabela)', N'Select PD.ProdutoNr, PD.Codigo, PD.Produto Produto, PD.Produto ITProduto, PD.EditaDescr, IsNull(PD.UNCom, PD.UReduzida) UNCom,
 Cast(0 As int) Item, IsNull(PD.Embalagem, IsNull(PD.UNCom, PD.UReduzida)) Embalagem, Cast(1 As decimal(18, 6)) EmbFator, Cast(Null As int) EmbTranspNr,
 Cast(1 As decimal(18, 3)) QtdeEmb, Cast(1 As decimal(18, 3)) Qtde,
 Cast(0 As decimal(18, 3)) QTPedidoEmb, Cast(0 As decimal(18, 3)) QTPedido, Cast(1 As decimal(18, 3)) LoteMinimo, Cast(1 As decimal(18, 3)) LoteMultiplo, IsNull(PE.TempoReposicao, 0) TempoReposicao,
 Cast(IsNull(TI.PrecoVenda, IsNull(PE.PrecoVenda, 0)) As decimal(18, 4)) PrecoVenda, Cast(IsNull(TI.PrecoVenda, IsNull(PE.PrecoVenda, 0)) As decimal(18, 4)) PrecoVendido,
 Cast(IsNull(TI.PrecoVenda, IsNull(PE.PrecoVenda, 0)) As decimal(18, 4)) PrecoEmb, Cast(IsNull(PE.PrecoCusto, 0) As decimal(18, 4)) PrecoCusto,
 Cast(0 As decimal(9, 2)) ADesconto, Cast(IsNull(@DescontoNC, 0) As decimal(9, 2)) ADescontoNC,
 Cast(0 As decimal(18, 2)) VDesconto, Cast(0 As decimal(18, 2)) VDescontoNC, Cast(0 As decimal(18, 2)) tDesconto,
 Cast(IsNull(TI.DescontoLimite, IsNull(PE.DescontoLimite, 100)) As decimal(9, 2)) DescontoLimite, Cast(0 As decimal(9, 4)) CoefReducao,
 Cast(IsNull(TI.Comissao, IsNull(PE.Comissao, 0)) As decimal(9, 2)) Comissao, Cast(IsNull(TI.ComissaoG, IsNull(PE.ComissaoG, 0)) As decimal(9, 2)) Comissaog, Cast(IsNull(TI.ComissaoP, IsNull(PE.ComissaoP, 0)) As decimal(9, 2)) Comissaop,
 Cast(0 As decimal(18, 2)) VComissao, Cast(0 As decimal(18, 2)) VComissaog, Cast(0 As decimal(18, 2)) VComissaop,
 Cast(Null As nvarchar(60)) Especie, PD.Marca, Cast(0 As decimal(9, 2)) Frete, Cast(0 As decimal(18, 2)) VFrete, Cast(1 As int) IndTot, Cast(PE.Suspenso As int) Suspenso, PD.Origem OrigemNr, IsNull(PE.Fabricadopor, 0) FabricadoPor,
 OP.OperacaoNr, OP.Operacao, US.UsoNr, US.Uso,
 CF.CFOP, Cast(Concat(CF.Grupo, CF.Codigo) As int) CDCFOP, CF.CSTICMS, CF.CSTIPI, CF.CSTPIS, CF.CSTCOFINS,
 IsNull(CF.DTICMS, 0) DTICMS, IsNull(CF.DTIPI, 0) DTIPI, IsNull(CF.DTST, 0) DTST, IsNull(CF.DTPIS, 0) DTPIS, IsNull(CF.DTCOFINS, 0) DTCOFINS, IsNull(CF.DIFALTem, 0) DTDifal,
 IsNull(CF.ICMSIPI, 0) ICMSIPI, Cast(IsNull(CF.APIS, 0) As decimal(9, 4)) APIS, Cast(IsNull(CF.ACOFINS, 0) As decimal(9, 4)) ACOFINS,
 PD.IPICodigo, IsNull(PD.TPAIPI, IsNull(TX.TPAIPI, ''%'')) TPAIPI, Cast(IsNull(PD.IPI, IsNull(TX.AIPI, 0)) As decimal(9, 4)) AIPI,
 Case When A.ContribuinteICMS = 1 Then IU.AICMSC Else IsNull(IU.AICMSN, IU.AICMSC) End AICMS, Cast(IsNull(IU.AICMSC, 0) As decimal(9, 2)) AICMSIntere,
 IR.AICMSC AICMSRInterna, Cast(IsNull(IA.AICMSC, 0) As decimal(9, 2)) AICMSAInterna,
 Cast(IsNull(IC.MVA, 0) As decimal(9, 4)) MVA, Cast(IsNull(IC.RB, 0) As decimal(9, 4)) RB, IsNull(CF.BRIPI, 0) BRIPI, IsNull(CF.BRICMS, 0) BRICMS, IsNull(CF.BRST, 0) BRST, IsNull(CF.BRPIS, 0) BRPIS, IsNull(CF.BRCOFINS, 0) BRCOFINS,
 IsNull(CF.ICMSBCPIS, 0) ICMSBCPIS, IsNull(CF.PISIPI, 0) PISIPI, IsNull(CF.STBCPIS, 0) STBCPIS, IsNull(CF.ICMSBCCOFINS, 0) ICMSBCCOFINS, IsNull(CF.COFINSIPI, 0) COFINSIPI, IsNull(CF.STBCCOFINS, 0) STBCCOFINS,
 Cast(PE.STAntecipada As int) STAntecipada, IsNull(IC.Isento, 0) ICMSIsento,
 IsNull(CF.DTIBPTAX, 0) DTIBPTAX, Cast(IsNull(TX.IBPTAX, 0) As decimal(9, 4)) IBPTAX, Cast(IsNull(IC.FCP, 0) As decimal(9, 4)) FCP, Cast(IsNull(IC.FCPST, 0) As decimal(9, 4)) FCPST,
 Cast(IsNull(CF.IPICRED, 0) As decimal(9, 4)) IPICRED, Cast(IsNull(CF.ICMSCRED, IsNull(IC.ICMSCRED, 0)) As decimal(9, 4)) ICMSCRED, Cast(IsNull(CF.PISCRED, 0) As decimal(9, 4)) PISCRED, Cast(IsNull(CF.COFINSCRED, 0) As decimal(9, 4)) COFINSCRED,
 Cast(IsNull(PD.ConteudoE, 1) As decimal(18, 6)) Conteudoe, Cast(IsNull(NullIf(PD.FatorUNTrib, 0), 1) As decimal(18, 6)) FatorUNTrib, Cast(0 As decimal(18, 4)) qTrib, Cast(0 As decimal(18, 4)) vUnTrib,
 Cast(IsNull(PD.PesoLiquido, 0) As decimal(18, 4)) PesoLiquido, Cast(IsNull(PD.PesoBruto, 0) As decimal(18, 4)) PesoBruto, Cast(0 As decimal(18, 4)) GPesoLiquido, Cast(0 As decimal(18, 4)) GPesoBruto, Cast(0 As decimal(18, 3)) Volume,
 Cast(0 As decimal(18, 2)) vOriginal, Cast(0 As decimal(18, 2)) VMercadoria, Cast(0 As decimal(18, 2)) BCIPI, Cast(0 As decimal(18, 2)) VIPI,
 Cast(0 As decimal(18, 2)) BCICMS, Cast(0 As decimal(18, 2)) VICMS, Cast(0 As decimal(18, 2)) BCICMSST, Cast(0 As decimal(18, 2)) VICMSST,
 Cast(0 As decimal(18, 2)) BCPIS, Cast(0 As decimal(18, 2)) VPIS, Cast(0 As decimal(18, 2)) VRetPIS, Cast(0 As decimal(18, 2)) BCCOFINS, Cast(0 As decimal(18, 2)) VCOFINS, Cast(0 As decimal(18, 2)) VRetCOFINS,
 Cast(0 As decimal(9, 2)) DIFALDestino, Cast(0 As decimal(9, 2)) DIFALOrigem, Cast(0 As decimal(18, 2)) VIBPTAX, Cast(0 As decimal(18, 2)) VDIFALDESTINO, Cast(0 As decimal(18, 2)) VDIFALORIGEM,
 Cast(0 As decimal(18, 2)) VFCP, Cast(0 As decimal(18, 2)) VFCPST, Cast(0 As decimal(18, 2)) VIPICRED, Cast(0 As decimal(18, 2)) VICMSCRED, Cast(0 As decimal(18, 2)) VPISCRED, Cast(0 As decimal(18, 2)) VCOFINSCRED,
 Cast(0 As decimal(18, 2)) vfFrete, Cast(0 As decimal(18, 2)) vfSeguro, Cast(0 As decimal(18, 2)) vfAcrescimos,
 Cast(Null As int) LocalNr, Cast(Null As nvarchar(60)) Local, Cast(Null As nvarchar(20)) PedidoCliente, Cast(Null As int) nItemPed,
 Cast(Null As nvarchar(30)) nLote, Cast(Null As date) dFab, Cast(Null As date) dVal
 From Produto PD
 Inner Join ProdutoEmpresa PE On PE.ProdutoNr = PD.ProdutoNr And PE.PVendaNr = @PVendaNr
 Inner Join (Select ColaboradorNr, Cast(ContribuinteICMS As int) ContribuinteICMS, CRTNr CRTANr From Colaborador) A On A.ColaboradorNr = @ColaboradorNr
 Left Join TabelaPrecoItem TI On TI.ProdutoNr = PD.ProdutoNr And TI.PVendaNr = PE.PVendaNr And TI.TabelaPrecoNr = @TabelaPrecoNr
 Left Join TIPI TX On TX.IPICodigo = PD.IPICodigo
 Left Join ICMSUF IU On IU.UFR = @UFR And IU.UFA = @UFA
 Left Join ICMSUF IR On IR.UFR = @UFR And IR.UFA = @UFR
 Left Join ICMSUF IA On IA.UFR = @UFA And IA.UFA = @UFA
 Left Join OperacaoCVP OP On OP.MovimentoNr = Case When @MovimentoNr In (0, 3) Then 0 Else 1 End And OP.OperacaoNr = @OperacaoNr
 Left Join CFOPUso US On US.UsoNr = @UsoNr
 Left Join ICMSIncentivos IC On IC.CRTNr = @CRTRNr And IC.UFR = @UFR And IC.IPICodigo = PD.IPICodigo And IC.UFA = @UFA
 Outer Apply (Select Top 1 R.CFOP, R.Grupo, R.Codigo, R.CSTICMS, R.CSTIPI, R.CSTPIS, R.CSTCOFINS, R.DTICMS, R.DTIPI, R.DTST, R.DTPIS, R.DTCOFINS, R.DIFALTem, R.ICMSIPI, R.APIS, R.ACOFINS,
   R.BRIPI, R.BRICMS, R.BRST, R.BRPIS, R.BRCOFINS, R.ICMSBCPIS, R.PISIPI, R.STBCPIS, R.ICMSBCCOFINS, R.COFINSIPI, R.STBCCOFINS, R.DTIBPTAX, R.IPICRED, R.ICMSCRED, R.PISCRED, R.COFINSCRED From CFOP R
   Where R.MovimentoNr = @MovimentoNr And R.OperacaoNr In (OP.OperacaoNr, -1) And R.UsoNr In (US.UsoNr, -1) And R.DestinoNr = @Destino
     And R.CRTRNr In (@CRTRNr, -1) And R.CRTANr In (A.CRTANr, -1) And R.FabricadoPor In (IsNull(PE.Fabricadopor, 0), -1)
     And R.STAntecipada In (Cast(PE.STAntecipada As int), -1) And R.RST In (Case When IsNull(IC.MVA, 0) > 0 Then 1 Else 0 End, -1)
     And R.BRICMS In (Case When IsNull(IC.RB, 0) > 0 Then 1 Else 0 End, -1) And R.ICMSIsento In (IsNull(IC.Isento, 0), -1)
   Order By R.OperacaoNr Desc, R.UsoNr Desc, R.CRTRNr Desc, R.CRTANr Desc, R.FabricadoPor Desc, R.STAntecipada Desc, R.RST Desc, R.BRICMS Desc, R.ICMSIsento Desc) CF
 @xWhere', N'PVendaNr,ColaboradorNr,TabelaPrecoNr,UFR,UFA,CRTRNr,MovimentoNr,OperacaoNr,UsoNr,Destino,DescontoNC'),
(N'PedidoVenda', N'23', N'Itens do pedido', N'Select PD.ProdutoNr, PD.Codigo, IsNull(IT.ITProduto, PD.Produto) Produto, IsNull(IT.ITProduto, PD.Produto) ITProduto, PD.EditaDescr, IsNull(PD.UNCom, PD.UReduzida) UNCom,
 IT.Item Item, IT.Embalagem Embalagem, Cast(IT.EmbFator As decimal(18, 6)) EmbFator, Cast(IT.EmbTranspNr As int) EmbTranspNr,
 Cast(IT.QtdeEmb As decimal(18, 3)) QtdeEmb, Cast(IT.Qtde As decimal(18, 3)) Qtde,
 Cast(IT.QtdeEmb As decimal(18, 3)) QTPedidoEmb, Cast(IT.Qtde As decimal(18, 3)) QTPedido, Cast(1 As decimal(18, 3)) LoteMinimo, Cast(1 As decimal(18, 3)) LoteMultiplo, IsNull(PE.TempoReposicao, 0) TempoReposicao,
 Cast(IT.PrecoVenda As decimal(18, 4)) PrecoVenda, Cast(IT.PrecoVendido As decimal(18, 4)) PrecoVendido,
 Cast(IT.PrecoEmb As decimal(18, 4)) PrecoEmb, Cast(IsNull(PE.PrecoCusto, 0) As decimal(18, 4)) PrecoCusto,
 Cast(IT.ADesconto As decimal(9, 2)) ADesconto, Cast(IT.ADescontoNC As decimal(9, 2)) ADescontoNC,
 Cast(IsNull(IT.VDesconto, 0) As decimal(18, 2)) VDesconto, Cast(0 As decimal(18, 2)) VDescontoNC, Cast(0 As decimal(18, 2)) tDesconto,
 Cast(IsNull(TI.DescontoLimite, IsNull(PE.DescontoLimite, 100)) As decimal(9, 2)) DescontoLimite, Cast(0 As decimal(9, 4)) CoefReducao,
 Cast(IsNull(TI.Comissao, IsNull(PE.Comissao, 0)) As decimal(9, 2)) Comissao, Cast(IsNull(TI.ComissaoG, IsNull(PE.ComissaoG, 0)) As decimal(9, 2)) Comissaog, Cast(IsNull(TI.ComissaoP, IsNull(PE.ComissaoP, 0)) As decimal(9, 2)) Comissaop,
 Cast(IsNull(IT.VComissao, 0) As decimal(18, 2)) VComissao, Cast(IsNull(IT.VComissaog, 0) As decimal(18, 2)) VComissaog, Cast(IsNull(IT.VComissaop, 0) As decimal(18, 2)) VComissaop,
 Cast(Null As nvarchar(60)) Especie, PD.Marca, Cast(0 As decimal(9, 2)) Frete, Cast(0 As decimal(18, 2)) VFrete, IsNull(IT.IndTot, 1) IndTot, Cast(PE.Suspenso As int) Suspenso, PD.Origem OrigemNr, IsNull(PE.Fabricadopor, 0) FabricadoPor,
 OP.OperacaoNr, OP.Operacao, US.UsoNr, US.Uso,
 CF.CFOP, Cast(Concat(CF.Grupo, CF.Codigo) As int) CDCFOP, CF.CSTICMS, CF.CSTIPI, CF.CSTPIS, CF.CSTCOFINS,
 IsNull(CF.DTICMS, 0) DTICMS, IsNull(CF.DTIPI, 0) DTIPI, IsNull(CF.DTST, 0) DTST, IsNull(CF.DTPIS, 0) DTPIS, IsNull(CF.DTCOFINS, 0) DTCOFINS, IsNull(CF.DIFALTem, 0) DTDifal,
 IsNull(CF.ICMSIPI, 0) ICMSIPI, Cast(IsNull(CF.APIS, 0) As decimal(9, 4)) APIS, Cast(IsNull(CF.ACOFINS, 0) As decimal(9, 4)) ACOFINS,
 PD.IPICodigo, IsNull(PD.TPAIPI, IsNull(TX.TPAIPI, ''%'')) TPAIPI, Cast(IsNull(PD.IPI, IsNull(TX.AIPI, 0)) As decimal(9, 4)) AIPI,
 Case When A.ContribuinteICMS = 1 Then IU.AICMSC Else IsNull(IU.AICMSN, IU.AICMSC) End AICMS, Cast(IsNull(IU.AICMSC, 0) As decimal(9, 2)) AICMSIntere,
 IR.AICMSC AICMSRInterna, Cast(IsNull(IA.AICMSC, 0) As decimal(9, 2)) AICMSAInterna,
 Cast(IsNull(IC.MVA, 0) As decimal(9, 4)) MVA, Cast(IsNull(IC.RB, 0) As decimal(9, 4)) RB, IsNull(CF.BRIPI, 0) BRIPI, IsNull(CF.BRICMS, 0) BRICMS, IsNull(CF.BRST, 0) BRST, IsNull(CF.BRPIS, 0) BRPIS, IsNull(CF.BRCOFINS, 0) BRCOFINS,
 IsNull(CF.ICMSBCPIS, 0) ICMSBCPIS, IsNull(CF.PISIPI, 0) PISIPI, IsNull(CF.STBCPIS, 0) STBCPIS, IsNull(CF.ICMSBCCOFINS, 0) ICMSBCCOFINS, IsNull(CF.COFINSIPI, 0) COFINSIPI, IsNull(CF.STBCCOFINS, 0) STBCCOFINS,
 Cast(PE.STAntecipada As int) STAntecipada, IsNull(IC.Isento, 0) ICMSIsento,
 IsNull(CF.DTIBPTAX, 0) DTIBPTAX, Cast(IsNull(TX.IBPTAX, 0) As decimal(9, 4)) IBPTAX, Cast(IsNull(IC.FCP, 0) As decimal(9, 4)) FCP, Cast(IsNull(IC.FCPST, 0) As decimal(9, 4)) FCPST,
 Cast(IsNull(CF.IPICRED, 0) As decimal(9, 4)) IPICRED, Cast(IsNull(CF.ICMSCRED, IsNull(IC.ICMSCRED, 0)) As decimal(9, 4)) ICMSCRED, Cast(IsNull(CF.PISCRED, 0) As decimal(9, 4)) PISCRED, Cast(IsNull(CF.COFINSCRED, 0) As decimal(9, 4)) COFINSCRED,
 Cast(IsNull(PD.ConteudoE, 1) As decimal(18, 6)) Conteudoe, Cast(IsNull(NullIf(PD.FatorUNTrib, 0), 1) As decimal(18, 6)) FatorUNTrib, Cast(0 As decimal(18, 4)) qTrib, Cast(0 As decimal(18, 4)) vUnTrib,
 Cast(IsNull(PD.PesoLiquido, 0) As decimal(18, 4)) PesoLiquido, Cast(IsNull(PD.PesoBruto, 0) As decimal(18, 4)) PesoBruto, Cast(0 As decimal(18, 4)) GPesoLiquido, Cast(0 As decimal(18, 4)) GPesoBruto, Cast(0 As decimal(18, 3)) Volume,
 Cast(IsNull(IT.vOriginal, 0) As decimal(18, 2)) vOriginal, Cast(IsNull(IT.VMercadoria, 0) As decimal(18, 2)) VMercadoria, Cast(IsNull(IT.BCIPI, 0) As decimal(18, 2)) BCIPI, Cast(IsNull(IT.VIPI, 0) As decimal(18, 2)) VIPI,
 Cast(IsNull(IT.BCICMS, 0) As decimal(18, 2)) BCICMS, Cast(IsNull(IT.VICMS, 0) As decimal(18, 2)) VICMS, Cast(IsNull(IT.BCICMSST, 0) As decimal(18, 2)) BCICMSST, Cast(IsNull(IT.VICMSST, 0) As decimal(18, 2)) VICMSST,
 Cast(IsNull(IT.BCPIS, 0) As decimal(18, 2)) BCPIS, Cast(IsNull(IT.VPIS, 0) As decimal(18, 2)) VPIS, Cast(0 As decimal(18, 2)) VRetPIS, Cast(IsNull(IT.BCCOFINS, 0) As decimal(18, 2)) BCCOFINS, Cast(IsNull(IT.VCOFINS, 0) As decimal(18, 2)) VCOFINS, Cast(0 As decimal(18, 2)) VRetCOFINS,
 Cast(0 As decimal(9, 2)) DIFALDestino, Cast(0 As decimal(9, 2)) DIFALOrigem, Cast(0 As decimal(18, 2)) VIBPTAX, Cast(IsNull(IT.VDIFALDESTINO, 0) As decimal(18, 2)) VDIFALDESTINO, Cast(IsNull(IT.VDIFALORIGEM, 0) As decimal(18, 2)) VDIFALORIGEM,
 Cast(IsNull(IT.VFCP, 0) As decimal(18, 2)) VFCP, Cast(IsNull(IT.VFCPST, 0) As decimal(18, 2)) VFCPST, Cast(0 As decimal(18, 2)) VIPICRED, Cast(0 As decimal(18, 2)) VICMSCRED, Cast(0 As decimal(18, 2)) VPISCRED, Cast(0 As decimal(18, 2)) VCOFINSCRED,
 Cast(IT.vfFrete As decimal(18, 2)) vfFrete, Cast(IT.vfSeguro As decimal(18, 2)) vfSeguro, Cast(IT.vfAcrescimos As decimal(18, 2)) vfAcrescimos,
 Cast(IT.LocalNr As int) LocalNr, Cast(Null As nvarchar(60)) Local, IT.PedidoCliente PedidoCliente, Cast(IT.nItemPed As int) nItemPed,
 IT.nLote, Cast(Null As date) dFab, Cast(Null As date) dVal
 From PedidoVItem IT Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr
 Inner Join ProdutoEmpresa PE On PE.ProdutoNr = PD.ProdutoNr And PE.PVendaNr = @PVendaNr
 Inner Join (Select ColaboradorNr, Cast(ContribuinteICMS As int) ContribuinteICMS, CRTNr CRTANr From Colaborador) A On A.ColaboradorNr = @ColaboradorNr
 Left Join TabelaPrecoItem TI On TI.ProdutoNr = PD.ProdutoNr And TI.PVendaNr = PE.PVendaNr And TI.TabelaPrecoNr = @TabelaPrecoNr
 Left Join TIPI TX On TX.IPICodigo = PD.IPICodigo
 Left Join ICMSUF IU On IU.UFR = @UFR And IU.UFA = @UFA
 Left Join ICMSUF IR On IR.UFR = @UFR And IR.UFA = @UFR
 Left Join ICMSUF IA On IA.UFR = @UFA And IA.UFA = @UFA
 Left Join OperacaoCVP OP On OP.MovimentoNr = Case When @MovimentoNr In (0, 3) Then 0 Else 1 End And OP.OperacaoNr = IT.OperacaoNr
 Left Join CFOPUso US On US.UsoNr = IT.UsoNr
 Left Join ICMSIncentivos IC On IC.CRTNr = @CRTRNr And IC.UFR = @UFR And IC.IPICodigo = PD.IPICodigo And IC.UFA = @UFA
 Outer Apply (Select Top 1 R.CFOP, R.Grupo, R.Codigo, R.CSTICMS, R.CSTIPI, R.CSTPIS, R.CSTCOFINS, R.DTICMS, R.DTIPI, R.DTST, R.DTPIS, R.DTCOFINS, R.DIFALTem, R.ICMSIPI, R.APIS, R.ACOFINS,
   R.BRIPI, R.BRICMS, R.BRST, R.BRPIS, R.BRCOFINS, R.ICMSBCPIS, R.PISIPI, R.STBCPIS, R.ICMSBCCOFINS, R.COFINSIPI, R.STBCCOFINS, R.DTIBPTAX, R.IPICRED, R.ICMSCRED, R.PISCRED, R.COFINSCRED From CFOP R
   Where R.MovimentoNr = @MovimentoNr And R.OperacaoNr In (OP.OperacaoNr, -1) And R.UsoNr In (US.UsoNr, -1) And R.DestinoNr = @Destino
     And R.CRTRNr In (@CRTRNr, -1) And R.CRTANr In (A.CRTANr, -1) And R.FabricadoPor In (IsNull(PE.Fabricadopor, 0), -1)
     And R.STAntecipada In (Cast(PE.STAntecipada As int), -1) And R.RST In (Case When IsNull(IC.MVA, 0) > 0 Then 1 Else 0 End, -1)
     And R.BRICMS In (Case When IsNull(IC.RB, 0) > 0 Then 1 Else 0 End, -1) And R.ICMSIsento In (IsNull(IC.Isento, 0), -1)
   Order By R.OperacaoNr Desc, R.UsoNr Desc, R.CRTRNr Desc, R.CRTANr Desc, R.FabricadoPor Desc, R.STAntecipada Desc, R.RST Desc, R.BRICMS Desc, R.ICMSIsento Desc) CF
 Where IT.Serie = @Serie And IT.PedidoNr = @PedidoNr Order By IT.Item', N'Serie,PedidoNr,PVendaNr,ColaboradorNr,TabelaPrecoNr,UFR,UFA,CRTRNr,MovimentoNr,Destino'),
(N'PedidoVenda', N'24', N'Produtos à venda pelo código ou descrição', N'Select PD.Codigo, PD.Produto, PD.UReduzida, IsNull(TI.PrecoVenda, IsNull(PE.PrecoVenda, 0)) PrecoVenda
 From Produto PD Inner Join ProdutoEmpresa PE On PE.ProdutoNr = PD.ProdutoNr And PE.PVendaNr = @PVendaNr
 Inner Join (Select ColaboradorNr, Cast(ContribuinteICMS As int) ContribuinteICMS, CRTNr CRTANr From Colaborador) A On A.ColaboradorNr = @ColaboradorNr
 Left Join TabelaPrecoItem TI On TI.ProdutoNr = PD.ProdutoNr And TI.PVendaNr = PE.PVendaNr And TI.TabelaPrecoNr = @TabelaPrecoNr
 Where PE.HVenda = 1 And PE.Suspenso = 0 And (PD.Codigo Like @Codigo Or PD.Produto Like @Codigo) Order By PD.Codigo', N'Codigo,PVendaNr,ColaboradorNr,TabelaPrecoNr'),
(N'PedidoVenda', N'25', N'Documentos referenciados do pedido', N'Select Doc, DocumentoNr, DocNFe, DocChave, DocModelo, DocSerie, DocNumero, DocData From PedidoDocRef
 Where PVendaNr = @PVendaNr And MovimentoNr = @MovimentoNr And Serie = @Serie And PedidoNr = @PedidoNr Order By DocumentoNr', N'PVendaNr,MovimentoNr,Serie,PedidoNr'),
(N'PedidoVenda', N'26', N'Documento pela chave', N'Select Top 1 DocModelo, DocSerie, DocNumero, DocData From PedidoDocRef Where DocChave = @DocChave', N'DocChave'),
(N'PedidoVenda', N'27', N'Títulos em aberto do cliente', N'Select RC.ReceberNr, RT.Parcela, RT.Vencimento, RT.Valor From RCTitulos RT Inner Join Receber RC On RC.ReceberNr = RT.ReceberNr
 Where RC.ColaboradorNr = @ColaboradorNr And RC.Cancelado = 0 And RT.RecebidoEm Is Null Order By RT.Vencimento', N'ColaboradorNr'),
(N'PedidoVenda', N'28', N'Uso pelo número (pedido de um contrato)', N'Select UsoNr, Uso From CFOPUso Where UsoNr = @UsoNr', N'UsoNr'),
(N'PedidoVenda', N'29', N'Indicador de presença pelo número (pedido de um contrato)', N'Select TransacaoNr From IndPres Where TransacaoNr = @TransacaoNr', N'TransacaoNr')
GO

-- Returns (Devolucao): a return (MovimentoNr 3, purpose 4) of goods of invoiced documents, a
-- purchase's entry (0) or a sale (1) of the company and partner, found by their NF-e key or NF serie
-- and number; the products of the documents referred to (SeriePedido: serie-number of their orders,
-- in @Pedidos as .s-n..s-n.) grouped by price and lot, and the returns' report. The operations of a
-- return are the entry ones (OperacaoCVP 0), as the fiscal screens list them.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'Devolucao', N'1', N'Devolução com empresa, fornecedor e entrega', N'Select PV.*, PV.ComprovanteSerie ComprovanteAP, PV.CPFiscal NotasF, OP.Operacao, US.Uso, MF.DTransporte, VD.Colaborador Vendedor, TP.Tabela, PP.Descricao, FP.FormaPagto, TR.Colaborador Transportadora,
 Format(EE.CEP, ''00000-000'') ECEP, Concat(EE.Logradouro, '' '', EE.Endereco) EEndereco, EE.Bairro EBairro, EM.Municipio EMunicipio, EM.UF EUF,
 Format(RE.CEP, ''00000-000'') RCEP, Concat(RE.Logradouro, '' '', RE.Endereco) REndereco, RE.Bairro RBairro, RM.Municipio RMunicipio, RM.UF RUF,
 Cast(0 As int) QLotes, N'''' PedidoNre, R.*, A.*
 From PedidoVenda PV
 Inner Join (Select PV.PVendaNr, PV.PVenda, PV.NomeCurto, IsNull(M.UF, '''') UFR, IsNull(M.Pais, '''') Paisr, PV.CRTRNr,
 PV.FSDBCIPI, PV.FSDBCICMS, PV.FSDBCPIS, PV.FSDBCCOFINS, PV.LimiteMC, PV.RegraFinanceiraP, PV.ZF
 From PVenda PV
 Left Join Endereco E On E.CodLog = PV.CodLogc
 Left Join Municipio M On M.MunicipioNr = E.MunicipioNr) R On R.PVendaNr = PV.PVendaNr
 Inner Join (Select C.ColaboradorNr, C.Colaborador, dbo.FMPessoa(C.Pessoa, C.CNPJCPF) CNPJCPF, C.IERG,
 IsNull(M.UF, '''') UFA, IsNull(M.Pais, '''') Paisa, C.CRTNr CRTANr, C.ContribuinteICMS,
 Case When IsNull(C.ZFMALC, '''') = '''' Then 0 Else 1 End ZF, 0 Suspenso,
 Cast(IsNull(CL.ProdTabela, 0) As int) ProdTabela, IsNull(CL.ControlaCredito, 0) ControlaCredito,
 Cast(IsNull(CL.LimiteCredito, 0) As decimal(18, 2)) LimiteCredito, C.ColaboradorNr PagadorNr,
 (Select Count(*) From RCTitulos RT Inner Join Receber RC On RC.ReceberNr = RT.ReceberNr
   Where RC.ColaboradorNr = C.ColaboradorNr And RC.Cancelado = 0 And RT.RecebidoEm Is Null
     And RT.Vencimento < Cast(GetDate() As date)) TitulosAtrasados,
 CL.CDCNr, Cast(Null As nvarchar(100)) DSCDC, Cast(Null As nvarchar(100)) DSProjeto,
 Cast(Null As decimal(9, 2)) Comissao, Cast(Null As decimal(9, 2)) ComissaoGerente, Cast(Null As decimal(9, 2)) ComissaoPromotor,
 0 RetPIS, Cast(0 As decimal(9, 2)) ARetPIS, 0 RetCOFINS, Cast(0 As decimal(9, 2)) ARetCOFINS,
 CL.VendedorNr, VD.Colaborador Vendedor, 0 Suspensoe, VD.GerenteNr,
 CL.TabelaPrecoNr, TP.Tabela, Cast(IsNull(CL.DescontoNC, 0) As decimal(9, 2)) DescontoNC,
 Cast(Null As nvarchar(30)) Plano, Cast(Null As nvarchar(100)) Descricao, Cast(Null As int) Qtde, Cast(Null As nvarchar(10)) Unidade,
 Cast(Null As int) Ocorrencias, Cast(Null As int) ParcelaP, Cast(Null As nvarchar(10)) UnidadePP,
 CL.FormaPagtoNr, FP.FormaPagto, Cast(Null As int) LocalNrVD,
 CL.TransportadoraNr, TR.Colaborador Transportadora,
 C.CodLogc cCodLog, EE.CodLog eCodLog, Format(EE.CEP, ''00000-000'') ECEP, Concat(EE.Logradouro, '' '', EE.Endereco) EEndereco,
 EE.Bairro EBairro, EM.Municipio EMunicipio, EM.UF EUF,
 Case When C.CodLoge Is Null Then C.Numeroc Else C.Numeroe End ENumero,
 Case When C.CodLoge Is Null Then C.Complementoc Else C.Complementoe End EComplemento,
 IsNull(Convert(nvarchar(10), IsNull(FN.CompradorNr, CL.VendedorNr)), '''') CompradorNr, C.CNPJCPF ECNPJCPF
 From Colaborador C
 Left Join Cliente CL On CL.ColaboradorNr = C.ColaboradorNr
 Left Join Fornecedor FN On FN.ColaboradorNr = C.ColaboradorNr
 Left Join Endereco E On E.CodLog = C.CodLogc
 Left Join Municipio M On M.MunicipioNr = E.MunicipioNr
 Left Join Endereco EE On EE.CodLog = IsNull(C.CodLoge, C.CodLogc)
 Left Join Municipio EM On EM.MunicipioNr = EE.MunicipioNr
 Left Join Colaborador VD On VD.ColaboradorNr = CL.VendedorNr
 Left Join Colaborador TR On TR.ColaboradorNr = CL.TransportadoraNr
 Left Join TabelaPreco TP On TP.TabelaPrecoNr = CL.TabelaPrecoNr
 Left Join FormaPagto FP On FP.FormaPagtoNr = CL.FormaPagtoNr) A On A.ColaboradorNr = PV.ColaboradorNr
 Left Join OperacaoCVP OP On OP.MovimentoNr = Case When PV.MovimentoNr In (0, 3) Then 0 Else 1 End And OP.OperacaoNr = PV.OperacaoNr
 Left Join CFOPUso US On US.UsoNr = PV.UsoNr
 Left Join (Select 0 Transporte, N''Por conta do emitente'' DTransporte Union All Select 1, N''Por conta do destinatário''
 Union All Select 2, N''Por conta de terceiros'' Union All Select 3, N''Próprio, por conta do remetente''
 Union All Select 4, N''Próprio, por conta do destinatário'' Union All Select 9, N''Sem transporte'') MF On MF.Transporte = PV.Transporte
 Left Join Colaborador VD On VD.ColaboradorNr = PV.VendedorNr
 Left Join TabelaPreco TP On TP.TabelaPrecoNr = PV.TabelaPrecoNr
 Left Join PlanoPagto PP On PP.Plano = PV.Plano
 Left Join FormaPagto FP On FP.FormaPagtoNr = PV.FormaPagtoNr
 Left Join Colaborador TR On TR.ColaboradorNr = PV.TransportadoraNr
 Left Join Endereco EE On EE.CodLog = PV.eCodLog
 Left Join Municipio EM On EM.MunicipioNr = EE.MunicipioNr
 Left Join Endereco RE On RE.CodLog = PV.rCodLog
 Left Join Municipio RM On RM.MunicipioNr = RE.MunicipioNr
 Where PV.Serie = @Serie And PV.PedidoNr = @PedidoNr And PV.MovimentoNr = @MovimentoNr', N'Serie,PedidoNr,MovimentoNr'),
(N'Devolucao', N'Colaboradores', N'Fornecedores e clientes', N'Select C.ColaboradorNr, C.Colaborador, dbo.FMPessoa(C.Pessoa, C.CNPJCPF) CNPJCPF From Colaborador C
 Where Exists (Select 1 From Fornecedor F Where F.ColaboradorNr = C.ColaboradorNr) Or Exists (Select 1 From Cliente CL Where CL.ColaboradorNr = C.ColaboradorNr) Order By C.Colaborador', N''),
(N'Devolucao', N'DocChave', N'Documento faturado pela chave', N'Select OP.Operacao Doc, PV.ComprovanteModelo DocModelo, PV.ComprovanteSerie DocSerie, PV.ComprovanteNr DocNumero,
 IsNull(PV.ComprovanteDT, PV.EmitidoEm) DocData, PV.ComprovanteChave DocChave, Case PV.MovimentoNr When 0 Then N''Entrada'' Else N''Saída'' End DocTipo,
 Concat(PV.Serie, ''-'', PV.PedidoNr) SeriePedido
 From PedidoVenda PV Left Join OperacaoCVP OP On OP.MovimentoNr = PV.MovimentoNr And OP.OperacaoNr = PV.OperacaoNr
 Where PV.PVendaNr = @PVendaNr And PV.ColaboradorNr = @ColaboradorNr And PV.MovimentoNr In (0, 1) And PV.ComprovanteStatus In (100, 150) And PV.ComprovanteChave = @DocChave', N'PVendaNr,ColaboradorNr,DocChave'),
(N'Devolucao', N'DocNumero', N'Documento faturado pela série e número', N'Select OP.Operacao Doc, PV.ComprovanteModelo DocModelo, PV.ComprovanteSerie DocSerie, PV.ComprovanteNr DocNumero,
 IsNull(PV.ComprovanteDT, PV.EmitidoEm) DocData, PV.ComprovanteChave DocChave, Case PV.MovimentoNr When 0 Then N''Entrada'' Else N''Saída'' End DocTipo,
 Concat(PV.Serie, ''-'', PV.PedidoNr) SeriePedido
 From PedidoVenda PV Left Join OperacaoCVP OP On OP.MovimentoNr = PV.MovimentoNr And OP.OperacaoNr = PV.OperacaoNr
 Where PV.PVendaNr = @PVendaNr And PV.ColaboradorNr = @ColaboradorNr And PV.MovimentoNr In (0, 1) And PV.ComprovanteStatus In (100, 150) And PV.ComprovanteSerie = @DocSerie And PV.ComprovanteNr = @DocNumero', N'PVendaNr,ColaboradorNr,DocSerie,DocNumero'),
(N'Devolucao', N'Docs', N'Documentos referenciados da devolução', N'Select D.DocumentoNr, D.Doc, D.DocNFe, D.DocChave, D.DocModelo, D.DocSerie, D.DocNumero, D.DocData,
 Case O.MovimentoNr When 0 Then N''Entrada'' When 1 Then N''Saída'' End DocTipo, Concat(O.Serie, ''-'', O.PedidoNr) SeriePedido
 From PedidoDocRef D Outer Apply (Select Top 1 PV.MovimentoNr, PV.Serie, PV.PedidoNr From PedidoVenda PV
   Where PV.PVendaNr = D.PVendaNr And PV.ColaboradorNr = D.ColaboradorNr And PV.MovimentoNr In (0, 1) And PV.ComprovanteStatus In (100, 150)
     And (PV.ComprovanteChave = D.DocChave Or (PV.ComprovanteSerie = D.DocSerie And PV.ComprovanteNr = D.DocNumero))) O
 Where D.PVendaNr = @PVendaNr And D.MovimentoNr = @MovimentoNr And D.Serie = @Serie And D.PedidoNr = @PedidoNr Order By D.DocumentoNr', N'PVendaNr,MovimentoNr,Serie,PedidoNr'),
(N'Devolucao', N'Agrupa', N'Produtos dos documentos referenciados', N'Select PD.Codigo, Sum(IT.Qtde) Qtde, IT.PrecoVendido, IT.nLote, Min(ET.dFab) dFab, Min(ET.dVal) dVal
 From PedidoVenda PV Inner Join PedidoVItem IT On IT.Serie = PV.Serie And IT.PedidoNr = PV.PedidoNr Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr
 Left Join Estoque ET On ET.PVendaNr = PV.PVendaNr And ET.Ano = 0 And ET.ProdutoNr = IT.ProdutoNr And ET.nLote = IT.nLote
 Where CharIndex(Concat(''.'', PV.Serie, ''-'', PV.PedidoNr, ''.''), @Pedidos) > 0
 Group By PD.Codigo, IT.PrecoVendido, IT.nLote Order By PD.Codigo', N'Pedidos'),
(N'Devolucao', N'Relatorios', N'Relatórios da devolução', N'Select Descricao, Report, Params From Relatorio Where Form = :Form: Order By Descricao', N'Form'),
(N'Devolucao', N'R_Devolucao', N'Relatório: a devolução', N'Select PV.Serie, PV.PedidoNr, PV.EmitidoEm, P.PVenda, C.Colaborador, dbo.FMPessoa(C.Pessoa, C.CNPJCPF) CNPJCPF, OP.Operacao, PV.VMercadoria, PV.VIPI, PV.VICMSST, PV.VFiscal,
 (Select Top 1 Concat(D.DocSerie, ''-'', D.DocNumero) From PedidoDocRef D Where D.PVendaNr = PV.PVendaNr And D.MovimentoNr = PV.MovimentoNr And D.Serie = PV.Serie And D.PedidoNr = PV.PedidoNr Order By D.DocumentoNr) Documento
 From PedidoVenda PV Inner Join PVenda P On P.PVendaNr = PV.PVendaNr Inner Join Colaborador C On C.ColaboradorNr = PV.ColaboradorNr
 Left Join OperacaoCVP OP On OP.MovimentoNr = 0 And OP.OperacaoNr = PV.OperacaoNr
 Where PV.Serie = @Serie And PV.PedidoNr = @PedidoNr And PV.MovimentoNr = 3', N'Serie,PedidoNr'),
(N'Devolucao', N'R_Itens', N'Relatório: os produtos devolvidos', N'Select IT.Item, PD.Codigo, IsNull(IT.ITProduto, PD.Produto) Produto, IT.nLote, IT.Qtde, IT.PrecoVendido, IT.VMercadoria, IT.CDCFOP
 From PedidoVItem IT Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr Where IT.Serie = @Serie And IT.PedidoNr = @PedidoNr Order By IT.Item', N'Serie,PedidoNr')
GO

-- Sales management (GestaoVendas): look-ups of its filters, the charts of each view, and the
-- searches. A search's number is view_n[_status]: the view (PD orders, PR products sold, CL
-- customers), n the sum of the qnumber of the filled filters (company 1, customer 2, seller 4,
-- operations 8) and the status typed (0 open, 1 pending, 2 dispatch, 5 concluded; its codes come in
-- @InStatus). Each search row holds its filters' WHERE and names its view's model row (Modelo),
-- whose :Wherex: it fills; the period (De, Ate) is in every model. The label types (any, ETQVenda
-- '%') name ETQPedido, the labels of the order's items: the screen writes the selected order's
-- Serie and PedidoNr into it.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'GestaoVendas', N'Empresa', N'Empresa', N'Select PVenda From PVenda Where PVendaNr = @PVendaNr', N'PVendaNr'),
(N'GestaoVendas', N'Cliente', N'Cliente', N'Select C.Colaborador From Colaborador C Inner Join Cliente CL On CL.ColaboradorNr = C.ColaboradorNr Where C.ColaboradorNr = @ColaboradorNr', N'ColaboradorNr'),
(N'GestaoVendas', N'Clientes', N'Clientes pelo nome', N'Select C.ColaboradorNr, C.Colaborador From Colaborador C Inner Join Cliente CL On CL.ColaboradorNr = C.ColaboradorNr Where C.Colaborador Like @Colaborador Order By C.Colaborador', N'Colaborador'),
(N'GestaoVendas', N'Vendedor', N'Vendedor', N'Select Colaborador Vendedor From Colaborador Where ColaboradorNr = @VendedorNr And EhEquipe = 1 And Vender = 1', N'VendedorNr'),
(N'GestaoVendas', N'Situacao', N'Situação dos pedidos', N'Select pdStatus From (Select 0 pdStatusNr, N''Abertos'' pdStatus Union All Select 1, N''Pendentes'' Union All Select 2, N''Expedição'' Union All Select 5, N''Concluídos'') S Where pdStatusNr = @pdStatusNr', N'pdStatusNr'),
(N'GestaoVendas', N'Situacoes', N'Situações dos pedidos', N'Select 0 pdStatusNr, N''Abertos'' pdStatus Union All Select 1, N''Pendentes'' Union All Select 2, N''Expedição'' Union All Select 5, N''Concluídos''', N''),
(N'GestaoVendas', N'Etiquetas', N'Etiquetas do pedido', N'Select EtiquetaNr, Etiqueta, N''GestaoVendas;ETQPedido'' Query From Etiqueta Where Etiqueta Like @ETQVenda Order By Etiqueta', N'ETQVenda'),
(N'GestaoVendas', N'ETQPedido', N'Etiquetas dos itens do pedido', N'Select PD.Codigo, IsNull(PD.CodigoBarra, PD.Codigo) CodigoBarra, IsNull(IT.ITProduto, PD.Produto) Produto, IT.Qtde,
 Cast(ET.Contador + Row_Number() Over (Order By IT.Item) As int) Contador
 From PedidoVItem IT Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr Cross Join Etiqueta ET
 Where ET.EtiquetaNr = @EtiquetaNr And IT.Serie = @Serie And IT.PedidoNr = Cast(Replace(''@PedidoNr'', '','', ''.'') As decimal(12, 2)) Order By IT.Item', N'Serie,PedidoNr'),
(N'GestaoVendas', N'20', N'Gráficos da pesquisa', N'Select Grafico, XMLChart From (Select N''Valor por cliente'' Grafico, ''CHGVCliente'' XMLChart, ''PD'' Grupo Union All Select N''Valor por situação'', ''CHGVSituacao'', ''PD''
 Union All Select N''Valor por produto'', ''CHGVProduto'', ''PR'' Union All Select N''Valor por cliente'', ''CHGVCliente'', ''CL'') X Where Grupo = @ChartGroup', N'ChartGroup'),
(N'GestaoVendas', N'PD', N'Pedidos de venda (modelo)', N'Select PV.Serie, PV.PedidoNr, PV.EmitidoEm, PV.PrevisaoEntrega, PV.PVendaNr, PV.ColaboradorNr, C.Colaborador, VD.Colaborador Vendedor,
 OP.Operacao, PV.VMercadoria, PV.VFiscal, PV.VFiscal vFinanceiro, PV.ComprovanteStatus, Case PV.ComprovanteStatus When -2 Then N''Rascunho'' When -1 Then N''Carteira''
 When 0 Then N''Rejeitado'' When 1 Then N''Faturamento Pendente'' When 100 Then N''Faturado'' When 150 Then N''Faturado Fora Prazo'' When 101 Then N''Cancelado''
 When 151 Then N''Cancelado Fora Prazo'' When 105 Then N''Em Processamento'' Else N'''' End Situacao, PV.MovimentoNr, IsNull(PV.GeraFatura, 0) GeraFatura,
 IsNull(PV.GeraEstoque, 0) GeraEstoque, IsNull(PV.Reservado, 0) Reservado, Case When Exists(Select 1 From PedidoLote PL Where PL.Serie = PV.Serie And PL.PedidoNr = PV.PedidoNr) Then 1 Else 0 End TemLotes,
 C.NomeCurto, IsNull(PV.NatOp, OP.Operacao) NATOP, Cast(IsNull(PV.LiberadoRegras, 0) As bit) LiberadoRegras,
 Cast(IsNull(CL.ControlaCredito, 0) As int) ControlaCredito, IsNull(CL.LimiteCredito, 0) LimiteCredito,
 (Select Count(*) From RCTitulos RT Inner Join Receber RC On RC.ReceberNr = RT.ReceberNr Where RC.ColaboradorNr = PV.ColaboradorNr And IsNull(RC.Cancelado, 0) = 0
   And RT.RecebidoEm Is Null And RT.Vencimento < Cast(GetDate() As date)) Titulos, N''%'' ETQVenda
 From PedidoVenda PV Inner Join Colaborador C On C.ColaboradorNr = PV.ColaboradorNr Left Join Cliente CL On CL.ColaboradorNr = PV.ColaboradorNr
 Left Join Colaborador VD On VD.ColaboradorNr = PV.VendedorNr Left Join OperacaoCVP OP On OP.MovimentoNr = PV.MovimentoNr And OP.OperacaoNr = PV.OperacaoNr
 Where PV.MovimentoNr = 1 And (@De Is Null Or PV.EmitidoEm >= @De) And (@Ate Is Null Or PV.EmitidoEm < DateAdd(day, 1, @Ate)) And :Wherex:
 Order By PV.EmitidoEm, PV.Serie, PV.PedidoNr', N''),
(N'GestaoVendas', N'PR', N'Produtos vendidos (modelo)', N'Select PD.Codigo, PD.Produto, PD.UNCom, Sum(IT.Qtde) Qtde, Sum(IT.VMercadoria) VMercadoria,
 Cast(Sum(IT.VMercadoria) / NullIf(Sum(IT.Qtde), 0) As decimal(18, 4)) PrecoVendido, Count(Distinct Concat(PV.Serie, ''-'', PV.PedidoNr)) Pedidos
 From PedidoVenda PV Inner Join PedidoVItem IT On IT.Serie = PV.Serie And IT.PedidoNr = PV.PedidoNr Inner Join Produto PD On PD.ProdutoNr = IT.ProdutoNr
 Where PV.MovimentoNr = 1 And (@De Is Null Or PV.EmitidoEm >= @De) And (@Ate Is Null Or PV.EmitidoEm < DateAdd(day, 1, @Ate)) And :Wherex:
 Group By PD.Codigo, PD.Produto, PD.UNCom Order By PD.Codigo', N''),
(N'GestaoVendas', N'CL', N'Vendas por cliente (modelo)', N'Select PV.ColaboradorNr, C.Colaborador, Count(*) Pedidos, Sum(PV.VMercadoria) VMercadoria, Sum(PV.VFiscal) VFiscal,
 Min(PV.EmitidoEm) Primeiro, Max(PV.EmitidoEm) Ultimo
 From PedidoVenda PV Inner Join Colaborador C On C.ColaboradorNr = PV.ColaboradorNr
 Where PV.MovimentoNr = 1 And (@De Is Null Or PV.EmitidoEm >= @De) And (@Ate Is Null Or PV.EmitidoEm < DateAdd(day, 1, @Ate)) And :Wherex:
 Group By PV.ColaboradorNr, C.Colaborador Order By C.Colaborador', N'')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam, Modelo)
SELECT N'GestaoVendas', Concat(V.Visao, '_', E.b + C.b + D.b + O.b, S.Sufixo), Concat(V.Titulo, ': filtros ', E.b + C.b + D.b + O.b, S.Sufixo),
 Concat(Case When E.b = 1 Then 'PV.PVendaNr = @PVendaNr And ' Else '' End, Case When C.b = 2 Then 'PV.ColaboradorNr = @ColaboradorNr And ' Else '' End,
  Case When D.b = 4 Then 'PV.VendedorNr = @VendedorNr And ' Else '' End,
  Case When O.b = 8 Then 'CharIndex(Concat('','', Format(PV.OperacaoNr, ''000''), '',''), Concat('','', @OperacaoNr, '','')) > 0 And ' Else '' End,
  Case When S.Sufixo <> '' Then 'CharIndex(Concat('','', Format(PV.ComprovanteStatus, ''000''), '',''), Concat('','', @InStatus, '','')) > 0 And ' Else '' End, '1 = 1'),
 N'PVendaNr,ColaboradorNr,VendedorNr,OperacaoNr,De,Ate,InStatus',
 Concat('{"layout":"', V.Layout, '","header":"', V.Titulo, Case When E.b = 1 Then ' - [PVenda]' Else '' End, Case When C.b = 2 Then ' - [Colaborador]' Else '' End,
  Case When D.b = 4 Then ' - [Vendedor]' Else '' End, Case When O.b = 8 Then ' - [HOperacao]' Else '' End, Case When S.Sufixo <> '' Then ' - [pdStatus]' Else '' End,
  '","fixedcol":"', V.Fixa, '","rowtotal":1,"xorder":",', V.Fixa, '","botoeira":"', V.Botoes, '","chart":"', V.Visao, '"}'),
 V.Visao
FROM (SELECT 'PD' Visao, N'Pedidos de Venda' Titulo, 'GVPedidos' Layout, 'PedidoNr' Fixa, 'cmdOrigem,cmdExcel,cmdChart,cmdLiberaCarteira,cmdLiberaRegras,cmdCusto,cmdReserva,cmdEtiqueta,cmdReport' Botoes
      UNION ALL SELECT 'PR', N'Produtos Vendidos', 'GVProdutos', 'Produto', 'cmdExcel,cmdChart'
      UNION ALL SELECT 'CL', N'Vendas por Cliente', 'GVClientes', 'Colaborador', 'cmdExcel,cmdChart') V
 CROSS JOIN (SELECT 0 b UNION ALL SELECT 1) E CROSS JOIN (SELECT 0 b UNION ALL SELECT 2) C
 CROSS JOIN (SELECT 0 b UNION ALL SELECT 4) D CROSS JOIN (SELECT 0 b UNION ALL SELECT 8) O
 CROSS JOIN (SELECT '' Sufixo UNION ALL SELECT '_0' UNION ALL SELECT '_1' UNION ALL SELECT '_2' UNION ALL SELECT '_5') S
GO

-- Price tables (TabelaPreco): the table by number or name, the company with the count of the
-- table's products it has, the company's products (by code and list) and the table's items.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'TabelaPreco', N'1', N'Tabela de preço', N'Select TabelaPrecoNr, Tabela, Suspensa, IDWWW From TabelaPreco Where TabelaPrecoNr = @TabelaPrecoNr', N'TabelaPrecoNr'),
(N'TabelaPreco', N'2', N'Tabelas de preço', N'Select TabelaPrecoNr, Tabela From TabelaPreco Order By Tabela', N''),
(N'TabelaPreco', N'3', N'Tabela de preço pelo nome', N'Select TabelaPrecoNr, Tabela, Suspensa, IDWWW From TabelaPreco Where Tabela = @Tabela', N'Tabela'),
(N'TabelaPreco', N'4', N'Empresa e os produtos dela na tabela', N'Select PVenda, (Select Count(*) From TabelaPrecoItem TI Where TI.TabelaPrecoNr = @TabelaPrecoNr And TI.PVendaNr = PV.PVendaNr) Produtos
 From PVenda PV Where PV.PVendaNr = @PVendaNr', N'PVendaNr,TabelaPrecoNr'),
(N'TabelaPreco', N'5', N'Empresas', N'Select PVendaNr, PVenda From PVenda Order By PVendaNr', N''),
(N'TabelaPreco', N'6', N'Produto vendido pela empresa', N'Select PE.ProdutoNr, PD.Codigo, PD.Produto, PE.PrecoCusto, PE.PrecoVenda PrecoVendaA, PE.PrecoVenda, PE.PrecoVenda PrecoOriginal,
 PE.DescontoLimite, PE.Comissao, PE.ComissaoG, PE.ComissaoP, 1 Editou
 From ProdutoEmpresa PE Inner Join Produto PD On PD.ProdutoNr = PE.ProdutoNr
 Where PE.PVendaNr = @PVendaNr And PD.Codigo = @Codigo And PE.HVenda = 1 And PE.Suspenso = 0', N'PVendaNr,Codigo'),
(N'TabelaPreco', N'7', N'Produtos vendidos pela empresa', N'Select PD.Codigo, PD.Produto From ProdutoEmpresa PE Inner Join Produto PD On PD.ProdutoNr = PE.ProdutoNr
 Where PE.PVendaNr = @PVendaNr And PE.HVenda = 1 And PE.Suspenso = 0 And (PD.Codigo Like @Codigo Or PD.Produto Like @Codigo) Order By PD.Codigo', N'PVendaNr,Codigo'),
(N'TabelaPreco', N'8', N'Produtos da tabela na empresa', N'Select TI.ProdutoNr, PD.Codigo, PD.Produto, PE.PrecoCusto, PE.PrecoVenda PrecoVendaA, TI.PrecoVenda, TI.PrecoVenda PrecoOriginal,
 TI.DescontoLimite, TI.Comissao, TI.ComissaoG, TI.ComissaoP, 0 Editou
 From TabelaPrecoItem TI Inner Join Produto PD On PD.ProdutoNr = TI.ProdutoNr Left Join ProdutoEmpresa PE On PE.ProdutoNr = TI.ProdutoNr And PE.PVendaNr = TI.PVendaNr
 Where TI.TabelaPrecoNr = @TabelaPrecoNr And TI.PVendaNr = @PVendaNr Order By PD.Codigo', N'TabelaPrecoNr,PVendaNr')
GO

-- Markup tables (Markup): the table by number with its items, and the list of tables.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'Markup', N'1', N'Markup', N'Select MarkupNr, Markup, Suspenso, Arredondar, Multiplicador From Markup Where MarkupNr = @MarkupNr', N'MarkupNr'),
(N'Markup', N'2', N'Markups', N'Select MarkupNr, Markup From Markup Order By Markup', N''),
(N'Markup', N'3', N'Itens do markup', N'Select MarkupNr, Item, Descricao, Aliquota, 0 Exclui, UserCad, Cadastrado, UserAlt, Atualizado From MarkupItem Where MarkupNr = @MarkupNr Order By Item', N'MarkupNr')
GO

-- Commissions (ApuraComissao): look-ups of its filters, and the search Titulos_n (n = company 1 +
-- seller 2 + manager 4): the installments received in the period of invoiced orders (@InStatus),
-- not yet in a commission payable, with the base (value - discount + fine + interest) and the
-- order's commission rate; the payable it then opens refuses a document number already used.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam) VALUES
(N'ApuraComissao', N'Empresa', N'Empresa', N'Select PVenda From PVenda Where PVendaNr = @PVendaNr', N'PVendaNr', NULL),
(N'ApuraComissao', N'Vendedor', N'Vendedor', N'Select Colaborador Vendedor From Colaborador Where ColaboradorNr = @VendedorNr And EhEquipe = 1', N'VendedorNr', NULL),
(N'ApuraComissao', N'Gerente', N'Gerente', N'Select Colaborador Gerente From Colaborador Where ColaboradorNr = @GerenteNr And EhEquipe = 1', N'GerenteNr', NULL),
(N'ApuraComissao', N'ComprovanteNr', N'Conta a pagar com o documento', N'Select PagarNr From Pagar Where PVendaNr=:PVendaNr: And ColaboradorNr=:ColaboradorNr: And ComprovanteTP=:ComprovanteTP:
 And ComprovanteSerie=:ComprovanteSerie: And ComprovanteNr=:ComprovanteNr:', N'PVendaNr,ColaboradorNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr', NULL),
(N'ApuraComissao', N'Titulos_3', N'Títulos recebidos: comissão do vendedor', N'Select R.PVendaNr, R.PedidoSerie Serie, R.PedidoNr, C.Colaborador, RT.ReceberNr, RT.Parcela, RT.Vencimento, RT.RecebidoEm, RT.Valor,
 IsNull(RT.vDesconto, 0) vDesconto, IsNull(RT.vMulta, 0) vMulta, IsNull(RT.vJuroDia, 0) vJuroDia, Cast((RT.Valor - IsNull(RT.vDesconto, 0) + IsNull(RT.vMulta, 0) + IsNull(RT.vJuroDia, 0)) As decimal(18, 2)) BCComissao,
 Cast((IT.VComissao * 100 / NullIf(IT.VMercadoria, 0)) As decimal(9, 4)) AComissao, Cast(Round((RT.Valor - IsNull(RT.vDesconto, 0) + IsNull(RT.vMulta, 0) + IsNull(RT.vJuroDia, 0)) * (IT.VComissao * 100 / NullIf(IT.VMercadoria, 0)) / 100, 2) As decimal(18, 2)) VLComissao
 From RCTitulos RT Inner Join Receber R On R.ReceberNr = RT.ReceberNr
 Inner Join PedidoVenda PV On PV.Serie = R.PedidoSerie And PV.PedidoNr = R.PedidoNr And PV.PVendaNr = R.PVendaNr
 Inner Join Colaborador C On C.ColaboradorNr = R.ColaboradorNr
 Inner Join (Select I.Serie, I.PedidoNr, Sum(I.VMercadoria) VMercadoria, Sum(IsNull(I.VComissao, 0)) VComissao From PedidoVItem I Group By I.Serie, I.PedidoNr) IT
  On IT.Serie = PV.Serie And IT.PedidoNr = PV.PedidoNr
 Where R.PVendaNr = @PVendaNr And IsNull(R.Cancelado, 0) = 0 And RT.RecebidoEm >= @De And RT.RecebidoEm < DateAdd(day, 1, @Ate)
 And CharIndex(Concat('','', Format(PV.ComprovanteStatus, ''000''), '',''), Concat('','', @InStatus, '','')) > 0 And PV.VendedorNr = @VendedorNr And IsNull(RT.ComissaoPagarNr, 0) = 0
 Order By R.PedidoNr, RT.ReceberNr, RT.Parcela', N'PVendaNr,De,Ate,InStatus,VendedorNr', N'{"layout":"ACTitulos","header":"Comissão de [Vendedor] - [PVenda] - [De] a [Ate]","fixedcol":"Colaborador","rowtotal":1,"xorder":",PedidoNr","botoeira":"cmdPagar,cmdExcel"}'),
(N'ApuraComissao', N'Titulos_5', N'Títulos recebidos: comissão do gerente', N'Select R.PVendaNr, R.PedidoSerie Serie, R.PedidoNr, C.Colaborador, RT.ReceberNr, RT.Parcela, RT.Vencimento, RT.RecebidoEm, RT.Valor,
 IsNull(RT.vDesconto, 0) vDesconto, IsNull(RT.vMulta, 0) vMulta, IsNull(RT.vJuroDia, 0) vJuroDia, Cast((RT.Valor - IsNull(RT.vDesconto, 0) + IsNull(RT.vMulta, 0) + IsNull(RT.vJuroDia, 0)) As decimal(18, 2)) BCComissao,
 Cast((IT.VComissao * 100 / NullIf(IT.VMercadoria, 0)) As decimal(9, 4)) AComissao, Cast(Round((RT.Valor - IsNull(RT.vDesconto, 0) + IsNull(RT.vMulta, 0) + IsNull(RT.vJuroDia, 0)) * (IT.VComissao * 100 / NullIf(IT.VMercadoria, 0)) / 100, 2) As decimal(18, 2)) VLComissao
 From RCTitulos RT Inner Join Receber R On R.ReceberNr = RT.ReceberNr
 Inner Join PedidoVenda PV On PV.Serie = R.PedidoSerie And PV.PedidoNr = R.PedidoNr And PV.PVendaNr = R.PVendaNr
 Inner Join Colaborador C On C.ColaboradorNr = R.ColaboradorNr
 Inner Join (Select I.Serie, I.PedidoNr, Sum(I.VMercadoria) VMercadoria, Sum(IsNull(I.VComissaog, 0)) VComissao From PedidoVItem I Group By I.Serie, I.PedidoNr) IT
  On IT.Serie = PV.Serie And IT.PedidoNr = PV.PedidoNr
 Where R.PVendaNr = @PVendaNr And IsNull(R.Cancelado, 0) = 0 And RT.RecebidoEm >= @De And RT.RecebidoEm < DateAdd(day, 1, @Ate)
 And CharIndex(Concat('','', Format(PV.ComprovanteStatus, ''000''), '',''), Concat('','', @InStatus, '','')) > 0 And PV.GerenteNr = @GerenteNr And IsNull(RT.ComissaoPagarNrG, 0) = 0
 Order By R.PedidoNr, RT.ReceberNr, RT.Parcela', N'PVendaNr,De,Ate,InStatus,GerenteNr', N'{"layout":"ACTitulos","header":"Comissão de [Gerente] - [PVenda] - [De] a [Ate]","fixedcol":"Colaborador","rowtotal":1,"xorder":",PedidoNr","botoeira":"cmdPagar,cmdExcel"}'),
(N'ApuraComissao', N'Titulos_7', N'Títulos recebidos: comissão do vendedor', N'Select R.PVendaNr, R.PedidoSerie Serie, R.PedidoNr, C.Colaborador, RT.ReceberNr, RT.Parcela, RT.Vencimento, RT.RecebidoEm, RT.Valor,
 IsNull(RT.vDesconto, 0) vDesconto, IsNull(RT.vMulta, 0) vMulta, IsNull(RT.vJuroDia, 0) vJuroDia, Cast((RT.Valor - IsNull(RT.vDesconto, 0) + IsNull(RT.vMulta, 0) + IsNull(RT.vJuroDia, 0)) As decimal(18, 2)) BCComissao,
 Cast((IT.VComissao * 100 / NullIf(IT.VMercadoria, 0)) As decimal(9, 4)) AComissao, Cast(Round((RT.Valor - IsNull(RT.vDesconto, 0) + IsNull(RT.vMulta, 0) + IsNull(RT.vJuroDia, 0)) * (IT.VComissao * 100 / NullIf(IT.VMercadoria, 0)) / 100, 2) As decimal(18, 2)) VLComissao
 From RCTitulos RT Inner Join Receber R On R.ReceberNr = RT.ReceberNr
 Inner Join PedidoVenda PV On PV.Serie = R.PedidoSerie And PV.PedidoNr = R.PedidoNr And PV.PVendaNr = R.PVendaNr
 Inner Join Colaborador C On C.ColaboradorNr = R.ColaboradorNr
 Inner Join (Select I.Serie, I.PedidoNr, Sum(I.VMercadoria) VMercadoria, Sum(IsNull(I.VComissao, 0)) VComissao From PedidoVItem I Group By I.Serie, I.PedidoNr) IT
  On IT.Serie = PV.Serie And IT.PedidoNr = PV.PedidoNr
 Where R.PVendaNr = @PVendaNr And IsNull(R.Cancelado, 0) = 0 And RT.RecebidoEm >= @De And RT.RecebidoEm < DateAdd(day, 1, @Ate)
 And CharIndex(Concat('','', Format(PV.ComprovanteStatus, ''000''), '',''), Concat('','', @InStatus, '','')) > 0 And PV.VendedorNr = @VendedorNr And PV.GerenteNr = @GerenteNr And IsNull(RT.ComissaoPagarNr, 0) = 0
 Order By R.PedidoNr, RT.ReceberNr, RT.Parcela', N'PVendaNr,De,Ate,InStatus,VendedorNr,GerenteNr', N'{"layout":"ACTitulos","header":"Comissão de [Vendedor] ([Gerente]) - [PVenda] - [De] a [Ate]","fixedcol":"Colaborador","rowtotal":1,"xorder":",PedidoNr","botoeira":"cmdPagar,cmdExcel"}')
GO
