-- Tables of the connected database that the program reads and updates, with the rows its UPDATE
-- statements expect. Run it in the database that -MANUAL names (db:...).
CREATE TABLE ConfigMast (ConfigMastID NVARCHAR(20) PRIMARY KEY, NumValue INT, R INT DEFAULT 0, T INT DEFAULT 0)
GO
CREATE TABLE ConfigSub (ConfigSubId NVARCHAR(30) PRIMARY KEY, ConfigMastId NVARCHAR(20), ConfigCode NVARCHAR(20), AnyValue NVARCHAR(400), DtValue DATETIME, PrintOrder INT, R INT DEFAULT 0, T INT DEFAULT 0)
GO
CREATE TABLE SMSMast (SMSMastID NVARCHAR(20) PRIMARY KEY, DtTime DATETIME, StartTime DATETIME, StopTime DATETIME, Mins INT, LastExDt DATETIME)
GO
CREATE TABLE Company (PhId NVARCHAR(20), AisCustomerId NVARCHAR(20), LocID NVARCHAR(20), CompanyName NVARCHAR(100), R INT DEFAULT 0, T INT DEFAULT 0)
GO
CREATE TABLE LocSec (LocSecId NVARCHAR(20) PRIMARY KEY, Name NVARCHAR(100), PhoneNo NVARCHAR(30))
GO
-- #CM661: mail the report of the scheduled backups; #CM673: restore log backups to a secondary
-- server. Both off (NumValue 0) until set to 1.
INSERT INTO ConfigMast (ConfigMastID, NumValue, R, T) VALUES ('#CM661', 0, 0, 0)
INSERT INTO ConfigMast (ConfigMastID, NumValue, R, T) VALUES ('#CM673', 0, 0, 0)
GO
-- Schedule (#CM660) and manual (#CM761) settings: 1 folder, 2 and 3 mirror folders, 4 compress,
-- 5 verify, 6 databases, 7 delete type, 8 delete after.
INSERT INTO ConfigSub (ConfigSubId, ConfigMastId, ConfigCode, AnyValue, PrintOrder, R, T) VALUES
('#CFSB_660_1', '#CM660', '1', '', 1, 0, 0), ('#CFSB_660_2', '#CM660', '2', '', 2, 0, 0),
('#CFSB_660_3', '#CM660', '3', '', 3, 0, 0), ('#CFSB_660_4', '#CM660', '4', '0', 4, 0, 0),
('#CFSB_660_5', '#CM660', '5', '0', 5, 0, 0), ('#CFSB_660_6', '#CM660', '6', '', 6, 0, 0),
('#CFSB_660_7', '#CM660', '7', '0', 7, 0, 0), ('#CFSB_660_8', '#CM660', '8', '7', 8, 0, 0),
('#CFSB_761_1', '#CM761', '1', '', 1, 0, 0), ('#CFSB_761_2', '#CM761', '2', '', 2, 0, 0),
('#CFSB_761_3', '#CM761', '3', '', 3, 0, 0), ('#CFSB_761_4', '#CM761', '4', '0', 4, 0, 0),
('#CFSB_761_5', '#CM761', '5', '0', 5, 0, 0), ('#CFSB_761_6', '#CM761', '6', '', 6, 0, 0),
('#CFSB_761_7', '#CM761', '7', '0', 7, 0, 0), ('#CFSB_761_8', '#CM761', '8', '7', 8, 0, 0)
GO
-- Mail server of the report (PWD is kept encoded as getDecodePwd reads it; empty is no password).
INSERT INTO ConfigSub (ConfigSubId, ConfigMastId, ConfigCode, AnyValue, PrintOrder, R, T) VALUES
('#CFSB_661_1', '#CM661', 'HOST', '127.0.0.1', 1, 0, 0), ('#CFSB_661_2', '#CM661', 'SSL', '0', 2, 0, 0),
('#CFSB_661_3', '#CM661', 'UID', '', 3, 0, 0), ('#CFSB_661_4', '#CM661', 'PWD', '', 4, 0, 0),
('#CFSB_661_5', '#CM661', 'SENDERID', 'backup@localhost', 5, 0, 0), ('#CFSB_661_6', '#CM661', 'TOVAL', 'admin@localhost', 6, 0, 0),
('#CFSB_661_7', '#CM661', 'NAME', 'SQL Server Backup', 7, 0, 0), ('#CFSB_661_8', '#CM661', 'PORT', '2525', 8, 0, 0),
('#CFSB_661_9', '#CM661', 'CCVAL', '', 9, 0, 0)
GO
-- Secondary server of the log restores: SN server, AT 1 for Windows authentication, UN login,
-- PD password (encoded), LC data folder.
INSERT INTO ConfigSub (ConfigSubId, ConfigMastId, ConfigCode, AnyValue, PrintOrder, R, T) VALUES
('#CFSB_673_1', '#CM673', 'SN', '.\SQLEXPRESS', 1, 0, 0), ('#CFSB_673_2', '#CM673', 'AT', '0', 2, 0, 0),
('#CFSB_673_3', '#CM673', 'UN', 'sa', 3, 0, 0), ('#CFSB_673_4', '#CM673', 'PD', '', 4, 0, 0),
('#CFSB_673_5', '#CM673', 'LC', '', 5, 0, 0)
GO
-- Date of the last backup reported to the vendor's service.
INSERT INTO ConfigSub (ConfigSubId, ConfigMastId, ConfigCode, AnyValue, PrintOrder, R, T) VALUES ('#CFSB_2_13_#H', '#CM2', '13', '', 1, 0, 0)
GO
INSERT INTO SMSMast (SMSMastID, DtTime, StartTime, StopTime, Mins, LastExDt) VALUES
('#FULLBK', '2026-01-01 02:00:00', '2026-01-01 02:00:00', '2026-01-01 06:00:00', 0, '2026-01-01 01:59:00'),
('#TRANBK', '2026-01-01 02:30:00', '2026-01-01 02:30:00', '2026-01-01 06:00:00', 60, '2026-01-01 02:29:00')
GO
INSERT INTO LocSec (LocSecId, Name, PhoneNo) VALUES ('L1', 'Head Office', NULL)
INSERT INTO Company (PhId, AisCustomerId, LocID, CompanyName, R, T) VALUES ('P1', 'C1', 'L1', 'Example Company', 0, 0)
GO
