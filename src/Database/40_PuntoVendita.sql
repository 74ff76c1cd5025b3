-- Minimal stand-in written by art (viewArticolo and the Articoli procedures need these tables) until the owner's file lands:
-- the owner's version of this file replaces it whole.

CREATE TABLE Articolo_PuntoVendita_Movimenti (
    IDPV INT NOT NULL,
    IDArt INT NOT NULL,
    CodTipo SMALLINT NOT NULL,
    Data DATETIME NOT NULL,
    Quantita DECIMAL(18,4) NOT NULL DEFAULT 0,
    QtaMisura DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValAcq DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValVend DECIMAL(18,4) NOT NULL DEFAULT 0,
    TimeStampCol ROWVERSION,
    PRIMARY KEY (IDPV, IDArt, CodTipo, Data)
)
GO
