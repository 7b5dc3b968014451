-- ZenraVia.Articoli database, MariaDB dialect: views, loaded after the functions.
-- Lookups are LEFT JOINs with COALESCE: text '', numbers 0, IDs -1, dates 1900-01-01.

-- The articles each offer line covers: 1 a till code's article, 2 an article, 3 a group, 4 a till department.
CREATE VIEW viewOffertaDettaglio_Articoli AS
SELECT d.IDOffertaDettaglio, d.IDOffertaTestata, c.IDArt
FROM OffertaDettaglio d JOIN Articolo_CodiciCassa c ON c.IDArtCodCassa = d.IDEntitaAnag
WHERE d.CodTipoEntitaAnag = 1
UNION ALL
SELECT d.IDOffertaDettaglio, d.IDOffertaTestata, a.IDArt
FROM OffertaDettaglio d JOIN Articolo a ON a.IDArt = d.IDEntitaAnag
WHERE d.CodTipoEntitaAnag = 2
UNION ALL
SELECT d.IDOffertaDettaglio, d.IDOffertaTestata, a.IDArt
FROM OffertaDettaglio d JOIN Articolo a ON a.IDGruppoArt = d.IDEntitaAnag
WHERE d.CodTipoEntitaAnag = 3 AND d.IDEntitaAnag <> -1
UNION ALL
SELECT d.IDOffertaDettaglio, d.IDOffertaTestata, a.IDArt
FROM OffertaDettaglio d JOIN Articolo a ON a.IDRepartoCassa = d.IDEntitaAnag
WHERE d.CodTipoEntitaAnag = 4 AND d.IDEntitaAnag <> -1;

-- The same rows, with the header's cluster, for the lines in force today.
CREATE VIEW viewOffertaDettaglio_ArticoliAttivi AS
SELECT o.IDOffertaDettaglio, o.IDOffertaTestata, o.IDArt, t.IDClusterPrezzi
FROM viewOffertaDettaglio_Articoli o
JOIN OffertaTestata t ON t.IDOffertaTestata = o.IDOffertaTestata
JOIN OffertaDettaglio d ON d.IDOffertaDettaglio = o.IDOffertaDettaglio
WHERE t.CodStato IN (2, 3)
  AND CURDATE() BETWEEN DATE(t.DataInizio) AND DATE(t.DataFine)
  AND (t.CodGGAttivazione & (1 << WEEKDAY(CURDATE()))) <> 0
  AND d.CodStato NOT IN (2, 3)
  AND (d.DataInizio = '1900-01-01' OR CURDATE() BETWEEN DATE(d.DataInizio) AND DATE(d.DataFine));

CREATE VIEW viewArticolo AS
SELECT a.*,
    ufnBool(EXISTS (SELECT 1 FROM viewOffertaDettaglio_ArticoliAttivi x WHERE x.IDArt = a.IDArt)) AS FLInOfferta,
    COALESCE(rc.Codice, '') AS CodRepartoCassa, COALESCE(rc.Descrizione, '') AS DescrRepartoCassa,
    COALESCE(cat.Codice, '') AS CodCategoria, COALESCE(cat.Descrizione, '') AS DescrCategoria,
    COALESCE(cl.Codice, '') AS CodClasse, COALESCE(cl.Descrizione, '') AS DescrClasse,
    COALESCE(scl.Codice, '') AS CodSottoClasse, COALESCE(scl.Descrizione, '') AS DescrSottoClasse,
    COALESCE(umc.Codice, '') AS CodUnitaMisuraConf, COALESCE(umc.Sigla, '') AS UnitaMisuraConf,
    COALESCE(uma.Codice, '') AS CodUnitaMisuraAcq,
    COALESCE(iva.Aliquota, CAST(0 AS DECIMAL(5,2))) AS AliquotaIVA,
    ufnDecodifica('StatoAnagrafica', a.CodStato) AS DescrStato,
    COALESCE((SELECT c.Codice FROM Articolo_CodiciCassa c WHERE c.IDArt = a.IDArt AND c.CodTipo IN (1, 3, 4, 5, 6)
              ORDER BY c.DataInserimento DESC, c.IDArtCodCassa DESC LIMIT 1), '') AS UltimoCodiceCassa,
    COALESCE((SELECT MAX(c.DataUltimaVendita) FROM Articolo_CodiciCassa c WHERE c.IDArt = a.IDArt),
             CAST('1900-01-01' AS DATETIME)) AS DataUltimaVenditaCasse,
    ufnBool(EXISTS (SELECT 1 FROM Articolo_DistintaBase db WHERE db.IDArt = a.IDArt)
            OR EXISTS (SELECT 1 FROM Articolo_DistintaBaseVend dv WHERE dv.IDArt = a.IDArt)) AS HasDiBa,
    CAST(0 AS DECIMAL(18,3)) AS QtaGiacenza,
    CAST(0 AS DECIMAL(18,3)) AS QtaMisuraGiacenza
