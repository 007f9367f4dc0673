-- Part 011 (open-items transfer): customer database.

-- Master data and documents the transfer reads (the columns 005 and 011 use).
CREATE TABLE tdDivisions (
    DivisionID int NOT NULL PRIMARY KEY,
    DivisionDesc nvarchar(100) NULL
)
GO
ALTER TABLE tdAddresses ADD CreationDate datetime
GO
ALTER TABLE tdAddresses ADD ChangeDate datetime
GO
ALTER TABLE tdCustomers ADD Division int
GO
ALTER TABLE tdCustomers ADD CreationDate datetime
GO
ALTER TABLE tdCustomers ADD ChangeDate datetime
GO
ALTER TABLE tdSuppliers ADD SupplierNumber nvarchar(50)
GO
ALTER TABLE tdSuppliers ADD SupplierGroup nvarchar(50)
GO
ALTER TABLE tdSuppliers ADD Division int
GO
ALTER TABLE tdSuppliers ADD CreationDate datetime
GO
ALTER TABLE tdSuppliers ADD ChangeDate datetime
GO

CREATE TABLE tdSupplierGroups (
    SupplierGroupName nvarchar(50) NOT NULL,
    SupplierGroupTree nvarchar(100) NULL
)
GO
ALTER TABLE tdSalesOrders ADD ProjectID int
GO
ALTER TABLE tdSalesOrders ADD AddressID int
GO

CREATE TABLE tdPurchaseOrders (
    OrderID int NOT NULL PRIMARY KEY,
    OrderNumber nvarchar(50) NULL,
    SupplierID int NULL,
    BookingDate datetime NULL,
    OrderSum decimal(18,2) NULL,
    CurrUnit nvarchar(10) NULL,
    OrderType int NULL,
    OrderState int NULL,
    AddressID int NULL,
    OrderDate datetime NULL,
    DivisionNr int NULL,
    CreationUser nvarchar(50) NULL,
    CreationDate datetime NULL,
    ContactID int NULL,
    Language nvarchar(10) NULL
)
GO
CREATE TABLE tdPaymentConditions (
    PaymentConditionID int NOT NULL PRIMARY KEY,
    PaymentConditionDesc nvarchar(100) NULL,
    DueDays int NULL,
    ConditionID int NULL,
    ConditionDesc nvarchar(100) NULL
)
GO
INSERT INTO tdDivisions (DivisionID, DivisionDesc) VALUES (1, 'Hauptbetrieb')
GO
-- Division 0 is the one the web login opens.
INSERT INTO tdDivisions (DivisionID, DivisionDesc) VALUES (0, 'Standard')
GO

