-- The tables and columns that src/StockcardSQL.vb reads or joins (MariaDB). Columns that the
-- given SQL names without a table alias stand in one table only.
CREATE TABLE IF NOT EXISTS ProductLevel (
  ProductLevelID int NOT NULL PRIMARY KEY,
  ListMaterialSetByMonthlyStock tinyint NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Property (
  EnableDocGroupSetting tinyint NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS MaterialGroup (
  MaterialGroupID int NOT NULL PRIMARY KEY,
  MaterialGroupCode varchar(50),
  MaterialGroupName varchar(200),
  Deleted tinyint NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS MaterialDept (
  MaterialDeptID int NOT NULL PRIMARY KEY,
  MaterialGroupID int NOT NULL,
  MaterialDeptCode varchar(50),
  MaterialDeptName varchar(200),
  Deleted tinyint NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Materials (
  MaterialID int NOT NULL PRIMARY KEY,
  MaterialDeptID int NOT NULL,
  MaterialCode varchar(50),
  MaterialName varchar(200),
  UnitSmallID int NOT NULL,
  MinimumStock decimal(18,4) NOT NULL DEFAULT 0,
  Deleted tinyint NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS MonthlyStockMaterial (
  ProductLevelID int NOT NULL,
  MaterialID int NOT NULL,
  PRIMARY KEY (ProductLevelID, MaterialID)
);

CREATE TABLE IF NOT EXISTS UnitSmall (
  UnitSmallID int NOT NULL PRIMARY KEY,
  UnitSmallName varchar(50)
);

CREATE TABLE IF NOT EXISTS UnitLarge (
  UnitLargeID int NOT NULL PRIMARY KEY,
  UnitLargeName varchar(50)
);

-- UnitSmallRatio small units make UnitLargeRatio large units.
CREATE TABLE IF NOT EXISTS UnitRatio (
  UnitSmallID int NOT NULL,
  UnitLargeID int NOT NULL,
  UnitSmallRatio int NOT NULL,
  UnitLargeRatio int NOT NULL,
  Deleted tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (UnitSmallID, UnitLargeID)
);

CREATE TABLE IF NOT EXISTS MaterialDocumentTypeUnitSetting (
  MaterialID int NOT NULL,
  SettingGroupID int NOT NULL,
  DocumentTypeID int NOT NULL,
  UnitSmallID int NOT NULL,
  SelectUnitLargeID int NOT NULL,
  IsDefault tinyint NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS MaterialDocumentTypeUnitSettingShop (
  ProductLevelID int NOT NULL PRIMARY KEY,
  SettingGroupID int NOT NULL
);

-- MovementInStock is 1 for a document type that adds to stock and -1 for one that takes away.
CREATE TABLE IF NOT EXISTS DocumentType (
  DocumentTypeID int NOT NULL,
  ShopID int NOT NULL,
  LangID int NOT NULL,
  ComputerID int NOT NULL DEFAULT 0,
  MovementInStock int NOT NULL,
  PRIMARY KEY (DocumentTypeID, ShopID, LangID, ComputerID)
);

-- Ordering -1 marks sale groups, 0 to 1000 the columns before sale, above 1000 those after.
CREATE TABLE IF NOT EXISTS DocumentTypeGroup (
  DocumentTypeGroupID int NOT NULL PRIMARY KEY,
  GroupHeader varchar(50),
  GroupName varchar(200),
  Ordering int NOT NULL,
  ShowInStockcard tinyint NOT NULL DEFAULT 1
);

CREATE TABLE IF NOT EXISTS DocumentTypeGroupValue (
  DocumentTypeGroupID int NOT NULL,
  DocumentTypeID int NOT NULL,
  PRIMARY KEY (DocumentTypeGroupID, DocumentTypeID)
);

-- DocumentStatus 2 is approved.
CREATE TABLE IF NOT EXISTS Document (
  DocumentID int NOT NULL,
  ShopID int NOT NULL,
  ProductLevelID int NOT NULL,
  DocumentTypeID int NOT NULL,
  DocumentDate date NOT NULL,
  DocumentStatus int NOT NULL,
  DocumentIDRef int NOT NULL DEFAULT 0,
  DocIDRefShopID int NOT NULL DEFAULT 0,
  PRIMARY KEY (DocumentID, ShopID)
);

-- ProductID is a MaterialID; amounts are in the material's small unit.
CREATE TABLE IF NOT EXISTS DocDetail (
  DocumentID int NOT NULL,
  ShopID int NOT NULL,
  ProductID int NOT NULL,
  UnitSmallAmount decimal(18,4) NOT NULL,
  KEY (DocumentID, ShopID)
);

CREATE TABLE IF NOT EXISTS StockDetailHistory (
  DocumentID int NOT NULL,
  ShopID int NOT NULL,
  MaterialID int NOT NULL,
  KEY (DocumentID, ShopID)
);
