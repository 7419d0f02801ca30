-- The tables of the shop's database that PromoReport and the POS database layer read, with the columns they read.
CREATE TABLE property (
  PropertyID int NOT NULL DEFAULT 0 PRIMARY KEY,
  ImportDataToCopyTable int NOT NULL DEFAULT 0
);
INSERT INTO property (PropertyID, ImportDataToCopyTable) VALUES (1, 0);

CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL DEFAULT 0 PRIMARY KEY,
  ProductLevelName varchar(255)
);

CREATE TABLE ProductGroup (
  ProductGroupID int NOT NULL DEFAULT 0 PRIMARY KEY,
  ProductGroupName varchar(255)
);

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL DEFAULT 0 PRIMARY KEY,
  ProductGroupID int NOT NULL DEFAULT 0
);

CREATE TABLE products (
  ProductID int NOT NULL DEFAULT 0 PRIMARY KEY,
  ProductDeptID int NOT NULL DEFAULT 0,
  ProductCode varchar(255),
  ProductName varchar(255),
  ProductName1 varchar(255)
);

CREATE TABLE PromotionPriceGroup (
  PriceGroupID int NOT NULL DEFAULT 0 PRIMARY KEY,
  PromotionPriceName varchar(255)
);

CREATE TABLE ordertransaction (
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  ShopID int NOT NULL DEFAULT 0,
  SaleDate date,
  TransactionStatusID int NOT NULL DEFAULT 0,
  ReceiptID int NOT NULL DEFAULT 0,
  MemberPriceGroupID int NOT NULL DEFAULT 0,
  StaffPriceGroupID int NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE orderdetail (
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  OrderDetailID int NOT NULL DEFAULT 0,
  OrderStatusID int NOT NULL DEFAULT 0,
  Amount decimal(18,4) NOT NULL DEFAULT 0,
  PromotionPriceID int NOT NULL DEFAULT 0,
  PromotionNPriceID int NOT NULL DEFAULT 0,
  OtherFoodName varchar(255),
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)
);

CREATE TABLE orderdiscountdetail (
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  OrderDetailID int NOT NULL DEFAULT 0,
  FoodID int NOT NULL DEFAULT 0,
  MemberDiscount decimal(18,4) NOT NULL DEFAULT 0,
  StaffDiscount decimal(18,4) NOT NULL DEFAULT 0,
  CouponDiscount decimal(18,4) NOT NULL DEFAULT 0,
  OtherPercentDiscount decimal(18,4) NOT NULL DEFAULT 0,
  EachProductOtherDiscount decimal(18,4) NOT NULL DEFAULT 0,
  VoucherDiscount decimal(18,4) NOT NULL DEFAULT 0,
  PricePromotionDiscount decimal(18,4) NOT NULL DEFAULT 0,
  SalePrice decimal(18,4) NOT NULL DEFAULT 0,
  TotalRetailPrice decimal(18,4) NOT NULL DEFAULT 0,
  TotalPrice decimal(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)
);

CREATE TABLE orderpromotiondiscountdetail (
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  OrderDetailID int NOT NULL DEFAULT 0,
  TypeID int NOT NULL DEFAULT 0,
  PriceGroupID int NOT NULL DEFAULT 0,
  DiscountPrice decimal(18,4) NOT NULL DEFAULT 0
);

CREATE TABLE PayByVoucher (
  TransactionID int NOT NULL DEFAULT 0,
  ComputerID int NOT NULL DEFAULT 0,
  TypeID int NOT NULL DEFAULT 0,
  PriceGroupID int NOT NULL DEFAULT 0
);
