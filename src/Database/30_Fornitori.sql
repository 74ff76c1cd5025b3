-- Minimal stand-in written by art (viewArticolo and the Articoli procedures need these tables) until the owner's file lands:
-- the owner's version of this file replaces it whole.

CREATE TABLE Fornitore_Articoli (
    IDArtForn BIGINT IDENTITY PRIMARY KEY,
    IDFornitore INT NOT NULL,
    IDArt INT NOT NULL,
    CodArtForn NVARCHAR(50) NOT NULL DEFAULT '',
    Descrizione NVARCHAR(100) NOT NULL DEFAULT '',
    NumRigaListino INT NOT NULL DEFAULT 0,
    PezziCartone INT NOT NULL DEFAULT 1,
    PalletNumImballiStrato SMALLINT NOT NULL DEFAULT 0,
    PalletNumImballi SMALLINT NOT NULL DEFAULT 0,
    PalletNumStrati SMALLINT NOT NULL DEFAULT 0,
    FLAttivo BIT NOT NULL DEFAULT 1,
    FLEsportato BIT NOT NULL DEFAULT 0,
    Nota NVARCHAR(MAX) NOT NULL DEFAULT '',
    DataInserimento DATETIME NOT NULL DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')),
    TimeStampCol ROWVERSION
)
GO
