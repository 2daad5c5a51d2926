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
