-- Part 009 (production orders) and the modules it calls (stock, reservations, resources,
-- purchase orders, bills of materials, number formats): tables and the seed rows its jobs need.

ALTER TABLE tdBaseNumberFormats ADD NumberFormat nvarchar(50);
ALTER TABLE tdBaseNumberFormats ADD LastNumber int DEFAULT 0;
-- Addresses (and their contacts, numbered <address number>.n) get running numbers.
UPDATE tdBaseNumberFormats SET NumberFormat = 'A#####', LastNumber = 0 WHERE EntityName = 'Addresses';
CREATE TABLE tdCalculationCostTypeDefaults (
    CostTypeID int DEFAULT 0,
    UseProductionPos int DEFAULT 0,
    ValuationID int DEFAULT 0
);
CREATE TABLE tdCalculationSchemePositions (
    SchemeID int DEFAULT 0,
    VersionID int DEFAULT 0,
    PosIndex int DEFAULT 0,
    PosDesc nvarchar(255),
    CostTypeID int DEFAULT 0,
    PPSStockIn nvarchar(10)
);
CREATE TABLE tdComponentPosExternalProductionTypes (
    ComponentPosTypeID int DEFAULT 0,
    ExternalProductionTypeID int DEFAULT 0,
    IsDefault int DEFAULT 0,
    IsExternalProduction int DEFAULT 0,
    IsInformation int DEFAULT 0
);
CREATE TABLE tdComponentTimeTypes (
    ComponentTimeTypeID int DEFAULT 0,
    IsFixedAll int DEFAULT 0,
    IsFixedPerProcess int DEFAULT 0,
    IsTimePerUnit int DEFAULT 0,
    TimeDesc nvarchar(255),
    AtBegin int DEFAULT 0,
    AtEnd int DEFAULT 0
);
CREATE TABLE tdCostTypes (
    CostTypeID int DEFAULT 0,
    IsCostPerUnit int DEFAULT 0,
    IsFixedAll int DEFAULT 0,
    IsFixedPerProcess int DEFAULT 0,
    CostTypeDesc nvarchar(255)
);
CREATE TABLE tdPPSGeneralProperties (
    PropertyName nvarchar(255),
    PropertyValue nvarchar(4000)
);
CREATE TABLE tdPPSJournalCosts (
    PPSJournalCostPosID int DEFAULT 0,
    PPSOrderPosCostID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    PPSJournalID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    CostTypeID int DEFAULT 0,
    CostValue decimal(19,6) DEFAULT 0,
    CostFactor decimal(19,6) DEFAULT 0,
    ResourceID int DEFAULT 0
);
CREATE TABLE tdPPSJournalOrderPosStates (
    PPSJournalID int DEFAULT 0,
    PPSJournalPosID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    State2 decimal(19,6) DEFAULT 0,
    State1 decimal(19,6) DEFAULT 0,
    State3 decimal(19,6) DEFAULT 0,
    State4 decimal(19,6) DEFAULT 0,
    State5 decimal(19,6) DEFAULT 0,
    StatePrint decimal(19,6) DEFAULT 0,
    ChangeUser nvarchar(50),
    ChangeDate datetime
);
CREATE TABLE tdPPSJournalOrderStates (
    ChangeDate datetime,
    ChangeUser nvarchar(50),
    PPSJournalID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    State1 decimal(19,6) DEFAULT 0,
    State2 decimal(19,6) DEFAULT 0,
    State3 decimal(19,6) DEFAULT 0,
    State4 decimal(19,6) DEFAULT 0,
    State5 decimal(19,6) DEFAULT 0,
    StatePrint decimal(19,6) DEFAULT 0
);
CREATE TABLE tdPPSJournalStockSerialNumbers (
    IdentGroup int DEFAULT 0,
    PPSJournalStockPosVariantID int DEFAULT 0
);
CREATE TABLE tdPPSJournalStockVariants (
    PPSJournalID int DEFAULT 0,
    PPSJournalStockPosID int DEFAULT 0,
    PPSJournalStockPosVariantID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    VariantID int DEFAULT 0
);
CREATE TABLE tdPPSJournalStocks (
    MainVariantID int DEFAULT 0,
    PPSJournalID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    Price decimal(19,6) DEFAULT 0,
    ProductID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    StockPosID int DEFAULT 0,
    PPSJournalStockPosID int DEFAULT 0,
    BaseQuantity decimal(19,6) DEFAULT 0,
    Unit nvarchar(20),
    WarehouseID int DEFAULT 0,
    VariantInfo nvarchar(4000),
    ReservationPosID int DEFAULT 0
);
CREATE TABLE tdPPSJournalTimes (
    CostTypeID int DEFAULT 0,
    PPSJournalTimePosID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    PPSOrderPosTimeID int DEFAULT 0,
    PPSJournalID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    BaseTimeUnit nvarchar(20),
    BaseTimeValue decimal(19,6) DEFAULT 0,
    ResourceID int DEFAULT 0,
    TimeFactor decimal(19,6) DEFAULT 0,
    TimeTypeID int DEFAULT 0,
    TimeUnit nvarchar(20),
    TimeValue decimal(19,6) DEFAULT 0,
    WagePerTime decimal(19,6) DEFAULT 0,
    WageTimeUnit nvarchar(20)
);
CREATE TABLE tdPPSOrderCalculation (
    CostTypeID int DEFAULT 0,
    CostValue decimal(19,6) DEFAULT 0,
    PPSJournalID int DEFAULT 0,
    PPSOrderCalculationID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    RecordTypeID int DEFAULT 0,
    RecordTypeSubID int DEFAULT 0,
    ResourceID int DEFAULT 0
);
CREATE TABLE tdPPSOrderFollowUpAssignments (
    PPSOrderAddPosIdentGroup int DEFAULT 0,
    PPSOrderAddPosProductID int DEFAULT 0,
    PPSOrderAddPosVariantID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSOrderRemovePosID int DEFAULT 0,
    PPSOrderRemovePosIdentGroup int DEFAULT 0,
    PPSOrderRemovePosProductID int DEFAULT 0,
    PPSOrderRemovePosVariantID int DEFAULT 0,
    QuantityRemove decimal(19,6) DEFAULT 0
);
CREATE TABLE tdPPSOrderPosCosts (
    BaseTimeUnit nvarchar(255),
    BaseTimeValue decimal(19,6) DEFAULT 0,
    CostTypeID int DEFAULT 0,
    CostValue decimal(19,6) DEFAULT 0,
    PPSOrderPosCostID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    ResourceGroupID int DEFAULT 0,
    ResourceID int DEFAULT 0,
    TimeUnit nvarchar(255),
    TimeValue decimal(19,6) DEFAULT 0,
    WorkProcessResourceCostID int DEFAULT 0
);
CREATE TABLE tdPPSOrderPosStates (
    PPSOrderPosID int DEFAULT 0,
    State1 decimal(19,6) DEFAULT 0,
    State2 decimal(19,6) DEFAULT 0,
    State3 decimal(19,6) DEFAULT 0,
    State4 decimal(19,6) DEFAULT 0,
    State5 decimal(19,6) DEFAULT 0,
    StatePrint decimal(19,6) DEFAULT 0
);
CREATE TABLE tdPPSOrderPosTimes (
    BaseTimeUnit nvarchar(255),
    BaseTimeValue decimal(19,6) DEFAULT 0,
    CostTypeID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    PPSOrderPosTimeID int DEFAULT 0,
    ResourceGroupID int DEFAULT 0,
    ResourceID int DEFAULT 0,
    TimeTypeID int DEFAULT 0,
    TimeUnit nvarchar(255),
    TimeValue decimal(19,6) DEFAULT 0,
    WagePerTime decimal(19,6) DEFAULT 0,
    WageTimeUnit nvarchar(255),
    WorkProcessResourceTimeID int DEFAULT 0
);
CREATE TABLE tdPPSOrderPositions (
    AskExternal int DEFAULT 0,
    BaseComponentQuantity decimal(19,6) DEFAULT 0,
    BaseDecimals int DEFAULT 0,
    BaseQuantity decimal(19,6) DEFAULT 0,
    BaseUnit nvarchar(255),
    ComponentPosID int DEFAULT 0,
    ComponentPosTypeID int DEFAULT 0,
    ComponentQuantity decimal(19,6) DEFAULT 0,
    CreationDate datetime,
    CreationUser nvarchar(50),
    DeliveryDate datetime,
    DescriptionText nvarchar(255),
    EndDate datetime,
    ExternalProductID int DEFAULT 0,
    ExternalProduction int DEFAULT 0,
    ExternalSupplierID int DEFAULT 0,
    IsPrintable int DEFAULT 0,
    KeepTogether int DEFAULT 0,
    NoScheduling int DEFAULT 0,
    OrderPosIndex int DEFAULT 0,
    OrderPosPrefix nvarchar(255),
    ParentPosID int DEFAULT 0,
    PosDecimals int DEFAULT 0,
    PosIndex int DEFAULT 0,
    PosNumber nvarchar(255),
    PosQuantity decimal(19,6) DEFAULT 0,
    PosUnit nvarchar(255),
    PPSOrderID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    PPSSubOrderID int DEFAULT 0,
    ProcurementTime int DEFAULT 0,
    ReduceQuantityType int DEFAULT 0,
    ReferenceIsFixed int DEFAULT 0,
    ReferenceKeyID int DEFAULT 0,
    ReferenceKeyVariantID int DEFAULT 0,
    ReferenceKeyVersionID int DEFAULT 0,
    SchedulingQuantity decimal(19,6) DEFAULT 0,
    StartDate datetime,
    UnitConversion decimal(19,6) DEFAULT 0,
    WarehouseOut int DEFAULT 0,
    WorkCenterID int DEFAULT 0
);
CREATE TABLE tdPPSOrderStates (
    PPSOrderID int DEFAULT 0,
    State1 decimal(19,6) DEFAULT 0,
    State2 decimal(19,6) DEFAULT 0,
    State3 decimal(19,6) DEFAULT 0,
    State4 decimal(19,6) DEFAULT 0,
    State5 decimal(19,6) DEFAULT 0,
    StatePrint decimal(19,6) DEFAULT 0
);
CREATE TABLE tdPPSOrderWorkplanPositions (
    Duration decimal(19,6) DEFAULT 0,
    Enddate datetime,
    IsReduced int DEFAULT 0,
    PlanningID int DEFAULT 0,
    PlanningPosID int DEFAULT 0,
    PPSJournalPosID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    PPSOrderPosTimeID int DEFAULT 0,
    PPSOrderWorkplanID int DEFAULT 0,
    PPSOrderWorkplanPosID int DEFAULT 0,
    ResourceID int DEFAULT 0,
    Startdate datetime,
    TimeTypeID int DEFAULT 0
);
CREATE TABLE tdPPSOrderWorkplans (
    StartDate datetime,
    EndDate datetime,
    CreateUser nvarchar(255),
    CreationDate datetime,
    PlanningID int DEFAULT 0,
    PPSJournalID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSOrderWorkplanID int DEFAULT 0,
    PPSOrderWorkplanPosID int DEFAULT 0
);
CREATE TABLE tdPPSOrders (
    BaseDecimals int DEFAULT 0,
    BaseQuantity decimal(19,6) DEFAULT 0,
    ComponentID int DEFAULT 0,
    ComponentPosID int DEFAULT 0,
    CreationDate datetime,
    CreationUser nvarchar(50),
    CurrentOrderSubLevel int DEFAULT 0,
    DeliveryDate datetime,
    DescriptionText nvarchar(255),
    DivisionNr int DEFAULT 0,
    EndDate datetime,
    IsChangedSubOrder int DEFAULT 0,
    IsClosed int DEFAULT 0,
    KeepTogetherChangedComponents int DEFAULT 0,
    KeepTogetherStandardComponents int DEFAULT 0,
    LockMode int DEFAULT 0,
    MainPPSOrderID int DEFAULT 0,
    NextEnddate datetime,
    NextStartdate datetime,
    OrderDecimals int DEFAULT 0,
    OrderPosPrefix nvarchar(255),
    OrderQuantity decimal(19,6) DEFAULT 0,
    OrderSubLevel int DEFAULT 0,
    OrderUnit nvarchar(255),
    ParentPPSOrderID int DEFAULT 0,
    PlanningType int DEFAULT 0,
    PosParams nvarchar(4000),
    PPSOrderID int DEFAULT 0,
    PPSOrderNumber nvarchar(255),
    PriorityID int DEFAULT 0,
    ProductID int DEFAULT 0,
    ProjectID int DEFAULT 0,
    ReduceQuantityTypeChangedComponents int DEFAULT 0,
    ReduceQuantityTypeStandardComponents int DEFAULT 0,
    ReservationID int DEFAULT 0,
    SalesOrderPosID int DEFAULT 0,
    ScrapPercentage decimal(19,6) DEFAULT 0,
    ScrapProductID int DEFAULT 0,
    ScrapQuantity decimal(19,6) DEFAULT 0,
    ScrapUnit nvarchar(255),
    ScrapVariantID int DEFAULT 0,
    ScrapWarehouseID int DEFAULT 0,
    Startdate datetime,
    StockSessionID int DEFAULT 0,
    UnitConversion decimal(19,6) DEFAULT 0,
    VariantID int DEFAULT 0,
    VersionID int DEFAULT 0,
    WarehouseIn int DEFAULT 0
);
CREATE TABLE tdPPSPreConfirmTimes (
    ConfirmedMode int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    PPSOrderPosTimeID int DEFAULT 0,
    ResourceID int DEFAULT 0,
    TimeTypeID int DEFAULT 0,
    PPSOrderPosTimePreConfirmID int DEFAULT 0,
    PreConfirmUser nvarchar(50),
    PreConfirmDate datetime,
    BaseTimeValue decimal(19,6) DEFAULT 0,
    BaseTimeUnit nvarchar(20),
    TimeValue decimal(19,6) DEFAULT 0,
    TimeUnit nvarchar(20),
    TempPPSPreConfirmTimeID int DEFAULT 0,
    UserInitials nvarchar(50)
);
CREATE TABLE tdPPSPrintJobPositions (
    BaseQuantity decimal(19,6) DEFAULT 0,
    BaseTimeUnit nvarchar(255),
    BaseTimeValue decimal(19,6) DEFAULT 0,
    MainVariantID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    PPSOrderPosTimeID int DEFAULT 0,
    PPSPrintJobID int DEFAULT 0,
    PPSPrintJobPosID int DEFAULT 0,
    ProductID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    ResourceID int DEFAULT 0,
    TimeFactor decimal(19,6) DEFAULT 0,
    TimeTypeID int DEFAULT 0,
    TimeUnit nvarchar(255),
    TimeValue decimal(19,6) DEFAULT 0,
    Unit nvarchar(255)
);
CREATE TABLE tdPPSPrintJobs (
    MainPPSOrderID int DEFAULT 0,
    PPSPrintJobID int DEFAULT 0,
    PrintDate datetime,
    PrintUser nvarchar(255),
    Quantity decimal(19,6) DEFAULT 0
);
CREATE TABLE tdPPSPrintVariantReports (
    CustomReportID int DEFAULT 0,
    DefaultBatchID int DEFAULT 0,
    PrintVariantID int DEFAULT 0,
    PrintVariantReportID int DEFAULT 0
);
CREATE TABLE tdPPSPrintVariants (
    CreateData int DEFAULT 0,
    CreateTypeCheck int DEFAULT 0,
    PrintVariantID int DEFAULT 0
);
CREATE TABLE tdPPSProposalOrders (
    BaseQuantity decimal(19,6) DEFAULT 0,
    OrderID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSProposalID int DEFAULT 0,
    PPSProposalOrderID int DEFAULT 0,
    ProductID int DEFAULT 0,
    QuantityPurchaseOrder decimal(19,6) DEFAULT 0,
    SupplierID int DEFAULT 0
);
CREATE TABLE tdPPSProposalReferences (
    OrderPosID int DEFAULT 0,
    PlanningType int DEFAULT 0,
    PPSProposalID int DEFAULT 0,
    PPSProposalReferenceID int DEFAULT 0
);
CREATE TABLE tdPPSProposals (
    BaseQuantity decimal(19,6) DEFAULT 0,
    CreationDate datetime,
    CreationUser nvarchar(50),
    DivisionNr int DEFAULT 0,
    IsClosed int DEFAULT 0,
    OrderID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSProposalID int DEFAULT 0,
    ProductID int DEFAULT 0,
    ProjectID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    QuantityPPSOrder decimal(19,6) DEFAULT 0,
    QuantityPurchaseOrder decimal(19,6) DEFAULT 0,
    SalesOrderPosID int DEFAULT 0,
    SupplierID int DEFAULT 0,
    Unit nvarchar(255),
    variantid int DEFAULT 0
);
CREATE TABLE tdPPSStateActions (
    ChangePlanningNotConfirmedOrder int DEFAULT 0,
    ChangePlanningNotConfirmedPos int DEFAULT 0,
    ChangeProductPlanningOrder int DEFAULT 0,
    ChangeProductPlanningPos int DEFAULT 0,
    ChangeStockOrder int DEFAULT 0,
    ChangeStockPos int DEFAULT 0,
    CreateExternal int DEFAULT 0,
    StateID int DEFAULT 0
);
CREATE TABLE tdPPSStateTypes (
    IsStartState int DEFAULT 0,
    PPSStateTypeID int DEFAULT 0,
    SetState1 int DEFAULT 0,
    SetState2 int DEFAULT 0,
    SetState3 int DEFAULT 0,
    SetState4 int DEFAULT 0,
    SetState5 int DEFAULT 0,
    StateTypeDesc nvarchar(255)
);
ALTER TABLE tdProductPlanning ADD DivisionNr int DEFAULT 0;
ALTER TABLE tdProductPlanning ADD IsConfirmed int DEFAULT 0;
ALTER TABLE tdProductPlanning ADD MainPosID int DEFAULT 0;
ALTER TABLE tdProductPlanning ADD OrderPosID int DEFAULT 0;
ALTER TABLE tdProductPlanning ADD PlanningID int DEFAULT 0;
ALTER TABLE tdProductPlanning ADD StateID int DEFAULT 0;
CREATE TABLE tdProductionPriorities (
    IsChiefOrder int DEFAULT 0,
    PriorityID int DEFAULT 0
);
CREATE TABLE tdPurchaseOrderPosVar (
    OrderPosVarID int DEFAULT 0,
    OrderPosID int DEFAULT 0,
    VariantID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    BaseQuantity decimal(19,6) DEFAULT 0
);
CREATE TABLE tdPurchaseOrderTypes (
    OrderType int DEFAULT 0,
    OrderTypeDesc nvarchar(255),
    PrintForms nvarchar(255)
);
CREATE TABLE tdPurchasePrices (
    SupplierID int DEFAULT 0,
    ProductID int DEFAULT 0,
    MinQuantity decimal(19,6) DEFAULT 0,
    Price decimal(19,6) DEFAULT 0,
    Discount decimal(19,6) DEFAULT 0,
    CurrUnit nvarchar(10)
);
CREATE TABLE tdResourceAbsences (
    Allocated int DEFAULT 0,
    AllocFrom datetime,
    Allocto datetime,
    FromTime datetime,
    ResourceID int DEFAULT 0,
    ToTime datetime
);
CREATE TABLE tdStockReservationAssignStocks (
    ReservationAssignStockID int DEFAULT 0,
    ReservationPosAssignID int DEFAULT 0,
    BaseQuantity decimal(19,6) DEFAULT 0
);
CREATE TABLE tdStockReservationPosAssignments (
    ReservationPosAssignID int DEFAULT 0,
    ReservationPosID int DEFAULT 0,
    WarehouseID int DEFAULT 0,
    VariantID int DEFAULT 0,
    VariantInfo nvarchar(4000),
    BaseQuantity decimal(19,6) DEFAULT 0
);
CREATE TABLE tdStockReservationPositions (
    ReservationPosID int DEFAULT 0,
    ReservationID int DEFAULT 0,
    ProductID int DEFAULT 0,
    VariantInfo nvarchar(4000),
    Quantity decimal(19,6) DEFAULT 0,
    Unit nvarchar(20),
    ReservationUntil datetime,
    DeliveryDate datetime,
    RelReferenceID int DEFAULT 0,
    RelReferenceEntityID int DEFAULT 0,
    IsComplete int DEFAULT 0,
    MainVariantID int DEFAULT 0,
    WarehouseID int DEFAULT 0,
    Assigned decimal(19,6) DEFAULT 0,
    Delivered decimal(19,6) DEFAULT 0
);
CREATE TABLE tdStockReservations (
    ReservationID int DEFAULT 0,
    ShowReferenceID int DEFAULT 0,
    ShowReferenceEntityID int DEFAULT 0,
    DivisionNr int DEFAULT 0,
    Matchcode nvarchar(255),
    AddressID int DEFAULT 0,
    CreationUser nvarchar(50),
    CreationDate datetime,
    IsComplete int DEFAULT 0
);
CREATE TABLE tdTimeModelEntries (
    Available int DEFAULT 0,
    FromTime datetime,
    IsDate datetime,
    IsDay int DEFAULT 0,
    ReasonID int DEFAULT 0,
    TimeModelEntryDesc int DEFAULT 0,
    TimeModelEntryID int DEFAULT 0,
    TimeModelID int DEFAULT 0,
    ToTime datetime
);
CREATE TABLE tdTimeModels (
    TimeModelDesc int DEFAULT 0,
    TimeModelID int DEFAULT 0
);
CREATE TABLE tdTimeUnits (
    IsDivide int DEFAULT 0,
    UnitFactor decimal(19,6) DEFAULT 0,
    UnitName nvarchar(255)
);
CREATE TABLE tdUnits (
    UnitDesc nvarchar(255),
    UnitName nvarchar(255)
);
CREATE TABLE tdWorkProcessCosts (
    WorkProcessID int DEFAULT 0
);
CREATE TABLE tdWorkProcessResourceCosts (
    WorkProcessID int DEFAULT 0
);
CREATE TABLE tdWorkProcessResourceTimes (
    WorkProcessID int DEFAULT 0
);
CREATE TABLE tdWorkProcessTimes (
    WorkProcessID int DEFAULT 0,
    WorkProcessTimeID int DEFAULT 0,
    TimeTypeID int DEFAULT 0,
    TimeValue decimal(19,6) DEFAULT 0,
    TimeUnit nvarchar(20),
    ResourceID int DEFAULT 0,
    ResourceGroupID int DEFAULT 0,
    WagePerTime decimal(19,6) DEFAULT 0,
    WageTimeUnit nvarchar(20),
    CostTypeID int DEFAULT 0
);
CREATE TABLE tdWorkProcesses (
    Name1 nvarchar(255),
    WorkCenterID int DEFAULT 0,
    WorkProcessID int DEFAULT 0
);
CREATE TABLE tdWorkcenters (
    ResourceID int DEFAULT 0,
    WorkCenterID int DEFAULT 0
);
CREATE TABLE tdWorkprocessExternalProduction (
    AskExternal int DEFAULT 0,
    ProductID int DEFAULT 0,
    SupplierID int DEFAULT 0,
    WorkProcessID int DEFAULT 0
);
CREATE TABLE tsTempPPSConfirmCosts (
    CostFactor decimal(19,6) DEFAULT 0,
    CostTypeID int DEFAULT 0,
    CostValue decimal(19,6) DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSOrderPosCostID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    ResourceID int DEFAULT 0,
    TempPPSConfirmCostID int DEFAULT 0,
    UserInitials nvarchar(50)
);
CREATE TABLE tsTempPPSConfirmStock (
    MainVariantID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    ProductID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    QuantityRemoved decimal(19,6) DEFAULT 0,
    ReservationPosID int DEFAULT 0,
    ShowPPSOrderID int DEFAULT 0,
    TempPPSConfirmStockID int DEFAULT 0,
    Unit nvarchar(255),
    UserInitials nvarchar(50),
    VariantInfo nvarchar(4000),
    WarehouseID int DEFAULT 0
);
CREATE TABLE tsTempPPSConfirmTimes (
    BaseTimeUnit nvarchar(255),
    BaseTimeValue decimal(19,6) DEFAULT 0,
    CostTypeID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    PPSOrderPosTimeID int DEFAULT 0,
    ResourceID int DEFAULT 0,
    TempPPSConfirmTimeID int DEFAULT 0,
    TimeFactor decimal(19,6) DEFAULT 0,
    TimeTypeID int DEFAULT 0,
    TimeUnit nvarchar(255),
    TimeValue decimal(19,6) DEFAULT 0,
    UserInitials nvarchar(50),
    WagePerTime decimal(19,6) DEFAULT 0,
    WageTimeUnit nvarchar(255)
);
CREATE TABLE tsTempPPSFinalStock (
    MainVariantID int DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    Price decimal(19,6) DEFAULT 0,
    ProductID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    TempPPSFinalStockID int DEFAULT 0,
    Unit nvarchar(255),
    UserInitials nvarchar(50),
    VariantInfo nvarchar(4000),
    WarehouseID int DEFAULT 0
);
CREATE TABLE tsTempPPSOrderEdit (
    OpenState decimal(19,6) DEFAULT 0,
    OpenState2 decimal(19,6) DEFAULT 0,
    OpenState3 decimal(19,6) DEFAULT 0,
    OpenState5 decimal(19,6) DEFAULT 0,
    OpenStatePrint decimal(19,6) DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    UserInitials nvarchar(50)
);
CREATE TABLE tsTempPPSPreConfirmTimes (
    BaseTimeUnit nvarchar(255),
    BaseTimeValue decimal(19,6) DEFAULT 0,
    PPSOrderID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    PPSOrderPosTimeID int DEFAULT 0,
    ResourceID int DEFAULT 0,
    TempPPSPreConfirmTimeID int DEFAULT 0,
    TimeTypeID int DEFAULT 0,
    TimeUnit nvarchar(255),
    TimeValue decimal(19,6) DEFAULT 0,
    UserInitials nvarchar(50)
);
CREATE TABLE tsTempPPSProposalEdit (
    PPSProposalID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    UserInitials nvarchar(50)
);
CREATE TABLE tsTempPPSReleaseCheckOrderProducts (
    PPSOrderID int DEFAULT 0,
    ProductID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    UserInitials nvarchar(50),
    VariantID int DEFAULT 0
);
CREATE TABLE tsTempPPSReleaseCheckOrders (
    PPSOrderID int DEFAULT 0,
    QuantitySelected decimal(19,6) DEFAULT 0,
    QuantitySelectedMin decimal(19,6) DEFAULT 0,
    UserInitials nvarchar(50)
);
CREATE TABLE tsTempPPSReleaseCheckResult (
    ProductID int DEFAULT 0,
    Quantity decimal(19,6) DEFAULT 0,
    QuantityChecked decimal(19,6) DEFAULT 0,
    UserInitials nvarchar(50),
    VariantID int DEFAULT 0
);
CREATE TABLE tsTempPPSScheduling (
    BaseOrderQuantity decimal(19,6) DEFAULT 0,
    BaseParentQuantity decimal(19,6) DEFAULT 0,
    BasePosQuantity decimal(19,6) DEFAULT 0,
    Duration decimal(19,6) DEFAULT 0,
    EndDate datetime,
    PPSOrderID int DEFAULT 0,
    PPSOrderPosID int DEFAULT 0,
    PPSOrderPosTimeID int DEFAULT 0,
    ProductID int DEFAULT 0,
    ResourceGroupID int DEFAULT 0,
    ResourceID int DEFAULT 0,
    ShowPPSOrderID int DEFAULT 0,
    StartDate datetime,
    TempPlanningID int DEFAULT 0,
    TempPlanningPosID int DEFAULT 0,
    TempPPSSchedulingID int DEFAULT 0,
    TimeTypeID int DEFAULT 0,
    UserInitials nvarchar(50),
    WorkProcessID int DEFAULT 0,
    IsCalculated int DEFAULT 0
);




