-- The database of clsItemManagement. BOOLEAN columns come back to .NET as Boolean.
CREATE DATABASE IF NOT EXISTS tcma CHARACTER SET utf8mb4;
USE tcma;

CREATE TABLE IF NOT EXISTS func (
    func_id INT NOT NULL PRIMARY KEY,
    func_name VARCHAR(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS location (
    location_id VARCHAR(20) NOT NULL PRIMARY KEY
);

CREATE TABLE IF NOT EXISTS herb (
    herb_id VARCHAR(20) NOT NULL PRIMARY KEY,
    herb_name_tc VARCHAR(100),
    herb_name_sc VARCHAR(100),
    herb_name_en_lt VARCHAR(100),
    herb_name_en_py VARCHAR(100),
    herb_pinyin VARCHAR(100),
    herb_raw_herb VARCHAR(100),
    herb_stk_no VARCHAR(50),
    herb_type BOOLEAN NOT NULL,
    herb_brand_tc VARCHAR(100),
    herb_brand_sc VARCHAR(100),
    herb_brand_en VARCHAR(100),
    herb_barcode VARCHAR(50),
    func_id INT,
    herb_combo BOOLEAN NOT NULL,
    herb_ratio DECIMAL(12, 2),
    herb_remark VARCHAR(255),
    herb_pres_unit_tc VARCHAR(20),
    herb_pres_unit_sc VARCHAR(20),
    herb_pres_unit_en VARCHAR(20),
    herb_stk_unit_tc VARCHAR(20),
    herb_stk_unit_sc VARCHAR(20),
    herb_stk_unit_en VARCHAR(20),
    herb_weight DECIMAL(12, 2),
    herb_def_val DECIMAL(12, 2),
    herb_safe_val DECIMAL(12, 2),
    herb_min_stk DECIMAL(12, 2),
    herb_max_stk DECIMAL(12, 2),
    herb_last_cost DECIMAL(12, 2),
    herb_cost DECIMAL(12, 2),
    herb_disp_cost DECIMAL(12, 2),
    herb_exp_max_unit DECIMAL(12, 2),
    herb_exp_unit_cost DECIMAL(12, 2),
    herb_exp BOOLEAN NOT NULL,
    herb_exp_day_cost DECIMAL(12, 2),
    herb_tax_excluded BOOLEAN NOT NULL,
    -- N not in use, anything else in use
    herb_status CHAR(1),
    herb_regcode VARCHAR(50),
    herb_staff VARCHAR(50),
    herb_update DATETIME
);

CREATE TABLE IF NOT EXISTS current_stock (
    herb_id VARCHAR(20) NOT NULL,
    location_id VARCHAR(20) NOT NULL,
    cs_qty DECIMAL(12, 2),
    PRIMARY KEY (herb_id, location_id)
);

CREATE TABLE IF NOT EXISTS herbComboDtl (
    herb_id VARCHAR(20) NOT NULL,
    combo_id INT NOT NULL,
    herbComboDtl_type BOOLEAN NOT NULL,
    herbComboDtl_herb_id VARCHAR(20) NOT NULL,
    herbComboDtl_herb_amt DECIMAL(12, 2),
    herbComboDtl_herb_unit_tc VARCHAR(20),
    herbComboDtl_herb_unit_sc VARCHAR(20),
    herbComboDtl_herb_unit_en VARCHAR(20),
    herbComboDtl_combo_amt DECIMAL(12, 2),
    herbComboDtl_combo_unit_tc VARCHAR(20),
    herbComboDtl_combo_unit_sc VARCHAR(20),
    herbComboDtl_combo_unit_en VARCHAR(20),
    herbComboDtl_staff VARCHAR(50),
    herbComboDtl_update DATETIME,
    PRIMARY KEY (herb_id, combo_id)
);
