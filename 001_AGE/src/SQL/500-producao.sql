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
    UserAlt int NULL,
    Atualizado datetime NULL,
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

-- E-mail addresses (';'-separated) alerted per company and process (7: product structure changed).
CREATE TABLE alerta (
    ProcessoNr int NOT NULL,
    PVendaNr int NOT NULL,
    email nvarchar(500) NULL,
    CONSTRAINT PK_alerta PRIMARY KEY CLUSTERED (ProcessoNr, PVendaNr)
)
GO

-- ProdutoEstru (old-style screen; :name: takes the value of the control or grid cell of that name):
-- product (1) and its list (2), company (3), structure (4) and resources (5) of a product version,
-- the duplicate's product (6), component (7) and its list (8), resource (9) and its list (10).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('ProdutoEstru', '1', N'Produto', N'Select ProdutoNr,Produto,IsNull(VersaoNr,0) VersaoNr,Cast(DescrEstru As Int) DescrEstru,VariacaoPeso,CicloProd From Produto Where Codigo=:Codigo:', 'Codigo'),
('ProdutoEstru', '2', N'Produtos', N'Select Codigo,Produto From Produto Where Codigo Like :Codigo:_% Order By Codigo', 'Codigo'),
('ProdutoEstru', '3', N'Empresa do produto', N'Select PE.PVendaNr,PV.NomeCurto PVenda,PE.Capacidade,Cast(PE.CustoEstrutura As Int) CustoEstrutura From ProdutoEmpresa PE Inner Join PVenda PV On PV.PVendaNr=PE.PVendaNr Where PE.ProdutoNr=:ProdutoNr: And PE.PVendaNr=:PVendaNr:', 'ProdutoNr,PVendaNr'),
('ProdutoEstru', '4', N'Estrutura', N'Select Case When Exists(Select 1 From ProdutoEstru X Where X.ProdutoNr=PD.ProdutoNr And X.VersaoNr=IsNull(PD.VersaoNr,0)) Then ''+'' Else '''' End SubEstrutura,PD.Codigo Codigoe,PD.Produto Produtoe,PE.Qtde*IsNull(NullIf(PD.FatorUnConsumo,0),1) QtdeIT,IsNull(PD.UnConsumo,PD.UReduzida) Unidade,Round(PE.Qtde*IsNull(PEP.PrecoCusto,0),4) Custo,PE.Reutiliza,PE.Qtde,IsNull(NullIf(PD.FatorUnConsumo,0),1) FatorConsumo,PD.ConteudoU,IsNull(PEP.PrecoCusto,0) PrecoCompra,IsNull(PD.PesoLiquido,0) PesoLiquido,IsNull(PD.PesoBruto,0) PesoBruto,PE.Qtde*IsNull(PD.PesoLiquido,0) PesoLiquidoIT,PE.Qtde*IsNull(PD.PesoBruto,0) PesoBrutoIT,IsNull(PD.GrupoNr,0) GrupoNr,PE.ProdutoNre,PD.ProdutoNr,IsNull(PD.VersaoNr,0) VersaoNr,PE.Item,:PVendaNr: PVendaNr From ProdutoEstru PE Inner Join Produto PD On PD.ProdutoNr=PE.ProdutoNre Left Join ProdutoEmpresa PEP On PEP.ProdutoNr=PE.ProdutoNre And PEP.PVendaNr=:PVendaNr: Where PE.ProdutoNr=:ProdutoNr: And PE.VersaoNr=:VersaoNr: Order By PE.Item', 'ProdutoNr,VersaoNr,PVendaNr'),
('ProdutoEstru', '5', N'Recursos', N'Select RC.Recurso,PC.Qtde,PC.Fixo,RC.Valor,PC.RecursoNr,PC.ProdutoNr,PC.VersaoNr,PC.Item From ProdutoCusto PC Inner Join Recursos RC On RC.RecursoNr=PC.RecursoNr Where PC.ProdutoNr=:ProdutoNr: And PC.VersaoNr=:VersaoNr: Order By PC.Item', 'ProdutoNr,VersaoNr'),
('ProdutoEstru', '6', N'Produto da cópia', N'Select ProdutoNr ProdutoNrd From Produto Where Codigo=:CodigoD: And ProdutoNr<>:ProdutoNr:', 'CodigoD,ProdutoNr'),
('ProdutoEstru', '7', N'Componente', N'Select PD.Codigo Codigoe,PD.Produto Produtoe,IsNull(PD.UnConsumo,PD.UReduzida) Unidade,IsNull(NullIf(PD.FatorUnConsumo,0),1) FatorConsumo,PD.ConteudoU,IsNull(PEP.PrecoCusto,0) PrecoCompra,IsNull(PD.PesoLiquido,0) PesoLiquido,IsNull(PD.PesoBruto,0) PesoBruto,IsNull(PD.GrupoNr,0) GrupoNr,PD.ProdutoNr ProdutoNre,PD.ProdutoNr,IsNull(PD.VersaoNr,0) VersaoNr,:PVendaNr: PVendaNr,Case When Exists(Select 1 From ProdutoEstru X Where X.ProdutoNr=PD.ProdutoNr And X.VersaoNr=IsNull(PD.VersaoNr,0)) Then ''+'' Else '''' End SubEstrutura From Produto PD Left Join ProdutoEmpresa PEP On PEP.ProdutoNr=PD.ProdutoNr And PEP.PVendaNr=:PVendaNr: Where PD.Codigo=:Codigoe: And PD.ProdutoNr<>:ProdutoNr:', 'PVendaNr,ProdutoNr'),
('ProdutoEstru', '8', N'Componentes', N'Select Codigo Codigoe,Produto Produtoe From Produto Where Codigo Like :Codigoe:_% And ProdutoNr<>:ProdutoNr: Order By Codigo', 'ProdutoNr,Codigoe'),
('ProdutoEstru', '9', N'Recurso', N'Select Recurso,Valor,RecursoNr From Recursos Where Recurso=:Recurso:', 'Recurso'),
('ProdutoEstru', '10', N'Recursos', N'Select Recurso,Valor From Recursos Where Recurso Like :Recurso:_% Order By Recurso', 'Recurso')
GO
