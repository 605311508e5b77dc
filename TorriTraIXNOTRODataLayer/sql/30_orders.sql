-- Orders: orders and carts, order items, coupons on an order, order notes, payment records, packages and the
-- package-to-order links, and the order searches and reports.
-- Loaded after 00_database.sql (see its conventions).
--
-- An order row is also the visitor's cart: StatusCode 1 (ShoppingCart) until ReceiveOrderPipeline places it.
-- Status codes (Orders/OrderStatusCode.vb): -1 Canceled, 1 ShoppingCart, 2 InProcess, 3 Completed, 100 ProblemOrder,
-- 200 OnHold, 999 Void. Payment status: 10 NoPayment, 20 Authorized, 30 Charged, 99 PaymentError.
-- Shipping status: 0 Unknown, 1 Unshipped, 2 PartiallyShipped, 3 FullyShipped.
-- All order times (TimeOfOrder, LastUpdated, AuditDate) are stored in UTC, as the Core sends and reads them; the
-- search procedures get their ranges in UTC too.

-- ---------------------------------------------------------------------------------------------------------------
-- Tables
-- ---------------------------------------------------------------------------------------------------------------

-- CompletedOrderID is the order number (OrderNumberGenerator: an integer) and stays NULL while the order is a cart.
-- It is numeric so that the two text commands of DataFunctions (FindOrdersAfterID, FindOrderRange), which compare it
-- with a text parameter, compare numbers (1007 > 999) and skip carts; Order_s hands it back as text, '' for a cart.
CREATE TABLE ixnotro_Order (
  id                     INT           NOT NULL AUTO_INCREMENT,
  AffiliateID            INT           NOT NULL DEFAULT 0,
  BillingAddress         MEDIUMTEXT    NULL,
  CompletedOrderID       BIGINT        NULL,
  DownloadKey            VARCHAR(50)   NOT NULL DEFAULT '',
  GrandTotal             DECIMAL(19,4) NOT NULL DEFAULT 0,
  HandlingFee            DECIMAL(19,4) NOT NULL DEFAULT 0,
  OrderDiscountsTotal    DECIMAL(19,4) NOT NULL DEFAULT 0,
  PaymentStatus          INT           NOT NULL DEFAULT 10,
  Salt                   VARCHAR(50)   NOT NULL DEFAULT '',
  ShippingDiscountsTotal DECIMAL(19,4) NOT NULL DEFAULT 0,
  ShippingTotal          DECIMAL(19,4) NOT NULL DEFAULT 0,
  StatusCode             INT           NOT NULL DEFAULT 1,
  SubTotal               DECIMAL(19,4) NOT NULL DEFAULT 0,
  TaxTotal               DECIMAL(19,4) NOT NULL DEFAULT 0,
  TimeOfOrder            DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  UserID                 INT           NOT NULL DEFAULT 0,
  UserName               VARCHAR(255)  NOT NULL DEFAULT '',
  GiftWrapCharge         DECIMAL(19,4) NOT NULL DEFAULT 0,
  Instructions           TEXT          NOT NULL DEFAULT '',
  LastUpdated            DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ShippingStatus         INT           NOT NULL DEFAULT 1,
  PRIMARY KEY (id),
  KEY IX_Order_CompletedOrderID (CompletedOrderID),
  KEY IX_Order_StatusCode_TimeOfOrder (StatusCode, TimeOfOrder),
  KEY IX_Order_TimeOfOrder (TimeOfOrder),
  KEY IX_Order_UserID (UserID),
  KEY IX_Order_UserName (UserName),
  KEY IX_Order_AffiliateID (AffiliateID)
) ENGINE=InnoDB;

-- Names of the order status codes (Orders_StatusCodes_s); the same names as OrderServices.TranslateStatusCodeToString.
CREATE TABLE ixnotro_OrderStatusCode (
  StatusCode INT          NOT NULL,
  StatusName VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (StatusCode)
) ENGINE=InnoDB;

-- Names of the order item status codes (Orders/OrderItemStatusCode.vb): OrderItem_s returns StatusName from here.
CREATE TABLE ixnotro_OrderItemStatusCode (
  StatusCode INT          NOT NULL,
  StatusName VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (StatusCode)
) ENGINE=InnoDB;

-- Order lines. Flags (TaxExempt, NonShipping, ShipSeparately, GiftWrap, GiftWrapAllowed) are 1/0.
-- ExtraInformation is the item's extra-information DataSet as XML.
CREATE TABLE ixnotro_OrderItem (
  ID                 INT           NOT NULL AUTO_INCREMENT,
  OrderID            INT           NOT NULL,
  ProductID          VARCHAR(50)   NOT NULL DEFAULT '',
  DisplayName        VARCHAR(512)  NOT NULL DEFAULT '',
  OriginalBasePrice  DECIMAL(19,4) NOT NULL DEFAULT 0,
  SitePrice          DECIMAL(19,4) NOT NULL DEFAULT 0,
  AdjustedSitePrice  DECIMAL(19,4) NOT NULL DEFAULT 0,
  SiteCost           DECIMAL(19,4) NOT NULL DEFAULT 0,
  Qty                INT           NOT NULL DEFAULT 1,
  LineTotal          DECIMAL(19,4) NOT NULL DEFAULT 0,
  LineTaxTotal       DECIMAL(19,4) NOT NULL DEFAULT 0,
  PackageID          INT           NOT NULL DEFAULT 0,
  StatusCode         INT           NOT NULL DEFAULT 1,
  ShipSeparately     INT           NOT NULL DEFAULT 0,
  NonShipping        INT           NOT NULL DEFAULT 0,
  DropShipAddressID  INT           NOT NULL DEFAULT -1,
  DropShipMode       INT           NOT NULL DEFAULT 1,
  TaxClass           INT           NOT NULL DEFAULT -1,
  TaxExempt          INT           NOT NULL DEFAULT 0,
  Weight             DECIMAL(19,4) NOT NULL DEFAULT 0,
  Length             DECIMAL(19,4) NOT NULL DEFAULT 0,
  Width              DECIMAL(19,4) NOT NULL DEFAULT 0,
  Height             DECIMAL(19,4) NOT NULL DEFAULT 0,
  MinimumQty         INT           NOT NULL DEFAULT 1,
  DisplayDescription TEXT          NOT NULL DEFAULT '',
  ImageURL           VARCHAR(1000) NOT NULL DEFAULT '',
  ExtraInformation   MEDIUMTEXT    NULL,
  ShippingCost       DECIMAL(19,4) NOT NULL DEFAULT 0,
  GiftWrap           INT           NOT NULL DEFAULT 0,
  GiftWrapMessage    TEXT          NOT NULL DEFAULT '',
  GiftWrapAllowed    INT           NOT NULL DEFAULT 0,
  InventoryKey       VARCHAR(255)  NOT NULL DEFAULT '',
  QtyShipped         INT           NOT NULL DEFAULT 0,
  QtyReturned        INT           NOT NULL DEFAULT 0,
  ParentID           INT           NOT NULL DEFAULT 0,
  PRIMARY KEY (ID),
  KEY IX_OrderItem_OrderID (OrderID),
  KEY IX_OrderItem_PackageID (PackageID),
  KEY IX_OrderItem_ProductID (ProductID)
) ENGINE=InnoDB;

