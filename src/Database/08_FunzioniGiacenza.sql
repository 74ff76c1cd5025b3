-- Stock of an article in a store on a date, from the movements (Articolo_PuntoVendita_Movimenti, 40_PuntoVendita.sql).
-- Used by ArtPuntoVenditaMovimenti, viewArticolo and viewArticolo_PuntoVendita: created before them.
-- Movement types as ArtPuntoVenditaMovimenti.ItemList classifies them: 2 comes in; 1, 5, 7, 8, 11 go out;
-- 4 and 6 come in or go out by the sign of the quantity; any other type does not move the stock.
-- The whole day of @Data counts (the caller sends the day only).

CREATE FUNCTION ufnComputeQtaGiacenzaArticolo(@IDPV INT, @IDArt INT, @Data DATETIME) RETURNS DECIMAL(18,4) AS
RETURN (SELECT IFNULL(SUM(CASE WHEN gm.CodTipo IN (2, 4, 6) THEN gm.Quantita
                               WHEN gm.CodTipo IN (1, 5, 7, 8, 11) THEN -ABS(gm.Quantita)
                               ELSE 0 END), 0)
        FROM Articolo_PuntoVendita_Movimenti gm
        WHERE gm.IDPV = @IDPV AND gm.IDArt = @IDArt AND gm.Data < date(@Data, '+1 day'))
GO

CREATE FUNCTION ufnComputeQtaMisuraGiacenzaArticolo(@IDPV INT, @IDArt INT, @Data DATETIME) RETURNS DECIMAL(18,4) AS
RETURN (SELECT IFNULL(SUM(CASE WHEN gmm.CodTipo IN (2, 4, 6) THEN gmm.QtaMisura
                               WHEN gmm.CodTipo IN (1, 5, 7, 8, 11) THEN -ABS(gmm.QtaMisura)
                               ELSE 0 END), 0)
        FROM Articolo_PuntoVendita_Movimenti gmm
        WHERE gmm.IDPV = @IDPV AND gmm.IDArt = @IDArt AND gmm.Data < date(@Data, '+1 day'))
GO
