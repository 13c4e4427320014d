-- The address book's database version (one row per upgrade, the highest counts), read by 003_Authentication's
-- LoginManagerSQL: a login refuses an address book older (or newer in its major number) than the library's 1.0.
CREATE TABLE IF NOT EXISTS Database_Version (
  Major    int NOT NULL,
  Minor    int NOT NULL,
  Revision int NOT NULL,
  PRIMARY KEY (Major, Minor, Revision)
);
INSERT IGNORE INTO Database_Version (Major, Minor, Revision) VALUES (1, 0, 0);

-- The configuration database's service login checks the version at each login; the system login checks it
-- through LoginManagerCOM's EmployDbCheck / GetDatabaseVersion (users: stubs/crm/sql/MaConfig).
GRANT SELECT ON videostore.Database_Version TO 'MACONFIG'@'localhost', 'MACONFIG'@'127.0.0.1';
GRANT SELECT ON videostore.* TO 'MASYSTEM'@'localhost', 'MASYSTEM'@'127.0.0.1';
