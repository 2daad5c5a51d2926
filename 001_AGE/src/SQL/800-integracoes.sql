-- Integrations area: the web API apps of each company (IntAPI), the Mercos sync (IntMercos) and the
-- exchange query (Integracoes).

-- A company's web API apps (IntAPI): the address, the application and company tokens (ciphered by
-- AUTIOSQL.Codpwds), the sales transaction (IndPres) imported orders take, and what the Mercos sync
-- keeps: the id of its custom status 'Integrado' and when customers were last synchronized.
CREATE TABLE WebAPI (
    PVendaNr int NOT NULL,
    Aplicacao nvarchar(30) NOT NULL,
    URL nvarchar(200) NULL,
    AToken nvarchar(400) NULL,
    CToken nvarchar(400) NULL,
    IntAut int NOT NULL DEFAULT 0,
    TransacaoNr int NULL,
    Integrado nvarchar(30) NULL,
    dtCliente datetime NULL,
    CONSTRAINT PK_WebAPI PRIMARY KEY CLUSTERED (PVendaNr, Aplicacao)
)
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'IntAPI', N'Empresa', N'Empresa', N'Select PVendaNr, PVenda From PVenda Where PVendaNr = @PVendaNr', N'PVendaNr'),
(N'IntAPI', N'Empresas', N'Empresas', N'Select PVendaNr, PVenda From PVenda Order By PVendaNr', N''),
(N'IntAPI', N'Transacao', N'Transação', N'Select TransacaoNr, Transacao From IndPres Where TransacaoNr = @TransacaoNr', N'TransacaoNr'),
(N'IntAPI', N'Transacoes', N'Transações', N'Select TransacaoNr, Transacao From IndPres Where Suspenso = 0 Order By Transacao', N'')
GO