-- Coupon codes applied to an order (one row per code and order).
CREATE TABLE ixnotro_OrderCoupon (
  OrderID    INT          NOT NULL,
  CouponCode VARCHAR(255) NOT NULL,
  PRIMARY KEY (OrderID, CouponCode),
  KEY IX_OrderCoupon_CouponCode (CouponCode)
) ENGINE=InnoDB;

-- Audit notes on an order.
CREATE TABLE ixnotro_OrderNote (
  ID        INT        NOT NULL AUTO_INCREMENT,
  OrderID   INT        NOT NULL,
  AuditDate DATETIME   NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Note      MEDIUMTEXT NOT NULL DEFAULT '',
  PRIMARY KEY (ID),
  KEY IX_OrderNote_OrderID (OrderID)
) ENGINE=InnoDB;

-- Payment records. CreditCardNumber holds the text the data layer sends: the card number TripleDES-encoded with the
-- order's salt (Order_Salt_s); the data layer decodes it again when it loads the record.
CREATE TABLE ixnotro_OrderPayment (
  ID                         INT           NOT NULL AUTO_INCREMENT,
  OrderID                    INT           NOT NULL,
  AuditDate                  DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PaymentType                INT           NOT NULL DEFAULT 0,
  PaymentMethod              INT           NOT NULL DEFAULT 0,
  Amount                     DECIMAL(19,4) NOT NULL DEFAULT 0,
  CheckNumber                VARCHAR(255)  NOT NULL DEFAULT '',
  GiftCertificateNumber      VARCHAR(255)  NOT NULL DEFAULT '',
  CreditCardNumber           VARCHAR(1000) NOT NULL DEFAULT '',
  CreditCardType             INT           NOT NULL DEFAULT 0,
  CreditCardExpMonth         INT           NOT NULL DEFAULT 1,
  CreditCardExpYear          INT           NOT NULL DEFAULT 1900,
  CreditCardHolder           VARCHAR(255)  NOT NULL DEFAULT '',
  TransactionReferenceNumber VARCHAR(255)  NOT NULL DEFAULT '',
  TransactionResponseCode    VARCHAR(255)  NOT NULL DEFAULT '',
  Note                       TEXT          NOT NULL DEFAULT '',
  PurchaseOrderNumber        VARCHAR(255)  NOT NULL DEFAULT '',
  AuthorizationOnly          INT           NOT NULL DEFAULT 0,
  PRIMARY KEY (ID),
  KEY IX_OrderPayment_OrderID (OrderID)
) ENGINE=InnoDB;

