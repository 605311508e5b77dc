-- Shipping: ship methods (+ the regions and countries each method serves) and the methods' rate tables (levels).
-- Loaded after 00_database.sql (see its conventions). The packages of an order are in the orders file.
--
-- Where a method is offered (ShipMethod_ByCountry_s, ShipMethod_ForRegionAndCountry_s):
-- * ixnotro_ShipMethodXCountry and ixnotro_ShipMethodXRegion list the countries and regions a method is ALLOWED to
--   ship to (ShipMethod_Countries_s / _Regions_s); ShipMethod_NotCountries_s / _NotRegions_s list the rest. Adding a
--   "restriction" adds a country or region to the allowed list; deleting it takes it off. A new method serves nowhere.
-- * A method serves region R of country C when R is on its list, or when C is on its list and none of C's regions is
--   (listing some regions of a country limits the method to those regions of it).
-- * An address without a region (the Core asks by country alone, or sends region '', 0 or NULL): the method serves
--   country C when C is on its list and none of C's regions is.
-- Countries and regions are the content area's tables: ixnotro_Country (natural key Code) and ixnotro_Region (ID,
-- Name, Abbreviation, CountryCode).
--
-- Rate table (ShipTable): each level of a method pairs a threshold Total with a Charge. The applicable level for an
-- amount (order subtotal, total weight or item count, as the method's type decides) is the one with the highest
-- Total not above the amount; with none (no levels, or the amount below the lowest Total) ShipTable_Charge_s returns
-- no row and the Core leaves the method out.

-- ---------------------------------------------------------------------------------------------------------------
-- Tables
-- ---------------------------------------------------------------------------------------------------------------

-- Read by ShipMethod_s (Shipping.ShipMethod.Load: id, name, type, adjustment, adjustmenttype). Type holds the
-- Core's ShippingMethodType2 value; AdjustmentType 1 = dollar amount, 2 = percentage (ShippingMethodAdjustmentType).
CREATE TABLE ixnotro_ShipMethod (
  ID             INT           NOT NULL AUTO_INCREMENT,
  Name           VARCHAR(255)  NOT NULL DEFAULT '',
  Type           INT           NOT NULL DEFAULT 0,
  Adjustment     DECIMAL(19,4) NOT NULL DEFAULT 0,
  AdjustmentType INT           NOT NULL DEFAULT 1,
  PRIMARY KEY (ID),
  KEY IX_ShipMethod_Name (Name)
) ENGINE=InnoDB;

-- The regions a method may ship to (region id of ixnotro_Region). Deleting a method deletes its rows here, in
-- ixnotro_ShipMethodXCountry and in ixnotro_ShipTable (ON DELETE CASCADE, which ShipMethod_d's row count leaves out).
CREATE TABLE ixnotro_ShipMethodXRegion (
  ShipMethodID INT NOT NULL,
  RegionID     INT NOT NULL,
  PRIMARY KEY (ShipMethodID, RegionID),
  KEY IX_ShipMethodXRegion_RegionID (RegionID),
  CONSTRAINT FK_ShipMethodXRegion_ShipMethod FOREIGN KEY (ShipMethodID) REFERENCES ixnotro_ShipMethod (ID) ON DELETE CASCADE
) ENGINE=InnoDB;

-- The countries a method may ship to (country code of ixnotro_Country).
CREATE TABLE ixnotro_ShipMethodXCountry (
  ShipMethodID INT         NOT NULL,
  CountryCode  VARCHAR(50) NOT NULL,
  PRIMARY KEY (ShipMethodID, CountryCode),
  KEY IX_ShipMethodXCountry_CountryCode (CountryCode),
  CONSTRAINT FK_ShipMethodXCountry_ShipMethod FOREIGN KEY (ShipMethodID) REFERENCES ixnotro_ShipMethod (ID) ON DELETE CASCADE
) ENGINE=InnoDB;

-- Rate-table levels of a method: at most one level per threshold Total.
CREATE TABLE ixnotro_ShipTable (
  ID       INT           NOT NULL AUTO_INCREMENT,
  MethodID INT           NOT NULL,
  Total    DECIMAL(19,4) NOT NULL DEFAULT 0,
  Charge   DECIMAL(19,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (ID),
  UNIQUE KEY UX_ShipTable_MethodID_Total (MethodID, Total),
  CONSTRAINT FK_ShipTable_ShipMethod FOREIGN KEY (MethodID) REFERENCES ixnotro_ShipMethod (ID) ON DELETE CASCADE
) ENGINE=InnoDB;

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: ShipMethod
-- ---------------------------------------------------------------------------------------------------------------

DELIMITER //

-- ShipMethod_GetAll(): every method.
CREATE PROCEDURE ixnotro_ShipMethod_All_s()
BEGIN
  SELECT ID, Name, Type, Adjustment, AdjustmentType
    FROM ixnotro_ShipMethod
   ORDER BY Name, ID;
END //

-- ShipMethod_GetAll(countryCode): the methods serving an address of this country that has no region.
CREATE PROCEDURE ixnotro_ShipMethod_ByCountry_s()
BEGIN
  SELECT m.ID, m.Name, m.Type, m.Adjustment, m.AdjustmentType
    FROM ixnotro_ShipMethod m
   WHERE EXISTS (SELECT 1 FROM ixnotro_ShipMethodXCountry xc
                  WHERE xc.ShipMethodID = m.ID AND xc.CountryCode = @CountryCode)
     AND NOT EXISTS (SELECT 1 FROM ixnotro_ShipMethodXRegion xr
                       JOIN ixnotro_Region r ON r.ID = xr.RegionID
                      WHERE xr.ShipMethodID = m.ID AND r.CountryCode = @CountryCode)
   ORDER BY m.Name, m.ID;
END //

-- ShipMethod_GetAll(countryCode, regionID): the methods serving region @RegionID (sent as text) of @CountryCode.
-- A region of '', 0 or NULL (no region) gives the same rows as ShipMethod_ByCountry_s.
CREATE PROCEDURE ixnotro_ShipMethod_ForRegionAndCountry_s()
BEGIN
  DECLARE v_RegionID INT DEFAULT NULL;
  IF TRIM(@RegionID) REGEXP '^[0-9]+$' THEN
    SET v_RegionID = CAST(TRIM(@RegionID) AS INT);
  END IF;
  SELECT m.ID, m.Name, m.Type, m.Adjustment, m.AdjustmentType
    FROM ixnotro_ShipMethod m
   WHERE EXISTS (SELECT 1 FROM ixnotro_ShipMethodXRegion xr
                   JOIN ixnotro_Region r ON r.ID = xr.RegionID
                  WHERE xr.ShipMethodID = m.ID AND xr.RegionID = v_RegionID AND r.CountryCode = @CountryCode)
      OR (EXISTS (SELECT 1 FROM ixnotro_ShipMethodXCountry xc
                   WHERE xc.ShipMethodID = m.ID AND xc.CountryCode = @CountryCode)
          AND NOT EXISTS (SELECT 1 FROM ixnotro_ShipMethodXRegion xr
                            JOIN ixnotro_Region r ON r.ID = xr.RegionID
                           WHERE xr.ShipMethodID = m.ID AND r.CountryCode = @CountryCode))
   ORDER BY m.Name, m.ID;
END //

-- ShipMethod_Load(id as text).
CREATE PROCEDURE ixnotro_ShipMethod_s()
BEGIN
  SELECT ID, Name, Type, Adjustment, AdjustmentType
    FROM ixnotro_ShipMethod
   WHERE ID = @ID;
END //

-- ShipMethod_Save: the new id as NewID.
CREATE PROCEDURE ixnotro_ShipMethod_i()
BEGIN
  INSERT INTO ixnotro_ShipMethod (Name, Type, Adjustment, AdjustmentType)
  VALUES (COALESCE(@Name, ''),
          COALESCE(@Type, 0),
          CAST(COALESCE(NULLIF(@Adjustment, ''), '0') AS DECIMAL(19,4)),
          COALESCE(@AdjustmentType, 1));
  SELECT LAST_INSERT_ID() AS NewID;
END //

-- ShipMethod_Update (id as text): rows matched (0 = no such method).
CREATE PROCEDURE ixnotro_ShipMethod_u()
BEGIN
  UPDATE ixnotro_ShipMethod
     SET Name = COALESCE(@Name, ''),
         Type = COALESCE(@Type, 0),
         Adjustment = CAST(COALESCE(NULLIF(@Adjustment, ''), '0') AS DECIMAL(19,4)),
         AdjustmentType = COALESCE(@AdjustmentType, 1)
   WHERE ID = @ID;
END //

-- ShipMethod_Delete: rows matched of the method. Its allowed regions and countries and its rate table go with it
-- (ON DELETE CASCADE). One statement on purpose: a CALL reports the affected rows of all its statements added up.
CREATE PROCEDURE ixnotro_ShipMethod_d()
BEGIN
  DELETE FROM ixnotro_ShipMethod WHERE ID = @ID;
END //

-- ShipMethod_GetTypes: the method types in use (ShippingMethodType2 values), one row each. Not read by the Core.
CREATE PROCEDURE ixnotro_ShipMethod_Types_s()
BEGIN
  SELECT DISTINCT Type
    FROM ixnotro_ShipMethod
   ORDER BY Type;
END //

-- ShipMethod_GetRegions(id): the regions the method may ship to.
CREATE PROCEDURE ixnotro_ShipMethod_Regions_s()
BEGIN
  SELECT r.ID, r.Name, r.Abbreviation, r.CountryCode
    FROM ixnotro_ShipMethodXRegion xr
    JOIN ixnotro_Region r ON r.ID = xr.RegionID
   WHERE xr.ShipMethodID = @ID
   ORDER BY r.CountryCode, r.Name, r.ID;
END //

-- ShipMethod_GetNOTRegions(id): every other region.
CREATE PROCEDURE ixnotro_ShipMethod_NotRegions_s()
BEGIN
  SELECT r.ID, r.Name, r.Abbreviation, r.CountryCode
    FROM ixnotro_Region r
   WHERE NOT EXISTS (SELECT 1 FROM ixnotro_ShipMethodXRegion xr
                      WHERE xr.ShipMethodID = @ID AND xr.RegionID = r.ID)
   ORDER BY r.CountryCode, r.Name, r.ID;
END //

-- ShipMethod_GetCountries(id): the countries the method may ship to.
CREATE PROCEDURE ixnotro_ShipMethod_Countries_s()
BEGIN
  SELECT c.Code, c.DisplayName, c.UPSCode, c.Active
    FROM ixnotro_ShipMethodXCountry xc
    JOIN ixnotro_Country c ON c.Code = xc.CountryCode
   WHERE xc.ShipMethodID = @ID
   ORDER BY c.DisplayName, c.Code;
END //

-- ShipMethod_GetNOTCountries(id): every other country.
CREATE PROCEDURE ixnotro_ShipMethod_NotCountries_s()
BEGIN
  SELECT c.Code, c.DisplayName, c.UPSCode, c.Active
    FROM ixnotro_Country c
   WHERE NOT EXISTS (SELECT 1 FROM ixnotro_ShipMethodXCountry xc
                      WHERE xc.ShipMethodID = @ID AND xc.CountryCode = c.Code)
   ORDER BY c.DisplayName, c.Code;
END //

-- ShipMethod_AddRegionRestriction (both as text): allow the region. 1 row when the method and region exist (also
-- when the region was allowed already); 0 when either does not.
CREATE PROCEDURE ixnotro_ShipMethod_RegionRestriction_i()
BEGIN
  INSERT INTO ixnotro_ShipMethodXRegion (ShipMethodID, RegionID)
  SELECT m.ID, r.ID
    FROM ixnotro_ShipMethod m
    JOIN ixnotro_Region r ON r.ID = @RegionID
   WHERE m.ID = @ShipMethodID
  ON DUPLICATE KEY UPDATE RegionID = VALUES(RegionID);
END //

-- ShipMethod_DeleteRegionRestriction (both as text): rows matched.
CREATE PROCEDURE ixnotro_ShipMethod_RegionRestriction_d()
BEGIN
  DELETE FROM ixnotro_ShipMethodXRegion
   WHERE ShipMethodID = @ShipMethodID AND RegionID = @RegionID;
END //

-- ShipMethod_AddCountryRestriction (both as text): allow the country. 1 row when the method and country exist (also
-- when the country was allowed already); 0 when either does not.
CREATE PROCEDURE ixnotro_ShipMethod_CountryRestriction_i()
BEGIN
  INSERT INTO ixnotro_ShipMethodXCountry (ShipMethodID, CountryCode)
  SELECT m.ID, c.Code
    FROM ixnotro_ShipMethod m
    JOIN ixnotro_Country c ON c.Code = @CountryCode
   WHERE m.ID = @ShipMethodID
  ON DUPLICATE KEY UPDATE CountryCode = VALUES(CountryCode);
END //

-- ShipMethod_DeleteCountryRestriction (both as text): rows matched.
CREATE PROCEDURE ixnotro_ShipMethod_CountryRestriction_d()
BEGIN
  DELETE FROM ixnotro_ShipMethodXCountry
   WHERE ShipMethodID = @ShipMethodID AND CountryCode = @CountryCode;
END //

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures: ShipTable (rate-table levels)
-- ---------------------------------------------------------------------------------------------------------------

-- ShipTable_GetLevels(@ID = method id): the levels, lowest Total first.
CREATE PROCEDURE ixnotro_ShipTable_Levels_s()
BEGIN
  SELECT ID, MethodID, Total, Charge
    FROM ixnotro_ShipTable
   WHERE MethodID = @ID
   ORDER BY Total, ID;
END //

-- ShipTable_CreateNewLevel: exactly 1 row when added; 0 when the method does not exist or already has a level at
-- this Total.
CREATE PROCEDURE ixnotro_ShipTable_i()
BEGIN
  DECLARE v_Total DECIMAL(19,4);
  DECLARE v_Charge DECIMAL(19,4);
  SET v_Total = CAST(COALESCE(NULLIF(@Total, ''), '0') AS DECIMAL(19,4));
  SET v_Charge = CAST(COALESCE(NULLIF(@Charge, ''), '0') AS DECIMAL(19,4));
  INSERT INTO ixnotro_ShipTable (MethodID, Total, Charge)
  SELECT m.ID, v_Total, v_Charge
    FROM ixnotro_ShipMethod m
   WHERE m.ID = @MethodID
     AND NOT EXISTS (SELECT 1 FROM ixnotro_ShipTable t WHERE t.MethodID = m.ID AND t.Total = v_Total);
END //

-- ShipTable_UpdateLevel (@LevelID): rows matched. Moving a level onto another level's Total of the same method
-- fails (unique key).
CREATE PROCEDURE ixnotro_ShipTable_u()
BEGIN
  UPDATE ixnotro_ShipTable
     SET Total = CAST(COALESCE(NULLIF(@Total, ''), '0') AS DECIMAL(19,4)),
         Charge = CAST(COALESCE(NULLIF(@Charge, ''), '0') AS DECIMAL(19,4))
   WHERE ID = @LevelID;
END //

-- ShipTable_DeleteLevel (@ID = level id): rows matched.
CREATE PROCEDURE ixnotro_ShipTable_d()
BEGIN
  DELETE FROM ixnotro_ShipTable WHERE ID = @ID;
END //

-- ShipTable_GetChargeLevel (@MethodID as text, @Amount as en-US text): the Charge of the applicable level, the one
-- with the highest Total not above the amount; no row when there is none.
CREATE PROCEDURE ixnotro_ShipTable_Charge_s()
BEGIN
  SELECT Charge
    FROM ixnotro_ShipTable
   WHERE MethodID = @MethodID
     AND Total <= CAST(COALESCE(NULLIF(@Amount, ''), '0') AS DECIMAL(19,4))
   ORDER BY Total DESC, ID DESC
   LIMIT 1;
END //

DELIMITER ;
