-- Membership, security and site content: user accounts, roles and their permissions, web-service tokens, the fraud
-- check lists, mailing lists, countries and regions, custom pages, policies (site pages and the order-mail
-- templates), site terms, homepage blocks, and the reports.
-- Loaded after 00_database.sql (see its conventions). The reports and UserAccount_Orders_s read the orders tables
-- (ixnotro_Order, ixnotro_OrderItem) of the orders file. "Placed" orders are all but carts (StatusCode 1),
-- canceled (-1) and voided (999) orders; order times are stored in UTC.

-- ---------------------------------------------------------------------------------------------------------------
-- Tables
-- ---------------------------------------------------------------------------------------------------------------

-- MembershipServices: Password is the salted hash (MD5Encryption), AddressBook the address collection as XML.
-- TaxExempt is a 1/0 flag. Times are the Core's local times.
CREATE TABLE ixnotro_UserAccount (
  ID            INT          NOT NULL AUTO_INCREMENT,
  UserName      VARCHAR(255) NOT NULL,
  Password      VARCHAR(255) NOT NULL DEFAULT '',
  FirstName     VARCHAR(255) NOT NULL DEFAULT '',
  LastName      VARCHAR(255) NOT NULL DEFAULT '',
  Salt          VARCHAR(100) NOT NULL DEFAULT '',
  TaxExempt     INT          NOT NULL DEFAULT 0,
  Email         VARCHAR(255) NOT NULL DEFAULT '',
  CreationDate  DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
  LastLoginDate DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PasswordHint  VARCHAR(255) NOT NULL DEFAULT '',
  Comment       TEXT         NOT NULL DEFAULT '',
  PricingLevel  INT          NOT NULL DEFAULT 0,
  AddressBook   MEDIUMTEXT   NULL,
  PRIMARY KEY (ID),
  UNIQUE KEY UX_UserAccount_UserName (UserName),
  KEY IX_UserAccount_Email (Email),
  KEY IX_UserAccount_LastName (LastName),
  KEY IX_UserAccount_FirstName (FirstName)
) ENGINE=InnoDB;

