-- Stand-in for the ERP host's database: a small demo company.
INSERT INTO OADM VALUES ('SD-One Démo SARL', 'EUR', ',', ' ', 2, 2, 4, 2, 2, 2, 1, '/', 1, 'N', 'N', 'N', 'N');
INSERT INTO OADP VALUES ('/tmp/sdone-attachments/', '/tmp/sdone-bitmaps/');

INSERT INTO OUDP VALUES (1, 'ING Ingénierie', 'Études et installations'), (2, 'MAI Maintenance', 'Contrats de maintenance'),
  (3, 'ADM Administration', 'Services généraux');
INSERT INTO OUSR VALUES (1, 'manager', 'Marie Martin', 'Y', 3, 'm.martin@demo.test', 'N'),
  (2, 'jdupont', 'Jean Dupont', 'N', 2, 'j.dupont@demo.test', 'N');
-- the second user: read-only on sales documents, nothing on purchasing; in the add-on: case files, quick time entry
INSERT INTO USR3 VALUES (2, '506', 'R'), (2, '75', 'R'), (2, '95', 'N'), (2, '93', 'N'), (2, '94', 'N'),
  (2, 'IXVINOR_SD-One', 'F'), (2, 'IXVINOR_Dossier', 'F'), (2, 'IXVINOR_SD-One_Outils', 'F'), (2, 'IXVINOR_SaisieTemps', 'F');
INSERT INTO OSLP VALUES (-1, '-Aucun commercial-'), (1, 'Sophie Leroy');
INSERT INTO OHEM VALUES (1, 'Marie', 'Martin', 1, 3, 'm.martin@demo.test', 1, 'Y'), (2, 'Jean', 'Dupont', 2, 2, 'j.dupont@demo.test', NULL, 'Y'),
  (3, 'Paul', 'Bernard', NULL, 1, 'p.bernard@demo.test', NULL, 'Y');

INSERT INTO OCRD (CardCode, CardName, CardType, CntctPrsn, Address, ZipCode, City, Country, Phone1, E_Mail, ListNum, SlpCode, Currency,
  Balance, CreditLine, DebtLine, ShipToDef, BillToDef) VALUES
  ('C0001', 'Boulangerie Durand', 'C', 'Pierre Durand', '12 rue du Four', '69001', 'Lyon', 'FR', '0478000001', 'contact@durand.test', 1, 1, 'EUR', 1200, 5000, 8000, 'Boutique', 'Siège'),
  ('C0002', 'Garage Moreau', 'C', 'Luc Moreau', '5 avenue des Mécaniciens', '38000', 'Grenoble', 'FR', '0476000002', 'garage@moreau.test', 1, -1, 'EUR', 0, 0, 0, 'Atelier', 'Atelier'),
  ('F0001', 'Fournitures Lambert', 'S', 'Claire Lambert', '8 zone artisanale', '42000', 'Saint-Étienne', 'FR', '0477000003', 'ventes@lambert.test', 2, -1, 'EUR', 0, 0, 0, 'Entrepôt', 'Entrepôt'),
  ('L0001', 'Cabinet Petit', 'L', 'Sylvie Petit', '3 place Bellecour', '69002', 'Lyon', 'FR', '0478000004', NULL, 1, 1, 'EUR', 0, 0, 0, NULL, NULL);
INSERT INTO OCPR VALUES (1, 'C0001', 'Pierre Durand', 'Pierre', 'Durand', '0478000001', 'pierre@durand.test', 'Gérant', 'Y'),
  (2, 'C0001', 'Anne Durand', 'Anne', 'Durand', '0478000011', 'anne@durand.test', 'Comptable', 'Y'),
  (3, 'C0002', 'Luc Moreau', 'Luc', 'Moreau', '0476000002', 'luc@moreau.test', 'Gérant', 'Y'),
  (4, 'F0001', 'Claire Lambert', 'Claire', 'Lambert', '0477000003', 'claire@lambert.test', 'Commerciale', 'Y'),
  (5, 'L0001', 'Sylvie Petit', 'Sylvie', 'Petit', '0478000004', NULL, 'Associée', 'Y');
INSERT INTO CRD1 VALUES ('C0001', 'Siège', 'B', '12 rue du Four', NULL, '69001', 'Lyon', NULL, 'FR', 0),
  ('C0001', 'Boutique', 'S', '40 cours Gambetta', NULL, '69007', 'Lyon', NULL, 'FR', 1),
  ('C0002', 'Atelier', 'B', '5 avenue des Mécaniciens', NULL, '38000', 'Grenoble', NULL, 'FR', 0),
  ('C0002', 'Atelier', 'S', '5 avenue des Mécaniciens', NULL, '38000', 'Grenoble', NULL, 'FR', 1),
  ('F0001', 'Entrepôt', 'B', '8 zone artisanale', NULL, '42000', 'Saint-Étienne', NULL, 'FR', 0),
  ('L0001', 'Bureau', 'S', '3 place Bellecour', NULL, '69002', 'Lyon', NULL, 'FR', 0);

