-- Tables of the inventory database that the add-materials window reads and writes.
CREATE TABLE shops (
  ShopID INT NOT NULL PRIMARY KEY,
  ShopName VARCHAR(100) NOT NULL
);

-- the server and database of a shop's inventory (shop 1 = HQ)
CREATE TABLE ipconnection (
  ShopID INT NOT NULL PRIMARY KEY,
  IPConnection VARCHAR(100) NOT NULL,
  DatabaseName VARCHAR(100) NOT NULL
);

-- program settings (17: requests go online to HQ, 1 on, 0 off)
CREATE TABLE programproperty (
  PropertyID INT NOT NULL PRIMARY KEY,
  PropertyValue INT NOT NULL
);

CREATE TABLE materialgroup (
  MaterialGroupID INT NOT NULL PRIMARY KEY,
  MaterialGroupName VARCHAR(100) NOT NULL,
  IsPrefinish TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE materialdept (
  MaterialDeptID INT NOT NULL PRIMARY KEY,
  MaterialGroupID INT NOT NULL,
  MaterialDeptName VARCHAR(100) NOT NULL
);

CREATE TABLE materials (
  MaterialID INT NOT NULL PRIMARY KEY,
  MaterialCode VARCHAR(50) NOT NULL,
  MaterialName VARCHAR(100) NOT NULL,
  MaterialDeptID INT NOT NULL
);

-- units of a material: an amount in a unit is (amount * UnitSmallRatio / UnitLargeRatio) in the smallest unit
CREATE TABLE materialunit (
  UnitLargeID INT NOT NULL PRIMARY KEY,
  MaterialID INT NOT NULL,
  UnitLargeName VARCHAR(50) NOT NULL,
  UnitLargeRatio DECIMAL(18,4) NOT NULL DEFAULT 1,
  UnitSmallRatio DECIMAL(18,4) NOT NULL DEFAULT 1,
  DefaultPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  IsDefault TINYINT NOT NULL DEFAULT 0
);

-- MovementInStock: 1 adds to stock, -1 takes from it
CREATE TABLE documenttype (
  DocumentTypeID INT NOT NULL PRIMARY KEY,
  DocumentTypeName VARCHAR(100) NOT NULL,
  MovementInStock INT NOT NULL
);

-- DocumentStatus: 1 open, 2 approved (counts in stock)
CREATE TABLE document (
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentStatus INT NOT NULL,
  DocumentDate DATE NOT NULL,
  PRIMARY KEY (DocumentID, ShopID)
);

CREATE TABLE docdetail (
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  ProductID INT NOT NULL,
  UnitID INT NOT NULL,
  ProductAmount DECIMAL(18,4) NOT NULL,
  ExtraText1 TEXT,
  PRIMARY KEY (DocumentID, ShopID, ProductID)
);
