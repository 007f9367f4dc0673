-- Part 008 (base tools): the customer-database tables and columns its code reads and writes.
-- Attendance at login and logoff (TeamworkLogin, TeamworkLogoff)
CREATE TABLE tdEmployees (EmployeeID int, UserAccount nvarchar(20));
CREATE TABLE tdAttends (EmployeeID int, LoginState int, LoginLocation int, LogoffState int, LogoffLocation int, AttendState int, AttendLocation int);
-- Number formats (NumberFormatsEdit)
CREATE TABLE tdBaseNumberFormats (EntityName nvarchar(50), EntityDesc nvarchar(50));
-- Scheduled file moves (MoveFiles)
CREATE TABLE tdMoveFiles (MoveKey nvarchar(50), MoveSource nvarchar(255), MoveTarget nvarchar(255), MoveInterval int, MoveNextTime datetime);
-- Template import (TemplateImport, Sys.DataViews.DataViewTools, BusinessTasks.PrintServices.Form)
CREATE TABLE tdDataviewTemplates (DataviewTemplateID int, DataviewTemplateName nvarchar(100), VersionID int, DataviewID int);
CREATE TABLE tdFormTemplates (FormTemplateID int, FormTemplateName nvarchar(100), VersionID int, FormID int, UserName nvarchar(50), UserType int, ImportDate datetime, CustomReportID int);
CREATE TABLE tdUserDataViews (UserDataViewID int, DataViewName nvarchar(100), UserDataViewDesc nvarchar(255), Owner nvarchar(50), DataViewXml nvarchar(max));
CREATE TABLE tdUserDataViewFields (UserDataViewID int, FieldName nvarchar(100), FieldIndex int);
-- Users and user groups of the customer database (UserUpdate) and item approvals (Sys.Permissions)
CREATE TABLE tsDatabaseUsers (UserInitials nvarchar(20), UserName nvarchar(100), UserType int);
CREATE TABLE tsUserGroups (UserGroupInitials nvarchar(20), UserGroupDesc nvarchar(100));
-- Addresses, duplicate analysis and address merge (DoubleAddressAnalysis, DoubleCheck), customers (CustomerServicesT)
ALTER TABLE tdAddresses ADD AddressERPID nvarchar(50);
ALTER TABLE tdAddresses ADD AddressNumber nvarchar(50);
ALTER TABLE tdAddresses ADD POBox nvarchar(20);
ALTER TABLE tdAddresses ADD POPostalCode nvarchar(20);
ALTER TABLE tdAddresses ADD PhoneNr nvarchar(50);
ALTER TABLE tdAddresses ADD FaxNr nvarchar(50);
ALTER TABLE tdAddresses ADD Homepage nvarchar(100);
ALTER TABLE tdAddresses ADD AddressGroup nvarchar(50);
ALTER TABLE tdAddresses ADD CreationUser nvarchar(50);
ALTER TABLE tdAddresses ADD ChangeUser nvarchar(50);
CREATE TABLE tdDoubleAddressAnalysis (MainAddressID int, SubAddressID int);
CREATE TABLE tdDoubleAddressCombineJournal (JournalID int, UserName nvarchar(50), CombineDate datetime, TargetAddressID int, TargetAddressNumber nvarchar(50),
    TargetAddressMatchcode nvarchar(100), SubAddressID int, SubAddressNumber nvarchar(50), SubAddressMatchcode nvarchar(100));
CREATE TABLE tdContacts (ContactID int, AddressID int, ContactName nvarchar(100));
ALTER TABLE tdAttributeValues ADD attr_Color nvarchar(50);
ALTER TABLE tdCustomers ADD CustomerERPID nvarchar(50);
ALTER TABLE tdCustomers ADD CreationUser nvarchar(50);
ALTER TABLE tdCustomers ADD ChangeUser nvarchar(50);
CREATE TABLE tdCountries (CountryID nvarchar(10), CountryGroup nvarchar(50), DefaultCustomer int);
CREATE TABLE tdCountryGroups (CountryGroupName nvarchar(50), DefaultCustomer int);
-- Appointments and tasks (Appointment, AppointmentTools, Task, TaskTools)
CREATE TABLE tsTasks (TaskID int, TaskSeriesID int, ResourcePlanningID int, TaskCycle int, TaskDate datetime, TaskDueDate datetime, TaskTimeFrom nvarchar(20),
    TaskTimeTo nvarchar(20), ReminderDate datetime, Remind int, TaskDesc nvarchar(255), TaskText nvarchar(max), TaskLocation nvarchar(100), UserName nvarchar(50),
    CreatorName nvarchar(50), CreationDate datetime, CreationUser nvarchar(50), TaskType int, TaskCommand nvarchar(255), TaskDone int DEFAULT 0, PercentComplete int,
    TaskState int DEFAULT 0, Importance int);
CREATE TABLE tsTaskSeries (TaskSeriesID int, TaskID int, SeriesEndDate datetime, TaskCycleCount int, SeriesDayCount int, SeriesDayMode int, SeriesWeekCount int,
    Monday int, Tuesday int, Wednesday int, Thursday int, Friday int, Saturday int, Sunday int, SeriesMonthMode int, SeriesMonthCount int, SeriesMonthDayCount int,
    SeriesMonthDayID int, SeriesMonthWeekID int, SeriesYearMode int, SeriesYearDayCount int, SeriesYearMonthID int);
