-- Finance: receivables (Receber, RCTitulos), payables (Pagar, PGTitulos), banks and their accounts and
-- movements (Banco, BancoConta, BancoMV, BancoConciliacao, OperacaoBancaria), title kinds (Titulos) and
-- the registers these read (FormaPagto, PlanoPagto, CDC, Projeto, PlanoConta, Feriado, FeriadoItem).
-- Document and operation numbers come from Contadores (Receber, Pagar, OPBancariaNr).

CREATE TABLE Banco (
    BancoNr int NOT NULL,
    Banco nvarchar(60) NULL,
    CONSTRAINT PK_Banco PRIMARY KEY CLUSTERED (BancoNr)
)
GO
CREATE TABLE BancoConta (
    BancoContaNr int IDENTITY(1,1) NOT NULL,
    BancoNr int NOT NULL,
    PVendaNr int NULL,
    AgenciaNr nvarchar(10) NULL,
    AgenciaDV nvarchar(2) NULL,
    ContaBancaria nvarchar(20) NOT NULL,
    ContaDV nvarchar(2) NULL,
    Tipo nvarchar(20) NULL,
    RecPag int NULL,
    ContaContabilNr int NULL,
    Saldo decimal(18, 2) NULL,
    Credito decimal(18, 2) NULL,
    Vinculado decimal(18, 2) NULL,
    Emitidos decimal(18, 2) NULL,
    Disponivel decimal(18, 2) NULL,
    Cedente nvarchar(100) NULL,
    CNPJCedente nvarchar(20) NULL,
    CodigoCedente nvarchar(20) NULL,
    Convenio nvarchar(20) NULL,
    Carteira nvarchar(5) NULL,
    Modalidade nvarchar(5) NULL,
    NossoNumA decimal(18, 0) NULL,
    Remessa int NULL,
    Instrucao1 nvarchar(5) NULL,
    Instrucao2 nvarchar(5) NULL,
    PrazoJurosMulta int NULL,
    JuroDia decimal(9, 4) NULL,
    Multa decimal(9, 4) NULL,
    Descontopg decimal(9, 4) NULL,
    DiasLimite int NULL,
    DiasProtesto int NULL,
    BOFormaPagtoNr int NULL,
    OperacaoTR int NULL,
    Mensagem nvarchar(250) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_BancoConta PRIMARY KEY CLUSTERED (BancoContaNr)
)
GO
CREATE TABLE OperacaoBancaria (
    OperacaoTP int NOT NULL,
    Operacao nvarchar(40) NOT NULL,
    DC int NOT NULL,
    CONSTRAINT PK_OperacaoBancaria PRIMARY KEY CLUSTERED (OperacaoTP)
)
GO
CREATE TABLE BancoMV (
    OPBancariaNr int NOT NULL,
    OPOrigem int NULL,
    BancoContaNr int NOT NULL,
    BancoContaNrcp int NULL,
    PVendaNr int NULL,
    OperacaoTP int NULL,
    DC int NULL,
    Valor decimal(18, 2) NOT NULL,
    Lancamento date NULL,
    Vencimento date NULL,
    Compensacao date NULL,
    OPCompensacao int NULL,
    Estorno date NULL,
    OPEstorno int NULL,
    Favorecido nvarchar(100) NULL,
    Historico nvarchar(250) NULL,
    FormaPagtoNr int NULL,
    FormaPagtoDoc nvarchar(30) NULL,
    CDCNr int NULL,
    ProjetoNr int NULL,
    ContaContabilNr int NULL,
    Motivo nvarchar(250) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_BancoMV PRIMARY KEY CLUSTERED (OPBancariaNr)
)
GO
CREATE INDEX IX_BancoMV_Conta ON BancoMV (BancoContaNr, Lancamento)
GO
CREATE TABLE BancoConciliacao (
    BancoContaNr int NOT NULL,
    Dia date NOT NULL,
    Saldo decimal(18, 2) NULL,
    Vinculado decimal(18, 2) NULL,
    Emitido decimal(18, 2) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    CONSTRAINT PK_BancoConciliacao PRIMARY KEY CLUSTERED (BancoContaNr, Dia)
)
GO
CREATE TABLE Titulos (
    TituloTP int NOT NULL,
    Titulo nvarchar(30) NOT NULL,
    TituloAP nvarchar(5) NULL,
    CONSTRAINT PK_Titulos PRIMARY KEY CLUSTERED (TituloTP)
)
GO
CREATE TABLE FormaPagto (
    FormaPagtoNr int IDENTITY(1,1) NOT NULL,
    FormaPagto nvarchar(60) NOT NULL,
    ExigeDoc int NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_FormaPagto PRIMARY KEY CLUSTERED (FormaPagtoNr)
)
GO
CREATE TABLE PlanoPagto (
    Plano nvarchar(30) NOT NULL,
    Descricao nvarchar(100) NULL,
    Ocorrencias int NULL,
    Qtde int NULL,
    Unidade nvarchar(10) NULL,
    ParcelaP int NULL,
    UnidadePP nvarchar(10) NULL,
    Juros decimal(9, 4) NULL,
    Rateio nvarchar(100) NULL,
    Skip int NULL,
    FDS int NULL,
    DiaSemana int NULL,
    DiasRes nvarchar(100) NULL,
    DescontoNC decimal(9, 4) NULL,
    IDWWW nvarchar(40) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_PlanoPagto PRIMARY KEY CLUSTERED (Plano)
)
GO
CREATE TABLE CDC (
    CDCNr int IDENTITY(1,1) NOT NULL,
    CDC nvarchar(30) NOT NULL,
    DSCDC nvarchar(100) NULL,
    Suspenso int NOT NULL CONSTRAINT DF_CDC_Suspenso DEFAULT (0),
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_CDC PRIMARY KEY CLUSTERED (CDCNr)
)
GO
CREATE TABLE Projeto (
    ProjetoNr int IDENTITY(1,1) NOT NULL,
    Projeto nvarchar(30) NOT NULL,
    DSProjeto nvarchar(100) NULL,
    GrupoNr int NULL,
    CDCNr int NULL,
    ResponsavelNr int NULL,
    UsuarioNr int NULL,
    CodLog int NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Projeto PRIMARY KEY CLUSTERED (ProjetoNr)
)
GO
CREATE TABLE PlanoConta (
    ContaContabilNr int IDENTITY(1,1) NOT NULL,
    ContaContabil nvarchar(30) NOT NULL,
    Descricao nvarchar(100) NULL,
    Plano nvarchar(10) NULL,
    ContaContabilNrg int NULL,
    RecPag int NULL,
    ContaIntegracao nvarchar(30) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_PlanoConta PRIMARY KEY CLUSTERED (ContaContabilNr)
)
GO
CREATE TABLE Feriado (
    CalendarioNr int IDENTITY(1,1) NOT NULL,
    Calendario nvarchar(60) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Feriado PRIMARY KEY CLUSTERED (CalendarioNr)
)
GO
CREATE TABLE FeriadoItem (
    CalendarioNr int NOT NULL,
    Dia date NOT NULL,
    Feriado nvarchar(60) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_FeriadoItem PRIMARY KEY CLUSTERED (CalendarioNr, Dia)
)
GO
CREATE TABLE Receber (
    ReceberNr int NOT NULL,
    PVendaNr int NOT NULL,
    ColaboradorNr int NOT NULL,
    ComprovanteTP int NULL,
    ComprovanteSerie nvarchar(5) NULL,
    ComprovanteNr nvarchar(20) NULL,
    ComprovanteDT date NULL,
    ComprovanteVL decimal(18, 2) NULL,
    VMercadoria decimal(18, 2) NULL,
    TributoRetido decimal(18, 2) NULL,
    VLEntrada decimal(18, 2) NULL,
    PedidoSerie nvarchar(5) NULL,
    PedidoNr decimal(18, 0) NULL,
    Referencia nvarchar(50) NULL,
    Plano nvarchar(30) NULL,
    DTPrimeira date NULL,
    FormaPagtoNr int NULL,
    CDCNr int NULL,
    ProjetoNr int NULL,
    ContaContabilNr int NULL,
    Recorrente int NULL,
    Cancelado int NOT NULL CONSTRAINT DF_Receber_Cancelado DEFAULT (0),
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Receber PRIMARY KEY CLUSTERED (ReceberNr)
)
GO
CREATE INDEX IX_Receber_Colaborador ON Receber (ColaboradorNr)
GO
CREATE TABLE RCTitulos (
    ReceberNr int NOT NULL,
    Parcela decimal(6, 2) NOT NULL,
    TituloNr nvarchar(20) NULL,
    TituloTP int NULL,
    Emissao date NULL,
    Vencimento date NULL,
    DTRecorrencia date NULL,
    Valor decimal(18, 2) NOT NULL,
    Abatimento decimal(18, 2) NULL,
    OutrosAcrescimos decimal(18, 2) NULL,
    JuroDia decimal(9, 4) NULL,
    Multa decimal(9, 4) NULL,
    Descontopg decimal(9, 4) NULL,
    DiasLimite int NULL,
    vJuroDia decimal(18, 2) NULL,
    vMulta decimal(18, 2) NULL,
    vDesconto decimal(18, 2) NULL,
    vTaxa decimal(18, 2) NULL,
    PerdaFin decimal(18, 2) NULL,
    ValorRecebido decimal(18, 2) NULL,
    RecebidoEm date NULL,
    Compensado int NULL,
    BancoContaNr int NULL,
    OPBancariaNr int NULL,
    FormaPagtoNr int NULL,
    FormaPagtoDoc nvarchar(30) NULL,
    NossoNum decimal(18, 0) NULL,
    ArqRem nvarchar(100) NULL,
    ArqRet nvarchar(100) NULL,
    EProtesto int NULL,
    AcordoNr int NULL,
    LancarPara date NULL,
    Complemento nvarchar(100) NULL,
    CTTransacaoNr int NULL,
    CTJuroMultaNr int NULL,
    CTDescontoNr int NULL,
    CTTaxaNr int NULL,
    ComissaoPagarNr int NULL,
    ComissaoPagarNrG int NULL,
    ComissaoPagarNrP int NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_RCTitulos PRIMARY KEY CLUSTERED (ReceberNr, Parcela)
)
GO
CREATE TABLE Pagar (
    PagarNr int NOT NULL,
    PVendaNr int NOT NULL,
    ColaboradorNr int NOT NULL,
    ComprovanteTP int NULL,
    ComprovanteSerie nvarchar(5) NULL,
    ComprovanteNr nvarchar(20) NULL,
    ComprovanteDT date NULL,
    ComprovanteVL decimal(18, 2) NULL,
    TributoRetido decimal(18, 2) NULL,
    VLEntrada decimal(18, 2) NULL,
    PedidoSerie nvarchar(5) NULL,
    PedidoNr decimal(18, 0) NULL,
    Referencia nvarchar(60) NULL,
    Plano nvarchar(30) NULL,
    DTPrimeira date NULL,
    FormaPagtoNr int NULL,
    CDCNr int NULL,
    ProjetoNr int NULL,
    ContaContabilNr int NULL,
    EFiscal int NULL,
    Recorrente int NULL,
    -- Purchasing: the payable of a purchase order (FATCompras) notes its plan's number of
    -- installments and that it settles no commission (TComissao 0).
    Ocorrencias int NULL,
    TComissao int NULL,
    Cancelado int NOT NULL CONSTRAINT DF_Pagar_Cancelado DEFAULT (0),
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Pagar PRIMARY KEY CLUSTERED (PagarNr)
)
GO
CREATE INDEX IX_Pagar_Colaborador ON Pagar (ColaboradorNr)
GO
CREATE TABLE PGTitulos (
    PagarNr int NOT NULL,
    Parcela decimal(6, 2) NOT NULL,
    TituloNr nvarchar(20) NULL,
    TituloTP int NULL,
    Emissao date NULL,
    Vencimento date NULL,
    DTRecorrencia date NULL,
    Valor decimal(18, 2) NOT NULL,
    Abatimento decimal(18, 2) NULL,
    OutrosAcrescimos decimal(18, 2) NULL,
    JuroDia decimal(9, 4) NULL,
    Multa decimal(9, 4) NULL,
    Descontopg decimal(9, 4) NULL,
    DiasLimite int NULL,
    vJuroDia decimal(18, 2) NULL,
    vMulta decimal(18, 2) NULL,
    vDesconto decimal(18, 2) NULL,
    vTaxa decimal(18, 2) NULL,
    PerdaFin decimal(18, 2) NULL,
    ValorRecebido decimal(18, 2) NULL,
    RecebidoEm date NULL,
    Compensado int NULL,
    BancoContaNr int NULL,
    OPBancariaNr int NULL,
    FormaPagtoNr int NULL,
    FormaPagtoDoc nvarchar(30) NULL,
    EProtesto int NULL,
    AcordoNr int NULL,
    LancarPara date NULL,
    Complemento nvarchar(100) NULL,
    CTTransacaoNr int NULL,
    CTJuroMultaNr int NULL,
    CTDescontoNr int NULL,
    CTTaxaNr int NULL,
    PagtoAprovado int NULL,
    AprovadoPor int NULL,
    AprovadoEm datetime NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_PGTitulos PRIMARY KEY CLUSTERED (PagarNr, Parcela)
)
GO
INSERT INTO Titulos (TituloTP, Titulo, TituloAP) VALUES (1, 'Duplicata', 'DP'), (2, 'Nota Promissória', 'NP'), (3, 'Abatimento', 'AB')
GO
-- DC: 0 credit, 1 debit, 2 transfer between accounts.
INSERT INTO OperacaoBancaria (OperacaoTP, Operacao, DC) VALUES (1, N'Depósito', 0), (2, N'Retirada', 1), (3, N'Tarifa Bancária', 1),
    (4, N'Estorno Crédito', 1), (5, N'Estorno Débito', 0), (6, N'Transferência', 2)
