-- Sale prices per price cluster, sale and purchase price histories, repricing sessions,
-- merging two articles (ArtPrezziVendCluster, ArtStoricoPrezziVend, ArticoloStoricoPrezziAcq,
-- LogicaGestArt, Articoli.UnisciArticolo).

--#TYPE PercRicarico DECIMAL(18,4)
--#TYPE PercMargine DECIMAL(18,4)
--#TYPE PercRicarico2 DECIMAL(18,4)
--#TYPE PercMargine2 DECIMAL(18,4)
--#TYPE PercRicarico3 DECIMAL(18,4)
--#TYPE PercMargine3 DECIMAL(18,4)
--#TYPE PercRicarico4 DECIMAL(18,4)
--#TYPE PercMargine4 DECIMAL(18,4)
--#TYPE PercRicarico5 DECIMAL(18,4)
--#TYPE PercMargine5 DECIMAL(18,4)
--#TYPE NewPrezzoAcq DECIMAL(18,4)
--#TYPE PrezzoVendIvatoNew DECIMAL(18,4)
--#TYPE PercDeltaPrezzoAcq DECIMAL(18,4)
--#TYPE DataUltimoAcqAssoluta DATETIME
--#TYPE InfoPrezzoAcq NVARCHAR(MAX)
--#TYPE DescrArt NVARCHAR(100)
-- the key of the repricing session's rows must come back as Int32 (the DataSet relation pairs them with Integer columns)
--#TYPE CodTipo INT
--#TYPE IDArtCodCassa INT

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
CREATE UNIQUE INDEX UX_Articolo_PrezzoVendCluster ON Articolo_PrezzoVendCluster (IDClusterPrezzi, IDArt)
GO

-- Markup on the purchase price and margin on the sale price, in percent (0 when the divisor is 0).
CREATE VIEW viewArticolo_PrezzoVendCluster AS
SELECT P.*,
       IFNULL(A.Descrizione, '') AS Descrizione,
       IFNULL(A.AliquotaIVA, 0) AS AliquotaIVA,
       CASE WHEN P.PrezzoAcq = 0 THEN 0 ELSE ROUND((P.PrezzoVend - P.PrezzoAcq) * 100.0 / P.PrezzoAcq, 2) END AS PercRicarico,
       CASE WHEN P.PrezzoVend = 0 THEN 0 ELSE ROUND((P.PrezzoVend - P.PrezzoAcq) * 100.0 / P.PrezzoVend, 2) END AS PercMargine,
       CASE WHEN P.PrezzoAcq = 0 THEN 0 ELSE ROUND((P.PrezzoVend2 - P.PrezzoAcq) * 100.0 / P.PrezzoAcq, 2) END AS PercRicarico2,
       CASE WHEN P.PrezzoVend2 = 0 THEN 0 ELSE ROUND((P.PrezzoVend2 - P.PrezzoAcq) * 100.0 / P.PrezzoVend2, 2) END AS PercMargine2,
       CASE WHEN P.PrezzoAcq = 0 THEN 0 ELSE ROUND((P.PrezzoVend3 - P.PrezzoAcq) * 100.0 / P.PrezzoAcq, 2) END AS PercRicarico3,
       CASE WHEN P.PrezzoVend3 = 0 THEN 0 ELSE ROUND((P.PrezzoVend3 - P.PrezzoAcq) * 100.0 / P.PrezzoVend3, 2) END AS PercMargine3,
       CASE WHEN P.PrezzoAcq = 0 THEN 0 ELSE ROUND((P.PrezzoVend4 - P.PrezzoAcq) * 100.0 / P.PrezzoAcq, 2) END AS PercRicarico4,
       CASE WHEN P.PrezzoVend4 = 0 THEN 0 ELSE ROUND((P.PrezzoVend4 - P.PrezzoAcq) * 100.0 / P.PrezzoVend4, 2) END AS PercMargine4,
       CASE WHEN P.PrezzoAcq = 0 THEN 0 ELSE ROUND((P.PrezzoVend5 - P.PrezzoAcq) * 100.0 / P.PrezzoAcq, 2) END AS PercRicarico5,
       CASE WHEN P.PrezzoVend5 = 0 THEN 0 ELSE ROUND((P.PrezzoVend5 - P.PrezzoAcq) * 100.0 / P.PrezzoVend5, 2) END AS PercMargine5
