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
  IsSale int DEFAULT 1, IsVAT int DEFAULT 1, IsOtherReceipt int DEFAULT 0, IsPrepaid int DEFAULT 0, PayTypeGroupID int DEFAULT 1, Deleted int DEFAULT 0);
CREATE TABLE PayTypeGroup (PayTypeGroupID int PRIMARY KEY, LangID int DEFAULT 1, PayTypeGroupName varchar(100));
CREATE TABLE PaymentTypeMaterialDocument (PayTypeID int, SaleDocumentTypeID int, DocumentTypeID int);
CREATE TABLE CreditCardType (CCTypeID int PRIMARY KEY, CreditCardType varchar(100));

CREATE TABLE DocumentType (DocumentTypeID int, ShopID int, ComputerID int DEFAULT 0, LangID int DEFAULT 1, DocumentTypeName varchar(100),
  DocumentTypeHeader varchar(50), ShowOnSearch int DEFAULT 1, MovementInStock int DEFAULT 0, CalculateStandardProfitLoss int DEFAULT 0);

CREATE TABLE OrderTransaction (TransactionID int, ComputerID int, ShopID int, SaleDate datetime, DocType int, ReceiptID int, ReceiptMonth int,
  ReceiptYear int, SessionID int, CloseComputerID int, OpenTime datetime, CloseTime datetime, PaidTime datetime, VoidTime datetime,
  OpenStaffID int, PaidStaffID int, VoidStaffID int, VoidReason text, TransactionStatusID int, TransactionVatable decimal(18,4) DEFAULT 0,
  TransactionVAT decimal(18,4) DEFAULT 0, TransactionExcludeVAT decimal(18,4) DEFAULT 0, ServiceCharge decimal(18,4) DEFAULT 0,
  ServiceChargeVAT decimal(18,4) DEFAULT 0, OtherAmountDiscount decimal(18,4) DEFAULT 0, NoCustomer int DEFAULT 1,
  MemberDiscountID int DEFAULT 0, MemberPriceDiscountID int DEFAULT 0, StaffDiscountID int DEFAULT 0, CouponDiscountID int DEFAULT 0,
  CouponDiscountTypeID int DEFAULT 0, MemberPriceGroupID int DEFAULT 0, StaffPriceGroupID int DEFAULT 0, TableID int DEFAULT 0, ReceiptPayPrice decimal(18,4) DEFAULT 0,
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
  PrepaidDiscountPercent decimal(10,4) DEFAULT 0, PaidByName varchar(100), CreditCardType int DEFAULT 0, PRIMARY KEY (PayDetailID, TransactionID, ComputerID));
CREATE TABLE PayByCreditMoney (PayByCreditMoneyID int PRIMARY KEY, ShopID int, PayDate datetime, PayTypeID int, PayAmount decimal(18,4),
  PaymentVAT decimal(18,4) DEFAULT 0, CreditMoneyStatusID int, TransactionID int, ComputerID int, ReceiptID int, ReceiptMonth int,
  ReceiptYear int, CMTransactionID int, CMComputerID int);
CREATE TABLE ProductNewGroup (ProductNewGroupID int PRIMARY KEY, ProductNewGroupCode varchar(50), ProductNewGroupName varchar(100),
  ProductNewGroupOrdering int DEFAULT 0, ProductNewGroupType int DEFAULT 1);
CREATE TABLE ProductNewGroupMapping (ProductDeptCode varchar(50), ProductNewGroupID int);
CREATE TABLE Vouchers (VoucherTypeID int, VoucherID int, ComputerID int, PRIMARY KEY (VoucherTypeID, VoucherID, ComputerID));
CREATE TABLE VoucherDetail (VoucherTypeID int PRIMARY KEY, TypeID int, VoucherHeader varchar(50), PriceGroupID int DEFAULT 0);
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