-- Integração Mercos (IntMercos): the company with its Mercos app, the operation and use given to the
-- imported orders, the export views (FormQuery numbers 1-4, JSONParam naming their grid layout) and
-- the look-ups that turn a Mercos order's ids into AGE's (Pedido, in the portfolio (-1) with the customer's discount;
-- PedidoItem, with the packaging, quantity, price and discount an item typed in Pedido de Venda has).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam) VALUES
(N'IntMercos', N'Empresa', N'Empresa e sua aplicação Mercos', N'Select PV.PVendaNr, PV.PVenda, IsNull(WA.CToken, '''') CToken, IsNull(WA.AToken, '''') AToken, IsNull(IP.IndPres, 0) IndPres,
 IsNull(WA.TransacaoNr, 0) TransacaoNr, IsNull(WA.Integrado, ''0'') Integrado, IsNull(WA.URL, '''') URL, IsNull(WA.dtCliente, Cast(''2000-01-01'' As datetime)) dtCliente
 From PVenda PV Left Join WebAPI WA On WA.PVendaNr = PV.PVendaNr And WA.Aplicacao = ''Mercos'' Left Join IndPres IP On IP.TransacaoNr = WA.TransacaoNr
 Where PV.PVendaNr = @PVendaNr', N'PVendaNr', NULL),
(N'IntMercos', N'Empresas', N'Empresas', N'Select PVendaNr, PVenda From PVenda Order By PVendaNr', N'', NULL),
(N'IntMercos', N'Operacao', N'Operação de venda', N'Select OperacaoNr, Operacao From OperacaoCVP Where MovimentoNr = 1 And OperacaoNr = @OperacaoNr', N'OperacaoNr', NULL),
(N'IntMercos', N'Operacoes', N'Operações comerciais de venda', N'Select OperacaoNr, Operacao From OperacaoCVP Where MovimentoNr = 1 And comercial = 1 Order By Operacao', N'', NULL),
(N'IntMercos', N'Uso', N'Uso', N'Select UsoNr, Uso From CFOPUso Where UsoNr = @UsoNr', N'UsoNr', NULL),
(N'IntMercos', N'Usos', N'Usos', N'Select UsoNr, Uso From CFOPUso Order By Uso', N'', NULL),
(N'IntMercos', N'1', N'Produtos da empresa para o Mercos', N'Select Cast(1 As bit) Exportar, P.Codigo codigo, P.Produto nome, P.UNCom unidade, IsNull(PE.PrecoVenda, 0) preco_tabela,
 Cast(Case When PE.Suspenso = 0 Then 1 Else 0 End As bit) ativo, PE.IDWWW, PE.DTWWW, Cast(N'''' As nvarchar(250)) msg, PE.PVendaNr, PE.ProdutoNr
 From ProdutoEmpresa PE Inner Join Produto P On P.ProdutoNr = PE.ProdutoNr Where PE.PVendaNr = @PVendaNr And PE.HVenda = 1 Order By P.Codigo', N'PVendaNr',
 N'{"layout":"GRMEProdutos","header":"Exportar Produtos - [PVenda]","fixedcol":"codigo","rowtotal":1,"colresize":"nome"}'),
(N'IntMercos', N'2', N'Clientes para o Mercos', N'Select Cast(1 As bit) Exportar, CO.Colaborador razao_social, CO.NomeCurto nome_fantasia, Case When CO.Pessoa = N''Física'' Then ''F'' Else ''J'' End tipo,
 CO.CNPJCPF cnpj, CO.IERG inscricao_estadual, Concat(E.Logradouro, '' '', E.Endereco) rua, CO.Numeroc numero, CO.Complementoc complemento, E.Bairro bairro,
 Right(Concat(''00000000'', E.CEP), 8) cep, M.Municipio cidade, M.UF estado, CO.EMailC email, CO.Fone telefone, CO.NomeCurto contato,
 CL.IDWWW, CL.DTWWW, Cast(N'''' As nvarchar(250)) msg, CL.ColaboradorNr
 From Cliente CL Inner Join Colaborador CO On CO.ColaboradorNr = CL.ColaboradorNr Left Join Endereco E On E.CodLog = CO.CodLogc
 Left Join Municipio M On M.MunicipioNr = E.MunicipioNr Order By CO.Colaborador', N'',
 N'{"layout":"GRMEClientes","header":"Exportar Clientes - [PVenda]","fixedcol":"razao_social","rowtotal":1,"colresize":"rua"}'),
(N'IntMercos', N'3', N'Tabelas de preço para o Mercos', N'Select Cast(1 As bit) Exportar, Tabela nome, ''P'' tipo, Cast(0 As decimal(9, 2)) acrescimo, Cast(0 As decimal(9, 2)) desconto,
 Cast(Suspensa As bit) excluido, IDWWW, DTWWW, Cast(N'''' As nvarchar(250)) msg, TabelaPrecoNr From TabelaPreco Order By Tabela', N'',
 N'{"layout":"GRMETabelas","header":"Exportar Tabelas de Preço - [PVenda]","fixedcol":"nome","rowtotal":1,"colresize":"nome"}'),
(N'IntMercos', N'4', N'Imagens dos produtos exportados', N'Select Cast(1 As bit) Exportar, P.Codigo codigo, P.Produto nome, PE.IDWWW produto_id, 1 ordem, Cast(Null As nvarchar(max)) imagem_base64,
 PE.IDWWWImagem, PE.DTWWWImagem, Cast(N'''' As nvarchar(250)) msg, PE.PVendaNr, PE.ProdutoNr
 From ProdutoEmpresa PE Inner Join Produto P On P.ProdutoNr = PE.ProdutoNr Where PE.PVendaNr = @PVendaNr And Not PE.IDWWW Is Null Order By P.Codigo', N'PVendaNr',
 N'{"layout":"GRMEImagens","header":"Exportar Imagens - [PVenda]","fixedcol":"codigo","rowtotal":1,"colresize":"nome"}'),
(N'IntMercos', N'Pedido', N'Cliente e vendedor do pedido Mercos', N'Select 1 MovimentoNr, CL.ColaboradorNr cliente_id,
 (Select Min(ColaboradorNr) From Colaborador Where EqIDWWW = @criador_id And EhEquipe = 1) criador_id, -1 ComprovanteStatus, Cast(IsNull(CL.DescontoNC, 0) As decimal(9, 2)) DescontoNC
 From Cliente CL Where CL.IDWWW = @cliente_id', N'cliente_id,criador_id,PVendaNr', NULL),
(N'IntMercos', N'PedidoItem', N'Produto do item do pedido Mercos e a tabela de preço do cliente', N'Select PE.ProdutoNr produto_id, (Select TabelaPrecoNr From Cliente Where ColaboradorNr = @cliente_id) tabela_preco_id,
 IsNull(PD.Embalagem, IsNull(PD.UNCom, PD.UReduzida)) Embalagem, Cast(1 As decimal(18, 6)) EmbFator, Cast(@quantidade As decimal(18, 3)) QtdeEmb, Cast(@preco_liquido As decimal(18, 4)) PrecoEmb,
 Cast(Case When @preco_liquido < @preco_bruto Then Round(100 - @preco_liquido / @preco_bruto * 100, 2) Else 0 End As decimal(9, 2)) ADesconto
 From (Select 1 Um) U Left Join ProdutoEmpresa PE On PE.PVendaNr = @PVendaNr And PE.IDWWW = @produto_id Left Join Produto PD On PD.ProdutoNr = PE.ProdutoNr', N'produto_id,cliente_id,PVendaNr,quantidade,preco_bruto,preco_liquido', NULL)
GO
-- The folder of the products' images (<código>.jpg, .gif or .png) under the program folder.
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo)
SELECT 5500, 0, N'Imagens', N'Pasta das imagens dos produtos (<código>.jpg, .gif ou .png)', 'String', N'Integrações' WHERE NOT EXISTS (SELECT 1 FROM Personal WHERE PersonalNr = 5500 AND PVendaNr = 0)
GO

-- Exportações e Importações (Integracoes): the movement and company look-ups and the summary of the
-- movement's documents (invoiced sales and returns, purchase invoices) by operation and use, for a
-- period, for the exchange with outside software. Its searches are stored under GestaoNF (the
-- screen asks them so): the number is the sum of the notify weights of the filled filters
-- (movement 1000, company 1) and the letter of the grouping (D day, W week, M month, A year).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
(N'Integracoes', N'empresa', N'Empresa', N'Select PVenda From PVenda Where PVendaNr = @PVendaNr', N'PVendaNr'),
(N'Integracoes', N'movimento', N'Movimento', N'Select Descricao ES, Cast(Codigo As int) MovimentoNr From TableList Where Nome = ''movimentos'' And Descricao Like Concat(@ES, ''%'') Order By Codigo', N'ES'),
(N'Integracoes', N'movimentos', N'Movimentos', N'Select Descricao ES, Cast(Codigo As int) MovimentoNr From TableList Where Nome = ''movimentos'' Order By Codigo', N'')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam)
SELECT N'GestaoNF', Concat(1000 + E.b, G.s), Concat(N'Exportações e Importações: documentos por operação e uso', G.t),
 Concat(N'Select D.Operacao, D.Uso, D.Periodo, Cast(Count(*) As int) Documentos, Sum(D.VMercadoria) VMercadoria, Sum(D.VICMS) VICMS, Sum(D.VIPI) VIPI, Sum(D.VFiscal) VFiscal
 From (Select ', G.p, N' Periodo, X.* From (
  Select PV.PVendaNr, PV.MovimentoNr, PV.ComprovanteDT, IsNull(OP.Operacao, N'''') Operacao, IsNull(U.Uso, N'''') Uso, IsNull(PV.VMercadoria, 0) VMercadoria, IsNull(PV.VICMS, 0) VICMS, IsNull(PV.VIPI, 0) VIPI, IsNull(PV.VFiscal, 0) VFiscal
  From PedidoVenda PV Left Join OperacaoCVP OP On OP.MovimentoNr = PV.MovimentoNr And OP.OperacaoNr = PV.OperacaoNr Left Join CFOPUso U On U.UsoNr = PV.UsoNr
  Where PV.ComprovanteNr Is Not Null And IsNull(PV.ComprovanteStatus, 0) In (100, 150)
  Union All
  Select PC.PVendaNr, PC.MovimentoNr, PC.ComprovanteDT, IsNull(OP.Operacao, N''''), IsNull(U.Uso, N''''), IsNull(PC.VMercadoria, 0), IsNull(PC.VICMS, 0), IsNull(PC.VIPI, 0), IsNull(PC.VFiscal, 0)
  From PedidoCompra PC Left Join OperacaoCVP OP On OP.MovimentoNr = PC.MovimentoNr And OP.OperacaoNr = PC.OperacaoNr Left Join CFOPUso U On U.UsoNr = PC.UsoNr
  Where PC.ComprovanteNr Is Not Null) X
  Where X.MovimentoNr = @MovimentoNr', Case When E.b = 1 Then N' And X.PVendaNr = @PVendaNr' Else N'' End, N'
   And (@EmissaoDe Is Null Or X.ComprovanteDT >= @EmissaoDe) And (@EmissaoAte Is Null Or X.ComprovanteDT < DateAdd(day, 1, @EmissaoAte))) D
 Group By D.Operacao, D.Uso, D.Periodo Order By D.Operacao, D.Uso, D.Periodo'),
 N'MovimentoNr,EmissaoDe,EmissaoAte,PVendaNr',
 Concat(N'{"layout":"GRIntegracoes","header":"Documentos de [ES]', Case When E.b = 1 Then N' - [PVenda]' Else N'' End, G.t,
  N'","fixedcol":"Operacao","colresize":"Operacao","rowtotal":1}')
FROM (SELECT 0 b UNION ALL SELECT 1) E CROSS JOIN (
 SELECT N'' s, N'Cast(N'''' As nvarchar(10))' p, N'' t UNION ALL
 SELECT N'D', N'Format(X.ComprovanteDT, ''yyyy-MM-dd'')', N' por dia' UNION ALL
 SELECT N'W', N'Concat(Year(X.ComprovanteDT), ''-S'', Right(Concat(''0'', DatePart(week, X.ComprovanteDT)), 2))', N' por semana' UNION ALL
 SELECT N'M', N'Format(X.ComprovanteDT, ''yyyy-MM'')', N' por mês' UNION ALL
 SELECT N'A', N'Format(X.ComprovanteDT, ''yyyy'')', N' por ano') G
GO
-- The folder of the workbooks the searches' configured Excel exports fill (AGEDocs.ExpExcel), under
-- the program folder.
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo)
SELECT 4100, 0, N'Planilhas/', N'Pasta das planilhas modelo das exportações para o Excel', 'String', N'Integrações' WHERE NOT EXISTS (SELECT 1 FROM Personal WHERE PersonalNr = 4100 AND PVendaNr = 0)
GO
