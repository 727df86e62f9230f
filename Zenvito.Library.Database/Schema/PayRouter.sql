-- The PayRouter and Zontalk tables that the database jobs of 028 and 010 query, in plain
-- MariaDB/MySQL form (ODBC provider). Column names follow 028 PayRouterDatabaseFields.GetFieldName;
-- the column lists of Merchants_T, LookupTable_T and ZontalkClients_T are those of
-- PayRouterDatabaseTables.GetTableDefinition. Loaded by .ci/run; safe to load again.

-- String literals as SQL Server reads them: a backslash is an ordinary character. The given SQL
-- writes values such as 028 UnlockPRClient's checksum, which may hold backslashes, as literals.
SET GLOBAL sql_mode = CONCAT(@@GLOBAL.sql_mode, ',NO_BACKSLASH_ESCAPES');

CREATE TABLE IF NOT EXISTS LookupTable_T (
  LookupName VARCHAR(254),
  LookupValue VARCHAR(254)
);

CREATE TABLE IF NOT EXISTS Merchants_T (
  MerchantId INT,
  MerchantName VARCHAR(32),
  MerchantFullName VARCHAR(35),
  MerchantAddress VARCHAR(150),
  CurrencyId INT,
  Countryid INT,
  BankDetails VARCHAR(35),
  ProductType VARCHAR(35),
  ReceiptPrintingRules VARCHAR(35),
  MerchantGroupId INT,
  LimitsMerchantId INT,
  TimeLastSettled INT,
  MerchantFeatures INT,
  TimeCreated INT,
  TimeSuspended INT,
  TimeDeleted INT,
  SagepayVendorName VARCHAR(64),
  CloudTransReference INT,
  PanTokenLifetime INT,
  HomePayRouter VARCHAR(256),
  VendorId VARBINARY(64),
  FuelCompany VARCHAR(32),
  BatchLabel VARCHAR(16),
  ThirdPartyIdentifier VARCHAR(32)
);

CREATE TABLE IF NOT EXISTS ZontalkClients_T (
  TerminalPtid VARCHAR(9),
  SerialNumber VARCHAR(32),
  DateAndTime VARCHAR(32),
  ZontalkTerminalId VARCHAR(96),
  ApplicationName VARCHAR(32),
  PlatFormName VARCHAR(16),
  EpromId VARCHAR(16),
  RelTitle VARCHAR(32),
  CfgTitle VARCHAR(32),
  CommEngine VARCHAR(32),
  ContactlessVersion VARCHAR(32),
  ApplicationVersion VARCHAR(32),
  FET INT,
  VRKs VARCHAR(32),
  EMVVersion VARCHAR(32),
  CountryCode INT,
  AcquirerCode VARCHAR(32),
  PRMerchantID VARCHAR(32),
  PRClientID VARCHAR(32),
  ConnectionType VARCHAR(32),
  ConnectionInfo VARCHAR(255),
  LastAuthTime VARCHAR(32),
  LastBatchTime VARCHAR(32),
  Hostname VARCHAR(32)
);

CREATE TABLE IF NOT EXISTS Clients_T (
  ClientId INT,
  MerchantId INT,
  ClientName VARCHAR(32),
  ClientMode INT,
  ClientType INT,
  PosFeatures INT,
  TransactionReference INT,
  Locked INT,
  LoggedIn INT,
  LastIpAddress VARCHAR(32),
  TimeLoggedIn INT,
  SessionId INT,
  Checksum VARCHAR(256),
  Countryid INT,
  TimeDeleted INT
);

CREATE TABLE IF NOT EXISTS ServerInfo_T (
  ServiceName VARCHAR(64),
  queuemanager VARCHAR(64),
  RegistrationKey VARCHAR(256)
);

CREATE TABLE IF NOT EXISTS Currencies_T (
  CurrencyId INT,
  IsoAlpha VARCHAR(3),
  IsoNumeric INT,
  Countryid INT,
  CurrencyName VARCHAR(50),
  Decimals INT,
  Symbol VARCHAR(8)
);

CREATE TABLE IF NOT EXISTS CardClasses_T (
  CardClassId INT,
  CardClassName VARCHAR(32)
);

CREATE TABLE IF NOT EXISTS CardSchemes_T (
  CardSchemeId INT,
  CardSchemeName VARCHAR(35),
  Description VARCHAR(128),
  CardClassId INT
);

CREATE TABLE IF NOT EXISTS CardTypes_T (
  CardTypeId INT,
  CardTypeName VARCHAR(32),
  CardSchemeId INT,
  IssueNumberPosition INT,
  IssueNumberLength INT,
  ValidityPeriodPosition INT,
  StartDatePosition INT
);

CREATE TABLE IF NOT EXISTS CardRanges_T (
  CardRangesId INT,
  CardTypeId INT,
  StartRange VARCHAR(19),
  EndRange VARCHAR(19),
  StartLength INT,
  EndLength INT,
  Countryid INT
);

CREATE TABLE IF NOT EXISTS Checks_T (
  CardTypeId INT,
  ChecksBitmap INT
);

CREATE TABLE IF NOT EXISTS Limits_T (
  LimitsId INT,
  MerchantId INT,
  CardSchemeId INT,
  CurrencyId INT,
  DataEntryMethod VARCHAR(1),
  TransactionType VARCHAR(2),
  FloorLimit INT,
  StandInFloorLimit INT,
  CashFloorLimit INT,
  CashStandInFloorLimit INT,
  MaxTransaction INT,
  MaxCashAmount INT
);

CREATE TABLE IF NOT EXISTS AcquirerIds_T (
  AcquirerIdId INT,
  MerchantId INT,
  ClientId INT,
  CardSchemeId INT,
  CurrencyId INT,
  AuthorisationId VARCHAR(15),
  CompanyId VARCHAR(15),
  TransactionMode VARCHAR(1)
);

CREATE TABLE IF NOT EXISTS ExtraFields_T (
  ExtraFieldsId INT,
  MerchantId INT,
  ClientId INT,
  CardSchemeId INT,
  FieldsBitmap INT,
  DataEntryMethod VARCHAR(1),
  TransactionMode VARCHAR(1)
);

CREATE TABLE IF NOT EXISTS CardSchemeRules_T (
  CardSchemeId INT,
  DataEntryBitmap INT,
  TransModeBitmap INT,
  TransTypesBitmap INT,
  VoiceAuthAllowed INT,
  ForceAcceptAllowed INT
);

CREATE TABLE IF NOT EXISTS EmvAids_T (
  RID VARCHAR(10),
  PIX VARCHAR(22),
  CardSchemeName VARCHAR(35)
);

CREATE TABLE IF NOT EXISTS HostProfiles_T (
  HostProfileId INT,
  MerchantId INT,
  CurrencyId INT,
  CardSchemeId INT,
  AuthHostId INT
);

CREATE TABLE IF NOT EXISTS AuthHosts_T (
  AuthHostId INT,
  AcquirerId INT
);

CREATE TABLE IF NOT EXISTS Acquirers_T (
  AcquirerId INT,
  ReferralPhoneNumber VARCHAR(32),
  ReferralText VARCHAR(128)
);

CREATE TABLE IF NOT EXISTS Terminals_T (
  MerchantId INT,
  ClientId INT,
  AuthHostId INT,
  CurrencyId INT,
  TerminalSerialNumber VARCHAR(32)
);

CREATE TABLE IF NOT EXISTS Downloads_T (
  EntryId INT,
  DownloadType VARCHAR(32),
  TMSTerminalID VARCHAR(32),
  AppName VARCHAR(32),
  DownloadId INT
);
