-- The tables and columns that the page reads and writes.
CREATE DATABASE IF NOT EXISTS pos;
USE pos;

CREATE TABLE IF NOT EXISTS document (
  documentid INT NOT NULL,
  shopid INT NOT NULL,
  documenttypeid INT NOT NULL,
  documentyear INT NOT NULL,
  documentmonth INT NOT NULL,
  documentnumber INT NOT NULL,
  documentdate DATE NOT NULL,
  PRIMARY KEY (documentid, shopid)
);

CREATE TABLE IF NOT EXISTS docdetail (
  documentid INT NOT NULL,
  shopid INT NOT NULL,
  productid INT NOT NULL,
  unitname VARCHAR(50) NOT NULL,
  productamount DECIMAL(18,2) NOT NULL
);

CREATE TABLE IF NOT EXISTS shopextdata (
  shopid INT NOT NULL PRIMARY KEY,
  companycode VARCHAR(50) NOT NULL,
  whshopcode VARCHAR(50) NOT NULL
);

CREATE TABLE IF NOT EXISTS productlevel (
  productlevelid INT NOT NULL PRIMARY KEY,
  productlevelcode VARCHAR(50) NOT NULL,
  productlevelname VARCHAR(200) NOT NULL
);

CREATE TABLE IF NOT EXISTS materials (
  materialid INT NOT NULL PRIMARY KEY,
  materialcode VARCHAR(50) NOT NULL,
  materialname VARCHAR(200) NOT NULL
);

CREATE TABLE IF NOT EXISTS inventoryview (
  viewfromproductlevelid INT NOT NULL,
  inventoryid INT NOT NULL,
  inventoryname VARCHAR(200) NOT NULL,
  PRIMARY KEY (viewfromproductlevelid, inventoryid)
);

CREATE TABLE IF NOT EXISTS documenttype (
  documenttypeid INT NOT NULL,
  shopid INT NOT NULL,
  langid INT NOT NULL,
  documenttypename VARCHAR(100) NOT NULL,
  documenttypeheader VARCHAR(20) NOT NULL,
  PRIMARY KEY (documenttypeid, shopid, langid)
);

CREATE TABLE IF NOT EXISTS mapping_exportrequestdocument (
  documentid INT NOT NULL,
  shopid INT NOT NULL,
  filename VARCHAR(100) NOT NULL,
  insertdate DATETIME NOT NULL,
  PRIMARY KEY (documentid, shopid)
);