-- Sale by group: sessions, registered computers, full-tax invoices, and the report tables as views: per receipt and
-- product group (voided receipts too); per day and group, and per shop with a row for each of the shop's groups on
-- every day that it traded (paid receipts, TransactionStatusID 2); per shop and day; and the voided receipts.
CREATE TABLE Session (SessionID int, ComputerID int, OpenStaffID int, CloseStaffID int, OpenSessionDateTime datetime,
  CloseSessionDateTime datetime, PRIMARY KEY (SessionID, ComputerID));
CREATE TABLE ComputerName (ComputerID int PRIMARY KEY, ComputerName varchar(100), RegistrationNumber varchar(50));
CREATE TABLE OrderTransactionFullTaxInvoice (TransactionID int, ComputerID int, ReceiptID int, ReceiptMonth int, ReceiptYear int, DocType int,
  RefDocType int DEFAULT 8, CloseComputerID int, InvoiceName varchar(200), InvoiceNote varchar(255), InvoiceDate datetime,
  PaymentAmount decimal(18,4), PaymentVAT decimal(18,4), PRIMARY KEY (TransactionID, ComputerID));
CREATE VIEW DummySaleGroupSummary_Report AS SELECT a.ShopID, a.SaleDate, a.TransactionID, a.ComputerID, a.TransactionStatusID, pl.DisplayReceiptVATableType AS ShopVATType,
  pg.ProductGroupCode, pg.ProductGroupName, pg.ProductGroupID AS ProductGroupOrdering, SUM(b.Amount) AS Amount, SUM(c.TotalPrice) AS Price,
  SUM(IF(b.ProductSetType >= 0, c.TotalRetailPrice, 0)) AS RetailPrice, SUM(c.TotalRetailPrice) AS TotalRetailPrice,
  SUM(CASE b.VATType WHEN 1 THEN c.SalePrice*cp.CompanyVAT/(100+cp.CompanyVAT) WHEN 2 THEN c.SalePrice*cp.CompanyVAT/100 ELSE 0 END) AS VATAmount,
  SUM(c.SalePrice) AS SalePrice, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount,
  SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,
  SUM(c.PricePromotionDiscount) AS PricePromotionDiscount
  FROM OrderTransaction a INNER JOIN OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID
  INNER JOIN OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID
  INNER JOIN ProductLevel pl ON a.ShopID=pl.ProductLevelID LEFT OUTER JOIN CompanyProfile cp ON a.ShopID=cp.CompanyID
  LEFT OUTER JOIN Products p ON b.ProductID=p.ProductID LEFT OUTER JOIN ProductDept pd ON p.ProductDeptID=pd.ProductDeptID
  LEFT OUTER JOIN ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID
  WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND b.OrderStatusID NOT IN (3,4)
  GROUP BY a.ShopID, a.SaleDate, a.TransactionID, a.ComputerID, a.TransactionStatusID, pl.DisplayReceiptVATableType, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName;
