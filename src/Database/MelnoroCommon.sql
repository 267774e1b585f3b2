-- Schema of the library's own objects: the PCSDBA.STA_* tables and dbo.Audit_ObjectUse that the
-- record classes read and write, the stored procedure PCSDBA.usp_STA_CalcStockBalance, the scalar
-- functions PCSDBA.ConcatenateAddress and PCSDBA.FormatDateAsString, and the seed rows the library
-- relies on (contract statuses and the system settings row). Run it once on an empty database that
-- has the PCSDBA and dbo schemas.
-- Each *ID key a record class reads back with SELECT @@IDENTITY is IDENTITY(1,1); classes keyed by
-- text have a primary key on that text. Columns a class may leave unset are NULL-able, because the
-- command builder's INSERT sends NULL for them.

CREATE TABLE PCSDBA.STA_AUDIT_DOCS (
    AuditDocsID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContractNumber NVARCHAR(20) NOT NULL,
    DocumentNumber NVARCHAR(20) NOT NULL,
    EventType NVARCHAR(50) NOT NULL,
    EventDate DATETIME NULL,
    EventUserName NVARCHAR(100) NOT NULL,
    EventWinUserName NVARCHAR(100) NOT NULL,
    EventSource NVARCHAR(100) NOT NULL,
    Result NVARCHAR(255) NOT NULL,
    Error NVARCHAR(MAX) NULL
)
GO

CREATE TABLE PCSDBA.STA_AUDIT_TRAIL (
    AuditTrailID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContractNumber NVARCHAR(20) NOT NULL,
    EventType NVARCHAR(50) NOT NULL,
    EventDate DATETIME NULL,
    EventUserName NVARCHAR(100) NOT NULL,
    EventWinUserName NVARCHAR(100) NOT NULL,
    EventSource NVARCHAR(100) NOT NULL,
    OldValue NVARCHAR(MAX) NOT NULL,
    NewValue NVARCHAR(MAX) NOT NULL
)
GO

CREATE TABLE dbo.Audit_ObjectUse (
    ObjectType NVARCHAR(100) NOT NULL,
    ObjectName NVARCHAR(200) NOT NULL,
    ObjectUser NVARCHAR(100) NOT NULL,
    Usage BIGINT NOT NULL,
    LastUpdated DATETIME NOT NULL,
    PRIMARY KEY (ObjectType, ObjectName, ObjectUser)
)
GO

CREATE TABLE PCSDBA.STA_BANKS (
    BankID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Company NVARCHAR(10) NOT NULL,
    Nominal NVARCHAR(20) NULL,
    Account NVARCHAR(20) NULL,
    BankName NVARCHAR(100) NOT NULL,
    Address1 NVARCHAR(100) NOT NULL,
    Address2 NVARCHAR(100) NULL,
    Address3 NVARCHAR(100) NULL,
    County NVARCHAR(50) NULL,
    PostTown NVARCHAR(50) NULL,
    Postcode NVARCHAR(20) NULL,
    Country NVARCHAR(50) NULL,
    CurrencyCode NVARCHAR(10) NULL,
    SortCode NVARCHAR(20) NOT NULL,
    AccountName NVARCHAR(100) NOT NULL,
    AccountNo NVARCHAR(50) NOT NULL,
    BIC NVARCHAR(20) NULL,
    IBAN NVARCHAR(50) NULL,
    Balance FLOAT NULL,
    LastSheet INT NULL,
    InputAllowed NVARCHAR(1) NULL
)
GO

