-- MaintPro: project template (Template/default.set). Build: sqlite3 default.set < default.sql
-- New projects (*.mnp) are byte copies of that file.
-- Types: TEXT for Access text and memo, BOOLEAN ... DEFAULT 0 for Yes/No (stored 0/1),
-- INTEGER PRIMARY KEY AUTOINCREMENT for AutoNumber keys, DATETIME for dates, NOCASE on text
-- that is compared or sorted (Access compares text without case).
-- idinserimento and Titolo are spelt as the code sorts by them (BindingSource.Sort): Mono
-- matches a sort column with its case.

-- ===== working tables (also the archive's: archivio.sql reads this file) =====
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

-- ===== project only =====
-- The building ("Opera"). Left empty: the code expects the first one to get IDFabbricato 1.
CREATE TABLE Fabbricati (
  IDFabbricato INTEGER PRIMARY KEY AUTOINCREMENT,
  IDOpera      TEXT COLLATE NOCASE,
  descrizione  TEXT,
  citta        TEXT,
  via          TEXT,
  prov         TEXT,
  datacostru   DATETIME,
  dataristru   DATETIME,
  Topera       TEXT,
  Dopera       TEXT,
  Studio       TEXT);

-- ===== print tables (project only), emptied and refilled by each print =====
CREATE TABLE Stampa_RP_Schede (
  ID       INTEGER PRIMARY KEY AUTOINCREMENT,
  IDTabBot INTEGER,
  KeyID    INTEGER,
  Codice   TEXT COLLATE NOCASE);

-- IDInserimento holds the subsystem code ("Su-001").
CREATE TABLE Stampa_Sub (
  IDKey         INTEGER PRIMARY KEY AUTOINCREMENT,
  IDFabbricato  INTEGER,
  IDOpera       TEXT,
  IDInserimento TEXT COLLATE NOCASE,
  NomeSub       TEXT);

-- Print order is IDKey order. IDFabbricato and IDOpera receive '' and stay text.
CREATE TABLE Stampa_Temp (
  IDKey            INTEGER PRIMARY KEY AUTOINCREMENT,
  IDFabbricato     TEXT,
  IDOpera          TEXT,
  nsubsistema      TEXT COLLATE NOCASE,
  nomesubsistema   TEXT,
  Descrizione_Sub  TEXT,
  ncompo           TEXT COLLATE NOCASE,
  nomecomponente   TEXT,
  Descrizione_Com  TEXT,
  nscheda          TEXT COLLATE NOCASE,
  NomeScheda       TEXT,
  Descrizione_Sche TEXT,
  usocorretto      TEXT,
  Immagine         TEXT,
  IDBottoni        TEXT,
  NBottone         TEXT COLLATE NOCASE,
  titolo           TEXT,
  descrizione      TEXT,
  classe_req       TEXT,
  prestazioni      TEXT,
  Livello_minimo   TEXT,
  Normativa        TEXT,
  repertorio       TEXT,
  luogo            TEXT,
  Utente           TEXT,
  Procedura        TEXT,
  Ditta            TEXT,
  Periodicita      TEXT,
  Requisiti        TEXT,
  Anomalie         TEXT,
  Cadenza          TEXT,
  durata           INTEGER,
  Scadenza         DATETIME,
  Diagnostica_T    TEXT,
  Diagnostica_D    TEXT,
  Req_N            TEXT,
  Requisito_T      TEXT,
  Requisito_D      TEXT,
  Costo            TEXT);

-- Filled by Crea_Tabella_GEN and Crea_Tabella_Costi: the columns the code reads, then the
-- columns the report templates print.
CREATE TABLE Stampa_Costi (
  IDKey         INTEGER PRIMARY KEY AUTOINCREMENT,
  IDInserimento INTEGER,
  DataIniziale  TEXT,
  DataFinale    TEXT,
  Totale        TEXT);

CREATE TABLE STAMPA_GEN (
  IDKey    INTEGER PRIMARY KEY AUTOINCREMENT,
  IDPagina TEXT COLLATE NOCASE,
  ndom     INTEGER,
  idunita  TEXT,
  Titolo   TEXT,
  Descrizione TEXT);

CREATE TABLE STAMPA_SOG (
  IDKey    INTEGER PRIMARY KEY AUTOINCREMENT,
  soggetto TEXT COLLATE NOCASE,
  Nominativo TEXT,
  Indirizzo  TEXT);

CREATE TABLE STAMPA_ELENCO (
  IDKey        INTEGER PRIMARY KEY AUTOINCREMENT,
  Tipo         TEXT COLLATE NOCASE,
  Ordine       INTEGER,
  IDFabbricato TEXT,
  CSub         TEXT,
  CComp        TEXT,
  Codice       TEXT,
  Nome         TEXT);

CREATE TABLE STAMPA_TESTATA (
  IDKey  INTEGER PRIMARY KEY AUTOINCREMENT,
  Topera TEXT,
  Studio TEXT,
  Data   TEXT);
