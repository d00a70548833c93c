-- Seed rows of the tests: two shops, two groups with one department each, three products, three pay
-- types; in November 2026 three paid receipts (one with a half-kilo line), one voided receipt and one voided sale invoice.
INSERT INTO Property (PropertyID) VALUES (1);
INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName, ProductLevelOrder) VALUES
 (1, 'S01', 'Shop One', 1), (2, 'S02', 'Shop Two', 2);
INSERT INTO CompanyProfile VALUES (1, 7), (2, 7);
INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName) VALUES (1, 'G01', 'Food'), (2, 'G02', 'Drink');
INSERT INTO ProductDept VALUES (1, 1, 'D01', 'Rice'), (2, 2, 'D02', 'Coffee');
INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName) VALUES
 (1, 1, 'P001', 'Fried Rice'), (2, 2, 'P002', 'Latte'), (3, 1, 'P003', 'Sugar kg');
INSERT INTO PayType (TypeID, PayType, PayTypeOrdering) VALUES (1, 'Cash', 1), (2, 'Credit Card', 2), (9, 'FOC', 9);
INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName, DocumentTypeHeader) VALUES
 (8, 0, 0, 1, 'Receipt', 'RC'), (8, 1, 1, 1, 'Receipt', 'RC');
INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName, DocumentTypeHeader, ShowOnSearch) VALUES
 (35, 1, 0, 1, 'Full Tax Invoice', 'FT', 0);
INSERT INTO ProductNotInRevenueType VALUES (1, 'Gift Voucher'), (2, 'Deposit');
INSERT INTO ProductType VALUES (1, 1);

INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, DocType, ReceiptID, ReceiptMonth, ReceiptYear, SessionID,
  CloseComputerID, OpenTime, CloseTime, PaidTime, TransactionStatusID, TransactionVatable, TransactionVAT, NoCustomer, MemberDiscountID) VALUES
 (1, 1, 1, '2026-11-02', 8, 1, 11, 2026, 1, 1, '2026-11-02 10:15:00', '2026-11-02 10:40:00', '2026-11-02 10:40:00', 2, 149.5327, 10.4673, 2, 0),
 (2, 1, 1, '2026-11-03', 8, 2, 11, 2026, 2, 1, '2026-11-03 12:30:00', '2026-11-03 12:50:00', '2026-11-03 12:50:00', 2, 102.8037, 7.1963, 1, 1),
 (3, 1, 1, '2026-11-03', 8, 3, 11, 2026, 2, 1, '2026-11-03 13:00:00', '2026-11-03 13:05:00', NULL, 5, 46.7290, 3.2710, 1, 0),
 (1, 2, 2, '2026-11-02', 8, 1, 11, 2026, 3, 2, '2026-11-02 18:00:00', '2026-11-02 18:20:00', '2026-11-02 18:20:00', 2, 65.4206, 4.5794, 1, 0),
 (9, 1, 1, '2026-11-03', 37, 2, 11, 2026, 2, 1, '2026-11-03 14:00:00', '2026-11-03 14:05:00', NULL, 5, 56.0748, 3.9252, 1, 0);
INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount) VALUES
 (1, 1, 1, 1, 2), (2, 1, 1, 2, 1), (1, 2, 1, 2, 2), (1, 3, 1, 1, 1), (1, 1, 2, 1, 1), (2, 1, 2, 3, 0.5), (1, 9, 1, 2, 1);
INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, Price, RetailPrice, TotalPrice, TotalRetailPrice, MemberDiscount, SalePrice) VALUES
 (1, 1, 1, 50, 50, 100, 100, 0, 100), (2, 1, 1, 60, 60, 60, 60, 0, 60), (1, 2, 1, 60, 60, 120, 120, 10, 110),
 (1, 3, 1, 50, 50, 50, 50, 0, 50), (1, 1, 2, 50, 50, 50, 50, 0, 50), (2, 1, 2, 40, 40, 20, 20, 0, 20), (1, 9, 1, 60, 60, 60, 60, 0, 60);
INSERT INTO PayDetail (PayDetailID, TransactionID, ComputerID, PayTypeID, Amount, PaymentVAT) VALUES
 (1, 1, 1, 1, 160, 10.4673), (1, 2, 1, 2, 110, 7.1963), (1, 3, 1, 1, 50, 3.2710), (1, 1, 2, 1, 70, 4.5794);

