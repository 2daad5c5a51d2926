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
    Turno int NULL,
    hInicio nvarchar(5) NULL,
    hTermino nvarchar(5) NULL,
    ResponsavelNr int NULL,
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
-- against OperacaoCVP.DocsNr; TituloTP is the title kind (Titulos) of the installments finance draws from one.
CREATE TABLE Comprovantes (
    ComprovanteTP int NOT NULL,
    Comprovante nvarchar(60) NOT NULL,
    apelido nvarchar(20) NULL,
    TituloTP int NULL,
    CONSTRAINT PK_Comprovantes PRIMARY KEY CLUSTERED (ComprovanteTP)
)
GO

-- Label types (Etiquetas\<Etiqueta>.xml is the layout) and the products that use each.
CREATE TABLE Etiqueta (
    EtiquetaNr int IDENTITY(1,1) NOT NULL,
    Etiqueta nvarchar(60) NOT NULL,
    Contador decimal(18, 0) NOT NULL DEFAULT 0,
    Impressora nvarchar(200) NULL,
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
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'Estoque', 1, N'Ocorrência de Estoque', N'2')
GO

-- Stored queries of the stock screens.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'EstoqueLocal', N'1', N'Colaborador do local', N'Select Colaborador From Colaborador Where ColaboradorNr=@ColaboradorNr', N'ColaboradorNr'),
(N'EstoqueLocal', N'2', N'Lista de colaboradores', N'Select ColaboradorNr, Colaborador From Colaborador Order By Colaborador', N'')
GO

-- The documents of the stock operations (OperacaoCVP.DocsNr in 710-fiscal-cadastros.sql).
INSERT INTO Comprovantes (ComprovanteTP, Comprovante, apelido) VALUES
(90, N'Movimento de Estoque', N'mve'), (91, N'Transferência de Local', N'tfl'), (92, N'Inventário', N'inv'),
(93, N'Montagem', N'mnt'), (94, N'Desmontagem', N'dmt'), (95, N'Requisição de Material', N'req')
GO