FROM Articolo a
LEFT JOIN RepartoCassa rc ON rc.IDRepartoCassa = a.IDRepartoCassa
LEFT JOIN Categoria cat ON cat.IDCategoria = a.IDCategoria
LEFT JOIN Classe cl ON cl.IDClasse = a.IDClasse
LEFT JOIN SottoClasse scl ON scl.IDSottoClasse = a.IDSottoClasse
LEFT JOIN UnitaMisura umc ON umc.IDUnitaMisura = a.IDUnitaMisuraConf
LEFT JOIN UnitaMisura uma ON uma.IDUnitaMisura = a.IDUnitaMisuraAcq
LEFT JOIN AliquotaIVA iva ON iva.IDAliquotaIVA = a.IDAliquotaIVA;

-- Selection list of articles, with the prices of the default cluster.
CREATE VIEW viewElencoArticoli AS
SELECT v.IDArt, v.Codice, v.Descrizione, v.DescrBreve, v.CodStato, v.DescrStato, v.CodTipoVendArt,
    v.HoReCaCodTipoArt, v.EComm_FLAttivo, v.FLInOfferta,
    v.IDGruppoArt, COALESCE(g.Codice, '') AS CodGruppoArticoli, COALESCE(g.Descrizione, '') AS DescrGruppoArticoli,
    v.IDCategoria, v.CodCategoria, v.DescrCategoria, v.IDClasse, v.CodClasse, v.DescrClasse,
    v.IDSottoClasse, v.CodSottoClasse, v.DescrSottoClasse, v.IDRepartoCassa, v.CodRepartoCassa, v.DescrRepartoCassa,
    v.IDAliquotaIVA, COALESCE(iva.Codice, '') AS CodAliquotaIVA, v.AliquotaIVA,
    v.IDUnitaMisuraConf, v.CodUnitaMisuraConf AS CodUnitaMisura, v.UnitaMisuraConf,
    v.IDUnitaMisuraAcq, v.CodUnitaMisuraAcq, COALESCE(uma.Sigla, '') AS UnitaMisuraAcq,
    v.IDProduttore, COALESCE(pr.Codice, '') AS CodProduttore, COALESCE(pr.Descrizione, '') AS DescrProduttore,
    COALESCE(pv.Codice, '') AS CodProvenienza, COALESCE(cmp.Codice, '') AS CodComposizione,
    v.UltimoCodiceCassa AS CodiceCassa,
    COALESCE(ls.Codice, '') AS CodiceLayoutEtichettaStandard,
    COALESCE(lo.Codice, '') AS CodiceLayoutEtichettaOfferta,
    COALESCE(lp.Codice, '') AS CodiceLayoutEtichettaProdotto,
    COALESCE(p.PrezzoAcq, 0) AS PrezzoAcq,
    COALESCE(p.PrezzoVend, 0) AS PrezzoVend, COALESCE(p.PrezzoVend2, 0) AS PrezzoVend2,
    COALESCE(p.PrezzoVend3, 0) AS PrezzoVend3, COALESCE(p.PrezzoVend4, 0) AS PrezzoVend4,
    COALESCE(p.PrezzoVend5, 0) AS PrezzoVend5,
    COALESCE(p.PrezzoVendIvato, 0) AS PrezzoVendIvato, COALESCE(p.PrezzoVendIvato2, 0) AS PrezzoVendIvato2,
    COALESCE(p.PrezzoVendIvato3, 0) AS PrezzoVendIvato3, COALESCE(p.PrezzoVendIvato4, 0) AS PrezzoVendIvato4,
    COALESCE(p.PrezzoVendIvato5, 0) AS PrezzoVendIvato5,
    COALESCE(p.CodStatoAssortimento, 0) AS CodStatoAssortimento
FROM viewArticolo v
LEFT JOIN GruppoArticoli g ON g.IDGruppoArt = v.IDGruppoArt
LEFT JOIN AliquotaIVA iva ON iva.IDAliquotaIVA = v.IDAliquotaIVA
LEFT JOIN UnitaMisura uma ON uma.IDUnitaMisura = v.IDUnitaMisuraAcq
LEFT JOIN Produttore pr ON pr.IDProduttore = v.IDProduttore
LEFT JOIN Provenienza pv ON pv.IDProvenienza = v.IDProvenienza
LEFT JOIN Composizione cmp ON cmp.IDComposizione = v.IDComposizione
LEFT JOIN LayoutEtichetta ls ON ls.IDLayoutEtichetta = v.IDLayoutEtichettaStandard
LEFT JOIN LayoutEtichetta lo ON lo.IDLayoutEtichetta = v.IDLayoutEtichettaOfferta
LEFT JOIN LayoutEtichetta lp ON lp.IDLayoutEtichetta = v.IDLayoutEtichettaProdotto
LEFT JOIN ClusterPrezzi cd ON cd.FLDefault = 1
LEFT JOIN Articolo_PrezzoVendCluster p ON p.IDArt = v.IDArt AND p.IDClusterPrezzi = cd.IDClusterPrezzi;

-- The articles covered by lines of offers with a change to send to the stores.
CREATE VIEW viewArticolo_VariazioniOfferte AS
SELECT o.IDOffertaDettaglio, o.IDOffertaTestata, t.CodStato AS CodStatoOfferta, v.*
FROM viewOffertaDettaglio_Articoli o
JOIN OffertaTestata t ON t.IDOffertaTestata = o.IDOffertaTestata
JOIN viewArticolo v ON v.IDArt = o.IDArt
WHERE t.CodStato IN (1, 3, 4);

