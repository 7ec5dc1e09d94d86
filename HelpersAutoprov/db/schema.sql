-- The database of the licensing server (MariaDB / MySQL).

CREATE TABLE schemes (
  GUID VARCHAR(50) NOT NULL PRIMARY KEY,
  Description VARCHAR(255) NOT NULL DEFAULT '',
  active INT NOT NULL DEFAULT 1,
  validUntil DATETIME NULL
);

-- ParamsType: 1 Apr ("name=value" a line), 2 TaskConfig.
CREATE TABLE scheme_params (
  GUID VARCHAR(50) NOT NULL PRIMARY KEY,
  SchemeGUID VARCHAR(50) NOT NULL,
  ParamsType INT NOT NULL,
  Params TEXT NOT NULL,
  Active INT NOT NULL DEFAULT 1
);

CREATE TABLE license_codes (
  GUID VARCHAR(50) NOT NULL PRIMARY KEY,
  SchemeGUID VARCHAR(50) NOT NULL,
  BrandID INT NOT NULL DEFAULT 0,
  CustomerNumber VARCHAR(50) NOT NULL DEFAULT '',
  LicenseKey VARCHAR(64) NOT NULL UNIQUE,
  InvoiceNumber VARCHAR(50) NOT NULL DEFAULT '',
  IsTestKey TINYINT(1) NOT NULL DEFAULT 0,
  IsActive TINYINT(1) NOT NULL DEFAULT 1,
  LicenseDate DATETIME NULL,
  ValidUntil DATETIME NULL,
  LicenseCounter INT NOT NULL DEFAULT 1,
  RequestedOn DATETIME NULL,
  ChangedDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE license_codes_params (
  GUID VARCHAR(50) NOT NULL PRIMARY KEY,
  LicenseKey VARCHAR(64) NOT NULL,
  Name VARCHAR(255) NOT NULL,
  Value TEXT NOT NULL,
  ChangedDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- PhoneStatus: 0 registered, 1 unregistered.
CREATE TABLE license_codes_phone_ids (
  GUID VARCHAR(50) NOT NULL PRIMARY KEY,
  LicenseKey VARCHAR(64) NOT NULL,
  PhoneId VARCHAR(255) NOT NULL,
  PhoneStatus INT NOT NULL DEFAULT 0,
  CreatedDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ChangedDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- Which phone ids were deleted and when, for the licence sync.
CREATE TABLE license_codes_phone_ids_deleted (
  GUID VARCHAR(50) NOT NULL,
  DeletedDate DATETIME NOT NULL
);

CREATE TRIGGER license_codes_phone_ids_after_delete AFTER DELETE ON license_codes_phone_ids
  FOR EACH ROW INSERT INTO license_codes_phone_ids_deleted (GUID, DeletedDate) VALUES (OLD.GUID, NOW());

CREATE TABLE customers (
  GUID VARCHAR(50) NOT NULL PRIMARY KEY,
  Company VARCHAR(255) NOT NULL
);

-- The licence requests of the customers, which the licence calculation counts.
CREATE TABLE ninja_keys_request_license_history (
  GUID VARCHAR(50) NOT NULL PRIMARY KEY,
  CustomerGUID VARCHAR(50) NOT NULL,
  SchemeGUID VARCHAR(50) NOT NULL,
  RequestType INT NOT NULL,
  InvoiceNumber VARCHAR(50) NOT NULL DEFAULT '',
  CustomerNumber VARCHAR(50) NOT NULL DEFAULT '',
  Quantity INT NOT NULL DEFAULT 0,
  LicenseKey VARCHAR(64) NOT NULL DEFAULT '',
  CreatedDate DATETIME NOT NULL
);

-- One calculated month of a customer and scheme: its requests (XML) and their summed quantity.
CREATE TABLE license_calc_hard_copies (
  GUID VARCHAR(50) NOT NULL PRIMARY KEY,
  CustomerGUID VARCHAR(50) NOT NULL,
  CustomerDescription VARCHAR(255) NOT NULL DEFAULT '',
  SchemeGUID VARCHAR(50) NOT NULL,
  SchemeDescription VARCHAR(255) NOT NULL DEFAULT '',
  Year INT NOT NULL,
  Month INT NOT NULL,
  Quantity INT NOT NULL,
  Requests TEXT NOT NULL,
  CreatedDate DATETIME NOT NULL
);
