-- Finance registers (issue 18): bank instructions, default accounts, project groups and stoppage
-- reasons, the budget; the masks of the cost centres and of both charts of accounts.

CREATE TABLE GrupoPJ (
    GrupoNr int IDENTITY(1,1) NOT NULL CONSTRAINT PK_GrupoPJ PRIMARY KEY,
    Grupo nvarchar(60) NOT NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO
-- ResponsabilidadeNr: TableList RespParalisacao; Suspenso: the stoppage suspends the project.
CREATE TABLE ParalisacaoPJ (
    ParalisacaoNr int IDENTITY(1,1) NOT NULL CONSTRAINT PK_ParalisacaoPJ PRIMARY KEY,
    Paralisacao nvarchar(60) NOT NULL,
    ResponsabilidadeNr int NOT NULL,
    Suspenso bit NOT NULL CONSTRAINT DF_ParalisacaoPJ_Suspenso DEFAULT (0),
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL
)
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('ParalisacaoPJ', '1', 'Responsabilidade pela paralisação', 'Select Descricao Responsabilidade From TableList Where Nome=''RespParalisacao'' And Codigo=@ResponsabilidadeNr', 'ResponsabilidadeNr')
GO
-- Masks of the codes: cost centres (2000), financial (2002) and managerial (2010) charts of accounts.
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo) VALUES
(2000, 0, '#.##.###', 'Formato do Centro de Custo', 'String', N'Financeiro')
GO

-- Projeto's lookups (Get) and lists (Browse): the project by its code, its group, cost centre and responsible user.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Projeto', '1', 'Projeto pelo código', 'Select P.DSProjeto,P.GrupoNr,G.Grupo,C.CDC,C.DSCDC,P.CDCNr,P.ResponsavelNr,U.Nome Responsavel From Projeto P Left Join GrupoPJ G On G.GrupoNr=P.GrupoNr Left Join CDC C On C.CDCNr=P.CDCNr Left Join Usuarios U On U.UsuarioNr=P.ResponsavelNr Where P.Projeto=@Projeto', 'Projeto'),
('Projeto', '2', 'Lista de projetos', 'Select Projeto,DSProjeto From Projeto Where Projeto Like @Projeto Order By Projeto', 'Projeto'),
('Projeto', '3', 'Responsável', 'Select Nome Responsavel From Usuarios Where UsuarioNr=@ResponsavelNr And Excluido=0', 'ResponsavelNr'),
('Projeto', '4', 'Grupo de projeto', 'Select Grupo From GrupoPJ Where GrupoNr=@GrupoNr', 'GrupoNr'),
('Projeto', '5', 'Lista de grupos', 'Select GrupoNr,Grupo From GrupoPJ Order By Grupo', ''),
('Projeto', '6', 'Centro de custo', 'Select CDCNr,DSCDC From CDC Where CDC=@CDC And Suspenso=0', 'CDC'),
('Projeto', '7', 'Lista de centros de custo', 'Select CDC,DSCDC From CDC Where CDC Like @CDC And Suspenso=0 Order By CDC', 'CDC'),
('Projeto', '8', 'Lista de usuários', 'Select UsuarioNr ResponsavelNr,Nome Responsavel From Usuarios Where Excluido=0 Order By Nome', '')
GO
