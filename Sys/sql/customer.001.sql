-- Part 001 (print engine): print forms and their sections, custom reports, reminders, printers, documents.
-- Seed: three print forms in their plainest working form (form 1 orders, form 2 reminders, form 3 reports),
-- each a header (member type 4), a positions/body section (99) and a footer (5). Cells with ActionID above 100
-- fill the data codes $CODE[,format]$ of their ActionText from the data; ActionID 0 prints the text as is.

CREATE TABLE tdPrintForms (FormID int, FormDesc nvarchar(100), DesignType int, PageSize nvarchar(50), Margins nvarchar(50), Params nvarchar(1000), PageDisplayParams nvarchar(50));
CREATE TABLE tdPrintFormsSettings (FormID int, MemberID int, Sequence int, PageDisplayParams nvarchar(50));
CREATE TABLE tdPrintFormMembers (MemberID int, MemberTypeID int, MemberDesc nvarchar(100), DesignType int);
CREATE TABLE tdPrintFormsMemberTypes (MemberTypeID int, MemberTypeDesc nvarchar(100), DesignType int);
CREATE TABLE tdPrintFormsMemberContent (MemberID int, Row int, Col int, Content nvarchar(4000), ActionID int, ActionText nvarchar(4000), Align nvarchar(20), Params nvarchar(1000), CustomFieldParams nvarchar(1000));
CREATE TABLE tdPrintFormsActions (ActionID int, MemberTypeID int, ActionDesc nvarchar(100), ActionText nvarchar(1000), ShowParams nvarchar(255), GroupID int, ActionInfoText nvarchar(1000), Edition nvarchar(50));
CREATE TABLE tdPrintFormsActionGroups (GroupID int, GroupDesc nvarchar(100), DesignType int);
CREATE TABLE tdPrintFormPrinters (FormID int, UserName nvarchar(50), UserGroups nvarchar(50), PrinterPath nvarchar(255));
CREATE TABLE tdCustomReports (ReportID int, ReportDesc nvarchar(100), DataSourceType int, ReportingPage nvarchar(100), DataViewName nvarchar(100), UserDataViewID int, FormID int, CreateMenu int, Owner nvarchar(50), CustomReportGroup int);
CREATE TABLE tdCustomReportsSub (ReportID int, SubReportID int);
CREATE TABLE tdCustomReportGroups (CustomReportGroupID int, CustomReportGroupDesc nvarchar(100));
CREATE TABLE tdReminderBatches (BatchID int, ProcessDate datetime, UserName nvarchar(50), IncomingPaymentsDate datetime);
CREATE TABLE tdReminderResults (ReminderID int, BatchID int, CustomerID int, LevelID int, CurrUnit nvarchar(10), SumInvoiced decimal(18,2), SumPayed decimal(18,2), SumInterest decimal(18,2), ReminderFee decimal(18,2), Language nvarchar(10));
CREATE TABLE tdReminderResultsPos (ReminderID int, ReminderLevel int, DueDate datetime, InterestDays int, Invoiced decimal(18,2), Payed decimal(18,2), OpenItemNr nvarchar(50), DocumentDate datetime, Interest decimal(18,2), DocumentNr nvarchar(50));
CREATE TABLE tdReminderTexts (LevelID int, Language nvarchar(10), GeneralFormOfAddress nvarchar(255), Title nvarchar(255), Prolog nvarchar(4000), Epilog nvarchar(4000));
CREATE TABLE tdReminderLevels (LevelID int, PaymentPeriod int, ReminderCondition int, PrintForms nvarchar(255));
CREATE TABLE tdReminderConditions (ConditionID int, InterestRate decimal(18,4));
CREATE TABLE tdDocumentStorage (StorageID int, BinaryData varbinary(max));
CREATE TABLE tdMails (MailID int, MailFrom nvarchar(255), MailTo nvarchar(1000), MailCC nvarchar(1000), MailBCC nvarchar(1000), Subject nvarchar(255), Body nvarchar(max), Priority int, IsHTML int, MailState nvarchar(50), DocumentIDs nvarchar(255), AddressID int, UserName nvarchar(50), CreationDate datetime);
CREATE TABLE tdSalesContactTypes (TypeID int, TypeDesc nvarchar(100));
CREATE TABLE tsServerPrintWeb (FileID int, FileName nvarchar(255), DocumentID int, Submitted int DEFAULT 0);
CREATE TABLE tdTaxGroups (TaxGroup int, TaxGroupDesc nvarchar(100));
CREATE TABLE tdTaxMethods (TaxMethodID int, TaxGroup int, Taxation int);
CREATE TABLE tdTaxKeys (TaxKey int, TaxMethodID int, ValidFrom datetime, TaxRate decimal(9,4), TaxCalculation int);
CREATE TABLE tsPrintBatchTypes (BatchTypeID int, BatchTypeDesc nvarchar(100), BatchCommitPage nvarchar(255));
CREATE TABLE tdPrintVariantsConfig (JobID int, EntityName nvarchar(50), JobDesc nvarchar(100), PrintType nvarchar(20), FormID int, BatchID int, Preview int, CustomerFrom nvarchar(50), CustomerTo nvarchar(50),
    CustomerGroup nvarchar(50), DivisionID int, EmailTo nvarchar(255), EmailSubject nvarchar(255), UserInitials nvarchar(20), PrintInfoText nvarchar(200), IsNegativ int);
