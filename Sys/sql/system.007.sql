-- Part 007 (registration and administration): system database tables and seed.
ALTER TABLE tsUsers ADD UserNewsletter int;
ALTER TABLE tsUsers ADD UserAddrTitle nvarchar(20);
ALTER TABLE tsUsers ADD MasterUser nvarchar(100);
ALTER TABLE tsUsers ADD UserName1 nvarchar(50);
ALTER TABLE tsUsers ADD UserName2 nvarchar(50);
ALTER TABLE tsUsers ADD UserTelephone nvarchar(50);
ALTER TABLE tsUsers ADD UserFax nvarchar(50);
ALTER TABLE tsDatabases ADD MaxUserCount int;
ALTER TABLE tsDatabases ADD UserCount1 int;
ALTER TABLE tsDatabases ADD UserCount3 int;
ALTER TABLE tsDatabases ADD UserCount5 int;
ALTER TABLE tsDatabases ADD UserCount10 int;
ALTER TABLE tsDatabases ADD PackageID int;
ALTER TABLE tsDatabases ADD Edition nvarchar(255);
CREATE TABLE tsSettings (Setting nvarchar(100), SettingValue nvarchar(1000));
CREATE TABLE tsUserAccountData (ID int, UserLogin nvarchar(50), UserPwd nvarchar(255), UserAccountCreated int, UserTitle nvarchar(20), UserFirstName nvarchar(50), UserLastName nvarchar(50), UserCompany nvarchar(100), UserStreet nvarchar(100), UserPostalCode nvarchar(20), UserCity nvarchar(50), UserCountry nvarchar(50), UserTelephone nvarchar(50), UserEmail nvarchar(100), UserNewsletter int, UserLanguage nvarchar(10), UserInterestType int, UserDatabase nvarchar(100));
CREATE TABLE tsDatabaseUsers (UserInitials nvarchar(20), UserName nvarchar(50), UserType int);
CREATE TABLE tsBusinessLinks (PartnerID int, PartnerURL nvarchar(255));
CREATE TABLE tsSysConstants (ConstantName nvarchar(100), ConstantValue nvarchar(4000));
CREATE TABLE tsDBversions (VersionIndex int, VersionID nvarchar(50), VersionDesc nvarchar(255), VersionDate datetime, UpDateCommand nvarchar(4000), DataSource int);

-- The portal's web user (password "web", as gsEncryptString("web")) works in the demo database.
INSERT INTO tsUsers (UserName, UserPWD, UserDesc, UserInitials, UserEMail, UserLanguage, AspDatabaseName, InActive) VALUES ('WebShop', '2D3F38', 'Portal', 'SHOP', 'portal@company.example', 'D', 'wfUser_Demo', 0);
INSERT INTO tsUserDatabases (UserID, DatabaseName) VALUES ('SHOP', 'wfUser_Demo');
UPDATE tsDatabases SET MaxUserCount = 10, UserCount1 = 1, UserCount3 = 0, UserCount5 = 0, UserCount10 = 0, PackageID = 1, Edition = 'CRM503,BAS511' WHERE DatabaseName = 'wfUser_Demo';

-- Registration and subscription settings (as the administrator sets them up).
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSPartnerID', '1');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSDemoPartnerID', '1');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSStoreUserInside', '0');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSDemoUserTransferBusinessLink', '0');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSTransferBusinessLink', '-1');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSAddressLinkTypes', '1');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSLeadSourceID', '1');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSLeadResultID', '1');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSLeadTransferStateID', '1');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSDemoUserLeadSourceID', '1');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSDemoUserLeadResultID', '1');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('DemoDB_UserAccounts', 'wfUser_Demo');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('EMail_UserAccounts', 'abo@company.example');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('EMail_Support', 'support@company.example');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('EMail_Abo', 'abo@company.example');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('EMail_Welcome', 'welcome@company.example');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSConfirm_EMail', 'abo@company.example');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSEMail_Accounting', 'accounting@company.example');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSChangePackageEMailFrom', 'abo@company.example');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('SaaSChangePackageEMailTo', 'accounting@company.example');
INSERT INTO tsSettings (Setting, SettingValue) VALUES ('UsrAccntDemoEdition', 'CRM511,WWS511,ECO511,CMS511,MIS511,PPS511,HRM511');
-- The partner system (stubs/PartnerSystem); BusinessLinks replaces %PARTNER_PORT% by the environment's (settings.env through start.sh).
INSERT INTO tsBusinessLinks (PartnerID, PartnerURL) VALUES (1, 'http://127.0.0.1:%PARTNER_PORT%/');
-- The script that makes a new customer database (ToolFunctions.gbCreateDatabase).
INSERT INTO tsSysConstants (ConstantName, ConstantValue) VALUES ('NewDBScript', 'CREATE TABLE tdGeneralProperties (PropertyName nvarchar(100), PropertyValue nvarchar(1000), FiscalYear int, DivisionNr int);
CREATE TABLE tsSecBaseData (PropertyName nvarchar(100), PropertyValue nvarchar(255));
CREATE TABLE tsDBVersions (VersionID nvarchar(50), UpdateState int, UpdateDate datetime);
-- 
');
