-- Tables that EDI.aspx reads and writes.
CREATE TABLE IF NOT EXISTS purchasedocument_log (
  id INT AUTO_INCREMENT PRIMARY KEY,
  documentid INT NOT NULL DEFAULT 0,
  shopid INT NOT NULL DEFAULT 0,
  supplier_id INT NOT NULL,
  document_number VARCHAR(50) NOT NULL DEFAULT '',
  file_head VARCHAR(255) NOT NULL DEFAULT '',
  file_details VARCHAR(255) NOT NULL DEFAULT '',
  file_folder VARCHAR(255) NOT NULL DEFAULT '',
  log_date DATE NOT NULL,
  log_updatedate DATETIME NULL,
  log_status INT NOT NULL DEFAULT 0,
  log_error TEXT NULL,
  KEY (log_date, log_status)
);

CREATE TABLE IF NOT EXISTS vendors (
  vendorid INT PRIMARY KEY,
  vendorName VARCHAR(255) NOT NULL
);

CREATE TABLE IF NOT EXISTS ProgramPropertyValue (
  ProgramTypeID INT NOT NULL,
  PropertyID INT NOT NULL,
  KeyID INT NOT NULL,
  PropertyTextValue VARCHAR(1000) NULL,
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
);

CREATE TABLE IF NOT EXISTS document (
  documentid INT NOT NULL,
  shopid INT NOT NULL,
  documentidref INT NOT NULL,
  docidrefshopid INT NOT NULL,
  PRIMARY KEY (documentid, shopid)
);

CREATE TABLE IF NOT EXISTS documenttemplate (
  templateid INT NOT NULL,
  templateshopid INT NOT NULL,
  Templatecode VARCHAR(100) NOT NULL,
  PRIMARY KEY (templateid, templateshopid)
);