-- New groups and the bakery: the bakery group belongs to ProductLevelID 2, its department's code holds a C and
-- its name the price; coffee is mapped into a group of type 2 too; two bakery receipts on 1 December 2026, one in each shop.
INSERT INTO ProductGroup (ProductGroupID, ProductGroupCode, ProductGroupName, ProductLevelID) VALUES (3, 'G03', 'Bakery', 2);
INSERT INTO ProductDept VALUES (3, 3, 'C25', 'BAKERY 25');
INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName) VALUES (4, 3, 'P004', 'Croissant');
INSERT INTO ProductNewGroup VALUES (1, 'NG1', 'Kitchen', 1, 1), (2, 'NG2', 'Bakery', 2, 1), (3, 'NG3', 'Beverages', 3, 2);
INSERT INTO ProductNewGroupMapping VALUES ('D01', 1), ('D02', 1), ('C25', 2), ('D02', 3);
INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, DocType, ReceiptID, ReceiptMonth, ReceiptYear, SessionID,
  CloseComputerID, OpenTime, CloseTime, PaidTime, TransactionStatusID, TransactionVatable, TransactionVAT, NoCustomer) VALUES
 (4, 1, 1, '2026-12-01', 8, 1, 12, 2026, 4, 1, '2026-12-01 09:30:00', '2026-12-01 09:35:00', '2026-12-01 09:35:00', 2, 46.7290, 3.2710, 1),
 (2, 2, 2, '2026-12-01', 8, 1, 12, 2026, 5, 2, '2026-12-01 09:00:00', '2026-12-01 09:05:00', '2026-12-01 09:05:00', 2, 70.0935, 4.9065, 1);
INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount) VALUES (1, 4, 1, 4, 2), (1, 2, 2, 4, 3);
INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, Price, RetailPrice, TotalPrice, TotalRetailPrice, SalePrice) VALUES
 (1, 4, 1, 25, 25, 50, 50, 50), (1, 2, 2, 25, 25, 75, 75, 75);
INSERT INTO PayDetail (PayDetailID, TransactionID, ComputerID, PayTypeID, Amount, PaymentVAT) VALUES (1, 4, 1, 1, 50, 3.2710), (1, 2, 2, 1, 75, 4.9065);

-- January 2027: a receipt paid by a gift voucher (shop one), and one with a service charge paid partly by a cash coupon
-- and partly in cash (shop two). Product names for reports, prices and the product lists.
INSERT INTO PayType (TypeID, PayType, PayTypeOrdering) VALUES (5, 'Voucher', 5), (7, 'Cash Coupon', 7);
UPDATE Products SET ProductName1 = CONCAT(ProductName, ' (EN)');
INSERT INTO ProductPrice VALUES (1, 1, 50, 1), (2, 2, 60, 1), (3, 3, 40, 1), (4, 4, 25, 1);
INSERT INTO Report_Product_List VALUES (1, 'Best sellers', 2), (2, 'Bakery', 1);
INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, DocType, ReceiptID, ReceiptMonth, ReceiptYear, SessionID,
  CloseComputerID, OpenTime, CloseTime, PaidTime, TransactionStatusID, TransactionVatable, TransactionVAT, ServiceCharge, ServiceChargeVAT, NoCustomer) VALUES
 (5, 1, 1, '2027-01-05', 8, 1, 1, 2027, 6, 1, '2027-01-05 11:00:00', '2027-01-05 11:10:00', '2027-01-05 11:10:00', 2, 56.0748, 3.9252, 0, 0, 1),
 (3, 2, 2, '2027-01-06', 8, 1, 1, 2027, 7, 2, '2027-01-06 19:00:00', '2027-01-06 19:30:00', '2027-01-06 19:30:00', 2, 51.7290, 3.6210, 5, 0.35, 1);
INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount) VALUES (1, 5, 1, 2, 1), (1, 3, 2, 1, 1);
INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, Price, RetailPrice, TotalPrice, TotalRetailPrice, SalePrice) VALUES
 (1, 5, 1, 60, 60, 60, 60, 60), (1, 3, 2, 50, 50, 50, 50, 50);
INSERT INTO PayDetail (PayDetailID, TransactionID, ComputerID, PayTypeID, Amount, PaidByName) VALUES
 (1, 5, 1, 5, 60, NULL), (1, 3, 2, 7, 40, ' CP-001 '), (2, 3, 2, 1, 15.35, NULL);
