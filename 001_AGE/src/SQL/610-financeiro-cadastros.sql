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
(2000, 0, '#.##.###', 'Formato do Centro de Custo', 'String', N'Financeiro'),
(2002, 0, '#.##.###', 'Formato do Plano de Contas', 'String', N'Financeiro'),
(2010, 0, '#.##.##', 'Formato do Plano de Contas Gerencial', 'String', N'Financeiro')
GO

-- Boleto instruction codes of each bank (BancoConta.Instrucao1/2 name one of its bank's).
CREATE TABLE BancoInstrucao (
    BancoNr int NOT NULL,
    InstrucaoNr nvarchar(5) NOT NULL,
    Instrucao nvarchar(100) NOT NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    CONSTRAINT PK_BancoInstrucao PRIMARY KEY (BancoNr, InstrucaoNr)
)
GO
-- Banco (old style): the bank and its account by number (get) and their lists (browse); the checks
-- before deleting an account or a bank (pairs of query and message, :parg: = the key).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Banco', '1', 'Banco pelo número', 'Select Banco From Banco Where BancoNr=@BancoNr', 'BancoNr'),
('Banco', '2', 'Lista de bancos', 'Select BancoNr,Banco From Banco Order By BancoNr', ''),
('Banco', '3', 'Conta bancária', 'Select BancoContaNr,ContaDV ContaDAC,AgenciaNr,AgenciaDV AgenciaDAC,Cedente,CNPJCedente,CodigoCedente,Convenio,Carteira,Modalidade,NossoNumA,Instrucao1,Instrucao2,DiasProtesto,PrazoJurosMulta,JuroDia,Multa,Remessa,Mensagem From BancoConta Where BancoNr=@BancoNr And ContaBancaria=@ContaBancaria', 'BancoNr,ContaBancaria'),
('Banco', '4', 'Contas do banco', 'Select ContaBancaria,AgenciaNr,Cedente From BancoConta Where BancoNr=:BancoNr: Order By ContaBancaria', 'BancoNr'),
('Banco', '5', 'Instruções do banco', 'Select InstrucaoNr Instrucao1,Instrucao From BancoInstrucao Where BancoNr=:BancoNr: Order By InstrucaoNr', 'BancoNr'),
('Banco', '6', 'Instruções do banco', 'Select InstrucaoNr Instrucao2,Instrucao From BancoInstrucao Where BancoNr=:BancoNr: Order By InstrucaoNr', 'BancoNr'),
('BancoInstrucao', '1', 'Banco da instrução', 'Select Banco From Banco Where BancoNr=@BancoNr', 'BancoNr'),
('BancoConta', 'DeleteConta', 'Conta bancária em uso', 'Select Top 1 ReceberNr From RCTitulos Where BancoContaNr=:parg:;Conta usada no título a receber nº :ReceberNr:.;Select Top 1 PagarNr From PGTitulos Where BancoContaNr=:parg:;Conta usada no título a pagar nº :PagarNr:.;Select Top 1 OPBancariaNr From BancoMV Where BancoContaNr=:parg:;Conta com o lançamento bancário nº :OPBancariaNr:.', ''),
('BancoConta', 'DeleteBanco', 'Banco em uso', 'Select Top 1 ContaBancaria From BancoConta Where BancoNr=:parg:;Banco com a conta :ContaBancaria:.;Select Top 1 InstrucaoNr From BancoInstrucao Where BancoNr=:parg:;Banco com a instrução :InstrucaoNr:.', '')
GO

-- Default accounts (PlanoConta) of receivables (MovimentoNr 1) and payables (2): the transaction,
-- interest and fine, discount and fee accounts.
CREATE TABLE ContasPadrao (
    MovimentoNr int NOT NULL,
    CTTransacaoNr int NULL,
    CTJuroMultaNr int NULL,
    CTDescontoNr int NULL,
    CTTaxaNr int NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    CONSTRAINT PK_ContasPadrao PRIMARY KEY (MovimentoNr)
)
GO
-- ContasPadrao: each default account by its code (get) and the accounts' list (browse); both rows at the opening.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('ContasPadrao', '1', 'Contas a Receber - Transação', 'Select ContaContabilNr RCTransacaoNr,Descricao RCTransacaoD From PlanoConta Where Plano=''0'' And ContaContabil=@RCTransacao', 'RCTransacao'),
('ContasPadrao', '2', 'Contas - Transação', 'Select ContaContabil RCTransacao,Descricao RCTransacaoD From PlanoConta Where Plano=''0'' And ContaContabil Like @RCTransacao Order By ContaContabil', 'RCTransacao'),
('ContasPadrao', '3', 'Contas a Pagar - Transação', 'Select ContaContabilNr PCTransacaoNr,Descricao PCTransacaoD From PlanoConta Where Plano=''0'' And ContaContabil=@PCTransacao', 'PCTransacao'),
('ContasPadrao', '4', 'Contas - Transação', 'Select ContaContabil PCTransacao,Descricao PCTransacaoD From PlanoConta Where Plano=''0'' And ContaContabil Like @PCTransacao Order By ContaContabil', 'PCTransacao'),
('ContasPadrao', '5', 'Contas a Receber - Juros e Multa', 'Select ContaContabilNr RCJuroMultaNr,Descricao RCJuroMultaD From PlanoConta Where Plano=''0'' And ContaContabil=@RCJuroMulta', 'RCJuroMulta'),
('ContasPadrao', '6', 'Contas - Juros e Multa', 'Select ContaContabil RCJuroMulta,Descricao RCJuroMultaD From PlanoConta Where Plano=''0'' And ContaContabil Like @RCJuroMulta Order By ContaContabil', 'RCJuroMulta'),
('ContasPadrao', '7', 'Contas a Pagar - Juros e Multa', 'Select ContaContabilNr PCJuroMultaNr,Descricao PCJuroMultaD From PlanoConta Where Plano=''0'' And ContaContabil=@PCJuroMulta', 'PCJuroMulta'),
('ContasPadrao', '8', 'Contas - Juros e Multa', 'Select ContaContabil PCJuroMulta,Descricao PCJuroMultaD From PlanoConta Where Plano=''0'' And ContaContabil Like @PCJuroMulta Order By ContaContabil', 'PCJuroMulta'),
('ContasPadrao', '9', 'Contas a Receber - Desconto', 'Select ContaContabilNr RCDescontoNr,Descricao RCDescontoD From PlanoConta Where Plano=''0'' And ContaContabil=@RCDesconto', 'RCDesconto'),
('ContasPadrao', '10', 'Contas - Desconto', 'Select ContaContabil RCDesconto,Descricao RCDescontoD From PlanoConta Where Plano=''0'' And ContaContabil Like @RCDesconto Order By ContaContabil', 'RCDesconto'),
('ContasPadrao', '11', 'Contas a Pagar - Desconto', 'Select ContaContabilNr PCDescontoNr,Descricao PCDescontoD From PlanoConta Where Plano=''0'' And ContaContabil=@PCDesconto', 'PCDesconto'),
('ContasPadrao', '12', 'Contas - Desconto', 'Select ContaContabil PCDesconto,Descricao PCDescontoD From PlanoConta Where Plano=''0'' And ContaContabil Like @PCDesconto Order By ContaContabil', 'PCDesconto'),
('ContasPadrao', '13', 'Contas a Receber - Taxa', 'Select ContaContabilNr RCTaxaNr,Descricao RCTaxaD From PlanoConta Where Plano=''0'' And ContaContabil=@RCTaxa', 'RCTaxa'),
('ContasPadrao', '14', 'Contas - Taxa', 'Select ContaContabil RCTaxa,Descricao RCTaxaD From PlanoConta Where Plano=''0'' And ContaContabil Like @RCTaxa Order By ContaContabil', 'RCTaxa'),
('ContasPadrao', '15', 'Contas a Pagar - Taxa', 'Select ContaContabilNr PCTaxaNr,Descricao PCTaxaD From PlanoConta Where Plano=''0'' And ContaContabil=@PCTaxa', 'PCTaxa'),
('ContasPadrao', '16', 'Contas - Taxa', 'Select ContaContabil PCTaxa,Descricao PCTaxaD From PlanoConta Where Plano=''0'' And ContaContabil Like @PCTaxa Order By ContaContabil', 'PCTaxa'),
('ContasPadrao', '17', 'Contas padrão gravadas', 'Select RC.CTTransacaoNr RCTransacaoNr,RCTransacao.ContaContabil RCTransacao,RCTransacao.Descricao RCTransacaoD,RC.CTJuroMultaNr RCJuroMultaNr,RCJuroMulta.ContaContabil RCJuroMulta,RCJuroMulta.Descricao RCJuroMultaD,RC.CTDescontoNr RCDescontoNr,RCDesconto.ContaContabil RCDesconto,RCDesconto.Descricao RCDescontoD,RC.CTTaxaNr RCTaxaNr,RCTaxa.ContaContabil RCTaxa,RCTaxa.Descricao RCTaxaD,PC.CTTransacaoNr PCTransacaoNr,PCTransacao.ContaContabil PCTransacao,PCTransacao.Descricao PCTransacaoD,PC.CTJuroMultaNr PCJuroMultaNr,PCJuroMulta.ContaContabil PCJuroMulta,PCJuroMulta.Descricao PCJuroMultaD,PC.CTDescontoNr PCDescontoNr,PCDesconto.ContaContabil PCDesconto,PCDesconto.Descricao PCDescontoD,PC.CTTaxaNr PCTaxaNr,PCTaxa.ContaContabil PCTaxa,PCTaxa.Descricao PCTaxaD From (Select 1 Um) X Left Join ContasPadrao RC On RC.MovimentoNr=1 Left Join PlanoConta RCTransacao On RCTransacao.ContaContabilNr=RC.CTTransacaoNr Left Join PlanoConta RCJuroMulta On RCJuroMulta.ContaContabilNr=RC.CTJuroMultaNr Left Join PlanoConta RCDesconto On RCDesconto.ContaContabilNr=RC.CTDescontoNr Left Join PlanoConta RCTaxa On RCTaxa.ContaContabilNr=RC.CTTaxaNr Left Join ContasPadrao PC On PC.MovimentoNr=2 Left Join PlanoConta PCTransacao On PCTransacao.ContaContabilNr=PC.CTTransacaoNr Left Join PlanoConta PCJuroMulta On PCJuroMulta.ContaContabilNr=PC.CTJuroMultaNr Left Join PlanoConta PCDesconto On PCDesconto.ContaContabilNr=PC.CTDescontoNr Left Join PlanoConta PCTaxa On PCTaxa.ContaContabilNr=PC.CTTaxaNr', '')
GO
-- Feriados: the calendar by its number (get) and the list of calendars (browse).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Feriados', '1', 'Calendário', 'Select Calendario From Feriado Where CalendarioNr=@CalendarioNr', 'CalendarioNr'),
('Feriados', '2', 'Calendários', 'Select CalendarioNr,Calendario From Feriado Order By Calendario', '')
GO
-- The annual budget of a company's accounts, by month (Budget screen, grbudget).
CREATE TABLE Budget (
    PVendaNr int NOT NULL,
    Ano int NOT NULL,
    Mes int NOT NULL,
    ContaContabilNr int NOT NULL,
    Valor decimal(18, 2) NOT NULL,
    UserCad int NULL, Cadastrado datetime NULL, UserAlt int NULL, Atualizado datetime NULL,
    CONSTRAINT PK_Budget PRIMARY KEY (PVendaNr, Ano, ContaContabilNr, Mes)
)
GO
-- The charts of accounts (PContas: Plano 0, financial; PContasG: Plano 1, managerial): their lists, the
-- managerial account a financial one reports to (look-up and list), the checks before deleting
-- an account (lines of query and message, then the delete and its two messages).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('PlanoConta', 'Financeiro', 'Plano de contas financeiro', 'Select P.ContaContabil,P.Descricao,G.ContaContabil ContaGerencial,G.Descricao DescricaoG,P.ContaIntegracao,P.ContaContabilNr,P.ContaContabilNrg,P.RecPag,P.Plano From PlanoConta P Left Join PlanoConta G On G.ContaContabilNr=P.ContaContabilNrg Where P.Plano=''0'' Order By P.ContaContabil', ''),
('PlanoConta', 'Gerencial', 'Plano de contas gerencial', 'Select ContaContabil,Descricao,ContaContabilNr,RecPag,Plano From PlanoConta Where Plano=''1'' Order By ContaContabil', ''),
('PContas', '1', 'Conta gerencial', 'Select Descricao DescricaoG,ContaContabilNr ContaContabilNrg From PlanoConta Where Plano=''1'' And ContaContabil=:ContaGerencial:', 'ContaGerencial'),
('PContas', '2', 'Contas gerenciais', 'Select ContaContabil ContaGerencial,Descricao DescricaoG,ContaContabilNr ContaContabilNrg From PlanoConta Where Plano=''1'' And Descricao Like :DescricaoG:_% Order By ContaContabil', 'DescricaoG'),
('PlanoConta', 'Delete', 'Exclusão de conta', CONCAT('Select Top 1 ReceberNr From Receber Where ContaContabilNr=:parg:', CHAR(13), CHAR(10), 'Conta usada na conta a receber nº :ReceberNr:.', CHAR(13), CHAR(10),
 'Select Top 1 PagarNr From Pagar Where ContaContabilNr=:parg:', CHAR(13), CHAR(10), 'Conta usada na conta a pagar nº :PagarNr:.', CHAR(13), CHAR(10),
 'Select Top 1 OPBancariaNr From BancoMV Where ContaContabilNr=:parg:', CHAR(13), CHAR(10), 'Conta usada no lançamento bancário nº :OPBancariaNr:.', CHAR(13), CHAR(10),
 'Select Top 1 MovimentoNr From ContasPadrao Where :parg: In (CTTransacaoNr,CTJuroMultaNr,CTDescontoNr,CTTaxaNr)', CHAR(13), CHAR(10), 'Conta usada nas contas padrão.', CHAR(13), CHAR(10),
 'Select Top 1 Ano From Budget Where ContaContabilNr=:parg:', CHAR(13), CHAR(10), 'Conta usada no orçamento de :Ano:.', CHAR(13), CHAR(10),
 'Delete From PlanoConta Where ContaContabilNr=:pargdel:', CHAR(13), CHAR(10), 'Conta excluída.', CHAR(13), CHAR(10), 'Não foi possível excluir a conta.'), ''),
('PlanoConta', 'DeleteG', 'Exclusão de conta gerencial', CONCAT('Select Top 1 Ano From Budget Where ContaContabilNr=:parg:', CHAR(13), CHAR(10), 'Conta usada no orçamento de :Ano:.', CHAR(13), CHAR(10),
 'Delete From PlanoConta Where ContaContabilNr=:pargdel:', CHAR(13), CHAR(10), 'Conta excluída.', CHAR(13), CHAR(10), 'Não foi possível excluir a conta.'), '')
GO

-- Borrowed until 210-logistica.sql holds it
CREATE TABLE ContratoVenda (ContratoNr int NOT NULL, Serie int NOT NULL, FormaPagtoNr int NULL, TransacaoNr int NULL, CONSTRAINT PK_ContratoVenda PRIMARY KEY (Serie, ContratoNr))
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

-- PlanoPagto's lookups (1-3: the codes' descriptions, TableList DiaSemana, vencimentofds, skip), the
-- time units (4: Unidade/UnidadePP; the instalment code reads the first letter: D day, S week,
-- M month, A year), the code lists (5-7) and the checks before deleting a plan.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('PlanoPagto', '1', 'Dia da semana', 'Select Descricao DDiaSemana From TableList Where Nome=''DiaSemana'' And Codigo=@DiaSemana', 'DiaSemana'),
('PlanoPagto', '2', 'Vencimento no fim de semana', 'Select Descricao DFDS From TableList Where Nome=''vencimentofds'' And Codigo=@FDS', 'FDS'),
('PlanoPagto', '3', 'Contagem fora do período', 'Select Descricao DSkip From TableList Where Nome=''skip'' And Codigo=@Skip', 'Skip'),
('PlanoPagto', '4', 'Unidades de tempo', 'Select Descricao Unidade,Codigo Valor From TableList Where Nome=''UnidadeTempo'' Order By Codigo', ''),
('PlanoPagto', '5', 'Dias da semana', 'Select Cast(Codigo As Int) DiaSemana,Descricao DDiaSemana From TableList Where Nome=''DiaSemana'' Order By Codigo', ''),
('PlanoPagto', '6', 'Vencimentos no fim de semana', 'Select Cast(Codigo As Int) FDS,Descricao DFDS From TableList Where Nome=''vencimentofds'' Order By Codigo', ''),
('PlanoPagto', '7', 'Contagens fora do período', 'Select Cast(Codigo As Int) Skip,Descricao DSkip From TableList Where Nome=''skip'' Order By Codigo', ''),
('PlanoPagto', 'Delete', 'Exclusão de plano de pagamento', CONCAT('Select Top 1 Cast(PedidoNr As Int) PedidoNr From PedidoVenda Where Plano=:parg:', CHAR(13), CHAR(10), 'Plano usado no pedido nº :PedidoNr:.', CHAR(13), CHAR(10),
 'Select Top 1 ReceberNr From Receber Where Plano=:parg:', CHAR(13), CHAR(10), 'Plano usado na conta a receber nº :ReceberNr:.', CHAR(13), CHAR(10),
 'Select Top 1 PagarNr From Pagar Where Plano=:parg:', CHAR(13), CHAR(10), 'Plano usado na conta a pagar nº :PagarNr:.', CHAR(13), CHAR(10),
 'Delete From PlanoPagto Where Plano=:pargdel:', CHAR(13), CHAR(10), 'Plano excluído.', CHAR(13), CHAR(10), 'Não foi possível excluir o plano.'), '')
GO