-- The stores of each offer.
CREATE VIEW viewOffertaTestata_PuntiVendita AS
SELECT t.IDOffertaTestata, p.IDPV
FROM OffertaTestata t
JOIN PuntoVendita p ON FIND_IN_SET(CAST(p.IDPV AS CHAR), REPLACE(REPLACE(t.IDPVAttivazione, ' ', ''), '|', ',')) > 0;

CREATE VIEW viewArticolo_PuntoVendita_HoReCa AS
SELECT h.*,
    a.Codice AS CodArt, a.CodStato AS CodStatoArt,
    COALESCE(pv.Codice, '') AS CodPV, COALESCE(pv.Descrizione, '') AS DescrPV,
    COALESCE(r.Codice, '') AS HoReCaCodReparto, COALESCE(r.Descrizione, '') AS HoReCaDescrReparto,
    COALESCE(c1.Codice, '') AS HoReCaCodCentroPrep, COALESCE(c1.Descrizione, '') AS HoReCaDescrCentroPrep,
    COALESCE(c2.Codice, '') AS HoReCaCodCentroPrep2, COALESCE(c2.Descrizione, '') AS HoReCaDescrCentroPrep2,
    ufnDecodifica('TipoCalcoloPrzArtCombinazione', h.CodTipoCalcoloPrezzoArtCombinazione) AS DecrTipoCalcoloPrezzoArtCombinazione,
    COALESCE(p.CodStatoAssortimento, 0) AS CodStatoAssortimento
FROM Articolo_PuntoVendita_HoReCa h
JOIN Articolo a ON a.IDArt = h.IDArt
LEFT JOIN PuntoVendita pv ON pv.IDPV = h.IDPV
LEFT JOIN HoReCaReparto r ON r.IDHoReCaReparto = h.IDHoReCaReparto
LEFT JOIN HoReCaCentroPrep c1 ON c1.IDHoReCaCentroPrep = h.IDHoReCaCentroPrep
LEFT JOIN HoReCaCentroPrep c2 ON c2.IDHoReCaCentroPrep = h.IDHoReCaCentroPrep2
LEFT JOIN Articolo_PrezzoVendCluster p ON p.IDArt = h.IDArt AND p.IDClusterPrezzi = pv.IDClusterPrezzi;

CREATE VIEW viewArticolo_ECommImg AS
SELECT e.*, COALESCE(a.Codice, '') AS CodArt
FROM Articolo_ECommImg e
LEFT JOIN Articolo a ON a.IDArt = e.IDArt;

CREATE VIEW viewArticolo_InfornazioniEtichettaProdotto AS
SELECT i.*, ufnDecodifica('InfoEtichettaProdotto', i.Codice) AS Descrizione
FROM Articolo_InfornazioniEtichettaProdotto i;

-- ---------------------------------------------------------------------------------------------------
-- Area 2: till codes, scale codes, cluster prices, label queue
-- ---------------------------------------------------------------------------------------------------

CREATE VIEW viewArticolo_CodiciCassa AS
SELECT c.*,
    ufnDecodifica('TipoCodiceCassa', c.CodTipo) AS DescrTipo,
    ufnDecodifica('StatoAnagrafica', c.CodStato) AS DescrStato,
    COALESCE(a.Descrizione, '') AS DescrArt, COALESCE(a.Codice, '') AS CodArt, COALESCE(a.CodStato, 0) AS CodStatoArt,
    IF(c.DataUltimaVendita = '1900-01-01', '', DATE_FORMAT(c.DataUltimaVendita, '%d/%m/%Y')) AS DataUltimaVenditaTesto,
    COALESCE(rf.Codice, '') AS CodRaccoltaFid,
    COALESCE(rf.DataInizio, CAST('1900-01-01' AS DATETIME)) AS RaccoltaFidelity_DataInizio,
    COALESCE(rf.DataFine, CAST('1900-01-01' AS DATETIME)) AS RaccoltaFidelity_DataFine,
    COALESCE(ct.Codice, '') AS CodCategoriaTessFid,
    COALESCE(ls.Codice, '') AS CodiceLayoutEtichettaStandard,
    COALESCE(lo.Codice, '') AS CodiceLayoutEtichettaOfferta,
    CAST(IF(c.Prezzo <> 0, c.Prezzo, ufnPrezzoVendIvatoDefault(c.IDArt) * c.NumPezzi) AS DECIMAL(18,4)) AS PrezzoVendPVLocale,
    COALESCE((SELECT d.CodOffertaCassa FROM OffertaDettaglio d
              WHERE d.IDOffertaDettaglio = ufnIDOffertaDettaglioAttiva(c.IDArt)), -1) AS CodOffertaCassa
FROM Articolo_CodiciCassa c
LEFT JOIN Articolo a ON a.IDArt = c.IDArt
LEFT JOIN RaccoltaFid rf ON rf.IDRaccoltaFid = c.IDRaccoltaFid
LEFT JOIN CategoriaTessFid ct ON ct.IDCategoriaTessFid = c.IDCategoriaTessFid
LEFT JOIN LayoutEtichetta ls ON ls.IDLayoutEtichetta = c.IDLayoutEtichettaStandard
LEFT JOIN LayoutEtichetta lo ON lo.IDLayoutEtichetta = c.IDLayoutEtichettaOfferta;

