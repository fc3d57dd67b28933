-- Tables of the blood bank that the separation form uses, with the master rows a fresh install needs.
-- PostgreSQL stands in here for the SQL Server the program was written for.
-- Whole-blood bags (blood_stock) come from bleeding, elsewhere in the larger program.

CREATE TABLE bb_setting (set_key varchar(30) PRIMARY KEY, set_value varchar(100) NOT NULL);

CREATE TABLE blood_group (
    bg_code varchar(10) NOT NULL, bg_ho_code varchar(10) NOT NULL, bg_name varchar(20) NOT NULL,
    bg_shelf_days int NOT NULL, PRIMARY KEY (bg_code, bg_ho_code));

CREATE TABLE blood_infection (bic_code varchar(10) PRIMARY KEY, bic_name varchar(50) NOT NULL);

CREATE TABLE lab_technician (lt_code varchar(10) PRIMARY KEY, ltc_desc varchar(100) NOT NULL, ltc_user_code varchar(20));

CREATE TABLE blood_component (bc_code varchar(10) PRIMARY KEY, bc_name varchar(50) NOT NULL, bc_expiry_days int NOT NULL);

CREATE TABLE rbc_type (rt_code varchar(10) PRIMARY KEY, rt_name varchar(50) NOT NULL);

CREATE TABLE rack (rk_code varchar(10) PRIMARY KEY, rk_name varchar(50) NOT NULL);

CREATE TABLE blood_stock (
    bs_stock_id varchar(20) PRIMARY KEY, bs_ho_code varchar(10) NOT NULL, bs_bag_no varchar(20) NOT NULL,
    bs_master_bag varchar(20) NOT NULL, bs_bg_code varchar(10) NOT NULL, bs_bleeded_date date NOT NULL,
    bs_rack varchar(20), bs_volume numeric NOT NULL, bs_seperated boolean NOT NULL DEFAULT FALSE);

CREATE TABLE component_seperation_header (
    bcsh_code serial PRIMARY KEY, bcsh_stock_id varchar(20) NOT NULL REFERENCES blood_stock,
    bcsh_ho_code varchar(10) NOT NULL, bcsh_processdate date NOT NULL, bcsh_processby varchar(10) NOT NULL,
    bcsh_user_code varchar(20), bcsh_active boolean NOT NULL);

CREATE TABLE component_seperation_detail (
    bcsd_code serial PRIMARY KEY,
    bcsd_header_code int NOT NULL REFERENCES component_seperation_header ON DELETE CASCADE,
    bcsd_sort_order int NOT NULL, bcsd_component varchar(10), bcsd_type varchar(10), bcsd_bag_no varchar(20),
    bcsd_final_bag_no varchar(20) NOT NULL, bcsd_volume numeric, bcsd_blood_per numeric, bcsd_expiry_date date,
    bcsd_expiry_days int, bcsd_remarks varchar(150), bcsd_rack varchar(10), bcsd_segment_no varchar(50),
    bcsd_blood_group varchar(10), bcsd_bleeded_date date, bcsd_status varchar(5));

INSERT INTO bb_setting VALUES ('BAGGENTYPE', 'TYPE1');

INSERT INTO blood_group VALUES
    ('AP', 'HO1', 'A+', 35), ('AN', 'HO1', 'A-', 35), ('BP', 'HO1', 'B+', 35), ('BN', 'HO1', 'B-', 35),
    ('ABP', 'HO1', 'AB+', 35), ('ABN', 'HO1', 'AB-', 35), ('OP', 'HO1', 'O+', 35), ('ON', 'HO1', 'O-', 35);

INSERT INTO blood_infection VALUES
    ('HIV', 'HIV'), ('HBV', 'Hepatitis B'), ('HCV', 'Hepatitis C'), ('SYP', 'Syphilis'), ('MAL', 'Malaria');

INSERT INTO lab_technician VALUES ('LT01', 'Anita Joseph', 'U001'), ('LT02', 'Rahul Menon', NULL);

INSERT INTO blood_component VALUES
    ('RBC', 'RBC', 42), ('FFP', 'Fresh Frozen Plasma', 365), ('PLT', 'Platelets', 5), ('CRYO', 'Cryoprecipitate', 365);

INSERT INTO rbc_type VALUES ('PRBC', 'Packed'), ('LRBC', 'Leukoreduced'), ('WRBC', 'Washed');

INSERT INTO rack VALUES ('RK1', '101'), ('RK2', '102'), ('RK3', '201');
