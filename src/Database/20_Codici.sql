-- Minimal stand-in written by art (viewArticolo and the Articoli procedures need these tables) until the owner's file lands:
-- the owner's version of this file replaces it whole.

CREATE TABLE Articolo_CodiciCassa (
    IDArtCodCassa INT IDENTITY PRIMARY KEY,
    IDArt INT NULL,
    Codice NVARCHAR(20) NOT NULL,
    CodTipo SMALLINT NOT NULL DEFAULT 1,
    CodStato SMALLINT NOT NULL DEFAULT 0,
    Descrizione NVARCHAR(50) NULL,
    NumPezzi SMALLINT NOT NULL DEFAULT 1,
    Prezzo DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoVal DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoPerc DECIMAL(18,4) NOT NULL DEFAULT 0,
    IDLayoutEtichettaStandard INT NOT NULL DEFAULT -1,
    IDLayoutEtichettaOfferta INT NOT NULL DEFAULT -1,
    NumEtichetteStandard TINYINT NOT NULL DEFAULT 1,
    NumEtichetteOfferta TINYINT NOT NULL DEFAULT 0,
    NumEtichetteStampare TINYINT NOT NULL DEFAULT 0,
    IDLayoutEtichettaStampare INT NOT NULL DEFAULT -1,
    DataUltimaVendita DATETIME NULL,
    IDRaccoltaFid INT NOT NULL DEFAULT -1,
    IDCategoriaTessFid INT NOT NULL DEFAULT -1,
    CostoPunti INT NOT NULL DEFAULT 0,
    FLEtichettaScaffale BIT NOT NULL DEFAULT 0,
    FLEtichettaProdotto BIT NOT NULL DEFAULT 0,
    DataInserimento DATETIME NOT NULL DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')),
    TimeStampCol ROWVERSION
)
GO

CREATE TABLE Articolo_CodiciBilancia (
    IDArtCodBilancia INT IDENTITY PRIMARY KEY,
    IDArt INT NOT NULL,
    IDArtCodCassa INT NOT NULL DEFAULT -1,
    CodStato SMALLINT NOT NULL DEFAULT 0,
    IDBancoBilancia INT NOT NULL,
    CodTipo SMALLINT NOT NULL DEFAULT 1,
    Codice NVARCHAR(20) NOT NULL,
    CodTasto SMALLINT NOT NULL DEFAULT 0,
    Descrizione NVARCHAR(50) NULL,
    Prezzo DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoVal DECIMAL(18,4) NOT NULL DEFAULT 0,
    GGConservazione SMALLINT NOT NULL DEFAULT 0,
    CodLayout SMALLINT NOT NULL DEFAULT 0,
    Tara DECIMAL(18,4) NOT NULL DEFAULT 0,
    Etichetta1 NVARCHAR(100) NULL, Etichetta2 NVARCHAR(100) NULL, Etichetta3 NVARCHAR(100) NULL,
    Etichetta4 NVARCHAR(100) NULL, Etichetta5 NVARCHAR(100) NULL, Etichetta6 NVARCHAR(100) NULL,
    Etichetta7 NVARCHAR(100) NULL, Etichetta8 NVARCHAR(100) NULL, Etichetta9 NVARCHAR(100) NULL,
    Etichetta10 NVARCHAR(100) NULL,
    FLTracciabilita BIT NOT NULL DEFAULT 0,
    Varieta NVARCHAR(50) NULL,
    Origine NVARCHAR(50) NULL,
    Categoria NVARCHAR(50) NULL,
    Calibro NVARCHAR(50) NULL,
    Nota NVARCHAR(MAX) NULL,
    TimeStampCol ROWVERSION
)
GO
