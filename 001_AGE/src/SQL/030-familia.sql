-- Products, as far as the family screen needs them: Familia's delete refuses a family a product
-- still uses (Produto.FamiliaNr). The columns are the ones the code names; the product and stock
-- screens add what they need (weight, consumption-unit factor and validity control for stock).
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
    PesoBruto decimal(18, 4) NULL,
    FatorUnConsumo decimal(18, 6) NULL,
    ControlaValidade int NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Produto PRIMARY KEY CLUSTERED (ProdutoNr)
)
GO
CREATE INDEX IX_Produto_FamiliaNr ON Produto (FamiliaNr)
GO
