-- 10_Articoli.sql: the article master (Articoli.vb).
-- Table Articolo, views viewArticolo, viewElencoArticoli, viewArticolo_VariazioniOfferte,
-- procedures uspInsArt, uspUpdArt, uspDelArt, uspResetCodStatoArticolo, uspSetArticleStatus, uspGetIDArtByAllCode,
-- uspGetListaArticoliLight, function ufnGetIDUltimoAbbinamentoArticoloCombDistintaBase.
-- Enum values sent as "D" strings reach the procedures as text: compare them after CAST(... AS INTEGER).

--#TYPE FLInOfferta BIT
--#TYPE HasDiBa BIT
--#TYPE FLTabacchi BIT
--#TYPE UltimoCodiceCassa NVARCHAR(50)
--#TYPE DataUltimaVenditaCasse DATETIME
--#TYPE QtaGiacenza DECIMAL(18,4)
--#TYPE QtaMisuraGiacenza DECIMAL(18,4)
--#TYPE CodRepartoCassa NVARCHAR(20)
--#TYPE DescrRepartoCassa NVARCHAR(100)
--#TYPE CodCategoria NVARCHAR(20)
--#TYPE DescrCategoria NVARCHAR(100)
--#TYPE CodClasse NVARCHAR(20)
--#TYPE DescrClasse NVARCHAR(100)
--#TYPE CodSottoClasse NVARCHAR(20)
--#TYPE DescrSottoClasse NVARCHAR(100)
--#TYPE CodUnitaMisuraConf NVARCHAR(20)
--#TYPE UnitaMisuraConf NVARCHAR(10)
--#TYPE CodUnitaMisuraAcq NVARCHAR(20)
--#TYPE DescrStato NVARCHAR(100)

