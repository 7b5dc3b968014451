-- ZenraVia.Articoli database, MariaDB dialect: tables, loaded first.
-- Every column is NOT NULL; -1 means "no ID", 1900-01-01 "no date".

-- One row-version sequence for every table that has a TimeStampCol.
CREATE SEQUENCE seqTimeStampCol START WITH 1 INCREMENT BY 1;

-- Descriptions of every code the views decode, by domain.
CREATE TABLE Decodifica (
    Dominio VARCHAR(40) NOT NULL,
    Codice SMALLINT NOT NULL,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    PRIMARY KEY (Dominio, Codice)
);

CREATE TABLE ClusterPrezzi (
    IDClusterPrezzi INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    FLDefault BOOL NOT NULL DEFAULT 0
);

CREATE TABLE Promozione (
    IDPromo INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE TipoOfferta (
    IDTipoOfferta INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

-- Lookups: reference data maintained outside this library.
CREATE TABLE UnitaMisura (
    IDUnitaMisura INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    Sigla VARCHAR(10) NOT NULL DEFAULT ''
);

CREATE TABLE AliquotaIVA (
    IDAliquotaIVA INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    Aliquota DECIMAL(5,2) NOT NULL DEFAULT 0
);

CREATE TABLE RepartoCassa (
    IDRepartoCassa INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE Categoria (
    IDCategoria INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE Classe (
    IDClasse INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE SottoClasse (
    IDSottoClasse INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE GruppoArticoli (
    IDGruppoArt INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE Produttore (
    IDProduttore INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE Provenienza (
    IDProvenienza INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE Composizione (
    IDComposizione INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

-- CodTipo: 1 shelf, 2 offer, 3 product, 4 lot; one FLDefault row per CodTipo.
CREATE TABLE LayoutEtichetta (
    IDLayoutEtichetta INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    CodTipo SMALLINT NOT NULL DEFAULT 1,
    FLDefault BOOL NOT NULL DEFAULT 0
);

CREATE TABLE HoReCaReparto (
    IDHoReCaReparto INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE HoReCaCentroPrep (
    IDHoReCaCentroPrep INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE PuntoVendita (
    IDPV INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    IDClusterPrezzi INT NOT NULL DEFAULT -1,
    IDPVDeposito INT NOT NULL DEFAULT -1,
    FLMagEsterno BOOL NOT NULL DEFAULT 0,
    FLDeposito BOOL NOT NULL DEFAULT 0
);

CREATE TABLE BancoBilancia (
    IDBancoBilancia INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Numero SMALLINT NOT NULL DEFAULT 0,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE RaccoltaFid (
    IDRaccoltaFid INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    DataInizio DATETIME NOT NULL DEFAULT '1900-01-01',
    DataFine DATETIME NOT NULL DEFAULT '1900-01-01'
);

CREATE TABLE CategoriaTessFid (
    IDCategoriaTessFid INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE Fornitore (
    IDFornitore INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE ScalaCoperto (
    IDScalaCoperto INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) NOT NULL UNIQUE,
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE DepositoForn (
    IDDepositoForn INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDFornitore INT NOT NULL DEFAULT -1,
    Codice VARCHAR(20) NOT NULL DEFAULT '',
    Descrizione VARCHAR(100) NOT NULL DEFAULT ''
);

-- Article master.
CREATE TABLE Articolo (
    IDArt INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CodStato SMALLINT NOT NULL DEFAULT 0,
    Codice VARCHAR(20) NOT NULL,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    DescrBreve VARCHAR(40) NOT NULL DEFAULT '',
    CodTipoVendArt SMALLINT NOT NULL DEFAULT 1,
    IDGruppoArt INT NOT NULL DEFAULT -1,
    IDCategoria INT NOT NULL DEFAULT -1,
    IDClasse INT NOT NULL DEFAULT -1,
    IDSottoClasse INT NOT NULL DEFAULT -1,
    IDAliquotaIVA INT NOT NULL DEFAULT -1,
    IDUnitaMisuraConf INT NOT NULL DEFAULT -1,
    IDUnitaMisuraAcq INT NOT NULL DEFAULT -1,
    FLEvidenziaDocAcq BOOL NOT NULL DEFAULT 0,
    PezziImballo INT NOT NULL DEFAULT 1,
    IDRepartoCassa INT NOT NULL DEFAULT -1,
    IDProduttore INT NOT NULL DEFAULT -1,
    CodPosizionamento SMALLINT NOT NULL DEFAULT 0,
    CodStagionalita SMALLINT NOT NULL DEFAULT 0,
    IDProvenienza INT NOT NULL DEFAULT -1,
    IDComposizione INT NOT NULL DEFAULT -1,
    Nota TEXT NOT NULL DEFAULT '',
    QtaConf DECIMAL(18,3) NOT NULL DEFAULT 1,
    PathImmagine VARCHAR(260) NOT NULL DEFAULT '',
    FLImgToEComm BOOL NOT NULL DEFAULT 0,
    DescrEtichettaRiga1 VARCHAR(60) NOT NULL DEFAULT '',
    DescrEtichettaRiga2 VARCHAR(60) NOT NULL DEFAULT '',
    IDLayoutEtichettaStandard INT NOT NULL DEFAULT -1,
    IDLayoutEtichettaOfferta INT NOT NULL DEFAULT -1,
    IDLayoutEtichettaProdotto INT NOT NULL DEFAULT -1,
    IDLayoutEtichettaLotto INT NOT NULL DEFAULT -1,
    NumEtichetteStandard TINYINT UNSIGNED NOT NULL DEFAULT 1,
    NumEtichetteOfferta TINYINT UNSIGNED NOT NULL DEFAULT 0,
    OrdEtichetteFlussoTerm INT NOT NULL DEFAULT 0,
    IDLayoutEtichettaStampare INT NOT NULL DEFAULT -1,
    NumEtichetteStampare TINYINT UNSIGNED NOT NULL DEFAULT 0,
    IDLayoutEtichettaProdottoStampare INT NOT NULL DEFAULT -1,
    NumEtichetteProdottoStampare INT NOT NULL DEFAULT 0,
    IDLottoEtichettaProdottoStampare BIGINT NOT NULL DEFAULT -1,
    CodCausaleEtichetteStampare CHAR(20) NOT NULL DEFAULT '00000000000000000000',
    EtichetteCodTerm VARCHAR(20) NOT NULL DEFAULT '',
    OpzioniVendita_CodImpostaPrezzo SMALLINT NOT NULL DEFAULT 3,
    OpzioniVendita_CodImpostaQuantita SMALLINT NOT NULL DEFAULT 3,
    OpzioniVendita_ResoConsentito BOOL NOT NULL DEFAULT 1,
    OpzioniVendita_ScontiSubtotale BOOL NOT NULL DEFAULT 1,
    OpzioniVendita_Scontabile BOOL NOT NULL DEFAULT 1,
    OpzioniVendita_ObbligoCodiceAccessorio BOOL NOT NULL DEFAULT 0,
    OpzioniVendita_FinalizzaScontrino BOOL NOT NULL DEFAULT 0,
    OpzioniVendita_VerQtaResidua BOOL NOT NULL DEFAULT 0,
    EComm_FLAttivo BOOL NOT NULL DEFAULT 0,
    EComm_QtaSaleWarning DECIMAL(18,3) NOT NULL DEFAULT 0,
    EComm_QtaSaleRemove DECIMAL(18,3) NOT NULL DEFAULT 0,
    EComm_Descrizione VARCHAR(200) NOT NULL DEFAULT '',
    EComm_DescrEstesa TEXT NOT NULL DEFAULT '',
    QRCode VARCHAR(500) NOT NULL DEFAULT '',
    FLAbilitaGestLotti BOOL NOT NULL DEFAULT 0,
    FLAutoGenLotto BOOL NOT NULL DEFAULT 0,
    CodTipoLotto SMALLINT NOT NULL DEFAULT 0,
    PrefissoLotti VARCHAR(10) NOT NULL DEFAULT '',
    IngredientiRiga1 VARCHAR(100) NOT NULL DEFAULT '',
    IngredientiRiga2 VARCHAR(100) NOT NULL DEFAULT '',
    IngredientiRiga3 VARCHAR(100) NOT NULL DEFAULT '',
    IngredientiRiga4 VARCHAR(100) NOT NULL DEFAULT '',
    IngredientiRiga5 VARCHAR(100) NOT NULL DEFAULT '',
    IngredientiRiga6 VARCHAR(100) NOT NULL DEFAULT '',
    IngredientiRiga7 VARCHAR(100) NOT NULL DEFAULT '',
    IngredientiRiga8 VARCHAR(100) NOT NULL DEFAULT '',
    IngredientiRiga9 VARCHAR(100) NOT NULL DEFAULT '',
    IngredientiRiga10 VARCHAR(100) NOT NULL DEFAULT '',
    AllergeniRiga1 VARCHAR(100) NOT NULL DEFAULT '',
    AllergeniRiga2 VARCHAR(100) NOT NULL DEFAULT '',
    AllergeniRiga3 VARCHAR(100) NOT NULL DEFAULT '',
    AllergeniRiga4 VARCHAR(100) NOT NULL DEFAULT '',
    AllergeniRiga5 VARCHAR(100) NOT NULL DEFAULT '',
    GGScadenzaLotto SMALLINT NOT NULL DEFAULT 0,
    GGScadenzaLottoATM SMALLINT NOT NULL DEFAULT 0,
    HoReCaCodTipoArt SMALLINT NOT NULL DEFAULT 0,
    HoReCaCodiceVariante SMALLINT NOT NULL DEFAULT 0,
    HoReCaCodTipoVariante SMALLINT NOT NULL DEFAULT 0,
    HoReCaVarianteIncremento DECIMAL(18,4) NOT NULL DEFAULT 0,
    HoReCaVarianteDecremento DECIMAL(18,4) NOT NULL DEFAULT 0,
    HoReCaHoReCaPreferiti BOOL NOT NULL DEFAULT 0,
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (Codice),
    INDEX (IDGruppoArt),
    INDEX (CodStato)
);

-- Extra e-commerce images of an article.
CREATE TABLE Articolo_ECommImg (
    IDArtECommImg BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDArt INT NOT NULL,
    PathImmagine VARCHAR(260) NOT NULL DEFAULT '',
    FLImgToEcomm BOOL NOT NULL DEFAULT 0,
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    INDEX (IDArt)
);

-- Information lines printed on the product label (the name is spelled as the code spells it).
CREATE TABLE Articolo_InfornazioniEtichettaProdotto (
    IDArt INT NOT NULL,
    Codice SMALLINT NOT NULL,
    ValoreInfo1 VARCHAR(100) NOT NULL DEFAULT '',
    ValoreInfo2 VARCHAR(100) NOT NULL DEFAULT '',
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    PRIMARY KEY (IDArt, Codice)
);

-- Till codes (EAN, PLU, scale EAN, carton EAN, loyalty rewards).
CREATE TABLE Articolo_CodiciCassa (
    IDArtCodCassa INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDArt INT NOT NULL,
    Codice VARCHAR(20) NOT NULL,
    CodTipo TINYINT UNSIGNED NOT NULL DEFAULT 1,
    CodStato TINYINT UNSIGNED NOT NULL DEFAULT 0,
    Descrizione VARCHAR(255) NOT NULL DEFAULT '',
    NumPezzi SMALLINT NOT NULL DEFAULT 1,
    Prezzo DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoVal DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoPerc DECIMAL(18,4) NOT NULL DEFAULT 0,
    IDLayoutEtichettaStandard INT NOT NULL DEFAULT -1,
    IDLayoutEtichettaOfferta INT NOT NULL DEFAULT -1,
    NumEtichetteStandard TINYINT UNSIGNED NOT NULL DEFAULT 1,
    NumEtichetteOfferta TINYINT UNSIGNED NOT NULL DEFAULT 0,
    NumEtichetteStampare TINYINT UNSIGNED NOT NULL DEFAULT 0,
    IDLayoutEtichettaStampare INT NOT NULL DEFAULT -1,
    IDRaccoltaFid INT NOT NULL DEFAULT -1,
    IDCategoriaTessFid INT NOT NULL DEFAULT -1,
    CostoPunti INT NOT NULL DEFAULT 0,
    FLEtichettaScaffale BOOL NOT NULL DEFAULT 0,
    FLEtichettaProdotto BOOL NOT NULL DEFAULT 0,
    DataUltimaVendita DATETIME NOT NULL DEFAULT '1900-01-01',
    DataInserimento DATETIME(3) NOT NULL DEFAULT NOW(3),
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (Codice),
    INDEX (IDArt)
);

-- Scale codes per scale counter.
CREATE TABLE Articolo_CodiciBilancia (
    IDArtCodBilancia INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDArt INT NOT NULL,
    IDArtCodCassa INT NOT NULL DEFAULT -1,
    CodStato TINYINT UNSIGNED NOT NULL DEFAULT 0,
    IDBancoBilancia INT NOT NULL,
    CodTipo TINYINT UNSIGNED NOT NULL DEFAULT 1,
    Codice VARCHAR(20) NOT NULL,
    CodTasto SMALLINT NOT NULL DEFAULT 0,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    Prezzo DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoVal DECIMAL(18,4) NOT NULL DEFAULT 0,
    GGConservazione SMALLINT NOT NULL DEFAULT 0,
    CodLayout SMALLINT NOT NULL DEFAULT 0,
    Tara DECIMAL(18,3) NOT NULL DEFAULT 0,
    Etichetta1 VARCHAR(100) NOT NULL DEFAULT '',
    Etichetta2 VARCHAR(100) NOT NULL DEFAULT '',
    Etichetta3 VARCHAR(100) NOT NULL DEFAULT '',
    Etichetta4 VARCHAR(100) NOT NULL DEFAULT '',
    Etichetta5 VARCHAR(100) NOT NULL DEFAULT '',
    Etichetta6 VARCHAR(100) NOT NULL DEFAULT '',
    Etichetta7 VARCHAR(100) NOT NULL DEFAULT '',
    Etichetta8 VARCHAR(100) NOT NULL DEFAULT '',
    Etichetta9 VARCHAR(100) NOT NULL DEFAULT '',
    Etichetta10 VARCHAR(100) NOT NULL DEFAULT '',
    FLTracciabilita BOOL NOT NULL DEFAULT 0,
    Varieta VARCHAR(50) NOT NULL DEFAULT '',
    Origine VARCHAR(50) NOT NULL DEFAULT '',
    Categoria VARCHAR(50) NOT NULL DEFAULT '',
    Calibro VARCHAR(50) NOT NULL DEFAULT '',
    Nota TEXT NOT NULL DEFAULT '',
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (Codice, IDBancoBilancia),
    INDEX (IDArt)
);

-- Purchase price and five sale-price tiers of an article in a cluster; markup and margin are derived.
CREATE TABLE Articolo_PrezzoVendCluster (
    IDArtPrezzoVendCluster INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDClusterPrezzi INT NOT NULL,
    IDArt INT NOT NULL,
    PrezzoAcq DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVend DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVend2 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato2 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVend3 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato3 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVend4 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato4 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVend5 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato5 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PercRicarico DECIMAL(18,4) AS (IF(PrezzoAcq = 0 OR PrezzoVend = 0, 0, ROUND((PrezzoVend - PrezzoAcq) / PrezzoAcq * 100, 2))) PERSISTENT,
    PercRicarico2 DECIMAL(18,4) AS (IF(PrezzoAcq = 0 OR PrezzoVend2 = 0, 0, ROUND((PrezzoVend2 - PrezzoAcq) / PrezzoAcq * 100, 2))) PERSISTENT,
    PercRicarico3 DECIMAL(18,4) AS (IF(PrezzoAcq = 0 OR PrezzoVend3 = 0, 0, ROUND((PrezzoVend3 - PrezzoAcq) / PrezzoAcq * 100, 2))) PERSISTENT,
    PercRicarico4 DECIMAL(18,4) AS (IF(PrezzoAcq = 0 OR PrezzoVend4 = 0, 0, ROUND((PrezzoVend4 - PrezzoAcq) / PrezzoAcq * 100, 2))) PERSISTENT,
    PercRicarico5 DECIMAL(18,4) AS (IF(PrezzoAcq = 0 OR PrezzoVend5 = 0, 0, ROUND((PrezzoVend5 - PrezzoAcq) / PrezzoAcq * 100, 2))) PERSISTENT,
    PercMargine DECIMAL(18,4) AS (IF(PrezzoAcq = 0 OR PrezzoVend = 0, 0, ROUND((PrezzoVend - PrezzoAcq) / PrezzoVend * 100, 2))) PERSISTENT,
    PercMargine2 DECIMAL(18,4) AS (IF(PrezzoAcq = 0 OR PrezzoVend2 = 0, 0, ROUND((PrezzoVend2 - PrezzoAcq) / PrezzoVend2 * 100, 2))) PERSISTENT,
    PercMargine3 DECIMAL(18,4) AS (IF(PrezzoAcq = 0 OR PrezzoVend3 = 0, 0, ROUND((PrezzoVend3 - PrezzoAcq) / PrezzoVend3 * 100, 2))) PERSISTENT,
    PercMargine4 DECIMAL(18,4) AS (IF(PrezzoAcq = 0 OR PrezzoVend4 = 0, 0, ROUND((PrezzoVend4 - PrezzoAcq) / PrezzoVend4 * 100, 2))) PERSISTENT,
    PercMargine5 DECIMAL(18,4) AS (IF(PrezzoAcq = 0 OR PrezzoVend5 = 0, 0, ROUND((PrezzoVend5 - PrezzoAcq) / PrezzoVend5 * 100, 2))) PERSISTENT,
    CodStatoAssortimento SMALLINT NOT NULL DEFAULT 1,
    PrezzoVendConsigliato DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendConsigliatoData DATETIME NOT NULL DEFAULT '1900-01-01',
    PrezzoVendConsigliatoCodApplicazione SMALLINT NOT NULL DEFAULT 0,
    DataInserimento DATETIME NOT NULL DEFAULT NOW(),
    DataModifica DATETIME NOT NULL DEFAULT NOW(),
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (IDClusterPrezzi, IDArt),
    INDEX (IDArt)
);

-- Offer headers; IDPVAttivazione holds the store IDs joined with '|'.
CREATE TABLE OffertaTestata (
    IDOffertaTestata INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDClusterPrezzi INT NOT NULL DEFAULT -1,
    IDPVAttivazione VARCHAR(1000) NOT NULL DEFAULT '',
    Codice VARCHAR(20) NOT NULL DEFAULT '',
    CodStato SMALLINT NOT NULL DEFAULT 0,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    IDCategoriaTessFid INT NOT NULL DEFAULT -1,
    IDRaccoltaFid INT NOT NULL DEFAULT -1,
    IDTipoOfferta INT NOT NULL DEFAULT -1,
    IDPromo INT NOT NULL DEFAULT -1,
    DataInizio DATETIME NOT NULL DEFAULT '1900-01-01',
    DataFine DATETIME NOT NULL DEFAULT '1900-01-01',
    CodGGAttivazione TINYINT UNSIGNED NOT NULL DEFAULT 127,
    Nota TEXT NOT NULL DEFAULT '',
    DataStampaAnticipataEtichette DATETIME NOT NULL DEFAULT '1900-01-01',
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    INDEX (Codice)
);

-- Offer lines; IDEntitaAnag is a till code, article, group or till department by CodTipoEntitaAnag (1-4).
CREATE TABLE OffertaDettaglio (
    IDOffertaDettaglio INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDOffertaTestata INT NOT NULL,
    CodTipo SMALLINT NOT NULL DEFAULT 1,
    CodStato SMALLINT NOT NULL DEFAULT 4,
    CodTipoEntitaAnag TINYINT UNSIGNED NOT NULL DEFAULT 2,
    IDEntitaAnag INT NOT NULL DEFAULT -1,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    DataInizio DATETIME NOT NULL DEFAULT '1900-01-01',
    DataFine DATETIME NOT NULL DEFAULT '1900-01-01',
    PrezzoVend DECIMAL(18,4) NOT NULL DEFAULT 0,
    CodTipoValAtt SMALLINT NOT NULL DEFAULT 1,
    ValAtt DECIMAL(18,4) NOT NULL DEFAULT 1,
    ValAttStep DECIMAL(18,4) NOT NULL DEFAULT 1,
    SogliaAtt DECIMAL(18,4) NOT NULL DEFAULT 0,
    SogliaSubtotale DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValRicompensa DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValAtt2 DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValRicompensa2 DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValAtt3 DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValRicompensa3 DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValAtt4 DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValRicompensa4 DECIMAL(18,4) NOT NULL DEFAULT 0,
    CodOffertaCassa SMALLINT NOT NULL DEFAULT -1,
    CodiceMIX INT NOT NULL DEFAULT 0,
    Nota TEXT NOT NULL DEFAULT '',
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (IDOffertaTestata, CodTipoEntitaAnag, IDEntitaAnag),
    INDEX (CodTipoEntitaAnag, IDEntitaAnag)
);

-- Suppliers' codes of an article.
CREATE TABLE Fornitore_Articoli (
    IDArtForn INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDFornitore INT NOT NULL,
    IDArt INT NOT NULL,
    CodArtForn VARCHAR(30) NOT NULL,
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    NumRigaListino INT NOT NULL DEFAULT 0,
    PezziCartone INT NOT NULL DEFAULT 1,
    PalletNumImballiStrato SMALLINT NOT NULL DEFAULT 0,
    PalletNumImballi SMALLINT NOT NULL DEFAULT 0,
    PalletNumStrati SMALLINT NOT NULL DEFAULT 0,
    FLAttivo BOOL NOT NULL DEFAULT 1,
    FLEsportato BOOL NOT NULL DEFAULT 0,
    Nota TEXT NOT NULL DEFAULT '',
    DataInserimento DATETIME(3) NOT NULL DEFAULT NOW(3),
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (IDFornitore, CodArtForn),
    INDEX (IDArt)
);

-- Suppliers' price lists, filled by the price-list import outside this library.
CREATE TABLE Fornitore_Articoli_Listino (
    IDArtForn INT NOT NULL,
    DataInizio DATETIME NOT NULL,
    PrezzoAcq DECIMAL(18,4) NOT NULL DEFAULT 0,
    PRIMARY KEY (IDArtForn, DataInizio)
);

-- Whether a supplier code can be ordered by a store.
CREATE TABLE Fornitore_PuntoVendita_Articoli (
    IDArtFornPV INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDArtForn INT NOT NULL,
    IDPV INT NOT NULL,
    FLOrdinabile BOOL NOT NULL DEFAULT 0,
    DataNPO DATETIME NOT NULL DEFAULT '1900-01-01',
    IDDepositoForn INT NOT NULL DEFAULT -1,
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (IDArtForn, IDPV)
);

-- An article's settings in a store.
CREATE TABLE Articolo_PuntoVendita (
    IDArtPV INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDArt INT NOT NULL,
    IDPV INT NOT NULL,
    ScortaMin DECIMAL(18,3) NOT NULL DEFAULT 0,
    ScortaMax DECIMAL(18,3) NOT NULL DEFAULT 0,
    DataInventario DATETIME NOT NULL DEFAULT '1900-01-01',
    IDFornUltimoOrdine INT NOT NULL DEFAULT -1,
    IDFornUltimoAcq INT NOT NULL DEFAULT -1,
    DataUltimoOrdine DATETIME NOT NULL DEFAULT '1900-01-01',
    DataUltimoAcq DATETIME NOT NULL DEFAULT '1900-01-01',
    QtaUltimoOrdine DECIMAL(18,3) NOT NULL DEFAULT 0,
    QtaUltimoAcq DECIMAL(18,3) NOT NULL DEFAULT 0,
    ValUltimoOrdine DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValUltimoAcq DECIMAL(18,4) NOT NULL DEFAULT 0,
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (IDArt, IDPV)
);

-- Restaurant settings of an article in a store.
CREATE TABLE Articolo_PuntoVendita_HoReCa (
    IDArtPVHoReCa INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDPV INT NOT NULL,
    IDArt INT NOT NULL,
    FLAttivo BOOL NOT NULL DEFAULT 0,
    FLAbilitaGestGiacenze BOOL NOT NULL DEFAULT 0,
    FLTastoColoriPersonalizzati BOOL NOT NULL DEFAULT 0,
    TastoColoreSfondo INT NOT NULL DEFAULT 16777215,
    TastoColoreCarattere INT NOT NULL DEFAULT 0,
    FLPreferitiBAR BOOL NOT NULL DEFAULT 0,
    FLPreferitiTavoli BOOL NOT NULL DEFAULT 0,
    FLPreferitiPalmari BOOL NOT NULL DEFAULT 0,
    IDHoReCaCentroPrep INT NOT NULL DEFAULT -1,
    IDHoReCaCentroPrep2 INT NOT NULL DEFAULT -1,
    IDHoReCaReparto INT NOT NULL DEFAULT -1,
    CodTipoCalcoloPrezzoArtCombinazione SMALLINT NOT NULL DEFAULT 1,
    MaxGustiArtCombinazione TINYINT UNSIGNED NOT NULL DEFAULT 0,
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (IDPV, IDArt)
);

-- Components of a HoReCa menu or combination article in a store.
CREATE TABLE Articolo_PuntoVendita_HoReCaArtComposto (
    IDPV INT NOT NULL,
    IDArt INT NOT NULL,
    CodSottoMenu TINYINT UNSIGNED NOT NULL DEFAULT 0,
    NumRiga INT NOT NULL DEFAULT 1,
    CodTipoEntitaAnag SMALLINT NOT NULL DEFAULT 1,
    IDEntitaAnag INT NOT NULL DEFAULT -1,
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    PRIMARY KEY (IDPV, IDArt, CodSottoMenu, NumRiga)
);

-- Stock counters of an article in a store, kept by the movement procedures.
CREATE TABLE Articolo_PuntoVendita_Contatori (
    IDArtPVContatori INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDPV INT NOT NULL,
    IDArt INT NOT NULL,
    QtaGiacenzaIniziale INT NOT NULL DEFAULT 0,
    QtaAcquistato INT NOT NULL DEFAULT 0,
    QtaVenduto INT NOT NULL DEFAULT 0,
    QtaGiacenza INT NOT NULL DEFAULT 0,
    QtaMisuraGiacenzaIniziale DECIMAL(18,3) NOT NULL DEFAULT 0,
    QtaMisuraAcquistato DECIMAL(18,3) NOT NULL DEFAULT 0,
    QtaMisuraVenduto DECIMAL(18,3) NOT NULL DEFAULT 0,
    QtaMisuraGiacenza DECIMAL(18,3) NOT NULL DEFAULT 0,
    ValGiacenzaIniziale DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValAcquistato DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValVenduto DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValGiacenza DECIMAL(18,4) NOT NULL DEFAULT 0,
    QuantitaImpegnata INT NOT NULL DEFAULT 0,
    QtaMisuraImpegnata DECIMAL(18,3) NOT NULL DEFAULT 0,
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (IDPV, IDArt)
);

-- Stock movements of an article in a store (CodTipo: Decodifica TipoMovimento).
CREATE TABLE Articolo_PuntoVendita_Movimenti (
    IDPV INT NOT NULL,
    IDArt INT NOT NULL,
    CodTipo SMALLINT NOT NULL,
    Data DATETIME NOT NULL,
    Quantita DECIMAL(18,3) NOT NULL DEFAULT 0,
    QtaMisura DECIMAL(18,3) NOT NULL DEFAULT 0,
    ValAcq DECIMAL(18,4) NOT NULL DEFAULT 0,
    ValVend DECIMAL(18,4) NOT NULL DEFAULT 0,
    InfoDocRif VARCHAR(100) NOT NULL DEFAULT '',
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    PRIMARY KEY (IDPV, IDArt, CodTipo, Data)
);

-- Production bills of materials: headers, catalogue of components, lines.
CREATE TABLE Articolo_DistintaBase (
    IDArtDistintaBase INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDArt INT NOT NULL,
    Codice VARCHAR(20) NOT NULL DEFAULT '',
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    Quantita DECIMAL(18,3) NOT NULL DEFAULT 1,
    Tempo INT NOT NULL DEFAULT 0,
    Nota TEXT NOT NULL DEFAULT '',
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    INDEX (IDArt)
);

CREATE TABLE Componenti_DistintaBase (
    IDCompDistintaBase INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CodTipo SMALLINT NOT NULL DEFAULT 1,
    IDArt INT NOT NULL DEFAULT -1,
    Codice VARCHAR(20) NOT NULL DEFAULT '',
    Descrizione VARCHAR(100) NOT NULL DEFAULT '',
    PercScarto DECIMAL(18,4) NOT NULL DEFAULT 0,
    IDUnitaMisuraRif INT NOT NULL DEFAULT -1
);

CREATE TABLE Articolo_DistintaBase_Componenti (
    IDArtDistinaBaseComp INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDArtDistintaBase INT NOT NULL,
    IDCompDistintaBase INT NOT NULL,
    NumRiga INT NOT NULL,
    IDUnitaMisura INT NOT NULL DEFAULT -1,
    Quantita DECIMAL(18,3) NOT NULL DEFAULT 0,
    Costo DECIMAL(18,4) NOT NULL DEFAULT 0,
    FLFisso BOOL NOT NULL DEFAULT 0,
    Nota TEXT NOT NULL DEFAULT '',
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (IDArtDistintaBase, NumRiga)
);

-- Sale kits: an article sold as a set of articles.
CREATE TABLE Articolo_DistintaBaseVend (
    IDArtDistintaBaseVend INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDArt INT NOT NULL,
    IDArtComponente INT NOT NULL,
    NumRiga INT NOT NULL,
    IDUnitaMisura INT NOT NULL DEFAULT -1,
    Quantita DECIMAL(18,3) NOT NULL DEFAULT 0,
    Nota TEXT NOT NULL DEFAULT '',
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (IDArt, NumRiga)
);

-- Documents that create lots and goods-transfer rows, written by document posting outside this library.
CREATE TABLE DocTestata (
    CodTipoDoc SMALLINT NOT NULL,
    IDDoc BIGINT NOT NULL,
    DocNumero VARCHAR(20) NOT NULL DEFAULT '',
    DocCodPV VARCHAR(20) NOT NULL DEFAULT '',
    DocCodPV2 VARCHAR(20) NOT NULL DEFAULT '',
    DocCodForn VARCHAR(20) NOT NULL DEFAULT '',
    DocCodRepartoProd VARCHAR(20) NOT NULL DEFAULT '',
    DocCodMagazzinoProd VARCHAR(20) NOT NULL DEFAULT '',
    DocCodOperatoreProd VARCHAR(20) NOT NULL DEFAULT '',
    InfoDocAcq VARCHAR(200) NOT NULL DEFAULT '',
    DocData DATETIME NOT NULL DEFAULT '1900-01-01',
    DocCodTipoDocAcq SMALLINT NOT NULL DEFAULT -1,
    PRIMARY KEY (CodTipoDoc, IDDoc)
);

CREATE TABLE DocTrasfMerciRighe (
    IDDocTrasfMerciRighe INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDDocTrasfMerciTestata BIGINT NOT NULL,
    IDArt INT NOT NULL,
    Lotto VARCHAR(30) NOT NULL DEFAULT '',
    IDLotto BIGINT NOT NULL DEFAULT -1
);

-- Lots of an article (QtaEntrata / QtaUscita are kept by document posting).
CREATE TABLE Articolo_StoricoLotti (
    IDLotto BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    IDArt INT NOT NULL,
    CodTipoDoc SMALLINT NOT NULL,
    IDDoc BIGINT NOT NULL,
    Codice VARCHAR(30) NOT NULL,
    CodTipo SMALLINT NOT NULL DEFAULT 0,
    Data DATETIME NOT NULL,
    DataScadenza DATETIME NOT NULL DEFAULT '1900-01-01',
    CodBilancia VARCHAR(20) NOT NULL DEFAULT '',
    FLConservazioneATM BOOL NOT NULL DEFAULT 0,
    Nota TEXT NOT NULL DEFAULT '',
    QtaEntrata DECIMAL(18,3) NOT NULL DEFAULT 0,
    QtaUscita DECIMAL(18,3) NOT NULL DEFAULT 0,
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    UNIQUE (IDArt, CodTipoDoc, IDDoc, Codice),
    INDEX (IDArt, Codice)
);

-- Purchase-price history, one row per cluster, article and moment.
CREATE TABLE Articolo_StoricoPrezziAcq (
    IDClusterPrezzi INT NOT NULL,
    IDArt INT NOT NULL,
    Data DATETIME(3) NOT NULL,
    IDFornitore INT NOT NULL DEFAULT -1,
    CodArtForn VARCHAR(30) NOT NULL DEFAULT '',
    CodCausale SMALLINT NOT NULL DEFAULT 1,
    PrezzoAcq DECIMAL(18,4) NOT NULL DEFAULT 0,
    CostoAggVal DECIMAL(18,4) NOT NULL DEFAULT 0,
    CostoAggPerc DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoVal DECIMAL(18,4) NOT NULL DEFAULT 0,
    ScontoPerc VARCHAR(30) NOT NULL DEFAULT '',
    ScontoMerce VARCHAR(30) NOT NULL DEFAULT '',
    Ventilazioni DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoAcqNetto DECIMAL(18,4) NOT NULL DEFAULT 0,
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    PRIMARY KEY (IDClusterPrezzi, IDArt, Data)
);

-- Sale-price history (five VAT-inclusive tiers); cause 3 rows are written by the head-office feed.
CREATE TABLE Articolo_StoricoPrezziVend (
    IDClusterPrezzi INT NOT NULL,
    IDArt INT NOT NULL,
    Data DATETIME(3) NOT NULL,
    CodCausale SMALLINT NOT NULL DEFAULT 1,
    PrezzoVendIvato DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato2 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato3 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato4 DECIMAL(18,4) NOT NULL DEFAULT 0,
    PrezzoVendIvato5 DECIMAL(18,4) NOT NULL DEFAULT 0,
    TimeStampCol BIGINT NOT NULL DEFAULT (NEXT VALUE FOR seqTimeStampCol),
    PRIMARY KEY (IDClusterPrezzi, IDArt, Data),
    INDEX (Data, CodCausale)
);
