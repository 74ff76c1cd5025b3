-- Per-store data of an article: store settings, counters, stock movements, expiry dates, lots, label print queue.
-- Classes: ArticoliPuntoVendita, ArticoliPuntoVenditaContatori, ArtPuntoVenditaMovimenti, ArtDateScadenza,
-- ArtStoricoLotti, ArtEtichetteCodaStampa. The stock functions are in 08_FunzioniGiacenza.sql.

--#TYPE QtaGiacenza DECIMAL(18,4)
--#TYPE QtaMisuraGiacenza DECIMAL(18,4)
--#TYPE QtaGiacenzaDepositi DECIMAL(18,4)
--#TYPE QtaMisuraGiacenzaDepositi DECIMAL(18,4)
--#TYPE PrezzoVendIvato DECIMAL(18,4)
--#TYPE DocCodTipoDocAcq SMALLINT
--#TYPE DocData DATETIME

-- ============================================================================================
-- Store settings (ArticoliPuntoVendita)
-- ============================================================================================

CREATE TABLE Articolo_PuntoVendita (
    IDArtPV BIGINT IDENTITY PRIMARY KEY,
    IDArt INT NOT NULL,
    IDPV INT NOT NULL,
    ScortaMin DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScortaMax DECIMAL(18,4) NOT NULL DEFAULT 0,
    DataInventario DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
    PickingCorridoio SMALLINT NOT NULL DEFAULT 0,
    PickingLato TINYINT NOT NULL DEFAULT 1,
    PickingHPos SMALLINT NOT NULL DEFAULT 0,
    PickingVPos SMALLINT NOT NULL DEFAULT 0,
    IDFornUltimoOrdine INT NOT NULL DEFAULT -1,
    DataUltimoOrdine DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
    QtaUltimoOrdine DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValUltimoOrdine DECIMAL(18,4) NOT NULL DEFAULT 0,
    IDFornUltimoAcq INT NOT NULL DEFAULT -1,
    DataUltimoAcq DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
    QtaUltimoAcq DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValUltimoAcq DECIMAL(18,4) NOT NULL DEFAULT 0,
    TimeStampCol ROWVERSION
)
GO

CREATE UNIQUE INDEX UX_Articolo_PuntoVendita ON Articolo_PuntoVendita (IDArt, IDPV)
GO

CREATE VIEW viewArticolo_PuntoVendita AS
SELECT apv.*,
       IFNULL(pv.Codice, '') AS CodPV,
       IFNULL(pv.Descrizione, '') AS DescrPV,
       IFNULL(pv.FLMagEsterno, 0) AS FLMagEsterno,
       IFNULL(pv.FLDeposito, 0) AS FLDeposito,
       IFNULL(fo.Codice, '') AS CodFornUltimoOrdine,
       IFNULL(fo.Descrizione, '') AS DescrFornUltimoOrdine,
       IFNULL(fa.Codice, '') AS CodFornUltimoAcq,
       IFNULL(fa.Descrizione, '') AS DescrFornUltimoAcq,
       dbo.ufnComputeQtaGiacenzaArticolo(apv.IDPV, apv.IDArt, GETDATE()) AS QtaGiacenza,
       dbo.ufnComputeQtaMisuraGiacenzaArticolo(apv.IDPV, apv.IDArt, GETDATE()) AS QtaMisuraGiacenza,
       (SELECT IFNULL(SUM(dbo.ufnComputeQtaGiacenzaArticolo(dpv.IDPV, apv.IDArt, GETDATE())), 0)
          FROM PuntoVendita dpv WHERE dpv.FLDeposito = 1) AS QtaGiacenzaDepositi,
       (SELECT IFNULL(SUM(dbo.ufnComputeQtaMisuraGiacenzaArticolo(dpv.IDPV, apv.IDArt, GETDATE())), 0)
          FROM PuntoVendita dpv WHERE dpv.FLDeposito = 1) AS QtaMisuraGiacenzaDepositi
FROM Articolo_PuntoVendita apv
LEFT JOIN PuntoVendita pv ON pv.IDPV = apv.IDPV
LEFT JOIN Fornitore fo ON fo.IDFornitore = apv.IDFornUltimoOrdine
LEFT JOIN Fornitore fa ON fa.IDFornitore = apv.IDFornUltimoAcq
GO

