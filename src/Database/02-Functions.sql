-- ZenraVia.Articoli database, MariaDB dialect: functions, loaded after the tables.
DELIMITER //

-- Description of a code in a domain of Decodifica; '' when there is none.
CREATE FUNCTION ufnDecodifica(pDominio VARCHAR(40), pCodice INT) RETURNS VARCHAR(100)
READS SQL DATA
BEGIN
    RETURN COALESCE((SELECT d.Descrizione FROM Decodifica d WHERE d.Dominio = pDominio AND d.Codice = pCodice), '');
END//

-- State rules shared with the tills (CodStato): a new row must reach the tills, so 0 becomes 4 (Nuovo).
CREATE FUNCTION ufnCodStatoInserimento(pCodStato INT) RETURNS INT
DETERMINISTIC
BEGIN
    RETURN IF(pCodStato = 0, 4, pCodStato);
END//

-- An edited row that the tills already have (received and stored state 0) is sent again as 1 (Variato).
CREATE FUNCTION ufnCodStatoAggiornamento(pRicevuto INT, pAttuale INT) RETURNS INT
DETERMINISTIC
BEGIN
    RETURN IF(pRicevuto = 0 AND pAttuale = 0, 1, pRicevuto);
END//

-- The next number of a HoReCa variant article (HoReCaCodTipoArt 999).
CREATE FUNCTION ufnProssimoCodiceVariante() RETURNS SMALLINT
READS SQL DATA
BEGIN
    RETURN 1 + COALESCE((SELECT MAX(a.HoReCaCodiceVariante) FROM Articolo a WHERE a.HoReCaCodTipoArt = 999), 0);
END//

-- A flag typed BOOL, so that clients read computed flags as booleans.
CREATE FUNCTION ufnBool(pValore INT) RETURNS BOOL
DETERMINISTIC
BEGIN
    RETURN COALESCE(pValore, 0) <> 0;
END//

-- The newest bill-of-materials association of an article (bills of materials are not kept per store,
-- so IDPV is not used); 0 when it has none.
CREATE FUNCTION ufnGetIDUltimoAbbinamentoArticoloCombDistintaBase(IDPV INT, IDArt INT) RETURNS INT
READS SQL DATA
BEGIN
    RETURN COALESCE((SELECT MAX(d.IDArtDistintaBase) FROM Articolo_DistintaBase d WHERE d.IDArt = IDArt), 0);
END//

-- VAT-inclusive tier-1 price of an article in the default cluster; 0 when none.
CREATE FUNCTION ufnPrezzoVendIvatoDefault(pIDArt INT) RETURNS DECIMAL(18,4)
READS SQL DATA
BEGIN
    RETURN COALESCE((SELECT p.PrezzoVendIvato FROM Articolo_PrezzoVendCluster p
                     JOIN ClusterPrezzi c ON c.IDClusterPrezzi = p.IDClusterPrezzi AND c.FLDefault = 1
                     WHERE p.IDArt = pIDArt LIMIT 1), 0);
END//

-- The lowest-ID offer line in force today that covers an article; -1 when none.
CREATE FUNCTION ufnIDOffertaDettaglioAttiva(pIDArt INT) RETURNS INT
READS SQL DATA
BEGIN
    RETURN COALESCE((SELECT MIN(x.IDOffertaDettaglio) FROM viewOffertaDettaglio_ArticoliAttivi x WHERE x.IDArt = pIDArt), -1);
END//

-- The default label layout of a type (1 shelf, 2 offer, 3 product, 4 lot); -1 when none.
CREATE FUNCTION ufnLayoutEtichettaDefault(pCodTipo INT) RETURNS INT
READS SQL DATA
BEGIN
    RETURN COALESCE((SELECT MIN(l.IDLayoutEtichetta) FROM LayoutEtichetta l WHERE l.CodTipo = pCodTipo AND l.FLDefault = 1), -1);
END//

-- Descriptions of the label reasons set ('1') in a label-reason mask, joined with ', '.
CREATE FUNCTION ufnDescrCausaleEtichetta(pMaschera CHAR(20)) RETURNS VARCHAR(1000)
READS SQL DATA
BEGIN
    RETURN COALESCE((SELECT GROUP_CONCAT(d.Descrizione ORDER BY d.Codice SEPARATOR ', ') FROM Decodifica d
                     WHERE d.Dominio = 'CausaleEtichetta' AND SUBSTRING(pMaschera, d.Codice, 1) = '1'), '');
END//

-- The newest purchase-price history row of an article in a cluster as ten fields joined with '|':
-- PrezzoAcq, CostoAggVal, CostoAggPerc, ScontoVal, ScontoPerc, ScontoMerce, PrezzoAcqNetto, Ventilazioni,
-- IDFornitore, CodArtForn; '' when there is none.
CREATE FUNCTION ufnInfoPrezzoAcq(pIDClusterPrezzi INT, pIDArt INT) RETURNS VARCHAR(500)
READS SQL DATA
BEGIN
    RETURN COALESCE((SELECT CONCAT_WS('|', s.PrezzoAcq, s.CostoAggVal, s.CostoAggPerc, s.ScontoVal, s.ScontoPerc, s.ScontoMerce,
                                      s.PrezzoAcqNetto, s.Ventilazioni, s.IDFornitore, s.CodArtForn)
                     FROM Articolo_StoricoPrezziAcq s WHERE s.IDClusterPrezzi = pIDClusterPrezzi AND s.IDArt = pIDArt
                     ORDER BY s.Data DESC LIMIT 1), '');
END//

