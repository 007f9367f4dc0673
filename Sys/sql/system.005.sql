-- Part 005 (accounting tools) and the framework modules it brought: system database.

-- Named locks across sessions (dorrador.Sys.Main.SysLocks).
CREATE TABLE tsSysLocks (
    LockName nvarchar(100) NOT NULL,
    LockKey nvarchar(100) NOT NULL,
    LockType int NULL,
    OwnerID nvarchar(100) NULL,
    UserName nvarchar(50) NULL,
    LockDate datetime NULL,
    PRIMARY KEY (LockName, LockKey)
)
GO

-- Chart-of-accounts templates (AccountTemplates).
CREATE TABLE tsAccountTemplates (
    TemplateID int NOT NULL PRIMARY KEY,
    TemplateDesc nvarchar(100) NULL,
    BalanceDefinition nvarchar(max) NULL,
    WinLossDefinition nvarchar(max) NULL
)
GO
CREATE TABLE tsAccountTemplateAccounts (
    TemplateID int NOT NULL,
    AccountNumber nvarchar(20) NOT NULL,
    AccountDesc nvarchar(100) NULL,
    DatevAccount nvarchar(20) NULL,
    DatevAutomatic int NULL,
    AccountType int NULL,
    TaxCode int NULL,
    VATDeclarationPos nvarchar(20) NULL
)
GO
CREATE TABLE tsAccountTemplateBookingAccounts (
    TemplateID int NOT NULL,
    AccountName nvarchar(50) NOT NULL,
    AccountNumber nvarchar(20) NULL
)
GO
CREATE TABLE tsAccountTemplateDefaultAccounts (
    TemplateID int NOT NULL,
    TaxKey int NOT NULL,
    PurchaseRevenueAccount nvarchar(20) NULL,
    PurchaseCashDiscountAccount nvarchar(20) NULL,
    PurchaseVATAccount nvarchar(20) NULL,
    SalesRevenueAccount nvarchar(20) NULL,
    SalesCashDiscountAccount nvarchar(20) NULL,
    SalesVATAccount nvarchar(20) NULL
)
GO
CREATE TABLE tsAccountTemplateTaxAccounts (
    TemplateID int NOT NULL,
    TaxKey int NOT NULL,
    SalesTax int NOT NULL,
    ImpersonalAccount nvarchar(20) NULL,
    ClearingAccount nvarchar(20) NULL,
    TaxAccount nvarchar(20) NULL,
    CashDiscountAccount nvarchar(20) NULL,
    AccountTemplate nvarchar(50) NULL
)
GO

-- The cash book mirrors postings on its account (CashBookFMS after a session position is saved) and
-- removes the mirror before the position is undone (CashBookFMSUndo).
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active)
VALUES (501, 'SessionPos', 'Save', 'dorrador.BusinessTasks.Accounting.Tools', 'dorrador.BusinessTasks.Accounting.Tools.CashBookFMS', 10, -1)
GO
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active)
VALUES (502, 'SessionPos', 'Undo', 'dorrador.BusinessTasks.Accounting.Tools', 'dorrador.BusinessTasks.Accounting.Tools.CashBookFMSUndo', 10, -1)
GO

-- Entities the accounting tools name (dorrador.Sys.Main.Entities): the description field of an entity
-- (gsGetEntityDesc) and the tables that refer to it, which keep it from being deleted (gbDeleteEntity).
ALTER TABLE tsEntities ADD DBDescField nvarchar(100)
GO
CREATE TABLE tsEntityReferences (
    EntityName nvarchar(50) NOT NULL,
    RefTable nvarchar(100) NOT NULL,
    RefField nvarchar(100) NOT NULL
)
GO
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, ItemDescription, DBDescField) VALUES (5001, 'ImpersonalAccounts', 'tdImpersonalAccounts', 'AccountID', 'Sachkonten', 'AccountDesc')
GO
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, ItemDescription, DBDescField) VALUES (5002, 'CashBooks', 'tdCashBooks', 'CashBookID', 'Kassenbücher', 'CashBookDesc')
GO
INSERT INTO tsEntityReferences (EntityName, RefTable, RefField) VALUES ('ImpersonalAccounts', 'tdBookingJournalPos', 'AccountID')
GO
INSERT INTO tsEntityReferences (EntityName, RefTable, RefField) VALUES ('ImpersonalAccounts', 'tdCashBooks', 'AccountID')
GO
INSERT INTO tsEntityReferences (EntityName, RefTable, RefField) VALUES ('ImpersonalAccounts', 'tdBookingAccounts', 'ImpersonalAccountID')
GO
