-- 30_Fornitori.sql: supplier articles (ArticoliForn), their orderability per store (ArticoliFornPV)
-- and the supplier price lists (ArtFornPrezziListino).
-- Uses from 00_Sistema.sql: Fornitore, Fornitore_Depositi, Articolo, PuntoVendita, ClusterPrezzi,
-- DocAcqTestata, DocAcqRighe.
-- CodTipo of the price lists: 1 = Listino, 2 = SellIn (Enumerati.ArtFornPrezzoListino_Tipo), described in
-- Fornitore_Articoli_PrezziListino_Tipi.

--#TYPE PrezzoNetto DECIMAL(18,4)

INSERT OR IGNORE INTO Fornitore_Articoli_PrezziListino_Tipi (Codice, Descrizione) VALUES (1, 'Listino'), (2, 'Sell-in')
GO

-- ============================================================================================
-- Fornitore_Articoli: the supplier's own code of an article
-- ============================================================================================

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

CREATE VIEW viewFornitore_Articoli AS
SELECT fa.IDArtForn, fa.IDFornitore, fa.IDArt, fa.CodArtForn, fa.Descrizione, fa.NumRigaListino,
       fa.PezziCartone, fa.PalletNumImballiStrato, fa.PalletNumImballi, fa.PalletNumStrati,
       fa.FLAttivo, fa.FLEsportato, fa.Nota, fa.DataInserimento, fa.TimeStampCol,
       f.Codice AS CodForn, f.Descrizione AS DescrForn,
       a.Codice AS CodArt, a.Descrizione AS DescrArt, a.CodStato AS CodStatoArt
FROM Fornitore_Articoli fa
LEFT JOIN Fornitore f ON f.IDFornitore = fa.IDFornitore
LEFT JOIN Articolo a ON a.IDArt = fa.IDArt
GO

CREATE PROCEDURE uspInsFornArt
    @IDFornitore INT, @IDArt INT, @CodArtForn NVARCHAR(50), @Descrizione NVARCHAR(100),
    @NumRigaListino INT, @PezziCartone INT, @PalletNumImballiStrato SMALLINT,
    @PalletNumImballi SMALLINT, @PalletNumStrati SMALLINT, @FLAttivo BIT, @Nota NVARCHAR(MAX),
    @TimeStampCol ROWVERSION OUTPUT, @IDArtForn BIGINT OUTPUT
AS
INSERT INTO Fornitore_Articoli (IDFornitore, IDArt, CodArtForn, Descrizione, NumRigaListino, PezziCartone,
                                PalletNumImballiStrato, PalletNumImballi, PalletNumStrati, FLAttivo, FLEsportato, Nota)
VALUES (@IDFornitore, @IDArt, IFNULL(@CodArtForn, ''), IFNULL(@Descrizione, ''), @NumRigaListino, @PezziCartone,
        @PalletNumImballiStrato, @PalletNumImballi, @PalletNumStrati, @FLAttivo, 0, IFNULL(@Nota, ''));
SET @IDArtForn = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Fornitore_Articoli WHERE IDArtForn = @IDArtForn);
GO

CREATE PROCEDURE uspUpdFornArt
    @IDArtForn BIGINT, @IDFornitore INT, @IDArt INT, @CodArtForn NVARCHAR(50), @Descrizione NVARCHAR(100),
    @NumRigaListino INT, @PezziCartone INT, @PalletNumImballiStrato SMALLINT,
    @PalletNumImballi SMALLINT, @PalletNumStrati SMALLINT, @FLAttivo BIT, @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Fornitore_Articoli WHERE IDArtForn = @IDArtForn AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Fornitore_Articoli: il record è stato modificato o eliminato da un altro utente', 16, 1);