CREATE TABLE Articolo (
  IDArt INT IDENTITY PRIMARY KEY,
  Codice NVARCHAR(50) DEFAULT '',
  CodStato SMALLINT NOT NULL DEFAULT 1,
  Descrizione NVARCHAR(100) DEFAULT '',
  DescrBreve NVARCHAR(50) DEFAULT '',
  CodTipoVendArt SMALLINT NOT NULL DEFAULT 1,
  FLArtMovMisuraCorpo BIT NOT NULL DEFAULT 0,
  IDGruppoArt INT NOT NULL DEFAULT -1,
  IDCategoria INT NOT NULL DEFAULT -1,
  IDClasse INT NOT NULL DEFAULT -1,
  IDSottoClasse INT NOT NULL DEFAULT -1,
  IDAliquotaIVA INT NOT NULL DEFAULT -1,
  IDUnitaMisuraConf INT NOT NULL DEFAULT -1,
  IDUnitaMisuraAcq INT NOT NULL DEFAULT -1,
  FLEvidenziaDocAcq BIT NOT NULL DEFAULT 0,
  PezziImballo INT NOT NULL DEFAULT 1,
  IDRepartoCassa INT NOT NULL DEFAULT -1,
  IDRepProd INT NOT NULL DEFAULT -1,
  IDProduttore INT NOT NULL DEFAULT -1,
  CodPosizionamento INT NOT NULL DEFAULT 0,
  CodStagionalita INT NOT NULL DEFAULT 0,
  IDProvenienza INT NOT NULL DEFAULT -1,
  IDComposizione INT NOT NULL DEFAULT -1,
  Nota NVARCHAR(MAX) DEFAULT '',
  QtaConf DECIMAL(18,4) NOT NULL DEFAULT 1,
  PathImmagine NVARCHAR(260) DEFAULT '',
  FLImgToEComm BIT NOT NULL DEFAULT 0,
  DescrEtichettaRiga1 NVARCHAR(50) DEFAULT '',
  DescrEtichettaRiga2 NVARCHAR(50) DEFAULT '',
  IDLayoutEtichettaStandard INT NOT NULL DEFAULT -1,
  IDLayoutEtichettaOfferta INT NOT NULL DEFAULT -1,
  IDLayoutEtichettaProdotto INT NOT NULL DEFAULT -1,
  NumEtichetteStandard TINYINT NOT NULL DEFAULT 1,
  NumEtichetteOfferta TINYINT NOT NULL DEFAULT 0,
  OrdEtichetteFlussoTerm INT NOT NULL DEFAULT 0,
  IDLayoutEtichettaStampare INT NOT NULL DEFAULT -1,
  NumEtichetteStampare TINYINT NOT NULL DEFAULT 0,
  IDLayoutEtichettaProdottoStampare INT NOT NULL DEFAULT -1,
  NumEtichetteProdottoStampare INT NOT NULL DEFAULT 0,
  OpzioniVendita_CodImpostaPrezzo INT NOT NULL DEFAULT 3,
  OpzioniVendita_CodImpostaQuantita INT NOT NULL DEFAULT 3,
  OpzioniVendita_ResoConsentito BIT NOT NULL DEFAULT 1,
  OpzioniVendita_ScontiSubtotale BIT NOT NULL DEFAULT 1,
  OpzioniVendita_Scontabile BIT NOT NULL DEFAULT 1,
  OpzioniVendita_ObbligoCodiceAccessorio BIT NOT NULL DEFAULT 0,
  OpzioniVendita_FinalizzaScontrino BIT NOT NULL DEFAULT 0,
  OpzioniVendita_EseguiScript BIT NOT NULL DEFAULT 1,
  EComm_FLAttivo BIT NOT NULL DEFAULT 0,
  EComm_QtaSaleWarning DECIMAL(18,4) NOT NULL DEFAULT 0,
  EComm_QtaSaleRemove DECIMAL(18,4) NOT NULL DEFAULT 0,
  EComm_Descrizione NVARCHAR(100) DEFAULT '',
  EComm_DescrEstesa NVARCHAR(MAX) DEFAULT '',
  QRCode NVARCHAR(500) DEFAULT '',
  FLAbilitaGestLotti BIT NOT NULL DEFAULT 0,
  FLAutoGenLotto BIT NOT NULL DEFAULT 0,
  CodTipoLotto SMALLINT NOT NULL DEFAULT 0,
  PrefissoLotti NVARCHAR(20) DEFAULT '',
  IngredientiRiga1 NVARCHAR(100) DEFAULT '',
  IngredientiRiga2 NVARCHAR(100) DEFAULT '',
  IngredientiRiga3 NVARCHAR(100) DEFAULT '',
  IngredientiRiga4 NVARCHAR(100) DEFAULT '',
  IngredientiRiga5 NVARCHAR(100) DEFAULT '',
  IngredientiRiga6 NVARCHAR(100) DEFAULT '',
  IngredientiRiga7 NVARCHAR(100) DEFAULT '',
  IngredientiRiga8 NVARCHAR(100) DEFAULT '',
  IngredientiRiga9 NVARCHAR(100) DEFAULT '',
  IngredientiRiga10 NVARCHAR(100) DEFAULT '',
  AllergeniRiga1 NVARCHAR(100) DEFAULT '',
  AllergeniRiga2 NVARCHAR(100) DEFAULT '',
  AllergeniRiga3 NVARCHAR(100) DEFAULT '',
  AllergeniRiga4 NVARCHAR(100) DEFAULT '',
  AllergeniRiga5 NVARCHAR(100) DEFAULT '',
  GGScadenzaLotto SMALLINT NOT NULL DEFAULT 0,
  GGScadenzaLottoATM SMALLINT NOT NULL DEFAULT 0,
  IDLayoutEtichettaLotto INT NOT NULL DEFAULT -1,
  HoReCaCodTipoArt SMALLINT NOT NULL DEFAULT 0,
  HoReCaCodTipoVariante SMALLINT NOT NULL DEFAULT 0,
  HoReCaVarianteIncremento DECIMAL(18,4) NOT NULL DEFAULT 0,
  HoReCaVarianteDecremento DECIMAL(18,4) NOT NULL DEFAULT 0,
  HoReCaHoReCaPreferiti BIT NOT NULL DEFAULT 0,
  TabacchiCodArt NVARCHAR(20) DEFAULT '',
  TabacchiCodArtForn NVARCHAR(20) DEFAULT '',
  TabacchiRadiato BIT NOT NULL DEFAULT 0,
  TabacchiInfoConf NVARCHAR(100) DEFAULT '',
  TabacchiRiordino DECIMAL(18,4) NOT NULL DEFAULT 0,
  TabacchiPesoUnita DECIMAL(18,4) NOT NULL DEFAULT 0,
  TabacchiPezziUnita DECIMAL(18,4) NOT NULL DEFAULT 0,
  TabacchiPrezzoKG DECIMAL(18,4) NOT NULL DEFAULT 0,
  PortaleB2B_FLAttivo BIT NOT NULL DEFAULT 0,
  PortaleB2B_FLOrdVincoloGiac BIT NOT NULL DEFAULT 0,
  FLAbilitaDateScadenza BIT NOT NULL DEFAULT 0,
  HoReCaCodiceVariante SMALLINT NOT NULL DEFAULT 0,
  FLArtGiacPV_Preferito BIT NOT NULL DEFAULT 0,
  CodCausaleEtichetteStampare NVARCHAR(20) NOT NULL DEFAULT '00000000000000000000',
  EtichetteCodTerm NVARCHAR(20) NOT NULL DEFAULT '',
  TimeStampCol ROWVERSION
)
GO
CREATE UNIQUE INDEX UX_Articolo_Codice ON Articolo (Codice)
GO

