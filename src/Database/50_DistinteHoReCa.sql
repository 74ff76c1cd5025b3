-- Distinte base (ArtDistinteBase, ArtDiBaComponenti), distinta base di vendita (ArtDiBaVend),
-- HoReCa per punto vendita (ArtPVHoReCa, ArtPVHoReCaArtComposto), immagini e-commerce (ArtImgEComm),
-- informazioni etichetta prodotto (ArtInfoEtichettaProdotto).
-- Names as the code calls them (IDArtDistinaBaseComp, Articolo_InfornazioniEtichettaProdotto ...).

-- =====================================================================================================
-- Distinta base: testata
-- =====================================================================================================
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
CREATE VIEW viewArticolo_DistintaBase AS
SELECT DB.IDArtDistintaBase, DB.IDArt, DB.Codice, DB.Descrizione, DB.Quantita, DB.Tempo, DB.Nota, DB.TimeStampCol,
  IFNULL(A.Codice, '') AS CodArt, IFNULL(A.Descrizione, '') AS DescrArt, IFNULL(A.CodTipoVendArt, 0) AS CodTipoVendArt
FROM Articolo_DistintaBase DB
LEFT JOIN Articolo A ON A.IDArt = DB.IDArt
GO

-- =====================================================================================================
-- Componenti di distinta base (anagrafica ComponentiDiBa e tipi ComponentiDiBa_Tipi in 00_Sistema.sql)
-- =====================================================================================================
CREATE TABLE Articolo_DistintaBase_Componenti (
  IDArtDistinaBaseComp BIGINT IDENTITY PRIMARY KEY,
  IDArtDistintaBase INT NOT NULL,
  IDCompDistintaBase INT NOT NULL,
  NumRiga INT NOT NULL DEFAULT 0,
  IDUnitaMisura INT NOT NULL DEFAULT -1,
  Quantita DECIMAL(18,4) NOT NULL DEFAULT 0,
  Costo DECIMAL(18,4) NOT NULL DEFAULT 0,
  FLFisso BIT NOT NULL DEFAULT 0,
  Nota NVARCHAR(MAX) NULL,
  TimeStampCol ROWVERSION
)
GO
CREATE VIEW viewArticolo_DistintaBase_Componenti AS
SELECT C.IDArtDistinaBaseComp, C.IDArtDistintaBase, C.IDCompDistintaBase, C.NumRiga, C.IDUnitaMisura, C.Quantita,
  C.Costo, C.FLFisso, C.Nota, C.TimeStampCol,
  IFNULL(M.Descrizione, '') AS Descrizione, IFNULL(M.CodTipo, 0) AS CodTipo, IFNULL(T.Descrizione, '') AS DescrTipo,
  IFNULL(M.PercScarto, 0) AS PercScarto, IFNULL(M.IDUnitaMisuraRif, -1) AS IDUnitaMisuraRif,
  IFNULL(U.Sigla, '') AS SiglaUM
FROM Articolo_DistintaBase_Componenti C
LEFT JOIN ComponentiDiBa M ON M.IDCompDistintaBase = C.IDCompDistintaBase
LEFT JOIN ComponentiDiBa_Tipi T ON T.Codice = M.CodTipo
LEFT JOIN UnitaMisura U ON U.IDUnitaMisura = C.IDUnitaMisura
GO

-- =====================================================================================================
-- Distinta base di vendita
-- =====================================================================================================
CREATE TABLE Articolo_DistintaBaseVend (
  IDArtDistintaBaseVend BIGINT IDENTITY PRIMARY KEY,
  IDArt INT NOT NULL,
  IDArtComponente INT NOT NULL,
  NumRiga INT NOT NULL DEFAULT 0,
  IDUnitaMisura INT NOT NULL DEFAULT -1,
  Quantita DECIMAL(18,4) NOT NULL DEFAULT 0,
  Nota NVARCHAR(MAX) NULL,
  TimeStampCol ROWVERSION
)
GO
CREATE VIEW viewArticolo_DistintaBaseVend AS
SELECT V.IDArtDistintaBaseVend, V.IDArt, V.IDArtComponente, V.NumRiga, V.IDUnitaMisura, V.Quantita, V.Nota, V.TimeStampCol,
  IFNULL(A.Codice, '') AS Codice, IFNULL(A.Descrizione, '') AS Descrizione, IFNULL(U.Sigla, '') AS SiglaUM