UPDATE Fornitore_Articoli
SET IDFornitore = @IDFornitore, IDArt = @IDArt, CodArtForn = IFNULL(@CodArtForn, ''), Descrizione = IFNULL(@Descrizione, ''),
    NumRigaListino = @NumRigaListino, PezziCartone = @PezziCartone, PalletNumImballiStrato = @PalletNumImballiStrato,
    PalletNumImballi = @PalletNumImballi, PalletNumStrati = @PalletNumStrati, FLAttivo = @FLAttivo, Nota = IFNULL(@Nota, ''), FLEsportato = 0
WHERE IDArtForn = @IDArtForn;
SET @TimeStampCol = (SELECT TimeStampCol FROM Fornitore_Articoli WHERE IDArtForn = @IDArtForn);
GO

-- The per-store rows and the price lists of the supplier article go with it (no DelItem for them).
CREATE PROCEDURE uspDelFornArt
    @IDArtForn BIGINT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Fornitore_Articoli WHERE IDArtForn = @IDArtForn AND TimeStampCol = @TimeStampCol) RAISERROR('Fornitore_Articoli: il record è stato modificato o eliminato da un altro utente', 16, 1);
DELETE FROM Fornitore_PuntoVendita_Articoli WHERE IDArtForn = @IDArtForn;
DELETE FROM Fornitore_Articoli_PrezziListino WHERE IDArtForn = @IDArtForn;
DELETE FROM Fornitore_Articoli WHERE IDArtForn = @IDArtForn;
GO

-- The newest active code of the article for the supplier; one orderable in store @IDPV comes first.
-- -1 when there is none.
CREATE PROCEDURE uspGetLastIDArtForn
    @IDPV INT, @IDFornitore INT, @IDArt INT, @IDArtForn BIGINT OUTPUT
AS
SET @IDArtForn = IFNULL((SELECT fa.IDArtForn FROM Fornitore_Articoli fa
                         WHERE fa.IDFornitore = @IDFornitore AND fa.IDArt = @IDArt AND fa.FLAttivo = 1
                         ORDER BY EXISTS (SELECT 1 FROM Fornitore_PuntoVendita_Articoli fpa
                                          WHERE fpa.IDArtForn = fa.IDArtForn AND fpa.IDPV = @IDPV AND fpa.FLOrdinabile = 1) DESC,
                                  fa.DataInserimento DESC, fa.IDArtForn DESC
                         LIMIT 1), -1);
GO

-- ============================================================================================
-- Fornitore_PuntoVendita_Articoli: orderability of a supplier article in a store
-- ============================================================================================

CREATE TABLE Fornitore_PuntoVendita_Articoli (
    IDArtFornPV BIGINT IDENTITY PRIMARY KEY,
    IDArtForn BIGINT NOT NULL,
    IDPV INT NOT NULL,
    FLOrdinabile BIT NOT NULL DEFAULT 0,
    DataNPO DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
    IDDepositoForn INT NOT NULL DEFAULT -1,
    TimeStampCol ROWVERSION
)
GO

CREATE UNIQUE INDEX UX_Fornitore_PuntoVendita_Articoli ON Fornitore_PuntoVendita_Articoli (IDArtForn, IDPV)
GO

CREATE VIEW viewFornitore_PuntoVendita_Articoli AS
SELECT fpa.IDArtFornPV, fpa.IDArtForn, fpa.IDPV, fpa.FLOrdinabile, fpa.DataNPO, fpa.IDDepositoForn, fpa.TimeStampCol,
       d.Codice AS CodDepositoForn, d.Descrizione AS DescrDepositoForn,
       fa.CodArtForn,
       a.Codice AS CodArt, a.Descrizione AS DescrArt,
       f.Codice AS CodForn, f.Descrizione AS DescrForn,
       pv.Codice AS CodPV, pv.Descrizione AS DescrPV
FROM Fornitore_PuntoVendita_Articoli fpa
LEFT JOIN Fornitore_Articoli fa ON fa.IDArtForn = fpa.IDArtForn
LEFT JOIN Articolo a ON a.IDArt = fa.IDArt
LEFT JOIN Fornitore f ON f.IDFornitore = fa.IDFornitore
LEFT JOIN PuntoVendita pv ON pv.IDPV = fpa.IDPV
LEFT JOIN Fornitore_Depositi d ON d.IDDepositoForn = fpa.IDDepositoForn
GO