CREATE PROCEDURE uspInsArtPV
  @IDArt INT, @IDPV INT, @ScortaMin DECIMAL(18,4), @ScortaMax DECIMAL(18,4), @DataInventario DATETIME,
  @PickingCorridoio SMALLINT, @PickingLato TINYINT, @PickingHPos SMALLINT, @PickingVPos SMALLINT,
  @TimeStampCol ROWVERSION OUTPUT, @IDArtPV BIGINT OUTPUT
AS
INSERT INTO Articolo_PuntoVendita (IDArt, IDPV, ScortaMin, ScortaMax, DataInventario, PickingCorridoio, PickingLato, PickingHPos, PickingVPos)
VALUES (@IDArt, @IDPV, @ScortaMin, @ScortaMax, @DataInventario, @PickingCorridoio, @PickingLato, @PickingHPos, @PickingVPos);
SET @IDArtPV = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_PuntoVendita WHERE IDArtPV = @IDArtPV);
GO

CREATE PROCEDURE uspUpdArtPV
  @IDArtPV BIGINT, @IDArt INT, @IDPV INT, @ScortaMin DECIMAL(18,4), @ScortaMax DECIMAL(18,4), @DataInventario DATETIME,
  @PickingCorridoio SMALLINT, @PickingLato TINYINT, @PickingHPos SMALLINT, @PickingVPos SMALLINT,
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_PuntoVendita WHERE IDArtPV = @IDArtPV AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Articolo_PuntoVendita: la riga è stata modificata o cancellata da un altro utente', 16, 1);
UPDATE Articolo_PuntoVendita SET IDArt = @IDArt, IDPV = @IDPV, ScortaMin = @ScortaMin, ScortaMax = @ScortaMax,
       DataInventario = @DataInventario, PickingCorridoio = @PickingCorridoio, PickingLato = @PickingLato,
       PickingHPos = @PickingHPos, PickingVPos = @PickingVPos
 WHERE IDArtPV = @IDArtPV;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_PuntoVendita WHERE IDArtPV = @IDArtPV);
GO

CREATE PROCEDURE uspDelArtPV
  @IDArtPV BIGINT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_PuntoVendita WHERE IDArtPV = @IDArtPV AND TimeStampCol = @TimeStampCol) RAISERROR('Articolo_PuntoVendita: la riga è stata modificata o cancellata da un altro utente', 16, 1);
DELETE FROM Articolo_PuntoVendita WHERE IDArtPV = @IDArtPV;
GO

-- Last purchase price of the article at the store (through the store's price cluster) on or before the day.
CREATE FUNCTION ufnGetUltimoPrezzoAcq(@IDPV INT, @IDArt INT, @Data DATETIME) RETURNS DECIMAL(18,4) AS
RETURN (SELECT IFNULL((SELECT upa.PrezzoAcq
                         FROM Articolo_StoricoPrezziAcq upa
                         JOIN PuntoVendita upv ON upv.IDClusterPrezzi = upa.IDClusterPrezzi
                        WHERE upv.IDPV = @IDPV AND upa.IDArt = @IDArt AND upa.Data < date(@Data, '+1 day')
                        ORDER BY upa.Data DESC LIMIT 1), 0))
GO

-- ============================================================================================
-- Store counters (ArticoliPuntoVenditaContatori): kept by the systems that sell and buy.
-- ============================================================================================

CREATE TABLE Articolo_PuntoVendita_Contatori (
    IDArtPVContatori BIGINT IDENTITY PRIMARY KEY,
    IDPV INT NOT NULL,
    IDArt INT NOT NULL,
    QtaGiacenzaIniziale INT NOT NULL DEFAULT 0,
    QtaMisuraGiacenzaIniziale DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValGiacenzaIniziale DECIMAL(18,4) NOT NULL DEFAULT 0,
    QtaAcquistato INT NOT NULL DEFAULT 0,
    QtaMisuraAcquistato DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValAcquistato DECIMAL(18,4) NOT NULL DEFAULT 0,
    QtaVenduto INT NOT NULL DEFAULT 0,
    QtaMisuraVenduto DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValVenduto DECIMAL(18,4) NOT NULL DEFAULT 0,
    QtaGiacenza INT NOT NULL DEFAULT 0,
    QtaMisuraGiacenza DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValGiacenza DECIMAL(18,4) NOT NULL DEFAULT 0,
    TimeStampCol ROWVERSION
)
GO

CREATE UNIQUE INDEX UX_Articolo_PuntoVendita_Contatori ON Articolo_PuntoVendita_Contatori (IDPV, IDArt)
GO

CREATE VIEW viewArticolo_PuntoVendita_Contatori AS
SELECT c.*, IFNULL(pv.Codice, '') AS CodPV, IFNULL(a.Codice, '') AS CodArt
FROM Articolo_PuntoVendita_Contatori c
LEFT JOIN PuntoVendita pv ON pv.IDPV = c.IDPV
LEFT JOIN Articolo a ON a.IDArt = c.IDArt
GO

-- ============================================================================================
-- Stock movements (ArtPuntoVenditaMovimenti)
-- ============================================================================================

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

CREATE VIEW viewArticolo_PuntoVendita_Movimenti AS
SELECT m.*, IFNULL(pv.Codice, '') AS CodPV, IFNULL(a.Codice, '') AS CodArt
FROM Articolo_PuntoVendita_Movimenti m
LEFT JOIN PuntoVendita pv ON pv.IDPV = m.IDPV
LEFT JOIN Articolo a ON a.IDArt = m.IDArt
GO

CREATE PROCEDURE uspInsArtPVMov
  @IDArt INT, @IDPV INT, @CodTipo SMALLINT, @Data DATETIME, @Quantita DECIMAL(18,4), @QtaMisura DECIMAL(18,4),
  @ValAcq DECIMAL(18,4), @ValVend DECIMAL(18,4), @TimeStampCol ROWVERSION OUTPUT
AS
INSERT INTO Articolo_PuntoVendita_Movimenti (IDPV, IDArt, CodTipo, Data, Quantita, QtaMisura, ValAcq, ValVend)
VALUES (@IDPV, @IDArt, @CodTipo, @Data, @Quantita, @QtaMisura, @ValAcq, @ValVend);
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_PuntoVendita_Movimenti WHERE IDPV = @IDPV AND IDArt = @IDArt AND CodTipo = @CodTipo AND Data = @Data);
GO

