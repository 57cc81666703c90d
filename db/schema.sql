-- The inventory database: the tables that the service and ImportDocument read and write.
-- purchasedocument_log, log_receivedocument and the import's own table are created by the code.

CREATE TABLE staffs (
  StaffID INT NOT NULL PRIMARY KEY,
  StaffCode VARCHAR(50) NOT NULL,
  StaffPassword VARCHAR(64) NOT NULL,
  StaffRoleID INT NOT NULL,
  StaffFirstName VARCHAR(100),
  StaffLastName VARCHAR(100)
);

CREATE TABLE staffpermission (
  StaffRoleID INT NOT NULL,
  PermissionItemID INT NOT NULL,
  PRIMARY KEY (StaffRoleID, PermissionItemID)
);

CREATE TABLE vendors (
  VendorID INT NOT NULL PRIMARY KEY,
  VendorGroupID INT NOT NULL DEFAULT 0,
  ShopID INT NOT NULL DEFAULT 0,
  VendorCode VARCHAR(50),
  VendorName VARCHAR(200),
  VendorAddress1 VARCHAR(200),
  VendorAddress2 VARCHAR(200)
);

CREATE TABLE productlevel (
  ProductLevelID INT NOT NULL PRIMARY KEY,
  ProductLevelCode VARCHAR(50),
  ProductLevelName VARCHAR(200),
  StockInventoryCode VARCHAR(50)
);

CREATE TABLE shopextdata (
  ShopID INT NOT NULL PRIMARY KEY,
  CompanyCode VARCHAR(50)
);

CREATE TABLE companyinfo (
  ShopID INT NOT NULL PRIMARY KEY,
  CompanyName VARCHAR(200),
  CompanyAddress1 VARCHAR(200),
  CompanyAddress2 VARCHAR(200),
  CompanyCity VARCHAR(100),
  CompanyProvinceName VARCHAR(100),
  CompanyZipCode VARCHAR(20),
  DeliveryName VARCHAR(200),
  DeliveryAddress1 VARCHAR(200),
  DeliveryAddress2 VARCHAR(200),
  DeliveryCity VARCHAR(100),
  DeliveryProvince VARCHAR(100),
  DeliveryZipCode VARCHAR(20),
  DeliveryTelephone VARCHAR(50),
  DeliveryFax VARCHAR(50)
);

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID INT NOT NULL,
  PropertyID INT NOT NULL,
  KeyID INT NOT NULL,
  PropertyTextValue TEXT,
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
);

CREATE TABLE property (
  AllowTranferWhenNoMaterialInStock INT NOT NULL DEFAULT 2
);

CREATE TABLE Document (
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentStatus INT NOT NULL DEFAULT 1,
  DocumentYear INT,
  DocumentMonth INT,
  DocumentNumber INT,
  DocumentDate DATE,
  DueDate DATETIME,
  ProductLevelID INT NOT NULL DEFAULT 0,
  ToInvID INT NOT NULL DEFAULT 0,
  FromInvID INT NOT NULL DEFAULT 0,
  DocumentIDRef INT NOT NULL DEFAULT 0,
  DocIDRefShopID INT NOT NULL DEFAULT 0,
  DocumentBatchID INT NOT NULL DEFAULT 0,
  DocumentBatchShopID INT NOT NULL DEFAULT 0,
  TermOfPayment INT NOT NULL DEFAULT 0,
  CreditDay INT NOT NULL DEFAULT 0,
  VendorID INT NOT NULL DEFAULT 0,
  VendorGroupID INT NOT NULL DEFAULT 0,
  VendorShopID INT NOT NULL DEFAULT 0,
  Remark TEXT,
  InvoiceRef VARCHAR(100),
  InvoiceDate DATE,
  InvoiceAmountBeforeVAT DECIMAL(18,6),
  InvoiceVAT DECIMAL(18,6),
  InputBy INT NOT NULL DEFAULT 0,
  InsertDate DATETIME,
  ApproveBy INT NOT NULL DEFAULT 0,
  ApproveDate DATETIME,
  CancelBy INT NOT NULL DEFAULT 0,
  CancelDate DATETIME,
  UpdateDate DATETIME,
  NewSend TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (DocumentID, ShopID)
);

