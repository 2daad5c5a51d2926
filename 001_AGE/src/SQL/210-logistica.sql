-- Logistics: supply contracts with their products and day-by-day delivery plan, the lots
-- of an order, stock reserved for orders, loads (romaneios) and their picking; the counters, stored
-- queries and settings of those screens.

-- A supply contract (ContratoVenda screen) of a company (PVendaNr) to a customer, numbered per serie
-- by the Contadores document 'ContratoVenda' of company 0; Inicio is set when it starts (planning and
-- orders follow), Termino when it is closed. The order fields (seller, price table, plan, payment,
-- operation, use, presence, freight, delivery address) are copied into the orders made from its plan.
CREATE TABLE ContratoVenda (
    Serie smallint NOT NULL,
    ContratoNr decimal(12, 0) NOT NULL,
    PVendaNr int NOT NULL,
    ColaboradorNr int NOT NULL,
    VendedorNr int NULL,
    TabelaPrecoNr int NULL,
    Plano nvarchar(30) NULL,
    FormaPagtoNr int NULL,
    OperacaoNr int NULL,
    UsoNr int NULL,
    TransacaoNr int NULL,
    Transporte int NULL,
    PedidoCliente nvarchar(20) NULL,
    EmitidoEm datetime NOT NULL,
    TerminoP datetime NULL,
    Inicio datetime NULL,
    Termino datetime NULL,
    eCodLog int NULL,
    ENumero nvarchar(10) NULL,
    EComplemento nvarchar(60) NULL,
    Recebedor nvarchar(60) NULL,
    VMercadoria decimal(18, 2) NULL,
    PesoLiquido decimal(18, 4) NULL,
    PesoBruto decimal(18, 4) NULL,
    UsuarioNr int NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_ContratoVenda PRIMARY KEY (Serie, ContratoNr)
)
GO
-- The products of a contract, numbered 1, 2… (Item) as the contract screen saves them.
CREATE TABLE ContratoVItem (
    Serie smallint NOT NULL,
    ContratoNr decimal(12, 0) NOT NULL,
    Item int NOT NULL,
    ProdutoNr int NOT NULL,
    Qtde decimal(18, 4) NOT NULL,
    PrecoVenda decimal(18, 4) NULL,
    VMercadoria decimal(18, 2) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_ContratoVItem PRIMARY KEY (Serie, ContratoNr, Item)
)
GO
CREATE INDEX IX_ContratoVItem_Produto ON ContratoVItem (ProdutoNr)
GO
-- The delivery plan of a contract (PlanEntrega): the quantity of a product for a day; PedidoNr -1
-- (SeriePedido '') while no order was made from it, else the order's serie and number.
CREATE TABLE ContratoVPlan (
    Serie smallint NOT NULL,
    ContratoNr decimal(12, 0) NOT NULL,
    ProdutoNr int NOT NULL,
    Dia datetime NOT NULL,
    Qtde decimal(18, 4) NOT NULL,
    SeriePedido nvarchar(10) NOT NULL DEFAULT '',
    PedidoNr float NOT NULL DEFAULT -1,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL
)
GO
CREATE INDEX IX_ContratoVPlan_Contrato ON ContratoVPlan (Serie, ContratoNr, ProdutoNr, Dia)
GO

INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'ContratoVenda', 1, N'Contrato de Fornecimento', N'0')
GO

