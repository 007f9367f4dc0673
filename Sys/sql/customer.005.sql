-- Part 005 (accounting tools) and the framework modules it brought: customer database.

-- Booking periods (dorrador.Sys.Main.Period): PeriodID = year * 1000 + number.
CREATE TABLE tdPeriods (
    PeriodID int NOT NULL PRIMARY KEY,
    PeriodDesc nvarchar(50) NULL,
    StartDate datetime NOT NULL,
    EndDate datetime NOT NULL,
    IsClosed int NOT NULL DEFAULT 0,
    IsLocked int NOT NULL DEFAULT 0
)
GO

-- Currencies (dorrador.Sys.Main.Currencies).
CREATE TABLE tdCurrencies (
    CurrUnit nvarchar(10) NOT NULL PRIMARY KEY,
    CurrDesc nvarchar(50) NULL,
    CurrSign nvarchar(10) NULL,
    InternalFromPeriod int NULL
)
GO
CREATE TABLE tdCurrencyRates (
    CurrUnit nvarchar(10) NOT NULL,
    ValidFrom datetime NOT NULL,
    CurrRate decimal(18,6) NOT NULL
)
GO

-- Ledger accounts and their defaults (AccountTemplates, booking engine).
CREATE TABLE tdImpersonalAccounts (
    AccountID int NOT NULL PRIMARY KEY,
    AccountNumber nvarchar(20) NULL,
    AccountDesc nvarchar(100) NULL,
    DatevAccount nvarchar(20) NULL,
    DatevAutomatic int NULL,
    AccountType int NULL,
    TaxCode int NULL,
    VATDeclarationPos nvarchar(20) NULL
)
GO
CREATE TABLE tdBookingAccounts (
    AccountName nvarchar(50) NOT NULL,
    DivisionNr int NOT NULL,
    ImpersonalAccountID int NULL
)
GO
CREATE TABLE tdBookingDefaultAccounts (
    AccID int NOT NULL PRIMARY KEY,
    DivisionNr int NOT NULL,
    TaxKey int NOT NULL,
    PurchaseRevenueAccount int NULL,
    PurchaseCashDiscountAccount int NULL,
    PurchaseVATAccount int NULL,
    SalesRevenueAccount int NULL,
    SalesCashDiscountAccount int NULL,
    SalesVATAccount int NULL
)
GO
CREATE TABLE tdTaxAccounts (
    TaxKey int NOT NULL,
    SalesTax int NOT NULL,
    ImpersonalAccount int NULL,
    ClearingAccount int NULL,
    TaxAccount int NULL,
    CashDiscountAccount int NULL,
    AccountTemplate nvarchar(50) NULL
)
GO

-- Balance-sheet and P&L definitions (dorrador.BusinessTasks.Accounting.Balance).
CREATE TABLE tdBalances (
    BalanceID int NOT NULL PRIMARY KEY,
    BalanceDesc nvarchar(100) NULL,
    BalanceType nvarchar(50) NULL
)
GO
CREATE TABLE tdBalancePositions (
    BalancePosID int NOT NULL PRIMARY KEY,
    BalanceID int NOT NULL,
    PosNr nvarchar(20) NULL,
    PosDesc nvarchar(100) NULL,
    Accounts nvarchar(100) NULL
)
GO

