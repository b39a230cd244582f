-- Sample rows for the stand-ins: the BMS job of EDKB01DB2 (program 4) and its mail recipient.
USE BMS
GO
INSERT INTO Job (ProgrammId, NachLetzterAusfuerung, Intervall) VALUES (4, 1, 60);
INSERT INTO Notification (ProgrammId, Email) VALUES (4, 'bms-admin@localhost')
GO
USE EDEX_BL
GO
INSERT INTO edex_bl_vipartner (nrpar00, manr) VALUES (4711, 815)
GO