-- The caller sends the row version it read in @TimeStampCol itself and gets the new one back in it.
CREATE PROCEDURE uspUpdArtPVMov
  @IDArt INT, @IDPV INT, @CodTipo SMALLINT, @Data DATETIME, @Quantita DECIMAL(18,4), @QtaMisura DECIMAL(18,4),
  @ValAcq DECIMAL(18,4), @ValVend DECIMAL(18,4), @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_PuntoVendita_Movimenti WHERE IDPV = @IDPV AND IDArt = @IDArt AND CodTipo = @CodTipo AND Data = @Data AND TimeStampCol = @TimeStampCol) RAISERROR('Articolo_PuntoVendita_Movimenti: la riga è stata modificata o cancellata da un altro utente', 16, 1);
UPDATE Articolo_PuntoVendita_Movimenti SET Quantita = @Quantita, QtaMisura = @QtaMisura, ValAcq = @ValAcq, ValVend = @ValVend
 WHERE IDPV = @IDPV AND IDArt = @IDArt AND CodTipo = @CodTipo AND Data = @Data;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_PuntoVendita_Movimenti WHERE IDPV = @IDPV AND IDArt = @IDArt AND CodTipo = @CodTipo AND Data = @Data);
GO

-- ============================================================================================
-- Expiry dates (ArtDateScadenza)
-- ============================================================================================

CREATE TABLE Articolo_DateScadenza (
    IDArtDataScadenza BIGINT IDENTITY PRIMARY KEY,
    IDPV INT NOT NULL,
    IDArt INT NOT NULL,
    Data DATETIME NOT NULL,
    FLEsaurito BIT NOT NULL DEFAULT 0,
    DataEsaurito DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
    DataIns DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
    FLCancellato BIT NOT NULL DEFAULT 0,
    FLEsportato BIT NOT NULL DEFAULT 0,
    TimeStampCol ROWVERSION
)
GO

CREATE VIEW viewArticolo_DateScadenza AS
SELECT d.*, IFNULL(pv.Codice, '') AS CodPV, IFNULL(pv.Descrizione, '') AS DescrPV, IFNULL(a.Codice, '') AS CodArt
FROM Articolo_DateScadenza d
LEFT JOIN PuntoVendita pv ON pv.IDPV = d.IDPV
LEFT JOIN Articolo a ON a.IDArt = d.IDArt
GO