-- ---------------------------------------------------------------- views
-- viewArticolo: the article with its look-ups and computed columns (never NULL where GetItem converts).
--   FLInOfferta: the article (or its group) is in an offer whose period includes today.
--   HasDiBa: the article has a bill of materials.
--   UltimoCodiceCassa: its newest POS code of type EAN (1), PLU negozio (3), altro (4), EAN cartone (5), negozio out (6).
--   DataUltimaVenditaCasse: the last POS sale of any of its codes, 1900-01-01 if none.
--   QtaGiacenza / QtaMisuraGiacenza: the stock of all stores from the movements, by the rule of
--     ufnComputeQtaGiacenzaArticolo (2 in; 1, 5, 7, 8, 11 out; 4 and 6 by their sign).
CREATE VIEW viewArticolo AS
SELECT Articolo.*,
  IFNULL(RepartoCassa.Codice, '') AS CodRepartoCassa, IFNULL(RepartoCassa.Descrizione, '') AS DescrRepartoCassa,
  IFNULL(Categoria.Codice, '') AS CodCategoria, IFNULL(Categoria.Descrizione, '') AS DescrCategoria,
  IFNULL(Classe.Codice, '') AS CodClasse, IFNULL(Classe.Descrizione, '') AS DescrClasse,
  IFNULL(SottoClasse.Codice, '') AS CodSottoClasse, IFNULL(SottoClasse.Descrizione, '') AS DescrSottoClasse,
  IFNULL(UMConf.Codice, '') AS CodUnitaMisuraConf, IFNULL(UMConf.Sigla, '') AS UnitaMisuraConf,
  IFNULL(UMAcq.Codice, '') AS CodUnitaMisuraAcq,
  IFNULL(AliquotaIVA.Aliquota, 0) AS AliquotaIVA,
  IFNULL(Articolo_Stati.Descrizione, '') AS DescrStato,
  EXISTS (SELECT 1 FROM viewOffertaDettaglio_Articoli voa INNER JOIN OffertaTestata vot ON vot.IDOffertaTestata = voa.IDOffertaTestata
          WHERE voa.IDArt = Articolo.IDArt
            AND date('now', 'localtime') BETWEEN date(vot.DataInizio) AND date(vot.DataFine)) AS FLInOfferta,
  EXISTS (SELECT 1 FROM Articolo_DistintaBase vdb WHERE vdb.IDArt = Articolo.IDArt) AS HasDiBa,
  IFNULL((SELECT vcc.Codice FROM Articolo_CodiciCassa vcc WHERE vcc.IDArt = Articolo.IDArt AND vcc.CodTipo IN (1, 3, 4, 5, 6)
          ORDER BY vcc.DataInserimento DESC, vcc.IDArtCodCassa DESC LIMIT 1), '') AS UltimoCodiceCassa,
  IFNULL((SELECT MAX(vcv.DataUltimaVendita) FROM Articolo_CodiciCassa vcv WHERE vcv.IDArt = Articolo.IDArt),
         '1900-01-01 00:00:00.000') AS DataUltimaVenditaCasse,
  (IFNULL(Articolo.TabacchiCodArt, '') <> '') AS FLTabacchi,
  IFNULL((SELECT SUM(CASE WHEN vgq.CodTipo IN (2, 4, 6) THEN vgq.Quantita
                          WHEN vgq.CodTipo IN (1, 5, 7, 8, 11) THEN -ABS(vgq.Quantita) ELSE 0 END)
          FROM Articolo_PuntoVendita_Movimenti vgq WHERE vgq.IDArt = Articolo.IDArt), 0) AS QtaGiacenza,
  IFNULL((SELECT SUM(CASE WHEN vgm.CodTipo IN (2, 4, 6) THEN vgm.QtaMisura
                          WHEN vgm.CodTipo IN (1, 5, 7, 8, 11) THEN -ABS(vgm.QtaMisura) ELSE 0 END)
          FROM Articolo_PuntoVendita_Movimenti vgm WHERE vgm.IDArt = Articolo.IDArt), 0) AS QtaMisuraGiacenza
FROM Articolo
LEFT JOIN RepartoCassa ON RepartoCassa.IDRepartoCassa = Articolo.IDRepartoCassa
LEFT JOIN Categoria ON Categoria.IDCategoria = Articolo.IDCategoria
LEFT JOIN Classe ON Classe.IDClasse = Articolo.IDClasse
LEFT JOIN SottoClasse ON SottoClasse.IDSottoClasse = Articolo.IDSottoClasse
LEFT JOIN UnitaMisura UMConf ON UMConf.IDUnitaMisura = Articolo.IDUnitaMisuraConf
LEFT JOIN UnitaMisura UMAcq ON UMAcq.IDUnitaMisura = Articolo.IDUnitaMisuraAcq
LEFT JOIN AliquotaIVA ON AliquotaIVA.IDAliquotaIVA = Articolo.IDAliquotaIVA
LEFT JOIN Articolo_Stati ON Articolo_Stati.Codice = Articolo.CodStato
GO

-- viewElencoArticoli: the selection list (Articoli.SelectionItemList)
CREATE VIEW viewElencoArticoli AS
SELECT IDArt, Codice, Descrizione, DescrBreve, CodStato, DescrStato, IDGruppoArt,
  IDRepartoCassa, CodRepartoCassa, DescrRepartoCassa, IDCategoria, CodCategoria, DescrCategoria,
  IDClasse, CodClasse, DescrClasse, IDSottoClasse, CodSottoClasse, DescrSottoClasse,
  IDUnitaMisuraConf, UnitaMisuraConf, IDAliquotaIVA, AliquotaIVA, HoReCaCodTipoArt, TabacchiCodArt, UltimoCodiceCassa
FROM viewArticolo
GO

-- viewArticolo_VariazioniOfferte: the articles of the offer lines changed and not yet sent to the POS
CREATE VIEW viewArticolo_VariazioniOfferte AS
SELECT voa.IDOffertaDettaglio, voa.IDOffertaTestata, Articolo.IDArt, Articolo.Codice, Articolo.Descrizione,
  OffertaDettaglio.PrezzoVendIvato, OffertaTestata.DataInizio, OffertaTestata.DataFine
FROM viewOffertaDettaglio_Articoli voa
INNER JOIN OffertaDettaglio ON OffertaDettaglio.IDOffertaDettaglio = voa.IDOffertaDettaglio
INNER JOIN OffertaTestata ON OffertaTestata.IDOffertaTestata = voa.IDOffertaTestata
INNER JOIN Articolo ON Articolo.IDArt = voa.IDArt
WHERE OffertaDettaglio.FLVariato = 1
GO