-- Products and stock (with the columns of the stock reports).
CREATE TABLE tdProductVariants (VariantID int, ProductID int, VariantDesc nvarchar(100), isExpired int, MainVariantID int);
CREATE TABLE tdStockWarehouses (StockWarehouseID int, StockMainID int, WarehouseID int, VariantID int, WarehouseQuantity decimal(19,4), WarehouseUnit nvarchar(20));
CREATE TABLE tdStockSessions (SessionID int, SessionDesc nvarchar(100), MovementDate datetime, Username nvarchar(50), DivisionNr int, EditDate datetime, MovementType int, Processmode int, ReadOnly int);
CREATE TABLE tdStockSessionPos (PosID int, SessionID int, MovementType int, ProductID int, SourceWarehouseID int, TargetWarehouseID int, PosState int, MovementDate datetime, Quantity decimal(19,4), Unit nvarchar(20), Price decimal(19,4), WarehouseDevice int, ReferenceInfo nvarchar(50), ReferenceEntity nvarchar(50), DivisionNr int, BaseQuantity decimal(19,6), EditDate datetime, ReservationPosID int, ProductInfo nvarchar(4000), Processmode int);
CREATE TABLE tdStockJournalMain (JournalMainID int, PosID int, ProductID int, Price decimal(19,4), Unit nvarchar(20), MovementDate datetime);
CREATE TABLE tdStockJournalWarehouse (JournalWarehouseID int, JournalMainID int, WarehouseID int, VariantID int, QuantityAdded decimal(19,4), QuantityRemoved decimal(19,4), Unit nvarchar(20));
ALTER TABLE tdProducts ADD Matchcode nvarchar(100);
ALTER TABLE tdProducts ADD ProductGroup nvarchar(50);
ALTER TABLE tdProducts ADD ProcurementTime int;
ALTER TABLE tdProducts ADD TaxGroup int;
ALTER TABLE tdSuppliers ADD taxation int;
ALTER TABLE tdSuppliers ADD taxeucountry nvarchar(255);
ALTER TABLE tdSuppliers ADD CurrUnit nvarchar(10);
ALTER TABLE tdProductDimensions ADD Mandetory int;
ALTER TABLE tdDimensions ADD DimensionName nvarchar(50);
ALTER TABLE tdDimensionTypes ADD IsCharge int;
ALTER TABLE tdStockMain ADD Quantity decimal(19,4);
ALTER TABLE tdProductStockInfo ADD ManufacturingWarehouseIn int;
ALTER TABLE tdProductStockInfo ADD ManufacturingWarehouseOut int;
-- Columns of tables other parts create that production orders use.
ALTER TABLE tdComponentPos ADD BaseUnit nvarchar(255);
ALTER TABLE tdComponentPos ADD ComponentPosDecimals int;
ALTER TABLE tdComponentPos ADD ComponentPosUnit nvarchar(255);
ALTER TABLE tdComponentPos ADD ParentID int;
ALTER TABLE tdComponentPos ADD PosIndex int;
ALTER TABLE tdComponentPos ADD Quantity decimal(19,6);
ALTER TABLE tdComponentPos ADD ReferenceIsFixed int;
ALTER TABLE tdComponentPos ADD ReferenceKeyVariantID int;
ALTER TABLE tdComponentPos ADD ReferenceKeyVersionID int;
ALTER TABLE tdComponentPos ADD DescriptionText nvarchar(255);
ALTER TABLE tdComponentPos ADD IsPrintable int;
ALTER TABLE tdComponentPos ADD ExternalProduction int;
ALTER TABLE tdComponents ADD ScrapPercentage decimal(19,6);
ALTER TABLE tdComponents ADD Status int;
ALTER TABLE tdComponents ADD VariantID int;
ALTER TABLE tdComponents ADD VersionID int;
ALTER TABLE tdComponents ADD DescriptionText nvarchar(255);
ALTER TABLE tdComponents ADD ScrapProductID int;
ALTER TABLE tdProductCostTypes ADD CostValue decimal(19,6);
ALTER TABLE tdPurchaseOrderPos ADD OrderID int;
ALTER TABLE tdPurchaseOrderPos ADD PosType int;
ALTER TABLE tdPurchaseOrderPos ADD PosNumber nvarchar(20);
ALTER TABLE tdPurchaseOrderPos ADD Quantity decimal(19,6);
ALTER TABLE tdPurchaseOrderPos ADD Unit nvarchar(20);
ALTER TABLE tdPurchaseOrderPos ADD BaseQuantity decimal(19,6);
ALTER TABLE tdPurchaseOrderPos ADD BaseUnit nvarchar(20);
ALTER TABLE tdPurchaseOrderPos ADD UnitConversion decimal(19,6);
ALTER TABLE tdPurchaseOrderPos ADD Price decimal(19,6);
ALTER TABLE tdPurchaseOrderPos ADD PosText nvarchar(255);
ALTER TABLE tdPurchaseOrderPos ADD PPSOrderPosID int;
ALTER TABLE tdPurchaseOrderPos ADD PPSOrderID int;
ALTER TABLE tdPurchaseOrderPos ADD ExternalProduction int;
ALTER TABLE tdResources ADD TimeModelID int;