FROM Articolo_PrezzoVendCluster P
LEFT JOIN viewArticolo A ON A.IDArt = P.IDArt
GO

-- Price rows, in the offer's cluster, of the articles named by offer lines still to be sent
-- (FLVariato); a group line is expanded to its articles.
CREATE VIEW viewArticolo_PrezzoVendCluster_VariazioniOfferte AS
SELECT OA.IDOffertaDettaglio, P.*
FROM viewOffertaDettaglio_Articoli OA
INNER JOIN OffertaDettaglio D ON D.IDOffertaDettaglio = OA.IDOffertaDettaglio
INNER JOIN OffertaTestata T ON T.IDOffertaTestata = OA.IDOffertaTestata
INNER JOIN Articolo_PrezzoVendCluster P ON P.IDArt = OA.IDArt AND P.IDClusterPrezzi = T.IDClusterPrezzi
WHERE D.FLVariato = 1
GO

-- Upsert on (IDClusterPrezzi, IDArt); a pair with a missing key (-1) is not stored.
CREATE PROCEDURE uspInsArtPrzVendCluster
    @IDClusterPrezzi INT, @IDArt INT, @PrezzoAcq DECIMAL(18,4),
    @PrezzoVend DECIMAL(18,4), @PrezzoVendIvato DECIMAL(18,4),
    @PrezzoVend2 DECIMAL(18,4), @PrezzoVendIvato2 DECIMAL(18,4),
    @PrezzoVend3 DECIMAL(18,4), @PrezzoVendIvato3 DECIMAL(18,4),
    @PrezzoVend4 DECIMAL(18,4), @PrezzoVendIvato4 DECIMAL(18,4),
    @PrezzoVend5 DECIMAL(18,4), @PrezzoVendIvato5 DECIMAL(18,4),
    @CodStatoAssortimento SMALLINT, @PrezzoVendConsigliato DECIMAL(18,4),
    @PrezzoVendConsigliatoData DATETIME, @PrezzoVendConsigliatoCodApplicazione SMALLINT,
    @TimeStampCol ROWVERSION OUTPUT, @IDArtPrezzoVendCluster INT OUTPUT
AS
SET @IDArtPrezzoVendCluster = -1;
IF @IDClusterPrezzi < 0 OR @IDArt < 0 RETURN;
UPDATE Articolo_PrezzoVendCluster SET PrezzoAcq = @PrezzoAcq,
    PrezzoVend = @PrezzoVend, PrezzoVendIvato = @PrezzoVendIvato,
    PrezzoVend2 = @PrezzoVend2, PrezzoVendIvato2 = @PrezzoVendIvato2,
    PrezzoVend3 = @PrezzoVend3, PrezzoVendIvato3 = @PrezzoVendIvato3,
    PrezzoVend4 = @PrezzoVend4, PrezzoVendIvato4 = @PrezzoVendIvato4,
    PrezzoVend5 = @PrezzoVend5, PrezzoVendIvato5 = @PrezzoVendIvato5,
    CodStatoAssortimento = @CodStatoAssortimento, PrezzoVendConsigliato = @PrezzoVendConsigliato,
    PrezzoVendConsigliatoData = @PrezzoVendConsigliatoData,
    PrezzoVendConsigliatoCodApplicazione = @PrezzoVendConsigliatoCodApplicazione
WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt;
INSERT INTO Articolo_PrezzoVendCluster (IDClusterPrezzi, IDArt, PrezzoAcq,
    PrezzoVend, PrezzoVendIvato, PrezzoVend2, PrezzoVendIvato2, PrezzoVend3, PrezzoVendIvato3,
    PrezzoVend4, PrezzoVendIvato4, PrezzoVend5, PrezzoVendIvato5, CodStatoAssortimento,
    PrezzoVendConsigliato, PrezzoVendConsigliatoData, PrezzoVendConsigliatoCodApplicazione)
SELECT @IDClusterPrezzi, @IDArt, @PrezzoAcq,
    @PrezzoVend, @PrezzoVendIvato, @PrezzoVend2, @PrezzoVendIvato2, @PrezzoVend3, @PrezzoVendIvato3,
    @PrezzoVend4, @PrezzoVendIvato4, @PrezzoVend5, @PrezzoVendIvato5, @CodStatoAssortimento,
    @PrezzoVendConsigliato, @PrezzoVendConsigliatoData, @PrezzoVendConsigliatoCodApplicazione