-- Till codes touched by lines of offers with a change to send: a till-code line gives its own code,
-- any other line every till code of each article it covers.
CREATE VIEW viewArticolo_CodiciCassa_VariazioniOfferte AS
SELECT d.IDOffertaDettaglio, d.IDOffertaTestata, v.*
FROM OffertaDettaglio d
JOIN OffertaTestata t ON t.IDOffertaTestata = d.IDOffertaTestata AND t.CodStato IN (1, 3, 4)
JOIN viewArticolo_CodiciCassa v ON v.IDArtCodCassa = d.IDEntitaAnag
WHERE d.CodTipoEntitaAnag = 1
UNION ALL
SELECT o.IDOffertaDettaglio, o.IDOffertaTestata, v.*
FROM viewOffertaDettaglio_Articoli o
JOIN OffertaTestata t ON t.IDOffertaTestata = o.IDOffertaTestata AND t.CodStato IN (1, 3, 4)
JOIN OffertaDettaglio d ON d.IDOffertaDettaglio = o.IDOffertaDettaglio AND d.CodTipoEntitaAnag <> 1
JOIN viewArticolo_CodiciCassa v ON v.IDArt = o.IDArt;

CREATE VIEW viewArticolo_CodiciBilancia AS
SELECT b.*,
    ufnDecodifica('StatoAnagrafica', b.CodStato) AS DescrStato,
    ufnDecodifica('TipoCodiceBilancia', b.CodTipo) AS DescrTipo,
    COALESCE(bb.Numero, 0) AS NumBancoBilancia,
    COALESCE(CONCAT(bb.Numero, ' - ', bb.Descrizione), '') AS DescrBancoBilancia,
    COALESCE(c.Codice, '') AS ArtCodiceCassa,
    COALESCE(a.Codice, '') AS CodArt, COALESCE(a.CodStato, 0) AS CodStatoArt
FROM Articolo_CodiciBilancia b
LEFT JOIN BancoBilancia bb ON bb.IDBancoBilancia = b.IDBancoBilancia
LEFT JOIN Articolo_CodiciCassa c ON c.IDArtCodCassa = b.IDArtCodCassa
LEFT JOIN Articolo a ON a.IDArt = b.IDArt;

CREATE VIEW viewArticolo_CodiciBilancia_VariazioniOfferte AS
SELECT o.IDOffertaDettaglio, o.IDOffertaTestata, v.*
FROM viewOffertaDettaglio_Articoli o
JOIN OffertaTestata t ON t.IDOffertaTestata = o.IDOffertaTestata AND t.CodStato IN (1, 3, 4)
JOIN viewArticolo_CodiciBilancia v ON v.IDArt = o.IDArt;

CREATE VIEW viewArticolo_PrezzoVendCluster AS
SELECT p.*,
    COALESCE(cl.Codice, '') AS Codice, COALESCE(cl.Descrizione, '') AS Descrizione, COALESCE(cl.FLDefault, ufnBool(0)) AS FLDefault,
    COALESCE(a.Descrizione, '') AS DescrArt, COALESCE(a.Codice, '') AS CodArt, COALESCE(a.CodStato, 0) AS CodStatoArt,
    COALESCE(iva.Aliquota, CAST(0 AS DECIMAL(5,2))) AS AliquotaIVA, COALESCE(iva.Codice, '') AS CodAliquotaIVA,
    CAST(ROUND(p.PrezzoAcq * (1 + COALESCE(iva.Aliquota, 0) / 100), 4) AS DECIMAL(18,4)) AS PrezzoAcqIvato,
    ufnInfoPrezzoAcq(p.IDClusterPrezzi, p.IDArt) AS InfoPrezzoAcq,
    CAST((SELECT COUNT(*) FROM viewOffertaDettaglio_ArticoliAttivi x
          WHERE x.IDArt = p.IDArt AND x.IDClusterPrezzi = p.IDClusterPrezzi) AS INT) AS OfferteAttive
FROM Articolo_PrezzoVendCluster p
LEFT JOIN ClusterPrezzi cl ON cl.IDClusterPrezzi = p.IDClusterPrezzi
LEFT JOIN Articolo a ON a.IDArt = p.IDArt
LEFT JOIN AliquotaIVA iva ON iva.IDAliquotaIVA = a.IDAliquotaIVA;

-- For each line of an offer with a change to send, the price row of each article it covers, in the
-- header's cluster.
CREATE VIEW viewArticolo_PrezzoVendCluster_VariazioniOfferte AS
SELECT o.IDOffertaDettaglio, o.IDOffertaTestata, v.*
FROM viewOffertaDettaglio_Articoli o
JOIN OffertaTestata t ON t.IDOffertaTestata = o.IDOffertaTestata AND t.CodStato IN (1, 3, 4)
JOIN viewArticolo_PrezzoVendCluster v ON v.IDArt = o.IDArt AND v.IDClusterPrezzi = t.IDClusterPrezzi;

