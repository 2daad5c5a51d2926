-- AGE base schema: document counters (Contadores, spContadores), the first cadastros and the
-- CNPJ/CPF formatter. T-SQL for SQL Server; batches are separated by GO lines, scripts run in name order.

CREATE TABLE Contadores (
    PVendaNr int NOT NULL,
    Serie smallint NOT NULL,
    Doc nvarchar(30) NOT NULL,
    Contador decimal(18, 0) NOT NULL CONSTRAINT DF_Contadores_Contador DEFAULT (1),
    Descricao nvarchar(100) NULL,
    Grupo nvarchar(50) NULL,
    CONSTRAINT PK_Contadores PRIMARY KEY CLUSTERED (PVendaNr, Serie, Doc)
)
GO

-- Hands out the next number of a document: @pContador gets the counter's current value and
-- @pSerie its serie (the one passed in, or the document's first serie), and the counter advances
-- by @pContar. @pContador stays NULL when the company has no counter for the document.
CREATE PROCEDURE spContadores
    @pPVendaNr float,
    @pDoc nvarchar(30),
    @pSerie smallint OUTPUT,
    @pContador float OUTPUT,
    @pContar smallint = 1
AS
BEGIN
    SET NOCOUNT ON
    SET @pContador = NULL
    SELECT TOP 1 @pContador = Contador, @pSerie = Serie FROM Contadores WITH (UPDLOCK)
     WHERE PVendaNr = @pPVendaNr AND Doc = @pDoc AND (@pSerie IS NULL OR Serie = @pSerie)
     ORDER BY Serie
    IF @pContador IS NOT NULL
        UPDATE Contadores SET Contador = Contador + @pContar
         WHERE PVendaNr = @pPVendaNr AND Doc = @pDoc AND Serie = @pSerie
END
GO

CREATE TABLE Familia (
    FamiliaNr int IDENTITY(1,1) NOT NULL,
    Familia nvarchar(60) NOT NULL,
    UserCad int NULL,
    Cadastrado datetime NULL,
    UserAlt int NULL,
    Atualizado datetime NULL,
    CONSTRAINT PK_Familia PRIMARY KEY CLUSTERED (FamiliaNr)
)
GO

-- Formats a CNPJ ('Jurídica': 00.000.000/0000-00) or a CPF (000.000.000-00) from its digits.
CREATE FUNCTION dbo.FMPessoa (@Pessoa nvarchar(20), @Doc nvarchar(20))
RETURNS nvarchar(20)
AS
BEGIN
    DECLARE @d nvarchar(20) = REPLACE(REPLACE(REPLACE(ISNULL(@Doc, ''), '.', ''), '-', ''), '/', '')
    IF @d = '' RETURN @Doc
    IF @Pessoa = 'Jurídica'
        RETURN STUFF(STUFF(STUFF(STUFF(RIGHT(REPLICATE('0', 14) + @d, 14), 13, 0, '-'), 9, 0, '/'), 6, 0, '.'), 3, 0, '.')
    RETURN STUFF(STUFF(STUFF(RIGHT(REPLICATE('0', 11) + @d, 11), 10, 0, '-'), 7, 0, '.'), 4, 0, '.')
END
GO
