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
  UserCad INT NULL, Cadastrado DATETIME NULL, UserAlt INT NULL, Atualizado DATETIME NULL,
  CONSTRAINT UQ_Usuarios_Usuario UNIQUE (Usuario)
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
  Logotipo VARBINARY(MAX) NULL,
  -- The company screen (Empresa): tax data, the company's and the fiscal documents' mail accounts,
  -- the digital certificate (file or store name, PIN) and the addresses (Endereco by CodLog).
  IM NVARCHAR(20) NULL, ZFMALC NVARCHAR(20) NULL, Contribuinte INT NULL,
  Email NVARCHAR(100) NULL, PWDEmail NVARCHAR(200) NULL, SMTP NVARCHAR(100) NULL, PortaSMTP INT NULL, SMTPAutent INT NULL, SMTPTLS INT NULL,
  EmailDFe NVARCHAR(100) NULL, PWDEmailDFe NVARCHAR(200) NULL, SMTPDFe NVARCHAR(100) NULL, PortaSMTPDFe INT NULL, SMTPAutentDFe INT NULL, SMTPTLSDfe INT NULL,
  NFeTCertificado NVARCHAR(1) NULL, NFeCertificado NVARCHAR(200) NULL, NFePIN NVARCHAR(200) NULL, CertDigital VARBINARY(MAX) NULL,
  CodLogc INT NULL, Numeroc NVARCHAR(10) NULL, Complementoc NVARCHAR(60) NULL, CodLoge INT NULL, Numeroe NVARCHAR(10) NULL, Complementoe NVARCHAR(60) NULL,
  UserCad INT NULL, Cadastrado DATETIME NULL, UserAlt INT NULL, Atualizado DATETIME NULL,
  -- Finance: the company's default receiving account (BancoConta) and holiday calendar (Feriado).
  BancoContaNr INT NULL,
  CalendarioNr INT NULL,
  -- Production: the account that sends the change alerts (Infra.EmailAlerta).
  SMTPA NVARCHAR(100) NULL,
  PortaSMTPA INT NULL,
  SMTPAutentA BIT NOT NULL DEFAULT 0,
  EMailA NVARCHAR(100) NULL,
  PWDEmailA NVARCHAR(200) NULL,
  -- Sales orders: tax regime (RegimeTributario), the
  -- margin limit and financial rule the order checks, and whether freight/insurance/extras enter
  -- each tax base (FSDBC*: 1 = yes).
  CRTRNr INT NULL,
  LimiteMC DECIMAL(9, 2) NOT NULL DEFAULT 0,
  RegraFinanceiraP INT NOT NULL DEFAULT 0,
  FSDBCIPI INT NOT NULL DEFAULT 1,
  FSDBCICMS INT NOT NULL DEFAULT 1,
  FSDBCPIS INT NOT NULL DEFAULT 1,
  FSDBCCOFINS INT NOT NULL DEFAULT 1,
  ZF INT NOT NULL DEFAULT 0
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
  kbtype NVARCHAR(30) NULL DEFAULT 'String',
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
INSERT INTO PVenda (PVenda, NomeCurto, Logotipo) VALUES ('Empresa Modelo Ltda', 'Empresa', 0x89504E470D0A1A0A0000000D49484452000001040000005A08060000005EFB283900000EF14944415478DAED9D7BB01D4599C07F24840410990403016512200B150C303C6250065DB04011DC32B2283B4A3C8A8FAC0F10A23CCA18816C290888518142291C136A769187822482B09B071310343A802C0191900E208B244C422201F3D83FBEB937E70E3373E6CC39E75ECEBDDFAFEA54DD3BDDD3FDF53CBEE9FEBABFAF4151144551144551144551144551144551144551144551144551144551144551144551144551144551144551144551144551144551144551144551144551144551144551144551144551146590B34395936CD7FB57E0E636CAF19A098351037D311465A8336CA0055014E5CD832A0445517A5185A0284A2FAA101445E965C70E95FB0CF05A13F99BC9AB284A87E894429866C2201AE8C6298AD21C9D52080382ED7A16F03E6002300A58052C3661F04283F30E048E01C601AF02CF034B1B9DD7829CC393FA0E00F6025E069E0696983078BD4375EE94D47930303A39BCD484C1D292E74F040E03F600C600AF036B926BFC5B13069B5A946F0FE09DC044607760576033B0117801580D3C61C2E0E58AE5EF03EC0FEC0DEC09EC823C23AF02EB93B63C0A3C65C2606BFBEF4077D0A9750887B7AB8760BBDE2DC0A939C9679830B8D176BDB7029701D3911B5DCF16E026E06C13062FA5CA3E0AB80A7033CADE062C00BE66C2E0891272DE087CA2819C3B0317009F47944F9A18F83170B10983BFB7A9CE11C0F9C0B96C57043D5C67C2604641F9070033818F202F521E9B8045C0E5260C163592BBAEFCE1400D3813389A72CFE3F3C072601970B30983A773CA9E08CC48CA3D04786B49B13600BF00AE2FAB2C07135D6F54B45D6F12F280CCE08DCA006038E001F7DBAEB77FDD79670221D9CA00E4E13C0578D076BD63DA20A70D3C04CC265B190058C079C023C9CBD86A9D638025C01CDEA80C8ACE1B69BBDED5C093C0BF53AC0C40BEB42701FF63BBDE5DB6EBBDAD441DE392EB713DF06ECA7F9CF6013E0C5C0A7CB420DFD188323B86F2CA00E02DC019C012DBF5E6DBAEB77B13E7763DDDAE10C6020B916E6623FE09B8DD76BD11B6EB79C88338B2C479BB03B7262F5755F6041603934BE63F0058942891AA8C006E475EB63CDEF012262FEA03C017A9F67C7C00586EBBDE4179196CD7DB11B96F47B4D0BEFEE093C02F935ED690A05336845FD8AED7CCCCC1A9260C1EAB50CF1C64AC5996C9C0B5C0BF3559CF5EC085C0D72B5E8F4B9A9413605FC0B75DEFFD260CB655A8F3EBC0A40679FA2884644873077078C576F61605DC69BBDE5413066B33D2A7B7A18EFEE29F816F00170DB420FD41A714C28426F3EF5CB19EF44BF60AD2E52BEA7E9E99716C0332DC28FA227ECA76BD0B4D186C6E51CE75C063888D6232D203C9E338E4E5F959853A1B29832CAE00A614A42F057E05AC449E9D77039F0176CBC83B11F821D9368EA2AEFE6DC03D88AD601B328C7A3B62079882F4F49AE5AFC07DC08A44F60D88317114320499024C439E9D2CCEB25DEF4A1306AF54A8BBAB182CB30C572006AD1793AEFD8F28D70BF809708909836793198A2B91073C8BB18885FE918A326E450C8A737B661212CBFF39C077C85762E7504D21D4B304B80599C9188928EC13112B3E892C1380CFE59CBF0538DD84C12DA9E337D9AE371731288ECF38EF74DBF52E3561F068EAF88139F55C66C2E082A286D8AE371E381919E717F59C5E01AE468C8351A30B940C957E83289E34A38113106535A8190C0AE10A1306BD5D7913066B6DD7FB02A2F18B3C28E79930F87CDD79B1ED7A339017E51D39E738545708B34C185C5E7F20510C97D9AE378AFC2EE961B6EB1D61C2E00F15EADC0C7CC684C1FC8CB4AB122B7F0F5F42EC0E595C94A10C7ADAB0D276BDB3815F66240F437A645F4D1DCFFB123FD4A841260C5601D700D7148DED4D18DC8ED8504A61C2E005DBF52E46146716C7A20AE14DCF7AE0E2F4411306AFD8AEF708F0AE9CF3B6205FEBF479FFB05DEF5E642A2C8B86D6F31C5E427A1F795C86F404F2860FC7025514C2AC1C65D0D3DE2D75FF7E2027DB56E08606F5FCA620ED848C636BC89EB9F896ED7AAB4C182C2FD3381306FF68F682D8AE371A1926EC9AFCEA95E2B882530F6408D0ED0AE16E13061B72D29E255F21DC6FC2E0AF3969A6A0BE66A6AFEA5958B4E0C884C126DBF5EE063E969325AF1D45AC01BE5F2663F2921C92933C0C78CE76BD8A4DE760DBF5763661F06ADDB1DF913DE37228F07BDBF55E069E487E8F2363FF874D183CD36CE5B6EB8D053E8E4C211F810CFDAA507ADAB69BE9944268DBC2A40614D5B1BEE27945B32355AFD79F4AE6C95308E34A9C9F66A10983B2333D8DD619B4CA58FA2A5A1FF87441FED1C83A82A3EB0FDAAEB71AB81BB8C184C1034515DAAEB703323B703EF94394661812EB11BA7D1DC2DF0AD28A9600172D492EB336A159D694C8B3B620ADCA1A88666C1D55874265D9A3FE9F6405E0B515CAD917F82CB2C8EC8E64B9731EF39169E9762803E83BB418B474BB4278B520ADC8025DB42C78A06EFCB68A6979945142FD45D635FD32F0356436A00A1F0616A40CA300D8AE7706F94BBA9502BADD86D02D94F9C217E5A9E2D0D38CC1EDA582B475C0AC16DBBF2A7D207120BAD276BDEB90A1D24988F174AF26CA9D8A4C2FDF983A3EB3E09CB5C0B7813B8155F54E59896FCBEF5A6C6B57A30AA17F7867893C45CB9A3BE27559B2FCDD809F9A30D8D8898A13A3F00DC9AFC7EB7112B2B069227024703CB0534E11D3A85308B6EBED8D786566B115787F817DCBEA441BBB095508FDC3876CD71B91374D66BBDE48F2A7FDA0C4FC7C2B246B371E235B710D43BAE7FF55A56CDBF58635E34E6CC2600DE27416D6953129B90659F6808353FFEF5B50FCA30D8CDD535BB88C83826EB721740B7B026717A49F47F1D7E9BE7E90B1682DC1ECC4CFA134B6EBBDD776BDFBC898BF4FA6024B63C2E071F26786D2D6FF229F91DC9902DBF576433C3B87349DEA21DC62BB5EB30133669B3018CC2BC12EB55DEF75E09A1E7F88C4EBEF2C8A1D671EAEB84AB159AE01BE42F6333109F1FAFB443AA6443DB6EBBD05380D59FE9DE7560E30C776BDA948EC875F993078B648B0C4EBF3D09CE4B43C45334F136CD73BD984C18254F9BB22F13DDEDEA98BDB2D744A2154F1E56FC5BDB81B180ECC4556E3F54C091E5AA2DD57F58770260C9EB25DEF0624784B1627024FDBAE7713703FF07FC8B8FE6DC8FD7E0FB280AAEC863B0EDB9720FF098969F118E2D4B41E99361E031C85AC1CCD5B14F670EAFF1548A0192B27FF6DB6EB5D8F0C493620F76006F9CBD587146A43E81FFECEF6E02D631097DA322C02E6F5A39C3311CFBF3CD7E4DD9075009F6D73BD93291F2B224D9FEB63C260B3ED7A0112CF218B9D92B4ACF4750C91054879A80DA17FF8261289BA195603B58AB1102A9158FC4FA1BA03577F33DF84C13D19C7E7203D9866889121D390461542FFF02212DBE0F192F99F068E3361604AE66F1B260C9E47ACED3F449CC05AE121AAADA168C436E03A725CD593E0B8A720D7BD0C2F22B33C65EFCFA04515423F9138E64C41621FE43DA831703970880983BF0CA0AC9B4C189C85D806AEA07CEF264602A89C0BEC67C260AA0983AC2FF5C5882FC33CC481A9ECB4E4CBC89A8329260C661405AB3161F07B64E8338FBAB80F29D62331310E3361D0D1A9DD6EA152D465E58D9489805C977747C40ABF3F7DC3B02FEE5418F636B46F6FC4C03716713EDA1931CAAD471C97FE0C982A439CC4CA7F10B286601F64BDC128C4D16C2362687C0278B24AC4AAC49BF3BD4860985D1085BC1A0943DF52F8F8C1862A8436D18C425094372B3A645014A51755088AA2F4A20A4151945E5421288AD28B2A0445517A5185A0284A2FAA101445511445511445511445511445698A967C1962DFF932E226BB15186FD5A26753E92723E1AE018EB36AD1E276081DFBCEBDC026AB169DD2E479B3800BAC5AD4F2E61D756D9F64D5A21539798E07DE65D5A24B3BD92E456917ED9A65D8087C32E3F874AA6FC43118389E8C4D6515E5CD4ABB14C26DC019F50762DFD91DF817E0D6816EA4A228E568574CC579C0A762DF39D2AA453D5B799F866CB5762719DBABC7BE7322126DF87024A0E652E07CAB16FD6F2ADF69C025C07E48CC80D95902C4BE7328F01F88DFFB4864FBF40BAC5A5418C2BCAC1CCD12FBCEF74942AFC7BED31323E039AB16BDA36CBB62DF998C6C58FA1E246EC273C0426096558BD6B57EDB14A52FEDEA213C8984CB9A5E776C3AF0733276538E7DE704E4C1DE886CD53D030990B12CF69DF175F98E036E4ACAFF08126DE87BA436E7887DE7302412F05E48D4E08F224130EE8D7DE7C83CA1CBCA51914B801F2143A6FD92DFD1CDB40B180FAC04CE41427CCD41A21F2F6858BBA254A09D5197E703B363DF998984B476810B91E83A69E620FBFD9D64D5A2CD00B1EF2C039E42B6EFEE89887B1112567B9A558BB626F99E047E9B2AEFBB487CFEE3AD5AB431C97737F047645FC26939329795A369AC5AB436F69D75C056AB163D934A2ED52EAB162DA0EFCBBF24F69D08F863EC3B8758B5E8D1B6DD3D45A1BD4B97FF138985FF41C49EB0D2AA45CBD29962DF1985C416FC79CF4B0860D5228374D7DF97E4DB0109F67973CF4B93E47B10F96AF694B71312C0F4D61E6590E4DB8A0C5732370C292B47BB29DBAE24EF88D877CE8D7D6779EC3B7F8B7D6713DB95C6419D904F19DAB4AD8760D5A235B1EFFC1A192A38488F21332BA288B236187D81EDFB0B8E416C01CF67E4AB3F361A18019C15FBCE9752F98693BFBD7B5939DA4DD97681F47CBE80F4B41E40861F7B205BBB95DD1045514AD3EE8D5AE621768361E42B841859B7302E236D1CB026F97B2D627FC81A728C49CA01D95C630B702DB2135059CACAD16ECAB60B642AF707562D9ADB2BB4EF1CD521B914A5EDDE8E772253903FB06A51661871AB166D420C90A7C5BED3AB9062DFB18163812549BE6DC08388118DBA7C13A8DB4034296F31B21BD24AAB16AD48FF5A91A3455E23F5252FDBAE6468B10B7D1504C0C7DA2097A264D2D61E82558B5E43A61B1B311BB80BB82BF69DAB911D7BBF856C79F6DDBA7C1701FF1DFBCE37108BFD9EC04F8174E8EC99245B8827E5AD46BAD64725729DD7A21C459C984C0FD6B3CEAA45F7207B158E8C7DE76CA4CBBFC9AA458F946997558BB6C5BE730FF0B9D877EE40429D7F9CBE33398AD25606241E42F2B29C847C0103A4ABBF0238C6AA45ABEAF22D024E478C942F02BF4636EA485BE31F460C847F415EE485C834DE81C0BDADCAD180B9C8CEC1F5BF9E0D5A6F477638FE6622F3C266DA85D80F9603CB10FBC2A9C94F51144551144551144551144551144551144551144551144551144551144551BA8CFF079DD6AA28CA4988120000000049454E44AE426082)
GO
INSERT INTO UsuarioPVenda (UsuarioNr, PVendaNr) VALUES (1, 1)
GO
INSERT INTO Personal (PersonalNr, PVendaNr, Personalizacao, Descricao, kbtype, Modulo) VALUES (-1000, 0, '2024-01-01', 'Data da última atualização das consultas', NULL, NULL), (1500, 0, '1', 'Empresa padrão', 'Int32', 'Sistema')
GO
INSERT INTO Decimais (STotal, SUnitario, ETotal, EUnitario, Desconto, Comissao, Frete, Tributo, Qtde, Peso) VALUES (2, 4, 2, 4, 2, 2, 2, 2, 3, 3)
GO
INSERT INTO Modelo (Menu) VALUES (N'<Menu><mn9 type="fragbutton" Name="mn9" Text="Sistema" OnClick="ShowMenu" TipLabel="Sistema" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnUsuarios" Text="Usuários" form="Usuarios" /><Menu Name="mnAcessos" Text="Acessos" form="Acessos" /><Menu Name="mnUsersOn" Text="Usuários Conectados" form="UsersOn" /><Menu Name="mnTrocaSenha" Text="Trocar Senha" form="TrocaSenha" /><Menu Name="mnEmpresa" Text="Empresas" form="Empresa" /><Menu Name="mnParametros" Text="Parâmetros" form="Parametros" /><Menu Name="mnDecimais" Text="Casas Decimais" form="Decimais" /><Menu Name="mnDashboard" Text="Painel" form="Dashboard" /><Menu Name="mnDashboards" Text="Painéis" form="Dashboards" /><Menu Name="mnRelatorios" Text="Relatórios" form="Relatorios" /><Menu Name="mnUPDDB" Text="Atualizar Banco de Dados" form="UPDDB" /><Menu Name="mnImportDB" Text="Importar Banco de Dados" form="ImportDB" /><Menu Name="mnSobre" Text="Licença e Atualização" form="Sobre" /><Menu Name="UpdateAGE" Text="Atualizar AGE" form="me" /></mn9><sep8 type="label" Name="sep8" Dock="Top" Size="170, 4" /><mn8 type="fragbutton" Name="mn8" Text="Integrações" OnClick="ShowMenu" TipLabel="Integrações" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnIntMercos" Text="Integração Mercos" form="IntMercos" /><Menu Name="mnIntAPI" Text="Configuração de APIs" form="IntAPI" /><Menu Name="mnIntegracoes" Text="Exportações e Importações" form="Integracoes" /></mn8><sep7 type="label" Name="sep7" Dock="Top" Size="170, 4" /><mn7 type="fragbutton" Name="mn7" Text="Fiscal" OnClick="ShowMenu" TipLabel="Fiscal" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnFATVendas" Text="Faturamento / NF-e" form="FATVendas" /><Menu Name="mnGestaoNF" Text="Gestão de NF-e" form="GestaoNF" /><Menu Name="mnInutilizaSeqNFe" Text="Inutilizar Numeração" form="InutilizaSeqNFe" /><Menu Name="mnConsultaDFe" Text="NF-e de Interesse" form="ConsultaDFe" /><Menu Name="mnMDFe" Text="MDF-e" form="MDFe" /><Menu Name="mnGestaoMDFe" Text="Gestão de MDF-e" form="GestaoMDFe" /><Menu Name="mnSEFAZEventos" Text="Eventos SEFAZ" form="SEFAZEventos" /><Menu Name="mnSEFAZRetornos" Text="Retornos SEFAZ" form="SEFAZRetornos" /><Menu Name="mnConfigDFe" Text="Configuração DF-e" form="ConfigDFe" /><Menu Name="mnCadContadores" Text="Contadores" form="CadContadores" /><Menu Name="mnCFOP" Text="CFOP" form="CFOP" /><Menu Name="mnNCM" Text="NCM" form="NCM" /><Menu Name="mnUFICMS" Text="ICMS Interestadual" form="UFICMS" /><Menu Name="mnIncentivos" Text="Incentivos de ICMS" form="Incentivos" /><Menu Name="mnAjusteTributacao" Text="Ajustes de Tributação" form="AjusteTributacao" /><Menu Name="mnMSGFiscal" Text="Mensagens Fiscais" form="MSGFiscal" /><Menu Name="mnUNFiscal" Text="Unidades" form="UNFiscal" /><Menu Name="mnUsos" Text="Usos de CFOP" form="Usos" /><Menu Name="mnIndPres" Text="Indicador de Presença" form="IndPres" /><Menu Name="mnOperacaoEventos" Text="Eventos de Operação" form="OperacaoEventos" /></mn7><sep6 type="label" Name="sep6" Dock="Top" Size="170, 4" /><mn6 type="fragbutton" Name="mn6" Text="Financeiro" OnClick="ShowMenu" TipLabel="Financeiro" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnReceber" Text="Contas a Receber" form="Receber" /><Menu Name="mnPagar" Text="Contas a Pagar" form="Pagar" /><Menu Name="mnCobranca" Text="Cobrança" form="Cobranca" /><Menu Name="mnPagadoria" Text="Pagadoria" form="Pagadoria" /><Menu Name="mnConciliacao" Text="Conciliação Bancária" form="Conciliacao" /><Menu Name="mnCNABRetorno" Text="Retorno CNAB" form="CNABRetorno" /><Menu Name="mnBancoLanc" Text="Lançamentos Bancários" form="BancoLanc" /><Menu Name="mnFechBancario" Text="Fechamento Bancário" form="FechBancario" /><Menu Name="mnBanco" Text="Contas Bancárias" form="Banco" /><Menu Name="mnBancoInstrucao" Text="Instruções Bancárias" form="BancoInstrucao" /><Menu Name="mnPContas" Text="Plano de Contas" form="PContas" /><Menu Name="mnPContasG" Text="Plano Gerencial" form="PContasG" /><Menu Name="mnContasPadrao" Text="Contas Padrão" form="ContasPadrao" /><Menu Name="mnCentroCusto" Text="Centros de Custo" form="CentroCusto" /><Menu Name="mnProjeto" Text="Projetos" form="Projeto" /><Menu Name="mnGrupoPJ" Text="Grupos de Projeto" form="GrupoPJ" /><Menu Name="mnParalisacaoPJ" Text="Paralisações de Projeto" form="ParalisacaoPJ" /><Menu Name="mnFormaPagto" Text="Formas de Pagamento" form="FormaPagto" /><Menu Name="mnPlanoPagto" Text="Planos de Pagamento" form="PlanoPagto" /><Menu Name="mnFeriados" Text="Feriados" form="Feriados" /><Menu Name="mnGestaoFinanceira" Text="Gestão Financeira" form="GestaoFinanceira" /><Menu Name="mnBudget" Text="Orçamento Anual" form="Budget" /></mn6><sep5 type="label" Name="sep5" Dock="Top" Size="170, 4" /><mn5 type="fragbutton" Name="mn5" Text="Produção" OnClick="ShowMenu" TipLabel="Produção" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnOrdemProducao" Text="Ordem de Produção" form="OrdemProducao" /><Menu Name="mnOPApontamento" Text="Apontamento de Produção" form="OPApontamento" /><Menu Name="mnAPTParada" Text="Apontamento de Paradas" form="APTParada" /><Menu Name="mnMotParada" Text="Motivos de Parada" form="MotParada" /><Menu Name="mnMotRefugo" Text="Motivos de Refugo" form="MotRefugo" /><Menu Name="mnRecursoProd" Text="Recursos de Produção" form="RecursoProd" /><Menu Name="mnProdutoEstru" Text="Estrutura de Produto" form="ProdutoEstru" /><Menu Name="mnEspQualidade" Text="Especificações de Qualidade" form="EspQualidade" /><Menu Name="mnGestaoProducao" Text="Gestão da Produção" form="GestaoProducao" /></mn5><sep4 type="label" Name="sep4" Dock="Top" Size="170, 4" /><mn4 type="fragbutton" Name="mn4" Text="Estoque" OnClick="ShowMenu" TipLabel="Estoque" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnMVEstoque" Text="Movimento de Estoque" form="MVEstoque" /><Menu Name="mnTransfEstoque" Text="Transferência de Estoque" form="TransfEstoque" /><Menu Name="mnInventario" Text="Inventário" form="Inventario" /><Menu Name="mnReqMaterial" Text="Requisição de Material" form="ReqMaterial" /><Menu Name="mnMontagem" Text="Montagem" form="Montagem" /><Menu Name="mnDesmontagem" Text="Desmontagem" form="Desmontagem" /><Menu Name="mnGestaoEstoque" Text="Gestão de Estoque" form="GestaoEstoque" /><Menu Name="mnEstoqueLocal" Text="Locais de Estoque" form="EstoqueLocal" /><Menu Name="mnEtiquetas" Text="Etiquetas" form="Etiquetas" /><Menu Name="mnPrintETQ" Text="Impressão de Etiquetas" form="PrintETQ" /></mn4><sep3 type="label" Name="sep3" Dock="Top" Size="170, 4" /><mn3 type="fragbutton" Name="mn3" Text="Compras" OnClick="ShowMenu" TipLabel="Compras" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnReqCompra" Text="Requisição de Compra" form="ReqCompra" /><Menu Name="mnCotacaoCompra" Text="Cotação de Compra" form="CotacaoCompra" /><Menu Name="mnPedidoCompra" Text="Pedido de Compra" form="PedidoCompra" /><Menu Name="mnFATCompras" Text="Faturamento de Compras" form="FATCompras" /><Menu Name="mnGestaoCompras" Text="Gestão de Compras" form="GestaoCompras" /><Menu Name="mnInspecaoEnt" Text="Inspeção de Entrada" form="InspecaoEnt" /></mn3><sep2 type="label" Name="sep2" Dock="Top" Size="170, 4" /><mn2 type="fragbutton" Name="mn2" Text="Vendas" OnClick="ShowMenu" TipLabel="Vendas" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnPedidoVenda" Text="Pedido de Venda" form="PedidoVenda" /><Menu Name="mnGestaoVendas" Text="Gestão de Vendas" form="GestaoVendas" /><Menu Name="mnContratoVenda" Text="Contratos de Fornecimento" form="ContratoVenda" /><Menu Name="mnPlanEntrega" Text="Plano de Entrega" form="PlanEntrega" /><Menu Name="mnPVLote" Text="Pedido x Lotes" form="PVLote" /><Menu Name="mnRomaneios" Text="Romaneios" form="Romaneios" /><Menu Name="mnRomaneioColetor" Text="Coletor de Romaneio" form="RomaneioColetor" /><Menu Name="mnEmbarque" Text="Embarque" form="Embarque" /><Menu Name="mnDevolucao" Text="Devolução" form="Devolucao" /><Menu Name="mnTabelaPreco" Text="Tabelas de Preço" form="TabelaPreco" /><Menu Name="mnMarkup" Text="Markup" form="Markup" /><Menu Name="mnApuraComissao" Text="Apuração de Comissões" form="ApuraComissao" /></mn2><sep1 type="label" Name="sep1" Dock="Top" Size="170, 4" /><mn1 type="fragbutton" Name="mn1" Text="Cadastros" OnClick="ShowMenu" TipLabel="Cadastros" Dock="Top" Size="170, 36" BoxColor="#2C5A86" BorderColor="#5A8AB6"><Menu Name="mnProduto" Text="Produtos" form="Produto" /><Menu Name="mnProdColaborador" Text="Códigos de Parceiros" form="ProdColaborador" /><Menu Name="mnFamilia" Text="Famílias" form="Familia" /><Menu Name="mnLinha" Text="Linhas" form="Linha" /><Menu Name="mnPrefixo" Text="Prefixos" form="Prefixo" /><Menu Name="mnColaborador" Text="Colaboradores" form="Colaborador" /><Menu Name="mnGrupo" Text="Grupos" form="Grupo" /><Menu Name="mnSegmento" Text="Segmentos" form="Segmento" /><Menu Name="mnSetorComercial" Text="Setores Comerciais" form="SetorComercial" /><Menu Name="mnRedeEmpresas" Text="Redes de Empresas" form="RedeEmpresas" /><Menu Name="mnEndereco" Text="Endereços" form="Endereco" /><Menu Name="mnMunicipios" Text="Municípios" form="Municipios" /><Menu Name="mnUFS" Text="Estados" form="UFS" /><Menu Name="mnVeiculo" Text="Veículos" form="Veiculo" /><Menu Name="mnq" Text="Rotas" form="q" /></mn1></Menu>')
GO
INSERT INTO Aplicacao (Codigo, APL, Modulo, Rotina, Form, Button) VALUES
('01.', 'AGE', N'Cadastros', NULL, NULL, NULL),
('01.01.', 'AGE', N'Cadastros', N'Produtos', N'Produto', NULL),
('01.02.', 'AGE', N'Cadastros', N'Códigos de Parceiros', N'ProdColaborador', NULL),
('01.03.', 'AGE', N'Cadastros', N'Famílias', N'Familia', NULL),
('01.04.', 'AGE', N'Cadastros', N'Linhas', N'Linha', NULL),
('01.05.', 'AGE', N'Cadastros', N'Prefixos', N'Prefixo', NULL),
('01.06.', 'AGE', N'Cadastros', N'Colaboradores', N'Colaborador', NULL),
('01.07.', 'AGE', N'Cadastros', N'Grupos', N'Grupo', NULL),
('01.08.', 'AGE', N'Cadastros', N'Segmentos', N'Segmento', NULL),
('01.09.', 'AGE', N'Cadastros', N'Setores Comerciais', N'SetorComercial', NULL),
('01.10.', 'AGE', N'Cadastros', N'Redes de Empresas', N'RedeEmpresas', NULL),
('01.11.', 'AGE', N'Cadastros', N'Endereços', N'Endereco', NULL),
('01.12.', 'AGE', N'Cadastros', N'Municípios', N'Municipios', NULL),
('01.13.', 'AGE', N'Cadastros', N'Estados', N'UFS', NULL),
('01.14.', 'AGE', N'Cadastros', N'Veículos', N'Veiculo', NULL),
('01.15.', 'AGE', N'Cadastros', N'Rotas', N'Rota', NULL),
('02.', 'AGE', N'Vendas', NULL, NULL, NULL),
('02.01.', 'AGE', N'Vendas', N'Pedido de Venda', N'PedidoVenda', NULL),
('02.01.01.', 'AGE', N'Vendas', N'Pedido de Venda', N'PedidoVenda', N'cmdRetorno'),
('02.01.02.', 'AGE', N'Vendas', N'Pedido de Venda', N'PedidoVenda', N'cmdSaldo'),
('02.02.', 'AGE', N'Vendas', N'Gestão de Vendas', N'GestaoVendas', NULL),
('02.03.', 'AGE', N'Vendas', N'Contratos de Fornecimento', N'ContratoVenda', NULL),
('02.04.', 'AGE', N'Vendas', N'Plano de Entrega', N'PlanEntrega', NULL),
('02.05.', 'AGE', N'Vendas', N'Pedido x Lotes', N'PVLote', NULL),
('02.06.', 'AGE', N'Vendas', N'Reserva de Estoque', N'ReservaEstoque', NULL),
('02.07.', 'AGE', N'Vendas', N'Romaneios', N'Romaneios', NULL),
('02.07.01.', 'AGE', N'Vendas', N'Romaneios', N'Romaneios', N'LiberaCarga'),
('02.07.02.', 'AGE', N'Vendas', N'Romaneios', N'Romaneios', N'ReabreCarga'),
('02.08.', 'AGE', N'Vendas', N'Coletor de Romaneio', N'RomaneioColetor', NULL),
('02.09.', 'AGE', N'Vendas', N'Embarque', N'Embarque', NULL),
('02.10.', 'AGE', N'Vendas', N'Devolução', N'Devolucao', NULL),
('02.11.', 'AGE', N'Vendas', N'Tabelas de Preço', N'TabelaPreco', NULL),
('02.12.', 'AGE', N'Vendas', N'Markup', N'Markup', NULL),
('02.13.', 'AGE', N'Vendas', N'Apuração de Comissões', N'ApuraComissao', NULL),
('03.', 'AGE', N'Compras', NULL, NULL, NULL),
('03.01.', 'AGE', N'Compras', N'Requisição de Compra', N'ReqCompra', NULL),
('03.02.', 'AGE', N'Compras', N'Cotação de Compra', N'CotacaoCompra', NULL),
('03.03.', 'AGE', N'Compras', N'Pedido de Compra', N'PedidoCompra', NULL),
('03.03.01.', 'AGE', N'Compras', N'Pedido de Compra', N'PedidoCompra', N'cmdSaldo'),
('03.04.', 'AGE', N'Compras', N'Faturamento de Compras', N'FATCompras', NULL),
('03.05.', 'AGE', N'Compras', N'Gestão de Compras', N'GestaoCompras', NULL),
('03.06.', 'AGE', N'Compras', N'Inspeção de Entrada', N'InspecaoEnt', NULL),
('04.', 'AGE', N'Estoque', NULL, NULL, NULL),
('04.01.', 'AGE', N'Estoque', N'Movimento de Estoque', N'MVEstoque', NULL),
('04.02.', 'AGE', N'Estoque', N'Transferência de Estoque', N'TransfEstoque', NULL),
('04.03.', 'AGE', N'Estoque', N'Inventário', N'Inventario', NULL),
('04.04.', 'AGE', N'Estoque', N'Requisição de Material', N'ReqMaterial', NULL),
('04.05.', 'AGE', N'Estoque', N'Montagem', N'Montagem', NULL),
('04.06.', 'AGE', N'Estoque', N'Desmontagem', N'Desmontagem', NULL),
('04.07.', 'AGE', N'Estoque', N'Gestão de Estoque', N'GestaoEstoque', NULL),
('04.08.', 'AGE', N'Estoque', N'Locais de Estoque', N'EstoqueLocal', NULL),
('04.09.', 'AGE', N'Estoque', N'Etiquetas', N'Etiquetas', NULL),
('04.10.', 'AGE', N'Estoque', N'Impressão de Etiquetas', N'PrintETQ', NULL),
('05.', 'AGE', N'Produção', NULL, NULL, NULL),
('05.01.', 'AGE', N'Produção', N'Ordem de Produção', N'OrdemProducao', NULL),
('05.02.', 'AGE', N'Produção', N'Apontamento de Produção', N'OPApontamento', NULL),
('05.03.', 'AGE', N'Produção', N'Apontamento de Paradas', N'APTParada', NULL),
('05.04.', 'AGE', N'Produção', N'Motivos de Parada', N'MotParada', NULL),
('05.05.', 'AGE', N'Produção', N'Motivos de Refugo', N'MotRefugo', NULL),
('05.06.', 'AGE', N'Produção', N'Recursos de Produção', N'RecursoProd', NULL),
('05.07.', 'AGE', N'Produção', N'Estrutura de Produto', N'ProdutoEstru', NULL),
('05.08.', 'AGE', N'Produção', N'Especificações de Qualidade', N'EspQualidade', NULL),
('05.09.', 'AGE', N'Produção', N'Gestão da Produção', N'GestaoProducao', NULL),
('06.', 'AGE', N'Financeiro', NULL, NULL, NULL),
('06.01.', 'AGE', N'Financeiro', N'Contas a Receber', N'Receber', NULL),
('06.02.', 'AGE', N'Financeiro', N'Contas a Pagar', N'Pagar', NULL),
('06.03.', 'AGE', N'Financeiro', N'Cobrança', N'Cobranca', NULL),
('06.04.', 'AGE', N'Financeiro', N'Pagadoria', N'Pagadoria', NULL),
('06.05.', 'AGE', N'Financeiro', N'Conciliação Bancária', N'Conciliacao', NULL),
('06.06.', 'AGE', N'Financeiro', N'Retorno CNAB', N'CNABRetorno', NULL),
('06.07.', 'AGE', N'Financeiro', N'Lançamentos Bancários', N'BancoLanc', NULL),
('06.08.', 'AGE', N'Financeiro', N'Fechamento Bancário', N'FechBancario', NULL),
('06.09.', 'AGE', N'Financeiro', N'Contas Bancárias', N'Banco', NULL),
('06.10.', 'AGE', N'Financeiro', N'Instruções Bancárias', N'BancoInstrucao', NULL),
('06.11.', 'AGE', N'Financeiro', N'Plano de Contas', N'PContas', NULL),
('06.12.', 'AGE', N'Financeiro', N'Plano Gerencial', N'PContasG', NULL),
('06.13.', 'AGE', N'Financeiro', N'Contas Padrão', N'ContasPadrao', NULL),
('06.14.', 'AGE', N'Financeiro', N'Centros de Custo', N'CentroCusto', NULL),
('06.15.', 'AGE', N'Financeiro', N'Projetos', N'Projeto', NULL),
('06.16.', 'AGE', N'Financeiro', N'Grupos de Projeto', N'GrupoPJ', NULL),
('06.17.', 'AGE', N'Financeiro', N'Paralisações de Projeto', N'ParalisacaoPJ', NULL),
('06.18.', 'AGE', N'Financeiro', N'Formas de Pagamento', N'FormaPagto', NULL),
('06.19.', 'AGE', N'Financeiro', N'Planos de Pagamento', N'PlanoPagto', NULL),
('06.20.', 'AGE', N'Financeiro', N'Feriados', N'Feriados', NULL),
('06.21.', 'AGE', N'Financeiro', N'Gestão Financeira', N'GestaoFinanceira', NULL),
('06.22.', 'AGE', N'Financeiro', N'Orçamento Anual', N'Budget', NULL),
('07.', 'AGE', N'Fiscal', NULL, NULL, NULL),
('07.01.', 'AGE', N'Fiscal', N'Faturamento / NF-e', N'FATVendas', NULL),
('07.02.', 'AGE', N'Fiscal', N'Gestão de NF-e', N'GestaoNF', NULL),
('07.03.', 'AGE', N'Fiscal', N'Inutilizar Numeração', N'InutilizaSeqNFe', NULL),
('07.04.', 'AGE', N'Fiscal', N'NF-e de Interesse', N'ConsultaDFe', NULL),
('07.05.', 'AGE', N'Fiscal', N'MDF-e', N'MDFe', NULL),
('07.06.', 'AGE', N'Fiscal', N'Gestão de MDF-e', N'GestaoMDFe', NULL),
('07.07.', 'AGE', N'Fiscal', N'Eventos SEFAZ', N'SEFAZEventos', NULL),
('07.08.', 'AGE', N'Fiscal', N'Retornos SEFAZ', N'SEFAZRetornos', NULL),
('07.09.', 'AGE', N'Fiscal', N'Configuração DF-e', N'ConfigDFe', NULL),
('07.10.', 'AGE', N'Fiscal', N'Contadores', N'CadContadores', NULL),
('07.11.', 'AGE', N'Fiscal', N'CFOP', N'CFOP', NULL),
('07.12.', 'AGE', N'Fiscal', N'NCM', N'NCM', NULL),
('07.13.', 'AGE', N'Fiscal', N'ICMS Interestadual', N'UFICMS', NULL),
('07.14.', 'AGE', N'Fiscal', N'Incentivos de ICMS', N'Incentivos', NULL),
('07.15.', 'AGE', N'Fiscal', N'Ajustes de Tributação', N'AjusteTributacao', NULL),
('07.16.', 'AGE', N'Fiscal', N'Mensagens Fiscais', N'MSGFiscal', NULL),
('07.17.', 'AGE', N'Fiscal', N'Unidades', N'UNFiscal', NULL),
('07.18.', 'AGE', N'Fiscal', N'Usos de CFOP', N'Usos', NULL),
('07.19.', 'AGE', N'Fiscal', N'Indicador de Presença', N'IndPres', NULL),
('07.20.', 'AGE', N'Fiscal', N'Eventos de Operação', N'OperacaoEventos', NULL),
('08.', 'AGE', N'Integrações', NULL, NULL, NULL),
('08.01.', 'AGE', N'Integrações', N'Integração Mercos', N'IntMercos', NULL),
('08.02.', 'AGE', N'Integrações', N'Configuração de APIs', N'IntAPI', NULL),
('08.03.', 'AGE', N'Integrações', N'Exportações e Importações', N'Integracoes', NULL),
('09.', 'AGE', N'Sistema', NULL, NULL, NULL),
('09.01.', 'AGE', N'Sistema', N'Usuários', N'Usuarios', NULL),
('09.02.', 'AGE', N'Sistema', N'Acessos', N'Acessos', NULL),
('09.03.', 'AGE', N'Sistema', N'Usuários Conectados', N'UsersOn', NULL),
('09.04.', 'AGE', N'Sistema', N'Trocar Senha', N'TrocaSenha', NULL),
('09.05.', 'AGE', N'Sistema', N'Empresas', N'Empresa', NULL),
('09.06.', 'AGE', N'Sistema', N'Parâmetros', N'Parametros', NULL),
('09.07.', 'AGE', N'Sistema', N'Casas Decimais', N'Decimais', NULL),
('09.08.', 'AGE', N'Sistema', N'Painel', N'Dashboard', NULL),
('09.09.', 'AGE', N'Sistema', N'Painéis', N'Dashboards', NULL),
('09.10.', 'AGE', N'Sistema', N'Relatórios', N'Relatorios', NULL),
('09.11.', 'AGE', N'Sistema', N'Atualizar Banco de Dados', N'UPDDB', NULL),
('09.12.', 'AGE', N'Sistema', N'Importar Banco de Dados', N'ImportDB', NULL),
('09.13.', 'AGE', N'Sistema', N'Licença e Atualização', N'Sobre', NULL)
GO
INSERT INTO AplUser (UserNr, APLNr, Le, Inclui, Exclui, Acessa) SELECT 1, APLNr, 1, 1, 1, 1 FROM Aplicacao
GO
