-- Codici cassa (POS) e codici bilancia degli articoli: ArtCodiciCassa.vb, ArtCodiciBilancia.vb
-- Stati e tipi dei codici, banchi bilancia, offerte e coupon: 00_Sistema.sql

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
CREATE UNIQUE INDEX UX_Articolo_CodiciCassa_Codice ON Articolo_CodiciCassa (Codice)
GO

CREATE VIEW viewArticolo_CodiciCassa AS
SELECT cc.IDArtCodCassa, IFNULL(cc.IDArt, -1) AS IDArt, cc.Codice, cc.CodTipo, cc.CodStato, cc.Descrizione,
       cc.NumPezzi, cc.Prezzo, cc.ScontoVal, cc.ScontoPerc, cc.IDLayoutEtichettaStandard, cc.IDLayoutEtichettaOfferta,
       cc.NumEtichetteStandard, cc.NumEtichetteOfferta, cc.NumEtichetteStampare,
       cc.DataUltimaVendita,
       cc.IDRaccoltaFid, cc.IDCategoriaTessFid, cc.CostoPunti, cc.FLEtichettaScaffale, cc.FLEtichettaProdotto,
       cc.DataInserimento, cc.TimeStampCol,
       a.Codice AS CodArt, a.Descrizione AS DescrArt,
       tcc.Descrizione AS DescrTipo, scc.Descrizione AS DescrStato
FROM Articolo_CodiciCassa cc
LEFT JOIN Articolo a ON a.IDArt = cc.IDArt
LEFT JOIN Articolo_CodiciCassa_Tipi tcc ON tcc.Codice = cc.CodTipo
LEFT JOIN Articolo_CodiciCassa_Stati scc ON scc.Codice = cc.CodStato
GO

-- I codici cassa degli articoli toccati dalle righe di offerta variate (viewArticolo_VariazioniOfferte)
CREATE VIEW viewArticolo_CodiciCassa_VariazioniOfferte AS
SELECT vo.IDOffertaDettaglio, vcc.*
FROM viewArticolo_VariazioniOfferte vo
INNER JOIN viewArticolo_CodiciCassa vcc ON vcc.IDArt = vo.IDArt
GO

CREATE PROCEDURE uspInsArtCodCassa
  @IDArt INT, @Codice NVARCHAR(20), @CodTipo SMALLINT, @CodStato SMALLINT, @Descrizione NVARCHAR(50),
  @NumPezzi SMALLINT, @Prezzo DECIMAL(18,4), @ScontoVal DECIMAL(18,4), @ScontoPerc DECIMAL(18,4),
  @IDLayoutEtichettaStandard INT, @IDLayoutEtichettaOfferta INT,
  @NumEtichetteStandard TINYINT, @NumEtichetteOfferta TINYINT, @NumEtichetteStampare TINYINT,
  @IDRaccoltaFid INT, @IDCategoriaTessFid INT, @CostoPunti INT, @FLEtichettaScaffale BIT, @FLEtichettaProdotto BIT,
  @TimeStampCol ROWVERSION OUTPUT, @IDArtCodCassa INT OUTPUT
AS
INSERT INTO Articolo_CodiciCassa (IDArt, Codice, CodTipo, CodStato, Descrizione, NumPezzi, Prezzo, ScontoVal, ScontoPerc,
    IDLayoutEtichettaStandard, IDLayoutEtichettaOfferta, NumEtichetteStandard, NumEtichetteOfferta, NumEtichetteStampare,
    IDRaccoltaFid, IDCategoriaTessFid, CostoPunti, FLEtichettaScaffale, FLEtichettaProdotto, DataInserimento)
VALUES (@IDArt, @Codice, @CodTipo, @CodStato, @Descrizione, @NumPezzi, @Prezzo, @ScontoVal, @ScontoPerc,
    @IDLayoutEtichettaStandard, @IDLayoutEtichettaOfferta, @NumEtichetteStandard, @NumEtichetteOfferta, @NumEtichetteStampare,
    @IDRaccoltaFid, @IDCategoriaTessFid, @CostoPunti, @FLEtichettaScaffale, @FLEtichettaProdotto,
    strftime('%Y-%m-%d %H:%M:%f','now','localtime'));