INSERT INTO Vouchers VALUES (1, 1001, 1);
INSERT INTO VoucherDetail (VoucherTypeID, TypeID, VoucherHeader) VALUES (1, 5, 'GV');
INSERT INTO PayByVoucher VALUES (5, 1, 1, 1001, 1);

-- Stock: rice (kg) and eggs received at shop one in October 2026 and carried into November by its opening document
-- (type 10; a second one was not approved); in November rice and palm oil (new) received, a cancelled receipt,
-- rice and palm oil used, and transfers between the shops.
INSERT INTO UnitSmall VALUES (1, 'kg'), (2, 'piece');
INSERT INTO MaterialGroup VALUES (1, 'MG01', 'Dry goods');
INSERT INTO MaterialDept VALUES (1, 1, 'MD01', 'Staples');
INSERT INTO Materials (MaterialID, MaterialDeptID, MaterialCode, MaterialName, UnitSmallID) VALUES (1, 1, 'M001', 'Rice', 1), (2, 1, 'M002', 'Egg', 2),
 (3, 1, 'M003', 'Palm Oil', 1);
INSERT INTO Report_Material_Grouping VALUES ('MD01', 1, 1, 'Food cost');
INSERT INTO Staffs VALUES (1, 'Ann', 'Lee'), (2, 'Bob', 'Roy');
INSERT INTO Vendors VALUES (1, 1, 1, 'Rice Mill', 0);
INSERT INTO DocumentStatus VALUES (2, 'Approved'), (99, 'Cancelled');
INSERT INTO DocumentTypeGroup VALUES (1, 'REC', 'Receive', 1, 1, 1), (2, 'TRF', 'Transfer', 1, 0, 2), (3, 'USE', 'Usage', -1, 0, -1);
INSERT INTO DocumentTypeGroupValue VALUES (1, 1), (2, 3), (2, 25), (3, 20);
INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName, DocumentTypeHeader, MovementInStock, CalculateStandardProfitLoss) VALUES
 (1, 1, 0, 1, 'Receive', 'RV', 1, 0), (1, 2, 0, 1, 'Receive', 'RV', 1, 0), (3, 1, 0, 1, 'Transfer In', 'TI', 1, 0), (3, 2, 0, 1, 'Transfer In', 'TI', 1, 0),
 (25, 1, 0, 1, 'Transfer Out', 'TO', -1, 0), (25, 2, 0, 1, 'Transfer Out', 'TO', -1, 0), (20, 1, 0, 1, 'Usage', 'US', -1, 1), (20, 2, 0, 1, 'Usage', 'US', -1, 1),
 (10, 1, 0, 1, 'Opening Balance', 'OB', 1, 0), (10, 2, 0, 1, 'Opening Balance', 'OB', 1, 0);
INSERT INTO Document (DocumentID, ShopID, VendorID, VendorGroupID, VendorShopID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate,
  InputBy, ApproveBy, DocumentStatus, ProductLevelID, FromInvID, ToInvID, Remark) VALUES
 (1, 1, 1, 1, 1, 1, 2026, 10, 1, '2026-10-05', 1, 2, 2, 1, 0, 0, 'October rice and eggs'),
 (2, 1, 1, 1, 1, 1, 2026, 11, 1, '2026-11-03', 1, 2, 2, 1, 0, 0, 'November rice'),
 (3, 1, 0, 0, 0, 20, 2026, 11, 1, '2026-11-20', 1, 2, 2, 1, 0, 0, 'Kitchen use'),
 (4, 1, 0, 0, 0, 1, 2026, 11, 2, '2026-11-15', 1, 0, 99, 1, 0, 0, 'Entered twice'),
 (5, 1, 0, 0, 0, 25, 2026, 11, 1, '2026-11-10', 1, 2, 2, 1, 1, 2, 'To shop two'),
 (1, 2, 0, 0, 0, 3, 2026, 11, 1, '2026-11-10', 1, 2, 2, 2, 1, 2, 'From shop one'),
 (2, 2, 0, 0, 0, 25, 2026, 11, 1, '2026-11-12', 1, 2, 2, 2, 2, 1, 'Back to shop one'),
 (6, 1, 0, 0, 0, 10, 2026, 11, 1, '2026-11-01', 1, 2, 2, 1, 0, 0, 'Opening stock'),
 (7, 1, 0, 0, 0, 10, 2026, 11, 2, '2026-11-01', 1, 0, 99, 1, 0, 0, 'Opening entered twice');
INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, UnitSmallAmount, ProductAmount, ProductPricePerUnit, ProductNetPrice) VALUES
 (1, 1, 1, 1, 1, 10, 10, 40, 400), (2, 1, 1, 2, 2, 30, 30, 3, 90), (1, 2, 1, 1, 1, 10, 10, 50, 500), (1, 3, 1, 1, 1, 4, 4, 0, 0),
 (1, 4, 1, 1, 1, 100, 100, 1, 100), (1, 5, 1, 1, 1, 2, 2, 0, 0), (1, 1, 2, 1, 1, 2, 2, 0, 0), (1, 2, 2, 1, 1, 1, 1, 0, 0),
 (2, 2, 1, 3, 1, 5, 5, 60, 300), (2, 3, 1, 3, 1, 1, 1, 0, 0),
 (1, 6, 1, 1, 1, 10, 10, 40, 400), (2, 6, 1, 2, 2, 30, 30, 3, 90), (1, 7, 1, 1, 1, 10, 10, 40, 400);
INSERT INTO ReportLog VALUES (1, 'Stock card', '2026-11-30 18:00:00'), (2, 'Branch cost', '2026-12-01 08:00:00');
-- December: shop two receives eggs from shop one's vendor, against shop one's November receipt.
INSERT INTO Document (DocumentID, ShopID, VendorID, VendorGroupID, VendorShopID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate,
  InputBy, ApproveBy, DocumentStatus, ProductLevelID, DocumentIDRef, DocIDRefShopID, Remark) VALUES
 (3, 2, 1, 1, 1, 1, 2026, 12, 1, '2026-12-02', 2, 1, 2, 2, 2, 1, 'Eggs for shop two');
INSERT INTO DocDetail (DocDetailID, DocumentID, ShopID, ProductID, ProductUnit, UnitSmallAmount, ProductAmount, ProductPricePerUnit, ProductNetPrice) VALUES
 (1, 3, 2, 2, 2, 12, 12, 3, 36);

-- Costs: fried rice takes 0.2 kg rice and one egg (standard cost of November 2026: 0.2 x 45 + 3 = 12); the rice set
-- (ProductSet 1) holds two fried rice (24); the lunch box takes 0.25 kg rice (11.25); the rice bowl takes 0.2 kg rice
-- (9) and has an ended recipe; the duo set holds a fried rice and a rice bowl (21). In February 2027 shop one sells a
-- rice set, and two lunch boxes whose flexible line holds a latte.
INSERT INTO ProductDept VALUES (4, 1, 'D04', 'Sets');
INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName, ProductSet) VALUES (5, 4, 'P005', 'Rice Set', 1), (6, 4, 'P006', 'Lunch Box', 0),
 (7, 4, 'P007', 'Duo Set', 1), (8, 1, 'P008', 'Rice Bowl', 0);
INSERT INTO PComponentGroup VALUES (1, 1, NULL), (1, 5, NULL), (1, 6, NULL), (1, 7, NULL), (1, 8, '2026-10-01'), (2, 8, NULL);
INSERT INTO ProductComponent VALUES (1, 1, 1, 0.2, 1), (1, 1, 2, 1, 2), (1, 5, 1, 2, 0), (1, 6, 1, 0.25, 1), (1, 7, 1, 1, 0), (1, 7, 8, 1, 0),
 (1, 8, 1, 1, 1), (2, 8, 1, 0.2, 1);
INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, DocType, ReceiptID, ReceiptMonth, ReceiptYear, SessionID,
  CloseComputerID, OpenTime, CloseTime, PaidTime, TransactionStatusID, TransactionVatable, TransactionVAT, NoCustomer) VALUES
 (6, 1, 1, '2027-02-01', 8, 1, 2, 2027, 8, 1, '2027-02-01 12:00:00', '2027-02-01 12:30:00', '2027-02-01 12:30:00', 2, 130.8411, 9.1589, 2);
INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, ProductSetType, Amount) VALUES
 (1, 6, 1, 5, 1, 1), (2, 6, 1, 6, 6, 2), (3, 6, 1, 2, 7, 1);
INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, Price, RetailPrice, TotalPrice, TotalRetailPrice, SalePrice) VALUES
 (1, 6, 1, 90, 90, 90, 90, 90), (2, 6, 1, 15, 15, 30, 30, 30), (3, 6, 1, 20, 20, 20, 20, 20);