-- Stock movement (MVEstoque): company, operation, location, document, products and lots.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'MVEstoque', N'1', N'Empresa do usuário', N'Select PV.PVendaNr, PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where PV.PVendaNr=@PVendaNr And UP.UsuarioNr=@UsuarioNr', N'PVendaNr,UsuarioNr'),
(N'MVEstoque', N'2', N'Empresas do usuário', N'Select PV.PVendaNr, PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where UP.UsuarioNr=@UsuarioNr Order By PV.PVendaNr', N'UsuarioNr'),
(N'MVEstoque', N'3', N'Operação de estoque', N'Select OperacaoNr, Operacao, Mov, DocsNr From OperacaoCVP Where OperacaoNr=@OperacaoNr And MovimentoNr=-1 And Mov<>0', N'OperacaoNr'),
(N'MVEstoque', N'4', N'Operações de estoque', N'Select OperacaoNr, Operacao, Mov, DocsNr From OperacaoCVP Where MovimentoNr=-1 And Mov<>0 Order By Operacao', N''),
(N'MVEstoque', N'5', N'Local de estoque', N'Select Local From EstoqueLocal Where LocalNr=@LocalNr And Suspenso=0', N'LocalNr'),
(N'MVEstoque', N'6', N'Locais de estoque', N'Select LocalNr, Local From EstoqueLocal Where Suspenso=0 Order By Local', N''),
(N'MVEstoque', N'7', N'Documento já lançado', N'Select MV.OcorrenciaNr, OP.Operacao From MVEstoque MV Inner Join OperacaoCVP OP On OP.MovimentoNr=-1 And OP.OperacaoNr=MV.OperacaoNr Where MV.PVendaNr=@PVendaNr And MV.ComprovanteTP=@DocsNr And IsNull(MV.ComprovanteSerie,'''')=IsNull(@ComprovanteSerie,'''') And MV.ComprovanteNr=@ComprovanteNr', N'PVendaNr,DocsNr,ComprovanteSerie,ComprovanteNr'),
(N'MVEstoque', N'8', N'Produto e seu saldo sem lote no local', N'Select PD.ProdutoNr, PD.Codigo, PD.Produto, PD.UReduzida, IsNull(ET.nLote,'''') nLote, IsNull(ET.EstoqueFisico,0) EstoqueFisico, IsNull(ET.PrecoCusto,IsNull(PE.PrecoCusto,0)) PrecoCusto, ET.dFab, ET.dVal, ET.UInventario, Case When @UUnConsumo=1 Then IsNull(NullIf(PD.FatorUnConsumo,0),1) Else 1 End FatorConsumo, IsNull(PD.PesoBruto,0) PesoBruto, IsNull(PD.ControlaValidade,0) ControlaValidade, Case When ET.ProdutoNr Is Null Then 1 Else 0 End LoteNovo, Case When @Mov=-1 Then ''-'' Else ''+'' End OPEstoque From Produto PD Left Join ProdutoEmpresa PE On PE.ProdutoNr=PD.ProdutoNr And PE.PVendaNr=@PVendaNr Left Join Estoque ET On ET.ProdutoNr=PD.ProdutoNr And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.Ano=0 And ET.nLote='''' Where PD.Codigo=@Codigo', N'Codigo,PVendaNr,LocalNr,Mov,UUnConsumo'),
(N'MVEstoque', N'9', N'Produtos', N'Select Codigo, Produto From Produto Where Codigo Like @Codigo Or Produto Like @Codigo Order By Codigo', N'Codigo'),
(N'MVEstoque', N'10', N'Lote do produto no local (novo nas entradas)', N'Select @nLote nLote, IsNull(ET.EstoqueFisico,0) EstoqueFisico, IsNull(ET.PrecoCusto,@PrecoCusto) PrecoCusto, ET.dFab, ET.dVal, ET.UInventario, Case When ET.ProdutoNr Is Null Then 1 Else 0 End LoteNovo From Produto PD Left Join Estoque ET On ET.ProdutoNr=PD.ProdutoNr And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.Ano=0 And ET.nLote=@nLote Where PD.ProdutoNr=@ProdutoNr And (@Mov=1 Or ET.ProdutoNr Is Not Null)', N'ProdutoNr,PVendaNr,LocalNr,Mov,nLote,PrecoCusto'),
(N'MVEstoque', N'11', N'Lotes do produto no local', N'Select nLote, EstoqueFisico, dFab, dVal, PrecoCusto, UInventario, 0 LoteNovo From Estoque Where Ano=0 And PVendaNr=@PVendaNr And LocalNr=@LocalNr And ProdutoNr=@ProdutoNr And nLote<>'''' Order By dVal, nLote', N'ProdutoNr,PVendaNr,LocalNr')
GO

-- Transfer between locations (TransfEstoque): the origin's balance and lots, the destination's balance.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes)
SELECT N'TransfEstoque', Numero, Descricao, Query, Componentes FROM FormQuery WHERE Consulta=N'MVEstoque' AND Numero IN (N'1', N'2', N'5', N'6', N'7', N'9')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'TransfEstoque', N'8', N'Produto e seus saldos sem lote na origem e no destino', N'Select PD.ProdutoNr, PD.Codigo, PD.Produto, PD.UReduzida, '''' nLote, IsNull(ET.EstoqueFisico,0) EstoqueFisico, IsNull(ED.EstoqueFisico,0) EstoqueFisicoD, IsNull(ET.PrecoCusto,IsNull(PE.PrecoCusto,0)) PrecoCusto, ET.dFab, ET.dVal, ET.UInventario, Case When @UUnConsumo=1 Then IsNull(NullIf(PD.FatorUnConsumo,0),1) Else 1 End FatorConsumo, 1 ConteudoU, IsNull(PD.PesoBruto,0) PesoBruto, IsNull(PD.ControlaValidade,0) ControlaValidade From Produto PD Left Join ProdutoEmpresa PE On PE.ProdutoNr=PD.ProdutoNr And PE.PVendaNr=@PVendaNr Left Join Estoque ET On ET.ProdutoNr=PD.ProdutoNr And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.Ano=0 And ET.nLote='''' Left Join Estoque ED On ED.ProdutoNr=PD.ProdutoNr And ED.PVendaNr=@PVendaNr And ED.LocalNr=@LocalNrD And ED.Ano=0 And ED.nLote='''' Where PD.Codigo=@Codigo', N'Codigo,PVendaNr,LocalNr,LocalNrD,UUnConsumo'),
(N'TransfEstoque', N'10', N'Lote do produto na origem e seu saldo no destino', N'Select ET.nLote, ET.EstoqueFisico, IsNull(ED.EstoqueFisico,0) EstoqueFisicoD, ET.PrecoCusto, ET.dFab, ET.dVal, ET.UInventario From Estoque ET Left Join Estoque ED On ED.Ano=0 And ED.PVendaNr=ET.PVendaNr And ED.LocalNr=@LocalNrD And ED.ProdutoNr=ET.ProdutoNr And ED.nLote=ET.nLote Where ET.Ano=0 And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.ProdutoNr=@ProdutoNr And ET.nLote=@nLote', N'ProdutoNr,PVendaNr,LocalNr,LocalNrD,nLote'),
(N'TransfEstoque', N'11', N'Lotes do produto na origem', N'Select ET.nLote, ET.EstoqueFisico, IsNull(ED.EstoqueFisico,0) EstoqueFisicoD, ET.dVal, ET.dFab, ET.PrecoCusto, ET.UInventario From Estoque ET Left Join Estoque ED On ED.Ano=0 And ED.PVendaNr=ET.PVendaNr And ED.LocalNr=@LocalNrD And ED.ProdutoNr=ET.ProdutoNr And ED.nLote=ET.nLote Where ET.Ano=0 And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.ProdutoNr=@ProdutoNr And ET.nLote<>'''' And ET.EstoqueFisico>0 Order By ET.dVal, ET.nLote', N'ProdutoNr,PVendaNr,LocalNr,LocalNrD'),
(N'TransfEstoque', N'12', N'Local de destino (outro que a origem)', N'Select Local LocalD From EstoqueLocal Where LocalNr=@LocalNrD And LocalNr<>@LocalNr And Suspenso=0', N'LocalNrD,LocalNr'),
(N'TransfEstoque', N'13', N'Locais de destino', N'Select LocalNr LocalNrD, Local LocalD From EstoqueLocal Where LocalNr<>@LocalNr And Suspenso=0 Order By Local', N'LocalNr')
GO

-- Inventory count (Inventario): the same lookups as a movement; lots may be new.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes)
SELECT N'Inventario', Numero, Descricao, Query, Componentes FROM FormQuery WHERE Consulta=N'MVEstoque' AND Numero IN (N'1', N'2', N'5', N'6', N'7', N'9', N'10', N'11')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes)
SELECT N'Inventario', N'8', Descricao, REPLACE(Query, N' FatorConsumo,', N' FatorConsumo, 1 ConteudoU,'), Componentes FROM FormQuery WHERE Consulta=N'MVEstoque' AND Numero=N'8'
GO

-- Assembly (Montagem): the product to build, its lot, its structure and the components' lots.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes)
SELECT N'Montagem', Numero, Descricao, Query, Componentes FROM FormQuery WHERE Consulta=N'MVEstoque' AND Numero IN (N'1', N'2', N'5', N'6')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes)
SELECT N'Montagem', N'7', Descricao, REPLACE(Query, N'@DocsNr', N'@ComprovanteTP'), REPLACE(Componentes, N'DocsNr', N'ComprovanteTP') FROM FormQuery WHERE Consulta=N'MVEstoque' AND Numero=N'7'
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'Montagem', N'14', N'Produto', N'Select PD.ProdutoNr, PD.Produto, IsNull(PE.PrecoCusto,0) PrecoCusto, IsNull(PE.PrecoVenda,0) PrecoVenda, IsNull(PD.ControlaValidade,0) ControlaValidade From Produto PD Left Join ProdutoEmpresa PE On PE.ProdutoNr=PD.ProdutoNr And PE.PVendaNr=@PVendaNr Where PD.Codigo=@Codigo', N'Codigo,PVendaNr'),
(N'Montagem', N'15', N'Produtos com estrutura', N'Select PD.Codigo, PD.Produto From Produto PD Where Exists(Select 1 From ProdutoEstru PE Where PE.ProdutoNr=PD.ProdutoNr) And (PD.Codigo Like @Codigo Or PD.Produto Like @Codigo) Order By PD.Codigo', N'Codigo'),
(N'Montagem', N'16', N'Lote do produto no local', N'Select EstoqueFisico EstoqueL, dFab, dVal From Estoque Where Ano=0 And PVendaNr=@PVendaNr And LocalNr=@LocalNr And ProdutoNr=@ProdutoNr And nLote=@nLote', N'PVendaNr,LocalNr,ProdutoNr,nLote'),
(N'Montagem', N'17', N'Estrutura do produto para a quantidade, com os saldos sem lote no local', N'Select PD.Codigo, PD.Produto, PD.UReduzida, PS.ProdutoNre ProdutoNr, '''' nLote, PS.Qtde*@Qtde Qtde, PS.Qtde*@Qtde/IsNull(NullIf(PD.FatorUnConsumo,0),1) QtdeMax, PS.Qtde*@Qtde/IsNull(NullIf(PD.FatorUnConsumo,0),1) QtdeMov, IsNull(NullIf(PD.FatorUnConsumo,0),1) FatorConsumo, IsNull(ET.EstoqueFisico,0) EstoqueFisico, IsNull(ET.PrecoCusto,IsNull(PE.PrecoCusto,0)) PrecoCusto, Round(PS.Qtde*@Qtde/IsNull(NullIf(PD.FatorUnConsumo,0),1)*IsNull(ET.PrecoCusto,IsNull(PE.PrecoCusto,0)),2) CustoTotal, IsNull(PE.PrecoVenda,0) PrecoVenda, IsNull(PD.PesoBruto,0) PesoBruto, IsNull(PD.ControlaValidade,0) ControlaValidade, ET.UInventario, ET.dFab, ET.dVal From ProdutoEstru PS Inner Join Produto PA On PA.ProdutoNr=PS.ProdutoNr Inner Join Produto PD On PD.ProdutoNr=PS.ProdutoNre Left Join ProdutoEmpresa PE On PE.ProdutoNr=PS.ProdutoNre And PE.PVendaNr=@PVendaNr Left Join Estoque ET On ET.Ano=0 And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.ProdutoNr=PS.ProdutoNre And ET.nLote='''' Where PS.ProdutoNr=@ProdutoNr And IsNull(PS.VersaoNr,0)=IsNull(PA.VersaoNr,0) Order By PD.Codigo', N'ProdutoNr,Qtde,PVendaNr,LocalNr'),
(N'Montagem', N'18', N'Componente sem lote no local', N'Select PD.Codigo, '''' nLote, IsNull(ET.EstoqueFisico,0) EstoqueFisico, IsNull(ET.PrecoCusto,IsNull(PE.PrecoCusto,0)) PrecoCusto, ET.UInventario, ET.dFab, ET.dVal From Produto PD Left Join ProdutoEmpresa PE On PE.ProdutoNr=PD.ProdutoNr And PE.PVendaNr=@PVendaNr Left Join Estoque ET On ET.Ano=0 And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.ProdutoNr=PD.ProdutoNr And ET.nLote='''' Where PD.Codigo=@Codigo', N'Codigo,PVendaNr,LocalNr'),
(N'Montagem', N'19', N'Lotes do componente no local', N'Select nLote, EstoqueFisico, dFab, dVal, PrecoCusto, UInventario From Estoque Where Ano=0 And PVendaNr=@PVendaNr And LocalNr=@LocalNr And ProdutoNr=@ProdutoNr And nLote<>'''' And EstoqueFisico>0 Order By dVal, nLote', N'ProdutoNr,PVendaNr,LocalNr')
GO

