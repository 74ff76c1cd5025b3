-- Tipi di codice articolo alternativo (ArtTipiCodiceAlt.vb), in the SqlServerStandIn dialect.
CREATE TABLE Articolo_TipiCodiceAlt (
    IDArtTipoCodAlt INT IDENTITY PRIMARY KEY,
    Codice NVARCHAR(20) NOT NULL,
    Descrizione NVARCHAR(50) NOT NULL DEFAULT '',
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
CREATE UNIQUE INDEX UX_Articolo_TipiCodiceAlt_Codice ON Articolo_TipiCodiceAlt (Codice)
GO
CREATE VIEW viewArticolo_TipiCodiceAlt AS
SELECT IDArtTipoCodAlt, Codice, Descrizione, Nota, TimeStampCol FROM Articolo_TipiCodiceAlt
GO
CREATE PROCEDURE uspInsArtTipoCodiceAlt
    @Codice NVARCHAR(20), @Descrizione NVARCHAR(50), @Nota NVARCHAR(MAX) = NULL,
    @TimeStampCol ROWVERSION OUTPUT, @IDArtTipoCodAlt INT OUTPUT
AS
INSERT INTO Articolo_TipiCodiceAlt (Codice, Descrizione, Nota) VALUES (@Codice, @Descrizione, @Nota);
SET @IDArtTipoCodAlt = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_TipiCodiceAlt WHERE IDArtTipoCodAlt = @IDArtTipoCodAlt);
GO
CREATE PROCEDURE uspUpdArtTipoCodiceAlt
    @IDArtTipoCodAlt INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(50), @Nota NVARCHAR(MAX) = NULL,
    @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_TipiCodiceAlt WHERE IDArtTipoCodAlt = @IDArtTipoCodAlt AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Il tipo codice alternativo è stato modificato o eliminato da un altro utente.', 16, 1);
UPDATE Articolo_TipiCodiceAlt SET Codice = @Codice, Descrizione = @Descrizione, Nota = @Nota WHERE IDArtTipoCodAlt = @IDArtTipoCodAlt;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_TipiCodiceAlt WHERE IDArtTipoCodAlt = @IDArtTipoCodAlt);
GO
CREATE PROCEDURE uspDelArtTipoCodiceAlt
    @IDArtTipoCodAlt INT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_TipiCodiceAlt WHERE IDArtTipoCodAlt = @IDArtTipoCodAlt AND TimeStampCol = @TimeStampCol) RAISERROR('Il tipo codice alternativo è stato modificato o eliminato da un altro utente.', 16, 1);
DELETE FROM Articolo_TipiCodiceAlt WHERE IDArtTipoCodAlt = @IDArtTipoCodAlt;
GO
