-- Tables that the Prefinish By Material report reads, for MariaDB.
CREATE TABLE IF NOT EXISTS Language (
  LangID INT PRIMARY KEY,
  CultureString VARCHAR(20) NOT NULL,
  FullDateTimeFormat VARCHAR(50) NOT NULL
);
INSERT IGNORE INTO Language VALUES (1, 'en-US', 'dd MMMM yyyy HH:mm:ss'), (2, 'th-TH', 'dd MMMM yyyy HH:mm:ss');

-- Shops.
CREATE TABLE IF NOT EXISTS ProductLevel (
  ProductLevelID INT PRIMARY KEY,
  ProductLevelCode VARCHAR(20) NOT NULL,
  ProductLevelName VARCHAR(100) NOT NULL
);

-- The shops that each staff role may access.
CREATE TABLE IF NOT EXISTS StaffRoleAccess (
  StaffRoleID INT NOT NULL,
  ProductLevelID INT NOT NULL,
  PRIMARY KEY (StaffRoleID, ProductLevelID)
);

CREATE TABLE IF NOT EXISTS MaterialGroup (
  MaterialGroupID INT PRIMARY KEY,
  MaterialGroupName VARCHAR(100) NOT NULL,
  Deleted TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS MaterialDept (
  MaterialDeptID INT PRIMARY KEY,
  MaterialGroupID INT NOT NULL,
  MaterialDeptName VARCHAR(100) NOT NULL,
  Deleted TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Materials (
  MaterialID INT PRIMARY KEY,
  MaterialDeptID INT NOT NULL,
  MaterialCode VARCHAR(20) NOT NULL,
  MaterialName VARCHAR(100) NOT NULL,
  UnitName VARCHAR(20) NOT NULL,
  IsPrefinish TINYINT NOT NULL DEFAULT 0,
  Deleted TINYINT NOT NULL DEFAULT 0
);

-- One prefinish record: an amount of a material made at a shop.
CREATE TABLE IF NOT EXISTS Prefinish (
  PrefinishID INT AUTO_INCREMENT PRIMARY KEY,
  ProductLevelID INT NOT NULL,
  MaterialID INT NOT NULL,
  PrefinishDate DATETIME NOT NULL,
  Amount DECIMAL(18,4) NOT NULL
);