CREATE TABLE tsTaskUsers (TaskID int, UserInitials nvarchar(20), CommitState int, CommitDate datetime, Priority int);
CREATE TABLE tsTaskLog (TaskLogID int, TaskID int, LogDate datetime, UserName nvarchar(50), LogText nvarchar(255));
-- Entity record and search history (BaseTools)
CREATE TABLE tsEntityRecordHistory (EntityName nvarchar(50), UserName nvarchar(50), RecordHistory nvarchar(255), RecordSaveHistory nvarchar(255));
CREATE TABLE tsEntitySearchHistory (SearchID int, EntityName nvarchar(50), UserName nvarchar(50), SearchClause nvarchar(max));
-- Group trees (GroupTreesT)
CREATE TABLE tdProductGroups (ProductGroupName nvarchar(50), ProductGroupDesc nvarchar(100), ProductGroupTree nvarchar(255));
-- Bundle products (ProductCombination)
ALTER TABLE tdProducts ADD VariantPrices int;
ALTER TABLE tdProductTypes ADD IsCombination int;
CREATE TABLE tdProductPlanning (ProductID int, VariantID int, Quantity decimal(19,4), planningtype int, DeliveryDate datetime);
-- Customer, project and supplier terms of products (ProductCustomersT, ProductProjectsT, ProductSuppliersT)
ALTER TABLE tdProductCustomers ADD Name1 nvarchar(100);
ALTER TABLE tdProductCustomers ADD Name2 nvarchar(100);
ALTER TABLE tdProductCustomers ADD PriceDecimals int;
ALTER TABLE tdProductCustomers ADD PriceText nvarchar(255);
ALTER TABLE tdProductCustomers ADD PriceDate datetime;
ALTER TABLE tdProductCustomers ADD DescriptionText nvarchar(max);
CREATE TABLE tdProductProjects (ProjectID int, ProductID int, ReferenceNumber nvarchar(50), CurrUnit nvarchar(10), Name1 nvarchar(100), Name2 nvarchar(100), PriceDecimals int);
CREATE TABLE tdProductProjectPrices (PriceID int, ProjectID int, ProductID int, Quantity decimal(19,4), Price decimal(19,4), VariantID int NOT NULL DEFAULT 0);
CREATE TABLE tdProductProjectDiscounts (DiscountID int, ProjectID int, ProductID int, Quantity decimal(19,4), Discount decimal(19,4), VariantID int NOT NULL DEFAULT 0);
ALTER TABLE tdProductSuppliers ADD ProductPurchaseNumber nvarchar(50);
ALTER TABLE tdProductSuppliers ADD ProductPurchaseName1 nvarchar(100);
ALTER TABLE tdProductSuppliers ADD ProductPurchaseName2 nvarchar(100);
ALTER TABLE tdProductSuppliers ADD PurchaseUnit nvarchar(20);
ALTER TABLE tdProductSuppliers ADD PriceDate datetime;
ALTER TABLE tdProductSuppliers ADD PriceDecimals int;
ALTER TABLE tdProductSuppliers ADD ProcurementTime int;
ALTER TABLE tdProductSuppliers ADD MinQuantity decimal(19,4);
ALTER TABLE tdProductSuppliers ADD ExternalProduction int;
CREATE TABLE tdSupplierProjectProducts (SupplierProjectID int, ProductID int, ProductPurchaseNumber nvarchar(50), PurchaseUnit nvarchar(20), PriceDate datetime,
    CurrUnit nvarchar(10), Price decimal(19,4), Discount decimal(19,4), ProductPurchaseName1 nvarchar(100), ProductPurchaseName2 nvarchar(100), PriceUnit decimal(19,4),
    ProcurementTime int, MinQuantity decimal(19,4), ExternalProduction int, PriceDecimals int);
CREATE TABLE tdSupplierProjectProductPrices (PriceID int, SupplierProjectID int, ProductID int, Quantity decimal(19,4), Price decimal(19,4), VariantID int NOT NULL DEFAULT 0);
CREATE TABLE tdSupplierProjectProductDiscounts (DiscountID int, SupplierProjectID int, ProductID int, Quantity decimal(19,4), Discount decimal(19,4), VariantID int NOT NULL DEFAULT 0);
-- Product lists (ProductLists; the table name is spelled as the code spells it)
CREATE TABLE tdProductLists (ProductListID int, EntityID int, EntityRecordID int);
CREATE TABLE tdProductListPosistions (ProductListPosID int, ProductListID int, ProductID int, VariantID int);
-- Quantity formulas (QuantityFormulas)
CREATE TABLE tdQuantityFormulas (FormulaID int, FormulaText nvarchar(255));
-- Order text defaults and bank data with their change log (UpdateBaseDataT, ChangeLogMethods)
CREATE TABLE tdOrderTextDefaults (OrderType int, IsSales int, DivisionNr int, HeaderText nvarchar(50), FooterText nvarchar(50));
CREATE TABLE tdBankData (BankDataID int, CustomerID int, Bank nvarchar(100), BankNumber nvarchar(20), BankAccountNumber nvarchar(50), BankAccountOwner nvarchar(100),
    BankCountry nvarchar(10), BankIBAN nvarchar(50), BankBIC nvarchar(20), BankCollection int, DefaultBank int, DebitAdviceAllowed int);