WHERE NOT EXISTS (SELECT 1 FROM Articolo_PrezzoVendCluster WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt);
SET @IDArtPrezzoVendCluster = (SELECT IDArtPrezzoVendCluster FROM Articolo_PrezzoVendCluster WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt);
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_PrezzoVendCluster WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt);
GO

CREATE PROCEDURE uspUpdArtPrzVendCluster
    @IDClusterPrezzi INT, @IDArt INT, @PrezzoAcq DECIMAL(18,4),
    @PrezzoVend DECIMAL(18,4), @PrezzoVendIvato DECIMAL(18,4),
    @PrezzoVend2 DECIMAL(18,4), @PrezzoVendIvato2 DECIMAL(18,4),
    @PrezzoVend3 DECIMAL(18,4), @PrezzoVendIvato3 DECIMAL(18,4),
    @PrezzoVend4 DECIMAL(18,4), @PrezzoVendIvato4 DECIMAL(18,4),
    @PrezzoVend5 DECIMAL(18,4), @PrezzoVendIvato5 DECIMAL(18,4),
    @CodStatoAssortimento SMALLINT, @PrezzoVendConsigliato DECIMAL(18,4),
    @PrezzoVendConsigliatoData DATETIME, @PrezzoVendConsigliatoCodApplicazione SMALLINT,
    @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_PrezzoVendCluster WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Prezzo di vendita modificato da un altro utente o non trovato', 16, 1);
UPDATE Articolo_PrezzoVendCluster SET PrezzoAcq = @PrezzoAcq,
    PrezzoVend = @PrezzoVend, PrezzoVendIvato = @PrezzoVendIvato,
    PrezzoVend2 = @PrezzoVend2, PrezzoVendIvato2 = @PrezzoVendIvato2,
    PrezzoVend3 = @PrezzoVend3, PrezzoVendIvato3 = @PrezzoVendIvato3,
    PrezzoVend4 = @PrezzoVend4, PrezzoVendIvato4 = @PrezzoVendIvato4,
    PrezzoVend5 = @PrezzoVend5, PrezzoVendIvato5 = @PrezzoVendIvato5,
    CodStatoAssortimento = @CodStatoAssortimento, PrezzoVendConsigliato = @PrezzoVendConsigliato,
    PrezzoVendConsigliatoData = @PrezzoVendConsigliatoData,
    PrezzoVendConsigliatoCodApplicazione = @PrezzoVendConsigliatoCodApplicazione
WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_PrezzoVendCluster WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt);
GO

-- ---------------------------------------------------------------------------------------
-- Sale-price history
-- Causale descriptions (table in 00_Sistema.sql)
INSERT OR IGNORE INTO Articolo_StoricoPrezziVend_Causali (Codice, Descrizione) VALUES
    (1, 'Modifica manuale articolo'), (2, 'Documento di acquisto'), (3, 'Flusso dati'), (4, 'Prezzo consigliato CeDi')
GO

CREATE TABLE Articolo_StoricoPrezziVend (
    IDClusterPrezzi INT NOT NULL,
    IDArt INT NOT NULL,
    Data DATETIME NOT NULL,
    CodCausale TINYINT NOT NULL,
    PrezzoVendIvato DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato2 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato3 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato4 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato5 DECIMAL(18,4) NOT NULL DEFAULT 0,
    TimeStampCol ROWVERSION,
    PRIMARY KEY (IDClusterPrezzi, IDArt, Data)
)
GO

CREATE VIEW viewArticolo_StoricoPrezziVend AS
SELECT S.*,
       IFNULL(C.Descrizione, '') AS DescrCausale,
       IFNULL(CP.Descrizione, '') AS DescrClusterPrezzi
FROM Articolo_StoricoPrezziVend S
LEFT JOIN Articolo_StoricoPrezziVend_Causali C ON C.Codice = S.CodCausale
LEFT JOIN ClusterPrezzi CP ON CP.IDClusterPrezzi = S.IDClusterPrezzi
GO

