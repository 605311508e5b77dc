-- Payments, discounts, sales, pricing levels, taxes and affiliates: gift certificates, the card types accepted,
-- payment methods, discounts and coupons (+ discount products), sales (+ their categories and products), the ten
-- pricing levels, tax rules, tax classes, affiliates and their referral log.
-- Loaded after 00_database.sql (see its conventions) and the files named before it.
--
-- Other areas' tables used here, resolved at call time: ixnotro_Product (ID, ProductName) and ixnotro_Category
-- (ID, Name) of the catalog for the names of a sale's and a discount's products and categories; ixnotro_Order (ID,
-- UserID, StatusCode) and ixnotro_OrderCoupon (OrderID, CouponCode) of the orders file for a coupon's use count.
--
-- Money arrives as en-US text ("12.50"), dates as yyyy-MM-ddTHH:mm:ss text; discount and sale dates are UTC (the
-- Core sends and reads them as UTC), referral times are the server's local time like the report's bounds. A discount
-- or sale date before 1753-01-01 (an unset Date is 0001-01-01) is stored as 1753-01-01, the earliest date SQL
-- Server's datetime holds, so that it reads back through the stand-in as a date rather than NULL.
-- MariaDB reports for a CALL the rows affected by all of the procedure's statements together: the deletes that
-- clear a discount's, sale's or affiliate's child rows first therefore add to the count (still 0 when nothing
-- matched).

-- ---------------------------------------------------------------------------------------------------------------
-- Tables
-- ---------------------------------------------------------------------------------------------------------------

-- Gift certificates, keyed by the GUID text the Core makes (PaymentServices.GiftCertificates.CreateNew).
-- OrderNumber is the id of the order that bought the certificate (GiftCertificate_ByOrderID_s).
CREATE TABLE ixnotro_GiftCertificate (
  CertificateID VARCHAR(50)   NOT NULL,
  Amount        DECIMAL(19,4) NOT NULL DEFAULT 0,
  AmountUsed    DECIMAL(19,4) NOT NULL DEFAULT 0,
  OrderNumber   INT           NOT NULL DEFAULT 0,
  CreationDate  DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (CertificateID),
  KEY IX_GiftCertificate_OrderNumber (OrderNumber)
) ENGINE=InnoDB;

