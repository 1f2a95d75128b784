-- Mobile Cart database: the tables the program and its libraries read and write.
-- Plain SQL read by SQL Server and by SQLite (the SQL Server stand-in creates a new database from
-- this file). Batches are separated by GO lines; CREATE PROCEDURE batches are run by name.

-- Products: DBManager fills it by position (id, description, tag positions, company prefix,
-- asset type); the main window reads companyprefix, assettype, productid (computed columns).
CREATE TABLE PRODUCT (
    PRODUCT_ID VARCHAR(20) NOT NULL PRIMARY KEY,
    DESCRIPTION VARCHAR(50) NULL,
    TAG_POSITIONS VARCHAR(4) NOT NULL,
    GRAI_96_COMPANY_PREFIX BIGINT NOT NULL,
    GRAI_96_ASSET_TYPE INT NOT NULL,
    productid AS (PRODUCT_ID),
    companyprefix AS (GRAI_96_COMPANY_PREFIX),
    assettype AS (GRAI_96_ASSET_TYPE)
);

-- Last GRAI-96 serial number given out per company prefix and asset type.
CREATE TABLE PRODUCTION_STATUS (
    GRAI_96_COMPANY_PREFIX BIGINT NOT NULL,
    GRAI_96_ASSET_TYPE INT NOT NULL,
    LAST_GRAI_96_SERIAL_NUMBER BIGINT NOT NULL,
    TIMESTAMP DATETIME NOT NULL,
    PRIMARY KEY (GRAI_96_COMPANY_PREFIX, GRAI_96_ASSET_TYPE)
);

-- Tags commissioned on the handheld (written by the handheld sync).
CREATE TABLE TAG_COMMISSION_LOG (
    GRAI96 VARCHAR(28) NOT NULL,
    TAG_QTY INT NOT NULL,
    STATION_ID VARCHAR(20) NOT NULL,
    TIMESTAMP DATETIME NOT NULL
);

-- One row per saved shipment (container record); barcode and enddate hold the start and save times.
CREATE TABLE readergroup (
    date DATETIME NOT NULL,
    containerid VARCHAR(50) NULL,
    upc VARCHAR(50) NULL,
    kanban VARCHAR(50) NULL,
    product VARCHAR(50) NULL,
    company VARCHAR(50) NULL,
    barcode VARCHAR(50) NULL,
    enddate VARCHAR(50) NULL
);

-- One row per tag of a shipment; scandate is the readergroup date it belongs to.
CREATE TABLE tag (
    scandate DATETIME NOT NULL,
    driverid VARCHAR(50) NULL,
    uri VARCHAR(100) NOT NULL
);

-- Tags already assigned to a shipment; they may not be commissioned again.
CREATE TABLE Assignments (
    ShipmentID VARCHAR(50) NULL,
    GRAI96 VARCHAR(50) NOT NULL,
    TimeStamp DATETIME NULL
);

-- Orders, as the order system's view shows them.
CREATE TABLE SL_PROD_VW (
    ord_no CHAR(8) NOT NULL,
    desc_1 VARCHAR(30) NOT NULL,
    desc_2 VARCHAR(30) NOT NULL,
    cus_no VARCHAR(12) NULL,
    bill_to_name VARCHAR(40) NULL,
    bill_to_addr_1 VARCHAR(40) NULL,
    bill_to_addr_2 VARCHAR(40) NULL,
    bill_to_addr_3 VARCHAR(40) NULL,
    bill_to_country VARCHAR(20) NULL,
    ship_to_name VARCHAR(40) NULL,
    ship_to_addr_1 VARCHAR(40) NULL,
    ship_to_addr_2 VARCHAR(40) NULL,
    ship_to_addr_3 VARCHAR(40) NULL,
    ship_to_country VARCHAR(20) NULL
);
GO

-- Products of one company prefix.
CREATE PROCEDURE GetProductsByCompanyPrefix @companyprefix BIGINT AS
SELECT PRODUCT_ID, DESCRIPTION, TAG_POSITIONS, GRAI_96_COMPANY_PREFIX, GRAI_96_ASSET_TYPE
FROM PRODUCT WHERE GRAI_96_COMPANY_PREFIX = @companyprefix ORDER BY PRODUCT_ID
GO

-- One commissioned tag.
CREATE PROCEDURE LogTagCommission @grai96 VARCHAR(28), @tagqty INT, @stationid VARCHAR(20), @timestamp DATETIME AS
INSERT INTO TAG_COMMISSION_LOG VALUES (@grai96, @tagqty, @stationid, @timestamp)
GO
