-- Stand-in seed of the host client's company database (SQLite), run by the data API stand-in's
-- Company.Connect when its CompanyDB file does not exist yet: the client's own tables with sample
-- rows, and the stand-in's metadata of user tables (OUTB) and user objects (OUDO, children in UDO1).
BEGIN;
CREATE TABLE OCRD (CardCode TEXT PRIMARY KEY, CardName TEXT, CardType TEXT DEFAULT 'C', GroupCode INTEGER,
  LicTradNum TEXT, DflBankKey TEXT, DflBranch TEXT, DflAccount TEXT, frozenFor TEXT DEFAULT 'N');
INSERT INTO OCRD VALUES
  ('C001', 'Alpha Ltd', 'C', 100, '511111111', '12', '600', '123456', 'N'),
  ('C002', 'Beta Trading', 'C', 100, '522222222', '10', '800', '654321', 'N'),
  ('C003', 'Gamma Works', 'C', 101, '533333333', '11', '100', '111111', 'N'),
  ('C004', 'Delta Unknown', 'C', 101, '599999999', '12', '600', '999999', 'N'),
  ('S001', 'Supplier One', 'S', 102, '544444444', NULL, NULL, NULL, 'N');
CREATE TABLE OCRG (GroupCode INTEGER PRIMARY KEY, GroupName TEXT, GroupType TEXT);
INSERT INTO OCRG VALUES (100, 'Retail', 'C'), (101, 'Wholesale', 'C'), (102, 'Vendors', 'S');
CREATE TABLE OUSR (USERID INTEGER PRIMARY KEY, USER_CODE TEXT UNIQUE, U_NAME TEXT, SUPERUSER TEXT DEFAULT 'N');
INSERT INTO OUSR VALUES (1, 'manager', 'Manager', 'Y');
CREATE TABLE OITM (ItemCode TEXT PRIMARY KEY, ItemName TEXT);
INSERT INTO OITM VALUES ('A001', 'Office Chair'), ('A002', 'Desk Lamp');
CREATE TABLE RCT1 (DocNum INTEGER, LineID INTEGER, DueDate DATE, CheckNum INTEGER, BankCode TEXT, Branch TEXT,
  AcctNum TEXT, CheckSum NUMERIC, CountryCod TEXT, PRIMARY KEY (DocNum, LineID));
INSERT INTO RCT1 VALUES (1, 0, '2024-07-31', 1001, '12', '600', '123456', 1500, 'IL'),
  (1, 1, '2024-08-31', 1002, '12', '600', '999999', 2500, 'IL');
CREATE TABLE OUTB (TableName TEXT PRIMARY KEY, Descr TEXT, ObjectType TEXT);
CREATE TABLE OUDO (Code TEXT PRIMARY KEY, Name TEXT, TableName TEXT, ObjectType TEXT);
CREATE TABLE UDO1 (Code TEXT, ObjectName TEXT, TableName TEXT);
COMMIT;