-- The credit card types the store can accept, one row per value of the Interfaces' CreditCardType (ID = its
-- integer value). There is no insert procedure: the rows are seeded below; only Active changes.
CREATE TABLE ixnotro_PaymentCards (
  ID     INT          NOT NULL,
  Name   VARCHAR(50)  NOT NULL DEFAULT '',
  Active INT          NOT NULL DEFAULT 1,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- Named payment methods with the id of the processor plug-in that handles them (Payment.PaymentMethod:
-- id, name, processorid). The offline methods (check, telephone, fax, ...) are not rows here: they are switched
-- on by the PaymentEnabled* settings (WebAppSettings) and identified by the Interfaces' PaymentMethod enum.
CREATE TABLE ixnotro_PaymentMethod (
  ID          INT          NOT NULL AUTO_INCREMENT,
  Name        VARCHAR(255) NOT NULL DEFAULT '',
  ProcessorID VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- Discounts (Discounting.Discount). ApplyTo: 1 order, 2 product, 3 shipping method (DiscountType); AmountType:
-- 1 percentage, 2 dollar amount (DiscountAmountType). StartDate/EndDate are UTC. ShipMethodID 0 = any method.
CREATE TABLE ixnotro_Discount (
  ID                 INT           NOT NULL AUTO_INCREMENT,
  StartDate          DATETIME      NOT NULL,
  EndDate            DATETIME      NOT NULL,
  ApplyTo            INT           NOT NULL DEFAULT 1,
  AmountType         INT           NOT NULL DEFAULT 1,
  Amount             DECIMAL(19,4) NOT NULL DEFAULT 0,
  QualifyQty         INT           NOT NULL DEFAULT 0,
  QualifyTotal       DECIMAL(19,4) NOT NULL DEFAULT 0,
  RequiresCoupon     INT           NOT NULL DEFAULT 0,
  CouponCode         VARCHAR(255)  NOT NULL DEFAULT '',
  MaxUsesPerCustomer INT           NOT NULL DEFAULT 0,
  ExclusiveOffer     INT           NOT NULL DEFAULT 0,
  ShipMethodID       INT           NOT NULL DEFAULT 0,
  PRIMARY KEY (ID),
  KEY IX_Discount_CouponCode (CouponCode)
) ENGINE=InnoDB;

-- The products a product discount (ApplyTo 2) applies to.
CREATE TABLE ixnotro_DiscountXProduct (
  DiscountID INT         NOT NULL,
  ProductID  VARCHAR(50) NOT NULL,
  PRIMARY KEY (DiscountID, ProductID),
  KEY IX_DiscountXProduct_ProductID (ProductID)
) ENGINE=InnoDB;

-- Sales (Discounting.Sale). SaleType: 1 whole store, 2 categories, 3 products; DiscountType: SaleDiscountType
-- (1 % off list, 2 $ off list, 3 % above cost, 4 $ above cost, 5 % off site price, 6 $ off site price).
-- StartDate/EndDate are UTC.
CREATE TABLE ixnotro_Sale (
  ID                 INT           NOT NULL AUTO_INCREMENT,
  SaleType           INT           NOT NULL DEFAULT 1,
  DiscountType       INT           NOT NULL DEFAULT 5,
  AllowSaleBelowCost INT           NOT NULL DEFAULT 0,
  Amount             DECIMAL(19,4) NOT NULL DEFAULT 0,
  StartDate          DATETIME      NOT NULL,
  EndDate            DATETIME      NOT NULL,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- The categories of a category sale (SaleType 2).
CREATE TABLE ixnotro_SaleXCategory (
  SaleID     INT NOT NULL,
  CategoryID INT NOT NULL,
  PRIMARY KEY (SaleID, CategoryID),
  KEY IX_SaleXCategory_CategoryID (CategoryID)
) ENGINE=InnoDB;

-- The products of a product sale (SaleType 3).
CREATE TABLE ixnotro_SaleXProduct (
  SaleID    INT         NOT NULL,
  ProductID VARCHAR(50) NOT NULL,
  PRIMARY KEY (SaleID, ProductID),
  KEY IX_SaleXProduct_ProductID (ProductID)
) ENGINE=InnoDB;

-- Exactly ten pricing levels, 1 to 10 (a user account's PricingLevel; 0 = none). PricingType is a SaleDiscountType
-- value. Seeded below; PricingLevel_u rewrites all ten.
CREATE TABLE ixnotro_PricingLevel (
  PricingLevel INT           NOT NULL,
  PricingType  INT           NOT NULL DEFAULT 6,
  Amount       DECIMAL(19,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (PricingLevel)
) ENGINE=InnoDB;

-- Tax rules (Taxes.Tax). A rule matches a delivery address by CountryCode, by RegionCode (region id; 0 = any), by
-- PostalCode ('' = any) and, for items, by TaxClass (0 = any). Rate is a percentage (8.25 = 8.25 %).
CREATE TABLE ixnotro_Tax (
  ID          INT           NOT NULL AUTO_INCREMENT,
  CountryCode VARCHAR(50)   NOT NULL DEFAULT '',
  RegionCode  INT           NOT NULL DEFAULT 0,
  PostalCode  VARCHAR(50)   NOT NULL DEFAULT '',
  TaxClass    INT           NOT NULL DEFAULT 0,
  Rate        DECIMAL(19,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- Tax classes (Taxes.TaxClass); a product's and an order item's TaxClass holds the id.
CREATE TABLE ixnotro_TaxClass (
  ID          INT          NOT NULL AUTO_INCREMENT,
  DisplayName VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- Affiliates (Contacts.Affiliate). Address is the Address XML the Core writes. CommissionType is the
-- AffiliateCommissionType value.
CREATE TABLE ixnotro_Affiliate (
  ID                   INT           NOT NULL AUTO_INCREMENT,
  DisplayName          VARCHAR(255)  NOT NULL DEFAULT '',
  Address              TEXT          NULL,
  CommissionAmount     DECIMAL(19,4) NOT NULL DEFAULT 0,
  CommissionType       INT           NOT NULL DEFAULT 1,
  ReferralDays         INT           NOT NULL DEFAULT 30,
  TaxID                VARCHAR(255)  NOT NULL DEFAULT '',
  DriversLicenseNumber VARCHAR(255)  NOT NULL DEFAULT '',
  WebSiteURL           VARCHAR(1024) NOT NULL DEFAULT '',
  StyleSheet           VARCHAR(1024) NOT NULL DEFAULT '',
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- The referral log: one row per visit an affiliate referred (Affiliates.LogReferral), at the server's local time.
CREATE TABLE ixnotro_Referral (
  ID             INT           NOT NULL AUTO_INCREMENT,
  AffID          INT           NOT NULL,
  TimeOfReferral DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ReferrerURL    VARCHAR(2048) NOT NULL DEFAULT '',
  PRIMARY KEY (ID),
  KEY IX_Referral_AffID_Time (AffID, TimeOfReferral)
) ENGINE=InnoDB;

DELIMITER //

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: GiftCertificate
-- ---------------------------------------------------------------------------------------------------------------

-- GiftCertificate_Load(@CertificateID).
CREATE PROCEDURE ixnotro_GiftCertificate_s()
BEGIN
  SELECT CertificateID, Amount, AmountUsed, OrderNumber
    FROM ixnotro_GiftCertificate
   WHERE CertificateID = @CertificateID;
END //

-- GiftCertificate_SelectByOrderID(@ID): the certificates the order bought.
CREATE PROCEDURE ixnotro_GiftCertificate_ByOrderID_s()
BEGIN
  SELECT CertificateID, Amount, AmountUsed, OrderNumber
    FROM ixnotro_GiftCertificate
   WHERE OrderNumber = @ID
   ORDER BY CreationDate, CertificateID;
END //

-- GiftCertificate_Save: one row (an existing id is an error, so the save fails).
CREATE PROCEDURE ixnotro_GiftCertificate_i()
BEGIN
  INSERT INTO ixnotro_GiftCertificate (CertificateID, Amount, AmountUsed, OrderNumber)
  VALUES (@CertificateID,
          CAST(COALESCE(NULLIF(@Amount, ''), '0') AS DECIMAL(19,4)),
          CAST(COALESCE(NULLIF(@AmountUsed, ''), '0') AS DECIMAL(19,4)),
          COALESCE(@OrderNumber, 0));
END //

-- GiftCertificate_Update: rows matched (0 = no such certificate).
CREATE PROCEDURE ixnotro_GiftCertificate_u()
BEGIN
  UPDATE ixnotro_GiftCertificate
     SET Amount = CAST(COALESCE(NULLIF(@Amount, ''), '0') AS DECIMAL(19,4)),
         AmountUsed = CAST(COALESCE(NULLIF(@AmountUsed, ''), '0') AS DECIMAL(19,4)),
         OrderNumber = COALESCE(@OrderNumber, 0)
   WHERE CertificateID = @CertificateID;
END //

-- GiftCertificate_Delete: rows matched.
CREATE PROCEDURE ixnotro_GiftCertificate_d()
BEGIN
  DELETE FROM ixnotro_GiftCertificate
   WHERE CertificateID = @CertificateID;
END //

-- GiftCertificate_UpdateAmountUsed: adds @Amount to AmountUsed when at least that much remains. Result 1 = done,
-- 0 = refused (no such certificate, too little left, or a negative or missing amount); nothing changes then.
CREATE PROCEDURE ixnotro_GiftCertificate_AmountUsed_u()
BEGIN
  DECLARE v_Amount DECIMAL(19,4) DEFAULT NULL;
  DECLARE v_Done INT DEFAULT 0;
  IF TRIM(@Amount) REGEXP '^[0-9]*[.]?[0-9]+$' THEN
    SET v_Amount = CAST(TRIM(@Amount) AS DECIMAL(19,4));
  END IF;
  -- One statement checks and debits, so two debits at once cannot both pass on the same balance.
  UPDATE ixnotro_GiftCertificate
     SET AmountUsed = AmountUsed + v_Amount
   WHERE CertificateID = @CertificateID
     AND v_Amount IS NOT NULL
     AND Amount - AmountUsed >= v_Amount;
  SET v_Done = ROW_COUNT();
  -- A debit of 0.00 changes no row; it is done when the certificate exists and is not overdrawn.
  IF v_Done < 1 AND v_Amount = 0 THEN
    SELECT COUNT(*) INTO v_Done
      FROM ixnotro_GiftCertificate
     WHERE CertificateID = @CertificateID AND Amount - AmountUsed >= 0;
  END IF;
  SELECT IF(v_Done > 0, 1, 0) AS Result;
END //

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: PaymentCards (rows seeded below; no insert or delete)
-- ---------------------------------------------------------------------------------------------------------------

-- PaymentCards_GetAll.
CREATE PROCEDURE ixnotro_PaymentCards_s()
BEGIN
  SELECT ID, Name, Active
    FROM ixnotro_PaymentCards
   ORDER BY ID;
END //

-- PaymentCards_GetAllActive.
CREATE PROCEDURE ixnotro_PaymentCards_Active_s()
BEGIN
  SELECT ID, Name, Active
    FROM ixnotro_PaymentCards
   WHERE Active = 1
   ORDER BY ID;
END //

-- PaymentCards_Update(@ID, @Active), both text as received: @ID is the card's id ("0".."5") or its name ("Visa");
-- @Active "1"/"-1"/"True" switch it on, anything else off. Rows matched (0 = no such card).
CREATE PROCEDURE ixnotro_PaymentCards_u()
BEGIN
  UPDATE ixnotro_PaymentCards
     SET Active = IF(LOWER(TRIM(COALESCE(@Active, ''))) IN ('1', '-1', 'true', 'yes', 'on'), 1, 0)
   WHERE CAST(ID AS CHAR) = TRIM(@ID) OR Name = TRIM(@ID);
END //

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: PaymentMethod
-- ---------------------------------------------------------------------------------------------------------------

-- PaymentMethod_Load(@ID).
CREATE PROCEDURE ixnotro_PaymentMethod_s()
BEGIN
  SELECT ID, Name, ProcessorID
    FROM ixnotro_PaymentMethod
   WHERE ID = @ID;
END //

-- PaymentMethod_GetAll.
CREATE PROCEDURE ixnotro_PaymentMethods_s()
BEGIN
  SELECT ID, Name, ProcessorID
    FROM ixnotro_PaymentMethod
   ORDER BY Name, ID;
END //

-- PaymentMethod_Save: the new id as NewID.
CREATE PROCEDURE ixnotro_PaymentMethod_i()
BEGIN
  INSERT INTO ixnotro_PaymentMethod (Name, ProcessorID)
  VALUES (COALESCE(@Name, ''), COALESCE(@ProcessorID, ''));
  SELECT LAST_INSERT_ID() AS NewID;
END //

-- PaymentMethod_Update: rows matched.
CREATE PROCEDURE ixnotro_PaymentMethod_u()
BEGIN
  UPDATE ixnotro_PaymentMethod
     SET Name = COALESCE(@Name, ''),
         ProcessorID = COALESCE(@ProcessorID, '')
   WHERE ID = @ID;
END //

-- PaymentMethod_Delete: rows matched.
CREATE PROCEDURE ixnotro_PaymentMethod_d()
BEGIN
  DELETE FROM ixnotro_PaymentMethod
   WHERE ID = @ID;
END //

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: Discount (+ discount products, coupon use count)
-- ---------------------------------------------------------------------------------------------------------------

-- Discount_Load(@ID).
CREATE PROCEDURE ixnotro_Discount_s()
BEGIN
  SELECT ID, StartDate, EndDate, ApplyTo, AmountType, Amount, QualifyQty, QualifyTotal, RequiresCoupon,
         CouponCode, MaxUsesPerCustomer, ExclusiveOffer, ShipMethodID
    FROM ixnotro_Discount
   WHERE ID = @ID;
END //

-- Discount_GetAll: every discount, current or not (the Core checks the dates).
CREATE PROCEDURE ixnotro_Discount_All_s()
BEGIN
  SELECT ID, StartDate, EndDate, ApplyTo, AmountType, Amount, QualifyQty, QualifyTotal, RequiresCoupon,
         CouponCode, MaxUsesPerCustomer, ExclusiveOffer, ShipMethodID
    FROM ixnotro_Discount
   ORDER BY ID;
END //

-- Discount_Save: the new id as NewID.
CREATE PROCEDURE ixnotro_Discount_i()
BEGIN
  INSERT INTO ixnotro_Discount (StartDate, EndDate, ApplyTo, AmountType, Amount, QualifyQty, QualifyTotal,
                                RequiresCoupon, CouponCode, MaxUsesPerCustomer, ExclusiveOffer, ShipMethodID)
  VALUES (GREATEST(CAST(COALESCE(NULLIF(@StartDate, ''), '1753-01-01T00:00:00') AS DATETIME), TIMESTAMP'1753-01-01 00:00:00'),
          GREATEST(CAST(COALESCE(NULLIF(@EndDate, ''), '1753-01-01T00:00:00') AS DATETIME), TIMESTAMP'1753-01-01 00:00:00'),
          COALESCE(@ApplyTo, 1),
          COALESCE(@AmountType, 1),
          CAST(COALESCE(NULLIF(@Amount, ''), '0') AS DECIMAL(19,4)),
          COALESCE(@QualifyQty, 0),
          CAST(COALESCE(NULLIF(@QualifyTotal, ''), '0') AS DECIMAL(19,4)),
          IF(@RequiresCoupon <> 0, 1, 0),
          COALESCE(@CouponCode, ''),
          COALESCE(@MaxUsesPerCustomer, 0),
          IF(@ExclusiveOffer <> 0, 1, 0),
          COALESCE(@ShipMethodID, 0));
  SELECT LAST_INSERT_ID() AS NewID;
END //

-- Discount_Update: rows matched.
CREATE PROCEDURE ixnotro_Discount_u()
BEGIN
  UPDATE ixnotro_Discount
     SET StartDate = GREATEST(CAST(COALESCE(NULLIF(@StartDate, ''), '1753-01-01T00:00:00') AS DATETIME), TIMESTAMP'1753-01-01 00:00:00'),
         EndDate = GREATEST(CAST(COALESCE(NULLIF(@EndDate, ''), '1753-01-01T00:00:00') AS DATETIME), TIMESTAMP'1753-01-01 00:00:00'),
         ApplyTo = COALESCE(@ApplyTo, 1),
         AmountType = COALESCE(@AmountType, 1),
         Amount = CAST(COALESCE(NULLIF(@Amount, ''), '0') AS DECIMAL(19,4)),
         QualifyQty = COALESCE(@QualifyQty, 0),
         QualifyTotal = CAST(COALESCE(NULLIF(@QualifyTotal, ''), '0') AS DECIMAL(19,4)),
         RequiresCoupon = IF(@RequiresCoupon <> 0, 1, 0),
         CouponCode = COALESCE(@CouponCode, ''),
         MaxUsesPerCustomer = COALESCE(@MaxUsesPerCustomer, 0),
         ExclusiveOffer = IF(@ExclusiveOffer <> 0, 1, 0),
         ShipMethodID = COALESCE(@ShipMethodID, 0)
   WHERE ID = @ID;
END //

-- Discount_Delete: the discount and its product list; rows deleted (0 = no such discount).
CREATE PROCEDURE ixnotro_Discount_d()
BEGIN
  DELETE FROM ixnotro_DiscountXProduct WHERE DiscountID = @ID;
  DELETE FROM ixnotro_Discount WHERE ID = @ID;
END //

-- Discount_GetProducts(@ID): the products of a discount, ID upper-cased because the Core compares it with an order
-- item's ProductID.Trim.ToUpper (DiscountingServices.ApplyDiscountToOrder).
CREATE PROCEDURE ixnotro_Discount_GetProducts_s()
BEGIN
  SELECT UPPER(TRIM(x.ProductID)) AS ID, COALESCE(p.ProductName, '') AS ProductName
    FROM ixnotro_DiscountXProduct x
    LEFT JOIN ixnotro_Product p ON p.ID = x.ProductID
   WHERE x.DiscountID = @ID
   ORDER BY x.ProductID;
END //

-- Discount_AddProduct: 1 row (also when the product is already on the discount).
CREATE PROCEDURE ixnotro_Discount_AddProduct_i()
BEGIN
  INSERT INTO ixnotro_DiscountXProduct (DiscountID, ProductID)
  VALUES (@DiscountID, TRIM(@ProductID))
  ON DUPLICATE KEY UPDATE ProductID = ProductID;
END //

-- Discount_DelProduct: rows matched.
CREATE PROCEDURE ixnotro_Discount_DeleteProduct_d()
BEGIN
  DELETE FROM ixnotro_DiscountXProduct
   WHERE DiscountID = @DiscountID AND ProductID = TRIM(@ProductID);
END //

-- Discount_GetCouponUseageCount(@CouponCode, @UserID): how many of the user's placed orders carry the coupon.
-- Shopping carts (StatusCode 1) are not counted (the cart being checked out carries the coupon itself), nor are
-- canceled (-1) and void (999) orders.
CREATE PROCEDURE ixnotro_OrderCouponUsedCount_s()
BEGIN
  SELECT COUNT(DISTINCT o.ID) AS CouponCodeCount
    FROM ixnotro_OrderCoupon oc
    JOIN ixnotro_Order o ON o.ID = oc.OrderID
   WHERE oc.CouponCode = @CouponCode
     AND o.UserID = @UserID
     AND o.StatusCode NOT IN (1, -1, 999);
END //

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: Sale (+ SaleXCategory, SaleXProduct)
-- ---------------------------------------------------------------------------------------------------------------

-- Sale_Load(@ID): three result sets: the sale; its categories (ID, Name); its products (ID, ProductName).
CREATE PROCEDURE ixnotro_Sale_s()
BEGIN
  SELECT ID, SaleType, DiscountType, AllowSaleBelowCost, Amount, StartDate, EndDate
    FROM ixnotro_Sale
   WHERE ID = @ID;
  SELECT c.ID, COALESCE(c.Name, '') AS Name
    FROM ixnotro_SaleXCategory x
    JOIN ixnotro_Category c ON c.ID = x.CategoryID
   WHERE x.SaleID = @ID
   ORDER BY c.Name, c.ID;
  SELECT p.ID, COALESCE(p.ProductName, '') AS ProductName
    FROM ixnotro_SaleXProduct x
    JOIN ixnotro_Product p ON p.ID = x.ProductID
   WHERE x.SaleID = @ID
   ORDER BY p.ProductName, p.ID;
END //

-- Sale_GetAll: every sale (the Core reads ID and loads each one).
CREATE PROCEDURE ixnotro_Sales_s()
BEGIN
  SELECT ID, SaleType, DiscountType, AllowSaleBelowCost, Amount, StartDate, EndDate
    FROM ixnotro_Sale
   ORDER BY ID;
END //

-- Sale_Save: the new id as NewID.
CREATE PROCEDURE ixnotro_Sale_i()
BEGIN
  INSERT INTO ixnotro_Sale (SaleType, DiscountType, AllowSaleBelowCost, Amount, StartDate, EndDate)
  VALUES (COALESCE(@SaleType, 1),
          COALESCE(@DiscountType, 5),
          IF(@AllowSaleBelowCost <> 0, 1, 0),
          CAST(COALESCE(NULLIF(@Amount, ''), '0') AS DECIMAL(19,4)),
          GREATEST(CAST(COALESCE(NULLIF(@StartDate, ''), '1753-01-01T00:00:00') AS DATETIME), TIMESTAMP'1753-01-01 00:00:00'),
          GREATEST(CAST(COALESCE(NULLIF(@EndDate, ''), '1753-01-01T00:00:00') AS DATETIME), TIMESTAMP'1753-01-01 00:00:00'));
  SELECT LAST_INSERT_ID() AS NewID;
END //

-- Sale_Update: rows matched.
CREATE PROCEDURE ixnotro_Sale_u()
BEGIN
  UPDATE ixnotro_Sale
     SET SaleType = COALESCE(@SaleType, 1),
         DiscountType = COALESCE(@DiscountType, 5),
         AllowSaleBelowCost = IF(@AllowSaleBelowCost <> 0, 1, 0),
         Amount = CAST(COALESCE(NULLIF(@Amount, ''), '0') AS DECIMAL(19,4)),
         StartDate = GREATEST(CAST(COALESCE(NULLIF(@StartDate, ''), '1753-01-01T00:00:00') AS DATETIME), TIMESTAMP'1753-01-01 00:00:00'),
         EndDate = GREATEST(CAST(COALESCE(NULLIF(@EndDate, ''), '1753-01-01T00:00:00') AS DATETIME), TIMESTAMP'1753-01-01 00:00:00')
   WHERE ID = @ID;
END //

-- Sale_Delete: the sale with its category and product lists; rows deleted (0 = no such sale).
CREATE PROCEDURE ixnotro_Sale_d()
BEGIN
  DELETE FROM ixnotro_SaleXCategory WHERE SaleID = @ID;
  DELETE FROM ixnotro_SaleXProduct WHERE SaleID = @ID;
  DELETE FROM ixnotro_Sale WHERE ID = @ID;
END //

-- SaleXCategory_Add: 1 row (also when the category is already on the sale).
CREATE PROCEDURE ixnotro_SaleXCategory_i()
BEGIN
  INSERT INTO ixnotro_SaleXCategory (SaleID, CategoryID)
  VALUES (@SaleID, @CategoryID)
  ON DUPLICATE KEY UPDATE CategoryID = CategoryID;
END //

-- SaleXCategory_Remove: rows matched.
CREATE PROCEDURE ixnotro_SaleXCategory_d()
BEGIN
  DELETE FROM ixnotro_SaleXCategory
   WHERE SaleID = @SaleID AND CategoryID = @CategoryID;
END //

-- SaleXProduct_Add: 1 row (also when the product is already on the sale).
CREATE PROCEDURE ixnotro_SaleXProduct_i()
BEGIN
  INSERT INTO ixnotro_SaleXProduct (SaleID, ProductID)
  VALUES (@SaleID, TRIM(@ProductID))
  ON DUPLICATE KEY UPDATE ProductID = ProductID;
END //

-- SaleXProduct_Remove: rows matched.
CREATE PROCEDURE ixnotro_SaleXProduct_d()
BEGIN
  DELETE FROM ixnotro_SaleXProduct
   WHERE SaleID = @SaleID AND ProductID = TRIM(@ProductID);
END //

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: PricingLevel (ten rows, seeded below)
-- ---------------------------------------------------------------------------------------------------------------

-- PricingLevels_GetAll: the ten levels in level order (the Core maps level n to row n-1).
CREATE PROCEDURE ixnotro_PricingLevel_s()
BEGIN
  SELECT PricingLevel, PricingType, Amount
    FROM ixnotro_PricingLevel
   ORDER BY PricingLevel;
END //

-- PricingLevels_Update: writes all ten levels (@PricingTypeN, @AmountN for level N); a missing level is created.
-- Rows touched (> 0).
CREATE PROCEDURE ixnotro_PricingLevel_u()
BEGIN
  INSERT INTO ixnotro_PricingLevel (PricingLevel, PricingType, Amount)
  VALUES (1, COALESCE(@PricingType1, 6), CAST(COALESCE(NULLIF(@Amount1, ''), '0') AS DECIMAL(19,4))),
         (2, COALESCE(@PricingType2, 6), CAST(COALESCE(NULLIF(@Amount2, ''), '0') AS DECIMAL(19,4))),
         (3, COALESCE(@PricingType3, 6), CAST(COALESCE(NULLIF(@Amount3, ''), '0') AS DECIMAL(19,4))),
         (4, COALESCE(@PricingType4, 6), CAST(COALESCE(NULLIF(@Amount4, ''), '0') AS DECIMAL(19,4))),
         (5, COALESCE(@PricingType5, 6), CAST(COALESCE(NULLIF(@Amount5, ''), '0') AS DECIMAL(19,4))),
         (6, COALESCE(@PricingType6, 6), CAST(COALESCE(NULLIF(@Amount6, ''), '0') AS DECIMAL(19,4))),
         (7, COALESCE(@PricingType7, 6), CAST(COALESCE(NULLIF(@Amount7, ''), '0') AS DECIMAL(19,4))),
         (8, COALESCE(@PricingType8, 6), CAST(COALESCE(NULLIF(@Amount8, ''), '0') AS DECIMAL(19,4))),
         (9, COALESCE(@PricingType9, 6), CAST(COALESCE(NULLIF(@Amount9, ''), '0') AS DECIMAL(19,4))),
         (10, COALESCE(@PricingType10, 6), CAST(COALESCE(NULLIF(@Amount10, ''), '0') AS DECIMAL(19,4)))
  ON DUPLICATE KEY UPDATE PricingType = VALUES(PricingType), Amount = VALUES(Amount);
END //

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: Tax
-- ---------------------------------------------------------------------------------------------------------------

-- Tax_Load(@ID).
CREATE PROCEDURE ixnotro_Tax_s()
BEGIN
  SELECT ID, CountryCode, RegionCode, PostalCode, TaxClass, Rate
    FROM ixnotro_Tax
   WHERE ID = @ID;
END //

-- Tax_GetAll.
CREATE PROCEDURE ixnotro_Taxes_s()
BEGIN
  SELECT ID, CountryCode, RegionCode, PostalCode, TaxClass, Rate
    FROM ixnotro_Tax
   ORDER BY CountryCode, RegionCode, PostalCode, TaxClass, ID;
END //

-- Tax_Save: the new id as NewID.
CREATE PROCEDURE ixnotro_Tax_i()
BEGIN
  INSERT INTO ixnotro_Tax (CountryCode, RegionCode, PostalCode, TaxClass, Rate)
  VALUES (COALESCE(@CountryCode, ''),
          COALESCE(@RegionCode, 0),
          COALESCE(@PostalCode, ''),
          COALESCE(@TaxClass, 0),
          CAST(COALESCE(NULLIF(@Rate, ''), '0') AS DECIMAL(19,4)));
  SELECT LAST_INSERT_ID() AS NewID;
END //

-- Tax_Update: rows matched.
CREATE PROCEDURE ixnotro_Tax_u()
BEGIN
  UPDATE ixnotro_Tax
     SET CountryCode = COALESCE(@CountryCode, ''),
         RegionCode = COALESCE(@RegionCode, 0),
         PostalCode = COALESCE(@PostalCode, ''),
         TaxClass = COALESCE(@TaxClass, 0),
         Rate = CAST(COALESCE(NULLIF(@Rate, ''), '0') AS DECIMAL(19,4))
   WHERE ID = @ID;
END //

-- Tax_Delete: rows matched.
CREATE PROCEDURE ixnotro_Tax_d()
BEGIN
  DELETE FROM ixnotro_Tax
   WHERE ID = @ID;
END //

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: TaxClass
-- ---------------------------------------------------------------------------------------------------------------

-- TaxClass_Load(@ID).
CREATE PROCEDURE ixnotro_TaxClass_s()
BEGIN
  SELECT ID, DisplayName
    FROM ixnotro_TaxClass
   WHERE ID = @ID;
END //

-- TaxClass_GetAll.
CREATE PROCEDURE ixnotro_TaxClasses_s()
BEGIN
  SELECT ID, DisplayName
    FROM ixnotro_TaxClass
   ORDER BY DisplayName, ID;
END //

-- TaxClass_Save: the new id as NewID.
CREATE PROCEDURE ixnotro_TaxClass_i()
BEGIN
  INSERT INTO ixnotro_TaxClass (DisplayName)
  VALUES (COALESCE(@DisplayName, ''));
  SELECT LAST_INSERT_ID() AS NewID;
END //

-- TaxClass_Update: rows matched.
CREATE PROCEDURE ixnotro_TaxClass_u()
BEGIN
  UPDATE ixnotro_TaxClass
     SET DisplayName = COALESCE(@DisplayName, '')
   WHERE ID = @ID;
END //

-- TaxClass_Delete: rows matched. Tax rules and products keep the class id (they then match no item of a class).
CREATE PROCEDURE ixnotro_TaxClass_d()
BEGIN
  DELETE FROM ixnotro_TaxClass
   WHERE ID = @ID;
END //

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: Affiliate / Referral
-- ---------------------------------------------------------------------------------------------------------------

-- Affiliate_Load(@ID).
CREATE PROCEDURE ixnotro_Affiliate_s()
BEGIN
  SELECT ID, DisplayName, Address, CommissionAmount, CommissionType, ReferralDays, TaxID, DriversLicenseNumber,
         WebSiteURL, StyleSheet
    FROM ixnotro_Affiliate
   WHERE ID = @ID;
END //

-- Affiliate_GetAll.
CREATE PROCEDURE ixnotro_Affiliate_All_s()
BEGIN
  SELECT ID, DisplayName, Address, CommissionAmount, CommissionType, ReferralDays, TaxID, DriversLicenseNumber,
         WebSiteURL, StyleSheet
    FROM ixnotro_Affiliate
   ORDER BY DisplayName, ID;
END //

-- Affiliate_Save: the new id as NewID.
CREATE PROCEDURE ixnotro_Affiliate_i()
BEGIN
  INSERT INTO ixnotro_Affiliate (DisplayName, Address, CommissionAmount, CommissionType, ReferralDays, TaxID,
                                 DriversLicenseNumber, WebSiteURL, StyleSheet)
  VALUES (COALESCE(@DisplayName, ''),
          NULLIF(@Address, ''),
          CAST(COALESCE(NULLIF(@CommissionAmount, ''), '0') AS DECIMAL(19,4)),
          COALESCE(@CommissionType, 1),
          COALESCE(@ReferralDays, 30),
          COALESCE(@TaxID, ''),
          COALESCE(@DriversLicenseNumber, ''),
          COALESCE(@WebSiteURL, ''),
          COALESCE(@StyleSheet, ''));
  SELECT LAST_INSERT_ID() AS NewID;
END //

-- Affiliate_Update: rows matched.
CREATE PROCEDURE ixnotro_Affiliate_u()
BEGIN
  UPDATE ixnotro_Affiliate
     SET DisplayName = COALESCE(@DisplayName, ''),
         Address = NULLIF(@Address, ''),
         CommissionAmount = CAST(COALESCE(NULLIF(@CommissionAmount, ''), '0') AS DECIMAL(19,4)),
         CommissionType = COALESCE(@CommissionType, 1),
         ReferralDays = COALESCE(@ReferralDays, 30),
         TaxID = COALESCE(@TaxID, ''),
         DriversLicenseNumber = COALESCE(@DriversLicenseNumber, ''),
         WebSiteURL = COALESCE(@WebSiteURL, ''),
         StyleSheet = COALESCE(@StyleSheet, '')
   WHERE ID = @ID;
END //

-- Affiliate_Delete: the affiliate with its referral log; rows deleted (0 = no such affiliate).
CREATE PROCEDURE ixnotro_Affiliate_d()
BEGIN
  DELETE FROM ixnotro_Referral WHERE AffID = @ID;
  DELETE FROM ixnotro_Affiliate WHERE ID = @ID;
END //

-- Affiliate_LogReferral: one log row, stamped now (exactly 1 row).
CREATE PROCEDURE ixnotro_Referral_i()
BEGIN
  INSERT INTO ixnotro_Referral (AffID, TimeOfReferral, ReferrerURL)
  VALUES (@AffID, NOW(), COALESCE(@ReferrerURL, ''));
END //

-- Affiliate_GetReferrals(@AffID, @StartDate, @EndDate): the referral report, the affiliate's log rows from
-- @StartDate to @EndDate (both included), oldest first.
CREATE PROCEDURE ixnotro_Referrals_s()
BEGIN
  SELECT r.ID, r.AffID, COALESCE(a.DisplayName, '') AS DisplayName, r.TimeOfReferral, r.ReferrerURL
    FROM ixnotro_Referral r
    LEFT JOIN ixnotro_Affiliate a ON a.ID = r.AffID
   WHERE r.AffID = @AffID
     AND r.TimeOfReferral >= CAST(COALESCE(NULLIF(@StartDate, ''), '1000-01-01T00:00:00') AS DATETIME)
     AND r.TimeOfReferral <= CAST(COALESCE(NULLIF(@EndDate, ''), '9999-12-31T23:59:59') AS DATETIME)
   ORDER BY r.TimeOfReferral, r.ID;
END //

DELIMITER ;

-- ---------------------------------------------------------------------------------------------------------------
-- Seed rows
-- ---------------------------------------------------------------------------------------------------------------

-- The card types the Core knows (Interfaces.CreditCardType: Visa 0, Mastercard 1, Amex 2, Discover 3, DinersClub 4,
-- JCB 5), all accepted.
INSERT INTO ixnotro_PaymentCards (ID, Name, Active) VALUES
  (0, 'Visa', 1),
  (1, 'Mastercard', 1),
  (2, 'Amex', 1),
  (3, 'Discover', 1),
  (4, 'DinersClub', 1),
  (5, 'JCB', 1);

-- The ten pricing levels, each neutral until set: 0.00 off the site price (SaleDiscountType.DollarOffSitePrice, the
-- Core's default for a PricingLevel).
INSERT INTO ixnotro_PricingLevel (PricingLevel, PricingType, Amount) VALUES
  (1, 6, 0), (2, 6, 0), (3, 6, 0), (4, 6, 0), (5, 6, 0),
  (6, 6, 0), (7, 6, 0), (8, 6, 0), (9, 6, 0), (10, 6, 0);