FROM Articolo_DistintaBaseVend V
LEFT JOIN Articolo A ON A.IDArt = V.IDArtComponente
LEFT JOIN UnitaMisura U ON U.IDUnitaMisura = V.IDUnitaMisura
GO

-- =====================================================================================================
-- HoReCa per punto vendita
-- =====================================================================================================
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
CREATE UNIQUE INDEX UX_Articolo_PuntoVendita_HoReCa ON Articolo_PuntoVendita_HoReCa (IDPV, IDArt)
GO
-- CodStatoAssortimento: stato assortimento dell'articolo nel cluster prezzi del punto vendita
CREATE VIEW viewArticolo_PuntoVendita_HoReCa AS
SELECT H.IDArtPVHoReCa, H.IDPV, H.IDArt, H.FLAttivo, H.FLAbilitaGestGiacenze, H.FLTastoColoriPersonalizzati,
  H.TastoColoreSfondo, H.TastoColoreCarattere, H.FLPreferitiBAR, H.FLPreferitiTavoli, H.FLPreferitiPalmari,
  H.IDHoReCaReparto, H.IDHoReCaCentroPrep, H.IDHoReCaCentroPrep2, H.CodTipoCalcoloPrezzoArtCombinazione,
  H.MaxGustiArtCombinazione, H.TimeStampCol,
  IFNULL(R.Codice, '') AS HoReCaCodReparto, IFNULL(R.Descrizione, '') AS HoReCaDescrReparto,
  IFNULL(CP.Codice, '') AS HoReCaCodCentroPrep, IFNULL(CP.Descrizione, '') AS HoReCaDescrCentroPrep,
  IFNULL(CP2.Codice, '') AS HoReCaCodCentroPrep2, IFNULL(CP2.Descrizione, '') AS HoReCaDescrCentroPrep2,
  IFNULL(A.IDRepartoCassa, -1) AS IDRepartoCassa,
  IFNULL((SELECT PVC.CodStatoAssortimento FROM Articolo_PrezzoVendCluster PVC
          JOIN PuntoVendita PV ON PV.IDClusterPrezzi = PVC.IDClusterPrezzi
          WHERE PV.IDPV = H.IDPV AND PVC.IDArt = H.IDArt), 0) AS CodStatoAssortimento
FROM Articolo_PuntoVendita_HoReCa H
LEFT JOIN Articolo A ON A.IDArt = H.IDArt
LEFT JOIN HoReCaReparto R ON R.IDHoReCaReparto = H.IDHoReCaReparto
LEFT JOIN HoReCaCentroPrep CP ON CP.IDHoReCaCentroPrep = H.IDHoReCaCentroPrep
LEFT JOIN HoReCaCentroPrep CP2 ON CP2.IDHoReCaCentroPrep = H.IDHoReCaCentroPrep2
GO

-- =====================================================================================================
-- HoReCa: righe degli articoli composti (menu) per punto vendita
-- =====================================================================================================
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
-- Articolo (1) e Variante (2) sono articoli; la scala coperto (3) non ha codice articolo
CREATE VIEW viewArticolo_PuntoVendita_HoReCaArtComposto AS
SELECT H.IDPV, H.IDArt, H.CodSottoMenu, H.NumRiga, H.CodTipoEntitaAnag, H.IDEntitaAnag, H.TimeStampCol,
  CASE WHEN H.CodTipoEntitaAnag IN (1, 2) THEN IFNULL(A.Codice, '') ELSE '' END AS CodArt,
  CASE WHEN H.CodTipoEntitaAnag IN (1, 2) THEN IFNULL(A.Descrizione, '') ELSE '' END AS DescrArt,
  IFNULL(T.Descrizione, '') AS DescrTipoEntitaAnag
FROM Articolo_PuntoVendita_HoReCaArtComposto H
LEFT JOIN Articolo A ON A.IDArt = H.IDEntitaAnag
LEFT JOIN HoReCa_TipiEntitaAnag T ON T.Codice = H.CodTipoEntitaAnag
GO

