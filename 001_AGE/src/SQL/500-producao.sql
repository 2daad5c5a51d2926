-- Production: resources (machines/labour with their cost), product structures (components and
-- resources per product version), production orders with their inputs and resources, production and
-- stoppage reporting, downtime and scrap reasons, quality specifications; their stored queries.

-- Production resources; Tipo is a TableList 'Recursos' code, Valor the cost per Unidade.
CREATE TABLE Recursos (
    RecursoNr int IDENTITY(1,1) NOT NULL,
    Tipo int NOT NULL,
    Recurso nvarchar(60) NOT NULL,
    Valor decimal(18, 4) NOT NULL CONSTRAINT DF_Recursos_Valor DEFAULT (0),
    Unidade nvarchar(6) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Recursos PRIMARY KEY CLUSTERED (RecursoNr)
)
GO

-- Components of a product version (Produto.VersaoNr is the current one): ProdutoNre in Qtde per unit.
CREATE TABLE ProdutoEstru (
    ProdutoNr int NOT NULL,
    VersaoNr int NOT NULL,
    Item int NOT NULL,
    ProdutoNre int NOT NULL,
    Qtde decimal(18, 6) NOT NULL CONSTRAINT DF_ProdutoEstru_Qtde DEFAULT (0),
    Reutiliza bit NOT NULL CONSTRAINT DF_ProdutoEstru_Reutiliza DEFAULT (0),
    UserCad int NULL,
    Cadastrado datetime NULL,
    CONSTRAINT PK_ProdutoEstru PRIMARY KEY CLUSTERED (ProdutoNr, VersaoNr, Item)
)
GO
CREATE INDEX IX_ProdutoEstru_ProdutoNre ON ProdutoEstru (ProdutoNre)
GO

-- Resources of a product version: Qtde of RecursoNr per unit, or spread over the capacity when Fixo.
CREATE TABLE ProdutoCusto (
    ProdutoNr int NOT NULL,
    VersaoNr int NOT NULL,
    Item int NOT NULL,
    RecursoNr int NOT NULL,
    Qtde decimal(18, 6) NOT NULL CONSTRAINT DF_ProdutoCusto_Qtde DEFAULT (0),
    Valor decimal(18, 4) NULL,
    Fixo bit NOT NULL CONSTRAINT DF_ProdutoCusto_Fixo DEFAULT (0),
    CONSTRAINT PK_ProdutoCusto PRIMARY KEY CLUSTERED (ProdutoNr, VersaoNr, Item)
)
GO
CREATE INDEX IX_ProdutoCusto_RecursoNr ON ProdutoCusto (RecursoNr)
GO

-- Downtime reasons (APTParada.ParadaNr) and scrap reasons (MVEstoqueItem.RefugoNr).
CREATE TABLE MotivoParada (
    ParadaNr int IDENTITY(1,1) NOT NULL,
    Parada nvarchar(60) NOT NULL,
    Tipo nvarchar(20) NULL,
    Programado bit NULL,
    Suspenso bit NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_MotivoParada PRIMARY KEY CLUSTERED (ParadaNr)
)
GO
CREATE TABLE MotivoRefugo (
    RefugoNr int IDENTITY(1,1) NOT NULL,
    Refugo nvarchar(60) NOT NULL,
    Suspenso bit NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_MotivoRefugo PRIMARY KEY CLUSTERED (RefugoNr)
)
GO

-- RecursoProd: the resource type by its description (1) and the list of types (2).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('RecursoProd', '1', N'Tipo de recurso', N'Select Cast(Codigo As Int) Tipo,Descricao From TableList Where Nome=''Recursos'' And Descricao=@Descricao', 'Descricao'),
('RecursoProd', '2', N'Tipos de recurso', N'Select Descricao,Cast(Codigo As Int) Tipo From TableList Where Nome=''Recursos'' And Descricao Like @Descricao Order By Descricao', 'Descricao')
GO
