-- 003_Authentication's LoginManagerSQL: the Windows account ties of the configuration database, and the SQL
-- login of the registry's SYSTEM_ID / SYSTEM_AUTH (stubs/crm/crm.sh) that LoginDbManagement and the database
-- checks are run with.

-- A Windows account (DOMAIN\user) tied to a user id of an address book (database id, address book server), as
-- LoginManagerCOM.AddIdentityDbManagement with an empty password makes it; a Windows login reads it back.
CREATE TABLE IF NOT EXISTS Login_NtUser (
  NtUser     varchar(256) NOT NULL,
  `Database` varchar(256) NOT NULL,
  `Server`   varchar(128) NOT NULL,
  UserId     varchar(12)  NOT NULL,
  Enabled    smallint     NOT NULL DEFAULT 1,
  PRIMARY KEY (NtUser, `Database`, `Server`)
);

CREATE USER IF NOT EXISTS 'MASYSTEM'@'localhost' IDENTIFIED BY 'Syst3m.Pass';
CREATE USER IF NOT EXISTS 'MASYSTEM'@'127.0.0.1' IDENTIFIED BY 'Syst3m.Pass';
GRANT SELECT ON maconfig.* TO 'MASYSTEM'@'localhost', 'MASYSTEM'@'127.0.0.1';