CREATE TABLE PCSDBA.STA_BRANDS (
    BrandID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Brand NVARCHAR(100) NOT NULL,
    CompanyID INT NOT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_COLDSTORECHARGES (
    ColdStoreChargeID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContractNumber NVARCHAR(20) NOT NULL,
    InvoiceNumber NVARCHAR(20) NOT NULL,
    ChargeDate DATETIME NULL,
    ChargeValue FLOAT NULL
)
GO

-- BankCollection is bit: the class reads it into a Byte and the surcharge code compares it with True.
CREATE TABLE PCSDBA.STA_COMPANIES (
    CompanyID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyType INT NULL,
    CompanyName NVARCHAR(100) NOT NULL,
    Address NVARCHAR(255) NULL,
    City NVARCHAR(50) NULL,
    Region NVARCHAR(50) NULL,
    PostCode NVARCHAR(20) NULL,
    Country INT NULL,
    Port INT NULL,
    Phone NVARCHAR(30) NULL,
    Fax NVARCHAR(30) NULL,
    Email NVARCHAR(100) NULL,
    CreditInsuranceLimit FLOAT NULL,
    Currency NVARCHAR(10) NULL,
    PercentOfSalesInvoice FLOAT NULL,
    CompanyStatus INT NULL,
    VATnumber NVARCHAR(30) NULL,
    AgentID INT NULL,
    BulkLC FLOAT NULL,
    Commission FLOAT NULL,
    CostsNotes NVARCHAR(MAX) NULL,
    Inits NVARCHAR(10) NULL,
    BankCollection BIT NOT NULL,
    CompanyNotes NVARCHAR(MAX) NULL,
    Active TINYINT NOT NULL,
    FDARegNo NVARCHAR(30) NULL,
    ParentCompanyID INT NULL,
    InsuranceNotes NVARCHAR(MAX) NULL,
    AlwaysCreditInsure TINYINT NOT NULL,
    BankID INT NULL,
    PrintSupplierName NVARCHAR(1) NULL,
    PrintShippingMarks NVARCHAR(1) NULL,
    LanguageCode NVARCHAR(10) NULL,
    CreditInsuranceCurrency NVARCHAR(10) NULL,
    COMPANY NVARCHAR(20) NULL,
    LEDGER NVARCHAR(20) NULL,
    ACCOUNT NVARCHAR(20) NULL
)
GO

CREATE TABLE PCSDBA.STA_COMPANYTYPES (
    CompanyTypeID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyType NVARCHAR(50) NOT NULL,
    LEDGER NVARCHAR(20) NULL,
    KEYNAME NVARCHAR(50) NULL,
    KEYVALUE NVARCHAR(50) NULL,
    Active BIT NULL
)
GO

CREATE TABLE PCSDBA.STA_CONDITIONS (
    ConditionID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Condition NVARCHAR(255) NOT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_CONTACTS (
    ContactID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Salutation NVARCHAR(20) NOT NULL DEFAULT '',
    Forename NVARCHAR(50) NOT NULL DEFAULT '',
    Surname NVARCHAR(50) NOT NULL DEFAULT '',
    Phone NVARCHAR(30) NOT NULL DEFAULT '',
    Notes NVARCHAR(MAX) NOT NULL DEFAULT '',
    CompanyID INT NULL
)
GO

CREATE TABLE PCSDBA.STA_CONTAINERS (
    ContainerID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContainerNumber NVARCHAR(30) NOT NULL,
    ContractNumber NVARCHAR(20) NOT NULL,
    BOL NVARCHAR(50) NULL,
    VesselNames NVARCHAR(255) NULL,
    ETD DATETIME NULL,
    FinalETA DATETIME NULL,
    DocsIN DATETIME NULL,
    DocsOUT DATETIME NULL,
    ShippingLine INT NULL,
    DocsTo NVARCHAR(100) NULL,
    ColdStore INT NULL,
    Delivered DATETIME NULL,
    FinalInvoice DATETIME NULL,
    Special TINYINT NOT NULL,
    ArriveColdStore DATETIME NULL,
    Size NVARCHAR(20) NULL,
    InvoiceNumber NVARCHAR(20) NULL,
    ShippingID INT NULL,
    ColdStoreRef NVARCHAR(50) NULL,
    InsCertNo NVARCHAR(50) NULL,
    InsCertCurr NVARCHAR(10) NULL,
    InsValue FLOAT NULL,
    CertDate DATETIME NULL,
    Notes NVARCHAR(MAX) NULL
)
GO

-- The IDs are the ones clsGlobals names (NI 0, NU 1, NC 2, FP 10, CL 11, ZZ 12); the "*" filter of
-- the contract lists takes ContractStatusID <= 4.
CREATE TABLE PCSDBA.STA_CONTRACTSTATUSES (
    ContractStatusID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContractStatusCode NVARCHAR(10) NOT NULL,
    ContractStatus NVARCHAR(50) NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_CONTRACT_HEADERS (
    ContractNumber NVARCHAR(20) NOT NULL PRIMARY KEY,
    ContractDate DATETIME NULL,
    Containers INT NULL,
    SupplierID INT NULL,
    CustomerID INT NULL,
    ProfitCurrency NVARCHAR(10) NULL,
    Alert INT NULL,
    DateQualifier NVARCHAR(20) NULL,
    ShipmentDate DATETIME NULL,
    ShipmentText NVARCHAR(255) NULL,
    Origin INT NULL,
    Destination INT NULL,
    Via INT NULL,
    ShippingComplete TINYINT NOT NULL,
    ClaimsComplete TINYINT NOT NULL,
    Progress NVARCHAR(10) NULL,
    Creator NVARCHAR(50) NULL,
    Closed DATETIME NULL,
    WasCancelled TINYINT NOT NULL,
    Notes NVARCHAR(MAX) NULL,
    ETD DATETIME NULL,
    ETA DATETIME NULL,
    AdminNotes NVARCHAR(MAX) NULL,
    TraderNotes NVARCHAR(MAX) NULL,
    EstimateNotes NVARCHAR(MAX) NULL,
    DocumentNo INT NULL,
    DPsQtySales INT NULL,
    DPsPriceSales INT NULL,
    DPsQtyPurch INT NULL,
    DPsPricePurch INT NULL,
    SalesSector NVARCHAR(20) NULL,
    CashContract INT NOT NULL,
    Viewed INT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_CONTRACT_ITEMS (
    ContractItemID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContractNumber NVARCHAR(20) NOT NULL,
    ProductID INT NULL,
    PackingID INT NULL,
    PackingAdditional NVARCHAR(255) NULL,
    F1 FLOAT NULL,
    F2 FLOAT NULL,
    PackedWeight INT NULL,
    ProductAdditional NVARCHAR(255) NULL,
    AsPercent TINYINT NOT NULL,
    About NVARCHAR(50) NULL,
    Total FLOAT NULL,
    ItemQty INT NULL,
    PurchasePriceBase NVARCHAR(20) NULL,
    PurchasePricePer INT NULL,
    SalePriceBase NVARCHAR(20) NULL,
    SalePricePer INT NULL,
    BrandID INT NULL
)
GO

CREATE TABLE PCSDBA.STA_COUNTRIES (
    CountryID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CountryName NVARCHAR(100) NOT NULL,
    Currency NVARCHAR(10) NULL,
    LC FLOAT NOT NULL,
    Duty FLOAT NOT NULL,
    Commission FLOAT NOT NULL,
    CreditInsurance FLOAT NOT NULL,
    Active TINYINT NOT NULL,
    ACCOUNT NVARCHAR(20) NULL
)
GO

CREATE TABLE PCSDBA.STA_CURRENCYDETAIL (
    CurrencyDetailID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContractNumber NVARCHAR(20) NOT NULL,
    Currency NVARCHAR(10) NULL,
    ExchangeRate FLOAT NULL,
    MaturityDate DATETIME NULL,
    DealNumber NVARCHAR(50) NULL,
    AmountBooked FLOAT NULL,
    Comments NVARCHAR(MAX) NULL,
    Closed TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_INTERESTRATEHISTORY (
    ChangeID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DateOfChange DATETIME NOT NULL,
    Currency NVARCHAR(10) NOT NULL,
    NewRate FLOAT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_INVOICES (
    InvoiceID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    InvoiceNumber NVARCHAR(20) NOT NULL,
    ContractNumber NVARCHAR(20) NOT NULL,
    ContainerNumber NVARCHAR(30) NOT NULL,
    ContainerID INT NULL,
    Origin NVARCHAR(50) NULL,
    Destination NVARCHAR(50) NULL,
    VesselName NVARCHAR(100) NULL,
    PaymentID INT NULL,
    DateSupplierPaid DATETIME NULL,
    AmountSupplierPaid FLOAT NULL,
    ValAsPercentOfSale FLOAT NULL,
    ValAdditionalCharges FLOAT NULL,
    TxtAdditionalCharges NVARCHAR(255) NULL,
    LastChangeOfStatus DATETIME NULL,
    DatePaid DATETIME NULL,
    TotalItems INT NULL,
    Notes NVARCHAR(MAX) NULL,
    SumOfReceivedContents FLOAT NULL,
    SalePer NVARCHAR(20) NULL,
    Packer NVARCHAR(100) NULL,
    AdjComments NVARCHAR(MAX) NULL,
    FDARegNo NVARCHAR(30) NULL,
    BasedOnInvoice NVARCHAR(20) NULL,
    ManuallyRaised TINYINT NOT NULL,
    CreditControlNotes NVARCHAR(MAX) NULL,
    EstimateApplied TINYINT NOT NULL,
    BankID INT NULL,
    AllocationNo INT NULL,
    AllocationDate DATETIME NULL
)
GO

CREATE TABLE PCSDBA.STA_INVOICE_PROFIT_DATA (
    ContractNumber NVARCHAR(20) NOT NULL,
    InvoiceNumber NVARCHAR(20) NOT NULL,
    InvoiceValueGoods FLOAT NOT NULL,
    InvoiceValueTotal FLOAT NOT NULL,
    ExchangeRate FLOAT NOT NULL,
    SupplierPaidValue FLOAT NOT NULL,
    InAspic TINYINT NOT NULL,
    Notes NVARCHAR(MAX) NULL,
    SupplierPaidDate DATETIME NULL,
    PaymentDue DATETIME NULL,
    PaymentMade DATETIME NULL,
    SupplierCurrency NVARCHAR(10) NULL,
    CustomerCreditTotal FLOAT NOT NULL,
    SupplierDebitTotal FLOAT NOT NULL,
    EstimateApplied TINYINT NOT NULL,
    ProfitCurrency NVARCHAR(10) NULL,
    PRIMARY KEY (ContractNumber, InvoiceNumber)
)
GO

CREATE TABLE PCSDBA.STA_PACKINGS (
    PackingID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PackingCode NVARCHAR(20) NOT NULL,
    Packing NVARCHAR(100) NOT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_PAYMENTS (
    PaymentID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContractNumber NVARCHAR(20) NOT NULL,
    InvoiceNumber NVARCHAR(20) NULL,
    CompanyID INT NULL,
    Currency NVARCHAR(10) NOT NULL,
    PaymentValue FLOAT NOT NULL,
    PaymentType NVARCHAR(20) NOT NULL,
    PaymentDate DATETIME NOT NULL,
    EntryDate DATETIME NOT NULL,
    CreditControlNotes NVARCHAR(MAX) NULL,
    AllocationNo INT NULL,
    AllocationDate DATETIME NULL
)
GO

CREATE TABLE PCSDBA.STA_PAYMENTTERMS (
    PaymentTermID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PaymentTermCode NVARCHAR(20) NOT NULL,
    PaymentTerm NVARCHAR(100) NOT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_PAYMENT_ADJUSTMENTS (
    AdjustmentID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContractNumber NVARCHAR(20) NOT NULL,
    InvoiceNumber NVARCHAR(20) NULL,
    CompanyID INT NULL,
    Currency NVARCHAR(10) NOT NULL,
    AdjustmentType NVARCHAR(10) NOT NULL,
    AdjustmentNo NVARCHAR(20) NOT NULL,
    AdjustmentValue FLOAT NOT NULL,
    AdjustmentDate DATETIME NOT NULL,
    EntryDate DATETIME NOT NULL,
    AdjustmentNotes NVARCHAR(MAX) NOT NULL,
    AllocationNo INT NULL,
    AllocationDate DATETIME NULL
)
GO

CREATE TABLE PCSDBA.STA_PORTS (
    PortID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Port NVARCHAR(100) NOT NULL,
    CountryID INT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_PRODUCTS (
    ProductID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProductCode NVARCHAR(100) NOT NULL,
    ProductName NVARCHAR(255) NOT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_PROD_COMMODITY (
    Code NVARCHAR(20) NOT NULL PRIMARY KEY,
    Description NVARCHAR(100) NOT NULL,
    Active TINYINT NOT NULL,
    LEDGER NVARCHAR(20) NULL,
    ACCOUNT NVARCHAR(20) NULL
)
GO

CREATE TABLE PCSDBA.STA_PROD_TYPE_SPECIE (
    Code NVARCHAR(20) NOT NULL PRIMARY KEY,
    Description NVARCHAR(100) NOT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_PROD_DESCRIPTION_1 (
    Code NVARCHAR(20) NOT NULL PRIMARY KEY,
    Description NVARCHAR(100) NOT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_PROD_DESCRIPTION_2 (
    Code NVARCHAR(20) NOT NULL PRIMARY KEY,
    Description NVARCHAR(100) NOT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_PROD_DESCRIPTION_3 (
    Code NVARCHAR(20) NOT NULL PRIMARY KEY,
    Description NVARCHAR(100) NOT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_SHIPPINGTERMS (
    ShippingTermID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ShippingTermCode NVARCHAR(10) NOT NULL,
    ShippingTerm NVARCHAR(100) NOT NULL,
    NamedPlace NVARCHAR(100) NULL,
    StandardCode TINYINT NOT NULL,
    Active TINYINT NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_STOCK_BALANCE (
    COMPANY NVARCHAR(10) NOT NULL,
    CONTRACT_NO NVARCHAR(20) NOT NULL,
    ITEM_ID NVARCHAR(50) NOT NULL,
    ITEM_COUNT NVARCHAR(100) NOT NULL,
    STOCK_LOCATION NVARCHAR(30) NOT NULL,
    QUANTITY FLOAT NOT NULL,
    PRIMARY KEY (COMPANY, CONTRACT_NO, ITEM_ID, ITEM_COUNT, STOCK_LOCATION)
)
GO

CREATE TABLE PCSDBA.STA_STOCK_TRANSACTIONS (
    ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    COMPANY NVARCHAR(10) NOT NULL,
    CONTRACT_NO NVARCHAR(20) NOT NULL,
    DOCUMENT_NO NVARCHAR(20) NOT NULL,
    DOCUMENT_TYPE NVARCHAR(10) NOT NULL,
    ITEM_ID NVARCHAR(50) NOT NULL,
    ITEM_COUNT NVARCHAR(100) NOT NULL,
    SEQUENCE_NO INT NOT NULL,
    STOCK_LOCATION NVARCHAR(30) NOT NULL,
    QUANTITY FLOAT NOT NULL,
    PRICE FLOAT NULL,
    BATCH_NO NVARCHAR(50) NULL,
    WAREHOUSE_REFERENCE NVARCHAR(50) NULL,
    TRANSACTION_DATE DATETIME NOT NULL,
    TRANSACTION_TYPE NVARCHAR(10) NOT NULL,
    YEARCODE NVARCHAR(10) NOT NULL,
    PERIOD NVARCHAR(10) NOT NULL,
    REVERSE_TRANSACTION NVARCHAR(1) NOT NULL,
    COLDSTORE_TRANSACTION NVARCHAR(1) NOT NULL
)
GO

CREATE TABLE PCSDBA.STA_SURCHARGES_ACTUAL (
    ContractNumber NVARCHAR(20) NOT NULL,
    InvoiceNumber NVARCHAR(20) NOT NULL,
    SURCHARGE_CODE NVARCHAR(10) NOT NULL,
    ACTUAL_VALUE FLOAT NOT NULL,
    SURCHARGE_LOCKED BIT NOT NULL,
    PRIMARY KEY (ContractNumber, InvoiceNumber, SURCHARGE_CODE)
)
GO

CREATE TABLE PCSDBA.STA_SURCHARGES_CONTRACT (
    ContractNumber NVARCHAR(20) NOT NULL,
    SURCHARGE_CODE NVARCHAR(10) NOT NULL,
    SURCHARGE_PERCENTAGE FLOAT NULL,
    SURCHARGE_VALUE FLOAT NULL,
    PRIMARY KEY (ContractNumber, SURCHARGE_CODE)
)
GO

CREATE TABLE PCSDBA.STA_SURCHARGES_DEFAULT (
    SURCHARGE_CODE NVARCHAR(10) NOT NULL PRIMARY KEY,
    DEFAULT_VALUE FLOAT NULL
)
GO

CREATE TABLE PCSDBA.STA_SYSTEM_SETTINGS (
    SettingsID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SYSTEM_TEMPLATES_FOLDER NVARCHAR(255) NOT NULL,
    BANK_CHARGE_IS_PERCENT NVARCHAR(1) NULL,
    POUNDS_PER_KILO FLOAT NULL,
    POUNDS_UOM NVARCHAR(10) NULL,
    UNKNOWN_COLD_STORE_SUBLOC NVARCHAR(30) NULL,
    GOODS_IN_TRANSIT_LOCATION NVARCHAR(30) NULL,
    GOODS_IN_TRANSIT_SUBLOCATION NVARCHAR(30) NULL,
    SHIPPING_ALERT_DAYS INT NOT NULL,
    TERMS_TEXT_SA NVARCHAR(MAX) NOT NULL,
    TERMS_TEXT_PU NVARCHAR(MAX) NOT NULL
)
GO

-- Recomputes the contract's stock balance of every (company, contract, item, count, location) as the
-- sum of the contract's transactions for that key; a key left without transactions has no balance.
-- clsStock runs it after each transaction it saves, and after removing them again on a failure, so it
-- sets totals rather than adding to them. The document arguments are taken but not needed for that.
CREATE PROCEDURE PCSDBA.usp_STA_CalcStockBalance
    @as_contract_no NVARCHAR(50),
    @as_document_no NVARCHAR(50),
    @as_company NVARCHAR(10),
    @as_document_type NVARCHAR(10)
AS
BEGIN
    DELETE FROM PCSDBA.STA_STOCK_BALANCE
    WHERE COMPANY = @as_company
    AND CONTRACT_NO = @as_contract_no

    INSERT INTO PCSDBA.STA_STOCK_BALANCE (COMPANY, CONTRACT_NO, ITEM_ID, ITEM_COUNT, STOCK_LOCATION, QUANTITY)
    SELECT S.COMPANY, S.CONTRACT_NO, S.ITEM_ID, S.ITEM_COUNT, S.STOCK_LOCATION, SUM(S.QUANTITY)
    FROM PCSDBA.STA_STOCK_TRANSACTIONS S
    WHERE S.COMPANY = @as_company
    AND S.CONTRACT_NO = @as_contract_no
    GROUP BY S.COMPANY, S.CONTRACT_NO, S.ITEM_ID, S.ITEM_COUNT, S.STOCK_LOCATION
END
GO

-- The company's address as GetNameAndAddress builds it: Address ("|" marks a line break), City,
-- Region, PostCode and country name, each non-empty part on its own line (CR); NULL for an unknown
-- CompanyID. The CASTs to NVARCHAR mark the + between the parts as text concatenation; the aliases
-- are unusual so that an argument inlined into the subquery keeps referring to the caller's row.
CREATE FUNCTION PCSDBA.ConcatenateAddress(@CompanyID INT) RETURNS NVARCHAR(MAX) AS
BEGIN
    RETURN ((SELECT SUBSTRING(
        CAST(CASE WHEN ISNULL(ADDR_CO.Address, '') = '' THEN '' ELSE CAST(CHAR(13) AS NVARCHAR(1)) + REPLACE(ADDR_CO.Address, '|', CHAR(13)) END AS NVARCHAR(MAX))
        + CAST(CASE WHEN ISNULL(ADDR_CO.City, '') = '' THEN '' ELSE CAST(CHAR(13) AS NVARCHAR(1)) + ADDR_CO.City END AS NVARCHAR(MAX))
        + CAST(CASE WHEN ISNULL(ADDR_CO.Region, '') = '' THEN '' ELSE CAST(CHAR(13) AS NVARCHAR(1)) + ADDR_CO.Region END AS NVARCHAR(MAX))
        + CAST(CASE WHEN ISNULL(ADDR_CO.PostCode, '') = '' THEN '' ELSE CAST(CHAR(13) AS NVARCHAR(1)) + ADDR_CO.PostCode END AS NVARCHAR(MAX))
        + CAST(CASE WHEN ISNULL(ADDR_CT.CountryName, '') = '' THEN '' ELSE CAST(CHAR(13) AS NVARCHAR(1)) + ADDR_CT.CountryName END AS NVARCHAR(MAX)), 2, 4000)
        FROM PCSDBA.STA_COMPANIES ADDR_CO
        LEFT JOIN PCSDBA.STA_COUNTRIES ADDR_CT
        ON ADDR_CT.CountryID = ADDR_CO.Country
        WHERE ADDR_CO.CompanyID = @CompanyID))
END
GO

-- A date as text in the given format; the library uses 'YYYY-MM' (e.g. 2023-03, zero-padded so it
-- sorts as text). NULL for a NULL date or another format.
CREATE FUNCTION PCSDBA.FormatDateAsString(@Date DATETIME, @Format NVARCHAR(20)) RETURNS NVARCHAR(MAX) AS
BEGIN
    RETURN (CASE @Format
        WHEN 'YYYY-MM' THEN CAST(DATEPART(YYYY, @Date) AS NVARCHAR(4)) + '-' + RIGHT('0' + CAST(DATEPART(MM, @Date) AS NVARCHAR(2)), 2)
        END)
END
GO

-- Contract statuses with the IDs clsGlobals names (NI 0, NU 1, NC 2, FP 10, CL 11, ZZ 12).
SET IDENTITY_INSERT PCSDBA.STA_CONTRACTSTATUSES ON
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (0, 'NI', 'Not Issued')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (1, 'NU', 'Number Not Used')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (2, 'NC', 'New Contract')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (3, 'IE', 'Items Entered')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (4, 'AD', 'Awaiting Delivery')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (5, 'SR', 'Shipped')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (6, 'AV', 'Awaiting Invoice Values')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (7, 'IV', 'Invoiced')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (8, 'DI', 'Disputed')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (9, 'DO', 'Dormant')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (10, 'FP', 'Fully Paid')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (11, 'CL', 'Closed')
GO
INSERT INTO PCSDBA.STA_CONTRACTSTATUSES (ContractStatusID, ContractStatusCode, ContractStatus) VALUES (12, 'ZZ', 'Cancelled')
GO
SET IDENTITY_INSERT PCSDBA.STA_CONTRACTSTATUSES OFF
GO

-- The single system settings row (SettingsID 1): pounds per kilo and the pound unit '0004' feed the
-- weight conversions, SHIPPING_ALERT_DAYS the shipping alerts.
INSERT INTO PCSDBA.STA_SYSTEM_SETTINGS (SYSTEM_TEMPLATES_FOLDER, BANK_CHARGE_IS_PERCENT, POUNDS_PER_KILO, POUNDS_UOM,
    UNKNOWN_COLD_STORE_SUBLOC, GOODS_IN_TRANSIT_LOCATION, GOODS_IN_TRANSIT_SUBLOCATION, SHIPPING_ALERT_DAYS,
    TERMS_TEXT_SA, TERMS_TEXT_PU)
VALUES ('Templates', 'N', 2.20462, '0004', NULL, NULL, NULL, 7, 'Sales terms and conditions.', 'Purchase terms and conditions.')
GO
