-- Cadastros: per-company product data, packaging, partners (Colaborador with its Cliente and
-- Fornecedor data), addresses (Endereco, Municipio, UFS), the small registers, vehicles and routes.
-- Columns are the ones the code and the screens' dictionaries name; audit columns as elsewhere.

CREATE TABLE ProdutoEmpresa (
    PVendaNr int NOT NULL,
    ProdutoNr int NOT NULL,
    PrecoCusto decimal(18, 6) NULL,
    CustoAtualizado datetime NULL,
    CustoEstrutura bit NOT NULL CONSTRAINT DF_ProdutoEmpresa_CustoEstrutura DEFAULT (0),
    PrecoVenda decimal(18, 6) NULL,
    PrecoAtualizado datetime NULL,
    Multiplicador decimal(18, 6) NULL,
    Arredondar bit NOT NULL CONSTRAINT DF_ProdutoEmpresa_Arredondar DEFAULT (0),
    IPI decimal(9, 4) NULL,
    TPAIPI nvarchar(2) NULL,
    STAntecipada bit NOT NULL CONSTRAINT DF_ProdutoEmpresa_STAntecipada DEFAULT (0),
    Fabricadopor int NULL,
    Comissao decimal(9, 4) NULL,
    ComissaoG decimal(9, 4) NULL,
    ComissaoP decimal(9, 4) NULL,
    DescontoLimite decimal(9, 4) NULL,
    Capacidade decimal(18, 6) NULL,
    Qtde decimal(18, 6) NULL,
    NivelServico decimal(9, 4) NULL,
    TempoReposicao int NULL,
    TempoEReposicao int NULL,
    CDC nvarchar(20) NULL,
    LocalNrE int NULL,
    LocalNrS int NULL,
    ProdutoNre int NULL,
    VersaoNr int NULL,
    Suspenso bit NOT NULL CONSTRAINT DF_ProdutoEmpresa_Suspenso DEFAULT (0),
    IDWWW nvarchar(60) NULL,
    DTWWW datetime NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_ProdutoEmpresa PRIMARY KEY CLUSTERED (PVendaNr, ProdutoNr)
)
GO
CREATE INDEX IX_ProdutoEmpresa_ProdutoNr ON ProdutoEmpresa (ProdutoNr)
GO

-- Packaging variants of a product (ProdutoEmb dialog), with their DUN-14.
CREATE TABLE ProdutoEmb (
    EmbalagemNr int IDENTITY(1,1) NOT NULL,
    ProdutoNr int NOT NULL,
    Embalagem nvarchar(30) NOT NULL,
    Qtde decimal(18, 6) NOT NULL,
    UNCom nvarchar(6) NULL,
    Comprimento decimal(18, 4) NULL,
    Largura decimal(18, 4) NULL,
    Altura decimal(18, 4) NULL,
    DUN14 nvarchar(14) NULL,
    CONSTRAINT PK_ProdutoEmb PRIMARY KEY CLUSTERED (EmbalagemNr)
)
GO
CREATE INDEX IX_ProdutoEmb_ProdutoNr ON ProdutoEmb (ProdutoNr)
GO

-- Customers' and suppliers' own codes of a product.
CREATE TABLE ProdColaborador (
    ColaboradorNr int NOT NULL,
    ProdutoNr int NOT NULL,
    CodigoE nvarchar(60) NULL,
    CodigoEII nvarchar(60) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_ProdColaborador PRIMARY KEY CLUSTERED (ColaboradorNr, ProdutoNr)
)
GO

CREATE TABLE Linha (
    LinhaNr int IDENTITY(1,1) NOT NULL,
    Linha nvarchar(60) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Linha PRIMARY KEY CLUSTERED (LinhaNr)
)
GO

