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