-- Booking sessions, positions and journal (dorrador.BusinessTasks.Accounting.Main).
CREATE TABLE tdBookingSessions (
    SessionID int NOT NULL PRIMARY KEY,
    SessionCaption nvarchar(100) NULL,
    SessionMode int NULL,
    SessionType int NULL,
    DivisionNr int NULL,
    BookingJournalID int NULL,
    BookingPeriod int NULL,
    BookingDate datetime NULL,
    ReferenceID int NULL,
    ProcessType int NULL,
    UserName nvarchar(50) NULL,
    CreationDate datetime NULL
)
GO
CREATE TABLE tdBookingSessionPos (
    PosID int NOT NULL PRIMARY KEY,
    SessionID int NOT NULL,
    DivisionNr int NULL,
    DocumentNumber nvarchar(50) NULL,
    DocumentNumber2 nvarchar(50) NULL,
    DocumentDate datetime NULL,
    BookingDate datetime NULL,
    BookingPeriod int NULL,
    UserName nvarchar(50) NULL,
    TemplateID int NULL,
    DebitAccountType int NULL,
    DebitAccount int NULL,
    CreditAccountType int NULL,
    CreditAccount int NULL,
    CurrUnit nvarchar(10) NULL,
    CurrRate decimal(18,6) NULL,
    BookingAmount decimal(18,2) NULL,
    TaxAmount decimal(18,2) NULL,
    TaxKey int NULL,
    TaxType int NULL,
    TaxDirection int NULL,
    BookingText nvarchar(100) NULL,
    BookingMemo nvarchar(max) NULL,
    OpenItemType int NULL,
    BookingSplitNet int NULL,
    BalanceCarry int NULL,
    SessionPosSource int NULL
)
GO
CREATE TABLE tdBookingSessionPosCostAcc (
    PosID int NOT NULL PRIMARY KEY,
    SessionPosID int NOT NULL,
    CostCenter int NULL,
    CostObjective int NULL,
    DebitAmount decimal(18,2) NULL,
    CreditAmount decimal(18,2) NULL
)
GO
CREATE TABLE tdBookingSessionPosSplit (
    SplitPosID int NOT NULL PRIMARY KEY,
    SessionPosID int NOT NULL,
    AccountType int NULL,
    Account int NULL,
    BookingAmount decimal(18,2) NULL,
    TaxKey int NULL,
    TaxAmount decimal(18,2) NULL,
    BookingText nvarchar(100) NULL
)
GO
CREATE TABLE tdBookingJournalPos (
    JournalPosID int NOT NULL PRIMARY KEY,
    SessionPosID int NOT NULL,
    SessionID int NULL,
    BookingJournalID int NULL,
    DivisionNr int NULL,
    AccountType int NULL,
    AccountID int NULL,
    ContraAccountType int NULL,
    ContraAccountID int NULL,
    BookingPeriod int NULL,
    BookingDate datetime NULL,
    DocumentNumber nvarchar(50) NULL,
    BookingText nvarchar(100) NULL,
    TaxKey int NULL,
    TaxAmount decimal(18,2) NULL,
    DebitAmount decimal(18,2) NULL,
    CreditAmount decimal(18,2) NULL,
    CurrUnit nvarchar(10) NULL,
    CurrRate decimal(18,6) NULL
)
GO
CREATE TABLE tdBookingTemplates (
    TemplateID int NOT NULL PRIMARY KEY,
    TemplateDesc nvarchar(100) NULL,
    DebitAccountType int NULL,
    DebitAccount int NULL,
    CreditAccountType int NULL,
    CreditAccount int NULL,
    TaxKey int NULL,
    TaxType int NULL,
    TaxDirection int NULL,
    BookingText nvarchar(100) NULL
)
GO

-- Cash books (CashBookFMS, CashBookFunctions, CashBookPos, CashBookTransfer).
CREATE TABLE tdCashBooks (
    CashBookID int NOT NULL PRIMARY KEY,
    CashBookDesc nvarchar(100) NULL,
    DivisionNr int NULL,
    BookingPrefix nvarchar(10) NULL,
    AccountID int NULL,
    CurrUnit nvarchar(10) NULL,
    FMSBookingMode int NULL
)
GO
CREATE TABLE tdCashBookTemplates (
    TemplateID int NOT NULL PRIMARY KEY,
    TemplateDesc nvarchar(100) NULL,
    TaxKey int NULL,
    ContraAccountID int NULL,
    BookingDirection int NULL,
    BookingText nvarchar(100) NULL,
    CostCenter int NULL,
    CostObjective int NULL,
    BookingTemplateID int NULL
)
GO
CREATE TABLE tdCashBookPos (
    PosID int NOT NULL PRIMARY KEY,
    CashBookID int NOT NULL,
    BookingPeriod int NULL,
    PosNumber int NULL,
    UserName nvarchar(50) NULL,
    BookingDate datetime NULL,
    BookingAmount decimal(18,2) NULL,
    TaxAmount decimal(18,2) NULL,
    TaxKey int NULL,
    TemplateID int NULL,
    ContraAccountID int NULL,
    BookingDirection int NULL,
    BookingText nvarchar(100) NULL,
    BookingPosID int NULL,
    DocumentNumber nvarchar(50) NULL,
    DocumentDate datetime NULL,
    ErrorText nvarchar(max) NULL
)
GO
CREATE TABLE tdCashBookClose (
    CloseID int NOT NULL PRIMARY KEY,
    CashBookID int NOT NULL,
    Period int NOT NULL,
    CashBookBalance decimal(18,2) NULL,
    CloseDate datetime NULL,
    UserName nvarchar(50) NULL,
    IsClosed int NOT NULL,
    UserNameReOpen nvarchar(50) NULL,
    ReOpenDate datetime NULL
)
GO

