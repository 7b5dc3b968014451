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
