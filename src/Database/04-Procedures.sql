-- ZenraVia.Articoli database, MariaDB dialect: procedures and triggers, loaded after the views.
-- Parameters are named as the library names them; inside a procedure every column is qualified with its
-- table alias, because a parameter shadows a column of the same name.
-- Failures are raised with SIGNAL SQLSTATE '45000' and a message naming the table and key.
DELIMITER //

-- Refuses a row that does not exist (pAttuale NULL) or whose version is not the caller's one
-- (a NULL version from the caller skips the comparison).
CREATE PROCEDURE uspVerificaVersione(pTabella VARCHAR(64), pChiave VARCHAR(200), pAttuale BIGINT, pAtteso BIGINT)
BEGIN
    DECLARE vMessaggio VARCHAR(500);
    IF pAttuale IS NULL THEN
        SET vMessaggio = CONCAT(pTabella, ' ', pChiave, ': record non trovato');
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = vMessaggio;
    ELSEIF pAtteso IS NOT NULL AND pAtteso <> pAttuale THEN
        SET vMessaggio = CONCAT(pTabella, ' ', pChiave, ': record modificato da un altro utente');
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = vMessaggio;
    END IF;
END//

-- Refuses with a message when a condition holds.
CREATE PROCEDURE uspRifiuta(pCondizione BOOL, pMessaggio VARCHAR(500))
BEGIN
    IF pCondizione THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = pMessaggio;
    END IF;
END//

-- A new price cluster gets a zero price row for every article.
CREATE TRIGGER trgClusterPrezzi_Ins AFTER INSERT ON ClusterPrezzi FOR EACH ROW
BEGIN
    INSERT INTO Articolo_PrezzoVendCluster (IDClusterPrezzi, IDArt)
    SELECT NEW.IDClusterPrezzi, a.IDArt FROM Articolo a;
END//

-- ---------------------------------------------------------------------------------------------------
-- Area 1: articles
-- ---------------------------------------------------------------------------------------------------

-- Removes an article with every row that names it (price histories, lots and store movements stay).
CREATE PROCEDURE uspEliminaArticolo(pIDArt INT)
BEGIN
    DELETE FROM OffertaDettaglio
    WHERE (CodTipoEntitaAnag = 2 AND IDEntitaAnag = pIDArt)
       OR (CodTipoEntitaAnag = 1 AND IDEntitaAnag IN (SELECT c.IDArtCodCassa FROM Articolo_CodiciCassa c WHERE c.IDArt = pIDArt));
    DELETE FROM Articolo_CodiciCassa WHERE IDArt = pIDArt;
    DELETE FROM Articolo_CodiciBilancia WHERE IDArt = pIDArt;
    DELETE FROM Articolo_PrezzoVendCluster WHERE IDArt = pIDArt;
    DELETE FROM Articolo_ECommImg WHERE IDArt = pIDArt;
    DELETE FROM Articolo_InfornazioniEtichettaProdotto WHERE IDArt = pIDArt;
    DELETE FROM Fornitore_PuntoVendita_Articoli
    WHERE IDArtForn IN (SELECT f.IDArtForn FROM Fornitore_Articoli f WHERE f.IDArt = pIDArt);
    DELETE FROM Fornitore_Articoli WHERE IDArt = pIDArt;
    DELETE FROM Articolo_PuntoVendita WHERE IDArt = pIDArt;
    DELETE FROM Articolo_PuntoVendita_HoReCa WHERE IDArt = pIDArt;
    DELETE FROM Articolo_PuntoVendita_HoReCaArtComposto
    WHERE IDArt = pIDArt OR (CodTipoEntitaAnag IN (1, 2) AND IDEntitaAnag = pIDArt);
    DELETE FROM Articolo_PuntoVendita_Contatori WHERE IDArt = pIDArt;
    DELETE FROM Articolo_DistintaBase_Componenti
    WHERE IDArtDistintaBase IN (SELECT d.IDArtDistintaBase FROM Articolo_DistintaBase d WHERE d.IDArt = pIDArt);
    DELETE FROM Articolo_DistintaBase WHERE IDArt = pIDArt;
    DELETE FROM Articolo_DistintaBaseVend WHERE IDArt = pIDArt OR IDArtComponente = pIDArt;
    DELETE FROM Articolo WHERE IDArt = pIDArt;
END//

