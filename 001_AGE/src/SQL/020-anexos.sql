-- Attachments of any record (Anexos dialog): the record is the screen (Form) and its key (ChaveSerie, ChaveNr).
CREATE TABLE Anexos (
    AnexoNr int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_Anexos PRIMARY KEY,
    Form nvarchar(50) NOT NULL,
    ChaveSerie nvarchar(20) NOT NULL,
    ChaveNr nvarchar(30) NOT NULL,
    Arquivo nvarchar(260) NOT NULL,
    Conteudo varbinary(max) NOT NULL,
    Data datetime NOT NULL CONSTRAINT DF_Anexos_Data DEFAULT (GETDATE())
)
GO
CREATE INDEX IX_Anexos_Chave ON Anexos (Form, ChaveSerie, ChaveNr)
GO