-- One row per store, article and day: a soft-deleted row of that day is taken back.
CREATE PROCEDURE uspInsArtDataScadenza
  @IDPV INT, @IDArt INT, @Data DATETIME, @FLEsaurito BIT, @DataEsaurito DATETIME, @DataIns DATETIME,
  @TimeStampCol ROWVERSION OUTPUT, @IDArtDataScadenza BIGINT OUTPUT
AS
SET @IDArtDataScadenza = (SELECT IDArtDataScadenza FROM Articolo_DateScadenza WHERE IDPV = @IDPV AND IDArt = @IDArt AND Data = @Data AND FLCancellato = 1);
UPDATE Articolo_DateScadenza SET FLEsaurito = @FLEsaurito, DataEsaurito = @DataEsaurito, DataIns = @DataIns, FLCancellato = 0, FLEsportato = 0
 WHERE IDArtDataScadenza = @IDArtDataScadenza;
IF @IDArtDataScadenza IS NULL INSERT INTO Articolo_DateScadenza (IDPV, IDArt, Data, FLEsaurito, DataEsaurito, DataIns)
VALUES (@IDPV, @IDArt, @Data, @FLEsaurito, @DataEsaurito, @DataIns);
IF @IDArtDataScadenza IS NULL SET @IDArtDataScadenza = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_DateScadenza WHERE IDArtDataScadenza = @IDArtDataScadenza);
GO

-- A changed row is to be exported again.
CREATE PROCEDURE uspUpdArtDataScadenza
  @IDArtDataScadenza BIGINT, @IDPV INT, @IDArt INT, @Data DATETIME, @FLEsaurito BIT, @DataEsaurito DATETIME, @DataIns DATETIME,
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_DateScadenza WHERE IDArtDataScadenza = @IDArtDataScadenza AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Articolo_DateScadenza: la riga è stata modificata o cancellata da un altro utente', 16, 1);
UPDATE Articolo_DateScadenza SET IDPV = @IDPV, IDArt = @IDArt, Data = @Data, FLEsaurito = @FLEsaurito,
       DataEsaurito = @DataEsaurito, DataIns = @DataIns, FLEsportato = 0
 WHERE IDArtDataScadenza = @IDArtDataScadenza;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_DateScadenza WHERE IDArtDataScadenza = @IDArtDataScadenza);
GO

CREATE PROCEDURE uspDelArtDataScadenza
  @IDArtDataScadenza BIGINT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_DateScadenza WHERE IDArtDataScadenza = @IDArtDataScadenza AND TimeStampCol = @TimeStampCol) RAISERROR('Articolo_DateScadenza: la riga è stata modificata o cancellata da un altro utente', 16, 1);
DELETE FROM Articolo_DateScadenza WHERE IDArtDataScadenza = @IDArtDataScadenza;
GO

-- ============================================================================================
-- Lots (ArtStoricoLotti). CodTipoDoc: 1 purchase document (DocAcqTestata), 2 goods transfer (DocTrasfMerciTestata),
-- 3 production document (DocProdTestata).
-- ============================================================================================

CREATE TABLE Articolo_StoricoLotti (
    IDLotto BIGINT IDENTITY PRIMARY KEY,
    IDArt INT NOT NULL,
    CodTipoDoc SMALLINT NOT NULL,
    IDDoc BIGINT NOT NULL DEFAULT -1,
    Codice NVARCHAR(50) NOT NULL,
    CodTipo SMALLINT NOT NULL DEFAULT 0,
    Data DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
    DataScadenza DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
    CodBilancia NVARCHAR(20) NULL,
    FLConservazioneATM BIT NOT NULL DEFAULT 0,
    Nota NVARCHAR(MAX) NULL,
    NumEtichetteStampare INT NOT NULL DEFAULT 0,
    TimeStampCol ROWVERSION
)
GO

