-- Sample rows of the Mondo Abaco parcellazione stand-in (after MondoAbaco.sql).
INSERT INTO AZIENDE VALUES (7, 'Studio Legale Neri', '66666666666', 'NREMRC60A01L219Y', 'studio@neri.it', '011222222', NULL);
INSERT INTO CLIENTI VALUES
 (30, 'Condominio Aurora', '', '97000000001', NULL, 'Torino', 'Via Garibaldi', '12'),
 (31, 'Impresa Edile Sud Srl', '77777777777', '77777777777', NULL, 'Salerno', 'Via Roma', '1');
INSERT INTO FORNITORI VALUES
 (40, 'Cancelleria Nord Srl', '88888888888', '88888888888', NULL, 'Torino', 'Via Cernaia', '3'),
 (41, 'Basel Consulting AG', 'CH123456789', '', 2, 'Basilea', 'Rheinweg', '5');
INSERT INTO TESTATEDOC VALUES
 (1, 7, '1', 30, 'Condominio Aurora', '', '97000000001', '2013-01-15', 'P1', '22', 1500, 330, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0),
 (2, 7, '1', 31, 'Impresa Edile Sud Srl', '77777777777', '77777777777', '2013-10-15', 'P2', '22', 2500.5, 550.11, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0);
INSERT INTO TESTATEDOCACQ VALUES
 (1, 7, 'A', 40, 'Cancelleria Nord Srl', '88888888888', '88888888888', '2013-05-10', '2013-05-12', 'C7', '22', 150, 33, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0),
 (2, 7, 'A', 41, 'Basel Consulting AG', '', '', '2013-06-10', '2013-06-12', 'B1', 'N8', 1000, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0),
 (3, 7, 'N', 41, 'Basel Consulting AG', '', '', '2013-09-01', '2013-09-03', 'B2', 'N8', 200, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0);