CREATE PROCEDURE uspInsArtStoricoPrzVend
    @IDClusterPrezzi INT, @IDArt INT, @Data DATETIME, @CodCausale TINYINT,
    @PrezzoVendIvato DECIMAL(18,4), @PrezzoVendIvato2 DECIMAL(18,4), @PrezzoVendIvato3 DECIMAL(18,4),
    @PrezzoVendIvato4 DECIMAL(18,4), @PrezzoVendIvato5 DECIMAL(18,4),
    @TimeStampCol ROWVERSION OUTPUT
AS
INSERT INTO Articolo_StoricoPrezziVend (IDClusterPrezzi, IDArt, Data, CodCausale,
    PrezzoVendIvato, PrezzoVendIvato2, PrezzoVendIvato3, PrezzoVendIvato4, PrezzoVendIvato5)
VALUES (@IDClusterPrezzi, @IDArt, @Data, @CodCausale,
    @PrezzoVendIvato, @PrezzoVendIvato2, @PrezzoVendIvato3, @PrezzoVendIvato4, @PrezzoVendIvato5);
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_StoricoPrezziVend WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt AND Data = @Data);
GO

CREATE PROCEDURE uspUpdArtStoricoPrzVend
    @IDClusterPrezzi INT, @IDArt INT, @Data DATETIME, @CodCausale TINYINT,
    @PrezzoVendIvato DECIMAL(18,4), @PrezzoVendIvato2 DECIMAL(18,4), @PrezzoVendIvato3 DECIMAL(18,4),
    @PrezzoVendIvato4 DECIMAL(18,4), @PrezzoVendIvato5 DECIMAL(18,4),
    @TimeStampCol ROWVERSION OUTPUT
AS
UPDATE Articolo_StoricoPrezziVend SET CodCausale = @CodCausale,
    PrezzoVendIvato = @PrezzoVendIvato, PrezzoVendIvato2 = @PrezzoVendIvato2, PrezzoVendIvato3 = @PrezzoVendIvato3,
    PrezzoVendIvato4 = @PrezzoVendIvato4, PrezzoVendIvato5 = @PrezzoVendIvato5
WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt AND Data = @Data;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_StoricoPrezziVend WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt AND Data = @Data);
GO

-- ---------------------------------------------------------------------------------------
-- Purchase-price history
-- Causale descriptions (table in 00_Sistema.sql)
INSERT OR IGNORE INTO Articolo_StoricoPrezziAcq_Causali (Codice, Descrizione) VALUES
    (1, 'Modifica manuale articolo'), (2, 'Documento di acquisto')
GO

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

CREATE VIEW viewArticolo_StoricoPrezziAcq AS
SELECT S.*,
       IFNULL(C.Descrizione, '') AS DescrCausale,
       IFNULL(CP.Descrizione, '') AS DescrClusterPrezzi,
       IFNULL(F.Descrizione, '') AS DescrForn
FROM Articolo_StoricoPrezziAcq S
LEFT JOIN Articolo_StoricoPrezziAcq_Causali C ON C.Codice = S.CodCausale
LEFT JOIN ClusterPrezzi CP ON CP.IDClusterPrezzi = S.IDClusterPrezzi
LEFT JOIN Fornitore F ON F.IDFornitore = S.IDFornitore
GO

-- Insert, or update the entry with the same key (two saves on the same date).
CREATE PROCEDURE uspInsArtStoricoPrzAcq
    @IDClusterPrezzi INT, @IDArt INT, @Data DATETIME, @IDFornitore INT, @CodArtForn NVARCHAR(50),
    @CodCausale TINYINT, @PrezzoAcq DECIMAL(18,4), @CostoAggVal DECIMAL(18,4), @CostoAggPerc DECIMAL(18,4),
    @ScontoVal DECIMAL(18,4), @ScontoPerc NVARCHAR(50), @ScontoMerce NVARCHAR(50),
    @Ventilazioni DECIMAL(18,4), @PrezzoAcqNetto DECIMAL(18,4),
    @TimeStampCol ROWVERSION OUTPUT