CREATE VIEW viewArticolo_StoricoLotti AS
SELECT l.*,
       IFNULL(a.Codice, '') AS CodArt,
       IFNULL(CASE l.CodTipoDoc WHEN 1 THEN pva.Codice WHEN 2 THEN pvt.Codice WHEN 3 THEN pvp.Codice END, '') AS DocCodPV,
       IFNULL(CASE l.CodTipoDoc WHEN 2 THEN pvt2.Codice END, '') AS DocCodPV2,
       IFNULL(CASE l.CodTipoDoc WHEN 1 THEN fa.Codice END, '') AS DocCodForn,
       IFNULL(CASE l.CodTipoDoc WHEN 1 THEN da.CodTipoDocAcq END, -1) AS DocCodTipoDocAcq,
       IFNULL(rp.Codice, '') AS DocCodRepartoProd,
       IFNULL(mp.Codice, '') AS DocCodMagazzinoProd,
       IFNULL(op.Codice, '') AS DocCodOperatoreProd,
       IFNULL(CASE l.CodTipoDoc WHEN 1 THEN da.Data WHEN 2 THEN dt.Data WHEN 3 THEN dp.Data END, '1900-01-01 00:00:00.000') AS DocData,
       IFNULL(CASE l.CodTipoDoc WHEN 1 THEN da.Numero WHEN 2 THEN dt.Numero WHEN 3 THEN dp.Numero END, '') AS DocNumero
FROM Articolo_StoricoLotti l
LEFT JOIN Articolo a ON a.IDArt = l.IDArt
LEFT JOIN DocAcqTestata da ON l.CodTipoDoc = 1 AND da.IDDocAcqTestata = l.IDDoc
LEFT JOIN PuntoVendita pva ON pva.IDPV = da.IDPV
LEFT JOIN Fornitore fa ON fa.IDFornitore = da.IDFornitore
LEFT JOIN DocTrasfMerciTestata dt ON l.CodTipoDoc = 2 AND dt.IDDocTrasfMerciTestata = l.IDDoc
LEFT JOIN PuntoVendita pvt ON pvt.IDPV = dt.IDPV
LEFT JOIN PuntoVendita pvt2 ON pvt2.IDPV = dt.IDPV2
LEFT JOIN DocProdTestata dp ON l.CodTipoDoc = 3 AND dp.IDDocProdTestata = l.IDDoc
LEFT JOIN PuntoVendita pvp ON pvp.IDPV = dp.IDPV
LEFT JOIN RepartoProduzione rp ON rp.IDRepartoProd = dp.IDRepartoProd
LEFT JOIN MagazzinoProduzione mp ON mp.IDMagazzinoProd = dp.IDMagazzinoProd
LEFT JOIN OperatoreProduzione op ON op.IDOperatoreProd = dp.IDOperatoreProd
GO

CREATE PROCEDURE uspInsLottoArt
  @IDArt INT, @CodTipoDoc SMALLINT, @IDDoc BIGINT, @Codice NVARCHAR(50), @CodTipo SMALLINT, @Data DATETIME,
  @DataScadenza DATETIME, @CodBilancia NVARCHAR(20), @FLConservazioneATM BIT, @Nota NVARCHAR(MAX),
  @TimeStampCol ROWVERSION OUTPUT, @IDLotto BIGINT OUTPUT
AS
INSERT INTO Articolo_StoricoLotti (IDArt, CodTipoDoc, IDDoc, Codice, CodTipo, Data, DataScadenza, CodBilancia, FLConservazioneATM, Nota)
VALUES (@IDArt, @CodTipoDoc, @IDDoc, @Codice, @CodTipo, @Data, @DataScadenza, @CodBilancia, @FLConservazioneATM, @Nota);
SET @IDLotto = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_StoricoLotti WHERE IDLotto = @IDLotto);
GO

CREATE PROCEDURE uspUpdLottoArt
  @IDLotto BIGINT, @IDArt INT, @CodTipoDoc SMALLINT, @IDDoc BIGINT, @Codice NVARCHAR(50), @CodTipo SMALLINT, @Data DATETIME,
  @DataScadenza DATETIME, @CodBilancia NVARCHAR(20), @FLConservazioneATM BIT, @Nota NVARCHAR(MAX),
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_StoricoLotti WHERE IDLotto = @IDLotto AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Articolo_StoricoLotti: la riga è stata modificata o cancellata da un altro utente', 16, 1);
UPDATE Articolo_StoricoLotti SET IDArt = @IDArt, CodTipoDoc = @CodTipoDoc, IDDoc = @IDDoc, Codice = @Codice, CodTipo = @CodTipo,
       Data = @Data, DataScadenza = @DataScadenza, CodBilancia = @CodBilancia, FLConservazioneATM = @FLConservazioneATM, Nota = @Nota
 WHERE IDLotto = @IDLotto;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_StoricoLotti WHERE IDLotto = @IDLotto);
GO