CREATE PROCEDURE uspInsArtFornPV
    @IDArtForn BIGINT, @IDPV INT, @FLOrdinabile BIT, @DataNPO DATETIME, @IDDepositoForn INT,
    @TimeStampCol ROWVERSION OUTPUT, @IDArtFornPV BIGINT OUTPUT
AS
INSERT INTO Fornitore_PuntoVendita_Articoli (IDArtForn, IDPV, FLOrdinabile, DataNPO, IDDepositoForn)
VALUES (@IDArtForn, @IDPV, @FLOrdinabile, @DataNPO, @IDDepositoForn);
SET @IDArtFornPV = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Fornitore_PuntoVendita_Articoli WHERE IDArtFornPV = @IDArtFornPV);
GO

CREATE PROCEDURE uspUpdArtFornPV
    @IDArtFornPV BIGINT, @IDArtForn BIGINT, @IDPV INT, @FLOrdinabile BIT, @DataNPO DATETIME, @IDDepositoForn INT,
    @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Fornitore_PuntoVendita_Articoli WHERE IDArtFornPV = @IDArtFornPV AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Fornitore_PuntoVendita_Articoli: il record è stato modificato o eliminato da un altro utente', 16, 1);
UPDATE Fornitore_PuntoVendita_Articoli
SET IDArtForn = @IDArtForn, IDPV = @IDPV, FLOrdinabile = @FLOrdinabile, DataNPO = @DataNPO, IDDepositoForn = @IDDepositoForn
WHERE IDArtFornPV = @IDArtFornPV;
SET @TimeStampCol = (SELECT TimeStampCol FROM Fornitore_PuntoVendita_Articoli WHERE IDArtFornPV = @IDArtFornPV);
GO

-- Sets orderability and DataNPO of the supplier article in the store, adding the row when missing.
CREATE PROCEDURE uspSetInfoOrdiniabilitaArtForn
    @IDArtForn BIGINT, @IDPV INT, @FLOrdinabile BIT, @DataNPO DATETIME = '1900-01-01 00:00:00.000'
AS
IF EXISTS (SELECT 1 FROM Fornitore_PuntoVendita_Articoli WHERE IDArtForn = @IDArtForn AND IDPV = @IDPV) UPDATE Fornitore_PuntoVendita_Articoli SET FLOrdinabile = @FLOrdinabile, DataNPO = @DataNPO WHERE IDArtForn = @IDArtForn AND IDPV = @IDPV;
IF NOT EXISTS (SELECT 1 FROM Fornitore_PuntoVendita_Articoli WHERE IDArtForn = @IDArtForn AND IDPV = @IDPV) INSERT INTO Fornitore_PuntoVendita_Articoli (IDArtForn, IDPV, FLOrdinabile, DataNPO, IDDepositoForn) VALUES (@IDArtForn, @IDPV, @FLOrdinabile, @DataNPO, -1);
GO

-- ============================================================================================
-- Fornitore_Articoli_PrezziListino: supplier list prices (open-ended) and sell-ins (with a period)
-- ============================================================================================

CREATE TABLE Fornitore_Articoli_PrezziListino (
    IDArtFornPrezzoListino BIGINT IDENTITY PRIMARY KEY,
    IDArtForn BIGINT NOT NULL,
    IDClusterPrezzi INT NOT NULL,
    CodTipo SMALLINT NOT NULL,
    Prezzo DECIMAL(18,4) NOT NULL DEFAULT 0,
    DataInizioValidita DATETIME NOT NULL,
    DataFineValidita DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
    CostoAggVal DECIMAL(18,4) NOT NULL DEFAULT 0,
    CostoAggPerc DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoVal DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoPerc NVARCHAR(50) NOT NULL DEFAULT '',
    Nota NVARCHAR(MAX) NOT NULL DEFAULT '',
    TimeStampCol ROWVERSION
)
GO

