-- The tables and columns that Report_Promotions.aspx reads.
CREATE TABLE productlevel (
    ProductLevelID INT NOT NULL PRIMARY KEY,
    ProductLevelCode VARCHAR(20),
    ProductLevelName VARCHAR(100),
    ShowInReport TINYINT NOT NULL DEFAULT 1,
    Deleted TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE ordertransaction (
    TransactionID INT NOT NULL,
    ComputerID INT NOT NULL,
    ShopID INT NOT NULL,
    SaleDate DATE NOT NULL,
    SaleMode INT NOT NULL DEFAULT 1,
    TransactionStatusID INT NOT NULL,
    DocType INT NOT NULL,
    ReceiptID INT NOT NULL,
    ReceiptMonth INT NOT NULL,
    ReceiptYear INT NOT NULL,
    CloseComputerID INT NOT NULL,
    PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE orderdetail (
    OrderDetailID INT NOT NULL,
    TransactionID INT NOT NULL,
    ComputerID INT NOT NULL,
    PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);

CREATE TABLE orderpromotiondiscountdetail (
    OrderDetailID INT NOT NULL,
    TransactionID INT NOT NULL,
    ComputerID INT NOT NULL,
    PriceGroupID INT NOT NULL,
    DiscountPrice DECIMAL(18,4) NOT NULL
);

CREATE TABLE promotionpricegroup (
    PriceGroupID INT NOT NULL PRIMARY KEY,
    PromotionPriceName VARCHAR(100)
);

CREATE TABLE documenttype (
    DocumentTypeID INT NOT NULL,
    LangID INT NOT NULL,
    ComputerID INT NOT NULL,
    DocumentTypeHeader VARCHAR(20),
    PRIMARY KEY (DocumentTypeID, LangID, ComputerID)
);
