-- Catalog, part 1: categories (+ product link), products, related items, product types (+ type properties),
-- product properties (+ choices), property values, manufacturers, vendors, wish list.
-- Loaded after 00_database.sql (see its conventions).

-- ---------------------------------------------------------------------------------------------------------------
-- Tables
-- ---------------------------------------------------------------------------------------------------------------

-- Products are keyed by a caller-supplied string id. Read by Product_s (CatalogServices.Products.GetProduct) and by
-- the other catalog, order, inventory and search procedures.
CREATE TABLE ixnotro_Product (
  ID                           VARCHAR(50)   NOT NULL,
  ProductName                  VARCHAR(255)  NOT NULL DEFAULT '',
  ProductTypeID                INT           NOT NULL DEFAULT 0,
  ListPrice                    DECIMAL(19,4) NOT NULL DEFAULT 0,
  SitePrice                    DECIMAL(19,4) NOT NULL DEFAULT 0,
  SiteCost                     DECIMAL(19,4) NOT NULL DEFAULT 0,
  MetaKeywords                 TEXT          NOT NULL DEFAULT '',
  MetaDescription              TEXT          NOT NULL DEFAULT '',
  MetaTitle                    VARCHAR(512)  NOT NULL DEFAULT '',
  TaxExempt                    INT           NOT NULL DEFAULT 0,
  TaxClass                     INT           NOT NULL DEFAULT 0,
  NonShipping                  INT           NOT NULL DEFAULT 0,
  ShipSeparately               INT           NOT NULL DEFAULT 0,
  DropShipMode                 INT           NOT NULL DEFAULT 1,
  ShippingWeight               DECIMAL(19,4) NOT NULL DEFAULT 0,
  ShippingLength               DECIMAL(19,4) NOT NULL DEFAULT 0,
  ShippingWidth                DECIMAL(19,4) NOT NULL DEFAULT 0,
  ShippingHeight               DECIMAL(19,4) NOT NULL DEFAULT 0,
  Status                       INT           NOT NULL DEFAULT 1,
  ImageFileSmall               VARCHAR(512)  NOT NULL DEFAULT '',
  ImageFileMedium              VARCHAR(512)  NOT NULL DEFAULT '',
  CreationDate                 DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  MinimumQty                   INT           NOT NULL DEFAULT 1,
  ParentID                     INT           NOT NULL DEFAULT -1,
  VariantDisplayMode           INT           NOT NULL DEFAULT 3,
  InventoryAvailableQty        INT           NOT NULL DEFAULT 1,
  InventoryLowStockNotice      INT           NOT NULL DEFAULT 0,
  InventoryStatus              INT           NOT NULL DEFAULT 1,
  InventoryNotAvailableStatus  INT           NOT NULL DEFAULT 1,
  InventoryNotAvailableMessage VARCHAR(512)  NOT NULL DEFAULT '',
  ShortDescription             TEXT          NOT NULL DEFAULT '',
  LongDescription              MEDIUMTEXT    NOT NULL DEFAULT '',
  ManufacturerID               INT           NOT NULL DEFAULT 0,
  VendorID                     INT           NOT NULL DEFAULT 0,
  GiftWrapAllowed              INT           NOT NULL DEFAULT 0,
  ExtraShipFee                 DECIMAL(19,4) NOT NULL DEFAULT 0,
  -- Insertion order, to break CreationDate ties (products created in the same second) in "latest" lists.
  CreationSeq                  INT           NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (ID),
  UNIQUE KEY UX_Product_CreationSeq (CreationSeq),
  KEY IX_Product_ProductName (ProductName),
  KEY IX_Product_ProductTypeID (ProductTypeID),
  KEY IX_Product_ManufacturerID (ManufacturerID),
  KEY IX_Product_VendorID (VendorID),
  KEY IX_Product_ParentID (ParentID)
) ENGINE=InnoDB;

-- Categories. ParentID 0 = a root category.
CREATE TABLE ixnotro_Category (
  ID                  INT           NOT NULL AUTO_INCREMENT,
  Name                VARCHAR(255)  NOT NULL DEFAULT '',
  Description         TEXT          NOT NULL DEFAULT '',
  ParentID            INT           NOT NULL DEFAULT 0,
  SortOrder           INT           NOT NULL DEFAULT 0,
  GridColumns         INT           NOT NULL DEFAULT 3,
  GridRows            INT           NOT NULL DEFAULT 2,
  MetaKeywords        TEXT          NOT NULL DEFAULT '',
  MetaDescription     TEXT          NOT NULL DEFAULT '',
  ImageURL            VARCHAR(512)  NOT NULL DEFAULT '',
  DisplayType         INT           NOT NULL DEFAULT 1,
  SourceType          INT           NOT NULL DEFAULT 1,
  DisplaySortOrder    INT           NOT NULL DEFAULT 1,
  ListSize            INT           NOT NULL DEFAULT 10,
  DetailListSize      INT           NOT NULL DEFAULT 5,
  MetaTitle           VARCHAR(512)  NOT NULL DEFAULT '',
  PriceRangeLow       DECIMAL(19,4) NOT NULL DEFAULT 0,
  PriceRangeHigh      DECIMAL(19,4) NOT NULL DEFAULT 0,
  ManufacturerID      INT           NOT NULL DEFAULT -1,
  VendorID            INT           NOT NULL DEFAULT -1,
  TypeID              INT           NOT NULL DEFAULT -1,
  ShowDescription     INT           NOT NULL DEFAULT 1,
  ShowTitle           INT           NOT NULL DEFAULT 1,
  LatestProductCount  INT           NOT NULL DEFAULT 0,
  BannerImageURL      VARCHAR(512)  NOT NULL DEFAULT '',
  CustomPageOn        INT           NOT NULL DEFAULT 0,
  CustomPageURL       VARCHAR(512)  NOT NULL DEFAULT '',
  CustomPageNewWindow INT           NOT NULL DEFAULT 0,
  MenuOffImageURL     VARCHAR(512)  NOT NULL DEFAULT '',
  MenuOnImageURL      VARCHAR(512)  NOT NULL DEFAULT '',
  FeaturedProductID   VARCHAR(50)   NOT NULL DEFAULT '0',
  ShowInTopMenu       INT           NOT NULL DEFAULT 1,
  Hidden              INT           NOT NULL DEFAULT 0,
  PRIMARY KEY (ID),
  KEY IX_Category_ParentID (ParentID, SortOrder)
) ENGINE=InnoDB;

-- Products placed in a category by hand (SourceType Manual). ID keeps the order they were added in.
CREATE TABLE ixnotro_ProductXCategory (
  ID         INT         NOT NULL AUTO_INCREMENT,
  CategoryID INT         NOT NULL,
  ProductID  VARCHAR(50) NOT NULL,
  PRIMARY KEY (ID),
  UNIQUE KEY UX_ProductXCategory (CategoryID, ProductID),
  KEY IX_ProductXCategory_ProductID (ProductID)
) ENGINE=InnoDB;

