-- The shop database that the reports read: every table and column that they use, in the plainest types.
-- Work tables (Dummy*) are made by the reports themselves; the views at the end stand for the report
-- tables that the reports read and nothing in the code creates.
SET NAMES utf8mb4;

CREATE TABLE Property (PropertyID int PRIMARY KEY, SummaryPrepaidInSaleReport int DEFAULT 0, EnableNotInRevenue int DEFAULT 0,
  FrontSystemType int DEFAULT 0, ImportDataToCopyTable int DEFAULT 0, DefaultCalculateCostShopID int DEFAULT 0, CostingType int DEFAULT -1);

CREATE TABLE ProductLevel (ProductLevelID int PRIMARY KEY, ProductLevelCode varchar(50), ProductLevelName varchar(100),
  ProductLevelOrder int DEFAULT 0, DisplayReceiptVATableType int DEFAULT 0, ShopType int DEFAULT 0, IsShop int DEFAULT 1,
  Deleted int DEFAULT 0, CalculateCostType int DEFAULT 0, MasterShop int DEFAULT 0, MasterShopLink int DEFAULT 0);

CREATE TABLE CompanyProfile (CompanyID int PRIMARY KEY, CompanyVAT decimal(18,4));

CREATE TABLE ProductGroup (ProductGroupID int PRIMARY KEY, ProductGroupCode varchar(50), ProductGroupName varchar(100), ProductLevelID int DEFAULT 0);
CREATE TABLE ProductDept (ProductDeptID int PRIMARY KEY, ProductGroupID int, ProductDeptCode varchar(50), ProductDeptName varchar(100));
CREATE TABLE Products (ProductID int PRIMARY KEY, ProductDeptID int, ProductCode varchar(50), ProductName varchar(100),
  ProductName1 varchar(100), ProductDesp varchar(255), ProductSet int DEFAULT 0, Deleted int DEFAULT 0);
CREATE TABLE ProductPrice (ProductPriceID int PRIMARY KEY, ProductID int, ProductPrice decimal(18,4), MainPrice int DEFAULT 1);
CREATE TABLE ProgramPropertyValue (ProgramTypeID int, PropertyID int, KeyID int, PropertyValue varchar(100));
CREATE TABLE Report_Product_List (ListID int PRIMARY KEY, ListName varchar(100), Ordering int DEFAULT 0);
CREATE TABLE ProductType (ProductTypeID int PRIMARY KEY, NotInRevenue int DEFAULT 0);
CREATE TABLE ProductNotInRevenueType (NotInRevenueID int PRIMARY KEY, NotInRevenueName varchar(100));
CREATE TABLE BankName (BankNameID int PRIMARY KEY, BankName varchar(100));

CREATE TABLE PayType (TypeID int PRIMARY KEY, PayType varchar(100), PayTypeOrdering int DEFAULT 0, PrepaidDiscountPercent decimal(10,4) DEFAULT 0,
  IsSale int DEFAULT 1, IsVAT int DEFAULT 1, IsOtherReceipt int DEFAULT 0, IsPrepaid int DEFAULT 0);

CREATE TABLE DocumentType (DocumentTypeID int, ShopID int, ComputerID int DEFAULT 0, LangID int DEFAULT 1, DocumentTypeName varchar(100),
  DocumentTypeHeader varchar(50), ShowOnSearch int DEFAULT 1, MovementInStock int DEFAULT 0, CalculateStandardProfitLoss int DEFAULT 0);

CREATE TABLE OrderTransaction (TransactionID int, ComputerID int, ShopID int, SaleDate datetime, DocType int, ReceiptID int, ReceiptMonth int,
  ReceiptYear int, SessionID int, CloseComputerID int, OpenTime datetime, CloseTime datetime, PaidTime datetime, VoidTime datetime,
  OpenStaffID int, PaidStaffID int, VoidStaffID int, VoidReason text, TransactionStatusID int, TransactionVatable decimal(18,4) DEFAULT 0,
  TransactionVAT decimal(18,4) DEFAULT 0, TransactionExcludeVAT decimal(18,4) DEFAULT 0, ServiceCharge decimal(18,4) DEFAULT 0,
  ServiceChargeVAT decimal(18,4) DEFAULT 0, OtherAmountDiscount decimal(18,4) DEFAULT 0, NoCustomer int DEFAULT 1,
  MemberDiscountID int DEFAULT 0, MemberPriceDiscountID int DEFAULT 0, StaffDiscountID int DEFAULT 0, CouponDiscountID int DEFAULT 0,
  CouponDiscountTypeID int DEFAULT 0, MemberPriceGroupID int DEFAULT 0, StaffPriceGroupID int DEFAULT 0, TableID int DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE OrderDetail (OrderDetailID int, TransactionID int, ComputerID int, ProductID int, OtherFoodName varchar(100), VATType int DEFAULT 1,
  ProductSetType int DEFAULT 0, OrderStatusID int DEFAULT 1, Amount decimal(18,4), PromotionPriceID int DEFAULT 0, PromotionNPriceID int DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID));
