-- Die Tabellen der Datenbank, die PMForms liest, als PostgreSQL-Schema PM
CREATE SCHEMA PM;

-- Felder der PDF-Formulare je Vorgang (RepID): DBTable ist ein SELECT mit den Platzhaltern
-- %lngID2%, %lngID3% und %strFilter%; fixe Felder haben weder DBTable noch DBField, ihr Wert steht in DBTyp
CREATE TABLE PM.tblPDFRepFields (
    RepID       varchar(10) NOT NULL,
    RepFilename varchar(255),
    DBTable     varchar(2000),
    DBField     varchar(128),
    DBTyp       varchar(255),
    RepField    varchar(128)
);

-- Mitarbeiter, Bewerber und Klienten; Dokument4 nennt eine eigene PDF-Vorlage, Bild ist das Foto eines Mitarbeiters (JPEG)
CREATE TABLE PM.tblPers (
    persnr     integer NOT NULL,
    Fil        integer NOT NULL,
    Dokument4  varchar(255),
    Name       varchar(60),
    Befristet  boolean,
    Probezeit  boolean,
    Stunden    numeric(5,1),
    Lohn       numeric(10,2),
    Zuschlag   numeric(6,4),
    Bild       bytea,
    PRIMARY KEY (persnr, Fil)
);

CREATE TABLE PM.tblBew (
    persnr     integer NOT NULL,
    Fil        integer NOT NULL,
    Dokument4  varchar(255),
    PRIMARY KEY (persnr, Fil)
);

CREATE TABLE PM.tblKlienten (
    persnr     integer NOT NULL,
    Fil        integer NOT NULL,
    Dokument4  varchar(255),
    PRIMARY KEY (persnr, Fil)
);

-- Kunden; av_auev nennt eine eigene PDF-Vorlage für Arbeitnehmerüberlassungsverträge
CREATE TABLE PM.tblDebit (
    DebitNr    integer PRIMARY KEY,
    av_auev    varchar(255)
);

-- Aufträge; KEY JOIN mit tblDebit folgt dem Fremdschlüssel DebitNr
CREATE TABLE PM.Auftrage (
    ID         integer NOT NULL,
    FilA       integer NOT NULL,
    DebitNr    integer NOT NULL REFERENCES PM.tblDebit,
    PRIMARY KEY (ID, FilA)
);