-- SecurityServices.Roles: roles are known to the Core by name only. A role's links, and a user's role links and
-- tokens, go with the role or the user (ON DELETE CASCADE, which the delete procedures' row counts leave out).
CREATE TABLE ixnotro_Role (
  ID       INT          NOT NULL AUTO_INCREMENT,
  RoleName VARCHAR(255) NOT NULL,
  PRIMARY KEY (ID),
  UNIQUE KEY UX_Role_RoleName (RoleName)
) ENGINE=InnoDB;

CREATE TABLE ixnotro_UserXRole (
  UserID INT NOT NULL,
  RoleID INT NOT NULL,
  PRIMARY KEY (UserID, RoleID),
  KEY IX_UserXRole_RoleID (RoleID),
  CONSTRAINT FK_UserXRole_UserAccount FOREIGN KEY (UserID) REFERENCES ixnotro_UserAccount (ID) ON DELETE CASCADE,
  CONSTRAINT FK_UserXRole_Role FOREIGN KEY (RoleID) REFERENCES ixnotro_Role (ID) ON DELETE CASCADE
) ENGINE=InnoDB;

-- PermissionID holds a Security.RolePermission value.
CREATE TABLE ixnotro_RoleXRolePermission (
  RoleID       INT NOT NULL,
  PermissionID INT NOT NULL,
  PRIMARY KEY (RoleID, PermissionID),
  CONSTRAINT FK_RoleXRolePermission_Role FOREIGN KEY (RoleID) REFERENCES ixnotro_Role (ID) ON DELETE CASCADE
) ENGINE=InnoDB;

-- Web-service tokens (MembershipServices.GenerateAuthenticationToken): a GUID, its expiry as the Core sends it (UTC).
CREATE TABLE ixnotro_SecurityToken (
  Token   VARCHAR(50) NOT NULL,
  Expires DATETIME    NOT NULL,
  UserID  INT         NOT NULL,
  PRIMARY KEY (Token),
  KEY IX_SecurityToken_UserID (UserID),
  CONSTRAINT FK_SecurityToken_UserAccount FOREIGN KEY (UserID) REFERENCES ixnotro_UserAccount (ID) ON DELETE CASCADE
) ENGINE=InnoDB;

-- The fraud check lists (SecurityServices.Fraud), kept trimmed and in lower case (OrderServices looks them up with
-- lower-case values).
CREATE TABLE ixnotro_FraudCheckIP (
  IPAddress VARCHAR(100) NOT NULL,
  PRIMARY KEY (IPAddress)
) ENGINE=InnoDB;

CREATE TABLE ixnotro_FraudCheckDomain (
  DomainName VARCHAR(255) NOT NULL,
  PRIMARY KEY (DomainName)
) ENGINE=InnoDB;

CREATE TABLE ixnotro_FraudCheckEmail (
  EmailAddress VARCHAR(255) NOT NULL,
  PRIMARY KEY (EmailAddress)
) ENGINE=InnoDB;

-- ContactServices.MailingLists. IsPrivate is a 1/0 flag: public lists are offered on the store's sign-up form.
CREATE TABLE ixnotro_MailingList (
  ID        INT          NOT NULL AUTO_INCREMENT,
  Name      VARCHAR(255) NOT NULL DEFAULT '',
  IsPrivate INT          NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- A list's members go with the list (ON DELETE CASCADE).
CREATE TABLE ixnotro_MailingListMember (
  ListID       INT          NOT NULL,
  EmailAddress VARCHAR(255) NOT NULL,
  PRIMARY KEY (ListID, EmailAddress),
  CONSTRAINT FK_MailingListMember_MailingList FOREIGN KEY (ListID) REFERENCES ixnotro_MailingList (ID) ON DELETE CASCADE
) ENGINE=InnoDB;

-- Countries: Code is what addresses, taxes and ship methods store (the two-letter ISO code, "US"); UPSCode is the
-- two-letter ISO code the carriers are sent (ContentServices.Countries.GetISOCode). Active is a 1/0 flag.
CREATE TABLE ixnotro_Country (
  Code        VARCHAR(50)  NOT NULL,
  DisplayName VARCHAR(255) NOT NULL DEFAULT '',
  UPSCode     VARCHAR(10)  NOT NULL DEFAULT '',
  Active      INT          NOT NULL DEFAULT 1,
  PRIMARY KEY (Code)
) ENGINE=InnoDB;

-- Regions (states, provinces) of a country. An address's StateCode holds the region's ID.
CREATE TABLE ixnotro_Region (
  ID           INT          NOT NULL AUTO_INCREMENT,
  Name         VARCHAR(255) NOT NULL DEFAULT '',
  Abbreviation VARCHAR(50)  NOT NULL DEFAULT '',
  CountryCode  VARCHAR(50)  NOT NULL DEFAULT '',
  PRIMARY KEY (ID),
  KEY IX_Region_CountryCode (CountryCode, Name)
) ENGINE=InnoDB;

-- Content.CustomPage. ShowInTopMenu / ShowInBottomMenu are 1/0 flags.
CREATE TABLE ixnotro_CustomPage (
  ID               INT          NOT NULL AUTO_INCREMENT,
  Name             VARCHAR(255) NOT NULL DEFAULT '',
  MenuName         VARCHAR(255) NOT NULL DEFAULT '',
  Content          MEDIUMTEXT   NOT NULL,
  ShowInTopMenu    INT          NOT NULL DEFAULT 0,
  ShowInBottomMenu INT          NOT NULL DEFAULT 0,
  PRIMARY KEY (ID)
) ENGINE=InnoDB;

-- Policies: site pages and mail texts, Type a Content.PolicyTypes value. For a type, the first policy in SortOrder
-- is the one ContentServices.Policies.GetDescriptionOnlyByType reads (MailServices: the order-mail templates).
CREATE TABLE ixnotro_Policies (
  ID          INT          NOT NULL AUTO_INCREMENT,
  Name        VARCHAR(255) NOT NULL DEFAULT '',
  Description MEDIUMTEXT   NOT NULL,
  Type        INT          NOT NULL DEFAULT 0,
  SortOrder   INT          NOT NULL DEFAULT 0,
  PRIMARY KEY (ID),
  KEY IX_Policies_Type (Type, SortOrder)
) ENGINE=InnoDB;

-- Content.SiteTerms: the store's wording by term name.
CREATE TABLE ixnotro_SiteTerm (
  SiteTerm      VARCHAR(100) NOT NULL,
  SiteTermValue TEXT         NOT NULL,
  PRIMARY KEY (SiteTerm)
) ENGINE=InnoDB;

-- Homepage blocks (BlockType a Content.HomepageBlockType value) in columns, and the items of a block.
CREATE TABLE ixnotro_HomepageBlock (
  ID           INT        NOT NULL AUTO_INCREMENT,
  ColumnNumber INT        NOT NULL DEFAULT 0,
  SortOrder    INT        NOT NULL DEFAULT 1,
  BlockType    INT        NOT NULL DEFAULT 1,
  BlockContent MEDIUMTEXT NOT NULL,
  PRIMARY KEY (ID),
  KEY IX_HomepageBlock_Column (ColumnNumber, SortOrder)
) ENGINE=InnoDB;

CREATE TABLE ixnotro_HomepageBlockItem (
  ID          INT        NOT NULL AUTO_INCREMENT,
  BlockID     INT        NOT NULL,
  SortOrder   INT        NOT NULL DEFAULT 1,
  ItemContent MEDIUMTEXT NOT NULL,
  PRIMARY KEY (ID),
  KEY IX_HomepageBlockItem_Block (BlockID, SortOrder)
) ENGINE=InnoDB;

-- ---------------------------------------------------------------------------------------------------------------
-- Procedures
-- ---------------------------------------------------------------------------------------------------------------
DELIMITER //

-- ===== UserAccount =====
-- Every user result has the columns MembershipServices.ConvertUserDataTableToUserAccount reads: ID, UserName,
-- Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate, LastLoginDate, PasswordHint, Comment,
-- PricingLevel, AddressBook (the only one that may be NULL).

CREATE PROCEDURE ixnotro_UserAccount_ByName_s()
BEGIN
  SELECT ID, UserName, Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate, LastLoginDate,
         PasswordHint, Comment, PricingLevel, AddressBook
    FROM ixnotro_UserAccount WHERE UserName = @UserName;
END //

-- Several accounts may share an address: the oldest comes first.
CREATE PROCEDURE ixnotro_UserAccount_ByEmail_s()
BEGIN
  SELECT ID, UserName, Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate, LastLoginDate,
         PasswordHint, Comment, PricingLevel, AddressBook
    FROM ixnotro_UserAccount WHERE Email = @Email AND @Email <> '' ORDER BY ID;
END //

CREATE PROCEDURE ixnotro_UserAccount_ByID_s()
BEGIN
  SELECT ID, UserName, Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate, LastLoginDate,
         PasswordHint, Comment, PricingLevel, AddressBook
    FROM ixnotro_UserAccount WHERE ID = @ID;
END //

-- UserAccount_Save: new id as NewID; a user name that is taken fails (unique key), which the Core reads as -1.
-- @TaxExempt arrives as VB's CInt of a Boolean (True = -1).
CREATE PROCEDURE ixnotro_UserAccount_i()
BEGIN
  INSERT INTO ixnotro_UserAccount (UserName, Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate,
      LastLoginDate, PasswordHint, Comment, PricingLevel, AddressBook)
  VALUES (COALESCE(@UserName, ''), COALESCE(@Password, ''), COALESCE(@FirstName, ''), COALESCE(@LastName, ''),
      COALESCE(@Salt, ''), IF(COALESCE(@TaxExempt, 0) <> 0, 1, 0), COALESCE(@Email, ''),
      COALESCE(CAST(NULLIF(@CreationDate, '') AS DATETIME), NOW()),
      COALESCE(CAST(NULLIF(@LastLoginDate, '') AS DATETIME), NOW()),
      COALESCE(@PasswordHint, ''), COALESCE(@Comment, ''), COALESCE(@PricingLevel, 0), @AddressBook);
  SELECT LAST_INSERT_ID() AS NewID;
END //

-- UserAccount_Update: every column (@Username / @taxExempt meet @UserName / @TaxExempt: names are case-insensitive).
CREATE PROCEDURE ixnotro_UserAccount_u()
BEGIN
  UPDATE ixnotro_UserAccount SET
      UserName = COALESCE(@Username, ''),
      Password = COALESCE(@Password, ''),
      FirstName = COALESCE(@FirstName, ''),
      LastName = COALESCE(@LastName, ''),
      Salt = COALESCE(@Salt, ''),
      TaxExempt = IF(COALESCE(@taxExempt, 0) <> 0, 1, 0),
      Email = COALESCE(@Email, ''),
      CreationDate = COALESCE(CAST(NULLIF(@CreationDate, '') AS DATETIME), CreationDate),
      LastLoginDate = COALESCE(CAST(NULLIF(@LastLoginDate, '') AS DATETIME), LastLoginDate),
      PasswordHint = COALESCE(@PasswordHint, ''),
      Comment = COALESCE(@Comment, ''),
      PricingLevel = COALESCE(@PricingLevel, 0),
      AddressBook = @AddressBook
   WHERE ID = @ID;
END //

-- The user's role links and tokens go with the account (cascade); the result is the account row.
CREATE PROCEDURE ixnotro_UserAccount_d()
BEGIN
  DELETE FROM ixnotro_UserAccount WHERE ID = @ID;
END //

-- @Sort: '' (by user name) or a column name, optionally followed by ASC or DESC (UserName, FirstName, LastName,
-- Email, CreationDate, LastLoginDate, ID; "LastName, FirstName" sorts by the first one named). Other text sorts by
-- user name.
CREATE PROCEDURE ixnotro_UserAccounts_s()
BEGIN
  DECLARE v_Sort VARCHAR(255) DEFAULT LOWER(TRIM(COALESCE(@Sort, '')));
  DECLARE v_Desc INT DEFAULT 0;
  DECLARE v_Col VARCHAR(255);
  SET v_Col = TRIM(SUBSTRING_INDEX(SUBSTRING_INDEX(v_Sort, ',', 1), ' ', 1));
  IF TRIM(SUBSTRING_INDEX(v_Sort, ',', 1)) LIKE '% desc' THEN SET v_Desc = 1; END IF;
  SELECT ID, UserName, Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate, LastLoginDate,
         PasswordHint, Comment, PricingLevel, AddressBook
    FROM ixnotro_UserAccount
   ORDER BY
     CASE WHEN v_Desc = 0 THEN
       CASE v_Col WHEN 'firstname' THEN FirstName WHEN 'lastname' THEN LastName WHEN 'email' THEN Email
                  WHEN 'creationdate' THEN DATE_FORMAT(CreationDate, '%Y%m%d%H%i%s')
                  WHEN 'lastlogindate' THEN DATE_FORMAT(LastLoginDate, '%Y%m%d%H%i%s')
                  WHEN 'id' THEN LPAD(ID, 11, '0') ELSE UserName END
     END ASC,
     CASE WHEN v_Desc = 1 THEN
       CASE v_Col WHEN 'firstname' THEN FirstName WHEN 'lastname' THEN LastName WHEN 'email' THEN Email
                  WHEN 'creationdate' THEN DATE_FORMAT(CreationDate, '%Y%m%d%H%i%s')
                  WHEN 'lastlogindate' THEN DATE_FORMAT(LastLoginDate, '%Y%m%d%H%i%s')
                  WHEN 'id' THEN LPAD(ID, 11, '0') ELSE UserName END
     END DESC,
     UserName, ID;
END //

-- User names from @StartCharacter up to, not including, @EndCharacter; an empty @EndCharacter means no upper bound,
-- and @EndCharacter = @StartCharacter means the names that start with it.
CREATE PROCEDURE ixnotro_UserAccounts_Alphabetical_s()
BEGIN
  DECLARE v_Start VARCHAR(20) DEFAULT COALESCE(@StartCharacter, '');
  DECLARE v_End VARCHAR(20) DEFAULT COALESCE(@EndCharacter, '');
  SELECT ID, UserName, Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate, LastLoginDate,
         PasswordHint, Comment, PricingLevel, AddressBook
    FROM ixnotro_UserAccount
   WHERE UserName >= v_Start
     AND (v_End = '' OR UserName < v_End
          OR (v_End = v_Start AND LEFT(UserName, CHAR_LENGTH(v_Start)) = v_Start))
   ORDER BY UserName, ID;
END //

-- MembershipServices.ListAllUsersAlphabeticalCount: 26 result sets, A to Z, each the count in cell (0,0).
CREATE PROCEDURE ixnotro_UserAccounts_AlphabeticalCount_s()
BEGIN
  DECLARE v_Code INT DEFAULT 65;
  DECLARE v_Letter VARCHAR(1);
  WHILE v_Code <= 90 DO
    SET v_Letter = CHAR(v_Code);
    SELECT COUNT(*) AS LetterCount, v_Letter AS Letter FROM ixnotro_UserAccount WHERE LEFT(UserName, 1) = v_Letter;
    SET v_Code = v_Code + 1;
  END WHILE;
END //

-- The searches: the keyword anywhere in the column (empty = every user), at most @MaxResults rows (0 or less = all).
CREATE PROCEDURE ixnotro_UserAccount_SearchByUsername_s()
BEGIN
  DECLARE n INT DEFAULT 2147483647;
  IF COALESCE(@MaxResults, 0) > 0 THEN SET n = @MaxResults; END IF;
  SELECT ID, UserName, Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate, LastLoginDate,
         PasswordHint, Comment, PricingLevel, AddressBook
    FROM ixnotro_UserAccount WHERE UserName LIKE CONCAT('%', COALESCE(@Keyword, ''), '%')
   ORDER BY UserName, ID LIMIT n;
END //

CREATE PROCEDURE ixnotro_UserAccount_SearchByEmail_s()
BEGIN
  DECLARE n INT DEFAULT 2147483647;
  IF COALESCE(@MaxResults, 0) > 0 THEN SET n = @MaxResults; END IF;
  SELECT ID, UserName, Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate, LastLoginDate,
         PasswordHint, Comment, PricingLevel, AddressBook
    FROM ixnotro_UserAccount WHERE Email LIKE CONCAT('%', COALESCE(@Keyword, ''), '%')
   ORDER BY Email, UserName, ID LIMIT n;
END //

CREATE PROCEDURE ixnotro_UserAccount_SearchByFirstName_s()
BEGIN
  DECLARE n INT DEFAULT 2147483647;
  IF COALESCE(@MaxResults, 0) > 0 THEN SET n = @MaxResults; END IF;
  SELECT ID, UserName, Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate, LastLoginDate,
         PasswordHint, Comment, PricingLevel, AddressBook
    FROM ixnotro_UserAccount WHERE FirstName LIKE CONCAT('%', COALESCE(@Keyword, ''), '%')
   ORDER BY FirstName, LastName, ID LIMIT n;
END //

CREATE PROCEDURE ixnotro_UserAccount_SearchByLastName_s()
BEGIN
  DECLARE n INT DEFAULT 2147483647;
  IF COALESCE(@MaxResults, 0) > 0 THEN SET n = @MaxResults; END IF;
  SELECT ID, UserName, Password, FirstName, LastName, Salt, TaxExempt, Email, CreationDate, LastLoginDate,
         PasswordHint, Comment, PricingLevel, AddressBook
    FROM ixnotro_UserAccount WHERE LastName LIKE CONCAT('%', COALESCE(@Keyword, ''), '%')
   ORDER BY LastName, FirstName, ID LIMIT n;
END //

-- OrderHistory.GetOrdersForUser: the user's placed orders, newest first.
CREATE PROCEDURE ixnotro_UserAccount_Orders_s()
BEGIN
  SELECT id, COALESCE(CAST(CompletedOrderID AS CHAR), '') AS CompletedOrderID, TimeOfOrder, UserID, UserName,
         GrandTotal, SubTotal, StatusCode, PaymentStatus, ShippingStatus
    FROM ixnotro_Order
   WHERE UserID = @UserID AND StatusCode NOT IN (-1, 1, 999)
   ORDER BY TimeOfOrder DESC, id DESC;
END //

-- ===== Role / UserXRole / RoleXRolePermission =====
-- The name lists (SecurityServices through Translators.DataTableToArray) carry the name in column 0.

CREATE PROCEDURE ixnotro_Role_All_s()
BEGIN
  SELECT RoleName, ID FROM ixnotro_Role ORDER BY RoleName;
END //

CREATE PROCEDURE ixnotro_Role_s()
BEGIN
  SELECT RoleName, ID FROM ixnotro_Role WHERE RoleName = @RoleName;
END //

-- CreateRole: 1 row; 0 (the Core throws) for an empty name or a role that exists already.
CREATE PROCEDURE ixnotro_Role_i()
BEGIN
  DECLARE v_Name VARCHAR(255) DEFAULT TRIM(COALESCE(@RoleName, ''));
  INSERT INTO ixnotro_Role (RoleName)
  SELECT v_Name FROM DUAL
   WHERE v_Name <> '' AND NOT EXISTS (SELECT 1 FROM ixnotro_Role WHERE RoleName = v_Name);
END //

-- DeleteRole: its user and permission links go with it (cascade); the result is the role row (exactly 1 when it
-- existed).
CREATE PROCEDURE ixnotro_Role_d()
BEGIN
  DELETE FROM ixnotro_Role WHERE RoleName = @RoleName;
END //

-- AddUserToRole: exactly 1 row when user and role exist (also when the user is in the role already); 0 otherwise.
CREATE PROCEDURE ixnotro_UserXRole_ByUserName_i()
BEGIN
  INSERT INTO ixnotro_UserXRole (UserID, RoleID)
  SELECT u.ID, r.ID FROM ixnotro_UserAccount u JOIN ixnotro_Role r ON r.RoleName = @RoleName
   WHERE u.UserName = @UserName
  ON DUPLICATE KEY UPDATE RoleID = VALUES(RoleID);
END //

CREATE PROCEDURE ixnotro_UserXRole_ByUserName_d()
BEGIN
  DELETE x FROM ixnotro_UserXRole x
    JOIN ixnotro_UserAccount u ON u.ID = x.UserID
    JOIN ixnotro_Role r ON r.ID = x.RoleID
   WHERE u.UserName = @UserName AND r.RoleName = @RoleName;
END //

CREATE PROCEDURE ixnotro_UserXRole_GetRolesForUser_ByUserName_s()
BEGIN
  SELECT r.RoleName, r.ID FROM ixnotro_Role r
    JOIN ixnotro_UserXRole x ON x.RoleID = r.ID
    JOIN ixnotro_UserAccount u ON u.ID = x.UserID
   WHERE u.UserName = @UserName
   ORDER BY r.RoleName;
END //

CREATE PROCEDURE ixnotro_UserXRole_GetNonRolesForUser_ByUserName_s()
BEGIN
  SELECT r.RoleName, r.ID FROM ixnotro_Role r
   WHERE NOT EXISTS (SELECT 1 FROM ixnotro_UserXRole x JOIN ixnotro_UserAccount u ON u.ID = x.UserID
                      WHERE x.RoleID = r.ID AND u.UserName = @UserName)
   ORDER BY r.RoleName;
END //

CREATE PROCEDURE ixnotro_UserXRole_GetUsers_ByRoleName_s()
BEGIN
  SELECT u.UserName, u.ID FROM ixnotro_UserAccount u
    JOIN ixnotro_UserXRole x ON x.UserID = u.ID
    JOIN ixnotro_Role r ON r.ID = x.RoleID
   WHERE r.RoleName = @RoleName
   ORDER BY u.UserName;
END //

CREATE PROCEDURE ixnotro_UserXRole_GetNonUsers_ByRoleName_s()
BEGIN
  SELECT u.UserName, u.ID FROM ixnotro_UserAccount u
   WHERE NOT EXISTS (SELECT 1 FROM ixnotro_UserXRole x JOIN ixnotro_Role r ON r.ID = x.RoleID
                      WHERE x.UserID = u.ID AND r.RoleName = @RoleName)
   ORDER BY u.UserName;
END //

-- SecurityServices.Roles.GetRolePermissions: column PermissionID.
CREATE PROCEDURE ixnotro_RoleXRolePermission_ByRoleName_s()
BEGIN
  SELECT x.PermissionID FROM ixnotro_RoleXRolePermission x JOIN ixnotro_Role r ON r.ID = x.RoleID
   WHERE r.RoleName = @RoleName
   ORDER BY x.PermissionID;
END //

-- AddPermissionToRole (@permissionID): exactly 1 row when the role exists (also when it holds the permission
-- already); 0 otherwise.
CREATE PROCEDURE ixnotro_RoleXRolePermission_i()
BEGIN
  INSERT INTO ixnotro_RoleXRolePermission (RoleID, PermissionID)
  SELECT r.ID, @permissionID FROM ixnotro_Role r WHERE r.RoleName = @RoleName AND @permissionID IS NOT NULL
  ON DUPLICATE KEY UPDATE PermissionID = VALUES(PermissionID);
END //

CREATE PROCEDURE ixnotro_RoleXRolePermission_d()
BEGIN
  DELETE x FROM ixnotro_RoleXRolePermission x JOIN ixnotro_Role r ON r.ID = x.RoleID
   WHERE r.RoleName = @RoleName AND x.PermissionID = @PermissionID;
END //

-- ===== SecurityToken =====
-- The expiry is stored as sent (GenerateAuthenticationToken sends UTC) and compared with @CurrentTime as sent: a
-- token is found while @CurrentTime is not past its expiry.

CREATE PROCEDURE ixnotro_Security_Tokens_i()
BEGIN
  INSERT INTO ixnotro_SecurityToken (Token, Expires, UserID)
  VALUES (COALESCE(@Token, ''), CAST(@Expires AS DATETIME), COALESCE(@UserID, 0));
END //

CREATE PROCEDURE ixnotro_Security_Token_s()
BEGIN
  SELECT Token, Expires, UserID FROM ixnotro_SecurityToken
   WHERE Token = @Token AND Expires >= CAST(@CurrentTime AS DATETIME);
END //

-- ===== Fraud check lists =====
-- Adds: exactly 1 row for a new entry; 0 (False) for an empty value or one already listed. Deletes: rows matched
-- (the Core ignores them).

CREATE PROCEDURE ixnotro_FraudCheckIP_i()
BEGIN
  DECLARE v VARCHAR(100) DEFAULT LOWER(TRIM(COALESCE(@IPAddress, '')));
  INSERT INTO ixnotro_FraudCheckIP (IPAddress) SELECT v FROM DUAL
   WHERE v <> '' AND NOT EXISTS (SELECT 1 FROM ixnotro_FraudCheckIP WHERE IPAddress = v);
END //

CREATE PROCEDURE ixnotro_FraudCheckIP_d()
BEGIN
  DELETE FROM ixnotro_FraudCheckIP WHERE IPAddress = LOWER(TRIM(COALESCE(@IPAddress, '')));
END //

CREATE PROCEDURE ixnotro_FraudCheckDomain_i()
BEGIN
  DECLARE v VARCHAR(255) DEFAULT LOWER(TRIM(COALESCE(@DomainName, '')));
  INSERT INTO ixnotro_FraudCheckDomain (DomainName) SELECT v FROM DUAL
   WHERE v <> '' AND NOT EXISTS (SELECT 1 FROM ixnotro_FraudCheckDomain WHERE DomainName = v);
END //

CREATE PROCEDURE ixnotro_FraudCheckDomain_d()
BEGIN
  DELETE FROM ixnotro_FraudCheckDomain WHERE DomainName = LOWER(TRIM(COALESCE(@DomainName, '')));
END //

CREATE PROCEDURE ixnotro_FraudCheckEmail_i()
BEGIN
  DECLARE v VARCHAR(255) DEFAULT LOWER(TRIM(COALESCE(@EmailAddress, '')));
  INSERT INTO ixnotro_FraudCheckEmail (EmailAddress) SELECT v FROM DUAL
   WHERE v <> '' AND NOT EXISTS (SELECT 1 FROM ixnotro_FraudCheckEmail WHERE EmailAddress = v);
END //

CREATE PROCEDURE ixnotro_FraudCheckEmail_d()
BEGIN
  DELETE FROM ixnotro_FraudCheckEmail WHERE EmailAddress = LOWER(TRIM(COALESCE(@EmailAddress, '')));
END //

-- SecurityServices.Fraud.Find / OrderServices.CouldOrderBeFraudulent: three result sets, the listed entries that
-- match the IP address, the domain name and the e-mail address (in that order).
CREATE PROCEDURE ixnotro_FraudCheck_s()
BEGIN
  SELECT IPAddress FROM ixnotro_FraudCheckIP WHERE IPAddress = LOWER(TRIM(COALESCE(@IPAddress, '')));
  SELECT DomainName FROM ixnotro_FraudCheckDomain WHERE DomainName = LOWER(TRIM(COALESCE(@DomainName, '')));
  SELECT EmailAddress FROM ixnotro_FraudCheckEmail WHERE EmailAddress = LOWER(TRIM(COALESCE(@EmailAddress, '')));
END //

-- ===== MailingList (+ members) =====
-- List results: ID, Name, IsPrivate. Member results: EmailAddress, ID (the list).

CREATE PROCEDURE ixnotro_MailingList_All_s()
BEGIN
  SELECT ID, Name, IsPrivate FROM ixnotro_MailingList ORDER BY Name, ID;
END //

CREATE PROCEDURE ixnotro_MailingList_Public_s()
BEGIN
  SELECT ID, Name, IsPrivate FROM ixnotro_MailingList WHERE IsPrivate = 0 ORDER BY Name, ID;
END //

CREATE PROCEDURE ixnotro_MailingList_s()
BEGIN
  SELECT ID, Name, IsPrivate FROM ixnotro_MailingList WHERE ID = @ID;
END //

-- CreateNewList: exactly 1 row (the new id is not returned).
CREATE PROCEDURE ixnotro_MailingList_i()
BEGIN
  INSERT INTO ixnotro_MailingList (Name, IsPrivate) VALUES (COALESCE(@Name, ''), IF(COALESCE(@IsPrivate, 0) <> 0, 1, 0));
END //

CREATE PROCEDURE ixnotro_MailingList_u()
BEGIN
  UPDATE ixnotro_MailingList SET Name = COALESCE(@Name, ''), IsPrivate = IF(COALESCE(@IsPrivate, 0) <> 0, 1, 0)
   WHERE ID = @ID;
END //

-- The list's members go with it (cascade); the result is the list row.
CREATE PROCEDURE ixnotro_MailingList_d()
BEGIN
  DELETE FROM ixnotro_MailingList WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_MailingList_Members_s()
BEGIN
  SELECT EmailAddress, ListID AS ID FROM ixnotro_MailingListMember WHERE ListID = @ID ORDER BY EmailAddress;
END //

-- The store's users (with an e-mail address) who are not on the list.
CREATE PROCEDURE ixnotro_MailingList_NonMembers_s()
BEGIN
  SELECT u.Email AS EmailAddress, u.ID AS UserID, u.UserName, u.FirstName, u.LastName
    FROM ixnotro_UserAccount u
   WHERE u.Email <> ''
     AND NOT EXISTS (SELECT 1 FROM ixnotro_MailingListMember m WHERE m.ListID = @ID AND m.EmailAddress = u.Email)
   ORDER BY u.Email, u.ID;
END //

-- AddMember: adds the address to an existing list; an address already on it, or an empty one, adds nothing.
CREATE PROCEDURE ixnotro_MailingList_Member_i()
BEGIN
  DECLARE v VARCHAR(255) DEFAULT TRIM(COALESCE(@EmailAddress, ''));
  INSERT INTO ixnotro_MailingListMember (ListID, EmailAddress)
  SELECT l.ID, v FROM ixnotro_MailingList l
   WHERE l.ID = @ID AND v <> ''
     AND NOT EXISTS (SELECT 1 FROM ixnotro_MailingListMember m WHERE m.ListID = l.ID AND m.EmailAddress = v);
END //

CREATE PROCEDURE ixnotro_MailingList_Member_d()
BEGIN
  DELETE FROM ixnotro_MailingListMember WHERE ListID = @ID AND EmailAddress = TRIM(COALESCE(@EmailAddress, ''));
END //

CREATE PROCEDURE ixnotro_MailingList_Members_d()
BEGIN
  DELETE FROM ixnotro_MailingListMember WHERE ListID = @ID;
END //

-- CheckMembership: column EmailAddress, no row when the address is not on the list.
CREATE PROCEDURE ixnotro_MailingList_CheckMembership_s()
BEGIN
  SELECT EmailAddress FROM ixnotro_MailingListMember
   WHERE ListID = @ID AND EmailAddress = TRIM(COALESCE(@EmailAddress, ''));
END //

-- ===== Country / Region =====
-- Country results: Code, DisplayName, UPSCode, Active. Region results: ID, Name, Abbreviation, CountryCode.
-- @Active arrives as the text '1' or '0'.

CREATE PROCEDURE ixnotro_Country_s()
BEGIN
  SELECT Code, DisplayName, UPSCode, Active FROM ixnotro_Country WHERE Code = @Code;
END //

-- The active countries.
CREATE PROCEDURE ixnotro_Country_All_s()
BEGIN
  SELECT Code, DisplayName, UPSCode, Active FROM ixnotro_Country WHERE Active = 1 ORDER BY DisplayName, Code;
END //

CREATE PROCEDURE ixnotro_Country_ActiveAndInactive_s()
BEGIN
  SELECT Code, DisplayName, UPSCode, Active FROM ixnotro_Country ORDER BY DisplayName, Code;
END //

-- Country_Save: 1 row; 0 for an empty code or one that exists already.
CREATE PROCEDURE ixnotro_Country_i()
BEGIN
  DECLARE v_Code VARCHAR(50) DEFAULT TRIM(COALESCE(@Code, ''));
  INSERT INTO ixnotro_Country (Code, DisplayName, UPSCode, Active)
  SELECT v_Code, COALESCE(@DisplayName, ''), COALESCE(@UPSCode, ''),
         IF(CAST(COALESCE(NULLIF(TRIM(@Active), ''), '0') AS SIGNED) <> 0, 1, 0)
    FROM DUAL
   WHERE v_Code <> '' AND NOT EXISTS (SELECT 1 FROM ixnotro_Country WHERE Code = v_Code);
END //

CREATE PROCEDURE ixnotro_Country_u()
BEGIN
  UPDATE ixnotro_Country SET DisplayName = COALESCE(@DisplayName, ''), UPSCode = COALESCE(@UPSCode, ''),
         Active = IF(CAST(COALESCE(NULLIF(TRIM(@Active), ''), '0') AS SIGNED) <> 0, 1, 0)
   WHERE Code = @Code;
END //

-- The country's regions go with it, in one statement so that nothing is deleted (0 rows) for an unknown code: the
-- count is the country's row plus its regions'.
CREATE PROCEDURE ixnotro_Country_d()
BEGIN
  DELETE c, r FROM ixnotro_Country c LEFT JOIN ixnotro_Region r ON r.CountryCode = c.Code WHERE c.Code = @Code;
END //

CREATE PROCEDURE ixnotro_Country_GetRegions_s()
BEGIN
  SELECT ID, Name, Abbreviation, CountryCode FROM ixnotro_Region WHERE CountryCode = @CountryCode ORDER BY Name, ID;
END //

CREATE PROCEDURE ixnotro_Country_DeleteRegion_d()
BEGIN
  DELETE FROM ixnotro_Region WHERE ID = @RegionID;
END //

CREATE PROCEDURE ixnotro_Region_s()
BEGIN
  SELECT ID, Name, Abbreviation, CountryCode FROM ixnotro_Region WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_Region_i()
BEGIN
  INSERT INTO ixnotro_Region (Name, Abbreviation, CountryCode)
  VALUES (COALESCE(@Name, ''), COALESCE(@Abbreviation, ''), COALESCE(@CountryCode, ''));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_Region_u()
BEGIN
  UPDATE ixnotro_Region SET Name = COALESCE(@Name, ''), Abbreviation = COALESCE(@Abbreviation, ''),
         CountryCode = COALESCE(@CountryCode, '')
   WHERE ID = @ID;
END //

-- ===== CustomPage =====
-- Results: ID, Name, Content, MenuName, ShowInTopMenu, ShowInBottomMenu. The flags arrive as integers on insert and
-- as text on update.

CREATE PROCEDURE ixnotro_CustomPage_s()
BEGIN
  SELECT ID, Name, Content, MenuName, ShowInTopMenu, ShowInBottomMenu FROM ixnotro_CustomPage WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_CustomPage_All_s()
BEGIN
  SELECT ID, Name, Content, MenuName, ShowInTopMenu, ShowInBottomMenu FROM ixnotro_CustomPage ORDER BY Name, ID;
END //

CREATE PROCEDURE ixnotro_CustomPage_i()
BEGIN
  INSERT INTO ixnotro_CustomPage (Name, MenuName, Content, ShowInTopMenu, ShowInBottomMenu)
  VALUES (COALESCE(@Name, ''), COALESCE(@MenuName, ''), COALESCE(@Content, ''),
      IF(CAST(COALESCE(NULLIF(TRIM(@ShowInTopMenu), ''), '0') AS SIGNED) <> 0, 1, 0),
      IF(CAST(COALESCE(NULLIF(TRIM(@ShowInBottomMenu), ''), '0') AS SIGNED) <> 0, 1, 0));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_CustomPage_u()
BEGIN
  UPDATE ixnotro_CustomPage SET Name = COALESCE(@Name, ''), MenuName = COALESCE(@MenuName, ''),
         Content = COALESCE(@Content, ''),
         ShowInTopMenu = IF(CAST(COALESCE(NULLIF(TRIM(@ShowInTopMenu), ''), '0') AS SIGNED) <> 0, 1, 0),
         ShowInBottomMenu = IF(CAST(COALESCE(NULLIF(TRIM(@ShowInBottomMenu), ''), '0') AS SIGNED) <> 0, 1, 0)
   WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_CustomPage_d()
BEGIN
  DELETE FROM ixnotro_CustomPage WHERE ID = @ID;
END //

-- ===== Policies =====
-- Results: ID, Name, Description, Type, SortOrder; a type's policies in SortOrder.

CREATE PROCEDURE ixnotro_Policies_s()
BEGIN
  SELECT ID, Name, Description, Type, SortOrder FROM ixnotro_Policies WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_Policies_ByType_s()
BEGIN
  SELECT ID, Name, Description, Type, SortOrder FROM ixnotro_Policies WHERE Type = @Type ORDER BY SortOrder, ID;
END //

CREATE PROCEDURE ixnotro_Policies_i()
BEGIN
  INSERT INTO ixnotro_Policies (Name, Description, Type, SortOrder)
  VALUES (COALESCE(@Name, ''), COALESCE(@Description, ''), COALESCE(@Type, 0), COALESCE(@SortOrder, 0));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_Policies_u()
BEGIN
  UPDATE ixnotro_Policies SET Name = COALESCE(@Name, ''), Description = COALESCE(@Description, '') WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_Policies_SortOrder_u()
BEGIN
  UPDATE ixnotro_Policies SET SortOrder = COALESCE(@SortOrder, 0) WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_Policies_d()
BEGIN
  DELETE FROM ixnotro_Policies WHERE ID = @ID;
END //

-- ===== SiteTerm =====

-- SiteTerms.AllTerms / LoadSettings: by position, 0 = term, 1 = value.
CREATE PROCEDURE ixnotro_SiteTerms_s()
BEGIN
  SELECT SiteTerm, SiteTermValue FROM ixnotro_SiteTerm ORDER BY SiteTerm;
END //

-- SiteTerms_GetSetting: the value in column 0.
CREATE PROCEDURE ixnotro_SiteTerm_s()
BEGIN
  SELECT SiteTermValue, SiteTerm FROM ixnotro_SiteTerm WHERE SiteTerm = @SiteTerm;
END //

-- CreateNewTerm: 1 row; 0 for an empty name or a term that exists already.
CREATE PROCEDURE ixnotro_SiteTerm_i()
BEGIN
  DECLARE v VARCHAR(100) DEFAULT TRIM(COALESCE(@SiteTerm, ''));
  INSERT INTO ixnotro_SiteTerm (SiteTerm, SiteTermValue)
  SELECT v, COALESCE(@SiteTermValue, '') FROM DUAL
   WHERE v <> '' AND NOT EXISTS (SELECT 1 FROM ixnotro_SiteTerm WHERE SiteTerm = v);
END //

CREATE PROCEDURE ixnotro_SiteTerm_u()
BEGIN
  UPDATE ixnotro_SiteTerm SET SiteTermValue = COALESCE(@SiteTermValue, '') WHERE SiteTerm = @SiteTerm;
END //

CREATE PROCEDURE ixnotro_SiteTerm_d()
BEGIN
  DELETE FROM ixnotro_SiteTerm WHERE SiteTerm = @SiteTerm;
END //

-- ===== HomepageBlock / HomepageBlockItem =====
-- Block results: ID, ColumnNumber, SortOrder, BlockType, BlockContent. Item results: ID, BlockID, SortOrder,
-- ItemContent. Both in SortOrder.

-- HomepageBlock_Load: the block, then its items.
CREATE PROCEDURE ixnotro_HomepageBlock_s()
BEGIN
  SELECT ID, ColumnNumber, SortOrder, BlockType, BlockContent FROM ixnotro_HomepageBlock WHERE ID = @ID;
  SELECT ID, BlockID, SortOrder, ItemContent FROM ixnotro_HomepageBlockItem WHERE BlockID = @ID ORDER BY SortOrder, ID;
END //

-- HomepageBlock_LoadForColumn: the column's blocks, then the items of those blocks.
CREATE PROCEDURE ixnotro_HomepageBlock_ForColumn_s()
BEGIN
  SELECT ID, ColumnNumber, SortOrder, BlockType, BlockContent FROM ixnotro_HomepageBlock
   WHERE ColumnNumber = @ColumnNumber ORDER BY SortOrder, ID;
  SELECT i.ID, i.BlockID, i.SortOrder, i.ItemContent FROM ixnotro_HomepageBlockItem i
    JOIN ixnotro_HomepageBlock b ON b.ID = i.BlockID
   WHERE b.ColumnNumber = @ColumnNumber ORDER BY b.SortOrder, b.ID, i.SortOrder, i.ID;
END //

CREATE PROCEDURE ixnotro_HomepageBlock_i()
BEGIN
  INSERT INTO ixnotro_HomepageBlock (ColumnNumber, SortOrder, BlockType, BlockContent)
  VALUES (COALESCE(@ColumnNumber, 0), COALESCE(@SortOrder, 1), COALESCE(@BlockType, 1), COALESCE(@BlockContent, ''));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_HomepageBlock_u()
BEGIN
  UPDATE ixnotro_HomepageBlock SET ColumnNumber = COALESCE(@ColumnNumber, 0), SortOrder = COALESCE(@SortOrder, 1),
         BlockType = COALESCE(@BlockType, 1), BlockContent = COALESCE(@BlockContent, '')
   WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_HomepageBlock_SortOrder_u()
BEGIN
  UPDATE ixnotro_HomepageBlock SET SortOrder = COALESCE(@SortOrder, 1) WHERE ID = @ID;
END //

-- The block's items go with it, in one statement: 0 rows for an unknown block, else the block's row plus its items'.
CREATE PROCEDURE ixnotro_HomepageBlock_d()
BEGIN
  DELETE b, i FROM ixnotro_HomepageBlock b LEFT JOIN ixnotro_HomepageBlockItem i ON i.BlockID = b.ID WHERE b.ID = @ID;
END //

CREATE PROCEDURE ixnotro_HomepageBlockItem_s()
BEGIN
  SELECT ID, BlockID, SortOrder, ItemContent FROM ixnotro_HomepageBlockItem WHERE ID = @ID;
END //

-- HomepageBlockItem_LoadForBlock: @ID is the block.
CREATE PROCEDURE ixnotro_HomepageBlockItem_ForBlock_s()
BEGIN
  SELECT ID, BlockID, SortOrder, ItemContent FROM ixnotro_HomepageBlockItem WHERE BlockID = @ID ORDER BY SortOrder, ID;
END //

CREATE PROCEDURE ixnotro_HomepageBlockItem_i()
BEGIN
  INSERT INTO ixnotro_HomepageBlockItem (BlockID, SortOrder, ItemContent)
  VALUES (COALESCE(@BlockID, 0), COALESCE(@SortOrder, 1), COALESCE(@ItemContent, ''));
  SELECT LAST_INSERT_ID() AS NewID;
END //

CREATE PROCEDURE ixnotro_HomepageBlockItem_u()
BEGIN
  UPDATE ixnotro_HomepageBlockItem SET SortOrder = COALESCE(@SortOrder, 1), ItemContent = COALESCE(@ItemContent, ''),
         BlockID = COALESCE(@BlockID, BlockID)
   WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_HomepageBlockItem_SortOrder_u()
BEGIN
  UPDATE ixnotro_HomepageBlockItem SET SortOrder = COALESCE(@SortOrder, 1) WHERE ID = @ID;
END //

CREATE PROCEDURE ixnotro_HomepageBlockItem_d()
BEGIN
  DELETE FROM ixnotro_HomepageBlockItem WHERE ID = @ID;
END //

-- ===== Reports =====
-- Both take the placed orders whose TimeOfOrder lies in [@Startdate, @EndDate] (both ends included).

-- ReportingServices.GetTopCustomers: per customer (user id, or user name for orders without an account) the
-- number of orders and their grand total, the biggest total first.
CREATE PROCEDURE ixnotro_Reports_TopCustomers_s()
BEGIN
  SELECT o.UserID, MAX(o.UserName) AS UserName,
         COALESCE(MAX(u.FirstName), '') AS FirstName, COALESCE(MAX(u.LastName), '') AS LastName,
         COALESCE(MAX(u.Email), MAX(o.UserName)) AS Email,
         COUNT(*) AS OrderCount, CAST(SUM(o.GrandTotal) AS DECIMAL(19,2)) AS Total
    FROM ixnotro_Order o LEFT JOIN ixnotro_UserAccount u ON u.ID = o.UserID
   WHERE o.StatusCode NOT IN (-1, 1, 999)
     AND o.TimeOfOrder >= CAST(@Startdate AS DATETIME) AND o.TimeOfOrder <= CAST(@EndDate AS DATETIME)
   GROUP BY o.UserID, IF(o.UserID > 0, '', o.UserName)
   ORDER BY Total DESC, OrderCount DESC, UserName;
END //

-- ReportingServices.GetTopProducts: per product (column productID) the quantity sold, the number of orders and the
-- line totals, the most sold first.
CREATE PROCEDURE ixnotro_Reports_TopProducts_s()
BEGIN
  SELECT i.ProductID AS productID, CAST(SUM(i.Qty) AS SIGNED) AS QtySold, COUNT(DISTINCT o.id) AS OrderCount,
         CAST(SUM(i.LineTotal) AS DECIMAL(19,2)) AS Total
    FROM ixnotro_OrderItem i JOIN ixnotro_Order o ON o.id = i.OrderID
   WHERE o.StatusCode NOT IN (-1, 1, 999)
     AND o.TimeOfOrder >= CAST(@Startdate AS DATETIME) AND o.TimeOfOrder <= CAST(@EndDate AS DATETIME)
   GROUP BY i.ProductID
   ORDER BY QtySold DESC, Total DESC, productID;
END //

DELIMITER ;

-- ---------------------------------------------------------------------------------------------------------------
-- Seeds
-- ---------------------------------------------------------------------------------------------------------------

-- Countries: Code and UPSCode are the two-letter ISO codes.
INSERT INTO ixnotro_Country (Code, DisplayName, UPSCode, Active) VALUES
  ('US', 'United States', 'US', 1),
  ('CA', 'Canada', 'CA', 1),
  ('GB', 'United Kingdom', 'GB', 1),
  ('IE', 'Ireland', 'IE', 1),
  ('AU', 'Australia', 'AU', 1),
  ('NZ', 'New Zealand', 'NZ', 1),
  ('DE', 'Germany', 'DE', 1),
  ('FR', 'France', 'FR', 1),
  ('NL', 'Netherlands', 'NL', 1),
  ('IT', 'Italy', 'IT', 1),
  ('ES', 'Spain', 'ES', 1),
  ('MX', 'Mexico', 'MX', 1),
  ('JP', 'Japan', 'JP', 1);

-- Regions: the states of the United States (with the District of Columbia) and the provinces and territories of
-- Canada; Abbreviation is the postal code.
INSERT INTO ixnotro_Region (Name, Abbreviation, CountryCode) VALUES
  ('Alabama', 'AL', 'US'), ('Alaska', 'AK', 'US'), ('Arizona', 'AZ', 'US'), ('Arkansas', 'AR', 'US'),
  ('California', 'CA', 'US'), ('Colorado', 'CO', 'US'), ('Connecticut', 'CT', 'US'), ('Delaware', 'DE', 'US'),
  ('District of Columbia', 'DC', 'US'), ('Florida', 'FL', 'US'), ('Georgia', 'GA', 'US'), ('Hawaii', 'HI', 'US'),
  ('Idaho', 'ID', 'US'), ('Illinois', 'IL', 'US'), ('Indiana', 'IN', 'US'), ('Iowa', 'IA', 'US'),
  ('Kansas', 'KS', 'US'), ('Kentucky', 'KY', 'US'), ('Louisiana', 'LA', 'US'), ('Maine', 'ME', 'US'),
  ('Maryland', 'MD', 'US'), ('Massachusetts', 'MA', 'US'), ('Michigan', 'MI', 'US'), ('Minnesota', 'MN', 'US'),
  ('Mississippi', 'MS', 'US'), ('Missouri', 'MO', 'US'), ('Montana', 'MT', 'US'), ('Nebraska', 'NE', 'US'),
  ('Nevada', 'NV', 'US'), ('New Hampshire', 'NH', 'US'), ('New Jersey', 'NJ', 'US'), ('New Mexico', 'NM', 'US'),
  ('New York', 'NY', 'US'), ('North Carolina', 'NC', 'US'), ('North Dakota', 'ND', 'US'), ('Ohio', 'OH', 'US'),
  ('Oklahoma', 'OK', 'US'), ('Oregon', 'OR', 'US'), ('Pennsylvania', 'PA', 'US'), ('Rhode Island', 'RI', 'US'),
  ('South Carolina', 'SC', 'US'), ('South Dakota', 'SD', 'US'), ('Tennessee', 'TN', 'US'), ('Texas', 'TX', 'US'),
  ('Utah', 'UT', 'US'), ('Vermont', 'VT', 'US'), ('Virginia', 'VA', 'US'), ('Washington', 'WA', 'US'),
  ('West Virginia', 'WV', 'US'), ('Wisconsin', 'WI', 'US'), ('Wyoming', 'WY', 'US'),
  ('Alberta', 'AB', 'CA'), ('British Columbia', 'BC', 'CA'), ('Manitoba', 'MB', 'CA'), ('New Brunswick', 'NB', 'CA'),
  ('Newfoundland and Labrador', 'NL', 'CA'), ('Northwest Territories', 'NT', 'CA'), ('Nova Scotia', 'NS', 'CA'),
  ('Nunavut', 'NU', 'CA'), ('Ontario', 'ON', 'CA'), ('Prince Edward Island', 'PE', 'CA'), ('Quebec', 'QC', 'CA'),
  ('Saskatchewan', 'SK', 'CA'), ('Yukon', 'YT', 'CA');

-- The terms the store's controls read (CategoryList, CategoryList2, SearchBoxForm, MailingListSignupForm).
INSERT INTO ixnotro_SiteTerm (SiteTerm, SiteTermValue) VALUES
  ('Categories', 'Categories'),
  ('Home', 'Home'),
  ('MailingList', 'Mailing List'),
  ('Search', 'Search');

-- One public list: the sign-up form without a list of its own adds to the first public list.
INSERT INTO ixnotro_MailingList (Name, IsPrivate) VALUES ('Newsletter', 0);

-- The order-mail templates MailServices fills (the subjects are the settings OrderReceiptSubject,
-- OrderUpdateSubject, AdminOrderReceiptSubject and EmailDropShipperSubject). Bodies use <br> for line breaks, which
-- MailServices turns into line breaks for text mail. Each body holds [[items]] (filled from the items template, once
-- per line item) and [[downloadinfo]] (the download template, when the order has files to download).
-- 200-202 customer receipt, 300-302 status update, 400-402 merchant's copy, 600-601 drop shipper notice.
INSERT INTO ixnotro_Policies (Name, Description, Type, SortOrder) VALUES
  ('Order receipt',
   'Thank you for your order.<br><br>Order number: [[ordernumber]]<br>Placed: [[timeoforder]]<br>Status: [[status]]<br>Payment status: [[paymentstatus]]<br>Customer: [[username]]<br><br>Items:<br>[[items]]<br>Subtotal: [[subtotal]]<br>Order discounts: [[orderdiscounts]]<br>Shipping: [[shippingtotal]]<br>Shipping discounts: [[shippingdiscounts]]<br>Handling: [[handlingtotal]]<br>Gift wrap: [[giftwraptotal]]<br>Tax: [[taxtotal]]<br>Grand total: [[grandtotal]]<br><br>Coupons: [[coupons]]<br>Payment: [[paymentmethod]]<br><br>Bill to:<br>[[billingaddress]]<br><br>Ship by: [[shipmethod]]<br>Ship to:<br>[[shippingaddress]]<br><br>Special instructions: [[specialinstructions]]<br>[[downloadinfo]]<br>Your account: [[loginpage]]<br>[[homepage]]<br>',
   200, 1),
  ('Order receipt downloads',
   '<br>Your download key: [[downloadkey]]<br>Download your files at [[downloadlink]]<br>',
   201, 1),
  ('Order receipt item',
   '[[item_qty]] x [[item_name]] (SKU [[item_sku]]) [[item_attributes]] at [[item_price]] = [[item_linetotal]]<br>',
   202, 1),
  ('Order update',
   'Your order [[ordernumber]] has been updated.<br><br>Status: [[status]]<br>Payment status: [[paymentstatus]]<br>Placed: [[timeoforder]]<br><br>Items:<br>[[items]]<br>Grand total: [[grandtotal]]<br><br>Ship by: [[shipmethod]]<br>Ship to:<br>[[shippingaddress]]<br>[[downloadinfo]]<br>Your account: [[loginpage]]<br>',
   300, 1),
  ('Order update downloads',
   '<br>Your download key: [[downloadkey]]<br>Download your files at [[downloadlink]]<br>',
   301, 1),
  ('Order update item',
   '[[item_qty]] x [[item_name]] (SKU [[item_sku]]): [[item_status]], shipped [[item_qtyshipped]], returned [[item_qtyreturned]]<br>',
   302, 1),
  ('Merchant order receipt',
   'New order [[ordernumber]] placed [[timeoforder]] (sent [[timestamp]]).<br>Customer: [[username]]<br>Status: [[status]]<br>Payment status: [[paymentstatus]]<br>Manage it at [[adminlink]]<br><br>Items:<br>[[items]]<br>Subtotal: [[subtotal]]<br>Order discounts: [[orderdiscounts]]<br>Shipping: [[shippingtotal]]<br>Shipping discounts: [[shippingdiscounts]]<br>Handling: [[handlingtotal]]<br>Gift wrap: [[giftwraptotal]]<br>Tax: [[taxtotal]]<br>Grand total: [[grandtotal]]<br><br>Coupons: [[coupons]]<br>Payment: [[paymentmethod]]<br><br>Bill to: [[billfirstname]] [[billlastname]], [[billcompany]]<br>[[billaddress1]] [[billaddress2]]<br>[[billcity]], [[billstate]] [[billzip]], [[billcountry]]<br>Phone: [[billphone]]<br><br>Ship by: [[shipmethod]]<br>Ship to:<br>[[shippingaddress]]<br><br>Special instructions: [[specialinstructions]]<br>[[downloadinfo]]',
   400, 1),
  ('Merchant order receipt downloads',
   '<br>Download key: [[downloadkey]]<br>',
   401, 1),
  ('Merchant order receipt item',
   '[[item_qty]] x [[item_name]] (SKU [[item_sku]]) [[item_attributes]] at [[item_price]] (list [[item_listprice]], cost [[item_cost]]) = [[item_linetotal]]<br>',
   402, 1),
  ('Drop shipper notice',
   'Please ship the following items of order [[ordernumber]] (placed [[timeoforder]]).<br><br>[[items]]<br>Ship by: [[shipmethod]]<br><br>Sent [[timestamp]] by [[homepage]]<br>',
   600, 1),
  ('Drop shipper item',
   '[[item_qty]] x [[item_name]] (SKU [[item_sku]]) [[item_attributes]] [[shippingaddress]]<br>',
   601, 1);
