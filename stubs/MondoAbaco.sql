-- Stand-in for the tables of the Mondo Abaco databases (fatturazione and parcellazione, other
-- programs' data, Access files there) that Spesometro2014 reads. Each database is this file
-- followed by its rows: cat MondoAbaco.sql MondoAbacoFatturazione.sql | sqlite3 MondoAbacoFatturazione.db
CREATE TABLE AZIENDE (CodiceAna INTEGER, RagioneSociale TEXT, PartitaIVA TEXT, CodiceFiscale TEXT, Email TEXT, Telefono1 TEXT, Fax TEXT);
CREATE TABLE CLIENTI (CodiceAna INTEGER, RagioneSociale TEXT, PartitaIVA TEXT, CodiceFiscale TEXT, CODICESTERO INTEGER,
    Comune TEXT, Indirizzo TEXT, NumeroCivico TEXT);
CREATE TABLE FORNITORI (CodiceAna INTEGER, RagioneSociale TEXT, PartitaIVA TEXT, CodiceFiscale TEXT, CODICESTERO INTEGER,
    Comune TEXT, Indirizzo TEXT, NumeroCivico TEXT);
CREATE TABLE TESTATEDOC (NTestata INTEGER, CODICEAZ INTEGER, TIPODOC TEXT, CODICEANA INTEGER, RAGIONESOCIALE TEXT, PARTITAIVA TEXT,
    CODICEFISCALE TEXT, DATAFATTURA DATETIME, NUMEROFATTURA TEXT,
    CodIVA1 TEXT, Imponibile1 DOUBLE, Imposta1 DOUBLE, CodIVA2 TEXT, Imponibile2 DOUBLE, Imposta2 DOUBLE,
    CodIVA3 TEXT, Imponibile3 DOUBLE, Imposta3 DOUBLE, CodIVA4 TEXT, Imponibile4 DOUBLE, Imposta4 DOUBLE,
    CodIVA5 TEXT, Imponibile5 DOUBLE, Imposta5 DOUBLE);
CREATE TABLE TESTATEDOCACQ (NTestata INTEGER, CODICEAZ INTEGER, TIPODOC TEXT, CODICEANA INTEGER, RAGIONESOCIALE TEXT, PARTITAIVA TEXT,
    CODICEFISCALE TEXT, DATAFATTURA DATETIME, DATAOPERAZIONE DATETIME, NUMEROFATTURA TEXT,
    CodIVA1 TEXT, Imponibile1 DOUBLE, Imposta1 DOUBLE, CodIVA2 TEXT, Imponibile2 DOUBLE, Imposta2 DOUBLE,
    CodIVA3 TEXT, Imponibile3 DOUBLE, Imposta3 DOUBLE, CodIVA4 TEXT, Imponibile4 DOUBLE, Imposta4 DOUBLE,
    CodIVA5 TEXT, Imponibile5 DOUBLE, Imposta5 DOUBLE);
CREATE TABLE CodiciIVA (CodiceIVA TEXT, Tipo TEXT);
CREATE TABLE StatiEsteri (ID INTEGER, CodiceStato TEXT, BL BIT, IntraUE BIT);

INSERT INTO CodiciIVA VALUES ('22', 'Imponibile'), ('N8', 'Non imponibile'), ('ES15', 'Escluso');
INSERT INTO StatiEsteri VALUES (1, '094', 0, 1), (2, '071', 0, 0), (3, '069', 0, 0);
