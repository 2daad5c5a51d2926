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

-- Production orders (OrdemProducao screen), numbered by the Contadores document 'OrdemProducao' of
-- company 0: the product made, its quantity (VariacaoProd: % more that reporting may reach), plan
-- and real dates, the stock location the production enters; inputs and resources from the product's
-- structure (explosion), at the quantity of the order.
CREATE TABLE OrdemProducao (
    OPSerie nvarchar(10) NOT NULL,
    OPNr decimal(18, 0) NOT NULL,
    PVendaNr int NOT NULL,
    ProdutoNr int NOT NULL,
    VersaoNr int NULL,
    Qtde decimal(18, 4) NOT NULL CONSTRAINT DF_OrdemProducao_Qtde DEFAULT (0),
    VariacaoProd decimal(9, 2) NOT NULL CONSTRAINT DF_OrdemProducao_VariacaoProd DEFAULT (0),
    EmitidoEm date NULL,
    dtInicioP date NULL,
    hInicioP nvarchar(5) NULL,
    dtTerminoP date NULL,
    hTerminoP nvarchar(5) NULL,
    dtInicio date NULL,
    hInicio nvarchar(5) NULL,
    DTTermino date NULL,
    hTermino nvarchar(5) NULL,
    OperacaoNr int NULL,
    LocalNr int NULL,
    nLote nvarchar(30) NULL,
    CustoPrevisto decimal(18, 4) NULL,
    ExResponsavel int NOT NULL CONSTRAINT DF_OrdemProducao_ExResponsavel DEFAULT (0),
    UsuarioNr int NULL,
    Notas nvarchar(500) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_OrdemProducao PRIMARY KEY CLUSTERED (OPSerie, OPNr)
)
GO
CREATE INDEX IX_OrdemProducao_ProdutoNr ON OrdemProducao (ProdutoNr)
GO
-- Inputs of an order: Qtde in the product's reference unit, QtdePedida in its consumption unit.
CREATE TABLE OPInsumo (
    OPSerie nvarchar(10) NOT NULL,
    OPNr decimal(18, 0) NOT NULL,
    Item int NOT NULL,
    ProdutoNr int NOT NULL,
    Qtde decimal(18, 6) NOT NULL CONSTRAINT DF_OPInsumo_Qtde DEFAULT (0),
    QtdePedida decimal(18, 4) NOT NULL CONSTRAINT DF_OPInsumo_QtdePedida DEFAULT (0),
    PrecoCusto decimal(18, 4) NULL,
    Similar bit NOT NULL CONSTRAINT DF_OPInsumo_Similar DEFAULT (0),
    CONSTRAINT PK_OPInsumo PRIMARY KEY CLUSTERED (OPSerie, OPNr, Item)
)
GO
CREATE INDEX IX_OPInsumo_ProdutoNr ON OPInsumo (ProdutoNr)
GO
-- Resources of an order, valued at the resource's value when exploded.
CREATE TABLE OPRecurso (
    OPSerie nvarchar(10) NOT NULL,
    OPNr decimal(18, 0) NOT NULL,
    Item int NOT NULL,
    RecursoNr int NOT NULL,
    Qtde decimal(18, 6) NOT NULL CONSTRAINT DF_OPRecurso_Qtde DEFAULT (0),
    vUnitario decimal(18, 4) NULL,
    Valor decimal(18, 4) NULL,
    CONSTRAINT PK_OPRecurso PRIMARY KEY CLUSTERED (OPSerie, OPNr, Item)
)
GO
CREATE INDEX IX_OPRecurso_RecursoNr ON OPRecurso (RecursoNr)
GO
-- Resource time reported on an order (read by the resource delete check).
CREATE TABLE OPRecursoAPO (
    OPSerie nvarchar(10) NOT NULL,
    OPNr decimal(18, 0) NOT NULL,
    Item int NOT NULL,
    RecursoNr int NOT NULL,
    Dia date NULL,
    Qtde decimal(18, 6) NOT NULL CONSTRAINT DF_OPRecursoAPO_Qtde DEFAULT (0),
    CONSTRAINT PK_OPRecursoAPO PRIMARY KEY CLUSTERED (OPSerie, OPNr, Item)
)
GO
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'OrdemProducao', 1, N'Ordem de Produção', N'2')
GO