-- ---------------------------------------------------------------- function
-- the component (IDEntitaAnag) of the last pairing of a composed (combination) article at a store, -1 if none
CREATE FUNCTION ufnGetIDUltimoAbbinamentoArticoloCombDistintaBase(@IDPV INT, @IDArt INT) RETURNS INT AS
RETURN (IFNULL((SELECT fab.IDEntitaAnag FROM Articolo_PuntoVendita_HoReCaArtComposto fab
                WHERE fab.IDPV = @IDPV AND fab.IDArt = @IDArt
                ORDER BY fab.CodSottoMenu DESC, fab.NumRiga DESC LIMIT 1), -1))
GO

-- ---------------------------------------------------------------- procedures
-- HoReCaCodiceVariante: a variant (HoReCaCodTipoVariante <> 0) gets the next variant number, others 0.
CREATE PROCEDURE uspInsArt
  @Codice NVARCHAR(50),
  @CodStato SMALLINT,
  @Descrizione NVARCHAR(100),
  @DescrBreve NVARCHAR(50),
  @CodTipoVendArt SMALLINT,
  @FLArtMovMisuraCorpo BIT,
  @IDGruppoArt INT,
  @IDCategoria INT,
  @IDClasse INT,
  @IDSottoClasse INT,
  @IDAliquotaIVA INT,
  @IDUnitaMisuraConf INT,
  @IDUnitaMisuraAcq INT,
  @FLEvidenziaDocAcq BIT,
  @PezziImballo INT,
  @IDRepartoCassa INT,
  @IDRepProd INT,
  @IDProduttore INT,
  @CodPosizionamento INT,
  @CodStagionalita INT,
  @IDProvenienza INT,
  @IDComposizione INT,
  @Nota NVARCHAR(MAX),
  @QtaConf DECIMAL(18,4),
  @PathImmagine NVARCHAR(260),
  @FLImgToEComm BIT,
  @DescrEtichettaRiga1 NVARCHAR(50),
  @DescrEtichettaRiga2 NVARCHAR(50),
  @IDLayoutEtichettaStandard INT,
  @IDLayoutEtichettaOfferta INT,
  @IDLayoutEtichettaProdotto INT,
  @NumEtichetteStandard TINYINT,
  @NumEtichetteOfferta TINYINT,
  @OrdEtichetteFlussoTerm INT,
  @IDLayoutEtichettaStampare INT,
  @NumEtichetteStampare TINYINT,
  @IDLayoutEtichettaProdottoStampare INT,
  @NumEtichetteProdottoStampare INT,
  @OpzioniVendita_CodImpostaPrezzo INT,
  @OpzioniVendita_CodImpostaQuantita INT,
  @OpzioniVendita_ResoConsentito BIT,
  @OpzioniVendita_ScontiSubtotale BIT,
  @OpzioniVendita_Scontabile BIT,
  @OpzioniVendita_ObbligoCodiceAccessorio BIT,
  @OpzioniVendita_FinalizzaScontrino BIT,
  @OpzioniVendita_EseguiScript BIT,
  @EComm_FLAttivo BIT,
  @EComm_QtaSaleWarning DECIMAL(18,4),
  @EComm_QtaSaleRemove DECIMAL(18,4),
  @EComm_Descrizione NVARCHAR(100),
  @EComm_DescrEstesa NVARCHAR(MAX),
  @QRCode NVARCHAR(500),
  @FLAbilitaGestLotti BIT,
  @FLAutoGenLotto BIT,
  @CodTipoLotto SMALLINT,
  @PrefissoLotti NVARCHAR(20),
  @IngredientiRiga1 NVARCHAR(100),
  @IngredientiRiga2 NVARCHAR(100),
  @IngredientiRiga3 NVARCHAR(100),
  @IngredientiRiga4 NVARCHAR(100),
  @IngredientiRiga5 NVARCHAR(100),
  @IngredientiRiga6 NVARCHAR(100),
  @IngredientiRiga7 NVARCHAR(100),
  @IngredientiRiga8 NVARCHAR(100),
  @IngredientiRiga9 NVARCHAR(100),
  @IngredientiRiga10 NVARCHAR(100),
  @AllergeniRiga1 NVARCHAR(100),
  @AllergeniRiga2 NVARCHAR(100),
  @AllergeniRiga3 NVARCHAR(100),
  @AllergeniRiga4 NVARCHAR(100),
  @AllergeniRiga5 NVARCHAR(100),
  @GGScadenzaLotto SMALLINT,
  @GGScadenzaLottoATM SMALLINT,
  @IDLayoutEtichettaLotto INT,
  @HoReCaCodTipoArt SMALLINT,
  @HoReCaCodTipoVariante SMALLINT,
  @HoReCaVarianteIncremento DECIMAL(18,4),
  @HoReCaVarianteDecremento DECIMAL(18,4),
  @HoReCaHoReCaPreferiti BIT,
  @TabacchiCodArt NVARCHAR(20),
  @TabacchiCodArtForn NVARCHAR(20),
  @TabacchiRadiato BIT,
  @TabacchiInfoConf NVARCHAR(100),
  @TabacchiRiordino DECIMAL(18,4),
  @TabacchiPesoUnita DECIMAL(18,4),
  @TabacchiPezziUnita DECIMAL(18,4),
  @TabacchiPrezzoKG DECIMAL(18,4),
  @PortaleB2B_FLAttivo BIT,
  @PortaleB2B_FLOrdVincoloGiac BIT,
  @FLAbilitaDateScadenza BIT,
  @TimeStampCol ROWVERSION OUTPUT, @IDArt INT OUTPUT
