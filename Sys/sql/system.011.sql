-- Part 011 (open-items transfer): system database.

-- Its reports on the report page (ie50/system/reporting/report.aspx?Report=<ReportingName>).
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName)
VALUES ('TransferAccountingBatch', 'dorrador.BusinessTasks.OpenItems.TransferAccounting', 'BatchReport', 'dorrador.BusinessTasks.OpenItems.TransferAccounting.BatchReport')
GO
INSERT INTO tsReportingPage (ReportingName, BusinessComponent, BusinessTask, BusinessTaskFullName)
VALUES ('TransferAccountingOpen', 'dorrador.BusinessTasks.OpenItems.TransferAccounting', 'OpenReport', 'dorrador.BusinessTasks.OpenItems.TransferAccounting.OpenReport')
GO
