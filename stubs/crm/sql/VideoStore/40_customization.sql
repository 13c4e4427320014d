-- The address book's interface customization (Valraria.Data stand-in, used by 004_IxneDor): one row per
-- customization, one row per customized term or resource string (Class 'strings' for resource strings).
CREATE TABLE IF NOT EXISTS Customizations (
  Customization_Id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Modify_By VARCHAR(32) NOT NULL DEFAULT '',
  Last_Modify_Date DATETIME NULL
);
CREATE TABLE IF NOT EXISTS Customization_Strings (
  Customization_Id INT NOT NULL,
  Seq INT NOT NULL,
  Class VARCHAR(64) NOT NULL,
  Type VARCHAR(128) NOT NULL DEFAULT '',
  Resource_Category VARCHAR(64) NOT NULL DEFAULT '',
  Resource_Id VARCHAR(64) NOT NULL DEFAULT '',
  Default_Value VARCHAR(1024) NOT NULL DEFAULT '',
  Custom_Value VARCHAR(1024) NOT NULL DEFAULT '',
  Comment VARCHAR(1024) NOT NULL DEFAULT '',
  Modify_By VARCHAR(32) NOT NULL DEFAULT '',
  Last_Modify_Date VARCHAR(32) NOT NULL DEFAULT '',
  PRIMARY KEY (Customization_Id, Seq)
);