CREATE VIEW DummySaleGroupSummary_ReportByDate AS SELECT ShopID, SaleDate, ShopVATType, ProductGroupCode, ProductGroupName, SUM(Amount) AS Amount,
  SUM(Price) AS Price, SUM(RetailPrice) AS RetailPrice, SUM(TotalRetailPrice) AS TotalRetailPrice, SUM(VATAmount) AS VATAmount, SUM(SalePrice) AS SalePrice,
  SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount,
  SUM(OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount
  FROM DummySaleGroupSummary_Report WHERE TransactionStatusID=2 GROUP BY ShopID, SaleDate, ShopVATType, ProductGroupCode, ProductGroupName;
CREATE VIEW DummyOrderTransactionByShop_Report AS SELECT a.ShopID, a.SaleDate, pl.DisplayReceiptVATableType AS ShopVATType, pl.ProductLevelCode AS ShopCode,
  pl.ProductLevelName AS ShopName, SUM(a.TransactionVatable) AS TransactionVATable, COUNT(*) AS TotalBill, SUM(a.NoCustomer) AS NoCustomer,
  SUM(a.TransactionVAT) AS TransactionVAT, SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT, SUM(a.ServiceCharge) AS ServiceCharge,
  SUM(a.ServiceChargeVAT) AS ServiceChargeVAT
  FROM OrderTransaction a INNER JOIN ProductLevel pl ON a.ShopID=pl.ProductLevelID WHERE a.TransactionStatusID=2 AND a.ReceiptID > 0
  GROUP BY a.ShopID, a.SaleDate, pl.DisplayReceiptVATableType, pl.ProductLevelCode, pl.ProductLevelName;
CREATE VIEW DummyOrderTransactionByDate_Report AS SELECT * FROM DummyOrderTransactionByShop_Report;
CREATE VIEW DummySaleGroupSummary_ReportByShop AS SELECT d.ShopID, d.SaleDate, d.ShopVATType, g.ProductGroupCode, g.ProductGroupName,
  IFNULL(c.Amount,0) AS Amount, IFNULL(c.Price,0) AS Price, IFNULL(c.RetailPrice,0) AS RetailPrice, IFNULL(c.TotalRetailPrice,0) AS TotalRetailPrice,
  IFNULL(c.VATAmount,0) AS VATAmount, IFNULL(c.SalePrice,0) AS SalePrice, IFNULL(c.MemberDiscount,0) AS MemberDiscount, IFNULL(c.StaffDiscount,0) AS StaffDiscount,
  IFNULL(c.CouponDiscount,0) AS CouponDiscount, IFNULL(c.VoucherDiscount,0) AS VoucherDiscount, IFNULL(c.OtherPercentDiscount,0) AS OtherPercentDiscount,
  IFNULL(c.EachProductOtherDiscount,0) AS EachProductOtherDiscount, IFNULL(c.PricePromotionDiscount,0) AS PricePromotionDiscount
  FROM DummyOrderTransactionByShop_Report d
  INNER JOIN (SELECT DISTINCT ShopID, ProductGroupCode, ProductGroupName FROM DummySaleGroupSummary_ReportByDate) g ON d.ShopID=g.ShopID
  LEFT OUTER JOIN DummySaleGroupSummary_ReportByDate c ON d.ShopID=c.ShopID AND d.SaleDate=c.SaleDate AND g.ProductGroupCode<=>c.ProductGroupCode;
CREATE VIEW DummySaleSummaryPayment_Report AS SELECT a.ShopID, a.SaleDate, pl.ProductLevelCode AS TransactionKey,
  COUNT(DISTINCT a.TransactionID, a.ComputerID) AS NoVoid, SUM(b.Amount) AS VoidAmount
  FROM OrderTransaction a INNER JOIN PayDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID
  INNER JOIN ProductLevel pl ON a.ShopID=pl.ProductLevelID WHERE a.ReceiptID > 0 AND a.TransactionStatusID<>2
  GROUP BY a.ShopID, a.SaleDate, pl.ProductLevelCode;

-- Promotions and members: price groups, members with their age groups and user-defined fields, and the coupon (TypeID 4)
-- and voucher (TypeID 5) payments of each receipt with their price group.
CREATE TABLE PromotionPriceGroup (PriceGroupID int PRIMARY KEY, PromotionPriceName varchar(100));
CREATE TABLE Members (MemberID int PRIMARY KEY, MemberCode varchar(50), MemberFirstName varchar(100), MemberLastName varchar(100), MemberBirthDay date);
CREATE TABLE MemberAgeGroupForReport (Age int PRIMARY KEY, GroupID int, GroupName varchar(100));
CREATE TABLE UserDefineOption (UDDID int, OptionID int, OptionName varchar(100), PRIMARY KEY (UDDID, OptionID));
CREATE TABLE UserDefineValue (UDDID int, MemberStaffID int, MemberOrStaff int, OptionID int);
CREATE VIEW DummyPromotionPayByVoucher AS SELECT DISTINCT g.TransactionID, g.ComputerID, i.TypeID, i.PriceGroupID
  FROM PayByVoucher g INNER JOIN VoucherDetail i ON g.VoucherTypeID=i.VoucherTypeID WHERE i.TypeID IN (4,5);