CREATE TABLE tdBankDataS (BankDataID int, SupplierID int, Bank nvarchar(100), BankNumber nvarchar(20), BankAccountNumber nvarchar(50), BankAccountOwner nvarchar(100),
    BankCountry nvarchar(10), BankIBAN nvarchar(50), BankBIC nvarchar(20), BankCollection int, DefaultBank int);
CREATE TABLE tdChangeLog (ChangeLogID int, EntityName nvarchar(50), RecordID nvarchar(50), ChangeArea nvarchar(50), ChangeType nvarchar(1), FieldName nvarchar(100),
    OldValue nvarchar(4000), NewValue nvarchar(4000), ChangeDate datetime, ChangeUser nvarchar(50));

INSERT INTO tdBaseNumberFormats (EntityName, EntityDesc) VALUES ('Products', '');
INSERT INTO tdBaseNumberFormats (EntityName, EntityDesc) VALUES ('Addresses', '');
-- Resource planning of appointments (BusinessTasks.Resources.Planning)
CREATE TABLE tdResources (ResourceID int, ResourceTypeID int, ResourceDesc nvarchar(100), UserInitials nvarchar(20), ResourceGroupID int, InActive int);
CREATE TABLE tdResourceTypes (ResourceTypeID int, ResourceTypeDesc nvarchar(100), AutoAgree int);
CREATE TABLE tdResourcePlannings (PlanningID int, PlanningDesc nvarchar(255), PlanningTypeID int, EntityMasterID int, StartTime datetime, EndTime datetime, CreationUser nvarchar(50), CreationDate datetime);
CREATE TABLE tdResourcePlanningAllocation (PlanningAllocationID int, PlanningID int, ResourceID int, FromTime datetime, ToTime datetime, TimeDesc nvarchar(255),
    Seconds decimal(19,6), Percentage decimal(19,6), Allocated int, AllocationTypeID int, CalendarID int, IsFixed int, PlanningAllocationDesc nvarchar(255), State int);
CREATE TABLE tdResourceAllocation (AllocationID int, CalendarID int, AllocationPlanID int, PlanningAllocationID int, ResourceID int, AllocFrom datetime, AllocTo datetime,
    AllocDesc nvarchar(255), AllocationReminderDate datetime);
CREATE TABLE tdResourcePlanningLog (LogID int, PlanningID int, PlanningAllocationID int, LogDate datetime, UserName nvarchar(50), LogText nvarchar(255));
INSERT INTO tdResourceTypes (ResourceTypeID, ResourceTypeDesc, AutoAgree) VALUES (99, 'Mitarbeiter', 0);

-- Columns part 007 (registration) needs
ALTER TABLE tdEmployees ADD AddressID int;
ALTER TABLE tdEmployees ADD EmployeeNumber nvarchar(30);
ALTER TABLE tdEmployees ADD EmployeeGroup nvarchar(50);
ALTER TABLE tdEmployees ADD Sex int;
ALTER TABLE tdEmployees ADD CreationDate datetime;
ALTER TABLE tdEmployees ADD CreationUser nvarchar(50);
ALTER TABLE tdContacts ADD ContactNumber nvarchar(30);
ALTER TABLE tdContacts ADD Matchcode nvarchar(100);
ALTER TABLE tdContacts ADD FirstName nvarchar(50);
ALTER TABLE tdContacts ADD LastName nvarchar(50);
ALTER TABLE tdContacts ADD PhoneNr nvarchar(50);
ALTER TABLE tdContacts ADD MobilePhone nvarchar(50);
ALTER TABLE tdContacts ADD FaxNr nvarchar(50);
ALTER TABLE tdContacts ADD EMail nvarchar(100);
ALTER TABLE tdContacts ADD Homepage nvarchar(255);
ALTER TABLE tdContacts ADD Street nvarchar(100);
ALTER TABLE tdContacts ADD PostalCode nvarchar(20);
ALTER TABLE tdContacts ADD City nvarchar(50);
ALTER TABLE tdContacts ADD Country nvarchar(10);
ALTER TABLE tdContacts ADD AddrTitle nvarchar(50);
ALTER TABLE tdContacts ADD FormOfAddress nvarchar(100);
ALTER TABLE tdContacts ADD ContactTitle nvarchar(50);
ALTER TABLE tdContacts ADD ContactGroup nvarchar(50);
ALTER TABLE tdContacts ADD Position nvarchar(50);
ALTER TABLE tdContacts ADD Department nvarchar(50);
ALTER TABLE tdContacts ADD Profession nvarchar(50);
ALTER TABLE tdContacts ADD CreationDate datetime;
ALTER TABLE tdContacts ADD CreationUser nvarchar(50);
