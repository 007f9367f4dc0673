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
