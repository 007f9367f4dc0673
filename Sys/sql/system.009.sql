-- Part 009 (production orders): its event handlers.
-- Saving a sales order creates or updates its production orders or proposals; deleting a sales
-- order or one of its positions deletes them, or refuses when production has started (EventKind 1:
-- the before-event only; the handler's after-event part is meant for the save).
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (901, 'SalesOrder', 'Save', 'dorrador.BusinessTasks.PPS.PPSOrders', 'dorrador.BusinessTasks.PPS.PPSOrders.EventPPSOrderSales', 90, -1);
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active, EventKind) VALUES (902, 'SalesOrder', 'Delete', 'dorrador.BusinessTasks.PPS.PPSOrders', 'dorrador.BusinessTasks.PPS.PPSOrders.EventPPSOrderSales', 90, -1, 1);
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active, EventKind) VALUES (903, 'SalesOrderPos', 'Delete', 'dorrador.BusinessTasks.PPS.PPSOrders', 'dorrador.BusinessTasks.PPS.PPSOrders.EventPPSOrderSales', 90, -1, 1);
-- The menu text (after-event "GetMenu" of "Menu", raised by ie50/system/menu.aspx with the text of
-- Web/ie50/system/menu.xml): production menu entries follow the PPS settings (edition tags).
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (904, 'Menu', 'GetMenu', 'dorrador.BusinessTasks.PPS.PPSOrders', 'dorrador.BusinessTasks.PPS.PPSOrders.EventPPSAttributes', 90, -1);
-- Descriptions of the entities the production order prints name.
UPDATE tsEntities SET DBDescField='Matchcode' WHERE EntityName='Products';
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, ItemDescription, DBDescField) VALUES (901, 'WorkProcesses', 'tdWorkProcesses', 'WorkProcessID', 'Arbeitsgänge', 'Name1');
-- The entities of the number formats customer.009.sql seeds (008's NumberFormatsEdit takes their descriptions from here).
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, ItemDescription) VALUES (902, 'PPSOrders', 'tdPPSOrders', 'PPSOrderID', 'Produktionsaufträge');
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, ItemDescription) VALUES (903, 'PurchaseOrders', 'tdPurchaseOrders', 'OrderID', 'Bestellungen');
