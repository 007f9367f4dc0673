-- Tables and columns of parts 002/010/003 (stock reports, sales contracts) and their seed rows.
ALTER TABLE tdSuppliers ADD AddressID int;
ALTER TABLE tdAddresses ADD Matchcode nvarchar(100);
CREATE TABLE tdWarehouses (WarehouseID int, WarehouseDesc nvarchar(100), ParentID int, MainParentID int, WarehouseDeviceType int);
CREATE TABLE tdWarehouseDeviceTypes (DeviceType int, DeviceTypeDesc nvarchar(100));
CREATE TABLE tdWarehouseDivisions (DivisionID int, WarehouseID int);
CREATE TABLE tdDimensionCombinations (VariantID int, DimensionID int, DimensionValueID int);
CREATE TABLE tdDimensionValues (DimensionID int, ValueID int, isExpired int);
CREATE TABLE tdSerialNumbers (IdentGroup int, ProductID int, VariantID int, DimensionID int, SerialNumber nvarchar(50), IsUsed int);
CREATE TABLE tdCharges (ChargeID int, ProductID int, ChargeNumber nvarchar(50), ChargeName nvarchar(100), ChargeDescription nvarchar(255), ChargeMemo nvarchar(2000), CreationDate datetime, ProductionDate datetime, ExpirationDate datetime);
CREATE TABLE tdStockSerialNumbers (StockWarehouseID int, IdentGroup int);
CREATE TABLE tdStockJournalSerialNumbers (JournalWarehouseID int, IdentGroup int);
CREATE TABLE tdStockMovementTypes (MovementID int, MovementName nvarchar(50), MovementDesc nvarchar(100), AddPosition int, RemovePosition int, TransferWarehouse int, TransferWarehouseDevice int);
