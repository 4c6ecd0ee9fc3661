-- MaintPro: the archive (Template/archivio.arc). Build: sqlite3 archivio.arc < archivio.sql
-- The working tables of the project template other than Fabbricati, with the same columns
-- (rows are copied both ways), and the archive version read by ControllaVersioneArchivio().
-- Types: see default.sql.

CREATE TABLE Versione (Versione TEXT);
INSERT INTO Versione VALUES ('2024');

CREATE TABLE Subsistemi (
  IDSubsistema   INTEGER PRIMARY KEY AUTOINCREMENT,
  IDFabbricato   INTEGER,
  nomesubsistema TEXT COLLATE NOCASE,
  descrizione    TEXT,
  Vuoto          INTEGER DEFAULT 0,
  idinserimento  INTEGER,
  Codice         TEXT COLLATE NOCASE,
  fl_st          BOOLEAN NOT NULL ON CONFLICT REPLACE DEFAULT 0);

CREATE TABLE Componenti (
  IDComponente   INTEGER PRIMARY KEY AUTOINCREMENT,
  IDFabbricato   INTEGER,
  IDSubsistema   INTEGER,
  nomecomponente TEXT COLLATE NOCASE,
  IDModello      INTEGER,
  descrizione    TEXT,
  idinserimento  INTEGER,
  Codice         TEXT COLLATE NOCASE,
  fl_st          BOOLEAN NOT NULL ON CONFLICT REPLACE DEFAULT 0);

CREATE TABLE Schede (
  IDSchede       INTEGER PRIMARY KEY AUTOINCREMENT,
  IDFabbricato   INTEGER,
  IDComponente   INTEGER,
  nomeschede     TEXT COLLATE NOCASE,
  descrizione    TEXT,
  usocorretto    TEXT,
  immagine       TEXT,
  idinserimento  INTEGER,
  Codice         TEXT COLLATE NOCASE,
  fl_st          BOOLEAN NOT NULL ON CONFLICT REPLACE DEFAULT 0);

-- bottone: bot2 Ubicazione, bot3 Documentazione, bot4 Requisiti e Prestazioni.
-- IDComponente is text, as the code compares it with quoted values.
CREATE TABLE Des_componenti (
  PrimaryKey     INTEGER PRIMARY KEY AUTOINCREMENT,
  IDComponente   TEXT COLLATE NOCASE,
  IDFabbricato   INTEGER,
  bottone        TEXT COLLATE NOCASE,
  Titolo         TEXT COLLATE NOCASE,
  descrizione    TEXT,
  luogo          TEXT,
  repertorio     TEXT,
  prestazioni    TEXT,
  livelli_minimi TEXT,
  normativa      TEXT,
  immagine       TEXT,
  pm             BOOLEAN NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  mm             BOOLEAN NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  mt             BOOLEAN NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  mu             BOOLEAN NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  classe_req     INTEGER DEFAULT 0,
  KeyCtrl        INTEGER,
  Codice         TEXT COLLATE NOCASE);

-- IDBottoni: B_diag, B_anom, B_cont, B_inma, B_note, B_isdi.
-- Periodicita is text: B_isdi rows keep the CER code there.
CREATE TABLE Tab_Bottoni (
  IDTabBot       INTEGER PRIMARY KEY AUTOINCREMENT,
  IDSchede       INTEGER,
  IDBottoni      TEXT COLLATE NOCASE,
  Titolo         TEXT COLLATE NOCASE,
  Descrizione    TEXT,
  Utente         BOOLEAN NOT NULL ON CONFLICT REPLACE DEFAULT 0,
  Ditta          INTEGER DEFAULT 0,
  Procedura      INTEGER DEFAULT 0,
  Periodicita    TEXT,
  Durata         INTEGER DEFAULT 0,
  Costo          CURRENCY,
  Cadenza        TEXT COLLATE NOCASE,
  Scadenza       DATETIME,
  Codice         TEXT COLLATE NOCASE,
  KeyCtrl        INTEGER);

-- bottone1..bottone12: button ids; the text 'Null' marks an empty slot.
CREATE TABLE Modelli (
  PrimaryKey  INTEGER PRIMARY KEY,
  NomeModello TEXT,
  bottone1 TEXT, bottone2 TEXT, bottone3 TEXT, bottone4 TEXT, bottone5 TEXT, bottone6 TEXT,
  bottone7 TEXT, bottone8 TEXT, bottone9 TEXT, bottone10 TEXT, bottone11 TEXT, bottone12 TEXT);

CREATE TABLE Bottoni (
  IDBottoni   TEXT PRIMARY KEY COLLATE NOCASE,
  NomeBottoni TEXT,
  TipoModello TEXT);

CREATE TABLE Tab_CL_Requisiti (
  ID_Req      INTEGER PRIMARY KEY AUTOINCREMENT,
  Descrizione TEXT COLLATE NOCASE,
  ClEsigenza  TEXT);

CREATE TABLE Tab_Ditte (
  ID          INTEGER PRIMARY KEY AUTOINCREMENT,
  Descrizione TEXT COLLATE NOCASE,
  Codice      TEXT COLLATE NOCASE);

CREATE TABLE Tab_Controllo (
  ID          INTEGER PRIMARY KEY AUTOINCREMENT,
  Descrizione TEXT COLLATE NOCASE,
  Codice      TEXT COLLATE NOCASE);

-- A control (Tab_Bottoni B_cont) and its requirements (KeyID = Des_componenti.PrimaryKey).
CREATE TABLE Tab_Con_RP (
  ID        INTEGER PRIMARY KEY AUTOINCREMENT,
  IDTabBot  INTEGER,
  KeyID     INTEGER,
  fl_stampa BOOLEAN NOT NULL ON CONFLICT REPLACE DEFAULT 0);

-- A control and its anomalies (KeyID = Tab_Bottoni.IDTabBot of a B_anom row).
CREATE TABLE Tab_Con_AN (
  ID        INTEGER PRIMARY KEY AUTOINCREMENT,
  IDTabBot  INTEGER,
  KeyID     INTEGER);

-- Fixed rows: model 8 is the one new components get.
INSERT INTO Modelli VALUES (8, 'Unità tecnologica',
  'B_diag', 'B_anom', 'B_cont', 'B_inma', 'B_note', 'B_isdi',
  'Null', 'Null', 'Null', 'Null', 'Null', 'Null');
INSERT INTO Bottoni VALUES ('B_diag', 'Diagnostica', '');
INSERT INTO Bottoni VALUES ('B_anom', 'Anomalie', '');
INSERT INTO Bottoni VALUES ('B_cont', 'Controlli', '');
INSERT INTO Bottoni VALUES ('B_inma', 'Interventi', '');
INSERT INTO Bottoni VALUES ('B_note', 'Note', '');
INSERT INTO Bottoni VALUES ('B_isdi', 'Fine Vita', '');
INSERT INTO Tab_CL_Requisiti (ID_Req, Descrizione) VALUES (1, 'Non definita');
