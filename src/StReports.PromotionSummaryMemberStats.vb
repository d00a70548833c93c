Imports POSMySQL.POSControl.CDBUtil
Imports POSMySQL.GlobalFunctions.MyDateTime
Imports BackOfficeClass.Configuration.CPreferences
Imports System
Imports MySql.Data.MySqlClient
Partial Public Class StReports

    ''' <summary>
    ''' Fills four tables: one listing the promotions, one giving product groups with names, one
    ''' giving quantity, retail value and discount per promotion and product group, and one giving
    ''' bill counts per promotion. Returns "Success" once every statement has run.
    ''' </summary>
    Public Function PromotionDiscountSummaryReport(ByRef GroupData As DataTable, ByRef SummaryPromotion As DataTable, ByVal ReportType As Integer, ByRef BillData As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal PromotionID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim strWh As String = ""
        ' A ShopID of zero or less adds no shop filter, so all shops are included.
        If ShopID > 0 Then
            strWh = strWh & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        ' The date filter applies only when both dates are given, and it is half-open: SaleDate >=
        ' StartDate and < EndDate, so a sale on the end date is excluded.
        If StartDate <> "" And EndDate <> "" Then

            strWh = strWh & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        Dim sSQL As String
        Dim ProductCode As String
        Dim TotalPrice As Double
        Dim dt2 As DataTable

        ' The staging table is dropped and rebuilt on each call, so rows from an earlier run never
        ' leak in. Its column order must match the SELECT below, because the INSERT gives no
        ' column list.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscount", objCnn)
        objDB.sqlExecute("create table DummyPromotionDiscount (ShopID int,OrderStatusID int, OrderDetailID int, TransactionID int, ComputerID int, MemberDiscount decimal(18,4),StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),VoucherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4),SalePrice decimal(18,4),TotalRetailPrice decimal(18,4),TotalPrice decimal(18,4),Amount decimal(18,4), MemberPriceGroupID int,StaffPriceGroupID int,PromotionPriceID int, PromotionNPriceID int, ProductID int, ProductName varchar(255), ProductCode varchar(255) )", objCnn)


        ' Keeps completed lines (TransactionStatusID 2) that have a receipt and carry at least one
        ' discount. This includes N-price lines with OrderStatusID 5 and price-promotion lines
        ' whose retail total exceeds the charged total. A line with no product row gets ProductID
        ' 0, its OtherFoodName and code '-'.
        sSQL = "select a.ShopID,a.OrderStatusID,a.OrderDetailID,a.TransactionID,a.ComputerID,a.MemberDiscount,a.StaffDiscount,a.CouponDiscount,a.OtherPercentDiscount,a.EachProductOtherDiscount,a.VoucherDiscount,a.PricePromotionDiscount,a.SalePrice,a.TotalRetailPrice,a.TotalPrice,a.Amount,a.MemberPriceGroupID,a.StaffPriceGroupID,a.PromotionPriceID,a.PromotionNPriceID,IF(p.ProductID is NULL,0,p.ProductID) As ProductID,IF(p.ProductName is NULL,a.OtherFoodName,p.ProductName) As ProductName,IF(p.ProductCode is NULL,'-',p.ProductCode) As ProductCode from DummyTran a left outer join products p ON a.ProductID=p.ProductID where a.TransactionStatusID=2 AND a.ReceiptID>0 " & _
            " AND (a.MemberDiscount<>0 OR a.StaffDiscount<>0 OR a.CouponDiscount<>0 OR a.OtherPercentDiscount<>0 OR a.EachProductOtherDiscount<>0 OR a.VoucherDiscount<>0 OR a.PricePromotionDiscount<>0 OR (a.PromotionNpriceID>0 AND a.OrderStatusID=5) OR (a.PromotionPriceID > 0 AND (a.TotalRetailPrice-a.TotalPrice) > 0))" & strWh
        objDB.sqlExecute("insert into DummyPromotionDiscount " & sSQL, objCnn)


        dt2 = objDB.List("select count(*),ShopID,OrderStatusID,OrderDetailID,TransactionID,ComputerID,MemberDiscount,StaffDiscount,CouponDiscount,OtherPercentDiscount,EachProductOtherDiscount,VoucherDiscount,PricePromotionDiscount,SalePrice,TotalRetailPrice,TotalPrice,Amount,MemberPriceGroupID,StaffPriceGroupID,PromotionPriceID,PromotionNPriceID,ProductID,ProductName,ProductCode from DummyPromotionDiscount group by ShopID,OrderDetailID,TransactionID,ComputerID", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)
        objDB.sqlExecute("create table DummyPromotionDiscountSummary (ShopID int, PromotionID int, ProductID int, ProductCode varchar(255), ProductName varchar(255), Amount decimal(18,4), PricePerUnit decimal(18,4), Discount decimal(18,4) )", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountBill", objCnn)
        objDB.sqlExecute("create table DummyPromotionDiscountBill (ShopID int, PromotionID int, TotalBill int )", objCnn)

        ProductCode = "8"
        TotalPrice = 0
        ' Each discount type below adds its own summary row. A line with both a member and a staff
        ' discount therefore appears twice, once under each price group. PricePerUnit is retail
        ' total over quantity, e.g. 150 / 3 = 50.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,MemberPriceGroupID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,MemberDiscount from DummyPromotionDiscount where MemberPriceGroupID<>0", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,StaffPriceGroupID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,StaffDiscount from DummyPromotionDiscount where StaffPriceGroupID<>0", objCnn)
        ' Coupon (TypeID 4) and voucher (TypeID 5) discounts take their promotion id from
        ' DummyPromotionPayByVoucher, matched on the TransactionID and ComputerID pair. A line is
        ' inserted once for each matching voucher row of that type.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,PriceGroupID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,CouponDiscount from DummyPromotionDiscount a, DummyPromotionPayByVoucher b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TypeID=4 AND CouponDiscount<>0", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,PriceGroupID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,VoucherDiscount from DummyPromotionDiscount a, DummyPromotionPayByVoucher b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TypeID=5 AND VoucherDiscount<>0", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,PromotionNPriceID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,PricePromotionDiscount from DummyPromotionDiscount where PromotionNPriceID<>0 AND PricePromotionDiscount<>0", objCnn)
        ' For price promotions the discount is retail total minus charged total, e.g. 150 - 120 =
        ' 30.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,PromotionPriceID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,(TotalRetailPrice-TotalPrice) from DummyPromotionDiscount where PromotionPriceID<>0", objCnn)
        ' N-price lines with OrderStatusID 5 record their full retail-minus-charged gap, in
        ' addition to any PricePromotionDiscount row added above.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,PromotionNPriceID,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,(TotalRetailPrice-TotalPrice) from DummyPromotionDiscount where PromotionNPriceID<>0 AND OrderStatusID=5", objCnn)
        ' Manual percentage and per-product discounts are summed under PromotionID 0. The name
        ' lookups later show that id as 'Other Discount (Manual)' when PromotionPriceGroup has no
        ' row for it.
        objDB.sqlExecute("insert into DummyPromotionDiscountSummary (ShopID,PromotionID,ProductID,ProductCode,ProductName,Amount,PricePerUnit,Discount) select ShopID,0,ProductID,ProductCode,ProductName,Amount,TotalRetailPrice/Amount,(OtherPercentDiscount+EachProductOtherDiscount) from DummyPromotionDiscount where OtherPercentDiscount<>0 OR EachProductOtherDiscount<>0", objCnn)
        ' Bill counts follow the same per-type split as the summary rows. A bill is counted as a
        ' distinct TransactionID and ComputerID pair per shop and promotion.
        objDB.sqlExecute("insert into DummyPromotionDiscountBill (ShopID,PromotionID,TotalBill) select ShopID,MemberPriceGroupID,count(distinct TransactionID,ComputerID ) from DummyPromotionDiscount where MemberPriceGroupID<>0 group by ShopID,MemberPriceGroupID", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountBill (ShopID,PromotionID,TotalBill) select ShopID,StaffPriceGroupID,count(distinct TransactionID,ComputerID ) from DummyPromotionDiscount where StaffPriceGroupID<>0 group by ShopID,StaffPriceGroupID", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountBill (ShopID,PromotionID,TotalBill) select ShopID,PriceGroupID,count(distinct a.TransactionID,a.ComputerID) from DummyPromotionDiscount a, DummyPromotionPayByVoucher b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TypeID=4 AND CouponDiscount<>0 group by ShopID,PriceGroupID", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountBill (ShopID,PromotionID,TotalBill) select ShopID,PriceGroupID,count(distinct a.TransactionID,a.ComputerID) from DummyPromotionDiscount a, DummyPromotionPayByVoucher b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TypeID=5 AND VoucherDiscount<>0 group by ShopID,PriceGroupID", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountBill (ShopID,PromotionID,TotalBill) select ShopID,PromotionNPriceID,count(distinct TransactionID,ComputerID) from DummyPromotionDiscount where PromotionNPriceID<>0 AND PricePromotionDiscount<>0 group by ShopID,PromotionNPriceID", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountBill (ShopID,PromotionID,TotalBill) select ShopID,PromotionPriceID,count(distinct TransactionID,ComputerID) from DummyPromotionDiscount where PromotionPriceID<>0 group by ShopID,PromotionPriceID", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountBill (ShopID,PromotionID,TotalBill) select ShopID,PromotionNPriceID,count(distinct TransactionID,ComputerID) from DummyPromotionDiscount where PromotionNPriceID<>0 AND OrderStatusID=5 group by ShopID,PromotionNPriceID", objCnn)
        objDB.sqlExecute("insert into DummyPromotionDiscountBill (ShopID,PromotionID,TotalBill) select ShopID,0,count(distinct TransactionID,ComputerID) from DummyPromotionDiscount where OtherPercentDiscount<>0 OR EachProductOtherDiscount<>0 group by ShopID", objCnn)
        ' The promotion filter runs after both tables are complete, so summary rows and bill
        ' counts are narrowed together. One parameterised command holds both DELETE statements,
        ' and a PromotionID of zero or less keeps every promotion, including the manual id 0.
        If PromotionID > 0 Then
            Dim PromotionFilter As New MySqlCommand("delete from DummyPromotionDiscountSummary where PromotionID<>@PromotionID; delete from DummyPromotionDiscountBill where PromotionID<>@PromotionID", objCnn)
            PromotionFilter.Parameters.AddWithValue("@PromotionID", PromotionID)
            PromotionFilter.ExecuteNonQuery()
        End If
        ' Adds the per-shop bill counts into one total per promotion. A bill using two promotions
        ' is counted once under each.
        BillData = objDB.List("select SUM(TotalBill) As TotalBill,PromotionID from DummyPromotionDiscountBill group by PromotionID", objCnn)


        ' Groups by promotion and by product group code with any 'TW:' prefix removed. Lines
        ' without a product group fall under '-'. TotalPrice rebuilds the retail value from
        ' quantity times unit price, e.g. 3 × 50 = 150.
        sSQL = "select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,IF(pg.ProductGroupCode is NULL,'-',REPLACE(pg.ProductGroupCode,'TW:','')) As ProductGroupCode,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join Products p ON a.ProductID=p.ProductID left outer join  " & _
        "ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID,REPLACE(pg.ProductGroupCode,'TW:',''),b.PromotionPriceName order by pg.ProductGroupCode,a.PromotionID"
        PromotionData = objDB.List(sSQL, objCnn)

        ' Lists the distinct stripped group codes present in the summary and joins them to their
        ' names. The UNION adds a '-' row named 'No Group' so that ungrouped lines still get a
        ' name.
        sSQL = "select aa.ProductGroupCode,pg1.ProductGroupName from (select IF(pg.ProductGroupCode is NULL,'-',REPLACE(pg.ProductGroupCode,'TW:','')) As ProductGroupCode,count(*) from DummyPromotionDiscountSummary a left outer join Products p ON a.ProductID=p.ProductID left outer join  " & _
          "ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by REPLACE(pg.ProductGroupCode,'TW:','')) aa " & _
        "left outer join (select ProductGroupCode,ProductGroupName from ProductGroup UNION select '-' As ProductGroupCode,'No Group' As ProductGroupName) pg1 ON aa.ProductGroupCode=pg1.ProductGroupCode group by aa.ProductGroupCode order by aa.ProductGroupCode"
        GroupData = objDB.List(sSQL, objCnn)

        ' Gives one row per promotion left after filtering, ordered by id, alongside the group
        ' list above.
        sSQL = "select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID order by a.PromotionID"
        SummaryPromotion = objDB.List(sSQL, objCnn)
        Return "Success"
    End Function
#Region "Member Report"
    ''' <summary>
    ''' Counts distinct members per calendar month and, separately, bills and paid amounts for
    ''' member transactions per month. Both results are keyed by SaleMonth and SaleYear.
    ''' </summary>
    Public Function MemberStatByMonth(ByRef MemberData As DataTable, ByRef BillData As DataTable, ByVal ShopID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As String
        Dim strWh As String = ""
        Dim sSQL As String
        If StartDate <> "" And EndDate <> "" Then
            strWh = strWh & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        If ShopID > 0 Then
            strWh = strWh & " AND a.ShopID=" & ShopID.ToString
        End If
        ' Only DocType 8 documents that have a receipt are counted. Every query below reuses this
        ' fragment through the alias a.
        strWh = strWh & " AND a.DocType=8 AND a.ReceiptID>0"
        sSQL = "select count(distinct a.MemberDiscountID) As TotalMember,MONTH(SaleDate) As SaleMonth,YEAR(SaleDate) As SaleYear from OrderTransaction a" & _
            " where MemberDiscountID>0 AND TransactionStatusID=2 " & strWh & " group by MONTH(SaleDate),YEAR(SaleDate)"

        MemberData = objDB.List(sSQL, objCnn)
        ' Here alias a is DummyTranPayment, so the shop, date, DocType and ReceiptID conditions in
        ' strWh are checked against that table's columns. The member condition comes from
        ' OrderTransaction b.
        sSQL = "select count(distinct a.TransactionID,a.ComputerID) As TotalBill,SUM(a.PaidAmount) As TotalPaid,MONTH(a.SaleDate) As SaleMonth,YEAR(a.SaleDate) As SaleYear from DummyTranPayment a, OrderTransaction b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.MemberDiscountID>0 AND a.TransactionStatusID=2 " & strWh & " group by MONTH(a.SaleDate),YEAR(a.SaleDate)"

        BillData = objDB.List(sSQL, objCnn)
    End Function
    ''' <summary>
    ''' Ranks members by the receipt total they paid and returns up to TopData of them. It also
    ''' returns, for those members, the shop or shops they visited most.
    ''' </summary>
    Public Function MemberTopSpenderReport(ByRef MemberData As DataTable, ByRef FavoriteBranch As DataTable, ByVal TopData As Integer, ByVal ShopID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As String
        Dim strWh As String = ""
        Dim sSQL As String
        Dim i As Integer
        Dim strMemberID As String
        Dim NumTemp As String
        If StartDate <> "" And EndDate <> "" Then
            strWh = strWh & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        If ShopID > 0 Then
            strWh = strWh & " AND a.ShopID=" & ShopID.ToString
        End If
        strWh = strWh & " AND a.DocType=8 AND a.ReceiptID>0"
        ' A millisecond timestamp makes the scratch table name unique to this call, so runs
        ' started at different milliseconds never share a table.
        NumTemp = Now.ToString("yyyyMMddHHmmssfff", Globalization.CultureInfo.InvariantCulture)
        sSQL = "select count(distinct a.TransactionID,a.ComputerID) As TotalBill,SUM(b.Amount) As TotalPaid,m.MemberID,m.MemberCode,TRIM(CONCAT(m.MemberFirstName,' ',m.MemberLastName)) As MemberFullName from OrderTransaction a, PayDetail b, Members m" & _
                                    " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.MemberDiscountID=m.MemberID AND a.MemberDiscountID>0 AND a.TransactionStatusID=2 " & strWh & " group by m.MemberID,m.MemberCode,m.MemberFirstName,m.MemberLastName order by SUM(b.Amount) DESC LIMIT 0," & TopData.ToString
        ' This query replaces the previous sSQL, so the ranking uses SUM(ReceiptPayPrice), highest
        ' first. LIMIT 0,TopData returns at most TopData members.
        sSQL = "select count(distinct a.TransactionID,a.ComputerID) As TotalBill,SUM(a.ReceiptPayPrice) As TotalPaid,m.MemberID,m.MemberCode,  TRIM(CONCAT(m.MemberFirstName,' ',m.MemberLastName)) As MemberFullName from OrderTransaction a, Members m" & _
                                    " where a.MemberDiscountID=m.MemberID AND a.MemberDiscountID>0 AND a.TransactionStatusID=2 " & strWh & " group by m.MemberID,m.MemberCode,m.MemberFirstName,m.MemberLastName order by SUM(a.ReceiptPayPrice) DESC LIMIT 0," & TopData.ToString


        MemberData = objDB.List(sSQL, objCnn)
        strMemberID = ""
        ' Joins the ranked member ids into a comma list, e.g. "12,7,30", for the IN clause below.
        For i = 0 To MemberData.Rows.Count - 1
            If i = 0 Then
                strMemberID = MemberData.Rows(i)("MemberID").ToString
            Else
                strMemberID = strMemberID & "," & MemberData.Rows(i)("MemberID").ToString
            End If

        Next
        ' An empty result would leave IN () invalid SQL. Using -1 keeps the query valid and
        ' matches nothing, because only MemberDiscountID > 0 is selected.
        If strMemberID = "" Then strMemberID = "-1"
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMemberTopSpender_" & NumTemp, objCnn)
        objDB.sqlExecute("create table DummyMemberTopSpender_" & NumTemp & " (TotalVisit int , ShopID int, MemberID int, ShopName varchar(200))", objCnn)
        ' Counts visits per shop for each top member, taking the shop name from ProductLevel on
        ' ShopID = ProductLevelID. The filters are the same as those used for the ranking.
        sSQL = "select count(*) As TotalVisit,a.ShopID,a.MemberDiscountID As MemberID,pl.ProductLevelName As ShopName from ordertransaction a, ProductLevel pl" & _
                                    " where a.ShopID=pl.ProductlevelID AND a.MemberDiscountID>0 AND a.TransactionStatusID=2 " & strWh & " AND a.MemberDiscountID IN (" & strMemberID & ") group by a.ShopID,a.MemberDiscountID,pl.ProductLevelName"
        objDB.sqlExecute("insert into DummyMemberTopSpender_" & NumTemp & " (TotalVisit,ShopID,MemberID,ShopName) " & sSQL, objCnn)


        ' Keeps each member's rows whose visit count equals that member's maximum. A tie returns
        ' several rows, e.g. 5 visits at two shops gives both shops.
        FavoriteBranch = objDB.List("select a.* from (select max(TotalVisit) As MaxVisit,MemberID from DummyMemberTopSpender_" & NumTemp & " group by MemberID) aa, DummyMemberTopSpender_" & NumTemp & " a where aa.MaxVisit=a.TotalVisit AND aa.MemberID=a.MemberID", objCnn)
        ' The scratch table is dropped once FavoriteBranch has been read, so it does not persist
        ' between calls.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMemberTopSpender_" & NumTemp, objCnn)

    End Function
    ''' <summary>
    ''' ReportType -10 groups members by shop and -9 groups them by age band. Any other value is
    ''' used directly as a user-defined field id (UDDID). Each grouping returns member count, bill
    ''' count and total paid.
    ''' </summary>
    Public Function MemberStatistics(ByRef dtTable As DataTable, ByVal ReportType As Integer, ByVal ShopID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As String
        Dim strWh As String = ""
        Dim sSQL As String

        If StartDate <> "" And EndDate <> "" Then
            strWh = strWh & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        If ShopID > 0 Then
            strWh = strWh & " AND a.ShopID=" & ShopID.ToString
        End If
        strWh = strWh & " AND a.DocType=8 AND a.ReceiptID>0"


        If ReportType = -10 Then 'Shop

            ' Member and bill counts per shop are left-joined to payment totals per shop. The shop
            ' name, code and ordering come from DummyTranPayment, so a shop with no payment rows
            ' gets NULL for these.
            sSQL = "select * from (select count(distinct a.MemberDiscountID) As TotalMember,count(distinct a.TransactionID,a.ComputerID) As TotalBill,ShopID from ordertransaction a where a.TransactionStatusID=2 AND a.MemberDiscountID>0 " & strWh & " group by a.ShopID) aa left outer join (select a.ShopID,b.ShopName As DisplayName,b.ShopCode,b.ShopOrdering,SUM(PaidAmount) As TotalPaid from OrderTransaction a, DummyTranPayment b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.TransactionStatusID=2 AND a.MemberDiscountID>0 " & strWh & " group by a.ShopID,b.ShopName,b.ShopCode,b.ShopOrdering) bb ON aa.ShopID=bb.ShopID order by ShopOrdering,ShopCode"
        ElseIf ReportType = -9 Then 'Age Group
            ' Age is the current year minus the birth year, ignoring the birth month. Members with
            ' no matching row in MemberAgeGroupForReport fall into GroupID 0, named 'N/A'. The
            ' same member subquery is repeated on the payment side so both halves group
            ' identically.
            sSQL = "select * from (select count(distinct a.MemberDiscountID) As TotalMember,count(distinct a.TransactionID,a.ComputerID) As TotalBill,m.GroupID,m.DisplayName from ordertransaction a, " & _
                "(select m.MemberID,IF(b.GroupID is NULL,0,b.GroupID) As GroupID,IF(b.Age is NULL,0,b.Age) As MemberAge,IF(b.GroupName is NULL,'N/A',b.GroupName) As DisplayName from Members m left outer join MemberAgeGroupForReport b ON (YEAR(NOw())-YEAR(m.MemberBirthDay))=b.Age) m where a.MemberDiscountID=m.MemberID AND a.TransactionStatusID=2 AND a.MemberDiscountID>0 " & strWh & _
                " group by m.GroupID,m.DisplayName) aa left outer join (select m.GroupID,SUM(PaidAmount) As TotalPaid from OrderTransaction a, DummyTranPayment b,(select m.MemberID,IF(b.GroupID is NULL,0,b.GroupID) As GroupID,IF(b.Age is NULL,0,b.Age) As MemberAge,IF(b.GroupName is NULL,'N/A',b.GroupName) As DisplayName from Members m left outer join MemberAgeGroupForReport b ON (YEAR(NOw())-YEAR(m.MemberBirthDay))=b.Age) m where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.MemberDiscountID=m.MemberID AND a.TransactionStatusID=2 AND a.MemberDiscountID>0 " & strWh & _
                " group by m.GroupID) bb ON aa.GroupID=bb.GroupID order by aa.GroupID"
        Else 'Userdefine
            ' Values come from UserDefineValue rows for members (MemberOrStaff 1) under the UDDID
            ' given by ReportType. Members with no value fall under OptionID 0, named 'N/A'. On
            ' the payment side, transactions without payment rows add NULL, which SUM ignores.
            sSQL = "select * from (select count(distinct a.MemberDiscountID) As TotalMember,count(distinct a.TransactionID,a.ComputerID) As TotalBill,IF(b.OptionID is NULL,0,b.OptionID) As OptionID,IF(c.OptionName is NULL,'N/A',c.OptionName) As DisplayName from ordertransaction a left outer join UserDefineValue b ON a.MemberDiscountID=b.MemberStaffID AND b.MemberOrStaff=1 AND b.UDDID=" & ReportType.ToString & " left outer join UserDefineOption c ON b.UDDID=c.UDDID AND b.OptionID=c.OptionID where a.TransactionStatusID=2 AND a.MemberDiscountID>0 " & strWh & " group by b.OptionID,c.OptionName) aa left outer join (select IF(OptionID is NULL,0,OptionID) As OptionID,SUM(PaidAmount) As TotalPaid " & _
                "from OrderTransaction a left outer join DummyTranPayment b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join UserDefineValue c ON a.MemberDiscountID=c.MemberStaffID AND c.MemberOrStaff=1 AND c.UDDID=" & ReportType.ToString & " where a.TransactionStatusID=2 AND a.MemberDiscountID>0 " & strWh & _
                " group by OptionID) bb ON aa.OptionID=bb.OptionID order by aa.OptionID"
        End If

        dtTable = objDB.List(sSQL, objCnn)
    End Function
#End Region
End Class