AS
INSERT INTO Articolo (Codice, CodStato, Descrizione, DescrBreve, CodTipoVendArt, FLArtMovMisuraCorpo, IDGruppoArt, IDCategoria, IDClasse, IDSottoClasse, IDAliquotaIVA, IDUnitaMisuraConf, IDUnitaMisuraAcq, FLEvidenziaDocAcq, PezziImballo, IDRepartoCassa, IDRepProd, IDProduttore, CodPosizionamento, CodStagionalita, IDProvenienza, IDComposizione, Nota, QtaConf, PathImmagine, FLImgToEComm, DescrEtichettaRiga1, DescrEtichettaRiga2, IDLayoutEtichettaStandard, IDLayoutEtichettaOfferta, IDLayoutEtichettaProdotto, NumEtichetteStandard, NumEtichetteOfferta, OrdEtichetteFlussoTerm, IDLayoutEtichettaStampare, NumEtichetteStampare, IDLayoutEtichettaProdottoStampare, NumEtichetteProdottoStampare, OpzioniVendita_CodImpostaPrezzo, OpzioniVendita_CodImpostaQuantita, OpzioniVendita_ResoConsentito, OpzioniVendita_ScontiSubtotale, OpzioniVendita_Scontabile, OpzioniVendita_ObbligoCodiceAccessorio, OpzioniVendita_FinalizzaScontrino, OpzioniVendita_EseguiScript, EComm_FLAttivo, EComm_QtaSaleWarning, EComm_QtaSaleRemove, EComm_Descrizione, EComm_DescrEstesa, QRCode, FLAbilitaGestLotti, FLAutoGenLotto, CodTipoLotto, PrefissoLotti, IngredientiRiga1, IngredientiRiga2, IngredientiRiga3, IngredientiRiga4, IngredientiRiga5, IngredientiRiga6, IngredientiRiga7, IngredientiRiga8, IngredientiRiga9, IngredientiRiga10, AllergeniRiga1, AllergeniRiga2, AllergeniRiga3, AllergeniRiga4, AllergeniRiga5, GGScadenzaLotto, GGScadenzaLottoATM, IDLayoutEtichettaLotto, HoReCaCodTipoArt, HoReCaCodTipoVariante, HoReCaVarianteIncremento, HoReCaVarianteDecremento, HoReCaHoReCaPreferiti, TabacchiCodArt, TabacchiCodArtForn, TabacchiRadiato, TabacchiInfoConf, TabacchiRiordino, TabacchiPesoUnita, TabacchiPezziUnita, TabacchiPrezzoKG, PortaleB2B_FLAttivo, PortaleB2B_FLOrdVincoloGiac, FLAbilitaDateScadenza, HoReCaCodiceVariante)
VALUES (@Codice, @CodStato, @Descrizione, @DescrBreve, @CodTipoVendArt, @FLArtMovMisuraCorpo, @IDGruppoArt, @IDCategoria, @IDClasse, @IDSottoClasse, @IDAliquotaIVA, @IDUnitaMisuraConf, @IDUnitaMisuraAcq, @FLEvidenziaDocAcq, @PezziImballo, @IDRepartoCassa, @IDRepProd, @IDProduttore, @CodPosizionamento, @CodStagionalita, @IDProvenienza, @IDComposizione, @Nota, @QtaConf, @PathImmagine, @FLImgToEComm, @DescrEtichettaRiga1, @DescrEtichettaRiga2, @IDLayoutEtichettaStandard, @IDLayoutEtichettaOfferta, @IDLayoutEtichettaProdotto, @NumEtichetteStandard, @NumEtichetteOfferta, @OrdEtichetteFlussoTerm, @IDLayoutEtichettaStampare, @NumEtichetteStampare, @IDLayoutEtichettaProdottoStampare, @NumEtichetteProdottoStampare, @OpzioniVendita_CodImpostaPrezzo, @OpzioniVendita_CodImpostaQuantita, @OpzioniVendita_ResoConsentito, @OpzioniVendita_ScontiSubtotale, @OpzioniVendita_Scontabile, @OpzioniVendita_ObbligoCodiceAccessorio, @OpzioniVendita_FinalizzaScontrino, @OpzioniVendita_EseguiScript, @EComm_FLAttivo, @EComm_QtaSaleWarning, @EComm_QtaSaleRemove, @EComm_Descrizione, @EComm_DescrEstesa, @QRCode, @FLAbilitaGestLotti, @FLAutoGenLotto, @CodTipoLotto, @PrefissoLotti, @IngredientiRiga1, @IngredientiRiga2, @IngredientiRiga3, @IngredientiRiga4, @IngredientiRiga5, @IngredientiRiga6, @IngredientiRiga7, @IngredientiRiga8, @IngredientiRiga9, @IngredientiRiga10, @AllergeniRiga1, @AllergeniRiga2, @AllergeniRiga3, @AllergeniRiga4, @AllergeniRiga5, @GGScadenzaLotto, @GGScadenzaLottoATM, @IDLayoutEtichettaLotto, @HoReCaCodTipoArt, @HoReCaCodTipoVariante, @HoReCaVarianteIncremento, @HoReCaVarianteDecremento, @HoReCaHoReCaPreferiti, @TabacchiCodArt, @TabacchiCodArtForn, @TabacchiRadiato, @TabacchiInfoConf, @TabacchiRiordino, @TabacchiPesoUnita, @TabacchiPezziUnita, @TabacchiPrezzoKG, @PortaleB2B_FLAttivo, @PortaleB2B_FLOrdVincoloGiac, @FLAbilitaDateScadenza,
  CASE WHEN CAST(@HoReCaCodTipoVariante AS INTEGER) <> 0 THEN (SELECT IFNULL(MAX(av.HoReCaCodiceVariante), 0) + 1 FROM Articolo av) ELSE 0 END);
