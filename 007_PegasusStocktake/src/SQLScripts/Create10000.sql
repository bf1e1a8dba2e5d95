-- Stocktake database, version 1.00.00. Run in the new database as one batch.
CREATE TABLE Preferences (
    pr_set nvarchar(50) NOT NULL,
    pr_name nvarchar(100) NOT NULL,
    pr_value nvarchar(max) NULL,
    PRIMARY KEY (pr_set, pr_name)
);

CREATE TABLE Company (
    co_id int IDENTITY(1,1) PRIMARY KEY,
    co_variant nvarchar(10) NULL,
    co_company nvarchar(10) NULL,
    co_name nvarchar(100) NULL,
    co_system int NULL,
    co_sysname nvarchar(100) NULL,
    co_bybin bit NULL,
    co_listserial bit NULL,
    co_showexisting bit NULL,
    co_assignoperatives bit NULL,
    co_lastpartialdate datetime NULL,
    co_lastpartialid int NULL,
    co_lastfulldate datetime NULL,
    co_lastfullid int NULL,
    co_sheettolerancepc decimal(18,4) NULL,
    co_servername nvarchar(100) NULL,
    co_databasename nvarchar(100) NULL,
    co_dbcpath nvarchar(260) NULL
);

CREATE TABLE StockItem (
    it_id int IDENTITY(1,1) PRIMARY KEY,
    it_ref nvarchar(50) NULL,
    it_desc nvarchar(100) NULL,
    it_tolpc decimal(18,4) NULL,
    it_tolno decimal(18,4) NULL,
    it_unit nvarchar(50) NULL,
    it_cat nvarchar(50) NULL,
    it_hazard bit NULL,
    it_bonded bit NULL,
    it_weightper decimal(18,4) NULL,
    it_volper decimal(18,4) NULL,
    it_valper decimal(18,4) NULL,
    it_minacceptable decimal(18,4) NULL,
    it_maxacceptable decimal(18,4) NULL,
    it_countfrequency nvarchar(50) NULL,
    it_minlife nvarchar(50) NULL,
    it_turnover decimal(18,4) NULL,
    it_lastcount datetime NULL,
    it_barcode nvarchar(50) NULL,
    it_factor int NULL,
    it_dps tinyint NULL,
    it_companyid int NULL
);

CREATE TABLE StocktakeHeader (
    sh_id int IDENTITY(1,1) PRIMARY KEY,
    sh_type nvarchar(1) NULL,
    sh_year smallint NULL,
    sh_period tinyint NULL,
    sh_assignoperatives nvarchar(1) NULL,
    sh_listserial bit NULL,
    sh_showexisting bit NULL,
    sh_processvalues bit NULL,
    sh_sheettolerancepc decimal(18,4) NULL,
    sh_expectedvalue decimal(18,4) NULL,
    sh_started datetime NULL,
    sh_finished datetime NULL,
    sh_completed bit NULL,
    sh_grossvalue decimal(18,4) NULL,
    sh_grossaccuracy decimal(18,4) NULL,
    sh_netaccuracy decimal(18,4) NULL,
    sh_description nvarchar(100) NULL,
    sh_companyid int NULL,
    sh_usewarehouse bit NULL,
    sh_usecategory bit NULL,
    sh_status nvarchar(1) NULL
);

CREATE TABLE StocktakeSummary (
    ss_id int IDENTITY(1,1) PRIMARY KEY,
    ss_header int NULL,
    ss_subsissued tinyint NULL,
    ss_subsreturned tinyint NULL,
    ss_minsubs tinyint NULL,
    ss_whar nvarchar(50) NULL,
    ss_bin nvarchar(50) NULL,
    ss_cnref nvarchar(50) NULL,
    ss_traceabletype nvarchar(1) NULL,
    ss_itemvalueeach float NULL,
    ss_count1 decimal(18,4) NULL,
    ss_count2 decimal(18,4) NULL,
    ss_count3 decimal(18,4) NULL,
    ss_operative1 nvarchar(50) NULL,
    ss_operative2 nvarchar(50) NULL,
    ss_operative3 nvarchar(50) NULL,
    ss_existing decimal(18,4) NULL,
    ss_tolerancepc decimal(18,4) NULL,
    ss_discrepancypc decimal(18,4) NULL,
    ss_discrepancyvalue float NULL,
    ss_sub1 smallint NULL,
    ss_sub2 smallint NULL,
    ss_sub3 smallint NULL,
    ss_factor int NULL,
    ss_factorsplit bit NULL,
    ss_dps tinyint NULL,
    ss_status nvarchar(1) NULL,
    ss_chosencount decimal(18,4) NULL,
    ss_chosensub smallint NULL,
    ss_chosenoperative nvarchar(50) NULL
);

CREATE TABLE BatchSerial (
    tr_id int IDENTITY(1,1) PRIMARY KEY,
    tr_summary int NULL,
    tr_batch nvarchar(50) NULL,
    tr_serial nvarchar(50) NULL,
    tr_split smallint NULL,
    tr_existing decimal(18,4) NULL,
    tr_bin nvarchar(50) NULL,
    tr_status nvarchar(1) NULL,
    tr_chosencount decimal(18,4) NULL
);

CREATE TABLE StocktakeSheets (
    sw_id int IDENTITY(1,1) PRIMARY KEY,
    sw_header int NULL,
    sw_sub smallint NULL,
    sw_operative nvarchar(50) NULL,
    sw_status nvarchar(1) NULL,
    sw_printed bit NULL
);

CREATE TABLE StocktakeDetail (
    st_id int IDENTITY(1,1) PRIMARY KEY,
    st_header int NULL,
    st_sub smallint NULL,
    st_summary int NULL,
    st_batchserial int NULL,
    st_batchserialtext nvarchar(50) NULL,
    st_operative nvarchar(50) NULL,
    st_cnref nvarchar(50) NULL,
    st_whar nvarchar(50) NULL,
    st_bin nvarchar(50) NULL,
    st_dropped bit NULL,
    st_unit nvarchar(50) NULL,
    st_existing decimal(18,4) NULL,
    st_count decimal(18,4) NULL,
    st_entered datetime NULL,
    st_observations nvarchar(max) NULL,
    st_qtylifeexpired decimal(18,4) NULL,
    st_qtynearexpiry decimal(18,4) NULL,
    st_minlife nvarchar(50) NULL,
    st_qtyunusableother decimal(18,4) NULL,
    st_recordedtime datetime NULL,
    st_submitted bit NULL,
    st_accepted bit NULL,
    st_description nvarchar(100) NULL,
    st_barcode nvarchar(50) NULL,
    st_tracebarcode nvarchar(50) NULL,
    st_factor int NULL,
    st_dps tinyint NULL,
    st_status nvarchar(1) NULL
);

INSERT INTO Preferences (pr_set, pr_name, pr_value) VALUES ('Database', 'Version', '1.00.00');
