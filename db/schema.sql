-- Every table the program reads or writes, in its plainest form.

CREATE TABLE IF NOT EXISTS ninja_keys_license_codes (
    GUID VARCHAR(32) NOT NULL PRIMARY KEY,
    CustomerGUID VARCHAR(64),
    ShopCustomerGUID VARCHAR(64),
    ShopInvoiceGUID VARCHAR(64),
    ShopArticleGUID VARCHAR(64),
    CustomerNumber VARCHAR(64),
    CustomerNumber2 VARCHAR(64),
    InvoiceNumber VARCHAR(64),
    SchemeGUID VARCHAR(64),
    BrandID INT DEFAULT 0,
    ArticleGUID VARCHAR(64),
    Firstname VARCHAR(255),
    Lastname VARCHAR(255),
    Company VARCHAR(255),
    LicenseKey VARCHAR(64),
    LicenseCounter INT,
    Factor DOUBLE,
    IsActive TINYINT,
    IsTestKey TINYINT,
    LicenseDate DATETIME,
    ValidUntil DATETIME,
    RequestedOn DATETIME,
    CreatedDate DATETIME DEFAULT CURRENT_TIMESTAMP,
    KEY (LicenseKey)
);

CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_phoneids (
    GUID VARCHAR(32) NOT NULL PRIMARY KEY,
    LicenseKey VARCHAR(64),
    PhoneId VARCHAR(255),
    MD5 VARCHAR(32),
    PhoneStatus INT,
    SoftwareVersion VARCHAR(20),
    LocalIP VARCHAR(20),
    WindowsUser VARCHAR(40),
    LastVersionUpdate DATETIME,
    CreatedDate DATETIME DEFAULT CURRENT_TIMESTAMP,
    RoboTimeStamp TIMESTAMP(6) DEFAULT CURRENT_TIMESTAMP(6) ON UPDATE CURRENT_TIMESTAMP(6),
    KEY (LicenseKey)
);

CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_params (
    LicenseCodeGUID VARCHAR(32) NOT NULL PRIMARY KEY,
    Params TEXT
);

CREATE TABLE IF NOT EXISTS ninja_sync_phoneids_deleted (
    GUID VARCHAR(32) NOT NULL PRIMARY KEY,
    LicenseKey VARCHAR(64),
    PhoneIdGUID VARCHAR(32),
    PhoneId VARCHAR(255),
    IsSent TINYINT DEFAULT 0,
    CreatedDate DATETIME DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE IF NOT EXISTS ninja_agents (
    GUID VARCHAR(32) NOT NULL PRIMARY KEY,
    CreatedDate DATETIME DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE IF NOT EXISTS ninja_profiles (
    SchemeGUID VARCHAR(64) NOT NULL PRIMARY KEY,
    Params TEXT
);

CREATE TABLE IF NOT EXISTS ninja_brand_salts (
    SchemeGUID VARCHAR(64) NOT NULL PRIMARY KEY,
    SaltKey VARCHAR(255)
);

CREATE TABLE IF NOT EXISTS xwcg_schemes (
    GUID VARCHAR(64) NOT NULL PRIMARY KEY,
    Description VARCHAR(255),
    ValidUntil DATETIME
);

CREATE TABLE IF NOT EXISTS xwcg_log (
    GUID VARCHAR(32) NOT NULL PRIMARY KEY,
    SchemeGUID VARCHAR(64),
    ParentTagStr VARCHAR(64),
    LICID VARCHAR(255),
    LangCode VARCHAR(10),
    LicenseKey VARCHAR(64),
    VersionID VARCHAR(20),
    WindowsUser VARCHAR(40),
    LocalIP VARCHAR(20),
    ComputerName VARCHAR(255),
    UserName VARCHAR(255),
    Firstname VARCHAR(255),
    Lastname VARCHAR(255),
    Email VARCHAR(255),
    Company VARCHAR(255),
    ErrorType INT,
    AprParams TEXT,
    CreatedDate DATETIME DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE IF NOT EXISTS ninja_license_log (
    GUID VARCHAR(32) NOT NULL PRIMARY KEY,
    LicenseKey VARCHAR(64),
    PhoneId VARCHAR(255),
    VersionID VARCHAR(20),
    PhoneStatus INT,
    Reason INT,
    CreatedDate DATETIME DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE IF NOT EXISTS ninja_auto_backups (
    GUID VARCHAR(32) NOT NULL PRIMARY KEY,
    ServerGUID VARCHAR(64),
    Size INT,
    NewDevices INT,
    UpdatedDevices INT,
    PurgedDevices INT,
    CreatedDate DATETIME DEFAULT CURRENT_TIMESTAMP
);