-- PrezzoNetto: Prezzo less the cascade of percentage discounts in ScontoPerc ("10+5" = 10% then 5%),
-- less ScontoVal, plus CostoAggPerc percent, plus CostoAggVal.
CREATE VIEW viewFornitore_Articoli_PrezziListino AS
SELECT pl.IDArtFornPrezzoListino, pl.IDArtForn, pl.IDClusterPrezzi, pl.CodTipo, pl.Prezzo,
       pl.DataInizioValidita, pl.DataFineValidita, pl.CostoAggVal, pl.CostoAggPerc, pl.ScontoVal, pl.ScontoPerc,
       pl.Nota, pl.TimeStampCol,
       cp.Codice AS CodClusterPrezzi, cp.Descrizione AS DescrClusterPrezzi,
       fa.IDArt, a.Codice AS CodArt, a.Descrizione AS DescrArt,
       fa.IDFornitore, f.Codice AS CodForn, f.Descrizione AS DescrForn,
       tp.Descrizione AS DescrTipo,
       fa.CodArtForn,
       ROUND(((pl.Prezzo * (WITH RECURSIVE scp_s(f, rest) AS (
                                SELECT 1.0, REPLACE(IFNULL(pl.ScontoPerc, ''), ' ', '') || '+'
                                UNION ALL
                                SELECT f * (1 - CAST(substr(rest, 1, instr(rest, '+') - 1) AS REAL) / 100.0),
                                       substr(rest, instr(rest, '+') + 1)
                                FROM scp_s WHERE rest <> '')
                            SELECT f FROM scp_s WHERE rest = '')
               - pl.ScontoVal) * (1 + pl.CostoAggPerc / 100.0)) + pl.CostoAggVal, 4) AS PrezzoNetto
FROM Fornitore_Articoli_PrezziListino pl
INNER JOIN Fornitore_Articoli fa ON fa.IDArtForn = pl.IDArtForn
LEFT JOIN ClusterPrezzi cp ON cp.IDClusterPrezzi = pl.IDClusterPrezzi
LEFT JOIN Fornitore_Articoli_PrezziListino_Tipi tp ON tp.Codice = pl.CodTipo
LEFT JOIN Articolo a ON a.IDArt = fa.IDArt
LEFT JOIN Fornitore f ON f.IDFornitore = fa.IDFornitore
GO

-- Dates are kept without a time part: GetItemID matches them with =.
CREATE PROCEDURE uspInsArtFornPrezzoListino
    @IDArtForn BIGINT, @IDClusterPrezzi INT, @CodTipo SMALLINT, @Prezzo DECIMAL(18,4),
    @DataInizioValidita DATETIME, @DataFineValidita DATETIME, @CostoAggVal DECIMAL(18,4),
    @CostoAggPerc DECIMAL(18,4), @ScontoVal DECIMAL(18,4), @ScontoPerc NVARCHAR(50), @Nota NVARCHAR(MAX),
    @TimeStampCol ROWVERSION OUTPUT, @IDArtFornPrezzoListino BIGINT OUTPUT
AS
INSERT INTO Fornitore_Articoli_PrezziListino (IDArtForn, IDClusterPrezzi, CodTipo, Prezzo, DataInizioValidita, DataFineValidita,
                                              CostoAggVal, CostoAggPerc, ScontoVal, ScontoPerc, Nota)
VALUES (@IDArtForn, @IDClusterPrezzi, @CodTipo, @Prezzo,
        date(@DataInizioValidita) || ' 00:00:00.000', date(@DataFineValidita) || ' 00:00:00.000',
        @CostoAggVal, @CostoAggPerc, @ScontoVal, IFNULL(@ScontoPerc, ''), IFNULL(@Nota, ''));
SET @IDArtFornPrezzoListino = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Fornitore_Articoli_PrezziListino WHERE IDArtFornPrezzoListino = @IDArtFornPrezzoListino);
GO

