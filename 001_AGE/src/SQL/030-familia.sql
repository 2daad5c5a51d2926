-- Products, as far as the family screen needs them: Familia's delete refuses a family a product
-- still uses (Produto.FamiliaNr). The columns are the ones the code names; the product screen adds
-- what it needs.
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
    UnConsumo nvarchar(6) NULL,
    FatorUnConsumo decimal(18, 6) NULL,
    ConteudoU decimal(18, 6) NULL,
    PesoLiquido decimal(18, 6) NULL,
    PesoEmbalagem decimal(18, 6) NULL,
    PesoBruto decimal(18, 6) NULL,
    DescrEstru bit NOT NULL CONSTRAINT DF_Produto_DescrEstru DEFAULT (0),
    TemEstrutura bit NOT NULL CONSTRAINT DF_Produto_TemEstrutura DEFAULT (0),
    VariacaoPeso decimal(18, 6) NULL,
    CicloProd decimal(18, 4) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Produto PRIMARY KEY CLUSTERED (ProdutoNr)
)
GO
CREATE INDEX IX_Produto_FamiliaNr ON Produto (FamiliaNr)
GO
