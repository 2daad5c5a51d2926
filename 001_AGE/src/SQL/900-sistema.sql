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