INSERT INTO OrderProductLinkDetail VALUES (3, 6, 1, 2, 2);
INSERT INTO PayDetail (PayDetailID, TransactionID, ComputerID, PayTypeID, Amount, PaymentVAT) VALUES (1, 6, 1, 1, 140, 9.1589);

-- Sale by group: the card type of the November credit-card payment, the sessions of shop one, its computer's
-- registration number, a full-tax invoice for the second receipt, and a stock-only pay type.
INSERT INTO CreditCardType VALUES (1, 'VISA'), (2, 'Master');
UPDATE PayDetail SET CreditCardType=1 WHERE PayTypeID=2;
INSERT INTO Session VALUES (1, 1, 1, 2, '2026-11-02 08:00:00', '2026-11-02 22:00:00'), (2, 1, 2, 1, '2026-11-03 08:00:00', '2026-11-03 22:00:00');
INSERT INTO ComputerName VALUES (1, 'POS 1', 'REG-0001'), (2, 'POS 2', 'REG-0002');
INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName, DocumentTypeHeader) VALUES (11, 1, 1, 1, 'Tax Invoice', 'FTI');
INSERT INTO OrderTransactionFullTaxInvoice (TransactionID, ComputerID, ReceiptID, ReceiptMonth, ReceiptYear, DocType, RefDocType, CloseComputerID,
  InvoiceName, InvoiceDate, PaymentAmount, PaymentVAT) VALUES (2, 1, 7, 11, 2026, 11, 8, 1, 'Acme Ltd', '2026-11-03 12:50:00', 110, 7.1963);
INSERT INTO PayTypeGroup VALUES (1, 1, 'Money'), (2, 1, 'Stock');
INSERT INTO PayType (TypeID, PayType, PayTypeOrdering, IsSale, IsOtherReceipt, PayTypeGroupID) VALUES (20, 'Staff Meal', 20, 0, 1, 2);
INSERT INTO PaymentTypeMaterialDocument VALUES (20, 33, 20);
-- March 2027: a sale invoice (document type 37) paid free of charge at shop one, and a receipt at shop two, whose
-- computer prints its own receipt header.
INSERT INTO DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName, DocumentTypeHeader) VALUES
 (37, 1, 1, 1, 'Sale Invoice', 'INV'), (8, 2, 2, 1, 'Bakery Receipt', 'RB');
INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, DocType, ReceiptID, ReceiptMonth, ReceiptYear, SessionID,
  CloseComputerID, OpenTime, TransactionStatusID, TransactionVatable, TransactionVAT, NoCustomer) VALUES
 (7, 1, 1, '2027-03-01', 37, 1, 3, 2027, 9, 1, '2027-03-01 10:00:00', 2, 0, 0, 1),
 (4, 2, 2, '2027-03-01', 8, 1, 3, 2027, 10, 2, '2027-03-01 10:00:00', 2, 23.3645, 1.6355, 1);
INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount) VALUES (1, 7, 1, 1, 1), (1, 4, 2, 4, 1);
INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, Price, RetailPrice, TotalPrice, TotalRetailPrice, SalePrice) VALUES
 (1, 7, 1, 50, 50, 50, 50, 50), (1, 4, 2, 25, 25, 25, 25, 25);
INSERT INTO PayDetail (PayDetailID, TransactionID, ComputerID, PayTypeID, Amount) VALUES (1, 7, 1, 9, 50), (1, 4, 2, 1, 25);

-- Promotions and members. Mary (30 years old, option Gold) had the November member discount; in April 2027 Nick (no
-- birthday) buys a latte at shop one with a happy-hour price discount, a coupon and a gift voucher.
INSERT INTO PromotionPriceGroup VALUES (1, 'Member Discount'), (2, 'Happy Hour'), (3, 'Coupon 5'), (4, 'Gift Voucher 10');
UPDATE VoucherDetail SET PriceGroupID=4;
INSERT INTO VoucherDetail VALUES (2, 4, 'CP', 3);
INSERT INTO Vouchers VALUES (2, 501, 1), (1, 1002, 1);
INSERT INTO Members VALUES (1, 'M001', 'Mary', 'Moo', MAKEDATE(YEAR(NOW()) - 30, 100)), (2, 'M002', 'Nick', 'Noage', NULL);
INSERT INTO MemberAgeGroupForReport VALUES (30, 1, 'Thirties');
INSERT INTO UserDefineOption VALUES (1, 1, 'Gold');
INSERT INTO UserDefineValue VALUES (1, 1, 1, 1);
UPDATE OrderTransaction SET MemberPriceGroupID=1, ReceiptPayPrice=110 WHERE TransactionID=2 AND ComputerID=1;
INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, DocType, ReceiptID, ReceiptMonth, ReceiptYear, SessionID,
  CloseComputerID, OpenTime, TransactionStatusID, TransactionVatable, TransactionVAT, NoCustomer, MemberDiscountID, ReceiptPayPrice) VALUES
 (8, 1, 1, '2027-04-01', 8, 1, 4, 2027, 11, 1, '2027-04-01 15:00:00', 2, 37.3832, 2.6168, 1, 2, 40);
INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, PromotionNPriceID) VALUES (1, 8, 1, 2, 1, 2);
INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, Price, RetailPrice, TotalPrice, TotalRetailPrice, PricePromotionDiscount,
  CouponDiscount, VoucherDiscount, SalePrice) VALUES (1, 8, 1, 60, 60, 60, 60, 5, 5, 10, 40);
INSERT INTO PayDetail (PayDetailID, TransactionID, ComputerID, PayTypeID, Amount, PaymentVAT) VALUES (1, 8, 1, 1, 40, 2.6168);
INSERT INTO PayByVoucher VALUES (8, 1, 2, 501, 1), (8, 1, 1, 1002, 1);

-- Sale by group in May 2027: shop one (VAT included) sells food on the 3rd and a latte paid by card on the 4th, with
-- a voided receipt on each day (the first paid by card); shop three (VAT excluded) sells both groups on the 3rd. Both
-- take a service charge with its VAT.
INSERT INTO ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName, ProductLevelOrder, DisplayReceiptVATableType) VALUES (3, 'S03', 'Shop Three', 3, 2);
INSERT INTO CompanyProfile VALUES (3, 7);
INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, DocType, ReceiptID, ReceiptMonth, ReceiptYear, SessionID,
  CloseComputerID, OpenTime, TransactionStatusID, TransactionVatable, TransactionVAT, ServiceCharge, ServiceChargeVAT, NoCustomer) VALUES
 (10, 1, 1, '2027-05-03', 8, 1, 5, 2027, 12, 1, '2027-05-03 12:00:00', 2, 103.4579, 7.2421, 10, 0.70, 2),
 (11, 1, 1, '2027-05-03', 8, 2, 5, 2027, 12, 1, '2027-05-03 13:00:00', 5, 46.7290, 3.2710, 0, 0, 1),
 (12, 1, 1, '2027-05-04', 8, 3, 5, 2027, 13, 1, '2027-05-04 12:00:00', 2, 56.0748, 3.9252, 0, 0, 1),
 (13, 1, 1, '2027-05-04', 8, 4, 5, 2027, 13, 1, '2027-05-04 13:00:00', 5, 56.0748, 3.9252, 0, 0, 1),
 (1, 3, 3, '2027-05-03', 8, 1, 5, 2027, 1, 3, '2027-05-03 19:00:00', 2, 115, 8.05, 5, 0.35, 4);
INSERT INTO OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount) VALUES
 (1, 10, 1, 1, 2), (1, 11, 1, 1, 1), (1, 12, 1, 2, 1), (1, 13, 1, 2, 1), (1, 1, 3, 1, 1), (2, 1, 3, 2, 1);
INSERT INTO OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, Price, RetailPrice, TotalPrice, TotalRetailPrice, SalePrice) VALUES
 (1, 10, 1, 50, 50, 100, 100, 100), (1, 11, 1, 50, 50, 50, 50, 50), (1, 12, 1, 60, 60, 60, 60, 60), (1, 13, 1, 60, 60, 60, 60, 60),
 (1, 1, 3, 50, 50, 50, 50, 50), (2, 1, 3, 60, 60, 60, 60, 60);
INSERT INTO PayDetail (PayDetailID, TransactionID, ComputerID, PayTypeID, Amount, PaymentVAT, CreditCardType) VALUES
 (1, 10, 1, 1, 110.70, 7.2421, 0), (1, 11, 1, 2, 50, 3.2710, 1), (1, 12, 1, 2, 60, 3.9252, 1), (1, 13, 1, 1, 60, 3.9252, 0),
 (1, 1, 3, 1, 123.05, 8.05, 0);
