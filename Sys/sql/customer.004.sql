-- Part 004 (product save handlers): the customer-database tables and columns its code reads and writes.
CREATE TABLE tdProducts (
    ProductID int NOT NULL PRIMARY KEY,
    ProductNumber nvarchar(50) NULL,
    Name1 nvarchar(100) NULL,
    Name2 nvarchar(100) NULL,
    BaseUnit nvarchar(20) NULL,
    BaseDecimals int NULL,
    ProductType int NULL,
    SalesUnit nvarchar(20) NULL,
    SalesPriceUnit nvarchar(20) NULL,
    StockUnit nvarchar(20) NULL,
    ProductionUnit nvarchar(20) NULL,
    MainSupplier int NULL,
    RevenueBase int NULL,
    ReplaceNullValuation int NULL,
    ValuationPrice decimal(19,4) NULL,
    Stock decimal(19,4) NULL,
    DivisionDependency int NULL,
    StockWithDrawalType int NULL,
    StockWithDrawalProcedure int NULL,
    AllowNegative int NULL,
    LockTypes int NULL,
    MemoText nvarchar(max) NULL,
    CreationDate datetime NULL,
    CreationUser nvarchar(50) NULL,
    ChangeDate datetime NULL,
    ChangeUser nvarchar(50) NULL
);
CREATE TABLE tdProductDesc (ProductID int NOT NULL, Language nvarchar(10) NOT NULL, Name1 nvarchar(100) NULL, Name2 nvarchar(100) NULL);
CREATE TABLE tdProductTypes (ProductTypeID int NOT NULL PRIMARY KEY, ProductTypeDesc nvarchar(50) NULL, IsStock int NULL);
CREATE TABLE tdProductUnits (ProductID int NOT NULL, Unit nvarchar(20) NOT NULL, UnitConversion decimal(19,4) NULL, UnitDecimals int NULL);
CREATE TABLE tdProductLockTypes (LockID int NOT NULL PRIMARY KEY, LockDesc nvarchar(50) NULL, MovementExclusion nvarchar(50) NULL);
CREATE TABLE tdStockLocks (StockLockID int NOT NULL PRIMARY KEY, EntityName nvarchar(50) NULL, RecordID int NULL, MovementExclusion nvarchar(50) NULL,
    WarehouseID int NULL, FromNumber nvarchar(50) NULL, ToNumber nvarchar(50) NULL, VariantMask nvarchar(50) NULL, CreationDate datetime NULL, CreationUser nvarchar(50) NULL);
CREATE TABLE tdSuppliers (SupplierID int NOT NULL PRIMARY KEY, CurrencyUnit nvarchar(10) NULL, PrintVariants int NULL);
CREATE TABLE tdProductSuppliers (ProductID int NOT NULL, SupplierID int NOT NULL, CurrUnit nvarchar(10) NULL,
    Price decimal(19,4) NULL, Discount decimal(19,4) NULL, PriceUnit decimal(19,4) NULL);
