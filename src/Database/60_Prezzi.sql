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