SET @IDArtCodCassa = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_CodiciCassa WHERE IDArtCodCassa = @IDArtCodCassa);
GO

CREATE PROCEDURE uspUpdArtCodCassa
  @IDArtCodCassa INT,
  @IDArt INT, @Codice NVARCHAR(20), @CodTipo SMALLINT, @CodStato SMALLINT, @Descrizione NVARCHAR(50),
  @NumPezzi SMALLINT, @Prezzo DECIMAL(18,4), @ScontoVal DECIMAL(18,4), @ScontoPerc DECIMAL(18,4),
  @IDLayoutEtichettaStandard INT, @IDLayoutEtichettaOfferta INT,
  @NumEtichetteStandard TINYINT, @NumEtichetteOfferta TINYINT, @NumEtichetteStampare TINYINT,
  @IDRaccoltaFid INT, @IDCategoriaTessFid INT, @CostoPunti INT, @FLEtichettaScaffale BIT, @FLEtichettaProdotto BIT,
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_CodiciCassa WHERE IDArtCodCassa = @IDArtCodCassa AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Il codice cassa e'' stato modificato o cancellato da un altro utente.', 16, 1);
UPDATE Articolo_CodiciCassa SET IDArt = @IDArt, Codice = @Codice, CodTipo = @CodTipo, CodStato = @CodStato,
    Descrizione = @Descrizione, NumPezzi = @NumPezzi, Prezzo = @Prezzo, ScontoVal = @ScontoVal, ScontoPerc = @ScontoPerc,
    IDLayoutEtichettaStandard = @IDLayoutEtichettaStandard, IDLayoutEtichettaOfferta = @IDLayoutEtichettaOfferta,
    NumEtichetteStandard = @NumEtichetteStandard, NumEtichetteOfferta = @NumEtichetteOfferta,
    NumEtichetteStampare = @NumEtichetteStampare, IDRaccoltaFid = @IDRaccoltaFid, IDCategoriaTessFid = @IDCategoriaTessFid,
    CostoPunti = @CostoPunti, FLEtichettaScaffale = @FLEtichettaScaffale, FLEtichettaProdotto = @FLEtichettaProdotto
WHERE IDArtCodCassa = @IDArtCodCassa;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_CodiciCassa WHERE IDArtCodCassa = @IDArtCodCassa);
GO

CREATE PROCEDURE uspDelArtCodCassa @IDArtCodCassa INT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_CodiciCassa WHERE IDArtCodCassa = @IDArtCodCassa AND TimeStampCol = @TimeStampCol) RAISERROR('Il codice cassa e'' stato modificato o cancellato da un altro utente.', 16, 1);
DELETE FROM Articolo_CodiciCassa WHERE IDArtCodCassa = @IDArtCodCassa;
GO

-- Riporta il codice a stato 0 (NonDefinito: nessuna variazione da inviare alle casse)
CREATE PROCEDURE uspResetCodStatoArticoloCodiceCassa @IDArtCodCassa INT
AS
UPDATE Articolo_CodiciCassa SET CodStato = 0 WHERE IDArtCodCassa = @IDArtCodCassa;
GO

-- Prossimo PLU breve libero (PLUBase = 2, al massimo 5 cifre), registrato come nuovo codice cassa attivo dell'articolo
CREATE PROCEDURE uspGeneraCodicePLUBreve @IDArt INT
AS
DECLARE @Prossimo INT = (SELECT IFNULL(MAX(CAST(Codice AS INTEGER)), 0) + 1 FROM Articolo_CodiciCassa
                         WHERE CodTipo = 2 AND LENGTH(Codice) <= 5 AND Codice NOT GLOB '*[^0-9]*');