-- Related items of a product (one direction: ProductID shows RelatedProductID).
CREATE TABLE ixnotro_ProductRelatedItem (
  ID               INT         NOT NULL AUTO_INCREMENT,
  ProductID        VARCHAR(50) NOT NULL,
  RelatedProductID VARCHAR(50) NOT NULL,
  PRIMARY KEY (ID),
  UNIQUE KEY UX_ProductRelatedItem (ProductID, RelatedProductID),
  KEY IX_ProductRelatedItem_Related (RelatedProductID)
) ENGINE=InnoDB;

CREATE TABLE ixnotro_ProductType (
  ID              INT          NOT NULL AUTO_INCREMENT,
  ProductTypeName VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

CREATE TABLE ixnotro_ProductProperty (
  ID                   INT          NOT NULL AUTO_INCREMENT,
  PropertyName         VARCHAR(255) NOT NULL DEFAULT '',
  DisplayName          VARCHAR(255) NOT NULL DEFAULT '',
  DisplayOnSite        INT          NOT NULL DEFAULT 1,
  DisplayToDropShipper INT          NOT NULL DEFAULT 0,
  TypeCode             INT          NOT NULL DEFAULT 1,
  DefaultValue         TEXT         NOT NULL DEFAULT '',
  CultureCode          VARCHAR(20)  NOT NULL DEFAULT 'en-US',
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- The properties a product type carries, in SortOrder.
CREATE TABLE ixnotro_ProductTypeProperty (
  ProductTypeID     INT NOT NULL,
  ProductPropertyID INT NOT NULL,
  SortOrder         INT NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductTypeID, ProductPropertyID),
  KEY IX_ProductTypeProperty_Property (ProductPropertyID)
) ENGINE=InnoDB;

-- The choices of a multiple-choice property.
CREATE TABLE ixnotro_ProductPropertyChoice (
  ID         INT          NOT NULL AUTO_INCREMENT,
  PropertyID INT          NOT NULL,
  ChoiceName VARCHAR(255) NOT NULL DEFAULT '',
  SortOrder  INT          NOT NULL DEFAULT 0,
  PRIMARY KEY (ID),
  KEY IX_ProductPropertyChoice_Property (PropertyID, SortOrder)
) ENGINE=InnoDB;

-- A product's value of a property; written only by ProductPropertyValue_u (insert-or-update).
CREATE TABLE ixnotro_ProductPropertyValue (
  ProductID     VARCHAR(50) NOT NULL,
  PropertyID    INT         NOT NULL,
  PropertyValue TEXT        NOT NULL DEFAULT '',
  PRIMARY KEY (ProductID, PropertyID),
  KEY IX_ProductPropertyValue_Property (PropertyID)
) ENGINE=InnoDB;

-- Address holds the Address object as XML.
CREATE TABLE ixnotro_Manufacturer (
  ID           INT          NOT NULL AUTO_INCREMENT,
  DisplayName  VARCHAR(255) NOT NULL DEFAULT '',
  EmailAddress VARCHAR(255) NOT NULL DEFAULT '',
  Address      TEXT         NULL,
  PRIMARY KEY (ID),
  KEY IX_Manufacturer_DisplayName (DisplayName)
) ENGINE=InnoDB;

CREATE TABLE ixnotro_Vendor (
  ID           INT          NOT NULL AUTO_INCREMENT,
  DisplayName  VARCHAR(255) NOT NULL DEFAULT '',
  EmailAddress VARCHAR(255) NOT NULL DEFAULT '',
  Address      TEXT         NULL,
  PRIMARY KEY (ID),
  KEY IX_Vendor_DisplayName (DisplayName)
) ENGINE=InnoDB;

CREATE TABLE ixnotro_WishList (
  ID        INT         NOT NULL AUTO_INCREMENT,
  UserID    INT         NOT NULL,
  ProductID VARCHAR(50) NOT NULL,
  DateAdded DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (ID),
  UNIQUE KEY UX_WishList (UserID, ProductID),
  KEY IX_WishList_ProductID (ProductID)
) ENGINE=InnoDB;

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures
-- String parameters that are compared with columns are first copied into local variables: a local takes the
-- database collation, so the comparison never mixes the connection's collation with the table's.
-- "Storefront" product lists show active products (Status = 1) that are not out of stock (InventoryStatus <> 0,
-- which CatalogServices.Products.EvaluateInventoryStatusAndUpdate keeps current); the admin and "ignore inventory"
-- forms show every product. @SortType (CategorySortOrder): 1 = name, 2 = price, anything else (9999) = default.
-- Affected rows: MariaDB reports for a CALL the rows of all its statements together, so a delete that also clears
-- dependent rows does so only when the main row exists (an unknown id reports 0). A link that already exists is
-- "found" by ON DUPLICATE KEY UPDATE (1 row with the stand-in's found-rows connection).
-- ---------------------------------------------------------------------------------------------------------------

DELIMITER //

-- ===== Category (+ product link) =====

CREATE PROCEDURE ixnotro_Category_s()
BEGIN
  SELECT * FROM ixnotro_Category WHERE ID = @ID;
END //

-- @ID = -1: every category; 0: the root categories; otherwise the children of @ID. Siblings come in SortOrder
-- (SaveCategory takes the last row as the highest SortOrder).
CREATE PROCEDURE ixnotro_Category_All_s()
BEGIN
  DECLARE v_ID INT DEFAULT COALESCE(@ID, -1);
  SELECT * FROM ixnotro_Category
   WHERE v_ID = -1 OR ParentID = v_ID
   ORDER BY CASE WHEN v_ID = -1 THEN ParentID ELSE 0 END, SortOrder, ID;
END //

-- Three result sets for the category navigation (UIControls/CategoryList.vb): [0] the parent of @ID (no row for a
-- root category or @ID 0), [1] @ID and its siblings (the roots for @ID 0), [2] the children of @ID.
CREATE PROCEDURE ixnotro_Category_Neighbors_s()
BEGIN
  DECLARE v_ID INT DEFAULT COALESCE(@ID, 0);
  DECLARE v_Parent INT DEFAULT 0;
  SET v_Parent = COALESCE((SELECT ParentID FROM ixnotro_Category WHERE ID = v_ID), 0);
  SELECT ID, Name, ParentID, SortOrder, CustomPageOn, CustomPageURL, CustomPageNewWindow, MenuOffImageURL,
         MenuOnImageURL, ShowInTopMenu, Hidden
    FROM ixnotro_Category WHERE v_Parent > 0 AND ID = v_Parent;
  SELECT ID, Name, ParentID, SortOrder, CustomPageOn, CustomPageURL, CustomPageNewWindow, MenuOffImageURL,
         MenuOnImageURL, ShowInTopMenu, Hidden
    FROM ixnotro_Category WHERE ParentID = v_Parent ORDER BY SortOrder, ID;
  SELECT ID, Name, ParentID, SortOrder, CustomPageOn, CustomPageURL, CustomPageNewWindow, MenuOffImageURL,
         MenuOnImageURL, ShowInTopMenu, Hidden
    FROM ixnotro_Category WHERE v_ID > 0 AND ParentID = v_ID ORDER BY SortOrder, ID;
END //

-- @ParentID and @FeaturedProductID arrive as text; MenuOffImageURL/MenuOnImageURL may arrive NULL (Category.vb
-- leaves them Nothing).
CREATE PROCEDURE ixnotro_Category_i()
BEGIN
  INSERT INTO ixnotro_Category (Name, Description, ParentID, SortOrder, GridColumns, GridRows, MetaKeywords,
      MetaDescription, ImageURL, DisplayType, SourceType, DisplaySortOrder, ListSize, DetailListSize, MetaTitle,
      PriceRangeLow, PriceRangeHigh, ManufacturerID, VendorID, TypeID, ShowDescription, ShowTitle,
      LatestProductCount, BannerImageURL, CustomPageOn, CustomPageURL, CustomPageNewWindow, MenuOffImageURL,
      MenuOnImageURL, FeaturedProductID, ShowInTopMenu, Hidden)
  VALUES (COALESCE(@Name, ''), COALESCE(@Description, ''),
      COALESCE(CAST(NULLIF(TRIM(@ParentID), '') AS SIGNED), 0), COALESCE(@SortOrder, 0),
      COALESCE(@GridColumns, 3), COALESCE(@GridRows, 2), COALESCE(@MetaKeywords, ''),
      COALESCE(@MetaDescription, ''), COALESCE(@ImageURL, ''), COALESCE(@DisplayType, 1),
      COALESCE(@SourceType, 1), COALESCE(@DisplaySortOrder, 1), COALESCE(@ListSize, 10),
      COALESCE(@DetailListSize, 5), COALESCE(@MetaTitle, ''), COALESCE(NULLIF(@PriceRangeLow, ''), 0),
      COALESCE(NULLIF(@PriceRangeHigh, ''), 0), COALESCE(@ManufacturerID, -1), COALESCE(@VendorID, -1),
      COALESCE(@TypeID, -1), IF(@ShowDescription <> 0, 1, 0), IF(@ShowTitle <> 0, 1, 0),
      COALESCE(@LatestProductCount, 0), COALESCE(@BannerImageURL, ''), IF(@CustomPageOn <> 0, 1, 0),
      COALESCE(@CustomPageURL, ''), IF(@CustomPageNewWindow <> 0, 1, 0), COALESCE(@MenuOffImageURL, ''),
      COALESCE(@MenuOnImageURL, ''), COALESCE(NULLIF(@FeaturedProductID, ''), '0'), IF(@ShowInTopMenu <> 0, 1, 0),
      IF(@Hidden <> 0, 1, 0));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_Category_u()
BEGIN
  UPDATE ixnotro_Category SET
      Name = COALESCE(@Name, ''),
      Description = COALESCE(@Description, ''),
      ParentID = COALESCE(CAST(NULLIF(TRIM(@ParentID), '') AS SIGNED), 0),
      SortOrder = COALESCE(@SortOrder, 0),
      GridColumns = COALESCE(@GridColumns, 3),
      GridRows = COALESCE(@GridRows, 2),
      MetaKeywords = COALESCE(@MetaKeywords, ''),
      MetaDescription = COALESCE(@MetaDescription, ''),
      ImageURL = COALESCE(@ImageURL, ''),
      DisplayType = COALESCE(@DisplayType, 1),
      SourceType = COALESCE(@SourceType, 1),
      DisplaySortOrder = COALESCE(@DisplaySortOrder, 1),
      ListSize = COALESCE(@ListSize, 10),
      DetailListSize = COALESCE(@DetailListSize, 5),
      MetaTitle = COALESCE(@MetaTitle, ''),
      PriceRangeLow = COALESCE(NULLIF(@PriceRangeLow, ''), 0),
      PriceRangeHigh = COALESCE(NULLIF(@PriceRangeHigh, ''), 0),
      ManufacturerID = COALESCE(@ManufacturerID, -1),
      VendorID = COALESCE(@VendorID, -1),
      TypeID = COALESCE(@TypeID, -1),
      ShowDescription = IF(@ShowDescription <> 0, 1, 0),
      ShowTitle = IF(@ShowTitle <> 0, 1, 0),
      LatestProductCount = COALESCE(@LatestProductCount, 0),
      BannerImageURL = COALESCE(@BannerImageURL, ''),
      CustomPageOn = IF(@CustomPageOn <> 0, 1, 0),
      CustomPageURL = COALESCE(@CustomPageURL, ''),
      CustomPageNewWindow = IF(@CustomPageNewWindow <> 0, 1, 0),
      MenuOffImageURL = COALESCE(@MenuOffImageURL, ''),
      MenuOnImageURL = COALESCE(@MenuOnImageURL, ''),
      FeaturedProductID = COALESCE(NULLIF(@FeaturedProductID, ''), '0'),
      ShowInTopMenu = IF(@ShowInTopMenu <> 0, 1, 0),
      Hidden = IF(@Hidden <> 0, 1, 0)
   WHERE ID = @ID;
END //

-- Re-parents the categories from @StartingID on whose parent is @OldParentID (the XML import's parent remapping).
CREATE PROCEDURE ixnotro_Category_ParentID_u()
BEGIN
  UPDATE ixnotro_Category SET ParentID = @NewParentID
   WHERE ParentID = @OldParentID AND ID >= COALESCE(@StartingID, 0);
END //

-- Deletes the category and its product links (its child categories are left as they are).
CREATE PROCEDURE ixnotro_Category_d()
BEGIN
  IF EXISTS (SELECT 1 FROM ixnotro_Category WHERE ID = @ID) THEN
    DELETE FROM ixnotro_ProductXCategory WHERE CategoryID = @ID;
  END IF;
  DELETE FROM ixnotro_Category WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_Category_All_d()
BEGIN
  DELETE FROM ixnotro_ProductXCategory;
  DELETE FROM ixnotro_Category;
END //

-- Storefront list of the products placed in category @ID; default order = the order they were added in.
CREATE PROCEDURE ixnotro_Category_GetProducts_s()
BEGIN
  DECLARE v_Sort INT DEFAULT COALESCE(@SortType, 9999);
  SELECT p.* FROM ixnotro_ProductXCategory x
    JOIN ixnotro_Product p ON p.ID = x.ProductID
   WHERE x.CategoryID = @ID AND p.Status = 1 AND p.InventoryStatus <> 0
   ORDER BY CASE WHEN v_Sort = 2 THEN p.SitePrice END,
            CASE WHEN v_Sort = 1 THEN p.ProductName END,
            x.ID, p.ProductName;
END //

-- Every product placed in category @ID, whatever its status or stock.
CREATE PROCEDURE ixnotro_Category_GetProducts_IgnoreInventory_S()
BEGIN
  SELECT p.* FROM ixnotro_ProductXCategory x
    JOIN ixnotro_Product p ON p.ID = x.ProductID
   WHERE x.CategoryID = @ID
   ORDER BY x.ID;
END //

-- Every product not placed in category @ID.
CREATE PROCEDURE ixnotro_Category_GetNotProducts_s()
BEGIN
  SELECT p.* FROM ixnotro_Product p
   WHERE NOT EXISTS (SELECT 1 FROM ixnotro_ProductXCategory x WHERE x.CategoryID = @ID AND x.ProductID = p.ID)
   ORDER BY p.ProductName, p.ID;
END //

-- Links a product to a category when both exist; a link that already exists counts as done (1 row matched).
CREATE PROCEDURE ixnotro_Category_AddProduct_i()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  DECLARE v_CategoryID INT DEFAULT CAST(NULLIF(TRIM(@CategoryID), '') AS SIGNED);
  INSERT INTO ixnotro_ProductXCategory (CategoryID, ProductID)
  SELECT c.ID, p.ID FROM ixnotro_Category c JOIN ixnotro_Product p
   WHERE c.ID = v_CategoryID AND p.ID = v_ProductID
  ON DUPLICATE KEY UPDATE CategoryID = ixnotro_ProductXCategory.CategoryID;
END //

CREATE PROCEDURE ixnotro_Category_DeleteProduct_d()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  DECLARE v_CategoryID INT DEFAULT CAST(NULLIF(TRIM(@CategoryID), '') AS SIGNED);
  DELETE FROM ixnotro_ProductXCategory WHERE CategoryID = v_CategoryID AND ProductID = v_ProductID;
END //

-- The categories product @ID is placed in (read: ID, Name).
CREATE PROCEDURE ixnotro_Product_Categories_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  SELECT c.* FROM ixnotro_ProductXCategory x
    JOIN ixnotro_Category c ON c.ID = x.CategoryID
   WHERE x.ProductID = v_ID
   ORDER BY c.Name, c.ID;
END //

CREATE PROCEDURE ixnotro_Product_NonCategories_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  SELECT c.* FROM ixnotro_Category c
   WHERE NOT EXISTS (SELECT 1 FROM ixnotro_ProductXCategory x WHERE x.CategoryID = c.ID AND x.ProductID = v_ID)
   ORDER BY c.Name, c.ID;
END //

-- ===== Product =====

CREATE PROCEDURE ixnotro_Product_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  SELECT * FROM ixnotro_Product WHERE ID = v_ID;
END //

CREATE PROCEDURE ixnotro_Product_All_s()
BEGIN
  SELECT * FROM ixnotro_Product ORDER BY ProductName, ID;
END //

-- The caller supplies the id; an empty or already used id inserts nothing (0 rows: Product_Save returns False).
-- CreationDate takes its default (now).
CREATE PROCEDURE ixnotro_Product_i()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT TRIM(@ID);
  INSERT INTO ixnotro_Product (ID, ProductName, ProductTypeID, ListPrice, SitePrice, SiteCost, MetaKeywords,
      MetaDescription, MetaTitle, TaxExempt, TaxClass, NonShipping, ShipSeparately, DropShipMode, ShippingWeight,
      ShippingLength, ShippingWidth, ShippingHeight, Status, ImageFileSmall, ImageFileMedium, MinimumQty, ParentID,
      VariantDisplayMode, InventoryAvailableQty, InventoryLowStockNotice, InventoryStatus,
      InventoryNotAvailableStatus, InventoryNotAvailableMessage, ShortDescription, LongDescription, ManufacturerID,
      VendorID, GiftWrapAllowed, ExtraShipFee)
  SELECT v_ID, COALESCE(@ProductName, ''), COALESCE(@ProductTypeID, 0), COALESCE(NULLIF(@ListPrice, ''), 0),
      COALESCE(NULLIF(@SitePrice, ''), 0), COALESCE(NULLIF(@SiteCost, ''), 0), COALESCE(@MetaKeywords, ''),
      COALESCE(@MetaDescription, ''), COALESCE(@MetaTitle, ''), IF(@TaxExempt <> 0, 1, 0), COALESCE(@TaxClass, 0),
      IF(@NonShipping <> 0, 1, 0), IF(@ShipSeparately <> 0, 1, 0), COALESCE(@DropShipMode, 1),
      COALESCE(NULLIF(@ShippingWeight, ''), 0), COALESCE(NULLIF(@ShippingLength, ''), 0),
      COALESCE(NULLIF(@ShippingWidth, ''), 0), COALESCE(NULLIF(@ShippingHeight, ''), 0), COALESCE(@Status, 1),
      COALESCE(@ImageFileSmall, ''), COALESCE(@ImageFileMedium, ''), COALESCE(@MinimumQty, 1),
      COALESCE(@ParentID, -1), COALESCE(@VariantDisplayMode, 3), COALESCE(@InventoryAvailableQty, 0),
      COALESCE(@InventoryLowStockNotice, 0), COALESCE(@InventoryStatus, 1), COALESCE(@InventoryNotAvailableStatus, 1),
      COALESCE(@InventoryNotAvailableMessage, ''), COALESCE(@ShortDescription, ''), COALESCE(@LongDescription, ''),
      COALESCE(@ManufacturerID, 0), COALESCE(@VendorID, 0), IF(@GiftWrapAllowed <> 0, 1, 0),
      COALESCE(NULLIF(@ExtraShipFee, ''), 0)
    FROM DUAL
   WHERE v_ID IS NOT NULL AND v_ID <> '' AND NOT EXISTS (SELECT 1 FROM ixnotro_Product WHERE ID = v_ID);
END //

-- Every column but ID, ProductTypeID and CreationDate.
CREATE PROCEDURE ixnotro_Product_u()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  UPDATE ixnotro_Product SET
      ProductName = COALESCE(@ProductName, ''),
      ListPrice = COALESCE(NULLIF(@ListPrice, ''), 0),
      SitePrice = COALESCE(NULLIF(@SitePrice, ''), 0),
      SiteCost = COALESCE(NULLIF(@SiteCost, ''), 0),
      MetaKeywords = COALESCE(@MetaKeywords, ''),
      MetaDescription = COALESCE(@MetaDescription, ''),
      MetaTitle = COALESCE(@MetaTitle, ''),
      TaxExempt = IF(@TaxExempt <> 0, 1, 0),
      TaxClass = COALESCE(@TaxClass, 0),
      NonShipping = IF(@NonShipping <> 0, 1, 0),
      ShipSeparately = IF(@ShipSeparately <> 0, 1, 0),
      DropShipMode = COALESCE(@DropShipMode, 1),
      ShippingWeight = COALESCE(NULLIF(@ShippingWeight, ''), 0),
      ShippingLength = COALESCE(NULLIF(@ShippingLength, ''), 0),
      ShippingWidth = COALESCE(NULLIF(@ShippingWidth, ''), 0),
      ShippingHeight = COALESCE(NULLIF(@ShippingHeight, ''), 0),
      Status = COALESCE(@Status, 1),
      ImageFileSmall = COALESCE(@ImageFileSmall, ''),
      ImageFileMedium = COALESCE(@ImageFileMedium, ''),
      MinimumQty = COALESCE(@MinimumQty, 1),
      ParentID = COALESCE(@ParentID, -1),
      VariantDisplayMode = COALESCE(@VariantDisplayMode, 3),
      InventoryAvailableQty = COALESCE(@InventoryAvailableQty, 0),
      InventoryLowStockNotice = COALESCE(@InventoryLowStockNotice, 0),
      InventoryStatus = COALESCE(@InventoryStatus, 1),
      InventoryNotAvailableStatus = COALESCE(@InventoryNotAvailableStatus, 1),
      InventoryNotAvailableMessage = COALESCE(@InventoryNotAvailableMessage, ''),
      ShortDescription = COALESCE(@ShortDescription, ''),
      LongDescription = COALESCE(@LongDescription, ''),
      ManufacturerID = COALESCE(@ManufacturerID, 0),
      VendorID = COALESCE(@VendorID, 0),
      GiftWrapAllowed = IF(@GiftWrapAllowed <> 0, 1, 0),
      ExtraShipFee = COALESCE(NULLIF(@ExtraShipFee, ''), 0)
   WHERE ID = v_ID;
END //

-- Deletes the product with its rows in this file's tables (category links, related items both ways, property
-- values, wish lists); the product's choices, images, files, inventory keys, reviews and volume prices live in
-- 11_catalog_items.sql's tables.
CREATE PROCEDURE ixnotro_Product_d()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  IF EXISTS (SELECT 1 FROM ixnotro_Product WHERE ID = v_ID) THEN
    DELETE FROM ixnotro_ProductXCategory WHERE ProductID = v_ID;
    DELETE FROM ixnotro_ProductRelatedItem WHERE ProductID = v_ID OR RelatedProductID = v_ID;
    DELETE FROM ixnotro_ProductPropertyValue WHERE ProductID = v_ID;
    DELETE FROM ixnotro_WishList WHERE ProductID = v_ID;
  END IF;
  DELETE FROM ixnotro_Product WHERE ID = v_ID;
END //

-- Storefront lists by manufacturer / vendor / type. Called either with @SortType (storefront) or with @Admin = 1
-- (every product of the manufacturer/vendor/type, by name).
CREATE PROCEDURE ixnotro_Products_ByManufacturer_s()
BEGIN
  DECLARE v_Admin INT DEFAULT IF(COALESCE(@Admin, 0) <> 0, 1, 0);
  DECLARE v_Sort INT DEFAULT COALESCE(@SortType, 9999);
  SELECT p.* FROM ixnotro_Product p
   WHERE p.ManufacturerID = @ID
     AND (v_Admin = 1 OR (p.Status = 1 AND p.InventoryStatus <> 0 AND p.ParentID <= 0))
   ORDER BY CASE WHEN v_Admin = 0 AND v_Sort = 2 THEN p.SitePrice END, p.ProductName, p.ID;
END //

CREATE PROCEDURE ixnotro_Products_ByVendor_s()
BEGIN
  DECLARE v_Admin INT DEFAULT IF(COALESCE(@Admin, 0) <> 0, 1, 0);
  DECLARE v_Sort INT DEFAULT COALESCE(@SortType, 9999);
  SELECT p.* FROM ixnotro_Product p
   WHERE p.VendorID = @ID
     AND (v_Admin = 1 OR (p.Status = 1 AND p.InventoryStatus <> 0 AND p.ParentID <= 0))
   ORDER BY CASE WHEN v_Admin = 0 AND v_Sort = 2 THEN p.SitePrice END, p.ProductName, p.ID;
END //

CREATE PROCEDURE ixnotro_Products_ByType_s()
BEGIN
  DECLARE v_Admin INT DEFAULT IF(COALESCE(@Admin, 0) <> 0, 1, 0);
  DECLARE v_Sort INT DEFAULT COALESCE(@SortType, 9999);
  SELECT p.* FROM ixnotro_Product p
   WHERE p.ProductTypeID = @ID
     AND (v_Admin = 1 OR (p.Status = 1 AND p.InventoryStatus <> 0 AND p.ParentID <= 0))
   ORDER BY CASE WHEN v_Admin = 0 AND v_Sort = 2 THEN p.SitePrice END, p.ProductName, p.ID;
END //

-- Storefront products whose SitePrice lies in [@LowPrice, @HighPrice]; default order = price.
CREATE PROCEDURE ixnotro_Products_ByPrice_s()
BEGIN
  DECLARE v_Low DECIMAL(19,4) DEFAULT COALESCE(NULLIF(@LowPrice, ''), 0);
  DECLARE v_High DECIMAL(19,4) DEFAULT COALESCE(NULLIF(@HighPrice, ''), 0);
  DECLARE v_Sort INT DEFAULT COALESCE(@SortType, 9999);
  SELECT p.* FROM ixnotro_Product p
   WHERE p.SitePrice >= v_Low AND p.SitePrice <= v_High
     AND p.Status = 1 AND p.InventoryStatus <> 0 AND p.ParentID <= 0
   ORDER BY CASE WHEN v_Sort = 1 THEN p.ProductName END, p.SitePrice, p.ProductName, p.ID;
END //

-- The @Qty most recently created storefront products; default order = newest first.
CREATE PROCEDURE ixnotro_Products_Latest_s()
BEGIN
  DECLARE v_Qty INT DEFAULT GREATEST(COALESCE(@Qty, 0), 0);
  DECLARE v_Sort INT DEFAULT COALESCE(@SortType, 9999);
  SELECT t.* FROM (
      SELECT p.* FROM ixnotro_Product p
       WHERE p.Status = 1 AND p.InventoryStatus <> 0 AND p.ParentID <= 0
       ORDER BY p.CreationDate DESC, p.CreationSeq DESC
       LIMIT v_Qty) t
   ORDER BY CASE WHEN v_Sort = 2 THEN t.SitePrice END,
            CASE WHEN v_Sort = 1 THEN t.ProductName END,
            t.CreationDate DESC, t.CreationSeq DESC;
END //

-- Storefront products created on or after @StartDate (a date in the database's time), newest first.
CREATE PROCEDURE ixnotro_Products_ByCreationDate_s()
BEGIN
  DECLARE v_Start DATETIME DEFAULT COALESCE(NULLIF(@StartDate, ''), '1900-01-01');
  SELECT p.* FROM ixnotro_Product p
   WHERE p.CreationDate >= v_Start AND p.Status = 1 AND p.InventoryStatus <> 0 AND p.ParentID <= 0
   ORDER BY p.CreationDate DESC, p.CreationSeq DESC;
END //

-- The variants of product @ID: the products whose (integer) ParentID is @ID; none when @ID is not a number.
CREATE PROCEDURE ixnotro_VariantProducts_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT TRIM(@ID);
  DECLARE v_Parent INT DEFAULT NULL;
  IF v_ID REGEXP '^[0-9]{1,9}$' THEN
    SET v_Parent = CAST(v_ID AS SIGNED);
  END IF;
  SELECT p.* FROM ixnotro_Product p
   WHERE p.ParentID > 0 AND p.ParentID = v_Parent AND p.ID <> v_ID
   ORDER BY p.ProductName, p.ID;
END //

-- Keyword search (SearchEngine.SearchServices.KeywordSearch, not a DataFunctions call): products whose id, name,
-- short or long description or meta keywords contain @Keyword (case-insensitive; an empty keyword matches every
-- product); inactive products only when @ShowInactive <> 0; at most @MaxResults rows (0 or less: no limit);
-- @SortType 2 = price, otherwise name.
CREATE PROCEDURE ixnotro_Products_Search_s()
BEGIN
  DECLARE v_Key VARCHAR(255) DEFAULT TRIM(COALESCE(@Keyword, ''));
  DECLARE v_Max INT DEFAULT COALESCE(@MaxResults, 0);
  DECLARE v_Sort INT DEFAULT COALESCE(@SortType, 9999);
  DECLARE v_Inactive INT DEFAULT IF(COALESCE(@ShowInactive, 0) <> 0, 1, 0);
  IF v_Max <= 0 THEN
    SET v_Max = 2147483647;
  END IF;
  SELECT p.* FROM ixnotro_Product p
   WHERE (v_Inactive = 1 OR p.Status = 1)
     AND (v_Key = '' OR LOCATE(v_Key, p.ID) > 0 OR LOCATE(v_Key, p.ProductName) > 0
          OR LOCATE(v_Key, p.ShortDescription) > 0 OR LOCATE(v_Key, p.LongDescription) > 0
          OR LOCATE(v_Key, p.MetaKeywords) > 0)
   ORDER BY CASE WHEN v_Sort = 2 THEN p.SitePrice END, p.ProductName, p.ID
   LIMIT v_Max;
END //

-- ===== Product related items =====

-- Storefront list of the products related to @ID, in the order they were added.
CREATE PROCEDURE ixnotro_Product_RelatedItems_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  SELECT p.* FROM ixnotro_ProductRelatedItem r
    JOIN ixnotro_Product p ON p.ID = r.RelatedProductID
   WHERE r.ProductID = v_ID AND p.Status = 1 AND p.InventoryStatus <> 0
   ORDER BY r.ID;
END //

CREATE PROCEDURE ixnotro_Product_RelatedItems_IgnoreInventory_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  SELECT p.* FROM ixnotro_ProductRelatedItem r
    JOIN ixnotro_Product p ON p.ID = r.RelatedProductID
   WHERE r.ProductID = v_ID
   ORDER BY r.ID;
END //

-- Every product other than @ID that is not related to it yet.
CREATE PROCEDURE ixnotro_Product_NonRelatedItems_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  SELECT p.* FROM ixnotro_Product p
   WHERE p.ID <> v_ID
     AND NOT EXISTS (SELECT 1 FROM ixnotro_ProductRelatedItem r WHERE r.ProductID = v_ID AND r.RelatedProductID = p.ID)
   ORDER BY p.ProductName, p.ID;
END //

-- Relates @ItemID to @ID when both products exist and differ; an existing relation counts as done.
CREATE PROCEDURE ixnotro_Product_RelatedItem_i()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  DECLARE v_ItemID VARCHAR(50) DEFAULT @ItemID;
  INSERT INTO ixnotro_ProductRelatedItem (ProductID, RelatedProductID)
  SELECT a.ID, b.ID FROM ixnotro_Product a JOIN ixnotro_Product b
   WHERE a.ID = v_ID AND b.ID = v_ItemID AND a.ID <> b.ID
  ON DUPLICATE KEY UPDATE ProductID = ixnotro_ProductRelatedItem.ProductID;
END //

CREATE PROCEDURE ixnotro_Product_RelatedItem_d()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  DECLARE v_ItemID VARCHAR(50) DEFAULT @ItemID;
  DELETE FROM ixnotro_ProductRelatedItem WHERE ProductID = v_ID AND RelatedProductID = v_ItemID;
END //

-- ===== ProductType (+ type properties) =====

CREATE PROCEDURE ixnotro_ProductType_s()
BEGIN
  SELECT ID, ProductTypeName FROM ixnotro_ProductType WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_ProductType_All_s()
BEGIN
  SELECT ID, ProductTypeName FROM ixnotro_ProductType ORDER BY ProductTypeName, ID;
END //

CREATE PROCEDURE ixnotro_ProductType_i()
BEGIN
  INSERT INTO ixnotro_ProductType (ProductTypeName) VALUES (COALESCE(@ProductTypeName, ''));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_ProductType_u()
BEGIN
  UPDATE ixnotro_ProductType SET ProductTypeName = COALESCE(@ProductTypeName, '') WHERE ID = @ID;
END //

-- Deletes the type and its property list (products keep their ProductTypeID).
CREATE PROCEDURE ixnotro_ProductType_d()
BEGIN
  IF EXISTS (SELECT 1 FROM ixnotro_ProductType WHERE ID = @ID) THEN
    DELETE FROM ixnotro_ProductTypeProperty WHERE ProductTypeID = @ID;
  END IF;
  DELETE FROM ixnotro_ProductType WHERE ID = @ID;
END //

-- A row when a type of that name (trimmed, case-insensitive) exists.
CREATE PROCEDURE ixnotro_ProductType_Exists_s()
BEGIN
  DECLARE v_Name VARCHAR(255) DEFAULT TRIM(@ProductTypeName);
  SELECT ID, ProductTypeName FROM ixnotro_ProductType WHERE TRIM(ProductTypeName) = v_Name;
END //

CREATE PROCEDURE ixnotro_ProductType_Count_s()
BEGIN
  SELECT COUNT(*) AS ProductTypeCount FROM ixnotro_Product WHERE ProductTypeID = @ProductTypeID;
END //

-- The properties of type @ID in SortOrder (AddProperty takes the last row as the highest SortOrder).
CREATE PROCEDURE ixnotro_ProductType_Properties_s()
BEGIN
  SELECT p.ID, p.PropertyName, p.DisplayName, p.DisplayOnSite, p.DisplayToDropShipper, p.TypeCode, p.DefaultValue,
         p.CultureCode, tp.SortOrder, tp.ProductTypeID
    FROM ixnotro_ProductTypeProperty tp
    JOIN ixnotro_ProductProperty p ON p.ID = tp.ProductPropertyID
   WHERE tp.ProductTypeID = @ID
   ORDER BY tp.SortOrder, p.ID;
END //

-- The properties not yet on type @ID.
CREATE PROCEDURE ixnotro_ProductType_Available_Properties_s()
BEGIN
  SELECT p.ID, p.PropertyName, p.DisplayName, p.DisplayOnSite, p.DisplayToDropShipper, p.TypeCode, p.DefaultValue,
         p.CultureCode
    FROM ixnotro_ProductProperty p
   WHERE NOT EXISTS (SELECT 1 FROM ixnotro_ProductTypeProperty tp
                      WHERE tp.ProductTypeID = @ID AND tp.ProductPropertyID = p.ID)
   ORDER BY p.PropertyName, p.ID;
END //

-- Puts a property on a type when both exist; a property already on the type counts as done (keeps its place).
CREATE PROCEDURE ixnotro_ProductTypeProperty_i()
BEGIN
  INSERT INTO ixnotro_ProductTypeProperty (ProductTypeID, ProductPropertyID, SortOrder)
  SELECT t.ID, p.ID, COALESCE(@SortOrder, 0) FROM ixnotro_ProductType t JOIN ixnotro_ProductProperty p
   WHERE t.ID = @ProductTypeID AND p.ID = @ProductPropertyID
  ON DUPLICATE KEY UPDATE ProductTypeID = ixnotro_ProductTypeProperty.ProductTypeID;
END //

CREATE PROCEDURE ixnotro_ProductTypeProperty_d()
BEGIN
  DELETE FROM ixnotro_ProductTypeProperty WHERE ProductTypeID = @ProductTypeID AND ProductPropertyID = @ProductPropertyID;
END //

CREATE PROCEDURE ixnotro_ProductType_Property_u()
BEGIN
  UPDATE ixnotro_ProductTypeProperty SET SortOrder = COALESCE(@SortOrder, 0)
   WHERE ProductTypeID = @ProductTypeID AND ProductPropertyID = @ProductPropertyID;
END //

-- ===== ProductProperty (+ choices) =====

CREATE PROCEDURE ixnotro_ProductProperty_s()
BEGIN
  SELECT ID, PropertyName, DisplayName, DisplayOnSite, DisplayToDropShipper, TypeCode, DefaultValue, CultureCode
    FROM ixnotro_ProductProperty WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_ProductProperty_All_s()
BEGIN
  SELECT ID, PropertyName, DisplayName, DisplayOnSite, DisplayToDropShipper, TypeCode, DefaultValue, CultureCode
    FROM ixnotro_ProductProperty ORDER BY PropertyName, ID;
END //

CREATE PROCEDURE ixnotro_ProductProperty_i()
BEGIN
  INSERT INTO ixnotro_ProductProperty (PropertyName, DisplayName, DisplayOnSite, DisplayToDropShipper, TypeCode,
      DefaultValue, CultureCode)
  VALUES (COALESCE(@PropertyName, ''), COALESCE(@DisplayName, ''), IF(@DisplayOnSite <> 0, 1, 0),
      IF(@DisplayToDropShipper <> 0, 1, 0), COALESCE(@TypeCode, 1), COALESCE(@DefaultValue, ''),
      COALESCE(NULLIF(@CultureCode, ''), 'en-US'));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_ProductProperty_u()
BEGIN
  UPDATE ixnotro_ProductProperty SET
      PropertyName = COALESCE(@PropertyName, ''),
      DisplayName = COALESCE(@DisplayName, ''),
      DisplayOnSite = IF(@DisplayOnSite <> 0, 1, 0),
      DisplayToDropShipper = IF(@DisplayToDropShipper <> 0, 1, 0),
      TypeCode = COALESCE(@TypeCode, 1),
      DefaultValue = COALESCE(@DefaultValue, ''),
      CultureCode = COALESCE(NULLIF(@CultureCode, ''), 'en-US')
   WHERE ID = @ID;
END //

-- Deletes the property with its choices, its place on types and the products' values of it.
CREATE PROCEDURE ixnotro_ProductProperty_d()
BEGIN
  IF EXISTS (SELECT 1 FROM ixnotro_ProductProperty WHERE ID = @ID) THEN
    DELETE FROM ixnotro_ProductPropertyChoice WHERE PropertyID = @ID;
    DELETE FROM ixnotro_ProductTypeProperty WHERE ProductPropertyID = @ID;
    DELETE FROM ixnotro_ProductPropertyValue WHERE PropertyID = @ID;
  END IF;
  DELETE FROM ixnotro_ProductProperty WHERE ID = @ID;
END //

-- A row when a property of that name (trimmed, case-insensitive) exists.
CREATE PROCEDURE ixnotro_ProductProperty_Exists_s()
BEGIN
  DECLARE v_Name VARCHAR(255) DEFAULT TRIM(@PropertyName);
  SELECT ID, PropertyName FROM ixnotro_ProductProperty WHERE TRIM(PropertyName) = v_Name;
END //

-- The choices of property @ID (sent as text) in SortOrder (AddChoice takes the last row as the highest).
CREATE PROCEDURE ixnotro_ProductPropertyChoicesForProperty_s()
BEGIN
  DECLARE v_ID INT DEFAULT CAST(NULLIF(TRIM(@ID), '') AS SIGNED);
  SELECT ID, PropertyID, ChoiceName, SortOrder FROM ixnotro_ProductPropertyChoice
   WHERE PropertyID = v_ID ORDER BY SortOrder, ID;
END //

-- Adds a choice to an existing property; NewID 0 when the property does not exist.
CREATE PROCEDURE ixnotro_ProductPropertyChoice_i()
BEGIN
  INSERT INTO ixnotro_ProductPropertyChoice (PropertyID, ChoiceName, SortOrder)
  SELECT p.ID, COALESCE(@ChoiceName, ''), COALESCE(@SortOrder, 0) FROM ixnotro_ProductProperty p
   WHERE p.ID = @ProductPropertyID;
  SELECT IF(ROW_COUNT() > 0, LAST_INSERT_ID(), 0) AS NewID;
END //

CREATE PROCEDURE ixnotro_ProductPropertyChoice_u()
BEGIN
  UPDATE ixnotro_ProductPropertyChoice SET SortOrder = COALESCE(@SortOrder, 0) WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_ProductPropertyChoice_d()
BEGIN
  DELETE FROM ixnotro_ProductPropertyChoice WHERE ID = @ID;
END //

-- ===== ProductPropertyValue =====

-- No row when the product has no value of the property (the Core then falls back to the property's default).
CREATE PROCEDURE ixnotro_ProductPropertyValue_s()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  SELECT ProductID, PropertyID, PropertyValue FROM ixnotro_ProductPropertyValue
   WHERE ProductID = v_ProductID AND PropertyID = @PropertyID;
END //

-- The only writer of the values: insert-or-update.
CREATE PROCEDURE ixnotro_ProductPropertyValue_u()
BEGIN
  INSERT INTO ixnotro_ProductPropertyValue (ProductID, PropertyID, PropertyValue)
  VALUES (COALESCE(@ProductID, ''), COALESCE(@PropertyID, 0), COALESCE(@PropertyValue, ''))
  ON DUPLICATE KEY UPDATE PropertyValue = VALUES(PropertyValue);
END //

CREATE PROCEDURE ixnotro_ProductPropertyValues_ForProduct_s()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  SELECT ProductID, PropertyID, PropertyValue FROM ixnotro_ProductPropertyValue
   WHERE ProductID = v_ProductID ORDER BY PropertyID;
END //

-- ===== Manufacturer =====

CREATE PROCEDURE ixnotro_Manufacturer_s()
BEGIN
  SELECT ID, DisplayName, EmailAddress, Address FROM ixnotro_Manufacturer WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_Manufacturers_s()
BEGIN
  SELECT ID, DisplayName, EmailAddress, Address FROM ixnotro_Manufacturer ORDER BY DisplayName, ID;
END //

-- Names from @StartCharacter (ContactServices sends a NUL character for "!": everything before the letters) up to,
-- not including, @EndCharacter; an empty @EndCharacter means no upper bound, and @EndCharacter = @StartCharacter
-- means the names that start with it.
CREATE PROCEDURE ixnotro_Manufacturers_Alphabetical_s()
BEGIN
  DECLARE v_Start VARCHAR(20) DEFAULT COALESCE(@StartCharacter, '');
  DECLARE v_End VARCHAR(20) DEFAULT COALESCE(@EndCharacter, '');
  SELECT ID, DisplayName, EmailAddress, Address FROM ixnotro_Manufacturer
   WHERE DisplayName >= v_Start
     AND (v_End = '' OR DisplayName < v_End
          OR (v_End = v_Start AND LEFT(DisplayName, CHAR_LENGTH(v_Start)) = v_Start))
   ORDER BY DisplayName, ID;
END //

-- 26 result sets, A to Z, each one row whose first cell is the number of names starting with that letter.
CREATE PROCEDURE ixnotro_Manufacturers_AlphabeticalCount_s()
BEGIN
  DECLARE v_Code INT DEFAULT 65;
  DECLARE v_Letter VARCHAR(1);
  WHILE v_Code <= 90 DO
    SET v_Letter = CHAR(v_Code);
    SELECT COUNT(*) AS LetterCount, v_Letter AS Letter FROM ixnotro_Manufacturer WHERE LEFT(DisplayName, 1) = v_Letter;
    SET v_Code = v_Code + 1;
  END WHILE;
END //

CREATE PROCEDURE ixnotro_Manufacturer_i()
BEGIN
  INSERT INTO ixnotro_Manufacturer (DisplayName, EmailAddress, Address)
  VALUES (COALESCE(@DisplayName, ''), COALESCE(@EmailAddress, ''), @Address);
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_Manufacturer_u()
BEGIN
  UPDATE ixnotro_Manufacturer SET DisplayName = COALESCE(@DisplayName, ''), EmailAddress = COALESCE(@EmailAddress, ''),
         Address = @Address
   WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_Manufacturer_d()
BEGIN
  DELETE FROM ixnotro_Manufacturer WHERE ID = @ID;
END //

-- ===== Vendor (@ID arrives as text in Vendor_u) =====

CREATE PROCEDURE ixnotro_Vendor_s()
BEGIN
  SELECT ID, DisplayName, EmailAddress, Address FROM ixnotro_Vendor WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_Vendors_s()
BEGIN
  SELECT ID, DisplayName, EmailAddress, Address FROM ixnotro_Vendor ORDER BY DisplayName, ID;
END //

-- Same range rules as Manufacturers_Alphabetical_s.
CREATE PROCEDURE ixnotro_Vendors_Alphabetical_s()
BEGIN
  DECLARE v_Start VARCHAR(20) DEFAULT COALESCE(@StartCharacter, '');
  DECLARE v_End VARCHAR(20) DEFAULT COALESCE(@EndCharacter, '');
  SELECT ID, DisplayName, EmailAddress, Address FROM ixnotro_Vendor
   WHERE DisplayName >= v_Start
     AND (v_End = '' OR DisplayName < v_End
          OR (v_End = v_Start AND LEFT(DisplayName, CHAR_LENGTH(v_Start)) = v_Start))
   ORDER BY DisplayName, ID;
END //

CREATE PROCEDURE ixnotro_Vendors_AlphabeticalCount_s()
BEGIN
  DECLARE v_Code INT DEFAULT 65;
  DECLARE v_Letter VARCHAR(1);
  WHILE v_Code <= 90 DO
    SET v_Letter = CHAR(v_Code);
    SELECT COUNT(*) AS LetterCount, v_Letter AS Letter FROM ixnotro_Vendor WHERE LEFT(DisplayName, 1) = v_Letter;
    SET v_Code = v_Code + 1;
  END WHILE;
END //

CREATE PROCEDURE ixnotro_Vendor_i()
BEGIN
  INSERT INTO ixnotro_Vendor (DisplayName, EmailAddress, Address)
  VALUES (COALESCE(@DisplayName, ''), COALESCE(@EmailAddress, ''), @Address);
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_Vendor_u()
BEGIN
  DECLARE v_ID INT DEFAULT CAST(NULLIF(TRIM(@ID), '') AS SIGNED);
  UPDATE ixnotro_Vendor SET DisplayName = COALESCE(@DisplayName, ''), EmailAddress = COALESCE(@EmailAddress, ''),
         Address = @Address
   WHERE ID = v_ID;
END //

CREATE PROCEDURE ixnotro_Vendor_d()
BEGIN
  DELETE FROM ixnotro_Vendor WHERE ID = @ID;
END //

-- ===== WishList =====

-- Adds an existing product to a user's wish list; a product already on it counts as done.
CREATE PROCEDURE ixnotro_WishList_i()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  INSERT INTO ixnotro_WishList (UserID, ProductID)
  SELECT @UserID, p.ID FROM ixnotro_Product p WHERE p.ID = v_ProductID AND @UserID IS NOT NULL
  ON DUPLICATE KEY UPDATE UserID = ixnotro_WishList.UserID;
END //

CREATE PROCEDURE ixnotro_WishList_d()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  DELETE FROM ixnotro_WishList WHERE UserID = @UserID AND ProductID = v_ProductID;
END //

-- The user's wish list in the order added: UserID, ProductID, DateAdded, then the product's columns.
CREATE PROCEDURE ixnotro_WishList_ForUser_s()
BEGIN
  SELECT w.UserID, w.ProductID, w.DateAdded, p.*
    FROM ixnotro_WishList w
    JOIN ixnotro_Product p ON p.ID = w.ProductID
   WHERE w.UserID = @UserID
   ORDER BY w.ID;
END //

DELIMITER ;
