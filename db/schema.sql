-- The database of the license calculation, made anew.
DROP DATABASE IF EXISTS licensing;
CREATE DATABASE licensing;
CREATE USER IF NOT EXISTS 'licensing'@'localhost' IDENTIFIED BY 'licensing';
CREATE USER IF NOT EXISTS 'licensing'@'127.0.0.1' IDENTIFIED BY 'licensing';
GRANT ALL ON licensing.* TO 'licensing'@'localhost', 'licensing'@'127.0.0.1';
USE licensing;

CREATE TABLE customers (
  GUID CHAR(32) PRIMARY KEY,
  Company VARCHAR(200) NOT NULL
);

CREATE TABLE ninja_keys_request_license_history (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  CustomerGUID CHAR(32) NOT NULL,
  SchemeGUID CHAR(32) NOT NULL,
  RequestType INT NOT NULL,
  InvoiceNumber VARCHAR(50),
  CustomerNumber VARCHAR(50),
  Quantity INT NOT NULL,
  LicenseKey VARCHAR(100),
  CreatedDate DATETIME NOT NULL
);

CREATE TABLE ninja_keys_license_hard_copies (
  GUID CHAR(32) PRIMARY KEY,
  CustomerGUID CHAR(32) NOT NULL,
  SchemeGUID CHAR(32) NOT NULL,
  Year INT NOT NULL,
  Month INT NOT NULL,
  PDF LONGBLOB NOT NULL
);