CREATE TABLE tdTransferAccounting (
    TransferID int NOT NULL PRIMARY KEY,
    ItemType int NOT NULL,
    ItemID int NOT NULL,
    DivisionNr int NULL,
    TransferStatus int NOT NULL DEFAULT 0,
    LogDate datetime NULL
)
GO
CREATE TABLE tdTransferAccountingBatches (
    BatchID int NOT NULL PRIMARY KEY,
    UserID nvarchar(50) NULL,
    BatchDesc nvarchar(100) NULL,
    BatchDate datetime NULL,
    DivisionNr int NULL
)
GO
CREATE TABLE tdTransferAccountingBatchItems (
    BatchItemID int NOT NULL PRIMARY KEY,
    BatchID int NULL,
    TransferID int NOT NULL,
    TransferDate datetime NULL,
    TargetApp int NULL,
    TransferStatus int NOT NULL,
    ErrorMessage nvarchar(255) NULL,
    ExternalID nvarchar(50) NULL
)
GO
CREATE TABLE tdTransferAccountingSettings (
    Setting nvarchar(50) NOT NULL,
    DivisionNr int NOT NULL,
    SettingValue nvarchar(255) NULL
)
GO
CREATE TABLE tdTransferAccountingApps (
    AppID int NOT NULL PRIMARY KEY,
    AppDesc nvarchar(100) NULL,
    AppComponent nvarchar(100) NULL
)
GO
CREATE TABLE tdTransferAccountingTypes (
    TypeID int NOT NULL PRIMARY KEY,
    TypeDesc nvarchar(100) NULL
)
GO
CREATE TABLE tdTaxKeysTaxCodes (
    TaxRelationID int NOT NULL PRIMARY KEY,
    TaxAppType int NOT NULL,
    TaxKey int NULL,
    TaxCode nvarchar(20) NULL,
    TaxCode2 nvarchar(20) NULL,
    StartDate datetime NULL
)
GO
CREATE TABLE tdOpenItemsDebtMain (
    OpenItemID int NOT NULL PRIMARY KEY,
    OpenItemNr nvarchar(50) NULL,
    BookingID int NULL,
    BookingSource int NULL,
    DivisionNr int NULL,
    InitialDate datetime NULL,
    Period int NULL,
    CustomerID int NULL,
    AddressID int NULL,
    DocumentNr nvarchar(50) NULL,
    CollectionType nvarchar(20) NULL,
    DueDate datetime NULL,
    DueDateCashDiscount1 datetime NULL,
    DueDateCashDiscount2 datetime NULL,
    CurrUnit nvarchar(10) NULL,
    SumInvoiced decimal(18,2) NULL,
    SumPayed decimal(18,2) NULL,
    SumCashDiscount decimal(18,2) NULL,
    SumInvoicedInternal decimal(18,2) NULL,
    SumPayedInternal decimal(18,2) NULL,
    Completed int NULL,
    WaitState int NULL,
    ReminderLevel int NULL,
    LastReminderDate datetime NULL,
    MemoText nvarchar(max) NULL
)
GO
CREATE TABLE tdOpenItemsDebtSub (
    OpenItemSubID int NOT NULL PRIMARY KEY,
    OpenItemID int NOT NULL,
    BookingID int NULL,
    BookingSource int NULL,
    DocumentNr nvarchar(50) NULL,
    DocumentDate datetime NULL,
    BookingDate datetime NULL,
    Invoiced decimal(18,2) NULL,
    Payed decimal(18,2) NULL,
    CashDiscount decimal(18,2) NULL,
    InvoicedInternal decimal(18,2) NULL,
    PayedInternal decimal(18,2) NULL,
    CurrUnitExternal nvarchar(10) NULL,
    InvoicedExternal decimal(18,2) NULL,
    PayedExternal decimal(18,2) NULL
)
GO
CREATE TABLE tdOpenItemsCredMain (
    OpenItemID int NOT NULL PRIMARY KEY,
    OpenItemNr nvarchar(50) NULL,
    BookingID int NULL,
    BookingSource int NULL,
    DivisionNr int NULL,
    InitialDate datetime NULL,
    Period int NULL,
    SupplierID int NULL,
    AddressID int NULL,
    DocumentNr nvarchar(50) NULL,
    CollectionType nvarchar(20) NULL,
    DueDate datetime NULL,
    DueDateCashDiscount1 datetime NULL,
    DueDateCashDiscount2 datetime NULL,
    CurrUnit nvarchar(10) NULL,
    SumInvoiced decimal(18,2) NULL,
    SumPayed decimal(18,2) NULL,
    SumCashDiscount decimal(18,2) NULL,
    SumInvoicedInternal decimal(18,2) NULL,
    SumPayedInternal decimal(18,2) NULL,
    Completed int NULL,
    WaitState int NULL,
    ReminderLevel int NULL,
    LastReminderDate datetime NULL,
    MemoText nvarchar(max) NULL
)
GO
CREATE TABLE tdOpenItemsCredSub (
    OpenItemSubID int NOT NULL PRIMARY KEY,
    OpenItemID int NOT NULL,
    BookingID int NULL,
    BookingSource int NULL,
    DocumentNr nvarchar(50) NULL,
    DocumentDate datetime NULL,
    BookingDate datetime NULL,
    Invoiced decimal(18,2) NULL,
    Payed decimal(18,2) NULL,
    CashDiscount decimal(18,2) NULL,
    InvoicedInternal decimal(18,2) NULL,
    PayedInternal decimal(18,2) NULL,
    CurrUnitExternal nvarchar(10) NULL,
    InvoicedExternal decimal(18,2) NULL,
    PayedExternal decimal(18,2) NULL
)
GO

-- The accounting program stand-in (stubs/TransferAccounting, assembly wfTransferAccountingStub)
-- is the application of divisions 1 and 0.
INSERT INTO tdTransferAccountingApps (AppID, AppDesc, AppComponent) VALUES (1, 'Buchhaltung (Stand-in)', 'Stub')
GO
INSERT INTO tdTransferAccountingSettings (Setting, DivisionNr, SettingValue) VALUES ('Application', 1, '1')
GO
-- Division 0 is the one the web login opens.
INSERT INTO tdTransferAccountingSettings (Setting, DivisionNr, SettingValue) VALUES ('Application', 0, '1')
GO
INSERT INTO tdTransferAccountingTypes (TypeID, TypeDesc) VALUES (1, 'Ausgangsrechnung')
GO
INSERT INTO tdTransferAccountingTypes (TypeID, TypeDesc) VALUES (2, 'Eingangsrechnung')
GO
INSERT INTO tdTransferAccountingTypes (TypeID, TypeDesc) VALUES (8, 'Offener Posten Debitor')
GO
INSERT INTO tdTransferAccountingTypes (TypeID, TypeDesc) VALUES (9, 'Offener Posten Kreditor')
GO
