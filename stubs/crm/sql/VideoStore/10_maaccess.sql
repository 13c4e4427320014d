-- Stand-in for the CRM's user-defined field tables that its data-access library (stubs/MaAccessLib) reads
-- and writes: DetailDefs holds a field's definition (Type_Id numbers it), Detail one value of a field for
-- one address book entry or record (Client_Id + Contact_Number). See shared/DESIGN.md section 2.
CREATE TABLE IF NOT EXISTS DetailDefs (
  Type_Id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Client_Type INT NOT NULL DEFAULT 0,
  Code_Id INT NOT NULL DEFAULT 0,
  Description VARCHAR(64) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS Detail (
  Type_Id INT NOT NULL,
  Client_Id VARCHAR(64) NOT NULL,
  Contact_Number SMALLINT NOT NULL DEFAULT 0,
  AlphaNumericCol VARCHAR(255) NULL,
  PRIMARY KEY (Type_Id, Client_Id, Contact_Number)
);
