-- Access, menu and start-up data: users, applications and rights, menu (Modelo), first company, parameters.
CREATE TABLE Usuarios (
  UsuarioNr INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Usuario NVARCHAR(30) NOT NULL,
  Nome NVARCHAR(60) NULL,
  Senha NVARCHAR(200) NULL,
  PWD NVARCHAR(200) NULL,
  email NVARCHAR(100) NULL,
  Administrador INT NOT NULL DEFAULT 0,
  Excluido INT NOT NULL DEFAULT 0,
  Ativo INT NOT NULL DEFAULT 0,
  Device NVARCHAR(100) NULL,
  DashboardNr INT NULL,
  UserCad INT NULL, Cadastrado DATETIME NULL, UserAlt INT NULL, Atualizado DATETIME NULL
)
GO
CREATE TABLE Modelo (Menu NVARCHAR(MAX) NULL)
GO
CREATE TABLE Aplicacao (
  APLNr INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codigo NVARCHAR(30) NULL,
  APL NVARCHAR(10) NOT NULL,
  Modulo NVARCHAR(60) NULL,
  Rotina NVARCHAR(60) NULL,
  SubRotina NVARCHAR(60) NULL,
  SubRotinaX NVARCHAR(60) NULL,
  Menu NVARCHAR(60) NULL,
  Form NVARCHAR(60) NULL,
  NodeIndex INT NULL,
  Button NVARCHAR(60) NULL,
  Forecolor NVARCHAR(20) NULL
)
GO
CREATE TABLE AplUser (
  UserNr INT NOT NULL,
  APLNr INT NOT NULL,
  Le INT NOT NULL DEFAULT 0,
  Inclui INT NOT NULL DEFAULT 0,
  Exclui INT NOT NULL DEFAULT 0,
  Acessa INT NOT NULL DEFAULT 0,
  PRIMARY KEY (UserNr, APLNr)
)
GO
CREATE TABLE PVenda (
  PVendaNr INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  PVenda NVARCHAR(100) NULL,
  NomeCurto NVARCHAR(30) NULL,
  CNPJCPF NVARCHAR(20) NULL,
  IERG NVARCHAR(20) NULL,
  Logotipo VARBINARY(MAX) NULL
)
GO
CREATE TABLE UsuarioPVenda (UsuarioNr INT NOT NULL, PVendaNr INT NOT NULL, UserCad INT NULL, Cadastrado DATETIME NULL, PRIMARY KEY (UsuarioNr, PVendaNr))
GO
CREATE TABLE Personal (
  PersonalNr INT NOT NULL,
  PVendaNr INT NOT NULL DEFAULT 0,
  Personalizacao NVARCHAR(MAX) NULL,
  Descricao NVARCHAR(200) NULL,
  Comentario NVARCHAR(MAX) NULL,
  kbtype NVARCHAR(30) NULL,
  Modulo NVARCHAR(60) NULL,
  PRIMARY KEY (PersonalNr, PVendaNr)
)
GO
CREATE TABLE Decimais (
  STotal INT NOT NULL, SUnitario INT NOT NULL, ETotal INT NOT NULL, EUnitario INT NOT NULL,
  Desconto INT NOT NULL, Comissao INT NOT NULL, Frete INT NOT NULL, Tributo INT NOT NULL,
  Qtde INT NOT NULL, Peso INT NOT NULL
)
GO
CREATE TABLE FormQuery (
  Consulta NVARCHAR(60) NOT NULL,
  Numero NVARCHAR(20) NOT NULL,
  Descricao NVARCHAR(200) NULL,
  Query NVARCHAR(MAX) NULL,
  Componentes NVARCHAR(MAX) NOT NULL DEFAULT '',
  JSONParam NVARCHAR(MAX) NULL,
  Modelo NVARCHAR(MAX) NULL,
  PRIMARY KEY (Consulta, Numero)
)
GO
INSERT INTO Usuarios (Usuario, Nome, Senha, Administrador) VALUES ('admin', 'Administrador', 'Btla7Tq01CmORka5RChexA==', 1)
GO
INSERT INTO PVenda (PVenda, NomeCurto) VALUES ('Empresa Modelo Ltda', 'Empresa')
GO
INSERT INTO UsuarioPVenda (UsuarioNr, PVendaNr) VALUES (1, 1)
GO
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao) VALUES (-1000, 0, '2024-01-01', 'Data da última atualização das consultas'), (1500, 0, '1', 'Empresa padrão')
GO
INSERT INTO Decimais (STotal, SUnitario, ETotal, EUnitario, Desconto, Comissao, Frete, Tributo, Qtde, Peso) VALUES (2, 4, 2, 4, 2, 2, 2, 2, 3, 3)
GO
INSERT INTO Modelo (Menu) VALUES (N'<Menu><mn9 type="fragbutton" Name="mn9" Text="Sistema" OnClick="ShowMenu" TipLabel="Sistema" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnUsuarios" Text="Usuários" form="Usuarios" /><Menu Name="mnAcessos" Text="Acessos" form="Acessos" /><Menu Name="mnUsersOn" Text="Usuários Conectados" form="UsersOn" /><Menu Name="mnTrocaSenha" Text="Trocar Senha" form="TrocaSenha" /><Menu Name="mnEmpresa" Text="Empresas" form="Empresa" /><Menu Name="mnParametros" Text="Parâmetros" form="Parametros" /><Menu Name="mnDecimais" Text="Casas Decimais" form="Decimais" /><Menu Name="mnDashboard" Text="Painel" form="Dashboard" /><Menu Name="mnDashboards" Text="Painéis" form="Dashboards" /><Menu Name="mnRelatorios" Text="Relatórios" form="Relatorios" /><Menu Name="mnUPDDB" Text="Atualizar Banco de Dados" form="UPDDB" /><Menu Name="mnImportDB" Text="Importar Banco de Dados" form="ImportDB" /><Menu Name="mnSobre" Text="Licença e Atualização" form="Sobre" /><Menu Name="UpdateAGE" Text="Atualizar AGE" form="me" /></mn9><sep8 type="label" Name="sep8" Dock="Top" Size="170, 4" /><mn8 type="fragbutton" Name="mn8" Text="Integrações" OnClick="ShowMenu" TipLabel="Integrações" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnIntMercos" Text="Integração Mercos" form="IntMercos" /><Menu Name="mnIntAPI" Text="Configuração de APIs" form="IntAPI" /><Menu Name="mnIntegracoes" Text="Exportações e Importações" form="Integracoes" /></mn8><sep7 type="label" Name="sep7" Dock="Top" Size="170, 4" /><mn7 type="fragbutton" Name="mn7" Text="Fiscal" OnClick="ShowMenu" TipLabel="Fiscal" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnFATVendas" Text="Faturamento / NF-e" form="FATVendas" /><Menu Name="mnGestaoNF" Text="Gestão de NF-e" form="GestaoNF" /><Menu Name="mnInutilizaSeqNFe" Text="Inutilizar Numeração" form="InutilizaSeqNFe" /><Menu Name="mnConsultaDFe" Text="NF-e de Interesse" form="ConsultaDFe" /><Menu Name="mnMDFe" Text="MDF-e" form="MDFe" /><Menu Name="mnGestaoMDFe" Text="Gestão de MDF-e" form="GestaoMDFe" /><Menu Name="mnSEFAZEventos" Text="Eventos SEFAZ" form="SEFAZEventos" /><Menu Name="mnSEFAZRetornos" Text="Retornos SEFAZ" form="SEFAZRetornos" /><Menu Name="mnConfigDFe" Text="Configuração DF-e" form="ConfigDFe" /><Menu Name="mnCadContadores" Text="Contadores" form="CadContadores" /><Menu Name="mnCFOP" Text="CFOP" form="CFOP" /><Menu Name="mnNCM" Text="NCM" form="NCM" /><Menu Name="mnUFICMS" Text="ICMS Interestadual" form="UFICMS" /><Menu Name="mnIncentivos" Text="Incentivos de ICMS" form="Incentivos" /><Menu Name="mnAjusteTributacao" Text="Ajustes de Tributação" form="AjusteTributacao" /><Menu Name="mnMSGFiscal" Text="Mensagens Fiscais" form="MSGFiscal" /><Menu Name="mnUNFiscal" Text="Unidades" form="UNFiscal" /><Menu Name="mnUsos" Text="Usos de CFOP" form="Usos" /><Menu Name="mnIndPres" Text="Indicador de Presença" form="IndPres" /><Menu Name="mnOperacaoEventos" Text="Eventos de Operação" form="OperacaoEventos" /></mn7><sep6 type="label" Name="sep6" Dock="Top" Size="170, 4" /><mn6 type="fragbutton" Name="mn6" Text="Financeiro" OnClick="ShowMenu" TipLabel="Financeiro" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnReceber" Text="Contas a Receber" form="Receber" /><Menu Name="mnPagar" Text="Contas a Pagar" form="Pagar" /><Menu Name="mnCobranca" Text="Cobrança" form="Cobranca" /><Menu Name="mnPagadoria" Text="Pagadoria" form="Pagadoria" /><Menu Name="mnConciliacao" Text="Conciliação Bancária" form="Conciliacao" /><Menu Name="mnCNABRetorno" Text="Retorno CNAB" form="CNABRetorno" /><Menu Name="mnBancoLanc" Text="Lançamentos Bancários" form="BancoLanc" /><Menu Name="mnFechBancario" Text="Fechamento Bancário" form="FechBancario" /><Menu Name="mnBanco" Text="Contas Bancárias" form="Banco" /><Menu Name="mnBancoInstrucao" Text="Instruções Bancárias" form="BancoInstrucao" /><Menu Name="mnPContas" Text="Plano de Contas" form="PContas" /><Menu Name="mnPContasG" Text="Plano Gerencial" form="PContasG" /><Menu Name="mnContasPadrao" Text="Contas Padrão" form="ContasPadrao" /><Menu Name="mnCentroCusto" Text="Centros de Custo" form="CentroCusto" /><Menu Name="mnProjeto" Text="Projetos" form="Projeto" /><Menu Name="mnGrupoPJ" Text="Grupos de Projeto" form="GrupoPJ" /><Menu Name="mnParalisacaoPJ" Text="Paralisações de Projeto" form="ParalisacaoPJ" /><Menu Name="mnFormaPagto" Text="Formas de Pagamento" form="FormaPagto" /><Menu Name="mnPlanoPagto" Text="Planos de Pagamento" form="PlanoPagto" /><Menu Name="mnFeriados" Text="Feriados" form="Feriados" /><Menu Name="mnGestaoFinanceira" Text="Gestão Financeira" form="GestaoFinanceira" /><Menu Name="mnBudget" Text="Orçamento Anual" form="Budget" /></mn6><sep5 type="label" Name="sep5" Dock="Top" Size="170, 4" /><mn5 type="fragbutton" Name="mn5" Text="Produção" OnClick="ShowMenu" TipLabel="Produção" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnOrdemProducao" Text="Ordem de Produção" form="OrdemProducao" /><Menu Name="mnOPApontamento" Text="Apontamento de Produção" form="OPApontamento" /><Menu Name="mnAPTParada" Text="Apontamento de Paradas" form="APTParada" /><Menu Name="mnMotParada" Text="Motivos de Parada" form="MotParada" /><Menu Name="mnMotRefugo" Text="Motivos de Refugo" form="MotRefugo" /><Menu Name="mnRecursoProd" Text="Recursos de Produção" form="RecursoProd" /><Menu Name="mnProdutoEstru" Text="Estrutura de Produto" form="ProdutoEstru" /><Menu Name="mnEspQualidade" Text="Especificações de Qualidade" form="EspQualidade" /><Menu Name="mnGestaoProducao" Text="Gestão da Produção" form="GestaoProducao" /></mn5><sep4 type="label" Name="sep4" Dock="Top" Size="170, 4" /><mn4 type="fragbutton" Name="mn4" Text="Estoque" OnClick="ShowMenu" TipLabel="Estoque" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnMVEstoque" Text="Movimento de Estoque" form="MVEstoque" /><Menu Name="mnTransfEstoque" Text="Transferência de Estoque" form="TransfEstoque" /><Menu Name="mnInventario" Text="Inventário" form="Inventario" /><Menu Name="mnReqMaterial" Text="Requisição de Material" form="ReqMaterial" /><Menu Name="mnMontagem" Text="Montagem" form="Montagem" /><Menu Name="mnDesmontagem" Text="Desmontagem" form="Desmontagem" /><Menu Name="mnGestaoEstoque" Text="Gestão de Estoque" form="GestaoEstoque" /><Menu Name="mnEstoqueLocal" Text="Locais de Estoque" form="EstoqueLocal" /><Menu Name="mnEtiquetas" Text="Etiquetas" form="Etiquetas" /><Menu Name="mnPrintETQ" Text="Impressão de Etiquetas" form="PrintETQ" /></mn4><sep3 type="label" Name="sep3" Dock="Top" Size="170, 4" /><mn3 type="fragbutton" Name="mn3" Text="Compras" OnClick="ShowMenu" TipLabel="Compras" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnReqCompra" Text="Requisição de Compra" form="ReqCompra" /><Menu Name="mnCotacaoCompra" Text="Cotação de Compra" form="CotacaoCompra" /><Menu Name="mnPedidoCompra" Text="Pedido de Compra" form="PedidoCompra" /><Menu Name="mnFATCompras" Text="Faturamento de Compras" form="FATCompras" /><Menu Name="mnGestaoCompras" Text="Gestão de Compras" form="GestaoCompras" /><Menu Name="mnInspecaoEnt" Text="Inspeção de Entrada" form="InspecaoEnt" /></mn3><sep2 type="label" Name="sep2" Dock="Top" Size="170, 4" /><mn2 type="fragbutton" Name="mn2" Text="Vendas" OnClick="ShowMenu" TipLabel="Vendas" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnPedidoVenda" Text="Pedido de Venda" form="PedidoVenda" /><Menu Name="mnGestaoVendas" Text="Gestão de Vendas" form="GestaoVendas" /><Menu Name="mnContratoVenda" Text="Contratos de Fornecimento" form="ContratoVenda" /><Menu Name="mnPlanEntrega" Text="Plano de Entrega" form="PlanEntrega" /><Menu Name="mnPVLote" Text="Pedido x Lotes" form="PVLote" /><Menu Name="mnReservaEstoque" Text="Reserva de Estoque" form="ReservaEstoque" /><Menu Name="mnRomaneios" Text="Romaneios" form="Romaneios" /><Menu Name="mnRomaneioColetor" Text="Coletor de Romaneio" form="RomaneioColetor" /><Menu Name="mnEmbarque" Text="Embarque" form="Embarque" /><Menu Name="mnDevolucao" Text="Devolução" form="Devolucao" /><Menu Name="mnTabelaPreco" Text="Tabelas de Preço" form="TabelaPreco" /><Menu Name="mnMarkup" Text="Markup" form="Markup" /><Menu Name="mnApuraComissao" Text="Apuração de Comissões" form="ApuraComissao" /></mn2><sep1 type="label" Name="sep1" Dock="Top" Size="170, 4" /><mn1 type="fragbutton" Name="mn1" Text="Cadastros" OnClick="ShowMenu" TipLabel="Cadastros" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnProduto" Text="Produtos" form="Produto" /><Menu Name="mnProdColaborador" Text="Códigos de Parceiros" form="ProdColaborador" /><Menu Name="mnFamilia" Text="Famílias" form="Familia" /><Menu Name="mnLinha" Text="Linhas" form="Linha" /><Menu Name="mnPrefixo" Text="Prefixos" form="Prefixo" /><Menu Name="mnColaborador" Text="Colaboradores" form="Colaborador" /><Menu Name="mnGrupo" Text="Grupos" form="Grupo" /><Menu Name="mnSegmento" Text="Segmentos" form="Segmento" /><Menu Name="mnSetorComercial" Text="Setores Comerciais" form="SetorComercial" /><Menu Name="mnRedeEmpresas" Text="Redes de Empresas" form="RedeEmpresas" /><Menu Name="mnEndereco" Text="Endereços" form="Endereco" /><Menu Name="mnMunicipios" Text="Municípios" form="Municipios" /><Menu Name="mnUFS" Text="Estados" form="UFS" /><Menu Name="mnVeiculo" Text="Veículos" form="Veiculo" /><Menu Name="mnq" Text="Rotas" form="q" /></mn1></Menu>')
GO
INSERT INTO Aplicacao (APL, Modulo, Rotina, Form, Button) VALUES
('AGE', N'Cadastros', N'Produtos', N'Produto', NULL),
('AGE', N'Cadastros', N'Códigos de Parceiros', N'ProdColaborador', NULL),
('AGE', N'Cadastros', N'Famílias', N'Familia', NULL),
('AGE', N'Cadastros', N'Linhas', N'Linha', NULL),
('AGE', N'Cadastros', N'Prefixos', N'Prefixo', NULL),
('AGE', N'Cadastros', N'Colaboradores', N'Colaborador', NULL),
('AGE', N'Cadastros', N'Grupos', N'Grupo', NULL),
('AGE', N'Cadastros', N'Segmentos', N'Segmento', NULL),
('AGE', N'Cadastros', N'Setores Comerciais', N'SetorComercial', NULL),
('AGE', N'Cadastros', N'Redes de Empresas', N'RedeEmpresas', NULL),
('AGE', N'Cadastros', N'Endereços', N'Endereco', NULL),
('AGE', N'Cadastros', N'Municípios', N'Municipios', NULL),
('AGE', N'Cadastros', N'Estados', N'UFS', NULL),
('AGE', N'Cadastros', N'Veículos', N'Veiculo', NULL),
('AGE', N'Cadastros', N'Rotas', N'Rota', NULL),
('AGE', N'Vendas', N'Pedido de Venda', N'PedidoVenda', NULL),
('AGE', N'Vendas', N'Pedido de Venda', N'PedidoVenda', N'cmdRetorno'),
('AGE', N'Vendas', N'Pedido de Venda', N'PedidoVenda', N'cmdSaldo'),
('AGE', N'Vendas', N'Gestão de Vendas', N'GestaoVendas', NULL),
('AGE', N'Vendas', N'Contratos de Fornecimento', N'ContratoVenda', NULL),
('AGE', N'Vendas', N'Plano de Entrega', N'PlanEntrega', NULL),
('AGE', N'Vendas', N'Pedido x Lotes', N'PVLote', NULL),
('AGE', N'Vendas', N'Reserva de Estoque', N'ReservaEstoque', NULL),
('AGE', N'Vendas', N'Romaneios', N'Romaneios', NULL),
('AGE', N'Vendas', N'Romaneios', N'Romaneios', N'LiberaCarga'),
('AGE', N'Vendas', N'Romaneios', N'Romaneios', N'ReabreCarga'),
('AGE', N'Vendas', N'Coletor de Romaneio', N'RomaneioColetor', NULL),
('AGE', N'Vendas', N'Embarque', N'Embarque', NULL),
('AGE', N'Vendas', N'Devolução', N'Devolucao', NULL),
('AGE', N'Vendas', N'Tabelas de Preço', N'TabelaPreco', NULL),
('AGE', N'Vendas', N'Markup', N'Markup', NULL),
('AGE', N'Vendas', N'Apuração de Comissões', N'ApuraComissao', NULL),
('AGE', N'Compras', N'Requisição de Compra', N'ReqCompra', NULL),
('AGE', N'Compras', N'Cotação de Compra', N'CotacaoCompra', NULL),
('AGE', N'Compras', N'Pedido de Compra', N'PedidoCompra', NULL),
('AGE', N'Compras', N'Pedido de Compra', N'PedidoCompra', N'cmdSaldo'),
('AGE', N'Compras', N'Faturamento de Compras', N'FATCompras', NULL),
('AGE', N'Compras', N'Gestão de Compras', N'GestaoCompras', NULL),
('AGE', N'Compras', N'Inspeção de Entrada', N'InspecaoEnt', NULL),
('AGE', N'Estoque', N'Movimento de Estoque', N'MVEstoque', NULL),
('AGE', N'Estoque', N'Transferência de Estoque', N'TransfEstoque', NULL),
('AGE', N'Estoque', N'Inventário', N'Inventario', NULL),
('AGE', N'Estoque', N'Requisição de Material', N'ReqMaterial', NULL),
('AGE', N'Estoque', N'Montagem', N'Montagem', NULL),
('AGE', N'Estoque', N'Desmontagem', N'Desmontagem', NULL),
('AGE', N'Estoque', N'Gestão de Estoque', N'GestaoEstoque', NULL),
('AGE', N'Estoque', N'Locais de Estoque', N'EstoqueLocal', NULL),
('AGE', N'Estoque', N'Etiquetas', N'Etiquetas', NULL),
('AGE', N'Estoque', N'Impressão de Etiquetas', N'PrintETQ', NULL),
('AGE', N'Produção', N'Ordem de Produção', N'OrdemProducao', NULL),
('AGE', N'Produção', N'Apontamento de Produção', N'OPApontamento', NULL),
('AGE', N'Produção', N'Apontamento de Paradas', N'APTParada', NULL),
('AGE', N'Produção', N'Motivos de Parada', N'MotParada', NULL),
('AGE', N'Produção', N'Motivos de Refugo', N'MotRefugo', NULL),
('AGE', N'Produção', N'Recursos de Produção', N'RecursoProd', NULL),
('AGE', N'Produção', N'Estrutura de Produto', N'ProdutoEstru', NULL),
('AGE', N'Produção', N'Especificações de Qualidade', N'EspQualidade', NULL),
('AGE', N'Produção', N'Gestão da Produção', N'GestaoProducao', NULL),
('AGE', N'Financeiro', N'Contas a Receber', N'Receber', NULL),
('AGE', N'Financeiro', N'Contas a Pagar', N'Pagar', NULL),
('AGE', N'Financeiro', N'Cobrança', N'Cobranca', NULL),
('AGE', N'Financeiro', N'Pagadoria', N'Pagadoria', NULL),
('AGE', N'Financeiro', N'Conciliação Bancária', N'Conciliacao', NULL),
('AGE', N'Financeiro', N'Retorno CNAB', N'CNABRetorno', NULL),
('AGE', N'Financeiro', N'Lançamentos Bancários', N'BancoLanc', NULL),
('AGE', N'Financeiro', N'Fechamento Bancário', N'FechBancario', NULL),
('AGE', N'Financeiro', N'Contas Bancárias', N'Banco', NULL),
('AGE', N'Financeiro', N'Instruções Bancárias', N'BancoInstrucao', NULL),
('AGE', N'Financeiro', N'Plano de Contas', N'PContas', NULL),
('AGE', N'Financeiro', N'Plano Gerencial', N'PContasG', NULL),
('AGE', N'Financeiro', N'Contas Padrão', N'ContasPadrao', NULL),
('AGE', N'Financeiro', N'Centros de Custo', N'CentroCusto', NULL),
('AGE', N'Financeiro', N'Projetos', N'Projeto', NULL),
('AGE', N'Financeiro', N'Grupos de Projeto', N'GrupoPJ', NULL),
('AGE', N'Financeiro', N'Paralisações de Projeto', N'ParalisacaoPJ', NULL),
('AGE', N'Financeiro', N'Formas de Pagamento', N'FormaPagto', NULL),
('AGE', N'Financeiro', N'Planos de Pagamento', N'PlanoPagto', NULL),
('AGE', N'Financeiro', N'Feriados', N'Feriados', NULL),
('AGE', N'Financeiro', N'Gestão Financeira', N'GestaoFinanceira', NULL),
('AGE', N'Financeiro', N'Orçamento Anual', N'Budget', NULL),
('AGE', N'Fiscal', N'Faturamento / NF-e', N'FATVendas', NULL),
('AGE', N'Fiscal', N'Gestão de NF-e', N'GestaoNF', NULL),
('AGE', N'Fiscal', N'Inutilizar Numeração', N'InutilizaSeqNFe', NULL),
('AGE', N'Fiscal', N'NF-e de Interesse', N'ConsultaDFe', NULL),
('AGE', N'Fiscal', N'MDF-e', N'MDFe', NULL),
('AGE', N'Fiscal', N'Gestão de MDF-e', N'GestaoMDFe', NULL),
('AGE', N'Fiscal', N'Eventos SEFAZ', N'SEFAZEventos', NULL),
('AGE', N'Fiscal', N'Retornos SEFAZ', N'SEFAZRetornos', NULL),
('AGE', N'Fiscal', N'Configuração DF-e', N'ConfigDFe', NULL),
('AGE', N'Fiscal', N'Contadores', N'CadContadores', NULL),
('AGE', N'Fiscal', N'CFOP', N'CFOP', NULL),
('AGE', N'Fiscal', N'NCM', N'NCM', NULL),
('AGE', N'Fiscal', N'ICMS Interestadual', N'UFICMS', NULL),
('AGE', N'Fiscal', N'Incentivos de ICMS', N'Incentivos', NULL),
('AGE', N'Fiscal', N'Ajustes de Tributação', N'AjusteTributacao', NULL),
('AGE', N'Fiscal', N'Mensagens Fiscais', N'MSGFiscal', NULL),
('AGE', N'Fiscal', N'Unidades', N'UNFiscal', NULL),
('AGE', N'Fiscal', N'Usos de CFOP', N'Usos', NULL),
('AGE', N'Fiscal', N'Indicador de Presença', N'IndPres', NULL),
('AGE', N'Fiscal', N'Eventos de Operação', N'OperacaoEventos', NULL),
('AGE', N'Integrações', N'Integração Mercos', N'IntMercos', NULL),
('AGE', N'Integrações', N'Configuração de APIs', N'IntAPI', NULL),
('AGE', N'Integrações', N'Exportações e Importações', N'Integracoes', NULL),
('AGE', N'Sistema', N'Usuários', N'Usuarios', NULL),
('AGE', N'Sistema', N'Acessos', N'Acessos', NULL),
('AGE', N'Sistema', N'Usuários Conectados', N'UsersOn', NULL),
('AGE', N'Sistema', N'Trocar Senha', N'TrocaSenha', NULL),
('AGE', N'Sistema', N'Empresas', N'Empresa', NULL),
('AGE', N'Sistema', N'Parâmetros', N'Parametros', NULL),
('AGE', N'Sistema', N'Casas Decimais', N'Decimais', NULL),
('AGE', N'Sistema', N'Painel', N'Dashboard', NULL),
('AGE', N'Sistema', N'Painéis', N'Dashboards', NULL),
('AGE', N'Sistema', N'Relatórios', N'Relatorios', NULL),
('AGE', N'Sistema', N'Atualizar Banco de Dados', N'UPDDB', NULL),
('AGE', N'Sistema', N'Importar Banco de Dados', N'ImportDB', NULL),
('AGE', N'Sistema', N'Licença e Atualização', N'Sobre', NULL)
GO
INSERT INTO AplUser (UserNr, APLNr, Le, Inclui, Exclui, Acessa) SELECT 1, APLNr, 1, 1, 1, 1 FROM Aplicacao
GO