-- OrdemProducao (old-style; :name: takes the control's or grid cell's value): company (1), order (2),
-- location (3), product (4) and the product list (5), explosion of the structure into inputs (6) and
-- resources (7) at the order's quantity, movements of an input (8), the order's inputs (9) and
-- resources (10), an input (11), a resource (12) and the resource list (13).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('OrdemProducao', '1', N'Empresa', N'Select PV.PVendaNr,PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr And UP.UsuarioNr=:UsuarioNr: Where PV.PVendaNr=:PVendaNr:', 'PVendaNr,UsuarioNr'),
('OrdemProducao', '2', N'Ordem de produção', N'Select OP.PVendaNr,PV.NomeCurto PVenda,OP.EmitidoEm,OP.LocalNr LocalNrI,EL.Local LocalI,OP.nLote,PD.Codigo,PD.Produto,OP.ProdutoNr OPProdutoNr,OP.VersaoNr,OP.Qtde,OP.VariacaoProd,IsNull(PE.Capacidade,0) Capacidade,OP.dtInicioP,OP.hInicioP,OP.dtTerminoP,OP.hTerminoP,OP.dtInicio,OP.hInicio,OP.DTTermino,OP.hTermino,OP.CustoPrevisto,OP.Notas From OrdemProducao OP Inner Join Produto PD On PD.ProdutoNr=OP.ProdutoNr Inner Join PVenda PV On PV.PVendaNr=OP.PVendaNr Left Join ProdutoEmpresa PE On PE.ProdutoNr=OP.ProdutoNr And PE.PVendaNr=OP.PVendaNr Left Join EstoqueLocal EL On EL.LocalNr=OP.LocalNr Where OP.OPSerie=:OPSerie: And OP.OPNr=:OPNr:', 'OPSerie,OPNr'),
('OrdemProducao', '3', N'Local de estoque', N'Select LocalNr LocalNrI,Local LocalI From EstoqueLocal Where LocalNr=:LocalNrI: And Suspenso=0', 'LocalNrI'),
('OrdemProducao', '4', N'Produto com estrutura', N'Select PD.ProdutoNr OPProdutoNr,PD.Produto,IsNull(PD.VersaoNr,0) VersaoNr,IsNull(PE.Capacidade,0) Capacidade,IsNull(PD.ControlaValidade,0) Controlavalidade From Produto PD Left Join ProdutoEmpresa PE On PE.ProdutoNr=PD.ProdutoNr And PE.PVendaNr=:PVendaNr: Where PD.Codigo=:Codigo: And PD.TemEstrutura=1', 'Codigo,PVendaNr'),
('OrdemProducao', '5', N'Produtos', N'Select Codigo,Produto From Produto Where Codigo Like :Codigo:_% Order By Codigo', 'Codigo'),
('OrdemProducao', '6', N'Explosão: insumos', N'Select PD.Codigo,PD.Produto,IsNull(PD.UnConsumo,PD.UReduzida) Unidade,PE.Qtde*:Qtde:*IsNull(NullIf(PD.FatorUnConsumo,0),1) QtdePedida,0.0 Requisitado,PE.Qtde*:Qtde:*IsNull(NullIf(PD.FatorUnConsumo,0),1) Saldo,Round(PE.Qtde*:Qtde:*IsNull(PEP.PrecoCusto,0),2) vTotal,0.0 vTotalR,PE.Qtde*:Qtde: Qtde,IsNull(NullIf(PD.FatorUnConsumo,0),1) FatorConsumo,IsNull(PEP.PrecoCusto,0) PrecoCusto,PE.ProdutoNre ProdutoNr,Cast(0 As Bit) Similar From ProdutoEstru PE Inner Join Produto PO On PO.ProdutoNr=PE.ProdutoNr And PE.VersaoNr=IsNull(PO.VersaoNr,0) Inner Join Produto PD On PD.ProdutoNr=PE.ProdutoNre Left Join ProdutoEmpresa PEP On PEP.ProdutoNr=PE.ProdutoNre And PEP.PVendaNr=:PVendaNr: Where PE.ProdutoNr=:OPProdutoNr: Order By PE.Item', 'Qtde,PVendaNr,OPProdutoNr'),
('OrdemProducao', '7', N'Explosão: recursos', N'Select RC.Recurso,Case When PC.Fixo=1 Then PC.Qtde Else PC.Qtde*:Qtde: End Qtde,RC.Valor vUnitario,Round(Case When PC.Fixo=1 Then PC.Qtde Else PC.Qtde*:Qtde: End*RC.Valor,2) Valor,PC.RecursoNr From ProdutoCusto PC Inner Join Produto PO On PO.ProdutoNr=PC.ProdutoNr And PC.VersaoNr=IsNull(PO.VersaoNr,0) Inner Join Recursos RC On RC.RecursoNr=PC.RecursoNr Where PC.ProdutoNr=:OPProdutoNr: Order By PC.Item', 'Qtde,OPProdutoNr'),
('OrdemProducao', '8', N'Movimentos do insumo', N'Select Count(*) From MVEstoque MV Inner Join MVEstoqueItem MVI On MVI.OcorrenciaNr=MV.OcorrenciaNr Where MV.OPSerie=:OPSerie: And MV.OPNr=:OPNr: And MVI.ProdutoNr=:ProdutoNr:', 'OPSerie,OPNr,ProdutoNr'),
('OrdemProducao', '9', N'Insumos da ordem', N'Select PD.Codigo,PD.Produto,IsNull(PD.UnConsumo,PD.UReduzida) Unidade,OI.QtdePedida,IsNull(X.Qtde,0)*IsNull(NullIf(PD.FatorUnConsumo,0),1) Requisitado,OI.QtdePedida-IsNull(X.Qtde,0)*IsNull(NullIf(PD.FatorUnConsumo,0),1) Saldo,Round(OI.Qtde*IsNull(OI.PrecoCusto,0),2) vTotal,Round(IsNull(X.Qtde,0)*IsNull(OI.PrecoCusto,0),2) vTotalR,OI.Qtde,IsNull(NullIf(PD.FatorUnConsumo,0),1) FatorConsumo,OI.PrecoCusto,OI.ProdutoNr,OI.Similar,OI.OPSerie,OI.OPNr,OI.Item From OPInsumo OI Inner Join Produto PD On PD.ProdutoNr=OI.ProdutoNr Left Join (Select MV.OPSerie,MV.OPNr,MVI.ProdutoNr,Sum(-MVI.Qtde) Qtde From MVEstoque MV Inner Join MVEstoqueItem MVI On MVI.OcorrenciaNr=MV.OcorrenciaNr Where MVI.Qtde<0 Group By MV.OPSerie,MV.OPNr,MVI.ProdutoNr) X On X.OPSerie=OI.OPSerie And X.OPNr=OI.OPNr And X.ProdutoNr=OI.ProdutoNr Where OI.OPSerie=:OPSerie: And OI.OPNr=:OPNr: Order By OI.Item', 'OPSerie,OPNr'),
('OrdemProducao', '10', N'Recursos da ordem', N'Select RC.Recurso,ORC.Qtde,ORC.vUnitario,ORC.Valor,ORC.RecursoNr,ORC.OPSerie,ORC.OPNr,ORC.Item From OPRecurso ORC Inner Join Recursos RC On RC.RecursoNr=ORC.RecursoNr Where ORC.OPSerie=:OPSerie: And ORC.OPNr=:OPNr: Order By ORC.Item', 'OPSerie,OPNr'),
('OrdemProducao', '11', N'Insumo', N'Select PD.Codigo,PD.Produto,IsNull(PD.UnConsumo,PD.UReduzida) Unidade,0.0 QtdePedida,0.0 Requisitado,0.0 Saldo,0.0 vTotal,0.0 vTotalR,0.0 Qtde,IsNull(NullIf(PD.FatorUnConsumo,0),1) FatorConsumo,IsNull(PEP.PrecoCusto,0) PrecoCusto,PD.ProdutoNr,Cast(1 As Bit) Similar From Produto PD Left Join ProdutoEmpresa PEP On PEP.ProdutoNr=PD.ProdutoNr And PEP.PVendaNr=:PVendaNr: Where PD.Codigo=:Codigo: And PD.ProdutoNr<>:OPProdutoNr:', 'PVendaNr,OPProdutoNr'),
('OrdemProducao', '12', N'Recurso', N'Select Recurso,RecursoNr,0.0 Qtde,Valor vUnitario,0.0 Valor From Recursos Where Recurso=:Recurso:', 'Recurso'),
('OrdemProducao', '13', N'Recursos', N'Select Recurso,Valor From Recursos Where Recurso Like :Recurso:_% Order By Recurso', 'Recurso')
GO

