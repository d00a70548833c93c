Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient
Imports MySQLWrapper
Imports BackOfficeClass.BackOfficeClass
Imports BackOfficeClass.Configuration
Partial Public Class StReports

    ''' <summary>
    ''' Reports approved stock documents by document and material group, valuing each line at the
    ''' average standard cost of the selected month and of the month before. It copies the documents
    ''' of the date range into TableNameString_Document, deletes those the type filter rejects,
    ''' expands the rest into TableNameString_DocumentDetail, aggregates into TableNameString and
    ''' returns that table's rows. The _Std, _StdPrevious, _Document and _DocumentDetail tables stay
    ''' in place after the call, and the next call with the same name drops and rebuilds them.
    ''' </summary>
    Function DocumentByGroupReport(ByVal TableNameString As String, ByVal ShopID As Integer, ByVal DocumentTypeGroupID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal OrderByString As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim SQL1 As String
        Dim WhereStr1 As String
        Dim tmpTable As DataTable
        Dim strSQL As String
        Dim DocDetail1 As String
        Dim Document1 As String
        Dim StandardTable As String
        Dim PreviousStandardTable As String

        ' Every work table name derives from TableNameString, so Rpt gives Rpt_Std,
        ' Rpt_StdPrevious, Rpt_Document and Rpt_DocumentDetail. Two calls that share a name
        ' therefore overwrite each other's tables.
        StandardTable = TableNameString & "_Std"
        PreviousStandardTable = TableNameString & "_StdPrevious"
        Document1 = TableNameString & "_Document"
        DocDetail1 = TableNameString & "_DocumentDetail"

        ' Builds StandardTable with TotalPrice and TotalAmount per MaterialID for SelMonth. The
        ' report query divides these to get an average cost per unit.
        CostInfo.MaterialStdCost(StandardTable, SelMonth, SelYear, ShopID, objCnn)

        Dim PreMonth As Integer
        Dim PreYear As Integer

        PreYear = SelYear

        ' January steps back to December of the previous year, so SelMonth 1 of year Y gives month
        ' 12 of Y-1. Any other month just subtracts one.
        If SelMonth = 1 Then
            PreMonth = 12
            PreYear = SelYear - 1
        Else
            PreMonth = SelMonth - 1
        End If

        ' The previous month's table feeds TotalDocPricePrevious in the same way.
        CostInfo.MaterialStdCost(PreviousStandardTable, PreMonth, PreYear, ShopID, objCnn)

        WhereStr1 = ""
        ' SQL1 starts as Nothing, which VB's & treats as an empty string. IsNumeric on an Integer
        ' is always true, so only a LangID above 0 adds the language filter on the document type
        ' rows.
        If LangID > 0 And IsNumeric(LangID) Then
            SQL1 = SQL1 & " AND a.LangID=" & LangID.ToString
        End If
        ' The shop filter tests the document's ProductLevelID, not its ShopID column.
        If ShopID > 0 Then
            SQL1 = SQL1 & " AND b.ProductLevelID=" & ShopID.ToString
        End If
        ' WhereStr1 is a delete condition. For a positive group ID it deletes documents whose type
        ' is not in the group, which keeps only the group's types. Group rows 3 and 25 give
        ' DocumentTypeID NOT IN (-999,3,25). The -999 keeps the list valid when the group has no
        ' rows, and in that case every document with any other type ID is deleted.
        If DocumentTypeGroupID > 0 Then
            Dim tmpdt As DataTable
            tmpdt = objDB.List("select DocumentTypeID from DocumentTypeGroupValue where DocumentTypeGroupID=" & DocumentTypeGroupID.ToString, objCnn)
            Dim DocumentTypeIDList As String
            Dim i As Integer
            DocumentTypeIDList = ""
            For i = 0 To tmpdt.Rows.Count - 1
                DocumentTypeIDList = DocumentTypeIDList + "," & tmpdt.Rows(i)("DocumentTypeID").ToString
            Next
            WhereStr1 = WhereStr1 + " DocumentTypeID NOT IN (-999" & DocumentTypeIDList & ")"
        ElseIf DocumentTypeGroupID = 0 Then
            WhereStr1 = WhereStr1 + " DocumentTypeID NOT IN (10)"
        ElseIf DocumentTypeGroupID = -99 Then
            WhereStr1 = WhereStr1 + " DocumentTypeID=0"
        End If
        If OrderByString = "" Then
            OrderByString = " Order By pl.ProductLevelOrder,pl.ProductLevelID,a.DocumentTypeID,b.DocumentDate,DocumentYear,DocumentMonth,DocumentNumber,mg.MaterialGroupID"
        End If

        objDB.sqlExecute("Drop Table If Exists " & Document1, objCnn)
        ' The document copy adds MovementInStock and DocumentTypeName from documenttype. Its
        ' primary key (DocumentID, ShopID) matches the join used to fetch the detail lines.
        objDB.sqlExecute("CREATE TABLE " & Document1 & " ( DocumentID int(11) NOT NULL default '0', ShopID int(11) NOT NULL default '0', VendorID int(11) NOT NULL default '0', VendorGroupID int(11) NOT NULL default '0', VendorShopID int(11) NOT NULL default '0', DocumentTypeID int(11) default NULL, DocumentYear smallint(6) default NULL, DocumentMonth tinyint(4) default NULL, DocumentNumber int(11) default NULL, DocumentDate datetime default NULL, InputBy int(11) NOT NULL default '0', UpdateBy int(11) NOT NULL default '0', ApproveBy int(11) NOT NULL default '0', VoidBy int(11) NOT NULL default '0', ReceiveBy int(11) NOT NULL default '0', DocumentStatus tinyint(4) NOT NULL default '0', InvoiceRef varchar(50) default NULL, DocumentIDRef int(11) NOT NULL default '0', DocIDRefShopID int(11) NOT NULL default '0', ProductLevelID int(11) NOT NULL default '0', ToInvID int(11) NOT NULL default '0', FromInvID int(11) NOT NULL default '0', IsSmallUnit tinyint(1) NOT NULL default '0', Remark text, TermOfPayment tinyint(4) NOT NULL default '0', DueDate datetime default NULL, DocumentHeader int(11) NOT NULL default '0', CreditDay smallint(6) NOT NULL default '0', InsertDate datetime default NULL, UpdateDate datetime default NULL, NewSend tinyint(1) NOT NULL default '0', CurrentAccessStaff int(11) NOT NULL default '0', MovementInStock smallint NOT NULL default '0', DocumentTypeName varchar(200) NULL, PRIMARY KEY  (DocumentID,ShopID), KEY DocumentTypeIndex (DocumentTypeID,ProductLevelID), KEY DocumentRefIndex (DocumentIDRef,DocIDRefShopID) )", objCnn)
        ' Copies approved documents (status 2) in the half-open date range, joined to their type
        ' row of the same shop. StartDate and EndDate are pasted as given, so they must be quoted
        ' SQL literals, and SQL1 adds the language and shop filters.
        objDB.sqlExecute("INSERT INTO " & Document1 & " (DocumentID, ShopID, VendorID, VendorGroupID, VendorShopID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, InputBy, UpdateBy, ApproveBy, VoidBy, ReceiveBy, DocumentStatus, InvoiceRef, DocumentIDRef, DocIDRefShopID, ProductLevelID, ToInvID, FromInvID, IsSmallUnit, Remark, TermOfPayment, DueDate, DocumentHeader, CreditDay, InsertDate, UpdateDate, NewSend, CurrentAccessStaff, MovementInStock, DocumentTypeName) select b.DocumentID, b.ShopID, VendorID, VendorGroupID, VendorShopID, b.DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, InputBy, UpdateBy, ApproveBy, VoidBy, ReceiveBy, DocumentStatus, InvoiceRef, DocumentIDRef, DocIDRefShopID, ProductLevelID, ToInvID, FromInvID, IsSmallUnit, Remark, TermOfPayment, DueDate, DocumentHeader, CreditDay, InsertDate, UpdateDate, NewSend, CurrentAccessStaff, a.MovementInStock, a.DocumentTypeName from documenttype a, document b where a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID AND b.DocumentStatus=2 AND b.DocumentDate >= " & StartDate & " AND b.DocumentDate < " & EndDate & SQL1, objCnn)
        ' The type filter runs as a delete after the copy rather than in the copy's WHERE clause.
        If WhereStr1 <> "" Then objDB.sqlExecute("delete from " & Document1 & " where " & WhereStr1, objCnn)

        objDB.sqlExecute("Drop Table If Exists " & DocDetail1, objCnn)
        objDB.sqlExecute("CREATE TABLE " & DocDetail1 & " ( DocDetailID int(11) NOT NULL default '0', DocumentID int(11) NOT NULL default '0', ShopID int(11) NOT NULL default '0', VendorID int(11) NOT NULL default '0', VendorGroupID int(11) NOT NULL default '0', VendorShopID int(11) NOT NULL default '0', DocumentTypeID int(11) default NULL, DocumentYear smallint(6) default NULL, DocumentMonth tinyint(4) default NULL, DocumentNumber int(11) default NULL, DocumentDate datetime default NULL, InputBy int(11) NOT NULL default '0', UpdateBy int(11) NOT NULL default '0', ApproveBy int(11) NOT NULL default '0', VoidBy int(11) NOT NULL default '0', ReceiveBy int(11) NOT NULL default '0', DocumentStatus tinyint(4) NOT NULL default '0', InvoiceRef varchar(50) default NULL, DocumentIDRef int(11) NOT NULL default '0', DocIDRefShopID int(11) NOT NULL default '0', ProductLevelID int(11) NOT NULL default '0', ToInvID int(11) NOT NULL default '0', FromInvID int(11) NOT NULL default '0', IsSmallUnit tinyint(1) NOT NULL default '0', Remark text, TermOfPayment tinyint(4) NOT NULL default '0', DueDate datetime default NULL, DocumentHeader int(11) NOT NULL default '0', CreditDay smallint(6) NOT NULL default '0', InsertDate datetime default NULL, UpdateDate datetime default NULL, NewSend tinyint(1) NOT NULL default '0', CurrentAccessStaff int(11) NOT NULL default '0', MovementInStock smallint NOT NULL default '0', DocumentTypeName varchar(200) NULL, UnitSmallAmount decimal(18,4) NOT NULL default '0', ProductNetPrice decimal(18,4) NOT NULL default '0', ProductID int NOT NULL default '0', KEY LinkKey  (DocumentID,ShopID,ProductID), KEY DocumentTypeIndex (DocumentTypeID,ProductLevelID), KEY DocumentRefIndex (DocumentIDRef,DocIDRefShopID) )", objCnn)
        ' Writes one row per DocDetail line of each kept document, repeating the header columns
        ' next to the line's UnitSmallAmount, ProductNetPrice and ProductID. The inner join drops
        ' documents that have no lines.
        objDB.sqlExecute("INSERT INTO " & DocDetail1 & " (DocDetailID,DocumentID, ShopID, VendorID, VendorGroupID, VendorShopID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, DocumentDate, InputBy, UpdateBy, ApproveBy, VoidBy, ReceiveBy, DocumentStatus, InvoiceRef, DocumentIDRef, DocIDRefShopID, ProductLevelID, ToInvID, FromInvID, IsSmallUnit, Remark, TermOfPayment, DueDate, DocumentHeader, CreditDay, InsertDate, UpdateDate, NewSend, CurrentAccessStaff,UnitSmallAmount,ProductNetPrice,ProductID,MovementInStock,DocumentTypeName) select DocDetailID,a.DocumentID, a.ShopID, a.VendorID, a.VendorGroupID, a.VendorShopID, a.DocumentTypeID, a.DocumentYear, a.DocumentMonth, a.DocumentNumber, a.DocumentDate, a.InputBy, a.UpdateBy, a.ApproveBy, a.VoidBy, a.ReceiveBy, a.DocumentStatus, a.InvoiceRef, a.DocumentIDRef, a.DocIDRefShopID, a.ProductLevelID, a.ToInvID, a.FromInvID, a.IsSmallUnit, a.Remark, a.TermOfPayment, a.DueDate, a.DocumentHeader, a.CreditDay, a.InsertDate, a.UpdateDate, a.NewSend, a.CurrentAccessStaff,UnitSmallAmount,ProductNetPrice,ProductID,a.MovementInStock,a.DocumentTypeName from " & Document1 & " a, DocDetail b where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID", objCnn)

        '--- Create Report Data
        strSQL = " select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff,b.DocumentTypeName,b.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber, b.DocumentID,b.ShopID, b.Remark,b.ProductLevelID,b.ToInvID,pl2.ProductLevelName AS ToProductLevelName,fp.ProductLevelID AS FromProductLevelID,fp.ProductLevelName AS FromProductLevelName,pl.ProductLevelName,pl.ProductLevelOrder,mg.MaterialGroupID,mg.MaterialGroupName,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName,SUM(IF(std.TotalAmount is NULL,0,IF(std.TotalAmount = 0,0,b.UnitSmallAmount*std.TotalPrice/std.TotalAmount)) ) AS TotalDocPrice,SUM(IF(std2.TotalAmount is NULL,0,IF(std2.TotalAmount = 0,0,b.UnitSmallAmount*std2.TotalPrice/std2.TotalAmount)) ) AS TotalDocPricePrevious, SUM(b.MovementInStock*b.ProductNetPrice) AS TotalNetPrice from " & DocDetail1 & " b left outer join materials m ON b.ProductID=m.MaterialID left outer join " & StandardTable & " std ON b.ProductID=std.MaterialID left outer join " & PreviousStandardTable & " std2 ON b.ProductID=std2.MaterialID left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND b.VendorShopID=v.ShopID left outer join Staffs s ON b.ApproveBy=s.StaffID left outer join Staffs s1 ON b.InputBy=s1.StaffID left outer join ProductLevel pl ON b.ProductLevelID=pl.ProductLevelID left outer join MaterialDept md ON m.MaterialDeptID=md.MaterialDeptID left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID left outer join ProductLevel pl2 ON b.ToInvID=pl2.ProductLevelID left outer join ProductLevel fp ON b.FromInvID=fp.ProductLevelID group by b.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber, b.DocumentID,b.ShopID,b.ProductLevelID,b.ToInvID,pl2.ProductLevelName,pl.ProductLevelName,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName,mg.MaterialGroupID,mg.MaterialGroupName "
        ' Dropping first makes the if not exists below always create a fresh table with this
        ' column layout.
        objDB.sqlExecute("Drop Table If Exists " & TableNameString, objCnn)
        objDB.sqlExecute("create table if not exists " & TableNameString & " (ApproveStaff varchar(200), InputStaff varchar(200), DocumentTypeName varchar(200), DocumentTypeID int, DocumentDate datetime, DocumentMonth smallint, DocumentYear smallint, DocumentNumber int, DocumentID int, ShopID int, Remark varchar(255), ProductLevelID int, ToInvID int, ToProductLevelName varchar(200), FromProductLevelID int, FromProductLevelName varchar(200), ProductLevelName varchar(200), ProductLevelOrder int, MaterialGroupID int, MaterialGroupName varchar(200), VendorID int, VendorGroupID int, VendorShopID int, VendorName varchar(200), TotalDocPrice decimal(18,4), TotalDocPricePrevious decimal(18,4), TotalNetPrice decimal(18,4))", objCnn)
        ' TotalDocPrice sums UnitSmallAmount times the month's TotalPrice/TotalAmount for the
        ' material, using 0 when there is no standard row or TotalAmount is 0; 3 units where the
        ' standard has 50 over 10 units give 15. TotalDocPricePrevious does the same with the
        ' previous month. TotalNetPrice sums ProductNetPrice times MovementInStock, so a type with
        ' MovementInStock 0 adds nothing. Rows are grouped per document and material group.
        objDB.sqlExecute("insert into " & TableNameString & strSQL, objCnn)

        ' The rows come back without ORDER BY, so their order is whatever MySQL returns.
        tmpTable = objDB.List("select * from " & TableNameString, objCnn)
        DocumentByGroupReport = tmpTable
    End Function
    ''' <summary>
    ''' Breaks down the discounts on DummyTran sale lines by promotion. Qualifying lines go to
    ''' DummyPromotionDiscount, which is also returned grouped through dtTable. Each discount kind
    ''' on a line then becomes its own row in DummyPromotionDiscountSummary, and ReportType picks
    ''' the aggregation returned in PromotionData and, for types 1 and 99, in SummaryPromotion. Both
    ''' work tables have fixed names, so each call replaces the previous call's tables. The return
    ''' value is always Success.
    ''' </summary>
    Function PromotionDiscountReport(ByRef SummaryPromotion As DataTable, ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal PromotionID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim WhereStr As String = ""

        ' A positive ShopID keeps only that shop's lines.
        If ShopID > 0 Then
            WhereStr = WhereStr & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        ' The sale date range is pasted as quoted SQL literals, excludes EndDate and applies only
        ' when both dates are given.
        If StartDate <> "" And EndDate <> "" Then
            WhereStr = WhereStr & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscount", objCnn)
        objDB.sqlExecute("create table DummyPromotionDiscount (ShopID int,OrderStatusID int, OrderDetailID int, TransactionID int, ComputerID int, MemberDiscount decimal(18,4),StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),VoucherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4),SalePrice decimal(18,4),TotalRetailPrice decimal(18,4),TotalPrice decimal(18,4),Amount decimal(18,4), MemberPriceGroupID int,StaffPriceGroupID int,PromotionPriceID int, PromotionNPriceID int, ProductID int, ProductName varchar(255), ProductCode varchar(255) )", objCnn)
        Dim strSQL As String
        ' A line qualifies when any discount column is non-zero, when it has an N-price promotion
        ' with OrderStatusID 5, or when it has a price promotion and its retail price exceeds its
        ' charged price. Open items (ProductID 0) take OtherFoodName as their name and '-' as
        ' their code.
        strSQL = "select a.ShopID,a.OrderStatusID,a.OrderDetailID,a.TransactionID,a.ComputerID,a.MemberDiscount,a.StaffDiscount,a.CouponDiscount,a.OtherPercentDiscount,a.EachProductOtherDiscount,a.VoucherDiscount,a.PricePromotionDiscount,a.SalePrice,a.TotalRetailPrice,a.TotalPrice,a.Amount,a.MemberPriceGroupID,a.StaffPriceGroupID,a.PromotionPriceID,a.PromotionNPriceID,IF(a.ProductID=0,0,p.ProductID) As ProductID,IF(a.ProductID=0,a.OtherFoodName,p.ProductName) As ProductName,IF(a.ProductID=0,'-',p.ProductCode) As ProductCode from DummyTran a left outer join products p on a.ProductID=p.ProductID where a.TransactionStatusID=2 AND a.ReceiptID>0  AND (a.MemberDiscount<>0 OR a.StaffDiscount<>0 OR a.CouponDiscount<>0 OR a.OtherPercentDiscount<>0 OR a.EachProductOtherDiscount<>0 OR a.VoucherDiscount<>0 OR a.PricePromotionDiscount<>0 OR (a.PromotionNpriceID>0 AND a.OrderStatusID=5) OR (a.PromotionPriceID > 0 AND (a.TotalRetailPrice-a.TotalPrice) > 0))" & WhereStr
        objDB.sqlExecute("insert into DummyPromotionDiscount " & strSQL, objCnn)
        ' count(*) reports how many staged rows share each shop, order detail, transaction and
        ' computer key.
        dtTable = objDB.List("select count(*),ShopID,OrderStatusID,OrderDetailID,TransactionID,ComputerID,MemberDiscount,StaffDiscount,CouponDiscount,OtherPercentDiscount,EachProductOtherDiscount,VoucherDiscount,PricePromotionDiscount,SalePrice,TotalRetailPrice,TotalPrice,Amount,MemberPriceGroupID,StaffPriceGroupID,PromotionPriceID,PromotionNPriceID,ProductID,ProductName,ProductCode from DummyPromotionDiscount group by ShopID,OrderDetailID,TransactionID,ComputerID", objCnn)


        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)
        objDB.sqlExecute("create table DummyPromotionDiscountSummary (ShopID int, PromotionID int, ProductID int, ProductCode varchar(255), ProductName varchar(255), Amount decimal(18,4), PricePerUnit decimal(18,4), Discount decimal(18,4) )", objCnn)

        ' Member discounts are filed under MemberPriceGroupID, with PricePerUnit set to retail
        ' price over amount. A line carrying several discount kinds gives one summary row per
        ' kind, so member 5 and coupon 3 give two rows.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,MemberPriceGroupID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,MemberDiscount from DummyPromotionDiscount where MemberPriceGroupID<>0", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,StaffPriceGroupID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,StaffDiscount from DummyPromotionDiscount where StaffPriceGroupID<>0", objCnn)
        ' Coupon and voucher discounts take their promotion from the DummyPromotionPayByVoucher
        ' rows of the same transaction (TypeID 4 for coupons, 5 for vouchers). That table is read
        ' here, not built, so it must already exist. Each matching payment row adds its own copy
        ' of the line's discount.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,PriceGroupID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,CouponDiscount from DummyPromotionDiscount a, DummyPromotionPayByVoucher b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TypeID=4 AND CouponDiscount<>0", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,PriceGroupID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,VoucherDiscount from DummyPromotionDiscount a, DummyPromotionPayByVoucher b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TypeID=5 AND VoucherDiscount<>0", objCnn)
        ' Files N-price promotion discounts stored in PricePromotionDiscount under
        ' PromotionNPriceID.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,PromotionNPriceID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,PricePromotionDiscount from DummyPromotionDiscount where PromotionNPriceID<>0 AND PricePromotionDiscount<>0", objCnn)
        ' Price promotions count the gap between retail and charged price as the discount, so
        ' retail 100 charged at 80 gives 20.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,PromotionPriceID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,(TotalRetailPrice-TotalPrice) from DummyPromotionDiscount where PromotionPriceID<>0", objCnn)
        ' N-price lines with OrderStatusID 5 also add retail minus charged. A line meeting both
        ' this and the previous N-price condition contributes two rows.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,PromotionNPriceID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,(TotalRetailPrice-TotalPrice) from DummyPromotionDiscount where PromotionNPriceID<>0 AND OrderStatusID=5", objCnn)

        ' Manual percentage and per-item discounts are summed under PromotionID 0. The report
        ' queries name these Other Discount (Manual) when no PromotionPriceGroup row matches.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,0,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,(OtherPercentDiscount+EachProductOtherDiscount) from DummyPromotionDiscount where OtherPercentDiscount<>0 OR EachProductOtherDiscount<>0", objCnn)
        ' This parameterised filter keeps only the requested promotion's rows. Since PromotionID
        ' is positive here, the manual rows filed under 0 are removed too.
        If PromotionID > 0 Then
            Dim PromotionFilter As New MySqlCommand("delete from DummyPromotionDiscountSummary where PromotionID<>@PromotionID", objCnn)
            PromotionFilter.Parameters.AddWithValue("@PromotionID", PromotionID)
            PromotionFilter.ExecuteNonQuery()
        End If

        ' ReportType 1 returns per-shop product rows in PromotionData and product rows without the
        ' shop in SummaryPromotion.
        If ReportType = 1 Then
            strSQL = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName order by a.ShopID,a.PromotionID,a.ProductName"

            SummaryPromotion = objDB.List("select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID,a.ProductCode,a.ProductName,b.PromotionPriceName order by a.PromotionID,a.ProductName", objCnn)
        ElseIf ReportType = 99 Then
            ' ReportType 99 keeps only groups where the discount equals the full price, meaning
            ' items given away: 2 units at 40 with a discount of 80 stay, while a discount of 70
            ' drops them.
            strSQL = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 order by a.ShopID,a.PromotionID,a.ProductName"

            SummaryPromotion = objDB.List("select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID,a.ProductCode,a.ProductName,b.PromotionPriceName having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 order by a.PromotionID,a.ProductName", objCnn)
        Else
            ' Any other ReportType groups by product group, naming missing groups '-' and No
            ' Group, and leaves SummaryPromotion as the caller passed it.
            strSQL = "select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,IF(pg.ProductGroupCode is NULL,'-',pg.ProductGroupCode) As ProductGroupCode,IF(pg.ProductGroupName is NULL,'No Group',pg.ProductGroupName) As ProductGroupName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join Products p ON a.ProductID=p.ProductID left outer join  ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID,pg.ProductGroupCode,pg.ProductGroupName,b.PromotionPriceName order by pg.ProductGroupCode,a.PromotionID"
        End If
        PromotionData = objDB.List(strSQL, objCnn)
        Return "Success"
    End Function

    ''' <summary>
    ''' Costs each active product from its current recipe. It builds ReturnCostTable_DummyProduct
    ''' with material rows per product, sums them into ReturnCostTable_Product, builds the month's
    ''' material standard cost in ReturnCostTable_StdCost, and writes ProductID with
    ''' TotalProductCost into ReturnCostTable. Only ReturnCostTable remains afterwards, because the
    ''' other three are dropped. It returns True whenever no statement throws.
    ''' </summary>
    Function ProductStdCost(ByRef ReturnCostTable As String, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As Boolean
        'Return Std Cost By Product
        Dim strSQL As String
        strSQL = ""
        ' Set types 0, 3 and 5 take their components directly. Set type 1 expands each component
        ' through that component's own current recipe and multiplies the amounts, so 2 of a
        ' component that itself uses 0.5 of a material gives 1.0 of that material. A NULL EndDate
        ' marks the current component group.
        strSQL = "select a.ProductID,ProductSet, c.MaterialID, c.MaterialAmount, c.UnitSmallID, a.Deleted from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid where b.EndDate is NULL and a.deleted=0 and ProductSet IN (0,3,5) UNION ALL select a.ProductID,a.ProductSet, e.MaterialID, c.MaterialAmount*e.MaterialAmount AS MaterialAmount, e.UnitSmallID, a.Deleted from Products a left outer join pcomponentgroup b on a.productid=b.productid left outer join productcomponent c on b.pgroupid=c.pgroupid and b.productid=c.productid left outer join pcomponentgroup d ON c.materialid=d.productid and d.EndDate is NULL left outer join productcomponent e ON d.pgroupid=e.pgroupid and d.ProductID=e.ProductID where b.EndDate is NULL and a.deleted=0 and a.ProductSet IN (1)"
        objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyProduct", objCnn)
        objDB.sqlExecute("create table IF NOT EXISTS " & ReturnCostTable & "_DummyProduct (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit)", objCnn)
        objDB.sqlExecute("insert into " & ReturnCostTable & "_DummyProduct " & strSQL, objCnn)

        ' Summing per product and material merges a material reached through several components
        ' into one row.
        strSQL = "select ProductID,ProductSet,a.MaterialID,SUM(MaterialAmount) AS MaterialAmount,a.UnitSmallID,a.Deleted from " & ReturnCostTable & "_DummyProduct a left outer join Materials m ON a.MaterialID=m.MaterialID WHERE 0=0 group by ProductID,ProductSet,MaterialID,UnitSmallID,Deleted"
        objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
        objDB.sqlExecute("create table if not exists " & ReturnCostTable & "_Product (ProductID int, ProductSet tinyint, MaterialID int, MaterialAmount decimal(18,4), UnitSmallID int, Deleted bit)", objCnn)
        objDB.sqlExecute("insert into " & ReturnCostTable & "_Product " & strSQL, objCnn)
        ' The index on ProductID serves the grouping join that computes the product cost.
        objDB.sqlExecute("ALTER TABLE " & ReturnCostTable & "_Product ADD INDEX (ProductID)", objCnn)

        Dim StdCostTable As String
        '--- Create Material Std Cost
        StdCostTable = ReturnCostTable & "_StdCost"
        CostInfo.MaterialStdCost(StdCostTable, SelMonth, SelYear, ShopID, objCnn)

        ' Each product's cost sums MaterialAmount times TotalPrice/TotalAmount, so 1.0 of a
        ' material with 50 over 10 units adds 5. A material with no standard row makes its term
        ' NULL, which SUM skips, and if every term is NULL the product's cost is NULL.
        strSQL = "select ProductID,SUM((a.MaterialAmount*b.TotalPrice)/b.TotalAmount) AS TotalProductCost from " & ReturnCostTable & "_Product a left outer join " & StdCostTable & " b ON a.MaterialID=b.MaterialID group by a.ProductID"
        objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable, objCnn)
        objDB.sqlExecute("create table if not exists " & ReturnCostTable & " (ProductID int, TotalProductCost decimal(18,4), KEY KEYIndex(ProductID))", objCnn)
        objDB.sqlExecute("insert into " & ReturnCostTable & " " & strSQL, objCnn)

        ' The intermediate tables are dropped, and the caller reads the costs from
        ' ReturnCostTable.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_DummyProduct", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_Product ", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & ReturnCostTable & "_StdCost ", objCnn)
        Return True
    End Function


End Class