-- =====================================================================================================
-- Immagini e-commerce
-- =====================================================================================================
CREATE TABLE Articolo_ECommImg (
  IDArtECommImg BIGINT IDENTITY PRIMARY KEY,
  IDArt INT NOT NULL,
  PathImmagine NVARCHAR(500) NOT NULL DEFAULT '',
  FLImgToEcomm BIT NOT NULL DEFAULT 0,
  TimeStampCol ROWVERSION
)
GO
CREATE VIEW viewArticolo_ECommImg AS
SELECT I.IDArtECommImg, I.IDArt, I.PathImmagine, I.FLImgToEcomm, I.TimeStampCol, IFNULL(A.Codice, '') AS CodArt
FROM Articolo_ECommImg I
LEFT JOIN Articolo A ON A.IDArt = I.IDArt
GO

-- =====================================================================================================
-- Informazioni etichetta prodotto: valori per articolo (codici in InfoEtichettaProdotto, 00_Sistema.sql)
-- =====================================================================================================
CREATE TABLE Articolo_InfornazioniEtichettaProdotto (
  IDArt INT NOT NULL,
  Codice SMALLINT NOT NULL,
  ValoreInfo1 NVARCHAR(MAX) NULL,
  ValoreInfo2 NVARCHAR(MAX) NULL,
  TimeStampCol ROWVERSION,
  PRIMARY KEY (IDArt, Codice)
)
GO
CREATE VIEW viewArticolo_InfornazioniEtichettaProdotto AS
SELECT E.IDArt, E.Codice, IFNULL(I.Descrizione, '') AS Descrizione, E.ValoreInfo1, E.ValoreInfo2, E.TimeStampCol
FROM Articolo_InfornazioniEtichettaProdotto E
LEFT JOIN InfoEtichettaProdotto I ON I.Codice = E.Codice
GO

-- =====================================================================================================
-- Procedure: distinta base
-- =====================================================================================================
CREATE PROCEDURE uspInsArtDistintaBase
  @IDArt INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @Quantita DECIMAL(18,4), @Tempo INT,
  @Nota NVARCHAR(MAX) = NULL,
  @TimeStampCol ROWVERSION OUTPUT, @IDArtDistintaBase INT OUTPUT
AS
INSERT INTO Articolo_DistintaBase (IDArt, Codice, Descrizione, Quantita, Tempo, Nota)
VALUES (@IDArt, @Codice, @Descrizione, @Quantita, @Tempo, @Nota);
SET @IDArtDistintaBase = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_DistintaBase WHERE IDArtDistintaBase = @IDArtDistintaBase);
GO
CREATE PROCEDURE uspUpdArtDistintaBase
  @IDArtDistintaBase INT, @IDArt INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @Quantita DECIMAL(18,4),
  @Tempo INT, @Nota NVARCHAR(MAX) = NULL,
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_DistintaBase WHERE IDArtDistintaBase = @IDArtDistintaBase AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Distinta base modificata o eliminata da un altro utente', 16, 1);
UPDATE Articolo_DistintaBase SET IDArt = @IDArt, Codice = @Codice, Descrizione = @Descrizione, Quantita = @Quantita,
  Tempo = @Tempo, Nota = @Nota
WHERE IDArtDistintaBase = @IDArtDistintaBase;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_DistintaBase WHERE IDArtDistintaBase = @IDArtDistintaBase);
GO
-- elimina la distinta base e le specifiche (componenti) associate
CREATE PROCEDURE uspDelArtDistintaBase
  @IDArtDistintaBase INT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_DistintaBase WHERE IDArtDistintaBase = @IDArtDistintaBase AND TimeStampCol = @TimeStampCol) RAISERROR('Distinta base modificata o eliminata da un altro utente', 16, 1);
DELETE FROM Articolo_DistintaBase_Componenti WHERE IDArtDistintaBase = @IDArtDistintaBase;
DELETE FROM Articolo_DistintaBase WHERE IDArtDistintaBase = @IDArtDistintaBase;
GO

-- =====================================================================================================
-- Procedure: componenti di distinta base
-- =====================================================================================================
CREATE PROCEDURE uspInsArtDistintaBaseComp
  @IDArtDistintaBase INT, @IDCompDistintaBase INT, @NumRiga INT, @IDUnitaMisura INT, @Quantita DECIMAL(18,4),
  @Costo DECIMAL(18,4), @FLFisso BIT, @Nota NVARCHAR(MAX) = NULL,
  @TimeStampCol ROWVERSION OUTPUT, @IDArtDistintaBaseComp BIGINT OUTPUT