CREATE PROCEDURE uspInsArt(
    IN Codice VARCHAR(20), IN CodStato SMALLINT, IN Descrizione VARCHAR(100), IN DescrBreve VARCHAR(40),
    IN CodTipoVendArt SMALLINT, IN IDGruppoArt INT, IN IDCategoria INT, IN IDClasse INT,
    IN IDSottoClasse INT, IN IDAliquotaIVA INT, IN IDUnitaMisuraConf INT, IN IDUnitaMisuraAcq INT,
    IN FLEvidenziaDocAcq BOOL, IN PezziImballo INT, IN IDRepartoCassa INT, IN IDProduttore INT,
    IN CodPosizionamento SMALLINT, IN CodStagionalita SMALLINT, IN IDProvenienza INT, IN IDComposizione INT,
    IN Nota TEXT, IN QtaConf DECIMAL(18,3), IN PathImmagine VARCHAR(260), IN FLImgToEComm BOOL,
    IN DescrEtichettaRiga1 VARCHAR(60), IN DescrEtichettaRiga2 VARCHAR(60), IN IDLayoutEtichettaStandard INT,
    IN IDLayoutEtichettaOfferta INT, IN IDLayoutEtichettaProdotto INT,
    IN NumEtichetteStandard TINYINT UNSIGNED, IN NumEtichetteOfferta TINYINT UNSIGNED,
    IN OrdEtichetteFlussoTerm INT, IN IDLayoutEtichettaStampare INT,
    IN NumEtichetteStampare TINYINT UNSIGNED, IN IDLayoutEtichettaProdottoStampare INT,
    IN NumEtichetteProdottoStampare INT, IN OpzioniVendita_CodImpostaPrezzo SMALLINT,
    IN OpzioniVendita_CodImpostaQuantita SMALLINT, IN OpzioniVendita_ResoConsentito BOOL,
    IN OpzioniVendita_ScontiSubtotale BOOL, IN OpzioniVendita_Scontabile BOOL,
    IN OpzioniVendita_ObbligoCodiceAccessorio BOOL, IN OpzioniVendita_FinalizzaScontrino BOOL,
    IN OpzioniVendita_VerQtaResidua BOOL, IN EComm_FLAttivo BOOL, IN EComm_QtaSaleWarning DECIMAL(18,3),
    IN EComm_QtaSaleRemove DECIMAL(18,3), IN EComm_Descrizione VARCHAR(200), IN EComm_DescrEstesa TEXT,
    IN QRCode VARCHAR(500), IN FLAbilitaGestLotti BOOL, IN FLAutoGenLotto BOOL, IN CodTipoLotto SMALLINT,
    IN PrefissoLotti VARCHAR(10), IN IngredientiRiga1 VARCHAR(100), IN IngredientiRiga2 VARCHAR(100),
    IN IngredientiRiga3 VARCHAR(100), IN IngredientiRiga4 VARCHAR(100), IN IngredientiRiga5 VARCHAR(100),
    IN IngredientiRiga6 VARCHAR(100), IN IngredientiRiga7 VARCHAR(100), IN IngredientiRiga8 VARCHAR(100),
    IN IngredientiRiga9 VARCHAR(100), IN IngredientiRiga10 VARCHAR(100), IN AllergeniRiga1 VARCHAR(100),
    IN AllergeniRiga2 VARCHAR(100), IN AllergeniRiga3 VARCHAR(100), IN AllergeniRiga4 VARCHAR(100),
    IN AllergeniRiga5 VARCHAR(100), IN GGScadenzaLotto SMALLINT, IN GGScadenzaLottoATM SMALLINT,
    IN IDLayoutEtichettaLotto INT, IN HoReCaCodTipoArt SMALLINT, IN HoReCaCodTipoVariante SMALLINT,
    IN HoReCaVarianteIncremento DECIMAL(18,4), IN HoReCaVarianteDecremento DECIMAL(18,4),
    IN HoReCaHoReCaPreferiti BOOL,
    OUT TimeStampCol BIGINT, OUT IDArt INT)
