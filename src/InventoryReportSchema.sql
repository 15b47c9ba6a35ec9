-- Tables and columns that InventoryReportSQL.vb and the stand-ins in stubs/ read.
CREATE TABLE Document (
    DocumentID int NOT NULL,
    ShopID int NOT NULL,
    DocumentTypeID int NOT NULL,
    DocumentDate date NOT NULL,
    DocumentYear int NOT NULL,
    DocumentMonth tinyint NOT NULL,
    DocumentNumber int NOT NULL,
    DocumentStatus int NOT NULL DEFAULT 1,
    ProductLevelID int NOT NULL DEFAULT 0,
    VendorID int NOT NULL DEFAULT 0,
    ToInvID int NOT NULL DEFAULT 0,
    FromInvID int NOT NULL DEFAULT 0,
    DocumentIDRef int NOT NULL DEFAULT 0,
    DocIDRefShopID int NOT NULL DEFAULT 0,
    FromTemplateID int NOT NULL DEFAULT 0,
    FromTemplateShopID int NOT NULL DEFAULT 0,
    DueDate date NULL,
    InvoiceRef varchar(50) NULL,
    Remark varchar(255) NULL,
    PRIMARY KEY (DocumentID, ShopID)
);

CREATE TABLE DocDetail (
    DocDetailID int NOT NULL,
    DocumentID int NOT NULL,
    ShopID int NOT NULL,
    ProductID int NOT NULL,
    UnitID int NOT NULL DEFAULT 0,
    UnitName varchar(50) NULL,
    ProductAmount decimal(18,4) NOT NULL DEFAULT 0,
    UnitSmallAmount decimal(18,4) NOT NULL DEFAULT 0,
    ProductPricePerUnit decimal(18,4) NOT NULL DEFAULT 0,
    ProductDiscount decimal(18,4) NOT NULL DEFAULT 0,
    ProductDiscountAmount decimal(18,4) NOT NULL DEFAULT 0,
    ProductNetPrice decimal(18,4) NOT NULL DEFAULT 0,
    ProductTax decimal(18,4) NOT NULL DEFAULT 0,
    ProductTaxType int NOT NULL DEFAULT 0,
    PRIMARY KEY (DocDetailID, DocumentID, ShopID)
);

CREATE TABLE DocumentType (
    DocumentTypeID int NOT NULL,
    ShopID int NOT NULL,
    ComputerID int NOT NULL DEFAULT 0,
    LangID int NOT NULL,
    DocumentTypeHeader varchar(20) NULL,
    DocumentTypeName varchar(100) NULL,
    PRIMARY KEY (DocumentTypeID, ShopID, ComputerID, LangID)
);

CREATE TABLE DocumentTemplate (
    TemplateID int NOT NULL,
    TemplateShopID int NOT NULL,
    TemplateCode varchar(50) NULL,
    PRIMARY KEY (TemplateID, TemplateShopID)
);

CREATE TABLE Vendors (
    VendorID int NOT NULL PRIMARY KEY,
    ShopID int NOT NULL DEFAULT 0,
    VendorGroupID int NOT NULL DEFAULT 0,
    VendorCode varchar(50) NULL,
    VendorName varchar(200) NULL
);

CREATE TABLE MaterialGroup (
    MaterialGroupID int NOT NULL PRIMARY KEY,
    MaterialGroupCode varchar(50) NULL,
    MaterialGroupName varchar(100) NULL
);

CREATE TABLE MaterialDept (
    MaterialDeptID int NOT NULL PRIMARY KEY,
    MaterialGroupID int NOT NULL,
    MaterialDeptCode varchar(50) NULL,
    MaterialDeptName varchar(100) NULL
);

CREATE TABLE Materials (
    MaterialID int NOT NULL PRIMARY KEY,
    MaterialDeptID int NOT NULL,
    MaterialCode varchar(50) NULL,
    MaterialName varchar(200) NULL
);

CREATE TABLE ProductLevel (
    ProductLevelID int NOT NULL PRIMARY KEY,
    ProductLevelCode varchar(50) NULL,
    ProductLevelName varchar(100) NULL
);

CREATE TABLE InventoryView (
    ViewFromProductLevelID int NOT NULL,
    InventoryID int NOT NULL,
    InventoryName varchar(100) NULL,
    PRIMARY KEY (ViewFromProductLevelID, InventoryID)
);

CREATE TABLE CompanyProfile (
    CompanyID int NOT NULL PRIMARY KEY,
    CompanyVAT decimal(6,2) NOT NULL DEFAULT 0
);

CREATE TABLE Property (
    CurrencyFormat varchar(50) NULL,
    MaterialQtyFormat varchar(50) NULL,
    QtyFormat varchar(50) NULL,
    DateFormat varchar(50) NULL
);

CREATE TABLE ReportFeatureSetting (
    PermissionItemID int NOT NULL PRIMARY KEY,
    ReportTypeID int NOT NULL DEFAULT 0
);

CREATE TABLE ProgramProperty (
    ProgramTypeID int NOT NULL,
    PropertyTypeID int NOT NULL,
    PropertyID int NOT NULL,
    PropertyValue int NOT NULL DEFAULT 0,
    PRIMARY KEY (ProgramTypeID, PropertyTypeID, PropertyID)
);

CREATE TABLE ErrorLog (
    ErrorMessage text NULL,
    ErrorTime datetime NULL
);
