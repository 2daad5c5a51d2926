-- System area: report catalogue, dashboards and the user scopes the rights screen (Acessos) edits.
-- The access tables themselves (Usuarios, Aplicacao, AplUser, PVenda, Personal, Decimais, FormQuery)
-- are in 010-acesso.sql.

-- Reports per screen (Relatorios): the layout file under Relatorios\ (Report), its stored queries
-- (Params: "Consulta;number;number") and the search they belong to on a Gestão screen (Path).
CREATE TABLE Relatorio (
    ReportNr int IDENTITY(1,1) NOT NULL,
    Form nvarchar(60) NOT NULL,
    Descricao nvarchar(100) NULL,
    Report nvarchar(100) NOT NULL,
    Params nvarchar(200) NOT NULL,
    Path nvarchar(60) NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    CONSTRAINT PK_Relatorio PRIMARY KEY CLUSTERED (ReportNr)
)
GO
-- The purchase order's report (PedidoCompra: printed and mailed as PDF).
INSERT INTO Relatorio (Form, Descricao, Report, Params) VALUES ('PedidoCompra', N'Pedido de Compra', 'PedidoCompra.rdlc', 'PedidoCompra;30;31')
GO
-- The reports of the payables and collection desks, offered on their searches to pay/receive and paid/received.
INSERT INTO Relatorio (Form, Descricao, Report, Params, Path) VALUES
('Pagadoria', N'Títulos a pagar', 'Pagadoria.rdlc', 'Pagadoria;R1', '1_A,3_A,13_A,15_A'),
('Pagadoria', N'Títulos pagos', 'Pagadoria.rdlc', 'Pagadoria;R2', '1_P,3_P,13_P,15_P'),
('Cobranca', N'Títulos a receber', 'Cobranca.rdlc', 'Cobranca;R1', '1_1,3_1,13_1,15_1'),
('Cobranca', N'Títulos recebidos', 'Cobranca.rdlc', 'Cobranca;R2', '1_3,3_3,13_3,15_3')
GO
-- Dashboards (Dashboards): the chart file XML\<Dashboard>.xml and its period around today.
CREATE TABLE Dashboard (
    DashboardNr int IDENTITY(1,1) NOT NULL,
    Dashboard nvarchar(60) NOT NULL,
    dPassado int NOT NULL DEFAULT 0,
    dFuturo int NOT NULL DEFAULT 0,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    CONSTRAINT PK_Dashboard PRIMARY KEY CLUSTERED (DashboardNr)
)
GO
-- The masks of codes (Parametros checks existing postings before one of them changes): cost
-- centres, chart of accounts, management accounts and product codes. Seeded when no earlier
-- script did.
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, Comentario, kbtype, Modulo)
SELECT m.Nr, 0, m.Mascara, m.Descricao, N'Grupos de # separados por ponto', 'String', m.Modulo
FROM (SELECT 2000 Nr, '#.##.###' Mascara, N'Máscara do centro de custo' Descricao, N'Financeiro' Modulo
      UNION ALL SELECT 2002, '#.#.#.##.####', N'Máscara do plano de contas', N'Financeiro'
      UNION ALL SELECT 2010, '#.##.###', N'Máscara do plano gerencial', N'Financeiro'
      UNION ALL SELECT 2015, '###.####', N'Máscara do código de produto', N'Cadastros') m
WHERE NOT EXISTS (SELECT 1 FROM Personal p WHERE p.PersonalNr = m.Nr AND p.PVendaNr = 0)
GO

-- Users (Usuarios, old-style): a user is found by number or name (the row fills the screen; the
-- stored password goes to Senhaz) and listed by the number's look-up. Values come in as the
-- screen's literals (:name:).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Usuarios', '1', N'Usuário pelo número', N'Select UsuarioNr,Usuario,Nome,email,Administrador,DashboardNr,Senha Senhaz,PWD From Usuarios Where UsuarioNr=:UsuarioNr: And Excluido=0', 'UsuarioNr'),
('Usuarios', '2', N'Usuário pelo nome', N'Select UsuarioNr,Usuario,Nome,email,Administrador,DashboardNr,Senha Senhaz,PWD From Usuarios Where Usuario=:Usuario: And Excluido=0', 'Usuario'),
('Usuarios', '3', N'Lista de usuários', N'Select UsuarioNr,Usuario,Nome From Usuarios Where Excluido=0 Order By Usuario', '')
GO

