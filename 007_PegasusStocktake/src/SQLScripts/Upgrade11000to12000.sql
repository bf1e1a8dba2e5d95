-- Stocktake database 1.10.00 to 1.20.00: the cost basis each summary is written back with.
ALTER TABLE StocktakeSummary ADD ss_costbasis tinyint NOT NULL DEFAULT 1;

UPDATE Preferences SET pr_value = '1.20.00' WHERE pr_set = 'Database' AND pr_name = 'Version';
