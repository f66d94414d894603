-- The hotel database's tables and columns that clsIRD_Nepal.vb reads and writes, in portable types.
CREATE TABLE cfhotel_master (
    hotel_registration5 VARCHAR(50)
);

CREATE TABLE posreceipt_master (
    receiptunkid INT PRIMARY KEY,
    receipt_no VARCHAR(50),
    receipt_datetime DATETIME,
    guestunkid INT,
    firstname VARCHAR(100),
    lastname VARCHAR(100),
    reg_no VARCHAR(50),
    narration DECIMAL(18,2),
    surcharge_amount DECIMAL(18,2),
    total_itemdiscount DECIMAL(18,2),
    discount DECIMAL(18,2),
    total_tax2 DECIMAL(18,2),
    isvoid INT DEFAULT 0,
    voidreason VARCHAR(255),
    isird_sync INT DEFAULT 0,
    isird_realtime INT DEFAULT 0
);

CREATE TABLE posreceipt_tran (
    receiptunkid INT,
    rate DECIMAL(18,2),
    quantity DECIMAL(18,2),
    total_tax DECIMAL(18,2),
    tax1_amount DECIMAL(18,2),
    taxexcempt2 INT DEFAULT 0,
    isvoid INT DEFAULT 0
);

CREATE TABLE posguest_master (
    guestunkid INT PRIMARY KEY,
    first_name VARCHAR(100),
    last_name VARCHAR(100)
);

CREATE TABLE fdtran_info (
    tranunkid INT PRIMARY KEY,
    guestunkid INT,
    accountunkid INT,
    foliotranunkid INT,
    chkin_userunkid INT,
    chkout_userunkid INT,
    chkout_date DATETIME,
    bill_no VARCHAR(50),
    ischeckout INT DEFAULT 0,
    isvoid INT DEFAULT 0,
    iscancel INT DEFAULT 0,
    isnoshow INT DEFAULT 0,
    cancel_date DATETIME,
    cancelation_no VARCHAR(50),
    voidreason VARCHAR(255),
    isird_sync INT DEFAULT 0,
    isird_realtime INT DEFAULT 0
);

CREATE TABLE fdrental_info (
    tranunkid INT,
    rent DECIMAL(18,2),
    discount DECIMAL(18,2),
    tax1 DECIMAL(18,2),
    tax2 DECIMAL(18,2),
    tax3 DECIMAL(18,2),
    tax4 DECIMAL(18,2),
    tax5 DECIMAL(18,2)
);

CREATE TABLE fdcharges_tran (
    tranunkid INT,
    charge_amount DECIMAL(18,2),
    discount_amount DECIMAL(18,2),
    tax1_amount DECIMAL(18,2),
    tax2_amount DECIMAL(18,2),
    tax3_amount DECIMAL(18,2),
    tax4_amount DECIMAL(18,2),
    tax5_amount DECIMAL(18,2),
    isvoid INT DEFAULT 0
);

CREATE TABLE fddiscount_tran (
    tranunkid INT,
    discount_amount DECIMAL(18,2)
);

CREATE TABLE fdguest_master (
    guestunkid INT PRIMARY KEY,
    first_name VARCHAR(100),
    last_name VARCHAR(100),
    custom_no VARCHAR(50)
);

CREATE TABLE fdcityledger_master (
    accountunkid INT PRIMARY KEY,
    account_name VARCHAR(100),
    registration_no1 VARCHAR(50)
);

CREATE TABLE fdfolio_tran (
    foliotranunkid INT PRIMARY KEY
);

CREATE TABLE cfdeskuser_master (
    userunkid INT PRIMARY KEY
);

CREATE TABLE DateMiti (
    M_Date DATETIME,
    M_Miti VARCHAR(20)
);
