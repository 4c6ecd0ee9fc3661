-- MaintPro: the archive (Template/archivio.arc). Build, from src/: sqlite3 archivio.arc < Template/archivio.sql
-- The working tables and fixed rows of the project template, read from default.sql (rows are
-- copied both ways, so the columns are the same), without the building and the print tables,
-- and the archive version read by ControllaVersioneArchivio().
.read Template/default.sql
DROP TABLE Fabbricati;
DROP TABLE Stampa_RP_Schede;
DROP TABLE Stampa_Sub;
DROP TABLE Stampa_Temp;
DROP TABLE Stampa_Costi;
DROP TABLE STAMPA_GEN;
DROP TABLE STAMPA_SOG;
DROP TABLE STAMPA_ELENCO;
DROP TABLE STAMPA_TESTATA;

CREATE TABLE Versione (Versione TEXT);
INSERT INTO Versione VALUES ('2024');