CREATE TABLE tsDataViewTables (DataViewName nvarchar(100), JoinViewName nvarchar(100), TableName nvarchar(100), PKField nvarchar(100), EntityID int, CMSPermissions int, JoinClause nvarchar(1000));
CREATE TABLE tsDataViewFields (DataViewName nvarchar(100), FieldName nvarchar(100), FieldDesc nvarchar(255), FieldType int, ResetValue nvarchar(255));
CREATE TABLE tsTaskPermissions (TaskName nvarchar(100), UserName nvarchar(50), UserType int);
CREATE TABLE tdSalesContacts (ContactID int, AddressID int, TypeID int, ContactDesc nvarchar(255), Subject nvarchar(255), MailID int, UserName nvarchar(50), ContactDate datetime);

-- The data view of the customers with their addresses (user data views and data view reports build on it).
INSERT INTO tsDataViewTables (DataViewName, JoinViewName, TableName, PKField, EntityID, CMSPermissions, JoinClause) VALUES ('Customers', '', 'tdCustomers', 'CustomerID', 0, 0, '');
INSERT INTO tsDataViewTables (DataViewName, JoinViewName, TableName, PKField, EntityID, CMSPermissions, JoinClause) VALUES ('CustomerAddresses', 'Customers', 'tdAddresses', 'AddressID', 0, 0, 'tdAddresses.AddressID=tdCustomers.AddressID');
INSERT INTO tsDataViewFields (DataViewName, FieldName, FieldDesc, FieldType, ResetValue) VALUES ('Customers', 'CustomerNumber', 'Kundennummer', 0, '');
INSERT INTO tsDataViewFields (DataViewName, FieldName, FieldDesc, FieldType, ResetValue) VALUES ('CustomerAddresses', 'Name1', 'Name', 0, '');
INSERT INTO tsDataViewFields (DataViewName, FieldName, FieldDesc, FieldType, ResetValue) VALUES ('CustomerAddresses', 'City', 'Ort', 0, '');

-- The contact type of mails sent from the program (contact journal).
INSERT INTO tdSalesContactTypes (TypeID, TypeDesc) VALUES (1, 'Email');

INSERT INTO tdPrintFormsMemberTypes (MemberTypeID, MemberTypeDesc, DesignType) VALUES (4, 'Kopf', 0);
INSERT INTO tdPrintFormsMemberTypes (MemberTypeID, MemberTypeDesc, DesignType) VALUES (5, 'Fuss', 0);
INSERT INTO tdPrintFormsMemberTypes (MemberTypeID, MemberTypeDesc, DesignType) VALUES (99, 'Positionen', 0);
INSERT INTO tdPrintFormsMemberTypes (MemberTypeID, MemberTypeDesc, DesignType) VALUES (100, 'Steuern', 0);

