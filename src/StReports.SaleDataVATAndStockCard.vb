Imports System.Data.SqlClient
Imports BackOfficeClass
Imports POSMySQL.GlobalConst
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports CostingClassMySQL5

Imports MySql.Data.MySqlClient

Partial Public Class StReports
#Region "Shared Variables"

#End Region

    ''' <summary>
    ''' Rebuilds two scratch tables from live data on every call: DummyTran holds one row per order
    ''' detail with its transaction, discount, shop and product data, and DummyTranPayment holds one
    ''' row per payment with its pay type settings. The result is True whenever the method reaches
    ''' its end, because the results of the sqlExecute calls are not checked.
    ''' </summary>
    Public Function GenSaleData(ByVal objCnn As MySqlConnection) As Boolean
        ' Both tables are dropped before they are created, so a table left by an earlier run
        ' cannot make the create statements collide, and each call starts from empty tables.
        objDB.sqlExecute("drop table if exists DummyTran", objCnn)
        objDB.sqlExecute("drop table if exists DummyTranPayment", objCnn)
        ' The insert below has no column list, so these columns must stay in the same order as its
        ' select list. LinkIndex serves joins on TransactionID plus ComputerID, while DateIndex
        ' and ShopDateIndex serve date and shop-by-date filters.
        objDB.sqlExecute("create table DummyTran (ShopID int, ShopCode varchar(100),ShopName varchar(100), ShopOrdering smallint, TransactionID int, ComputerID int, OrderDetailID int, SaleDate datetime, DocType int, ReceiptID int, ReceiptMonth tinyint, ReceiptYear smallint, SessionID int, CloseComputerID int, OpenTime datetime, CloseTime datetime, VoidTime datetime, OpenStaffID int, PaidStaffID int, VoidStaffID int, VoidReason text, TransactionStatusID int, TransactionVatable decimal(18,4), TransactionVAT decimal(18,4),TransactionExcludeVAT decimal(18,4),ServiceCharge decimal(18,4),ServiceChargeVAT decimal(18,4),OtherAmountDiscount decimal(18,4),VATType tinyint, NoCustomer smallint, ProductID int, OtherFoodName varchar(50), ProductSetType smallint, OrderStatusID smallint, Amount decimal(18,4),Price decimal(18,4),RetailPrice decimal(18,4),SalePrice decimal(18,4),TotalPrice decimal(18,4), TotalRetailPrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4),MemberDiscountID int(11),MemberPriceDiscountID int(11),StaffDiscountID int(11),CouponDiscountID int(11),CouponDiscountTypeID int(11),MemberPriceGroupID int(11),StaffPriceGroupID int(11),TableID int(11), PromotionPriceID int, PromotionNPriceID int, ProductCode varchar(100), ProductName varchar(255), ProductDeptCode varchar(100), ProductDeptName varchar(255), ProductGroupCode varchar(100), ProductGroupName varchar(255), KEY LinkIndex (TransactionID,ComputerID), KEY DateIndex (SaleDate), KEY ShopDateIndex (ShopID,SaleDate))", objCnn)
        ' The payment table repeats the transaction header columns of DummyTran, so a payment row
        ' can be filtered by shop and date without joining back.
        objDB.sqlExecute("create table DummyTranPayment (ShopID int, ShopCode varchar(100),ShopName varchar(100), ShopOrdering smallint, TransactionID int, ComputerID int, PayDetailID int, SaleDate datetime, DocType int, ReceiptID int, ReceiptMonth tinyint, ReceiptYear smallint, SessionID int, CloseComputerID int, OpenTime datetime, CloseTime datetime, VoidTime datetime, OpenStaffID int, PaidStaffID int, VoidStaffID int, VoidReason text, TransactionStatusID int, TransactionVatable decimal(18,4), TransactionVAT decimal(18,4),TransactionExcludeVAT decimal(18,4),ServiceCharge decimal(18,4),ServiceChargeVAT decimal(18,4),OtherAmountDiscount decimal(18,4), NoCustomer smallint, PayTypeID int, PaidAmount decimal(18,4), PayTypeName varchar(100), PayTypeOrdering smallint, PaymentVAT decimal(18,4), IsSale tinyint, IsVAT tinyint, IsOtherReceipt tinyint, IsPrepaid tinyint, PrepaidDiscountPercent decimal(10,4),PaidByName varchar(100), KEY LinkIndex (TransactionID,ComputerID), KEY DateIndex (SaleDate), KEY ShopDateIndex (ShopID,SaleDate))", objCnn)
        ' An order detail is copied only if it has an orderdiscountdetail row and its shop has a
        ' ProductLevel row, because those are inner joins. Product, department and group are outer
        ' joined, so a missing product leaves those name and code columns null. The shop code,
        ' name and ordering come from the ProductLevel row whose ID equals ShopID.
        objDB.sqlExecute("insert into DummyTran " & _
        "select a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder,a.TransactionID,a.ComputerID,b.OrderDetailID,a.SaleDate,a.DocType,a.ReceiptID,ReceiptMonth , ReceiptYear , SessionID , CloseComputerID , OpenTime , CloseTime , VoidTime , OpenStaffID , PaidStaffID , a.VoidStaffID , VoidReason ,a.TransactionStatusID,a.TransactionVatable,a.TransactionVAT,a.TransactionExcludeVAT,a.ServiceCharge,a.ServiceChargeVAT,a.OtherAmountDiscount,b.VATType,NoCustomer,b.ProductID,b.OtherFoodName,b.ProductSetType,b.OrderStatusID,b.Amount,Price,RetailPrice,SalePrice,TotalPrice,TotalRetailPrice,MemberDiscount,StaffDiscount,CouponDiscount,VoucherDiscount,c.OtherPercentDiscount,EachProductOtherDiscount,PricePromotionDiscount,MemberDiscountID,MemberPriceDiscountID,StaffDiscountID,CouponDiscountID,CouponDiscountTypeID,MemberPriceGroupID,StaffPriceGroupID,TableID,b.PromotionPriceID,b.PromotionNPriceID,p.ProductCode,p.ProductName,pd.ProductDeptCode,pd.ProductDeptName,pg.ProductGroupCode,pg.ProductGroupName " & _
        "from (ordertransaction a, orderdetail b, orderdiscountdetail c, ProductLevel pl) left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
        "where a.TransactionID=b.transactionid and a.ComputerID=b.ComputerID  and b.OrderDetailID=c.OrderDetailID and b.ComputerID=c.ComputerID and b.TransactionID=c.TransactionID and a.ShopID=pl.ProductLevelID ", objCnn)
        ' A payment is copied only when its PayTypeID matches a PayType row. Columns land by
        ' position, so d.Amount fills PaidAmount and e.PayType fills PayTypeName.
        objDB.sqlExecute("insert into DummyTranPayment " & _
            "select a.ShopID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder,a.TransactionID,a.ComputerID,d.PayDetailID,a.SaleDate,a.DocType,a.ReceiptID,ReceiptMonth , ReceiptYear , SessionID , CloseComputerID , OpenTime , CloseTime , VoidTime , OpenStaffID , PaidStaffID , a.VoidStaffID , VoidReason ,a.TransactionStatusID,a.TransactionVatable,a.TransactionVAT,a.TransactionExcludeVAT,a.ServiceCharge,a.ServiceChargeVAT,a.OtherAmountDiscount,NoCustomer,d.PayTypeID,d.Amount,e.PayType,e.PayTypeOrdering,d.PaymentVAT,e.IsSale,e.IsVAT,e.IsOtherReceipt,e.IsPrepaid,d.PrepaidDiscountPercent,d.PaidByName " & _
            "from ordertransaction a, ProductLevel pl, PayDetail d, PayType e where a.ShopID=pl.ProductLevelID and a.TransactionID=d.TransactionID and a.ComputerID=d.ComputerID AND d.PayTypeID=e.TypeID ", objCnn)

        Return True
    End Function

    ''' <summary>
    ''' Returns receipt number ranges and VAT totals per closing computer. ShopID 0 groups by shop
    ''' and computer, and any other ShopID groups by SaleDate and computer. StartDate and EndDate
    ''' are pasted into the SQL as they are, so each must already be a complete SQL date literal.
    ''' </summary>
    Public Function SaleVATReports(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SQLstr As String = ""
        Dim dt As DataTable
        Dim VATQuery As String
        ' A positive ShopID restricts both the inner range query and the outer totals query. A
        ' ShopID of 0 adds no shop filter.
        If ShopID > 0 Then SQLstr = SQLstr & " AND a.ShopID IN (" & ShopID.ToString & ")"
        ' The date filter is added only when both dates are given. The range is half-open: a row
        ' dated exactly at EndDate is excluded.
        If StartDate <> "" And EndDate <> "" Then
            SQLstr = SQLstr & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' The DocType filter is appended after the optional filters and always applies, because
        ' SQLstr is used by both the subquery and the outer query.
        SQLstr = SQLstr & " AND a.DocType=8"
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMinMaxTran", objCnn)
        If ShopID = 0 Then
            ' For all shops, the per shop and per computer minimum and maximum receipt values are
            ' also stored in DummyMinMaxTran. That table is dropped again before the method
            ' returns.
            objDB.sqlExecute("create table DummyMinMaxTran (ShopID int,ComputerID int, MinID int, MinMonth int, MinYear int, MaxID int, MaxMonth int, MaxYear int)", objCnn)
            VATQuery = "select a.ShopID,a.CloseComputerID,MIN(a.ReceiptID) AS ReceiptID,MIN(a.ReceiptMonth) AS ReceiptMonth,MIN(a.ReceiptYear) AS ReceiptYear,MAX(a.ReceiptID) AS MaxReceiptID,MAX(a.ReceiptMonth) AS MaxReceiptMonth,MAX(a.ReceiptYear) AS MaxReceiptYear From OrderTransaction a WHERE a.ReceiptID > 0 " & SQLstr & " group by a.ShopID,a.CloseComputerID"
            objDB.sqlExecute("insert into DummyMinMaxTran " & VATQuery, objCnn)
            ' The inner subquery e has no TransactionStatusID filter, so the receipt range spans
            ' receipts of every status, while the sums cover only status 2. Each row is rounded to
            ' 2 places before summing, so two rows of 10.004 give 20.00, not 20.01. The dt.LangID
            ' condition sits in WHERE, so rows without a matching DocumentType are dropped despite
            ' the left join.
            VATQuery = "select a.ShopID,pl.ProductLevelName AS ShopName,a.CloseComputerID AS ComputerID,t.RegistrationNumber,e.ReceiptID,e.ReceiptMonth,e.ReceiptYear,e.MaxReceiptID,e.MaxReceiptMonth,e.MaxReceiptYear,DocumentTypeHeader,SUM(Round(a.TransactionVatable,2)) AS TransactionVatable,SUM(Round(a.TransactionVAT,2)) AS TransactionVAT" & _
            " from ordertransaction a inner join (select a.ShopID,a.CloseComputerID As ComputerID,MIN(a.ReceiptID) AS ReceiptID,MIN(a.ReceiptMonth) AS ReceiptMonth,MIN(a.ReceiptYear) AS ReceiptYear,MAX(a.ReceiptID) AS MaxReceiptID,MAX(a.ReceiptMonth) AS MaxReceiptMonth,MAX(a.ReceiptYear) AS MaxReceiptYear From OrderTransaction a WHERE a.ReceiptID > 0 " & SQLstr & " group by a.ShopID,a.CloseComputerID) e ON a.ShopID=e.ShopID AND a.CloseComputerID=e.ComputerID" & _
            " inner join ComputerName t ON a.CloseComputerID=t.ComputerID inner join ProductLevel pl ON a.ShopID=pl.ProductLevelID left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " & _
            " where a.TransactionStatusID=2 AND a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & SQLstr & " group by a.ShopID,pl.ProductLevelName,a.CloseComputerID,t.RegistrationNumber Order By a.ShopID,a.CloseComputerID"
        Else
            ' For a single shop no shop name or ProductLevel join is needed. Rows are grouped by
            ' SaleDate instead, so one receipt range and one set of totals is produced per
            ' SaleDate value and computer.
            VATQuery = "select a.SaleDate,a.CloseComputerID AS ComputerID,t.RegistrationNumber,e.ReceiptID,e.ReceiptMonth,e.ReceiptYear,e.MaxReceiptID,e.MaxReceiptMonth,e.MaxReceiptYear,DocumentTypeHeader,SUM(Round(a.TransactionVatable,2)) AS TransactionVatable,SUM(Round(a.TransactionVAT,2)) AS TransactionVAT" & _
            " from ordertransaction a inner join (select a.SaleDate,a.CloseComputerID AS ComputerID,MIN(a.ReceiptID) AS ReceiptID,MIN(a.ReceiptMonth) AS ReceiptMonth,MIN(a.ReceiptYear) AS ReceiptYear,MAX(a.ReceiptID) AS MaxReceiptID,MAX(a.ReceiptMonth) AS MaxReceiptMonth,MAX(a.ReceiptYear) AS MaxReceiptYear From OrderTransaction a WHERE a.ReceiptID > 0 " & SQLstr & " group by a.SaleDate,a.CloseComputerID) e ON a.SaleDate=e.SaleDate AND a.CloseComputerID=e.ComputerID" & _
            " inner join ComputerName t ON a.CloseComputerID=t.ComputerID left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " & _
            " where a.TransactionStatusID=2 AND a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & SQLstr & " group by a.SaleDate,a.CloseComputerID,t.RegistrationNumber Order By a.SaleDate,a.CloseComputerID"
        End If

        ' The scratch tables are dropped only after the query has been read into dt.
        dt = objDB.List(VATQuery, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMinMaxTran", objCnn)
        Return dt
    End Function

    ''' <summary>
    ''' Returns rows of Report_Product_List ordered by Ordering. ListID is placed inside IN (...) as
    ''' given, so it must be a comma-separated list, such as 3,5,9. A blank ListID returns every
    ''' row.
    ''' </summary>
    Public Function ReportProductList(ByVal ListID As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim SQLstr As String = ""
        Dim dt As DataTable
        Dim sqlstr1 As String

        If Trim(ListID) <> "" Then
            SQLstr = SQLstr & " AND ListID IN (" & ListID & ")"
        End If
        ' The 0=0 term lets the optional filter begin with AND whether or not it is present.
        sqlstr1 = "select * from Report_Product_List where 0=0 " & SQLstr & " order by Ordering"

        dt = objDB.List(sqlstr1, objCnn)
        Return dt

    End Function

    ''' <summary>
    ''' Builds a stock card for one shop and one month. The result is delivered only through the
    ''' ByRef tables: GetData has one row per non-deleted material, groupData lists the
    ''' positive-ordering groups plus a synthetic group 9999, and GroupDataL lists the
    ''' negative-ordering groups. GroupCode and DeptCode are comma lists placed inside IN (...), and
    ''' OrderParam is placed after ORDER BY, so each must already be valid SQL.
    ''' </summary>
    Public Function StockCardReport(ByVal GroupCode As String, ByVal DeptCode As String, ByRef GetData As DataTable, ByRef groupData As DataTable, ByRef GroupDataL As DataTable, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As String
        Dim SQLstr, SQLstr0 As String
        Dim sqlDate, sqlDate2 As String
        Dim tableidx As Integer
        Dim strTime As String
        Dim MM, YY, MM2, YY2 As Integer

        SQLstr = ""
        ' The millisecond timestamp becomes a suffix on the scratch table names, so separate calls
        ' use separate tables. Two calls within the same millisecond would share them.
        strTime = Now.ToString("yyyyMMddHHmmssfff", Globalization.CultureInfo.InvariantCulture)
        If Trim(GroupCode) <> "" Then
            SQLstr = SQLstr & " AND mg.MaterialGroupCode IN (" & GroupCode & ")"
        End If
        If Trim(DeptCode) <> "" Then
            SQLstr = SQLstr & " AND md.MaterialDeptCode IN (" & DeptCode & ")"
        End If
        ' The window runs from the first day of SelMonth to the first day of the next month.
        ' SelMonth 12 of year Y ends at month 1 of Y+1, and SelMonth 5 ends at month 6 of Y.
        If SelMonth = 12 Then
            MM = SelMonth
            YY = SelYear

            MM2 = 1
            YY2 = SelYear + 1
        Else
            MM = SelMonth
            YY = SelYear

            MM2 = SelMonth + 1
            YY2 = SelYear
        End If
        ' The formatted dates are concatenated directly after >= and <, so FormatDate must return
        ' text usable as an SQL date literal.
        sqlDate = DateTimeUtil.FormatDate(1, MM, YY)
        sqlDate2 = DateTimeUtil.FormatDate(1, MM2, YY2)

        ' Five parts are unioned, and every part requires DocumentStatus 2, ProductLevelID equal
        ' to ShopID, LangID 1 and a date in the window. Ordering 0 rows take unsummed amounts from
        ' DocumentTypeID 10. The other parts sum by group and material, splitting group 2 by
        ' FromInvID: FromInvID 1 keeps group 2, and any other value is relabelled group 9999 at
        ' Ordering 35. NetSmallAmount multiplies by MovementInStock, so 5 units with movement -1
        ' give -5.
        SQLstr0 = "(select 0 AS Ordering, 0 AS DocumentTypeGroupID,'Beginning' AS GroupHeader,ProductID As MaterialID,UnitSmallAmount As NetSmallAmount,UnitSmallAmount AS TotalAmount,ProductNetPrice, dt.CalculateStandardProfitLoss " & _
        "FROM document aa, docdetail bb, documenttype dt where aa.DocumentID=bb.DocumentID AND aa.ShopID=bb.ShopID AND aa.DocumentTypeID=10  " & _
        "AND aa.DocumentStatus=2 " & _
        "AND aa.DocumentTypeID=dt.DocumentTypeID AND dt.LangID=1 " & _
        "AND dt.ShopID=aa.ProductLevelID " & _
        "AND aa.ProductLevelID=" & ShopID.ToString & _
        " AND aa.DocumentDate >= " & sqlDate & _
        " AND aa.DocumentDate < " & sqlDate2 & _
        " ) " & _
            "UNION ( " & _
        "select d.Ordering, d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss " & _
        "from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e " & _
        "where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID  " & _
        " AND c.DocumentTypeGroupID = d.DocumentTypeGroupID " & _
        " AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID " & _
        " AND d.Ordering > 0 " & _
        "AND a.DocumentStatus=2 " & _
        "AND a.ProductLevelID=" & ShopID.ToString & _
        " AND e.LangID=1 " & _
        " AND a.DocumentDate >= " & sqlDate & _
        " AND a.DocumentDate < " & sqlDate2 & _
        " AND d.DocumentTypeGroupID<>2 " & _
        "group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID " & _
        "order by d.Ordering " & _
        ") " & _
        "UNION ( " & _
        "select d.Ordering, d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss " & _
        "from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e " & _
        "where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID  " & _
        " AND c.DocumentTypeGroupID = d.DocumentTypeGroupID " & _
        " AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID " & _
        " AND d.Ordering > 0 " & _
        "AND a.DocumentStatus=2 " & _
        "AND a.ProductLevelID=" & ShopID.ToString & _
        " AND e.LangID=1 " & _
        " AND a.DocumentDate >= " & sqlDate & _
        " AND a.DocumentDate < " & sqlDate2 & _
        " AND d.DocumentTypeGroupID=2 " & _
        "AND a.FromInvID=1 " & _
        "group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID " & _
        "order by d.Ordering " & _
        ") " & _
        "UNION ( " & _
        "select d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss " & _
        "from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e " & _
        "where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID  " & _
        " AND c.DocumentTypeGroupID = d.DocumentTypeGroupID " & _
        " AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID " & _
        " AND d.Ordering < 0 " & _
        "AND a.DocumentStatus=2 " & _
        "AND a.ProductLevelID=" & ShopID.ToString & _
        " AND e.LangID=1 " & _
        " AND a.DocumentDate >= " & sqlDate & _
        " AND a.DocumentDate < " & sqlDate2 & _
        " group by d.Ordering,d.DocumentTypeGroupID,d.GroupHeader, ProductID ,CalculateStandardProfitLoss " & _
        "order by d.Ordering " & _
        ") " & _
        "UNION ( " & _
        "select 35 As Ordering, 9999 As DocumentTypeGroupID,'รับโอนจากสาขา' AS GroupHeader, ProductID As MaterialID ,sum(e.MovementInStock*b.UnitSmallAmount) As NetSmallAmount, " & _
        "sum(b.UnitSmallAmount) AS TotalAmount, sum(ProductNetPrice) As ProductNetPrice,e.CalculateStandardProfitLoss " & _
        "from document a, docdetail b, documentTypeGroupValue c, DocumentTypeGroup d, DocumentType e " & _
        "where a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID AND a.DocumentTypeID=c.DocumentTypeID " & _
        "AND c.DocumentTypeGroupID = d.DocumentTypeGroupID AND a.DocumentTypeID=e.DocumentTypeID AND a.ShopID=e.ShopID AND d.Ordering > 0 AND a.DocumentStatus=2 AND a.ProductLevelID=" & ShopID.ToString & _
        "  AND e.LangID=1 AND a.DocumentDate >= " & sqlDate & " AND a.DocumentDate < " & sqlDate2 & _
        "  AND d.DocumentTypeGroupID=2 AND a.FromInvID<>1 group by d.DocumentTypeGroupID, ProductID " & _
        " )"

        ' The scratch table is dropped, created and filled in that order. The insert has no column
        ' list, so the select columns above must match this column order.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyStockCard_" & strTime, objCnn)
        objDB.sqlExecute("create table DummyStockCard_" & strTime & " (Ordering int, DocumentTypeGroupID int, GroupHeader varchar(50), MaterialID int, NetSmallAmount decimal(18,4),TotalAmount decimal(18,4), ProductNetPrice decimal(18,4), CalculateStandardProfitLoss int)", objCnn)
        objDB.sqlExecute("insert into DummyStockCard_" & strTime & " " & SQLstr0, objCnn)
        ' These two indexes match the joins built below: the beginning join on Ordering and
        ' MaterialID, and the per-group joins on DocumentTypeGroupID and MaterialID.
        objDB.sqlExecute("ALTER TABLE dummystockcard_" & strTime & " ADD INDEX OrderingIndex (Ordering,MaterialID);", objCnn)
        objDB.sqlExecute("ALTER TABLE dummystockcard_" & strTime & " ADD INDEX GroupMaterialIndex (DocumentTypeGroupID,MaterialID);", objCnn)

        ' The final query joins a table with this same timestamped name as std and reads its cost
        ' columns, so this call must come before that query runs.
        CostInfo.MaterialStdCost("DummyMaterialStandardCost_For_Stock_" & strTime, SelMonth, SelYear, ShopID, objCnn)

        ' The synthetic row 9999 at Ordering 35 matches the relabelled fifth union part, so
        ' transfers with FromInvID other than 1 get their own column set, sorted between the real
        ' groups by Ordering.
        groupData = objDB.List("select DocumentTypeGroupID,GroupHeader,GroupName,Ordering from DocumentTypeGroup where Ordering > 0 UNION (Select 9999,'รับโอนจากสาขา','รับโอนจากสาขา',35 ) order by Ordering", objCnn)

        Dim sqlstrGetfield As String
        ' Columns suffixed 0 come from the beginning rows, joined as b. The loops below append one
        ' set of four columns per group.
        sqlstrGetfield = "u.UnitSmallName,a.UnitSmallID,a.MaterialID,a.MaterialName,a.MaterialCode,std.TotalPrice,std.TotalAmount,std.BeginningPricePerUnit,std.BeginningAmount,std.RecTotalPrice,std.RecTotalAmount,b.CalculateStandardProfitLoss AS CalculateStandardProfitLoss0,b.NetSmallAmount AS NetSmallAmount0,b.TotalAmount AS TotalAmount0,b.ProductNetPrice AS ProductNetPrice0"
        Dim sqlstrJoin1 As String
        sqlstrJoin1 = " left outer join UnitSmall u ON a.UnitSmallID=u.UnitSmallID left outer join DummyMaterialStandardCost_For_Stock_" & strTime & " std ON a.MaterialID=std.MaterialID left outer join DummyStockCard_" & strTime & " b on a.MaterialID=b.MaterialID AND b.Ordering=0 "
        ' Each group gets its own alias and column suffix. For example, group 4 joins as b4 and
        ' yields NetSmallAmount4 and ProductNetPrice4. The joins are left outer, so a material
        ' with no movement in a group gets nulls in that group's columns instead of being dropped.
        For tableidx = 0 To groupData.Rows.Count - 1
            sqlstrGetfield = sqlstrGetfield & ",b" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString & _
                ",b" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString & _
                ",b" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString & _
                ",b" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString
            sqlstrJoin1 = sqlstrJoin1 & " left outer join DummyStockCard_" & strTime & " b" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString & ".MaterialID AND b" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & groupData.Rows(tableidx)("DocumentTypeGroupID").ToString
        Next
        ' Negative-ordering groups are added with the same alias and suffix pattern. Their IDs
        ' come from rows with Ordering below 0, apart from the positive-ordering IDs used above.
        GroupDataL = objDB.List("select * from DocumentTypeGroup where Ordering < 0 order by Ordering", objCnn)
        For tableidx = 0 To GroupDataL.Rows.Count - 1
            sqlstrGetfield = sqlstrGetfield & ",b" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString & ".CalculateStandardProfitLoss AS CalculateStandardProfitLoss" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString & _
                ",b" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString & ".NetSmallAmount As NetSmallAmount" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString & _
                ",b" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString & ".TotalAmount AS TotalAmount" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString & _
                ",b" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString & ".ProductNetPrice AS ProductNetPrice" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString
            sqlstrJoin1 = sqlstrJoin1 & " left outer join DummyStockCard_" & strTime & " b" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString & " on a.MaterialID=b" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString & ".MaterialID AND b" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString & ".DocumentTypeGroupID=" & GroupDataL.Rows(tableidx)("DocumentTypeGroupID").ToString
        Next

        ' Materials is the driving table, so every material with deleted 0 appears even without
        ' any documents. The group and department filters apply here through md and mg.
        SQLstr0 = "select " & sqlstrGetfield & " from Materials a left outer join MaterialDept md ON a.MaterialDeptID=md.MaterialDeptID left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID " & sqlstrJoin1 & " where a.deleted=0 " & SQLstr & " order by " & OrderParam
        GetData = objDB.List(SQLstr0, objCnn)

        ' Both timestamped scratch tables are dropped only after GetData has been read.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyStockCard_" & strTime, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCost_For_Stock_" & strTime, objCnn)
        ' The return value carries nothing, so callers must read GetData, groupData and
        ' GroupDataL.
        Return Nothing
    End Function

End Class
