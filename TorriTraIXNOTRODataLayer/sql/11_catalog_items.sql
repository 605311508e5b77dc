-- Catalog, part 2: product choices (+ items, + product link), inventory keys and quantities, extra product images,
-- downloadable files (+ download keys), reviews, volume prices.
-- Loaded after 00_database.sql and 10_catalog.sql (see 00_database.sql for the conventions). The procedures also read
-- ixnotro_Product (10_catalog.sql) and ixnotro_Order (30_orders.sql); MariaDB resolves them at call time.

-- ---------------------------------------------------------------------------------------------------------------
-- Tables
-- No column here may come back NULL: the Core casts them (CType/CInt/CDec) and the XML export writes them with
-- WriteElementString, which throws on DBNull. Every column is NOT NULL with a default.
-- ---------------------------------------------------------------------------------------------------------------

-- A product choice (option). TypeCode = ProductChoiceType (1 text, 2 multiple choice, 8 radio list, 9 html,
-- 21-23 accessories). A shared choice (Shared = 1) is linked to several products; others belong to one product.
CREATE TABLE ixnotro_ProductChoices (
  ID           INT          NOT NULL AUTO_INCREMENT,
  PropertyName VARCHAR(255) NOT NULL DEFAULT '',
  DisplayName  VARCHAR(255) NOT NULL DEFAULT '',
  TypeCode     INT          NOT NULL DEFAULT 1,
  `Shared`     INT          NOT NULL DEFAULT 0,
  TextRows     INT          NOT NULL DEFAULT 0,
  TextColumns  INT          NOT NULL DEFAULT 0,
  TextWrap     INT          NOT NULL DEFAULT 0,
  Html         MEDIUMTEXT   NOT NULL DEFAULT '',
  PRIMARY KEY (ID),
  KEY IX_ProductChoices_Shared (`Shared`)
) ENGINE=InnoDB;

-- The items (values) of a choice. Their IDs make up inventory keys ("5-9-12": the item IDs in ascending order).
CREATE TABLE ixnotro_ProductChoiceItems (
  ID                     INT           NOT NULL AUTO_INCREMENT,
  ChoiceID               INT           NOT NULL,
  DisplayText            VARCHAR(255)  NOT NULL DEFAULT '',
  DisplayValue           VARCHAR(255)  NOT NULL DEFAULT '',
  SortOrder              INT           NOT NULL DEFAULT 1,
  Selected               INT           NOT NULL DEFAULT 0,
  ImageURL               VARCHAR(512)  NOT NULL DEFAULT '',
  PriceAdjustment        DECIMAL(19,4) NOT NULL DEFAULT 0,
  CostAdjustment         DECIMAL(19,4) NOT NULL DEFAULT 0,
  ShippingCostAdjustment DECIMAL(19,4) NOT NULL DEFAULT 0,
  WeightAdjustment       DECIMAL(19,4) NOT NULL DEFAULT 0,
  NullItem               INT           NOT NULL DEFAULT 0,
  PRIMARY KEY (ID),
  KEY IX_ProductChoiceItems_ChoiceID (ChoiceID, SortOrder)
) ENGINE=InnoDB;

-- The choices of a product, in SortOrder (1 = top: CatalogServices.Products.MoveProductChoiceUp).
CREATE TABLE ixnotro_ProductXProductChoices (
  ProductID       VARCHAR(50) NOT NULL,
  ProductChoiceID INT         NOT NULL,
  SortOrder       INT         NOT NULL DEFAULT 1,
  PRIMARY KEY (ProductID, ProductChoiceID),
  KEY IX_ProductXProductChoices_Choice (ProductChoiceID)
) ENGINE=InnoDB;

-- Stock per inventory key of a product (keys built by ProductChoices.GenerateInventoryKeyForItemIDs). The product's
-- own stock is ixnotro_Product.InventoryAvailableQty.
CREATE TABLE ixnotro_ProductInventory (
  ProductID    VARCHAR(50)  NOT NULL,
  InventoryKey VARCHAR(255) NOT NULL,
  Qty          INT          NOT NULL DEFAULT 0,
  SKU          VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (ProductID, InventoryKey)
) ENGINE=InnoDB;

