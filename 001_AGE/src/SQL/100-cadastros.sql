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
    -- Bought by the company (the purchase order's product look-up takes HCompra = 1).
    HCompra int NOT NULL CONSTRAINT DF_ProdutoEmpresa_HCompra DEFAULT (1),
    CDC nvarchar(20) NULL,
    LocalNrE int NULL,
    LocalNrS int NULL,
    ProdutoNre int NULL,
    VersaoNr int NULL,
    Suspenso bit NOT NULL CONSTRAINT DF_ProdutoEmpresa_Suspenso DEFAULT (0),
    -- Sold by the company (the sales order's product look-up takes HVenda = 1).
    HVenda int NOT NULL CONSTRAINT DF_ProdutoEmpresa_HVenda DEFAULT (1),
    -- The markup table the product's price comes from (Markup, 200-vendas.sql; its delete checks it).
    MarkupNr int NULL,
    IDWWW nvarchar(60) NULL,
    DTWWW datetime NULL,
    -- The product's image in the Mercos store (Integração Mercos, Exportar Imagens).
    IDWWWImagem nvarchar(60) NULL,
    DTWWWImagem datetime NULL,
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
    EMailC nvarchar(200) NULL,
    Emails nvarchar(200) NULL,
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
    PontoPartida nvarchar(100) NULL,
    URLRota nvarchar(500) NULL,
    Percurso int NULL,
    FreteMin decimal(18, 2) NULL,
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

-- Settings the product screen reads: 50 = the product's name is typed (0) or composed from the
-- model in 51 (1).
IF NOT EXISTS (SELECT 1 FROM Personal WHERE PersonalNr = 50 AND PVendaNr = 0)
    INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo) VALUES (50, 0, '0', N'Nome do produto composto pelo modelo (1) ou digitado (0)', 'Int32', N'Cadastros')
GO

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
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Produto', 'Codigo', N'Produto pelo código, com os dados da primeira empresa', N'Select P.ProdutoNr,P.Codigo,P.Produto,P.Marca,P.GrupoNr,G.Descricao Grupo,P.FamiliaNr,F.Familia,P.LinhaNr,L.Linha,P.PrefixoNr,PF.Prefixo,PF.Formato PFormato,
 P.Embalagem,P.ConteudoE,P.ConteudoU,P.UNCom,P.UnConsumo,P.FatorUnConsumo,P.UNTrib,P.FatorUNTrib,P.PesoLiquido,P.PesoEmbalagem,P.PesoBruto,P.Comprimento,P.Largura,P.Altura,P.M3,
 P.PCamadas,P.PLastro,P.QtdPalete,P.CodigoBarra,P.IPICodigo,P.NVE,P.IPI,P.TPAIPI,P.DescrEstru,P.VersaoNr,
 Cast((Select Count(*) From ProdutoEstru E Where E.ProdutoNr=P.ProdutoNr) As Bit) TemEstrutura,
 PE.PVendaNr,V.NomeCurto Empresa,IsNull(PE.PrecoCusto,0) PrecoCusto,PE.CustoAtualizado,PE.CustoEstrutura,PE.Multiplicador,PE.Arredondar,PE.PrecoVenda,PE.PrecoAtualizado,
 PE.Fabricadopor,PE.STAntecipada,PE.Comissao,PE.ComissaoG,PE.ComissaoP,PE.DescontoLimite,PE.NivelServico,PE.TempoReposicao,PE.TempoEReposicao,PE.Capacidade,PE.CDC,PE.Suspenso
 From Produto P Left Join TableList G On G.Nome=''ProdGrupo'' And G.Codigo=P.GrupoNr Left Join Familia F On F.FamiliaNr=P.FamiliaNr
 Left Join Linha L On L.LinhaNr=P.LinhaNr Left Join Prefixo PF On PF.PrefixoNr=P.PrefixoNr
 Left Join ProdutoEmpresa PE On PE.ProdutoNr=P.ProdutoNr And PE.PVendaNr=(Select Min(X.PVendaNr) From ProdutoEmpresa X Where X.ProdutoNr=P.ProdutoNr)
 Left Join PVenda V On V.PVendaNr=PE.PVendaNr Where P.Codigo=@Codigo', 'Codigo'),
('Produto', 'Codigos', N'Produtos pelo código', N'Select Codigo,Produto From Produto Where Codigo Like @Codigo Order By Codigo', 'Codigo'),
('Produto', 'Empresa', N'Dados do produto na empresa', N'Select V.NomeCurto Empresa,IsNull(PE.PrecoCusto,0) PrecoCusto,PE.CustoAtualizado,PE.CustoEstrutura,PE.Multiplicador,PE.Arredondar,PE.PrecoVenda,PE.PrecoAtualizado,
 PE.Fabricadopor,PE.STAntecipada,PE.Comissao,PE.ComissaoG,PE.ComissaoP,PE.DescontoLimite,PE.NivelServico,PE.TempoReposicao,PE.TempoEReposicao,PE.Capacidade,PE.CDC,PE.Suspenso
 From PVenda V Left Join ProdutoEmpresa PE On PE.PVendaNr=V.PVendaNr And PE.ProdutoNr=@ProdutoNr Where V.PVendaNr=@PVendaNr', 'ProdutoNr,PVendaNr'),
('Produto', 'Empresas', N'Empresas', N'Select PVendaNr,NomeCurto Empresa From PVenda Order By PVendaNr', ''),
('Produto', 'Prefixo', N'Prefixo de códigos', N'Select PrefixoNr,Formato PFormato From Prefixo Where Prefixo=@Prefixo', 'Prefixo'),
('Produto', 'Prefixos', N'Prefixos de códigos', N'Select Prefixo,Formato PFormato,PrefixoNr From Prefixo Where Prefixo Like @Prefixo Order By Prefixo', 'Prefixo'),
('Produto', 'Grupo', N'Grupo de produtos', N'Select Descricao Grupo From TableList Where Nome=''ProdGrupo'' And Codigo=@GrupoNr', 'GrupoNr'),
('Produto', 'Grupos', N'Grupos de produtos', N'Select Cast(Codigo As Int) GrupoNr,Descricao Grupo From TableList Where Nome=''ProdGrupo'' Order By Cast(Codigo As Int)', ''),
('Produto', 'Familia', N'Família', N'Select FamiliaNr From Familia Where Familia=@Familia', 'Familia'),
('Produto', 'Familias', N'Famílias', N'Select Familia,FamiliaNr From Familia Where Familia Like @Familia Order By Familia', 'Familia'),
('Produto', 'Linha', N'Linha', N'Select LinhaNr From Linha Where Linha=@Linha', 'Linha'),
('Produto', 'Linhas', N'Linhas', N'Select Linha,LinhaNr From Linha Where Linha Like @Linha Order By Linha', 'Linha')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Colaborador', 'ColaboradorNr', N'Colaborador pelo número', N'Select C.ColaboradorNr,C.Colaborador,C.NomeCurto,C.Pessoa,C.CNPJCPF,C.IERG,C.IM,C.ZFMALC,C.STProtocolo,C.CRTNr,R.Regime,C.ContribuinteICMS,C.Porte,C.Aniversario,
 C.Fone,C.EMailC,C.Emails,C.Pasta,C.SegmentoNr,S.Segmento,C.SetorNr,T.Setor,C.RedeNr,RD.Rede,
 C.CodLogc,C.Numeroc,C.Complementoc,Format(EC.CEP,''00000-000'') CEPC,MC.Pais Paisc,MC.UF UFC,MC.Municipio Municipioc,EC.MunicipioNr MunicipioNrc,EC.Logradouro Logradouroc,EC.Endereco Enderecoc,
 C.CodLoge,C.Numeroe,C.Complementoe,Format(EE.CEP,''00000-000'') CEPE,ME.Pais Paise,ME.UF UFE,ME.Municipio Municipioe,EE.MunicipioNr MunicipioNre,EE.Logradouro Logradouroe,EE.Endereco Enderecoe,
 C.EhEquipe,C.Vender,C.Comprar,C.Produzir,C.GerenteNr,G.Colaborador Gerente,
 IIf(CL.ColaboradorNr Is Null,0,1) EhCliente,IIf(FO.ColaboradorNr Is Null,0,1) EhFornecedor,
 CL.VendedorNr,V.Colaborador Vendedor,CL.GrupoNr,GC.Grupo,CL.TabelaPrecoNr,CL.ProdTabela,CL.FormaPagtoNr,CL.CDCNr,CL.TransportadoraNr,CL.ControlaCredito,CL.LimiteCredito,
 CL.DescontoPG,CL.DiasLimite,CL.DescontoNC,CL.Cluster,CL.CodigoI,IsNull(CL.Notas,FO.Notas) Notas,
 FO.CompradorNr,CP.Colaborador Comprador,FO.GrupoNr FGrupoNr,GF.Grupo FGrupo,FO.FormaPagtoNr FFormaPagtoNr,FO.CDCNr FCDCNr,FO.CodigoI FCodigoI
 From Colaborador C Left Join RegimeTributario R On R.CRTNr=C.CRTNr Left Join Segmento S On S.SegmentoNr=C.SegmentoNr Left Join Setor T On T.SetorNr=C.SetorNr
 Left Join RedeEmpresas RD On RD.RedeNr=C.RedeNr Left Join Colaborador G On G.ColaboradorNr=C.GerenteNr
 Left Join Endereco EC On EC.CodLog=C.CodLogc Left Join Municipio MC On MC.MunicipioNr=EC.MunicipioNr
 Left Join Endereco EE On EE.CodLog=C.CodLoge Left Join Municipio ME On ME.MunicipioNr=EE.MunicipioNr
 Left Join Cliente CL On CL.ColaboradorNr=C.ColaboradorNr Left Join Colaborador V On V.ColaboradorNr=CL.VendedorNr Left Join Grupo GC On GC.GrupoNr=CL.GrupoNr
 Left Join Fornecedor FO On FO.ColaboradorNr=C.ColaboradorNr Left Join Colaborador CP On CP.ColaboradorNr=FO.CompradorNr Left Join Grupo GF On GF.GrupoNr=FO.GrupoNr
 Where C.ColaboradorNr=@ColaboradorNr', 'ColaboradorNr'),
('Colaborador', 'Nomes', N'Colaboradores pelo nome', N'Select Colaborador,CNPJCPF,ColaboradorNr From Colaborador Where Colaborador Like @Colaborador Order By Colaborador', 'Colaborador'),
('Colaborador', 'CNPJCPFs', N'Colaboradores pelo CNPJ/CPF', N'Select CNPJCPF,Colaborador,ColaboradorNr From Colaborador Where CNPJCPF Like @CNPJCPF Order By CNPJCPF', 'CNPJCPF'),
('Colaborador', 'IERG', N'Colaborador com o CNPJ/CPF e a IE/RG', N'Select ColaboradorNr From Colaborador Where Concat(CNPJCPF,IERG)=Concat(@CNPJCPF,@IERG)', 'CNPJCPF,IERG'),
('Colaborador', 'IM', N'Colaborador com a inscrição municipal', N'Select ColaboradorNr XColaboradorNr From Colaborador Where IM=@IM', 'IM'),
('Colaborador', 'ZFMALC', N'Colaborador com o registro SUFRAMA', N'Select ColaboradorNr XColaboradorNr From Colaborador Where ZFMALC=@ZFMALC', 'ZFMALC'),
('Colaborador', 'Regime', N'Regime tributário', N'Select CRTNr crtnr From RegimeTributario Where Regime=@Regime', 'Regime'),
('Colaborador', 'Regimes', N'Regimes tributários', N'Select Regime,CRTNr crtnr From RegimeTributario Order By CRTNr', ''),
('Colaborador', 'Segmento', N'Segmento', N'Select SegmentoNr From Segmento Where Segmento=@Segmento', 'Segmento'),
('Colaborador', 'Segmentos', N'Segmentos', N'Select Segmento,SegmentoNr From Segmento Where Segmento Like @Segmento Order By Segmento', 'Segmento'),
('Colaborador', 'Setor', N'Setor', N'Select SetorNr From Setor Where Setor=@Setor', 'Setor'),
('Colaborador', 'Setores', N'Setores', N'Select Setor,SetorNr From Setor Where Setor Like @Setor Order By Setor', 'Setor'),
('Colaborador', 'Rede', N'Rede', N'Select RedeNr From RedeEmpresas Where Rede=@Rede', 'Rede'),
('Colaborador', 'Redes', N'Redes', N'Select Rede,RedeNr From RedeEmpresas Where Rede Like @Rede Order By Rede', 'Rede'),
('Colaborador', 'Vendedor', N'Vendedor da equipe', N'Select Colaborador Vendedor From Colaborador Where ColaboradorNr=@VendedorNr And EhEquipe=1 And Vender=1', 'VendedorNr'),
('Colaborador', 'Vendedores', N'Vendedores da equipe', N'Select ColaboradorNr VendedorNr,Colaborador Vendedor From Colaborador Where EhEquipe=1 And Vender=1 Order By Colaborador', ''),
('Colaborador', 'Comprador', N'Comprador da equipe', N'Select Colaborador Comprador From Colaborador Where ColaboradorNr=@CompradorNr And EhEquipe=1 And Comprar=1', 'CompradorNr'),
('Colaborador', 'Compradores', N'Compradores da equipe', N'Select ColaboradorNr CompradorNr,Colaborador Comprador From Colaborador Where EhEquipe=1 And Comprar=1 Order By Colaborador', ''),
('Colaborador', 'Gerente', N'Gerente da equipe', N'Select Colaborador Gerente From Colaborador Where ColaboradorNr=@GerenteNr And EhEquipe=1', 'GerenteNr'),
('Colaborador', 'Gerentes', N'Membros da equipe', N'Select ColaboradorNr GerenteNr,Colaborador Gerente From Colaborador Where EhEquipe=1 Order By Colaborador', ''),
('Colaborador', 'Grupo', N'Grupo do cliente', N'Select Grupo From Grupo Where GrupoNr=@GrupoNr', 'GrupoNr'),
('Colaborador', 'Grupos', N'Grupos', N'Select GrupoNr,Grupo From Grupo Order By Grupo', ''),
('Colaborador', 'FGrupo', N'Grupo do fornecedor', N'Select Grupo FGrupo From Grupo Where GrupoNr=@FGrupoNr', 'FGrupoNr'),
('Colaborador', 'FGrupos', N'Grupos', N'Select GrupoNr FGrupoNr,Grupo FGrupo From Grupo Order By Grupo', ''),
('Colaborador', 'CEPC', N'Endereço pelo CEP', N'Select Top 1 E.CodLog CodLogc,M.Pais Paisc,M.UF UFC,M.Municipio Municipioc,E.MunicipioNr MunicipioNrc,E.Logradouro Logradouroc,E.Endereco Enderecoc From Endereco E Inner Join Municipio M On M.MunicipioNr=E.MunicipioNr Where E.CEP=@CEPC Order By E.CodLog', 'CEPC'),
('Colaborador', 'Paisc', N'País', N'Select Top 1 Pais Paisc From UFS Where Pais=@Paisc', 'Paisc'),
('Colaborador', 'Paisesc', N'Países', N'Select Distinct Pais Paisc From UFS Where Pais Like @Paisc Order By Pais', 'Paisc'),
('Colaborador', 'UFC', N'UF do país', N'Select UF UFC From UFS Where Pais=@Paisc And UF=@UFC', 'Paisc,UFC'),
('Colaborador', 'UFsc', N'UFs do país', N'Select UF UFC,Descricao From UFS Where Pais=@Paisc And UF Like @UFC Order By UF', 'Paisc,UFC'),
('Colaborador', 'Municipioc', N'Município da UF', N'Select Municipio Municipioc,MunicipioNr MunicipioNrc From Municipio Where Pais=@Paisc And UF=@UFC And Municipio=@Municipioc', 'Paisc,UFC,Municipioc'),
('Colaborador', 'Municipiosc', N'Municípios da UF', N'Select Municipio Municipioc From Municipio Where Pais=@Paisc And UF=@UFC And Municipio Like @Municipioc Order By Municipio', 'Paisc,UFC,Municipioc'),
('Colaborador', 'Logradouroc', N'Logradouro do município', N'Select Top 1 Logradouro Logradouroc From Endereco Where MunicipioNr=@MunicipioNrc And Logradouro=@Logradouroc', 'MunicipioNrc,Logradouroc'),
('Colaborador', 'Logradourosc', N'Logradouros do município', N'Select Distinct Logradouro Logradouroc From Endereco Where MunicipioNr=@MunicipioNrc Order By Logradouro', 'MunicipioNrc'),
('Colaborador', 'Enderecoc', N'Endereço', N'Select Top 1 CodLog CodLogc,Format(CEP,''00000-000'') CEPC From Endereco Where MunicipioNr=@MunicipioNrc And Logradouro=@Logradouroc And Endereco=@Enderecoc Order By CodLog', 'MunicipioNrc,Logradouroc,Enderecoc'),
('Colaborador', 'Enderecosc', N'Endereços do logradouro', N'Select Endereco Enderecoc,Altura Alturac,Format(CEP,''00000-000'') CEPC,CodLog CodLogc From Endereco Where MunicipioNr=@MunicipioNrc And Logradouro=@Logradouroc And Endereco Like @Enderecoc Order By Endereco,Altura', 'MunicipioNrc,Logradouroc,Enderecoc'),
('Colaborador', 'CEPE', N'Endereço pelo CEP', N'Select Top 1 E.CodLog CodLoge,M.Pais Paise,M.UF UFE,M.Municipio Municipioe,E.MunicipioNr MunicipioNre,E.Logradouro Logradouroe,E.Endereco Enderecoe From Endereco E Inner Join Municipio M On M.MunicipioNr=E.MunicipioNr Where E.CEP=@CEPE Order By E.CodLog', 'CEPE'),
('Colaborador', 'Paise', N'País', N'Select Top 1 Pais Paise From UFS Where Pais=@Paise', 'Paise'),
('Colaborador', 'Paisese', N'Países', N'Select Distinct Pais Paise From UFS Where Pais Like @Paise Order By Pais', 'Paise'),
('Colaborador', 'UFE', N'UF do país', N'Select UF UFE From UFS Where Pais=@Paise And UF=@UFE', 'Paise,UFE'),
('Colaborador', 'UFse', N'UFs do país', N'Select UF UFE,Descricao From UFS Where Pais=@Paise And UF Like @UFE Order By UF', 'Paise,UFE'),
('Colaborador', 'Municipioe', N'Município da UF', N'Select Municipio Municipioe,MunicipioNr MunicipioNre From Municipio Where Pais=@Paise And UF=@UFE And Municipio=@Municipioe', 'Paise,UFE,Municipioe'),
('Colaborador', 'Municipiose', N'Municípios da UF', N'Select Municipio Municipioe From Municipio Where Pais=@Paise And UF=@UFE And Municipio Like @Municipioe Order By Municipio', 'Paise,UFE,Municipioe'),
('Colaborador', 'Logradouroe', N'Logradouro do município', N'Select Top 1 Logradouro Logradouroe From Endereco Where MunicipioNr=@MunicipioNre And Logradouro=@Logradouroe', 'MunicipioNre,Logradouroe'),
('Colaborador', 'Logradourose', N'Logradouros do município', N'Select Distinct Logradouro Logradouroe From Endereco Where MunicipioNr=@MunicipioNre Order By Logradouro', 'MunicipioNre'),
('Colaborador', 'Enderecoe', N'Endereço', N'Select Top 1 CodLog CodLoge,Format(CEP,''00000-000'') CEPE From Endereco Where MunicipioNr=@MunicipioNre And Logradouro=@Logradouroe And Endereco=@Enderecoe Order By CodLog', 'MunicipioNre,Logradouroe,Enderecoe'),
('Colaborador', 'Enderecose', N'Endereços do logradouro', N'Select Endereco Enderecoe,Altura Alturae,Format(CEP,''00000-000'') CEPE,CodLog CodLoge From Endereco Where MunicipioNr=@MunicipioNre And Logradouro=@Logradouroe And Endereco Like @Enderecoe Order By Endereco,Altura', 'MunicipioNre,Logradouroe,Enderecoe')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Endereco', 'Pais', N'País com UFs', N'Select Top 1 Pais From UFS Where Pais=@Pais', 'Pais'),
('Endereco', 'Paises', N'Países das UFs', N'Select Distinct Pais From UFS Where Pais Like @Pais Order By Pais', 'Pais'),
('Endereco', 'CEP', N'Endereço pelo CEP', N'Select Top 1 E.CodLog,M.UF,U.UFIBGE,U.Regiao,M.Municipio,E.MunicipioNr,M.MunIBGE,E.Logradouro,E.Endereco,E.Altura,E.Bairro
 From Endereco E Inner Join Municipio M On M.MunicipioNr=E.MunicipioNr Left Join UFS U On U.Pais=M.Pais And U.UF=M.UF Where M.Pais=@Pais And E.CEP=@CEP Order By E.CodLog', 'Pais,CEP'),
('Endereco', 'UF', N'UF do país', N'Select UF,UFIBGE,Regiao From UFS Where Pais=@Pais And UF=@UF', 'Pais,UF'),
('Endereco', 'UFs', N'UFs do país', N'Select UF,Descricao,UFIBGE,Regiao From UFS Where Pais=@Pais And UF Like @UF Order By UF', 'Pais,UF'),
('Endereco', 'Municipio', N'Município da UF', N'Select MunicipioNr,MunIBGE From Municipio Where Pais=@Pais And UF=@UF And Municipio=@Municipio', 'Pais,UF,Municipio'),
('Endereco', 'Municipios', N'Municípios da UF', N'Select Municipio,MunicipioNr,MunIBGE From Municipio Where Pais=@Pais And UF=@UF And Municipio Like @Municipio Order By Municipio', 'Pais,UF,Municipio'),
('Endereco', 'Logradouros', N'Logradouros do município', N'Select Distinct Logradouro From Endereco Where MunicipioNr=@MunicipioNr And Logradouro Like @Logradouro Order By Logradouro', 'MunicipioNr,Logradouro'),
('Endereco', 'Endereco', N'Endereço do logradouro', N'Select Top 1 CodLog,Altura,Bairro,CEP From Endereco Where MunicipioNr=@MunicipioNr And Logradouro=@Logradouro And Endereco=@Endereco Order By CodLog', 'MunicipioNr,Logradouro,Endereco'),
('Endereco', 'Enderecos', N'Endereços do logradouro', N'Select Endereco,Altura,Format(CEP,''00000-000'') CEP,Bairro,CodLog From Endereco Where MunicipioNr=@MunicipioNr And Logradouro=@Logradouro And Endereco Like @Endereco Order By Endereco,Altura', 'MunicipioNr,Logradouro,Endereco')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('ProdColaborador', 'Colaborador', N'Cliente ou fornecedor', N'Select Colaborador From Colaborador Where ColaboradorNr=@ColaboradorNr', 'ColaboradorNr'),
('ProdColaborador', 'Colaboradores', N'Clientes e fornecedores', N'Select Colaborador,ColaboradorNr From Colaborador Where Colaborador Like @Colaborador Order By Colaborador', 'Colaborador'),
('ProdColaborador', 'Produto', N'Produto pelo código', N'Select ProdutoNr,Produto From Produto Where Codigo=@Codigo', 'Codigo'),
('ProdColaborador', 'Produtos', N'Produtos', N'Select Codigo,Produto,ProdutoNr From Produto Where Codigo Like @Codigo Order By Codigo', 'Codigo')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Veiculo', 'colaboradornr', N'Transportadora', N'Select Colaborador From Colaborador Where ColaboradorNr=:ColaboradorNr:', 'ColaboradorNr'),
('Veiculo', 'colaboradores', N'Transportadoras', N'Select ColaboradorNr, Colaborador From Colaborador Order By Colaborador', ''),
('Veiculo', 'chapaveiculo', N'Veículo da transportadora', N'Select UF, Renavam, TpRod, TpCar, Tara, CapKG, CapM3 From Veiculos Where ColaboradorNr=:ColaboradorNr: And ChapaVeiculo=:ChapaVeiculo:', 'ColaboradorNr,ChapaVeiculo'),
('Veiculo', 'veiculos', N'Veículos da transportadora', N'Select ChapaVeiculo, UF, Renavam From Veiculos Where ColaboradorNr=:ColaboradorNr: Order By ChapaVeiculo', 'ColaboradorNr')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Rota', 'rota', N'Rota', N'Select RotaNr, PontoPartida, URLRota, Percurso, FreteMin From Rotas Where Rota=:Rota:', 'Rota'),
('Rota', 'rotas', N'Rotas', N'Select Rota, RotaNr From Rotas Where Rota Like :Rota:_% Order By Rota', 'Rota'),
('Rota', 'pais', N'País com UFs', N'Select Top 1 Pais From UFS Where Pais=:Pais:', 'Pais'),
('Rota', 'paises', N'Países das UFs', N'Select Distinct Pais From UFS Where Pais Like :Pais:_% Order By Pais', 'Pais'),
('Rota', 'uf', N'UF do país', N'Select UF From UFS Where Pais=:Pais: And UF=:UF:', 'Pais,UF'),
('Rota', 'ufs', N'UFs do país', N'Select UF, Descricao From UFS Where Pais=:Pais: And UF Like :UF:_% Order By UF', 'Pais,UF'),
('Rota', 'municipio', N'Município da UF', N'Select MunicipioNr From Municipio Where Pais=:Pais: And UF=:UF: And Municipio=:Municipio:', 'Pais,UF,Municipio'),
('Rota', 'municipios', N'Municípios da UF', N'Select Municipio, MunicipioNr From Municipio Where Pais=:Pais: And UF=:UF: And Municipio Like :Municipio:_% Order By Municipio', 'Pais,UF,Municipio')
GO