-- The label print queue: (a) shelf labels of articles, (b) shelf labels of till codes, (c) product labels.
CREATE VIEW viewArticolo_Etichette_CodaStampa AS
SELECT q.*,
    ufnBool(q.IDOffertaDettaglio <> -1) AS FLInOfferta,
    COALESCE(l.CodTipo, 0) AS CodTipoLayoutEtichettaStampare,
    COALESCE(l.Codice, '') AS CodLayoutEtichettaStampare,
    COALESCE(l.Descrizione, '') AS DescrLayoutEtichettaStampare
FROM (
    SELECT a.IDArt, -1 AS IDArtCodCassa, -1 AS IDArtCodBilancia, ufnIDOffertaDettaglioAttiva(a.IDArt) AS IDOffertaDettaglio,
        a.IDLayoutEtichettaStampare, CAST(a.NumEtichetteStampare AS INT) AS NumEtichetteStampare,
        a.Codice, a.Descrizione, ufnBool(0) AS FLEtichettaCodiceCassa, ufnBool(0) AS FLEtichettaProdotto,
        -1 AS IDLotto,
        ufnPrezzoVendIvatoDefault(a.IDArt) AS PrezzoVendIvato,
        a.CodCategoria, a.DescrCategoria, a.CodClasse, a.DescrClasse, a.CodSottoClasse, a.DescrSottoClasse,
        a.CodRepartoCassa, a.DescrRepartoCassa, a.CodCausaleEtichetteStampare, a.EtichetteCodTerm, a.OrdEtichetteFlussoTerm,
        ufnDescrCausaleEtichetta(a.CodCausaleEtichetteStampare) AS DescrCausaleEtichetteStampare
    FROM viewArticolo a
    WHERE a.IDLayoutEtichettaStampare <> -1 AND a.NumEtichetteStampare <> 0
    UNION ALL
    SELECT c.IDArt, c.IDArtCodCassa, -1, ufnIDOffertaDettaglioAttiva(c.IDArt),
        c.IDLayoutEtichettaStampare, CAST(c.NumEtichetteStampare AS INT),
        c.Codice, IF(TRIM(c.Descrizione) <> '', c.Descrizione, a.Descrizione), ufnBool(1), ufnBool(0),
        -1,
        c.PrezzoVendPVLocale,
        a.CodCategoria, a.DescrCategoria, a.CodClasse, a.DescrClasse, a.CodSottoClasse, a.DescrSottoClasse,
        a.CodRepartoCassa, a.DescrRepartoCassa, a.CodCausaleEtichetteStampare, a.EtichetteCodTerm, a.OrdEtichetteFlussoTerm,
        ufnDescrCausaleEtichetta(a.CodCausaleEtichetteStampare)
    FROM viewArticolo_CodiciCassa c
    JOIN viewArticolo a ON a.IDArt = c.IDArt
    WHERE c.IDLayoutEtichettaStampare <> -1 AND c.NumEtichetteStampare <> 0
    UNION ALL
    SELECT a.IDArt, -1, -1, ufnIDOffertaDettaglioAttiva(a.IDArt),
        a.IDLayoutEtichettaProdottoStampare, a.NumEtichetteProdottoStampare,
        a.Codice, a.Descrizione, ufnBool(0), ufnBool(1),
        a.IDLottoEtichettaProdottoStampare,
        ufnPrezzoVendIvatoDefault(a.IDArt),
        a.CodCategoria, a.DescrCategoria, a.CodClasse, a.DescrClasse, a.CodSottoClasse, a.DescrSottoClasse,
        a.CodRepartoCassa, a.DescrRepartoCassa, a.CodCausaleEtichetteStampare, a.EtichetteCodTerm, a.OrdEtichetteFlussoTerm,
        ufnDescrCausaleEtichetta(a.CodCausaleEtichetteStampare)
    FROM viewArticolo a
    WHERE a.IDLayoutEtichettaProdottoStampare <> -1 AND a.NumEtichetteProdottoStampare <> 0
) q
LEFT JOIN LayoutEtichetta l ON l.IDLayoutEtichetta = q.IDLayoutEtichettaStampare;

-- ---------------------------------------------------------------------------------------------------
-- Area 3: offers and per-store data
-- ---------------------------------------------------------------------------------------------------

CREATE VIEW viewOffertaTestata AS
SELECT t.*,
    ufnDecodifica('StatoOfferta', t.CodStato) AS DescrStato,
    COALESCE(cl.Descrizione, '') AS DescrClusterPrezzi,
    COALESCE(rf.Codice, '') AS CodRaccoltaFid, COALESCE(rf.Descrizione, '') AS DescrRaccoltaFid,
    COALESCE(ct.Codice, '') AS CodCategoriaTessFid, COALESCE(ct.Descrizione, '') AS DescrCategoriaTessFid,
    COALESCE(tp.Codice, '') AS CodTipoOfferta,
    COALESCE(pr.Codice, '') AS CodPromozione
FROM OffertaTestata t
LEFT JOIN ClusterPrezzi cl ON cl.IDClusterPrezzi = t.IDClusterPrezzi
LEFT JOIN RaccoltaFid rf ON rf.IDRaccoltaFid = t.IDRaccoltaFid
LEFT JOIN CategoriaTessFid ct ON ct.IDCategoriaTessFid = t.IDCategoriaTessFid
LEFT JOIN TipoOfferta tp ON tp.IDTipoOfferta = t.IDTipoOfferta
LEFT JOIN Promozione pr ON pr.IDPromo = t.IDPromo;

