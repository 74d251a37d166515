-- Stand-in for the payroll accounts program's company database (a Jet .mdb there): the tables and
-- columns that PridaVia reads and writes, on SQLite, with a little sample data.
CREATE TABLE sys_Company (
  Company_Name TEXT, Address1 TEXT, Address2 TEXT, Address3 TEXT, Address4 TEXT, Postcode TEXT,
  Title TEXT, Forename TEXT, Surname TEXT, DEFER INTEGER, DEFERDATE DATE, AEStagingDAte DATE,
  DOCXSAVELOCATION TEXT, serial_no TEXT);
CREATE TABLE PAY_PENSIONS (REFNO INTEGER PRIMARY KEY, NAME TEXT);
CREATE TABLE SYS_LOOKUP (CODE TEXT, [DESC] TEXT, [TYPE] TEXT);
CREATE TABLE PAY_EMPLOYEE (
  RefNo INTEGER PRIMARY KEY, Employee_ID TEXT, DEPT TEXT, TITLE TEXT, SURNAME TEXT, FORENAME TEXT,
  DOB DATE, AESTATUS TEXT, AENotificationSent INTEGER DEFAULT 0, ADDRESS1 TEXT, ADDRESS2 TEXT,
  ADDRESS3 TEXT, ADDRESS4 TEXT, POSTCODE TEXT, AEASSESMENTDATE DATE, DeferDate DATE, PENSIONLINK INTEGER);
CREATE TABLE TEMP_TABLE (Refno INTEGER PRIMARY KEY, Employee_ID TEXT);
CREATE TABLE sys_DocumentTrace (
  RefNo INTEGER PRIMARY KEY AUTOINCREMENT, EMP_RefNo INTEGER, Template TEXT, DateCreated DATETIME,
  CreatedBy TEXT, Location TEXT, StageNumber INTEGER, StageText TEXT, FileName TEXT);

INSERT INTO sys_Company VALUES ('Harbour Bakery Ltd', '4 Quay Street', 'Old Town', 'Porthaven', '',
  'PH1 2AB', 'Mrs', 'Joan', 'Baker', 1, '2027-01-01', '2026-10-01', NULL, '');
INSERT INTO PAY_PENSIONS VALUES (1, 'Northern Pension Trust');
INSERT INTO SYS_LOOKUP VALUES ('01', 'Production', 'DP'), ('02', 'Sales', 'DP'), ('03', 'Office', 'DP'),
  ('M', 'Monthly', 'PF');
INSERT INTO PAY_EMPLOYEE VALUES
  (1, 'E001', '01', 'Mr', 'Adams', 'Alan', '1980-03-14', 'Eligible', 0, '12 Mill Lane', 'Eastfield', 'Porthaven', '', 'PH2 3CD', '2026-10-01', '2027-01-01', 1),
  (2, 'E002', '02', 'Ms', 'Brown', 'Beth', '1991-07-02', 'Eligible', 0, '3 Rope Walk', '', 'Porthaven', 'Kernshire', 'PH3 4EF', '2026-10-01', '2027-01-01', 1),
  (3, 'E003', '03', 'Mr', 'Clark', 'Colin', '1975-11-30', 'Non-eligible', 1, 'Flat 2', '8 Dock Road', 'Westbay', 'Kernshire', 'PH4 5GH', '2026-10-01', '2027-01-01', 1),
  (4, 'E004', '01', 'Mrs', 'Dunn', 'Dora', '1988-05-21', 'Entitled', 0, '21 Sea View', 'Northcliff', 'Porthaven', '', 'PH5 6JK', '2026-10-01', '2027-01-01', 1);
INSERT INTO TEMP_TABLE VALUES (1, 'E002'), (2, 'E004');