AS
INSERT INTO Articolo_DistintaBase_Componenti (IDArtDistintaBase, IDCompDistintaBase, NumRiga, IDUnitaMisura, Quantita, Costo, FLFisso, Nota)
VALUES (@IDArtDistintaBase, @IDCompDistintaBase, @NumRiga, @IDUnitaMisura, @Quantita, @Costo, @FLFisso, @Nota);
SET @IDArtDistintaBaseComp = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_DistintaBase_Componenti WHERE IDArtDistinaBaseComp = @IDArtDistintaBaseComp);
GO
CREATE PROCEDURE uspUpdArtDistintaBaseComp
  @IDArtDistintaBaseComp BIGINT, @IDArtDistintaBase INT, @IDCompDistintaBase INT, @NumRiga INT, @IDUnitaMisura INT,
  @Quantita DECIMAL(18,4), @Costo DECIMAL(18,4), @FLFisso BIT, @Nota NVARCHAR(MAX) = NULL,
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_DistintaBase_Componenti WHERE IDArtDistinaBaseComp = @IDArtDistintaBaseComp AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Componente di distinta base modificato o eliminato da un altro utente', 16, 1);
UPDATE Articolo_DistintaBase_Componenti SET IDArtDistintaBase = @IDArtDistintaBase, IDCompDistintaBase = @IDCompDistintaBase,
  NumRiga = @NumRiga, IDUnitaMisura = @IDUnitaMisura, Quantita = @Quantita, Costo = @Costo, FLFisso = @FLFisso, Nota = @Nota
WHERE IDArtDistinaBaseComp = @IDArtDistintaBaseComp;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_DistintaBase_Componenti WHERE IDArtDistinaBaseComp = @IDArtDistintaBaseComp);
GO
CREATE PROCEDURE uspDelArtDistintaBaseComp
  @IDArtDistintaBaseComp BIGINT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_DistintaBase_Componenti WHERE IDArtDistinaBaseComp = @IDArtDistintaBaseComp AND TimeStampCol = @TimeStampCol) RAISERROR('Componente di distinta base modificato o eliminato da un altro utente', 16, 1);
DELETE FROM Articolo_DistintaBase_Componenti WHERE IDArtDistinaBaseComp = @IDArtDistintaBaseComp;
GO

-- =====================================================================================================
-- Procedure: distinta base di vendita
-- =====================================================================================================
CREATE PROCEDURE uspInsDiBaVend
  @IDArt INT, @IDArtComponente INT, @NumRiga INT, @IDUnitaMisura INT, @Quantita DECIMAL(18,4),
  @Nota NVARCHAR(MAX) = NULL,
  @TimeStampCol ROWVERSION OUTPUT, @IDArtDistintaBaseVend BIGINT OUTPUT
AS
INSERT INTO Articolo_DistintaBaseVend (IDArt, IDArtComponente, NumRiga, IDUnitaMisura, Quantita, Nota)
VALUES (@IDArt, @IDArtComponente, @NumRiga, @IDUnitaMisura, @Quantita, @Nota);
SET @IDArtDistintaBaseVend = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_DistintaBaseVend WHERE IDArtDistintaBaseVend = @IDArtDistintaBaseVend);
GO
CREATE PROCEDURE uspUpdDiBaVend
  @IDArtDistintaBaseVend BIGINT, @IDArt INT, @IDArtComponente INT, @NumRiga INT, @IDUnitaMisura INT,
  @Quantita DECIMAL(18,4), @Nota NVARCHAR(MAX) = NULL,
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_DistintaBaseVend WHERE IDArtDistintaBaseVend = @IDArtDistintaBaseVend AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Componente di distinta base di vendita modificato o eliminato da un altro utente', 16, 1);
UPDATE Articolo_DistintaBaseVend SET IDArt = @IDArt, IDArtComponente = @IDArtComponente, NumRiga = @NumRiga,
  IDUnitaMisura = @IDUnitaMisura, Quantita = @Quantita, Nota = @Nota
WHERE IDArtDistintaBaseVend = @IDArtDistintaBaseVend;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_DistintaBaseVend WHERE IDArtDistintaBaseVend = @IDArtDistintaBaseVend);
GO
CREATE PROCEDURE uspDelDiBaVend
  @IDArtDistintaBaseVend BIGINT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_DistintaBaseVend WHERE IDArtDistintaBaseVend = @IDArtDistintaBaseVend AND TimeStampCol = @TimeStampCol) RAISERROR('Componente di distinta base di vendita modificato o eliminato da un altro utente', 16, 1);
DELETE FROM Articolo_DistintaBaseVend WHERE IDArtDistintaBaseVend = @IDArtDistintaBaseVend;
GO

