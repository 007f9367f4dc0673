-- Part 004 (product save handlers): the product entity, its unique number and the save handlers of the
-- product edit form, run in order by ie50/system/editsave.aspx.
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, ItemDescription) VALUES (2000, 'Products', 'tdProducts', 'ProductID', 'Artikel');
INSERT INTO tsEntityUniqueFields (EntityName, FieldName, ControlName) VALUES ('Products', 'ProductNumber', 'txtProductNumber');
INSERT INTO tsEditFormUpdates (EditName, SortIndex, AssemblyName, ClassName) VALUES ('products', 10, 'dorrador.BusinessTasks.Base.Updates.Products', 'dorrador.BusinessTasks.Base.Updates.Products.ProductMain');
INSERT INTO tsEditFormUpdates (EditName, SortIndex, AssemblyName, ClassName) VALUES ('products', 20, 'dorrador.BusinessTasks.Base.Updates.Products', 'dorrador.BusinessTasks.Base.Updates.Products.ProductPrices');
INSERT INTO tsEditFormUpdates (EditName, SortIndex, AssemblyName, ClassName) VALUES ('products', 30, 'dorrador.BusinessTasks.Base.Updates.Products', 'dorrador.BusinessTasks.Base.Updates.Products.ProductDiscounts');
INSERT INTO tsEditFormUpdates (EditName, SortIndex, AssemblyName, ClassName) VALUES ('products', 40, 'dorrador.BusinessTasks.Base.Updates.Products', 'dorrador.BusinessTasks.Base.Updates.Products.ProductValuation');
