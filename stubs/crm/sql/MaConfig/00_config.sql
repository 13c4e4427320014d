-- The CRM configuration database (registry DB_NAME, $CRM_CONFIG_DB) that 003_Authentication reads and
-- writes through the SQL Server stand-in. Column types follow the readers: smallint where they call
-- GetInt16, int where GetInt32, datetime, varbinary, BIT(1) for bit.

CREATE TABLE IF NOT EXISTS WebAPIToken (
  token       varchar(20)  NOT NULL PRIMARY KEY,
  UserId      varchar(12)  NOT NULL,
  `Database`  varchar(256) NOT NULL,
  `Server`    varchar(128) NOT NULL,
  createTime  datetime     NOT NULL,
  refreshTime datetime     NOT NULL
);

-- OAuth codes; SAMLStateManager keeps its request states here too (client_id SAML25xo5lykpxd,
-- the redirect in loginString).
CREATE TABLE IF NOT EXISTS OAuth2Authorization (
  code                  varchar(20)  NOT NULL PRIMARY KEY,
  client_id             varchar(64)  NOT NULL,
  scope                 int          NOT NULL DEFAULT 0,
  code_expiry           datetime     NOT NULL,
  code_challenge        varchar(128) NULL,
  code_challenge_method varchar(16)  NULL,
  UserId                varchar(12)  NULL,
  `Database`            varchar(256) NULL,
  `Server`              varchar(128) NULL,
  issued_token          varchar(20)  NULL,
  issued_refresh_token  varchar(20)  NULL,
  loginString           varchar(1024) NULL
);

CREATE TABLE IF NOT EXISTS OAuth2RefreshToken (
  refresh_token        varchar(20)  NOT NULL PRIMARY KEY,
  refresh_token_expiry datetime     NOT NULL,
  loginString          varchar(1024) NULL,
  abKey                varchar(256) NULL,
  UserId               varchar(12)  NULL,
  `Database`           varchar(256) NULL,
  `Server`             varchar(128) NULL,
  client_id            varchar(64)  NOT NULL,
  scope                int          NOT NULL DEFAULT 0,
  PKCE                 bit(1)       NULL
);

CREATE TABLE IF NOT EXISTS OAuth2Client (
  client_id            varchar(64)  NOT NULL PRIMARY KEY,
  client_secret        varchar(128) NULL,
  redirect_uri         varchar(1024) NOT NULL,
  valraria_description varchar(256) NOT NULL
);

-- Settings: eFile '' , eSection = 'Global Settings' or a workspace, eKey = setting name.
CREATE TABLE IF NOT EXISTS MaConfig (
  eFile    varchar(128)  NOT NULL DEFAULT '',
  eSection varchar(128)  NOT NULL,
  eKey     varchar(128)  NOT NULL,
  eValue   varchar(1024) NOT NULL DEFAULT '',
  PRIMARY KEY (eFile, eSection, eKey)
);

CREATE TABLE IF NOT EXISTS MaConfig_IntegrationApp (
  AppId           varchar(64) NOT NULL PRIMARY KEY,
  VendorId        varchar(64) NOT NULL,
  OAuth_client_id varchar(64) NULL
);

CREATE TABLE IF NOT EXISTS SAML2_Config (
  `Database`            varchar(256)  NOT NULL,
  IDP_Id                varchar(64)   NOT NULL,
  IDP_Name              varchar(128)  NOT NULL DEFAULT '',
  `Status`              int           NOT NULL DEFAULT 1,
  IDP_Login             varchar(1024) NOT NULL DEFAULT '',
  IDP_Logout            varchar(1024) NULL,
  IDP_Certificate       text          NULL,
  SP_Issuer             varchar(1024) NULL,
  SP_Logout             varchar(1024) NULL,
  SP_SigningCertificate text          NULL,
  SP_SigningAlgorithm   varchar(128)  NULL,
  Assertion             varchar(1024) NULL,
  HttpBindingType       varchar(64)   NULL,
  SingleLogout          smallint      NOT NULL DEFAULT 0,
  PRIMARY KEY (`Database`, IDP_Id)
);