INSERT INTO tdPrintForms (FormID, FormDesc, DesignType, PageSize, Margins, Params, PageDisplayParams) VALUES (1, 'Auftrag', 0, '0;21;29.7', '2;1;1;1;cm', 'AutoPB:-1;DefaultFontHeight:9;PosDocHeight:;PBFactor:1;FontFamily:;Debug:0;DocID:;DocWidth:;DocPrint:0;', '');
INSERT INTO tdPrintForms (FormID, FormDesc, DesignType, PageSize, Margins, Params, PageDisplayParams) VALUES (2, 'Mahnung', 0, '0;21;29.7', '2;1;1;1;cm', 'AutoPB:-1;DefaultFontHeight:9;PosDocHeight:;PBFactor:1;FontFamily:;Debug:0;DocID:;DocWidth:;DocPrint:0;', '');
INSERT INTO tdPrintForms (FormID, FormDesc, DesignType, PageSize, Margins, Params, PageDisplayParams) VALUES (3, 'Bericht', 1, '0;21;29.7', '1;1;1;1;cm', 'AutoPB:-1;DefaultFontHeight:9;PosDocHeight:;PBFactor:1;FontFamily:;Debug:0;DocID:;DocWidth:;DocPrint:0;', '');
INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc, DesignType) VALUES (101, 4, 'Auftrag Kopf', 0);
INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence, PageDisplayParams) VALUES (1, 101, 1, '');
INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc, DesignType) VALUES (102, 99, 'Auftrag Positionen', 0);
INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence, PageDisplayParams) VALUES (1, 102, 2, '');
INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc, DesignType) VALUES (103, 5, 'Auftrag Fuss', 0);
INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence, PageDisplayParams) VALUES (1, 103, 3, '');
INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc, DesignType) VALUES (201, 4, 'Mahnung Kopf', 0);
INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence, PageDisplayParams) VALUES (2, 201, 1, '');
INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc, DesignType) VALUES (202, 99, 'Mahnung Positionen', 0);
INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence, PageDisplayParams) VALUES (2, 202, 2, '');
INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc, DesignType) VALUES (203, 5, 'Mahnung Fuss', 0);
INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence, PageDisplayParams) VALUES (2, 203, 3, '');
INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc, DesignType) VALUES (301, 4, 'Bericht Kopf', 1);
INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence, PageDisplayParams) VALUES (3, 301, 1, '');
INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc, DesignType) VALUES (302, 99, 'Bericht Positionen', 1);
INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence, PageDisplayParams) VALUES (3, 302, 2, '');
INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc, DesignType) VALUES (303, 5, 'Bericht Fuss', 1);
INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence, PageDisplayParams) VALUES (3, 303, 3, '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (101, 1, 1, '', 101, N'$Name1$<br>$Name2$<br>$Street$<br>$PostalCode$ $City$', '0;0', 'ColWidth:60;RowHeight:3;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (101, 1, 2, '', 101, N'<b>$ORDERTYPEDESC$ $ORDERNUMBER$</b><br>Kunde: $CustomerNumber$<br>Datum: $BOOKINGDATE,3$', '0;0', 'ColWidth:40;RowHeight:3;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (101, 2, 1, '', 101, N'$HEADERTEXT$', '0;0', 'ColWidth:100;RowHeight:1;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 1, 1, '', 0, N'Pos', '0;0', 'ColWidth:8;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 1, 2, '', 0, N'Artikel', '0;0', 'ColWidth:17;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 1, 3, '', 0, N'Bezeichnung', '0;0', 'ColWidth:35;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 1, 4, '', 0, N'Menge', '0;0', 'ColWidth:10;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 1, 5, '', 0, N'Preis', '0;0', 'ColWidth:15;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 1, 6, '', 0, N'Betrag', '0;0', 'ColWidth:15;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 2, 1, '', 101, N'$PosNumber$', '0;0', 'ColWidth:8;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 2, 2, '', 101, N'$ProductNumber$', '0;0', 'ColWidth:17;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 2, 3, '', 101, N'$Name1$$PosText$', '0;0', 'ColWidth:35;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 2, 4, '', 101, N'$QUANTITY,6$ $UNIT$', '0;0', 'ColWidth:10;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 2, 5, '', 101, N'$PRICE,2$', '0;0', 'ColWidth:15;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (102, 2, 6, '', 101, N'$PriceS,2$', '0;0', 'ColWidth:15;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (103, 1, 1, '', 101, N'$FOOTERTEXT$', '0;0', 'ColWidth:70;RowHeight:1;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (103, 1, 2, '', 101, N'Total $CURRENCYSIGN$ $OrderSum,2$', '0;0', 'ColWidth:30;RowHeight:1;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (103, 2, 1, '', 101, N'Seite $ACTPAGE$ von $MAXPAGES$', '0;0', 'ColWidth:100;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (201, 1, 1, '', 101, N'$Name1$<br>$Street$<br>$PostalCode$ $City$', '0;0', 'ColWidth:60;RowHeight:3;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (201, 1, 2, '', 101, N'Kunde: $CustomerNumber$<br>Datum: $ProcessDate$', '0;0', 'ColWidth:40;RowHeight:3;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (201, 2, 1, '', 101, N'<b>$Title$</b><br>$GeneralFormOfAddress$<br>$Prolog$', '0;0', 'ColWidth:100;RowHeight:2;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (202, 1, 1, '', 0, N'Beleg', '0;0', 'ColWidth:20;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (202, 1, 2, '', 0, N'Belegdatum', '0;0', 'ColWidth:20;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (202, 1, 3, '', 0, N'Fällig', '0;0', 'ColWidth:20;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (202, 1, 4, '', 0, N'Betrag', '0;0', 'ColWidth:20;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (202, 1, 5, '', 0, N'Offen', '0;0', 'ColWidth:20;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (202, 2, 1, '', 101, N'$DocumentNr$', '0;0', 'ColWidth:20;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (202, 2, 2, '', 101, N'$DocumentDate$', '0;0', 'ColWidth:20;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (202, 2, 3, '', 101, N'$DueDate$', '0;0', 'ColWidth:20;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (202, 2, 4, '', 101, N'$Invoiced$', '0;0', 'ColWidth:20;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (202, 2, 5, '', 101, N'$Balance$', '0;0', 'ColWidth:20;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (203, 1, 1, '', 101, N'Offener Betrag inkl. Zinsen und Gebühr: $RemainderComplete$ $CurrUnit$<br>$Epilog$', '0;0', 'ColWidth:100;RowHeight:2;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (203, 2, 1, '', 101, N'Seite $ACTPAGE$ von $MAXPAGES$', '0;0', 'ColWidth:100;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (301, 1, 1, '', 101, N'<b>$REPORTCAPTION$</b><br>$REPORTSELECTION$', '0;0', 'ColWidth:100;RowHeight:1.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 1, 1, '', 0, N'&nbsp;', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 1, 2, '', 0, N'&nbsp;', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 1, 3, '', 0, N'&nbsp;', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 1, 4, '', 0, N'&nbsp;', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 1, 5, '', 0, N'&nbsp;', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 1, 6, '', 0, N'&nbsp;', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 2, 1, '', 101, N'$0$', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 2, 2, '', 101, N'$1$', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 2, 3, '', 101, N'$2$', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 2, 4, '', 101, N'$3$', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 2, 5, '', 101, N'$4$', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (302, 2, 6, '', 101, N'$5$', '0;0', 'ColWidth:16;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, Content, ActionID, ActionText, Align, Params, CustomFieldParams) VALUES (303, 1, 1, '', 101, N'Seite $ACTPAGE$ von $MAXPAGES$', '0;0', 'ColWidth:100;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;', '');