-- ContratoVenda (old-style; :name: takes the control's or grid cell's value): company, contract,
-- customer (with its seller, price table and payment), seller, price table, plan, payment, the lists
-- of operations, uses, presence and freight, the delivery address by CEP, a product (price of the
-- contract's table, else of the company) and the product list, the contract's products (QtdePF:
-- planned, Saldo: still to plan), planned quantity of a product (the item's delete), the orders made
-- from the plan and their count, and the reports of the screen.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('ContratoVenda', 'PVendaNr', N'Empresa', N'Select PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr And UP.UsuarioNr=:UsuarioNr: Where PV.PVendaNr=:PVendaNr:', 'PVendaNr,UsuarioNr'),
('ContratoVenda', 'BrwPVenda', N'Empresas', N'Select PV.PVendaNr,PV.NomeCurto PVenda From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr And UP.UsuarioNr=:UsuarioNr: Order By PV.PVendaNr', 'UsuarioNr'),
('ContratoVenda', 'ContratoNr', N'Contrato', N'Select C.PVendaNr,PV.NomeCurto PVenda,C.ColaboradorNr,CL.Colaborador,C.VendedorNr,VD.Colaborador Vendedor,C.TabelaPrecoNr,TP.Tabela,C.Plano,PP.Descricao,C.FormaPagtoNr,FP.FormaPagto,C.OperacaoNr,OP.Operacao,C.UsoNr,US.Uso,C.TransacaoNr,IP.Transacao DIndPres,C.Transporte,Case C.Transporte When 0 Then N''Por conta do emitente'' When 1 Then N''Por conta do destinatário'' When 2 Then N''Por conta de terceiros'' When 9 Then N''Sem transporte'' End DTransporte,C.PedidoCliente,C.EmitidoEm,C.TerminoP,C.Inicio,C.Termino,C.eCodLog,Format(E.CEP,''00000-000'') ECEP,Concat(E.Logradouro,'' '',E.Endereco) EEndereco,E.Bairro EBairro,M.Municipio EMunicipio,M.UF EUF,C.ENumero,C.EComplemento,C.Recebedor,C.UsuarioNr From ContratoVenda C Inner Join PVenda PV On PV.PVendaNr=C.PVendaNr Inner Join Colaborador CL On CL.ColaboradorNr=C.ColaboradorNr Left Join Colaborador VD On VD.ColaboradorNr=C.VendedorNr Left Join TabelaPreco TP On TP.TabelaPrecoNr=C.TabelaPrecoNr Left Join PlanoPagto PP On PP.Plano=C.Plano Left Join FormaPagto FP On FP.FormaPagtoNr=C.FormaPagtoNr Left Join OperacaoCVP OP On OP.MovimentoNr=1 And OP.OperacaoNr=C.OperacaoNr Left Join CFOPUso US On US.UsoNr=C.UsoNr Left Join IndPres IP On IP.TransacaoNr=C.TransacaoNr Left Join Endereco E On E.CodLog=C.eCodLog Left Join Municipio M On M.MunicipioNr=E.MunicipioNr Where C.Serie=:Serie: And C.ContratoNr=:ContratoNr:', 'Serie,ContratoNr'),
('ContratoVenda', 'BrwContrato', N'Contratos', N'Select C.ContratoNr,CL.Colaborador,C.EmitidoEm From ContratoVenda C Inner Join Colaborador CL On CL.ColaboradorNr=C.ColaboradorNr Where C.Serie=:Serie: Order By C.ContratoNr Desc', 'Serie'),
('ContratoVenda', 'ColaboradorNr', N'Cliente', N'Select CL.Colaborador,CT.VendedorNr,VD.Colaborador Vendedor,Case When CT.VendedorNr Is Not Null And IsNull(VD.Vender,0)=0 Then 1 Else 0 End SuspensoE,CT.TabelaPrecoNr,TP.Tabela,Cast(CT.ProdTabela As Int) ProdTabela,CT.FormaPagtoNr,FP.FormaPagto From Colaborador CL Inner Join Cliente CT On CT.ColaboradorNr=CL.ColaboradorNr Left Join Colaborador VD On VD.ColaboradorNr=CT.VendedorNr Left Join TabelaPreco TP On TP.TabelaPrecoNr=CT.TabelaPrecoNr Left Join FormaPagto FP On FP.FormaPagtoNr=CT.FormaPagtoNr Where CL.ColaboradorNr=:ColaboradorNr:', 'ColaboradorNr'),
('ContratoVenda', 'BrwColaborador', N'Clientes', N'Select CL.ColaboradorNr,CL.Colaborador From Colaborador CL Inner Join Cliente CT On CT.ColaboradorNr=CL.ColaboradorNr Order By CL.Colaborador', ''),
('ContratoVenda', 'VendedorNr', N'Vendedor', N'Select Colaborador Vendedor From Colaborador Where ColaboradorNr=:VendedorNr: And EhEquipe=1 And Vender=1', 'VendedorNr'),
('ContratoVenda', 'TabelaPrecoNr', N'Tabela de preço', N'Select Tabela From TabelaPreco Where TabelaPrecoNr=:TabelaPrecoNr: And Suspensa=0', 'TabelaPrecoNr'),
('ContratoVenda', 'Plano', N'Plano de pagamento', N'Select Descricao From PlanoPagto Where Plano=:Plano:', 'Plano'),
('ContratoVenda', 'BrwPlano', N'Planos de pagamento', N'Select Plano,Descricao From PlanoPagto Order By Plano', ''),
('ContratoVenda', 'FormaPagtoNr', N'Forma de pagamento', N'Select FormaPagto From FormaPagto Where FormaPagtoNr=:FormaPagtoNr:', 'FormaPagtoNr'),
('ContratoVenda', 'BrwOperacao', N'Operações de venda', N'Select Operacao,OperacaoNr From OperacaoCVP Where MovimentoNr=1 And comercial=1 Order By Operacao', ''),
('ContratoVenda', 'BrwUso', N'Usos', N'Select Uso,UsoNr From CFOPUso Where UsoNr>0 Order By Uso', ''),
('ContratoVenda', 'BrwIndPres', N'Indicadores de presença', N'Select Transacao DIndPres,TransacaoNr From IndPres Where Suspenso=0 Order By Transacao', ''),
('ContratoVenda', 'BrwTransporte', N'Modalidades de frete', N'Select N''Por conta do emitente'' DTransporte,0 Transporte Union All Select N''Por conta do destinatário'',1 Union All Select N''Por conta de terceiros'',2 Union All Select N''Sem transporte'',9', ''),
('ContratoVenda', 'ECEP', N'Endereço de entrega pelo CEP', N'Select Top 1 E.CodLog eCodLog,Concat(E.Logradouro,'' '',E.Endereco) EEndereco,E.Bairro EBairro,M.Municipio EMunicipio,M.UF EUF From Endereco E Inner Join Municipio M On M.MunicipioNr=E.MunicipioNr Where E.CEP=:ECEP: Order By E.CodLog', 'ECEP'),
('ContratoVenda', 'Produto', N'Produto', N'Select PD.Codigo,PD.Produto,IsNull(PD.UNCom,PD.UReduzida) Unidade,PD.ProdutoNr,0.0 Qtde,IsNull(TI.PrecoVenda,IsNull(PE.PrecoVenda,0)) PrecoVenda,0.0 Saldo,0.0 QtdePF,0.0 LoteMinimo,0.0 LoteMultiplo,IsNull(PD.PesoLiquido,0) PesoLiquido,IsNull(PD.PesoBruto,0) PesoBruto,0.0 GPesoLiquido,0.0 GPesoBruto,0.0 vMercadoria From Produto PD Left Join ProdutoEmpresa PE On PE.ProdutoNr=PD.ProdutoNr And PE.PVendaNr=:PVendaNr: Left Join TabelaPrecoItem TI On TI.ProdutoNr=PD.ProdutoNr And TI.PVendaNr=:PVendaNr: And TI.TabelaPrecoNr=:TabelaPrecoNr: Where PD.Codigo=:Codigo: And IsNull(PE.Suspenso,0)=0', 'PVendaNr,TabelaPrecoNr'),
('ContratoVenda', 'BrwProduto', N'Produtos', N'Select Codigo,Produto From Produto Where Codigo Like :Codigo:_% Or Produto Like :Codigo:_% Order By Codigo', 'Codigo'),
('ContratoVenda', 'Itens', N'Produtos do contrato', N'Select PD.Codigo,PD.Produto,IsNull(PD.UNCom,PD.UReduzida) Unidade,IT.ProdutoNr,IT.Qtde,IsNull(IT.PrecoVenda,0) PrecoVenda,IT.Qtde-IsNull(P.Qtde,0) Saldo,IsNull(P.Qtde,0) QtdePF,0.0 LoteMinimo,0.0 LoteMultiplo,IsNull(PD.PesoLiquido,0) PesoLiquido,IsNull(PD.PesoBruto,0) PesoBruto,Round(IsNull(PD.PesoLiquido,0)*IT.Qtde,4) GPesoLiquido,Round(IsNull(PD.PesoBruto,0)*IT.Qtde,4) GPesoBruto,Round(IsNull(IT.PrecoVenda,0)*IT.Qtde,2) vMercadoria From ContratoVItem IT Inner Join Produto PD On PD.ProdutoNr=IT.ProdutoNr Left Join (Select ProdutoNr,Sum(Qtde) Qtde From ContratoVPlan Where Serie=:Serie: And ContratoNr=:ContratoNr: Group By ProdutoNr) P On P.ProdutoNr=IT.ProdutoNr Where IT.Serie=:Serie: And IT.ContratoNr=:ContratoNr: Order By IT.Item', 'Serie,ContratoNr'),
('ContratoVenda', 'Planejado', N'Quantidade planejada do produto', N'Select Count(*) From ContratoVPlan Where Serie=:Serie: And ContratoNr=:ContratoNr: And ProdutoNr=:ProdutoNr:', 'Serie,ContratoNr,ProdutoNr'),
('ContratoVenda', 'PedidosLista', N'Pedidos do contrato', N'Select PV.Serie SeriePedido,PV.PedidoNr,PV.EmitidoEm,PV.PrevisaoEntrega,PV.VMercadoria,PV.PesoBruto From PedidoVenda PV Where Exists(Select 1 From ContratoVPlan CP Where CP.Serie=:Serie: And CP.ContratoNr=:ContratoNr: And CP.SeriePedido=Cast(PV.Serie As nvarchar(10)) And CP.PedidoNr=PV.PedidoNr) Order By PV.PedidoNr', 'Serie,ContratoNr'),
('ContratoVenda', 'Pedidos', N'Quantos pedidos do contrato', N'Select Count(*) From (Select SeriePedido,PedidoNr From ContratoVPlan Where Serie=:Serie: And ContratoNr=:ContratoNr: And PedidoNr<>-1 Group By SeriePedido,PedidoNr) X', 'Serie,ContratoNr'),
('ContratoVenda', 'Relatorios', N'Relatórios do contrato', N'Select Descricao,Report,Params From Relatorio Where Form=:Form: Order By Descricao', 'Form'),
('ContratoVenda', 'R_Contrato', N'Contrato (relatório)', N'Select C.Serie,C.ContratoNr,C.EmitidoEm,C.TerminoP,C.Inicio,C.Termino,PV.PVenda,CL.Colaborador,C.PedidoCliente,C.VMercadoria,C.PesoBruto From ContratoVenda C Inner Join PVenda PV On PV.PVendaNr=C.PVendaNr Inner Join Colaborador CL On CL.ColaboradorNr=C.ColaboradorNr Where C.Serie=:Serie: And C.ContratoNr=:ContratoNr:', 'Serie,ContratoNr'),
('ContratoVenda', 'R_Itens', N'Produtos do contrato (relatório)', N'Select IT.Item,PD.Codigo,PD.Produto,IT.Qtde,IT.PrecoVenda,IT.VMercadoria,IT.Qtde-IsNull((Select Sum(P.Qtde) From ContratoVPlan P Where P.Serie=IT.Serie And P.ContratoNr=IT.ContratoNr And P.ProdutoNr=IT.ProdutoNr),0) Saldo From ContratoVItem IT Inner Join Produto PD On PD.ProdutoNr=IT.ProdutoNr Where IT.Serie=:Serie: And IT.ContratoNr=:ContratoNr: Order By IT.Item', 'Serie,ContratoNr')
GO

-- PlanEntrega (old-style): a started, open contract with what its orders take from it (company,
-- customer, seller, price table, plan, payment, operation, use, presence, freight, delivery
-- address), the contracts that can be planned, and the plan of its products over De..Ate: the
-- contract quantity, the balance before the period (ISaldo, from Saldo: what is not planned after
-- Ate), what was planned before De, one column per day (:ptCols:, yyyyMMdd; an ordered quantity is
-- negative) and the row total.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('PlanEntrega', 'ContratoNr', N'Contrato iniciado', N'Select C.PVendaNr,PV.NomeCurto PVenda,C.ColaboradorNr,CL.Colaborador,C.EmitidoEm EmissaoContrato,C.Inicio,C.TerminoP,C.VendedorNr,C.TabelaPrecoNr,C.Plano,C.FormaPagtoNr,C.OperacaoNr,OP.Operacao,C.UsoNr,US.Uso,C.TransacaoNr,C.Transporte,Case C.Transporte When 0 Then N''Por conta do emitente'' When 1 Then N''Por conta do destinatário'' When 2 Then N''Por conta de terceiros'' When 9 Then N''Sem transporte'' End DTransporte,C.PedidoCliente,C.eCodLog,Format(E.CEP,''00000-000'') ECEP,Concat(E.Logradouro,'' '',E.Endereco) EEndereco,E.Bairro EBairro,M.Municipio EMunicipio,M.UF EUF,C.ENumero,C.EComplemento From ContratoVenda C Inner Join PVenda PV On PV.PVendaNr=C.PVendaNr Inner Join Colaborador CL On CL.ColaboradorNr=C.ColaboradorNr Left Join OperacaoCVP OP On OP.MovimentoNr=1 And OP.OperacaoNr=C.OperacaoNr Left Join CFOPUso US On US.UsoNr=C.UsoNr Left Join Endereco E On E.CodLog=C.eCodLog Left Join Municipio M On M.MunicipioNr=E.MunicipioNr Where C.Serie=:Serie: And C.ContratoNr=:ContratoNr: And C.Inicio Is Not Null And C.Termino Is Null', 'Serie,ContratoNr'),
('PlanEntrega', 'BrwContrato', N'Contratos iniciados', N'Select C.ContratoNr,CL.Colaborador,C.Inicio From ContratoVenda C Inner Join Colaborador CL On CL.ColaboradorNr=C.ColaboradorNr Where C.Serie=:Serie: And C.Inicio Is Not Null And C.Termino Is Null Order By C.ContratoNr Desc', 'Serie'),
('PlanEntrega', 'Itens', N'Planejamento dos produtos do contrato', N'Select Codigo,Produto,ProdutoNr,Qtde,Saldo,ISaldo,Anterior,:ptCols:,0.0 Total From (Select PD.Codigo,PD.Produto,IT.ProdutoNr,IT.Qtde,IT.Qtde-IsNull((Select Sum(X.Qtde) From ContratoVPlan X Where X.Serie=IT.Serie And X.ContratoNr=IT.ContratoNr And X.ProdutoNr=IT.ProdutoNr And X.Dia>:Ate:),0) Saldo,0.0 ISaldo,IsNull((Select Sum(X.Qtde) From ContratoVPlan X Where X.Serie=IT.Serie And X.ContratoNr=IT.ContratoNr And X.ProdutoNr=IT.ProdutoNr And X.Dia<:De:),0) Anterior,CP.Dia,Case When CP.PedidoNr=-1 Then CP.Qtde Else -CP.Qtde End Qtd From ContratoVItem IT Inner Join Produto PD On PD.ProdutoNr=IT.ProdutoNr Left Join ContratoVPlan CP On CP.Serie=IT.Serie And CP.ContratoNr=IT.ContratoNr And CP.ProdutoNr=IT.ProdutoNr And CP.Dia Between :De: And :Ate: Where IT.Serie=:Serie: And IT.ContratoNr=:ContratoNr:) S PIVOT (Sum(Qtd) For Dia In (:ptCols:)) P Order By Codigo', 'Serie,ContratoNr,De,Ate')
GO

-- The stock lots of an order's items (PVLote; ReservaEstoque writes them with the reservation):
-- how much of item Item leaves from lot nLote.
CREATE TABLE PedidoLote (
    PVendaNr int NOT NULL,
    MovimentoNr int NOT NULL,
    Serie smallint NOT NULL,
    PedidoNr float NOT NULL,
    Item int NOT NULL,
    nLote nvarchar(30) NOT NULL,
    Qtde decimal(18, 4) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_PedidoLote PRIMARY KEY (Serie, PedidoNr, Item, nLote)
)
GO

-- PVLote (old-style): the order (shipped when it has a shipping date, reserved when its stock was
-- reserved), its items, their lots, the lots of the item's product in stock at the order's company,
-- and the open sale orders.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('PVLote', 'PedidoNr', N'Pedido de venda', N'Select PV.PVendaNr,PV.MovimentoNr,PV.ColaboradorNr,CL.Colaborador,Case When PV.DTEmbarque Is Null Then 0 Else 1 End Embarcado,IsNull(PV.Reservado,0) Reservado From PedidoVenda PV Inner Join Colaborador CL On CL.ColaboradorNr=PV.ColaboradorNr Where PV.Serie=:Serie: And PV.PedidoNr=:PedidoNr: And PV.MovimentoNr=1', 'Serie,PedidoNr'),
('PVLote', 'BrwPedido', N'Pedidos de venda a embarcar', N'Select PV.PedidoNr,CL.Colaborador,PV.EmitidoEm From PedidoVenda PV Inner Join Colaborador CL On CL.ColaboradorNr=PV.ColaboradorNr Where PV.Serie=:Serie: And PV.MovimentoNr=1 And PV.DTEmbarque Is Null Order By PV.PedidoNr Desc', 'Serie'),
('PVLote', 'Itens', N'Itens do pedido', N'Select IT.Item,PD.Codigo,PD.Produto,IT.Qtde,IT.ProdutoNr From PedidoVItem IT Inner Join Produto PD On PD.ProdutoNr=IT.ProdutoNr Where IT.Serie=:Serie: And IT.PedidoNr=:PedidoNr: Order By IT.Item', 'Serie,PedidoNr'),
('PVLote', 'Lotes', N'Lotes dos itens do pedido', N'Select nLote,Qtde,Item From PedidoLote Where Serie=:Serie: And PedidoNr=:PedidoNr: Order By Item,nLote', 'Serie,PedidoNr'),
('PVLote', 'BrwLote', N'Lotes do produto em estoque', N'Select E.nLote,EL.Local,E.EstoqueFisico-E.EstoqueReservado Disponivel,E.dVal From Estoque E Inner Join EstoqueLocal EL On EL.LocalNr=E.LocalNr Where E.PVendaNr=:PVendaNr: And E.Ano=0 And E.ProdutoNr=:ProdutoNr: And IsNull(E.nLote,'''')<>'''' And E.EstoqueFisico>E.EstoqueReservado Order By E.dVal,E.nLote', 'PVendaNr,ProdutoNr')
GO

-- A load (Romaneios screen): the orders of a company grouped for one delivery run, numbered per
-- serie by the Contadores document 'Romaneio' of company 0; the orders point at it
-- (PedidoVenda.SerieRomaneio/Romaneio) in their delivery order (RomaneioItem). Liberado once
-- released for shipping; DTEmbarque/OEmbarque when shipped (Embarque).
CREATE TABLE Romaneio (
    Serie smallint NOT NULL,
    Romaneio decimal(12, 0) NOT NULL,
    PVendaNr int NOT NULL,
    PrevisaoEntrega datetime NULL,
    TransportadoraNr int NULL,
    ChapaVeiculo nvarchar(10) NULL,
    aFrete decimal(9, 4) NULL,
    FreteCusto decimal(18, 2) NULL,
    PesoBruto decimal(18, 4) NULL,
    Liberado int NOT NULL DEFAULT 0,
    LiberadoEm datetime NULL,
    LiberadoPor int NULL,
    ReabertoEm datetime NULL,
    ReabertoPor int NULL,
    DTEmbarque datetime NULL,
    SerieOEmbarque smallint NULL,
    OEmbarque decimal(12, 0) NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Romaneio PRIMARY KEY (Serie, Romaneio)
)
GO
-- The picking of a load (RomaneioColetor): each scan (Item, in scan order) of a product and lot
-- counted at a stock location.
CREATE TABLE SepCarga (
    PVendaNr int NOT NULL,
    Serie smallint NOT NULL,
    Romaneio decimal(12, 0) NOT NULL,
    Item int NOT NULL,
    LocalNr int NOT NULL,
    ProdutoNr int NOT NULL,
    nLote nvarchar(30) NOT NULL DEFAULT '',
    Qtde decimal(18, 4) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    CONSTRAINT PK_SepCarga PRIMARY KEY (Serie, Romaneio, Item)
)
GO
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'Romaneio', 1, N'Romaneio de Carga', N'0')
GO
-- 4101: a load is released only after its picking matches it (1) or whenever (0).
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo) VALUES
(4101, 0, '1', N'Romaneio liberado somente com separação de carga conferida', 'Int32', N'Vendas')
GO