-- Columns of the sales order positions that production planning reads and writes.
ALTER TABLE tdSalesOrderTypes ADD IsOffer int;
ALTER TABLE tdSalesOrderPos ADD ProductType int;
ALTER TABLE tdSalesOrderPos ADD PPSOrderCreated int;
ALTER TABLE tdSalesOrderPos ADD PPSProposalCreated int;
ALTER TABLE tdSalesOrderPos ADD ProductionOrderID int;
ALTER TABLE tdSalesOrderPos ADD ReferencePosID int;
CREATE TABLE tsPrintBatches (
    BatchID int,
    BatchDesc nvarchar(255),
    BatchTypeID int,
    CreationUser nvarchar(50),
    CreationDate datetime
);
CREATE TABLE tsPrintBatch (
    BatchDataID int,
    BatchID int,
    BatchTypeID int,
    Parameter nvarchar(4000),
    PrinterPath nvarchar(255),
    DatePrinted datetime,
    CreationUser nvarchar(50),
    CreationDate datetime
);
-- PPS settings (tdPPSGeneralProperties): production orders in use; a saved sales order creates its
-- production order directly (-1); finished orders and proposals close by themselves.
INSERT INTO tdPPSGeneralProperties (PropertyName, PropertyValue) VALUES ('UsePPSOrders', '-1');
INSERT INTO tdPPSGeneralProperties (PropertyName, PropertyValue) VALUES ('PPSOrderSalesCreateDirect', '-1');
INSERT INTO tdPPSGeneralProperties (PropertyName, PropertyValue) VALUES ('WaitDaysScheduling', '2');
INSERT INTO tdPPSGeneralProperties (PropertyName, PropertyValue) VALUES ('PPSOrderAutoClose', '-1');
INSERT INTO tdPPSGeneralProperties (PropertyName, PropertyValue) VALUES ('PPSProposalAutoClose', '-1');
INSERT INTO tdPPSGeneralProperties (PropertyName, PropertyValue) VALUES ('ResetStockOnDelete', '-1');
INSERT INTO tdPPSGeneralProperties (PropertyName, PropertyValue) VALUES ('PPSDefaultBatchPrintVariantID', '1');
INSERT INTO tdPPSGeneralProperties (PropertyName, PropertyValue) VALUES ('ShowAOP', '0');
INSERT INTO tdPPSGeneralProperties (PropertyName, PropertyValue) VALUES ('HideOldPPS', '0');

