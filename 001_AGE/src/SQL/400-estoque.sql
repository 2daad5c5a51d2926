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

-- The stock documents (OperacaoCVP.DocsNr of the stock operations, 710-fiscal-cadastros.sql).
INSERT INTO Comprovantes (ComprovanteTP, Comprovante, apelido) VALUES
(90, N'Movimento de Estoque', N'mve'), (91, N'Transferência de Local', N'tfl'), (92, N'Inventário', N'inv'),
(93, N'Montagem', N'mnt'), (94, N'Desmontagem', N'dmt'), (95, N'Requisição de Material', N'req')
GO

-- Stock movement (MVEstoque): company, operation, location, document, products and lots.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'MVEstoque', N'1', N'Empresa do usuário', N'Select PV.PVendaNr, PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where PV.PVendaNr=@PVendaNr And UP.UsuarioNr=@UsuarioNr', N'PVendaNr,UsuarioNr'),
(N'MVEstoque', N'2', N'Empresas do usuário', N'Select PV.PVendaNr, PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr Where UP.UsuarioNr=@UsuarioNr Order By PV.PVendaNr', N'UsuarioNr'),
(N'MVEstoque', N'3', N'Operação de estoque', N'Select OperacaoNr, Operacao, Mov, DocsNr From OperacaoCVP Where OperacaoNr=@OperacaoNr And MovimentoNr=-1', N'OperacaoNr'),
(N'MVEstoque', N'4', N'Operações de estoque', N'Select OperacaoNr, Operacao, Mov, DocsNr From OperacaoCVP Where MovimentoNr=-1 Order By Operacao', N''),
(N'MVEstoque', N'5', N'Local de estoque', N'Select Local From EstoqueLocal Where LocalNr=@LocalNr And Suspenso=0', N'LocalNr'),
(N'MVEstoque', N'6', N'Locais de estoque', N'Select LocalNr, Local From EstoqueLocal Where Suspenso=0 Order By Local', N''),
(N'MVEstoque', N'7', N'Documento já lançado', N'Select MV.OcorrenciaNr, OP.Operacao From MVEstoque MV Inner Join OperacaoCVP OP On OP.OperacaoNr=MV.OperacaoNr Where MV.PVendaNr=@PVendaNr And MV.ComprovanteTP=@DocsNr And IsNull(MV.ComprovanteSerie,'''')=IsNull(@ComprovanteSerie,'''') And MV.ComprovanteNr=@ComprovanteNr', N'PVendaNr,DocsNr,ComprovanteSerie,ComprovanteNr'),
(N'MVEstoque', N'8', N'Produto e seu saldo sem lote no local', N'Select PD.ProdutoNr, PD.Codigo, PD.Produto, PD.UReduzida, @PVendaNr PVendaNr, IsNull(ET.nLote,'''') nLote, IsNull(ET.EstoqueFisico,0) EstoqueFisico, IsNull(ET.PrecoCusto,IsNull(PE.PrecoCusto,0)) PrecoCusto, ET.dFab, ET.dVal, ET.UInventario, Case When @UUnConsumo=1 Then IsNull(NullIf(PD.FatorUnConsumo,0),1) Else 1 End FatorConsumo, IsNull(PD.PesoBruto,0) PesoBruto, IsNull(PD.ControlaValidade,0) ControlaValidade, Case When ET.ProdutoNr Is Null Then 1 Else 0 End LoteNovo, Case When @Mov=-1 Then ''-'' Else ''+'' End OPEstoque From Produto PD Left Join ProdutoEmpresa PE On PE.ProdutoNr=PD.ProdutoNr And PE.PVendaNr=@PVendaNr Left Join Estoque ET On ET.ProdutoNr=PD.ProdutoNr And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.Ano=0 And ET.nLote='''' Where PD.Codigo=@Codigo', N'Codigo,PVendaNr,LocalNr,Mov,UUnConsumo'),
(N'MVEstoque', N'9', N'Produtos', N'Select Codigo, Produto From Produto Where Codigo Like @Codigo Or Produto Like @Codigo Order By Codigo', N'Codigo'),
(N'MVEstoque', N'10', N'Lote do produto no local (novo nas entradas)', N'Select @nLote nLote, IsNull(ET.EstoqueFisico,0) EstoqueFisico, IsNull(ET.PrecoCusto,@PrecoCusto) PrecoCusto, ET.dFab, ET.dVal, ET.UInventario, Case When ET.ProdutoNr Is Null Then 1 Else 0 End LoteNovo From Produto PD Left Join Estoque ET On ET.ProdutoNr=PD.ProdutoNr And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.Ano=0 And ET.nLote=@nLote Where PD.ProdutoNr=@ProdutoNr And (@Mov=1 Or ET.ProdutoNr Is Not Null)', N'ProdutoNr,PVendaNr,LocalNr,Mov,nLote,PrecoCusto'),
(N'MVEstoque', N'11', N'Lotes do produto no local', N'Select nLote, EstoqueFisico, dFab, dVal, PrecoCusto, UInventario, 0 LoteNovo From Estoque Where Ano=0 And PVendaNr=@PVendaNr And LocalNr=@LocalNr And ProdutoNr=@ProdutoNr And nLote<>'''' Order By dVal, nLote', N'ProdutoNr,PVendaNr,LocalNr')
GO

-- Transfer between locations (TransfEstoque): the origin's balance and lots, the destination's balance.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes)
SELECT N'TransfEstoque', Numero, Descricao, Query, Componentes FROM FormQuery WHERE Consulta=N'MVEstoque' AND Numero IN (N'1', N'2', N'5', N'6', N'7', N'9')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'TransfEstoque', N'8', N'Produto e seus saldos sem lote na origem e no destino', N'Select PD.ProdutoNr, PD.Codigo, PD.Produto, PD.UReduzida, @PVendaNr PVendaNr, '''' nLote, IsNull(ET.EstoqueFisico,0) EstoqueFisico, IsNull(ED.EstoqueFisico,0) EstoqueFisicoD, IsNull(ET.PrecoCusto,IsNull(PE.PrecoCusto,0)) PrecoCusto, ET.dFab, ET.dVal, ET.UInventario, Case When @UUnConsumo=1 Then IsNull(NullIf(PD.FatorUnConsumo,0),1) Else 1 End FatorConsumo, 1 ConteudoU, IsNull(PD.PesoBruto,0) PesoBruto, IsNull(PD.ControlaValidade,0) ControlaValidade From Produto PD Left Join ProdutoEmpresa PE On PE.ProdutoNr=PD.ProdutoNr And PE.PVendaNr=@PVendaNr Left Join Estoque ET On ET.ProdutoNr=PD.ProdutoNr And ET.PVendaNr=@PVendaNr And ET.LocalNr=@LocalNr And ET.Ano=0 And ET.nLote='''' Left Join Estoque ED On ED.ProdutoNr=PD.ProdutoNr And ED.PVendaNr=@PVendaNr And ED.LocalNr=@LocalNrD And ED.Ano=0 And ED.nLote='''' Where PD.Codigo=@Codigo', N'Codigo,PVendaNr,LocalNr,LocalNrD,UUnConsumo'),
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