GO

-- The documents titles come from, with the title kind (Titulos) of their installments.
INSERT INTO Comprovantes (ComprovanteTP, Comprovante, apelido, TituloTP) VALUES (1, N'Nota Fiscal Eletrônica', 'nfe', 1),
    (2, N'Duplicata', 'dup', 1), (3, N'Recibo', 'rec', 2), (4, N'Acordo', 'acordo', 1)
GO

-- Numbers of receivables, payables and bank operations.
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 0, 'Receber', 1, N'Contas a Receber', N'3'),
    (0, 0, 'Pagar', 1, N'Contas a Pagar', N'3'), (0, 0, 'OPBancariaNr', 1, N'Operações Bancárias', N'3')
GO
-- Per-button rights the finance screens read (drAcesso(<button>)), given to the administrator.
INSERT INTO Aplicacao (APL, Modulo, Rotina, Form, Button) VALUES ('AGE', N'Financeiro', N'Contas a Receber', N'Receber', N'cmdBaixarS'),
    ('AGE', N'Financeiro', N'Contas a Pagar', N'Pagar', N'cmdBaixarS')
GO
INSERT INTO AplUser (UserNr, APLNr, Le, Inclui, Exclui, Acessa) SELECT 1, APLNr, 1, 1, 1, 1 FROM Aplicacao
 WHERE Form IN (N'Receber', N'Pagar') AND Button IS NOT NULL
GO

-- Stored queries of the receivables screen (Receber): lookups (get), lists (browse) and its titles.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Receber', 'PVendaNr', N'Empresa e sua conta de recebimento',
 N'Select P.PVenda, P.BancoContaNr, P.CalendarioNr, IsNull(BC.JuroDia,0) JuroDia, IsNull(BC.Multa,0) Multa, IsNull(BC.Descontopg,0) Descontopg,
 IsNull(BC.DiasLimite,0) DiasLimite, IsNull(BC.PrazoJurosMulta,0) PrazoJurosMulta
 From PVenda P Left Join BancoConta BC On BC.BancoContaNr=P.BancoContaNr Where P.PVendaNr=:PVendaNr:', 'PVendaNr'),
('Receber', 'BrwPVenda', N'Empresas', N'Select PVendaNr, PVenda From PVenda Order By PVenda', ''),
('Receber', 'ColaboradorNr', N'Cliente', N'Select Colaborador From Colaborador Where ColaboradorNr=:ColaboradorNr:', 'ColaboradorNr'),
('Receber', 'BrwColaborador', N'Clientes', N'Select ColaboradorNr, Colaborador From Colaborador Order By Colaborador', ''),
('Receber', 'ComprovanteTP', N'Comprovante e o título de suas parcelas',
 N'Select C.Comprovante, C.TituloTP, T.Titulo, T.TituloAP From Comprovantes C Left Join Titulos T On T.TituloTP=C.TituloTP Where C.ComprovanteTP=:ComprovanteTP:', 'ComprovanteTP'),
('Receber', 'Comprovante', N'Comprovante pelo nome (Acordo) e o título de suas parcelas',
 N'Select C.ComprovanteTP, C.TituloTP, T.Titulo, T.TituloAP From Comprovantes C Left Join Titulos T On T.TituloTP=C.TituloTP Where C.Comprovante=:Comprovante:', 'Comprovante'),
('Receber', 'AcordoNr', N'Conta a receber com o documento de um acordo (Cobranca)',
 N'Select ReceberNr Existente From Receber Where PVendaNr=:PVendaNr: And ComprovanteTP=:ComprovanteTP: And ComprovanteSerie=:ComprovanteSerie: And ComprovanteNr=:ComprovanteNr:',
 'PVendaNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr'),
('Receber', 'BrwComprovante', N'Comprovantes', N'Select ComprovanteTP, Comprovante From Comprovantes Order By Comprovante', ''),
('Receber', 'Plano', N'Plano de pagamento',
 N'Select Descricao, Ocorrencias, Qtde, Unidade, ParcelaP, UnidadePP, Juros, Rateio, Skip, FDS, DiaSemana, DiasRes From PlanoPagto Where Plano=:Plano:', 'Plano'),
('Receber', 'BrwPlano', N'Planos de pagamento', N'Select Plano, Descricao From PlanoPagto Order By Plano', ''),
('Receber', 'CDCNr', N'Centro de custo', N'Select CDC, DSCDC From CDC Where CDCNr=:CDCNr:', 'CDCNr'),
('Receber', 'BrwCDC', N'Centros de custo', N'Select CDCNr, CDC, DSCDC From CDC Order By CDC', ''),
('Receber', 'ProjetoNr', N'Projeto', N'Select Projeto, DSProjeto From Projeto Where ProjetoNr=:ProjetoNr:', 'ProjetoNr'),
('Receber', 'BrwProjeto', N'Projetos', N'Select ProjetoNr, Projeto, DSProjeto From Projeto Order By Projeto', ''),
('Receber', 'FormaPagtoNr', N'Forma de pagamento', N'Select FormaPagto From FormaPagto Where FormaPagtoNr=:FormaPagtoNr:', 'FormaPagtoNr'),
('Receber', 'BrwFormaPagto', N'Formas de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Order By FormaPagto', ''),
('Receber', 'BrwBanco', N'Bancos da parcela', N'Select BancoNr, Banco From Banco Order By BancoNr', ''),
('Receber', 'BrwConta', N'Contas do banco da parcela', N'Select ContaBancaria, AgenciaNr, Tipo, BancoContaNr From BancoConta Where BancoNr=:BancoNr: Order By ContaBancaria', 'BancoNr'),
('Receber', 'ContaBancaria', N'Conta bancária da parcela', N'Select BancoContaNr, Tipo From BancoConta Where BancoNr=:BancoNr: And ContaBancaria=:ContaBancaria:', 'BancoNr,ContaBancaria'),
('Receber', 'ContasPadrao', N'Contas padrão dos títulos a receber',
 N'Select CTTransacaoNr, CTJuroMultaNr, CTDescontoNr, CTTaxaNr From ContasPadrao Where MovimentoNr=:RecPag:', 'RecPag'),