CREATE TABLE tdProductSupplierPrices (PriceID int NOT NULL PRIMARY KEY, ProductID int NOT NULL, SupplierID int NULL, Quantity decimal(19,4) NULL, Price decimal(19,4) NULL, VariantID int NOT NULL DEFAULT 0);
CREATE TABLE tdProductSupplierDiscounts (DiscountID int NOT NULL PRIMARY KEY, ProductID int NOT NULL, SupplierID int NULL, Quantity decimal(19,4) NULL, Discount decimal(19,4) NULL, VariantID int NOT NULL DEFAULT 0);
CREATE TABLE tdProductCustomers (ProductID int NOT NULL, CustomerID int NOT NULL, ReferenceNumber nvarchar(50) NULL, CurrUnit nvarchar(10) NULL);
CREATE TABLE tdProductCustomerPrices (PriceID int NOT NULL PRIMARY KEY, ProductID int NOT NULL, CustomerID int NULL, Quantity decimal(19,4) NULL, Price decimal(19,4) NULL, VariantID int NOT NULL DEFAULT 0);
CREATE TABLE tdProductCustomerDiscounts (DiscountID int NOT NULL PRIMARY KEY, ProductID int NOT NULL, CustomerID int NULL, Quantity decimal(19,4) NULL, Discount decimal(19,4) NULL, VariantID int NOT NULL DEFAULT 0);
CREATE TABLE tdPriceListProducts (PriceID int NOT NULL PRIMARY KEY, PricelistID int NULL, ProductID int NOT NULL, Quantity decimal(19,4) NULL, Price decimal(19,4) NULL, PriceUnit decimal(19,4) NULL, VariantID int NULL);
CREATE TABLE tdDiscountListProducts (DiscountID int NOT NULL PRIMARY KEY, DiscountListID int NULL, ProductID int NOT NULL, Quantity decimal(19,4) NULL, Discount decimal(19,4) NULL, VariantID int NULL);
CREATE TABLE tdProductDimensions (ProductID int NOT NULL, DimensionID int NOT NULL);
CREATE TABLE tdDimensions (DimensionID int NOT NULL PRIMARY KEY, DimensionType int NULL);
CREATE TABLE tdDimensionTypes (DimensionTypeID int NOT NULL PRIMARY KEY, IsSerialNumber int NULL);
CREATE TABLE tdProductCombinations (MainProductID int NOT NULL, SubProductID int NOT NULL, Quantity decimal(19,4) NULL, VariantID int NULL);
CREATE TABLE tdProductCostTypes (ProductCostID int NOT NULL PRIMARY KEY, ProductID int NOT NULL, CostTypeID int NULL, Cost decimal(19,4) NULL);
CREATE TABLE tdProductCatalogProducts (ProductID int NOT NULL, CatalogID int NOT NULL);
CREATE TABLE tdAttributeValues (EntityID int NOT NULL, RecordID int NOT NULL);
CREATE TABLE tdProductTaxes (ProductID int NOT NULL, TaxCountry nvarchar(10) NULL, TaxCode int NULL);
CREATE TABLE tdBudgetSalesProducts (ProductID int NOT NULL, BudgetID int NOT NULL, Quantity decimal(19,4) NULL);
CREATE TABLE tdBudgetPurchaseProducts (ProductID int NOT NULL, BudgetID int NOT NULL, Quantity decimal(19,4) NULL);
CREATE TABLE tdProductProducts (MainProductID int NOT NULL, SubProductID int NOT NULL, RelationType int NULL);
CREATE TABLE tdDocumentReferences (ReferenceID int NOT NULL, TypeID int NOT NULL, DocumentID int NULL);
CREATE TABLE tdProductStockInfo (ProductID int NOT NULL, DivisionNr int NOT NULL, VariantID int NOT NULL DEFAULT 0,
    CalcPurchasePrice decimal(19,4) NULL, CalcPurchasePrice2 decimal(19,4) NULL, MainWarehouse int NULL, ValuationPrice decimal(19,4) NULL,
    Stock decimal(19,4) NULL, MeanPurchasePrice decimal(19,4) NULL, AverageStockPrice decimal(19,4) NULL, LastPurchasePrice decimal(19,4) NULL,
    AveragePurchasePrice decimal(19,4) NULL, AverageManufacturingPrice decimal(19,4) NULL, LastManufacturingPrice decimal(19,4) NULL);
-- Tables whose rows lock the base unit and the product type once the product is in use.
CREATE TABLE tdStockMain (StockMainID int NOT NULL PRIMARY KEY, ProductID int NULL);

CREATE TABLE tdPurchaseOrderPos (OrderPosID int NOT NULL PRIMARY KEY, ProductID int NULL);
CREATE TABLE tdComponents (ComponentID int NOT NULL PRIMARY KEY, ProductID int NULL, BaseUnit nvarchar(20) NULL);
CREATE TABLE tdComponentPos (ComponentPosID int NOT NULL PRIMARY KEY, ComponentID int NULL, ReferenceKeyID int NULL, ComponentPosTypeID int NULL);
CREATE TABLE tdProductionOrders (ProductionOrderID int NOT NULL PRIMARY KEY, ComponentID int NULL);

-- Seed: the product types, lock types and the settings the product form needs.
INSERT INTO tdProductTypes (ProductTypeID, ProductTypeDesc, IsStock) VALUES (1, 'Lagerartikel', -1);
INSERT INTO tdProductTypes (ProductTypeID, ProductTypeDesc, IsStock) VALUES (2, 'Dienstleistung', 0);
INSERT INTO tdProductLockTypes (LockID, LockDesc, MovementExclusion) VALUES (1, 'Gesperrt für Zugänge und Abgänge', 'IN;OUT');
INSERT INTO tdProductLockTypes (LockID, LockDesc, MovementExclusion) VALUES (2, 'Keine Sperre', '');
INSERT INTO tdDimensionTypes (DimensionTypeID, IsSerialNumber) VALUES (1, 0);
INSERT INTO tdDimensionTypes (DimensionTypeID, IsSerialNumber) VALUES (2, -1);
INSERT INTO tdDimensions (DimensionID, DimensionType) VALUES (1, 1);
INSERT INTO tdDimensions (DimensionID, DimensionType) VALUES (2, 2);