-- Offer lines with the entity they name (1 till code, 2 article, 3 article group, 4 till department).
CREATE VIEW viewOffertaDettaglio AS
SELECT d.*,
    ufnDecodifica('TipoOffertaDettaglio', d.CodTipo) AS DescrTipo,
    ufnDecodifica('StatoAnagrafica', d.CodStato) AS DescrStato,
    ufnDecodifica('TipoValAtt', d.CodTipoValAtt) AS DescrTipoValAtt,
    COALESCE(CASE d.CodTipoEntitaAnag
        WHEN 1 THEN c.Codice WHEN 2 THEN a.Codice WHEN 3 THEN g.Codice WHEN 4 THEN r.Codice END, '') AS Codice,
    COALESCE(CASE d.CodTipoEntitaAnag
        WHEN 1 THEN IF(TRIM(c.Descrizione) <> '', c.Descrizione, ca.Descrizione) WHEN 2 THEN a.Descrizione
        WHEN 3 THEN g.Descrizione WHEN 4 THEN r.Descrizione END, '') AS DescrEntitaAnag,
    IF(d.CodTipoEntitaAnag = 1, d.IDEntitaAnag, -1) AS IDArtCodCassa,
    CASE d.CodTipoEntitaAnag WHEN 1 THEN COALESCE(c.IDArt, -1) WHEN 2 THEN d.IDEntitaAnag ELSE -1 END AS IDArt,
    IF(d.CodTipoEntitaAnag = 3, d.IDEntitaAnag, -1) AS IDGruppoArt,
    IF(d.CodTipoEntitaAnag = 4, d.IDEntitaAnag, -1) AS IDRepartoCassa,
    COALESCE(CASE d.CodTipoEntitaAnag WHEN 1 THEN c.Codice WHEN 2 THEN va.UltimoCodiceCassa END, '') AS CodiceCassa,
    COALESCE(IF(d.CodTipoEntitaAnag IN (1, 2),
        (SELECT f.CodArtForn FROM Fornitore_Articoli f
         WHERE f.IDArt = IF(d.CodTipoEntitaAnag = 1, c.IDArt, d.IDEntitaAnag)
         ORDER BY f.DataInserimento DESC, f.IDArtForn DESC LIMIT 1), ''), '') AS CodArtForn
FROM OffertaDettaglio d
LEFT JOIN Articolo_CodiciCassa c ON d.CodTipoEntitaAnag = 1 AND c.IDArtCodCassa = d.IDEntitaAnag
LEFT JOIN Articolo ca ON ca.IDArt = c.IDArt
LEFT JOIN Articolo a ON d.CodTipoEntitaAnag = 2 AND a.IDArt = d.IDEntitaAnag
LEFT JOIN viewArticolo va ON d.CodTipoEntitaAnag = 2 AND va.IDArt = d.IDEntitaAnag
LEFT JOIN GruppoArticoli g ON d.CodTipoEntitaAnag = 3 AND g.IDGruppoArt = d.IDEntitaAnag
LEFT JOIN RepartoCassa r ON d.CodTipoEntitaAnag = 4 AND r.IDRepartoCassa = d.IDEntitaAnag;

CREATE VIEW viewArticolo_PuntoVendita AS
SELECT p.*,
    COALESCE(fo.Codice, '') AS CodFornUltimoOrdine, COALESCE(fo.Descrizione, '') AS DescrFornUltimoOrdine,
    COALESCE(fa.Codice, '') AS CodFornUltimoAcq, COALESCE(fa.Descrizione, '') AS DescrFornUltimoAcq,
    COALESCE(pv.Codice, '') AS CodPV, COALESCE(pv.Descrizione, '') AS DescrPV,
    COALESCE(pv.FLMagEsterno, ufnBool(0)) AS FLMagEsterno, COALESCE(pv.FLDeposito, ufnBool(0)) AS FLDeposito,
    CAST(COALESCE(c.QtaGiacenza, 0) AS DECIMAL(18,3)) AS QtaGiacenza,
    CAST(COALESCE(c.QtaMisuraGiacenza, 0) AS DECIMAL(18,3)) AS QtaMisuraGiacenza,
    CAST(COALESCE(cd.QtaGiacenza, 0) AS DECIMAL(18,3)) AS QtaGiacenzaDeposito
FROM Articolo_PuntoVendita p
LEFT JOIN Fornitore fo ON fo.IDFornitore = p.IDFornUltimoOrdine
LEFT JOIN Fornitore fa ON fa.IDFornitore = p.IDFornUltimoAcq
LEFT JOIN PuntoVendita pv ON pv.IDPV = p.IDPV
LEFT JOIN Articolo_PuntoVendita_Contatori c ON c.IDPV = p.IDPV AND c.IDArt = p.IDArt
LEFT JOIN Articolo_PuntoVendita_Contatori cd ON cd.IDPV = pv.IDPVDeposito AND cd.IDArt = p.IDArt;