-- Disassembly (Desmontagem): the product with its balance and lots, its structure credited back.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes)
SELECT N'Desmontagem', Numero, Descricao, Query, Componentes FROM FormQuery WHERE Consulta=N'Montagem' AND Numero IN (N'1', N'2', N'5', N'6', N'7', N'17', N'18', N'19')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'Desmontagem', N'14', N'Produto e seu saldo sem lote no local', N'Select PD.ProdutoNr, PD.Produto, IsNull(ET.PrecoCusto,IsNull(PE.PrecoCusto,0)) PrecoCusto, IsNull(PE.PrecoVenda,0) PrecoVenda, IsNull(PD.ControlaValidade,0) ControlaValidade, IsNull(ET.EstoqueFisico,0) EstoqueP From Produto PD Left Join ProdutoEmpresa PE On PE.ProdutoNr=PD.ProdutoNr And PE.PVendaNr=@PVendaNr Left Join Estoque ET On ET.Ano=0 And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.ProdutoNr=PD.ProdutoNr And ET.nLote='''' Where PD.Codigo=@Codigo', N'Codigo,PVendaNr,LocalNr'),
(N'Desmontagem', N'15', N'Produtos com estrutura e estoque no local', N'Select PD.Codigo, PD.Produto From Produto PD Where Exists(Select 1 From ProdutoEstru PE Where PE.ProdutoNr=PD.ProdutoNr) And Exists(Select 1 From Estoque ET Where ET.Ano=0 And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.ProdutoNr=PD.ProdutoNr And ET.EstoqueFisico>0) And (PD.Codigo Like @Codigo Or PD.Produto Like @Codigo) Order By PD.Codigo', N'Codigo,PVendaNr,LocalNr'),
(N'Desmontagem', N'16', N'Lote do produto no local, com seu custo', N'Select EstoqueFisico EstoqueL, PrecoCusto, dFab, dVal From Estoque Where Ano=0 And PVendaNr=@PVendaNr And LocalNr=@LocalNr And ProdutoNr=@ProdutoNr And nLote=@nLote', N'PVendaNr,LocalNr,ProdutoNr,nLote')
GO

-- Stock management (GestaoEstoque): filters, the searches (Consulta GestaoEstoque, Numero =
-- prefix_view_sum of the qnumber of the filled filters: company 1, location 2, product 4; the
-- unnumbered rows are their templates) with their JSONParam, and the charts of each view.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes)
SELECT N'GestaoEstoque', Numero, Descricao, Query, Componentes FROM FormQuery WHERE Consulta=N'MVEstoque' AND Numero IN (N'1', N'2', N'5', N'6')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam, Modelo) VALUES
(N'GestaoEstoque', N'3', N'Produto', N'Select ProdutoNr, Produto From Produto Where Codigo=@Codigo', N'Codigo', NULL, NULL),
(N'GestaoEstoque', N'4', N'Produtos', N'Select Codigo, Produto, ProdutoNr From Produto Where Codigo Like @Codigo Or Produto Like @Codigo Order By Codigo', N'Codigo', NULL, NULL),
(N'GestaoEstoque', N'20', N'Gráficos da pesquisa', N'Select Grafico, XMLChart From (Select ''Saldo por local'' Grafico, ''CHEstoqueLocal'' XMLChart, ''Saldo'' Grupo Union All Select ''Quantidade por operação'', ''CHEstoqueOperacao'', ''Movimento'') X Where Grupo=@ChartGroup', N'ChartGroup', NULL, NULL),
(N'GestaoEstoque', N'E_Saldo', N'Saldos de estoque (modelo)', N'Select ET.PVendaNr, ET.Ano, ET.LocalNr, EL.Local, ET.ProdutoNr, PD.Codigo, PD.Produto, ET.nLote, ET.dFab, ET.dVal, ET.EstoqueFisico, ET.PrecoCusto, ET.EstoqueFisico*IsNull(ET.PrecoCusto,0) CustoEstoque, Cast(Case When Exists(Select 1 From ProdutoEstru PS Where PS.ProdutoNr=ET.ProdutoNr) Then 1 Else 0 End As bit) Estrutura From Estoque ET Inner Join Produto PD On PD.ProdutoNr=ET.ProdutoNr Inner Join EstoqueLocal EL On EL.LocalNr=ET.LocalNr Where ET.Ano=0 And :Wherex: Order By PD.Codigo, EL.Local, ET.nLote', N'', NULL, NULL),
(N'GestaoEstoque', N'E_Saldo_1', N'Saldos da empresa', N'ET.PVendaNr=@PVendaNr', N'PVendaNr', N'{"layout":"GREstoqueSaldo","header":"Saldo de Estoque - [PVenda]","fixedcol":"Codigo","rowtotal":1,"colresize":"Produto","xorder":",Codigo","chart":"Saldo","botoeira":"cmdRecalcEstoque,cmdRecalcCusto,cmdEditLote,cmdChart,cmdExcel,cmdReport"}', N'E_Saldo'),
(N'GestaoEstoque', N'E_Saldo_3', N'Saldos da empresa no local', N'ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr', N'PVendaNr,LocalNr', N'{"layout":"GREstoqueSaldo","header":"Saldo de Estoque - [PVenda] - [Local]","fixedcol":"Codigo","rowtotal":1,"colresize":"Produto","xorder":",Codigo","chart":"Saldo","botoeira":"cmdRecalcEstoque,cmdRecalcCusto,cmdEditLote,cmdChart,cmdExcel,cmdReport"}', N'E_Saldo'),
(N'GestaoEstoque', N'E_Saldo_5', N'Saldos do produto na empresa', N'ET.PVendaNr=@PVendaNr And ET.ProdutoNr=@ProdutoNr', N'PVendaNr,ProdutoNr', N'{"layout":"GREstoqueSaldo","header":"Saldo de Estoque - [PVenda] - [Produto]","fixedcol":"Codigo","rowtotal":1,"colresize":"Produto","xorder":",Codigo","chart":"Saldo","botoeira":"cmdRecalcEstoque,cmdRecalcCusto,cmdEditLote,cmdChart,cmdExcel,cmdReport"}', N'E_Saldo'),
(N'GestaoEstoque', N'E_Saldo_7', N'Saldos do produto no local', N'ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.ProdutoNr=@ProdutoNr', N'PVendaNr,LocalNr,ProdutoNr', N'{"layout":"GREstoqueSaldo","header":"Saldo de Estoque - [PVenda] - [Local] - [Produto]","fixedcol":"Codigo","rowtotal":1,"colresize":"Produto","xorder":",Codigo","chart":"Saldo","botoeira":"cmdRecalcEstoque,cmdRecalcCusto,cmdEditLote,cmdChart,cmdExcel,cmdReport"}', N'E_Saldo'),
(N'GestaoEstoque', N'E_Movimento', N'Movimentos de estoque (modelo)', N'Select MV.Dia, MV.OcorrenciaNr, OP.Operacao, EL.Local, PD.Codigo, PD.Produto, MI.nLote, MI.Qtde, MI.Valor, MI.Referencia From MVEstoqueItem MI Inner Join MVEstoque MV On MV.OcorrenciaNr=MI.OcorrenciaNr Inner Join Produto PD On PD.ProdutoNr=MI.ProdutoNr Inner Join EstoqueLocal EL On EL.LocalNr=MI.LocalNr Left Join OperacaoCVP OP On OP.MovimentoNr=-1 And OP.OperacaoNr=MV.OperacaoNr Where (@De Is Null Or MV.Dia>=@De) And (@Ate Is Null Or MV.Dia<=@Ate) And :Wherex: Order By MV.Dia, MV.OcorrenciaNr, MI.Item', N'', NULL, NULL),
(N'GestaoEstoque', N'E_Movimento_1', N'Movimentos da empresa', N'MV.PVendaNr=@PVendaNr', N'PVendaNr,De,Ate', N'{"layout":"GREstoqueMov","header":"Movimentos de Estoque - [PVenda] [De] a [Ate]","fixedcol":"Codigo","rowtotal":1,"colresize":"Produto","xorder":",OcorrenciaNr","chart":"Movimento","botoeira":"cmdChart,cmdExcel"}', N'E_Movimento'),
(N'GestaoEstoque', N'E_Movimento_3', N'Movimentos da empresa no local', N'MV.PVendaNr=@PVendaNr And MI.LocalNr=@LocalNr', N'PVendaNr,LocalNr,De,Ate', N'{"layout":"GREstoqueMov","header":"Movimentos de Estoque - [PVenda] - [Local] [De] a [Ate]","fixedcol":"Codigo","rowtotal":1,"colresize":"Produto","xorder":",OcorrenciaNr","chart":"Movimento","botoeira":"cmdChart,cmdExcel"}', N'E_Movimento'),
(N'GestaoEstoque', N'E_Movimento_5', N'Movimentos do produto na empresa', N'MV.PVendaNr=@PVendaNr And MI.ProdutoNr=@ProdutoNr', N'PVendaNr,ProdutoNr,De,Ate', N'{"layout":"GREstoqueMov","header":"Movimentos de Estoque - [PVenda] - [Produto] [De] a [Ate]","fixedcol":"Codigo","rowtotal":1,"colresize":"Produto","xorder":",OcorrenciaNr","chart":"Movimento","botoeira":"cmdChart,cmdExcel"}', N'E_Movimento'),
(N'GestaoEstoque', N'E_Movimento_7', N'Movimentos do produto no local', N'MV.PVendaNr=@PVendaNr And MI.LocalNr=@LocalNr And MI.ProdutoNr=@ProdutoNr', N'PVendaNr,LocalNr,ProdutoNr,De,Ate', N'{"layout":"GREstoqueMov","header":"Movimentos de Estoque - [PVenda] - [Local] - [Produto] [De] a [Ate]","fixedcol":"Codigo","rowtotal":1,"colresize":"Produto","xorder":",OcorrenciaNr","chart":"Movimento","botoeira":"cmdChart,cmdExcel"}', N'E_Movimento')
GO

-- Label printing (PrintETQ): the label type the calling screen hands over; no personal fields.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'PrintETQ', N'1', N'Etiqueta', N'Select Etiqueta, IsNull(Impressora,'''') Impressora, ''Não definido'' lPersonal1, ''Não definido'' lPersonal2, ''Não definido'' lPersonal3 From Etiqueta Where EtiquetaNr=@EtiquetaNr', N'EtiquetaNr')
GO

