-- 00_Sistema.sql: tables and views of the wider system (not classes of this library), in their plainest form,
-- with only the columns that the library's views, procedures and joins use.

--#TYPE AliquotaIVA DECIMAL(18,4)

-- ---------------------------------------------------------------- article classification and lookups
CREATE TABLE RepartoCassa (
  IDRepartoCassa INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
CREATE TABLE Categoria (
  IDCategoria INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
CREATE TABLE Classe (
  IDClasse INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
CREATE TABLE SottoClasse (
  IDSottoClasse INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
CREATE TABLE UnitaMisura (
  IDUnitaMisura INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Sigla NVARCHAR(10) NOT NULL DEFAULT ''
)
GO
CREATE TABLE AliquotaIVA (
  IDAliquotaIVA INT IDENTITY PRIMARY KEY,
  Aliquota DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
-- article states (Articolo.CodStato -> DescrStato)
CREATE TABLE Articolo_Stati (
  Codice SMALLINT PRIMARY KEY,
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
-- production department / warehouse / operator (Articolo.IDRepProd, production documents)
CREATE TABLE RepartoProduzione (
  IDRepartoProd INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT ''
)
GO
CREATE TABLE MagazzinoProduzione (
  IDMagazzinoProd INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT ''
)
GO
CREATE TABLE OperatoreProduzione (
  IDOperatoreProd INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT ''
)
GO
-- label layouts (IDLayoutEtichetta* of articles and codes)
CREATE TABLE LayoutEtichetta (
  IDLayoutEtichetta INT IDENTITY PRIMARY KEY,
  CodTipo SMALLINT NOT NULL DEFAULT 0,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO

-- ---------------------------------------------------------------- stores, price clusters, suppliers, customers
CREATE TABLE ClusterPrezzi (
  IDClusterPrezzi INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
CREATE TABLE PuntoVendita (
  IDPV INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT '',
  IDClusterPrezzi INT NOT NULL DEFAULT -1,
  FLMagEsterno BIT NOT NULL DEFAULT 0,
  FLDeposito BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE Fornitore (
  IDFornitore INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
CREATE TABLE Fornitore_Depositi (
  IDDepositoForn INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
-- billing customers (their assortment: viewAssortimentoArt.NumCliFatt)
CREATE TABLE ClienteFatt (
  IDClienteFatt INT IDENTITY PRIMARY KEY,
  IDAssortimentoArt INT NOT NULL DEFAULT -1
)
GO

-- ---------------------------------------------------------------- scales, HoReCa
CREATE TABLE BancoBilancia (
  IDBancoBilancia INT IDENTITY PRIMARY KEY,
  Numero INT NOT NULL DEFAULT 0,
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
CREATE TABLE HoReCaReparto (
  IDHoReCaReparto INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO
CREATE TABLE HoReCaCentroPrep (
  IDHoReCaCentroPrep INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(20) NOT NULL DEFAULT '',
  Descrizione NVARCHAR(100) NOT NULL DEFAULT ''
)
GO

-- ---------------------------------------------------------------- descriptions of coded values (Codice -> Descrizione)
CREATE TABLE Articolo_CodiciCassa_Tipi (Codice SMALLINT PRIMARY KEY, Descrizione NVARCHAR(100) NOT NULL DEFAULT '')
GO
CREATE TABLE Articolo_CodiciCassa_Stati (Codice SMALLINT PRIMARY KEY, Descrizione NVARCHAR(100) NOT NULL DEFAULT '')
GO
CREATE TABLE Articolo_CodiciBilancia_Tipi (Codice SMALLINT PRIMARY KEY, Descrizione NVARCHAR(100) NOT NULL DEFAULT '')
GO
CREATE TABLE Articolo_CodiciBilancia_Stati (Codice SMALLINT PRIMARY KEY, Descrizione NVARCHAR(100) NOT NULL DEFAULT '')
GO
CREATE TABLE Articolo_StoricoPrezziVend_Causali (Codice SMALLINT PRIMARY KEY, Descrizione NVARCHAR(100) NOT NULL DEFAULT '')
GO
CREATE TABLE Articolo_StoricoPrezziAcq_Causali (Codice SMALLINT PRIMARY KEY, Descrizione NVARCHAR(100) NOT NULL DEFAULT '')
GO
CREATE TABLE Fornitore_Articoli_PrezziListino_Tipi (Codice SMALLINT PRIMARY KEY, Descrizione NVARCHAR(100) NOT NULL DEFAULT '')
GO
CREATE TABLE HoReCa_TipiEntitaAnag (Codice SMALLINT PRIMARY KEY, Descrizione NVARCHAR(100) NOT NULL DEFAULT '')
GO
-- product label information codes (Articolo_InfornazioniEtichettaProdotto.Codice -> Descrizione)
CREATE TABLE InfoEtichettaProdotto (Codice SMALLINT PRIMARY KEY, Descrizione NVARCHAR(100) NOT NULL DEFAULT '')
GO

-- ---------------------------------------------------------------- bill-of-materials components master
CREATE TABLE ComponentiDiBa_Tipi (Codice SMALLINT PRIMARY KEY, Descrizione NVARCHAR(100) NOT NULL DEFAULT '')
GO
CREATE TABLE ComponentiDiBa (
  IDCompDistintaBase INT IDENTITY PRIMARY KEY,
  Descrizione NVARCHAR(100) NOT NULL DEFAULT '',
  CodTipo SMALLINT NOT NULL DEFAULT 0,
  PercScarto DECIMAL(18,4) NOT NULL DEFAULT 0,
  IDUnitaMisuraRif INT NOT NULL DEFAULT -1
)
GO

-- ---------------------------------------------------------------- offers and coupons
-- CodStato: the offer's state (2 = confirmed, not sent; 3 = to be confirmed, see Articoli.SetAllArticleStatusForECRInitialLoad)
CREATE TABLE OffertaTestata (
  IDOffertaTestata INT IDENTITY PRIMARY KEY,
  IDClusterPrezzi INT NOT NULL DEFAULT -1,
  CodStato SMALLINT NOT NULL DEFAULT 0,
  DataInizio DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
  DataFine DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000'
)
GO
-- CodTipoEntitaAnag: 2 = article (IDEntitaAnag = IDArt), 3 = article group (IDEntitaAnag = IDGruppoArt).
-- FLVariato: the line changed and is still to be sent to the POS / scales (the *_VariazioniOfferte views).
CREATE TABLE OffertaDettaglio (
  IDOffertaDettaglio INT IDENTITY PRIMARY KEY,
  IDOffertaTestata INT NOT NULL,
  CodTipoEntitaAnag SMALLINT NOT NULL DEFAULT 2,
  IDEntitaAnag INT NOT NULL,
  PrezzoVendIvato DECIMAL(18,4) NOT NULL DEFAULT 0,
  FLVariato BIT NOT NULL DEFAULT 1
)
GO
-- an offer applies to the stores of its price cluster
CREATE VIEW viewOffertaTestata_PuntiVendita AS
SELECT OffertaTestata.IDOffertaTestata, PuntoVendita.IDPV
FROM OffertaTestata INNER JOIN PuntoVendita ON PuntoVendita.IDClusterPrezzi = OffertaTestata.IDClusterPrezzi
GO
-- article lines of an offer, groups expanded to their articles
CREATE VIEW viewOffertaDettaglio_Articoli AS
SELECT OffertaDettaglio.IDOffertaDettaglio, OffertaDettaglio.IDOffertaTestata, Articolo.IDArt
FROM OffertaDettaglio INNER JOIN Articolo ON Articolo.IDArt = OffertaDettaglio.IDEntitaAnag
WHERE OffertaDettaglio.CodTipoEntitaAnag = 2
UNION ALL
SELECT OffertaDettaglio.IDOffertaDettaglio, OffertaDettaglio.IDOffertaTestata, Articolo.IDArt
FROM OffertaDettaglio INNER JOIN Articolo ON Articolo.IDGruppoArt = OffertaDettaglio.IDEntitaAnag
WHERE OffertaDettaglio.CodTipoEntitaAnag = 3
GO
CREATE TABLE Coupon (
  IDCoupon INT IDENTITY PRIMARY KEY,
  CodStato SMALLINT NOT NULL DEFAULT 0
)
GO
CREATE TABLE Coupon_Articoli (
  IDCoupon INT NOT NULL,
  IDArt INT NOT NULL,
  PRIMARY KEY (IDCoupon, IDArt)
)
GO
CREATE VIEW viewCoupon_Articoli AS
SELECT IDCoupon, IDArt FROM Coupon_Articoli
GO

-- ---------------------------------------------------------------- documents (purchase, goods transfer, production)
CREATE TABLE DocAcqTestata (
  IDDocAcqTestata BIGINT IDENTITY PRIMARY KEY,
  CodTipoDocAcq SMALLINT NOT NULL DEFAULT 0,
  IDPV INT NOT NULL DEFAULT -1,
  IDFornitore INT NOT NULL DEFAULT -1,
  Data DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
  Numero NVARCHAR(20) NOT NULL DEFAULT ''
)
GO
CREATE TABLE DocAcqRighe (
  IDDocAcqRiga BIGINT IDENTITY PRIMARY KEY,
  IDDocAcqTestata BIGINT NOT NULL,
  IDArt INT NOT NULL,
  CodArtForn NVARCHAR(50) NOT NULL DEFAULT '',
  PrezzoAcq DECIMAL(18,4) NOT NULL DEFAULT 0
)
GO
CREATE TABLE DocTrasfMerciTestata (
  IDDocTrasfMerciTestata BIGINT IDENTITY PRIMARY KEY,
  IDPV INT NOT NULL DEFAULT -1,
  IDPV2 INT NOT NULL DEFAULT -1,
  Data DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
  Numero NVARCHAR(20) NOT NULL DEFAULT ''
)
GO
CREATE TABLE DocTrasfMerciRighe (
  IDDocTrasfMerciRiga BIGINT IDENTITY PRIMARY KEY,
  IDDocTrasfMerciTestata BIGINT NOT NULL,
  IDArt INT NOT NULL,
  IDLotto BIGINT NULL,
  Lotto NVARCHAR(50) NOT NULL DEFAULT ''
)
GO
CREATE VIEW viewDocTrasfMerciRighe AS
SELECT IDDocTrasfMerciTestata, IDArt, IDLotto, Lotto FROM DocTrasfMerciRighe
GO
CREATE TABLE DocProdTestata (
  IDDocProdTestata BIGINT IDENTITY PRIMARY KEY,
  IDPV INT NOT NULL DEFAULT -1,
  IDRepartoProd INT NOT NULL DEFAULT -1,
  IDMagazzinoProd INT NOT NULL DEFAULT -1,
  IDOperatoreProd INT NOT NULL DEFAULT -1,
  Data DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00.000',
  Numero NVARCHAR(20) NOT NULL DEFAULT ''
)
GO
