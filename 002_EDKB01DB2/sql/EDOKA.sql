-- EDOKA import databases of EDKB01DB2 (HOSTConn, ZVConn, BLConn), as the SQL Server stand-in runs
-- them (SQLite statements).
USE EDOKA_HOST
GO
CREATE TABLE HOST_import (
    id INTEGER PRIMARY KEY AUTOINCREMENT, anzahlseiten INT, dokumentid NVARCHAR(40),
    nachvollziehbarkeit NVARCHAR(40), xomadocid NVARCHAR(40), MailingProduct NVARCHAR(20),
    MailingProductBezeichnung NVARCHAR(60), Valutadatum NVARCHAR(8), Archivdatum DATETIME,
    valutadatum1 NVARCHAR(8), betreffzeile NVARCHAR(100), valorennr NVARCHAR(30), isinnr NVARCHAR(12),
    standamdatum NVARCHAR(8), ex NVARCHAR(5), partnernr_inhaber NVARCHAR(12), partnername_inhaber NVARCHAR(60),
    partnernr_zusteller NVARCHAR(12), partnername_zusteller NVARCHAR(60), manr NVARCHAR(10),
    metatype NVARCHAR(20), ordertype NVARCHAR(20), loadid NVARCHAR(20), vvextern1 NVARCHAR(20),
    vvextern2 NVARCHAR(20), referenzzeile1 NVARCHAR(100), Referenzzeile2 NVARCHAR(100),
    transactnr NVARCHAR(20), inserttimestamp DATETIME)
GO
USE EDOKA_ZV
GO
CREATE TABLE ZVBelege_import (
    id INTEGER PRIMARY KEY AUTOINCREMENT, nrauf00 NVARCHAR(50), nevvg00 NVARCHAR(50), dmval00 NVARCHAR(50),
    valdat DATETIME, NRBCL00 NVARCHAR(50), nrdoc00 NVARCHAR(50), nevvg01 NVARCHAR(50), NRREF00 NVARCHAR(50),
    NRDOT00 NVARCHAR(50), BTBET00 NVARCHAR(50), CDZAH00 NVARCHAR(50), NRPCK00 NVARCHAR(50), NRPOS00 NVARCHAR(50),
    NRPAR00 NVARCHAR(50), CDWAEAI NVARCHAR(50), BESAD00 NVARCHAR(50), BEEAD00 NVARCHAR(50), CDVARC00 NVARCHAR(50),
    NEVVG02 NVARCHAR(50), dmarc00 NVARCHAR(50), inserttimestamp DATETIME, loadid NVARCHAR(20), Betrag FLOAT)
GO
CREATE PROCEDURE pr_ZVBelege_import_Insert @iErrorCode int OUTPUT AS
INSERT INTO ZVBelege_import (NRDOT00, BEEAD00, CDVARC00, NRREF00, CDZAH00, NRPCK00, NRBCL00, nevvg01, nrdoc00,
    BESAD00, dmval00, CDWAEAI, BTBET00, NRPAR00, NEVVG02, nevvg00, NRPOS00, nrauf00, dmarc00, inserttimestamp, valdat, Betrag)
    VALUES (@sNRDOT00, @sBEEAD00, @sCDVARC00, @sNRREF00, @sCDZAH00, @sNRPCK00, @sNRBCL00, @sNEVVG01, @sNRDOC00,
    @sBESAD00, @sDMVAL00, @sCDWAEAI, @sBTBET00, @sNRPAR00, @sNEVVG02, @sNEVVG00, @sNRPOS00, @sNRAUF00, @sDMARC00,
    @daInsertTimestamp, @davaldat, @fbetrag);
SELECT 0 AS iErrorCode
GO
CREATE PROCEDURE pr_ZVBelege_import_SelectAll @iErrorCode int OUTPUT AS
SELECT * FROM ZVBelege_import;
SELECT 0 AS iErrorCode
GO
USE EDEX_BL
GO
CREATE TABLE EDEX_BL_Hostdokument (
    id INTEGER PRIMARY KEY AUTOINCREMENT, partnernr_inhaber NVARCHAR(12), partnername_inhaber NVARCHAR(60),
    Valutadatum NVARCHAR(8), dokumentid NVARCHAR(40), standamdatum NVARCHAR(8), loadid NVARCHAR(20),
    inserttimestamp DATETIME, bl_status INT, Delete_edoka_host INT, MailingProductID NVARCHAR(20),
    MailingProductBezeichnung NVARCHAR(60), metatype NVARCHAR(20), ordertype NVARCHAR(20));
CREATE TABLE edex_bl_vipartner (nrpar00 INT PRIMARY KEY, manr INT NOT NULL);
CREATE TABLE edex_bl_hdmail (
    id INTEGER PRIMARY KEY AUTOINCREMENT, empfaenger INT NOT NULL, dokumentid NVARCHAR(40), erstellt DATETIME NOT NULL)
GO
-- @OK is 0 and @MANR the responsible employee where the partner is a VIP partner, else @OK is 1.
CREATE PROCEDURE sp_edex_bl_check_vipartner @nrPAR00 int, @OK int OUTPUT, @MANR int OUTPUT AS
SELECT CASE WHEN COUNT(*) > 0 THEN 0 ELSE 1 END AS OK, MAX(manr) AS MANR FROM edex_bl_vipartner WHERE nrpar00 = @nrPAR00
GO
CREATE PROCEDURE SP_edex_bl_hdmail @empfaenger int, @dokumentid varchar(255) AS
INSERT INTO edex_bl_hdmail (empfaenger, dokumentid, erstellt) VALUES (@empfaenger, @dokumentid, datetime('now', 'localtime'))
GO