-- Code prefixes: a product with a prefix takes its code from Contador, shaped by Formato (#).
CREATE TABLE Prefixo (
    PrefixoNr int IDENTITY(1,1) NOT NULL,
    Prefixo nvarchar(10) NOT NULL,
    Formato nvarchar(30) NOT NULL,
    Contador decimal(18, 0) NOT NULL CONSTRAINT DF_Prefixo_Contador DEFAULT (1),
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Prefixo PRIMARY KEY CLUSTERED (PrefixoNr)
)
GO

-- Groups of customers and suppliers; the number is typed by the user.
CREATE TABLE Grupo (
    GrupoNr int NOT NULL,
    Grupo nvarchar(60) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Grupo PRIMARY KEY CLUSTERED (GrupoNr)
)
GO

CREATE TABLE Segmento (
    SegmentoNr int IDENTITY(1,1) NOT NULL,
    Segmento nvarchar(60) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Segmento PRIMARY KEY CLUSTERED (SegmentoNr)
)
GO

-- Sales sectors (SetorComercial screen).
CREATE TABLE Setor (
    SetorNr int IDENTITY(1,1) NOT NULL,
    Setor nvarchar(60) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Setor PRIMARY KEY CLUSTERED (SetorNr)
)
GO

CREATE TABLE RedeEmpresas (
    RedeNr int IDENTITY(1,1) NOT NULL,
    Rede nvarchar(60) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_RedeEmpresas PRIMARY KEY CLUSTERED (RedeNr)
)
GO

-- States (or provinces) of each country.
CREATE TABLE UFS (
    Pais nvarchar(60) NOT NULL,
    UF nvarchar(5) NOT NULL,
    Descricao nvarchar(60) NULL,
    Regiao nvarchar(30) NULL,
    UFIBGE int NULL,
    AICMS decimal(9, 4) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_UFS PRIMARY KEY CLUSTERED (Pais, UF)
)
GO

CREATE TABLE Municipio (
    MunicipioNr int IDENTITY(1,1) NOT NULL,
    Pais nvarchar(60) NOT NULL,
    UF nvarchar(5) NOT NULL,
    Municipio nvarchar(60) NOT NULL,
    MunIBGE int NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Municipio PRIMARY KEY CLUSTERED (MunicipioNr)
)
GO
CREATE INDEX IX_Municipio_UF ON Municipio (Pais, UF, Municipio)
GO

-- Street addresses by CEP; CodLog is the address a partner points at (CodLogc, CodLoge).
CREATE TABLE Endereco (
    CodLog int IDENTITY(1,1) NOT NULL,
    CEP int NULL,
    Logradouro nvarchar(30) NULL,
    Endereco nvarchar(100) NOT NULL,
    Altura nvarchar(60) NOT NULL CONSTRAINT DF_Endereco_Altura DEFAULT (''),
    Bairro nvarchar(60) NULL,
    MunicipioNr int NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Endereco PRIMARY KEY CLUSTERED (CodLog)
)
GO
CREATE INDEX IX_Endereco_CEP ON Endereco (CEP)
GO

-- Partners: customers, suppliers, carriers and staff. The commercial (c) and delivery (e)
-- addresses point at Endereco.
CREATE TABLE Colaborador (
    ColaboradorNr int IDENTITY(1,1) NOT NULL,
    Colaborador nvarchar(100) NOT NULL,
    NomeCurto nvarchar(60) NULL,
    Pessoa nvarchar(20) NOT NULL,
    CNPJCPF nvarchar(20) NULL,
    IERG nvarchar(20) NULL,
    IM nvarchar(20) NULL,
    ZFMALC nvarchar(20) NULL,
    STProtocolo nvarchar(30) NULL,
    CRTNr int NULL,
    ContribuinteICMS bit NOT NULL CONSTRAINT DF_Colaborador_ContribuinteICMS DEFAULT (0),
    Porte nvarchar(30) NULL,
    Aniversario nvarchar(5) NULL,
    Fone nvarchar(30) NULL,
    Celular nvarchar(30) NULL,
    EMailC nvarchar(200) NULL,
    Emails nvarchar(200) NULL,
    Site nvarchar(100) NULL,
    Contato nvarchar(60) NULL,
    Pasta nvarchar(260) NULL,
    CodLogc int NULL,
    Numeroc nvarchar(20) NULL,
    Complementoc nvarchar(60) NULL,
    CodLoge int NULL,
    Numeroe nvarchar(20) NULL,
    Complementoe nvarchar(60) NULL,
    SegmentoNr int NULL,
    SetorNr int NULL,
    RedeNr int NULL,
    LocalNr int NULL,
    EhEquipe bit NOT NULL CONSTRAINT DF_Colaborador_EhEquipe DEFAULT (0),
    Vender bit NOT NULL CONSTRAINT DF_Colaborador_Vender DEFAULT (0),
    Comprar bit NOT NULL CONSTRAINT DF_Colaborador_Comprar DEFAULT (0),
    Produzir bit NOT NULL CONSTRAINT DF_Colaborador_Produzir DEFAULT (0),
    GerenteNr int NULL,
    EqAdmWWW bit NOT NULL CONSTRAINT DF_Colaborador_EqAdmWWW DEFAULT (0),
    EqIDWWW nvarchar(60) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Colaborador PRIMARY KEY CLUSTERED (ColaboradorNr)
)
GO
CREATE INDEX IX_Colaborador_CNPJCPF ON Colaborador (CNPJCPF)
GO

-- Customer data of a partner.
CREATE TABLE Cliente (
    ColaboradorNr int NOT NULL,
    VendedorNr int NULL,
    GrupoNr int NULL,
    FormaPagtoNr int NULL,
    CDCNr int NULL,
    TabelaPrecoNr int NULL,
    ProdTabela bit NOT NULL CONSTRAINT DF_Cliente_ProdTabela DEFAULT (0),
    TransportadoraNr int NULL,
    ControlaCredito int NOT NULL CONSTRAINT DF_Cliente_ControlaCredito DEFAULT (0),
    LimiteCredito decimal(18, 2) NULL,
    DescontoPG decimal(9, 4) NULL,
    DescontoNC decimal(9, 4) NULL,
    DiasLimite int NULL,
    Cluster nvarchar(30) NULL,
    CodigoI nvarchar(30) NULL,
    Notas nvarchar(max) NULL,
    IDWWW nvarchar(60) NULL,
    DTWWW datetime NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Cliente PRIMARY KEY CLUSTERED (ColaboradorNr)
)
GO

-- Supplier data of a partner.
CREATE TABLE Fornecedor (
    ColaboradorNr int NOT NULL,
    CompradorNr int NULL,
    GrupoNr int NULL,
    FormaPagtoNr int NULL,
    CDCNr int NULL,
    CodigoI nvarchar(30) NULL,
    Notas nvarchar(max) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Fornecedor PRIMARY KEY CLUSTERED (ColaboradorNr)
)
GO

-- Vehicles of a carrier (Colaborador), as MDF-e declares them.
CREATE TABLE Veiculos (
    ColaboradorNr int NOT NULL,
    ChapaVeiculo nvarchar(8) NOT NULL,
    UF nvarchar(2) NULL,
    RNTC nvarchar(20) NULL,
    Renavam nvarchar(11) NULL,
    TpRod nvarchar(2) NULL,
    TpCar nvarchar(2) NULL,
    Tara int NULL,
    CapKG int NULL,
    CapM3 int NULL,
    CONSTRAINT PK_Veiculos PRIMARY KEY CLUSTERED (ColaboradorNr, ChapaVeiculo)
)
GO

-- Delivery routes and their stops (Roteiros: the route tree, one row a node in order).
CREATE TABLE Rotas (
    RotaNr int IDENTITY(1,1) NOT NULL,
    Rota nvarchar(60) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Rotas PRIMARY KEY CLUSTERED (RotaNr)
)
GO
CREATE TABLE Roteiros (
    RotaNr int NOT NULL,
    Contador int NOT NULL,
    Nivel nvarchar(20) NOT NULL,
    Descricao nvarchar(100) NULL,
    CONSTRAINT PK_Roteiros PRIMARY KEY CLUSTERED (RotaNr, Contador)
)
GO

-- Stored queries of the Cadastros screens (Consulta = what the control's Get/Browse names as query,
-- Numero its number; Componentes the controls whose values become the @parameters).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('UFS', 'Pais', N'Países das UFs', N'Select Distinct Pais From UFS Where Pais Like @Pais Order By Pais', 'Pais'),
('Municipios', 'Pais', N'País com UFs', N'Select Top 1 Pais From UFS Where Pais=@Pais', 'Pais'),
('Municipios', 'Paises', N'Países das UFs', N'Select Distinct Pais From UFS Where Pais Like @Pais Order By Pais', 'Pais'),
('Municipios', 'UF', N'UF do país', N'Select UF From UFS Where Pais=@Pais And UF=@UF', 'Pais,UF'),
('Municipios', 'UFs', N'UFs do país', N'Select UF,Descricao From UFS Where Pais=@Pais And UF Like @UF Order By UF', 'Pais,UF')
GO