BEGIN
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo (
        Codice, CodStato, Descrizione, DescrBreve, CodTipoVendArt, IDGruppoArt, IDCategoria, IDClasse,
        IDSottoClasse, IDAliquotaIVA, IDUnitaMisuraConf, IDUnitaMisuraAcq, FLEvidenziaDocAcq, PezziImballo,
        IDRepartoCassa, IDProduttore, CodPosizionamento, CodStagionalita, IDProvenienza, IDComposizione,
        Nota, QtaConf, PathImmagine, FLImgToEComm, DescrEtichettaRiga1, DescrEtichettaRiga2,
        IDLayoutEtichettaStandard, IDLayoutEtichettaOfferta, IDLayoutEtichettaProdotto, NumEtichetteStandard,
        NumEtichetteOfferta, OrdEtichetteFlussoTerm, IDLayoutEtichettaStampare, NumEtichetteStampare,
        IDLayoutEtichettaProdottoStampare, NumEtichetteProdottoStampare, OpzioniVendita_CodImpostaPrezzo,
        OpzioniVendita_CodImpostaQuantita, OpzioniVendita_ResoConsentito, OpzioniVendita_ScontiSubtotale,
        OpzioniVendita_Scontabile, OpzioniVendita_ObbligoCodiceAccessorio, OpzioniVendita_FinalizzaScontrino,
        OpzioniVendita_VerQtaResidua, EComm_FLAttivo, EComm_QtaSaleWarning, EComm_QtaSaleRemove,
        EComm_Descrizione, EComm_DescrEstesa, QRCode, FLAbilitaGestLotti, FLAutoGenLotto, CodTipoLotto,
        PrefissoLotti, IngredientiRiga1, IngredientiRiga2, IngredientiRiga3, IngredientiRiga4,
        IngredientiRiga5, IngredientiRiga6, IngredientiRiga7, IngredientiRiga8, IngredientiRiga9,
        IngredientiRiga10, AllergeniRiga1, AllergeniRiga2, AllergeniRiga3, AllergeniRiga4, AllergeniRiga5,
        GGScadenzaLotto, GGScadenzaLottoATM, IDLayoutEtichettaLotto, HoReCaCodTipoArt, HoReCaCodTipoVariante,
        HoReCaVarianteIncremento, HoReCaVarianteDecremento, HoReCaHoReCaPreferiti,
        HoReCaCodiceVariante, TimeStampCol)
    VALUES (
        IF(TRIM(Codice) = '', CONCAT('#', CONNECTION_ID()), Codice), ufnCodStatoInserimento(CodStato),
        Descrizione, DescrBreve, CodTipoVendArt, IDGruppoArt, IDCategoria, IDClasse, IDSottoClasse,
        IDAliquotaIVA, IDUnitaMisuraConf, IDUnitaMisuraAcq, FLEvidenziaDocAcq, PezziImballo, IDRepartoCassa,
        IDProduttore, CodPosizionamento, CodStagionalita, IDProvenienza, IDComposizione, Nota, QtaConf,
        PathImmagine, FLImgToEComm, DescrEtichettaRiga1, DescrEtichettaRiga2, IDLayoutEtichettaStandard,
        IDLayoutEtichettaOfferta, IDLayoutEtichettaProdotto, NumEtichetteStandard, NumEtichetteOfferta,
        OrdEtichetteFlussoTerm, IDLayoutEtichettaStampare, NumEtichetteStampare,
        IDLayoutEtichettaProdottoStampare, NumEtichetteProdottoStampare, OpzioniVendita_CodImpostaPrezzo,
        OpzioniVendita_CodImpostaQuantita, OpzioniVendita_ResoConsentito, OpzioniVendita_ScontiSubtotale,
        OpzioniVendita_Scontabile, OpzioniVendita_ObbligoCodiceAccessorio, OpzioniVendita_FinalizzaScontrino,
        OpzioniVendita_VerQtaResidua, EComm_FLAttivo, EComm_QtaSaleWarning, EComm_QtaSaleRemove,
        EComm_Descrizione, EComm_DescrEstesa, QRCode, FLAbilitaGestLotti, FLAutoGenLotto, CodTipoLotto,
        PrefissoLotti, IngredientiRiga1, IngredientiRiga2, IngredientiRiga3, IngredientiRiga4,
        IngredientiRiga5, IngredientiRiga6, IngredientiRiga7, IngredientiRiga8, IngredientiRiga9,
        IngredientiRiga10, AllergeniRiga1, AllergeniRiga2, AllergeniRiga3, AllergeniRiga4, AllergeniRiga5,
        GGScadenzaLotto, GGScadenzaLottoATM, IDLayoutEtichettaLotto, HoReCaCodTipoArt, HoReCaCodTipoVariante,
        HoReCaVarianteIncremento, HoReCaVarianteDecremento, HoReCaHoReCaPreferiti,
        IF(HoReCaCodTipoArt = 999, ufnProssimoCodiceVariante(), 0), TimeStampCol);
    SET IDArt = LAST_INSERT_ID();
    -- No article has a blank code: a blank one becomes the new ID.
    IF TRIM(Codice) = '' THEN
        UPDATE Articolo a SET a.Codice = CAST(IDArt AS CHAR) WHERE a.IDArt = IDArt;
    END IF;
    INSERT INTO Articolo_PrezzoVendCluster (IDClusterPrezzi, IDArt)
    SELECT c.IDClusterPrezzi, IDArt FROM ClusterPrezzi c;
    COMMIT;
END//

