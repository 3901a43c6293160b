-- Stand-in for the Abaco Enterprise database (another program's data, an Access file there):
-- the tables and columns that Spesometro2014 reads, with a few sample rows of 2013.
-- Make it with: sqlite3 AbacoEnterprise.db < AbacoEnterprise.sql
CREATE TABLE Aziende (CodiceAz TEXT, NRegistriIVAVendite INTEGER, NRegistriIVAAcquisti INTEGER, NRegistriIVACorrispettivi INTEGER);
CREATE TABLE Anagrafiche (CodiceAna TEXT, RagioneSociale TEXT, PartitaIVA TEXT, CodiceFiscale TEXT, Persona INTEGER, CodicePF TEXT,
    IDStato INTEGER, Comune TEXT, Indirizzo TEXT, NumeroCivico TEXT, Email TEXT, Telefono1 TEXT, Fax TEXT);
CREATE TABLE AnaPerFis (CodiceAna TEXT, Cognome TEXT, Nome TEXT, DataNascita DATETIME, ComuneNascita TEXT, ProvinciaNascita TEXT);
CREATE TABLE MovIVA (CODICEAZ TEXT, AnnoIVA TEXT, Anno TEXT, NTestata INTEGER, NRigo INTEGER, TipoRegistro TEXT, NRegistro INTEGER,
    NProtocollo INTEGER, CodCF TEXT, SNC BIT, IntraUE BIT, NTESTATAAF INTEGER, NTestataUE INTEGER, Autofattura BIT, ReverseCharge BIT,
    DataDoc DATETIME, DataOperazione DATETIME, NDoc TEXT, CodiceIVA TEXT, Imponibile DOUBLE, Imposta DOUBLE);
CREATE TABLE CorrispettiviGest3000 (CODICEAZ TEXT, AnnoIVA TEXT, CodiceFiscale TEXT, DataOp DATETIME, Importo DOUBLE);
CREATE TABLE CodiciIVA (CodiceIVA TEXT, Tipo TEXT);
CREATE TABLE StatiEsteri (ID INTEGER, CodiceStato TEXT, BL BIT, IntraUE BIT);

-- BASE is the program's own record and AZ9 has no Anagrafiche row: neither is listed.
INSERT INTO Aziende VALUES ('BASE', 1, 1, 1), ('AZ1', 1, 1, 1), ('AZ9', 1, 1, 1);

INSERT INTO Anagrafiche VALUES
 ('BASE', 'AZIENDA BASE', '', '', 0, NULL, 0, NULL, NULL, NULL, NULL, NULL, NULL),
 ('AZ1', 'Rossi Forniture Srl', '01234567890', '01234567890', 0, NULL, 0, 'Roma', 'Via Appia', '10', 'info@rossi.it', '061234567', '061234568'),
 ('C001', 'Bianchi Spa', '11111111111', '11111111111', 0, NULL, 0, 'Milano', 'Corso Como', '5', NULL, NULL, NULL),
 ('C002', 'Verdi Giuseppe', '', 'vrdgpp70a01h501z', 1, 'PF02', 0, 'Roma', 'Via Nazionale', '3', NULL, NULL, NULL),
 ('C003', 'Cliente Senza Codici', '', '', 0, NULL, 0, 'Napoli', 'Via Toledo', '1', NULL, NULL, NULL),
 ('F001', 'Servizi Srl', '22222222222', '22222222222', 0, NULL, 0, 'Torino', 'Via Po', '8', NULL, NULL, NULL),
 ('E001', 'Zurich Handel AG', '', '', 0, NULL, 2, 'Zurigo', 'Bahnhofstrasse', '12', NULL, NULL, NULL),
 ('E002', 'Smith John', '', '', 1, 'PF01', 3, 'New York', '5th Avenue', '100', NULL, NULL, NULL),
 ('E003', 'Berlin Gmbh', '', '', 0, NULL, 1, 'Berlino', 'Unter den Linden', '4', NULL, NULL, NULL);

INSERT INTO AnaPerFis VALUES
 ('PF01', 'SMITH', 'JOHN', '1970-05-10', 'NEW YORK', 'EE'),
 ('PF02', 'VERDI', 'GIUSEPPE', '1970-01-01', 'ROMA', 'RM');

INSERT INTO CodiciIVA VALUES ('22', 'Imponibile'), ('N8', 'Non imponibile'), ('ES15', 'Escluso');
INSERT INTO StatiEsteri VALUES (1, '094', 0, 1), (2, '071', 0, 0), (3, '069', 0, 0);

INSERT INTO MovIVA VALUES
 -- sales register VE 1
 ('AZ1', '2013', '2013', 1, 1, 'VE', 1, 1, 'C001', 0, 0, 0, 0, 0, 0, '2013-02-10', '2013-02-10', '1/2013', '22', 1000.4, 220.09),
 ('AZ1', '2013', '2013', 1, 2, 'VE', 1, 1, 'C001', 0, 0, 0, 0, 0, 0, '2013-02-10', '2013-02-10', '1/2013', 'ES15', 500, 0),
 ('AZ1', '2013', '2013', 2, 1, 'VE', 1, 2, 'C002', 0, 0, 0, 0, 0, 0, '2013-03-05', '2013-03-05', '2/2013', '22', 300.5, 66.11),
 ('AZ1', '2013', '2013', 3, 1, 'VE', 1, 3, 'C001', 1, 0, 0, 0, 0, 0, '2013-04-01', '2013-04-01', '3/2013', '22', 100, 22),
 ('AZ1', '2013', '2013', 4, 1, 'VE', 1, 4, 'E001', 0, 0, 0, 0, 0, 0, '2013-05-20', '2013-05-20', '4/2013', 'N8', 2000, 0),
 ('AZ1', '2013', '2013', 5, 1, 'VE', 1, 5, 'C003', 0, 0, 0, 0, 0, 0, '2013-06-15', '2013-06-15', '5/2013', '22', 50, 11),
 ('AZ1', '2013', '2013', 6, 1, 'VE', 1, 6, 'E003', 0, 0, 0, 0, 0, 0, '2013-07-01', '2013-07-01', '6/2013', 'N8', 700, 0),
 ('AZ1', '2013', '2013', 7, 1, 'VE', 1, 7, 'C001', 0, 0, 0, 0, 0, 0, '2013-09-30', '2013-09-30', '7/2013', '22', 10.5, 2.5),
 -- purchase register AQ 1
 ('AZ1', '2013', '2013', 10, 1, 'AQ', 1, 1, 'F001', 0, 0, 0, 0, 0, 0, '2013-01-20', '2013-01-22', 'A15', '22', 800, 176),
 ('AZ1', '2013', '2013', 11, 1, 'AQ', 1, 2, 'F001', 1, 0, 0, 0, 0, 0, '2013-02-20', '2013-02-22', 'NC3', '22', 80, 17.6),
 ('AZ1', '2013', '2013', 12, 1, 'AQ', 1, 3, 'E002', 0, 0, 0, 0, 0, 1, '2013-08-01', '2013-08-03', 'US-77', '22', 1500, 330),
 -- another year, left out
 ('AZ1', '2012', '2012', 20, 1, 'VE', 1, 1, 'C001', 0, 0, 0, 0, 0, 0, '2012-12-10', '2012-12-10', '99/2012', '22', 9999, 2199.78);

INSERT INTO CorrispettiviGest3000 VALUES
 ('AZ1', '2013', 'VRDGPP70A01H501Z', '2013-06-10', 4000.5),
 ('AZ1', '2013', 'VRDGPP70A01H501Z', '2013-07-10', 1000),
 ('AZ1', '2013', 'BNCLRA80A41F205X', '2013-08-10', 3600),
 ('AZ1', '2013', 'RSSMRA75C03F839K', '2013-09-10', 3599.99);
