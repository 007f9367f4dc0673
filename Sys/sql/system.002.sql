-- Tables and columns of parts 002/010/003 (stock reports, sales contracts) and their seed rows.
CREATE TABLE tsReportingPage (ReportingName nvarchar(100), BusinessComponent nvarchar(100), BusinessTask nvarchar(100), BusinessTaskFullName nvarchar(200));
CREATE TABLE tsUserEditions (UserName nvarchar(50), UserType int, Edition nvarchar(255));
CREATE TABLE tsEntityPermissions (EntityName nvarchar(50), UserName nvarchar(50), RecordID int);
-- The stock reports of the report page (ie50/system/reporting/report.aspx?Report=<ReportingName>).
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('CountingList', 'wfRptStockInventory', 'CountingList', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('CountingProtocol', 'wfRptStockInventory', 'CountingProtocol', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('DifferencyList', 'wfRptStockInventory', 'DifferencyList', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('ValuationList', 'wfRptStockInventory', 'ValuationList', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('MovementList', 'wfRptStockInfo', 'MovementList', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('StockSerialNumberIndexAll', 'wfRptStockInfo', 'StockSerialNumberIndexAll', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('StockSerialNumberTrace', 'wfRptStockInfo', 'StockSerialNumberTrace', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('SessionPosList', 'wfRptStockInfo', 'SessionPosList', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('StockChargeIndex', 'wfRptStockInfo', 'StockChargeIndex', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('StockChargeIndexAll', 'wfRptStockInfo', 'StockChargeIndexAll', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('StockSerialNumberIndex', 'wfRptStockInfo', 'StockSerialNumberIndex', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('StockSerialNumberTraceAll', 'wfRptStockInfo', 'StockSerialNumberTraceAll', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('StockWarehouseList', 'wfRptStockInfo', 'StockWarehouseList', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('WarehouseDevices', 'wfRptStockInfo', 'WarehouseDevices', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('WarehouseValuation', 'wfRptStockInfo', 'WarehouseValuation', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('StockProductList', 'wfRptStockInfo', 'StockProductList', '');
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName) VALUES ('StockChargeTrace', 'wfRptStockInfo', 'StockChargeTrace', '');