SET @IDArt = last_insert_rowid();
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo WHERE IDArt = @IDArt);
GO

CREATE PROCEDURE uspUpdArt
  @IDArt INT,
  @Codice NVARCHAR(50),
  @CodStato SMALLINT,
  @Descrizione NVARCHAR(100),
  @DescrBreve NVARCHAR(50),
  @CodTipoVendArt SMALLINT,
  @FLArtMovMisuraCorpo BIT,
  @IDGruppoArt INT,
  @IDCategoria INT,
  @IDClasse INT,
  @IDSottoClasse INT,
  @IDAliquotaIVA INT,
  @IDUnitaMisuraConf INT,
  @IDUnitaMisuraAcq INT,
  @FLEvidenziaDocAcq BIT,
  @PezziImballo INT,
  @IDRepartoCassa INT,
  @IDRepProd INT,
  @IDProduttore INT,
  @CodPosizionamento INT,
  @CodStagionalita INT,
  @IDProvenienza INT,
  @IDComposizione INT,
  @Nota NVARCHAR(MAX),
  @QtaConf DECIMAL(18,4),
  @PathImmagine NVARCHAR(260),
  @FLImgToEComm BIT,
  @DescrEtichettaRiga1 NVARCHAR(50),
  @DescrEtichettaRiga2 NVARCHAR(50),
  @IDLayoutEtichettaStandard INT,
  @IDLayoutEtichettaOfferta INT,
  @IDLayoutEtichettaProdotto INT,
  @NumEtichetteStandard TINYINT,
  @NumEtichetteOfferta TINYINT,
  @OrdEtichetteFlussoTerm INT,
  @IDLayoutEtichettaStampare INT,
  @NumEtichetteStampare TINYINT,
  @IDLayoutEtichettaProdottoStampare INT,
  @NumEtichetteProdottoStampare INT,
  @OpzioniVendita_CodImpostaPrezzo INT,
  @OpzioniVendita_CodImpostaQuantita INT,
  @OpzioniVendita_ResoConsentito BIT,
  @OpzioniVendita_ScontiSubtotale BIT,
  @OpzioniVendita_Scontabile BIT,
  @OpzioniVendita_ObbligoCodiceAccessorio BIT,
  @OpzioniVendita_FinalizzaScontrino BIT,
  @OpzioniVendita_EseguiScript BIT,
  @EComm_FLAttivo BIT,
  @EComm_QtaSaleWarning DECIMAL(18,4),
  @EComm_QtaSaleRemove DECIMAL(18,4),
  @EComm_Descrizione NVARCHAR(100),
  @EComm_DescrEstesa NVARCHAR(MAX),
  @QRCode NVARCHAR(500),
  @FLAbilitaGestLotti BIT,
  @FLAutoGenLotto BIT,
  @CodTipoLotto SMALLINT,
  @PrefissoLotti NVARCHAR(20),
  @IngredientiRiga1 NVARCHAR(100),
  @IngredientiRiga2 NVARCHAR(100),
  @IngredientiRiga3 NVARCHAR(100),
  @IngredientiRiga4 NVARCHAR(100),
  @IngredientiRiga5 NVARCHAR(100),
  @IngredientiRiga6 NVARCHAR(100),
  @IngredientiRiga7 NVARCHAR(100),
  @IngredientiRiga8 NVARCHAR(100),
  @IngredientiRiga9 NVARCHAR(100),
  @IngredientiRiga10 NVARCHAR(100),
  @AllergeniRiga1 NVARCHAR(100),
  @AllergeniRiga2 NVARCHAR(100),
  @AllergeniRiga3 NVARCHAR(100),
  @AllergeniRiga4 NVARCHAR(100),
  @AllergeniRiga5 NVARCHAR(100),
  @GGScadenzaLotto SMALLINT,
  @GGScadenzaLottoATM SMALLINT,
  @IDLayoutEtichettaLotto INT,
  @HoReCaCodTipoArt SMALLINT,
  @HoReCaCodTipoVariante SMALLINT,
  @HoReCaVarianteIncremento DECIMAL(18,4),
  @HoReCaVarianteDecremento DECIMAL(18,4),
  @HoReCaHoReCaPreferiti BIT,
  @TabacchiCodArt NVARCHAR(20),
  @TabacchiCodArtForn NVARCHAR(20),
  @TabacchiRadiato BIT,
  @TabacchiInfoConf NVARCHAR(100),
  @TabacchiRiordino DECIMAL(18,4),
  @TabacchiPesoUnita DECIMAL(18,4),
  @TabacchiPezziUnita DECIMAL(18,4),
  @TabacchiPrezzoKG DECIMAL(18,4),
  @PortaleB2B_FLAttivo BIT,
  @PortaleB2B_FLOrdVincoloGiac BIT,
  @FLAbilitaDateScadenza BIT,
  @OriginalTimeStampCol ROWVERSION, @TimeStampCol ROWVERSION OUTPUT