INSERT INTO OITB VALUES (100, 'Matériel'), (101, 'Main d''oeuvre'), (102, 'Frais');
INSERT INTO OMRC VALUES (-1, '- Aucun fabricant -'), (1, 'Informatech');
INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod, FirmCode, InvntItem, OnHand, LstEvlPric, LastPurPrc, AvgPrice, VatGourpSa, CardCode) VALUES
  ('A0001', 'Ordinateur portable', 100, 1, 'Y', 12, 650, 640, 650, 'C1', 'F0001'),
  ('A0002', 'Écran 24 pouces', 100, 1, 'Y', 30, 120, 118, 120, 'C1', 'F0001'),
  ('S0001', 'Heure de main d''oeuvre', 101, -1, 'N', 0, 35, 0, 0, 'C1', NULL),
  ('S0002', 'Déplacement', 102, -1, 'N', 0, 20, 0, 0, 'C1', NULL);
INSERT INTO OPLN VALUES (1, 'Prix de vente'), (2, 'Prix d''achat');
INSERT INTO ITM1 VALUES ('A0001', 1, 899, 'EUR'), ('A0001', 2, 640, 'EUR'), ('A0002', 1, 189, 'EUR'), ('A0002', 2, 118, 'EUR'),
  ('S0001', 1, 65, 'EUR'), ('S0001', 2, 35, 'EUR'), ('S0002', 1, 45, 'EUR'), ('S0002', 2, 20, 'EUR');
INSERT INTO ORTT VALUES ('2026-01-01', 'USD', 0.92);
INSERT INTO OVTG VALUES ('C1', 'TVA collectée 20 %', 20), ('D1', 'TVA déductible 20 %', 20);
INSERT INTO OEXD VALUES (1, 'Transport'), (2, 'Emballage');

INSERT INTO OPRJ VALUES ('PRJ001', 'Installation réseau Durand', 'Y', '2026-01-01', NULL), ('PRJ002', 'Maintenance annuelle', 'Y', '2026-01-01', NULL),
  ('PRJ900', 'Ancien projet', 'N', '2020-01-01', '2021-12-31');
INSERT INTO OOCR VALUES ('ING', 'Ingénierie'), ('MAI', 'Maintenance');
INSERT INTO OCLT VALUES (-1, 'Général'), (1, 'Intervention'), (2, 'Réunion'), (3, 'Formation');
INSERT INTO OCLS VALUES (1, 'Installation', 1), (2, 'Dépannage', 1), (3, 'Suivi de projet', 2), (4, 'Formation utilisateurs', 3);
INSERT INTO OCLO VALUES (1, 'Chez le client'), (2, 'Au bureau'), (3, 'À distance');

INSERT INTO ONNM VALUES ('23', 2, 1), ('17', 2, 2), ('22', 2, 3), ('13', 1, 4), ('15', 1, 5), ('18', 1, 6), ('20', 1, 7), ('112', 1, 8),
  ('14', 1, 10), ('16', 1, 11), ('203', 1, 12), ('204', 1, 13), ('19', 1, 14), ('21', 1, 15);
INSERT INTO NNM1 (Series, ObjectCode, SeriesName, InitialNum, NextNumber, LastNum) VALUES (1, '23', 'Primaire', 1, 2, NULL),
  (2, '17', 'Primaire', 1, 2, NULL), (3, '22', 'Primaire', 1, 2, NULL), (4, '13', 'Primaire', 1, 1, NULL), (5, '15', 'Primaire', 1, 1, NULL),
  (6, '18', 'Primaire', 1, 1, NULL), (7, '20', 'Primaire', 1, 1, NULL), (8, '112', 'Primaire', 1, 1, NULL), (9, '17', 'MODELE', 90000, 90000, 99999),
  (10, '14', 'Primaire', 1, 1, NULL), (11, '16', 'Primaire', 1, 1, NULL), (12, '203', 'Primaire', 1, 1, NULL), (13, '204', 'Primaire', 1, 1, NULL),
  (14, '19', 'Primaire', 1, 1, NULL), (15, '21', 'Primaire', 1, 1, NULL);