-- =====================================================================================================
-- Procedure: HoReCa per punto vendita
-- =====================================================================================================
CREATE PROCEDURE uspInsArtPVHoReCa
  @IDPV INT, @IDArt INT, @FLAttivo BIT, @FLAbilitaGestGiacenze BIT, @FLTastoColoriPersonalizzati BIT,
  @TastoColoreSfondo INT, @TastoColoreCarattere INT, @FLPreferitiBAR BIT, @FLPreferitiTavoli BIT, @FLPreferitiPalmari BIT,
  @IDHoReCaCentroPrep INT, @IDHoReCaCentroPrep2 INT, @IDHoReCaReparto INT, @CodTipoCalcoloPrezzoArtCombinazione INT,
  @MaxGustiArtCombinazione TINYINT,
  @TimeStampCol ROWVERSION OUTPUT, @IDArtPVHoReCa BIGINT OUTPUT
AS
INSERT INTO Articolo_PuntoVendita_HoReCa (IDPV, IDArt, FLAttivo, FLAbilitaGestGiacenze, FLTastoColoriPersonalizzati,
  TastoColoreSfondo, TastoColoreCarattere, FLPreferitiBAR, FLPreferitiTavoli, FLPreferitiPalmari,
  IDHoReCaCentroPrep, IDHoReCaCentroPrep2, IDHoReCaReparto, CodTipoCalcoloPrezzoArtCombinazione, MaxGustiArtCombinazione)
VALUES (@IDPV, @IDArt, @FLAttivo, @FLAbilitaGestGiacenze, @FLTastoColoriPersonalizzati,
  @TastoColoreSfondo, @TastoColoreCarattere, @FLPreferitiBAR, @FLPreferitiTavoli, @FLPreferitiPalmari,
  @IDHoReCaCentroPrep, @IDHoReCaCentroPrep2, @IDHoReCaReparto, @CodTipoCalcoloPrezzoArtCombinazione, @MaxGustiArtCombinazione);
SET @IDArtPVHoReCa = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_PuntoVendita_HoReCa WHERE IDArtPVHoReCa = @IDArtPVHoReCa);
GO
CREATE PROCEDURE uspUpdArtPVHoReCa
  @IDArtPVHoReCa BIGINT,
  @IDPV INT, @IDArt INT, @FLAttivo BIT, @FLAbilitaGestGiacenze BIT, @FLTastoColoriPersonalizzati BIT,
  @TastoColoreSfondo INT, @TastoColoreCarattere INT, @FLPreferitiBAR BIT, @FLPreferitiTavoli BIT, @FLPreferitiPalmari BIT,
  @IDHoReCaCentroPrep INT, @IDHoReCaCentroPrep2 INT, @IDHoReCaReparto INT, @CodTipoCalcoloPrezzoArtCombinazione INT,
  @MaxGustiArtCombinazione TINYINT,
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_PuntoVendita_HoReCa WHERE IDArtPVHoReCa = @IDArtPVHoReCa AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Impostazioni HoReCa modificate o eliminate da un altro utente', 16, 1);
UPDATE Articolo_PuntoVendita_HoReCa SET IDPV = @IDPV, IDArt = @IDArt, FLAttivo = @FLAttivo,
  FLAbilitaGestGiacenze = @FLAbilitaGestGiacenze, FLTastoColoriPersonalizzati = @FLTastoColoriPersonalizzati,
  TastoColoreSfondo = @TastoColoreSfondo, TastoColoreCarattere = @TastoColoreCarattere, FLPreferitiBAR = @FLPreferitiBAR,
  FLPreferitiTavoli = @FLPreferitiTavoli, FLPreferitiPalmari = @FLPreferitiPalmari, IDHoReCaCentroPrep = @IDHoReCaCentroPrep,
  IDHoReCaCentroPrep2 = @IDHoReCaCentroPrep2, IDHoReCaReparto = @IDHoReCaReparto,
  CodTipoCalcoloPrezzoArtCombinazione = @CodTipoCalcoloPrezzoArtCombinazione, MaxGustiArtCombinazione = @MaxGustiArtCombinazione
