-- Store settings, the event log and the settings of plug-in components.
-- Loaded after 00_database.sql (see its conventions).

-- ---------------------------------------------------------------------------------------------------------------
-- Tables
-- ---------------------------------------------------------------------------------------------------------------

-- One row per store setting (WebAppSettings). WebAppSetting_u is the only writer and updates only, so every key the
-- WebAppSettings class reads is seeded below.
CREATE TABLE ixnotro_WebAppSetting (
  SettingName  VARCHAR(100) NOT NULL,
  SettingValue MEDIUMTEXT   NOT NULL,
  PRIMARY KEY (SettingName)
) ENGINE=InnoDB;

-- EventLog.LogEvent: Source is the caller's text (often an exception's stack trace, sometimes none); Message has no
-- size limit.
CREATE TABLE ixnotro_EventLog (
  ID        INT        NOT NULL AUTO_INCREMENT,
  EventTime DATETIME   NOT NULL,
  Source    TEXT       NOT NULL,
  Message   LONGTEXT   NOT NULL,
  PRIMARY KEY (ID),
  KEY IX_EventLog_EventTime (EventTime)
) ENGINE=InnoDB;

-- ComponentConfigurationProvider: settings of a plug-in (payment processor, ...), values stored as the provider
-- encodes them.
CREATE TABLE ixnotro_ComponentSetting (
  ComponentID  VARCHAR(100) NOT NULL,
  SettingName  VARCHAR(100) NOT NULL,
  SettingValue MEDIUMTEXT   NOT NULL,
  PRIMARY KEY (ComponentID, SettingName)
) ENGINE=InnoDB;

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures
-- ---------------------------------------------------------------------------------------------------------------
DELIMITER //

-- WebAppSettings.Load / ToDataTable: read by position (0 = name, 1 = value).
CREATE PROCEDURE ixnotro_WebAppSettings_s()
BEGIN
  SELECT SettingName, SettingValue FROM ixnotro_WebAppSetting ORDER BY SettingName;
END //

-- WebAppSettings.GetSetting outside a request: column SettingValue; no row for an unknown name.
CREATE PROCEDURE ixnotro_WebAppSetting_s()
BEGIN
  SELECT SettingName, SettingValue FROM ixnotro_WebAppSetting WHERE SettingName = @SettingName;
END //

-- WebAppSettings.UpdateSetting: update only; 0 rows (False) for a name that is not seeded.
CREATE PROCEDURE ixnotro_WebAppSetting_u()
BEGIN
  UPDATE ixnotro_WebAppSetting SET SettingValue = COALESCE(@SettingValue, '') WHERE SettingName = @SettingName;
END //

-- EventLog.LogEvent: exactly one row.
CREATE PROCEDURE ixnotro_EventLog_i()
BEGIN
  INSERT INTO ixnotro_EventLog (EventTime, Source, Message)
  VALUES (COALESCE(CAST(NULLIF(@EventTime, '') AS DATETIME), NOW()), COALESCE(@Source, ''), COALESCE(@Message, ''));
END //

-- EventLog.GetEvents: most recent first.
CREATE PROCEDURE ixnotro_EventLog_All_s()
BEGIN
  SELECT ID, EventTime, Source, Message FROM ixnotro_EventLog ORDER BY EventTime DESC, ID DESC;
END //

CREATE PROCEDURE ixnotro_EventLog_d()
BEGIN
  DELETE FROM ixnotro_EventLog WHERE ID = @ID;
END //

-- EventLog.ClearAllEvents: False when the log was already empty.
CREATE PROCEDURE ixnotro_EventLog_All_d()
BEGIN
  DELETE FROM ixnotro_EventLog;
END //

-- ComponentConfigurationProvider.SaveSetting: the only writer, so insert-or-update (1 row, or 2 when a value changed).
CREATE PROCEDURE ixnotro_ComponentSetting_i()
BEGIN
  INSERT INTO ixnotro_ComponentSetting (ComponentID, SettingName, SettingValue)
  VALUES (COALESCE(@ComponentID, ''), COALESCE(@SettingName, ''), COALESCE(@SettingValue, ''))
  ON DUPLICATE KEY UPDATE SettingValue = VALUES(SettingValue);
