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

-- Delete rule: an article never sent to the tills (state 4) goes at once; any other gets state 2.
CREATE PROCEDURE uspApplicaCancellazioneArticolo(pIDArt INT)
BEGIN
    IF EXISTS (SELECT 1 FROM Articolo a WHERE a.IDArt = pIDArt AND a.CodStato = 4) THEN
        CALL uspEliminaArticolo(pIDArt);
    ELSE
        UPDATE Articolo a SET a.CodStato = 2, a.TimeStampCol = NEXT VALUE FOR seqTimeStampCol WHERE a.IDArt = pIDArt;
    END IF;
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

CREATE PROCEDURE uspDelArt(IN IDArt INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT a.TimeStampCol INTO vVersione FROM Articolo a WHERE a.IDArt = IDArt FOR UPDATE;
    CALL uspVerificaVersione('Articolo', CONCAT('IDArt ', IDArt), vVersione, TimeStampCol);
    CALL uspApplicaCancellazioneArticolo(IDArt);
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

    CALL uspApplicaCancellazioneArticolo(IDArtSorgente);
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

-- ---------------------------------------------------------------------------------------------------
-- Area 2: till codes, scale codes, cluster prices, label queue
-- ---------------------------------------------------------------------------------------------------

CREATE PROCEDURE uspInsArtCodCassa(
    IN IDArt INT, IN Codice VARCHAR(20), IN CodTipo TINYINT UNSIGNED, IN CodStato TINYINT UNSIGNED,
    IN Descrizione VARCHAR(255), IN NumPezzi SMALLINT, IN Prezzo DECIMAL(18,4), IN ScontoVal DECIMAL(18,4),
    IN ScontoPerc DECIMAL(18,4), IN IDLayoutEtichettaStandard INT, IN IDLayoutEtichettaOfferta INT,
    IN NumEtichetteStandard TINYINT UNSIGNED, IN NumEtichetteOfferta TINYINT UNSIGNED, IN NumEtichetteStampare TINYINT UNSIGNED,
    IN IDRaccoltaFid INT, IN IDCategoriaTessFid INT, IN CostoPunti INT, IN FLEtichettaScaffale BOOL, IN FLEtichettaProdotto BOOL,
    OUT TimeStampCol BIGINT, OUT IDArtCodCassa INT)
BEGIN
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Articolo_CodiciCassa c WHERE c.Codice = Codice),
                    CONCAT('Articolo_CodiciCassa Codice ', Codice, ': codice gia'' utilizzato'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_CodiciCassa (IDArt, Codice, CodTipo, CodStato, Descrizione, NumPezzi, Prezzo, ScontoVal, ScontoPerc,
        IDLayoutEtichettaStandard, IDLayoutEtichettaOfferta, NumEtichetteStandard, NumEtichetteOfferta, NumEtichetteStampare,
        IDLayoutEtichettaStampare, IDRaccoltaFid, IDCategoriaTessFid, CostoPunti, FLEtichettaScaffale, FLEtichettaProdotto,
        DataUltimaVendita, DataInserimento, TimeStampCol)
    VALUES (IDArt, Codice, CodTipo, ufnCodStatoInserimento(CodStato), Descrizione, NumPezzi, Prezzo, ScontoVal, ScontoPerc,
        IDLayoutEtichettaStandard, IDLayoutEtichettaOfferta, NumEtichetteStandard, NumEtichetteOfferta, NumEtichetteStampare,
        -1, IDRaccoltaFid, IDCategoriaTessFid, CostoPunti, FLEtichettaScaffale, FLEtichettaProdotto,
        '1900-01-01', NOW(3), TimeStampCol);
    SET IDArtCodCassa = LAST_INSERT_ID();
END//

CREATE PROCEDURE uspUpdArtCodCassa(
    IN IDArtCodCassa INT,
    IN IDArt INT, IN Codice VARCHAR(20), IN CodTipo TINYINT UNSIGNED, IN CodStato TINYINT UNSIGNED,
    IN Descrizione VARCHAR(255), IN NumPezzi SMALLINT, IN Prezzo DECIMAL(18,4), IN ScontoVal DECIMAL(18,4),
    IN ScontoPerc DECIMAL(18,4), IN IDLayoutEtichettaStandard INT, IN IDLayoutEtichettaOfferta INT,
    IN NumEtichetteStandard TINYINT UNSIGNED, IN NumEtichetteOfferta TINYINT UNSIGNED, IN NumEtichetteStampare TINYINT UNSIGNED,
    IN IDRaccoltaFid INT, IN IDCategoriaTessFid INT, IN CostoPunti INT, IN FLEtichettaScaffale BOOL, IN FLEtichettaProdotto BOOL,
    IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE vStato TINYINT UNSIGNED;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT c.TimeStampCol, c.CodStato INTO vVersione, vStato FROM Articolo_CodiciCassa c WHERE c.IDArtCodCassa = IDArtCodCassa FOR UPDATE;
    CALL uspVerificaVersione('Articolo_CodiciCassa', CONCAT('IDArtCodCassa ', IDArtCodCassa), vVersione, OriginalTimeStampCol);
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Articolo_CodiciCassa c WHERE c.Codice = Codice AND c.IDArtCodCassa <> IDArtCodCassa),
                    CONCAT('Articolo_CodiciCassa Codice ', Codice, ': codice gia'' utilizzato'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    -- NumEtichetteStampare belongs to the label queue and is left as it is.
    UPDATE Articolo_CodiciCassa c SET c.IDArt = IDArt, c.Codice = Codice, c.CodTipo = CodTipo,
        c.CodStato = ufnCodStatoAggiornamento(CodStato, vStato), c.Descrizione = Descrizione, c.NumPezzi = NumPezzi,
        c.Prezzo = Prezzo, c.ScontoVal = ScontoVal, c.ScontoPerc = ScontoPerc,
        c.IDLayoutEtichettaStandard = IDLayoutEtichettaStandard, c.IDLayoutEtichettaOfferta = IDLayoutEtichettaOfferta,
        c.NumEtichetteStandard = NumEtichetteStandard, c.NumEtichetteOfferta = NumEtichetteOfferta,
        c.IDRaccoltaFid = IDRaccoltaFid, c.IDCategoriaTessFid = IDCategoriaTessFid, c.CostoPunti = CostoPunti,
        c.FLEtichettaScaffale = FLEtichettaScaffale, c.FLEtichettaProdotto = FLEtichettaProdotto, c.TimeStampCol = TimeStampCol
    WHERE c.IDArtCodCassa = IDArtCodCassa;
    COMMIT;
END//

-- Delete rule: a code never sent (state 4) goes at once; any other gets state 2.
CREATE PROCEDURE uspDelArtCodCassa(IN IDArtCodCassa INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE vStato TINYINT UNSIGNED;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT c.TimeStampCol, c.CodStato INTO vVersione, vStato FROM Articolo_CodiciCassa c WHERE c.IDArtCodCassa = IDArtCodCassa FOR UPDATE;
    CALL uspVerificaVersione('Articolo_CodiciCassa', CONCAT('IDArtCodCassa ', IDArtCodCassa), vVersione, TimeStampCol);
    IF vStato = 4 THEN
        DELETE FROM Articolo_CodiciCassa WHERE Articolo_CodiciCassa.IDArtCodCassa = IDArtCodCassa;
    ELSE
        UPDATE Articolo_CodiciCassa c SET c.CodStato = 2, c.TimeStampCol = NEXT VALUE FOR seqTimeStampCol
        WHERE c.IDArtCodCassa = IDArtCodCassa;
    END IF;
    COMMIT;
END//

-- Reset rule: 2 removes the code (freeing it for reuse), 1, 4, 98 and 99 become 0.
CREATE PROCEDURE uspResetCodStatoArticoloCodiceCassa(IN IDArtCodCassa INT)
BEGIN
    DELETE FROM Articolo_CodiciCassa WHERE Articolo_CodiciCassa.IDArtCodCassa = IDArtCodCassa AND Articolo_CodiciCassa.CodStato = 2;
    UPDATE Articolo_CodiciCassa c SET c.CodStato = 0 WHERE c.IDArtCodCassa = IDArtCodCassa AND c.CodStato IN (1, 4, 98, 99);
END//

-- A new short PLU for the article: the lowest positive number of at most 5 digits that no till code uses.
CREATE PROCEDURE uspGeneraCodicePLUBreve(IN IDArt INT)
BEGIN
    DECLARE vCodice INT;
    CALL uspRifiuta(NOT EXISTS (SELECT 1 FROM Articolo a WHERE a.IDArt = IDArt), CONCAT('Articolo IDArt ', IDArt, ': record non trovato'));
    SELECT MIN(n.Numero) INTO vCodice FROM (
        SELECT 1 AS Numero
        UNION ALL
        SELECT CAST(c.Codice AS UNSIGNED) + 1 FROM Articolo_CodiciCassa c WHERE c.Codice REGEXP '^[1-9][0-9]{0,4}$') n
    WHERE n.Numero <= 99999
      AND NOT EXISTS (SELECT 1 FROM Articolo_CodiciCassa c WHERE c.Codice = CAST(n.Numero AS CHAR));
    CALL uspRifiuta(vCodice IS NULL, 'Articolo_CodiciCassa: nessun PLU breve libero');
    INSERT INTO Articolo_CodiciCassa (IDArt, Codice, CodTipo, CodStato, DataInserimento)
    VALUES (IDArt, CAST(vCodice AS CHAR), 2, 4, NOW(3));
END//

CREATE PROCEDURE uspInsArtCodBilancia(
    IN IDArt INT, IN IDArtCodCassa INT, IN CodStato TINYINT UNSIGNED, IN IDBancoBilancia INT, IN CodTipo TINYINT UNSIGNED,
    IN Codice VARCHAR(20), IN CodTasto SMALLINT, IN Descrizione VARCHAR(100), IN Prezzo DECIMAL(18,4), IN ScontoVal DECIMAL(18,4),
    IN GGConservazione SMALLINT, IN CodLayout SMALLINT, IN Tara DECIMAL(18,3),
    IN Etichetta1 VARCHAR(100), IN Etichetta2 VARCHAR(100), IN Etichetta3 VARCHAR(100), IN Etichetta4 VARCHAR(100),
    IN Etichetta5 VARCHAR(100), IN Etichetta6 VARCHAR(100), IN Etichetta7 VARCHAR(100), IN Etichetta8 VARCHAR(100),
    IN Etichetta9 VARCHAR(100), IN Etichetta10 VARCHAR(100), IN FLTracciabilita BOOL, IN Varieta VARCHAR(50),
    IN Origine VARCHAR(50), IN Categoria VARCHAR(50), IN Calibro VARCHAR(50), IN Nota TEXT,
    OUT TimeStampCol BIGINT, OUT IDArtCodBilancia INT)
BEGIN
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Articolo_CodiciBilancia b WHERE b.Codice = Codice AND b.IDBancoBilancia = IDBancoBilancia),
                    CONCAT('Articolo_CodiciBilancia Codice ', Codice, ' IDBancoBilancia ', IDBancoBilancia, ': codice gia'' utilizzato'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_CodiciBilancia (IDArt, IDArtCodCassa, CodStato, IDBancoBilancia, CodTipo, Codice, CodTasto, Descrizione,
        Prezzo, ScontoVal, GGConservazione, CodLayout, Tara, Etichetta1, Etichetta2, Etichetta3, Etichetta4, Etichetta5,
        Etichetta6, Etichetta7, Etichetta8, Etichetta9, Etichetta10, FLTracciabilita, Varieta, Origine, Categoria, Calibro,
        Nota, TimeStampCol)
    VALUES (IDArt, IDArtCodCassa, ufnCodStatoInserimento(CodStato), IDBancoBilancia, CodTipo, Codice, CodTasto, Descrizione,
        Prezzo, ScontoVal, GGConservazione, CodLayout, Tara, Etichetta1, Etichetta2, Etichetta3, Etichetta4, Etichetta5,
        Etichetta6, Etichetta7, Etichetta8, Etichetta9, Etichetta10, FLTracciabilita, Varieta, Origine, Categoria, Calibro,
        Nota, TimeStampCol);
    SET IDArtCodBilancia = LAST_INSERT_ID();
END//

CREATE PROCEDURE uspUpdArtCodBilancia(
    IN IDArtCodBilancia INT,
    IN IDArt INT, IN IDArtCodCassa INT, IN CodStato TINYINT UNSIGNED, IN IDBancoBilancia INT, IN CodTipo TINYINT UNSIGNED,
    IN Codice VARCHAR(20), IN CodTasto SMALLINT, IN Descrizione VARCHAR(100), IN Prezzo DECIMAL(18,4), IN ScontoVal DECIMAL(18,4),
    IN GGConservazione SMALLINT, IN CodLayout SMALLINT, IN Tara DECIMAL(18,3),
    IN Etichetta1 VARCHAR(100), IN Etichetta2 VARCHAR(100), IN Etichetta3 VARCHAR(100), IN Etichetta4 VARCHAR(100),
    IN Etichetta5 VARCHAR(100), IN Etichetta6 VARCHAR(100), IN Etichetta7 VARCHAR(100), IN Etichetta8 VARCHAR(100),
    IN Etichetta9 VARCHAR(100), IN Etichetta10 VARCHAR(100), IN FLTracciabilita BOOL, IN Varieta VARCHAR(50),
    IN Origine VARCHAR(50), IN Categoria VARCHAR(50), IN Calibro VARCHAR(50), IN Nota TEXT,
    IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE vStato TINYINT UNSIGNED;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT b.TimeStampCol, b.CodStato INTO vVersione, vStato FROM Articolo_CodiciBilancia b
    WHERE b.IDArtCodBilancia = IDArtCodBilancia FOR UPDATE;
    CALL uspVerificaVersione('Articolo_CodiciBilancia', CONCAT('IDArtCodBilancia ', IDArtCodBilancia), vVersione, OriginalTimeStampCol);
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Articolo_CodiciBilancia b WHERE b.Codice = Codice AND b.IDBancoBilancia = IDBancoBilancia
                                                                   AND b.IDArtCodBilancia <> IDArtCodBilancia),
                    CONCAT('Articolo_CodiciBilancia Codice ', Codice, ' IDBancoBilancia ', IDBancoBilancia, ': codice gia'' utilizzato'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Articolo_CodiciBilancia b SET b.IDArt = IF(IDArt = -1, b.IDArt, IDArt), b.IDArtCodCassa = IDArtCodCassa,
        b.CodStato = ufnCodStatoAggiornamento(CodStato, vStato), b.IDBancoBilancia = IDBancoBilancia, b.CodTipo = CodTipo,
        b.Codice = Codice, b.CodTasto = CodTasto, b.Descrizione = Descrizione, b.Prezzo = Prezzo, b.ScontoVal = ScontoVal,
        b.GGConservazione = GGConservazione, b.CodLayout = CodLayout, b.Tara = Tara, b.Etichetta1 = Etichetta1,
        b.Etichetta2 = Etichetta2, b.Etichetta3 = Etichetta3, b.Etichetta4 = Etichetta4, b.Etichetta5 = Etichetta5,
        b.Etichetta6 = Etichetta6, b.Etichetta7 = Etichetta7, b.Etichetta8 = Etichetta8, b.Etichetta9 = Etichetta9,
        b.Etichetta10 = Etichetta10, b.FLTracciabilita = FLTracciabilita, b.Varieta = Varieta, b.Origine = Origine,
        b.Categoria = Categoria, b.Calibro = Calibro, b.Nota = Nota, b.TimeStampCol = TimeStampCol
    WHERE b.IDArtCodBilancia = IDArtCodBilancia;
    COMMIT;
END//

CREATE PROCEDURE uspDelArtCodBilancia(IN IDArtCodBilancia INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE vStato TINYINT UNSIGNED;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT b.TimeStampCol, b.CodStato INTO vVersione, vStato FROM Articolo_CodiciBilancia b
    WHERE b.IDArtCodBilancia = IDArtCodBilancia FOR UPDATE;
    CALL uspVerificaVersione('Articolo_CodiciBilancia', CONCAT('IDArtCodBilancia ', IDArtCodBilancia), vVersione, TimeStampCol);
    IF vStato = 4 THEN
        DELETE FROM Articolo_CodiciBilancia WHERE Articolo_CodiciBilancia.IDArtCodBilancia = IDArtCodBilancia;
    ELSE
        UPDATE Articolo_CodiciBilancia b SET b.CodStato = 2, b.TimeStampCol = NEXT VALUE FOR seqTimeStampCol
        WHERE b.IDArtCodBilancia = IDArtCodBilancia;
    END IF;
    COMMIT;
END//

CREATE PROCEDURE uspResetCodStatoArticoloCodiceBilancia(IN IDArtCodBilancia INT)
BEGIN
    DELETE FROM Articolo_CodiciBilancia
    WHERE Articolo_CodiciBilancia.IDArtCodBilancia = IDArtCodBilancia AND Articolo_CodiciBilancia.CodStato = 2;
    UPDATE Articolo_CodiciBilancia b SET b.CodStato = 0 WHERE b.IDArtCodBilancia = IDArtCodBilancia AND b.CodStato IN (1, 4, 98, 99);
END//

-- Insert-or-update of the price row of an article in a cluster.
CREATE PROCEDURE uspInsArtPrzVendCluster(
    IN IDClusterPrezzi INT, IN IDArt INT, IN PrezzoAcq DECIMAL(18,4),
    IN PrezzoVend DECIMAL(18,4), IN PrezzoVendIvato DECIMAL(18,4), IN PrezzoVend2 DECIMAL(18,4), IN PrezzoVendIvato2 DECIMAL(18,4),
    IN PrezzoVend3 DECIMAL(18,4), IN PrezzoVendIvato3 DECIMAL(18,4), IN PrezzoVend4 DECIMAL(18,4), IN PrezzoVendIvato4 DECIMAL(18,4),
    IN PrezzoVend5 DECIMAL(18,4), IN PrezzoVendIvato5 DECIMAL(18,4), IN CodStatoAssortimento SMALLINT,
    IN PrezzoVendConsigliato DECIMAL(18,4), IN PrezzoVendConsigliatoData DATETIME, IN PrezzoVendConsigliatoCodApplicazione SMALLINT,
    OUT TimeStampCol BIGINT, OUT IDArtPrezzoVendCluster INT)
BEGIN
    CALL uspRifiuta(IDClusterPrezzi = -1 OR IDArt = -1,
                    CONCAT('Articolo_PrezzoVendCluster IDClusterPrezzi ', IDClusterPrezzi, ' IDArt ', IDArt, ': chiave non valida'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_PrezzoVendCluster (IDClusterPrezzi, IDArt, PrezzoAcq, PrezzoVend, PrezzoVendIvato, PrezzoVend2,
        PrezzoVendIvato2, PrezzoVend3, PrezzoVendIvato3, PrezzoVend4, PrezzoVendIvato4, PrezzoVend5, PrezzoVendIvato5,
        CodStatoAssortimento, PrezzoVendConsigliato, PrezzoVendConsigliatoData, PrezzoVendConsigliatoCodApplicazione,
        DataInserimento, DataModifica, TimeStampCol)
    VALUES (IDClusterPrezzi, IDArt, PrezzoAcq, PrezzoVend, PrezzoVendIvato, PrezzoVend2,
        PrezzoVendIvato2, PrezzoVend3, PrezzoVendIvato3, PrezzoVend4, PrezzoVendIvato4, PrezzoVend5, PrezzoVendIvato5,
        CodStatoAssortimento, PrezzoVendConsigliato, PrezzoVendConsigliatoData, PrezzoVendConsigliatoCodApplicazione,
        NOW(), NOW(), TimeStampCol)
    ON DUPLICATE KEY UPDATE PrezzoAcq = VALUES(PrezzoAcq), PrezzoVend = VALUES(PrezzoVend), PrezzoVendIvato = VALUES(PrezzoVendIvato),
        PrezzoVend2 = VALUES(PrezzoVend2), PrezzoVendIvato2 = VALUES(PrezzoVendIvato2), PrezzoVend3 = VALUES(PrezzoVend3),
        PrezzoVendIvato3 = VALUES(PrezzoVendIvato3), PrezzoVend4 = VALUES(PrezzoVend4), PrezzoVendIvato4 = VALUES(PrezzoVendIvato4),
        PrezzoVend5 = VALUES(PrezzoVend5), PrezzoVendIvato5 = VALUES(PrezzoVendIvato5),
        CodStatoAssortimento = VALUES(CodStatoAssortimento), PrezzoVendConsigliato = VALUES(PrezzoVendConsigliato),
        PrezzoVendConsigliatoData = VALUES(PrezzoVendConsigliatoData),
        PrezzoVendConsigliatoCodApplicazione = VALUES(PrezzoVendConsigliatoCodApplicazione),
        DataModifica = NOW(), TimeStampCol = VALUES(TimeStampCol);
    SELECT p.IDArtPrezzoVendCluster INTO IDArtPrezzoVendCluster FROM Articolo_PrezzoVendCluster p
    WHERE p.IDClusterPrezzi = IDClusterPrezzi AND p.IDArt = IDArt;
END//

CREATE PROCEDURE uspUpdArtPrzVendCluster(
    IN IDClusterPrezzi INT, IN IDArt INT, IN PrezzoAcq DECIMAL(18,4),
    IN PrezzoVend DECIMAL(18,4), IN PrezzoVendIvato DECIMAL(18,4), IN PrezzoVend2 DECIMAL(18,4), IN PrezzoVendIvato2 DECIMAL(18,4),
    IN PrezzoVend3 DECIMAL(18,4), IN PrezzoVendIvato3 DECIMAL(18,4), IN PrezzoVend4 DECIMAL(18,4), IN PrezzoVendIvato4 DECIMAL(18,4),
    IN PrezzoVend5 DECIMAL(18,4), IN PrezzoVendIvato5 DECIMAL(18,4), IN CodStatoAssortimento SMALLINT,
    IN PrezzoVendConsigliato DECIMAL(18,4), IN PrezzoVendConsigliatoData DATETIME, IN PrezzoVendConsigliatoCodApplicazione SMALLINT,
    IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT p.TimeStampCol INTO vVersione FROM Articolo_PrezzoVendCluster p
    WHERE p.IDClusterPrezzi = IDClusterPrezzi AND p.IDArt = IDArt FOR UPDATE;
    CALL uspVerificaVersione('Articolo_PrezzoVendCluster', CONCAT('IDClusterPrezzi ', IDClusterPrezzi, ' IDArt ', IDArt),
                             vVersione, OriginalTimeStampCol);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Articolo_PrezzoVendCluster p SET p.PrezzoAcq = PrezzoAcq, p.PrezzoVend = PrezzoVend, p.PrezzoVendIvato = PrezzoVendIvato,
        p.PrezzoVend2 = PrezzoVend2, p.PrezzoVendIvato2 = PrezzoVendIvato2, p.PrezzoVend3 = PrezzoVend3,
        p.PrezzoVendIvato3 = PrezzoVendIvato3, p.PrezzoVend4 = PrezzoVend4, p.PrezzoVendIvato4 = PrezzoVendIvato4,
        p.PrezzoVend5 = PrezzoVend5, p.PrezzoVendIvato5 = PrezzoVendIvato5, p.CodStatoAssortimento = CodStatoAssortimento,
        p.PrezzoVendConsigliato = PrezzoVendConsigliato, p.PrezzoVendConsigliatoData = PrezzoVendConsigliatoData,
        p.PrezzoVendConsigliatoCodApplicazione = PrezzoVendConsigliatoCodApplicazione, p.DataModifica = NOW(),
        p.TimeStampCol = TimeStampCol
    WHERE p.IDClusterPrezzi = IDClusterPrezzi AND p.IDArt = IDArt;
    COMMIT;
END//

-- Price management after a purchase document: one row per listed article (CodTipo 1) and one per till
-- code of those articles with its own price (CodTipo 2), typed for the caller's relations.
CREATE PROCEDURE uspGetInfoGestionePrzVendArtDoc(IN IDClusterPrezzi INT, IN IDArts TEXT)
BEGIN
    DROP TEMPORARY TABLE IF EXISTS tmpInfoGestionePrzVend;
    CREATE TEMPORARY TABLE tmpInfoGestionePrzVend (
        IDArt INT NOT NULL, IDClusterPrezzi INT NOT NULL, CodTipo INT NOT NULL, IDArtCodCassa INT NOT NULL, NumPezzi INT NOT NULL,
        Codice VARCHAR(20) NOT NULL, DescrArt VARCHAR(100) NOT NULL, DataUltimoAcqAssoluta DATETIME NOT NULL,
        PrezzoAcq DECIMAL(18,4) NOT NULL, PrezzoVend DECIMAL(18,4) NOT NULL, PrezzoVendIvato DECIMAL(18,4) NOT NULL,
        PercRicarico DECIMAL(18,4) NOT NULL, PercMargine DECIMAL(18,4) NOT NULL,
        PrezzoVend2 DECIMAL(18,4) NOT NULL, PrezzoVend3 DECIMAL(18,4) NOT NULL, PrezzoVend4 DECIMAL(18,4) NOT NULL, PrezzoVend5 DECIMAL(18,4) NOT NULL,
        PrezzoVendIvato2 DECIMAL(18,4) NOT NULL, PrezzoVendIvato3 DECIMAL(18,4) NOT NULL, PrezzoVendIvato4 DECIMAL(18,4) NOT NULL,
        PrezzoVendIvato5 DECIMAL(18,4) NOT NULL,
        PercRicarico2 DECIMAL(18,4) NOT NULL, PercRicarico3 DECIMAL(18,4) NOT NULL, PercRicarico4 DECIMAL(18,4) NOT NULL,
        PercRicarico5 DECIMAL(18,4) NOT NULL,
        PercMargine2 DECIMAL(18,4) NOT NULL, PercMargine3 DECIMAL(18,4) NOT NULL, PercMargine4 DECIMAL(18,4) NOT NULL,
        PercMargine5 DECIMAL(18,4) NOT NULL,
        AliquotaIVA DECIMAL(5,2) NOT NULL, NewPrezzoAcq DECIMAL(18,4) NOT NULL, PercDeltaPrezzoAcq DECIMAL(18,4) NOT NULL,
        PrezzoVendIvatoNew DECIMAL(18,4) NOT NULL, CodForn VARCHAR(100) NOT NULL, DescrForn VARCHAR(100) NOT NULL,
        CodArtForn VARCHAR(100) NOT NULL, InfoPrezzoAcq VARCHAR(500) NOT NULL);

    INSERT INTO tmpInfoGestionePrzVend
    SELECT a.IDArt, IDClusterPrezzi, 1, -1, 1, a.Codice, a.Descrizione,
        COALESCE((SELECT MAX(s.Data) FROM Articolo_StoricoPrezziAcq s WHERE s.IDArt = a.IDArt), '1900-01-01'),
        COALESCE(p.PrezzoAcq, 0), COALESCE(p.PrezzoVend, 0), COALESCE(p.PrezzoVendIvato, 0),
        COALESCE(p.PercRicarico, 0), COALESCE(p.PercMargine, 0),
        COALESCE(p.PrezzoVend2, 0), COALESCE(p.PrezzoVend3, 0), COALESCE(p.PrezzoVend4, 0), COALESCE(p.PrezzoVend5, 0),
        COALESCE(p.PrezzoVendIvato2, 0), COALESCE(p.PrezzoVendIvato3, 0), COALESCE(p.PrezzoVendIvato4, 0), COALESCE(p.PrezzoVendIvato5, 0),
        COALESCE(p.PercRicarico2, 0), COALESCE(p.PercRicarico3, 0), COALESCE(p.PercRicarico4, 0), COALESCE(p.PercRicarico5, 0),
        COALESCE(p.PercMargine2, 0), COALESCE(p.PercMargine3, 0), COALESCE(p.PercMargine4, 0), COALESCE(p.PercMargine5, 0),
        COALESCE(iva.Aliquota, 0), 0, 0, COALESCE(p.PrezzoVendIvato, 0), '', '', '',
        ufnInfoPrezzoAcq(IDClusterPrezzi, a.IDArt)
    FROM Articolo a
    LEFT JOIN Articolo_PrezzoVendCluster p ON p.IDArt = a.IDArt AND p.IDClusterPrezzi = IDClusterPrezzi
    LEFT JOIN AliquotaIVA iva ON iva.IDAliquotaIVA = a.IDAliquotaIVA
    WHERE FIND_IN_SET(CAST(a.IDArt AS CHAR), REPLACE(IDArts, ' ', '')) > 0;

    INSERT INTO tmpInfoGestionePrzVend
    SELECT x.IDArt, IDClusterPrezzi, 2, x.IDArtCodCassa, x.NumPezzi, x.Codice, x.DescrArt, x.DataUltimoAcqAssoluta,
        x.PrezzoAcq, x.PrezzoVend, x.PrezzoVendIvato,
        IF(x.PrezzoAcq = 0 OR x.PrezzoVend = 0, 0, ROUND((x.PrezzoVend - x.PrezzoAcq) / x.PrezzoAcq * 100, 2)),
        IF(x.PrezzoAcq = 0 OR x.PrezzoVend = 0, 0, ROUND((x.PrezzoVend - x.PrezzoAcq) / x.PrezzoVend * 100, 2)),
        0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0,
        x.AliquotaIVA, 0, 0, x.PrezzoVendIvato, '', '', '', ''
    FROM (
        SELECT t.IDArt, c.IDArtCodCassa, c.NumPezzi, c.Codice, t.DescrArt, t.DataUltimoAcqAssoluta, t.AliquotaIVA,
            ROUND(t.PrezzoAcq * c.NumPezzi, 3) AS PrezzoAcq,
            ROUND(c.Prezzo / (1 + t.AliquotaIVA / 100), 2) AS PrezzoVend,
            c.Prezzo AS PrezzoVendIvato
        FROM tmpInfoGestionePrzVend t
        JOIN Articolo_CodiciCassa c ON c.IDArt = t.IDArt AND c.Prezzo <> 0) x;

    SELECT t.* FROM tmpInfoGestionePrzVend t ORDER BY t.DescrArt, t.CodTipo, t.IDArtCodCassa;
    DROP TEMPORARY TABLE tmpInfoGestionePrzVend;
END//

-- Queues the shelf label of an article (and of its till codes that print one) for the given reasons.
CREATE PROCEDURE uspSetFlagStampaEtichetteScaffale(
    IN IDArt INT, IN NumEtichette INT,
    IN CodCausaleArtNuovo BOOL, IN CodCausaleArtVer BOOL, IN CodCausaleDescr BOOL, IN CodCausaleConfInfo BOOL,
    IN CodCausaleVarPrzVendDec BOOL, IN CodCausaleVarPrzVendInc BOOL, IN CodCausaleAccodamento BOOL,
    IN CodCausaleVarStatoAssortimento BOOL, IN CodTerminale VARCHAR(20))
BEGIN
    DECLARE vLayout INT;
    IF EXISTS (SELECT 1 FROM Articolo a WHERE a.IDArt = IDArt)
       AND (NumEtichette > 0 OR CodCausaleArtNuovo OR CodCausaleArtVer OR CodCausaleDescr OR CodCausaleConfInfo
            OR CodCausaleVarPrzVendDec OR CodCausaleVarPrzVendInc OR CodCausaleAccodamento OR CodCausaleVarStatoAssortimento) THEN
        SELECT CASE
                   WHEN a.IDLayoutEtichettaStampare <> -1 THEN a.IDLayoutEtichettaStampare
                   WHEN a.IDLayoutEtichettaOfferta <> -1 AND ufnIDOffertaDettaglioAttiva(a.IDArt) <> -1 THEN a.IDLayoutEtichettaOfferta
                   WHEN a.IDLayoutEtichettaStandard <> -1 THEN a.IDLayoutEtichettaStandard
                   ELSE ufnLayoutEtichettaDefault(1)
               END INTO vLayout
        FROM Articolo a WHERE a.IDArt = IDArt;

        UPDATE Articolo a SET
            a.CodCausaleEtichetteStampare = CONCAT(
                IF(CodCausaleArtNuovo, '1', SUBSTRING(a.CodCausaleEtichetteStampare, 1, 1)),
                IF(CodCausaleArtVer, '1', SUBSTRING(a.CodCausaleEtichetteStampare, 2, 1)),
                IF(CodCausaleDescr, '1', SUBSTRING(a.CodCausaleEtichetteStampare, 3, 1)),
                IF(CodCausaleConfInfo, '1', SUBSTRING(a.CodCausaleEtichetteStampare, 4, 1)),
                IF(CodCausaleVarPrzVendDec, '1', SUBSTRING(a.CodCausaleEtichetteStampare, 5, 1)),
                IF(CodCausaleVarPrzVendInc, '1', SUBSTRING(a.CodCausaleEtichetteStampare, 6, 1)),
                IF(CodCausaleAccodamento, '1', SUBSTRING(a.CodCausaleEtichetteStampare, 7, 1)),
                IF(CodCausaleVarStatoAssortimento, '1', SUBSTRING(a.CodCausaleEtichetteStampare, 8, 1)),
                SUBSTRING(a.CodCausaleEtichetteStampare, 9, 12)),
            a.NumEtichetteStampare = GREATEST(1, CASE WHEN NumEtichette > 0 THEN NumEtichette
                                                      WHEN a.NumEtichetteStampare > 0 THEN a.NumEtichetteStampare
                                                      ELSE a.NumEtichetteStandard END),
            a.IDLayoutEtichettaStampare = vLayout
        WHERE a.IDArt = IDArt;

        IF COALESCE(CodTerminale, '') <> '' THEN
            UPDATE Articolo a SET a.EtichetteCodTerm = CodTerminale,
                a.OrdEtichetteFlussoTerm = 1 + (SELECT COALESCE(MAX(t.OrdEtichetteFlussoTerm), 0) FROM Articolo t
                                                WHERE t.EtichetteCodTerm = CodTerminale)
            WHERE a.IDArt = IDArt;
        END IF;

        UPDATE Articolo_CodiciCassa c SET
            c.NumEtichetteStampare = GREATEST(1, CASE WHEN NumEtichette > 0 THEN NumEtichette
                                                      WHEN c.NumEtichetteStampare > 0 THEN c.NumEtichetteStampare
                                                      ELSE c.NumEtichetteStandard END),
            c.IDLayoutEtichettaStampare = CASE WHEN c.IDLayoutEtichettaStampare <> -1 THEN c.IDLayoutEtichettaStampare
                                               WHEN c.IDLayoutEtichettaStandard <> -1 THEN c.IDLayoutEtichettaStandard
                                               ELSE vLayout END
        WHERE c.IDArt = IDArt AND c.FLEtichettaScaffale = 1;
    END IF;
END//

CREATE PROCEDURE uspSetFlagStampaEtichetteProdotto(IN IDArt INT, IN NumEtichette INT)
BEGIN
    UPDATE Articolo a SET a.NumEtichetteProdottoStampare = IF(NumEtichette > 0, NumEtichette, 1),
        a.IDLayoutEtichettaProdottoStampare = IF(a.IDLayoutEtichettaProdotto <> -1, a.IDLayoutEtichettaProdotto, ufnLayoutEtichettaDefault(3)),
        a.IDLottoEtichettaProdottoStampare = -1
    WHERE a.IDArt = IDArt;
END//

CREATE PROCEDURE uspSetFlagStampaEtichetteProdottoLotto(IN IDArt INT, IN NumEtichette INT, IN IDLotto BIGINT)
BEGIN
    UPDATE Articolo a SET a.NumEtichetteProdottoStampare = IF(NumEtichette > 0, NumEtichette, 1),
        a.IDLayoutEtichettaProdottoStampare = IF(a.IDLayoutEtichettaLotto <> -1, a.IDLayoutEtichettaLotto, ufnLayoutEtichettaDefault(4)),
        a.IDLottoEtichettaProdottoStampare = IDLotto
    WHERE a.IDArt = IDArt;
END//

-- The offer labels of the listed offers: one row per line and covered article.
CREATE PROCEDURE uspRptStampaEtichetteOfferta(IN IDOffertaTestate TEXT)
BEGIN
    SELECT r.*, COALESCE(l.Codice, '') AS CodLayoutEtichettaStampare, COALESCE(l.Descrizione, '') AS DescrLayoutEtichettaStampare
    FROM (
        SELECT t.IDOffertaTestata, t.Codice AS CodOfferta, t.Descrizione AS DescrOfferta,
            IF(d.DataInizio = '1900-01-01', t.DataInizio, d.DataInizio) AS DataInizio,
            IF(d.DataInizio = '1900-01-01', t.DataFine, d.DataFine) AS DataFine,
            d.IDOffertaDettaglio, d.CodTipo, ufnDecodifica('TipoOffertaDettaglio', d.CodTipo) AS DescrTipo,
            a.IDArt, a.Codice, a.Descrizione, a.DescrEtichettaRiga1, a.DescrEtichettaRiga2,
            IF(d.CodTipoEntitaAnag = 1, COALESCE((SELECT c.Codice FROM Articolo_CodiciCassa c WHERE c.IDArtCodCassa = d.IDEntitaAnag), ''),
               a.UltimoCodiceCassa) AS CodiceCassa,
            COALESCE(p.PrezzoVendIvato, 0) AS PrezzoVendIvato,
            d.PrezzoVend AS PrezzoVendOfferta,
            IF(a.IDLayoutEtichettaOfferta <> -1, a.IDLayoutEtichettaOfferta, ufnLayoutEtichettaDefault(2)) AS IDLayoutEtichettaStampare,
            CAST(GREATEST(a.NumEtichetteOfferta, 1) AS INT) AS NumEtichetteStampare
        FROM viewOffertaDettaglio_Articoli o
        JOIN OffertaTestata t ON t.IDOffertaTestata = o.IDOffertaTestata
        JOIN OffertaDettaglio d ON d.IDOffertaDettaglio = o.IDOffertaDettaglio
        JOIN viewArticolo a ON a.IDArt = o.IDArt
        LEFT JOIN Articolo_PrezzoVendCluster p ON p.IDArt = a.IDArt AND p.IDClusterPrezzi = t.IDClusterPrezzi
        WHERE FIND_IN_SET(CAST(t.IDOffertaTestata AS CHAR), REPLACE(IDOffertaTestate, ' ', '')) > 0
          AND d.CodStato NOT IN (2, 3)) r
    LEFT JOIN LayoutEtichetta l ON l.IDLayoutEtichetta = r.IDLayoutEtichettaStampare
    ORDER BY r.IDOffertaTestata, r.Descrizione;
END//

-- ---------------------------------------------------------------------------------------------------
-- Area 3: offers and per-store data
-- ---------------------------------------------------------------------------------------------------

CREATE PROCEDURE uspInsOffertaTestata(
    IN IDClusterPrezzi INT, IN IDPVAttivazione VARCHAR(1000), IN Codice VARCHAR(20), IN CodStato SMALLINT,
    IN Descrizione VARCHAR(100), IN IDCategoriaTessFid INT, IN IDRaccoltaFid INT, IN DataInizio DATETIME, IN DataFine DATETIME,
    IN CodGGAttivazione TINYINT UNSIGNED, IN IDTipoOfferta INT, IN IDPromo INT, IN Nota TEXT,
    OUT TimeStampCol BIGINT, OUT IDOffertaTestata INT)
BEGIN
    CALL uspRifiuta(TRIM(Codice) <> '' AND EXISTS (SELECT 1 FROM OffertaTestata t WHERE t.Codice = Codice),
                    CONCAT('OffertaTestata Codice ', Codice, ': codice gia'' utilizzato'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO OffertaTestata (IDClusterPrezzi, IDPVAttivazione, Codice, CodStato, Descrizione, IDCategoriaTessFid, IDRaccoltaFid,
        DataInizio, DataFine, CodGGAttivazione, IDTipoOfferta, IDPromo, Nota, TimeStampCol)
    VALUES (IDClusterPrezzi, ufnPulisciLista(IDPVAttivazione, '|'), Codice, CodStato, Descrizione, IDCategoriaTessFid, IDRaccoltaFid,
        DATE(DataInizio), DATE(DataFine), CodGGAttivazione, IDTipoOfferta, IDPromo, Nota, TimeStampCol);
    SET IDOffertaTestata = LAST_INSERT_ID();
END//

CREATE PROCEDURE uspUpdOffertaTestata(
    IN IDOffertaTestata INT,
    IN IDClusterPrezzi INT, IN IDPVAttivazione VARCHAR(1000), IN Codice VARCHAR(20), IN CodStato SMALLINT,
    IN Descrizione VARCHAR(100), IN IDCategoriaTessFid INT, IN IDRaccoltaFid INT, IN DataInizio DATETIME, IN DataFine DATETIME,
    IN CodGGAttivazione TINYINT UNSIGNED, IN IDTipoOfferta INT, IN IDPromo INT, IN Nota TEXT,
    IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT t.TimeStampCol INTO vVersione FROM OffertaTestata t WHERE t.IDOffertaTestata = IDOffertaTestata FOR UPDATE;
    CALL uspVerificaVersione('OffertaTestata', CONCAT('IDOffertaTestata ', IDOffertaTestata), vVersione, OriginalTimeStampCol);
    CALL uspRifiuta(TRIM(Codice) <> '' AND EXISTS (SELECT 1 FROM OffertaTestata t WHERE t.Codice = Codice
                                                                                  AND t.IDOffertaTestata <> IDOffertaTestata),
                    CONCAT('OffertaTestata Codice ', Codice, ': codice gia'' utilizzato'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE OffertaTestata t SET t.IDClusterPrezzi = IDClusterPrezzi, t.IDPVAttivazione = ufnPulisciLista(IDPVAttivazione, '|'),
        t.Codice = Codice, t.CodStato = CodStato, t.Descrizione = Descrizione, t.IDCategoriaTessFid = IDCategoriaTessFid,
        t.IDRaccoltaFid = IDRaccoltaFid, t.DataInizio = DATE(DataInizio), t.DataFine = DATE(DataFine),
        t.CodGGAttivazione = CodGGAttivazione, t.IDTipoOfferta = IDTipoOfferta, t.IDPromo = IDPromo, t.Nota = Nota,
        t.TimeStampCol = TimeStampCol
    WHERE t.IDOffertaTestata = IDOffertaTestata;
    COMMIT;
END//

-- A header not yet on the tills (0, 1, 98) goes with its lines; an active one (2, 3) is to be deactivated (4).
CREATE PROCEDURE uspDelOffertaTestata(IN IDOffertaTestata INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE vStato SMALLINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT t.TimeStampCol, t.CodStato INTO vVersione, vStato FROM OffertaTestata t WHERE t.IDOffertaTestata = IDOffertaTestata FOR UPDATE;
    CALL uspVerificaVersione('OffertaTestata', CONCAT('IDOffertaTestata ', IDOffertaTestata), vVersione, TimeStampCol);
    IF vStato IN (0, 1, 98) THEN
        DELETE FROM OffertaDettaglio WHERE OffertaDettaglio.IDOffertaTestata = IDOffertaTestata;
        DELETE FROM OffertaTestata WHERE OffertaTestata.IDOffertaTestata = IDOffertaTestata;
    ELSEIF vStato IN (2, 3) THEN
        UPDATE OffertaTestata t SET t.CodStato = 4, t.TimeStampCol = NEXT VALUE FOR seqTimeStampCol
        WHERE t.IDOffertaTestata = IDOffertaTestata;
    END IF;
    COMMIT;
END//

-- An active header whose lines change is sent again (2 becomes 3); its version is left as it is.
CREATE PROCEDURE uspSegnalaVariazioneOfferta(pIDOffertaTestata INT)
BEGIN
    UPDATE OffertaTestata t SET t.CodStato = 3 WHERE t.IDOffertaTestata = pIDOffertaTestata AND t.CodStato = 2;
END//

CREATE PROCEDURE uspInsOffertaDettaglio(
    IN IDOffertaTestata INT, IN CodTipo SMALLINT, IN CodStato SMALLINT, IN CodTipoEntitaAnag TINYINT UNSIGNED, IN IDEntitaAnag INT,
    IN Descrizione VARCHAR(100), IN DataInizio DATETIME, IN DataFine DATETIME, IN PrezzoVend DECIMAL(18,4), IN CodTipoValAtt SMALLINT,
    IN ValAtt DECIMAL(18,4), IN ValAttStep DECIMAL(18,4), IN SogliaAtt DECIMAL(18,4), IN SogliaSubtotale DECIMAL(18,4),
    IN ValRicompensa DECIMAL(18,4), IN CodiceMIX INT, IN ValAtt2 DECIMAL(18,4), IN ValRicompensa2 DECIMAL(18,4),
    IN ValAtt3 DECIMAL(18,4), IN ValRicompensa3 DECIMAL(18,4), IN ValAtt4 DECIMAL(18,4), IN ValRicompensa4 DECIMAL(18,4),
    IN Nota TEXT, OUT TimeStampCol BIGINT, OUT IDOffertaDettaglio INT)
BEGIN
    DECLARE vCodOffertaCassa SMALLINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    CALL uspRifiuta(EXISTS (SELECT 1 FROM OffertaDettaglio d WHERE d.IDOffertaTestata = IDOffertaTestata
                                                             AND d.CodTipoEntitaAnag = CodTipoEntitaAnag AND d.IDEntitaAnag = IDEntitaAnag),
                    CONCAT('OffertaDettaglio IDOffertaTestata ', IDOffertaTestata, ' CodTipoEntitaAnag ', CodTipoEntitaAnag,
                           ' IDEntitaAnag ', IDEntitaAnag, ': riga gia'' presente'));
    SELECT MIN(n.Numero) INTO vCodOffertaCassa FROM (
        SELECT 1 AS Numero UNION ALL SELECT d.CodOffertaCassa + 1 FROM OffertaDettaglio d WHERE d.CodOffertaCassa > 0) n
    WHERE NOT EXISTS (SELECT 1 FROM OffertaDettaglio d WHERE d.CodOffertaCassa = n.Numero);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO OffertaDettaglio (IDOffertaTestata, CodTipo, CodStato, CodTipoEntitaAnag, IDEntitaAnag, Descrizione, DataInizio, DataFine,
        PrezzoVend, CodTipoValAtt, ValAtt, ValAttStep, SogliaAtt, SogliaSubtotale, ValRicompensa, CodOffertaCassa, CodiceMIX,
        ValAtt2, ValRicompensa2, ValAtt3, ValRicompensa3, ValAtt4, ValRicompensa4, Nota, TimeStampCol)
    VALUES (IDOffertaTestata, CodTipo, ufnCodStatoInserimento(CodStato), CodTipoEntitaAnag, IDEntitaAnag, Descrizione, DataInizio, DataFine,
        PrezzoVend, CodTipoValAtt, ValAtt, ValAttStep, SogliaAtt, SogliaSubtotale, ValRicompensa, vCodOffertaCassa, CodiceMIX,
        ValAtt2, ValRicompensa2, ValAtt3, ValRicompensa3, ValAtt4, ValRicompensa4, Nota, TimeStampCol);
    SET IDOffertaDettaglio = LAST_INSERT_ID();
    CALL uspSegnalaVariazioneOfferta(IDOffertaTestata);
    COMMIT;
END//

CREATE PROCEDURE uspUpdOffertaDettaglio(
    IN IDOffertaDettaglio INT,
    IN IDOffertaTestata INT, IN CodTipo SMALLINT, IN CodStato SMALLINT, IN CodTipoEntitaAnag TINYINT UNSIGNED, IN IDEntitaAnag INT,
    IN Descrizione VARCHAR(100), IN DataInizio DATETIME, IN DataFine DATETIME, IN PrezzoVend DECIMAL(18,4), IN CodTipoValAtt SMALLINT,
    IN ValAtt DECIMAL(18,4), IN ValAttStep DECIMAL(18,4), IN SogliaAtt DECIMAL(18,4), IN SogliaSubtotale DECIMAL(18,4),
    IN ValRicompensa DECIMAL(18,4), IN CodiceMIX INT, IN ValAtt2 DECIMAL(18,4), IN ValRicompensa2 DECIMAL(18,4),
    IN ValAtt3 DECIMAL(18,4), IN ValRicompensa3 DECIMAL(18,4), IN ValAtt4 DECIMAL(18,4), IN ValRicompensa4 DECIMAL(18,4),
    IN Nota TEXT, IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE vStato SMALLINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT d.TimeStampCol, d.CodStato INTO vVersione, vStato FROM OffertaDettaglio d WHERE d.IDOffertaDettaglio = IDOffertaDettaglio FOR UPDATE;
    CALL uspVerificaVersione('OffertaDettaglio', CONCAT('IDOffertaDettaglio ', IDOffertaDettaglio), vVersione, OriginalTimeStampCol);
    CALL uspRifiuta(EXISTS (SELECT 1 FROM OffertaDettaglio d WHERE d.IDOffertaTestata = IDOffertaTestata
                                                             AND d.CodTipoEntitaAnag = CodTipoEntitaAnag AND d.IDEntitaAnag = IDEntitaAnag
                                                             AND d.IDOffertaDettaglio <> IDOffertaDettaglio),
                    CONCAT('OffertaDettaglio IDOffertaTestata ', IDOffertaTestata, ' CodTipoEntitaAnag ', CodTipoEntitaAnag,
                           ' IDEntitaAnag ', IDEntitaAnag, ': riga gia'' presente'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE OffertaDettaglio d SET d.IDOffertaTestata = IDOffertaTestata, d.CodTipo = CodTipo,
        d.CodStato = ufnCodStatoAggiornamento(CodStato, vStato), d.CodTipoEntitaAnag = CodTipoEntitaAnag,
        d.IDEntitaAnag = IDEntitaAnag, d.Descrizione = Descrizione, d.DataInizio = DataInizio, d.DataFine = DataFine,
        d.PrezzoVend = PrezzoVend, d.CodTipoValAtt = CodTipoValAtt, d.ValAtt = ValAtt, d.ValAttStep = ValAttStep,
        d.SogliaAtt = SogliaAtt, d.SogliaSubtotale = SogliaSubtotale, d.ValRicompensa = ValRicompensa, d.CodiceMIX = CodiceMIX,
        d.ValAtt2 = ValAtt2, d.ValRicompensa2 = ValRicompensa2, d.ValAtt3 = ValAtt3, d.ValRicompensa3 = ValRicompensa3,
        d.ValAtt4 = ValAtt4, d.ValRicompensa4 = ValRicompensa4, d.Nota = Nota, d.TimeStampCol = TimeStampCol
    WHERE d.IDOffertaDettaglio = IDOffertaDettaglio;
    CALL uspSegnalaVariazioneOfferta(IDOffertaTestata);
    COMMIT;
END//

CREATE PROCEDURE uspDelOffertaDettaglio(IN IDOffertaDettaglio INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE vStato SMALLINT;
    DECLARE vTestata INT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT d.TimeStampCol, d.CodStato, d.IDOffertaTestata INTO vVersione, vStato, vTestata
    FROM OffertaDettaglio d WHERE d.IDOffertaDettaglio = IDOffertaDettaglio FOR UPDATE;
    CALL uspVerificaVersione('OffertaDettaglio', CONCAT('IDOffertaDettaglio ', IDOffertaDettaglio), vVersione, TimeStampCol);
    IF vStato = 4 THEN
        DELETE FROM OffertaDettaglio WHERE OffertaDettaglio.IDOffertaDettaglio = IDOffertaDettaglio;
    ELSE
        UPDATE OffertaDettaglio d SET d.CodStato = 2, d.TimeStampCol = NEXT VALUE FOR seqTimeStampCol
        WHERE d.IDOffertaDettaglio = IDOffertaDettaglio;
    END IF;
    CALL uspSegnalaVariazioneOfferta(vTestata);
    COMMIT;
END//

CREATE PROCEDURE uspResetCodStatoOffertaDettaglio(IN IDOffertaDettaglio INT)
BEGIN
    DELETE FROM OffertaDettaglio WHERE OffertaDettaglio.IDOffertaDettaglio = IDOffertaDettaglio AND OffertaDettaglio.CodStato = 2;
    UPDATE OffertaDettaglio d SET d.CodStato = 0 WHERE d.IDOffertaDettaglio = IDOffertaDettaglio AND d.CodStato IN (1, 4, 98, 99);
END//

-- Insert-or-update of an article's settings in a store.
CREATE PROCEDURE uspInsArtPV(IN IDArt INT, IN IDPV INT, IN ScortaMin DECIMAL(18,3), IN ScortaMax DECIMAL(18,3),
                             IN DataInventario DATETIME, OUT TimeStampCol BIGINT, OUT IDArtPV INT)
BEGIN
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_PuntoVendita (IDArt, IDPV, ScortaMin, ScortaMax, DataInventario, TimeStampCol)
    VALUES (IDArt, IDPV, ScortaMin, ScortaMax, DataInventario, TimeStampCol)
    ON DUPLICATE KEY UPDATE ScortaMin = VALUES(ScortaMin), ScortaMax = VALUES(ScortaMax),
        DataInventario = VALUES(DataInventario), TimeStampCol = VALUES(TimeStampCol);
    SELECT p.IDArtPV INTO IDArtPV FROM Articolo_PuntoVendita p WHERE p.IDArt = IDArt AND p.IDPV = IDPV;
END//

CREATE PROCEDURE uspUpdArtPV(IN IDArtPV INT, IN IDArt INT, IN IDPV INT, IN ScortaMin DECIMAL(18,3), IN ScortaMax DECIMAL(18,3),
                             IN DataInventario DATETIME, IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT p.TimeStampCol INTO vVersione FROM Articolo_PuntoVendita p WHERE p.IDArtPV = IDArtPV FOR UPDATE;
    CALL uspVerificaVersione('Articolo_PuntoVendita', CONCAT('IDArtPV ', IDArtPV), vVersione, OriginalTimeStampCol);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Articolo_PuntoVendita p SET p.ScortaMin = ScortaMin, p.ScortaMax = ScortaMax, p.DataInventario = DataInventario,
        p.TimeStampCol = TimeStampCol
    WHERE p.IDArtPV = IDArtPV;
    COMMIT;
END//

CREATE PROCEDURE uspDelArtPV(IN IDArtPV INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT p.TimeStampCol INTO vVersione FROM Articolo_PuntoVendita p WHERE p.IDArtPV = IDArtPV FOR UPDATE;
    CALL uspVerificaVersione('Articolo_PuntoVendita', CONCAT('IDArtPV ', IDArtPV), vVersione, TimeStampCol);
    DELETE FROM Articolo_PuntoVendita WHERE Articolo_PuntoVendita.IDArtPV = IDArtPV;
    COMMIT;
END//

CREATE PROCEDURE uspInsArtPVHoReCa(
    IN IDPV INT, IN IDArt INT, IN FLAttivo BOOL, IN FLAbilitaGestGiacenze BOOL, IN FLTastoColoriPersonalizzati BOOL,
    IN TastoColoreSfondo INT, IN TastoColoreCarattere INT, IN FLPreferitiBAR BOOL, IN FLPreferitiTavoli BOOL,
    IN FLPreferitiPalmari BOOL, IN IDHoReCaCentroPrep INT, IN IDHoReCaCentroPrep2 INT, IN IDHoReCaReparto INT,
    IN CodTipoCalcoloPrezzoArtCombinazione SMALLINT, IN MaxGustiArtCombinazione TINYINT UNSIGNED,
    OUT TimeStampCol BIGINT, OUT IDArtPVHoReCa INT)
BEGIN
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Articolo_PuntoVendita_HoReCa h WHERE h.IDPV = IDPV AND h.IDArt = IDArt),
                    CONCAT('Articolo_PuntoVendita_HoReCa IDPV ', IDPV, ' IDArt ', IDArt, ': riga gia'' presente'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_PuntoVendita_HoReCa (IDPV, IDArt, FLAttivo, FLAbilitaGestGiacenze, FLTastoColoriPersonalizzati,
        TastoColoreSfondo, TastoColoreCarattere, FLPreferitiBAR, FLPreferitiTavoli, FLPreferitiPalmari, IDHoReCaCentroPrep,
        IDHoReCaCentroPrep2, IDHoReCaReparto, CodTipoCalcoloPrezzoArtCombinazione, MaxGustiArtCombinazione, TimeStampCol)
    VALUES (IDPV, IDArt, FLAttivo, FLAbilitaGestGiacenze, FLTastoColoriPersonalizzati,
        TastoColoreSfondo, TastoColoreCarattere, FLPreferitiBAR, FLPreferitiTavoli, FLPreferitiPalmari, IDHoReCaCentroPrep,
        IDHoReCaCentroPrep2, IDHoReCaReparto, CodTipoCalcoloPrezzoArtCombinazione, MaxGustiArtCombinazione, TimeStampCol);
    SET IDArtPVHoReCa = LAST_INSERT_ID();
END//

CREATE PROCEDURE uspUpdArtPVHoReCa(
    IN IDArtPVHoReCa INT, IN IDPV INT, IN IDArt INT, IN FLAttivo BOOL, IN FLAbilitaGestGiacenze BOOL,
    IN FLTastoColoriPersonalizzati BOOL, IN TastoColoreSfondo INT, IN TastoColoreCarattere INT, IN FLPreferitiBAR BOOL,
    IN FLPreferitiTavoli BOOL, IN FLPreferitiPalmari BOOL, IN IDHoReCaCentroPrep INT, IN IDHoReCaCentroPrep2 INT,
    IN IDHoReCaReparto INT, IN CodTipoCalcoloPrezzoArtCombinazione SMALLINT, IN MaxGustiArtCombinazione TINYINT UNSIGNED,
    IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT h.TimeStampCol INTO vVersione FROM Articolo_PuntoVendita_HoReCa h WHERE h.IDArtPVHoReCa = IDArtPVHoReCa FOR UPDATE;
    CALL uspVerificaVersione('Articolo_PuntoVendita_HoReCa', CONCAT('IDArtPVHoReCa ', IDArtPVHoReCa), vVersione, OriginalTimeStampCol);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Articolo_PuntoVendita_HoReCa h SET h.IDPV = IDPV, h.IDArt = IDArt, h.FLAttivo = FLAttivo,
        h.FLAbilitaGestGiacenze = FLAbilitaGestGiacenze, h.FLTastoColoriPersonalizzati = FLTastoColoriPersonalizzati,
        h.TastoColoreSfondo = TastoColoreSfondo, h.TastoColoreCarattere = TastoColoreCarattere, h.FLPreferitiBAR = FLPreferitiBAR,
        h.FLPreferitiTavoli = FLPreferitiTavoli, h.FLPreferitiPalmari = FLPreferitiPalmari, h.IDHoReCaCentroPrep = IDHoReCaCentroPrep,
        h.IDHoReCaCentroPrep2 = IDHoReCaCentroPrep2, h.IDHoReCaReparto = IDHoReCaReparto,
        h.CodTipoCalcoloPrezzoArtCombinazione = CodTipoCalcoloPrezzoArtCombinazione,
        h.MaxGustiArtCombinazione = MaxGustiArtCombinazione, h.TimeStampCol = TimeStampCol
    WHERE h.IDArtPVHoReCa = IDArtPVHoReCa;
    COMMIT;
END//

CREATE PROCEDURE uspDelArtPVHoReCa(IN IDArtPVHoReCa INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE vIDPV INT;
    DECLARE vIDArt INT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT h.TimeStampCol, h.IDPV, h.IDArt INTO vVersione, vIDPV, vIDArt
    FROM Articolo_PuntoVendita_HoReCa h WHERE h.IDArtPVHoReCa = IDArtPVHoReCa FOR UPDATE;
    CALL uspVerificaVersione('Articolo_PuntoVendita_HoReCa', CONCAT('IDArtPVHoReCa ', IDArtPVHoReCa), vVersione, TimeStampCol);
    DELETE FROM Articolo_PuntoVendita_HoReCaArtComposto WHERE IDPV = vIDPV AND IDArt = vIDArt;
    DELETE FROM Articolo_PuntoVendita_HoReCa WHERE Articolo_PuntoVendita_HoReCa.IDArtPVHoReCa = IDArtPVHoReCa;
    COMMIT;
END//

-- A row of a HoReCa menu, replacing the one with the same key.
CREATE PROCEDURE uspInsArtPVHoReCaArtComposto(IN IDPV INT, IN IDArt INT, IN NumRiga INT, IN CodTipoEntitaAnag SMALLINT,
                                              IN IDEntitaAnag INT, IN CodSottoMenu TINYINT UNSIGNED, OUT TimeStampCol BIGINT)
BEGIN
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    REPLACE INTO Articolo_PuntoVendita_HoReCaArtComposto (IDPV, IDArt, CodSottoMenu, NumRiga, CodTipoEntitaAnag, IDEntitaAnag, TimeStampCol)
    VALUES (IDPV, IDArt, CodSottoMenu, NumRiga, CodTipoEntitaAnag, IDEntitaAnag, TimeStampCol);
END//

-- Stock of the listed articles at up to six stores, given by code.
CREATE PROCEDURE uspArticoliGiacenzePuntiVendita(IN CodPV1 VARCHAR(20), IN CodPV2 VARCHAR(20), IN CodPV3 VARCHAR(20),
                                                 IN CodPV4 VARCHAR(20), IN CodPV5 VARCHAR(20), IN CodPV6 VARCHAR(20), IN IDsArt TEXT)
BEGIN
    SELECT a.IDArt, a.Codice, a.Descrizione, COALESCE(um.Sigla, '') AS SiglaUnitaMisura,
        CAST(ufnGiacenzaPV(CodPV1, a.IDArt, 0) AS INT) AS QtaGiacenza1, CAST(ufnGiacenzaPV(CodPV2, a.IDArt, 0) AS INT) AS QtaGiacenza2,
        CAST(ufnGiacenzaPV(CodPV3, a.IDArt, 0) AS INT) AS QtaGiacenza3, CAST(ufnGiacenzaPV(CodPV4, a.IDArt, 0) AS INT) AS QtaGiacenza4,
        CAST(ufnGiacenzaPV(CodPV5, a.IDArt, 0) AS INT) AS QtaGiacenza5, CAST(ufnGiacenzaPV(CodPV6, a.IDArt, 0) AS INT) AS QtaGiacenza6,
        ufnGiacenzaPV(CodPV1, a.IDArt, 1) AS QtaMisuraGiacenza1, ufnGiacenzaPV(CodPV2, a.IDArt, 1) AS QtaMisuraGiacenza2,
        ufnGiacenzaPV(CodPV3, a.IDArt, 1) AS QtaMisuraGiacenza3, ufnGiacenzaPV(CodPV4, a.IDArt, 1) AS QtaMisuraGiacenza4,
        ufnGiacenzaPV(CodPV5, a.IDArt, 1) AS QtaMisuraGiacenza5, ufnGiacenzaPV(CodPV6, a.IDArt, 1) AS QtaMisuraGiacenza6
    FROM Articolo a
    LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = a.IDUnitaMisuraConf
    WHERE FIND_IN_SET(CAST(a.IDArt AS CHAR), REPLACE(IDsArt, ' ', '')) > 0
    ORDER BY a.Codice;
END//

-- Rebuilds the stock counters of an article in a store from all its movements: the newest inventory (3)
-- sets the initial stock, the later movements add their effect; purchases (2) and sales (1, 5, less
-- returns 10) are totalled after it.
CREATE PROCEDURE uspRicalcolaContatori(pIDPV INT, pIDArt INT)
BEGIN
    DECLARE vDataInventario DATETIME;
    DECLARE vQta, vMisura, vVal DECIMAL(18,4) DEFAULT 0;
    SELECT MAX(m.Data) INTO vDataInventario FROM Articolo_PuntoVendita_Movimenti m
    WHERE m.IDPV = pIDPV AND m.IDArt = pIDArt AND m.CodTipo = 3;
    IF vDataInventario IS NOT NULL THEN
        SELECT m.Quantita, m.QtaMisura, m.ValAcq INTO vQta, vMisura, vVal FROM Articolo_PuntoVendita_Movimenti m
        WHERE m.IDPV = pIDPV AND m.IDArt = pIDArt AND m.CodTipo = 3 AND m.Data = vDataInventario;
    END IF;
    INSERT INTO Articolo_PuntoVendita_Contatori (IDPV, IDArt, QtaGiacenzaIniziale, QtaMisuraGiacenzaIniziale, ValGiacenzaIniziale,
        QtaAcquistato, QtaMisuraAcquistato, ValAcquistato, QtaVenduto, QtaMisuraVenduto, ValVenduto,
        QtaGiacenza, QtaMisuraGiacenza, ValGiacenza)
    SELECT pIDPV, pIDArt, ROUND(vQta), vMisura, vVal,
        ROUND(x.QtaAcq), x.MisuraAcq, x.ValAcq, ROUND(x.QtaVend), x.MisuraVend, x.ValVend,
        ROUND(vQta + x.Qta), vMisura + x.Misura, vVal + x.Val
    FROM (
        SELECT COALESCE(SUM(IF(m.CodTipo = 2, m.Quantita, 0)), 0) AS QtaAcq,
            COALESCE(SUM(IF(m.CodTipo = 2, m.QtaMisura, 0)), 0) AS MisuraAcq,
            COALESCE(SUM(IF(m.CodTipo = 2, m.ValAcq, 0)), 0) AS ValAcq,
            COALESCE(SUM(CASE WHEN m.CodTipo IN (1, 5) THEN m.Quantita WHEN m.CodTipo = 10 THEN -m.Quantita ELSE 0 END), 0) AS QtaVend,
            COALESCE(SUM(CASE WHEN m.CodTipo IN (1, 5) THEN m.QtaMisura WHEN m.CodTipo = 10 THEN -m.QtaMisura ELSE 0 END), 0) AS MisuraVend,
            COALESCE(SUM(CASE WHEN m.CodTipo IN (1, 5) THEN m.ValVend WHEN m.CodTipo = 10 THEN -m.ValVend ELSE 0 END), 0) AS ValVend,
            COALESCE(SUM(ufnEffettoGiacenza(m.CodTipo, m.Quantita)), 0) AS Qta,
            COALESCE(SUM(ufnEffettoGiacenza(m.CodTipo, m.QtaMisura)), 0) AS Misura,
            COALESCE(SUM(ufnEffettoGiacenza(m.CodTipo, m.ValAcq)), 0) AS Val
        FROM Articolo_PuntoVendita_Movimenti m
        WHERE m.IDPV = pIDPV AND m.IDArt = pIDArt AND (vDataInventario IS NULL OR m.Data > vDataInventario)) x
    ON DUPLICATE KEY UPDATE QtaGiacenzaIniziale = VALUES(QtaGiacenzaIniziale),
        QtaMisuraGiacenzaIniziale = VALUES(QtaMisuraGiacenzaIniziale), ValGiacenzaIniziale = VALUES(ValGiacenzaIniziale),
        QtaAcquistato = VALUES(QtaAcquistato), QtaMisuraAcquistato = VALUES(QtaMisuraAcquistato), ValAcquistato = VALUES(ValAcquistato),
        QtaVenduto = VALUES(QtaVenduto), QtaMisuraVenduto = VALUES(QtaMisuraVenduto), ValVenduto = VALUES(ValVenduto),
        QtaGiacenza = VALUES(QtaGiacenza), QtaMisuraGiacenza = VALUES(QtaMisuraGiacenza), ValGiacenza = VALUES(ValGiacenza);
END//

-- A purchase not older than the last one recorded becomes the article's last purchase in the store.
CREATE PROCEDURE uspAggiornaUltimoAcquisto(pIDPV INT, pIDArt INT, pCodTipo INT, pData DATETIME)
BEGIN
    IF pCodTipo = 2 THEN
        UPDATE Articolo_PuntoVendita p JOIN Articolo_PuntoVendita_Movimenti m
            ON m.IDPV = p.IDPV AND m.IDArt = p.IDArt AND m.CodTipo = 2 AND m.Data = pData
        SET p.DataUltimoAcq = m.Data, p.QtaUltimoAcq = m.Quantita, p.ValUltimoAcq = m.ValAcq
        WHERE p.IDPV = pIDPV AND p.IDArt = pIDArt AND p.DataUltimoAcq <= pData;
    END IF;
END//

CREATE PROCEDURE uspInsArtPVMov(IN IDArt INT, IN IDPV INT, IN CodTipo SMALLINT, IN Data DATETIME, IN Quantita DECIMAL(18,3),
                                IN QtaMisura DECIMAL(18,3), IN ValAcq DECIMAL(18,4), IN ValVend DECIMAL(18,4), OUT TimeStampCol BIGINT)
BEGIN
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    -- A movement already recorded with the same key accumulates, except an inventory (3), whose values replace.
    INSERT INTO Articolo_PuntoVendita_Movimenti (IDPV, IDArt, CodTipo, Data, Quantita, QtaMisura, ValAcq, ValVend, TimeStampCol)
    VALUES (IDPV, IDArt, CodTipo, Data, Quantita, QtaMisura, ValAcq, ValVend, TimeStampCol)
    ON DUPLICATE KEY UPDATE
        Quantita = IF(CodTipo = 3, Quantita, Articolo_PuntoVendita_Movimenti.Quantita + Quantita),
        QtaMisura = IF(CodTipo = 3, QtaMisura, Articolo_PuntoVendita_Movimenti.QtaMisura + QtaMisura),
        ValAcq = IF(CodTipo = 3, ValAcq, Articolo_PuntoVendita_Movimenti.ValAcq + ValAcq),
        ValVend = IF(CodTipo = 3, ValVend, Articolo_PuntoVendita_Movimenti.ValVend + ValVend),
        TimeStampCol = VALUES(TimeStampCol);
    CALL uspRicalcolaContatori(IDPV, IDArt);
    CALL uspAggiornaUltimoAcquisto(IDPV, IDArt, CodTipo, Data);
    COMMIT;
END//

CREATE PROCEDURE uspUpdArtPVMov(IN IDArt INT, IN IDPV INT, IN CodTipo SMALLINT, IN Data DATETIME, IN Quantita DECIMAL(18,3),
                                IN QtaMisura DECIMAL(18,3), IN ValAcq DECIMAL(18,4), IN ValVend DECIMAL(18,4), INOUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT m.TimeStampCol INTO vVersione FROM Articolo_PuntoVendita_Movimenti m
    WHERE m.IDPV = IDPV AND m.IDArt = IDArt AND m.CodTipo = CodTipo AND m.Data = Data FOR UPDATE;
    CALL uspVerificaVersione('Articolo_PuntoVendita_Movimenti', CONCAT('IDPV ', IDPV, ' IDArt ', IDArt, ' CodTipo ', CodTipo, ' Data ', Data),
                             vVersione, TimeStampCol);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Articolo_PuntoVendita_Movimenti m SET m.Quantita = Quantita, m.QtaMisura = QtaMisura, m.ValAcq = ValAcq, m.ValVend = ValVend,
        m.TimeStampCol = TimeStampCol
    WHERE m.IDPV = IDPV AND m.IDArt = IDArt AND m.CodTipo = CodTipo AND m.Data = Data;
    CALL uspRicalcolaContatori(IDPV, IDArt);
    CALL uspAggiornaUltimoAcquisto(IDPV, IDArt, CodTipo, Data);
    COMMIT;
END//

-- ---------------------------------------------------------------------------------------------------
-- Area 4: suppliers, bills of materials, lots, price histories
-- ---------------------------------------------------------------------------------------------------

-- The newest active code of the article for the supplier (any supplier with -1) that the store may order.
CREATE PROCEDURE uspGetLastIDArtForn(IN IDPV INT, IN IDFornitore INT, IN IDArt INT, OUT IDArtForn INT)
BEGIN
    SET IDArtForn = COALESCE((
        SELECT f.IDArtForn FROM Fornitore_Articoli f
        WHERE f.IDArt = IDArt AND f.FLAttivo = 1 AND (IDFornitore = -1 OR f.IDFornitore = IDFornitore)
          AND NOT EXISTS (SELECT 1 FROM Fornitore_PuntoVendita_Articoli fp
                          WHERE fp.IDArtForn = f.IDArtForn AND fp.IDPV = IDPV
                            AND (fp.FLOrdinabile = 0 OR (fp.DataNPO <> '1900-01-01' AND fp.DataNPO < CURDATE())))
        ORDER BY f.DataInserimento DESC, f.IDArtForn DESC LIMIT 1), -1);
END//

CREATE PROCEDURE uspInsFornArt(
    IN IDFornitore INT, IN IDArt INT, IN CodArtForn VARCHAR(30), IN Descrizione VARCHAR(100), IN NumRigaListino INT,
    IN PezziCartone INT, IN PalletNumImballiStrato SMALLINT, IN PalletNumImballi SMALLINT, IN PalletNumStrati SMALLINT,
    IN FLAttivo BOOL, IN Nota TEXT, OUT TimeStampCol BIGINT, OUT IDArtForn INT)
BEGIN
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Fornitore_Articoli f WHERE f.IDFornitore = IDFornitore AND f.CodArtForn = CodArtForn),
                    CONCAT('Fornitore_Articoli IDFornitore ', IDFornitore, ' CodArtForn ', CodArtForn, ': codice gia'' utilizzato'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Fornitore_Articoli (IDFornitore, IDArt, CodArtForn, Descrizione, NumRigaListino, PezziCartone, PalletNumImballiStrato,
        PalletNumImballi, PalletNumStrati, FLAttivo, FLEsportato, Nota, DataInserimento, TimeStampCol)
    VALUES (IDFornitore, IDArt, CodArtForn, Descrizione, NumRigaListino, PezziCartone, PalletNumImballiStrato,
        PalletNumImballi, PalletNumStrati, FLAttivo, 0, Nota, NOW(3), TimeStampCol);
    SET IDArtForn = LAST_INSERT_ID();
END//

CREATE PROCEDURE uspUpdFornArt(
    IN IDArtForn INT, IN IDFornitore INT, IN IDArt INT, IN CodArtForn VARCHAR(30), IN Descrizione VARCHAR(100), IN NumRigaListino INT,
    IN PezziCartone INT, IN PalletNumImballiStrato SMALLINT, IN PalletNumImballi SMALLINT, IN PalletNumStrati SMALLINT,
    IN FLAttivo BOOL, IN Nota TEXT, IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT f.TimeStampCol INTO vVersione FROM Fornitore_Articoli f WHERE f.IDArtForn = IDArtForn FOR UPDATE;
    CALL uspVerificaVersione('Fornitore_Articoli', CONCAT('IDArtForn ', IDArtForn), vVersione, OriginalTimeStampCol);
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Fornitore_Articoli f WHERE f.IDFornitore = IDFornitore AND f.CodArtForn = CodArtForn
                                                                 AND f.IDArtForn <> IDArtForn),
                    CONCAT('Fornitore_Articoli IDFornitore ', IDFornitore, ' CodArtForn ', CodArtForn, ': codice gia'' utilizzato'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    -- An edited code is exported again; a list row of 0 keeps the stored one.
    UPDATE Fornitore_Articoli f SET f.IDFornitore = IDFornitore, f.IDArt = IDArt, f.CodArtForn = CodArtForn, f.Descrizione = Descrizione,
        f.NumRigaListino = IF(NumRigaListino = 0, f.NumRigaListino, NumRigaListino), f.PezziCartone = PezziCartone,
        f.PalletNumImballiStrato = PalletNumImballiStrato, f.PalletNumImballi = PalletNumImballi, f.PalletNumStrati = PalletNumStrati,
        f.FLAttivo = FLAttivo, f.FLEsportato = 0, f.Nota = Nota, f.TimeStampCol = TimeStampCol
    WHERE f.IDArtForn = IDArtForn;
    COMMIT;
END//

CREATE PROCEDURE uspDelFornArt(IN IDArtForn INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT f.TimeStampCol INTO vVersione FROM Fornitore_Articoli f WHERE f.IDArtForn = IDArtForn FOR UPDATE;
    CALL uspVerificaVersione('Fornitore_Articoli', CONCAT('IDArtForn ', IDArtForn), vVersione, TimeStampCol);
    DELETE FROM Fornitore_PuntoVendita_Articoli WHERE Fornitore_PuntoVendita_Articoli.IDArtForn = IDArtForn;
    DELETE FROM Fornitore_Articoli WHERE Fornitore_Articoli.IDArtForn = IDArtForn;
    COMMIT;
END//

CREATE PROCEDURE uspInsArtFornPV(IN IDArtForn INT, IN IDPV INT, IN FLOrdinabile BOOL, IN DataNPO DATETIME, IN IDDepositoForn INT,
                                 OUT TimeStampCol BIGINT, OUT IDArtFornPV INT)
BEGIN
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Fornitore_PuntoVendita_Articoli fp WHERE fp.IDArtForn = IDArtForn AND fp.IDPV = IDPV),
                    CONCAT('Fornitore_PuntoVendita_Articoli IDArtForn ', IDArtForn, ' IDPV ', IDPV, ': riga gia'' presente'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Fornitore_PuntoVendita_Articoli (IDArtForn, IDPV, FLOrdinabile, DataNPO, IDDepositoForn, TimeStampCol)
    VALUES (IDArtForn, IDPV, FLOrdinabile, DataNPO, IDDepositoForn, TimeStampCol);
    SET IDArtFornPV = LAST_INSERT_ID();
END//

CREATE PROCEDURE uspUpdArtFornPV(IN IDArtFornPV INT, IN IDArtForn INT, IN IDPV INT, IN FLOrdinabile BOOL, IN DataNPO DATETIME,
                                 IN IDDepositoForn INT, IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT fp.TimeStampCol INTO vVersione FROM Fornitore_PuntoVendita_Articoli fp WHERE fp.IDArtFornPV = IDArtFornPV FOR UPDATE;
    CALL uspVerificaVersione('Fornitore_PuntoVendita_Articoli', CONCAT('IDArtFornPV ', IDArtFornPV), vVersione, OriginalTimeStampCol);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Fornitore_PuntoVendita_Articoli fp SET fp.IDArtForn = IDArtForn, fp.IDPV = IDPV, fp.FLOrdinabile = FLOrdinabile,
        fp.DataNPO = DataNPO, fp.IDDepositoForn = IDDepositoForn, fp.TimeStampCol = TimeStampCol
    WHERE fp.IDArtFornPV = IDArtFornPV;
    COMMIT;
END//

CREATE PROCEDURE uspSetInfoOrdiniabilitaArtForn(IN IDArtForn INT, IN IDPV INT, IN FLOrdinabile BOOL, IN DataNPO DATETIME)
BEGIN
    INSERT INTO Fornitore_PuntoVendita_Articoli (IDArtForn, IDPV, FLOrdinabile, DataNPO, IDDepositoForn, TimeStampCol)
    VALUES (IDArtForn, IDPV, FLOrdinabile, DataNPO, -1, NEXT VALUE FOR seqTimeStampCol)
    ON DUPLICATE KEY UPDATE FLOrdinabile = VALUES(FLOrdinabile), DataNPO = VALUES(DataNPO), TimeStampCol = VALUES(TimeStampCol);
END//

CREATE PROCEDURE uspInsArtDistintaBase(IN IDArt INT, IN Codice VARCHAR(20), IN Descrizione VARCHAR(100), IN Quantita DECIMAL(18,3),
                                       IN Tempo INT, IN Nota TEXT, OUT TimeStampCol BIGINT, OUT IDArtDistintaBase INT)
BEGIN
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_DistintaBase (IDArt, Codice, Descrizione, Quantita, Tempo, Nota, TimeStampCol)
    VALUES (IDArt, Codice, Descrizione, Quantita, Tempo, Nota, TimeStampCol);
    SET IDArtDistintaBase = LAST_INSERT_ID();
END//

CREATE PROCEDURE uspUpdArtDistintaBase(IN IDArtDistintaBase INT, IN IDArt INT, IN Codice VARCHAR(20), IN Descrizione VARCHAR(100),
                                       IN Quantita DECIMAL(18,3), IN Tempo INT, IN Nota TEXT, IN OriginalTimeStampCol BIGINT,
                                       OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT d.TimeStampCol INTO vVersione FROM Articolo_DistintaBase d WHERE d.IDArtDistintaBase = IDArtDistintaBase FOR UPDATE;
    CALL uspVerificaVersione('Articolo_DistintaBase', CONCAT('IDArtDistintaBase ', IDArtDistintaBase), vVersione, OriginalTimeStampCol);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Articolo_DistintaBase d SET d.IDArt = IDArt, d.Codice = Codice, d.Descrizione = Descrizione, d.Quantita = Quantita,
        d.Tempo = Tempo, d.Nota = Nota, d.TimeStampCol = TimeStampCol
    WHERE d.IDArtDistintaBase = IDArtDistintaBase;
    COMMIT;
END//

CREATE PROCEDURE uspDelArtDistintaBase(IN IDArtDistintaBase INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT d.TimeStampCol INTO vVersione FROM Articolo_DistintaBase d WHERE d.IDArtDistintaBase = IDArtDistintaBase FOR UPDATE;
    CALL uspVerificaVersione('Articolo_DistintaBase', CONCAT('IDArtDistintaBase ', IDArtDistintaBase), vVersione, TimeStampCol);
    DELETE FROM Articolo_DistintaBase_Componenti WHERE Articolo_DistintaBase_Componenti.IDArtDistintaBase = IDArtDistintaBase;
    DELETE FROM Articolo_DistintaBase WHERE Articolo_DistintaBase.IDArtDistintaBase = IDArtDistintaBase;
    COMMIT;
END//

-- A line number of 0 or less becomes the next one of the bill of materials; a missing note is stored empty.
CREATE PROCEDURE uspInsArtDistintaBaseComp(IN IDArtDistintaBase INT, IN IDCompDistintaBase INT, IN NumRiga INT, IN IDUnitaMisura INT,
                                           IN Quantita DECIMAL(18,3), IN Costo DECIMAL(18,4), IN FLFisso BOOL, IN Nota TEXT,
                                           OUT TimeStampCol BIGINT, OUT IDArtDistintaBaseComp INT)
BEGIN
    DECLARE vNumRiga INT DEFAULT NumRiga;
    IF vNumRiga <= 0 THEN
        SET vNumRiga = 1 + COALESCE((SELECT MAX(c.NumRiga) FROM Articolo_DistintaBase_Componenti c
                                     WHERE c.IDArtDistintaBase = IDArtDistintaBase), 0);
    END IF;
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Articolo_DistintaBase_Componenti c WHERE c.IDArtDistintaBase = IDArtDistintaBase
                                                                              AND c.NumRiga = vNumRiga),
                    CONCAT('Articolo_DistintaBase_Componenti IDArtDistintaBase ', IDArtDistintaBase, ' NumRiga ', vNumRiga, ': riga gia'' presente'));
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_DistintaBase_Componenti (IDArtDistintaBase, IDCompDistintaBase, NumRiga, IDUnitaMisura, Quantita, Costo, FLFisso,
        Nota, TimeStampCol)
    VALUES (IDArtDistintaBase, IDCompDistintaBase, vNumRiga, IDUnitaMisura, Quantita, Costo, FLFisso, COALESCE(Nota, ''), TimeStampCol);
    SET IDArtDistintaBaseComp = LAST_INSERT_ID();
END//

CREATE PROCEDURE uspUpdArtDistintaBaseComp(IN IDArtDistintaBaseComp INT, IN IDArtDistintaBase INT, IN IDCompDistintaBase INT,
                                           IN NumRiga INT, IN IDUnitaMisura INT, IN Quantita DECIMAL(18,3), IN Costo DECIMAL(18,4),
                                           IN FLFisso BOOL, IN Nota TEXT, IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT c.TimeStampCol INTO vVersione FROM Articolo_DistintaBase_Componenti c WHERE c.IDArtDistinaBaseComp = IDArtDistintaBaseComp FOR UPDATE;
    CALL uspVerificaVersione('Articolo_DistintaBase_Componenti', CONCAT('IDArtDistinaBaseComp ', IDArtDistintaBaseComp),
                             vVersione, OriginalTimeStampCol);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Articolo_DistintaBase_Componenti c SET c.IDArtDistintaBase = IDArtDistintaBase, c.IDCompDistintaBase = IDCompDistintaBase,
        c.NumRiga = NumRiga, c.IDUnitaMisura = IDUnitaMisura, c.Quantita = Quantita, c.Costo = Costo, c.FLFisso = FLFisso,
        c.Nota = COALESCE(Nota, ''), c.TimeStampCol = TimeStampCol
    WHERE c.IDArtDistinaBaseComp = IDArtDistintaBaseComp;
    COMMIT;
END//

CREATE PROCEDURE uspDelArtDistintaBaseComp(IN IDArtDistintaBaseComp INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT c.TimeStampCol INTO vVersione FROM Articolo_DistintaBase_Componenti c WHERE c.IDArtDistinaBaseComp = IDArtDistintaBaseComp FOR UPDATE;
    CALL uspVerificaVersione('Articolo_DistintaBase_Componenti', CONCAT('IDArtDistinaBaseComp ', IDArtDistintaBaseComp), vVersione, TimeStampCol);
    DELETE FROM Articolo_DistintaBase_Componenti WHERE Articolo_DistintaBase_Componenti.IDArtDistinaBaseComp = IDArtDistintaBaseComp;
    COMMIT;
END//

-- Refuses a line number the kit already has, and a kit among its own components.
CREATE PROCEDURE uspVerificaDiBaVend(pID INT, pIDArt INT, pIDArtComponente INT, pNumRiga INT)
BEGIN
    CALL uspRifiuta(pIDArt = pIDArtComponente, CONCAT('Articolo_DistintaBaseVend IDArt ', pIDArt, ': l''articolo non puo'' comporre se stesso'));
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Articolo_DistintaBaseVend v WHERE v.IDArt = pIDArt AND v.NumRiga = pNumRiga
                                                                       AND v.IDArtDistintaBaseVend <> pID),
                    CONCAT('Articolo_DistintaBaseVend IDArt ', pIDArt, ' NumRiga ', pNumRiga, ': riga gia'' presente'));
END//

CREATE PROCEDURE uspInsDiBaVend(IN IDArt INT, IN IDArtComponente INT, IN NumRiga INT, IN IDUnitaMisura INT, IN Quantita DECIMAL(18,3),
                                IN Nota TEXT, OUT TimeStampCol BIGINT, OUT IDArtDistintaBaseVend INT)
BEGIN
    CALL uspVerificaDiBaVend(-1, IDArt, IDArtComponente, NumRiga);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_DistintaBaseVend (IDArt, IDArtComponente, NumRiga, IDUnitaMisura, Quantita, Nota, TimeStampCol)
    VALUES (IDArt, IDArtComponente, NumRiga, IDUnitaMisura, Quantita, Nota, TimeStampCol);
    SET IDArtDistintaBaseVend = LAST_INSERT_ID();
END//

CREATE PROCEDURE uspUpdDiBaVend(IN IDArtDistintaBaseVend INT, IN IDArt INT, IN IDArtComponente INT, IN NumRiga INT, IN IDUnitaMisura INT,
                                IN Quantita DECIMAL(18,3), IN Nota TEXT, IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT v.TimeStampCol INTO vVersione FROM Articolo_DistintaBaseVend v WHERE v.IDArtDistintaBaseVend = IDArtDistintaBaseVend FOR UPDATE;
    CALL uspVerificaVersione('Articolo_DistintaBaseVend', CONCAT('IDArtDistintaBaseVend ', IDArtDistintaBaseVend), vVersione, OriginalTimeStampCol);
    CALL uspVerificaDiBaVend(IDArtDistintaBaseVend, IDArt, IDArtComponente, NumRiga);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Articolo_DistintaBaseVend v SET v.IDArt = IDArt, v.IDArtComponente = IDArtComponente, v.NumRiga = NumRiga,
        v.IDUnitaMisura = IDUnitaMisura, v.Quantita = Quantita, v.Nota = Nota, v.TimeStampCol = TimeStampCol
    WHERE v.IDArtDistintaBaseVend = IDArtDistintaBaseVend;
    COMMIT;
END//

CREATE PROCEDURE uspDelDiBaVend(IN IDArtDistintaBaseVend INT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT v.TimeStampCol INTO vVersione FROM Articolo_DistintaBaseVend v WHERE v.IDArtDistintaBaseVend = IDArtDistintaBaseVend FOR UPDATE;
    CALL uspVerificaVersione('Articolo_DistintaBaseVend', CONCAT('IDArtDistintaBaseVend ', IDArtDistintaBaseVend), vVersione, TimeStampCol);
    DELETE FROM Articolo_DistintaBaseVend WHERE Articolo_DistintaBaseVend.IDArtDistintaBaseVend = IDArtDistintaBaseVend;
    COMMIT;
END//

-- Refuses a lot key (article, document type, document, code) another lot already has.
CREATE PROCEDURE uspVerificaLotto(pIDLotto BIGINT, pIDArt INT, pCodTipoDoc SMALLINT, pIDDoc BIGINT, pCodice VARCHAR(30))
BEGIN
    CALL uspRifiuta(EXISTS (SELECT 1 FROM Articolo_StoricoLotti l WHERE l.IDArt = pIDArt AND l.CodTipoDoc = pCodTipoDoc
                                                                  AND l.IDDoc = pIDDoc AND l.Codice = pCodice AND l.IDLotto <> pIDLotto),
                    CONCAT('Articolo_StoricoLotti IDArt ', pIDArt, ' Codice ', pCodice, ': lotto gia'' presente'));
END//

-- A blank code of an article with automatic lots becomes its prefix and the new ID; an expiry of 1900-01-01
-- becomes the lot date plus the article's keeping days.
CREATE PROCEDURE uspInsLottoArt(IN IDArt INT, IN CodTipoDoc SMALLINT, IN IDDoc BIGINT, IN Codice VARCHAR(30), IN CodTipo SMALLINT,
                                IN Data DATETIME, IN DataScadenza DATETIME, IN CodBilancia VARCHAR(20), IN FLConservazioneATM BOOL,
                                IN Nota TEXT, OUT TimeStampCol BIGINT, OUT IDLotto BIGINT)
BEGIN
    DECLARE vAutoGen BOOL DEFAULT 0;
    DECLARE vPrefisso VARCHAR(10) DEFAULT '';
    DECLARE vGiorni SMALLINT DEFAULT 0;
    DECLARE vScadenza DATETIME DEFAULT DataScadenza;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    SELECT a.FLAutoGenLotto, a.PrefissoLotti, IF(FLConservazioneATM, a.GGScadenzaLottoATM, a.GGScadenzaLotto)
    INTO vAutoGen, vPrefisso, vGiorni FROM Articolo a WHERE a.IDArt = IDArt;
    CALL uspRifiuta(TRIM(Codice) = '' AND NOT vAutoGen, CONCAT('Articolo_StoricoLotti IDArt ', IDArt, ': codice del lotto obbligatorio'));
    IF vScadenza = '1900-01-01' AND vGiorni > 0 THEN
        SET vScadenza = Data + INTERVAL vGiorni DAY;
    END IF;
    START TRANSACTION;
    IF TRIM(Codice) <> '' THEN
        CALL uspVerificaLotto(-1, IDArt, CodTipoDoc, IDDoc, Codice);
    END IF;
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_StoricoLotti (IDArt, CodTipoDoc, IDDoc, Codice, CodTipo, Data, DataScadenza, CodBilancia, FLConservazioneATM,
        Nota, TimeStampCol)
    VALUES (IDArt, CodTipoDoc, IDDoc, IF(TRIM(Codice) = '', CONCAT('#', CONNECTION_ID()), Codice), CodTipo, Data, vScadenza, CodBilancia,
        FLConservazioneATM, Nota, TimeStampCol);
    SET IDLotto = LAST_INSERT_ID();
    IF TRIM(Codice) = '' THEN
        UPDATE Articolo_StoricoLotti l SET l.Codice = CONCAT(vPrefisso, IDLotto) WHERE l.IDLotto = IDLotto;
    END IF;
    COMMIT;
END//

CREATE PROCEDURE uspUpdLottoArt(IN IDLotto BIGINT, IN IDArt INT, IN CodTipoDoc SMALLINT, IN IDDoc BIGINT, IN Codice VARCHAR(30),
                                IN CodTipo SMALLINT, IN Data DATETIME, IN DataScadenza DATETIME, IN CodBilancia VARCHAR(20),
                                IN FLConservazioneATM BOOL, IN Nota TEXT, IN OriginalTimeStampCol BIGINT, OUT TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT l.TimeStampCol INTO vVersione FROM Articolo_StoricoLotti l WHERE l.IDLotto = IDLotto FOR UPDATE;
    CALL uspVerificaVersione('Articolo_StoricoLotti', CONCAT('IDLotto ', IDLotto), vVersione, OriginalTimeStampCol);
    CALL uspVerificaLotto(IDLotto, IDArt, CodTipoDoc, IDDoc, Codice);
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    UPDATE Articolo_StoricoLotti l SET l.IDArt = IDArt, l.CodTipoDoc = CodTipoDoc, l.IDDoc = IDDoc, l.Codice = Codice, l.CodTipo = CodTipo,
        l.Data = Data, l.DataScadenza = DataScadenza, l.CodBilancia = CodBilancia, l.FLConservazioneATM = FLConservazioneATM,
        l.Nota = Nota, l.TimeStampCol = TimeStampCol
    WHERE l.IDLotto = IDLotto;
    COMMIT;
END//

CREATE PROCEDURE uspDelLottoArt(IN IDLotto BIGINT, IN TimeStampCol BIGINT)
BEGIN
    DECLARE vVersione BIGINT;
    DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN ROLLBACK; RESIGNAL; END;
    START TRANSACTION;
    SELECT l.TimeStampCol INTO vVersione FROM Articolo_StoricoLotti l WHERE l.IDLotto = IDLotto FOR UPDATE;
    CALL uspVerificaVersione('Articolo_StoricoLotti', CONCAT('IDLotto ', IDLotto), vVersione, TimeStampCol);
    DELETE FROM Articolo_StoricoLotti WHERE Articolo_StoricoLotti.IDLotto = IDLotto;
    COMMIT;
END//

-- Insert-or-update of a purchase-price history row, keyed on cluster, article and moment.
CREATE PROCEDURE uspInsArtStoricoPrzAcq(IN IDClusterPrezzi INT, IN IDArt INT, IN Data DATETIME(3), IN IDFornitore INT,
                                        IN CodArtForn VARCHAR(30), IN CodCausale SMALLINT, IN PrezzoAcq DECIMAL(18,4),
                                        IN CostoAggVal DECIMAL(18,4), IN CostoAggPerc DECIMAL(18,4), IN ScontoVal DECIMAL(18,4),
                                        IN ScontoPerc VARCHAR(30), IN ScontoMerce VARCHAR(30), IN Ventilazioni DECIMAL(18,4),
                                        IN PrezzoAcqNetto DECIMAL(18,4), OUT TimeStampCol BIGINT)
BEGIN
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_StoricoPrezziAcq (IDClusterPrezzi, IDArt, Data, IDFornitore, CodArtForn, CodCausale, PrezzoAcq, CostoAggVal,
        CostoAggPerc, ScontoVal, ScontoPerc, ScontoMerce, Ventilazioni, PrezzoAcqNetto, TimeStampCol)
    VALUES (IDClusterPrezzi, IDArt, Data, IDFornitore, CodArtForn, CodCausale, PrezzoAcq, CostoAggVal,
        CostoAggPerc, ScontoVal, ScontoPerc, ScontoMerce, Ventilazioni, PrezzoAcqNetto, TimeStampCol)
    ON DUPLICATE KEY UPDATE IDFornitore = VALUES(IDFornitore), CodArtForn = VALUES(CodArtForn), CodCausale = VALUES(CodCausale),
        PrezzoAcq = VALUES(PrezzoAcq), CostoAggVal = VALUES(CostoAggVal), CostoAggPerc = VALUES(CostoAggPerc),
        ScontoVal = VALUES(ScontoVal), ScontoPerc = VALUES(ScontoPerc), ScontoMerce = VALUES(ScontoMerce),
        Ventilazioni = VALUES(Ventilazioni), PrezzoAcqNetto = VALUES(PrezzoAcqNetto), TimeStampCol = VALUES(TimeStampCol);
END//

CREATE PROCEDURE uspUpdArtStoricoPrzAcq(IN IDClusterPrezzi INT, IN IDArt INT, IN Data DATETIME(3), IN IDFornitore INT,
                                        IN CodArtForn VARCHAR(30), IN CodCausale SMALLINT, IN PrezzoAcq DECIMAL(18,4),
                                        IN CostoAggVal DECIMAL(18,4), IN CostoAggPerc DECIMAL(18,4), IN ScontoVal DECIMAL(18,4),
                                        IN ScontoPerc VARCHAR(30), IN ScontoMerce VARCHAR(30), IN Ventilazioni DECIMAL(18,4),
                                        IN PrezzoAcqNetto DECIMAL(18,4), OUT TimeStampCol BIGINT)
BEGIN
    CALL uspInsArtStoricoPrzAcq(IDClusterPrezzi, IDArt, Data, IDFornitore, CodArtForn, CodCausale, PrezzoAcq, CostoAggVal,
        CostoAggPerc, ScontoVal, ScontoPerc, ScontoMerce, Ventilazioni, PrezzoAcqNetto, TimeStampCol);
END//

-- Insert-or-update of a sale-price history row; the caller's version (UpdItem) is not compared.
CREATE PROCEDURE uspInsArtStoricoPrzVend(IN IDClusterPrezzi INT, IN IDArt INT, IN Data DATETIME(3), IN CodCausale SMALLINT,
                                         IN PrezzoVendIvato DECIMAL(18,4), IN PrezzoVendIvato2 DECIMAL(18,4), IN PrezzoVendIvato3 DECIMAL(18,4),
                                         IN PrezzoVendIvato4 DECIMAL(18,4), IN PrezzoVendIvato5 DECIMAL(18,4), INOUT TimeStampCol BIGINT)
BEGIN
    SET TimeStampCol = NEXT VALUE FOR seqTimeStampCol;
    INSERT INTO Articolo_StoricoPrezziVend (IDClusterPrezzi, IDArt, Data, CodCausale, PrezzoVendIvato, PrezzoVendIvato2, PrezzoVendIvato3,
        PrezzoVendIvato4, PrezzoVendIvato5, TimeStampCol)
    VALUES (IDClusterPrezzi, IDArt, Data, CodCausale, PrezzoVendIvato, PrezzoVendIvato2, PrezzoVendIvato3,
        PrezzoVendIvato4, PrezzoVendIvato5, TimeStampCol)
    ON DUPLICATE KEY UPDATE CodCausale = VALUES(CodCausale), PrezzoVendIvato = VALUES(PrezzoVendIvato),
        PrezzoVendIvato2 = VALUES(PrezzoVendIvato2), PrezzoVendIvato3 = VALUES(PrezzoVendIvato3),
        PrezzoVendIvato4 = VALUES(PrezzoVendIvato4), PrezzoVendIvato5 = VALUES(PrezzoVendIvato5), TimeStampCol = VALUES(TimeStampCol);
END//

-- ---------------------------------------------------------------------------------------------------
-- Area 5: price management logic
-- ---------------------------------------------------------------------------------------------------

-- The newest purchase price recorded in the cluster for each article still in use.
CREATE PROCEDURE uspGetPrzAcqGestPolitaPrzVendArt(IN IDClusterPrezzi INT)
BEGIN
    SELECT s.IDArt, s.PrezzoAcqNetto AS PrezzoAcq, COALESCE(iva.Aliquota, CAST(0 AS DECIMAL(5,2))) AS AliquotaIVA,
        COALESCE(fo.Codice, '') AS CodForn, COALESCE(fo.Descrizione, '') AS DescrForn, s.CodArtForn, a.Descrizione
    FROM Articolo_StoricoPrezziAcq s
    JOIN Articolo a ON a.IDArt = s.IDArt AND a.CodStato NOT IN (2, 3)
    LEFT JOIN AliquotaIVA iva ON iva.IDAliquotaIVA = a.IDAliquotaIVA
    LEFT JOIN Fornitore fo ON fo.IDFornitore = s.IDFornitore
    WHERE s.IDClusterPrezzi = IDClusterPrezzi
      AND s.Data = (SELECT MAX(x.Data) FROM Articolo_StoricoPrezziAcq x WHERE x.IDClusterPrezzi = s.IDClusterPrezzi AND x.IDArt = s.IDArt);
END//

-- The supplier's list price valid at a date, for each article still in use with an active code of that
-- supplier (the most recently inserted one).
CREATE PROCEDURE uspGetPrzListinoGestPolitaPrzVendArt(IN IDClusterPrezzi INT, IN IDFornitore INT, IN Data DATETIME)
BEGIN
    SELECT a.IDArt, l.PrezzoAcq, COALESCE(iva.Aliquota, CAST(0 AS DECIMAL(5,2))) AS AliquotaIVA,
        COALESCE(fo.Codice, '') AS CodForn, COALESCE(fo.Descrizione, '') AS DescrForn, f.CodArtForn, a.Descrizione
    FROM Fornitore_Articoli f
    JOIN Articolo a ON a.IDArt = f.IDArt AND a.CodStato NOT IN (2, 3)
    JOIN Fornitore_Articoli_Listino l ON l.IDArtForn = f.IDArtForn
        AND l.DataInizio = (SELECT MAX(x.DataInizio) FROM Fornitore_Articoli_Listino x WHERE x.IDArtForn = f.IDArtForn AND x.DataInizio <= Data)
    LEFT JOIN AliquotaIVA iva ON iva.IDAliquotaIVA = a.IDAliquotaIVA
    LEFT JOIN Fornitore fo ON fo.IDFornitore = f.IDFornitore
    WHERE f.IDFornitore = IDFornitore AND f.FLAttivo = 1
      AND f.IDArtForn = (SELECT y.IDArtForn FROM Fornitore_Articoli y WHERE y.IDArt = f.IDArt AND y.IDFornitore = f.IDFornitore
                         AND y.FLAttivo = 1 ORDER BY y.DataInserimento DESC, y.IDArtForn DESC LIMIT 1)
      AND EXISTS (SELECT 1 FROM Articolo_PrezzoVendCluster p WHERE p.IDArt = a.IDArt AND p.IDClusterPrezzi = IDClusterPrezzi);
END//

DELIMITER ;