WHERE IDArtPVHoReCa = @IDArtPVHoReCa;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_PuntoVendita_HoReCa WHERE IDArtPVHoReCa = @IDArtPVHoReCa);
GO
CREATE PROCEDURE uspDelArtPVHoReCa
  @IDArtPVHoReCa BIGINT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_PuntoVendita_HoReCa WHERE IDArtPVHoReCa = @IDArtPVHoReCa AND TimeStampCol = @TimeStampCol) RAISERROR('Impostazioni HoReCa modificate o eliminate da un altro utente', 16, 1);
DELETE FROM Articolo_PuntoVendita_HoReCa WHERE IDArtPVHoReCa = @IDArtPVHoReCa;
GO
CREATE PROCEDURE uspInsArtPVHoReCaArtComposto
  @IDPV INT, @IDArt INT, @NumRiga INT, @CodTipoEntitaAnag TINYINT, @IDEntitaAnag INT, @CodSottoMenu TINYINT,
  @TimeStampCol ROWVERSION OUTPUT
AS
INSERT INTO Articolo_PuntoVendita_HoReCaArtComposto (IDPV, IDArt, NumRiga, CodTipoEntitaAnag, IDEntitaAnag, CodSottoMenu)
VALUES (@IDPV, @IDArt, @NumRiga, @CodTipoEntitaAnag, @IDEntitaAnag, @CodSottoMenu);
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_PuntoVendita_HoReCaArtComposto
  WHERE IDPV = @IDPV AND IDArt = @IDArt AND CodSottoMenu = @CodSottoMenu AND NumRiga = @NumRiga);
GO

-- =====================================================================================================
-- Procedure: immagini e-commerce (nomi come li chiama il codice)
-- =====================================================================================================
CREATE PROCEDURE uspInsArtECommImg
  @IDArt INT, @PathImmagine NVARCHAR(500), @FLImgToEcomm BIT,
  @TimeStampCol ROWVERSION OUTPUT, @IDArtECommImg BIGINT OUTPUT
AS
INSERT INTO Articolo_ECommImg (IDArt, PathImmagine, FLImgToEcomm) VALUES (@IDArt, @PathImmagine, @FLImgToEcomm);
SET @IDArtECommImg = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_ECommImg WHERE IDArtECommImg = @IDArtECommImg);
GO
CREATE PROCEDURE uspUpdArtImgEComm
  @IDArtECommImg BIGINT, @IDArt INT, @PathImmagine NVARCHAR(500), @FLImgToEcomm BIT,
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_ECommImg WHERE IDArtECommImg = @IDArtECommImg AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Immagine e-commerce modificata o eliminata da un altro utente', 16, 1);
UPDATE Articolo_ECommImg SET IDArt = @IDArt, PathImmagine = @PathImmagine, FLImgToEcomm = @FLImgToEcomm
WHERE IDArtECommImg = @IDArtECommImg;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_ECommImg WHERE IDArtECommImg = @IDArtECommImg);
GO
CREATE PROCEDURE uspDelArtImgEComm
  @IDArtECommImg BIGINT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_ECommImg WHERE IDArtECommImg = @IDArtECommImg AND TimeStampCol = @TimeStampCol) RAISERROR('Immagine e-commerce modificata o eliminata da un altro utente', 16, 1);
DELETE FROM Articolo_ECommImg WHERE IDArtECommImg = @IDArtECommImg;
GO

-- =====================================================================================================
-- Procedure: informazioni etichetta prodotto. AddItems rimanda le righe gia' salvate: inserisce o aggiorna.
-- =====================================================================================================
CREATE PROCEDURE uspInsInfoEtichettaProd
  @IDArt INT, @Codice SMALLINT, @ValoreInfo1 NVARCHAR(MAX) = NULL, @ValoreInfo2 NVARCHAR(MAX) = NULL,
  @TimeStampCol ROWVERSION OUTPUT
AS
UPDATE Articolo_InfornazioniEtichettaProdotto SET ValoreInfo1 = @ValoreInfo1, ValoreInfo2 = @ValoreInfo2
WHERE IDArt = @IDArt AND Codice = @Codice;
INSERT INTO Articolo_InfornazioniEtichettaProdotto (IDArt, Codice, ValoreInfo1, ValoreInfo2)
SELECT @IDArt, @Codice, @ValoreInfo1, @ValoreInfo2
WHERE NOT EXISTS (SELECT 1 FROM Articolo_InfornazioniEtichettaProdotto WHERE IDArt = @IDArt AND Codice = @Codice);
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_InfornazioniEtichettaProdotto WHERE IDArt = @IDArt AND Codice = @Codice);
GO