-- one sales quotation, one sales order (from the quotation), one purchase order
INSERT INTO OQUT (DocEntry, DocNum, ObjType, DocStatus, Series, DocDate, DocDueDate, TaxDate, CardCode, CardName, CntctCode, NumAtCard,
  Address2, ShipToCode, SlpCode, Project, DocCur, DocTotal, Comments, UserSign, CreateDate) VALUES
  (1, 1, '23', 'C', 1, '2026-11-02', '2026-11-30', '2026-11-02', 'C0001', 'Boulangerie Durand', 1, 'DEV-2026-11', '40 cours Gambetta\r69007 Lyon',
   'Boutique', 1, 'PRJ001', 'EUR', 2180, 'Installation poste de caisse', 1, '2026-11-02');
INSERT INTO QUT1 (DocEntry, LineNum, VisOrder, ObjType, LineStatus, ItemCode, Dscription, Quantity, OpenQty, Price, LineTotal, Currency, VatGroup, Project) VALUES
  (1, 0, 0, '23', 'C', 'A0001', 'Ordinateur portable', 2, 0, 899, 1798, 'EUR', 'C1', 'PRJ001'),
  (1, 1, 1, '23', 'C', 'S0001', 'Heure de main d''oeuvre', 4, 0, 65, 260, 'EUR', 'C1', 'PRJ001'),
  (1, 2, 2, '23', 'C', 'S0002', 'Déplacement', 1, 0, 122, 122, 'EUR', 'C1', 'PRJ001');
INSERT INTO ORDR (DocEntry, DocNum, ObjType, DocStatus, Series, DocDate, DocDueDate, TaxDate, CardCode, CardName, CntctCode, NumAtCard,
  Address2, ShipToCode, SlpCode, Project, DocCur, DocTotal, Comments, UserSign, CreateDate) VALUES
  (1, 1, '17', 'O', 2, '2026-11-10', '2026-12-15', '2026-11-10', 'C0001', 'Boulangerie Durand', 1, 'CDE-4512', '40 cours Gambetta\r69007 Lyon',
   'Boutique', 1, 'PRJ001', 'EUR', 2180, 'Basé sur Offre 1.', 1, '2026-11-10');
INSERT INTO RDR1 (DocEntry, LineNum, VisOrder, ObjType, LineStatus, ItemCode, Dscription, Quantity, OpenQty, Price, LineTotal, Currency, VatGroup, Project, BaseType, BaseEntry, BaseLine) VALUES
  (1, 0, 0, '17', 'O', 'A0001', 'Ordinateur portable', 2, 2, 899, 1798, 'EUR', 'C1', 'PRJ001', 23, 1, 0),
  (1, 1, 1, '17', 'O', 'S0001', 'Heure de main d''oeuvre', 4, 4, 65, 260, 'EUR', 'C1', 'PRJ001', 23, 1, 1),
  (1, 2, 2, '17', 'O', 'S0002', 'Déplacement', 1, 1, 122, 122, 'EUR', 'C1', 'PRJ001', 23, 1, 2);
UPDATE QUT1 SET TrgetEntry = 1 WHERE DocEntry = 1;
INSERT INTO OPOR (DocEntry, DocNum, ObjType, DocStatus, Series, DocDate, DocDueDate, TaxDate, CardCode, CardName, CntctCode, NumAtCard,
  Address2, ShipToCode, Project, DocCur, DocTotal, Comments, UserSign, CreateDate) VALUES
  (1, 1, '22', 'O', 3, '2026-11-12', '2026-11-20', '2026-11-12', 'F0001', 'Fournitures Lambert', 4, 'BL-778', '8 zone artisanale\r42000 Saint-Étienne',
   'Entrepôt', 'PRJ001', 'EUR', 1280, 'Matériel pour Durand', 1, '2026-11-12');
INSERT INTO POR1 (DocEntry, LineNum, VisOrder, ObjType, LineStatus, ItemCode, Dscription, Quantity, OpenQty, Price, LineTotal, Currency, VatGroup, Project) VALUES
  (1, 0, 0, '22', 'O', 'A0001', 'Ordinateur portable', 2, 2, 640, 1280, 'EUR', 'D1', 'PRJ001');
INSERT INTO OCLG (ClgCode, CardCode, CntctCode, CntctDate, Recontact, BeginTime, endDate, ENDTime, Duration, DurType, Action, CntctType, CntctSbjct,
  AttendUser, Details, Notes, DocType, DocEntry, DocNum, Location, Closed, UserSign) VALUES
  (1, 'C0001', 1, '2026-11-03', '2026-11-03', 900, '2026-11-03', 1100, 120, 'M', 'M', 2, 3, 1, 'Réunion de lancement', 'Choix du matériel validé',
   '23', '1', '1', 1, 'Y', 1);