-- Production reporting (OPApontamento, old-style): 8400 = 1 lets the production manager confirm
-- scrap above the produced quantity, 8500 = 1 keeps the entry location of the order. A report is an
-- MVEstoque of the operation 'Produção' (its OcorrenciaNr from 'Estoque', its document number from
-- 'Apontamento') with the shift and times, item 1 the produced quantity and items 2-3 the scrap
-- (negative, with its reason); the order's location and lot balance (Estoque Ano 0) takes them.
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo) VALUES
(8400, 0, '0', N'Responsável pela produção confirma refugo acima do produzido (1) ou não (0)', 'Int32', N'Produção'),
(8500, 0, '0', N'Bloquear o local de entrada da ordem no apontamento (1) ou não (0)', 'Int32', N'Produção')
GO
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'Apontamento', 1, N'Apontamento de Produção', N'2')
GO
-- OPApontamento: the production operation and its counter (1), an open order (2), the person
-- responsible (3), the scrap reasons (4, 5) and the reports of the day and shift (6).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('OPApontamento', '1', N'Operação de produção', N'Select OperacaoNr,''Apontamento'' Contador From OperacaoCVP Where MovimentoNr=-1 And Operacao=''Produção''', ''),
('OPApontamento', '2', N'Ordem de produção aberta', N'Select OP.PVendaNr,PD.Codigo,PD.Produto,OP.ProdutoNr,OP.LocalNr,EL.Local,IsNull(OP.nLote,'''') nLote,IsNull(PE.PrecoCusto,0) PrecoCusto,OP.ExResponsavel From OrdemProducao OP Inner Join Produto PD On PD.ProdutoNr=OP.ProdutoNr Left Join EstoqueLocal EL On EL.LocalNr=OP.LocalNr Left Join ProdutoEmpresa PE On PE.ProdutoNr=OP.ProdutoNr And PE.PVendaNr=OP.PVendaNr Where OP.OPSerie=:OPSerie: And OP.OPNr=:OPNr: And OP.DTTermino Is Null', 'OPSerie,OPNr'),
('OPApontamento', '3', N'Responsável', N'Select Colaborador Responsavel From Colaborador Where ColaboradorNr=:ResponsavelNr:', 'ResponsavelNr'),
('OPApontamento', '4', N'Motivo do refugo 1', N'Select Refugo Refugo1 From MotivoRefugo Where RefugoNr=:RefugoNr1: And IsNull(Suspenso,0)=0', 'RefugoNr1'),
('OPApontamento', '5', N'Motivo do refugo 2', N'Select Refugo Refugo2 From MotivoRefugo Where RefugoNr=:RefugoNr2: And IsNull(Suspenso,0)=0', 'RefugoNr2'),
('OPApontamento', '6', N'Apontamentos do dia e turno', N'Select MV.OPSerie,MV.OPNr,PD.Codigo,PD.Produto,EL.Local,M0.Qtde,M0.PrecoCusto,M0.Valor,Concat(Left(MV.hInicio,2),'':'',Right(MV.hInicio,2)) hInicio,Concat(Left(MV.hTermino,2),'':'',Right(MV.hTermino,2)) hTermino,MV.ColaboradorNr ResponsavelNr,CL.Colaborador Responsavel,M1.Qtde QtdeR1,M1.RefugoNr RefugoNr1,R1.Refugo Refugo1,M2.Qtde QtdeR2,M2.RefugoNr RefugoNr2,R2.Refugo Refugo2,MV.OcorrenciaNr,MV.PVendaNr,M0.ProdutoNr,M0.LocalNr,M0.nLote,MV.ComprovanteSerie,MV.ComprovanteNr From MVEstoque MV Inner Join MVEstoqueItem M0 On M0.OcorrenciaNr=MV.OcorrenciaNr And M0.Item=1 Inner Join Produto PD On PD.ProdutoNr=M0.ProdutoNr Left Join EstoqueLocal EL On EL.LocalNr=M0.LocalNr Left Join Colaborador CL On CL.ColaboradorNr=MV.ColaboradorNr Left Join MVEstoqueItem M1 On M1.OcorrenciaNr=MV.OcorrenciaNr And M1.Item=2 Left Join MotivoRefugo R1 On R1.RefugoNr=M1.RefugoNr Left Join MVEstoqueItem M2 On M2.OcorrenciaNr=MV.OcorrenciaNr And M2.Item=3 Left Join MotivoRefugo R2 On R2.RefugoNr=M2.RefugoNr Where MV.OperacaoNr=:OperacaoNr: And MV.OPNr Is Not Null And MV.Dia=:Dia: And MV.Turno=:Turno: Order By MV.OcorrenciaNr', 'OperacaoNr,Dia,Turno')
GO

-- Stoppages (APTParada, old-style): a resource (machine, line) stopped from hInicio to hTermino on a
-- day and shift for a reason (MotivoParada), numbered by the Contadores document 'APTParada'.
CREATE TABLE APTParada (
    APTSerie nvarchar(10) NOT NULL,
    APTNr decimal(18, 0) NOT NULL,
    PVendaNr int NOT NULL,
    Dia date NOT NULL,
    Turno int NOT NULL,
    RecursoNr int NOT NULL,
    ParadaNr int NOT NULL,
    hInicio nvarchar(5) NOT NULL,
    hTermino nvarchar(5) NOT NULL,
    Observacao nvarchar(200) NULL,
    UsuarioNr int NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    CONSTRAINT PK_APTParada PRIMARY KEY CLUSTERED (APTSerie, APTNr)
)
GO
CREATE INDEX IX_APTParada_Dia ON APTParada (Dia, Turno)
GO
CREATE INDEX IX_APTParada_ParadaNr ON APTParada (ParadaNr)
GO
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'APTParada', 1, N'Apontamento de Paradas', N'2')
GO
-- APTParada: company (1), resource (2), reason (3) and the stoppages of the day and shift (4).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('APTParada', '1', N'Empresa', N'Select PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr And UP.UsuarioNr=:UsuarioNr: Where PV.PVendaNr=:PVendaNr:', 'PVendaNr,UsuarioNr'),
('APTParada', '2', N'Recurso', N'Select Recurso From Recursos Where RecursoNr=:RecursoNr:', 'RecursoNr'),
('APTParada', '3', N'Motivo de parada', N'Select Parada From MotivoParada Where ParadaNr=:ParadaNr: And IsNull(Suspenso,0)=0', 'ParadaNr'),
('APTParada', '4', N'Paradas do dia e turno', N'Select AP.APTSerie,AP.APTNr,AP.PVendaNr,PV.NomeCurto PVenda,AP.RecursoNr,RC.Recurso,AP.ParadaNr,MP.Parada,Concat(Left(AP.hInicio,2),'':'',Right(AP.hInicio,2)) hInicio,Concat(Left(AP.hTermino,2),'':'',Right(AP.hTermino,2)) hTermino,AP.Observacao From APTParada AP Left Join PVenda PV On PV.PVendaNr=AP.PVendaNr Left Join Recursos RC On RC.RecursoNr=AP.RecursoNr Left Join MotivoParada MP On MP.ParadaNr=AP.ParadaNr Where AP.Dia=:Dia: And AP.Turno=:Turno: Order By AP.APTNr', 'Dia,Turno')
GO

-- Quality specifications per product (EspQualidade, old-style; read by the incoming inspection):
-- what is checked, how and with what, and the accepted range in its unit.
CREATE TABLE EspQualidade (
    ProdutoNr int NOT NULL,
    Item int NOT NULL,
    Especificacao nvarchar(100) NOT NULL,
    Metodo nvarchar(100) NULL,
    Instrumento nvarchar(60) NULL,
    Unidade nvarchar(6) NULL,
    ValorMin decimal(18, 4) NULL,
    ValorMax decimal(18, 4) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_EspQualidade PRIMARY KEY CLUSTERED (ProdutoNr, Item)
)
GO
-- EspQualidade: the product (1) and its specifications (2).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('EspQualidade', '1', N'Produto', N'Select ProdutoNr,Produto From Produto Where Codigo=:Codigo:', 'Codigo'),
('EspQualidade', '2', N'Especificações do produto', N'Select Item,Especificacao,Metodo,Instrumento,Unidade,ValorMin,ValorMax From EspQualidade Where ProdutoNr=:ProdutoNr: Order By Item', 'ProdutoNr')
GO

-- GestaoProducao (search screen): company (1, 2) and product (3, 4) look-ups, the charts of a view
-- (20). A view's search is Consulta GestaoProducao, Numero <view>_<sum of the filled filters'
-- qnumber: company 1, product 2, open orders only 4>, its Query the filter that fills :Wherex: of
-- its model (O_<view>) and JSONParam the layout (XML\GRProd<view>), header, totals, chart group
-- and buttons. The orders' report (R_Ordens, Relatorios\GestaoProducao.rdlc) is offered on the
-- order searches (its Relatorio rows in 900-sistema.sql, which creates that table).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam, Modelo) VALUES
('GestaoProducao', '1', N'Empresa do usuário', N'Select PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where PV.PVendaNr=@PVendaNr And UP.UsuarioNr=@UsuarioNr', 'PVendaNr,UsuarioNr', NULL, NULL),
('GestaoProducao', '2', N'Empresas do usuário', N'Select PV.PVendaNr, PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where UP.UsuarioNr=@UsuarioNr Order By PV.PVendaNr', 'UsuarioNr', NULL, NULL),
('GestaoProducao', '3', N'Produto', N'Select ProdutoNr, Produto From Produto Where Codigo=@Codigo', 'Codigo', NULL, NULL),
('GestaoProducao', '4', N'Produtos', N'Select Codigo, Produto, ProdutoNr From Produto Where Codigo Like @Codigo Or Produto Like @Codigo Order By Codigo', 'Codigo', NULL, NULL),
('GestaoProducao', '20', N'Gráficos da pesquisa', N'Select Grafico, XMLChart From (Select ''Produzido por produto'' Grafico, ''CHProdOrdens'' XMLChart, ''Ordens'' Grupo Union All Select ''Refugo por produto'', ''CHProdRefugo'', ''Ordens'' Union All Select ''Produção por produto'', ''CHProdApontamentos'', ''Apontamentos'' Union All Select ''Minutos parados por motivo'', ''CHProdParadas'', ''Paradas'') X Where Grupo=@ChartGroup', 'ChartGroup', NULL, NULL),
('GestaoProducao', 'O_Ordens', N'Ordens de produção (modelo)', N'Select OP.OPSerie,OP.OPNr,OP.EmitidoEm,PD.Codigo,PD.Produto,EL.Local,OP.Qtde,IsNull(A.Produzido,0) Produzido,IsNull(A.Refugo,0) Refugo,OP.Qtde-IsNull(A.Produzido,0) Saldo,OP.CustoPrevisto,Case When OP.DTTermino Is Null Then ''Aberta'' Else ''Encerrada'' End Situacao From OrdemProducao OP Inner Join Produto PD On PD.ProdutoNr=OP.ProdutoNr Left Join EstoqueLocal EL On EL.LocalNr=OP.LocalNr Left Join (Select MV.OPSerie,MV.OPNr,Sum(Case When MI.RefugoNr Is Null Then MI.Qtde Else 0 End) Produzido,Sum(Case When MI.RefugoNr Is Null Then 0 Else -MI.Qtde End) Refugo From MVEstoque MV Inner Join MVEstoqueItem MI On MI.OcorrenciaNr=MV.OcorrenciaNr Where MV.OperacaoNr In (Select OperacaoNr From OperacaoCVP Where MovimentoNr=-1 And Operacao=''Produção'') And MV.OPNr Is Not Null Group By MV.OPSerie,MV.OPNr) A On A.OPSerie=OP.OPSerie And A.OPNr=OP.OPNr Where :Wherex: Order By OP.OPSerie,OP.OPNr', '', NULL, NULL),
('GestaoProducao', 'O_Apontamentos', N'Apontamentos de produção (modelo)', N'Select MV.Dia,MV.Turno,MV.OPSerie,MV.OPNr,PD.Codigo,PD.Produto,MI.Qtde,MI.Valor,MR.Refugo,Concat(Left(MV.hInicio,2),'':'',Right(MV.hInicio,2)) hInicio,Concat(Left(MV.hTermino,2),'':'',Right(MV.hTermino,2)) hTermino,CL.Colaborador Responsavel,MV.OcorrenciaNr From MVEstoque MV Inner Join MVEstoqueItem MI On MI.OcorrenciaNr=MV.OcorrenciaNr Inner Join OrdemProducao OP On OP.OPSerie=MV.OPSerie And OP.OPNr=MV.OPNr Inner Join Produto PD On PD.ProdutoNr=MI.ProdutoNr Left Join MotivoRefugo MR On MR.RefugoNr=MI.RefugoNr Left Join Colaborador CL On CL.ColaboradorNr=MV.ColaboradorNr Where MV.OperacaoNr In (Select OperacaoNr From OperacaoCVP Where MovimentoNr=-1 And Operacao=''Produção'') And (@De Is Null Or MV.Dia>=@De) And (@Ate Is Null Or MV.Dia<=@Ate) And :Wherex: Order By MV.Dia,MV.OcorrenciaNr,MI.Item', '', NULL, NULL),
('GestaoProducao', 'O_Paradas', N'Paradas (modelo)', N'Select AP.Dia,AP.Turno,RC.Recurso,MP.Parada,MP.Tipo,Concat(Left(AP.hInicio,2),'':'',Right(AP.hInicio,2)) hInicio,Concat(Left(AP.hTermino,2),'':'',Right(AP.hTermino,2)) hTermino,Cast(Left(AP.hTermino,2) As Int)*60+Cast(Right(AP.hTermino,2) As Int)-Cast(Left(AP.hInicio,2) As Int)*60-Cast(Right(AP.hInicio,2) As Int) Minutos,AP.Observacao From APTParada AP Inner Join Recursos RC On RC.RecursoNr=AP.RecursoNr Inner Join MotivoParada MP On MP.ParadaNr=AP.ParadaNr Where (@De Is Null Or AP.Dia>=@De) And (@Ate Is Null Or AP.Dia<=@Ate) And :Wherex: Order By AP.Dia,AP.Turno,AP.hInicio', '', NULL, NULL),
('GestaoProducao', 'Ordens_1', N'Ordens da empresa', N'OP.PVendaNr=@PVendaNr', 'PVendaNr', N'{"layout":"GRProdOrdens","header":"Ordens de Produção - [PVenda]","fixedcol":"OPNr","rowtotal":1,"colresize":"Produto","xorder":",OPNr","chart":"Ordens","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Ordens'),
('GestaoProducao', 'Apontamentos_1', N'Apontamentos da empresa', N'OP.PVendaNr=@PVendaNr', 'PVendaNr,De,Ate', N'{"layout":"GRProdApontamentos","header":"Apontamentos de Produção - [PVenda] [De] a [Ate]","fixedcol":"OPNr","rowtotal":1,"colresize":"Produto","xorder":",OcorrenciaNr","chart":"Apontamentos","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Apontamentos'),
('GestaoProducao', 'Paradas_1', N'Paradas da empresa', N'AP.PVendaNr=@PVendaNr', 'PVendaNr,De,Ate', N'{"layout":"GRProdParadas","header":"Paradas - [PVenda] [De] a [Ate]","fixedcol":"Recurso","rowtotal":1,"colresize":"Observacao","xorder":",Dia","chart":"Paradas","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Paradas'),
('GestaoProducao', 'Ordens_3', N'Ordens do produto', N'OP.PVendaNr=@PVendaNr And OP.ProdutoNr=@ProdutoNr', 'PVendaNr,ProdutoNr', N'{"layout":"GRProdOrdens","header":"Ordens de Produção - [PVenda] - [Produto]","fixedcol":"OPNr","rowtotal":1,"colresize":"Produto","xorder":",OPNr","chart":"Ordens","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Ordens'),
('GestaoProducao', 'Apontamentos_3', N'Apontamentos do produto', N'OP.PVendaNr=@PVendaNr And OP.ProdutoNr=@ProdutoNr', 'PVendaNr,ProdutoNr,De,Ate', N'{"layout":"GRProdApontamentos","header":"Apontamentos de Produção - [PVenda] - [Produto] [De] a [Ate]","fixedcol":"OPNr","rowtotal":1,"colresize":"Produto","xorder":",OcorrenciaNr","chart":"Apontamentos","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Apontamentos'),
('GestaoProducao', 'Paradas_3', N'Paradas da empresa', N'AP.PVendaNr=@PVendaNr', 'PVendaNr,De,Ate', N'{"layout":"GRProdParadas","header":"Paradas - [PVenda] [De] a [Ate]","fixedcol":"Recurso","rowtotal":1,"colresize":"Observacao","xorder":",Dia","chart":"Paradas","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Paradas'),
('GestaoProducao', 'Ordens_5', N'Ordens em aberto da empresa', N'OP.PVendaNr=@PVendaNr And OP.DTTermino Is Null', 'PVendaNr', N'{"layout":"GRProdOrdens","header":"Ordens de Produção - [PVenda] - em aberto","fixedcol":"OPNr","rowtotal":1,"colresize":"Produto","xorder":",OPNr","chart":"Ordens","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Ordens'),
('GestaoProducao', 'Apontamentos_5', N'Apontamentos em aberto da empresa', N'OP.PVendaNr=@PVendaNr And OP.DTTermino Is Null', 'PVendaNr,De,Ate', N'{"layout":"GRProdApontamentos","header":"Apontamentos de Produção - [PVenda] - ordens em aberto [De] a [Ate]","fixedcol":"OPNr","rowtotal":1,"colresize":"Produto","xorder":",OcorrenciaNr","chart":"Apontamentos","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Apontamentos'),
('GestaoProducao', 'Paradas_5', N'Paradas da empresa', N'AP.PVendaNr=@PVendaNr', 'PVendaNr,De,Ate', N'{"layout":"GRProdParadas","header":"Paradas - [PVenda] [De] a [Ate]","fixedcol":"Recurso","rowtotal":1,"colresize":"Observacao","xorder":",Dia","chart":"Paradas","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Paradas'),
('GestaoProducao', 'Ordens_7', N'Ordens em aberto do produto', N'OP.PVendaNr=@PVendaNr And OP.ProdutoNr=@ProdutoNr And OP.DTTermino Is Null', 'PVendaNr,ProdutoNr', N'{"layout":"GRProdOrdens","header":"Ordens de Produção - [PVenda] - [Produto] - em aberto","fixedcol":"OPNr","rowtotal":1,"colresize":"Produto","xorder":",OPNr","chart":"Ordens","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Ordens'),
('GestaoProducao', 'Apontamentos_7', N'Apontamentos em aberto do produto', N'OP.PVendaNr=@PVendaNr And OP.ProdutoNr=@ProdutoNr And OP.DTTermino Is Null', 'PVendaNr,ProdutoNr,De,Ate', N'{"layout":"GRProdApontamentos","header":"Apontamentos de Produção - [PVenda] - [Produto] - ordens em aberto [De] a [Ate]","fixedcol":"OPNr","rowtotal":1,"colresize":"Produto","xorder":",OcorrenciaNr","chart":"Apontamentos","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Apontamentos'),
('GestaoProducao', 'Paradas_7', N'Paradas da empresa', N'AP.PVendaNr=@PVendaNr', 'PVendaNr,De,Ate', N'{"layout":"GRProdParadas","header":"Paradas - [PVenda] [De] a [Ate]","fixedcol":"Recurso","rowtotal":1,"colresize":"Observacao","xorder":",Dia","chart":"Paradas","botoeira":"cmdNova,cmdReport,cmdChart,Chart,cmdExcel"}', N'O_Paradas'),
('GestaoProducao', 'R_Ordens', N'Relatório de ordens de produção', N'Select OP.OPSerie,OP.OPNr,OP.EmitidoEm,PD.Codigo,PD.Produto,OP.Qtde,OP.CustoPrevisto,OP.DTTermino From OrdemProducao OP Inner Join Produto PD On PD.ProdutoNr=OP.ProdutoNr Where (@ProdutoNr Is Null Or OP.ProdutoNr=@ProdutoNr) Order By OP.OPSerie,OP.OPNr', 'ProdutoNr', NULL, NULL)
GO
