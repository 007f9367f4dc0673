-- System database (name: appSettings "SystemDatabase", default wfSystem): the framework core's tables and seed.
-- Parts add system.NNN.sql files (NNN = part number); all files run in name order when the database is created.
-- A table created here gets ALTER TABLE t ADD col type lines in a part's file, not a second CREATE.
-- Event handlers are registered in tsSysEvents (see dorrador.Sys.Main.SysEvents); use EventID = part * 100 + n.

CREATE TABLE tsUsers (UserName nvarchar(50), UserPWD nvarchar(255), UserDesc nvarchar(100), UserInitials nvarchar(20), UserEMail nvarchar(100), UserLanguage nvarchar(10), AspDatabaseName nvarchar(100), InActive int DEFAULT 0);
CREATE TABLE tsUserDatabases (UserID nvarchar(20), DatabaseName nvarchar(100));
CREATE TABLE tsDatabases (DatabaseName nvarchar(100), ServerName nvarchar(100), DBName nvarchar(100), DatabaseDesc nvarchar(255));
CREATE TABLE tsClients (ClientID nvarchar(50), UserInitials nvarchar(20), UserName nvarchar(50), DatabaseName nvarchar(100), AppName nvarchar(100), ClientInfo nvarchar(4000), CMSUsed int, LoginDate datetime, LastAccess datetime);
CREATE TABLE tsClientHistory (ClientID nvarchar(50), UserName nvarchar(50), DatabaseName nvarchar(100), AppName nvarchar(100), LoginDate datetime, LastAccess datetime, LogoffDate datetime);
CREATE TABLE tsSysEvents (EventID int, Publisher nvarchar(100), EventName nvarchar(100), AssemblyName nvarchar(255), ClassName nvarchar(255), SortOrder int, Active int, EventKind int DEFAULT 0);
CREATE TABLE tsRecordIDs (TableName nvarchar(100), LastID int);

-- The administrator (password "admin", stored as Sys.Tools.StringFunctions.gsEncryptString("admin")) and the customer database.
INSERT INTO tsUsers (UserName, UserPWD, UserDesc, UserInitials, UserEMail, UserLanguage, AspDatabaseName, InActive) VALUES ('Admin', '3B3E373334', 'Administrator', 'ADMIN', 'admin@company.example', 'D', 'wfUser_Demo', 0);
INSERT INTO tsDatabases (DatabaseName, ServerName, DBName, DatabaseDesc) VALUES ('wfUser_Demo', '127.0.0.1', 'wfUser_Demo', 'Demo');
INSERT INTO tsUserDatabases (UserID, DatabaseName) VALUES ('ADMIN', 'wfUser_Demo');

-- Translations of the program's German texts (Sys.Main.Dictionary.gsTranslate).
CREATE TABLE tsDictionary (DictText nvarchar(400), Language nvarchar(10), Translation nvarchar(400));
-- The entities of the program and the fields of an entity that must be unique (Sys.Main.Entities).
CREATE TABLE tsEntities (EntityID int, EntityName nvarchar(50), DBTableName nvarchar(100), DBIndexField nvarchar(100), ItemDescription nvarchar(100));
CREATE TABLE tsEntityUniqueFields (EntityName nvarchar(50), FieldName nvarchar(50), ControlName nvarchar(50));
-- The save handlers (IBaseUpdate) of the edit forms, run in SortIndex order by ie50/system/editsave.aspx.
CREATE TABLE tsEditFormUpdates (EditName nvarchar(100), SortIndex int, AssemblyName nvarchar(200), ClassName nvarchar(200));