AS
UPDATE Articolo_StoricoPrezziAcq SET IDFornitore = @IDFornitore, CodArtForn = IFNULL(@CodArtForn, ''),
    CodCausale = @CodCausale, PrezzoAcq = @PrezzoAcq, CostoAggVal = @CostoAggVal, CostoAggPerc = @CostoAggPerc,
    ScontoVal = @ScontoVal, ScontoPerc = IFNULL(@ScontoPerc, ''), ScontoMerce = IFNULL(@ScontoMerce, ''),
    Ventilazioni = @Ventilazioni, PrezzoAcqNetto = @PrezzoAcqNetto
WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt AND Data = @Data;
INSERT INTO Articolo_StoricoPrezziAcq (IDClusterPrezzi, IDArt, Data, IDFornitore, CodArtForn, CodCausale,
    PrezzoAcq, CostoAggVal, CostoAggPerc, ScontoVal, ScontoPerc, ScontoMerce, Ventilazioni, PrezzoAcqNetto)
SELECT @IDClusterPrezzi, @IDArt, @Data, @IDFornitore, IFNULL(@CodArtForn, ''), @CodCausale,
    @PrezzoAcq, @CostoAggVal, @CostoAggPerc, @ScontoVal, IFNULL(@ScontoPerc, ''), IFNULL(@ScontoMerce, ''), @Ventilazioni, @PrezzoAcqNetto
WHERE NOT EXISTS (SELECT 1 FROM Articolo_StoricoPrezziAcq WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt AND Data = @Data);
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_StoricoPrezziAcq WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt AND Data = @Data);
GO

CREATE PROCEDURE uspUpdArtStoricoPrzAcq
    @IDClusterPrezzi INT, @IDArt INT, @Data DATETIME, @IDFornitore INT, @CodArtForn NVARCHAR(50),
    @CodCausale TINYINT, @PrezzoAcq DECIMAL(18,4), @CostoAggVal DECIMAL(18,4), @CostoAggPerc DECIMAL(18,4),
    @ScontoVal DECIMAL(18,4), @ScontoPerc NVARCHAR(50), @ScontoMerce NVARCHAR(50),
    @Ventilazioni DECIMAL(18,4), @PrezzoAcqNetto DECIMAL(18,4),
    @TimeStampCol ROWVERSION OUTPUT
AS
UPDATE Articolo_StoricoPrezziAcq SET IDFornitore = @IDFornitore, CodArtForn = IFNULL(@CodArtForn, ''),
    CodCausale = @CodCausale, PrezzoAcq = @PrezzoAcq, CostoAggVal = @CostoAggVal, CostoAggPerc = @CostoAggPerc,
    ScontoVal = @ScontoVal, ScontoPerc = IFNULL(@ScontoPerc, ''), ScontoMerce = IFNULL(@ScontoMerce, ''),
    Ventilazioni = @Ventilazioni, PrezzoAcqNetto = @PrezzoAcqNetto
WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt AND Data = @Data;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_StoricoPrezziAcq WHERE IDClusterPrezzi = @IDClusterPrezzi AND IDArt = @IDArt AND Data = @Data);
GO

-- ---------------------------------------------------------------------------------------
-- Purchase-driven repricing session (LogicaGestArt.GetInfoGestPrzVendArt)

-- New purchase prices: the row of the last purchase document, per article, of the cluster's stores.
CREATE PROCEDURE uspGetPrzAcqGestPolitaPrzVendArt
    @IDClusterPrezzi INT
AS
WITH UltimiAcq AS (
    SELECT R.IDArt, R.PrezzoAcq, R.CodArtForn, T.IDFornitore,
           ROW_NUMBER() OVER (PARTITION BY R.IDArt ORDER BY T.Data DESC, R.IDDocAcqRiga DESC) AS NumRigaAcq
    FROM DocAcqRighe R
    INNER JOIN DocAcqTestata T ON T.IDDocAcqTestata = R.IDDocAcqTestata
    INNER JOIN PuntoVendita PV ON PV.IDPV = T.IDPV
    WHERE PV.IDClusterPrezzi = @IDClusterPrezzi)
SELECT U.IDArt, U.PrezzoAcq, IFNULL(A.AliquotaIVA, 0) AS AliquotaIVA,
       IFNULL(F.Codice, '') AS CodForn, IFNULL(F.Descrizione, '') AS DescrForn,
       U.CodArtForn, A.Descrizione