CREATE PROCEDURE uspUpdArt(
    IN IDArt INT,
    IN Codice VARCHAR(20), IN CodStato SMALLINT, IN Descrizione VARCHAR(100), IN DescrBreve VARCHAR(40),
    IN CodTipoVendArt SMALLINT, IN IDGruppoArt INT, IN IDCategoria INT, IN IDClasse INT,
    IN IDSottoClasse INT, IN IDAliquotaIVA INT, IN IDUnitaMisuraConf INT, IN IDUnitaMisuraAcq INT,
    IN FLEvidenziaDocAcq BOOL, IN PezziImballo INT, IN IDRepartoCassa INT, IN IDProduttore INT,
    IN CodPosizionamento SMALLINT, IN CodStagionalita SMALLINT, IN IDProvenienza INT, IN IDComposizione INT,
    IN Nota TEXT, IN QtaConf DECIMAL(18,3), IN PathImmagine VARCHAR(260), IN FLImgToEComm BOOL,
    IN DescrEtichettaRiga1 VARCHAR(60), IN DescrEtichettaRiga2 VARCHAR(60), IN IDLayoutEtichettaStandard INT,
    IN IDLayoutEtichettaOfferta INT, IN IDLayoutEtichettaProdotto INT,
    IN NumEtichetteStandard TINYINT UNSIGNED, IN NumEtichetteOfferta TINYINT UNSIGNED,
    IN OrdEtichetteFlussoTerm INT, IN IDLayoutEtichettaStampare INT,
    IN NumEtichetteStampare TINYINT UNSIGNED, IN IDLayoutEtichettaProdottoStampare INT,
    IN NumEtichetteProdottoStampare INT, IN OpzioniVendita_CodImpostaPrezzo SMALLINT,
    IN OpzioniVendita_CodImpostaQuantita SMALLINT, IN OpzioniVendita_ResoConsentito BOOL,
    IN OpzioniVendita_ScontiSubtotale BOOL, IN OpzioniVendita_Scontabile BOOL,
    IN OpzioniVendita_ObbligoCodiceAccessorio BOOL, IN OpzioniVendita_FinalizzaScontrino BOOL,
    IN OpzioniVendita_VerQtaResidua BOOL, IN EComm_FLAttivo BOOL, IN EComm_QtaSaleWarning DECIMAL(18,3),
    IN EComm_QtaSaleRemove DECIMAL(18,3), IN EComm_Descrizione VARCHAR(200), IN EComm_DescrEstesa TEXT,
    IN QRCode VARCHAR(500), IN FLAbilitaGestLotti BOOL, IN FLAutoGenLotto BOOL, IN CodTipoLotto SMALLINT,
    IN PrefissoLotti VARCHAR(10), IN IngredientiRiga1 VARCHAR(100), IN IngredientiRiga2 VARCHAR(100),
    IN IngredientiRiga3 VARCHAR(100), IN IngredientiRiga4 VARCHAR(100), IN IngredientiRiga5 VARCHAR(100),
    IN IngredientiRiga6 VARCHAR(100), IN IngredientiRiga7 VARCHAR(100), IN IngredientiRiga8 VARCHAR(100),
    IN IngredientiRiga9 VARCHAR(100), IN IngredientiRiga10 VARCHAR(100), IN AllergeniRiga1 VARCHAR(100),
    IN AllergeniRiga2 VARCHAR(100), IN AllergeniRiga3 VARCHAR(100), IN AllergeniRiga4 VARCHAR(100),
    IN AllergeniRiga5 VARCHAR(100), IN GGScadenzaLotto SMALLINT, IN GGScadenzaLottoATM SMALLINT,
    IN IDLayoutEtichettaLotto INT, IN HoReCaCodTipoArt SMALLINT, IN HoReCaCodTipoVariante SMALLINT,
    IN HoReCaVarianteIncremento DECIMAL(18,4), IN HoReCaVarianteDecremento DECIMAL(18,4),
    IN HoReCaHoReCaPreferiti BOOL,
    IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE vStato SMALLINT;
    DECLARE vCodiceVariante SMALLINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT a.TimeStampCol, a.CodStato, a.HoReCaCodiceVariante INTO vVersione, vStato, vCodiceVariante
    FROM Articolo a WHERE a.IDArt = IDArt FOR UPDATE;
    CALL uspVerificaVersione('Articolo', CONCAT('IDArt ', IDArt), vVersione, OriginalTimeStampCol);
    IF HoReCaCodTipoArt <> 999 THEN
        SET vCodiceVariante = 0;
    ELSEIF vCodiceVariante = 0 THEN
        SET vCodiceVariante = ufnProssimoCodiceVariante();
    END IF;
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    -- The label-queue columns belong to the label queue: an item read before a label was queued must not clear it.
    UPDATE Articolo a SET
        a.Codice = IF(TRIM(Codice) = '', CAST(IDArt AS CHAR), Codice),
        a.CodStato = ufnCodStatoAggiornamento(CodStato, vStato), a.Descrizione = Descrizione,
        a.DescrBreve = DescrBreve, a.CodTipoVendArt = CodTipoVendArt, a.IDGruppoArt = IDGruppoArt,
        a.IDCategoria = IDCategoria, a.IDClasse = IDClasse, a.IDSottoClasse = IDSottoClasse,
        a.IDAliquotaIVA = IDAliquotaIVA, a.IDUnitaMisuraConf = IDUnitaMisuraConf,
        a.IDUnitaMisuraAcq = IDUnitaMisuraAcq, a.FLEvidenziaDocAcq = FLEvidenziaDocAcq,
        a.PezziImballo = PezziImballo, a.IDRepartoCassa = IDRepartoCassa, a.IDProduttore = IDProduttore,
        a.CodPosizionamento = CodPosizionamento, a.CodStagionalita = CodStagionalita,
        a.IDProvenienza = IDProvenienza, a.IDComposizione = IDComposizione, a.Nota = Nota,
        a.QtaConf = QtaConf, a.PathImmagine = PathImmagine, a.FLImgToEComm = FLImgToEComm,
        a.DescrEtichettaRiga1 = DescrEtichettaRiga1, a.DescrEtichettaRiga2 = DescrEtichettaRiga2,
        a.IDLayoutEtichettaStandard = IDLayoutEtichettaStandard,
        a.IDLayoutEtichettaOfferta = IDLayoutEtichettaOfferta,
        a.IDLayoutEtichettaProdotto = IDLayoutEtichettaProdotto,
        a.NumEtichetteStandard = NumEtichetteStandard, a.NumEtichetteOfferta = NumEtichetteOfferta,
        a.OpzioniVendita_CodImpostaPrezzo = OpzioniVendita_CodImpostaPrezzo,
        a.OpzioniVendita_CodImpostaQuantita = OpzioniVendita_CodImpostaQuantita,
        a.OpzioniVendita_ResoConsentito = OpzioniVendita_ResoConsentito,
        a.OpzioniVendita_ScontiSubtotale = OpzioniVendita_ScontiSubtotale,
        a.OpzioniVendita_Scontabile = OpzioniVendita_Scontabile,
        a.OpzioniVendita_ObbligoCodiceAccessorio = OpzioniVendita_ObbligoCodiceAccessorio,
        a.OpzioniVendita_FinalizzaScontrino = OpzioniVendita_FinalizzaScontrino,
        a.OpzioniVendita_VerQtaResidua = OpzioniVendita_VerQtaResidua, a.EComm_FLAttivo = EComm_FLAttivo,
        a.EComm_QtaSaleWarning = EComm_QtaSaleWarning, a.EComm_QtaSaleRemove = EComm_QtaSaleRemove,
        a.EComm_Descrizione = EComm_Descrizione, a.EComm_DescrEstesa = EComm_DescrEstesa, a.QRCode = QRCode,
        a.FLAbilitaGestLotti = FLAbilitaGestLotti, a.FLAutoGenLotto = FLAutoGenLotto,
        a.CodTipoLotto = CodTipoLotto, a.PrefissoLotti = PrefissoLotti,
        a.IngredientiRiga1 = IngredientiRiga1, a.IngredientiRiga2 = IngredientiRiga2,
        a.IngredientiRiga3 = IngredientiRiga3, a.IngredientiRiga4 = IngredientiRiga4,
        a.IngredientiRiga5 = IngredientiRiga5, a.IngredientiRiga6 = IngredientiRiga6,
        a.IngredientiRiga7 = IngredientiRiga7, a.IngredientiRiga8 = IngredientiRiga8,
        a.IngredientiRiga9 = IngredientiRiga9, a.IngredientiRiga10 = IngredientiRiga10,
        a.AllergeniRiga1 = AllergeniRiga1, a.AllergeniRiga2 = AllergeniRiga2,
        a.AllergeniRiga3 = AllergeniRiga3, a.AllergeniRiga4 = AllergeniRiga4,
        a.AllergeniRiga5 = AllergeniRiga5, a.GGScadenzaLotto = GGScadenzaLotto,
        a.GGScadenzaLottoATM = GGScadenzaLottoATM, a.IDLayoutEtichettaLotto = IDLayoutEtichettaLotto,
        a.HoReCaCodTipoArt = HoReCaCodTipoArt, a.HoReCaCodTipoVariante = HoReCaCodTipoVariante,
        a.HoReCaVarianteIncremento = HoReCaVarianteIncremento,
        a.HoReCaVarianteDecremento = HoReCaVarianteDecremento,
        a.HoReCaHoReCaPreferiti = HoReCaHoReCaPreferiti,
        a.HoReCaCodiceVariante = vCodiceVariante, a.TimeStampCol = TimeStampCol
    WHERE a.IDArt = IDArt;
    COMMIT;
END//

-- Delete rule: an article never sent to the tills (state 4) goes at once; any other gets state 2.
CREATE PROCEDURE uspDelArt(IN IDArt INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE vStato SMALLINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT a.TimeStampCol, a.CodStato INTO vVersione, vStato FROM Articolo a WHERE a.IDArt = IDArt FOR UPDATE;
    CALL uspVerificaVersione('Articolo', CONCAT('IDArt ', IDArt), vVersione, TimeStampCol);
    IF vStato = 4 THEN
        CALL uspEliminaArticolo(IDArt);
    ELSE
        UPDATE Articolo a SET a.CodStato = 2, a.TimeStampCol = NEXT VALUE FOR seqTimeStampCol WHERE a.IDArt = IDArt;
    END IF;
    COMMIT;
END//

-- Reset rule, after an export: 2 removes the article, 1, 4, 98 and 99 become 0.
CREATE PROCEDURE uspResetCodStatoArticolo(IN IDArt INT)
BEGIN
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    IF EXISTS (SELECT 1 FROM Articolo a WHERE a.IDArt = IDArt AND a.CodStato = 2) THEN
        CALL uspEliminaArticolo(IDArt);
    ELSE
        UPDATE Articolo a SET a.CodStato = 0 WHERE a.IDArt = IDArt AND a.CodStato IN (1, 4, 98, 99);
    END IF;
    COMMIT;
END//

CREATE PROCEDURE uspSetArticleStatus(IN IDArt INT, IN CodStato SMALLINT, IN CheckCodStatoZero TINYINT)
BEGIN
    UPDATE Articolo a SET a.CodStato = CodStato
    WHERE a.IDArt = IDArt AND (CheckCodStatoZero = 0 OR a.CodStato = 0);
END//

-- The articles whose code contains every blank-separated part of the given text, in any order.
CREATE PROCEDURE uspGetIDArtByAllCode(IN Codice VARCHAR(200))
BEGIN
    WITH RECURSIVE Parti (Parte, Resto) AS (
        SELECT SUBSTRING_INDEX(TRIM(Codice), ' ', 1),
               IF(LOCATE(' ', TRIM(Codice)) > 0, SUBSTRING(TRIM(Codice), LOCATE(' ', TRIM(Codice)) + 1), NULL)
        UNION ALL
        SELECT SUBSTRING_INDEX(p.Resto, ' ', 1),
               IF(LOCATE(' ', p.Resto) > 0, SUBSTRING(p.Resto, LOCATE(' ', p.Resto) + 1), NULL)
        FROM Parti p WHERE p.Resto IS NOT NULL)
    SELECT a.IDArt FROM Articolo a
    WHERE EXISTS (SELECT 1 FROM Parti p WHERE p.Parte <> '')
      AND NOT EXISTS (SELECT 1 FROM Parti p WHERE p.Parte <> '' AND a.Codice NOT LIKE CONCAT('%', p.Parte, '%'))
    ORDER BY a.Codice;
END//

-- The light article list of the touch tills: the articles with a VAT-inclusive price in the chosen tier.
CREATE PROCEDURE uspGetListaArticoliLight(IN IDClusterPrezzi INT, IN Descrizione VARCHAR(200), IN Codice VARCHAR(200),
                                          IN CodPrezzoVend SMALLINT)
BEGIN
    SELECT l.* FROM (
        SELECT a.IDArt, a.Codice, a.Descrizione, a.DescrBreve, a.CodTipoVendArt,
            COALESCE(um.Sigla, '') AS SiglaUnitaMisura,
            CAST(CASE CodPrezzoVend WHEN 2 THEN p.PrezzoVend2 WHEN 3 THEN p.PrezzoVend3 WHEN 4 THEN p.PrezzoVend4
                 WHEN 5 THEN p.PrezzoVend5 ELSE p.PrezzoVend END AS DECIMAL(18,4)) AS PrezzoVend,
            CAST(CASE CodPrezzoVend WHEN 2 THEN p.PrezzoVendIvato2 WHEN 3 THEN p.PrezzoVendIvato3 WHEN 4 THEN p.PrezzoVendIvato4
                 WHEN 5 THEN p.PrezzoVendIvato5 ELSE p.PrezzoVendIvato END AS DECIMAL(18,4)) AS PrezzoVendIvato,
            ufnBool(EXISTS (SELECT 1 FROM viewOffertaDettaglio_ArticoliAttivi x WHERE x.IDArt = a.IDArt)) AS FLInOfferta
        FROM Articolo a
        JOIN Articolo_PrezzoVendCluster p ON p.IDArt = a.IDArt AND p.IDClusterPrezzi = IDClusterPrezzi
        LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = a.IDUnitaMisuraConf
        WHERE a.CodStato NOT IN (2, 3)
          AND (Codice = '' OR a.Codice LIKE Codice)
          AND (Descrizione = '' OR a.DescrBreve LIKE Descrizione OR a.Descrizione LIKE Descrizione)) l
    WHERE l.PrezzoVendIvato <> 0
    ORDER BY l.Descrizione;
END//

-- Moves every row of the source article to the destination (a row whose unique key the destination
-- already has is dropped), then deletes the source by the rule of uspDelArt.
CREATE PROCEDURE uspUnisciArticolo(IN IDArtSorgente INT, IN IDArtDestinazione INT, IN EreditaPrezziAcq BOOL,
                                   IN EreditaPrezziVend BOOL)
BEGIN
    DECLARE vStato SMALLINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    CALL uspRifiuta(IDArtSorgente = IDArtDestinazione, 'Articolo: sorgente e destinazione coincidono');
    CALL uspRifiuta(NOT EXISTS (SELECT 1 FROM Articolo a WHERE a.IDArt = IDArtSorgente)
                    OR NOT EXISTS (SELECT 1 FROM Articolo a WHERE a.IDArt = IDArtDestinazione),
                    CONCAT('Articolo IDArt ', IDArtSorgente, ' o ', IDArtDestinazione, ': record non trovato'));
    START TRANSACTION;
    UPDATE Articolo_CodiciCassa t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE Articolo_CodiciBilancia t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE IGNORE Fornitore_Articoli t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE Articolo_ECommImg t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE IGNORE Articolo_InfornazioniEtichettaProdotto t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE IGNORE Articolo_StoricoLotti t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE IGNORE Articolo_PuntoVendita t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE IGNORE Articolo_PuntoVendita_HoReCa t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE IGNORE Articolo_PuntoVendita_Contatori t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE IGNORE Articolo_PuntoVendita_Movimenti t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE IGNORE Articolo_PuntoVendita_HoReCaArtComposto t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE Articolo_PuntoVendita_HoReCaArtComposto t SET t.IDEntitaAnag = IDArtDestinazione
    WHERE t.CodTipoEntitaAnag IN (1, 2) AND t.IDEntitaAnag = IDArtSorgente;
    UPDATE Articolo_DistintaBase t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE IGNORE Articolo_DistintaBaseVend t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE Articolo_DistintaBaseVend t SET t.IDArtComponente = IDArtDestinazione WHERE t.IDArtComponente = IDArtSorgente;
    UPDATE Componenti_DistintaBase t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    UPDATE IGNORE OffertaDettaglio t SET t.IDEntitaAnag = IDArtDestinazione
    WHERE t.CodTipoEntitaAnag = 2 AND t.IDEntitaAnag = IDArtSorgente;

    IF EreditaPrezziAcq THEN
        UPDATE Articolo_PrezzoVendCluster d JOIN Articolo_PrezzoVendCluster s
            ON s.IDClusterPrezzi = d.IDClusterPrezzi AND s.IDArt = IDArtSorgente
        SET d.PrezzoAcq = s.PrezzoAcq, d.DataModifica = NOW()
        WHERE d.IDArt = IDArtDestinazione;
        UPDATE IGNORE Articolo_StoricoPrezziAcq t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    END IF;
    DELETE FROM Articolo_StoricoPrezziAcq WHERE IDArt = IDArtSorgente;
    IF EreditaPrezziVend THEN
        UPDATE Articolo_PrezzoVendCluster d JOIN Articolo_PrezzoVendCluster s
            ON s.IDClusterPrezzi = d.IDClusterPrezzi AND s.IDArt = IDArtSorgente
        SET d.PrezzoVend = s.PrezzoVend, d.PrezzoVendIvato = s.PrezzoVendIvato,
            d.PrezzoVend2 = s.PrezzoVend2, d.PrezzoVendIvato2 = s.PrezzoVendIvato2,
            d.PrezzoVend3 = s.PrezzoVend3, d.PrezzoVendIvato3 = s.PrezzoVendIvato3,
            d.PrezzoVend4 = s.PrezzoVend4, d.PrezzoVendIvato4 = s.PrezzoVendIvato4,
            d.PrezzoVend5 = s.PrezzoVend5, d.PrezzoVendIvato5 = s.PrezzoVendIvato5, d.DataModifica = NOW()
        WHERE d.IDArt = IDArtDestinazione;
        UPDATE IGNORE Articolo_StoricoPrezziVend t SET t.IDArt = IDArtDestinazione WHERE t.IDArt = IDArtSorgente;
    END IF;
    DELETE FROM Articolo_StoricoPrezziVend WHERE IDArt = IDArtSorgente;

    -- What could not move (its key was already the destination's) goes with the source.
    DELETE FROM Fornitore_PuntoVendita_Articoli
    WHERE IDArtForn IN (SELECT f.IDArtForn FROM Fornitore_Articoli f WHERE f.IDArt = IDArtSorgente);
    DELETE FROM Fornitore_Articoli WHERE IDArt = IDArtSorgente;
    DELETE FROM Articolo_InfornazioniEtichettaProdotto WHERE IDArt = IDArtSorgente;
    DELETE FROM Articolo_StoricoLotti WHERE IDArt = IDArtSorgente;
    DELETE FROM Articolo_PuntoVendita WHERE IDArt = IDArtSorgente;
    DELETE FROM Articolo_PuntoVendita_HoReCa WHERE IDArt = IDArtSorgente;
    DELETE FROM Articolo_PuntoVendita_Contatori WHERE IDArt = IDArtSorgente;
    DELETE FROM Articolo_PuntoVendita_Movimenti WHERE IDArt = IDArtSorgente;
    DELETE FROM Articolo_PuntoVendita_HoReCaArtComposto WHERE IDArt = IDArtSorgente;
    DELETE FROM Articolo_DistintaBaseVend WHERE IDArt = IDArtSorgente;
    DELETE FROM OffertaDettaglio WHERE CodTipoEntitaAnag = 2 AND IDEntitaAnag = IDArtSorgente;

    SELECT a.CodStato INTO vStato FROM Articolo a WHERE a.IDArt = IDArtSorgente FOR UPDATE;
    IF vStato = 4 THEN
        CALL uspEliminaArticolo(IDArtSorgente);
    ELSE
        UPDATE Articolo a SET a.CodStato = 2, a.TimeStampCol = NEXT VALUE FOR seqTimeStampCol WHERE a.IDArt = IDArtSorgente;
    END IF;
    UPDATE Articolo a SET a.CodStato = 1, a.TimeStampCol = NEXT VALUE FOR seqTimeStampCol
    WHERE a.IDArt = IDArtDestinazione AND a.CodStato = 0;
    COMMIT;
END//

CREATE PROCEDURE uspInsArtECommImg(IN IDArt INT, IN PathImmagine VARCHAR(260), IN FLImgToEcomm BOOL,
                                   OUT TimeStampCol BIGINT, OUT IDArtECommImg BIGINT)
BEGIN
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_ECommImg (IDArt, PathImmagine, FLImgToEcomm, TimeStampCol)
    VALUES (IDArt, PathImmagine, FLImgToEcomm, TimeStampCol);
    SET IDArtECommImg = LAST_INSERT_ID();
END//

CREATE PROCEDURE uspUpdArtImgEComm(IN IDArtECommImg BIGINT, IN IDArt INT, IN PathImmagine VARCHAR(260), IN FLImgToEcomm BOOL,
                                   IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT e.TimeStampCol INTO vVersione FROM Articolo_ECommImg e WHERE e.IDArtECommImg = IDArtECommImg FOR UPDATE;
    CALL uspVerificaVersione('Articolo_ECommImg', CONCAT('IDArtECommImg ', IDArtECommImg), vVersione, OriginalTimeStampCol);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Articolo_ECommImg e SET e.IDArt = IDArt, e.PathImmagine = PathImmagine, e.FLImgToEcomm = FLImgToEcomm,
        e.TimeStampCol = TimeStampCol
    WHERE e.IDArtECommImg = IDArtECommImg;
    COMMIT;
END//

CREATE PROCEDURE uspDelArtImgEComm(IN IDArtECommImg BIGINT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT e.TimeStampCol INTO vVersione FROM Articolo_ECommImg e WHERE e.IDArtECommImg = IDArtECommImg FOR UPDATE;
    CALL uspVerificaVersione('Articolo_ECommImg', CONCAT('IDArtECommImg ', IDArtECommImg), vVersione, TimeStampCol);
    DELETE FROM Articolo_ECommImg WHERE Articolo_ECommImg.IDArtECommImg = IDArtECommImg;
    COMMIT;
END//

-- Insert-or-update keyed on (IDArt, Codice): the class has no update or delete.
CREATE PROCEDURE uspInsInfoEtichettaProd(IN IDArt INT, IN Codice SMALLINT, IN ValoreInfo1 VARCHAR(100), IN ValoreInfo2 VARCHAR(100),
                                         OUT TimeStampCol BIGINT)
BEGIN
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_InfornazioniEtichettaProdotto (IDArt, Codice, ValoreInfo1, ValoreInfo2, TimeStampCol)
    VALUES (IDArt, Codice, ValoreInfo1, ValoreInfo2, TimeStampCol)
    ON DUPLICATE KEY UPDATE ValoreInfo1 = VALUES(ValoreInfo1), ValoreInfo2 = VALUES(ValoreInfo2),
        TimeStampCol = VALUES(TimeStampCol);
END//

DELIMITER ;
