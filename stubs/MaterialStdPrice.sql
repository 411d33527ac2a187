-- The costing stand-in's own table (stubs/CostClass.vb): the standard price of a material per
-- small unit, for one product level, month and year.
CREATE TABLE IF NOT EXISTS MaterialStdPrice (
  ProductLevelID int NOT NULL,
  StockMonth int NOT NULL,
  StockYear int NOT NULL,
  MaterialID int NOT NULL,
  PricePerUnit decimal(18,6) NOT NULL,
  PRIMARY KEY (ProductLevelID, StockYear, StockMonth, MaterialID)
);