CREATE VIEW viewArticolo_PuntoVendita_HoReCaArtComposto AS
SELECT c.*,
    COALESCE(ap.Codice, '') AS CodArtPadre,
    COALESCE(IF(c.CodTipoEntitaAnag = 3, sc.Codice, ac.Codice), '') AS CodArt,
    COALESCE(IF(c.CodTipoEntitaAnag = 3, sc.Descrizione, ac.Descrizione), '') AS DescrArt,
    IF(c.CodTipoEntitaAnag = 2, COALESCE(ac.HoReCaCodiceVariante, 0), 0) AS CodVariante,
    COALESCE(pv.Codice, '') AS CodPV,
    IF(c.CodTipoEntitaAnag = 2,
       CONCAT(ufnDecodifica('HoReCaTipoEntitaAnag', c.CodTipoEntitaAnag), ' - ',
              ufnDecodifica('HoReCaTipoVar', COALESCE(ac.HoReCaCodTipoVariante, 0))),
       ufnDecodifica('HoReCaTipoEntitaAnag', c.CodTipoEntitaAnag)) AS DescrTipoEntitaAnag
FROM Articolo_PuntoVendita_HoReCaArtComposto c
LEFT JOIN Articolo ap ON ap.IDArt = c.IDArt
LEFT JOIN Articolo ac ON c.CodTipoEntitaAnag IN (1, 2) AND ac.IDArt = c.IDEntitaAnag
LEFT JOIN ScalaCoperto sc ON c.CodTipoEntitaAnag = 3 AND sc.IDScalaCoperto = c.IDEntitaAnag
LEFT JOIN PuntoVendita pv ON pv.IDPV = c.IDPV;

CREATE VIEW viewArticolo_PuntoVendita_Contatori AS
SELECT c.*,
    COALESCE(pv.Codice, '') AS CodPV, COALESCE(pv.Descrizione, '') AS DescrPV,
    COALESCE(pv.FLMagEsterno, ufnBool(0)) AS FLMagEsterno, COALESCE(pv.FLDeposito, ufnBool(0)) AS FLDeposito
FROM Articolo_PuntoVendita_Contatori c
LEFT JOIN PuntoVendita pv ON pv.IDPV = c.IDPV;

CREATE VIEW viewArticolo_PuntoVendita_Movimenti AS
SELECT m.*,
    COALESCE(a.Codice, '') AS CodArt, COALESCE(a.Descrizione, '') AS DescrArt,
    COALESCE(pv.Codice, '') AS CodPV, COALESCE(pv.Descrizione, '') AS DescrPV,
    ufnDecodifica('TipoMovimento', m.CodTipo) AS DescrTipo,
    COALESCE(um.Sigla, '') AS SiglaUMVend,
    CAST(IF(IF(COALESCE(a.CodTipoVendArt, 1) = 1, m.Quantita, m.QtaMisura) = 0, 0,
            m.ValAcq / IF(COALESCE(a.CodTipoVendArt, 1) = 1, m.Quantita, m.QtaMisura)) AS DECIMAL(18,4)) AS PrezzoAcq,
    CAST(IF(IF(COALESCE(a.CodTipoVendArt, 1) = 1, m.Quantita, m.QtaMisura) = 0, 0,
            m.ValVend / IF(COALESCE(a.CodTipoVendArt, 1) = 1, m.Quantita, m.QtaMisura)) AS DECIMAL(18,4)) AS PrezzoVendMedio
FROM Articolo_PuntoVendita_Movimenti m
LEFT JOIN Articolo a ON a.IDArt = m.IDArt
LEFT JOIN PuntoVendita pv ON pv.IDPV = m.IDPV
LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = a.IDUnitaMisuraConf;

-- ---------------------------------------------------------------------------------------------------
-- Area 4: suppliers, bills of materials, lots, price histories
-- ---------------------------------------------------------------------------------------------------

CREATE VIEW viewFornitore_Articoli AS
SELECT f.*,
    COALESCE(fo.Codice, '') AS CodForn, COALESCE(fo.Descrizione, '') AS DescrForn,
    COALESCE(a.Codice, '') AS CodArt, COALESCE(a.Descrizione, '') AS DescrArt, COALESCE(a.CodStato, 0) AS CodStatoArt
FROM Fornitore_Articoli f
LEFT JOIN Fornitore fo ON fo.IDFornitore = f.IDFornitore
LEFT JOIN Articolo a ON a.IDArt = f.IDArt;

CREATE VIEW viewFornitore_PuntoVendita_Articoli AS
SELECT fp.*,
    COALESCE(f.IDArt, -1) AS IDArt, COALESCE(f.IDFornitore, -1) AS IDFornitore, COALESCE(f.CodArtForn, '') AS CodArtForn,
    COALESCE(a.Codice, '') AS CodArt, COALESCE(a.Descrizione, '') AS DescrArt,
    COALESCE(fo.Codice, '') AS CodForn, COALESCE(fo.Descrizione, '') AS DescrForn,
    COALESCE(pv.Codice, '') AS CodPV, COALESCE(pv.Descrizione, '') AS DescrPV,
    COALESCE(dp.Codice, '') AS CodDepositoForn, COALESCE(dp.Descrizione, '') AS DescrDepositoForn,
    IF(fp.DataNPO = '1900-01-01', '', DATE_FORMAT(fp.DataNPO, '%d/%m/%Y')) AS DataNPOTesto
