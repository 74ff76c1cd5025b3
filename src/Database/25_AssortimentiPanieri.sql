-- Assortimenti e panieri di articoli: AssortimentiArt.vb, AssortimentiArt_Art.vb, PanieriArt.vb
-- Clienti di fatturazione (NumCliFatt): 00_Sistema.sql

--#TYPE NumArt INT
--#TYPE NumCliFatt INT

CREATE TABLE AssortimentoArt (
    IDAssortimentoArt INT IDENTITY PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT '',
    Descrizione NVARCHAR(50) NOT NULL,
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO

CREATE TABLE AssortimentoArt_Articoli (
    IDAssortimentoArt INT NOT NULL,
    IDArt INT NOT NULL,
    PRIMARY KEY (IDAssortimentoArt, IDArt)
)
GO

CREATE VIEW viewAssortimentoArt AS
SELECT aa.IDAssortimentoArt, aa.Codice, aa.Descrizione, aa.Nota, aa.TimeStampCol,
       (SELECT COUNT(*) FROM AssortimentoArt_Articoli aaa WHERE aaa.IDAssortimentoArt = aa.IDAssortimentoArt) AS NumArt,
       (SELECT COUNT(*) FROM ClienteFatt cf WHERE cf.IDAssortimentoArt = aa.IDAssortimentoArt) AS NumCliFatt
FROM AssortimentoArt aa
GO

CREATE VIEW viewAssortimentoArt_Articoli AS
SELECT aaa.IDAssortimentoArt, aaa.IDArt, va.Codice AS CodArt, va.Descrizione AS DescrArt,
       va.CodRepartoCassa, va.DescrRepartoCassa, va.CodCategoria, va.DescrCategoria,
       va.CodClasse, va.DescrClasse, va.CodSottoClasse, va.DescrSottoClasse
FROM AssortimentoArt_Articoli aaa
INNER JOIN viewArticolo va ON va.IDArt = aaa.IDArt
GO

CREATE PROCEDURE uspInsAssortimentoArt
  @Codice NVARCHAR(20), @Descrizione NVARCHAR(50), @Nota NVARCHAR(MAX),
  @TimeStampCol ROWVERSION OUTPUT, @IDAssortimentoArt INT OUTPUT
AS
INSERT INTO AssortimentoArt (Codice, Descrizione, Nota) VALUES (@Codice, @Descrizione, @Nota);
SET @IDAssortimentoArt = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM AssortimentoArt WHERE IDAssortimentoArt = @IDAssortimentoArt);
GO

CREATE PROCEDURE uspUpdAssortimentoArt
  @IDAssortimentoArt INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(50), @Nota NVARCHAR(MAX),
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM AssortimentoArt WHERE IDAssortimentoArt = @IDAssortimentoArt AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('L''assortimento e'' stato modificato o cancellato da un altro utente.', 16, 1);
UPDATE AssortimentoArt SET Codice = @Codice, Descrizione = @Descrizione, Nota = @Nota WHERE IDAssortimentoArt = @IDAssortimentoArt;
SET @TimeStampCol = (SELECT TimeStampCol FROM AssortimentoArt WHERE IDAssortimentoArt = @IDAssortimentoArt);
GO

CREATE PROCEDURE uspDelAssortimentoArt @IDAssortimentoArt INT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM AssortimentoArt WHERE IDAssortimentoArt = @IDAssortimentoArt AND TimeStampCol = @TimeStampCol) RAISERROR('L''assortimento e'' stato modificato o cancellato da un altro utente.', 16, 1);
DELETE FROM AssortimentoArt_Articoli WHERE IDAssortimentoArt = @IDAssortimentoArt;
DELETE FROM AssortimentoArt WHERE IDAssortimentoArt = @IDAssortimentoArt;
GO

CREATE TABLE PaniereArt (
    IDPaniereArt INT IDENTITY PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL DEFAULT '',
    Descrizione NVARCHAR(50) NOT NULL,
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO

CREATE TABLE PaniereArt_Articoli (
    IDPaniereArt INT NOT NULL,
    IDArt INT NOT NULL,
    PRIMARY KEY (IDPaniereArt, IDArt)
)
GO

CREATE VIEW viewPaniereArt AS
SELECT pa.IDPaniereArt, pa.Codice, pa.Descrizione, pa.Nota, pa.TimeStampCol
FROM PaniereArt pa
GO

CREATE VIEW viewPaniereArt_Articoli AS
SELECT paa.IDPaniereArt, paa.IDArt, a.Codice AS CodArt, a.Descrizione AS DescrArt
FROM PaniereArt_Articoli paa
INNER JOIN Articolo a ON a.IDArt = paa.IDArt
GO

CREATE PROCEDURE uspInsPaniereArt
  @Codice NVARCHAR(20), @Descrizione NVARCHAR(50), @Nota NVARCHAR(MAX),
  @TimeStampCol ROWVERSION OUTPUT, @IDPaniereArt INT OUTPUT
AS
INSERT INTO PaniereArt (Codice, Descrizione, Nota) VALUES (@Codice, @Descrizione, @Nota);
SET @IDPaniereArt = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM PaniereArt WHERE IDPaniereArt = @IDPaniereArt);
GO

CREATE PROCEDURE uspUpdPaniereArt
  @IDPaniereArt INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(50), @Nota NVARCHAR(MAX),
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM PaniereArt WHERE IDPaniereArt = @IDPaniereArt AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Il paniere e'' stato modificato o cancellato da un altro utente.', 16, 1);
UPDATE PaniereArt SET Codice = @Codice, Descrizione = @Descrizione, Nota = @Nota WHERE IDPaniereArt = @IDPaniereArt;
SET @TimeStampCol = (SELECT TimeStampCol FROM PaniereArt WHERE IDPaniereArt = @IDPaniereArt);
GO

CREATE PROCEDURE uspDelPaniereArt @IDPaniereArt INT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM PaniereArt WHERE IDPaniereArt = @IDPaniereArt AND TimeStampCol = @TimeStampCol) RAISERROR('Il paniere e'' stato modificato o cancellato da un altro utente.', 16, 1);
DELETE FROM PaniereArt_Articoli WHERE IDPaniereArt = @IDPaniereArt;
DELETE FROM PaniereArt WHERE IDPaniereArt = @IDPaniereArt;
GO

CREATE PROCEDURE uspInsPaniereArtArt @IDPaniereArt INT, @IDArt INT
AS
INSERT INTO PaniereArt_Articoli (IDPaniereArt, IDArt) VALUES (@IDPaniereArt, @IDArt);
GO

CREATE PROCEDURE uspDelPaniereArtArt @IDPaniereArt INT, @IDArt INT
AS
DELETE FROM PaniereArt_Articoli WHERE IDPaniereArt = @IDPaniereArt AND IDArt = @IDArt;
GO