CREATE PROCEDURE uspDelLottoArt
  @IDLotto BIGINT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_StoricoLotti WHERE IDLotto = @IDLotto AND TimeStampCol = @TimeStampCol) RAISERROR('Articolo_StoricoLotti: la riga è stata modificata o cancellata da un altro utente', 16, 1);
DELETE FROM Articolo_StoricoLotti WHERE IDLotto = @IDLotto;
GO

-- ============================================================================================
-- Label print queue (ArtEtichetteCodaStampa). The queue lives on Articolo (shelf and product labels) and on
-- Articolo_CodiciCassa (shelf labels of one till code). CodCausaleEtichetteStampare holds one '1'/'0' per reason,
-- in the order of uspSetFlagStampaEtichetteScaffale's flags: 1 new article, 2 verified, 3 description,
-- 4 pack info, 5 price down, 6 price up, 7 queued by hand, 8 assortment state.
-- ============================================================================================

CREATE VIEW viewArticolo_Etichette_CodaStampa AS
SELECT q.IDArt, q.IDArtCodCassa, q.Codice, a.Descrizione,
       IFNULL(va.CodCategoria, '') AS CodCategoria, IFNULL(va.CodClasse, '') AS CodClasse,
       IFNULL(va.CodSottoClasse, '') AS CodSottoClasse, IFNULL(va.CodRepartoCassa, '') AS CodRepartoCassa,
       IFNULL(va.DescrCategoria, '') AS DescrCategoria, IFNULL(va.DescrClasse, '') AS DescrClasse,
       IFNULL(va.DescrSottoClasse, '') AS DescrSottoClasse, IFNULL(va.DescrRepartoCassa, '') AS DescrRepartoCassa,
       q.NumEtichetteStampare,
       IFNULL(a.CodCausaleEtichetteStampare, '00000000000000000000') AS CodCausaleEtichetteStampare,
       IFNULL(a.EtichetteCodTerm, '') AS EtichetteCodTerm,
       a.OrdEtichetteFlussoTerm,
       IFNULL(va.FLInOfferta, 0) AS FLInOfferta,
       q.IDLayoutEtichettaStampare,
       IFNULL(le.CodTipo, 0) AS CodTipoLayoutEtichettaStampare,
       IFNULL(le.Codice, '') AS CodLayoutEtichettaStampare,
       IFNULL(le.Descrizione, '') AS DescrLayoutEtichettaStampare,
       q.FLEtichettaCodiceCassa, q.FLEtichettaProdotto,
       -1 AS IDOffertaDettaglio, -1 AS IDArtCodBilancia,
       q.PrezzoVendIvato,
       CASE WHEN q.FLEtichettaProdotto = 1
            THEN IFNULL((SELECT ql.IDLotto FROM Articolo_StoricoLotti ql WHERE ql.IDArt = q.IDArt AND ql.NumEtichetteStampare > 0), -1)
            ELSE -1 END AS IDLotto,
       trim(CASE WHEN substr(a.CodCausaleEtichetteStampare, 1, 1) = '1' THEN 'Nuovo ' ELSE '' END ||
            CASE WHEN substr(a.CodCausaleEtichetteStampare, 2, 1) = '1' THEN 'Verificato ' ELSE '' END ||
            CASE WHEN substr(a.CodCausaleEtichetteStampare, 3, 1) = '1' THEN 'Descrizione ' ELSE '' END ||
            CASE WHEN substr(a.CodCausaleEtichetteStampare, 4, 1) = '1' THEN 'Confezione ' ELSE '' END ||
            CASE WHEN substr(a.CodCausaleEtichetteStampare, 5, 1) = '1' THEN 'Prezzo- ' ELSE '' END ||
            CASE WHEN substr(a.CodCausaleEtichetteStampare, 6, 1) = '1' THEN 'Prezzo+ ' ELSE '' END ||
            CASE WHEN substr(a.CodCausaleEtichetteStampare, 7, 1) = '1' THEN 'Manuale ' ELSE '' END ||
            CASE WHEN substr(a.CodCausaleEtichetteStampare, 8, 1) = '1' THEN 'Assortimento ' ELSE '' END) AS DescrCausaleEtichetteStampare