END //

-- ComponentConfigurationProvider.GetSetting: the value in column 0.
CREATE PROCEDURE ixnotro_ComponentSetting_s()
BEGIN
  SELECT SettingValue FROM ixnotro_ComponentSetting WHERE ComponentID = @ComponentID AND SettingName = @SettingName;
END //

-- ComponentConfigurationProvider.GetAllSettings: columns settingName, settingValue.
CREATE PROCEDURE ixnotro_ComponentSettings_s()
BEGIN
  SELECT SettingName AS settingName, SettingValue AS settingValue
    FROM ixnotro_ComponentSetting WHERE ComponentID = @ComponentID ORDER BY SettingName;
END //

DELIMITER ;

-- ---------------------------------------------------------------------------------------------------------------
-- Seed: every key the WebAppSettings class reads. Flags "0"; text empty; numbers and enums where the getter parses
-- (Integer.Parse, Decimal.Parse, CInt, DateTime.Parse) or the code needs a usable value (cookie names and minutes,
-- the mail sender addresses and the order-mail subjects, which carry the tags MailServices replaces). Outside
-- servers are this machine: the mail server and the carriers' rate servers (local stand-ins on port 8091).
-- FedExAccountNumber and FedExMeterNumber are read with CInt. UPSRatesPickupType 1 = daily pickup,
-- UPSRatesPackageType 2 = customer-supplied package, HandlingFeeType 2 = per order, SearchResultsDisplayStyle 1 =
-- grid, AffiliateCommissionType 1 = percentage, AffiliateConflictResolution 1 = favour the old affiliate. Order
-- numbers go up by one from LastOrderNumber. CCProcessorID stays empty for the payment plug-in to set.
-- ---------------------------------------------------------------------------------------------------------------
INSERT INTO ixnotro_WebAppSetting (SettingName, SettingValue) VALUES
  ('AdminOrderReceiptFrom', 'store@example.com'),
  ('AdminOrderReceiptInHTML', '0'),
  ('AdminOrderReceiptSubject', 'New order [[ordernumber]] from [[username]]'),
  ('AffiliateCommission', '0'),
  ('AffiliateCommissionType', '1'),
  ('AffiliateConflictResolution', '1'),
  ('AffiliateQueryStringName', 'affid'),
  ('AffiliateReferralDays', '30'),
  ('AffiliateSignupAllowed', '0'),
  ('AllowAffiliateThemes', '0'),
  ('AllowFreeOrders', '0'),
  ('AllowMultipleShippingAddresses', '0'),
  ('AllowPersonalizedThemes', '0'),
  ('AmazonAssociateID', ''),
  ('AutoEmailStatusChanges', '0'),
  ('BillAddressRequireCompany', '0'),
  ('BillAddressRequireFax', '0'),
  ('BillAddressRequireFirstName', '0'),
  ('BillAddressRequireLastName', '0'),
  ('BillAddressRequirePhone', '0'),
  ('BillAddressRequireWebSiteURL', '0'),
  ('BillAddressShowCompany', '0'),
  ('BillAddressShowFax', '0'),
  ('BillAddressShowMiddleInitial', '0'),
  ('BillAddressShowPhone', '0'),
  ('BillAddressShowWebSiteURL', '0'),
  ('CCProcessorID', ''),
  ('CartCookieName', 'IXNOTROCart'),
  ('CartCookieTime', '43200'),
  ('CategoryAdvancedDescriptionSpace', ''),
  ('ChargeAtCheckout', '0'),
  ('ChargeTaxOnGiftWrap', '0'),
  ('ChargeTaxOnNonShippingItems', '0'),
  ('ChargeTaxOnShipping', '0'),
  ('CheckoutShowSpecialInstructions', '0'),
  ('CleanUpCCDays', '90'),
  ('CleanUpCartDays', '30'),
  ('CleanUpIntervalDays', '1'),
  ('CleanUpLastRun', '2000-01-01T00:00:00'),
  ('ContactAddress', ''),
  ('ContactEmail', 'store@example.com'),
  ('Copyright', ''),
  ('CurrentStyleSheet', ''),
  ('DefaultOrderManagerDateRange', '0'),
  ('DisableInventory', '0'),
  ('DisableProductCaching', '0'),
  ('DisableStrictInventory', '0'),
  ('EmailDropShipperFrom', 'store@example.com'),
  ('EmailDropShipperInHTML', '0'),
  ('EmailDropShipperOnAuthorization', '0'),
  ('EmailDropShipperSubject', 'Drop ship request for order [[ordernumber]]'),
  ('EmailMerchantAddress', 'store@example.com'),
  ('EmailMerchantFlag', '0'),
  ('FedExAccountNumber', '123456789'),
  ('FedExAlwaysUseResidential', '0'),
  ('FedExCustomerNumber', ''),
  ('FedExDropOffType', ''),
  ('FedExMeterNumber', '1234567'),
  ('FedExServiceURL', 'http://127.0.0.1:8091/fedex'),
  ('ForgotPasswordMailFrom', 'store@example.com'),
  ('ForgotPasswordMailInHTML', '0'),
  ('ForgotPasswordMailSubject', 'Your password'),
  ('GiftCertificatesAllowed', '0'),
  ('GiftCertificatesMaximum', '1000'),
  ('GiftCertificatesMinimum', '0'),
  ('GiftWrapCharge', '0'),
  ('GiftWrapEnabled', '0'),
  ('HandlingFee', '0'),
  ('HandlingFeeType', '2'),
  ('Images_ForceSizes', '0'),
  ('Images_MediumHeight', '220'),
  ('Images_MediumWidth', '220'),
  ('Images_SmallHeight', '110'),
  ('Images_SmallWidth', '110'),
  ('Images_TinyHeight', '50'),
  ('Images_TinyWidth', '50'),
  ('InventoryLowEmail', ''),
  ('InventoryLowHours', '24'),
  ('InventoryLowLastRun', '2000-01-01T00:00:00'),
  ('LastOrderNumber', '1000'),
  ('LeftCategoryLevels', '1'),
  ('MailServer', '127.0.0.1'),
  ('MailServerPassword', ''),
  ('MailServerUseAuthentication', '0'),
  ('MailServerUsername', ''),
  ('MainMenuShowCategories', '0'),
  ('MenuMaxTabs', '10'),
  ('MergeCartItems', '0'),
  ('MetaDescription', ''),
  ('MetaKeywords', ''),
  ('NewProductBadgeAllowed', '0'),
  ('NewProductBadgeDays', '7'),
  ('OrderLimitAmount', '100000'),
  ('OrderLimitQuantity', '9999'),
  ('OrderManagerHideCustomerName', '0'),
  ('OrderMinimumAmount', '0'),
  ('OrderMinimumQuantity', '0'),
  ('OrderNumberStepHigh', '1'),
  ('OrderNumberStepLow', '1'),
  ('OrderReceiptFrom', 'store@example.com'),
  ('OrderReceiptInHTML', '0'),
  ('OrderReceiptSubject', 'Your order [[ordernumber]]'),
  ('OrderUpdateFrom', 'store@example.com'),
  ('OrderUpdateInHTML', '0'),
  ('OrderUpdateSubject', 'Order [[ordernumber]] update: [[status]]'),
  ('PagerLast', 'Last'),
  ('PagerNext', 'Next'),
  ('PagerPrefix', ''),
  ('PagerShowNextLast', '0'),
  ('PagerSpacer', ' '),
  ('PagerSuffix', ''),
  ('PayPalCurrencyCode', 'USD'),
  ('PayPalItemDescription', ''),
  ('PayPalUsername', ''),
  ('PaymentDescriptionCheck', ''),
  ('PaymentDescriptionEmail', ''),
  ('PaymentDescriptionFax', ''),
  ('PaymentDescriptionPayPal', ''),
  ('PaymentDescriptionPurchaseOrder', ''),
  ('PaymentDescriptionTelephone', ''),
  ('PaymentEnabledCheck', '0'),
  ('PaymentEnabledCreditCard', '0'),
  ('PaymentEnabledEmail', '0'),
  ('PaymentEnabledFax', '0'),
  ('PaymentEnabledPayPal', '0'),
  ('PaymentEnabledPurchaseOrder', '0'),
  ('PaymentEnabledTelephone', '0'),
  ('PaymentInstructionsCheck', ''),
  ('PaymentInstructionsCreditCard', ''),
  ('PaymentInstructionsEmail', ''),
  ('PaymentInstructionsFax', ''),
  ('PaymentInstructionsPayPal', ''),
  ('PaymentInstructionsPurchaseOrder', ''),
  ('PaymentInstructionsTelephone', ''),
  ('PoweredByAffiliateID', ''),
  ('PricingLevelsBelowCostAllowed', '0'),
  ('ProductReviewAllow', '0'),
  ('ProductReviewCount', '5'),
  ('ProductReviewModerate', '0'),
  ('ProductReviewShow', '0'),
  ('ProductReviewShowKarma', '0'),
  ('ProductReviewShowRating', '0'),
  ('ReceiveProblemOrders', '0'),
  ('RequireCVV', '0'),
  ('RequireTermsAgreement', '0'),
  ('ReturnFormAllowed', '0'),
  ('ReturnFormEmail', ''),
  ('SaveCartIDToCookie', '0'),
  ('SearchResultsColumns', '3'),
  ('SearchResultsDisplayStyle', '1'),
  ('SearchResultsRows', '5'),
  ('ShipAddressRequireCompany', '0'),
  ('ShipAddressRequireFax', '0'),
  ('ShipAddressRequireFirstName', '0'),
  ('ShipAddressRequireLastName', '0'),
  ('ShipAddressRequirePhone', '0'),
  ('ShipAddressRequireWebSiteURL', '0'),
  ('ShipAddressShowCompany', '0'),
  ('ShipAddressShowFax', '0'),
  ('ShipAddressShowMiddleInitial', '0'),
  ('ShipAddressShowPhone', '0'),
  ('ShipAddressShowWebSiteURL', '0'),
  ('ShipURL_FedEx', ''),
  ('ShipURL_UPS', ''),
  ('ShipURL_USPS', ''),
  ('ShippingNoAvailableMethodsMessage', ''),
  ('ShippingRealTimeProvider', '0'),
  ('ShippingUPSDefaultPackaging', ''),
  ('ShippingUPSDefaultPaymentMethod', ''),
  ('ShippingUPSDefaultService', ''),
  ('ShippingUPSWriteXml', '0'),
  ('Shipping_UPS_AccountNumber', ''),
  ('Shipping_UPS_Default_AccountNumber', ''),
  ('Shipping_UPS_License', ''),
  ('Shipping_UPS_Password', ''),
  ('Shipping_UPS_Server', 'http://127.0.0.1:8091/ups/'),
  ('Shipping_UPS_Username', ''),
  ('Shipping_USPS_Password', ''),
  ('Shipping_USPS_Server', 'http://127.0.0.1:8091/usps'),
  ('Shipping_USPS_Username', ''),
  ('ShowHomeLinkInCategoryTree', '0'),
  ('ShowImagesInCart', '0'),
  ('ShowMiniCartTotals', '0'),
  ('ShowPoweredBy', '0'),
  ('ShowSubCategoriesWithProducts', '0'),
  ('ShowWelcomeText', '0'),
  ('SiteCultureCode', 'en-US'),
  ('SiteName', 'Example Store'),
  ('StoreCartsInSession', '0'),
  ('StoreClosed', '0'),
  ('StoreClosedDescription', ''),
  ('StoreUsersInSession', '0'),
  ('UPSRatesPackageType', '2'),
  ('UPSRatesPickupType', '1'),
  ('UPSRatesResidential', '0'),
  ('UPSRestrictions', '0'),
  ('UpperCaseAllAddresses', '0'),
  ('UseSSL', '0'),
  ('UseSSLForAdmin', '0'),
  ('UserCookieName', 'IXNOTROUser'),
  ('WebFarmUseApplicationSettingsServices', '0'),
  ('WebServicesSessionTimeoutMinutes', '90'),
  ('WishListShowOnCart', '0');