FROM Fornitore_PuntoVendita_Articoli fp
LEFT JOIN Fornitore_Articoli f ON f.IDArtForn = fp.IDArtForn
LEFT JOIN Articolo a ON a.IDArt = f.IDArt
LEFT JOIN Fornitore fo ON fo.IDFornitore = f.IDFornitore
LEFT JOIN PuntoVendita pv ON pv.IDPV = fp.IDPV
LEFT JOIN DepositoForn dp ON dp.IDDepositoForn = fp.IDDepositoForn;

CREATE VIEW viewArticolo_DistintaBase AS
SELECT d.*,
    COALESCE(a.Codice, '') AS CodArt, COALESCE(a.Descrizione, '') AS DescrArt, COALESCE(um.Sigla, '') AS SiglaUM,
    CONCAT(d.Codice, ' - ', d.Descrizione) AS DescrEstesa
FROM Articolo_DistintaBase d
LEFT JOIN Articolo a ON a.IDArt = d.IDArt
LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = a.IDUnitaMisuraConf;

CREATE VIEW viewArticolo_DistintaBase_Componenti AS
SELECT c.*,
    COALESCE(k.Descrizione, '') AS Descrizione, COALESCE(k.CodTipo, 1) AS CodTipo,
    COALESCE(k.PercScarto, 0) AS PercScarto, COALESCE(k.IDUnitaMisuraRif, -1) AS IDUnitaMisuraRif,
    ufnDecodifica('TipoComponenteDiBa', COALESCE(k.CodTipo, 1)) AS DescrTipo,
    COALESCE(um.Sigla, '') AS SiglaUM
FROM Articolo_DistintaBase_Componenti c
LEFT JOIN Componenti_DistintaBase k ON k.IDCompDistintaBase = c.IDCompDistintaBase
LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = c.IDUnitaMisura;

CREATE VIEW viewArticolo_DistintaBaseVend AS
SELECT v.*,
    COALESCE(ac.Codice, '') AS Codice, COALESCE(ac.Descrizione, '') AS Descrizione, COALESCE(um.Sigla, '') AS SiglaUM,
    COALESCE(ak.Codice, '') AS CodArt, COALESCE(ak.CodStato, 0) AS CodStatoArt
FROM Articolo_DistintaBaseVend v
LEFT JOIN Articolo ac ON ac.IDArt = v.IDArtComponente
LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = v.IDUnitaMisura
LEFT JOIN Articolo ak ON ak.IDArt = v.IDArt;

CREATE VIEW viewArticolo_StoricoLotti AS
SELECT l.*,
    COALESCE(a.Codice, '') AS CodArt, COALESCE(a.Descrizione, '') AS DescrArt, COALESCE(a.Descrizione, '') AS Descrizione,
    ufnDecodifica('TipoLotto', l.CodTipo) AS DescrTipo,
    COALESCE(d.DocCodPV, '') AS DocCodPV, COALESCE(d.DocCodPV2, '') AS DocCodPV2, COALESCE(d.DocCodForn, '') AS DocCodForn,
    COALESCE(d.DocCodRepartoProd, '') AS DocCodRepartoProd, COALESCE(d.DocCodMagazzinoProd, '') AS DocCodMagazzinoProd,
    COALESCE(d.DocCodOperatoreProd, '') AS DocCodOperatoreProd, COALESCE(d.DocNumero, '') AS DocNumero,
    COALESCE(d.InfoDocAcq, '') AS InfoDocAcq, COALESCE(d.DocCodTipoDocAcq, -1) AS DocCodTipoDocAcq,
    COALESCE(d.DocData, CAST('1900-01-01' AS DATETIME)) AS DocData
FROM Articolo_StoricoLotti l
LEFT JOIN Articolo a ON a.IDArt = l.IDArt
LEFT JOIN DocTestata d ON d.CodTipoDoc = l.CodTipoDoc AND d.IDDoc = l.IDDoc;

CREATE VIEW viewDocTrasfMerciRighe AS
SELECT r.IDDocTrasfMerciTestata, r.IDArt, r.Lotto, r.IDLotto
FROM DocTrasfMerciRighe r;

CREATE VIEW viewArticolo_StoricoPrezziAcq AS
SELECT s.*,
    ufnDecodifica('CausaleStoricoPrzAcq', s.CodCausale) AS DescrCausale,
    COALESCE(cl.Descrizione, '') AS DescrClusterPrezzi,
    COALESCE(fo.Descrizione, '') AS DescrForn
FROM Articolo_StoricoPrezziAcq s
LEFT JOIN ClusterPrezzi cl ON cl.IDClusterPrezzi = s.IDClusterPrezzi
LEFT JOIN Fornitore fo ON fo.IDFornitore = s.IDFornitore;

CREATE VIEW viewArticolo_StoricoPrezziVend AS
SELECT s.*,
    ufnDecodifica('CausaleStoricoPrzVend', s.CodCausale) AS DescrCausale,
    COALESCE(cl.Descrizione, '') AS DescrClusterPrezzi
FROM Articolo_StoricoPrezziVend s
LEFT JOIN ClusterPrezzi cl ON cl.IDClusterPrezzi = s.IDClusterPrezzi;
