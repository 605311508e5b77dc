-- The example's catalog, loaded into the site's database by example/start: two root categories (Kitchen, Books),
-- one child (Tea, under Kitchen), three products placed in them and one product of the Amazon type (-100) whose
-- id is an item of the Amazon stand-in (stubs/Amazon/items.xml). Safe to load again: what is there stays.

INSERT INTO ixnotro_Category (Name, Description, ParentID, SortOrder)
SELECT 'Kitchen', 'Kettles, mugs and all for the table.', 0, 1 FROM DUAL
 WHERE NOT EXISTS (SELECT 1 FROM ixnotro_Category WHERE Name = 'Kitchen' AND ParentID = 0);
INSERT INTO ixnotro_Category (Name, Description, ParentID, SortOrder)
SELECT 'Books', 'Cookbooks from Amazon.', 0, 2 FROM DUAL
 WHERE NOT EXISTS (SELECT 1 FROM ixnotro_Category WHERE Name = 'Books' AND ParentID = 0);
SET @kitchen = (SELECT MIN(ID) FROM ixnotro_Category WHERE Name = 'Kitchen' AND ParentID = 0);
SET @books = (SELECT MIN(ID) FROM ixnotro_Category WHERE Name = 'Books' AND ParentID = 0);
INSERT INTO ixnotro_Category (Name, Description, ParentID, SortOrder)
SELECT 'Tea', 'Teapots and cups.', @kitchen, 1 FROM DUAL
 WHERE NOT EXISTS (SELECT 1 FROM ixnotro_Category WHERE Name = 'Tea' AND ParentID = @kitchen);
SET @tea = (SELECT MIN(ID) FROM ixnotro_Category WHERE Name = 'Tea' AND ParentID = @kitchen);

INSERT IGNORE INTO ixnotro_Product (ID, ProductName, ProductTypeID, ListPrice, SitePrice, ShortDescription, ImageFileSmall) VALUES
  ('EXKETTLE', 'Copper Kettle', 0, 45.00, 39.50, 'A two-litre kettle for any stove.', 'images\\products\\kettle.gif'),
  ('EXMUG', 'Stoneware Mug', 0, 8.50, 8.50, 'Holds a large tea.', 'images\\products\\mug.gif'),
  ('EXTEAPOT', 'Porcelain Teapot', 0, 24.00, 21.00, 'Six cups, with a strainer.', 'images\\products\\teapot.gif'),
  ('B000STAND1', 'Cookbook', -100, 0, 0, '', '');

INSERT IGNORE INTO ixnotro_ProductXCategory (CategoryID, ProductID) VALUES
  (@kitchen, 'EXKETTLE'), (@kitchen, 'EXMUG'), (@tea, 'EXTEAPOT'), (@books, 'B000STAND1');
