-- The tables and columns the site's SQL names, for the SQL Server stand-in (stubs/SqlServer), which runs this on SQLite.
-- Text compares case-insensitively as on SQL Server; BIT columns hold 0/1; dates are text 'yyyy-MM-dd HH:mm:ss'.

-- The one row of settings (loaded into SystemSettings); secrets (Duo keys, RADIUS secret) are stored encrypted.
CREATE TABLE SystemSettings (
  MobileAccessEnabled BIT DEFAULT 1, MobileBuildNo TEXT COLLATE NOCASE DEFAULT '8900', MobileAppBuildNo TEXT COLLATE NOCASE DEFAULT '8900',
  ForceSSL BIT DEFAULT 0, MobileAuthenticationOption INTEGER DEFAULT 0, MobileBrutForceAttempts INTEGER DEFAULT 5,
  FormsBasedAuthentication BIT DEFAULT 0, MaintenanceModeUserID TEXT COLLATE NOCASE DEFAULT '',
  MobileTheme TEXT COLLATE NOCASE DEFAULT 'kendo.mobile.flat.min.css', SiteURL TEXT COLLATE NOCASE DEFAULT 'http://127.0.0.1:8085',
  CultureInfo TEXT COLLATE NOCASE DEFAULT 'en-US', Version TEXT COLLATE NOCASE DEFAULT '',
  AuthAnvilURL TEXT COLLATE NOCASE DEFAULT '', AuthAnvilTokenType INTEGER DEFAULT 0, AuthAnvilSiteID INTEGER DEFAULT 0,
  TOTPMaxClockDrift INTEGER DEFAULT 2, HOTPLookAheadWindowSize INTEGER DEFAULT 10,
  TempPinCodeLength INTEGER DEFAULT 6, TempPinCodeExpires INTEGER DEFAULT 5,
  MailServer TEXT COLLATE NOCASE DEFAULT '127.0.0.1', MailServerPort INTEGER DEFAULT 2525, MailTLS BIT DEFAULT 0,
  MB_SendViaMB BIT DEFAULT 0, MB_DomainName TEXT COLLATE NOCASE DEFAULT '', MB_UserName TEXT COLLATE NOCASE DEFAULT '',
  MB_Password TEXT COLLATE NOCASE DEFAULT '', MB_SMTPAddress TEXT COLLATE NOCASE DEFAULT 'passwords@localhost',
  FailedLoginAlertEmail TEXT COLLATE NOCASE DEFAULT '',
  DuoIntegrationKey TEXT COLLATE NOCASE DEFAULT '', DuoSecretKey TEXT COLLATE NOCASE DEFAULT '', DuoAPIHostName TEXT COLLATE NOCASE DEFAULT '',
  RADIUSServerIP TEXT COLLATE NOCASE DEFAULT '127.0.0.1', RADIUSServerPort INTEGER DEFAULT 1812, RADIUSSecret TEXT COLLATE NOCASE DEFAULT '',
  RADIUSRetries INTEGER DEFAULT 3, RADIUSSendTimeout INTEGER DEFAULT 5, RADIUSReceiveTimeout INTEGER DEFAULT 5, RADIUSTTL INTEGER DEFAULT 128);
INSERT INTO SystemSettings DEFAULT VALUES;

-- Web servers allowed to serve the site (start.sh adds this host).
CREATE TABLE AuthorisedWebServers (WebServerID INTEGER PRIMARY KEY AUTOINCREMENT, WebServerName TEXT COLLATE NOCASE NOT NULL);