-- Extra images of a product. The id is ImageID: ProductImage_ByProduct_s is read by that name (XML export) and
-- ProductImage_u takes it as @ImageID.
CREATE TABLE ixnotro_ProductImage (
  ImageID   INT          NOT NULL AUTO_INCREMENT,
  ProductID VARCHAR(50)  NOT NULL,
  FileName  VARCHAR(512) NOT NULL DEFAULT '',
  Caption   VARCHAR(1024) NOT NULL DEFAULT '',
  PRIMARY KEY (ImageID),
  KEY IX_ProductImage_ProductID (ProductID)
) ENGINE=InnoDB;

-- Downloadable files of a product. FileID is a GUID string made by the Core (CatalogServices.Files.AddNewFileDownload).
-- The file on disk is files\<ProductID>_<FileName>.config.
CREATE TABLE ixnotro_ProductFiles (
  FileID           VARCHAR(50)  NOT NULL,
  ProductID        VARCHAR(50)  NOT NULL,
  AvailableMinutes INT          NOT NULL DEFAULT 0,
  MaxDownloads     INT          NOT NULL DEFAULT 0,
  FileName         VARCHAR(255) NOT NULL DEFAULT '',
  Title            VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (FileID),
  KEY IX_ProductFiles_ProductID (ProductID)
) ENGINE=InnoDB;

-- One row per (order download key, file): made when an order is received (OrderServices.GenerateDownloadKeysForOrder);
-- DownloadKey is the order's DownloadKey GUID (ixnotro_Order.DownloadKey). Downloads counts the recorded downloads.
CREATE TABLE ixnotro_DownloadKeys (
  DownloadKey  VARCHAR(50) NOT NULL,
  FileID       VARCHAR(50) NOT NULL,
  Downloads    INT         NOT NULL DEFAULT 0,
  PurchaseDate DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (DownloadKey, FileID),
  KEY IX_DownloadKeys_FileID (FileID)
) ENGINE=InnoDB;

CREATE TABLE ixnotro_ProductReview (
  ID          INT         NOT NULL AUTO_INCREMENT,
  ProductID   VARCHAR(50) NOT NULL,
  UserID      INT         NOT NULL DEFAULT 0,
  ReviewDate  DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Rating      INT         NOT NULL DEFAULT 0,
  Karma       INT         NOT NULL DEFAULT 0,
  Description TEXT        NOT NULL DEFAULT '',
  Approved    INT         NOT NULL DEFAULT 0,
  PRIMARY KEY (ID),
  KEY IX_ProductReview_ProductID (ProductID),
  KEY IX_ProductReview_UserID (UserID),
  KEY IX_ProductReview_Approved (Approved)
) ENGINE=InnoDB;