CREATE PROCEDURE uspUpdArtFornPrezzoListino
    @IDArtFornPrezzoListino BIGINT, @IDArtForn BIGINT, @IDClusterPrezzi INT, @CodTipo SMALLINT, @Prezzo DECIMAL(18,4),
    @DataInizioValidita DATETIME, @DataFineValidita DATETIME, @CostoAggVal DECIMAL(18,4),
    @CostoAggPerc DECIMAL(18,4), @ScontoVal DECIMAL(18,4), @ScontoPerc NVARCHAR(50), @Nota NVARCHAR(MAX),
    @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Fornitore_Articoli_PrezziListino WHERE IDArtFornPrezzoListino = @IDArtFornPrezzoListino AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Fornitore_Articoli_PrezziListino: il record è stato modificato o eliminato da un altro utente', 16, 1);
UPDATE Fornitore_Articoli_PrezziListino
SET IDArtForn = @IDArtForn, IDClusterPrezzi = @IDClusterPrezzi, CodTipo = @CodTipo, Prezzo = @Prezzo,
    DataInizioValidita = date(@DataInizioValidita) || ' 00:00:00.000', DataFineValidita = date(@DataFineValidita) || ' 00:00:00.000',
    CostoAggVal = @CostoAggVal, CostoAggPerc = @CostoAggPerc, ScontoVal = @ScontoVal,
    ScontoPerc = IFNULL(@ScontoPerc, ''), Nota = IFNULL(@Nota, '')
WHERE IDArtFornPrezzoListino = @IDArtFornPrezzoListino;
SET @TimeStampCol = (SELECT TimeStampCol FROM Fornitore_Articoli_PrezziListino WHERE IDArtFornPrezzoListino = @IDArtFornPrezzoListino);
GO

CREATE PROCEDURE uspDelArtFornPrezzoListino
    @IDArtFornPrezzoListino BIGINT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Fornitore_Articoli_PrezziListino WHERE IDArtFornPrezzoListino = @IDArtFornPrezzoListino AND TimeStampCol = @TimeStampCol) RAISERROR('Fornitore_Articoli_PrezziListino: il record è stato modificato o eliminato da un altro utente', 16, 1);
DELETE FROM Fornitore_Articoli_PrezziListino WHERE IDArtFornPrezzoListino = @IDArtFornPrezzoListino;
GO

-- The supplier prices valid on the date of purchase document @IDDocAcqTestata for the articles of its
-- rows, in the price cluster of the document's store: per supplier article, the newest list price
-- started by that date or the newest sell-in whose period holds it (the rule of GetValidItemID).
CREATE PROCEDURE uspGetPrezziListinoOrdineMF
    @IDDocAcqTestata BIGINT
AS
SELECT v.* FROM viewFornitore_Articoli_PrezziListino v
WHERE v.IDArtFornPrezzoListino IN (
    SELECT (SELECT pl.IDArtFornPrezzoListino FROM Fornitore_Articoli_PrezziListino pl
            WHERE pl.IDArtForn = fa.IDArtForn AND pl.IDClusterPrezzi = pv.IDClusterPrezzi
              AND ((pl.CodTipo = 1 AND date(pl.DataInizioValidita) <= date(t.Data))
                OR (pl.CodTipo = 2 AND date(t.Data) BETWEEN date(pl.DataInizioValidita) AND date(pl.DataFineValidita)))
            ORDER BY pl.DataInizioValidita DESC, pl.CodTipo DESC
            LIMIT 1)
    FROM DocAcqTestata t
    INNER JOIN DocAcqRighe r ON r.IDDocAcqTestata = t.IDDocAcqTestata
    INNER JOIN PuntoVendita pv ON pv.IDPV = t.IDPV
    INNER JOIN Fornitore_Articoli fa ON fa.IDFornitore = t.IDFornitore AND fa.IDArt = r.IDArt
    WHERE t.IDDocAcqTestata = @IDDocAcqTestata)
ORDER BY v.IDArt, v.IDArtForn;
GO
