-- Fiscal registers (menu Fiscal): option lists, tax regimes, operations and CFOP uses, CFOP rules,
-- NCM (TIPI), ICMS between states, ICMS incentives, tax adjustments, fiscal messages, units,
-- presence indicators, operation events, SEFAZ event and return codes, DF-e settings.
-- Flags are int 0/1 (the tax calculation multiplies by them); -1 in a key column means "any".

-- Option lists the code reads by Nome (Codigo is text: Codigo=convert(varchar,...)).
CREATE TABLE TableList (
    Nome nvarchar(50) NOT NULL,
    Codigo nvarchar(20) NOT NULL,
    Descricao nvarchar(200) NULL,
    CONSTRAINT PK_TableList PRIMARY KEY (Nome, Codigo)
)
GO

-- Tax regimes (CRT) of the sender (CRTRNr) and of the buyer (CRTANr); CST = 'cst' or 'csosn',
-- the ICMS code list the regime uses.
CREATE TABLE RegimeTributario (
    CRTNr int NOT NULL CONSTRAINT PK_RegimeTributario PRIMARY KEY,
    Regime nvarchar(60) NOT NULL,
    CRT int NOT NULL,
    CST nvarchar(5) NOT NULL
)
GO

-- Operations per movement (MovimentoNr: TableList 'movimentos'; -1 = stock and production
-- operations, looked up by name). Mov: 1 stock in, -1 stock out. DocsNr: document types
-- (Comprovantes, two digits, comma separated). comercial = 1: used by orders.
CREATE TABLE OperacaoCVP (
    MovimentoNr int NOT NULL,
    OperacaoNr int NOT NULL,
    Operacao nvarchar(60) NOT NULL,
    Mov int NOT NULL CONSTRAINT DF_OperacaoCVP_Mov DEFAULT (0),
    DocsNr nvarchar(30) NULL,
    comercial int NOT NULL CONSTRAINT DF_OperacaoCVP_comercial DEFAULT (0),
    CONSTRAINT PK_OperacaoCVP PRIMARY KEY (MovimentoNr, OperacaoNr)
)
GO