AS
IF NOT EXISTS (SELECT 1 FROM Articolo WHERE IDArt = @IDArt AND TimeStampCol = @OriginalTimeStampCol) RAISERROR('Articolo modificato o eliminato da un altro utente', 16, 1);
UPDATE Articolo SET
  Codice = @Codice,
  CodStato = @CodStato,
  Descrizione = @Descrizione,
  DescrBreve = @DescrBreve,
  CodTipoVendArt = @CodTipoVendArt,
  FLArtMovMisuraCorpo = @FLArtMovMisuraCorpo,
  IDGruppoArt = @IDGruppoArt,
  IDCategoria = @IDCategoria,
  IDClasse = @IDClasse,
  IDSottoClasse = @IDSottoClasse,
  IDAliquotaIVA = @IDAliquotaIVA,
  IDUnitaMisuraConf = @IDUnitaMisuraConf,
  IDUnitaMisuraAcq = @IDUnitaMisuraAcq,
  FLEvidenziaDocAcq = @FLEvidenziaDocAcq,
  PezziImballo = @PezziImballo,
  IDRepartoCassa = @IDRepartoCassa,
  IDRepProd = @IDRepProd,
  IDProduttore = @IDProduttore,
  CodPosizionamento = @CodPosizionamento,
  CodStagionalita = @CodStagionalita,
  IDProvenienza = @IDProvenienza,
  IDComposizione = @IDComposizione,
  Nota = @Nota,
  QtaConf = @QtaConf,
  PathImmagine = @PathImmagine,
  FLImgToEComm = @FLImgToEComm,
  DescrEtichettaRiga1 = @DescrEtichettaRiga1,
  DescrEtichettaRiga2 = @DescrEtichettaRiga2,
  IDLayoutEtichettaStandard = @IDLayoutEtichettaStandard,
  IDLayoutEtichettaOfferta = @IDLayoutEtichettaOfferta,
  IDLayoutEtichettaProdotto = @IDLayoutEtichettaProdotto,
  NumEtichetteStandard = @NumEtichetteStandard,
  NumEtichetteOfferta = @NumEtichetteOfferta,
  OrdEtichetteFlussoTerm = @OrdEtichetteFlussoTerm,
  IDLayoutEtichettaStampare = @IDLayoutEtichettaStampare,
  NumEtichetteStampare = @NumEtichetteStampare,
  IDLayoutEtichettaProdottoStampare = @IDLayoutEtichettaProdottoStampare,
  NumEtichetteProdottoStampare = @NumEtichetteProdottoStampare,
  OpzioniVendita_CodImpostaPrezzo = @OpzioniVendita_CodImpostaPrezzo,
  OpzioniVendita_CodImpostaQuantita = @OpzioniVendita_CodImpostaQuantita,
  OpzioniVendita_ResoConsentito = @OpzioniVendita_ResoConsentito,
  OpzioniVendita_ScontiSubtotale = @OpzioniVendita_ScontiSubtotale,
  OpzioniVendita_Scontabile = @OpzioniVendita_Scontabile,
  OpzioniVendita_ObbligoCodiceAccessorio = @OpzioniVendita_ObbligoCodiceAccessorio,
  OpzioniVendita_FinalizzaScontrino = @OpzioniVendita_FinalizzaScontrino,
  OpzioniVendita_EseguiScript = @OpzioniVendita_EseguiScript,
  EComm_FLAttivo = @EComm_FLAttivo,
  EComm_QtaSaleWarning = @EComm_QtaSaleWarning,
  EComm_QtaSaleRemove = @EComm_QtaSaleRemove,
  EComm_Descrizione = @EComm_Descrizione,
  EComm_DescrEstesa = @EComm_DescrEstesa,
  QRCode = @QRCode,
  FLAbilitaGestLotti = @FLAbilitaGestLotti,
  FLAutoGenLotto = @FLAutoGenLotto,
  CodTipoLotto = @CodTipoLotto,
  PrefissoLotti = @PrefissoLotti,
  IngredientiRiga1 = @IngredientiRiga1,
  IngredientiRiga2 = @IngredientiRiga2,
  IngredientiRiga3 = @IngredientiRiga3,
  IngredientiRiga4 = @IngredientiRiga4,
  IngredientiRiga5 = @IngredientiRiga5,
  IngredientiRiga6 = @IngredientiRiga6,
  IngredientiRiga7 = @IngredientiRiga7,
  IngredientiRiga8 = @IngredientiRiga8,
  IngredientiRiga9 = @IngredientiRiga9,
  IngredientiRiga10 = @IngredientiRiga10,
  AllergeniRiga1 = @AllergeniRiga1,
  AllergeniRiga2 = @AllergeniRiga2,
  AllergeniRiga3 = @AllergeniRiga3,
  AllergeniRiga4 = @AllergeniRiga4,
  AllergeniRiga5 = @AllergeniRiga5,
  GGScadenzaLotto = @GGScadenzaLotto,
  GGScadenzaLottoATM = @GGScadenzaLottoATM,
  IDLayoutEtichettaLotto = @IDLayoutEtichettaLotto,
  HoReCaCodTipoArt = @HoReCaCodTipoArt,
  HoReCaCodTipoVariante = @HoReCaCodTipoVariante,
  HoReCaVarianteIncremento = @HoReCaVarianteIncremento,
  HoReCaVarianteDecremento = @HoReCaVarianteDecremento,
  HoReCaHoReCaPreferiti = @HoReCaHoReCaPreferiti,
  TabacchiCodArt = @TabacchiCodArt,
  TabacchiCodArtForn = @TabacchiCodArtForn,
  TabacchiRadiato = @TabacchiRadiato,
  TabacchiInfoConf = @TabacchiInfoConf,
  TabacchiRiordino = @TabacchiRiordino,
  TabacchiPesoUnita = @TabacchiPesoUnita,
  TabacchiPezziUnita = @TabacchiPezziUnita,
  TabacchiPrezzoKG = @TabacchiPrezzoKG,
  PortaleB2B_FLAttivo = @PortaleB2B_FLAttivo,
  PortaleB2B_FLOrdVincoloGiac = @PortaleB2B_FLOrdVincoloGiac,
  FLAbilitaDateScadenza = @FLAbilitaDateScadenza,
  HoReCaCodiceVariante = CASE WHEN CAST(@HoReCaCodTipoVariante AS INTEGER) = 0 THEN 0
                              WHEN HoReCaCodiceVariante <> 0 THEN HoReCaCodiceVariante
                              ELSE (SELECT IFNULL(MAX(av.HoReCaCodiceVariante), 0) + 1 FROM Articolo av) END