-- The database update (UPDDB): number of the last structure script run (-2000) and the rows sent
-- per batch when the queries, lists and menus are refreshed (1).
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo) VALUES
(-2000, 0, '00000', N'Número do último script de estrutura executado', 'String', N'Sistema'),
(1, 0, '100', N'Registros por lote na atualização do banco de dados', 'Int32', N'Sistema')
GO

-- The scopes a user reaches beyond the screens (Acessos): cost centres, projects and stock
-- locations (the companies are UsuarioPVenda, in 010-acesso.sql).
CREATE TABLE UsuarioCDC (UsuarioNr int NOT NULL, CDCNr int NOT NULL, CONSTRAINT PK_UsuarioCDC PRIMARY KEY (UsuarioNr, CDCNr))
GO
CREATE TABLE UsuarioProjeto (UsuarioNr int NOT NULL, ProjetoNr int NOT NULL, CONSTRAINT PK_UsuarioProjeto PRIMARY KEY (UsuarioNr, ProjetoNr))
GO
CREATE TABLE UsuarioEstLocal (UsuarioNr int NOT NULL, LocalNr int NOT NULL, CONSTRAINT PK_UsuarioEstLocal PRIMARY KEY (UsuarioNr, LocalNr))
GO
-- Rights (Acessos): the screens and buttons of the application as a tree by Codigo (module,
-- screen, button), the user found by number and the list of users.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Acessos', '1', N'Telas e botões da aplicação', N'Select Case When Form Is Null Then Modulo When Button Is Null Then Rotina Else Button End Modulo,Cast(0 As BIT) Le,Cast(0 As BIT) Inclui,Cast(0 As BIT) Exclui,APLNr AplNr,Codigo,Form,Button From Aplicacao Where APL=@APL Order By Codigo', ''),
('Acessos', '2', N'Usuário pelo número', N'Select UsuarioNr,Usuario,Nome From Usuarios Where UsuarioNr=@UsuarioNr And Excluido=0', 'UsuarioNr'),
('Acessos', '3', N'Lista de usuários', N'Select UsuarioNr,Usuario,Nome From Usuarios Where Excluido=0 Order By Usuario', '')
GO

-- Companies (Empresa): the company by number, the list of companies, the company that already
-- has a CNPJ and IE, and the address of a CEP (commercial and delivery).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Empresa', '1', N'Empresa pelo número', N'Select PVendaNr,PVenda,NomeCurto,CNPJCPF,IERG,IM,ZFMALC,Contribuinte,Email,PWDEmail,SMTP,PortaSMTP,SMTPAutent,SMTPTLS,EmailDFe,PWDEmailDFe,SMTPDFe,PortaSMTPDFe,SMTPAutentDFe,SMTPTLSDfe,NFeTCertificado,NFeCertificado,NFePIN,Logotipo,CertDigital,CodLogc,Numeroc,Complementoc,CodLoge,Numeroe,Complementoe From PVenda Where PVendaNr=@PVendaNr', 'PVendaNr'),
('Empresa', '2', N'Lista de empresas', N'Select PVendaNr,NomeCurto,PVenda From PVenda Order By NomeCurto', ''),
('Empresa', '3', N'Empresa do CNPJ e IE', N'Select PVendaNr From PVenda Where Concat(CNPJCPF,IERG)=Concat(@CNPJCPF,@IERG)', 'CNPJCPF,IERG'),
('Empresa', '4', N'Endereço comercial do CEP', N'Select E.CodLog CodLogc,E.Logradouro Logradouroc,E.Endereco Enderecoc,E.Bairro Bairroc,M.MunicipioNr MunicipioNrc,M.Municipio Municipioc,M.UF UFc,M.Pais Paisc From Endereco E Inner Join Municipio M On M.MunicipioNr=E.MunicipioNr Where E.CEP=@CEPc', 'CEPc'),
('Empresa', '5', N'Endereço de entrega do CEP', N'Select E.CodLog CodLoge,E.Logradouro Logradouroe,E.Endereco Enderecoe,E.Bairro Bairroe,M.MunicipioNr MunicipioNre,M.Municipio Municipioe,M.UF UFe,M.Pais Paise From Endereco E Inner Join Municipio M On M.MunicipioNr=E.MunicipioNr Where E.CEP=@CEPe', 'CEPe')
GO