FROM UltimiAcq U
INNER JOIN viewArticolo A ON A.IDArt = U.IDArt
LEFT JOIN Fornitore F ON F.IDFornitore = U.IDFornitore
WHERE U.NumRigaAcq = 1
ORDER BY U.IDArt;
GO

-- New purchase prices from the supplier price lists of the cluster valid on @Data (any supplier
-- when @IDFornitore is -1), with the rule of ArtFornPrezziListino.GetValidItemID: a list price
-- (CodTipo 1) from its start date on, a sell-in (CodTipo 2) within its period; per article the
-- one started last wins, then the lowest net price.
CREATE PROCEDURE uspGetPrzListinoGestPolitaPrzVendArt
    @IDClusterPrezzi INT, @IDFornitore INT, @Data DATETIME
AS
WITH Listini AS (
    SELECT L.IDArt, L.PrezzoNetto, L.CodForn, L.DescrForn, L.CodArtForn,
           ROW_NUMBER() OVER (PARTITION BY L.IDArt ORDER BY L.DataInizioValidita DESC, L.CodTipo DESC, L.PrezzoNetto) AS NumRigaListino
    FROM viewFornitore_Articoli_PrezziListino L
    WHERE L.IDClusterPrezzi = @IDClusterPrezzi
      AND (@IDFornitore = -1 OR L.IDFornitore = @IDFornitore)
      AND ((L.CodTipo = 1 AND date(L.DataInizioValidita) <= date(@Data))
        OR (L.CodTipo = 2 AND date(@Data) BETWEEN date(L.DataInizioValidita) AND date(L.DataFineValidita))))
SELECT L.IDArt, L.PrezzoNetto AS PrezzoAcq, IFNULL(A.AliquotaIVA, 0) AS AliquotaIVA,
       IFNULL(L.CodForn, '') AS CodForn, IFNULL(L.DescrForn, '') AS DescrForn, L.CodArtForn, A.Descrizione
FROM Listini L
INNER JOIN viewArticolo A ON A.IDArt = L.IDArt
WHERE L.NumRigaListino = 1
ORDER BY L.IDArt;
GO

-- Rows of a repricing session for the listed articles (@IDArts = '12,15'): CodTipo 1 = the cluster
-- price (IDArtCodCassa -1), CodTipo 2 = each POS code of the article with its own price (Prezzo),
-- its purchase price being the pack's (unit price x NumPezzi). NewPrezzoAcq, PrezzoVendIvatoNew,
-- PercDeltaPrezzoAcq and the supplier columns are filled by the caller. InfoPrezzoAcq describes
-- the last purchase-document row of the cluster's stores:
-- PrezzoAcq|CostoAggVal|CostoAggPerc|ScontoVal|ScontoPerc|ScontoMerce||Ventilazioni|IDFornitore|CodArtForn
CREATE PROCEDURE uspGetInfoGestionePrzVendArtDoc
    @IDClusterPrezzi INT, @IDArts NVARCHAR(MAX)
AS
WITH UltimiAcq AS (
    SELECT R.IDArt, R.PrezzoAcq, R.CodArtForn, T.IDFornitore, T.Data,
           ROW_NUMBER() OVER (PARTITION BY R.IDArt ORDER BY T.Data DESC, R.IDDocAcqRiga DESC) AS NumRigaAcq
    FROM DocAcqRighe R
    INNER JOIN DocAcqTestata T ON T.IDDocAcqTestata = R.IDDocAcqTestata
    INNER JOIN PuntoVendita PV ON PV.IDPV = T.IDPV
    WHERE PV.IDClusterPrezzi = @IDClusterPrezzi),
Prezzi AS (
    SELECT P.*, IFNULL(U.Data, '1900-01-01 00:00:00.000') AS DataUltimoAcq,
           CASE WHEN U.IDArt IS NULL THEN '' ELSE U.PrezzoAcq || '|0|0|0|||0|0|' || U.IDFornitore || '|' || U.CodArtForn END AS InfoAcq
    FROM viewArticolo_PrezzoVendCluster P
    LEFT JOIN UltimiAcq U ON U.IDArt = P.IDArt AND U.NumRigaAcq = 1
    WHERE P.IDClusterPrezzi = @IDClusterPrezzi
      AND P.IDArt IN (SELECT param FROM dbo.ufnMVParam(@IDArts, ',')))