-- Shipping packages; addresses are Address XML. ShipDate/EstimatedDeliveryDate are stored as the Core sends them.
CREATE TABLE ixnotro_Package (
  ID                    INT           NOT NULL AUTO_INCREMENT,
  SourceAddress         MEDIUMTEXT    NULL,
  DestinationAddress    MEDIUMTEXT    NULL,
  DeclaredValue         DECIMAL(19,4) NOT NULL DEFAULT 0,
  Length                DECIMAL(19,4) NOT NULL DEFAULT 0,
  Width                 DECIMAL(19,4) NOT NULL DEFAULT 0,
  Height                DECIMAL(19,4) NOT NULL DEFAULT 0,
  Weight                DECIMAL(19,4) NOT NULL DEFAULT 0,
  ShippingType          INT           NOT NULL DEFAULT 0,
  ShippingServiceCode   VARCHAR(255)  NOT NULL DEFAULT '',
  ShippingMethodName    VARCHAR(255)  NOT NULL DEFAULT '',
  ShippingCost          DECIMAL(19,4) NOT NULL DEFAULT 0,
  TrackingNumber        VARCHAR(255)  NOT NULL DEFAULT '',
  ShipDate              DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  EstimatedDeliveryDate DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ForSingleItem         INT           NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- Which packages belong to which order.
CREATE TABLE ixnotro_PackageXOrder (
  OrderID   INT NOT NULL,
  PackageID INT NOT NULL,
  PRIMARY KEY (OrderID, PackageID),
  KEY IX_PackageXOrder_PackageID (PackageID)
) ENGINE=InnoDB;

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures
-- ---------------------------------------------------------------------------------------------------------------

DELIMITER //

-- ===== Order ===================================================================================================

-- Order_Save (Order.GenerateNewID): a new order row, usually a fresh cart. Read as NewID.
CREATE PROCEDURE ixnotro_Order_i()
BEGIN
  INSERT INTO ixnotro_Order (AffiliateID, BillingAddress, Salt, CompletedOrderID, DownloadKey, GrandTotal, HandlingFee,
      OrderDiscountsTotal, PaymentStatus, ShippingDiscountsTotal, ShippingTotal, StatusCode, SubTotal, TaxTotal,
      TimeOfOrder, UserID, UserName, GiftWrapCharge, Instructions, LastUpdated, ShippingStatus)
  VALUES (COALESCE(@AffiliateID, 0), @BillingAddress, COALESCE(@Salt, ''),
      NULLIF(TRIM(COALESCE(@CompletedOrderID, '')), ''), COALESCE(@DownloadKey, ''),
      COALESCE(NULLIF(@GrandTotal, ''), 0), COALESCE(NULLIF(@HandlingFee, ''), 0),
      COALESCE(NULLIF(@OrderDiscountsTotal, ''), 0), COALESCE(@PaymentStatus, 10),
      COALESCE(NULLIF(@ShippingDiscountsTotal, ''), 0), COALESCE(NULLIF(@ShippingTotal, ''), 0),
      COALESCE(@StatusCode, 1), COALESCE(NULLIF(@SubTotal, ''), 0), COALESCE(NULLIF(@TaxTotal, ''), 0),
      COALESCE(NULLIF(@TimeOfOrder, ''), UTC_TIMESTAMP()), COALESCE(@UserID, 0), COALESCE(@UserName, ''),
      COALESCE(NULLIF(@GiftWrapCharge, ''), 0), COALESCE(@Instructions, ''),
      COALESCE(NULLIF(@LastUpdated, ''), UTC_TIMESTAMP()), COALESCE(@ShippingStatus, 1));
  SELECT LAST_INSERT_ID() AS NewID;
END //

-- Order_Update (Order.Save / SaveWithoutCalculate). The salt is kept when none is sent, so stored card numbers stay
-- readable.
CREATE PROCEDURE ixnotro_Order_u()
BEGIN
  UPDATE ixnotro_Order SET
      AffiliateID = COALESCE(@AffiliateID, 0),
      BillingAddress = @BillingAddress,
      Salt = COALESCE(NULLIF(@Salt, ''), Salt),
      CompletedOrderID = NULLIF(TRIM(COALESCE(@CompletedOrderID, '')), ''),
      DownloadKey = COALESCE(@DownloadKey, ''),
      GrandTotal = COALESCE(NULLIF(@GrandTotal, ''), 0),
      HandlingFee = COALESCE(NULLIF(@HandlingFee, ''), 0),
      OrderDiscountsTotal = COALESCE(NULLIF(@OrderDiscountsTotal, ''), 0),
      PaymentStatus = COALESCE(@PaymentStatus, PaymentStatus),
      ShippingDiscountsTotal = COALESCE(NULLIF(@ShippingDiscountsTotal, ''), 0),
      ShippingTotal = COALESCE(NULLIF(@ShippingTotal, ''), 0),
      StatusCode = COALESCE(@StatusCode, StatusCode),
      SubTotal = COALESCE(NULLIF(@SubTotal, ''), 0),
      TaxTotal = COALESCE(NULLIF(@TaxTotal, ''), 0),
      TimeOfOrder = COALESCE(NULLIF(@TimeOfOrder, ''), TimeOfOrder),
      UserID = COALESCE(@UserID, 0),
      UserName = COALESCE(@UserName, ''),
      GiftWrapCharge = COALESCE(NULLIF(@GiftWrapCharge, ''), 0),
      Instructions = COALESCE(@Instructions, ''),
      LastUpdated = COALESCE(NULLIF(@LastUpdated, ''), UTC_TIMESTAMP()),
      ShippingStatus = COALESCE(@ShippingStatus, ShippingStatus)
  WHERE id = @ID;
END //

-- Order_Load (Order.Load): five result sets.
-- [0] the order; [1] its items (not read by Order.Load, which loads items through OrderItemByOrderID_s);
-- [2] CouponCode; [3] notes (ID, OrderID, AuditDate, Note); [4] payment records (card number as stored, encoded).
CREATE PROCEDURE ixnotro_Order_s()
BEGIN
  SELECT id, AffiliateID, BillingAddress, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID,
      DownloadKey, GrandTotal, HandlingFee, LastUpdated, OrderDiscountsTotal, PaymentStatus, Salt,
      ShippingDiscountsTotal, ShippingTotal, StatusCode, SubTotal, TaxTotal, TimeOfOrder, UserID, UserName,
      GiftWrapCharge, Instructions, ShippingStatus
  FROM ixnotro_Order WHERE id = @ID;

  SELECT i.*, s.StatusName
  FROM ixnotro_OrderItem i LEFT JOIN ixnotro_OrderItemStatusCode s ON s.StatusCode = i.StatusCode
  WHERE i.OrderID = @ID ORDER BY i.ID;

  SELECT CouponCode FROM ixnotro_OrderCoupon WHERE OrderID = @ID ORDER BY CouponCode;

  SELECT ID, OrderID, AuditDate, Note FROM ixnotro_OrderNote WHERE OrderID = @ID ORDER BY AuditDate, ID;

  SELECT ID, OrderID, AuditDate, PaymentType, PaymentMethod, Amount, CheckNumber, GiftCertificateNumber,
      CreditCardNumber, CreditCardType, CreditCardExpMonth, CreditCardExpYear, CreditCardHolder,
      TransactionReferenceNumber, TransactionResponseCode, Note, PurchaseOrderNumber, AuthorizationOnly
  FROM ixnotro_OrderPayment WHERE OrderID = @ID ORDER BY ID;
END //

-- Order_GetSalt (data layer, before encoding/decoding a card number): column salt.
CREATE PROCEDURE ixnotro_Order_Salt_s()
BEGIN
  SELECT Salt AS salt FROM ixnotro_Order WHERE id = @ID;
END //

-- Order_Delete / Orders_Delete: the order and everything that hangs on it (the Core deletes the items and packages
-- itself first, but not always: a cart's lines are left when strict inventory is off). Packages linked to another
-- order too are kept. The order row goes last; its matched row is the result.
-- The dependent rows are deleted only when the order exists: MariaDB reports the SUM of the rows all statements of
-- a CALL affected (ROW_COUNT() after the CALL gives the last statement's), so either way an unknown id reports 0.
CREATE PROCEDURE ixnotro_Order_d()
BEGIN
  IF EXISTS (SELECT 1 FROM ixnotro_Order WHERE id = @ID) THEN
    DELETE FROM ixnotro_Package
    WHERE ID IN (SELECT PackageID FROM ixnotro_PackageXOrder WHERE OrderID = @ID)
      AND ID NOT IN (SELECT PackageID FROM ixnotro_PackageXOrder WHERE OrderID <> @ID);
    DELETE FROM ixnotro_PackageXOrder WHERE OrderID = @ID;
    DELETE FROM ixnotro_OrderItem WHERE OrderID = @ID;
    DELETE FROM ixnotro_OrderCoupon WHERE OrderID = @ID;
    DELETE FROM ixnotro_OrderNote WHERE OrderID = @ID;
    DELETE FROM ixnotro_OrderPayment WHERE OrderID = @ID;
  END IF;
  DELETE FROM ixnotro_Order WHERE id = @ID;
END //

CREATE PROCEDURE ixnotro_Order_Status_u()
BEGIN
  UPDATE ixnotro_Order SET StatusCode = @StatusCode, LastUpdated = UTC_TIMESTAMP() WHERE id = @ID;
END //

CREATE PROCEDURE ixnotro_Order_PaymentStatus_u()
BEGIN
  UPDATE ixnotro_Order SET PaymentStatus = @PaymentStatus, LastUpdated = UTC_TIMESTAMP() WHERE id = @ID;
END //

CREATE PROCEDURE ixnotro_Order_ShippingStatus_u()
BEGIN
  UPDATE ixnotro_Order SET ShippingStatus = @ShippingStatus, LastUpdated = UTC_TIMESTAMP() WHERE id = @ID;
END //

-- GetLastCartIDForUser: the user's most recently used cart (column ID); none for the anonymous user 0.
CREATE PROCEDURE ixnotro_Orders_LastCartForUser_s()
BEGIN
  SELECT id AS ID FROM ixnotro_Order
  WHERE UserID = @UserID AND @UserID > 0 AND StatusCode = 1
  ORDER BY LastUpdated DESC, id DESC
  LIMIT 1;
END //

-- OrderHistory.PowerSearch (also MergeCarts and OrderCleanUp, which pass a user name and status 1 for carts).
-- @Keyword '' = every order; otherwise the exact user name or the exact order number. @Status and @PaymentStatus
-- 0 = any. Range on TimeOfOrder (UTC), both ends inclusive.
CREATE PROCEDURE ixnotro_Orders_PowerSearch_s()
BEGIN
  SELECT id AS ID, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus, LastUpdated, BillingAddress
  FROM ixnotro_Order
  WHERE (COALESCE(@Keyword, '') = ''
         OR UserName = @Keyword
         OR CAST(CompletedOrderID AS CHAR) = TRIM(@Keyword))
    AND (COALESCE(@Status, 0) = 0 OR StatusCode = @Status)
    AND (COALESCE(@PaymentStatus, 0) = 0 OR PaymentStatus = @PaymentStatus)
    AND TimeOfOrder >= CAST(@StartDate AS DATETIME)
    AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
  ORDER BY TimeOfOrder DESC, id DESC;
END //

-- The order lists below return the same columns: id, order number, time (UTC), user, totals and the three status
-- codes. "Placed" orders are all but carts (1), canceled (-1) and voided (999) orders.

-- OrderHistory.FindOrdersForDay / GetMonthlyOrders: the placed orders in the range (grandtotal, SubTotal,
-- ShippingTotal, HandlingFee and TaxTotal are summed per day).
CREATE PROCEDURE ixnotro_Orders_ByDate_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, ShippingTotal, HandlingFee, TaxTotal, OrderDiscountsTotal, ShippingDiscountsTotal,
      GiftWrapCharge, StatusCode, PaymentStatus, ShippingStatus
  FROM ixnotro_Order
  WHERE StatusCode NOT IN (-1, 1, 999)
    AND TimeOfOrder >= CAST(@StartDate AS DATETIME) AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
  ORDER BY TimeOfOrder, id;
END //

-- Orders_FindOrdersByTypeAndDate: the orders with one status code in the range.
CREATE PROCEDURE ixnotro_Orders_ByTypeAndDate_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, ShippingTotal, HandlingFee, TaxTotal, StatusCode, PaymentStatus, ShippingStatus
  FROM ixnotro_Order
  WHERE StatusCode = @StatusCode
    AND TimeOfOrder >= CAST(@StartDate AS DATETIME) AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
  ORDER BY TimeOfOrder DESC, id DESC;
END //

-- OrderHistory.FindOrdersByCoupon: the placed orders that used the coupon.
CREATE PROCEDURE ixnotro_Orders_ByCoupon_s()
BEGIN
  SELECT o.id, COALESCE(CAST(o.CompletedOrderID AS CHAR), '') AS CompletedOrderID, o.TimeOfOrder, o.UserID,
      o.UserName, o.GrandTotal, o.SubTotal, o.OrderDiscountsTotal, o.ShippingDiscountsTotal, o.StatusCode,
      o.PaymentStatus, o.ShippingStatus, c.CouponCode
  FROM ixnotro_Order o JOIN ixnotro_OrderCoupon c ON c.OrderID = o.id
  WHERE c.CouponCode = @CouponCode AND o.StatusCode NOT IN (-1, 1, 999)
  ORDER BY o.TimeOfOrder DESC, o.id DESC;
END //

-- OrderHistory.OrderTotalByCoupon: sum of the grand totals of the orders above (never NULL; read with Decimal.Parse).
CREATE PROCEDURE ixnotro_Orders_TotalByCoupon_s()
BEGIN
  SELECT CAST(COALESCE(SUM(o.GrandTotal), 0) AS DECIMAL(19,2)) AS Total
  FROM ixnotro_Order o JOIN ixnotro_OrderCoupon c ON c.OrderID = o.id
  WHERE c.CouponCode = @CouponCode AND o.StatusCode NOT IN (-1, 1, 999);
END //

-- OrderHistory.FindOrdersByAffiliate: the affiliate's placed orders in the range, newest first; @Records > 0 keeps
-- only that many (-1 = all).
CREATE PROCEDURE ixnotro_Orders_ByAffiliate_s()
BEGIN
  DECLARE n INT DEFAULT 2147483647;
  IF COALESCE(@Records, -1) > 0 THEN SET n = @Records; END IF;
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus, AffiliateID
  FROM ixnotro_Order
  WHERE AffiliateID = @AffiliateID AND StatusCode NOT IN (-1, 1, 999)
    AND TimeOfOrder >= CAST(@StartDate AS DATETIME) AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
  ORDER BY TimeOfOrder DESC, id DESC
  LIMIT n;
END //

-- OrderHistory.OrderTotalByAffiliate: sum of the grand totals of the orders Orders_ByAffiliate_s lists.
CREATE PROCEDURE ixnotro_Orders_TotalByAffiliate_s()
BEGIN
  DECLARE n INT DEFAULT 2147483647;
  IF COALESCE(@Records, -1) > 0 THEN SET n = @Records; END IF;
  SELECT CAST(COALESCE(SUM(t.GrandTotal), 0) AS DECIMAL(19,2)) AS Total
  FROM (SELECT GrandTotal FROM ixnotro_Order
        WHERE AffiliateID = @AffiliateID AND StatusCode NOT IN (-1, 1, 999)
          AND TimeOfOrder >= CAST(@StartDate AS DATETIME) AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
        ORDER BY TimeOfOrder DESC, id DESC
        LIMIT n) t;
END //

-- OrderServices.FindUnpaidOrders: placed orders not yet fully paid (payment status other than 30 Charged).
CREATE PROCEDURE ixnotro_Order_Unpaid_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus
  FROM ixnotro_Order
  WHERE StatusCode NOT IN (-1, 1, 999) AND PaymentStatus <> 30
  ORDER BY TimeOfOrder DESC, id DESC;
END //

-- OrderServices.FindUnshippedOrders: placed orders not yet fully shipped (shipping status other than 3).
CREATE PROCEDURE ixnotro_Order_Unshipped_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus
  FROM ixnotro_Order
  WHERE StatusCode NOT IN (-1, 1, 999) AND ShippingStatus <> 3
  ORDER BY TimeOfOrder DESC, id DESC;
END //

-- OrderHistory.OrderManagerSearch2, one procedure per OrderSearchMode, each over TimeOfOrder in [@StartDate,
-- @EndDate] (UTC). All = every order but carts; Completed = 3; OnHold = 200; Problem = 100; Unpaid and Unshipped as
-- Order_Unpaid_s / Order_Unshipped_s.
CREATE PROCEDURE ixnotro_OrderManager2_All_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus, BillingAddress
  FROM ixnotro_Order
  WHERE StatusCode <> 1
    AND TimeOfOrder >= CAST(@StartDate AS DATETIME) AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
  ORDER BY TimeOfOrder DESC, id DESC;
END //

CREATE PROCEDURE ixnotro_OrderManager2_Completed_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus, BillingAddress
  FROM ixnotro_Order
  WHERE StatusCode = 3
    AND TimeOfOrder >= CAST(@StartDate AS DATETIME) AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
  ORDER BY TimeOfOrder DESC, id DESC;
END //

CREATE PROCEDURE ixnotro_OrderManager2_OnHold_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus, BillingAddress
  FROM ixnotro_Order
  WHERE StatusCode = 200
    AND TimeOfOrder >= CAST(@StartDate AS DATETIME) AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
  ORDER BY TimeOfOrder DESC, id DESC;
END //

CREATE PROCEDURE ixnotro_OrderManager2_Problem_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus, BillingAddress
  FROM ixnotro_Order
  WHERE StatusCode = 100
    AND TimeOfOrder >= CAST(@StartDate AS DATETIME) AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
  ORDER BY TimeOfOrder DESC, id DESC;
END //

CREATE PROCEDURE ixnotro_OrderManager2_Unpaid_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus, BillingAddress
  FROM ixnotro_Order
  WHERE StatusCode NOT IN (-1, 1, 999) AND PaymentStatus <> 30
    AND TimeOfOrder >= CAST(@StartDate AS DATETIME) AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
  ORDER BY TimeOfOrder DESC, id DESC;
END //

CREATE PROCEDURE ixnotro_OrderManager2_Unshipped_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
      GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus, BillingAddress
  FROM ixnotro_Order
  WHERE StatusCode NOT IN (-1, 1, 999) AND ShippingStatus <> 3
    AND TimeOfOrder >= CAST(@StartDate AS DATETIME) AND TimeOfOrder <= CAST(@EndDate AS DATETIME)
  ORDER BY TimeOfOrder DESC, id DESC;
END //

-- OrderServices.GetOrderStatusCodes / OrderItems.GetStatusCodes: code and name, in code order.
CREATE PROCEDURE ixnotro_Orders_StatusCodes_s()
BEGIN
  SELECT StatusCode, StatusName FROM ixnotro_OrderStatusCode ORDER BY StatusCode;
END //

CREATE PROCEDURE ixnotro_Orders_ItemStatusCodes_s()
BEGIN
  SELECT StatusCode, StatusName FROM ixnotro_OrderItemStatusCode ORDER BY StatusCode;
END //

-- ===== OrderItem ===============================================================================================

CREATE PROCEDURE ixnotro_OrderItem_i()
BEGIN
  INSERT INTO ixnotro_OrderItem (OrderID, ProductID, DisplayName, OriginalBasePrice, SitePrice, AdjustedSitePrice,
      SiteCost, Qty, LineTotal, LineTaxTotal, PackageID, StatusCode, ShipSeparately, NonShipping, DropShipAddressID,
      DropShipMode, TaxClass, TaxExempt, Weight, Length, Width, Height, MinimumQty, DisplayDescription, ImageURL,
      ExtraInformation, ShippingCost, GiftWrap, GiftWrapMessage, GiftWrapAllowed, InventoryKey, QtyShipped,
      QtyReturned, ParentID)
  VALUES (@OrderID, COALESCE(@ProductID, ''), COALESCE(@DisplayName, ''),
      COALESCE(NULLIF(@OriginalBasePrice, ''), 0), COALESCE(NULLIF(@SitePrice, ''), 0),
      COALESCE(NULLIF(@AdjustedSitePrice, ''), 0), COALESCE(NULLIF(@SiteCost, ''), 0), COALESCE(@Qty, 1),
      COALESCE(NULLIF(@LineTotal, ''), 0), COALESCE(NULLIF(@LineTaxTotal, ''), 0), COALESCE(@PackageID, 0),
      COALESCE(@StatusCode, 1), IF(COALESCE(@ShipSeparately, 0) <> 0, 1, 0), IF(COALESCE(@NonShipping, 0) <> 0, 1, 0),
      COALESCE(@DropShipAddressID, -1), COALESCE(@DropShipMode, 1), COALESCE(@TaxClass, -1),
      IF(COALESCE(@TaxExempt, 0) <> 0, 1, 0), COALESCE(NULLIF(@Weight, ''), 0), COALESCE(NULLIF(@Length, ''), 0),
      COALESCE(NULLIF(@Width, ''), 0), COALESCE(NULLIF(@Height, ''), 0), COALESCE(@MinimumQty, 1),
      COALESCE(@DisplayDescription, ''), COALESCE(@ImageURL, ''), NULLIF(@ExtraInformation, ''),
      COALESCE(NULLIF(@ShippingCost, ''), 0), IF(COALESCE(@GiftWrap, 0) <> 0, 1, 0), COALESCE(@GiftWrapMessage, ''),
      IF(COALESCE(@GiftWrapAllowed, 0) <> 0, 1, 0), COALESCE(@InventoryKey, ''), COALESCE(@QtyShipped, 0),
      COALESCE(@QtyReturned, 0), COALESCE(@ParentID, 0));
  SELECT LAST_INSERT_ID() AS NewID;
END //

-- OrderItems.Update (also moves a line to another order: MergeCarts).
CREATE PROCEDURE ixnotro_OrderItem_u()
BEGIN
  UPDATE ixnotro_OrderItem SET
      OrderID = @OrderID,
      ProductID = COALESCE(@ProductID, ''),
      DisplayName = COALESCE(@DisplayName, ''),
      OriginalBasePrice = COALESCE(NULLIF(@OriginalBasePrice, ''), 0),
      SitePrice = COALESCE(NULLIF(@SitePrice, ''), 0),
      AdjustedSitePrice = COALESCE(NULLIF(@AdjustedSitePrice, ''), 0),
      SiteCost = COALESCE(NULLIF(@SiteCost, ''), 0),
      Qty = COALESCE(@Qty, 1),
      LineTotal = COALESCE(NULLIF(@LineTotal, ''), 0),
      LineTaxTotal = COALESCE(NULLIF(@LineTaxTotal, ''), 0),
      PackageID = COALESCE(@PackageID, 0),
      StatusCode = COALESCE(@StatusCode, 1),
      ShipSeparately = IF(COALESCE(@ShipSeparately, 0) <> 0, 1, 0),
      NonShipping = IF(COALESCE(@NonShipping, 0) <> 0, 1, 0),
      DropShipAddressID = COALESCE(@DropShipAddressID, -1),
      DropShipMode = COALESCE(@DropShipMode, 1),
      TaxClass = COALESCE(@TaxClass, -1),
      TaxExempt = IF(COALESCE(@TaxExempt, 0) <> 0, 1, 0),
      Weight = COALESCE(NULLIF(@Weight, ''), 0),
      Length = COALESCE(NULLIF(@Length, ''), 0),
      Width = COALESCE(NULLIF(@Width, ''), 0),
      Height = COALESCE(NULLIF(@Height, ''), 0),
      MinimumQty = COALESCE(@MinimumQty, 1),
      DisplayDescription = COALESCE(@DisplayDescription, ''),
      ImageURL = COALESCE(@ImageURL, ''),
      ExtraInformation = NULLIF(@ExtraInformation, ''),
      ShippingCost = COALESCE(NULLIF(@ShippingCost, ''), 0),
      GiftWrap = IF(COALESCE(@GiftWrap, 0) <> 0, 1, 0),
      GiftWrapMessage = COALESCE(@GiftWrapMessage, ''),
      GiftWrapAllowed = IF(COALESCE(@GiftWrapAllowed, 0) <> 0, 1, 0),
      InventoryKey = COALESCE(@InventoryKey, ''),
      QtyShipped = COALESCE(@QtyShipped, 0),
      QtyReturned = COALESCE(@QtyReturned, 0),
      ParentID = COALESCE(@ParentID, 0)
  WHERE ID = @ID;
END //

-- OrderItems.GetByID: the line with its status name.
CREATE PROCEDURE ixnotro_OrderItem_s()
BEGIN
  SELECT i.ID, i.OrderID, i.ProductID, i.Qty, i.DisplayName, i.OriginalBasePrice, i.SitePrice, i.AdjustedSitePrice,
      i.SiteCost, i.TaxExempt, i.TaxClass, i.NonShipping, i.ShipSeparately, i.DropShipMode, i.DropShipAddressID,
      i.LineTotal, i.LineTaxTotal, i.PackageID, i.StatusCode, s.StatusName, i.Weight, i.Length, i.Height, i.Width,
      i.MinimumQty, i.DisplayDescription, i.ImageURL, i.ExtraInformation, i.GiftWrap, i.GiftWrapMessage,
      i.GiftWrapAllowed, i.InventoryKey, i.ShippingCost, i.QtyShipped, i.QtyReturned, i.ParentID
  FROM ixnotro_OrderItem i LEFT JOIN ixnotro_OrderItemStatusCode s ON s.StatusCode = i.StatusCode
  WHERE i.ID = @ID;
END //

CREATE PROCEDURE ixnotro_OrderItem_d()
BEGIN
  DELETE FROM ixnotro_OrderItem WHERE ID = @ID;
END //

-- Order.LoadItems: the order's line ids, in the order they were added.
CREATE PROCEDURE ixnotro_OrderItemByOrderID_s()
BEGIN
  SELECT ID FROM ixnotro_OrderItem WHERE OrderID = @ID ORDER BY ID;
END //

-- ShippingServices.Packages.GetItemsForPackage: the line ids in a package.
CREATE PROCEDURE ixnotro_OrderItem_ByPackageID_s()
BEGIN
  SELECT ID FROM ixnotro_OrderItem WHERE PackageID = @PackageID AND @PackageID > 0 ORDER BY ID;
END //

-- ===== OrderCoupon =============================================================================================

-- AddCouponToOrder: adding a code the order already has changes nothing and still reports its row (success).
CREATE PROCEDURE ixnotro_OrderCoupon_i()
BEGIN
  INSERT INTO ixnotro_OrderCoupon (OrderID, CouponCode) VALUES (@OrderID, TRIM(@CouponCode))
  ON DUPLICATE KEY UPDATE CouponCode = CouponCode;
END //

CREATE PROCEDURE ixnotro_OrderCoupon_d()
BEGIN
  DELETE FROM ixnotro_OrderCoupon WHERE OrderID = @OrderID AND CouponCode = TRIM(@CouponCode);
END //

-- ===== OrderNote ===============================================================================================

CREATE PROCEDURE ixnotro_OrderNote_i()
BEGIN
  INSERT INTO ixnotro_OrderNote (OrderID, AuditDate, Note)
  VALUES (@OrderID, COALESCE(NULLIF(@AuditDate, ''), UTC_TIMESTAMP()), COALESCE(@Note, ''));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_OrderNote_u()
BEGIN
  UPDATE ixnotro_OrderNote SET
      OrderID = @OrderID,
      AuditDate = COALESCE(NULLIF(@AuditDate, ''), AuditDate),
      Note = COALESCE(@Note, '')
  WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_OrderNote_s()
BEGIN
  SELECT ID, OrderID, AuditDate, Note FROM ixnotro_OrderNote WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_OrderNote_d()
BEGIN
  DELETE FROM ixnotro_OrderNote WHERE ID = @ID;
END //

-- ===== OrderPayment ============================================================================================

CREATE PROCEDURE ixnotro_OrderPayment_i()
BEGIN
  INSERT INTO ixnotro_OrderPayment (OrderID, AuditDate, PaymentType, PaymentMethod, Amount, CheckNumber,
      GiftCertificateNumber, CreditCardNumber, CreditCardType, CreditCardExpMonth, CreditCardExpYear, CreditCardHolder,
      TransactionReferenceNumber, TransactionResponseCode, Note, PurchaseOrderNumber, AuthorizationOnly)
  VALUES (@OrderID, COALESCE(NULLIF(@AuditDate, ''), UTC_TIMESTAMP()), COALESCE(@PaymentType, 0),
      COALESCE(@PaymentMethod, 0), COALESCE(NULLIF(@Amount, ''), 0), COALESCE(@CheckNumber, ''),
      COALESCE(@GiftCertificateNumber, ''), COALESCE(@CreditCardNumber, ''), COALESCE(@CreditCardType, 0),
      COALESCE(@CreditCardExpMonth, 1), COALESCE(@CreditCardExpYear, 1900), COALESCE(@CreditCardHolder, ''),
      COALESCE(@TransactionReferenceNumber, ''), COALESCE(@TransactionResponseCode, ''), COALESCE(@Note, ''),
      COALESCE(@PurchaseOrderNumber, ''), IF(COALESCE(@AuthorizationOnly, 0) <> 0, 1, 0));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_OrderPayment_u()
BEGIN
  UPDATE ixnotro_OrderPayment SET
      OrderID = @OrderID,
      AuditDate = COALESCE(NULLIF(@AuditDate, ''), AuditDate),
      PaymentType = COALESCE(@PaymentType, 0),
      PaymentMethod = COALESCE(@PaymentMethod, 0),
      Amount = COALESCE(NULLIF(@Amount, ''), 0),
      CheckNumber = COALESCE(@CheckNumber, ''),
      GiftCertificateNumber = COALESCE(@GiftCertificateNumber, ''),
      CreditCardNumber = COALESCE(@CreditCardNumber, ''),
      CreditCardType = COALESCE(@CreditCardType, 0),
      CreditCardExpMonth = COALESCE(@CreditCardExpMonth, 1),
      CreditCardExpYear = COALESCE(@CreditCardExpYear, 1900),
      CreditCardHolder = COALESCE(@CreditCardHolder, ''),
      TransactionReferenceNumber = COALESCE(@TransactionReferenceNumber, ''),
      TransactionResponseCode = COALESCE(@TransactionResponseCode, ''),
      Note = COALESCE(@Note, ''),
      PurchaseOrderNumber = COALESCE(@PurchaseOrderNumber, ''),
      AuthorizationOnly = IF(COALESCE(@AuthorizationOnly, 0) <> 0, 1, 0)
  WHERE ID = @ID;
END //

-- OrderPayments.GetPaymentByID (the data layer decodes CreditCardNumber with the order's salt).
CREATE PROCEDURE ixnotro_OrderPayment_s()
BEGIN
  SELECT ID, OrderID, AuditDate, PaymentType, PaymentMethod, Amount, CheckNumber, GiftCertificateNumber,
      CreditCardNumber, CreditCardType, CreditCardExpMonth, CreditCardExpYear, CreditCardHolder,
      TransactionReferenceNumber, TransactionResponseCode, Note, PurchaseOrderNumber, AuthorizationOnly
  FROM ixnotro_OrderPayment WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_OrderPayment_d()
BEGIN
  DELETE FROM ixnotro_OrderPayment WHERE ID = @ID;
END //

-- ===== Package / PackageXOrder =================================================================================

CREATE PROCEDURE ixnotro_Package_i()
BEGIN
  INSERT INTO ixnotro_Package (SourceAddress, DestinationAddress, DeclaredValue, Length, Width, Height, Weight,
      ShippingType, ShippingServiceCode, ShippingMethodName, ShippingCost, TrackingNumber, ShipDate,
      EstimatedDeliveryDate, ForSingleItem)
  VALUES (@SourceAddress, @DestinationAddress, COALESCE(NULLIF(@DeclaredValue, ''), 0),
      COALESCE(NULLIF(@Length, ''), 0), COALESCE(NULLIF(@Width, ''), 0), COALESCE(NULLIF(@Height, ''), 0),
      COALESCE(NULLIF(@Weight, ''), 0), COALESCE(@ShippingType, 0), COALESCE(@ShippingServiceCode, ''),
      COALESCE(@ShippingMethodName, ''), COALESCE(NULLIF(@ShippingCost, ''), 0), COALESCE(@TrackingNumber, ''),
      COALESCE(NULLIF(@ShipDate, ''), UTC_TIMESTAMP()), COALESCE(NULLIF(@EstimatedDeliveryDate, ''), UTC_TIMESTAMP()),
      IF(COALESCE(@ForSingleItem, 0) <> 0, 1, 0));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_Package_u()
BEGIN
  UPDATE ixnotro_Package SET
      SourceAddress = @SourceAddress,
      DestinationAddress = @DestinationAddress,
      DeclaredValue = COALESCE(NULLIF(@DeclaredValue, ''), 0),
      Length = COALESCE(NULLIF(@Length, ''), 0),
      Width = COALESCE(NULLIF(@Width, ''), 0),
      Height = COALESCE(NULLIF(@Height, ''), 0),
      Weight = COALESCE(NULLIF(@Weight, ''), 0),
      ShippingType = COALESCE(@ShippingType, 0),
      ShippingServiceCode = COALESCE(@ShippingServiceCode, ''),
      ShippingMethodName = COALESCE(@ShippingMethodName, ''),
      ShippingCost = COALESCE(NULLIF(@ShippingCost, ''), 0),
      TrackingNumber = COALESCE(@TrackingNumber, ''),
      ShipDate = COALESCE(NULLIF(@ShipDate, ''), ShipDate),
      EstimatedDeliveryDate = COALESCE(NULLIF(@EstimatedDeliveryDate, ''), EstimatedDeliveryDate),
      ForSingleItem = IF(COALESCE(@ForSingleItem, 0) <> 0, 1, 0)
  WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_Package_s()
BEGIN
  SELECT ID, SourceAddress, DestinationAddress, DeclaredValue, Length, Width, Height, Weight, ShippingType,
      ShippingServiceCode, ShippingMethodName, ShippingCost, TrackingNumber, ShipDate, EstimatedDeliveryDate,
      ForSingleItem
  FROM ixnotro_Package WHERE ID = @ID;
END //

-- ShippingServices.Packages.Delete: the package and its links to orders; the package row goes last (links are
-- deleted only when the package exists, as in Order_d).
CREATE PROCEDURE ixnotro_Package_d()
BEGIN
  IF EXISTS (SELECT 1 FROM ixnotro_Package WHERE ID = @ID) THEN
    DELETE FROM ixnotro_PackageXOrder WHERE PackageID = @ID;
  END IF;
  DELETE FROM ixnotro_Package WHERE ID = @ID;
END //

-- AddPackageToOrder: linking a package already linked changes nothing and still reports its row (success).
CREATE PROCEDURE ixnotro_PackageXOrder_i()
BEGIN
  INSERT INTO ixnotro_PackageXOrder (OrderID, PackageID) VALUES (@OrderID, @PackageID)
  ON DUPLICATE KEY UPDATE PackageID = PackageID;
END //

CREATE PROCEDURE ixnotro_PackageXOrder_d()
BEGIN
  DELETE FROM ixnotro_PackageXOrder WHERE OrderID = @OrderID AND PackageID = @PackageID;
END //

-- Order.LoadPackages (@ID = order id): package ids, oldest first (Packages(0) is the order's first package).
CREATE PROCEDURE ixnotro_PackageXOrder_s()
BEGIN
  SELECT PackageID FROM ixnotro_PackageXOrder WHERE OrderID = @ID ORDER BY PackageID;
END //

DELIMITER ;

-- ---------------------------------------------------------------------------------------------------------------
-- Seed rows
-- ---------------------------------------------------------------------------------------------------------------

INSERT INTO ixnotro_OrderStatusCode (StatusCode, StatusName) VALUES
  (-1, 'Canceled'), (1, 'Shopping Cart'), (2, 'In Process'), (3, 'Completed'), (100, 'Problem Order'),
  (200, 'On Hold'), (999, 'Voided');

INSERT INTO ixnotro_OrderItemStatusCode (StatusCode, StatusName) VALUES
  (-1, 'Canceled'), (1, 'In Process'), (2, 'Shipped'), (3, 'Back Ordered');
