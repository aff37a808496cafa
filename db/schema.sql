-- The database of the stock card page, for MariaDB. Load it as root: mysql -uroot < db/schema.sql
-- Table names keep the case that the page's SQL spells.
CREATE DATABASE IF NOT EXISTS stockcard CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci;
CREATE USER IF NOT EXISTS 'stockcard'@'localhost' IDENTIFIED BY 'stockcard';
CREATE USER IF NOT EXISTS 'stockcard'@'127.0.0.1' IDENTIFIED BY 'stockcard';
GRANT ALL ON stockcard.* TO 'stockcard'@'localhost';
GRANT ALL ON stockcard.* TO 'stockcard'@'127.0.0.1';
USE stockcard;

-- An inventory (the page's shopId).
CREATE TABLE IF NOT EXISTS ProductLevel (
  ProductLevelID INT NOT NULL PRIMARY KEY,
  ProductLevelName VARCHAR(100) NOT NULL,
  IsInv TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE IF NOT EXISTS MaterialGroup (
  MaterialGroupID INT NOT NULL PRIMARY KEY,
  MaterialGroupName VARCHAR(100) NOT NULL,
  Deleted TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS MaterialDept (
  MaterialDeptID INT NOT NULL PRIMARY KEY,
  MaterialGroupID INT NOT NULL,
  MaterialDeptName VARCHAR(100) NOT NULL,
  Deleted TINYINT NOT NULL DEFAULT 0
);

-- UnitName is the stock unit, in which every amount is counted.
CREATE TABLE IF NOT EXISTS Materials (
  MaterialID INT NOT NULL PRIMARY KEY,
  MaterialDeptID INT NOT NULL,
  MaterialCode VARCHAR(50) NOT NULL,
  MaterialName VARCHAR(200) NOT NULL,
  UnitName VARCHAR(50) NOT NULL,
  Deleted TINYINT NOT NULL DEFAULT 0
);

-- A larger unit of a material, holding UnitAmount stock units.
CREATE TABLE IF NOT EXISTS MaterialUnit (
  MaterialID INT NOT NULL,
  UnitName VARCHAR(50) NOT NULL,
  UnitAmount DECIMAL(18,4) NOT NULL,
  PRIMARY KEY (MaterialID, UnitName)
);

-- One stock card column each: ColumnGroupName in English, GroupHeader in Thai.
CREATE TABLE IF NOT EXISTS DocumentTypeGroup (
  DocumentTypeGroupID INT NOT NULL PRIMARY KEY,
  ColumnGroupName VARCHAR(100) NOT NULL,
  GroupHeader VARCHAR(100) NOT NULL
);

-- One name a language. MovementInStock is 1 for a type that moves stock in, -1 for out.
CREATE TABLE IF NOT EXISTS documenttype (
  DocumentTypeID INT NOT NULL,
  LangID INT NOT NULL,
  DocumentTypeName VARCHAR(100) NOT NULL,
  DocumentTypeGroupID INT NOT NULL,
  MovementInStock TINYINT NOT NULL,
  PRIMARY KEY (DocumentTypeID, LangID)
);

CREATE TABLE IF NOT EXISTS Document (
  DocumentID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ProductLevelID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentNumber VARCHAR(50) NOT NULL,
  DocumentDate DATETIME NOT NULL
);

-- Amount is in the material's stock unit; the document type gives its direction.
CREATE TABLE IF NOT EXISTS DocumentDetail (
  DocumentID INT NOT NULL,
  MaterialID INT NOT NULL,
  Amount DECIMAL(18,2) NOT NULL
);
