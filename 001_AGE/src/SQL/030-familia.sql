-- Products: Familia's delete refuses a family a product still uses (Produto.FamiliaNr); the
-- product screen (Produto) keeps here what a product is in every company, ProdutoEmpresa
-- (100-cadastros) what each company sets for it.
CREATE TABLE Produto (
    ProdutoNr int IDENTITY(1,1) NOT NULL,
    Codigo nvarchar(30) NOT NULL,
    Produto nvarchar(120) NULL,
    CodigoBarra nvarchar(14) NULL,
    UReduzida nvarchar(6) NULL,
    IPICodigo nvarchar(10) NULL,
    FamiliaNr int NULL,
    LinhaNr int NULL,
    GrupoNr int NULL,
    PrefixoNr int NULL,
    EmbTranspNr int NULL,
    VersaoNr int NULL,
    Marca nvarchar(60) NULL,
    Embalagem nvarchar(30) NULL,
    ConteudoE decimal(18, 6) NULL,
    ConteudoU decimal(18, 6) NULL,
    UNCom nvarchar(6) NULL,
    UnConsumo nvarchar(6) NULL,
    FatorUnConsumo decimal(18, 6) NULL,
    UNTrib nvarchar(6) NULL,
    FatorUNTrib decimal(18, 6) NULL,
    PesoLiquido decimal(18, 6) NULL,
    PesoEmbalagem decimal(18, 6) NULL,
    PesoBruto decimal(18, 6) NULL,
    Comprimento decimal(18, 4) NULL,
    Largura decimal(18, 4) NULL,
    Altura decimal(18, 4) NULL,
    M3 decimal(18, 4) NULL,
    PCamadas decimal(18, 4) NULL,
    PLastro decimal(18, 4) NULL,
    QtdPalete decimal(18, 4) NULL,
    NVE nvarchar(6) NULL,
    IPI decimal(9, 4) NULL,
    TPAIPI nvarchar(1) NULL,
    CEST nvarchar(7) NULL,
    Origem int NULL,
    DescrEstru bit NOT NULL CONSTRAINT DF_Produto_DescrEstru DEFAULT (0),
    ControlaValidade int NULL,
    -- Whether a sales order may edit the product's description (PedidoVenda's EditaDescr).
    EditaDescr int NOT NULL DEFAULT 0,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Produto PRIMARY KEY CLUSTERED (ProdutoNr)
)
GO
CREATE INDEX IX_Produto_FamiliaNr ON Produto (FamiliaNr)
GO
