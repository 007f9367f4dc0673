-- Part 001 (print engine): the custom reports as an entity (item permissions of the menu entries) and the
-- event handlers: MenuTree adds the custom reports to the navigation menu (after-event "GetNodes" of "Menu",
-- raised by ie50/system/menu.aspx), PrintFormPrinter selects the printer when a form is printed (after-event
-- "PrintForm" of print.aspx, before-event "PrintFormDirect").
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, ItemDescription) VALUES (1001, 'CustomReports', 'tdCustomReports', 'ReportID', 'Eigene Berichte');
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (101, 'Menu', 'GetNodes', 'dorrador.FrontendApp.Print', 'dorrador.FrontendApp.Print.MenuTree', 10, -1);
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (102, 'Print', 'PrintForm', 'dorrador.FrontendApp.Print', 'dorrador.FrontendApp.Print.PrintFormPrinter', 10, -1);
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (103, 'Print', 'PrintFormDirect', 'dorrador.FrontendApp.Print', 'dorrador.FrontendApp.Print.PrintFormPrinter', 10, -1);