CREATE TABLE OrderDiscountDetail (OrderDetailID int, TransactionID int, ComputerID int, Price decimal(18,4), RetailPrice decimal(18,4),
  SalePrice decimal(18,4), TotalPrice decimal(18,4), TotalRetailPrice decimal(18,4), MemberDiscount decimal(18,4) DEFAULT 0,
  StaffDiscount decimal(18,4) DEFAULT 0, CouponDiscount decimal(18,4) DEFAULT 0, VoucherDiscount decimal(18,4) DEFAULT 0,
  OtherPercentDiscount decimal(18,4) DEFAULT 0, EachProductOtherDiscount decimal(18,4) DEFAULT 0, PricePromotionDiscount decimal(18,4) DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID));
CREATE TABLE PayDetail (PayDetailID int, TransactionID int, ComputerID int, PayTypeID int, Amount decimal(18,4), PaymentVAT decimal(18,4) DEFAULT 0,
  PrepaidDiscountPercent decimal(10,4) DEFAULT 0, PaidByName varchar(100), PRIMARY KEY (PayDetailID, TransactionID, ComputerID));
CREATE TABLE PayByCreditMoney (PayByCreditMoneyID int PRIMARY KEY, ShopID int, PayDate datetime, PayTypeID int, PayAmount decimal(18,4),
  PaymentVAT decimal(18,4) DEFAULT 0, CreditMoneyStatusID int);
CREATE TABLE ProductNewGroup (ProductNewGroupID int PRIMARY KEY, ProductNewGroupCode varchar(50), ProductNewGroupName varchar(100),
  ProductNewGroupOrdering int DEFAULT 0, ProductNewGroupType int DEFAULT 1);
CREATE TABLE ProductNewGroupMapping (ProductDeptCode varchar(50), ProductNewGroupID int);
CREATE TABLE Vouchers (VoucherTypeID int, VoucherID int, ComputerID int, PRIMARY KEY (VoucherTypeID, VoucherID, ComputerID));
CREATE TABLE VoucherDetail (VoucherTypeID int PRIMARY KEY, TypeID int, VoucherHeader varchar(50));
CREATE TABLE PayByVoucher (TransactionID int, ComputerID int, VoucherTypeID int, VoucherID int, VoucherComputerID int);

-- Stock: materials, documents and their lines, document types and their groups, vendors, staff, the report log.
CREATE TABLE UnitSmall (UnitSmallID int PRIMARY KEY, UnitSmallName varchar(50));
CREATE TABLE MaterialGroup (MaterialGroupID int PRIMARY KEY, MaterialGroupCode varchar(50), MaterialGroupName varchar(100));
CREATE TABLE MaterialDept (MaterialDeptID int PRIMARY KEY, MaterialGroupID int, MaterialDeptCode varchar(50), MaterialDeptName varchar(100));
CREATE TABLE Materials (MaterialID int PRIMARY KEY, MaterialDeptID int, MaterialCode varchar(50), MaterialName varchar(100), UnitSmallID int, Deleted int DEFAULT 0);
CREATE TABLE Report_Material_Grouping (MaterialDeptCode varchar(50), GroupingID int, SubGroupingID int, GroupingName varchar(100));
CREATE TABLE Staffs (StaffID int PRIMARY KEY, StaffFirstName varchar(100), StaffLastName varchar(100));
CREATE TABLE Provinces (ProvinceID int, LangID int, ProvinceName varchar(100));
CREATE TABLE Vendors (VendorID int, VendorGroupID int, ShopID int, VendorName varchar(100), VendorProvince int DEFAULT 0);
CREATE TABLE DocumentStatus (DocumentStatusID int PRIMARY KEY, Description varchar(100));
CREATE TABLE TermOfPayment (TermOfPaymentID int, LangID int, Description varchar(100));
CREATE TABLE DocumentTypeGroup (DocumentTypeGroupID int PRIMARY KEY, GroupHeader varchar(50), GroupName varchar(100), GroupProperty int DEFAULT 0,
  ActualCost int DEFAULT 0, Ordering int DEFAULT 0);
