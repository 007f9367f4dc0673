-- Part 008 (base tools): the system-database tables and seed rows its jobs need.
ALTER TABLE tsEntities ADD ExternalIndexField nvarchar(100);
ALTER TABLE tsEntities ADD GroupTreeField nvarchar(100);
ALTER TABLE tsEntities ADD DBDefaultClause nvarchar(255);
ALTER TABLE tsEntities ADD DBIndexFieldType int;
ALTER TABLE tsEntities ADD DataSource int;
CREATE TABLE tsEntityViews (EntityName nvarchar(50), EntityViewIndex int, EntityViewDesc nvarchar(100), SearchFieldType int, SearchField nvarchar(255), DBTables nvarchar(255), DBClause nvarchar(255));
CREATE TABLE tsDoubleCheckFields (EntityID int, LineNumber int, FieldName nvarchar(100));
CREATE TABLE tsAddressCombine (TableName nvarchar(100), FieldName nvarchar(100), DefaultClause nvarchar(255), CheckKeyFields nvarchar(255));
CREATE TABLE tsDataviewTemplates (DataviewTemplateName nvarchar(100), VersionID int, Path nvarchar(255));
CREATE TABLE tsFormTemplates (FormTemplateName nvarchar(100), VersionID int, Path nvarchar(255), FormTemplateDesc nvarchar(255), Datasource nvarchar(100));

-- Entities the base tools work on.
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, ItemDescription, ExternalIndexField, GroupTreeField, DBIndexFieldType, DataSource) VALUES (1000, 'Addresses', 'tdAddresses', 'AddressID', 'Adressen', 'AddressNumber', '', 1, 2);
INSERT INTO tsEntities (EntityID, EntityName, DBTableName, DBIndexField, ItemDescription, ExternalIndexField, GroupTreeField, DBIndexFieldType, DataSource) VALUES (1100, 'ProductGroups', 'tdProductGroups', 'ProductGroupName', 'Artikelgruppen', '', 'ProductGroupTree', 0, 2);
-- Search views of the addresses (BaseTools search clauses).
INSERT INTO tsEntityViews (EntityName, EntityViewIndex, EntityViewDesc, SearchFieldType, SearchField, DBTables, DBClause) VALUES ('Addresses', 1, 'Suchbegriff', 0, 'Matchcode', '', '');
INSERT INTO tsEntityViews (EntityName, EntityViewIndex, EntityViewDesc, SearchFieldType, SearchField, DBTables, DBClause) VALUES ('Addresses', 2, 'Ort', 0, 'City', '', '');
-- Duplicate rules of the addresses: same name and postal code, or same e-mail.
INSERT INTO tsDoubleCheckFields (EntityID, LineNumber, FieldName) VALUES (1000, 1, 'Name1');
INSERT INTO tsDoubleCheckFields (EntityID, LineNumber, FieldName) VALUES (1000, 1, 'PostalCode');
INSERT INTO tsDoubleCheckFields (EntityID, LineNumber, FieldName) VALUES (1000, 2, 'Email');
-- Tables whose address references move to the target when two addresses are combined.
INSERT INTO tsAddressCombine (TableName, FieldName, DefaultClause, CheckKeyFields) VALUES ('tdContacts', 'AddressID', '', '');
INSERT INTO tsAddressCombine (TableName, FieldName, DefaultClause, CheckKeyFields) VALUES ('tdCustomers', 'AddressID', '', '');

-- Event handlers of the base tools (Sys.Main.SysEvents dispatcher).
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (801, 'System', 'Login', 'dorrador.BusinessTasks.Base.General', 'dorrador.BusinessTasks.Base.General.TeamworkLogin', 10, -1);
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (802, 'System', 'Logoff', 'dorrador.BusinessTasks.Base.General', 'dorrador.BusinessTasks.Base.General.TeamworkLogoff', 10, -1);
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (803, 'baseeditmain', 'basenumberformats', 'dorrador.BusinessTasks.Base.General', 'dorrador.BusinessTasks.Base.General.NumberFormatsEdit', 10, -1);
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (804, 'System', 'Login', 'dorrador.BusinessTasks.Base.General', 'dorrador.BusinessTasks.Base.General.MoveFiles', 20, -1);
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (805, 'System', 'Login', 'dorrador.BusinessTasks.Base.General', 'dorrador.BusinessTasks.Base.General.TemplateImport', 30, -1);
INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (806, 'System', 'Login', 'dorrador.BusinessTasks.Base.General', 'dorrador.BusinessTasks.Base.General.UserUpdate', 40, -1);

-- The user groups of the program, copied into each customer database by UserUpdate.
CREATE TABLE tsUserGroups (UserGroupInitials nvarchar(20), UserGroupDesc nvarchar(100));
CREATE TABLE tsUserGroupMembers (UserGroup nvarchar(20), MemberName nvarchar(20), MemberType int);
INSERT INTO tsUserGroups (UserGroupInitials, UserGroupDesc) VALUES ('VERK', 'Verkauf');
INSERT INTO tsUserGroupMembers (UserGroup, MemberName, MemberType) VALUES ('VERK', 'ADMIN', 0);

-- Shipped templates (files below the application path), imported into the customer databases by TemplateImport.
INSERT INTO tsDataviewTemplates (DataviewTemplateName, VersionID, Path) VALUES ('AddressList', 1, '/ie50/system/templates/AddressList.dataview.xml');
INSERT INTO tsFormTemplates (FormTemplateName, VersionID, Path, FormTemplateDesc, Datasource) VALUES ('AddressList', 1, '/ie50/system/templates/AddressList.form.xml', 'Adressliste', 'Adressliste');