-- VAT pre-declaration and its ELSTER log (ElsterTransfer).
CREATE TABLE tdVATDeclarationPos (
    PosNr int NOT NULL PRIMARY KEY,
    PosDesc nvarchar(100) NULL,
    Elster nvarchar(10) NULL,
    ElsterDecimals int NULL,
    IsTaxPos int NULL
)
GO
CREATE TABLE tdVATDeclarationList (
    ListID int NOT NULL PRIMARY KEY,
    ListYear int NULL,
    ListMonth int NULL,
    ListQuarter int NULL,
    ElsterLog nvarchar(max) NULL
)
GO
CREATE TABLE tdVATDeclarationListPos (
    ListID int NOT NULL,
    VATPosNr int NOT NULL,
    Amount decimal(18,2) NULL
)
GO
CREATE TABLE tdElsterLog (
    LogID int NOT NULL PRIMARY KEY,
    VATListID int NULL,
    UserName nvarchar(50) NULL,
    LogDate datetime NULL,
    ErrorCode nvarchar(20) NULL,
    ErrorCode2 nvarchar(20) NULL,
    Ticket nvarchar(50) NULL,
    LogText nvarchar(max) NULL,
    ErrorText nvarchar(max) NULL
)
GO

-- GDPdU export configuration and archive (GDPdUExport).
CREATE TABLE tdGDPdUExportTable (
    GDPdUExportTableID int NOT NULL PRIMARY KEY,
    GDPdUExportGroupID int NULL,
    Enabled int NULL,
    ExportName nvarchar(100) NULL,
    ExportDesc nvarchar(200) NULL,
    DBTableName nvarchar(100) NULL,
    DBTableIndexColumn nvarchar(100) NULL,
    ExportFileName nvarchar(100) NULL,
    PeriodColumn nvarchar(100) NULL,
    DivisionColumn nvarchar(100) NULL,
    SQLFilter nvarchar(max) NULL
)
GO
CREATE TABLE tdGDPdUExportColumn (
    GDPdUExportColumnID int NOT NULL PRIMARY KEY,
    GDPdUExportTableID int NOT NULL,
    Name nvarchar(100) NULL,
    NameExport nvarchar(100) NULL,
    Enabled int NULL
)
GO
CREATE TABLE tdGDPdUExportTableRelation (
    GDPdUExportColumnID_From int NOT NULL,
    GDPdUExportColumnID_To int NOT NULL
)
GO
CREATE TABLE tdGDPdUExport (
    GDPdUExportID int NOT NULL PRIMARY KEY,
    Name nvarchar(100) NULL,
    Version nvarchar(20) NULL,
    DivisionNr int NULL,
    PeriodFrom nvarchar(20) NULL,
    PeriodTo nvarchar(20) NULL,
    ExportFileName nvarchar(100) NULL,
    ExportFileSize int NULL,
    CreationUser nvarchar(50) NULL,
    ExportFile varbinary(max) NULL
)
GO

-- Recurring bookings (PeriodicBooking, PeriodicBookingPos).
CREATE TABLE tdPeriodicBookingPos (
    PosID int NOT NULL PRIMARY KEY,
    DivisionNr int NULL,
    InActive int NOT NULL DEFAULT 0,
    StartPeriod int NULL,
    EndPeriod int NULL,
    IntervalType int NULL,
    PeriodicBookingGroup nvarchar(50) NULL,
    PeriodicBookingDesc nvarchar(100) NULL,
    DocumentNumber nvarchar(50) NULL,
    TemplateID int NULL,
    DebitAccountType int NULL,
    DebitAccount int NULL,
    CreditAccountType int NULL,
    CreditAccount int NULL,
    BookingAmount decimal(18,2) NULL,
    BookingText nvarchar(100) NULL,
    BookingMemo nvarchar(max) NULL,
    TaxType int NULL,
    TaxDirection int NULL,
    TaxKey int NULL,
    TaxAmount decimal(18,2) NULL,
    OpenItemType int NULL,
    OpenItemNumber nvarchar(50) NULL,
    PaymentCondition int NULL,
    BookingSplitNet int NULL,
    BalanceCarry int NULL,
    CurrUnit nvarchar(10) NULL,
    UserName nvarchar(50) NULL
)
GO
CREATE TABLE tdPeriodicBookingPosSplit (
    SplitPosID int NOT NULL PRIMARY KEY,
    SessionPosID int NOT NULL,
    AccountType int NULL,
    Account int NULL,
    BookingAmount decimal(18,2) NULL,
    TaxKey int NULL,
    TaxAmount decimal(18,2) NULL,
    BookingText nvarchar(100) NULL
)
GO
CREATE TABLE tdPeriodicBookingPosCostAcc (
    PosID int NOT NULL PRIMARY KEY,
    SessionPosID int NOT NULL,
    CostCenter int NULL,
    CostObjective int NULL,
    DebitAmount decimal(18,2) NULL,
    CreditAmount decimal(18,2) NULL
)
GO
CREATE TABLE tdPeriodicBookingJournal (
    PosID int NOT NULL,
    SessionPosID int NOT NULL,
    Period int NOT NULL,
    PosIndex int NOT NULL
)
GO