CREATE TABLE DocumentTypeGroupValue (DocumentTypeGroupID int, DocumentTypeID int);
CREATE TABLE Document (DocumentID int, ShopID int, VendorID int DEFAULT 0, VendorGroupID int DEFAULT 0, VendorShopID int DEFAULT 0, DocumentTypeID int,
  DocumentYear int, DocumentMonth int, DocumentNumber int, DocumentDate datetime, InputBy int DEFAULT 0, UpdateBy int DEFAULT 0, ApproveBy int DEFAULT 0,
  VoidBy int DEFAULT 0, ReceiveBy int DEFAULT 0, DocumentStatus int DEFAULT 2, InvoiceRef varchar(50), DocumentIDRef int DEFAULT 0, DocIDRefShopID int DEFAULT 0,
  ProductLevelID int, ToInvID int DEFAULT 0, FromInvID int DEFAULT 0, IsSmallUnit int DEFAULT 1, Remark text, TermOfPayment int DEFAULT 0, DueDate datetime,
  DocumentHeader int DEFAULT 0, CreditDay int DEFAULT 0, InsertDate datetime, UpdateDate datetime, NewSend int DEFAULT 0, CurrentAccessStaff int DEFAULT 0,
  PRIMARY KEY (DocumentID, ShopID));
CREATE TABLE DocDetail (DocDetailID int, DocumentID int, ShopID int, ProductID int, ProductUnit int, UnitSmallAmount decimal(18,4),
  ProductAmount decimal(18,4), ProductPricePerUnit decimal(18,4), ProductNetPrice decimal(18,4), PRIMARY KEY (DocDetailID, DocumentID, ShopID));
CREATE TABLE ReportLog (ReportLogID int PRIMARY KEY, ReportName varchar(100), LogDateTime datetime);
CREATE TABLE HistoryGenData (GenDataID int, GenDataName varchar(100), GenMonth int, GenYear int, GenDateTime datetime, StartGenDateTime datetime);

-- Each line of the approved stock documents with its material, unit and shop.
CREATE VIEW DummyDocument AS SELECT a.DocumentID, a.ShopID, a.DocumentTypeID, a.DocumentDate, a.DocumentStatus, a.ProductLevelID, a.FromInvID,
  a.ToInvID, a.Remark, dt.MovementInStock, b.UnitSmallAmount, b.ProductID AS MaterialID, m.MaterialCode, m.MaterialName, md.MaterialDeptCode,
  mg.MaterialGroupCode, m.UnitSmallID, u.UnitSmallName, pl.ProductLevelCode AS ShopCode, pl.ProductLevelName AS ShopName
  FROM Document a INNER JOIN DocDetail b ON a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID
  INNER JOIN DocumentType dt ON a.DocumentTypeID=dt.DocumentTypeID AND a.ShopID=dt.ShopID AND dt.LangID=1
  LEFT OUTER JOIN Materials m ON b.ProductID=m.MaterialID LEFT OUTER JOIN MaterialDept md ON m.MaterialDeptID=md.MaterialDeptID
  LEFT OUTER JOIN MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID LEFT OUTER JOIN UnitSmall u ON m.UnitSmallID=u.UnitSmallID
  LEFT OUTER JOIN ProductLevel pl ON a.ProductLevelID=pl.ProductLevelID WHERE a.DocumentStatus=2;

-- Recipes: a product's component groups (EndDate NULL = the current recipe) and their materials, or for a set
-- product its component products; the child lines of flexible sets in an order.
CREATE TABLE PComponentGroup (PGroupID int, ProductID int, EndDate datetime, PRIMARY KEY (PGroupID, ProductID));
CREATE TABLE ProductComponent (PGroupID int, ProductID int, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int);
CREATE TABLE OrderProductLinkDetail (OrderDetailID int, TransactionID int, ComputerID int, OrderLinkID int, ProductID int);