-- Order state types: which of the states State1..State5 a booking sets. 1 is the start state;
-- 6 and 7 book State3 / State5 together with the confirmation flag State4.
INSERT INTO tdPPSStateTypes (PPSStateTypeID, StateTypeDesc, SetState1, SetState2, SetState3, SetState4, SetState5, IsStartState) VALUES (1, 'Angelegt', -1, 0, 0, 0, 0, -1);
INSERT INTO tdPPSStateTypes (PPSStateTypeID, StateTypeDesc, SetState1, SetState2, SetState3, SetState4, SetState5, IsStartState) VALUES (2, 'Eingeplant', 0, -1, 0, 0, 0, 0);
INSERT INTO tdPPSStateTypes (PPSStateTypeID, StateTypeDesc, SetState1, SetState2, SetState3, SetState4, SetState5, IsStartState) VALUES (3, 'In Produktion', 0, 0, -1, 0, 0, 0);
INSERT INTO tdPPSStateTypes (PPSStateTypeID, StateTypeDesc, SetState1, SetState2, SetState3, SetState4, SetState5, IsStartState) VALUES (4, 'Rückgemeldet', 0, 0, 0, -1, 0, 0);
INSERT INTO tdPPSStateTypes (PPSStateTypeID, StateTypeDesc, SetState1, SetState2, SetState3, SetState4, SetState5, IsStartState) VALUES (5, 'Fertig', 0, 0, 0, 0, -1, 0);
INSERT INTO tdPPSStateTypes (PPSStateTypeID, StateTypeDesc, SetState1, SetState2, SetState3, SetState4, SetState5, IsStartState) VALUES (6, 'In Produktion mit Rückmeldung', 0, 0, -1, -1, 0, 0);
INSERT INTO tdPPSStateTypes (PPSStateTypeID, StateTypeDesc, SetState1, SetState2, SetState3, SetState4, SetState5, IsStartState) VALUES (7, 'Fertig mit Lagerzugang', 0, 0, 0, -1, -1, 0);

