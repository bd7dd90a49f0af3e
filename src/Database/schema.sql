-- The tables that the prefinish document page reads and writes.

CREATE TABLE property (
  MaterialQtyFormat VARCHAR(20) NOT NULL,
  AllowTranferWhenNoMaterialInStock INT NOT NULL
);

CREATE TABLE inventory (
  InventoryID INT NOT NULL PRIMARY KEY,
  InventoryName VARCHAR(100) NOT NULL
);

CREATE TABLE staffrole (
  StaffRoleID INT NOT NULL PRIMARY KEY,
  StaffRoleName VARCHAR(50) NOT NULL,
  CanCreateDocument TINYINT NOT NULL,
  CanApproveDocument TINYINT NOT NULL,
  CanCancelDocument TINYINT NOT NULL
);

CREATE TABLE staffroleinventory (
  StaffRoleID INT NOT NULL,
  InventoryID INT NOT NULL,
  PRIMARY KEY (StaffRoleID, InventoryID)
);

CREATE TABLE staff (
  StaffID INT NOT NULL PRIMARY KEY,
  StaffRoleID INT NOT NULL,
  StaffFirstName VARCHAR(50) NOT NULL,
  StaffLastName VARCHAR(50) NOT NULL
);

CREATE TABLE documenttype (
  DocumentTypeID INT NOT NULL PRIMARY KEY,
  DocumentTypeHeader VARCHAR(10) NOT NULL
);

CREATE TABLE documenttypename (
  DocumentTypeID INT NOT NULL,
  LangID INT NOT NULL,
  DocumentTypeName VARCHAR(100) NOT NULL,
  PRIMARY KEY (DocumentTypeID, LangID)
);

-- ShopID is the inventory where the document was made; DocumentNumber runs per type and ShopID.
CREATE TABLE document (
  DocumentID INT NOT NULL AUTO_INCREMENT,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentNumber INT NOT NULL,
  DocumentStatus INT NOT NULL,
  InventoryID INT NOT NULL,
  DocumentDate DATE NOT NULL,
  DueDate DATE NULL,
  DocumentRefNumber VARCHAR(50) NOT NULL DEFAULT '',
  DocumentNote VARCHAR(255) NOT NULL DEFAULT '',
  InsertStaffID INT NOT NULL,
  InsertDate DATETIME NOT NULL,
  UpdateStaffID INT NOT NULL DEFAULT 0,
  UpdateDate DATETIME NULL,
  ApproveStaffID INT NOT NULL DEFAULT 0,
  ApproveDate DATETIME NULL,
  CancelStaffID INT NOT NULL DEFAULT 0,
  CancelDate DATETIME NULL,
  PRIMARY KEY (DocumentID, ShopID)
);

-- The documents that a staff holds open.
CREATE TABLE staffaccessdocument (
  StaffID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  PRIMARY KEY (StaffID, DocumentTypeID, DocumentID, ShopID)
);

CREATE TABLE unit (
  UnitID INT NOT NULL PRIMARY KEY,
  UnitName VARCHAR(50) NOT NULL
);

CREATE TABLE material (
  MaterialID INT NOT NULL PRIMARY KEY,
  MaterialCode VARCHAR(20) NOT NULL UNIQUE,
  MaterialName VARCHAR(100) NOT NULL
);

-- UnitRatio: how many of the material's base unit one of this unit holds.
CREATE TABLE materialunit (
  MaterialID INT NOT NULL,
  UnitID INT NOT NULL,
  UnitRatio DECIMAL(18,4) NOT NULL,
  IsDefault TINYINT NOT NULL,
  DefaultPrice DECIMAL(18,4) NOT NULL,
  PRIMARY KEY (MaterialID, UnitID)
);

-- Stock in the material's base unit.
CREATE TABLE stock (
  InventoryID INT NOT NULL,
  MaterialID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL,
  PRIMARY KEY (InventoryID, MaterialID)
);

CREATE TABLE docdetail (
  DocDetailID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  MaterialID INT NOT NULL,
  UnitID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL,
  KEY (DocumentID, ShopID)
);