SELECT P.IDArt, 1 AS CodTipo, -1 AS IDArtCodCassa, P.IDClusterPrezzi, 1 AS NumPezzi,
       P.DataUltimoAcq AS DataUltimoAcqAssoluta,
       P.PrezzoAcq, P.PrezzoVend, P.PrezzoVendIvato, P.PercRicarico, P.PercMargine,
       P.PrezzoVend2, P.PrezzoVendIvato2, P.PercRicarico2, P.PercMargine2,
       P.PrezzoVend3, P.PrezzoVendIvato3, P.PercRicarico3, P.PercMargine3,
       P.PrezzoVend4, P.PrezzoVendIvato4, P.PercRicarico4, P.PercMargine4,
       P.PrezzoVend5, P.PrezzoVendIvato5, P.PercRicarico5, P.PercMargine5,
       P.AliquotaIVA, 0 AS NewPrezzoAcq, 0 AS PrezzoVendIvatoNew, 0 AS PercDeltaPrezzoAcq,
       '' AS CodForn, '' AS DescrForn, '' AS CodArtForn, P.Descrizione AS DescrArt, P.InfoAcq AS InfoPrezzoAcq
FROM Prezzi P
UNION ALL
SELECT P.IDArt, 2, C.IDArtCodCassa, P.IDClusterPrezzi, C.NumPezzi,
       P.DataUltimoAcq,
       P.PrezzoAcq * C.NumPezzi,
       ROUND(C.Prezzo * 100.0 / (100 + P.AliquotaIVA), 4), C.Prezzo,
       CASE WHEN P.PrezzoAcq = 0 THEN 0 ELSE ROUND((C.Prezzo * 100.0 / (100 + P.AliquotaIVA) - P.PrezzoAcq * C.NumPezzi) * 100.0 / (P.PrezzoAcq * C.NumPezzi), 2) END,
       ROUND((C.Prezzo * 100.0 / (100 + P.AliquotaIVA) - P.PrezzoAcq * C.NumPezzi) * 100.0 / (C.Prezzo * 100.0 / (100 + P.AliquotaIVA)), 2),
       0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0,
       P.AliquotaIVA, 0, 0, 0,
       '', '', '', P.Descrizione, P.InfoAcq
FROM Prezzi P
INNER JOIN Articolo_CodiciCassa C ON C.IDArt = P.IDArt
WHERE C.Prezzo > 0
ORDER BY 1, 2, 3;
GO

-- ---------------------------------------------------------------------------------------
-- Merge two articles (Articoli.UnisciArticolo): the source's POS and scale codes, supplier links
-- and the per-store rows the destination lacks move to the destination; with @EreditaPrezziAcq
-- the destination takes the source's purchase price in each of its clusters and its purchase
-- history, with @EreditaPrezziVend its sale prices (1..5, recommended) and sale history. The
-- source is then deleted with its remaining price rows, histories and per-store rows.
CREATE PROCEDURE uspUnisciArticolo
    @IDArtSorgente INT, @IDArtDestinazione INT, @EreditaPrezziAcq BIT, @EreditaPrezziVend BIT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo WHERE IDArt = @IDArtSorgente) RAISERROR('Articolo sorgente non trovato', 16, 1);
IF NOT EXISTS (SELECT 1 FROM Articolo WHERE IDArt = @IDArtDestinazione) RAISERROR('Articolo destinazione non trovato', 16, 1);
IF @IDArtSorgente = @IDArtDestinazione RAISERROR('Articolo sorgente e destinazione coincidono', 16, 1);
UPDATE Articolo_CodiciCassa SET IDArt = @IDArtDestinazione WHERE IDArt = @IDArtSorgente;
UPDATE Articolo_CodiciBilancia SET IDArt = @IDArtDestinazione WHERE IDArt = @IDArtSorgente;
UPDATE Fornitore_Articoli SET IDArt = @IDArtDestinazione WHERE IDArt = @IDArtSorgente;
UPDATE Articolo_PuntoVendita SET IDArt = @IDArtDestinazione
WHERE IDArt = @IDArtSorgente
  AND IDPV NOT IN (SELECT upv.IDPV FROM Articolo_PuntoVendita upv WHERE upv.IDArt = @IDArtDestinazione);
