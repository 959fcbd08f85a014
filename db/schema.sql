-- Schema of the clinic database tcma for MariaDB, as DLL_DataManagement uses it.
-- Load with: mysql tcma < db/schema.sql

CREATE TABLE setting (
  setting_id INT AUTO_INCREMENT PRIMARY KEY,
  setting_name VARCHAR(50) NOT NULL,
  setting_value VARCHAR(255)
);

CREATE TABLE voucher_item (
  voucherItem_id INT PRIMARY KEY,
  voucherItem_order INT NOT NULL,
  voucherItem_name_tc VARCHAR(100),
  voucherItem_name_sc VARCHAR(100),
  voucherItem_name_en VARCHAR(100),
  voucherItem_val VARCHAR(20),
  voucherItem_status VARCHAR(10),
  location_id INT,
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE address_area (
  addrArea_id INT PRIMARY KEY,
  addrArea_content VARCHAR(100)
);

CREATE TABLE address_estate (
  addrEstate_id INT PRIMARY KEY,
  addrArea_id INT NOT NULL,
  addrEstate_order INT NOT NULL,
  addrEstate_content VARCHAR(100),
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE address_building (
  addrBuilding_id INT PRIMARY KEY,
  addrEstate_id INT NOT NULL,
  addrBuilding_order INT NOT NULL,
  addrBuilding_content VARCHAR(100),
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE acupoint_group (
  acupGrp_id VARCHAR(10) PRIMARY KEY,
  acupGrp_name_tc VARCHAR(100),
  acupGrp_name_sc VARCHAR(100),
  acupGrp_name_en VARCHAR(100),
  acupGrp_order INT NOT NULL,
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE acupoint_main (
  acupMain_id VARCHAR(20) PRIMARY KEY,
  acupGrp_id VARCHAR(10) NOT NULL,
  acupMain_name_tc VARCHAR(100),
  acupMain_name_sc VARCHAR(100),
  acupMain_name_en VARCHAR(100),
  acupMain_pinyin VARCHAR(50),
  acupMain_stk_no INT,
  acupMain_order INT NOT NULL,
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE dictionary_set (
  dictSet_id INT PRIMARY KEY,
  dictSet_order INT NOT NULL,
  dictSet_content VARCHAR(100),
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE dictionary_tab (
  dictTab_id INT PRIMARY KEY,
  dictSet_id INT NOT NULL,
  dictTab_order INT NOT NULL,
  dictTab_content VARCHAR(100),
  dictTab_rel_txt VARCHAR(50),
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE dictionary_catagory_1 (
  dictCat1_id INT PRIMARY KEY,
  dictTab_id INT NOT NULL,
  dictCat1_order INT NOT NULL,
  dictCat1_content VARCHAR(255),
  dictCat1_rel_txt VARCHAR(50),
  dictCat1_pinyin VARCHAR(100),
  dictCat1_stk_no INT,
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE dictionary_catagory_2 (
  dictCat2_id INT PRIMARY KEY,
  dictCat1_id INT NOT NULL,
  dictCat2_order INT NOT NULL,
  dictCat2_content VARCHAR(255),
  dictCat2_rel_txt VARCHAR(50),
  dictCat2_pinyin VARCHAR(100),
  dictCat2_stk_no INT,
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE dictionary_catagory_3 (
  dictCat3_id INT PRIMARY KEY,
  dictCat2_id INT NOT NULL,
  dictCat3_order INT NOT NULL,
  dictCat3_content VARCHAR(255),
  dictCat3_rel_txt VARCHAR(50),
  dictCat3_pinyin VARCHAR(100),
  dictCat3_stk_no INT,
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

-- One row per disease group name under a tab and Category 1 item it holds.
CREATE TABLE dictionary_ill_group (
  dictIllGrp_id INT AUTO_INCREMENT PRIMARY KEY,
  dictTab_id INT NOT NULL,
  dictIllGrp_content VARCHAR(100),
  dictIllGrp_order INT NOT NULL,
  dictCat1_id INT NOT NULL,
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

-- A removed group is retired (payGrp_status 0), since patients may still point at it.
CREATE TABLE payment_group (
  payGrp_id INT PRIMARY KEY,
  payGrp_order INT NOT NULL,
  payGrp_item_name_tc VARCHAR(100),
  payGrp_item_name_sc VARCHAR(100),
  payGrp_item_name_en VARCHAR(100),
  payGrp_status INT NOT NULL DEFAULT 1,
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE payment_method (
  payMethod_id INT PRIMARY KEY,
  payMethod_order INT NOT NULL,
  payMethod_name_tc VARCHAR(100),
  payMethod_name_sc VARCHAR(100),
  payMethod_name_en VARCHAR(100),
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE payment_item (
  payGrp_id INT NOT NULL,
  payItem_id INT NOT NULL,
  payItem_order INT NOT NULL,
  payItem_name_tc VARCHAR(100),
  payItem_name_sc VARCHAR(100),
  payItem_name_en VARCHAR(100),
  payItem_type VARCHAR(50),
  payItem_herb_cost_setting VARCHAR(50),
  payItem_herb_day INT,
  payItem_cost DECIMAL(10,2),
  payItem_default BOOLEAN NOT NULL DEFAULT FALSE,
  payItem_display BOOLEAN NOT NULL DEFAULT TRUE,
  payItem_default_prepaid BOOLEAN NOT NULL DEFAULT FALSE,
  payItem_prepaid_amt DECIMAL(10,2),
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME,
  PRIMARY KEY (payGrp_id, payItem_id)
);

-- payDisct_formula "-" takes a fixed amount; "*" a fraction (0.15 for 15%).
CREATE TABLE payment_discount (
  payGrp_id INT NOT NULL,
  payDisct_id INT NOT NULL,
  payDisct_order INT NOT NULL,
  payDisct_name_tc VARCHAR(100),
  payDisct_name_sc VARCHAR(100),
  payDisct_name_en VARCHAR(100),
  payDisct_formula VARCHAR(1),
  payDisct_val DECIMAL(10,4),
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME,
  PRIMARY KEY (payGrp_id, payDisct_id)
);

CREATE TABLE patient (
  patient_id INT PRIMARY KEY,
  patient_name VARCHAR(100),
  payGrp_id INT
);

CREATE TABLE tax_rate (
  taxRate_id INT PRIMARY KEY,
  taxRate_name VARCHAR(50),
  taxRate_val DECIMAL(10,4)
);

CREATE TABLE package (
  pack_id INT PRIMARY KEY,
  payGrp_id INT NOT NULL,
  pack_order INT NOT NULL,
  pack_name_tc VARCHAR(100),
  pack_name_sc VARCHAR(100),
  pack_name_en VARCHAR(100),
  pack_amt VARCHAR(20),
  pack_expiry_dt DATE,
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME
);

CREATE TABLE package_detail (
  pack_id INT NOT NULL,
  packDtl_id INT NOT NULL,
  payGrp_id INT NOT NULL,
  payItem_id INT NOT NULL,
  packDtl_order INT NOT NULL,
  packDtl_name_tc VARCHAR(100),
  packDtl_name_sc VARCHAR(100),
  packDtl_name_en VARCHAR(100),
  packDtl_total_amt INT NOT NULL,
  create_by VARCHAR(20), create_dt DATETIME, update_by VARCHAR(20), update_dt DATETIME,
  PRIMARY KEY (pack_id, packDtl_id)
);
