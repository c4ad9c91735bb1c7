-- Stand-in ERP server: the company database (PostgreSQL standing in for SQL Server). The ERP's own tables with
-- the columns the add-on reads, the T-SQL functions/operators its SQL needs, and a small demo company.
-- Identifiers are unquoted, so PostgreSQL stores them lower case, as the dialect layer writes them.

-- T-SQL pieces that PostgreSQL lacks
CREATE FUNCTION sdone_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = sdone_concat);
CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
CREATE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE FUNCTION isnumeric(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$SELECT CASE WHEN $1 ~ '^\s*[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?\s*$' THEN 1 ELSE 0 END$$;
CREATE FUNCTION stuff(text, integer, integer, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT overlay($1 placing $4 from $2 for $3)';
CREATE DOMAIN datetime AS timestamp;
-- SQL Server compares a character column with an integer one (converting): = and <> between text and integer
CREATE FUNCTION sdone_eq(text, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT trim($1) = $2::text';
CREATE FUNCTION sdone_eq(integer, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text = trim($2)';
CREATE FUNCTION sdone_ne(text, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT trim($1) <> $2::text';
CREATE FUNCTION sdone_ne(integer, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text <> trim($2)';
CREATE OPERATOR = (LEFTARG = text, RIGHTARG = integer, FUNCTION = sdone_eq, COMMUTATOR = =, NEGATOR = <>);
CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = text, FUNCTION = sdone_eq, COMMUTATOR = =, NEGATOR = <>);
CREATE OPERATOR <> (LEFTARG = text, RIGHTARG = integer, FUNCTION = sdone_ne, COMMUTATOR = <>, NEGATOR = =);
CREATE OPERATOR <> (LEFTARG = integer, RIGHTARG = text, FUNCTION = sdone_ne, COMMUTATOR = <>, NEGATOR = =);

-- Company, users, permissions
CREATE TABLE OADM (CompnyName varchar(100), MainCurncy varchar(3), DecSep varchar(1), ThousSep varchar(1), DateFormat int, DateSep varchar(1),
  SumDec int, PriceDec int, QtyDec int, RateDec int, PercentDec int, MeasureDec int, OrderLimit char(1), CreditLimit char(1), ObligLimit char(1));
CREATE TABLE OUDP (Code int PRIMARY KEY, Name varchar(20), Remarks varchar(100));
CREATE TABLE OUSR (USERID int PRIMARY KEY, USER_CODE varchar(25) UNIQUE, U_NAME varchar(155), SUPERUSER char(1) DEFAULT 'N', Department int, E_Mail varchar(100), Locked char(1) DEFAULT 'N');
CREATE TABLE USR3 (UserLink int, PermId varchar(20), Permission char(1), PRIMARY KEY (UserLink, PermId));
CREATE TABLE OHEM (empID int PRIMARY KEY, firstName varchar(50), lastName varchar(50), middleName varchar(50), userId int, dept int, position int, email varchar(100), Active char(1) DEFAULT 'Y');
CREATE TABLE OSLP (SlpCode int PRIMARY KEY, SlpName varchar(155), Active char(1) DEFAULT 'Y');

-- Business partners
CREATE TABLE OCRD (CardCode varchar(15) PRIMARY KEY, CardName varchar(100), CardType char(1) DEFAULT 'C', CntctPrsn varchar(90), SlpCode int DEFAULT -1,
  ListNum int DEFAULT 1, Currency varchar(3) DEFAULT 'EUR', Phone1 varchar(20), E_Mail varchar(100), Address varchar(100), ZipCode varchar(20), City varchar(100),
  Country varchar(3), Balance numeric(19,6) DEFAULT 0, OrdersBal numeric(19,6) DEFAULT 0, DNotesBal numeric(19,6) DEFAULT 0, CreditLine numeric(19,6) DEFAULT 0,
  DebtLine numeric(19,6) DEFAULT 0, validFor char(1) DEFAULT 'Y', frozenFor char(1) DEFAULT 'N');
CREATE TABLE OCPR (CntctCode int PRIMARY KEY, CardCode varchar(15), Name varchar(50), FirstName varchar(50), LastName varchar(50), Tel1 varchar(20), E_MailL varchar(100), Active char(1) DEFAULT 'Y');
CREATE TABLE CRD1 (CardCode varchar(15), Address varchar(50), AdresType char(1), Street varchar(100), Block varchar(100), ZipCode varchar(20), City varchar(100),
  County varchar(100), Country varchar(3), State varchar(3), LineNum int, PRIMARY KEY (CardCode, Address, AdresType));

-- Activities
CREATE TABLE OCLT (Code int PRIMARY KEY, Name varchar(20), Active char(1) DEFAULT 'Y');
CREATE TABLE OCLS (Code int PRIMARY KEY, Name varchar(20), Type int DEFAULT -1, Active char(1) DEFAULT 'Y');
CREATE TABLE OCLO (Code int PRIMARY KEY, Name varchar(50));
CREATE TABLE OCLG (ClgCode int PRIMARY KEY, CardCode varchar(15), Notes text, CntctDate timestamp, CntctTime int, Recontact timestamp, Closed char(1) DEFAULT 'N',
  CloseDate timestamp, ContactPer varchar(90), Tel varchar(50), CntctSbjct int DEFAULT -1, DocType varchar(20) DEFAULT '-1', DocNum varchar(11), DocEntry varchar(11),
  Details varchar(100), CntctType int DEFAULT -1, Action char(1), AttendUser int, CntctCode int, BeginTime int, ENDTime int, endDate timestamp, Duration numeric(19,6),
  DurType char(1) DEFAULT 'M', Location int, Priority char(1) DEFAULT '1', personal char(1) DEFAULT 'N', street varchar(100), city varchar(100), country varchar(3),
  state varchar(3), SlpCode int, AtcEntry int, inactive char(1) DEFAULT 'N', UserSign int);

-- Items, prices, projects, expenses, VAT
CREATE TABLE OITB (ItmsGrpCod int PRIMARY KEY, ItmsGrpNam varchar(20));
CREATE TABLE OMRC (FirmCode int PRIMARY KEY, FirmName varchar(30));
CREATE TABLE OITM (ItemCode varchar(50) PRIMARY KEY, ItemName varchar(200), ItmsGrpCod int, FirmCode int DEFAULT -1, InvntItem char(1) DEFAULT 'Y',
  SellItem char(1) DEFAULT 'Y', PrchseItem char(1) DEFAULT 'Y', OnHand numeric(19,6) DEFAULT 0, VatGourpSa varchar(8), validFor char(1) DEFAULT 'Y', frozenFor char(1) DEFAULT 'N',
  LastPurPrc numeric(19,6) DEFAULT 0, LstEvlPric numeric(19,6) DEFAULT 0);
CREATE TABLE OPLN (ListNum int PRIMARY KEY, ListName varchar(32), BASE_NUM int, Factor numeric(19,6) DEFAULT 1);
CREATE TABLE ITM1 (ItemCode varchar(50), PriceList int, Price numeric(19,6), Currency varchar(3), PRIMARY KEY (ItemCode, PriceList));
CREATE TABLE OPRJ (PrjCode varchar(20) PRIMARY KEY, PrjName varchar(100), Active char(1) DEFAULT 'Y');
CREATE TABLE OVTG (Code varchar(8) PRIMARY KEY, Name varchar(40), Rate numeric(19,6));
CREATE TABLE OEXD (ExpnsCode int PRIMARY KEY, ExpnsName varchar(20));

-- Numbering series
CREATE TABLE NNM1 (Series int PRIMARY KEY, ObjectCode varchar(20), SeriesName varchar(8), InitialNum int, NextNumber int, LastNum int, Locked char(1) DEFAULT 'N', DocSubType varchar(2) DEFAULT '--');
CREATE TABLE ONNM (ObjectCode varchar(20) PRIMARY KEY, DfltSeries int);

-- User-defined fields and tables, saved queries, formatted searches
CREATE TABLE CUFD (TableID varchar(50), FieldID int, AliasID varchar(50), Descr varchar(80), TypeID varchar(1), EditType varchar(1) DEFAULT '', SizeID int, EditSize int,
  Dflt varchar(254), "notnull" char(1) DEFAULT 'N', RTable varchar(20), DfltDate timestamp, PRIMARY KEY (TableID, FieldID));
CREATE TABLE UFD1 (TableID varchar(50), FieldID int, IndexID int, FldValue varchar(254), Descr varchar(254), FldDate timestamp, PRIMARY KEY (TableID, FieldID, IndexID));
CREATE TABLE OUTB (TableName varchar(30) PRIMARY KEY, Descr varchar(30), TblNum int, ObjectType int DEFAULT 0);
CREATE TABLE OQCN (CategoryId int PRIMARY KEY, CatName varchar(30), PermMask varchar(15));
CREATE TABLE OUQR (IntrnalKey int PRIMARY KEY, QCategory int, QName varchar(100), QString text, QType char(1) DEFAULT 'W');
CREATE TABLE CSHS (IndexID int PRIMARY KEY, FormID varchar(20), ItemID varchar(50), ColID varchar(50), Action char(1), QueryId int, Refresh char(1) DEFAULT 'N',
  FieldID varchar(50), FrceRfrsh char(1) DEFAULT 'N', ByField char(1) DEFAULT 'N');

-- Column preferences of the forms (FormPreferencesService)
CREATE TABLE CPRF (FormID varchar(20), UserSign int, ItemID varchar(50), ColID varchar(50), Width int, VisInForm char(1), EditInForm char(1));

-- Attachments
CREATE TABLE OATC (AbsEntry int PRIMARY KEY);
CREATE TABLE ATC1 (AbsEntry int, Line int, srcPath varchar(254), trgtPath varchar(254), FileName varchar(254), FileExt varchar(8), Date timestamp, UsrID int, Copied char(1) DEFAULT 'Y', PRIMARY KEY (AbsEntry, Line));

-- Marketing documents: header O<x>, lines <x>1, line expenses <x>2, header expenses <x>3, text lines <x>10; drafts ODRF share the layout
CREATE TABLE tpl_o (DocEntry int PRIMARY KEY, DocNum int, DocType char(1) DEFAULT 'I', CANCELED char(1) DEFAULT 'N', DocStatus char(1) DEFAULT 'O', ObjType varchar(20),
  DocDate timestamp, DocDueDate timestamp, TaxDate timestamp, CardCode varchar(15), CardName varchar(100), NumAtCard varchar(100), CntctCode int, DocCur varchar(3) DEFAULT 'EUR',
  DocTotal numeric(19,6) DEFAULT 0, VatSum numeric(19,6) DEFAULT 0, Comments varchar(254), Series int, SlpCode int DEFAULT -1, OwnerCode int, PayToCode varchar(50),
  ShipToCode varchar(50), isIns char(1) DEFAULT 'N', AtcEntry int, Project varchar(20), UserSign int, CreateDate timestamp DEFAULT current_date, UpdateDate timestamp,
  Posted char(1) DEFAULT 'Y');
CREATE TABLE tpl_1 (DocEntry int, LineNum int, VisOrder int, LineStatus char(1) DEFAULT 'O', ItemCode varchar(50), Dscription varchar(200), Quantity numeric(19,6) DEFAULT 0,
  OpenQty numeric(19,6) DEFAULT 0, Price numeric(19,6) DEFAULT 0, Currency varchar(3) DEFAULT 'EUR', DiscPrcnt numeric(19,6) DEFAULT 0, LineTotal numeric(19,6) DEFAULT 0,
  VatGroup varchar(8), VatPrcnt numeric(19,6) DEFAULT 0, BaseType int DEFAULT -1, BaseEntry int, BaseLine int, BaseRef varchar(16), TargetType int DEFAULT -1, TrgetEntry int,
  WhsCode varchar(8), SlpCode int DEFAULT -1, Project varchar(20), OcrCode varchar(8), ObjType varchar(20), PRIMARY KEY (DocEntry, LineNum));
CREATE TABLE tpl_2 (DocEntry int, LineNum int, GroupNum int, ExpnsCode int, LineTotal numeric(19,6) DEFAULT 0, BaseGroup int, Status char(1) DEFAULT 'O', ObjType varchar(20));
CREATE TABLE tpl_3 (DocEntry int, LineNum int, ExpnsCode int, LineTotal numeric(19,6) DEFAULT 0, Status char(1) DEFAULT 'O', BaseAbsEnt int, BaseLnNum int, BaseType int DEFAULT -1, ObjType varchar(20), PRIMARY KEY (DocEntry, LineNum));
CREATE TABLE tpl_10 (DocEntry int, LineSeq int, AftLineNum int, LineType char(1) DEFAULT 'T', LineText text, ObjType varchar(20), PRIMARY KEY (DocEntry, LineSeq));
DO $$
DECLARE d text[]; n text;
BEGIN
  FOREACH d SLICE 1 IN ARRAY ARRAY[['QUT','23'],['RDR','17'],['DLN','15'],['RDN','16'],['INV','13'],['RIN','14'],['DPI','203'],['PQT','540000006'],['POR','22'],
      ['PDN','20'],['RPD','21'],['PCH','18'],['RPC','19'],['DPO','204'],['PRQ','1470000113'],['PRR','234000032'],['RRR','234000031'],['IGN','59'],['IGE','60'],
      ['WTR','67'],['DRF','112']] LOOP
    EXECUTE format('CREATE TABLE %I (LIKE tpl_o INCLUDING ALL); ALTER TABLE %I ALTER ObjType SET DEFAULT %L', 'o' || lower(d[1]), 'o' || lower(d[1]), d[2]);
    FOREACH n IN ARRAY ARRAY['1','2','3','10'] LOOP
      EXECUTE format('CREATE TABLE %I (LIKE %I INCLUDING ALL); ALTER TABLE %I ALTER ObjType SET DEFAULT %L', lower(d[1]) || n, 'tpl_' || n, lower(d[1]) || n, d[2]);
    END LOOP;
  END LOOP;
END $$;
DROP TABLE tpl_o, tpl_1, tpl_2, tpl_3, tpl_10;

-- Payments (incoming ORCT, outgoing OVPM)
CREATE TABLE ORCT (DocEntry int PRIMARY KEY, DocNum int, DocType char(1) DEFAULT 'C', CANCELED char(1) DEFAULT 'N', ObjType varchar(20) DEFAULT '24', DocDate timestamp,
  CardCode varchar(15), CardName varchar(100), DocTotal numeric(19,6) DEFAULT 0, Comments varchar(254));
CREATE TABLE OVPM (LIKE ORCT INCLUDING ALL);
ALTER TABLE OVPM ALTER ObjType SET DEFAULT '46';

-- Demo company
INSERT INTO OADM VALUES ('SD-One Démo', 'EUR', ',', ' ', 1, '/', 2, 2, 2, 4, 2, 2, 'N', 'N', 'N');
INSERT INTO OUDP VALUES (1, 'Direction', 'Direction générale'), (2, 'Technique', 'Service technique');
INSERT INTO OUSR (USERID, USER_CODE, U_NAME, SUPERUSER, Department) VALUES (1, 'manager', 'Manager', 'Y', 1), (2, 'jdupont', 'Julie Dupont', 'N', 2);
INSERT INTO USR3 VALUES (2, '53', 'R'), (2, '54', 'F'), (2, '57', 'N');
INSERT INTO OHEM (empID, firstName, lastName, userId, dept) VALUES (1, 'Jean', 'Martin', 1, 1), (2, 'Julie', 'Dupont', 2, 2), (3, 'Paul', 'Bernard', NULL, 2);
INSERT INTO OSLP VALUES (-1, '-Aucun commercial-', 'Y'), (1, 'Sophie Leroy', 'Y');
INSERT INTO OCRD (CardCode, CardName, CardType, CntctPrsn, SlpCode, ListNum, City, Country, CreditLine, DebtLine) VALUES
  ('C0001', 'Client Démo SA', 'C', 'Marc Durand', 1, 2, 'Lyon', 'FR', 10000, 20000),
  ('L0001', 'Prospect Exemple', 'L', 'Anne Petit', -1, 2, 'Grenoble', 'FR', 0, 0),
  ('F0001', 'Fournisseur Pièces', 'S', 'Luc Moreau', -1, 1, 'Paris', 'FR', 0, 0);
INSERT INTO OCPR (CntctCode, CardCode, Name, FirstName, LastName) VALUES (1, 'C0001', 'Marc Durand', 'Marc', 'Durand'), (2, 'L0001', 'Anne Petit', 'Anne', 'Petit'),
  (3, 'F0001', 'Luc Moreau', 'Luc', 'Moreau');
INSERT INTO CRD1 (CardCode, Address, AdresType, Street, ZipCode, City, Country, LineNum) VALUES
  ('C0001', 'Siège', 'B', '1 rue de la République', '69001', 'Lyon', 'FR', 0), ('C0001', 'Siège', 'S', '1 rue de la République', '69001', 'Lyon', 'FR', 0),
  ('C0001', 'Chantier Nord', 'S', '12 avenue du Nord', '69100', 'Villeurbanne', 'FR', 1), ('L0001', 'Bureau', 'S', '5 place Grenette', '38000', 'Grenoble', 'FR', 0),
  ('F0001', 'Dépôt', 'B', '20 quai de Seine', '75019', 'Paris', 'FR', 0);
INSERT INTO OCLT VALUES (-1, 'Général', 'Y'), (1, 'Intervention', 'Y'), (2, 'Rendez-vous', 'Y');
INSERT INTO OCLS VALUES (1, 'Installation', 1, 'Y'), (2, 'Maintenance', 1, 'Y'), (3, 'Réunion', 2, 'Y');
INSERT INTO OCLO VALUES (1, 'Bureau'), (2, 'Chez le client');
INSERT INTO OITB VALUES (100, 'Services'), (101, 'Matériel');
INSERT INTO OMRC VALUES (-1, '- Aucun fabricant -'), (1, 'Fabricant A');
INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod, FirmCode, InvntItem, VatGourpSa) VALUES ('SERV-H', 'Heure d''intervention', 100, -1, 'N', 'C1'),
  ('DEPL', 'Déplacement', 100, -1, 'N', 'C1'), ('MAT-001', 'Matériel standard', 101, 1, 'Y', 'C1');
INSERT INTO OPLN VALUES (1, 'Prix de base', 1, 1), (2, 'Prix de vente', 1, 1);
INSERT INTO ITM1 VALUES ('SERV-H', 1, 45, 'EUR'), ('SERV-H', 2, 60, 'EUR'), ('DEPL', 1, 30, 'EUR'), ('DEPL', 2, 40, 'EUR'), ('MAT-001', 1, 100, 'EUR'), ('MAT-001', 2, 150, 'EUR');
INSERT INTO OPRJ VALUES ('PRJ01', 'Projet démo', 'Y');
INSERT INTO OVTG VALUES ('C1', 'TVA collectée 20 %', 20);
INSERT INTO OEXD VALUES (1, 'Transport'), (2, 'Emballage');
INSERT INTO NNM1 (Series, ObjectCode, SeriesName, InitialNum, NextNumber, LastNum)
  SELECT row_number() OVER (), o, 'Primaire', 1, CASE WHEN o IN ('23', '17') THEN 2 ELSE 1 END, 999999
  FROM unnest(ARRAY['13','14','15','16','17','18','19','20','21','22','23','24','46','59','60','67','203','204','540000006','1470000113','234000031','234000032']) o;
INSERT INTO NNM1 (Series, ObjectCode, SeriesName, InitialNum, NextNumber, LastNum) VALUES (100, '17', 'Modèles', 900000, 900000, 999999);
INSERT INTO ONNM SELECT ObjectCode, min(Series) FROM NNM1 GROUP BY ObjectCode;
INSERT INTO OQCN VALUES (1, 'Général', 'YYYYYYYYYYYYYYY');
INSERT INTO OQUT (DocEntry, DocNum, DocDate, DocDueDate, TaxDate, CardCode, CardName, CntctCode, DocTotal, Series, SlpCode, OwnerCode, PayToCode, ShipToCode)
  SELECT 1, 1, current_date, current_date + 30, current_date, 'C0001', 'Client Démo SA', 1, 900, Series, 1, 1, 'Siège', 'Siège' FROM NNM1 WHERE ObjectCode = '23' AND Series < 100;
INSERT INTO QUT1 (DocEntry, LineNum, VisOrder, ItemCode, Dscription, Quantity, OpenQty, Price, LineTotal, VatGroup, VatPrcnt) VALUES
  (1, 0, 0, 'SERV-H', 'Heure d''intervention', 10, 10, 60, 600, 'C1', 20), (1, 1, 1, 'MAT-001', 'Matériel standard', 2, 2, 150, 300, 'C1', 20);
INSERT INTO ORDR (DocEntry, DocNum, DocDate, DocDueDate, TaxDate, CardCode, CardName, CntctCode, DocTotal, Series, SlpCode, OwnerCode, PayToCode, ShipToCode)
  SELECT 1, 1, current_date, current_date + 15, current_date, 'C0001', 'Client Démo SA', 1, 680, Series, 1, 1, 'Siège', 'Siège' FROM NNM1 WHERE ObjectCode = '17' AND Series < 100;
INSERT INTO RDR1 (DocEntry, LineNum, VisOrder, ItemCode, Dscription, Quantity, OpenQty, Price, LineTotal, VatGroup, VatPrcnt) VALUES
  (1, 0, 0, 'SERV-H', 'Heure d''intervention', 8, 8, 60, 480, 'C1', 20), (1, 1, 1, 'DEPL', 'Déplacement', 5, 5, 40, 200, 'C1', 20);
INSERT INTO RDR10 (DocEntry, LineSeq, AftLineNum, LineType, LineText) VALUES (1, 0, 0, 'T', 'Interventions sur site');