INSERT INTO Articolo_PrezzoVendCluster (IDClusterPrezzi, IDArt)
SELECT ups.IDClusterPrezzi, @IDArtDestinazione FROM Articolo_PrezzoVendCluster ups
WHERE ups.IDArt = @IDArtSorgente AND (@EreditaPrezziAcq = 1 OR @EreditaPrezziVend = 1)
  AND NOT EXISTS (SELECT 1 FROM Articolo_PrezzoVendCluster upd WHERE upd.IDArt = @IDArtDestinazione AND upd.IDClusterPrezzi = ups.IDClusterPrezzi);
UPDATE Articolo_PrezzoVendCluster
SET PrezzoAcq = (SELECT ups.PrezzoAcq FROM Articolo_PrezzoVendCluster ups
                 WHERE ups.IDArt = @IDArtSorgente AND ups.IDClusterPrezzi = Articolo_PrezzoVendCluster.IDClusterPrezzi)
WHERE IDArt = @IDArtDestinazione AND @EreditaPrezziAcq = 1
  AND IDClusterPrezzi IN (SELECT ups.IDClusterPrezzi FROM Articolo_PrezzoVendCluster ups WHERE ups.IDArt = @IDArtSorgente);
UPDATE Articolo_PrezzoVendCluster
SET (PrezzoVend, PrezzoVendIvato, PrezzoVend2, PrezzoVendIvato2, PrezzoVend3, PrezzoVendIvato3,
     PrezzoVend4, PrezzoVendIvato4, PrezzoVend5, PrezzoVendIvato5,
     PrezzoVendConsigliato, PrezzoVendConsigliatoData, PrezzoVendConsigliatoCodApplicazione) =
    (SELECT ups.PrezzoVend, ups.PrezzoVendIvato, ups.PrezzoVend2, ups.PrezzoVendIvato2, ups.PrezzoVend3, ups.PrezzoVendIvato3,
            ups.PrezzoVend4, ups.PrezzoVendIvato4, ups.PrezzoVend5, ups.PrezzoVendIvato5,
            ups.PrezzoVendConsigliato, ups.PrezzoVendConsigliatoData, ups.PrezzoVendConsigliatoCodApplicazione
     FROM Articolo_PrezzoVendCluster ups
     WHERE ups.IDArt = @IDArtSorgente AND ups.IDClusterPrezzi = Articolo_PrezzoVendCluster.IDClusterPrezzi)
WHERE IDArt = @IDArtDestinazione AND @EreditaPrezziVend = 1
  AND IDClusterPrezzi IN (SELECT ups.IDClusterPrezzi FROM Articolo_PrezzoVendCluster ups WHERE ups.IDArt = @IDArtSorgente);
UPDATE Articolo_StoricoPrezziAcq SET IDArt = @IDArtDestinazione
WHERE IDArt = @IDArtSorgente AND @EreditaPrezziAcq = 1
  AND NOT EXISTS (SELECT 1 FROM Articolo_StoricoPrezziAcq usa WHERE usa.IDArt = @IDArtDestinazione
                  AND usa.IDClusterPrezzi = Articolo_StoricoPrezziAcq.IDClusterPrezzi AND usa.Data = Articolo_StoricoPrezziAcq.Data);
UPDATE Articolo_StoricoPrezziVend SET IDArt = @IDArtDestinazione
WHERE IDArt = @IDArtSorgente AND @EreditaPrezziVend = 1
  AND NOT EXISTS (SELECT 1 FROM Articolo_StoricoPrezziVend usv WHERE usv.IDArt = @IDArtDestinazione
                  AND usv.IDClusterPrezzi = Articolo_StoricoPrezziVend.IDClusterPrezzi AND usv.Data = Articolo_StoricoPrezziVend.Data);
DELETE FROM Articolo_StoricoPrezziAcq WHERE IDArt = @IDArtSorgente;
DELETE FROM Articolo_StoricoPrezziVend WHERE IDArt = @IDArtSorgente;
DELETE FROM Articolo_PrezzoVendCluster WHERE IDArt = @IDArtSorgente;
DELETE FROM Articolo_PuntoVendita WHERE IDArt = @IDArtSorgente;
DELETE FROM Articolo WHERE IDArt = @IDArtSorgente;
GO