CREATE TABLE DocDetail (
  DocDetailID INT NOT NULL,
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  ProductID INT NOT NULL,
  ProductUnit INT NOT NULL DEFAULT 0,
  ProductAmount DECIMAL(18,6) NOT NULL DEFAULT 0,
  ProductDiscount DECIMAL(18,6) NOT NULL DEFAULT 0,
  ProductDiscountAmount DECIMAL(18,6) NOT NULL DEFAULT 0,
  ProductPricePerUnit DECIMAL(18,6) NOT NULL DEFAULT 0,
  MarkUp DECIMAL(18,6) NOT NULL DEFAULT 0,
  PricePerUnitBeforeMark DECIMAL(18,6) NOT NULL DEFAULT 0,
  ProductTax DECIMAL(18,6) NOT NULL DEFAULT 0,
  ProductTaxType INT NOT NULL DEFAULT 0,
  UnitID INT NOT NULL DEFAULT 0,
  UnitName VARCHAR(100),
  UnitSmallAmount DECIMAL(18,6) NOT NULL DEFAULT 1,
  ProductNetPrice DECIMAL(18,6) NOT NULL DEFAULT 0,
  RequestSmallAmount DECIMAL(18,6) NOT NULL DEFAULT 0,
  PrepareSmallAmount DECIMAL(18,6) NOT NULL DEFAULT 0,
  TransferSmallAmount DECIMAL(18,6) NOT NULL DEFAULT 0,
  ROSmallAmount DECIMAL(18,6) NOT NULL DEFAULT 0,
  DefaultInCompare INT NOT NULL DEFAULT 0,
  PRIMARY KEY (DocDetailID, DocumentID, ShopID)
);

CREATE TABLE DocDetailTemp LIKE DocDetail;

CREATE TABLE DocumentBatch (
  DocumentBatchID INT NOT NULL,
  ShopID INT NOT NULL,
  BatchTypeID INT NOT NULL,
  BatchYear INT,
  BatchMonth INT,
  BatchNumber INT,
  PRIMARY KEY (DocumentBatchID, ShopID)
);

CREATE TABLE MaxDocumentID (
  ShopID INT NOT NULL,
  IsDocumentOrBatch INT NOT NULL,
  MaxDocumentID INT NOT NULL,
  PRIMARY KEY (ShopID, IsDocumentOrBatch)
);

CREATE TABLE MaxDocumentNumber (
  ShopID INT NOT NULL,
  DocType INT NOT NULL,
  IsDocumentOrBatch INT NOT NULL,
  DocumentYear INT NOT NULL,
  DocumentMonth INT NOT NULL,
  MaxDocumentNumber INT NOT NULL,
  PRIMARY KEY (ShopID, DocType, IsDocumentOrBatch, DocumentYear, DocumentMonth)
);

CREATE TABLE unitsmall (
  UnitSmallID INT NOT NULL PRIMARY KEY,
  UnitSmallName VARCHAR(100)
);

CREATE TABLE unitlarge (
  UnitLargeID INT NOT NULL PRIMARY KEY,
  UnitLargeName VARCHAR(100)
);

CREATE TABLE unitratio (
  UnitLargeID INT NOT NULL,
  UnitSmallID INT NOT NULL,
  UnitLargeRatio DECIMAL(18,6) NOT NULL DEFAULT 1,
  UnitSmallRatio DECIMAL(18,6) NOT NULL DEFAULT 1,
  PRIMARY KEY (UnitLargeID, UnitSmallID)
);

CREATE TABLE materials (
  MaterialID INT NOT NULL PRIMARY KEY,
  MaterialCode VARCHAR(50) NOT NULL,
  MaterialName VARCHAR(200),
  SupplierMaterialCode VARCHAR(50),
  UnitSmallID INT NOT NULL
);

CREATE TABLE materialdocumenttypeunitsetting (
  MaterialID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  SelectUnitLargeID INT NOT NULL,
  UnitSmallID INT NOT NULL,
  IsDefault TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID, DocumentTypeID, SelectUnitLargeID)
);
