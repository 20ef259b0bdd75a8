-- The tables and procedures that the bill print reads. Loaded by start.sh and the tests; it keeps
-- what is already there.

CREATE TABLE IF NOT EXISTS Client (
    ClientName varchar(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS Stores (
    StoreCode integer PRIMARY KEY,
    StoreBrandName varchar(100) NOT NULL DEFAULT '',
    Address1 varchar(100) NOT NULL DEFAULT '',
    Address2 varchar(100) NOT NULL DEFAULT '',
    Address3 varchar(100) NOT NULL DEFAULT '',
    City integer NOT NULL DEFAULT 0,
    CityName varchar(50) NOT NULL DEFAULT '',
    Pincode varchar(10) NOT NULL DEFAULT '',
    LandLine varchar(20) NOT NULL DEFAULT '',
    TINNumber varchar(20) NOT NULL DEFAULT ''
);

-- An option is read by its group and number, or by its key.
CREATE TABLE IF NOT EXISTS StoreOptions (
    StoreCode integer NOT NULL,
    OptionGroup integer,
    OptionNumber integer,
    ParamKey varchar(50),
    OptionValue varchar(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS Customers (
    CustomerCode integer PRIMARY KEY,
    CustomerName varchar(100) NOT NULL DEFAULT '',
    CAMobile varchar(20) NOT NULL DEFAULT ''
);

-- Loyalty card points of a customer.
CREATE TABLE IF NOT EXISTS CLPCardTrans (
    BillCustomerCode integer NOT NULL,
    ValueAvailable numeric(12,2)
);

-- CustomerCode 0 is a walk-in sale.
CREATE TABLE IF NOT EXISTS Bills (
    StoreCode integer NOT NULL,
    BillDate date NOT NULL,
    BillSeries varchar(10) NOT NULL,
    BillNumber integer NOT NULL,
    BillTime varchar(8) NOT NULL DEFAULT '',
    CustomerCode integer NOT NULL DEFAULT 0,
    SalesmanName varchar(50) NOT NULL DEFAULT '',
    TotalItems integer NOT NULL DEFAULT 0,
    DiscountAmount numeric(12,2) NOT NULL DEFAULT 0,
    ROD numeric(12,2) NOT NULL DEFAULT 0,
    BillAmount numeric(12,2) NOT NULL DEFAULT 0,
    BalancePaid numeric(12,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (StoreCode, BillDate, BillSeries, BillNumber)
);

CREATE TABLE IF NOT EXISTS BillLines (
    StoreCode integer NOT NULL,
    BillDate date NOT NULL,
    BillSeries varchar(10) NOT NULL,
    BillNumber integer NOT NULL,
    LineNo integer NOT NULL,
    ProductName varchar(100) NOT NULL,
    Quantity numeric(12,2) NOT NULL,
    MRP numeric(12,2) NOT NULL,
    PDiscountPer numeric(5,2) NOT NULL DEFAULT 0,
    PDiscountAmt numeric(12,2) NOT NULL DEFAULT 0,
    Amount numeric(12,2) NOT NULL
);

-- PaymentMode is Cash, Credit, CreditCard or Points.
CREATE TABLE IF NOT EXISTS BillPayments (
    StoreCode integer NOT NULL,
    BillDate date NOT NULL,
    BillSeries varchar(10) NOT NULL,
    BillNumber integer NOT NULL,
    PaymentNo integer NOT NULL,
    PaymentMode varchar(20) NOT NULL,
    Amount numeric(12,2) NOT NULL
);

CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';

-- <StoreDetails><Store .../></StoreDetails>, or a message when there is no such store.
CREATE OR REPLACE FUNCTION ssp_GetStoreDetails4PrintOut(p_StoreCode integer) RETURNS text
    LANGUAGE sql AS $$
    SELECT coalesce((SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
            StoreBrandName AS "StoreBrandName", Address1 AS "Address1", Address2 AS "Address2",
            Address3 AS "Address3", City AS "City", CityName AS "CityName", Pincode AS "Pincode",
            LandLine AS "LandLine", TINNumber AS "TINNumber")))::text
        FROM Stores WHERE StoreCode = p_StoreCode), 'No store ' || p_StoreCode)
$$;

-- <CustomerDetails><Customer .../></CustomerDetails>, or a message when there is no such customer.
CREATE OR REPLACE FUNCTION ssp_GetCustomerDetails4PrintOut(p_CustomerCode text) RETURNS text
    LANGUAGE sql AS $$
    SELECT coalesce((SELECT xmlelement(name "CustomerDetails", xmlelement(name "Customer", xmlattributes(
            CustomerCode AS "CustomerCode", CAMobile AS "CAMobile")))::text
        FROM Customers WHERE CustomerCode::text = p_CustomerCode), 'No customer ' || p_CustomerCode)
$$;
