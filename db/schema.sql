-- The POS database: only the tables and columns that the library and its stand-ins read or write.

-- Session: program, shop, computer, staff
CREATE TABLE ProgramProperty (ProgramID INT PRIMARY KEY, ProgramName VARCHAR(100), LanguageXMLFile VARCHAR(500));
CREATE TABLE ShopData (ShopID INT PRIMARY KEY, ShopName VARCHAR(200), CanAddOrderAfterPaid TINYINT NOT NULL DEFAULT 0);
CREATE TABLE ComputerName (ComputerID INT PRIMARY KEY, ComputerName VARCHAR(100), ShopID INT, PrintToKitchen TINYINT NOT NULL DEFAULT 0);
CREATE TABLE Staffs (StaffID INT PRIMARY KEY, StaffCode VARCHAR(50), StaffName VARCHAR(200));
CREATE TABLE Printers (PrinterID INT PRIMARY KEY, PrinterDeviceName VARCHAR(200));
CREATE TABLE ErrorLog (ErrorLogID INT AUTO_INCREMENT PRIMARY KEY, ErrorText TEXT, LogDateTime DATETIME);
CREATE TABLE Members (MemberID INT PRIMARY KEY, MemberName VARCHAR(200));

-- Tables and transactions
CREATE TABLE TableNo (TableID INT PRIMARY KEY, TableName VARCHAR(100), ZoneID INT NOT NULL DEFAULT 0, CombineToTableID INT NOT NULL DEFAULT 0);
CREATE TABLE TableBarCode (TableBarCodeID INT PRIMARY KEY, BarCode VARCHAR(100), TableID INT, TransactionID INT, ComputerID INT);
CREATE TABLE OrderTransactionFront (TransactionID INT, ComputerID INT, ShopID INT, TableID INT, TransactionStatusID INT NOT NULL DEFAULT 1,
  MemberID INT NOT NULL DEFAULT 0, NoCustomer INT NOT NULL DEFAULT 1, TransactionDiscount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PrintBillCount INT NOT NULL DEFAULT 0, OpenTime DATETIME, PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE OrderDetailFront (OrderDetailID INT AUTO_INCREMENT PRIMARY KEY, TransactionID INT, ComputerID INT, ProductID INT,
  Amount DECIMAL(18,4), PricePerUnit DECIMAL(18,4), ProductSetType INT NOT NULL DEFAULT 0, SeatID INT NOT NULL DEFAULT 0,
  IsVoid TINYINT NOT NULL DEFAULT 0, OrderTime DATETIME, ProcessStatus INT NOT NULL DEFAULT 0,
  JobOrderGroupNo INT NOT NULL DEFAULT 0, JobOrderSent TINYINT NOT NULL DEFAULT 0, TableBarCodeID INT NOT NULL DEFAULT 0);
CREATE TABLE ReasonLog (ReasonLogID INT AUTO_INCREMENT PRIMARY KEY, TransactionID INT, ComputerID INT, ActionName VARCHAR(100),
  ReasonIDList VARCHAR(200), ReasonText VARCHAR(500), StaffID INT, LogDateTime DATETIME);
CREATE TABLE TransactionPromotion (TransactionID INT, ComputerID INT, PriceGroupID INT, ReferenceNo VARCHAR(100));
CREATE TABLE PayDetailFront (PayDetailID INT AUTO_INCREMENT PRIMARY KEY, TransactionID INT, ComputerID INT, PaidComputerID INT,
  PayTypeID INT, PayAmount DECIMAL(18,4), CreditCardNo VARCHAR(100), CreditCardTypeID INT, BankID INT, ExpireMonth INT,
  ExpireYear INT, CardHolderName VARCHAR(200), ApproveCode VARCHAR(100), PaidDateTime DATETIME);
CREATE TABLE OtherIncomeFront (TransactionID INT, ComputerID INT, OtherIncomeID INT, Amount DECIMAL(18,4),
  PRIMARY KEY (TransactionID, ComputerID, OtherIncomeID));
CREATE TABLE ProductNotOrderTogether (ProductID INT, NotOrderProductID INT);

-- Products (one ProductPricePerUnitN column for each sale mode)
CREATE TABLE ProductGroup (ProductGroupID INT PRIMARY KEY, ProductGroupCode VARCHAR(50), ProductGroupName VARCHAR(200));
CREATE TABLE ProductGroupOverWrite (ShopID INT, ProductGroupID INT, ProductGroupName VARCHAR(200));
CREATE TABLE ProductDept (ProductDeptID INT PRIMARY KEY, ProductGroupID INT, ProductDeptCode VARCHAR(50), ProductDeptName VARCHAR(200));
CREATE TABLE ProductDeptOverWrite (ShopID INT, ProductDeptID INT, ProductDeptName VARCHAR(200));
CREATE TABLE Products (ProductID INT PRIMARY KEY, ProductDeptID INT, ProductCode VARCHAR(50), ProductName VARCHAR(200),
  IsBuffet TINYINT NOT NULL DEFAULT 0, ProductPricePerUnit DECIMAL(18,4) NOT NULL DEFAULT 0, ProductPricePerUnit1 DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductPricePerUnit2 DECIMAL(18,4) NOT NULL DEFAULT 0, VATRate DECIMAL(18,4) NOT NULL DEFAULT 0, MenuImageLink VARCHAR(500));
CREATE TABLE ProductShopOverWrite (ShopID INT, ProductID INT, ProductName VARCHAR(200));
CREATE TABLE ProductPrice (ProductPriceID INT PRIMARY KEY, ProductID INT, ProductPrice DECIMAL(18,4), SaleMode INT, MainPrice TINYINT, FromDate DATE, ToDate DATE);
CREATE TABLE ProductPriceOverWrite (ShopID INT, ProductPriceID INT, ProductPrice DECIMAL(18,4));
CREATE TABLE PComponentGroup (PGroupID INT, ProductID INT, SaleMode INT, SetGroupName VARCHAR(200), MinQty DECIMAL(18,4));
CREATE TABLE PComponentGroupOverWrite (ShopID INT, PGroupID INT, ProductID INT, SaleMode INT, SetGroupName VARCHAR(200));
CREATE TABLE ProductComponent (PGroupID INT, ProductID INT, SaleMode INT, MaterialID INT, MaterialAmount DECIMAL(18,4));
CREATE TABLE ProductComponentOverWrite (ShopID INT, PGroupID INT, ProductID INT, SaleMode INT, MaterialID INT, MaterialAmount DECIMAL(18,4));
CREATE TABLE ProductFixCommentData (ProductCode VARCHAR(50), CommentCode VARCHAR(50));
CREATE TABLE CommentTransDept (ProductDeptID INT, ProductDeptCode VARCHAR(50), ProductDeptName VARCHAR(200), Deleted TINYINT, ProductDeptActivate TINYINT);
CREATE TABLE CommentTransItem (ProductDeptID INT, ProductID INT, ProductCode VARCHAR(50), ProductName VARCHAR(200), Deleted TINYINT, ProductActivate TINYINT);
CREATE TABLE MenuCommentGroup (ProductDeptID INT, ProductDeptName VARCHAR(200));
CREATE TABLE MenuComment (ProductID INT, ProductDeptID INT, ProductName VARCHAR(200), ProductName1 VARCHAR(200), ProductPocketName VARCHAR(200), ProductOrdering INT);
CREATE TABLE SaleMode (SaleModeID INT PRIMARY KEY, SaleModeName VARCHAR(100));
CREATE TABLE CompanyProfile (CompanyID INT PRIMARY KEY, CompanyName VARCHAR(200), CompanyVAT DECIMAL(18,4));
CREATE TABLE MPOS_MappingFieldInDataTable (TableTypeID INT, TableFieldName VARCHAR(100), MPOSFieldName VARCHAR(100));

-- Promotions
CREATE TABLE PromotionPriceGroup (PriceGroupID INT PRIMARY KEY, TypeID INT, PromotionCode VARCHAR(50), PromotionPriceName VARCHAR(200),
  PromotionDescription VARCHAR(500), PriceFromDate DATE, PriceToDate DATE, PriceFromTime DATETIME, PriceToTime DATETIME,
  WeeklyString VARCHAR(50), MonthlyString VARCHAR(200), AllowOtherPromo INT NOT NULL DEFAULT 0, AllowOtherPromoSameLV INT NOT NULL DEFAULT 0,
  DiscountAmount DECIMAL(18,4) NOT NULL DEFAULT 0, PercentDiscount DECIMAL(18,4) NOT NULL DEFAULT 0, OverPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  AmountType INT NOT NULL DEFAULT 0, NoPrintReceiptCopy INT NOT NULL DEFAULT 0, PrintSignatureInReceipt INT NOT NULL DEFAULT 0,
  Activated INT NOT NULL DEFAULT 1, Deleted INT NOT NULL DEFAULT 0);
CREATE TABLE PromotionProductDiscount (PriceGroupID INT, ProductID INT, DiscountAmount DECIMAL(18,4), DiscountPercent DECIMAL(18,4), AmountOrPercent INT);
CREATE TABLE VoucherDetail (PriceGroupID INT, VoucherHeader VARCHAR(100));
CREATE TABLE DiscountButton (CouponHeader VARCHAR(100), CouponTypeName VARCHAR(200));