('Receber', 'ReceberNr', N'Conta a receber pelo número',
 N'Select R.ReceberNr, R.PVendaNr, P.PVenda, R.ColaboradorNr, C.Colaborador, R.ComprovanteTP, CP.Comprovante, R.ComprovanteSerie, R.ComprovanteNr,
 R.ComprovanteDT, R.ComprovanteVL ComprovanteVl, R.Referencia, R.Plano, PP.Descricao, PP.Ocorrencias, PP.Qtde, PP.Unidade, PP.ParcelaP, PP.UnidadePP,
 PP.Juros, PP.Rateio, PP.Skip, PP.FDS, PP.DiaSemana, PP.DiasRes, R.DTPrimeira, R.VLEntrada, R.TributoRetido, R.Recorrente, R.CDCNr, CC.DSCDC,
 R.ProjetoNr, PJ.DSProjeto, R.FormaPagtoNr, FP.FormaPagto, R.Cancelado, R.Atualizado, U.Usuario UsuarioAlt
 From Receber R Inner Join PVenda P On P.PVendaNr=R.PVendaNr Left Join Colaborador C On C.ColaboradorNr=R.ColaboradorNr
 Left Join Comprovantes CP On CP.ComprovanteTP=R.ComprovanteTP Left Join PlanoPagto PP On PP.Plano=R.Plano Left Join CDC CC On CC.CDCNr=R.CDCNr
 Left Join Projeto PJ On PJ.ProjetoNr=R.ProjetoNr Left Join FormaPagto FP On FP.FormaPagtoNr=R.FormaPagtoNr Left Join Usuarios U On U.UsuarioNr=R.UserAlt
 Where R.ReceberNr=:ReceberNr:', 'ReceberNr'),
('Receber', 'Documento', N'Conta a receber pelo documento',
 N'Select R.ReceberNr, R.ColaboradorNr, C.Colaborador, CP.Comprovante, R.ComprovanteDT, R.ComprovanteVL ComprovanteVl, R.Referencia, R.Plano, PP.Descricao,
 PP.Ocorrencias, PP.Qtde, PP.Unidade, PP.ParcelaP, PP.UnidadePP, PP.Juros, PP.Rateio, PP.Skip, PP.FDS, PP.DiaSemana, PP.DiasRes, R.DTPrimeira,
 R.VLEntrada, R.TributoRetido, R.Recorrente, R.CDCNr, CC.DSCDC, R.ProjetoNr, PJ.DSProjeto, R.FormaPagtoNr, FP.FormaPagto, R.Cancelado,
 R.Atualizado, U.Usuario UsuarioAlt
 From Receber R Left Join Colaborador C On C.ColaboradorNr=R.ColaboradorNr Left Join Comprovantes CP On CP.ComprovanteTP=R.ComprovanteTP
 Left Join PlanoPagto PP On PP.Plano=R.Plano Left Join CDC CC On CC.CDCNr=R.CDCNr Left Join Projeto PJ On PJ.ProjetoNr=R.ProjetoNr
 Left Join FormaPagto FP On FP.FormaPagtoNr=R.FormaPagtoNr Left Join Usuarios U On U.UsuarioNr=R.UserAlt
 Where R.PVendaNr=:PVendaNr: And R.ComprovanteTP=:ComprovanteTP: And R.ComprovanteSerie=:ComprovanteSerie: And R.ComprovanteNr=:ComprovanteNr:',
 'PVendaNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr'),
('Receber', 'Titulos', N'Títulos da conta a receber',
 N'Select RT.ReceberNr, RT.Parcela, RT.TituloNr, RT.TituloTP, T.Titulo, T.TituloAP, RT.Emissao, RT.Vencimento, RT.DTRecorrencia, RT.Valor,
 IsNull(RT.OutrosAcrescimos,0) OutrosAcrescimos, IsNull(RT.Abatimento,0) Abatimento, RT.Complemento, IsNull(RT.Multa,0) Multa,
 IsNull(RT.JuroDia,0) JuroDia, IsNull(RT.Descontopg,0) Descontopg, IsNull(RT.DiasLimite,0) DiasLimite, IsNull(BC.PrazoJurosMulta,0) PrazoJurosMulta,
 IsNull(RT.vMulta,0) vMulta, IsNull(RT.vJuroDia,0) vJuroDia, IsNull(RT.vDesconto,0) vDesconto, RT.BancoContaNr, BC.BancoNr, BC.ContaBancaria,
 RT.FormaPagtoNr, FP.FormaPagto, RT.NossoNum, RT.RecebidoEm, IsNull(RT.ValorRecebido,0) ValorRecebido, IsNull(RT.PerdaFin,0) PerdaFin,
 0 parcial, RT.AcordoNr, RT.CTTransacaoNr, RT.CTJuroMultaNr, RT.CTDescontoNr, RT.CTTaxaNr
 From RCTitulos RT Left Join Titulos T On T.TituloTP=RT.TituloTP Left Join BancoConta BC On BC.BancoContaNr=RT.BancoContaNr
 Left Join FormaPagto FP On FP.FormaPagtoNr=RT.FormaPagtoNr
 Where RT.ReceberNr=:ReceberNr: :xWhere: Order By RT.Parcela', 'ReceberNr,xWhere')
GO

-- Stored queries of the receipt settlement dialog (CRBaixa).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('CRBaixa', 'FormaPagtoNr', N'Forma de pagamento', N'Select FormaPagto, ExigeDoc From FormaPagto Where FormaPagtoNr=:FormaPagtoNr:', 'FormaPagtoNr'),
('CRBaixa', 'BrwFormaPagto', N'Formas de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Order By FormaPagto', ''),
('CRBaixa', 'PVendaNr', N'Empresa', N'Select PVenda From PVenda Where PVendaNr=:PVendaNr:', 'PVendaNr'),
('CRBaixa', 'ContaBancaria', N'Conta bancária do recebimento e sua operação de tarifa',
 N'Select BC.BancoContaNr, BC.BancoNr, B.Banco, BC.ContaBancaria, BC.OperacaoTR, IsNull(BC.PrazoJurosMulta,0) PrazoJurosMulta
 From BancoConta BC Left Join Banco B On B.BancoNr=BC.BancoNr
 Where BC.ContaBancaria=:ContaBancaria: Or (:ContaBancaria:='''' And BC.BancoContaNr=:BancoContaNr:)', 'ContaBancaria,BancoContaNr'),
('CRBaixa', 'BrwConta', N'Contas bancárias',
 N'Select BC.BancoContaNr, BC.BancoNr, BC.ContaBancaria, B.Banco From BancoConta BC Left Join Banco B On B.BancoNr=BC.BancoNr Order By BC.BancoNr, BC.ContaBancaria', '')
GO

-- Stored queries of the payables screen (Pagar).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Pagar', 'PVendaNr', N'Empresa e sua conta de pagamento',
 N'Select P.PVenda, P.BancoContaNr, IsNull(P.CalendarioNr,0) CalendarioNr, IsNull(BC.JuroDia,0) JuroDia, IsNull(BC.Multa,0) Multa, IsNull(BC.Descontopg,0) Descontopg,
 IsNull(BC.DiasLimite,0) DiasLimite, IsNull(BC.PrazoJurosMulta,0) PrazoJurosMulta
 From PVenda P Left Join BancoConta BC On BC.BancoContaNr=P.BancoContaNr Where P.PVendaNr=:PVendaNr:', 'PVendaNr'),
('Pagar', 'BrwPVenda', N'Empresas', N'Select PVendaNr, PVenda From PVenda Order By PVenda', ''),
('Pagar', 'ColaboradorNr', N'Fornecedor', N'Select Colaborador, IsNull(NomeCurto,Colaborador) NomeCurto From Colaborador Where ColaboradorNr=:ColaboradorNr:', 'ColaboradorNr'),
('Pagar', 'BrwColaborador', N'Fornecedores', N'Select ColaboradorNr, Colaborador From Colaborador Order By Colaborador', ''),
('Pagar', 'ComprovanteTP', N'Comprovante e o título de suas parcelas',
 N'Select C.Comprovante, C.TituloTP, T.Titulo, T.TituloAP From Comprovantes C Left Join Titulos T On T.TituloTP=C.TituloTP Where C.ComprovanteTP=:ComprovanteTP:', 'ComprovanteTP'),
('Pagar', 'Comprovante', N'Comprovante pelo nome (Acordo) e o título de suas parcelas',
 N'Select C.ComprovanteTP, C.TituloTP, T.Titulo, T.TituloAP From Comprovantes C Left Join Titulos T On T.TituloTP=C.TituloTP Where C.Comprovante=:Comprovante:', 'Comprovante'),
('Pagar', 'AcordoNr', N'Conta a pagar com o documento de um acordo (Pagadoria)',
 N'Select PagarNr Existente From Pagar Where PVendaNr=:PVendaNr: And ComprovanteTP=:ComprovanteTP: And ComprovanteSerie=:ComprovanteSerie: And ComprovanteNr=:ComprovanteNr:',
 'PVendaNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr'),
('Pagar', 'BrwComprovante', N'Comprovantes', N'Select ComprovanteTP, Comprovante From Comprovantes Order By Comprovante', ''),
('Pagar', 'Plano', N'Plano de pagamento',
 N'Select Descricao, Ocorrencias, Qtde, Unidade, ParcelaP, UnidadePP, Juros, Rateio, Skip, FDS, DiaSemana, DiasRes From PlanoPagto Where Plano=:Plano:', 'Plano'),
('Pagar', 'BrwPlano', N'Planos de pagamento', N'Select Plano, Descricao From PlanoPagto Order By Plano', ''),
('Pagar', 'CDCNr', N'Centro de custo', N'Select CDC, DSCDC From CDC Where CDCNr=:CDCNr:', 'CDCNr'),
('Pagar', 'BrwCDC', N'Centros de custo', N'Select CDCNr, CDC, DSCDC From CDC Order By CDC', ''),
('Pagar', 'ProjetoNr', N'Projeto', N'Select Projeto, DSProjeto From Projeto Where ProjetoNr=:ProjetoNr:', 'ProjetoNr'),
('Pagar', 'BrwProjeto', N'Projetos', N'Select ProjetoNr, Projeto, DSProjeto From Projeto Order By Projeto', ''),
('Pagar', 'FormaPagtoNr', N'Forma de pagamento', N'Select FormaPagto From FormaPagto Where FormaPagtoNr=:FormaPagtoNr:', 'FormaPagtoNr'),
('Pagar', 'BrwFormaPagto', N'Formas de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Order By FormaPagto', ''),
('Pagar', 'BrwBanco', N'Bancos da parcela', N'Select BancoNr, Banco From Banco Order By BancoNr', ''),
('Pagar', 'BrwConta', N'Contas do banco da parcela', N'Select ContaBancaria, AgenciaNr, Tipo, BancoContaNr From BancoConta Where BancoNr=:BancoNr: Order By ContaBancaria', 'BancoNr'),
('Pagar', 'ContaBancaria', N'Conta bancária da parcela', N'Select BancoContaNr, Tipo From BancoConta Where BancoNr=:BancoNr: And ContaBancaria=:ContaBancaria:', 'BancoNr,ContaBancaria'),
('Pagar', 'ContasPadrao', N'Contas padrão dos títulos a pagar',
 N'Select CTTransacaoNr, CTJuroMultaNr, CTDescontoNr, CTTaxaNr From ContasPadrao Where MovimentoNr=:RecPag:', 'RecPag'),
('Pagar', 'PagarNr', N'Conta a pagar pelo número',
 N'Select G.PagarNr, G.PVendaNr, P.PVenda, G.ColaboradorNr, C.Colaborador, IsNull(C.NomeCurto,C.Colaborador) NomeCurto, G.ComprovanteTP, CP.Comprovante,
 G.ComprovanteSerie, G.ComprovanteNr, G.ComprovanteDT, G.ComprovanteVL ComprovanteVl, G.Referencia, G.Plano, PP.Descricao, PP.Ocorrencias, PP.Qtde,
 PP.Unidade, PP.ParcelaP, PP.UnidadePP, PP.Juros, PP.Rateio, PP.Skip, PP.FDS, PP.DiaSemana, PP.DiasRes, G.DTPrimeira, G.VLEntrada, G.TributoRetido,
 G.Recorrente, G.CDCNr, CC.DSCDC, G.ProjetoNr, PJ.DSProjeto, G.FormaPagtoNr, FP.FormaPagto, G.EFiscal, G.Cancelado, G.Atualizado, U.Usuario UsuarioAlt,
 Case When Exists(Select 1 From RCTitulos Where ComissaoPagarNr=G.PagarNr) Then 1 When Exists(Select 1 From RCTitulos Where ComissaoPagarNrG=G.PagarNr) Then 2
 When Exists(Select 1 From RCTitulos Where ComissaoPagarNrP=G.PagarNr) Then 3 Else 0 End TComissao
 From Pagar G Inner Join PVenda P On P.PVendaNr=G.PVendaNr Left Join Colaborador C On C.ColaboradorNr=G.ColaboradorNr
 Left Join Comprovantes CP On CP.ComprovanteTP=G.ComprovanteTP Left Join PlanoPagto PP On PP.Plano=G.Plano Left Join CDC CC On CC.CDCNr=G.CDCNr
 Left Join Projeto PJ On PJ.ProjetoNr=G.ProjetoNr Left Join FormaPagto FP On FP.FormaPagtoNr=G.FormaPagtoNr Left Join Usuarios U On U.UsuarioNr=G.UserAlt
 Where G.PagarNr=:PagarNr:', 'PagarNr'),
('Pagar', 'Documento', N'Conta a pagar pelo documento',
 N'Select G.PagarNr, CP.Comprovante, G.ComprovanteDT, G.ComprovanteVL ComprovanteVl, G.Referencia, G.Plano, PP.Descricao, PP.Ocorrencias, PP.Qtde,
 PP.Unidade, PP.ParcelaP, PP.UnidadePP, PP.Juros, PP.Rateio, PP.Skip, PP.FDS, PP.DiaSemana, PP.DiasRes, G.DTPrimeira, G.VLEntrada, G.TributoRetido,
 G.Recorrente, G.CDCNr, CC.DSCDC, G.ProjetoNr, PJ.DSProjeto, G.FormaPagtoNr, FP.FormaPagto, G.EFiscal, G.Cancelado, G.Atualizado, U.Usuario UsuarioAlt,
 Case When Exists(Select 1 From RCTitulos Where ComissaoPagarNr=G.PagarNr) Then 1 When Exists(Select 1 From RCTitulos Where ComissaoPagarNrG=G.PagarNr) Then 2
 When Exists(Select 1 From RCTitulos Where ComissaoPagarNrP=G.PagarNr) Then 3 Else 0 End TComissao
 From Pagar G Left Join Comprovantes CP On CP.ComprovanteTP=G.ComprovanteTP Left Join PlanoPagto PP On PP.Plano=G.Plano
 Left Join CDC CC On CC.CDCNr=G.CDCNr Left Join Projeto PJ On PJ.ProjetoNr=G.ProjetoNr Left Join FormaPagto FP On FP.FormaPagtoNr=G.FormaPagtoNr
 Left Join Usuarios U On U.UsuarioNr=G.UserAlt
 Where G.PVendaNr=:PVendaNr: And G.ColaboradorNr=:ColaboradorNr: And G.ComprovanteTP=:ComprovanteTP: And G.ComprovanteSerie=:ComprovanteSerie:
 And G.ComprovanteNr=:ComprovanteNr:', 'PVendaNr,ColaboradorNr,ComprovanteTP,ComprovanteSerie,ComprovanteNr'),
('Pagar', 'Titulos', N'Títulos da conta a pagar',
 N'Select PT.PagarNr, PT.Parcela, PT.TituloNr, PT.TituloTP, T.Titulo, T.TituloAP, Concat(T.TituloAP,'' '',PT.TituloNr) Titulox, PT.Emissao, PT.Vencimento,
 PT.DTRecorrencia, PT.Valor, IsNull(PT.OutrosAcrescimos,0) OutrosAcrescimos, IsNull(PT.Abatimento,0) Abatimento, PT.Complemento, IsNull(PT.Multa,0) Multa,
 IsNull(PT.JuroDia,0) JuroDia, IsNull(PT.Descontopg,0) Descontopg, IsNull(PT.DiasLimite,0) DiasLimite, IsNull(BC.PrazoJurosMulta,0) PrazoJurosMulta,
 IsNull(PT.vMulta,0) vMulta, IsNull(PT.vJuroDia,0) vJuroDia, IsNull(PT.vDesconto,0) vDesconto, PT.BancoContaNr, BC.BancoNr, BC.ContaBancaria,
 PT.FormaPagtoNr, FP.FormaPagto, PT.RecebidoEm, IsNull(PT.ValorRecebido,0) ValorRecebido, IsNull(PT.PerdaFin,0) PerdaFin, 0 parcial, PT.AcordoNr,
 PT.CTTransacaoNr, PT.CTJuroMultaNr, PT.CTDescontoNr, PT.CTTaxaNr
 From PGTitulos PT Left Join Titulos T On T.TituloTP=PT.TituloTP Left Join BancoConta BC On BC.BancoContaNr=PT.BancoContaNr
 Left Join FormaPagto FP On FP.FormaPagtoNr=PT.FormaPagtoNr
 Where PT.PagarNr=:PagarNr: :xWhere: Order By PT.Parcela', 'PagarNr,xWhere')
GO

-- Stored queries of the payment settlement dialog (CPBaixa); parameters are its fields (@name).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('CPBaixa', 'PVendaNr', N'Empresa', N'Select PVenda From PVenda Where PVendaNr=@PVendaNr', 'PVendaNr'),
('CPBaixa', 'FormaPagtoNr', N'Forma de pagamento', N'Select FormaPagto, ExigeDoc From FormaPagto Where FormaPagtoNr=@FormaPagtoNr', 'FormaPagtoNr'),
('CPBaixa', 'BrwFormaPagto', N'Formas de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Order By FormaPagto', ''),
('CPBaixa', 'ContaBancaria', N'Conta bancária do pagamento e sua operação de tarifa',
 N'Select BC.BancoContaNr, BC.BancoNr, B.Banco, BC.ContaBancaria, BC.OperacaoTR, IsNull(BC.PrazoJurosMulta,0) PrazoJurosMulta
 From BancoConta BC Left Join Banco B On B.BancoNr=BC.BancoNr
 Where BC.ContaBancaria=@ContaBancaria Or (@ContaBancaria='''' And BC.BancoContaNr=@BancoContaNr)', 'ContaBancaria,BancoContaNr'),
('CPBaixa', 'BrwConta', N'Contas bancárias',
 N'Select BC.BancoContaNr, BC.BancoNr, BC.ContaBancaria, B.Banco From BancoConta BC Left Join Banco B On B.BancoNr=BC.BancoNr Order By BC.BancoNr, BC.ContaBancaria', '')
GO

-- Stored queries of the manual bank movement screen (BancoLanc).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('BancoLanc', 'BancoNr', N'Banco', N'Select Banco From Banco Where BancoNr=:BancoNr:', 'BancoNr'),
('BancoLanc', 'BrwBanco', N'Bancos', N'Select BancoNr, Banco From Banco Order By BancoNr', ''),
('BancoLanc', 'ContaBancaria', N'Conta bancária, sua empresa e sua operação de tarifa',
 N'Select BC.BancoContaNr, BC.OperacaoTR, BC.PVendaNr, P.PVenda From BancoConta BC Left Join PVenda P On P.PVendaNr=BC.PVendaNr
 Where BC.BancoNr=:BancoNr: And BC.ContaBancaria=:ContaBancaria:', 'BancoNr,ContaBancaria'),
('BancoLanc', 'BrwConta', N'Contas do banco', N'Select ContaBancaria, AgenciaNr, Tipo From BancoConta Where BancoNr=:BancoNr: Order By ContaBancaria', 'BancoNr'),
('BancoLanc', 'PVendaNr', N'Empresa', N'Select PVenda From PVenda Where PVendaNr=:PVendaNr:', 'PVendaNr'),
('BancoLanc', 'BrwPVenda', N'Empresas', N'Select PVendaNr, PVenda From PVenda Order By PVenda', ''),
('BancoLanc', 'CDCNr', N'Centro de custo', N'Select DSCDC From CDC Where CDCNr=:CDCNr:', 'CDCNr'),
('BancoLanc', 'BrwCDC', N'Centros de custo', N'Select CDCNr, CDC, DSCDC From CDC Order By CDC', ''),
('BancoLanc', 'OperacaoTP', N'Operação bancária', N'Select Operacao, DC From OperacaoBancaria Where OperacaoTP=:OperacaoTP:', 'OperacaoTP'),
('BancoLanc', 'BrwOperacao', N'Operações bancárias', N'Select OperacaoTP, Operacao From OperacaoBancaria Order By OperacaoTP', ''),
('BancoLanc', 'BancoNrcp', N'Banco destino', N'Select Banco Bancocp From Banco Where BancoNr=:BancoNrcp:', 'BancoNrcp'),
('BancoLanc', 'BrwBancocp', N'Bancos', N'Select BancoNr, Banco From Banco Order By BancoNr', ''),
('BancoLanc', 'ContaBancariacp', N'Conta bancária destino',
 N'Select BancoContaNr BancoContaNrcp From BancoConta Where BancoNr=:BancoNrcp: And ContaBancaria=:ContaBancariacp:', 'BancoNrcp,ContaBancariacp'),
('BancoLanc', 'BrwContacp', N'Contas do banco destino', N'Select ContaBancaria, AgenciaNr, Tipo From BancoConta Where BancoNr=:BancoNrcp: Order By ContaBancaria', 'BancoNrcp'),
('BancoLanc', 'FormaPagtoNr', N'Forma de pagamento', N'Select FormaPagto, ExigeDoc From FormaPagto Where FormaPagtoNr=:FormaPagtoNr:', 'FormaPagtoNr'),
('BancoLanc', 'BrwFormaPagto', N'Formas de pagamento', N'Select FormaPagtoNr, FormaPagto From FormaPagto Order By FormaPagto', ''),
('BancoLanc', 'FormaPagtoDoc', N'Operação que já lançou o documento',
 N'Select Top 1 OPBancariaNr OPBancariaX From BancoMV Where BancoContaNr=:BancoContaNr: And FormaPagtoNr=:FormaPagtoNr: And FormaPagtoDoc=:FormaPagtoDoc:',
 'BancoContaNr,FormaPagtoNr,FormaPagtoDoc')
GO

-- Stored queries of the closed bank periods screen (FechBancario); parameters are its fields (@name).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('FechBancario', 'BancoNr', N'Banco', N'Select Banco From Banco Where BancoNr=@BancoNr', 'BancoNr'),
('FechBancario', 'BrwBanco', N'Bancos', N'Select BancoNr, Banco From Banco Order By BancoNr', ''),
('FechBancario', 'ContaBancaria', N'Conta bancária', N'Select BancoContaNr From BancoConta Where BancoNr=@BancoNr And ContaBancaria=@ContaBancaria', 'BancoNr,ContaBancaria'),
('FechBancario', 'BrwConta', N'Contas do banco', N'Select ContaBancaria, AgenciaNr, Tipo From BancoConta Where BancoNr=@BancoNr Order By ContaBancaria', 'BancoNr')
GO

-- Stored queries of the bank reconciliation screen (Conciliacao): lookups, the balance recalculation and the
-- searches (Numero = sum of the filled filters' qnumber: account 1, from 2, until 4, cleared 8, to clear 16)
-- over the template M, whose running balances follow how a movement reaches the account: cleared on its day
-- (OPCompensacao = its own number) or by a later clearing entry (the original points to a higher number, the
-- entry back to it) counts in Saldo; until then a credit counts in Vinculado and a debit in Emitidos.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam, Modelo) VALUES
('Conciliacao', 'BancoNr', N'Banco', N'Select BancoNr, Banco From Banco Where BancoNr=@BancoNr', 'BancoNr', NULL, NULL),
('Conciliacao', 'BrwBanco', N'Bancos', N'Select BancoNr, Banco From Banco Order By BancoNr', '', NULL, NULL),
('Conciliacao', 'ContaBancaria', N'Conta bancária e sua posição',
 N'Select BancoContaNr, ContaBancaria, Tipo, IsNull(Saldo,0) Saldo, IsNull(Credito,0) Credito, IsNull(Vinculado,0) Vinculado, IsNull(Emitidos,0) Emitidos From BancoConta Where BancoNr=@BancoNr And ContaBancaria=@ContaBancaria',
 'BancoNr,ContaBancaria', NULL, NULL),
('Conciliacao', 'CHMovimento', N'Créditos e débitos da conta por dia até [Ate] (gráfico CHConciliacao)', N'Select Concat(Right(Concat(''0'', Day(Lancamento)), 2), ''/'', Right(Concat(''0'', Month(Lancamento)), 2)) Dia, Sum(Case When Valor>0 Then Valor Else 0 End) Creditos, Sum(Case When Valor<0 Then -Valor Else 0 End) Debitos
 From BancoMV Where BancoContaNr=@BancoContaNr And Lancamento<=@Ate Group By Lancamento Order By Lancamento', 'BancoContaNr,Ate', NULL, NULL),
('Conciliacao', 'R', N'Relatório dos lançamentos da conta até [Ate] (Relatorios\Conciliacao.rdlc)', N'Select MV.Lancamento, OB.Operacao, FP.FormaPagto, MV.Favorecido, MV.Historico, MV.Valor, MV.Compensacao
 From BancoMV MV Left Join OperacaoBancaria OB On OB.OperacaoTP=MV.OperacaoTP Left Join FormaPagto FP On FP.FormaPagtoNr=MV.FormaPagtoNr
 Where MV.BancoContaNr=@BancoContaNr And MV.Lancamento<=@Ate Order By MV.OPBancariaNr', 'BancoContaNr,Ate', NULL, NULL),
('Conciliacao', 'BrwConta', N'Contas do banco', N'Select ContaBancaria, AgenciaNr, Tipo From BancoConta Where BancoNr=@BancoNr Order By ContaBancaria', 'BancoNr', NULL, NULL),
('Conciliacao', 'Recalcula', N'Saldo, emitidos e vinculado da conta pelos seus lançamentos', N'Select IsNull(Sum(Case When MV.OPCompensacao>0 And MV.OPCompensacao<=MV.OPBancariaNr Then MV.Valor Else 0 End),0) Saldo,
 IsNull(Sum(Case When MV.DC=0 Then 0 When IsNull(MV.OPCompensacao,0)=0 Or MV.OPCompensacao>MV.OPBancariaNr Then -MV.Valor When MV.OPCompensacao<MV.OPBancariaNr Then MV.Valor Else 0 End),0) Emitidos,
 IsNull(Sum(Case When MV.DC<>0 Then 0 When IsNull(MV.OPCompensacao,0)=0 Or MV.OPCompensacao>MV.OPBancariaNr Then MV.Valor When MV.OPCompensacao<MV.OPBancariaNr Then -MV.Valor Else 0 End),0) Vinculado
 From BancoMV MV Where MV.BancoContaNr=@BancoContaNr', 'BancoContaNr', NULL, NULL),
('Conciliacao', 'M', N'Lançamentos da conta com saldos acumulados (modelo)', N'Select M.* From (Select MV.OPBancariaNr, IsNull(MV.OPOrigem,0) OPOrigem, MV.BancoContaNr, MV.BancoContaNrcp, MV.OperacaoTP, OB.Operacao, MV.DC, MV.Valor, MV.Lancamento, MV.Compensacao, IsNull(MV.OPCompensacao,0) OPCompensacao, IsNull(MV.OPEstorno,0) OPEstorno, MV.Estorno, FP.FormaPagto, MV.FormaPagtoDoc, MV.Favorecido, MV.Historico,
 Sum(Case When MV.OPCompensacao>0 And MV.OPCompensacao<=MV.OPBancariaNr Then MV.Valor Else 0 End) Over (Order By MV.OPBancariaNr Rows Unbounded Preceding) SaldoDia,
 Sum(Case When MV.DC<>0 Then 0 When IsNull(MV.OPCompensacao,0)=0 Or MV.OPCompensacao>MV.OPBancariaNr Then MV.Valor When MV.OPCompensacao<MV.OPBancariaNr Then -MV.Valor Else 0 End) Over (Order By MV.OPBancariaNr Rows Unbounded Preceding) SaldoVinc,
 Sum(Case When MV.DC=0 Then 0 When IsNull(MV.OPCompensacao,0)=0 Or MV.OPCompensacao>MV.OPBancariaNr Then -MV.Valor When MV.OPCompensacao<MV.OPBancariaNr Then MV.Valor Else 0 End) Over (Order By MV.OPBancariaNr Rows Unbounded Preceding) SaldoEmit
 From BancoMV MV Left Join OperacaoBancaria OB On OB.OperacaoTP=MV.OperacaoTP Left Join FormaPagto FP On FP.FormaPagtoNr=MV.FormaPagtoNr
 Where MV.BancoContaNr=@BancoContaNr And MV.Lancamento<=@Ate) M Where :Wherex: Order By M.OPBancariaNr', '', NULL, NULL),
('Conciliacao', '5', N'Lançamentos todos da conta até [Ate]', N'1=1', 'BancoContaNr,Ate', N'{"layout":"GRConciliacao","header":"Conciliação - [Banco] / [ContaBancaria] até [Ate]","fixedcol":"OPBancariaNr","rowtotal":1,"colresize":"Historico","xorder":",OPBancariaNr","botoeira":"Compensar,Estornar,Historico,Saldo,Fechar,Excel,Grafico,Relatorio","chart":"CHConciliacao"}', 'M'),
('Conciliacao', '13', N'Lançamentos compensados da conta até [Ate]', N'M.OPCompensacao>0', 'BancoContaNr,Ate', N'{"layout":"GRConciliacao","header":"Conciliação - [Banco] / [ContaBancaria] até [Ate]","fixedcol":"OPBancariaNr","rowtotal":1,"colresize":"Historico","xorder":",OPBancariaNr","botoeira":"Compensar,Estornar,Historico,Saldo,Fechar,Excel,Grafico,Relatorio","chart":"CHConciliacao"}', 'M'),
('Conciliacao', '21', N'Lançamentos a compensar da conta até [Ate]', N'M.OPCompensacao=0', 'BancoContaNr,Ate', N'{"layout":"GRConciliacao","header":"Conciliação - [Banco] / [ContaBancaria] até [Ate]","fixedcol":"OPBancariaNr","rowtotal":1,"colresize":"Historico","xorder":",OPBancariaNr","botoeira":"Compensar,Estornar,Historico,Saldo,Fechar,Excel,Grafico,Relatorio","chart":"CHConciliacao"}', 'M'),
('Conciliacao', '29', N'Lançamentos todos da conta até [Ate]', N'1=1', 'BancoContaNr,Ate', N'{"layout":"GRConciliacao","header":"Conciliação - [Banco] / [ContaBancaria] até [Ate]","fixedcol":"OPBancariaNr","rowtotal":1,"colresize":"Historico","xorder":",OPBancariaNr","botoeira":"Compensar,Estornar,Historico,Saldo,Fechar,Excel,Grafico,Relatorio","chart":"CHConciliacao"}', 'M'),
('Conciliacao', '7', N'Lançamentos todos da conta de [De] a [Ate]', N'M.Lancamento>=@De And 1=1', 'BancoContaNr,De,Ate', N'{"layout":"GRConciliacao","header":"Conciliação - [Banco] / [ContaBancaria] de [De] a [Ate]","fixedcol":"OPBancariaNr","rowtotal":1,"colresize":"Historico","xorder":",OPBancariaNr","botoeira":"Compensar,Estornar,Historico,Saldo,Fechar,Excel,Grafico,Relatorio","chart":"CHConciliacao"}', 'M'),
('Conciliacao', '15', N'Lançamentos compensados da conta de [De] a [Ate]', N'M.Lancamento>=@De And M.OPCompensacao>0', 'BancoContaNr,De,Ate', N'{"layout":"GRConciliacao","header":"Conciliação - [Banco] / [ContaBancaria] de [De] a [Ate]","fixedcol":"OPBancariaNr","rowtotal":1,"colresize":"Historico","xorder":",OPBancariaNr","botoeira":"Compensar,Estornar,Historico,Saldo,Fechar,Excel,Grafico,Relatorio","chart":"CHConciliacao"}', 'M'),
('Conciliacao', '23', N'Lançamentos a compensar da conta de [De] a [Ate]', N'M.Lancamento>=@De And M.OPCompensacao=0', 'BancoContaNr,De,Ate', N'{"layout":"GRConciliacao","header":"Conciliação - [Banco] / [ContaBancaria] de [De] a [Ate]","fixedcol":"OPBancariaNr","rowtotal":1,"colresize":"Historico","xorder":",OPBancariaNr","botoeira":"Compensar,Estornar,Historico,Saldo,Fechar,Excel,Grafico,Relatorio","chart":"CHConciliacao"}', 'M'),
('Conciliacao', '31', N'Lançamentos todos da conta de [De] a [Ate]', N'M.Lancamento>=@De And 1=1', 'BancoContaNr,De,Ate', N'{"layout":"GRConciliacao","header":"Conciliação - [Banco] / [ContaBancaria] de [De] a [Ate]","fixedcol":"OPBancariaNr","rowtotal":1,"colresize":"Historico","xorder":",OPBancariaNr","botoeira":"Compensar,Estornar,Historico,Saldo,Fechar,Excel,Grafico,Relatorio","chart":"CHConciliacao"}', 'M')
GO

-- Stored queries of the payables desk (Pagadoria): look-ups and the searches (Numero = sum of the filled filters'
-- qnumber: company 1, supplier 2, from 4, until 8; then the view: A to pay (not in an agreement), P paid) over the
-- template T; [Periodo] is
-- the date the search runs on (Vencimento or Emissao).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam, Modelo) VALUES
('Pagadoria', 'PVendaNr', N'Empresa', N'Select PVenda From PVenda Where PVendaNr=@PVendaNr', 'PVendaNr', NULL, NULL),
('Pagadoria', 'BrwPVenda', N'Empresas', N'Select PVendaNr, PVenda From PVenda Order By PVenda', '', NULL, NULL),
('Pagadoria', 'ColaboradorNr', N'Fornecedor', N'Select Colaborador From Colaborador Where ColaboradorNr=@ColaboradorNr', 'ColaboradorNr', NULL, NULL),
('Pagadoria', 'BrwColaborador', N'Fornecedores', N'Select ColaboradorNr, Colaborador From Colaborador Order By Colaborador', '', NULL, NULL),
('Pagadoria', 'T', N'Títulos a pagar (modelo)', N'Select PT.PagarNr, PT.Parcela, PT.TituloNr, Concat(T.TituloAP, '' '', PT.TituloNr) Titulox, P.PVendaNr, P.Referencia, C.Colaborador, PT.Emissao, PT.Vencimento, PT.Valor, IsNull(PT.OutrosAcrescimos,0) OutrosAcrescimos, IsNull(PT.Abatimento,0) Abatimento, IsNull(PT.Multa,0) Multa, IsNull(PT.JuroDia,0) JuroDia, IsNull(PT.Descontopg,0) DescontoPG, IsNull(PT.DiasLimite,0) DiasLimite, PT.Valor+IsNull(PT.OutrosAcrescimos,0)-IsNull(PT.Abatimento,0) vlReceber, IsNull(PT.vMulta,0) vMulta, IsNull(PT.vJuroDia,0) vJuroDia, IsNull(PT.vDesconto,0) vDesconto, IsNull(PT.ValorRecebido,0) ValorRecebido, PT.RecebidoEm, Cast(IsNull(PT.PagtoAprovado,0) As bit) PagtoAprovado, U.Usuario AprovadoPor, PT.AprovadoEm, PT.FormaPagtoNr, FP.FormaPagto, PT.BancoContaNr, BC.ContaBancaria, PT.Complemento, Cast(IsNull(PT.EProtesto,0) As bit) EProtesto, PT.CTTransacaoNr, PC.ContaContabil CTTransacao, P.ProjetoNr, P.CDCNr
 From PGTitulos PT Inner Join Pagar P On P.PagarNr=PT.PagarNr Left Join Titulos T On T.TituloTP=PT.TituloTP Left Join Colaborador C On C.ColaboradorNr=P.ColaboradorNr
 Left Join FormaPagto FP On FP.FormaPagtoNr=PT.FormaPagtoNr Left Join BancoConta BC On BC.BancoContaNr=PT.BancoContaNr Left Join Usuarios U On U.UsuarioNr=PT.AprovadoPor
 Left Join PlanoConta PC On PC.ContaContabilNr=PT.CTTransacaoNr
 Where P.PVendaNr=@PVendaNr And IsNull(P.Cancelado,0)=0 And :Wherex: Order By PT.Vencimento, PT.PagarNr, PT.Parcela', '', NULL, NULL),
('Pagadoria', '1_A', N'Títulos a pagar da empresa', N'PT.RecebidoEm Is Null And PT.AcordoNr Is Null', 'PVendaNr', N'{"layout":"GRPagadoria","header":"Títulos a pagar - [PVenda]","fixedcol":"Titulox","rowtotal":1,"colresize":"Colaborador","callfunction":"spancolumns","xorder":",PagarNr","botoeira":"Baixar,Aprovar,Reprovar,Protestar,Acordo,Origem,Relatorio,Excel"}', 'T'),
('Pagadoria', '3_A', N'Títulos a pagar da empresa - [Colaborador]', N'PT.RecebidoEm Is Null And PT.AcordoNr Is Null And P.ColaboradorNr=@ColaboradorNr', 'PVendaNr,ColaboradorNr', N'{"layout":"GRPagadoria","header":"Títulos a pagar - [PVenda] - [Colaborador]","fixedcol":"Titulox","rowtotal":1,"colresize":"Colaborador","callfunction":"spancolumns","xorder":",PagarNr","botoeira":"Baixar,Aprovar,Reprovar,Protestar,Acordo,Origem,Relatorio,Excel"}', 'T'),
('Pagadoria', '13_A', N'Títulos a pagar da empresa - [De] a [Ate]', N'PT.RecebidoEm Is Null And PT.AcordoNr Is Null And PT.[Periodo] Between @De And @Ate', 'PVendaNr,De,Ate', N'{"layout":"GRPagadoria","header":"Títulos a pagar - [PVenda] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"colresize":"Colaborador","callfunction":"spancolumns","xorder":",PagarNr","botoeira":"Baixar,Aprovar,Reprovar,Protestar,Acordo,Origem,Relatorio,Excel"}', 'T'),
('Pagadoria', '15_A', N'Títulos a pagar da empresa - [Colaborador] - [De] a [Ate]', N'PT.RecebidoEm Is Null And PT.AcordoNr Is Null And P.ColaboradorNr=@ColaboradorNr And PT.[Periodo] Between @De And @Ate', 'PVendaNr,ColaboradorNr,De,Ate', N'{"layout":"GRPagadoria","header":"Títulos a pagar - [PVenda] - [Colaborador] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"colresize":"Colaborador","callfunction":"spancolumns","xorder":",PagarNr","botoeira":"Baixar,Aprovar,Reprovar,Protestar,Acordo,Origem,Relatorio,Excel"}', 'T'),
('Pagadoria', '1_P', N'Títulos pagos da empresa', N'Not PT.RecebidoEm Is Null', 'PVendaNr', N'{"layout":"GRPagadoria","header":"Títulos pagos - [PVenda]","fixedcol":"Titulox","rowtotal":1,"colresize":"Colaborador","callfunction":"spancolumns","xorder":",PagarNr","botoeira":"Origem,Relatorio,Excel"}', 'T'),
('Pagadoria', '3_P', N'Títulos pagos da empresa - [Colaborador]', N'Not PT.RecebidoEm Is Null And P.ColaboradorNr=@ColaboradorNr', 'PVendaNr,ColaboradorNr', N'{"layout":"GRPagadoria","header":"Títulos pagos - [PVenda] - [Colaborador]","fixedcol":"Titulox","rowtotal":1,"colresize":"Colaborador","callfunction":"spancolumns","xorder":",PagarNr","botoeira":"Origem,Relatorio,Excel"}', 'T'),
('Pagadoria', '13_P', N'Títulos pagos da empresa - [De] a [Ate]', N'Not PT.RecebidoEm Is Null And PT.[Periodo] Between @De And @Ate', 'PVendaNr,De,Ate', N'{"layout":"GRPagadoria","header":"Títulos pagos - [PVenda] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"colresize":"Colaborador","callfunction":"spancolumns","xorder":",PagarNr","botoeira":"Origem,Relatorio,Excel"}', 'T'),
('Pagadoria', '15_P', N'Títulos pagos da empresa - [Colaborador] - [De] a [Ate]', N'Not PT.RecebidoEm Is Null And P.ColaboradorNr=@ColaboradorNr And PT.[Periodo] Between @De And @Ate', 'PVendaNr,ColaboradorNr,De,Ate', N'{"layout":"GRPagadoria","header":"Títulos pagos - [PVenda] - [Colaborador] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"colresize":"Colaborador","callfunction":"spancolumns","xorder":",PagarNr","botoeira":"Origem,Relatorio,Excel"}', 'T')
GO

-- Stored queries of the collection desk (Cobranca): look-ups, the account a boleto is issued from with the engine's
-- settings (ACBrBoleto.xml maps its columns), the title a boleto is built from, and the searches (Numero = sum of the
-- filled filters' notify: company 1, customer 2, from 4, until 8; then the view: 1 to receive (not in an agreement),
-- 3 received, 7 all, 9 cancelled) over the template T. TituloNovo (Receber, Pagar) is the installment a settlement's balance copies.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam, Modelo) VALUES
('Cobranca', 'PVendaNr', N'Empresa', N'Select PVenda From PVenda Where PVendaNr=:PVendaNr:', 'PVendaNr', NULL, NULL),
('Cobranca', 'BrwPVenda', N'Empresas', N'Select PVendaNr, PVenda From PVenda Order By PVenda', '', NULL, NULL),
('Cobranca', 'ColaboradorNr', N'Cliente', N'Select Colaborador From Colaborador Where ColaboradorNr=:ColaboradorNr:', 'ColaboradorNr', NULL, NULL),
('Cobranca', 'BrwColaborador', N'Clientes', N'Select ColaboradorNr, Colaborador From Colaborador Order By Colaborador', '', NULL, NULL),
('Cobranca', 'BancoNrb', N'Banco do boleto', N'Select Banco Bancob From Banco Where BancoNr=:BancoNrb:', 'BancoNrb', NULL, NULL),
('Cobranca', 'BrwBanco', N'Bancos', N'Select BancoNr, Banco From Banco Order By BancoNr', '', NULL, NULL),
('Cobranca', 'ContaBancariab', N'Conta do boleto e seus dados de cobrança', N'Select BC.BancoContaNr BancoContaNrb, IsNull(BC.BOFormaPagtoNr,-1) BOFormaPagtoNr, Right(Concat(''000'', BC.BancoNr),3) [Banco.Numero], BC.ContaBancaria [Conta.Conta], BC.Cedente [Cedente.Nome], BC.CNPJCedente [Cedente.CNPJCPF], BC.AgenciaNr [Cedente.Agencia], BC.AgenciaDV [Cedente.AgenciaDigito], BC.ContaBancaria [Cedente.Conta], BC.ContaDV [Cedente.ContaDigito], IsNull(BC.CodigoCedente, Concat(BC.AgenciaNr, BC.ContaBancaria)) [Cedente.CodigoCedente], BC.Convenio [Cedente.Convenio], BC.Carteira [Cedente.Carteira]
 From BancoConta BC Where BC.BancoNr=:BancoNrb: And BC.ContaBancaria=:ContaBancariab:', 'BancoNrb,ContaBancariab', NULL, NULL),
('Cobranca', 'BrwConta', N'Contas do banco', N'Select ContaBancaria, AgenciaNr, Tipo From BancoConta Where BancoNr=:BancoNrb: Order By ContaBancaria', 'BancoNrb', NULL, NULL),
('Cobranca', 'Boleto', N'Título e pagador de um boleto', N'Select RT.ReceberNr, RT.Parcela, R.PVendaNr, IsNull(BC.BancoNr,0) BancoNr, IsNull(RT.NossoNum,0) NossoNumero, IsNull(RT.Complemento, N''Não receber após 30 dias do vencimento.'') Mensagem, Concat(RT.ReceberNr, Right(Concat(''0000'', Cast(RT.Parcela*100 As int)),4)) nCodigoSeg, Concat(T.TituloAP, '' '', RT.TituloNr) [Titulo.NumeroDocumento], RT.Emissao [Titulo.DataDocumento], RT.Vencimento [Titulo.Vencimento], RT.Valor+IsNull(RT.OutrosAcrescimos,0)-IsNull(RT.Abatimento,0) [Titulo.ValorDocumento], Round(RT.Valor*IsNull(RT.JuroDia,0)/100,2) [Titulo.ValorMoraJuros], N''Pagável em qualquer banco até o vencimento'' [Titulo.LocalPagamento], C.Colaborador [Sacado.Nome], C.CNPJCPF [Sacado.CNPJCPF], C.EMailC [Sacado.Email], C.Numeroc [Sacado.Numero]
 From RCTitulos RT Inner Join Receber R On R.ReceberNr=RT.ReceberNr Left Join BancoConta BC On BC.BancoContaNr=RT.BancoContaNr
 Left Join Titulos T On T.TituloTP=RT.TituloTP Left Join Colaborador C On C.ColaboradorNr=R.ColaboradorNr
 Where RT.ReceberNr=:ReceberNr: And RT.Parcela=:Parcela:', 'ReceberNr,Parcela', NULL, NULL),
('Cobranca', 'T', N'Títulos a receber (modelo)', N'Select RT.ReceberNr, RT.Parcela, Concat(T.TituloAP, '' '', RT.TituloNr) Titulox, C.Colaborador, R.Referencia referencia, RT.Emissao, RT.Vencimento, RT.Valor, IsNull(RT.OutrosAcrescimos,0) OutrosAcrescimos, IsNull(RT.Abatimento,0) Abatimento, RT.Valor+IsNull(RT.OutrosAcrescimos,0)-IsNull(RT.Abatimento,0) vlReceber, FP.FormaPagto, RT.NossoNum, RT.RecebidoEm, IsNull(RT.ValorRecebido,0) ValorRecebido, R.PVendaNr, RT.FormaPagtoNr, BC.BancoNr, RT.BancoContaNr, BC.ContaBancaria, IsNull(C.EMailC,'''') EMails, IsNull(RT.Multa,0) Multa, IsNull(RT.JuroDia,0) JuroDia, IsNull(RT.Descontopg,0) DescontoPG, IsNull(RT.DiasLimite,0) DiasLimite, IsNull(RT.vJuroDia,0) vJuroDia, IsNull(RT.vMulta,0) vMulta, IsNull(RT.vDesconto,0) vDesconto, IsNull(RT.EProtesto,0) EProtesto, RT.OPBancariaNr, PC.ContaContabil CTTransacao, PJ.Projeto, R.CDCNr
 From RCTitulos RT Inner Join Receber R On R.ReceberNr=RT.ReceberNr Left Join Titulos T On T.TituloTP=RT.TituloTP Left Join Colaborador C On C.ColaboradorNr=R.ColaboradorNr
 Left Join FormaPagto FP On FP.FormaPagtoNr=RT.FormaPagtoNr Left Join BancoConta BC On BC.BancoContaNr=RT.BancoContaNr
 Left Join PlanoConta PC On PC.ContaContabilNr=RT.CTTransacaoNr Left Join Projeto PJ On PJ.ProjetoNr=R.ProjetoNr
 Where R.PVendaNr=:PVendaNr: And :Wherex: Order By :xorder:', '', NULL, NULL),
('Cobranca', '1_1', N'Títulos a receber da empresa', N'RT.RecebidoEm Is Null And RT.AcordoNr Is Null And R.Cancelado=0', 'PVendaNr', N'{"layout":"CBAReceber","header":"Títulos a receber - [PVenda]","fixedcol":"Titulox","rowtotal":1,"baixa":true,"boleto":true,"acordo":true,"protesto":true,"report":"Cobranca.rdlc","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '3_1', N'Títulos a receber da empresa - [Colaborador]', N'RT.RecebidoEm Is Null And RT.AcordoNr Is Null And R.Cancelado=0 And R.ColaboradorNr=:ColaboradorNr:', 'PVendaNr,ColaboradorNr', N'{"layout":"CBAReceber","header":"Títulos a receber - [PVenda] - [Colaborador]","fixedcol":"Titulox","rowtotal":1,"baixa":true,"boleto":true,"acordo":true,"protesto":true,"report":"Cobranca.rdlc","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '13_1', N'Títulos a receber da empresa - [De] a [Ate]', N'RT.RecebidoEm Is Null And RT.AcordoNr Is Null And R.Cancelado=0 And RT.Vencimento Between :De: And :Ate:', 'PVendaNr,De,Ate', N'{"layout":"CBAReceber","header":"Títulos a receber - [PVenda] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"baixa":true,"boleto":true,"acordo":true,"protesto":true,"report":"Cobranca.rdlc","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '15_1', N'Títulos a receber da empresa - [Colaborador] - [De] a [Ate]', N'RT.RecebidoEm Is Null And RT.AcordoNr Is Null And R.Cancelado=0 And R.ColaboradorNr=:ColaboradorNr: And RT.Vencimento Between :De: And :Ate:', 'PVendaNr,ColaboradorNr,De,Ate', N'{"layout":"CBAReceber","header":"Títulos a receber - [PVenda] - [Colaborador] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"baixa":true,"boleto":true,"acordo":true,"protesto":true,"report":"Cobranca.rdlc","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '1_3', N'Títulos recebidos da empresa', N'Not RT.RecebidoEm Is Null', 'PVendaNr', N'{"layout":"CBAReceber","header":"Títulos recebidos - [PVenda]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"Cobranca.rdlc","xorder":"RT.RecebidoEm, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '3_3', N'Títulos recebidos da empresa - [Colaborador]', N'Not RT.RecebidoEm Is Null And R.ColaboradorNr=:ColaboradorNr:', 'PVendaNr,ColaboradorNr', N'{"layout":"CBAReceber","header":"Títulos recebidos - [PVenda] - [Colaborador]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"Cobranca.rdlc","xorder":"RT.RecebidoEm, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '13_3', N'Títulos recebidos da empresa - [De] a [Ate]', N'Not RT.RecebidoEm Is Null And RT.RecebidoEm Between :De: And :Ate:', 'PVendaNr,De,Ate', N'{"layout":"CBAReceber","header":"Títulos recebidos - [PVenda] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"Cobranca.rdlc","xorder":"RT.RecebidoEm, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '15_3', N'Títulos recebidos da empresa - [Colaborador] - [De] a [Ate]', N'Not RT.RecebidoEm Is Null And R.ColaboradorNr=:ColaboradorNr: And RT.RecebidoEm Between :De: And :Ate:', 'PVendaNr,ColaboradorNr,De,Ate', N'{"layout":"CBAReceber","header":"Títulos recebidos - [PVenda] - [Colaborador] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"Cobranca.rdlc","xorder":"RT.RecebidoEm, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '1_7', N'Títulos em geral da empresa', N'1=1', 'PVendaNr', N'{"layout":"CBAReceber","header":"Títulos em geral - [PVenda]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '3_7', N'Títulos em geral da empresa - [Colaborador]', N'1=1 And R.ColaboradorNr=:ColaboradorNr:', 'PVendaNr,ColaboradorNr', N'{"layout":"CBAReceber","header":"Títulos em geral - [PVenda] - [Colaborador]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '13_7', N'Títulos em geral da empresa - [De] a [Ate]', N'1=1 And RT.Vencimento Between :De: And :Ate:', 'PVendaNr,De,Ate', N'{"layout":"CBAReceber","header":"Títulos em geral - [PVenda] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '15_7', N'Títulos em geral da empresa - [Colaborador] - [De] a [Ate]', N'1=1 And R.ColaboradorNr=:ColaboradorNr: And RT.Vencimento Between :De: And :Ate:', 'PVendaNr,ColaboradorNr,De,Ate', N'{"layout":"CBAReceber","header":"Títulos em geral - [PVenda] - [Colaborador] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '1_9', N'Títulos cancelados da empresa', N'R.Cancelado<>0', 'PVendaNr', N'{"layout":"CBAReceber","header":"Títulos cancelados - [PVenda]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '3_9', N'Títulos cancelados da empresa - [Colaborador]', N'R.Cancelado<>0 And R.ColaboradorNr=:ColaboradorNr:', 'PVendaNr,ColaboradorNr', N'{"layout":"CBAReceber","header":"Títulos cancelados - [PVenda] - [Colaborador]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '13_9', N'Títulos cancelados da empresa - [De] a [Ate]', N'R.Cancelado<>0 And RT.Vencimento Between :De: And :Ate:', 'PVendaNr,De,Ate', N'{"layout":"CBAReceber","header":"Títulos cancelados - [PVenda] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T'),
('Cobranca', '15_9', N'Títulos cancelados da empresa - [Colaborador] - [De] a [Ate]', N'R.Cancelado<>0 And R.ColaboradorNr=:ColaboradorNr: And RT.Vencimento Between :De: And :Ate:', 'PVendaNr,ColaboradorNr,De,Ate', N'{"layout":"CBAReceber","header":"Títulos cancelados - [PVenda] - [Colaborador] - [De] a [Ate]","fixedcol":"Titulox","rowtotal":1,"baixa":false,"boleto":false,"acordo":false,"protesto":false,"report":"","xorder":"RT.Vencimento, RT.ReceberNr, RT.Parcela"}', 'T')
GO
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Receber', 'TituloNovo', N'Parcela que o saldo de uma baixa copia', N'Select * From RCTitulos Where ReceberNr=:ReceberNr: And Parcela=:Parcela:', 'ReceberNr,Parcela'),
('Pagar', 'TituloNovo', N'Parcela que o saldo de uma baixa copia', N'Select * From PGTitulos Where PagarNr=:PagarNr: And Parcela=:Parcela:', 'PagarNr,Parcela')
GO
-- The reports of the payables and collection desks (their Relatorio rows in 900-sistema.sql: Pagadoria.rdlc,
-- Cobranca.rdlc): the titles to pay or paid, to receive or received, of the company, of the supplier or customer
-- when given and due in the period when given (the fields of the screen: PVendaNr, ColaboradorNr, De, Ate).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Pagadoria', 'R1', N'Relatório dos títulos a pagar', N'Select Concat(T.TituloAP, '' '', PT.TituloNr) Titulo, C.Colaborador, D.Referencia, PT.Vencimento, PT.Valor+IsNull(PT.OutrosAcrescimos,0)-IsNull(PT.Abatimento,0) Valor, PT.RecebidoEm, IsNull(PT.ValorRecebido,0) ValorRecebido
 From PGTitulos PT Inner Join Pagar D On D.PagarNr=PT.PagarNr Left Join Titulos T On T.TituloTP=PT.TituloTP Left Join Colaborador C On C.ColaboradorNr=D.ColaboradorNr
 Where D.PVendaNr=:PVendaNr: And IsNull(D.Cancelado,0)=0 And PT.RecebidoEm Is Null And PT.AcordoNr Is Null And (:ColaboradorNr: Is Null Or D.ColaboradorNr=:ColaboradorNr:)
 And (:De: Is Null Or PT.Vencimento>=:De:) And (:Ate: Is Null Or PT.Vencimento<=:Ate:) Order By PT.Vencimento, PT.PagarNr, PT.Parcela', 'PVendaNr,ColaboradorNr,De,Ate'),
('Pagadoria', 'R2', N'Relatório dos títulos pagos', N'Select Concat(T.TituloAP, '' '', PT.TituloNr) Titulo, C.Colaborador, D.Referencia, PT.Vencimento, PT.Valor+IsNull(PT.OutrosAcrescimos,0)-IsNull(PT.Abatimento,0) Valor, PT.RecebidoEm, IsNull(PT.ValorRecebido,0) ValorRecebido
 From PGTitulos PT Inner Join Pagar D On D.PagarNr=PT.PagarNr Left Join Titulos T On T.TituloTP=PT.TituloTP Left Join Colaborador C On C.ColaboradorNr=D.ColaboradorNr
 Where D.PVendaNr=:PVendaNr: And IsNull(D.Cancelado,0)=0 And Not PT.RecebidoEm Is Null And (:ColaboradorNr: Is Null Or D.ColaboradorNr=:ColaboradorNr:)
 And (:De: Is Null Or PT.Vencimento>=:De:) And (:Ate: Is Null Or PT.Vencimento<=:Ate:) Order By PT.Vencimento, PT.PagarNr, PT.Parcela', 'PVendaNr,ColaboradorNr,De,Ate'),
('Cobranca', 'R1', N'Relatório dos títulos a receber', N'Select Concat(T.TituloAP, '' '', RT.TituloNr) Titulo, C.Colaborador, D.Referencia, RT.Vencimento, RT.Valor+IsNull(RT.OutrosAcrescimos,0)-IsNull(RT.Abatimento,0) Valor, RT.RecebidoEm, IsNull(RT.ValorRecebido,0) ValorRecebido
 From RCTitulos RT Inner Join Receber D On D.ReceberNr=RT.ReceberNr Left Join Titulos T On T.TituloTP=RT.TituloTP Left Join Colaborador C On C.ColaboradorNr=D.ColaboradorNr
 Where D.PVendaNr=:PVendaNr: And IsNull(D.Cancelado,0)=0 And RT.RecebidoEm Is Null And RT.AcordoNr Is Null And (:ColaboradorNr: Is Null Or D.ColaboradorNr=:ColaboradorNr:)
 And (:De: Is Null Or RT.Vencimento>=:De:) And (:Ate: Is Null Or RT.Vencimento<=:Ate:) Order By RT.Vencimento, RT.ReceberNr, RT.Parcela', 'PVendaNr,ColaboradorNr,De,Ate'),
('Cobranca', 'R2', N'Relatório dos títulos recebidos', N'Select Concat(T.TituloAP, '' '', RT.TituloNr) Titulo, C.Colaborador, D.Referencia, RT.Vencimento, RT.Valor+IsNull(RT.OutrosAcrescimos,0)-IsNull(RT.Abatimento,0) Valor, RT.RecebidoEm, IsNull(RT.ValorRecebido,0) ValorRecebido
 From RCTitulos RT Inner Join Receber D On D.ReceberNr=RT.ReceberNr Left Join Titulos T On T.TituloTP=RT.TituloTP Left Join Colaborador C On C.ColaboradorNr=D.ColaboradorNr
 Where D.PVendaNr=:PVendaNr: And IsNull(D.Cancelado,0)=0 And Not RT.RecebidoEm Is Null And (:ColaboradorNr: Is Null Or D.ColaboradorNr=:ColaboradorNr:)
 And (:De: Is Null Or RT.Vencimento>=:De:) And (:Ate: Is Null Or RT.Vencimento<=:Ate:) Order By RT.Vencimento, RT.ReceberNr, RT.Parcela', 'PVendaNr,ColaboradorNr,De,Ate'),
('Cobranca', 'BrwReport', N'Relatórios da pesquisa', N'Select Descricao, Report, Params From Relatorio Where Form=''Cobranca'' And CharIndex(:PesquisaNr:, Path)>0 Order By Descricao', 'PesquisaNr')
GO
-- The swap dialogs of Cobranca and Pagadoria (EDTrocaConta, EDTrocaProjeto, EDTrocaCDC): the accounts, project or
-- cost centre their fields take, by number, and the lists to pick them from.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('EDTroca', 'CTTransacaoNr', N'Conta de transação', N'Select Concat(ContaContabil, '' '', Descricao) CTTransacaoD From PlanoConta Where ContaContabilNr=@CTTransacaoNr', 'CTTransacaoNr'),
('EDTroca', 'BrwCTTransacaoNr', N'Contas', N'Select ContaContabilNr CTTransacaoNr, ContaContabil, Concat(ContaContabil, '' '', Descricao) CTTransacaoD From PlanoConta Order By ContaContabil', ''),
('EDTroca', 'CTJuroMultaNr', N'Conta de juros e multa', N'Select Concat(ContaContabil, '' '', Descricao) CTJuroMultaD From PlanoConta Where ContaContabilNr=@CTJuroMultaNr', 'CTJuroMultaNr'),
('EDTroca', 'BrwCTJuroMultaNr', N'Contas', N'Select ContaContabilNr CTJuroMultaNr, ContaContabil, Concat(ContaContabil, '' '', Descricao) CTJuroMultaD From PlanoConta Order By ContaContabil', ''),
('EDTroca', 'CTDescontoNr', N'Conta de desconto', N'Select Concat(ContaContabil, '' '', Descricao) CTDescontoD From PlanoConta Where ContaContabilNr=@CTDescontoNr', 'CTDescontoNr'),
('EDTroca', 'BrwCTDescontoNr', N'Contas', N'Select ContaContabilNr CTDescontoNr, ContaContabil, Concat(ContaContabil, '' '', Descricao) CTDescontoD From PlanoConta Order By ContaContabil', ''),
('EDTroca', 'CTTaxaNr', N'Conta de taxa', N'Select Concat(ContaContabil, '' '', Descricao) CTTaxaD From PlanoConta Where ContaContabilNr=@CTTaxaNr', 'CTTaxaNr'),
('EDTroca', 'BrwCTTaxaNr', N'Contas', N'Select ContaContabilNr CTTaxaNr, ContaContabil, Concat(ContaContabil, '' '', Descricao) CTTaxaD From PlanoConta Order By ContaContabil', ''),
('EDTroca', 'ProjetoNr', N'Projeto', N'Select DSProjeto From Projeto Where ProjetoNr=@ProjetoNr', 'ProjetoNr'),
('EDTroca', 'BrwProjetoNr', N'Projetos', N'Select ProjetoNr, Projeto, DSProjeto From Projeto Order By Projeto', ''),
('EDTroca', 'CDCNr', N'Centro de custo', N'Select DSCDC From CDC Where CDCNr=@CDCNr', 'CDCNr'),
('EDTroca', 'BrwCDCNr', N'Centros de custo', N'Select CDCNr, CDC, DSCDC From CDC Order By CDC', '')
GO
-- The folder of the boletos and CNAB files (4000): remittances go to <folder>\CNABREM\<bank>\<account>\<yyyy-m>.
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo) VALUES
(4000, 0, 'Boletos\', N'Pasta dos boletos e arquivos CNAB', 'String', N'Financeiro')
GO

-- Stored queries of the bank return screen (CNABRetorno): look-ups, the title of a nosso número, the bank movement a
-- receipt or fee posts and the account balances they change (a pending fee counts in Emitidos, as a debit); the
-- statements break the line after their first word, as GetQuery hands out no text holding 'insert ' or 'update '.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('CNABRetorno', 'BancoNr', N'Banco', N'Select Banco From Banco Where BancoNr=:BancoNr:', 'BancoNr'),
('CNABRetorno', 'BrwBanco', N'Bancos', N'Select BancoNr, Banco From Banco Order By BancoNr', ''),
('CNABRetorno', 'ContaBancaria', N'Conta bancária, sua operação de tarifa e conta contábil',
 N'Select BancoContaNr, OperacaoTR, ContaContabilNr From BancoConta Where BancoNr=:BancoNr: And ContaBancaria=:ContaBancaria:', 'BancoNr,ContaBancaria'),
('CNABRetorno', 'BrwConta', N'Contas do banco', N'Select ContaBancaria, AgenciaNr, Tipo From BancoConta Where BancoNr=:BancoNr: Order By ContaBancaria', 'BancoNr'),
('CNABRetorno', 'ACNossoNumero', N'Título do nosso número na conta', N'Select Concat(T.TituloAP, '' '', RT.TituloNr) Titulo, C.Colaborador, RT.Vencimento, RT.Valor, RT.Valor+IsNull(RT.OutrosAcrescimos,0)-IsNull(RT.Abatimento,0) ValorReceber, RT.ReceberNr, RT.Parcela, RT.Complemento complemento, R.PVendaNr, P.PVenda, RT.ArqRet, RT.RecebidoEm RecebidoEmx, R.Cancelado
 From RCTitulos RT Inner Join Receber R On R.ReceberNr=RT.ReceberNr Left Join Titulos T On T.TituloTP=RT.TituloTP
 Left Join Colaborador C On C.ColaboradorNr=R.ColaboradorNr Left Join PVenda P On P.PVendaNr=R.PVendaNr
 Where RT.BancoContaNr=:BancoContaNr: And RT.NossoNum=:NossoNumero:', ''),
('CNABRetorno', 'InsBancoMV', N'Lançamento bancário do recebimento ou da tarifa', N'Insert
Into BancoMV (OPBancariaNr, OPOrigem, BancoContaNr, PVendaNr, OperacaoTP, DC, Valor, Lancamento, Vencimento, Compensacao, OPCompensacao, Favorecido, Historico, FormaPagtoNr, FormaPagtoDoc, ContaContabilNr, Cadastrado, UserCad)
 Values (:OPBancariaNr:, :OPOrigem:, :BancoContaNr:, :PVendaNr:, :OperacaoTP:, :DC:, :Valor:, :Lancamento:, :Vencimento:, :Compensacao:, :OPCompensacao:, :Favorecido:, :Historico:, :FormaPagtoNr:, :FormaPagtoDoc:, :ContaContabilNr:, :StringAudit:)', ''),
('BancoConta', 'UPEmitConta', N'Tarifa a compensar nos emitidos da conta', N'UPDate
BancoConta Set Emitidos=IsNull(Emitidos,0)-(:valor:) Where BancoContaNr=:bancocontanr:', ''),
('BancoConta', 'UPSaldoConta', N'Valor no saldo da conta', N'UPDate
BancoConta Set Saldo=IsNull(Saldo,0)+(:valor:) Where BancoContaNr=:bancocontanr:', ''),
('BancoConta', 'UPVincConta', N'Valor a compensar no vinculado da conta', N'UPDate
BancoConta Set Vinculado=IsNull(Vinculado,0)+(:valor:) Where BancoContaNr=:bancocontanr:', '')
GO
