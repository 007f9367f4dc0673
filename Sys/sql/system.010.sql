-- Tables and columns of parts 002/010/003 (stock reports, sales contracts) and their seed rows.
ALTER TABLE tsEntities ADD DBNumberField nvarchar(100);
-- Entities whose records can be withheld from users (tsEntityPermissions), with the columns of their descriptions.
UPDATE tsEntities SET DBNumberField='ProductNumber', DBDescField='Matchcode' WHERE EntityName='Products';
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, DBNumberField, DBDescField, ItemDescription) VALUES (202, 'StockMovementTypes', 'tdStockMovementTypes', 'MovementID', '', 'MovementName', 'Lagerbewegungsarten');
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, DBNumberField, DBDescField, ItemDescription) VALUES (203, 'SalesOrders', 'tdSalesOrders', 'OrderID', 'OrderNumber', 'Matchcode', 'Verkaufsbelege');