IF @Prossimo > 99999 RAISERROR('Codici PLU brevi esauriti.', 16, 1);
INSERT INTO Articolo_CodiciCassa (IDArt, Codice, CodTipo, CodStato, DataInserimento)
VALUES (@IDArt, CAST(@Prossimo AS TEXT), 2, 1, strftime('%Y-%m-%d %H:%M:%f','now','localtime'));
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
CREATE UNIQUE INDEX UX_Articolo_CodiciBilancia_Codice ON Articolo_CodiciBilancia (Codice, IDBancoBilancia)
GO

CREATE VIEW viewArticolo_CodiciBilancia AS
SELECT cb.*, tcb.Descrizione AS DescrTipo, scb.Descrizione AS DescrStato,
       bb.Numero || ' - ' || bb.Descrizione AS DescrBancoBilancia
FROM Articolo_CodiciBilancia cb
LEFT JOIN Articolo_CodiciBilancia_Tipi tcb ON tcb.Codice = cb.CodTipo
LEFT JOIN Articolo_CodiciBilancia_Stati scb ON scb.Codice = cb.CodStato
LEFT JOIN BancoBilancia bb ON bb.IDBancoBilancia = cb.IDBancoBilancia
GO

-- I codici bilancia degli articoli toccati dalle righe di offerta variate (viewArticolo_VariazioniOfferte)
CREATE VIEW viewArticolo_CodiciBilancia_VariazioniOfferte AS
SELECT vo.IDOffertaDettaglio, vcb.*
FROM viewArticolo_VariazioniOfferte vo
INNER JOIN viewArticolo_CodiciBilancia vcb ON vcb.IDArt = vo.IDArt
GO

CREATE PROCEDURE uspInsArtCodBilancia
  @IDArt INT, @IDArtCodCassa INT, @CodStato SMALLINT, @IDBancoBilancia INT, @CodTipo SMALLINT, @Codice NVARCHAR(20),
  @CodTasto SMALLINT, @Descrizione NVARCHAR(50), @Prezzo DECIMAL(18,4), @ScontoVal DECIMAL(18,4),
  @GGConservazione SMALLINT, @CodLayout SMALLINT, @Tara DECIMAL(18,4),
  @Etichetta1 NVARCHAR(100), @Etichetta2 NVARCHAR(100), @Etichetta3 NVARCHAR(100), @Etichetta4 NVARCHAR(100),
  @Etichetta5 NVARCHAR(100), @Etichetta6 NVARCHAR(100), @Etichetta7 NVARCHAR(100), @Etichetta8 NVARCHAR(100),
  @Etichetta9 NVARCHAR(100), @Etichetta10 NVARCHAR(100), @FLTracciabilita BIT,
  @Varieta NVARCHAR(50), @Origine NVARCHAR(50), @Categoria NVARCHAR(50), @Calibro NVARCHAR(50), @Nota NVARCHAR(MAX),
  @TimeStampCol ROWVERSION OUTPUT, @IDArtCodBilancia INT OUTPUT
AS
INSERT INTO Articolo_CodiciBilancia (IDArt, IDArtCodCassa, CodStato, IDBancoBilancia, CodTipo, Codice, CodTasto, Descrizione,
    Prezzo, ScontoVal, GGConservazione, CodLayout, Tara, Etichetta1, Etichetta2, Etichetta3, Etichetta4, Etichetta5,
    Etichetta6, Etichetta7, Etichetta8, Etichetta9, Etichetta10, FLTracciabilita, Varieta, Origine, Categoria, Calibro, Nota)
VALUES (@IDArt, @IDArtCodCassa, @CodStato, @IDBancoBilancia, @CodTipo, @Codice, @CodTasto, @Descrizione,
    @Prezzo, @ScontoVal, @GGConservazione, @CodLayout, @Tara, @Etichetta1, @Etichetta2, @Etichetta3, @Etichetta4, @Etichetta5,
    @Etichetta6, @Etichetta7, @Etichetta8, @Etichetta9, @Etichetta10, @FLTracciabilita, @Varieta, @Origine, @Categoria, @Calibro, @Nota);
