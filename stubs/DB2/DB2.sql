-- DB2 stand-in: the document tables that EDKB01DB2 reads and updates through ODBC, kept in SQLite
-- behind the SQLite3 ODBC driver, with a few sample rows of each kind. status: 0 new, 1 loaded,
-- 2 not loaded, 3 unloaded (UDOKID), 5 marked for deletion, 6 deleted, 7 not found for deletion.
CREATE TABLE HOST (
    udokid00 VARCHAR(20) PRIMARY KEY, status INTEGER NOT NULL DEFAULT 0, DMMUTA00 VARCHAR(26),
    Pages INTEGER, mailingid VARCHAR(40), traceability VARCHAR(40), xomadocid VARCHAR(40),
    codemailintlid VARCHAR(20), Mailingproduct VARCHAR(60), Creationdate DATE, dmerst00 DATE,
    valutadate DATE, arctitle VARCHAR(100), valoridr VARCHAR(30), valorid VARCHAR(12), copycode VARCHAR(5),
    bpkeynrinhab VARCHAR(12), bpnameinhab VARCHAR(60), bpkeynrsend VARCHAR(12), bpnamesend VARCHAR(60),
    userid VARCHAR(10), metatype VARCHAR(20), ordertyp VARCHAR(20), macckeynr VARCHAR(20),
    contkeynr VARCHAR(20), ordernr VARCHAR(20));
CREATE TABLE ZV (
    udokid00 VARCHAR(20) PRIMARY KEY, status INTEGER NOT NULL DEFAULT 0, DMMUTA00 VARCHAR(26),
    nrauf00 VARCHAR(20), nevvg00 VARCHAR(20), dmval00 DATE, NRBCL00 VARCHAR(10), nrdoc00 VARCHAR(20),
    nevvg01 VARCHAR(20), NRREF00 VARCHAR(20), NRDOT00 VARCHAR(10), BTBET00 DECIMAL(15,2),
    CDZAH00 VARCHAR(5), NRPCK00 VARCHAR(10), NRPOS00 VARCHAR(10), NRPAR00 VARCHAR(12), CDWAEAI VARCHAR(3),
    BESAD00 VARCHAR(60), BEEAD00 VARCHAR(60), CDVAR00 VARCHAR(5), NEVVG02 VARCHAR(20), dmarc00 DATE);
CREATE TABLE BL (
    udokid00 VARCHAR(20) PRIMARY KEY, status INTEGER NOT NULL DEFAULT 0, DMMUTA00 VARCHAR(26),
    bpkeynrinhab VARCHAR(12), bpnameinhab VARCHAR(60), Creationdate DATE, mailingid VARCHAR(40),
    codemailintlid VARCHAR(20), Mailingproduct VARCHAR(60), metatype VARCHAR(20), ordertype VARCHAR(20));

INSERT INTO HOST VALUES
    ('H1', 0, NULL, 2, 'M-1001', 'T-1', 'X-1', 'KA', 'Kontoauszug', '2026-12-01', '2026-12-02', '2026-12-03', 'Kontoauszug Dezember', '1234567CH0012345678', '1234567', '1', '4711', 'Muster AG', '4712', 'Muster Post', 'U01', 'DOC', 'K', 'MK-1', 'CK-1', 'O-1'),
    ('H2', 0, NULL, 1, 'M-1002', 'T-2', 'X-2', 'BA', 'Boersenabrechnung', '2026-12-04', '2026-12-05', '2026-12-06', 'Kauf', '998877', '998877', '2', '5000', 'Beispiel GmbH', '5001', 'Beispiel Post', 'U02', 'DOC', 'B', 'MK-2', 'CK-2', 'O-2');
INSERT INTO ZV VALUES
    ('Z1', 0, NULL, 'A-1', '000123', '2026-12-01', 'B1', 'D-1', '0045', 'R-1', 'T1', 12.50, 'Z', 'P1', '01', '4711', 'CHF', 'Absender', 'Empfaenger', 'V1', '0067', NULL),
    ('Z2', 0, NULL, 'A-2', '0789', '2026-12-02', 'B2', 'D-2', '01', 'R-2', 'T2', 3.05, 'Z', 'P2', '02', '123456789', 'EUR', 'Absender', 'Empfaenger', 'V2', '2', '1970-01-01'),
    ('Z3', 0, NULL, 'A-3', '42', '2026-12-03', 'B3', 'D-3', '7', 'R-3', 'T3', 100, 'Z', 'P3', '03', '55', 'CHF', 'Absender', 'Empfaenger', 'V3', '8', '2026-12-10');
INSERT INTO BL VALUES
    ('B1', 0, NULL, '4711', 'Muster AG', '2026-12-01', 'M-2001', 'BL', 'Bankleistung', 'DOC', 'BLT'),
    ('B2', 0, NULL, '5000', 'Beispiel GmbH', '2026-12-02', 'M-2002', 'BL', 'Bankleistung', 'DOC', 'BLT');
