-- Stock: locations, balances and movements, label types.
-- Estoque holds one balance row per company, product, location and lot (nLote '' when the product
-- has none); Ano=0 is the current balance. Every screen that moves stock writes an MVEstoque header,
-- numbered by the Contadores document 'Estoque' of company 0, and its MVEstoqueItem lines (Qtde
-- signed: entries positive, outputs negative), then updates Estoque.

CREATE TABLE EstoqueLocal (
    LocalNr int IDENTITY(1,1) NOT NULL,
    Local nvarchar(60) NOT NULL,
    ColaboradorNr int NULL,
    Suspenso int NOT NULL DEFAULT 0,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_EstoqueLocal PRIMARY KEY CLUSTERED (LocalNr)
)
GO

CREATE TABLE Estoque (
    PVendaNr int NOT NULL,
    Ano int NOT NULL DEFAULT 0,
    ProdutoNr int NOT NULL,
    LocalNr int NOT NULL,
    nLote nvarchar(30) NULL,
    EstoqueFisico decimal(18, 4) NOT NULL DEFAULT 0,
    EstoqueReservado decimal(18, 4) NOT NULL DEFAULT 0,
    EstoqueTransf decimal(18, 4) NOT NULL DEFAULT 0,
    PrecoCusto decimal(18, 4) NULL,
    dFab date NULL,
    dVal date NULL,
    UInventario date NULL
)
GO
CREATE INDEX IX_Estoque_Produto ON Estoque (PVendaNr, ProdutoNr, LocalNr, nLote)
GO

CREATE TABLE MVEstoque (
    OcorrenciaNr decimal(18, 0) NOT NULL,
    PVendaNr int NOT NULL,
    Dia date NULL,
    OperacaoNr int NULL,
    UsoNr int NULL,
    LocalNr int NULL,
    ComprovanteTP int NULL,
    ComprovanteSerie nvarchar(10) NULL,
    ComprovanteNr nvarchar(20) NULL,
    ColaboradorNr int NULL,
    OPSerie nvarchar(10) NULL,
    OPNr decimal(18, 0) NULL,
    Observacao nvarchar(200) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_MVEstoque PRIMARY KEY CLUSTERED (OcorrenciaNr)
)
GO

CREATE TABLE MVEstoqueItem (
    OcorrenciaNr decimal(18, 0) NOT NULL,
    Item int NOT NULL,
    PVendaNr int NULL,
    ProdutoNr int NOT NULL,
    LocalNr int NULL,
    nLote nvarchar(30) NULL,
    Qtde decimal(18, 4) NOT NULL DEFAULT 0,
    Valor decimal(18, 4) NULL,
    Referencia nvarchar(60) NULL,
    PrecoCusto decimal(18, 4) NULL,
    PrecoVenda decimal(18, 4) NULL,
    RefugoNr int NULL,
    dFab date NULL,
    dVal date NULL
)
GO
CREATE INDEX IX_MVEstoqueItem_Ocorrencia ON MVEstoqueItem (OcorrenciaNr)
GO
CREATE INDEX IX_MVEstoqueItem_Produto ON MVEstoqueItem (ProdutoNr, LocalNr, nLote)
GO

-- Kinds of document (Comprovante) a movement can carry; ComprovanteTP is matched as two digits
-- against OperacaoCVP.DocsNr.
CREATE TABLE Comprovantes (
    ComprovanteTP int NOT NULL,
    Comprovante nvarchar(60) NOT NULL,
    apelido nvarchar(20) NULL,
    CONSTRAINT PK_Comprovantes PRIMARY KEY CLUSTERED (ComprovanteTP)
)
GO

-- Label types (Etiquetas\<Etiqueta>.xml is the layout) and the products that use each.
CREATE TABLE Etiqueta (
    EtiquetaNr int IDENTITY(1,1) NOT NULL,
    Etiqueta nvarchar(60) NOT NULL,
    Contador decimal(18, 0) NOT NULL DEFAULT 0,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Etiqueta PRIMARY KEY CLUSTERED (EtiquetaNr)
)
GO

CREATE TABLE ProdutoETQ (
    ProdutoNr int NOT NULL,
    EtiquetaNr int NOT NULL,
    CONSTRAINT PK_ProdutoETQ PRIMARY KEY CLUSTERED (ProdutoNr, EtiquetaNr)
)
GO

-- Occurrence numbers of stock movements.
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'Estoque', 1, N'Ocorrência de Estoque', N'Estoque')
GO

-- Stored queries of the stock screens.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'EstoqueLocal', N'1', N'Colaborador do local', N'Select Colaborador From Colaborador Where ColaboradorNr=@ColaboradorNr', N'ColaboradorNr'),
(N'EstoqueLocal', N'2', N'Lista de colaboradores', N'Select ColaboradorNr, Colaborador From Colaborador Order By Colaborador', N'')
GO