-- Users; the PIN, password and OTP/Google keys are stored encrypted as "salt¿value".
CREATE TABLE UserAccounts (
  UserID TEXT COLLATE NOCASE PRIMARY KEY NOT NULL, UserPrincipalName TEXT COLLATE NOCASE DEFAULT '',
  FirstName TEXT COLLATE NOCASE DEFAULT '', Surname TEXT COLLATE NOCASE DEFAULT '', EmailAddress TEXT COLLATE NOCASE DEFAULT '',
  Password TEXT COLLATE NOCASE DEFAULT '', MobileAccessPin TEXT COLLATE NOCASE DEFAULT '',
  MobileHomePage TEXT COLLATE NOCASE DEFAULT '/Home/Index', MobileMaxRecords INTEGER DEFAULT 50, CultureInfo TEXT COLLATE NOCASE DEFAULT '',
  TempPinCodeEmailAddress TEXT COLLATE NOCASE DEFAULT '', AuthAnvilUsername TEXT COLLATE NOCASE DEFAULT '',
  DuoUserName TEXT COLLATE NOCASE DEFAULT '', SafeNetUserName TEXT COLLATE NOCASE DEFAULT '',
  SecurIDUserID TEXT COLLATE NOCASE DEFAULT '', RADIUSUserName TEXT COLLATE NOCASE DEFAULT '',
  GoogleTFSecretKey TEXT COLLATE NOCASE DEFAULT '', OTPSecretKey TEXT COLLATE NOCASE DEFAULT '', OTPType INTEGER DEFAULT 0,
  TOTPTimeStep INTEGER DEFAULT 30, TOTPClockDrift INTEGER DEFAULT 0, HOTPUserCounter INTEGER DEFAULT 0, HOTPOTPDigits INTEGER DEFAULT 6);

-- Active Directory domains; the default one is tried first for names without a domain prefix.
CREATE TABLE ADDomains (ADDomainID INTEGER PRIMARY KEY AUTOINCREMENT, ADDomainNetBIOS TEXT COLLATE NOCASE DEFAULT '', DefaultDomain BIT DEFAULT 0);

CREATE TABLE SecurityGroups (SecurityGroupID INTEGER PRIMARY KEY AUTOINCREMENT, SecurityGroupName TEXT COLLATE NOCASE DEFAULT '');
CREATE TABLE SecurityGroupsMembership (MembershipID INTEGER PRIMARY KEY AUTOINCREMENT, SecurityGroupID INTEGER NOT NULL, UserID TEXT COLLATE NOCASE NOT NULL);

-- Account policies: an unset (NULL) MobileHomePage / MobileMaxRecords leaves the user's own value.
CREATE TABLE UserAccountPolicies (UserAccountPolicyID INTEGER PRIMARY KEY AUTOINCREMENT, PolicyName TEXT COLLATE NOCASE DEFAULT '',
  Enabled BIT DEFAULT 1, MobileHomePage TEXT COLLATE NOCASE, MobileMaxRecords INTEGER);
-- Who a policy applies to: a user, a security group, or everyone (UserID '0' and SecurityGroupID 0).
CREATE TABLE UserAccountPoliciesACL (UserAccountPolicyACLID INTEGER PRIMARY KEY AUTOINCREMENT, UserAccountPolicyID INTEGER NOT NULL,
  UserID TEXT COLLATE NOCASE DEFAULT '', SecurityGroupID INTEGER DEFAULT 0);

