-- Customer database (one per row of the system database's tsDatabases): the framework core's tables.
-- Parts add customer.NNN.sql files (NNN = part number); all files run in name order when the database is created.

CREATE TABLE tsRecordIDs (TableName nvarchar(100), LastID int);

-- The customer database's settings (Sys.Main.GeneralProperties).
CREATE TABLE tdGeneralProperties (PropertyName nvarchar(100), PropertyValue nvarchar(4000), DivisionNr int, FiscalYear int);

-- Tables several parts use (a part's file adds its columns with ALTER TABLE).
CREATE TABLE tdAddresses (AddressID int, Name1 nvarchar(100), Name2 nvarchar(100), Street nvarchar(100), Street2 nvarchar(100), Country nvarchar(10), PostalCode nvarchar(20), City nvarchar(100), FormOfAddress nvarchar(50), Language nvarchar(10), Email nvarchar(255));
CREATE TABLE tdCustomers (CustomerID int, CustomerNumber nvarchar(50), AddressID int, PrintVariants int);
CREATE TABLE tdDocuments (DocumentID int, DocumentDesc nvarchar(255), FileName nvarchar(255), UserName nvarchar(50), CreationDate datetime, DocumentType int, DocumentTypeDesc nvarchar(100), DivisionNR int, DocumentPath nvarchar(255), PrivateDocID int, DocumentGroup nvarchar(100), SystemDoc int);
CREATE TABLE tsSecItemApprovals (EntityID int, ItemID int, UserName nvarchar(50), UserType int, Permission int);
CREATE TABLE tsUserGroupMembers (UserGroup nvarchar(50), MemberName nvarchar(50), MemberType int);
