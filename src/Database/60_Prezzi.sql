-- Minimal stand-in written by art (viewArticolo and the Articoli procedures need these tables) until the owner's file lands:
-- the owner's version of this file replaces it whole.

CREATE TABLE Articolo_PrezzoVendCluster (
    IDArtPrezzoVendCluster INT IDENTITY PRIMARY KEY,
    IDClusterPrezzi INT NOT NULL,
    IDArt INT NOT NULL,
    PrezzoAcq DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVend DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVend2 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato2 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVend3 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato3 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVend4 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato4 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVend5 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato5 DECIMAL(18,4) NOT NULL DEFAULT 0,
    CodStatoAssortimento SMALLINT NOT NULL DEFAULT 1,
    PrezzoVendConsigliato DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendConsigliatoData DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
    PrezzoVendConsigliatoCodApplicazione SMALLINT NOT NULL DEFAULT 0,
    TimeStampCol ROWVERSION
)
GO

-- added by pv (ufnGetUltimoPrezzoAcq reads it), as in the owner's branch
CREATE TABLE Articolo_StoricoPrezziAcq (
    IDClusterPrezzi INT NOT NULL,
    IDArt INT NOT NULL,
    Data DATETIME NOT NULL,
    IDFornitore INT NOT NULL DEFAULT -1,
    CodArtForn NVARCHAR(50) NOT NULL DEFAULT '',
    CodCausale TINYINT NOT NULL,
    PrezzoAcq DECIMAL(18,4) NOT NULL DEFAULT 0,
    CostoAggVal DECIMAL(18,4) NOT NULL DEFAULT 0,
    CostoAggPerc DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoVal DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoPerc NVARCHAR(50) NOT NULL DEFAULT '',
    ScontoMerce NVARCHAR(50) NOT NULL DEFAULT '',
    Ventilazioni DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoAcqNetto DECIMAL(18,4) NOT NULL DEFAULT 0,
    TimeStampCol ROWVERSION,
    PRIMARY KEY (IDClusterPrezzi, IDArt, Data)
)
GO