CREATE TABLE IF NOT EXISTS SAML2Session (
  SessionIndex          varchar(256)  NOT NULL PRIMARY KEY,
  ReturnPath            varchar(1024) NULL,
  NameID                varchar(256)  NULL,
  NameIDFormat          varchar(256)  NULL,
  NameIDNameQualifier   varchar(256)  NULL,
  NameIDSPNameQualifier varchar(256)  NULL,
  createTime            datetime      NOT NULL
);

CREATE TABLE IF NOT EXISTS Login_Identity (
  UserId             varchar(12)  NOT NULL,
  `Database`         varchar(256) NOT NULL,
  `Server`           varchar(128) NOT NULL,
  Salt               varbinary(64) NOT NULL,
  Hash               varbinary(64) NOT NULL,
  Version            smallint     NOT NULL,
  Flags              smallint     NOT NULL DEFAULT 0,
  LastPasswordChange datetime     NOT NULL,
  PRIMARY KEY (UserId, `Database`, `Server`)
);

-- LoginManager.CreateFailuresTableIfNotExist creates the same table when it is missing.
CREATE TABLE IF NOT EXISTS Login_Failures_Tbl (
  Record_Id   int          NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Create_Date datetime     NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Application varchar(128) NOT NULL DEFAULT '',
  `Database`  varchar(128) NOT NULL,
  User_Id     varchar(12)  NOT NULL,
  KEY Login_Failures_Tbl_Key_1 (`Database`, User_Id)
);

-- The address book workspace "VideoStore" (the database id callers pass) and its security settings.
INSERT IGNORE INTO MaConfig (eFile, eSection, eKey, eValue) VALUES
  ('', 'Global Settings', 'COMMON_WORKSPACES', 'VideoStore'),
  ('', 'VideoStore', 'DB_NAME', 'VideoStore'),
  ('', 'VideoStore', 'DB_SERVER', '127.0.0.1,11433'),
  ('', 'VideoStore', 'DB_SYS_TYPE', 'SqlServer'),
  ('', 'VideoStore', 'DB_USERFRIENDLY_NAME', 'Video Store'),
  ('', 'VideoStore', 'USE_NT_AUTHENTICATION', 'YES'),
  ('', 'VideoStore', 'Failure_Max_Attempt', '3'),
  ('', 'VideoStore', 'Failure_Lockout_Duration', '15'),
  ('', 'VideoStore', 'Password_Min_Length', '8'),
  ('', 'VideoStore', 'Password_Min_Character_Sets', '2'),
  ('', 'VideoStore', 'Password_Use_Blacklist', '1');

-- One single sign-on identity provider for the address book.
INSERT IGNORE INTO SAML2_Config (`Database`, IDP_Id, IDP_Name, `Status`, IDP_Login, IDP_Logout, IDP_Certificate,
    SP_Issuer, SP_Logout, SP_SigningCertificate, SP_SigningAlgorithm, Assertion, HttpBindingType, SingleLogout) VALUES
  ('VideoStore', 'idp1', 'Video Store IdP', 1, 'http://127.0.0.1:8081/idp/login', 'http://127.0.0.1:8081/idp/logout', '',
   'http://127.0.0.1:8081/saml/Metadata', 'http://127.0.0.1:8081/saml/Logout', '',
   'http://www.w3.org/2001/04/xmldsig-more#rsa-sha256', 'http://127.0.0.1:8081/saml/Assertion', 'HTTP-POST', 1);

-- SQL logins of the registry's WEBTOKEN_USERID and SERVICE_USERID (stubs/crm/crm.sh), checked by the
-- SQL Server stand-in by passing them to this server.
CREATE USER IF NOT EXISTS 'MATOKEN'@'localhost' IDENTIFIED BY 'Tok3n.Pass';
CREATE USER IF NOT EXISTS 'MATOKEN'@'127.0.0.1' IDENTIFIED BY 'Tok3n.Pass';
CREATE USER IF NOT EXISTS 'MACONFIG'@'localhost' IDENTIFIED BY 'C0nfig.Pass';
CREATE USER IF NOT EXISTS 'MACONFIG'@'127.0.0.1' IDENTIFIED BY 'C0nfig.Pass';
GRANT SELECT, INSERT, UPDATE, DELETE ON maconfig.* TO 'MATOKEN'@'localhost', 'MATOKEN'@'127.0.0.1';
GRANT ALL ON maconfig.* TO 'MACONFIG'@'localhost', 'MACONFIG'@'127.0.0.1';