-- Material requisition (ReqMaterial, old-style): a production order's materials leave a location
-- (Requisição, Mov -1) or come back to it (Devolução, Mov 1), numbered by 'Estoque' and by the
-- document 'ReqMaterial'. The order (OrdemProducao/OPInsumo in 500-producao.sql) gives its company,
-- the location its materials come from, its start day, whether it requires the requisitioner
-- (ExResponsavel) and each material's quantity.
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'ReqMaterial', 1, N'Requisição de Material', N'2')
GO
-- 8200 and 8300 make the two flags of tQuery: the requisitioner is required (1), materials already
-- requisitioned in full are listed too (1); 8600: an order is found only at its own location (1).
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo) VALUES
(8200, 0, '0', N'Requisição de material exige o requisitante (1) ou não (0)', 'Int32', N'Estoque'),
(8300, 0, '0', N'Requisição de material lista também os insumos já requisitados (1) ou só os pendentes (0)', 'Int32', N'Estoque'),
(8600, 0, '0', N'Requisição de material só no local da ordem de produção (1) ou em qualquer local (0)', 'Int32', N'Estoque')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'ReqMaterial', N'1', N'Operações de requisição e devolução', N'Select Operacao lbOperacao, OperacaoNr, Mov, Cast(DocsNr As int) ComprovanteTP, ''ReqMaterial'' Contador From OperacaoCVP Where MovimentoNr=-1 And Operacao In (N''Requisição de Material'', N''Devolução de Material'') Order By Mov', N''),
(N'ReqMaterial', N'2', N'Empresa do usuário', N'Select PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where PV.PVendaNr=:PVendaNr: And UP.UsuarioNr=:UsuarioNr:', N'PVendaNr,UsuarioNr'),
(N'ReqMaterial', N'3', N'Empresas do usuário', N'Select PV.PVendaNr, PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where UP.UsuarioNr=:UsuarioNr: Order By PV.PVendaNr', N'UsuarioNr'),
(N'ReqMaterial', N'4', N'Local de estoque', N'Select Local From EstoqueLocal Where LocalNr=:LocalNr: And Suspenso=0', N'LocalNr'),
(N'ReqMaterial', N'5', N'Locais de estoque', N'Select LocalNr, Local From EstoqueLocal Where Suspenso=0 Order By Local', N''),
(N'ReqMaterial', N'6', N'Ordem de produção da empresa (no seu local, com 8600); exige o requisitante pela ordem ou por 8200', N'Select OP.dtInicio, Concat(PD.Codigo, '' - '', PD.Produto) OPProduto, Case When OP.ExResponsavel<>0 Or Left(:tQuery:,1)=''1'' Then 1 Else 0 End ExRequisitante From OrdemProducao OP Inner Join Produto PD On PD.ProdutoNr=OP.ProdutoNr Where OP.OPSerie=:OPSerie: And OP.OPNr=:OPNr: And OP.PVendaNr=:PVendaNr: And (:BlockLocal:=0 Or OP.LocalNr=:LocalNr:)', N'OPSerie,OPNr,PVendaNr,BlockLocal,LocalNr,tQuery'),
(N'ReqMaterial', N'7', N'Ordens de produção da empresa', N'Select OP.OPNr, Concat(PD.Codigo, '' - '', PD.Produto) OPProduto, OP.dtInicio From OrdemProducao OP Inner Join Produto PD On PD.ProdutoNr=OP.ProdutoNr Where OP.PVendaNr=:PVendaNr: And OP.OPSerie=:OPSerie: Order By OP.OPNr', N'PVendaNr,OPSerie'),
(N'ReqMaterial', N'8', N'Requisitante', N'Select Nome Responsavel From Usuarios Where UsuarioNr=:ResponsavelNr: And Excluido=0', N'ResponsavelNr'),
(N'ReqMaterial', N'9', N'Requisitantes', N'Select UsuarioNr ResponsavelNr, Nome Responsavel From Usuarios Where Excluido=0 Order By Nome', N''),
(N'ReqMaterial', N'10', N'Materiais da ordem a requisitar, com o primeiro lote com saldo no local', N'Select X.* From (Select OI.Item, PD.Codigo, PD.Produto, PD.UReduzida, OI.ProdutoNr, IsNull(ET.nLote,'''') nLote, IsNull(ET.EstoqueFisico,0) EstoqueFisico,
 IsNull(OI.Qtde,0)+IsNull((Select Sum(MI.Qtde) From MVEstoque MV Inner Join MVEstoqueItem MI On MI.OcorrenciaNr=MV.OcorrenciaNr Where MV.ComprovanteTP=95 And MV.OPSerie=OI.OPSerie And MV.OPNr=OI.OPNr And MI.ProdutoNr=OI.ProdutoNr),0) QtdeReq,
 Cast(0 As decimal(18,4)) QtdeMov, Cast(0 As decimal(18,4)) Saldo, Cast(0 As decimal(18,4)) Qtde, Cast(0 As decimal(18,4)) CustoTotal, Cast(0 As decimal(18,4)) TTPesoBruto, IsNull(ET.PrecoCusto,IsNull(PE.PrecoCusto,0)) PrecoCusto, IsNull(NullIf(PD.FatorUnConsumo,0),1) FatorConsumo,
 IsNull(PD.ConteudoU,1) ConteudoU, IsNull(PD.PesoBruto,0) PesoBruto, ''-'' OPEstoque, 0 RowDup
 From OPInsumo OI Inner Join Produto PD On PD.ProdutoNr=OI.ProdutoNr Left Join ProdutoEmpresa PE On PE.ProdutoNr=OI.ProdutoNr And PE.PVendaNr=:PVendaNr:
 Left Join Estoque ET On ET.Ano=0 And ET.PVendaNr=:PVendaNr: And ET.LocalNr=:LocalNr: And ET.ProdutoNr=OI.ProdutoNr
  And ET.nLote=(Select Min(E.nLote) From Estoque E Where E.Ano=0 And E.PVendaNr=:PVendaNr: And E.LocalNr=:LocalNr: And E.ProdutoNr=OI.ProdutoNr And E.EstoqueFisico>0)
 Where OI.OPSerie=:OPSerie: And OI.OPNr=:OPNr:) X Where Right(:tQuery:,1)=''1'' Or X.QtdeReq>0 Order By X.Item', N'PVendaNr,LocalNr,OPSerie,OPNr,tQuery'),
(N'ReqMaterial', N'11', N'Materiais requisitados pela ordem no local, a devolver', N'Select PD.Codigo, PD.Produto, PD.UReduzida, MI.ProdutoNr, IsNull(MI.nLote,'''') nLote, -Sum(MI.Qtde) QtdeReq, IsNull(Max(ET.EstoqueFisico),0) EstoqueFisico,
 Cast(0 As decimal(18,4)) QtdeMov, Cast(0 As decimal(18,4)) Saldo, Cast(0 As decimal(18,4)) Qtde, Cast(0 As decimal(18,4)) CustoTotal, Cast(0 As decimal(18,4)) TTPesoBruto, IsNull(Max(ET.PrecoCusto),0) PrecoCusto, IsNull(NullIf(PD.FatorUnConsumo,0),1) FatorConsumo,
 IsNull(PD.ConteudoU,1) ConteudoU, IsNull(PD.PesoBruto,0) PesoBruto, ''+'' OPEstoque, 0 RowDup
 From MVEstoque MV Inner Join MVEstoqueItem MI On MI.OcorrenciaNr=MV.OcorrenciaNr Inner Join Produto PD On PD.ProdutoNr=MI.ProdutoNr
 Left Join Estoque ET On ET.Ano=0 And ET.PVendaNr=MV.PVendaNr And ET.LocalNr=MI.LocalNr And ET.ProdutoNr=MI.ProdutoNr And ET.nLote=IsNull(MI.nLote,'''')
 Where MV.ComprovanteTP=95 And MV.PVendaNr=:PVendaNr: And MV.OPSerie=:OPSerie: And MV.OPNr=:OPNr: And MI.LocalNr=:LocalNr:
 Group By PD.Codigo, PD.Produto, PD.UReduzida, MI.ProdutoNr, IsNull(MI.nLote,''''), PD.FatorUnConsumo, PD.ConteudoU, PD.PesoBruto Having Sum(MI.Qtde)<0 Order By PD.Codigo', N'PVendaNr,LocalNr,OPSerie,OPNr'),
(N'ReqMaterial', N'12', N'Lote do material no local', N'Select nLote, EstoqueFisico, IsNull(PrecoCusto,0) PrecoCusto From Estoque Where Ano=0 And PVendaNr=:PVendaNr: And LocalNr=:LocalNr: And ProdutoNr=:ProdutoNr: And nLote=:nLote:', N'PVendaNr,LocalNr,ProdutoNr,nLote'),
(N'ReqMaterial', N'13', N'Lotes do material com saldo no local', N'Select nLote, EstoqueFisico, dVal From Estoque Where Ano=0 And PVendaNr=:PVendaNr: And LocalNr=:LocalNr: And ProdutoNr=:ProdutoNr: And EstoqueFisico>0 Order By nLote', N'PVendaNr,LocalNr,ProdutoNr')
GO
