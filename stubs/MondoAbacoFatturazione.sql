-- Sample rows of the Mondo Abaco fatturazione stand-in (after MondoAbaco.sql).
INSERT INTO AZIENDE VALUES (1, 'Gialli Commercio Srl', '33333333333', '33333333333', 'gialli@example.it', '021111111', '021111112');
INSERT INTO CLIENTI VALUES
 (10, 'Negozio Blu Snc', '44444444444', '44444444444', NULL, 'Firenze', 'Via Roma', '2'),
 (11, 'Cliente Anonimo', '', '', NULL, 'Bari', 'Via Sparano', '9'),
 (12, 'Geneve Trading SA', '', '', 2, 'Ginevra', 'Rue du Rhone', '7');
INSERT INTO FORNITORI VALUES
 (20, 'Ingrosso Viola Spa', '55555555555', '55555555555', NULL, 'Bologna', 'Via Emilia', '40'),
 (21, 'Texas Supplies Inc', 'US123456789', '', 3, 'Dallas', 'Main Street', '1');
INSERT INTO TESTATEDOC VALUES
 (1, 1, '1', 10, 'Negozio Blu Snc', '44444444444', '44444444444', '2013-03-01', 'F1', '22', 1200, 264, 'ES15', 300, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0),
 (2, 1, '2', 10, 'Negozio Blu Snc', '44444444444', '44444444444', '2013-04-01', 'NC1', '22', 200, 44, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0),
 (3, 1, '1', 11, 'Cliente Anonimo', '', '', '2013-05-01', 'F2', '22', 100, 22, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0),
 (4, 1, '1', 12, 'Geneve Trading SA', '', '', '2013-06-01', 'F3', 'N8', 5000, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0),
 (5, 1, '1', 10, 'Negozio Blu Snc', '44444444444', '44444444444', '2012-12-01', 'F99', '22', 7777, 1711, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0);
INSERT INTO TESTATEDOCACQ VALUES
 (1, 1, 'A', 20, 'Ingrosso Viola Spa', '55555555555', '55555555555', '2013-02-01', '2013-02-03', 'V10', '22', 900, 198, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0),
 (2, 1, 'N', 20, 'Ingrosso Viola Spa', '55555555555', '55555555555', '2013-03-01', '2013-03-04', 'V11', '22', 90, 19.8, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0),
 (3, 1, 'N', 21, 'Texas Supplies Inc', '', '', '2013-07-01', '2013-07-05', 'TX5', '22', 400, 88, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0),
 (4, 1, 'A', 21, 'Texas Supplies Inc', '', '', '2013-06-01', '2013-06-04', 'TX4', 'N8', 700, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0, NULL, 0, 0);