-- Actions of the states: State1 plans the product and its components, State3 hands external
-- work to suppliers, State4 (confirmation) books the components out, State5 books the finished
-- product into stock.
INSERT INTO tdPPSStateActions (StateID, ChangePlanningNotConfirmedOrder, ChangePlanningNotConfirmedPos, ChangeProductPlanningOrder, ChangeProductPlanningPos, ChangeStockOrder, ChangeStockPos, CreateExternal) VALUES (1, 0, 0, 1, 1, 0, 0, 0);
INSERT INTO tdPPSStateActions (StateID, ChangePlanningNotConfirmedOrder, ChangePlanningNotConfirmedPos, ChangeProductPlanningOrder, ChangeProductPlanningPos, ChangeStockOrder, ChangeStockPos, CreateExternal) VALUES (2, 0, 0, 0, 0, 0, 0, 0);
INSERT INTO tdPPSStateActions (StateID, ChangePlanningNotConfirmedOrder, ChangePlanningNotConfirmedPos, ChangeProductPlanningOrder, ChangeProductPlanningPos, ChangeStockOrder, ChangeStockPos, CreateExternal) VALUES (3, 0, 0, 0, 0, 0, 0, -1);
INSERT INTO tdPPSStateActions (StateID, ChangePlanningNotConfirmedOrder, ChangePlanningNotConfirmedPos, ChangeProductPlanningOrder, ChangeProductPlanningPos, ChangeStockOrder, ChangeStockPos, CreateExternal) VALUES (4, 0, 0, 0, 0, 0, -1, 0);
INSERT INTO tdPPSStateActions (StateID, ChangePlanningNotConfirmedOrder, ChangePlanningNotConfirmedPos, ChangeProductPlanningOrder, ChangeProductPlanningPos, ChangeStockOrder, ChangeStockPos, CreateExternal) VALUES (5, 0, 0, -1, -1, -1, 0, 0);