-- Quantity price breaks: from Qty items on, the unit price is Price.
CREATE TABLE ixnotro_ProductVolumeDiscounts (
  ID        INT           NOT NULL AUTO_INCREMENT,
  ProductID VARCHAR(50)   NOT NULL,
  Qty       INT           NOT NULL DEFAULT 0,
  Price     DECIMAL(19,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (ID),
  KEY IX_ProductVolumeDiscounts_Product (ProductID, Qty)
) ENGINE=InnoDB;

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures
-- String parameters compared with columns are first copied into local variables (as in 10_catalog.sql): a local
-- takes the database collation, so a comparison never mixes the connection's collation with the table's.
-- Affected rows: MariaDB reports for a CALL the rows of all its statements together, so a procedure that also
-- changes dependent rows does so only when its main row exists (an unknown id reports 0).
-- Inserts of child rows (images, files, reviews, volume prices, inventory keys, links, items) insert nothing when
-- the owning product / choice does not exist; those read by NewID then return 0 (the Core tests NewID > 0), never
-- a stale LAST_INSERT_ID() of an earlier call on the same pooled connection.
-- ---------------------------------------------------------------------------------------------------------------

DELIMITER //

-- ===== ProductChoice =====

CREATE PROCEDURE ixnotro_ProductChoices_s()
BEGIN
  SELECT ID, PropertyName, DisplayName, TypeCode, `Shared`, TextRows, TextColumns, TextWrap, Html
    FROM ixnotro_ProductChoices WHERE ID = @ID;
END //

-- The shared choices (the list a choice can be picked from for another product).
CREATE PROCEDURE ixnotro_ProductChoices_Shared_s()
BEGIN
  SELECT ID, PropertyName, DisplayName, TypeCode, `Shared`, TextRows, TextColumns, TextWrap, Html
    FROM ixnotro_ProductChoices WHERE `Shared` = 1
   ORDER BY PropertyName, ID;
END //

CREATE PROCEDURE ixnotro_ProductChoices_i()
BEGIN
  INSERT INTO ixnotro_ProductChoices (PropertyName, DisplayName, TypeCode, `Shared`, TextRows, TextColumns, TextWrap,
      Html)
  VALUES (COALESCE(@PropertyName, ''), COALESCE(@DisplayName, ''), COALESCE(@TypeCode, 1), IF(@Shared <> 0, 1, 0),
      COALESCE(@TextRows, 0), COALESCE(@TextColumns, 0), IF(@TextWrap <> 0, 1, 0), COALESCE(@Html, ''));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_ProductChoices_u()
BEGIN
  UPDATE ixnotro_ProductChoices SET
      PropertyName = COALESCE(@PropertyName, ''),
      DisplayName = COALESCE(@DisplayName, ''),
      TypeCode = COALESCE(@TypeCode, 1),
      `Shared` = IF(@Shared <> 0, 1, 0),
      TextRows = COALESCE(@TextRows, 0),
      TextColumns = COALESCE(@TextColumns, 0),
      TextWrap = IF(@TextWrap <> 0, 1, 0),
      Html = COALESCE(@Html, '')
   WHERE ID = @ID;
END //

-- Deletes the choice with its items and its links to products.
CREATE PROCEDURE ixnotro_ProductChoices_d()
BEGIN
  DECLARE v_ID INT DEFAULT @ID;
  IF EXISTS (SELECT 1 FROM ixnotro_ProductChoices WHERE ID = v_ID) THEN
    DELETE FROM ixnotro_ProductChoiceItems WHERE ChoiceID = v_ID;
    DELETE FROM ixnotro_ProductXProductChoices WHERE ProductChoiceID = v_ID;
  END IF;
  DELETE FROM ixnotro_ProductChoices WHERE ID = v_ID;
END //

-- The choices of product @ID: table 0 the choices in the product's SortOrder (SortOrder of the link), table 1 the
-- items of all of them (the Core picks each choice's items with a DataView on ChoiceID, sorted by SortOrder).
CREATE PROCEDURE ixnotro_ProductChoices_ForProduct_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  SELECT c.ID, c.PropertyName, c.DisplayName, c.TypeCode, c.`Shared`, c.TextRows, c.TextColumns, c.TextWrap, c.Html,
         x.SortOrder
    FROM ixnotro_ProductXProductChoices x
    JOIN ixnotro_ProductChoices c ON c.ID = x.ProductChoiceID
   WHERE x.ProductID = v_ID
   ORDER BY x.SortOrder, c.ID;
  SELECT i.ID, i.ChoiceID, i.DisplayText, i.DisplayValue, i.SortOrder, i.Selected, i.ImageURL, i.PriceAdjustment,
         i.CostAdjustment, i.ShippingCostAdjustment, i.WeightAdjustment, i.NullItem
    FROM ixnotro_ProductXProductChoices x
    JOIN ixnotro_ProductChoiceItems i ON i.ChoiceID = x.ProductChoiceID
   WHERE x.ProductID = v_ID
   ORDER BY x.SortOrder, i.ChoiceID, i.SortOrder, i.ID;
END //

-- ===== ProductChoiceItem =====

CREATE PROCEDURE ixnotro_ProductChoices_Item_s()
BEGIN
  SELECT ID, ChoiceID, DisplayText, DisplayValue, SortOrder, Selected, ImageURL, PriceAdjustment, CostAdjustment,
         ShippingCostAdjustment, WeightAdjustment, NullItem
    FROM ixnotro_ProductChoiceItems WHERE ID = @ID;
END //

-- The items of choice @ID in SortOrder (MoveUp/MoveDown walk this list).
CREATE PROCEDURE ixnotro_ProductChoices_Item_ForChoice_s()
BEGIN
  SELECT ID, ChoiceID, DisplayText, DisplayValue, SortOrder, Selected, ImageURL, PriceAdjustment, CostAdjustment,
         ShippingCostAdjustment, WeightAdjustment, NullItem
    FROM ixnotro_ProductChoiceItems WHERE ChoiceID = @ID
   ORDER BY SortOrder, ID;
END //

-- The items of every choice of product @ID, one table, in the product's choice order.
CREATE PROCEDURE ixnotro_ProductChoices_Item_ForProduct_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  SELECT i.ID, i.ChoiceID, i.DisplayText, i.DisplayValue, i.SortOrder, i.Selected, i.ImageURL, i.PriceAdjustment,
         i.CostAdjustment, i.ShippingCostAdjustment, i.WeightAdjustment, i.NullItem
    FROM ixnotro_ProductXProductChoices x
    JOIN ixnotro_ProductChoiceItems i ON i.ChoiceID = x.ProductChoiceID
   WHERE x.ProductID = v_ID
   ORDER BY x.SortOrder, i.ChoiceID, i.SortOrder, i.ID;
END //

-- An item of an existing choice (@choiceID); none (NewID 0) for an unknown choice.
CREATE PROCEDURE ixnotro_ProductChoices_Item_i()
BEGIN
  INSERT INTO ixnotro_ProductChoiceItems (ChoiceID, DisplayText, DisplayValue, SortOrder, Selected, ImageURL,
      PriceAdjustment, CostAdjustment, ShippingCostAdjustment, WeightAdjustment, NullItem)
  SELECT c.ID, COALESCE(@DisplayText, ''), COALESCE(@DisplayValue, ''), COALESCE(@SortOrder, 1),
      IF(@Selected <> 0, 1, 0), COALESCE(@imageURL, ''), COALESCE(NULLIF(@priceAdjustment, ''), 0),
      COALESCE(NULLIF(@costAdjustment, ''), 0), COALESCE(NULLIF(@ShippingCostAdjustment, ''), 0),
      COALESCE(NULLIF(@WeightAdjustment, ''), 0), IF(@NullItem <> 0, 1, 0)
    FROM ixnotro_ProductChoices c WHERE c.ID = @choiceID;
  SELECT IF(ROW_COUNT() > 0, LAST_INSERT_ID(), 0) AS NewID;
END //

CREATE PROCEDURE ixnotro_ProductChoices_Item_u()
BEGIN
  UPDATE ixnotro_ProductChoiceItems SET
      ChoiceID = COALESCE(@choiceID, ChoiceID),
      DisplayText = COALESCE(@DisplayText, ''),
      DisplayValue = COALESCE(@DisplayValue, ''),
      SortOrder = COALESCE(@SortOrder, 1),
      Selected = IF(@Selected <> 0, 1, 0),
      ImageURL = COALESCE(@imageURL, ''),
      PriceAdjustment = COALESCE(NULLIF(@priceAdjustment, ''), 0),
      CostAdjustment = COALESCE(NULLIF(@costAdjustment, ''), 0),
      ShippingCostAdjustment = COALESCE(NULLIF(@ShippingCostAdjustment, ''), 0),
      WeightAdjustment = COALESCE(NULLIF(@WeightAdjustment, ''), 0),
      NullItem = IF(@NullItem <> 0, 1, 0)
   WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_ProductChoices_Item_SortOrder_u()
BEGIN
  UPDATE ixnotro_ProductChoiceItems SET SortOrder = COALESCE(@SortOrder, 1) WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_ProductChoices_Item_d()
BEGIN
  DELETE FROM ixnotro_ProductChoiceItems WHERE ID = @ID;
END //

-- ===== ProductXProductChoice =====

-- Links an existing choice to an existing product, as its last choice (SortOrder = highest + 1, starting at 1).
-- A link that already exists is left as it is and counts as done (found by ON DUPLICATE KEY UPDATE).
CREATE PROCEDURE ixnotro_ProductXProductChoices_i()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  DECLARE v_Next INT DEFAULT
    (SELECT COALESCE(MAX(SortOrder), 0) + 1 FROM ixnotro_ProductXProductChoices WHERE ProductID = v_ProductID);
  INSERT INTO ixnotro_ProductXProductChoices (ProductID, ProductChoiceID, SortOrder)
  SELECT p.ID, c.ID, v_Next FROM ixnotro_Product p JOIN ixnotro_ProductChoices c
   WHERE p.ID = v_ProductID AND c.ID = @ProductChoiceID
  ON DUPLICATE KEY UPDATE SortOrder = ixnotro_ProductXProductChoices.SortOrder;
END //

CREATE PROCEDURE ixnotro_ProductXProductChoices_u()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  UPDATE ixnotro_ProductXProductChoices SET SortOrder = COALESCE(@SortOrder, 1)
   WHERE ProductID = v_ProductID AND ProductChoiceID = @ProductChoiceID;
END //

-- Unlinks the choice from the product (the choice itself stays); the product's later choices move up one place,
-- so its SortOrders stay 1..n.
CREATE PROCEDURE ixnotro_ProductXProductChoices_d()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  DECLARE v_SortOrder INT DEFAULT (SELECT SortOrder FROM ixnotro_ProductXProductChoices
                                     WHERE ProductID = v_ProductID AND ProductChoiceID = @ProductChoiceID);
  IF v_SortOrder IS NOT NULL THEN
    UPDATE ixnotro_ProductXProductChoices SET SortOrder = SortOrder - 1
     WHERE ProductID = v_ProductID AND SortOrder > v_SortOrder;
  END IF;
  DELETE FROM ixnotro_ProductXProductChoices WHERE ProductID = v_ProductID AND ProductChoiceID = @ProductChoiceID;
END //

-- ===== ProductInventory (keys) and product quantities =====

-- The inventory keys of product @ID (read: ProductID, InventoryKey, Qty, SKU).
CREATE PROCEDURE ixnotro_ProductInventory_ForProduct_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  SELECT ProductID, InventoryKey, Qty, SKU FROM ixnotro_ProductInventory
   WHERE ProductID = v_ID ORDER BY InventoryKey;
END //

-- A new key of an existing product; nothing (0 rows: False) for an unknown product, an empty key or a key the
-- product already has (ProductInventory_u changes that one).
CREATE PROCEDURE ixnotro_ProductInventory_i()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  DECLARE v_Key VARCHAR(255) DEFAULT TRIM(COALESCE(@InventoryKey, ''));
  INSERT INTO ixnotro_ProductInventory (ProductID, InventoryKey, Qty, SKU)
  SELECT p.ID, v_Key, COALESCE(@Qty, 0), COALESCE(@SKU, '') FROM ixnotro_Product p
   WHERE p.ID = v_ProductID AND v_Key <> ''
     AND NOT EXISTS (SELECT 1 FROM ixnotro_ProductInventory i WHERE i.ProductID = v_ProductID AND i.InventoryKey = v_Key);
END //

-- Sets the quantity and SKU of one key (all four values are sent each time).
CREATE PROCEDURE ixnotro_ProductInventory_u()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  DECLARE v_Key VARCHAR(255) DEFAULT TRIM(COALESCE(@InventoryKey, ''));
  UPDATE ixnotro_ProductInventory SET Qty = COALESCE(@Qty, 0), SKU = COALESCE(@SKU, '')
   WHERE ProductID = v_ProductID AND InventoryKey = v_Key;
END //

-- Removes every key of product @ID (the product's own quantity is left alone).
CREATE PROCEDURE ixnotro_ProductInventory_ForProduct_d()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  DELETE FROM ixnotro_ProductInventory WHERE ProductID = v_ID;
END //

-- Adds @Adjustment (negative to take stock away) to one key's quantity.
CREATE PROCEDURE ixnotro_Product_InventoryKeyAdjustment_u()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  DECLARE v_Key VARCHAR(255) DEFAULT TRIM(COALESCE(@InventoryKey, ''));
  UPDATE ixnotro_ProductInventory SET Qty = Qty + COALESCE(@Adjustment, 0)
   WHERE ProductID = v_ProductID AND InventoryKey = v_Key;
END //

-- Adds @Adjustment (negative to take stock away) to the product's own quantity.
CREATE PROCEDURE ixnotro_Product_InventoryAdjustment_u()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  UPDATE ixnotro_Product SET InventoryAvailableQty = InventoryAvailableQty + COALESCE(@Adjustment, 0)
   WHERE ID = v_ProductID;
END //

-- Sets the product's own quantity to @Qty (a level, not a change).
CREATE PROCEDURE ixnotro_Product_InventorySet_u()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  UPDATE ixnotro_Product SET InventoryAvailableQty = COALESCE(@Qty, 0) WHERE ID = v_ProductID;
END //

-- The low-stock report (CatalogServices.ProductInventory.EmailLowStockReport). Only products whose stock is tracked
-- (InventoryNotAvailableStatus other than 1 = Available, which keeps a product available whatever its stock).
-- Table 0: products without inventory keys whose quantity is at or below their low-stock notice (the Core's
-- EvaluateInventoryStatus treats quantity <= notice as not available): ID, ProductName, InventoryAvailableQty.
-- Table 1: inventory keys at or below their product's notice: ID, ProductName, InventoryKey, SKU, Qty.
CREATE PROCEDURE ixnotro_Products_LowStock_s()
BEGIN
  SELECT p.ID, p.ProductName, p.InventoryAvailableQty
    FROM ixnotro_Product p
   WHERE p.InventoryNotAvailableStatus <> 1
     AND p.InventoryAvailableQty <= p.InventoryLowStockNotice
     AND NOT EXISTS (SELECT 1 FROM ixnotro_ProductInventory i WHERE i.ProductID = p.ID)
   ORDER BY p.ProductName, p.ID;
  SELECT p.ID, p.ProductName, i.InventoryKey, i.SKU, i.Qty
    FROM ixnotro_ProductInventory i
    JOIN ixnotro_Product p ON p.ID = i.ProductID
   WHERE p.InventoryNotAvailableStatus <> 1
     AND i.Qty <= p.InventoryLowStockNotice
   ORDER BY p.ProductName, p.ID, i.InventoryKey;
END //

-- ===== ProductImage =====

CREATE PROCEDURE ixnotro_ProductImage_s()
BEGIN
  SELECT ImageID, ProductID, FileName, Caption FROM ixnotro_ProductImage WHERE ImageID = @ID;
END //

-- The extra images of a product in the order added (read: ImageID, ProductID, FileName, Caption).
CREATE PROCEDURE ixnotro_ProductImage_ByProduct_s()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  SELECT ImageID, ProductID, FileName, Caption FROM ixnotro_ProductImage
   WHERE ProductID = v_ProductID ORDER BY ImageID;
END //

-- An image of an existing product; none (NewID 0) for an unknown product.
CREATE PROCEDURE ixnotro_ProductImage_i()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  INSERT INTO ixnotro_ProductImage (ProductID, FileName, Caption)
  SELECT p.ID, COALESCE(@FileName, ''), COALESCE(@Caption, '') FROM ixnotro_Product p WHERE p.ID = v_ProductID;
  SELECT IF(ROW_COUNT() > 0, LAST_INSERT_ID(), 0) AS NewID;
END //

-- Keyed by @ImageID (not @ID).
CREATE PROCEDURE ixnotro_ProductImage_u()
BEGIN
  UPDATE ixnotro_ProductImage SET
      ProductID = COALESCE(NULLIF(@ProductID, ''), ProductID),
      FileName = COALESCE(@FileName, ''),
      Caption = COALESCE(@Caption, '')
   WHERE ImageID = @ImageID;
END //

CREATE PROCEDURE ixnotro_ProductImage_d()
BEGIN
  DELETE FROM ixnotro_ProductImage WHERE ImageID = @ID;
END //

-- ===== ProductFiles / DownloadKeys =====

-- The files of product @ID (read: FileID, ProductID, AvailableMinutes, MaxDownloads, FileName, Title).
CREATE PROCEDURE ixnotro_ProductFiles_ByProduct_s()
BEGIN
  DECLARE v_ID VARCHAR(50) DEFAULT @ID;
  SELECT FileID, ProductID, AvailableMinutes, MaxDownloads, FileName, Title FROM ixnotro_ProductFiles
   WHERE ProductID = v_ID ORDER BY Title, FileName, FileID;
END //

-- A file of an existing product under the caller's @FileID. Exactly one row on success; nothing (False) for an
-- unknown product, an empty FileID or a FileID already used.
CREATE PROCEDURE ixnotro_ProductFiles_i()
BEGIN
  DECLARE v_FileID VARCHAR(50) DEFAULT TRIM(COALESCE(@FileID, ''));
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  INSERT INTO ixnotro_ProductFiles (FileID, ProductID, AvailableMinutes, MaxDownloads, FileName, Title)
  SELECT v_FileID, p.ID, COALESCE(@AvailableMinutes, 0), COALESCE(@MaxDownloads, 0), COALESCE(@FileName, ''),
      COALESCE(@Title, '')
    FROM ixnotro_Product p
   WHERE p.ID = v_ProductID AND v_FileID <> ''
     AND NOT EXISTS (SELECT 1 FROM ixnotro_ProductFiles f WHERE f.FileID = v_FileID);
END //

CREATE PROCEDURE ixnotro_ProductFiles_GetFileName_s()
BEGIN
  DECLARE v_FileID VARCHAR(50) DEFAULT @FileID;
  SELECT FileName FROM ixnotro_ProductFiles WHERE FileID = v_FileID;
END //

-- Deletes the file record and the download keys made for it (the caller ignores the count).
CREATE PROCEDURE ixnotro_ProductFiles_d()
BEGIN
  DECLARE v_FileID VARCHAR(50) DEFAULT @FileID;
  IF EXISTS (SELECT 1 FROM ixnotro_ProductFiles WHERE FileID = v_FileID) THEN
    DELETE FROM ixnotro_DownloadKeys WHERE FileID = v_FileID;
  END IF;
  DELETE FROM ixnotro_ProductFiles WHERE FileID = v_FileID;
END //

-- Gives the order's download key access to an existing file. Exactly one row on success; nothing (False) for an
-- empty key, an unknown file, or a key that already has the file (an order listing the product twice).
CREATE PROCEDURE ixnotro_DownloadKeys_i()
BEGIN
  DECLARE v_Key VARCHAR(50) DEFAULT TRIM(COALESCE(@DownloadKey, ''));
  DECLARE v_FileID VARCHAR(50) DEFAULT @FileID;
  INSERT INTO ixnotro_DownloadKeys (DownloadKey, FileID, Downloads, PurchaseDate)
  SELECT v_Key, f.FileID, COALESCE(@Downloads, 0), COALESCE(NULLIF(@PurchaseDate, ''), NOW())
    FROM ixnotro_ProductFiles f
   WHERE f.FileID = v_FileID AND v_Key <> ''
     AND NOT EXISTS (SELECT 1 FROM ixnotro_DownloadKeys k WHERE k.DownloadKey = v_Key AND k.FileID = v_FileID);
END //

-- The files a download key gives access to, with the key's use so far: DownloadKey, FileID, ProductID, FileName,
-- Title, AvailableMinutes, MaxDownloads, Downloads, PurchaseDate.
CREATE PROCEDURE ixnotro_ProductFiles_GetDownloadByKey_s()
BEGIN
  DECLARE v_Key VARCHAR(50) DEFAULT @DownloadKey;
  SELECT k.DownloadKey, f.FileID, f.ProductID, f.FileName, f.Title, f.AvailableMinutes, f.MaxDownloads,
         k.Downloads, k.PurchaseDate
    FROM ixnotro_DownloadKeys k
    JOIN ixnotro_ProductFiles f ON f.FileID = k.FileID
   WHERE k.DownloadKey = v_Key
   ORDER BY f.ProductID, f.Title, f.FileName, f.FileID;
END //

-- Records one download of the file under the key: exactly one row, or none for an unknown key or file.
CREATE PROCEDURE ixnotro_ProductFiles_u()
BEGIN
  DECLARE v_Key VARCHAR(50) DEFAULT @DownloadKey;
  DECLARE v_FileID VARCHAR(50) DEFAULT @FileID;
  UPDATE ixnotro_DownloadKeys SET Downloads = Downloads + 1 WHERE DownloadKey = v_Key AND FileID = v_FileID;
END //

-- The payment status of the order that owns download key @Key (no row: the Core reads -1).
CREATE PROCEDURE ixnotro_DownloadKey_GetPaymentStatus_s()
BEGIN
  DECLARE v_Key VARCHAR(50) DEFAULT TRIM(COALESCE(@Key, ''));
  SELECT o.PaymentStatus FROM ixnotro_Order o
   WHERE o.DownloadKey = v_Key AND v_Key <> ''
   ORDER BY o.id LIMIT 1;
END //

-- ===== ProductReview =====
-- Lists are newest first; reviews of the same date in the order written.

CREATE PROCEDURE ixnotro_ProductReview_s()
BEGIN
  SELECT ID, ProductID, UserID, ReviewDate, Rating, Karma, Description, Approved FROM ixnotro_ProductReview
   WHERE ID = @ID;
END //

-- A review of an existing product; none (NewID 0) for an unknown product.
CREATE PROCEDURE ixnotro_ProductReview_i()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  INSERT INTO ixnotro_ProductReview (ProductID, UserID, ReviewDate, Rating, Karma, Description, Approved)
  SELECT p.ID, COALESCE(@UserID, 0), COALESCE(NULLIF(@ReviewDate, ''), NOW()), COALESCE(@Rating, 0),
      COALESCE(@Karma, 0), COALESCE(@Description, ''), IF(@Approved <> 0, 1, 0)
    FROM ixnotro_Product p WHERE p.ID = v_ProductID;
  SELECT IF(ROW_COUNT() > 0, LAST_INSERT_ID(), 0) AS NewID;
END //

CREATE PROCEDURE ixnotro_ProductReview_u()
BEGIN
  UPDATE ixnotro_ProductReview SET
      ProductID = COALESCE(NULLIF(@ProductID, ''), ProductID),
      UserID = COALESCE(@UserID, 0),
      ReviewDate = COALESCE(NULLIF(@ReviewDate, ''), ReviewDate),
      Rating = COALESCE(@Rating, 0),
      Karma = COALESCE(@Karma, 0),
      Description = COALESCE(@Description, ''),
      Approved = IF(@Approved <> 0, 1, 0)
   WHERE ID = @ID;
END //

-- Adds @KarmaModifier (may be negative) to the review's karma.
CREATE PROCEDURE ixnotro_ProductReviewKarma_u()
BEGIN
  UPDATE ixnotro_ProductReview SET Karma = Karma + COALESCE(@KarmaModifier, 0) WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_ProductReview_d()
BEGIN
  DELETE FROM ixnotro_ProductReview WHERE ID = @ID;
END //

-- The reviews of a product: approved ones only, or all of them when @ShowNotApproved is set.
CREATE PROCEDURE ixnotro_ProductReviewByProduct_s()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  DECLARE v_All INT DEFAULT IF(@ShowNotApproved <> 0, 1, 0);
  SELECT ID, ProductID, UserID, ReviewDate, Rating, Karma, Description, Approved FROM ixnotro_ProductReview
   WHERE ProductID = v_ProductID AND (v_All = 1 OR Approved = 1)
   ORDER BY ReviewDate DESC, ID;
END //

-- The reviews written by a user: approved ones only, or all of them when @ShowNotApproved is set.
CREATE PROCEDURE ixnotro_ProductReviewByUser_s()
BEGIN
  DECLARE v_All INT DEFAULT IF(@ShowNotApproved <> 0, 1, 0);
  SELECT r.ID, r.ProductID, r.UserID, r.ReviewDate, r.Rating, r.Karma, r.Description, r.Approved,
         COALESCE(p.ProductName, '') AS ProductName
    FROM ixnotro_ProductReview r
    LEFT JOIN ixnotro_Product p ON p.ID = r.ProductID
   WHERE r.UserID = @UserID AND (v_All = 1 OR r.Approved = 1)
   ORDER BY r.ReviewDate DESC, r.ID;
END //

-- The reviews waiting for approval, oldest first.
CREATE PROCEDURE ixnotro_ProductReviewNotApproved_s()
BEGIN
  SELECT r.ID, r.ProductID, r.UserID, r.ReviewDate, r.Rating, r.Karma, r.Description, r.Approved,
         COALESCE(p.ProductName, '') AS ProductName
    FROM ixnotro_ProductReview r
    LEFT JOIN ixnotro_Product p ON p.ID = r.ProductID
   WHERE r.Approved <> 1
   ORDER BY r.ReviewDate, r.ID;
END //

-- ===== ProductVolumeDiscounts =====

-- The price breaks of a product by quantity (read: ID, ProductID, Qty, Price).
CREATE PROCEDURE ixnotro_ProductVolumeDiscountsByProduct_s()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  SELECT ID, ProductID, Qty, Price FROM ixnotro_ProductVolumeDiscounts
   WHERE ProductID = v_ProductID ORDER BY Qty, ID;
END //

-- The price breaks that apply to @Qty items, the applicable one (highest Qty not above @Qty) first: the Core
-- (DiscountingServices) reads Price of the first row.
CREATE PROCEDURE ixnotro_ProductVolumeDiscountsByQtyForProduct_s()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  SELECT ID, ProductID, Qty, Price FROM ixnotro_ProductVolumeDiscounts
   WHERE ProductID = v_ProductID AND Qty <= COALESCE(@Qty, 0)
   ORDER BY Qty DESC, Price, ID;
END //

-- A price break of an existing product; none (NewID 0) for an unknown product.
CREATE PROCEDURE ixnotro_ProductVolumeDiscounts_i()
BEGIN
  DECLARE v_ProductID VARCHAR(50) DEFAULT @ProductID;
  INSERT INTO ixnotro_ProductVolumeDiscounts (ProductID, Qty, Price)
  SELECT p.ID, COALESCE(@Qty, 0), COALESCE(NULLIF(@Price, ''), 0) FROM ixnotro_Product p WHERE p.ID = v_ProductID;
  SELECT IF(ROW_COUNT() > 0, LAST_INSERT_ID(), 0) AS NewID;
END //

CREATE PROCEDURE ixnotro_ProductVolumeDiscounts_u()
BEGIN
  UPDATE ixnotro_ProductVolumeDiscounts SET
      ProductID = COALESCE(NULLIF(@ProductID, ''), ProductID),
      Qty = COALESCE(@Qty, 0),
      Price = COALESCE(NULLIF(@Price, ''), 0)
   WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_ProductVolumeDiscounts_d()
BEGIN
  DELETE FROM ixnotro_ProductVolumeDiscounts WHERE ID = @ID;
END //

DELIMITER ;