FROM (SELECT qa.IDArt, -1 AS IDArtCodCassa, qa.Codice, qa.NumEtichetteStampare, qa.IDLayoutEtichettaStampare,
             0 AS FLEtichettaCodiceCassa, 0 AS FLEtichettaProdotto,
             IFNULL((SELECT pa.PrezzoVendIvato FROM Articolo_PrezzoVendCluster pa WHERE pa.IDArt = qa.IDArt ORDER BY pa.IDClusterPrezzi LIMIT 1), 0) AS PrezzoVendIvato
        FROM Articolo qa WHERE qa.NumEtichetteStampare > 0
      UNION ALL
      SELECT qc.IDArt, qc.IDArtCodCassa, qc.Codice, qc.NumEtichetteStampare, qc.IDLayoutEtichettaStampare,
             1, 0,
             CASE WHEN qc.Prezzo > 0 THEN qc.Prezzo
                  ELSE IFNULL((SELECT pc.PrezzoVendIvato FROM Articolo_PrezzoVendCluster pc WHERE pc.IDArt = qc.IDArt ORDER BY pc.IDClusterPrezzi LIMIT 1), 0) END
        FROM Articolo_CodiciCassa qc WHERE qc.NumEtichetteStampare > 0
      UNION ALL
      SELECT qp.IDArt, -1, qp.Codice, qp.NumEtichetteProdottoStampare, qp.IDLayoutEtichettaProdottoStampare,
             0, 1,
             IFNULL((SELECT pp.PrezzoVendIvato FROM Articolo_PrezzoVendCluster pp WHERE pp.IDArt = qp.IDArt ORDER BY pp.IDClusterPrezzi LIMIT 1), 0)
        FROM Articolo qp WHERE qp.NumEtichetteProdottoStampare > 0) q
JOIN Articolo a ON a.IDArt = q.IDArt
LEFT JOIN viewArticolo va ON va.IDArt = q.IDArt
LEFT JOIN LayoutEtichetta le ON le.IDLayoutEtichetta = q.IDLayoutEtichettaStampare
GO

-- Queues the article's shelf labels: the reasons are added to those already queued; 0 labels means the
-- article's standard number, with its standard layout. A terminal puts the article at the end of its flow.
CREATE PROCEDURE uspSetFlagStampaEtichetteScaffale
  @IDArt INT, @NumEtichette INT = 0, @CodCausaleArtNuovo BIT = 0, @CodCausaleArtVer BIT = 0, @CodCausaleDescr BIT = 0,
  @CodCausaleConfInfo BIT = 0, @CodCausaleVarPrzVendDec BIT = 0, @CodCausaleVarPrzVendInc BIT = 0,
  @CodCausaleAccodamento BIT = 0, @CodCausaleVarStatoAssortimento BIT = 0, @CodTerminale NVARCHAR(20) = ''
AS
DECLARE @Causale NVARCHAR(20) = (SELECT IFNULL(CodCausaleEtichetteStampare, '00000000000000000000') FROM Articolo WHERE IDArt = @IDArt);
UPDATE Articolo SET
       NumEtichetteStampare = CASE WHEN @NumEtichette > 0 THEN @NumEtichette ELSE NumEtichetteStandard END,
       IDLayoutEtichettaStampare = IDLayoutEtichettaStandard,
       CodCausaleEtichetteStampare =
            CASE WHEN @CodCausaleArtNuovo = 1 THEN '1' ELSE substr(@Causale, 1, 1) END ||
            CASE WHEN @CodCausaleArtVer = 1 THEN '1' ELSE substr(@Causale, 2, 1) END ||
            CASE WHEN @CodCausaleDescr = 1 THEN '1' ELSE substr(@Causale, 3, 1) END ||
            CASE WHEN @CodCausaleConfInfo = 1 THEN '1' ELSE substr(@Causale, 4, 1) END ||
            CASE WHEN @CodCausaleVarPrzVendDec = 1 THEN '1' ELSE substr(@Causale, 5, 1) END ||
            CASE WHEN @CodCausaleVarPrzVendInc = 1 THEN '1' ELSE substr(@Causale, 6, 1) END ||
            CASE WHEN @CodCausaleAccodamento = 1 THEN '1' ELSE substr(@Causale, 7, 1) END ||
            CASE WHEN @CodCausaleVarStatoAssortimento = 1 THEN '1' ELSE substr(@Causale, 8, 1) END ||
            substr(@Causale, 9, 12),
       EtichetteCodTerm = IFNULL(@CodTerminale, ''),
       OrdEtichetteFlussoTerm = CASE WHEN IFNULL(@CodTerminale, '') = '' THEN OrdEtichetteFlussoTerm
                                     ELSE (SELECT IFNULL(MAX(o.OrdEtichetteFlussoTerm), 0) + 1 FROM Articolo o) END
 WHERE IDArt = @IDArt;