-- Dashboards (Dashboard): the chart file XML\Painel.xml counts the users registered per day of
-- the dashboard's period.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Dashboard', '1', N'Usuários cadastrados por dia', N'Select Format(Cast(Cadastrado As Date),''dd/MM'') Dia,Count(*) Qtde From Usuarios Where Cast(Cadastrado As Date) Between @de And @ate Group By Cast(Cadastrado As Date) Order By Cast(Cadastrado As Date)', 'de,ate')
GO

-- Buttons another script adds without their place in the rights tree go under their screen.
UPDATE Aplicacao SET Codigo = Concat((Select f.Codigo From (Select APL, Form, Button, Codigo From Aplicacao) f Where f.APL = Aplicacao.APL And f.Form = Aplicacao.Form And f.Button Is Null), APLNr, '.')
WHERE Codigo Is Null And Button Is Not Null
GO

-- The production orders' report of GestaoProducao's order searches (R_Ordens in 500-producao.sql).
INSERT INTO Relatorio (Form, Descricao, Report, Params, Path)
SELECT 'GestaoProducao', N'Ordens de produção', 'GestaoProducao.rdlc', 'GestaoProducao;R_Ordens', Numero FROM FormQuery WHERE Consulta='GestaoProducao' AND Numero LIKE 'Ordens%'
GO

-- The documents' report of GestaoNF's searches: each search's own query (Params "GestaoNF;number").
INSERT INTO Relatorio (Form, Descricao, Report, Params, Path)
SELECT 'GestaoNF', N'Documentos fiscais', 'GestaoNF.rdlc', Concat('GestaoNF;', Numero), Numero FROM FormQuery WHERE Consulta='GestaoNF' AND Modelo='NF'
GO
-- The orders' report of GestaoVendas' order searches and the balances' report of GestaoEstoque's
-- balance searches: each search's own query.
INSERT INTO Relatorio (Form, Descricao, Report, Params, Path)
SELECT 'GestaoVendas', N'Pedidos de venda', 'GestaoVendas.rdlc', Concat('GestaoVendas;', Numero), Numero FROM FormQuery WHERE Consulta='GestaoVendas' AND Modelo='PD'
UNION ALL SELECT 'GestaoEstoque', N'Saldos de estoque', 'GestaoEstoque.rdlc', Concat('GestaoEstoque;', Numero), Numero FROM FormQuery WHERE Consulta='GestaoEstoque' AND Modelo='E_Saldo'
GO

-- The return's report of Devolucao (R_Devolucao, R_Itens in 200-vendas.sql).
INSERT INTO Relatorio (Form, Descricao, Report, Params) VALUES ('Devolucao', N'Devolução', 'Devolucao.rdlc', 'Devolucao;R_Devolucao;R_Itens')
GO
-- The supply contract's report (ContratoVenda's report button; R_Contrato/R_Itens in 210-logistica.sql).
INSERT INTO Relatorio (Form, Descricao, Report, Params) VALUES ('ContratoVenda', N'Contrato de fornecimento', 'ContratoVenda.rdlc', 'ContratoVenda;R_Contrato;R_Itens')
GO
-- The load's report (Romaneios' report button; R_Romaneio/R_Pedidos in 210-logistica.sql).
INSERT INTO Relatorio (Form, Descricao, Report, Params) VALUES ('Romaneios', N'Romaneio de carga', 'Romaneio.rdlc', 'Romaneio;R_Romaneio;R_Pedidos')
GO