-- The last purchase price of an article recorded for a store up to a day; 0 when none.
CREATE FUNCTION ufnGetUltimoPrezzoAcq(IDPV INT, IDArt INT, Data DATE) RETURNS DECIMAL(18,4)
READS SQL DATA
BEGIN
    RETURN COALESCE((SELECT s.PrezzoAcqNetto FROM Articolo_StoricoPrezziAcq s
                     JOIN PuntoVendita pv ON pv.IDClusterPrezzi = s.IDClusterPrezzi AND pv.IDPV = IDPV
                     WHERE s.IDArt = IDArt AND s.Data < Data + INTERVAL 1 DAY
                     ORDER BY s.Data DESC LIMIT 1), 0);
END//

-- A list with its empty items dropped and the others trimmed, joined again with the same separator.
CREATE FUNCTION ufnPulisciLista(pLista VARCHAR(1000), pSeparatore CHAR(1)) RETURNS VARCHAR(1000)
DETERMINISTIC
BEGIN
    DECLARE vResto VARCHAR(1000) DEFAULT COALESCE(pLista, '');
    DECLARE vRisultato VARCHAR(1000) DEFAULT '';
    DECLARE vElemento VARCHAR(1000);
    WHILE vResto <> '' DO
        SET vElemento = TRIM(SUBSTRING_INDEX(vResto, pSeparatore, 1));
        SET vResto = IF(LOCATE(pSeparatore, vResto) > 0, SUBSTRING(vResto, LOCATE(pSeparatore, vResto) + 1), '');
        IF vElemento <> '' THEN
            SET vRisultato = IF(vRisultato = '', vElemento, CONCAT(vRisultato, pSeparatore, vElemento));
        END IF;
    END WHILE;
    RETURN vRisultato;
END//

-- The effect of a store movement on the stock: + for 2, 9, 10; - for 1, 5, 7, 8; the signed quantity for
-- 4 and 6; 0 for an inventory (3), which restarts the stock instead.
CREATE FUNCTION ufnEffettoGiacenza(pCodTipo INT, pQuantita DECIMAL(18,4)) RETURNS DECIMAL(18,4)
DETERMINISTIC
BEGIN
    RETURN CASE WHEN pCodTipo IN (2, 9, 10, 4, 6) THEN pQuantita WHEN pCodTipo IN (1, 5, 7, 8) THEN -pQuantita ELSE 0 END;
END//

-- Stock of an article in a store at the end of a day (pMisura 0: pieces, 1: weight/length/volume): the
-- newest inventory up to that day plus the effect of the later movements up to the end of the day.
CREATE FUNCTION ufnGiacenzaAllaData(pIDPV INT, pIDArt INT, pData DATE, pMisura BOOL) RETURNS DECIMAL(18,3)
READS SQL DATA
BEGIN
    DECLARE vDataInventario DATETIME;
    DECLARE vInventario DECIMAL(18,3) DEFAULT 0;
    SELECT MAX(m.Data) INTO vDataInventario FROM Articolo_PuntoVendita_Movimenti m
    WHERE m.IDPV = pIDPV AND m.IDArt = pIDArt AND m.CodTipo = 3 AND m.Data < pData + INTERVAL 1 DAY;
    IF vDataInventario IS NOT NULL THEN
        SELECT IF(pMisura, m.QtaMisura, m.Quantita) INTO vInventario FROM Articolo_PuntoVendita_Movimenti m
        WHERE m.IDPV = pIDPV AND m.IDArt = pIDArt AND m.CodTipo = 3 AND m.Data = vDataInventario;
    END IF;
    RETURN vInventario + COALESCE((SELECT SUM(ufnEffettoGiacenza(m.CodTipo, IF(pMisura, m.QtaMisura, m.Quantita)))
                                   FROM Articolo_PuntoVendita_Movimenti m
                                   WHERE m.IDPV = pIDPV AND m.IDArt = pIDArt AND m.Data < pData + INTERVAL 1 DAY
                                     AND (vDataInventario IS NULL OR m.Data > vDataInventario)), 0);
END//

-- The date is sent as ' yyyyMMdd' (with a leading blank).
CREATE FUNCTION ufnComputeQtaGiacenzaArticolo(IDPV INT, IDArt INT, Data VARCHAR(20)) RETURNS INT
READS SQL DATA
BEGIN
    RETURN ROUND(ufnGiacenzaAllaData(IDPV, IDArt, CAST(TRIM(Data) AS DATE), 0));
END//

CREATE FUNCTION ufnComputeQtaMisuraGiacenzaArticolo(IDPV INT, IDArt INT, Data VARCHAR(20)) RETURNS DECIMAL(18,3)
READS SQL DATA
BEGIN
    RETURN ufnGiacenzaAllaData(IDPV, IDArt, CAST(TRIM(Data) AS DATE), 1);
END//

-- Stock counter of an article at the store with the given code (pMisura 0: pieces, 1: weight/length/volume);
-- 0 for a blank or unknown store.
CREATE FUNCTION ufnGiacenzaPV(pCodPV VARCHAR(20), pIDArt INT, pMisura BOOL) RETURNS DECIMAL(18,3)
READS SQL DATA
BEGIN
    RETURN COALESCE((SELECT IF(pMisura, c.QtaMisuraGiacenza, c.QtaGiacenza) FROM Articolo_PuntoVendita_Contatori c
                     JOIN PuntoVendita p ON p.IDPV = c.IDPV
                     WHERE pCodPV <> '' AND p.Codice = pCodPV AND c.IDArt = pIDArt), 0);
END//

DELIMITER ;
