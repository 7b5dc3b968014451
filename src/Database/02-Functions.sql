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

DELIMITER ;