WHERE IDArt = @IDArt;
SET @TimeStampCol = (SELECT TimeStampCol FROM Articolo WHERE IDArt = @IDArt);
GO

CREATE PROCEDURE uspDelArt
  @IDArt INT, @TimeStampCol ROWVERSION
AS
IF NOT EXISTS (SELECT 1 FROM Articolo WHERE IDArt = @IDArt AND TimeStampCol = @TimeStampCol) RAISERROR('Articolo modificato o eliminato da un altro utente', 16, 1);
DELETE FROM Articolo WHERE IDArt = @IDArt;
GO

-- the article's changes have been sent: back to state 0 (closed, nothing to send)
CREATE PROCEDURE uspResetCodStatoArticolo
  @IDArt INT
AS
UPDATE Articolo SET CodStato = 0 WHERE IDArt = @IDArt;
GO

-- @CheckCodStatoZero = 1: change the state only of an article in state 0 (closed)
CREATE PROCEDURE uspSetArticleStatus
  @IDArt INT, @CodStato SMALLINT, @CheckCodStatoZero INT = 0
AS
UPDATE Articolo SET CodStato = CAST(@CodStato AS INTEGER)
WHERE IDArt = @IDArt AND (CAST(@CheckCodStatoZero AS INTEGER) = 0 OR CodStato = 0);
GO

-- the articles any of whose codes (own code, POS codes, scale codes, supplier codes) matches @Codice (LIKE, % wildcards)
CREATE PROCEDURE uspGetIDArtByAllCode
  @Codice NVARCHAR(50)
AS
SELECT IDArt FROM Articolo WHERE Codice LIKE @Codice
UNION SELECT IDArt FROM Articolo_CodiciCassa WHERE Codice LIKE @Codice AND IDArt IS NOT NULL
UNION SELECT IDArt FROM Articolo_CodiciBilancia WHERE Codice LIKE @Codice
UNION SELECT IDArt FROM Fornitore_Articoli WHERE CodArtForn LIKE @Codice
ORDER BY IDArt;
GO

-- touch-POS list: '' = no filter; @Codice matches the article's code or one of its POS codes;
-- the price is the cluster's sale price number @CodPrezzoVend (1..5)
CREATE PROCEDURE uspGetListaArticoliLight
  @IDClusterPrezzi INT, @Descrizione NVARCHAR(100), @Codice NVARCHAR(50), @CodPrezzoVend SMALLINT = 1
AS
SELECT Articolo.IDArt, Articolo.Codice, Articolo.Descrizione, Articolo.DescrBreve, Articolo.IDRepartoCassa,
  IFNULL(CASE CAST(@CodPrezzoVend AS INTEGER)
           WHEN 2 THEN lpv.PrezzoVendIvato2 WHEN 3 THEN lpv.PrezzoVendIvato3
           WHEN 4 THEN lpv.PrezzoVendIvato4 WHEN 5 THEN lpv.PrezzoVendIvato5
           ELSE lpv.PrezzoVendIvato END, 0) AS PrezzoVendIvato
FROM Articolo
LEFT JOIN Articolo_PrezzoVendCluster lpv ON lpv.IDArt = Articolo.IDArt AND lpv.IDClusterPrezzi = @IDClusterPrezzi
WHERE (IFNULL(@Descrizione, '') = '' OR Articolo.Descrizione LIKE @Descrizione)
  AND (IFNULL(@Codice, '') = '' OR Articolo.Codice LIKE @Codice
       OR Articolo.IDArt IN (SELECT lcc.IDArt FROM Articolo_CodiciCassa lcc WHERE lcc.Codice LIKE @Codice))
ORDER BY Articolo.Descrizione, Articolo.Codice;
GO
