-- The CRM address book "Video Store" (stand-in schema and seed rows, see shared/DESIGN.md section 2).
-- A contact is Client_Id + Contact_Number; its key elsewhere is '<Client_Id>:<Contact_Number>'.
CREATE TABLE IF NOT EXISTS Contacts (
  Client_Id VARCHAR(24) NOT NULL,
  Contact_Number SMALLINT NOT NULL DEFAULT 0,
  `Mr/Ms` VARCHAR(16) NOT NULL DEFAULT '',
  First_Name VARCHAR(64) NOT NULL DEFAULT '',
  Initial VARCHAR(8) NOT NULL DEFAULT '',
  Last_Name VARCHAR(64) NOT NULL DEFAULT '',
  Company VARCHAR(128) NOT NULL DEFAULT '',
  PRIMARY KEY (Client_Id, Contact_Number)
);
CREATE TABLE IF NOT EXISTS Users (
  User_Id VARCHAR(32) NOT NULL PRIMARY KEY,
  Password VARCHAR(64) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS Custom_Independent (
  App_Id VARCHAR(64) NOT NULL,
  Custom_Id VARCHAR(64) NOT NULL,
  Custom_Number SMALLINT NOT NULL DEFAULT 0,
  Name VARCHAR(128) NULL,
  Text1 VARCHAR(128) NULL,
  Text2 VARCHAR(128) NULL,
  Text3 VARCHAR(128) NULL,
  Text4 VARCHAR(128) NULL,
  Number1 INT NULL,
  Number2 INT NULL,
  Number3 INT NULL,
  Number4 INT NULL,
  Currency1 DECIMAL(19,4) NULL,
  Currency2 DECIMAL(19,4) NULL,
  Currency3 DECIMAL(19,4) NULL,
  Currency4 DECIMAL(19,4) NULL,
  Date1 DATETIME NULL,
  Date2 DATETIME NULL,
  Date3 DATETIME NULL,
  PRIMARY KEY (App_Id, Custom_Id, Custom_Number)
);
CREATE TABLE IF NOT EXISTS Custom_Child (
  App_Id VARCHAR(64) NOT NULL,
  Custom_Id VARCHAR(64) NOT NULL,
  Custom_Number SMALLINT NOT NULL DEFAULT 0,
  Client_Id VARCHAR(24) NOT NULL,
  Client_Number SMALLINT NOT NULL DEFAULT 0,
  Entity_Type SMALLINT NOT NULL DEFAULT 1,
  Text1 VARCHAR(128) NULL,
  Text2 VARCHAR(128) NULL,
  Text3 VARCHAR(128) NULL,
  Text4 VARCHAR(128) NULL,
  Number1 INT NULL,
  Number2 INT NULL,
  Date1 DATETIME NULL,
  Date2 DATETIME NULL,
  Date3 DATETIME NULL,
  PRIMARY KEY (App_Id, Custom_Id, Custom_Number)
);
INSERT IGNORE INTO Users (User_Id, Password) VALUES ('MASTER', 'YOUR_PASSWORD'), ('SALES', 'sales');
INSERT IGNORE INTO Contacts (Client_Id, Contact_Number, `Mr/Ms`, First_Name, Initial, Last_Name, Company) VALUES
  ('C0001', 0, 'Ms', 'Anna', 'B', 'Carter', 'Carter Films'),
  ('C0001', 1, 'Mr', 'David', '', 'Carter', 'Carter Films'),
  ('C0002', 0, 'Mr', 'Elias', 'F', 'Green', ''),
  ('C0003', 0, '', '', '', '', 'Harbor Video Club');
