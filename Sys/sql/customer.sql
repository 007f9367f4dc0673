-- Customer database (one per row of the system database's tsDatabases): the framework core's tables.
-- Parts add customer.NNN.sql files (NNN = part number); all files run in name order when the database is created.

CREATE TABLE tsRecordIDs (TableName nvarchar(100), LastID int);

-- The customer database's settings (Sys.Main.GeneralProperties).
CREATE TABLE tdGeneralProperties (PropertyName nvarchar(100), PropertyValue nvarchar(4000), DivisionNr int, FiscalYear int);