-- Password lists; TreePath is '\' for a list at the root.
CREATE TABLE PasswordLists (PasswordListID INTEGER PRIMARY KEY AUTOINCREMENT, PasswordList TEXT COLLATE NOCASE DEFAULT '',
  Description TEXT COLLATE NOCASE DEFAULT '', TreePath TEXT COLLATE NOCASE DEFAULT '\', ImageFileName TEXT COLLATE NOCASE DEFAULT '', Folder BIT DEFAULT 0);
-- A list's permissions (A, M, V or G) for a user or a security group.
CREATE TABLE PasswordListsACL (PasswordListACLID INTEGER PRIMARY KEY AUTOINCREMENT, PasswordListID INTEGER NOT NULL,
  UserID TEXT COLLATE NOCASE DEFAULT '', SecurityGroupID INTEGER DEFAULT 0, Permissions TEXT COLLATE NOCASE DEFAULT 'V', MobileAccess BIT DEFAULT 1);
-- Field settings per list: ';'-separated, index 0 'True' shows the field, 2 the label, 3 '6' a date, 7 'True' encrypted.
CREATE TABLE PasswordListColumnSettings (PasswordListColumnSettingID INTEGER PRIMARY KEY AUTOINCREMENT, PasswordListID INTEGER NOT NULL,
  UserName_Settings TEXT COLLATE NOCASE DEFAULT 'True', Description_Settings TEXT COLLATE NOCASE DEFAULT 'True', AccountType_Settings TEXT COLLATE NOCASE DEFAULT 'True',
  URL_Settings TEXT COLLATE NOCASE DEFAULT 'True', Password_Settings TEXT COLLATE NOCASE DEFAULT 'True', ExpiryDate_Settings TEXT COLLATE NOCASE DEFAULT 'True', Notes_Settings TEXT COLLATE NOCASE DEFAULT 'True',
  GenericField1_Settings TEXT COLLATE NOCASE DEFAULT 'False;;;;;;;', GenericField2_Settings TEXT COLLATE NOCASE DEFAULT 'False;;;;;;;', GenericField3_Settings TEXT COLLATE NOCASE DEFAULT 'False;;;;;;;',
  GenericField4_Settings TEXT COLLATE NOCASE DEFAULT 'False;;;;;;;', GenericField5_Settings TEXT COLLATE NOCASE DEFAULT 'False;;;;;;;', GenericField6_Settings TEXT COLLATE NOCASE DEFAULT 'False;;;;;;;',
  GenericField7_Settings TEXT COLLATE NOCASE DEFAULT 'False;;;;;;;', GenericField8_Settings TEXT COLLATE NOCASE DEFAULT 'False;;;;;;;', GenericField9_Settings TEXT COLLATE NOCASE DEFAULT 'False;;;;;;;',
  GenericField10_Settings TEXT COLLATE NOCASE DEFAULT 'False;;;;;;;');

CREATE TABLE AccountTypes (AccountTypeID INTEGER PRIMARY KEY AUTOINCREMENT, AccountType TEXT COLLATE NOCASE DEFAULT '', ImageFileName TEXT COLLATE NOCASE DEFAULT '');
CREATE TABLE Hosts (HostID INTEGER PRIMARY KEY AUTOINCREMENT, HostName TEXT COLLATE NOCASE DEFAULT '');

-- Password records; Password is stored encrypted as "salt¿value", ExpiryDate as 'yyyy-MM-dd'.
CREATE TABLE Passwords (PasswordID INTEGER PRIMARY KEY AUTOINCREMENT, PasswordListID INTEGER NOT NULL,
  Title TEXT COLLATE NOCASE DEFAULT '', UserName TEXT COLLATE NOCASE DEFAULT '', Description TEXT COLLATE NOCASE DEFAULT '',
  Password TEXT COLLATE NOCASE DEFAULT '', URL TEXT COLLATE NOCASE DEFAULT '', Notes TEXT COLLATE NOCASE DEFAULT '', ExpiryDate TEXT COLLATE NOCASE DEFAULT '',
  GenericField1 TEXT COLLATE NOCASE DEFAULT '', GenericField2 TEXT COLLATE NOCASE DEFAULT '', GenericField3 TEXT COLLATE NOCASE DEFAULT '',
  GenericField4 TEXT COLLATE NOCASE DEFAULT '', GenericField5 TEXT COLLATE NOCASE DEFAULT '', GenericField6 TEXT COLLATE NOCASE DEFAULT '',
  GenericField7 TEXT COLLATE NOCASE DEFAULT '', GenericField8 TEXT COLLATE NOCASE DEFAULT '', GenericField9 TEXT COLLATE NOCASE DEFAULT '',
  GenericField10 TEXT COLLATE NOCASE DEFAULT '', AccountTypeID INTEGER DEFAULT 0, ADDomainID INTEGER DEFAULT 0, HostID INTEGER DEFAULT 0, Deleted BIT DEFAULT 0);
-- A record's own permissions for a user or a security group; OneTimeAccess rows go once the record is viewed.
CREATE TABLE PasswordsACL (PasswordACLID INTEGER PRIMARY KEY AUTOINCREMENT, PasswordID INTEGER NOT NULL,
  UserID TEXT COLLATE NOCASE DEFAULT '', SecurityGroupID INTEGER DEFAULT 0, Permissions TEXT COLLATE NOCASE DEFAULT 'V', OneTimeAccess BIT DEFAULT 0);

-- Who is mailed when a list (PasswordID 0) or one record is used.
CREATE TABLE Subscribers (SubscriberID INTEGER PRIMARY KEY AUTOINCREMENT, PasswordListID INTEGER, PasswordID INTEGER DEFAULT 0, EmailAddress TEXT COLLATE NOCASE DEFAULT '');

CREATE TABLE Auditing (AuditingID INTEGER PRIMARY KEY AUTOINCREMENT, DateTime TEXT COLLATE NOCASE, UserID TEXT COLLATE NOCASE, Name TEXT COLLATE NOCASE,
  Activity TEXT COLLATE NOCASE, Description TEXT COLLATE NOCASE, PasswordListID INTEGER, PasswordID INTEGER, IPAddress TEXT COLLATE NOCASE, Priority INTEGER);
