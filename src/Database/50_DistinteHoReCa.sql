-- Minimal stand-in written by art (viewArticolo and the Articoli procedures need these tables) until the owner's file lands:
-- the owner's version of this file replaces it whole.

CREATE TABLE Articolo_DistintaBase (
  IDArtDistintaBase INT IDENTITY PRIMARY KEY,
  IDArt INT NOT NULL,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT '',
  Quantita DECIMAL(18,4) NOT NULL DEFAULT 1,
  Tempo INT NOT NULL DEFAULT 0,
  Nota NVARCHAR(MAX) NULL,
  TimeStampCol ROWVERSION
)
GO

CREATE TABLE Articolo_PuntoVendita_HoReCa (
  IDArtPVHoReCa BIGINT IDENTITY PRIMARY KEY,
  IDPV INT NOT NULL,
  IDArt INT NOT NULL,
  FLAttivo BIT NOT NULL DEFAULT 0,
  FLAbilitaGestGiacenze BIT NOT NULL DEFAULT 0,
  FLTastoColoriPersonalizzati BIT NOT NULL DEFAULT 0,
  TastoColoreSfondo INT NOT NULL DEFAULT 16777215,
  TastoColoreCarattere INT NOT NULL DEFAULT 0,
  FLPreferitiBAR BIT NOT NULL DEFAULT 0,
  FLPreferitiTavoli BIT NOT NULL DEFAULT 0,
  FLPreferitiPalmari BIT NOT NULL DEFAULT 0,
  IDHoReCaReparto INT NOT NULL DEFAULT -1,
  IDHoReCaCentroPrep INT NOT NULL DEFAULT -1,
  IDHoReCaCentroPrep2 INT NOT NULL DEFAULT -1,
  CodTipoCalcoloPrezzoArtCombinazione INT NOT NULL DEFAULT 1,
  MaxGustiArtCombinazione TINYINT NOT NULL DEFAULT 0,
  TimeStampCol ROWVERSION
)
GO

CREATE VIEW viewArticolo_PuntoVendita_HoReCa AS
SELECT h.* FROM Articolo_PuntoVendita_HoReCa h
GO

CREATE TABLE Articolo_PuntoVendita_HoReCaArtComposto (
  IDPV INT NOT NULL,
  IDArt INT NOT NULL,
  CodSottoMenu TINYINT NOT NULL DEFAULT 0,
  NumRiga INT NOT NULL,
  CodTipoEntitaAnag TINYINT NOT NULL DEFAULT 1,
  IDEntitaAnag INT NOT NULL DEFAULT -1,
  TimeStampCol ROWVERSION,
  PRIMARY KEY (IDPV, IDArt, CodSottoMenu, NumRiga)
)
GO
