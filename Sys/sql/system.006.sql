-- Part 006 (CMS portal): the shared master tables of the CMS (direct pages of all databases) in the system database.
CREATE TABLE tdCMSDirectPage (DatabaseName nvarchar(100), PageName nvarchar(255), CategoryPath nvarchar(255), DirectCategoryName nvarchar(100), SiteID int, SiteGroupID int, CategoryType nvarchar(50));
CREATE TABLE tdCMSDirectCategories (DirectCategoryName nvarchar(100), StatusID int, TableName nvarchar(100), PageNameField nvarchar(100), StatusValueType int, ClauseField nvarchar(100), ClauseFieldType int, AddClause nvarchar(1000));
CREATE TABLE tdCMSDirectPageInfoValues (PageName nvarchar(255), InfoName nvarchar(100), InfoValue nvarchar(1000), DatabaseName nvarchar(100));
CREATE TABLE tdCMSDirectPageDatabases (Name nvarchar(100), DatabaseName nvarchar(100), Type nvarchar(20));
-- The entities of the CMS records (contents, sites, site groups).
INSERT INTO tsEntities (EntityID, EntityName) VALUES (5000, 'CMSContents');
INSERT INTO tsEntities (EntityID, EntityName) VALUES (5100, 'CMSSites');
INSERT INTO tsEntities (EntityID, EntityName) VALUES (5200, 'CMSSiteGroups');
