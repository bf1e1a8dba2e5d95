-- Stocktake database 1.00.00 to 1.10.00: the audit trail and the numbering that groups it
-- (the procedure pgspNextIDGet follows in its own script).
CREATE TABLE NextID (
    ni_name nvarchar(50) NOT NULL PRIMARY KEY,
    ni_value int NOT NULL
);

CREATE TABLE Audit (
    au_id int IDENTITY(1,1) PRIMARY KEY,
    au_group int NOT NULL,
    au_type nvarchar(4) NULL,
    au_headerid int NULL,
    au_sheetid int NULL,
    au_summaryid int NULL,
    au_stockref nvarchar(50) NULL,
    au_warehouse nvarchar(50) NULL,
    au_detailid int NULL,
    au_batchserialtext nvarchar(50) NULL,
    au_split smallint NULL,
    au_status nvarchar(1) NULL,
    au_qtyformatted nvarchar(50) NULL,
    au_user nvarchar(50) NULL,
    au_timestamp datetime NOT NULL,
    au_text nvarchar(max) NULL,
    au_internal nvarchar(max) NULL
);

UPDATE Preferences SET pr_value = '1.10.00' WHERE pr_set = 'Database' AND pr_name = 'Version';
