-- The tables that the library reads and writes, in their plainest form (MariaDB).

CREATE TABLE staff (
  staff_id VARCHAR(20) PRIMARY KEY,
  staff_cmp_code VARCHAR(20) NOT NULL DEFAULT '',
  staff_name_tc VARCHAR(50), staff_name_sc VARCHAR(50), staff_name_en VARCHAR(50),
  staff_active INT NOT NULL DEFAULT 1,
  staff_clinic_id VARCHAR(20)
);

CREATE TABLE herb (
  herb_id VARCHAR(20) PRIMARY KEY,
  herb_chi_name VARCHAR(50),
  herb_brand VARCHAR(50), herb_brand_long VARCHAR(100),
  herb_type INT NOT NULL DEFAULT 0,
  herb_pres_unit VARCHAR(20)
);

CREATE TABLE herb_stock (
  clinic_id VARCHAR(20), herb_id VARCHAR(20),
  currentStk_herb_stk DECIMAL(10,1), usable_stk DECIMAL(10,1), minstk DECIMAL(10,1), safestk DECIMAL(10,1),
  PRIMARY KEY (clinic_id, herb_id)
);

CREATE TABLE registration (
  reg_id VARCHAR(20) PRIMARY KEY,
  pat_id VARCHAR(20),
  staff_id VARCHAR(20), staff_name_tc VARCHAR(50), staff_name_sc VARCHAR(50), staff_name_en VARCHAR(50),
  create_by VARCHAR(20), create_dt DATETIME
);

CREATE TABLE consultation (
  consult_id VARCHAR(20) PRIMARY KEY,
  pat_id VARCHAR(20),
  consult_date DATE
);

CREATE TABLE payment (
  pay_id VARCHAR(20) PRIMARY KEY,
  consult_id VARCHAR(20)
);

-- pres_id is the consultation's ID, "-P" and the prescription's two-digit number: C001-P01.
CREATE TABLE pres (
  pres_id VARCHAR(30) PRIMARY KEY,
  consult_id VARCHAR(20),
  pres_day INT,
  pres_redispense INT NOT NULL DEFAULT 0,
  pres_redispense_times INT,
  pres_redispense_total_times INT,
  pres_redispense_expiry_date DATE
);

CREATE TABLE pres_detail (
  pres_id VARCHAR(30), presDtl_order INT, herb_id VARCHAR(20),
  presDtl_name_tc VARCHAR(50), presDtl_name_sc VARCHAR(50), presDtl_name_en_lt VARCHAR(100), presDtl_name_en_py VARCHAR(100),
  presDtl_brand_tc VARCHAR(50), presDtl_brand_sc VARCHAR(50), presDtl_brand_en VARCHAR(50),
  presDtl_combo VARCHAR(10), presDtl_raw_qty DECIMAL(10,1), presDtl_qty DECIMAL(10,1),
  presDtl_unit_tc VARCHAR(20), presDtl_unit_sc VARCHAR(20), presDtl_unit_en VARCHAR(20),
  presDtl_ratio VARCHAR(10), presDtl_remark VARCHAR(100),
  presDtl_weight DECIMAL(10,1), presDtl_disp_cost DECIMAL(10,2), presDtl_exp_day_cost DECIMAL(10,2),
  presDtl_dispense INT, allergy_id VARCHAR(20),
  presDtl_exp_max_unit DECIMAL(10,1), presDtl_exp_unit_cost DECIMAL(10,2), presDtl_exp_cost DECIMAL(10,2),
  herb_pres_unit_tc VARCHAR(20), herb_pres_unit_sc VARCHAR(20), herb_pres_unit_en VARCHAR(20),
  herb_disp_cost DECIMAL(10,2), herb_disp_total_cost DECIMAL(10,2), total_cost DECIMAL(10,2),
  PRIMARY KEY (pres_id, presDtl_order)
);

CREATE TABLE function_info (
  func_id VARCHAR(20) PRIMARY KEY,
  func_name_tc VARCHAR(50), func_name_sc VARCHAR(50), func_name_en VARCHAR(50)
);

-- One counter an ID: the current ID is pk_prefix and pk_value padded to pk_length digits.
CREATE TABLE primary_key (
  pk_name VARCHAR(20) PRIMARY KEY,
  pk_prefix VARCHAR(5) NOT NULL,
  pk_value INT NOT NULL,
  pk_length INT NOT NULL
);

INSERT INTO primary_key VALUES ('reg_id', 'R', 1, 6), ('consult_id', 'C', 1, 6), ('pay_id', 'P', 1, 6);