-- Uses of a CFOP (Usos screen): revenda, consumo, industrialização... UsoNr -1 = any use.
CREATE TABLE CFOPUso (
    UsoNr int IDENTITY(1,1) NOT NULL CONSTRAINT PK_CFOPUso PRIMARY KEY,
    Uso nvarchar(60) NOT NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO

-- CFOP rules (CFOP screen). A rule is found by MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr,
-- DestinoNr (1 Estadual, 2 Interestadual, 3 Exterior), FabricadoPor (1 own product, 0 third
-- party), STAntecipada, RST (item under ST: MVA), BRICMS (base reduction) and ICMSIsento.
-- The code printed on the document is Grupo (1-3 entries, 5-7 exits) followed by Codigo;
-- GrupoSTEST/CodigoSTEST give the code for goods under ST. DT* = the tax is charged on the
-- document; BR* = the base reduction of the item (RB) applies to that tax; ICMSIPI = IPI enters
-- the ICMS base; ICMSBCPIS/ICMSBCCOFINS = own ICMS leaves the PIS/COFINS base; PISIPI/COFINSIPI
-- = IPI enters it; STBCPIS/STBCCOFINS = ICMS-ST enters it; APIS/ACOFINS rates; *CRED = credit
-- rates of an entry.
CREATE TABLE CFOP (
    CFOP int IDENTITY(1,1) NOT NULL CONSTRAINT PK_CFOP PRIMARY KEY,
    MovimentoNr int NOT NULL,
    CRTRNr int NOT NULL,
    CRTANr int NOT NULL,
    OperacaoNr int NOT NULL,
    UsoNr int NOT NULL,
    DestinoNr int NOT NULL,
    FabricadoPor int NOT NULL CONSTRAINT DF_CFOP_FabricadoPor DEFAULT (1),
    STAntecipada int NOT NULL CONSTRAINT DF_CFOP_STAntecipada DEFAULT (0),
    RST int NOT NULL CONSTRAINT DF_CFOP_RST DEFAULT (0),
    BRICMS int NOT NULL CONSTRAINT DF_CFOP_BRICMS DEFAULT (0),
    ICMSIsento int NOT NULL CONSTRAINT DF_CFOP_ICMSIsento DEFAULT (0),
    Grupo int NOT NULL,
    Codigo nvarchar(4) NOT NULL,
    GrupoSTEST int NULL,
    CodigoSTEST nvarchar(4) NULL,
    NATOP nvarchar(60) NULL,
    CSTICMS nvarchar(3) NULL,
    CSOSN nvarchar(3) NULL,
    CSTIPI nvarchar(2) NULL,
    CSTPIS nvarchar(2) NULL,
    CSTCOFINS nvarchar(2) NULL,
    DTICMS int NOT NULL CONSTRAINT DF_CFOP_DTICMS DEFAULT (0),
    DTIPI int NOT NULL CONSTRAINT DF_CFOP_DTIPI DEFAULT (0),
    DTST int NOT NULL CONSTRAINT DF_CFOP_DTST DEFAULT (0),
    DTPIS int NOT NULL CONSTRAINT DF_CFOP_DTPIS DEFAULT (0),
    DTCOFINS int NOT NULL CONSTRAINT DF_CFOP_DTCOFINS DEFAULT (0),
    DTFCP int NOT NULL CONSTRAINT DF_CFOP_DTFCP DEFAULT (0),
    DTIBPTAX int NOT NULL CONSTRAINT DF_CFOP_DTIBPTAX DEFAULT (0),
    DIFALTem int NOT NULL CONSTRAINT DF_CFOP_DIFALTem DEFAULT (0),
    ICMSDestino int NOT NULL CONSTRAINT DF_CFOP_ICMSDestino DEFAULT (0),
    BRIPI int NOT NULL CONSTRAINT DF_CFOP_BRIPI DEFAULT (0),
    BRST int NOT NULL CONSTRAINT DF_CFOP_BRST DEFAULT (0),
    BRPIS int NOT NULL CONSTRAINT DF_CFOP_BRPIS DEFAULT (0),
    BRCOFINS int NOT NULL CONSTRAINT DF_CFOP_BRCOFINS DEFAULT (0),
    ICMSIPI int NOT NULL CONSTRAINT DF_CFOP_ICMSIPI DEFAULT (0),
    ICMSBCPIS int NOT NULL CONSTRAINT DF_CFOP_ICMSBCPIS DEFAULT (0),
    ICMSBCCOFINS int NOT NULL CONSTRAINT DF_CFOP_ICMSBCCOFINS DEFAULT (0),
    PISIPI int NOT NULL CONSTRAINT DF_CFOP_PISIPI DEFAULT (0),
    COFINSIPI int NOT NULL CONSTRAINT DF_CFOP_COFINSIPI DEFAULT (0),
    STBCPIS int NOT NULL CONSTRAINT DF_CFOP_STBCPIS DEFAULT (0),
    STBCCOFINS int NOT NULL CONSTRAINT DF_CFOP_STBCCOFINS DEFAULT (0),
    APIS decimal(7, 4) NULL,
    ACOFINS decimal(7, 4) NULL,
    IPICRED decimal(7, 4) NULL,
    ICMSCRED decimal(7, 4) NULL,
    PISCRED decimal(7, 4) NULL,
    COFINSCRED decimal(7, 4) NULL,
    Origem nvarchar(100) NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO
CREATE INDEX IX_CFOP_Regra ON CFOP (MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr, DestinoNr)
GO

-- NCM (NCM screen): IPI rate AIPI, as a percentage (TPAIPI '%') or an amount per unit ('$');
-- TEC = MERCOSUL external tariff; IBPTAX = approximate tax burden (%).
CREATE TABLE TIPI (
    IPICodigo nvarchar(10) NOT NULL CONSTRAINT PK_TIPI PRIMARY KEY,
    Descricao nvarchar(250) NOT NULL,
    AIPI decimal(9, 4) NULL,
    TPAIPI nvarchar(1) NOT NULL CONSTRAINT DF_TIPI_TPAIPI DEFAULT ('%'),
    TEC decimal(7, 4) NULL,
    IBPTAX decimal(7, 4) NULL,
    CEST nvarchar(7) NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO

-- ICMS from UFR to UFA (UFICMS screen): AICMSC to ICMS contributors, AICMSN to non
-- contributors, AICMSIP for imported goods. The row UFR = UFA holds the UF's internal rate.
CREATE TABLE ICMSUF (
    UFR nvarchar(2) NOT NULL,
    UFA nvarchar(2) NOT NULL,
    AICMSC decimal(5, 2) NULL,
    AICMSN decimal(5, 2) NULL,
    AICMSIP decimal(5, 2) NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    CONSTRAINT PK_ICMSUF PRIMARY KEY (UFR, UFA)
)
GO

-- ICMS incentives (Incentivos screen) of a sender regime CRTNr in UFR for an NCM (IPICodigo),
-- per destination UFA: RB base reduction (%), MVA, FCP/FCPST rates, ICMSCRED presumed credit,
-- cBenef benefit code, Isento exemption.
CREATE TABLE ICMSIncentivos (
    CRTNr int NOT NULL,
    UFR nvarchar(2) NOT NULL,
    IPICodigo nvarchar(10) NOT NULL,
    UFA nvarchar(2) NOT NULL,
    RB decimal(7, 4) NULL,
    MVA decimal(7, 4) NULL,
    FCP decimal(7, 4) NULL,
    FCPST decimal(7, 4) NULL,
    ICMSCRED decimal(7, 4) NULL,
    cBenef nvarchar(10) NULL,
    Isento int NOT NULL CONSTRAINT DF_ICMSIncentivos_Isento DEFAULT (0),
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    CONSTRAINT PK_ICMSIncentivos PRIMARY KEY (CRTNr, UFR, IPICodigo, UFA)
)
GO

-- Fiscal messages printed on documents (MSGFiscal screen).
CREATE TABLE MSGFiscal (
    CDMSGFiscal nvarchar(10) NOT NULL CONSTRAINT PK_MSGFiscal PRIMARY KEY,
    MsgFiscal nvarchar(1000) NOT NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO

-- Tax adjustments (AjusteTributacao screen): overrides of the CFOP rule for the identifiers
-- given (-1 or empty = any); Ajuste holds which identifiers were given, as 0/1 digits.
CREATE TABLE AjusteTributacao (
    AjusteNr int IDENTITY(1,1) NOT NULL CONSTRAINT PK_AjusteTributacao PRIMARY KEY,
    Ajuste nvarchar(20) NULL,
    MovimentoNr int NOT NULL,
    CRTRNr int NOT NULL,
    CRTANr int NOT NULL,
    UFR nvarchar(2) NULL,
    UFA nvarchar(2) NULL,
    InscricaoNr int NOT NULL CONSTRAINT DF_AjusteTributacao_InscricaoNr DEFAULT (-1),
    OperacaoNr int NOT NULL CONSTRAINT DF_AjusteTributacao_OperacaoNr DEFAULT (-1),
    UsoNr int NOT NULL CONSTRAINT DF_AjusteTributacao_UsoNr DEFAULT (-1),
    IPICodigo nvarchar(10) NULL,
    FabricacaoNr int NOT NULL CONSTRAINT DF_AjusteTributacao_FabricacaoNr DEFAULT (-1),
    SobRegimeNr int NOT NULL CONSTRAINT DF_AjusteTributacao_SobRegimeNr DEFAULT (-1),
    STAntecipada int NOT NULL CONSTRAINT DF_AjusteTributacao_STAntecipada DEFAULT (-1),
    ColaboradorNr int NULL,
    GrupoNr int NULL,
    CSTICMS nvarchar(3) NULL,
    CSOSN nvarchar(3) NULL,
    CSTIPI nvarchar(2) NULL,
    AIPI decimal(9, 4) NULL,
    CSTPIS nvarchar(2) NULL,
    APIS decimal(7, 4) NULL,
    CSTCOFINS nvarchar(2) NULL,
    ACOFINS decimal(7, 4) NULL,
    MVA decimal(7, 4) NULL,
    BRICMS decimal(7, 4) NULL,
    CDMSGFiscal nvarchar(10) NULL,
    Referencia nvarchar(100) NULL,
    Validade datetime NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO

-- Units of measure (UNFiscal screen).
CREATE TABLE UNMedida (
    UReduzida nvarchar(6) NOT NULL CONSTRAINT PK_UNMedida PRIMARY KEY,
    Medida nvarchar(60) NOT NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO

-- Presence indicators / intermediaries of a transaction (IndPres screen); IndPres = NF-e indPres.
CREATE TABLE IndPres (
    TransacaoNr int IDENTITY(1,1) NOT NULL CONSTRAINT PK_IndPres PRIMARY KEY,
    Transacao nvarchar(60) NOT NULL,
    IndPres int NOT NULL,
    CNPJIntTran nvarchar(14) NULL,
    idCadIntTran nvarchar(60) NULL,
    Suspenso int NOT NULL CONSTRAINT DF_IndPres_Suspenso DEFAULT (0),
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO

-- What an operation does per company, movement, operation, use and Zona Franca buyer (ZF)
-- (OperacaoEventos screen); FinalidadeNr: TableList 'finNFe' (NF-e finNFe), CDPerfil its profile.
CREATE TABLE OperacaoEvento (
    PVendaNr int NOT NULL,
    MovimentoNr int NOT NULL,
    OperacaoNr int NOT NULL,
    UsoNr int NOT NULL,
    ZF int NOT NULL CONSTRAINT DF_OperacaoEvento_ZF DEFAULT (0),
    FinalidadeNr int NULL,
    CDPerfil nvarchar(10) NULL,
    GeraFinanceiro int NOT NULL CONSTRAINT DF_OperacaoEvento_GeraFinanceiro DEFAULT (0),
    GeraEstoque int NOT NULL CONSTRAINT DF_OperacaoEvento_GeraEstoque DEFAULT (0),
    GeraComissao int NOT NULL CONSTRAINT DF_OperacaoEvento_GeraComissao DEFAULT (0),
    GeraFrete int NOT NULL CONSTRAINT DF_OperacaoEvento_GeraFrete DEFAULT (0),
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    CONSTRAINT PK_OperacaoEvento PRIMARY KEY (PVendaNr, MovimentoNr, OperacaoNr, UsoNr, ZF)
)
GO

-- SEFAZ event codes (SEFAZEventos screen); Acao: TableList 'NFEventoAcao'.
CREATE TABLE SEFAZEventos (
    Codigo int NOT NULL CONSTRAINT PK_SEFAZEventos PRIMARY KEY,
    Descricao nvarchar(200) NOT NULL,
    Acao int NOT NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO
-- The NF-e/MDF-e events the DF-e engines register (tpEvento of the SEFAZ layouts); an event
-- missing here stops the engine until the user enters it.
INSERT INTO SEFAZEventos (Codigo, Descricao, Acao) VALUES
(110110, N'Carta de Correção', 2), (110111, N'Cancelamento', 1), (110112, N'Encerramento', 3),
(110114, N'Inclusão de Condutor', 4), (210200, N'Confirmação da Operação', 5), (210210, N'Ciência da Operação', 5),
(210220, N'Desconhecimento da Operação', 5), (210240, N'Operação não Realizada', 5)
GO

-- SEFAZ return codes (SEFAZRetornos screen) per Evento (1 NF-e, 2 MDF-e); Status: TableList
-- 'NFStatus' / 'MDFeStatus'. The DF-e engines add the codes they meet without a Status.
CREATE TABLE SEFAZMsg (
    Evento int NOT NULL,
    Codigo nvarchar(10) NOT NULL,
    Mensagem nvarchar(1000) NULL,
    Status int NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    CONSTRAINT PK_SEFAZMsg PRIMARY KEY (Evento, Codigo)
)
GO

-- DF-e (NF-e, MDF-e) settings: one row.
CREATE TABLE DocsEConfig (
    PastaConfigNFe nvarchar(260) NULL,
    PastaSaidaNFe nvarchar(260) NULL,
    PastaEntradaNFe nvarchar(260) NULL,
    LogPathNFe nvarchar(260) NULL,
    PastaSaidaMDFe nvarchar(260) NULL,
    LogPathMDFe nvarchar(260) NULL,
    VersaoLayoutNFe nvarchar(10) NULL,
    VersaoMDFe nvarchar(10) NULL,
    VersaoManualMDFe nvarchar(10) NULL,
    ValidarEsquema int NOT NULL CONSTRAINT DF_DocsEConfig_ValidarEsquema DEFAULT (1),
    ValidarEsquemaNFe int NOT NULL CONSTRAINT DF_DocsEConfig_ValidarEsquemaNFe DEFAULT (1),
    ConexaoSeguraNFe int NOT NULL CONSTRAINT DF_DocsEConfig_ConexaoSeguraNFe DEFAULT (1),
    TimeOut int NOT NULL CONSTRAINT DF_DocsEConfig_TimeOut DEFAULT (5000),
    TimeOutNFe int NOT NULL CONSTRAINT DF_DocsEConfig_TimeOutNFe DEFAULT (5000),
    SSLType int NOT NULL CONSTRAINT DF_DocsEConfig_SSLType DEFAULT (0),
    SSLCryptLib int NOT NULL CONSTRAINT DF_DocsEConfig_SSLCryptLib DEFAULT (0),
    SSLHttpLib int NOT NULL CONSTRAINT DF_DocsEConfig_SSLHttpLib DEFAULT (0),
    SSLXmlSignLib int NOT NULL CONSTRAINT DF_DocsEConfig_SSLXmlSignLib DEFAULT (0),
    LogNivelNFe int NOT NULL CONSTRAINT DF_DocsEConfig_LogNivelNFe DEFAULT (0),
    LogNivelMDFe int NOT NULL CONSTRAINT DF_DocsEConfig_LogNivelMDFe DEFAULT (0),
    ViewWSNFe int NOT NULL CONSTRAINT DF_DocsEConfig_ViewWSNFe DEFAULT (0),
    ViewWSMDFe int NOT NULL CONSTRAINT DF_DocsEConfig_ViewWSMDFe DEFAULT (0),
    SalvarWSNFe int NOT NULL CONSTRAINT DF_DocsEConfig_SalvarWSNFe DEFAULT (0),
    SalvarWSMDFe int NOT NULL CONSTRAINT DF_DocsEConfig_SalvarWSMDFe DEFAULT (0),
    SalvarArqNFe int NOT NULL CONSTRAINT DF_DocsEConfig_SalvarArqNFe DEFAULT (0),
    SalvarArqMDFe int NOT NULL CONSTRAINT DF_DocsEConfig_SalvarArqMDFe DEFAULT (0),
    SalvarBDNFe int NOT NULL CONSTRAINT DF_DocsEConfig_SalvarBDNFe DEFAULT (1),
    SalvarBDMDFe int NOT NULL CONSTRAINT DF_DocsEConfig_SalvarBDMDFe DEFAULT (1),
    WaitConsultaRetNFe int NOT NULL CONSTRAINT DF_DocsEConfig_WaitConsultaRetNFe DEFAULT (0),
    WaitConsultaRetMDFe int NOT NULL CONSTRAINT DF_DocsEConfig_WaitConsultaRetMDFe DEFAULT (0),
    IntTentativasNFe int NOT NULL CONSTRAINT DF_DocsEConfig_IntTentativasNFe DEFAULT (0),
    IntTentativasMDFe int NOT NULL CONSTRAINT DF_DocsEConfig_IntTentativasMDFe DEFAULT (0),
    TentativasNFe int NOT NULL CONSTRAINT DF_DocsEConfig_TentativasNFe DEFAULT (5),
    TentativasMDFe int NOT NULL CONSTRAINT DF_DocsEConfig_TentativasMDFe DEFAULT (5),
    PCancelamentoNFe int NOT NULL CONSTRAINT DF_DocsEConfig_PCancelamentoNFe DEFAULT (24),
    PCorrecaoNFe int NOT NULL CONSTRAINT DF_DocsEConfig_PCorrecaoNFe DEFAULT (720),
    -- The DF-e environment: 1 production, 2 homologation.
    NFeAmbiente int NOT NULL CONSTRAINT DF_DocsEConfig_NFeAmbiente DEFAULT (2)
)
GO
-- The DF-e settings: folders under the program folder, homologation environment.
INSERT INTO DocsEConfig (PastaConfigNFe, PastaSaidaNFe, PastaEntradaNFe, LogPathNFe, PastaSaidaMDFe, LogPathMDFe, VersaoLayoutNFe, VersaoMDFe, VersaoManualMDFe)
VALUES ('DFe\', 'DFe\NFe\', 'DFe\NFeEntrada\', 'DFe\Log\', 'DFe\MDFe\', 'DFe\Log\', '4.00', '3.00', '3.00')
GO

-- The states (UFS, 100-cadastros.sql).
INSERT INTO UFS (UF, Descricao, Pais, Regiao, UFIBGE) VALUES
('AC', N'Acre', 'Brasil', 'Norte', 12), ('AL', N'Alagoas', 'Brasil', 'Nordeste', 27),
('AP', N'Amapá', 'Brasil', 'Norte', 16), ('AM', N'Amazonas', 'Brasil', 'Norte', 13),
('BA', N'Bahia', 'Brasil', 'Nordeste', 29), ('CE', N'Ceará', 'Brasil', 'Nordeste', 23),
('DF', N'Distrito Federal', 'Brasil', 'Centro-Oeste', 53), ('ES', N'Espírito Santo', 'Brasil', 'Sudeste', 32),
('GO', N'Goiás', 'Brasil', 'Centro-Oeste', 52), ('MA', N'Maranhão', 'Brasil', 'Nordeste', 21),
('MT', N'Mato Grosso', 'Brasil', 'Centro-Oeste', 51), ('MS', N'Mato Grosso do Sul', 'Brasil', 'Centro-Oeste', 50),
('MG', N'Minas Gerais', 'Brasil', 'Sudeste', 31), ('PA', N'Pará', 'Brasil', 'Norte', 15),
('PB', N'Paraíba', 'Brasil', 'Nordeste', 25), ('PR', N'Paraná', 'Brasil', 'Sul', 41),
('PE', N'Pernambuco', 'Brasil', 'Nordeste', 26), ('PI', N'Piauí', 'Brasil', 'Nordeste', 22),
('RJ', N'Rio de Janeiro', 'Brasil', 'Sudeste', 33), ('RN', N'Rio Grande do Norte', 'Brasil', 'Nordeste', 24),
('RS', N'Rio Grande do Sul', 'Brasil', 'Sul', 43), ('RO', N'Rondônia', 'Brasil', 'Norte', 11),
('RR', N'Roraima', 'Brasil', 'Norte', 14), ('SC', N'Santa Catarina', 'Brasil', 'Sul', 42),
('SP', N'São Paulo', 'Brasil', 'Sudeste', 35), ('SE', N'Sergipe', 'Brasil', 'Nordeste', 28),
('TO', N'Tocantins', 'Brasil', 'Norte', 17)
GO

-- Reference data the code reads.
INSERT INTO TableList (Nome, Codigo, Descricao) VALUES
('movimentos', '0', N'Entrada'), ('movimentos', '1', N'Saída'), ('movimentos', '2', N'Retorno'), ('movimentos', '3', N'Devolução'),
('ProdOrigem', '0', N'Nacional'), ('ProdOrigem', '1', N'Estrangeira - importação direta'),
('ProdOrigem', '2', N'Estrangeira - adquirida no mercado interno'), ('ProdOrigem', '3', N'Nacional com conteúdo de importação acima de 40%'),
('ProdOrigem', '4', N'Nacional produzida conforme processos produtivos básicos'), ('ProdOrigem', '5', N'Nacional com conteúdo de importação até 40%'),
('ProdOrigem', '6', N'Estrangeira - importação direta, sem similar nacional'), ('ProdOrigem', '7', N'Estrangeira - mercado interno, sem similar nacional'),
('ProdOrigem', '8', N'Nacional com conteúdo de importação acima de 70%'),
('NFStatus', '100', N'Autorizado'), ('NFStatus', '101', N'Cancelado'), ('NFStatus', '103', N'Enviado'), ('NFStatus', '104', N'Recebido'),
('NFStatus', '105', N'Processamento'), ('NFStatus', '110', N'Denegado'), ('NFStatus', '-1', N'Rejeitado'),
('MDFeStatus', '100', N'Autorizado'), ('MDFeStatus', '101', N'Cancelado'), ('MDFeStatus', '132', N'Encerrado'), ('MDFeStatus', '103', N'Enviado'),
('MDFeStatus', '105', N'Processamento'), ('MDFeStatus', '-1', N'Rejeitado'), ('MDFeStatus', '0', N'Gravado'),
('NFEventoAcao', '0', N'Nenhuma'), ('NFEventoAcao', '1', N'Cancelar documento'), ('NFEventoAcao', '2', N'Carta de correção'),
('NFEventoAcao', '3', N'Encerrar documento'), ('NFEventoAcao', '4', N'Incluir condutor'), ('NFEventoAcao', '5', N'Manifestação do destinatário'),
('Recursos', '1', N'Máquina'), ('Recursos', '2', N'Mão de obra'),
('RespParalisacao', '1', 'Empresa'), ('RespParalisacao', '2', 'Cliente'), ('RespParalisacao', '3', 'Terceiros'),
-- Payment plans (PlanoPagto): day of the week, a due date on a weekend (1 the Monday after, 2 the
-- Friday before), the count starting after the week/fortnight/month, the time units (first letter read).
('DiaSemana', '1', N'Domingo'), ('DiaSemana', '2', N'Segunda'), ('DiaSemana', '3', N'Terça'), ('DiaSemana', '4', N'Quarta'),
('DiaSemana', '5', N'Quinta'), ('DiaSemana', '6', N'Sexta'), ('DiaSemana', '7', N'Sábado'),
('vencimentofds', '1', N'Posterga'), ('vencimentofds', '2', N'Antecipa'),
('skip', '1', N'Semana'), ('skip', '2', N'Quinzena'), ('skip', '3', N'Mês'),
('UnidadeTempo', '1', N'Dia'), ('UnidadeTempo', '2', N'Semana'), ('UnidadeTempo', '3', N'Mês'), ('UnidadeTempo', '4', N'Ano'),
-- Product groups (Produto.GrupoNr): 0 has no consumption unit, 3 is packaging weight in a
-- structure, 9 (services) has no unit content.
('ProdGrupo', '0', N'Mercadoria para Revenda'), ('ProdGrupo', '1', N'Matéria-Prima'), ('ProdGrupo', '2', N'Produto Acabado'),
('ProdGrupo', '3', N'Embalagem'), ('ProdGrupo', '9', N'Serviço')
GO
INSERT INTO RegimeTributario (CRTNr, Regime, CRT, CST) VALUES
(1, N'Simples Nacional', 1, 'csosn'), (2, N'Simples Nacional - excesso de sublimite', 2, 'csosn'),
-- A foreign partner (Colaborador) is always 5, no ICMS taxpayer.
(3, N'Regime Normal', 3, 'cst'), (4, N'Simples Nacional - MEI', 4, 'csosn'), (5, N'Não Contribuinte', 0, 'cst')
GO
-- Operations: the ones orders use and the stock and production operations their screens look up
-- by name. -1: any operation (adjustments).
INSERT INTO OperacaoCVP (MovimentoNr, OperacaoNr, Operacao, Mov, DocsNr, comercial) VALUES
(0, -1, N'Todas', 0, NULL, 0), (0, 1, N'Compra', 1, NULL, 1),
(1, -1, N'Todas', 0, NULL, 0), (1, 1, N'Venda', -1, NULL, 1),
(-1, 1, N'Produção', 1, NULL, 0), (-1, 2, N'Montagem', 1, '93', 0), (-1, 3, N'Desmontagem', -1, '94', 0),
(-1, 4, N'Inventário', 0, '92', 0), (-1, 5, N'Transferência de Local', 0, '91', 0), (-1, 6, N'Inspeção', 0, NULL, 0),
(-1, 7, N'Embarque', -1, '90', 0), (-1, 8, N'Entrada Manual', 1, '90', 0), (-1, 9, N'Saída Manual', -1, '90', 0),
(-1, 10, N'Requisição de Material', -1, '95', 0), (-1, 11, N'Devolução de Material', 1, '95', 0)
GO
SET IDENTITY_INSERT CFOPUso ON
GO
INSERT INTO CFOPUso (UsoNr, Uso) VALUES (-1, N'Todos')
GO
SET IDENTITY_INSERT CFOPUso OFF
GO

-- CFOP screen: option lists, its look-up lists (browse) and the rule of the keys on screen (get 1).
INSERT INTO TableList (Nome, Codigo, Descricao) VALUES
('CFOPDestino', '1', N'Estadual'), ('CFOPDestino', '2', N'Interestadual'), ('CFOPDestino', '3', N'Exterior'),
('CSTICMS', '00', N'Tributada integralmente'), ('CSTICMS', '10', N'Tributada e com cobrança do ICMS por ST'),
('CSTICMS', '20', N'Com redução de base de cálculo'), ('CSTICMS', '30', N'Isenta ou não tributada e com cobrança do ICMS por ST'),
('CSTICMS', '40', N'Isenta'), ('CSTICMS', '41', N'Não tributada'), ('CSTICMS', '50', N'Suspensão'), ('CSTICMS', '51', N'Diferimento'),
('CSTICMS', '60', N'ICMS cobrado anteriormente por ST'), ('CSTICMS', '70', N'Com redução de base e cobrança do ICMS por ST'),
('CSTICMS', '90', N'Outras'),
('CSOSN', '101', N'Tributada com permissão de crédito'), ('CSOSN', '102', N'Tributada sem permissão de crédito'),
('CSOSN', '103', N'Isenção do ICMS para faixa de receita bruta'), ('CSOSN', '201', N'Com permissão de crédito e cobrança do ICMS por ST'),
('CSOSN', '202', N'Sem permissão de crédito e com cobrança do ICMS por ST'), ('CSOSN', '203', N'Isenção para faixa de receita bruta e cobrança do ICMS por ST'),
('CSOSN', '300', N'Imune'), ('CSOSN', '400', N'Não tributada'), ('CSOSN', '500', N'ICMS cobrado anteriormente por ST ou antecipação'),
('CSOSN', '900', N'Outros')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('CFOP', 'movimento', N'Movimentos', N'Select Descricao Movimento,Cast(Codigo As Int) MovimentoNr From TableList Where Nome=''movimentos'' Order By Codigo', 'Movimento'),
('CFOP', 'regime', N'Regimes tributários', N'Select Regime,CRTNr,CRT,CST From RegimeTributario Order By CRTNr', 'RegimeR'),
('CFOP', 'uso', N'Usos', N'Select Uso,UsoNr From CFOPUso Order By Uso', 'Uso'),
('CFOP', 'destino', N'Destinos', N'Select Descricao Destino,Cast(Codigo As Int) DestinoNr From TableList Where Nome=''CFOPDestino'' Order By Codigo', 'Destino'),
('CFOP', 'csticms', N'CST do ICMS', N'Select Codigo CSTICMS,Descricao DCSTICMS From TableList Where Nome=''CSTICMS'' Order By Codigo', 'CSTICMS'),
('CFOP', 'csosn', N'CSOSN', N'Select Codigo CSOSN,Descricao DCSOSN From TableList Where Nome=''CSOSN'' Order By Codigo', 'CSOSN'),
('Operacao', 'entradabw', N'Operações de entrada', N'Select Operacao,OperacaoNr From OperacaoCVP Where MovimentoNr=0 And OperacaoNr>-1 And comercial=1 Order By Operacao', 'Operacao'),
('Operacao', 'saidabw', N'Operações de saída', N'Select Operacao,OperacaoNr From OperacaoCVP Where MovimentoNr=1 And OperacaoNr>-1 And comercial=1 Order By Operacao', 'Operacao'),
('CFOP', '1', N'Regra CFOP das chaves na tela', N'Select C.CFOP,C.Grupo,C.Codigo,C.GrupoSTEST,C.CodigoSTEST,C.NATOP,C.Origem,C.CSTICMS,T1.Descricao DCSTICMS,C.CSOSN,T2.Descricao DCSOSN,
C.CSTIPI,C.CSTPIS,C.CSTCOFINS,C.APIS,C.ACOFINS,C.IPICRED,C.ICMSCRED,C.PISCRED,C.COFINSCRED,C.DTICMS,C.DTIPI,C.DTST,C.DTPIS,C.DTCOFINS,C.DTFCP,
C.DTIBPTAX,C.DIFALTem,C.ICMSDestino,C.ICMSIPI,C.BRIPI,C.BRST,C.BRPIS,C.BRCOFINS,C.ICMSBCPIS,C.ICMSBCCOFINS,C.PISIPI,C.COFINSIPI,C.STBCPIS,C.STBCCOFINS
From CFOP C Left Join TableList T1 On T1.Nome=''CSTICMS'' And T1.Codigo=C.CSTICMS Left Join TableList T2 On T2.Nome=''CSOSN'' And T2.Codigo=C.CSOSN
Where C.MovimentoNr=:MovimentoNr: And C.CRTRNr=:CRTRNr: And C.CRTANr=:CRTANr: And C.OperacaoNr=:OperacaoNr: And C.UsoNr=:UsoNr: And C.DestinoNr=:DestinoNr:
And C.FabricadoPor=:FabricadoPor: And C.STAntecipada=:STAntecipada: And C.RST=:RST: And C.BRICMS=:BRICMS: And C.ICMSIsento=:ICMSIsento:',
 'MovimentoNr,CRTRNr,CRTANr,OperacaoNr,UsoNr,DestinoNr,FabricadoPor,STAntecipada,RST,BRICMS,ICMSIsento')
GO

-- NCM screen: the NCM of the code typed (get 1), the list of NCMs (browse 2) and the delete check
-- (query;message pairs, :parg: = the code).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('NCM', '1', N'NCM pelo código', N'Select IPICodigo,Descricao,AIPI,TPAIPI,TEC,IBPTAX,CEST From TIPI Where IPICodigo=:IPICodigo:', 'IPICodigo'),
('NCM', '2', N'Lista de NCMs', N'Select IPICodigo,Descricao From TIPI Where IPICodigo Like :IPICodigo:_% Order By IPICodigo', 'IPICodigo'),
('TIPI', 'Delete', N'NCM em uso', N'Select Top 1 Codigo From Produto Where IPICodigo='':parg:'';Produto :Codigo: possui este NCM.', '')
GO

-- UFICMS screen: the UF of origin typed (get 1).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('UFICMS', '1', N'UF de origem', N'Select UF UFR From UFS Where Pais=''Brasil'' And UF=:UFR:', 'UFR')
GO

-- Incentivos screen: the origin UF and the NCM typed, the incentives of the regime, UF and NCM on
-- screen per destination UF (the grid's get).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Incentivos', 'uf', N'UF de origem', N'Select UF UFR From UFS Where Pais=''Brasil'' And UF=:UFR:', 'UFR'),
('Incentivos', 'ncm', N'NCM', N'Select Descricao NDescricao From TIPI Where IPICodigo=:IPICodigo:', 'IPICodigo'),
('Incentivos', '1', N'Incentivos por UF de destino', N'Select UFA,RB,MVA,FCP,FCPST,ICMSCRED,cBenef,Isento From ICMSIncentivos Where CRTNr=:CRTNr: And UFR=:UFR: And IPICodigo=:IPICodigo:', 'CRTNr,UFR,IPICodigo')
GO

-- MSGFiscal screen: the message of the code typed (get 1), the list (browse 2), the delete check.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('MSGFiscal', '1', N'Mensagem pelo código', N'Select CDMSGFiscal,MsgFiscal From MSGFiscal Where CDMSGFiscal=:CDMSGFiscal:', 'CDMSGFiscal'),
('MSGFiscal', '2', N'Lista de mensagens', N'Select CDMSGFiscal,MsgFiscal From MSGFiscal Where CDMSGFiscal Like :CDMSGFiscal:_% Order By CDMSGFiscal', 'CDMSGFiscal'),
('MSGFiscal', 'Delete', N'Mensagem em uso', N'Select Top 1 AjusteNr From AjusteTributacao Where CDMSGFiscal='':parg:'';Ajuste de tributação nº :AjusteNr: usa esta mensagem.', '')
GO

-- OperacaoEventos screen: purposes (finNFe), the company typed, the list of purposes and the events
-- of the keys on screen (get 1).
INSERT INTO TableList (Nome, Codigo, Descricao) VALUES
('finNFe', '1', N'Normal'), ('finNFe', '2', N'Complementar'), ('finNFe', '3', N'Ajuste'), ('finNFe', '4', N'Devolução')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('OperacaoEventos', 'empresa', N'Empresa do usuário', N'Select PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where PV.PVendaNr=:PVendaNr: And UP.UsuarioNr=:UsuarioNr:', 'PVendaNr,UsuarioNr'),
('OperacaoEventos', 'finalidade', N'Finalidades', N'Select Descricao Finalidade,Cast(Codigo As Int) FinalidadeNr From TableList Where Nome=''finNFe'' Order By Codigo', 'Finalidade'),
('OperacaoEventos', '1', N'Eventos das chaves na tela', N'Select CDPerfil,GeraFinanceiro,GeraEstoque,GeraComissao,GeraFrete From OperacaoEvento
Where PVendaNr=:PVendaNr: And MovimentoNr=:MovimentoNr: And OperacaoNr=:OperacaoNr: And UsoNr=:UsoNr: And ZF=:ZF:', 'PVendaNr,MovimentoNr,OperacaoNr,UsoNr,ZF')
GO

-- AjusteTributacao screen: its option lists, look-ups, lists (browse) and the adjustment of the
-- identifiers on screen (1) or of its number.
INSERT INTO TableList (Nome, Codigo, Descricao) VALUES
('AJInscricao', '-1', N'Todas'), ('AJInscricao', '1', N'Contribuinte'), ('AJInscricao', '2', N'Contribuinte isento'), ('AJInscricao', '9', N'Não contribuinte'),
('AJFabricacao', '-1', N'Todas'), ('AJFabricacao', '0', N'Terceiros'), ('AJFabricacao', '1', N'Própria'),
('AJSobRegime', '-1', N'Todos'), ('AJSobRegime', '0', N'Normal'), ('AJSobRegime', '1', N'Substituição tributária'),
('AJSimNao', '-1', N'Todas'), ('AJSimNao', '0', N'Não'), ('AJSimNao', '1', N'Sim')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('AjusteTributacao', 'ajuste', N'Ajuste pelo número', N'Select A.AjusteNr,A.MovimentoNr,TM.Descricao Movimento,A.CRTRNr,R1.Regime Regimer,R1.CST CSTR,A.CRTANr,R2.Regime Regimea,
A.UFR,A.UFA,A.InscricaoNr,TI.Descricao Inscricao,A.OperacaoNr,OP.Operacao,A.UsoNr,U.Uso,A.IPICodigo,A.FabricacaoNr,TF.Descricao Fabricacao,
A.SobRegimeNr,TS.Descricao SobRegime,A.STAntecipada,TA.Descricao DSTAntecipada,A.ColaboradorNr,A.GrupoNr,A.Referencia,
A.CSTICMS,T1.Descricao DCSTICMS,A.CSOSN,T2.Descricao DCSOSN,A.CSTIPI,A.AIPI,A.CSTPIS,A.APIS,A.CSTCOFINS,A.ACOFINS,A.MVA,A.BRICMS,A.CDMSGFiscal,M.MsgFiscal
From AjusteTributacao A Left Join TableList TM On TM.Nome=''movimentos'' And TM.Codigo=A.MovimentoNr
Left Join RegimeTributario R1 On R1.CRTNr=A.CRTRNr Left Join RegimeTributario R2 On R2.CRTNr=A.CRTANr
Left Join TableList TI On TI.Nome=''AJInscricao'' And TI.Codigo=A.InscricaoNr
Left Join OperacaoCVP OP On OP.MovimentoNr=Case When A.MovimentoNr In (0,3) Then 0 Else 1 End And OP.OperacaoNr=A.OperacaoNr
Left Join CFOPUso U On U.UsoNr=A.UsoNr Left Join TableList TF On TF.Nome=''AJFabricacao'' And TF.Codigo=A.FabricacaoNr
Left Join TableList TS On TS.Nome=''AJSobRegime'' And TS.Codigo=A.SobRegimeNr Left Join TableList TA On TA.Nome=''AJSimNao'' And TA.Codigo=A.STAntecipada
Left Join TableList T1 On T1.Nome=''CSTICMS'' And T1.Codigo=A.CSTICMS Left Join TableList T2 On T2.Nome=''CSOSN'' And T2.Codigo=A.CSOSN
Left Join MSGFiscal M On M.CDMSGFiscal=A.CDMSGFiscal Where A.AjusteNr=@AjusteNr', 'AjusteNr'),
('AjusteTributacao', '1', N'Ajuste dos identificadores na tela', N'Select A.AjusteNr,A.Referencia,A.CSTICMS,T1.Descricao DCSTICMS,A.CSOSN,T2.Descricao DCSOSN,A.CSTIPI,A.AIPI,A.CSTPIS,A.APIS,
A.CSTCOFINS,A.ACOFINS,A.MVA,A.BRICMS,A.CDMSGFiscal,M.MsgFiscal
From AjusteTributacao A Left Join TableList T1 On T1.Nome=''CSTICMS'' And T1.Codigo=A.CSTICMS Left Join TableList T2 On T2.Nome=''CSOSN'' And T2.Codigo=A.CSOSN
Left Join MSGFiscal M On M.CDMSGFiscal=A.CDMSGFiscal
Where A.MovimentoNr=@MovimentoNr And A.CRTRNr=@CRTRNr And A.CRTANr=@CRTANr And IsNull(A.UFR,'''')=IsNull(@UFR,'''') And IsNull(A.UFA,'''')=IsNull(@UFA,'''')
And A.InscricaoNr=@InscricaoNr And A.OperacaoNr=@OperacaoNr And A.UsoNr=@UsoNr And IsNull(A.IPICodigo,'''')=IsNull(@IPICodigo,'''') And A.FabricacaoNr=@FabricacaoNr
And A.SobRegimeNr=@SobRegimeNr And A.STAntecipada=@STAntecipada And IsNull(A.ColaboradorNr,0)=IsNull(@ColaboradorNr,0) And IsNull(A.GrupoNr,0)=IsNull(@GrupoNr,0)', ''),
('AjusteTributacao', 'movimentos', N'Movimentos', N'Select Descricao Movimento,Cast(Codigo As Int) MovimentoNr From TableList Where Nome=''movimentos'' Order By Codigo', ''),
('AjusteTributacao', 'regimer', N'Regime do remetente', N'Select CRTNr CRTRNr,CST CSTR From RegimeTributario Where Regime=@Regimer', 'Regimer'),
('AjusteTributacao', 'regimesr', N'Regimes', N'Select Regime Regimer,CRTNr CRTRNr,CST CSTR From RegimeTributario Order By CRTNr', ''),
('AjusteTributacao', 'regimea', N'Regime do adquirente', N'Select CRTNr CRTANr From RegimeTributario Where Regime=@Regimea', 'Regimea'),
('AjusteTributacao', 'regimesa', N'Regimes', N'Select Regime Regimea,CRTNr CRTANr From RegimeTributario Order By CRTNr', ''),
('AjusteTributacao', 'uf', N'UF de origem', N'Select UF UFR From UFS Where Pais=''Brasil'' And UF=@UFR', 'UFR'),
('AjusteTributacao', 'ufa', N'UF de destino', N'Select UF UFA From UFS Where Pais=''Brasil'' And UF=@UFA', 'UFA'),
('AjusteTributacao', 'inscricao', N'Inscrições', N'Select Descricao Inscricao,Cast(Codigo As Int) InscricaoNr From TableList Where Nome=''AJInscricao'' Order By Cast(Codigo As Int)', ''),
('AjusteTributacao', 'operacoes', N'Operações do movimento', N'Select Operacao,OperacaoNr From OperacaoCVP Where MovimentoNr=Case When @MovimentoNr In (0,3) Then 0 Else 1 End Order By OperacaoNr', 'MovimentoNr'),
('AjusteTributacao', 'usos', N'Usos', N'Select Uso,UsoNr From CFOPUso Order By UsoNr', ''),
('AjusteTributacao', 'ncm', N'NCM', N'Select Descricao From TIPI Where IPICodigo=@IPICodigo', 'IPICodigo'),
('AjusteTributacao', 'fabricacao', N'Fabricações', N'Select Descricao Fabricacao,Cast(Codigo As Int) FabricacaoNr From TableList Where Nome=''AJFabricacao'' Order By Cast(Codigo As Int)', ''),
('AjusteTributacao', 'sobregime', N'Regimes de ST', N'Select Descricao SobRegime,Cast(Codigo As Int) SobRegimeNr From TableList Where Nome=''AJSobRegime'' Order By Cast(Codigo As Int)', ''),
('AjusteTributacao', 'simnao', N'ST antecipada', N'Select Descricao DSTAntecipada,Cast(Codigo As Int) STAntecipada From TableList Where Nome=''AJSimNao'' Order By Cast(Codigo As Int)', ''),
('AjusteTributacao', 'csticms', N'CST do ICMS', N'Select Codigo CSTICMS,Descricao DCSTICMS From TableList Where Nome=''CSTICMS'' Order By Codigo', ''),
('AjusteTributacao', 'csosn', N'CSOSN', N'Select Codigo CSOSN,Descricao DCSOSN From TableList Where Nome=''CSOSN'' Order By Codigo', ''),
('AjusteTributacao', 'msg', N'Mensagem fiscal', N'Select MsgFiscal From MSGFiscal Where CDMSGFiscal=@CDMSGFiscal', 'CDMSGFiscal')
GO

-- SEFAZEventos screen: the actions list and the delete check (an event a document registered).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('SEFAZEventos', 'acao', N'Ações', N'Select Descricao Acao,Cast(Codigo As Int) AcaoNr From TableList Where Nome=''NFEventoAcao'' Order By Codigo', 'DAcao'),
('SEFAZEventos', 'Delete', N'Evento em uso', N'Select Top 1 Concat(ComprovanteSerie,''-'',ComprovanteNr) Doc From NFEventos Where Evento='':parg:'';Documento :Doc: registra este evento.', '')
GO
-- SEFAZRetornos screen: the documents (SEFAZMsg.Evento), the one of the number on screen (get 1), the
-- statuses of NF-e (MDF-e lists its own).
INSERT INTO TableList (Nome, Codigo, Descricao) VALUES ('DFeEvento', '1', N'Nota Fiscal Eletrônica'), ('DFeEvento', '2', N'MDF-e')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('SEFAZRetornos', 'evento', N'Documentos', N'Select Descricao Evento,Cast(Codigo As Int) EventoNr From TableList Where Nome=''DFeEvento'' Order By Codigo', 'Evento'),
('SEFAZRetornos', '1', N'Documento pelo número', N'Select Descricao Evento From TableList Where Nome=''DFeEvento'' And Codigo=:EventoNr:', 'EventoNr'),
('SEFAZRetornos', 'status', N'Situações da NF-e', N'Select Descricao Status,Cast(Codigo As Int) StatusNr From TableList Where Nome=''NFStatus'' Order By Cast(Codigo As Int)', 'Status')
GO