SET @IDArtCodBilancia = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_CodiciBilancia WHERE IDArtCodBilancia = @IDArtCodBilancia);
GO

CREATE PROCEDURE uspUpdArtCodBilancia
  @IDArtCodBilancia INT,
  @IDArt INT, @IDArtCodCassa INT, @CodStato SMALLINT, @IDBancoBilancia INT, @CodTipo SMALLINT, @Codice NVARCHAR(20),
  @CodTasto SMALLINT, @Descrizione NVARCHAR(50), @Prezzo DECIMAL(18,4), @ScontoVal DECIMAL(18,4),
  @GGConservazione SMALLINT, @CodLayout SMALLINT, @Tara DECIMAL(18,4),
  @Etichetta1 NVARCHAR(100), @Etichetta2 NVARCHAR(100), @Etichetta3 NVARCHAR(100), @Etichetta4 NVARCHAR(100),
  @Etichetta5 NVARCHAR(100), @Etichetta6 NVARCHAR(100), @Etichetta7 NVARCHAR(100), @Etichetta8 NVARCHAR(100),
  @Etichetta9 NVARCHAR(100), @Etichetta10 NVARCHAR(100), @FLTracciabilita BIT,
  @Varieta NVARCHAR(50), @Origine NVARCHAR(50), @Categoria NVARCHAR(50), @Calibro NVARCHAR(50), @Nota NVARCHAR(MAX),
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_CodiciBilancia WHERE IDArtCodBilancia = @IDArtCodBilancia AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Il codice bilancia e'' stato modificato o cancellato da un altro utente.', 16, 1);
UPDATE Articolo_CodiciBilancia SET IDArt = @IDArt, IDArtCodCassa = @IDArtCodCassa, CodStato = @CodStato,
    IDBancoBilancia = @IDBancoBilancia, CodTipo = @CodTipo, Codice = @Codice, CodTasto = @CodTasto, Descrizione = @Descrizione,
    Prezzo = @Prezzo, ScontoVal = @ScontoVal, GGConservazione = @GGConservazione, CodLayout = @CodLayout, Tara = @Tara,
    Etichetta1 = @Etichetta1, Etichetta2 = @Etichetta2, Etichetta3 = @Etichetta3, Etichetta4 = @Etichetta4,
    Etichetta5 = @Etichetta5, Etichetta6 = @Etichetta6, Etichetta7 = @Etichetta7, Etichetta8 = @Etichetta8,
    Etichetta9 = @Etichetta9, Etichetta10 = @Etichetta10, FLTracciabilita = @FLTracciabilita, Varieta = @Varieta,
    Origine = @Origine, Categoria = @Categoria, Calibro = @Calibro, Nota = @Nota
WHERE IDArtCodBilancia = @IDArtCodBilancia;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo_CodiciBilancia WHERE IDArtCodBilancia = @IDArtCodBilancia);
GO

CREATE PROCEDURE uspDelArtCodBilancia @IDArtCodBilancia INT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo_CodiciBilancia WHERE IDArtCodBilancia = @IDArtCodBilancia AND TimeStampCol = @TimeStampCol) RAISERROR('Il codice bilancia e'' stato modificato o cancellato da un altro utente.', 16, 1);
DELETE FROM Articolo_CodiciBilancia WHERE IDArtCodBilancia = @IDArtCodBilancia;
GO

-- Riporta il codice a stato 0 (nessuna variazione da inviare alle bilance)
CREATE PROCEDURE uspResetCodStatoArticoloCodiceBilancia @IDArtCodBilancia INT
AS
UPDATE Articolo_CodiciBilancia SET CodStato = 0 WHERE IDArtCodBilancia = @IDArtCodBilancia;
GO