-- Romaneios (Gestão-style): a search's Numero is the sum of the qnumber of its filled fields
-- (Romaneio 1, company 2, route 4, operations 8, uses 16) on the model P (:Wherex:, the row's own
-- condition; JSONParam: the orders' layout GRRomaneio); Pedidos takes one order into a load
-- (:WhereX:); the products of the searched orders ([#Temp]) with what was picked; the load, its
-- series' loads, company (4101: picking required), route, carrier (a plate is required when it
-- has vehicles), reports and the volume label of an order.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes, JSONParam, Modelo) VALUES
('Romaneio', 'P', N'Pedidos da pesquisa (modelo)', N'Select Row_Number() Over (Order By PV.RomaneioItem,PV.PrevisaoEntrega,PV.Serie,PV.PedidoNr) nRow,PV.PVendaNr,PV.Serie,PV.PedidoNr,PV.EmitidoEm,PV.PrevisaoEntrega,PV.ColaboradorNr,CL.Colaborador,MU.Municipio,MU.UF,IsNull(PV.VMercadoria,0) VMercadoria,IsNull(PV.VMercadoria,0) xMercadoria,IsNull(PV.PesoBruto,0) PesoBruto,IsNull(PV.Frete,0) FreteFechado,IsNull(PV.GeraFrete,1) GeraFrete,Case When IsNull(PV.VMercadoria,0)>0 Then Round(IsNull(PV.FreteCusto,0)*100/PV.VMercadoria,2) Else 0 End aFrete,IsNull(PV.FreteCusto,0) FreteCusto,IsNull(PV.ComprovanteStatus,0) ComprovanteStatus,PV.MovimentoNr,N''%'' ETQVenda From PedidoVenda PV Inner Join Colaborador CL On CL.ColaboradorNr=PV.ColaboradorNr Left Join Endereco ED On ED.CodLog=IsNull(PV.eCodLog,CL.CodLoge) Left Join Municipio MU On MU.MunicipioNr=ED.MunicipioNr Where PV.MovimentoNr=1 And :Wherex: Order By nRow', '', NULL, NULL),
('Romaneio', 'Pedidos', N'Pedido disponível para o romaneio (pedido avulso)', N'Select Row_Number() Over (Order By PV.RomaneioItem,PV.PrevisaoEntrega,PV.Serie,PV.PedidoNr) nRow,PV.PVendaNr,PV.Serie,PV.PedidoNr,PV.EmitidoEm,PV.PrevisaoEntrega,PV.ColaboradorNr,CL.Colaborador,MU.Municipio,MU.UF,IsNull(PV.VMercadoria,0) VMercadoria,IsNull(PV.VMercadoria,0) xMercadoria,IsNull(PV.PesoBruto,0) PesoBruto,IsNull(PV.Frete,0) FreteFechado,IsNull(PV.GeraFrete,1) GeraFrete,Case When IsNull(PV.VMercadoria,0)>0 Then Round(IsNull(PV.FreteCusto,0)*100/PV.VMercadoria,2) Else 0 End aFrete,IsNull(PV.FreteCusto,0) FreteCusto,IsNull(PV.ComprovanteStatus,0) ComprovanteStatus,PV.MovimentoNr,N''%'' ETQVenda From PedidoVenda PV Inner Join Colaborador CL On CL.ColaboradorNr=PV.ColaboradorNr Left Join Endereco ED On ED.CodLog=IsNull(PV.eCodLog,CL.CodLoge) Left Join Municipio MU On MU.MunicipioNr=ED.MunicipioNr Where PV.MovimentoNr=1 And PV.Romaneio Is Null And PV.DTEmbarque Is Null And :WhereX: Order By nRow', '', NULL, NULL),
('Romaneio', '3', N'Pedidos do romaneio', N'PV.PVendaNr=@PVendaNr And PV.SerieRomaneio=@RomaneioSerie And PV.Romaneio=@Romaneio', 'PVendaNr,RomaneioSerie,Romaneio', N'{"layout":"GRRomaneio","header":"Romaneio [RomaneioSerie]-[Romaneio] - [PVenda]","fixedcol":"PedidoNr","rowtotal":1,"colresize":"Colaborador","editrow":1}', N'P'),
('Romaneio', '2', N'Pedidos a embarcar da empresa', N'PV.PVendaNr=@PVendaNr And PV.Romaneio Is Null And PV.DTEmbarque Is Null And CharIndex(Format(IsNull(PV.ComprovanteStatus,0),''000''),@InStatus)>0', 'PVendaNr,InStatus', N'{"layout":"GRRomaneio","header":"Pedidos a embarcar - [PVenda] [HOperacao] [HUso]","fixedcol":"PedidoNr","rowtotal":1,"colresize":"Colaborador","editrow":1}', N'P'),
('Romaneio', '18', N'Pedidos a embarcar da empresa, dos usos', N'PV.PVendaNr=@PVendaNr And PV.Romaneio Is Null And PV.DTEmbarque Is Null And CharIndex(Format(IsNull(PV.ComprovanteStatus,0),''000''),@InStatus)>0 And CharIndex(Format(PV.UsoNr,''000''),@UsoNr)>0', 'PVendaNr,InStatus,UsoNr', N'{"layout":"GRRomaneio","header":"Pedidos a embarcar - [PVenda] [HOperacao] [HUso]","fixedcol":"PedidoNr","rowtotal":1,"colresize":"Colaborador","editrow":1}', N'P'),
('Romaneio', '10', N'Pedidos a embarcar da empresa, das operações', N'PV.PVendaNr=@PVendaNr And PV.Romaneio Is Null And PV.DTEmbarque Is Null And CharIndex(Format(IsNull(PV.ComprovanteStatus,0),''000''),@InStatus)>0 And CharIndex(Concat(Format(PV.MovimentoNr,''00''),Format(PV.OperacaoNr,''000'')),@OperacaoNr)>0', 'PVendaNr,InStatus,OperacaoNr', N'{"layout":"GRRomaneio","header":"Pedidos a embarcar - [PVenda] [HOperacao] [HUso]","fixedcol":"PedidoNr","rowtotal":1,"colresize":"Colaborador","editrow":1}', N'P'),
('Romaneio', '26', N'Pedidos a embarcar da empresa, das operações, dos usos', N'PV.PVendaNr=@PVendaNr And PV.Romaneio Is Null And PV.DTEmbarque Is Null And CharIndex(Format(IsNull(PV.ComprovanteStatus,0),''000''),@InStatus)>0 And CharIndex(Concat(Format(PV.MovimentoNr,''00''),Format(PV.OperacaoNr,''000'')),@OperacaoNr)>0 And CharIndex(Format(PV.UsoNr,''000''),@UsoNr)>0', 'PVendaNr,InStatus,OperacaoNr,UsoNr', N'{"layout":"GRRomaneio","header":"Pedidos a embarcar - [PVenda] [HOperacao] [HUso]","fixedcol":"PedidoNr","rowtotal":1,"colresize":"Colaborador","editrow":1}', N'P'),
('Romaneio', '6', N'Pedidos a embarcar da empresa, da rota', N'PV.PVendaNr=@PVendaNr And PV.Romaneio Is Null And PV.DTEmbarque Is Null And CharIndex(Format(IsNull(PV.ComprovanteStatus,0),''000''),@InStatus)>0 [wRota]', 'PVendaNr,InStatus', N'{"layout":"GRRomaneio","header":"Pedidos a embarcar - [PVenda] [HOperacao] [HUso]","fixedcol":"PedidoNr","rowtotal":1,"colresize":"Colaborador","editrow":1,"callfunction":"CargaRotaPedidos"}', N'P'),
('Romaneio', '22', N'Pedidos a embarcar da empresa, da rota, dos usos', N'PV.PVendaNr=@PVendaNr And PV.Romaneio Is Null And PV.DTEmbarque Is Null And CharIndex(Format(IsNull(PV.ComprovanteStatus,0),''000''),@InStatus)>0 And CharIndex(Format(PV.UsoNr,''000''),@UsoNr)>0 [wRota]', 'PVendaNr,InStatus,UsoNr', N'{"layout":"GRRomaneio","header":"Pedidos a embarcar - [PVenda] [HOperacao] [HUso]","fixedcol":"PedidoNr","rowtotal":1,"colresize":"Colaborador","editrow":1,"callfunction":"CargaRotaPedidos"}', N'P'),
('Romaneio', '14', N'Pedidos a embarcar da empresa, da rota, das operações', N'PV.PVendaNr=@PVendaNr And PV.Romaneio Is Null And PV.DTEmbarque Is Null And CharIndex(Format(IsNull(PV.ComprovanteStatus,0),''000''),@InStatus)>0 And CharIndex(Concat(Format(PV.MovimentoNr,''00''),Format(PV.OperacaoNr,''000'')),@OperacaoNr)>0 [wRota]', 'PVendaNr,InStatus,OperacaoNr', N'{"layout":"GRRomaneio","header":"Pedidos a embarcar - [PVenda] [HOperacao] [HUso]","fixedcol":"PedidoNr","rowtotal":1,"colresize":"Colaborador","editrow":1,"callfunction":"CargaRotaPedidos"}', N'P'),
('Romaneio', '30', N'Pedidos a embarcar da empresa, da rota, das operações, dos usos', N'PV.PVendaNr=@PVendaNr And PV.Romaneio Is Null And PV.DTEmbarque Is Null And CharIndex(Format(IsNull(PV.ComprovanteStatus,0),''000''),@InStatus)>0 And CharIndex(Concat(Format(PV.MovimentoNr,''00''),Format(PV.OperacaoNr,''000'')),@OperacaoNr)>0 And CharIndex(Format(PV.UsoNr,''000''),@UsoNr)>0 [wRota]', 'PVendaNr,InStatus,OperacaoNr,UsoNr', N'{"layout":"GRRomaneio","header":"Pedidos a embarcar - [PVenda] [HOperacao] [HUso]","fixedcol":"PedidoNr","rowtotal":1,"colresize":"Colaborador","editrow":1,"callfunction":"CargaRotaPedidos"}', N'P'),
('Romaneio', 'Produtos', N'Produtos dos pedidos da pesquisa ([#Temp]) e sua separação', N'Select X.LocalNr,EL.Local,PD.Codigo,PD.Produto,X.ProdutoNr,X.nLote,Sum(X.Qtde) Qtde,IsNull((Select Sum(SC.Qtde) From SepCarga SC Where SC.Serie=@RomaneioSerie And SC.Romaneio=@Romaneio And SC.LocalNr=X.LocalNr And SC.ProdutoNr=X.ProdutoNr And SC.nLote=X.nLote),0) Contagem From (Select IsNull(IT.LocalNr,IsNull(PE.LocalNrS,0)) LocalNr,IT.ProdutoNr,IsNull(PL.nLote,IsNull(IT.nLote,'''')) nLote,IsNull(PL.Qtde,IT.Qtde) Qtde From [#Temp] T Inner Join PedidoVItem IT On IT.Serie=T.Serie And IT.PedidoNr=T.PedidoNr Left Join ProdutoEmpresa PE On PE.PVendaNr=T.PVendaNr And PE.ProdutoNr=IT.ProdutoNr Left Join PedidoLote PL On PL.Serie=IT.Serie And PL.PedidoNr=IT.PedidoNr And PL.Item=IT.Item) X Inner Join Produto PD On PD.ProdutoNr=X.ProdutoNr Left Join EstoqueLocal EL On EL.LocalNr=X.LocalNr Group By X.LocalNr,EL.Local,PD.Codigo,PD.Produto,X.ProdutoNr,X.nLote Order By EL.Local,PD.Codigo,X.nLote', 'RomaneioSerie,Romaneio', NULL, NULL),
('Romaneio', 'Romaneio', N'Romaneio', N'Select R.Romaneio,R.PVendaNr,R.PrevisaoEntrega Previsao,R.TransportadoraNr,T.Colaborador Transportadora,Case When Exists(Select 1 From Veiculos V Where V.ColaboradorNr=R.TransportadoraNr) Then 0 Else 1 End NExigePlaca,R.ChapaVeiculo,R.aFrete aFreteR,R.FreteCusto FreteCustoR,R.Liberado,R.DTEmbarque From Romaneio R Left Join Colaborador T On T.ColaboradorNr=R.TransportadoraNr Where R.Serie=@RomaneioSerie And R.Romaneio=@Romaneio', 'RomaneioSerie,Romaneio', NULL, NULL),
('Romaneio', 'Romaneios', N'Romaneios da série', N'Select R.Romaneio,R.PrevisaoEntrega,R.PesoBruto,Case When R.DTEmbarque Is Not Null Then N''Embarcado'' When R.Liberado=1 Then N''Liberado'' Else N''Montado'' End Situacao From Romaneio R Where R.Serie=@RomaneioSerie Order By R.Romaneio Desc', 'RomaneioSerie', NULL, NULL),
('Romaneio', 'Empresa', N'Empresa do usuário', N'Select PV.NomeCurto PVenda,IsNull((Select Max(Personalizacao) From Personal Where PersonalNr=4101 And PVendaNr In (0,PV.PVendaNr)),''1'') SeparaCargaRO From PVenda PV Inner Join UsuarioPVenda UP On UP.PVendaNr=PV.PVendaNr And UP.UsuarioNr=@UsuarioNr Where PV.PVendaNr=@PVendaNr', 'PVendaNr,UsuarioNr', NULL, NULL),
('Romaneio', 'PedidosLivres', N'Pedidos da empresa fora de romaneio', N'Select PV.Serie,PV.PedidoNr,CL.Colaborador,PV.PrevisaoEntrega From PedidoVenda PV Inner Join Colaborador CL On CL.ColaboradorNr=PV.ColaboradorNr Where PV.PVendaNr=@PVendaNr And PV.MovimentoNr=1 And PV.Romaneio Is Null And PV.DTEmbarque Is Null Order By PV.PedidoNr', 'PVendaNr', NULL, NULL),
('Romaneio', 'Rota', N'Rota', N'Select Rota From Rotas Where RotaNr=@RotaNr', 'RotaNr', NULL, NULL),
('Romaneio', 'Rotas', N'Rotas', N'Select RotaNr,Rota From Rotas Order By Rota', '', NULL, NULL),
('Romaneio', 'Transportadora', N'Transportadora e se exige placa', N'Select Colaborador Transportadora,Case When Exists(Select 1 From Veiculos V Where V.ColaboradorNr=C.ColaboradorNr) Then 0 Else 1 End NExigePlaca From Colaborador C Where C.ColaboradorNr=@TransportadoraNr', 'TransportadoraNr', NULL, NULL),
('Romaneio', 'Placas', N'Veículos da transportadora', N'Select ChapaVeiculo,UF From Veiculos Where ColaboradorNr=@TransportadoraNr Order By ChapaVeiculo', 'TransportadoraNr', NULL, NULL),
('Romaneio', 'Relatorios', N'Relatórios do romaneio', N'Select Descricao,Report,Params From Relatorio Where Form=:Form: Order By Descricao', 'Form', NULL, NULL),
('Romaneio', 'R_Romaneio', N'Romaneio (relatório)', N'Select R.Serie,R.Romaneio,R.PrevisaoEntrega,PV.NomeCurto PVenda,T.Colaborador Transportadora,R.ChapaVeiculo,R.PesoBruto,R.FreteCusto From Romaneio R Inner Join PVenda PV On PV.PVendaNr=R.PVendaNr Left Join Colaborador T On T.ColaboradorNr=R.TransportadoraNr Where R.Serie=:RomaneioSerie: And R.Romaneio=:Romaneio:', 'RomaneioSerie,Romaneio', NULL, NULL),
('Romaneio', 'R_Pedidos', N'Pedidos do romaneio (relatório)', N'Select PV.RomaneioItem,PV.Serie,PV.PedidoNr,CL.Colaborador,MU.Municipio,MU.UF,PV.VMercadoria,PV.PesoBruto From PedidoVenda PV Inner Join Colaborador CL On CL.ColaboradorNr=PV.ColaboradorNr Left Join Endereco ED On ED.CodLog=IsNull(PV.eCodLog,CL.CodLoge) Left Join Municipio MU On MU.MunicipioNr=ED.MunicipioNr Where PV.SerieRomaneio=:RomaneioSerie: And PV.Romaneio=:Romaneio: Order By PV.RomaneioItem', 'RomaneioSerie,Romaneio', NULL, NULL),
('Romaneio', 'Etiquetas', N'Etiquetas do pedido', N'Select EtiquetaNr,Etiqueta,N''Romaneio;ETQPedido'' Query From Etiqueta Where Etiqueta Like @ETQVenda Order By Etiqueta', 'ETQVenda', NULL, NULL),
('Romaneio', 'ETQPedido', N'Etiqueta de volume do pedido', N'Select E.Contador+1 Contador,PV.Serie,PV.PedidoNr,CL.Colaborador,MU.Municipio,MU.UF,PV.SerieRomaneio,PV.Romaneio From PedidoVenda PV Inner Join Etiqueta E On E.EtiquetaNr=@EtiquetaNr Inner Join Colaborador CL On CL.ColaboradorNr=PV.ColaboradorNr Left Join Endereco ED On ED.CodLog=IsNull(PV.eCodLog,CL.CodLoge) Left Join Municipio MU On MU.MunicipioNr=ED.MunicipioNr Where PV.Serie=@Serie And PV.PedidoNr=Cast(Replace(''@PedidoNr'','','',''.'') As Decimal(12,2))', 'Serie,PedidoNr', NULL, NULL)
GO

-- RomaneioColetor: the stock location scanned (with the load's last scan number, from which the
-- next scans count on) and the active locations.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('RomaneioColetor', 'Local', N'Local de estoque e a última leitura do romaneio', N'Select EL.LocalNr,EL.Local,IsNull((Select Max(SC.Item) From SepCarga SC Where SC.Serie=@Serie And SC.Romaneio=@Romaneio),0) ItemContagem From EstoqueLocal EL Where EL.LocalNr=@LocalNr And EL.Suspenso=0', 'LocalNr,Serie,Romaneio'),
('RomaneioColetor', 'Locais', N'Locais de estoque', N'Select LocalNr,Local From EstoqueLocal Where Suspenso=0 Order By Local', '')
GO

-- The stock reserved for an order (ReservaEstoque): the quantity (Qtde) of a product held in a
-- lot of a company's location for an order's item (Item 3.01, 3.02: the lots of item 3);
-- Embarque deducts it from Estoque.EstoqueReservado when it ships the order and deletes it.
CREATE TABLE PedidoReserva (
    PVendaNr int NOT NULL,
    Serie smallint NOT NULL,
    PedidoNr float NOT NULL,
    Item decimal(9, 2) NOT NULL,
    ProdutoNr int NOT NULL,
    LocalNr int NOT NULL,
    nLote nvarchar(30) NOT NULL DEFAULT '',
    Qtde decimal(18, 4) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL
)
GO
CREATE INDEX IX_PedidoReserva_Pedido ON PedidoReserva (Serie, PedidoNr)
GO
-- Shipping orders (Embarque) are numbered by the document 'OEmbarque' of company 0.
INSERT INTO Contadores (PVendaNr, Serie, Doc, Contador, Descricao, Grupo) VALUES (0, 1, 'OEmbarque', 1, N'Ordem de Embarque', N'0')
GO
-- Embarque (RX): the company; an invoiced order to ship (its NF-e authorized: ComprovanteStatus in
-- InStatus) or all the orders of a released load (Faturado marks the invoiced ones; the screen
-- refuses a load with any other); the lists; getItens: the products of the orders ([#Temp]) per
-- location and lot (the order's lots, else its item's location), with what is reserved for them,
-- the stock and the balance left after shipping (negative: not enough).
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('Embarque', 'pvendanr', N'Empresa', N'Select NomeCurto PVenda From PVenda Where PVendaNr=:PVendaNr:', 'PVendaNr'),
('Embarque', 'empresas', N'Empresas', N'Select PVendaNr, NomeCurto PVenda From PVenda Order By PVendaNr', ''),
('Embarque', 'pedidonr', N'Pedido faturado a embarcar', N'Select PV.Serie, PV.PedidoNr, CL.Colaborador, PV.ComprovanteNr, IsNull(PV.ComprovanteDT, PV.EmitidoEm) ComprovanteDT, Cast(PV.SerieRomaneio As nvarchar(5)) SerieRomaneio, PV.Romaneio, IsNull(PV.PesoBruto, 0) PesoBruto, IsNull(PV.NatOp, OP.Operacao) NATOP, PV.PVendaNr, IsNull(PV.VMercadoria, 0) VMercadoria, IsNull(PV.Reservado, 0) Reservado, 1 Faturado From PedidoVenda PV Inner Join Colaborador CL On CL.ColaboradorNr=PV.ColaboradorNr Left Join OperacaoCVP OP On OP.MovimentoNr=PV.MovimentoNr And OP.OperacaoNr=PV.OperacaoNr Where PV.PVendaNr=:PVendaNr: And PV.Serie=:Serie: And PV.PedidoNr=:PedidoNr: And PV.MovimentoNr=1 And PV.DTEmbarque Is Null And CharIndex(Format(IsNull(PV.ComprovanteStatus, 0), ''000''), :InStatus:)>0', 'PVendaNr,Serie,PedidoNr,InStatus'),
('Embarque', 'pedidos', N'Pedidos faturados a embarcar', N'Select PV.Serie, PV.PedidoNr, CL.Colaborador, PV.ComprovanteNr From PedidoVenda PV Inner Join Colaborador CL On CL.ColaboradorNr=PV.ColaboradorNr Where PV.PVendaNr=:PVendaNr: And PV.MovimentoNr=1 And PV.DTEmbarque Is Null And CharIndex(Format(IsNull(PV.ComprovanteStatus, 0), ''000''), :InStatus:)>0 Order By PV.Serie, PV.PedidoNr', 'PVendaNr,InStatus'),
('Embarque', 'romaneio', N'Pedidos de romaneio liberado', N'Select PV.Serie, PV.PedidoNr, CL.Colaborador, PV.ComprovanteNr, IsNull(PV.ComprovanteDT, PV.EmitidoEm) ComprovanteDT, Cast(PV.SerieRomaneio As nvarchar(5)) SerieRomaneio, PV.Romaneio, IsNull(PV.PesoBruto, 0) PesoBruto, IsNull(PV.NatOp, OP.Operacao) NATOP, PV.PVendaNr, IsNull(PV.VMercadoria, 0) VMercadoria, IsNull(PV.Reservado, 0) Reservado, Case When CharIndex(Format(IsNull(PV.ComprovanteStatus, 0), ''000''), :InStatus:)>0 Then 1 Else 0 End Faturado From PedidoVenda PV Inner Join Romaneio R On R.Serie=PV.SerieRomaneio And R.Romaneio=PV.Romaneio And R.Liberado=1 Inner Join Colaborador CL On CL.ColaboradorNr=PV.ColaboradorNr Left Join OperacaoCVP OP On OP.MovimentoNr=PV.MovimentoNr And OP.OperacaoNr=PV.OperacaoNr Where PV.PVendaNr=:PVendaNr: And PV.SerieRomaneio=:SerieRomaneio: And PV.Romaneio=:Romaneio: And PV.MovimentoNr=1 And PV.DTEmbarque Is Null Order By PV.RomaneioItem', 'PVendaNr,SerieRomaneio,Romaneio,InStatus'),
('Embarque', 'romaneios', N'Romaneios liberados a embarcar', N'Select R.Serie SerieRomaneio, R.Romaneio, R.PrevisaoEntrega, R.PesoBruto From Romaneio R Where R.PVendaNr=:PVendaNr: And R.Liberado=1 And R.DTEmbarque Is Null Order By R.Romaneio', 'PVendaNr'),
('Embarque', 'getItens', N'Produtos dos pedidos a embarcar ([#Temp]) por local e lote, com a reserva, o estoque e o saldo', N'Select Y.*, Y.EstoqueFisico-(Y.EstoqueReservado-Y.Reservado)-Y.Qtde Saldo, Round(Y.Qtde*Y.PrecoCusto, 2) CustoTotal, Y.Qtde*Y.PesoBruto PesoTotal, 0 OcorrenciaNr, 0 Item, N''Embarque'' Referencia From (Select X.ProdutoNr, PD.Codigo, PD.Produto, PD.UReduzida Unidade, X.LocalNr, EL.Local, X.nLote, Sum(X.Qtde) Qtde, IsNull((Select Sum(R.Qtde) From PedidoReserva R Inner Join [#Temp] T2 On T2.Serie=R.Serie And T2.PedidoNr=R.PedidoNr Where R.PVendaNr=@PVendaNr And R.ProdutoNr=X.ProdutoNr And R.LocalNr=X.LocalNr And R.nLote=X.nLote), 0) Reservado, IsNull(ET.EstoqueFisico, 0) EstoqueFisico, IsNull(ET.EstoqueReservado, 0) EstoqueReservado, IsNull(ET.PrecoCusto, IsNull(PE.PrecoCusto, 0)) PrecoCusto, IsNull(PE.PrecoVenda, 0) PrecoVenda, ET.dFab, ET.dVal, IsNull(PD.PesoBruto, 0) PesoBruto From (Select IT.ProdutoNr, IsNull(IT.LocalNr, IsNull(PE.LocalNrS, 0)) LocalNr, IsNull(PL.nLote, IsNull(IT.nLote, '''')) nLote, IsNull(PL.Qtde, IT.Qtde) Qtde From [#Temp] T Inner Join PedidoVItem IT On IT.Serie=T.Serie And IT.PedidoNr=T.PedidoNr Left Join ProdutoEmpresa PE On PE.PVendaNr=T.PVendaNr And PE.ProdutoNr=IT.ProdutoNr Left Join PedidoLote PL On PL.Serie=IT.Serie And PL.PedidoNr=IT.PedidoNr And PL.Item=IT.Item) X Inner Join Produto PD On PD.ProdutoNr=X.ProdutoNr Left Join ProdutoEmpresa PE On PE.PVendaNr=@PVendaNr And PE.ProdutoNr=X.ProdutoNr Left Join EstoqueLocal EL On EL.LocalNr=X.LocalNr Left Join Estoque ET On ET.PVendaNr=@PVendaNr And ET.Ano=0 And ET.ProdutoNr=X.ProdutoNr And ET.LocalNr=X.LocalNr And ET.nLote=X.nLote Group By X.ProdutoNr, PD.Codigo, PD.Produto, PD.UReduzida, X.LocalNr, EL.Local, X.nLote, ET.EstoqueFisico, ET.EstoqueReservado, ET.PrecoCusto, PE.PrecoCusto, PE.PrecoVenda, ET.dFab, ET.dVal, PD.PesoBruto) Y Order By Y.Codigo, Y.Local, Y.nLote', 'PVendaNr')
GO

-- ReservaEstoque (opened from GestaoVendas for the order selected): the order's items (with what
-- is reserved for them once saved), the stock lots of its products with what is free (the order's
-- company first, the earliest expiry first) and the lots reserved.
INSERT INTO FormQuery (Consulta, Numero, Descricao, Query, Componentes) VALUES
('ReservaEstoque', 'GetItens', N'Itens do pedido a reservar', N'Select Cast(IT.Item As decimal(9, 2)) Item, US.Uso, PD.Codigo, PD.Produto, EL.Local, IsNull(IT.LocalNr, IsNull(PE.LocalNrS, 0)) LocalNr, IT.ProdutoNr, PV.PVendaNr, IsNull(IT.nLote, '''') nLote, IT.Qtde, Cast(0 As decimal(18, 4)) Reserva, IsNull(PE.PrecoCusto, 0) PrecoCusto, IT.Serie, IT.PedidoNr From PedidoVItem IT Inner Join PedidoVenda PV On PV.Serie=IT.Serie And PV.PedidoNr=IT.PedidoNr Inner Join Produto PD On PD.ProdutoNr=IT.ProdutoNr Left Join ProdutoEmpresa PE On PE.PVendaNr=PV.PVendaNr And PE.ProdutoNr=IT.ProdutoNr Left Join CFOPUso US On US.UsoNr=IsNull(IT.UsoNr, PV.UsoNr) Left Join EstoqueLocal EL On EL.LocalNr=IsNull(IT.LocalNr, IsNull(PE.LocalNrS, 0)) Where IT.Serie=@Serie And IT.PedidoNr=@PedidoNr Order By IT.Item', 'Serie,PedidoNr'),
('ReservaEstoque', 'GetItensRes', N'Itens do pedido reservado', N'Select Cast(IT.Item As decimal(9, 2)) Item, US.Uso, PD.Codigo, PD.Produto, EL.Local, IsNull(IT.LocalNr, IsNull(PE.LocalNrS, 0)) LocalNr, IT.ProdutoNr, PV.PVendaNr, IsNull(IT.nLote, '''') nLote, IT.Qtde, IsNull((Select Sum(R.Qtde) From PedidoReserva R Where R.Serie=IT.Serie And R.PedidoNr=IT.PedidoNr And Floor(R.Item)=IT.Item), 0) Reserva, IsNull(PE.PrecoCusto, 0) PrecoCusto, IT.Serie, IT.PedidoNr From PedidoVItem IT Inner Join PedidoVenda PV On PV.Serie=IT.Serie And PV.PedidoNr=IT.PedidoNr Inner Join Produto PD On PD.ProdutoNr=IT.ProdutoNr Left Join ProdutoEmpresa PE On PE.PVendaNr=PV.PVendaNr And PE.ProdutoNr=IT.ProdutoNr Left Join CFOPUso US On US.UsoNr=IsNull(IT.UsoNr, PV.UsoNr) Left Join EstoqueLocal EL On EL.LocalNr=IsNull(IT.LocalNr, IsNull(PE.LocalNrS, 0)) Where IT.Serie=@Serie And IT.PedidoNr=@PedidoNr Order By IT.Item', 'Serie,PedidoNr'),
('ReservaEstoque', 'GetLotesRes', N'Lotes reservados do pedido', N'Select R.Item, US.Uso, PD.Codigo, PD.Produto, EL.Local, R.LocalNr, R.ProdutoNr, R.PVendaNr, R.nLote, ET.dFab, ET.dVal, R.Qtde Reserva, IsNull(ET.PrecoCusto, 0) PrecoCusto, R.Serie, R.PedidoNr From PedidoReserva R Inner Join PedidoVenda PV On PV.Serie=R.Serie And PV.PedidoNr=R.PedidoNr Inner Join PedidoVItem IT On IT.Serie=R.Serie And IT.PedidoNr=R.PedidoNr And IT.Item=Floor(R.Item) Inner Join Produto PD On PD.ProdutoNr=R.ProdutoNr Left Join CFOPUso US On US.UsoNr=IsNull(IT.UsoNr, PV.UsoNr) Left Join EstoqueLocal EL On EL.LocalNr=R.LocalNr Left Join Estoque ET On ET.PVendaNr=R.PVendaNr And ET.Ano=0 And ET.ProdutoNr=R.ProdutoNr And ET.LocalNr=R.LocalNr And ET.nLote=R.nLote Where R.Serie=@Serie And R.PedidoNr=@PedidoNr Order By R.Item', 'Serie,PedidoNr'),
('ReservaEstoque', 'GetLotes', N'Lotes em estoque dos produtos do pedido', N'Select ET.PVendaNr, ET.LocalNr, EL.Local, ET.ProdutoNr, PD.Codigo, ET.nLote, ET.dFab, ET.dVal, ET.EstoqueFisico-ET.EstoqueReservado EstoqueDisp, Cast(0 As decimal(18, 4)) Reserva, IsNull(ET.PrecoCusto, 0) PrecoCusto From Estoque ET Inner Join Produto PD On PD.ProdutoNr=ET.ProdutoNr Inner Join EstoqueLocal EL On EL.LocalNr=ET.LocalNr Where ET.Ano=0 And ET.EstoqueFisico-ET.EstoqueReservado>0 And ET.ProdutoNr In (Select ProdutoNr From PedidoVItem Where Serie=@Serie And PedidoNr=@PedidoNr) Order By Case When ET.PVendaNr=@PVendaNr Then 0 Else 1 End, ET.dVal, ET.nLote', 'Serie,PedidoNr,PVendaNr')
GO