-- Print variant 1 (the default batch print variant): all positions, full quantity.
INSERT INTO tdPPSPrintVariants (PrintVariantID, CreateTypeCheck, CreateData) VALUES (1, 2, 0);

-- Time units in seconds.
INSERT INTO tdTimeUnits (UnitName, UnitFactor, IsDivide) VALUES ('s', 1, 0);
INSERT INTO tdTimeUnits (UnitName, UnitFactor, IsDivide) VALUES ('min', 60, 0);
INSERT INTO tdTimeUnits (UnitName, UnitFactor, IsDivide) VALUES ('h', 3600, 0);
INSERT INTO tdTimeUnits (UnitName, UnitFactor, IsDivide) VALUES ('d', 86400, 0);

-- Number formats: # stands for the running number.
INSERT INTO tdBaseNumberFormats (EntityName, EntityDesc, NumberFormat, LastNumber) VALUES ('PPSOrders', 'Produktionsaufträge', 'PA#####', 0);
INSERT INTO tdBaseNumberFormats (EntityName, EntityDesc, NumberFormat, LastNumber) VALUES ('PurchaseOrders', 'Bestellungen', 'B#####', 0);

INSERT INTO tdPurchaseOrderTypes (OrderType, OrderTypeDesc) VALUES (1, 'Anfrage');
INSERT INTO tdPurchaseOrderTypes (OrderType, OrderTypeDesc) VALUES (2, 'Bestellung');

-- Kinds of production of a bill-of-materials position: 3 hands the work to a supplier.
INSERT INTO tdComponentPosExternalProductionTypes (ExternalProductionTypeID, ComponentPosTypeID, IsDefault, IsExternalProduction, IsInformation) VALUES (1, 3, -1, 0, 0);
INSERT INTO tdComponentPosExternalProductionTypes (ExternalProductionTypeID, ComponentPosTypeID, IsDefault, IsExternalProduction, IsInformation) VALUES (3, 3, 0, -1, 0);
