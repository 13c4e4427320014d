-- Stand-in for the CRM desktop program's own address book tables that 002's Interop.MaxWinLib stand-in
-- (stubs/Interop.MaxWinLib) writes: the contact history notes (CurrentRecord.AddNote2).
CREATE TABLE IF NOT EXISTS Notes (
  Note_Id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Client_Id VARCHAR(24) NOT NULL,
  Contact_Number SMALLINT NOT NULL DEFAULT 0,
  Note_Date DATETIME NOT NULL,
  Note_Type SMALLINT NOT NULL DEFAULT 0,
  Type_Name VARCHAR(32) NOT NULL DEFAULT '',
  User_Id VARCHAR(32) NOT NULL DEFAULT '',
  Text TEXT NOT NULL
);
-- The address book user MASTER (Users) as a login on the database server: 002's ODBC data access passes
-- ModDef.USERID / ModDef.PASSWORD as UID/PWD.
CREATE OR REPLACE USER 'MASTER'@'localhost' IDENTIFIED BY 'YOUR_PASSWORD';
CREATE OR REPLACE USER 'MASTER'@'127.0.0.1' IDENTIFIED BY 'YOUR_PASSWORD';
GRANT ALL ON VideoStore.* TO 'MASTER'@'localhost';
GRANT ALL ON VideoStore.* TO 'MASTER'@'127.0.0.1';
