-- The shop database (PostgreSQL): the tables and procedures that the bill print reads.
-- Values that the XML carries are NOT NULL, with '' or 0 as default.
CREATE TABLE Setup (ClientName text NOT NULL DEFAULT '');

CREATE TABLE Stores (
    StoreCode int PRIMARY KEY,
    StoreBrandName text NOT NULL DEFAULT '',
    City int NOT NULL DEFAULT 0,
    CityName text NOT NULL DEFAULT '',
    Pincode text NOT NULL DEFAULT '',
    LandLine text NOT NULL DEFAULT '',
    Email text NOT NULL DEFAULT '');

CREATE TABLE StoreOptions (
    ModuleId int, OptionId int, StoreCode int,
    OptionValue text NOT NULL DEFAULT '',
    PRIMARY KEY (ModuleId, OptionId, StoreCode));

CREATE TABLE PrintSettings (
    StoreCode int PRIMARY KEY,
    ItemHeader text NOT NULL DEFAULT '',
    ItemFooter text NOT NULL DEFAULT '');

CREATE TABLE Terms (
    StoreCode int, LocationCode int, LineNo int,
    TermText text NOT NULL DEFAULT '',
    PRIMARY KEY (StoreCode, LocationCode, LineNo));

CREATE TABLE BillHeaders (
    BillDate date, Series text, BillNumber int, StoreCode int,
    CustomerName text NOT NULL DEFAULT '',
    DiscountAmount numeric NOT NULL DEFAULT 0,
    AmountTendered numeric NOT NULL DEFAULT 0,
    BalancePaid numeric NOT NULL DEFAULT 0,
    PRIMARY KEY (BillDate, Series, BillNumber, StoreCode));

CREATE TABLE BillLines (
    BillDate date, Series text, BillNumber int, StoreCode int, LineNo int,
    ProductFullName text NOT NULL DEFAULT '',
    Rate numeric NOT NULL DEFAULT 0,
    Quantity int NOT NULL DEFAULT 0,
    Amount numeric NOT NULL DEFAULT 0,
    ExpiryDate date,
    TaxSymbol text NOT NULL DEFAULT '',
    Tax numeric NOT NULL DEFAULT 0,
    PDiscountAmt numeric NOT NULL DEFAULT 0,
    MRP numeric NOT NULL DEFAULT 0,
    TransactionAmount numeric NOT NULL DEFAULT 0,
    PRIMARY KEY (BillDate, Series, BillNumber, StoreCode, LineNo),
    FOREIGN KEY (BillDate, Series, BillNumber, StoreCode) REFERENCES BillHeaders);

CREATE TABLE BillPayments (
    BillDate date, Series text, BillNumber int, StoreCode int, LineNo int,
    PaymentMode text NOT NULL DEFAULT '',
    Amount numeric NOT NULL DEFAULT 0,
    PRIMARY KEY (BillDate, Series, BillNumber, StoreCode, LineNo),
    FOREIGN KEY (BillDate, Series, BillNumber, StoreCode) REFERENCES BillHeaders);

-- The store's details as <StoreDetails><Store .../></StoreDetails>, or the error text.
CREATE FUNCTION ssp_GetStoreDetails4PrintOut("SCode" int) RETURNS text LANGUAGE sql AS $$
    SELECT coalesce((SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
            StoreBrandName AS "StoreBrandName", City AS "City", CityName AS "CityName",
            Pincode AS "Pincode", LandLine AS "LandLine", Email AS "Email")))::text
        FROM Stores WHERE StoreCode = "SCode"), 'Store ' || "SCode" || ' not found')
$$;

-- The bill's header as <BillInfo><BillHeader .../></BillInfo>; NULL when there is no such bill.
CREATE FUNCTION ssp_BillCopyHeader4Print("BDate" timestamp, "BSeries" text, "BNumber" int, "SCode" int, "Decimals" int)
RETURNS text LANGUAGE sql AS $$
    SELECT xmlelement(name "BillInfo", xmlelement(name "BillHeader", xmlattributes(
            to_char(BillDate, 'DD/MM/YYYY') AS "BillDate", CustomerName AS "CustomerName",
            round(DiscountAmount, "Decimals") AS "DiscountAmount",
            round(AmountTendered, "Decimals") AS "AmountTendered",
            round(BalancePaid, "Decimals") AS "BalancePaid")))::text
    FROM BillHeaders
    WHERE BillDate = "BDate"::date AND Series = "BSeries" AND BillNumber = "BNumber" AND StoreCode = "SCode"
$$;

-- The bill's lines as <BillInfo><Product .../>...</BillInfo>, in line order.
CREATE FUNCTION ssp_BillCopyDetail4Print("BDate" timestamp, "BSeries" text, "BNumber" int, "SCode" int, "Decimals" int)
RETURNS text LANGUAGE sql AS $$
    SELECT xmlelement(name "BillInfo", xmlagg(xmlelement(name "Product", xmlattributes(
            ProductFullName AS "ProductFullName", round(Rate, "Decimals") AS "Rate",
            Quantity AS "Quantity", round(Amount, "Decimals") AS "Amount",
            coalesce(to_char(ExpiryDate, 'DD/MM/YYYY'), '') AS "ExpiryDate",
            TaxSymbol AS "TaxSymbol", Tax AS "Tax", round(PDiscountAmt, "Decimals") AS "PDiscountAmt",
            round(MRP, "Decimals") AS "MRP", round(TransactionAmount, "Decimals") AS "TransactionAmount"))
        ORDER BY LineNo))::text
    FROM BillLines
    WHERE BillDate = "BDate"::date AND Series = "BSeries" AND BillNumber = "BNumber" AND StoreCode = "SCode"
$$;

CREATE FUNCTION ssp_BillPayments4Print("BDate" timestamp, "BSeries" text, "BNumber" int, "SCode" int)
RETURNS TABLE ("PaymentMode" text, "Amount" numeric) LANGUAGE sql AS $$
    SELECT PaymentMode, Amount FROM BillPayments
    WHERE BillDate = "BDate"::date AND Series = "BSeries" AND BillNumber = "BNumber" AND StoreCode = "SCode"
    ORDER BY LineNo
$$;