GO

CREATE PROCEDURE uspSetFlagStampaEtichetteProdotto
  @IDArt INT, @NumEtichette INT
AS
UPDATE Articolo_StoricoLotti SET NumEtichetteStampare = 0 WHERE IDArt = @IDArt AND NumEtichetteStampare <> 0;
UPDATE Articolo SET NumEtichetteProdottoStampare = @NumEtichette, IDLayoutEtichettaProdottoStampare = IDLayoutEtichettaProdotto
 WHERE IDArt = @IDArt;
GO

-- A lot's labels are product labels of its article, with the lot layout; the lot to print is the one of the
-- article's lots that holds the number of labels (IDLotto in the queue view).
CREATE PROCEDURE uspSetFlagStampaEtichetteProdottoLotto
  @IDArt INT, @NumEtichette INT, @IDLotto BIGINT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_StoricoLotti WHERE IDLotto = @IDLotto AND IDArt = @IDArt) RAISERROR('Lotto non trovato per l''articolo', 16, 1);
UPDATE Articolo_StoricoLotti SET NumEtichetteStampare = CASE WHEN IDLotto = @IDLotto THEN @NumEtichette ELSE 0 END WHERE IDArt = @IDArt;
UPDATE Articolo SET NumEtichetteProdottoStampare = @NumEtichette,
       IDLayoutEtichettaProdottoStampare = CASE WHEN IDLayoutEtichettaLotto <> -1 THEN IDLayoutEtichettaLotto ELSE IDLayoutEtichettaProdotto END
 WHERE IDArt = @IDArt;
GO

-- Offer labels of the offer headers listed in @IDOffertaTestate ("12,15"): one row per offer line and article
-- (a line names an article, 2, or an article group, 3), with the article's offer labels and layout and the offer price.
CREATE PROCEDURE uspRptStampaEtichetteOfferta
  @IDOffertaTestate NVARCHAR(MAX)
AS
SELECT a.IDArt, -1 AS IDArtCodCassa, a.Codice, a.Descrizione,
       IFNULL(va.CodCategoria, '') AS CodCategoria, IFNULL(va.CodClasse, '') AS CodClasse,
       IFNULL(va.CodSottoClasse, '') AS CodSottoClasse, IFNULL(va.CodRepartoCassa, '') AS CodRepartoCassa,
       IFNULL(va.DescrCategoria, '') AS DescrCategoria, IFNULL(va.DescrClasse, '') AS DescrClasse,
       IFNULL(va.DescrSottoClasse, '') AS DescrSottoClasse, IFNULL(va.DescrRepartoCassa, '') AS DescrRepartoCassa,
       CASE WHEN a.NumEtichetteOfferta > 0 THEN a.NumEtichetteOfferta ELSE a.NumEtichetteStandard END AS NumEtichetteStampare,
       1 AS FLInOfferta,
       a.IDLayoutEtichettaOfferta AS IDLayoutEtichettaStampare,
       IFNULL(le.CodTipo, 0) AS CodTipoLayoutEtichettaStampare,
       IFNULL(le.Codice, '') AS CodLayoutEtichettaStampare,
       IFNULL(le.Descrizione, '') AS DescrLayoutEtichettaStampare,
       0 AS FLEtichettaCodiceCassa, 0 AS FLEtichettaProdotto,
       od.IDOffertaDettaglio, od.IDOffertaTestata, -1 AS IDArtCodBilancia,
       od.PrezzoVendIvato
FROM OffertaDettaglio od
JOIN Articolo a ON (od.CodTipoEntitaAnag = 2 AND a.IDArt = od.IDEntitaAnag)
                OR (od.CodTipoEntitaAnag = 3 AND a.IDGruppoArt = od.IDEntitaAnag)
LEFT JOIN viewArticolo va ON va.IDArt = a.IDArt
LEFT JOIN LayoutEtichetta le ON le.IDLayoutEtichetta = a.IDLayoutEtichettaOfferta
WHERE ',' || replace(@IDOffertaTestate, ' ', '') || ',' LIKE '%,' || od.IDOffertaTestata || ',%'
ORDER BY od.IDOffertaTestata, od.IDOffertaDettaglio, a.Codice;
GO
