-- Tables and columns of parts 002/010/003 (stock reports, sales contracts) and their seed rows.
CREATE TABLE tdInventory (InventoryID int, InventoryDesc nvarchar(100));
CREATE TABLE tdInventoryPos (PosID int, InventoryPosID int, InventoryID int, WarehouseID int, ProductID int, FixVariantID int, BalanceSystem decimal(19,4), BalanceCount decimal(19,4), InventoryUnit nvarchar(20), Unit nvarchar(20), PriceOpen decimal(19,4), PriceClose decimal(19,4), Locked int);
CREATE TABLE tdInventoryPosVariant (PosVariantID int, PosID int, VariantID int, BalanceSystem decimal(19,4), BalanceCount decimal(19,4));
CREATE TABLE tdInventoryPosSerialNumbers (PosID int, PosVariantID int, IdentGroup int, BalanceSystem decimal(19,4), BalanceCount decimal(19,4));
