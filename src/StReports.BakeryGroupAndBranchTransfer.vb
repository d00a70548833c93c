Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports BackOfficeClass.Configuration.CPreferences
Imports CostingClassMySQL5
Imports BackOfficeClass.GroupContainer
Imports BackOfficeClass.TransactionSummary
Imports POSMySQL.PosTransaction


Partial Public Class StReports

#Region "Sale Report By Bakery Group"

    ''' <summary>
    ''' Returns sales of bakery departments for one new-group type, either per shop or summed over
    ''' all shops, read from DummyTran. A work table maps bakery department codes to their names and
    ''' price text. VATTotal and GraphData are never touched, and outputString and grandTotal are
    ''' only reset at the end, so callers get their figures from the returned table alone.
    ''' </summary>
    Public Function SaleReportBakeryGroup(ByVal AllShopSum As Boolean, ByVal NewGroupTypeID As Integer, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim Str_CriteriaForDetail As String = ""
        Dim Str_CriteriaForVoid As String = ""
        Dim Query_String As String
        Dim return_DT As DataTable

        ' VB's And evaluates both sides, and the single-transaction filter applies only when both
        ' IDs are positive, so TransactionID 5 with ComputerID 0 filters nothing.
        If TransactionID > 0 And ComputerID > 0 Then
            Str_CriteriaForDetail &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        ' A positive ShopID limits the detail rows to that one shop; 0 or a negative value keeps
        ' every shop.
        If ShopID > 0 Then
            Str_CriteriaForDetail = Str_CriteriaForDetail & " AND a.ShopID IN (" & ShopID.ToString & ")"
            Str_CriteriaForVoid = Str_CriteriaForVoid & " AND ShopID IN (" & ShopID.ToString & ")"
        End If

        ' StartDate and EndDate are pasted into the SQL as they are, so the caller must pass them
        ' already quoted as SQL date literals. The range includes StartDate and excludes EndDate,
        ' and if either one is empty no date filter is added.
        If StartDate <> "" And EndDate <> "" Then
            Str_CriteriaForDetail = Str_CriteriaForDetail & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            Str_CriteriaForVoid = Str_CriteriaForVoid & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
        End If

        If Trim(Str_CriteriaForVoid) = "" Then
            Str_CriteriaForVoid = " AND 0=1"
        End If

        ' *** Main Query *** 
        Dim GroupByString As String = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        'Generate temporary table name
        Dim TempTblName() As String = New String() {Now.Year.ToString, Now.Month.ToString, Now.Day.ToString, Now.Hour.ToString, Now.Minute.ToString, Now.Second.ToString, Now.Millisecond.ToString}
        ' The suffix joins the current year, month, day, hour, minute, second and millisecond with
        ' no separators, so each call builds its own DummyBakeryDept_ table rather than sharing
        ' one fixed name.
        Dim TempTableName As String = String.Concat(TempTblName)

        ' Dropping first lets the create that follows succeed even when a table of that name is
        ' still present.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyBakeryDept_" & TempTableName, objCnn)
        objDB.sqlExecute("create table DummyBakeryDept_" & TempTableName & " (BakeryDeptCode varchar(50), BakeryDeptName varchar(100), BakeryDeptPrice varchar(10))", objCnn)

        ' Only departments of product groups at ProductLevelID 2 whose code contains C are mapped.
        ' BakeryDeptPrice is the department name with the text BAKERY removed and trimmed, so a
        ' department named BAKERY 25 gives 25. MySQL REPLACE matches case, so a lower-case bakery
        ' stays in the text.
        Dim tmpBakeryDeptQuery As String = "select pd.ProductDeptCode,pd.ProductDeptName,TRIM(Replace(ProductDeptName,'BAKERY','')) AS BakeryDeptPrice  from ProductGroup pg, ProductDept pd where pg.ProductGroupID=pd.ProductGroupID AND pg.ProductLevelID=2 AND pd.ProductDeptCode LIKE '%C%'"
        objDB.sqlExecute("insert into DummyBakeryDept_" & TempTableName & " " & tmpBakeryDeptQuery, objCnn)

        ' And binds tighter than Or, so this reads as (AllShopSum False and ShopID 0) or ShopID
        ' positive, which gives per-shop rows. The all-shops summary runs only when ShopID is not
        ' positive and either AllShopSum is True or ShopID is negative, for example AllShopSum
        ' True with ShopID 0.
        If AllShopSum = False And ShopID = 0 Or ShopID > 0 Then
            ' Groups by shop and bakery department. The WHERE test on pg.ProductNewGroupID turns
            ' the left joins up to ProductNewGroup into required matches, while lines with no
            ' bakery mapping still appear with empty bk columns. TotalRetailPrice counts the
            ' retail price for set types 0 and up, the sale price for type -4 and nothing
            ' otherwise. The ProductDeptCode column carries BakeryDeptPrice and is sorted as text,
            ' so 100 comes before 25.
            Query_String = "SELECT bk.BakeryDeptPrice AS ProductDeptCode,pl.ProductLevelCode As ProductGroupCode, bk.BakeryDeptName AS ProductDeptName,pl.ProductLevelName AS ProductGroupName,SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice,SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount" & _
                       " FROM DummyTran a" & _
                       " left outer join Products p ON a.ProductID=p.ProductID" & _
                       " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
                       " left outer join ProductNewGroupMapping pm ON pd.ProductDeptCode=pm.ProductDeptCode" & _
                       " left outer join ProductNewGroup pg ON pm.ProductNewGroupID=pg.ProductNewGroupID" & _
                       " left outer join DummyBakeryDept_" & TempTableName & " bk ON pd.ProductDeptCode=bk.BakeryDeptCode" & _
                       " left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID" & _
                       " WHERE TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3,-6) AND OrderStatusID IN (1,5) AND pg.ProductNewGroupID=2 AND pg.ProductNewGroupType=" & NewGroupTypeID.ToString & " " & Str_CriteriaForDetail & _
                       " group by pl.ProductLevelID,pg.ProductNewGroupCode, bk.BakeryDeptName,pl.ProductLevelName,bk.BakeryDeptPrice order by pl.ProductLevelOrder,bk.BakeryDeptPrice"
        Else
            ' Uses the same filters and sums as the per-shop query but leaves out the ProductLevel
            ' join, so all shops fold into one row per bakery department under the fixed labels
            ' '-' and Summary for All Shops.
            Query_String = "SELECT bk.BakeryDeptPrice AS ProductDeptCode,'-' As ProductGroupCode, bk.BakeryDeptName AS ProductDeptName,'Summary for All Shops' AS ProductGroupName,SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice,SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount" & _
                       " FROM DummyTran a" & _
                       " left outer join Products p ON a.ProductID=p.ProductID" & _
                       " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
                       " left outer join ProductNewGroupMapping pm ON pd.ProductDeptCode=pm.ProductDeptCode" & _
                       " left outer join ProductNewGroup pg ON pm.ProductNewGroupID=pg.ProductNewGroupID" & _
                       " left outer join DummyBakeryDept_" & TempTableName & " bk ON pd.ProductDeptCode=bk.BakeryDeptCode" & _
                       " WHERE TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3,-6) AND OrderStatusID IN (1,5) AND pg.ProductNewGroupID=2 AND pg.ProductNewGroupType=" & NewGroupTypeID.ToString & " " & Str_CriteriaForDetail & _
                       " group by pg.ProductNewGroupCode, bk.BakeryDeptName,bk.BakeryDeptPrice order by bk.BakeryDeptPrice"
        End If

        ' The query must run before the drop below because it joins the work table.
        return_DT = objDB.List(Query_String, objCnn)

        ' An exception from the query above propagates before this line is reached, which leaves
        ' the work table in place.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyBakeryDept_" & TempTableName, objCnn)

        ' Both ByRef totals are cleared here rather than computed.
        outputString = ""
        grandTotal = 0

        Return return_DT

    End Function
#End Region
#Region "Branch Transfer Report"
    ''' <summary>
    ''' Lists approved transfer quantities per shop and material from dummydocument, in two parts.
    ''' Property 1 rows come from document types 25 and 1001 and name the other branch by FromInvID.
    ''' Property 2 rows come from types 3 and 1000 and name it by ToInvID. Inventory IDs 0 and 1 are
    ''' left out on both sides.
    ''' </summary>
    Function BranchTransfer(ByVal GroupCode As String, ByVal DeptCode As String, ByVal ShopID As Integer, ByVal StartDate As String, _
                            ByVal EndDate As String, ByVal LangID As Integer, ByVal OrderByString As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim str_Sql, str_Criteria As String
        Dim TotalStock_DT As DataTable

        str_Criteria = ""
        ' Dates are pasted as given, so they must arrive as quoted SQL literals. EndDate is
        ' excluded, and the filter is skipped unless both dates are given.
        If StartDate <> "" And EndDate <> "" Then
            str_Criteria = str_Criteria & " AND a.DocumentDate >= " & StartDate & " AND a.DocumentDate < " & EndDate
        End If
        If ShopID > 0 Then
            str_Criteria = str_Criteria & " AND a.ProductLevelID=" & ShopID.ToString
        End If
        ' GroupCode and DeptCode go inside IN ( ) verbatim, so each must be a comma-separated list
        ' of SQL literals such as 'A','B'. A blank or whitespace-only value means no filter.
        If Trim(GroupCode) <> "" Then
            str_Criteria = str_Criteria & " AND a.MaterialGroupCode IN (" & GroupCode & ")"
        End If
        If Trim(DeptCode) <> "" Then
            str_Criteria = str_Criteria & " AND a.MaterialDeptCode IN (" & DeptCode & ")"
        End If

        ' UNION drops identical rows, but the Property column differs between the two halves, so a
        ' material moved both ways keeps both rows. A non-blank OrderByString replaces the default
        ' ordering whole, so it must contain its own order by and refer to the aa alias.
        str_Sql = " select * from (" & _
                  "select 1 As Property,a.ShopCode,a.ShopName,a.MaterialCode,a.MaterialName,pl.ProductLevelCode As ShopCode2,pl.ProductLevelName As ShopName2,a.MaterialDeptCode," & _
                  "a.UnitSmallID,a.MaterialID,a.UnitSmallName,a.Remark,SUM(UnitSmallAmount) As TotalQty from dummydocument a left outer join ProductLevel pl ON a.FromInvID=pl.ProductLevelID" & _
                  " where a.DocumentStatus=2 AND a.FromInvID NOT IN (0,1) AND a.DocumentTypeID IN (25,1001) " & str_Criteria & _
                  " group by a.ShopCode,a.ShopName,a.MaterialCode,a.MaterialName,pl.ProductLevelCode,pl.ProductLevelName " & _
                  "UNION select 2 As Property,a.ShopCode,a.ShopName,a.MaterialCode,a.MaterialName,pl.ProductLevelCode As ShopCode2,pl.ProductLevelName As ShopName2,a.MaterialDeptCode," & _
                  "a.UnitSmallID,a.MaterialID,a.UnitSmallName,a.Remark,SUM(UnitSmallAmount) As TotalQty from dummydocument a left outer join ProductLevel pl ON a.ToInvID=pl.ProductLevelID" & _
                  " where a.DocumentStatus=2 AND a.ToInvID NOT IN (0,1) AND a.DocumentTypeID IN (3,1000) " & str_Criteria & _
                  " group by a.ShopCode,a.ShopName,a.MaterialCode,a.MaterialName,pl.ProductLevelCode,pl.ProductLevelName) aa " & If(Trim(OrderByString) <> "", OrderByString, "order by aa.ShopCode,aa.MaterialDeptCode,aa.MaterialCode,aa.Property,aa.ShopCode2 ")
        ' The rows are returned as the query gives them, with no totals added.
        TotalStock_DT = objDB.List(str_Sql, objCnn)

        Return TotalStock_DT

    End Function

#End Region

    ''' <summary>
    ''' Shared grouping query over DummyTran. It first reads the grand totals into the ByRef
    ''' arguments, then returns rows grouped as the caller's SelectString and GroupByString say.
    ''' ReportType 1 aggregates through product, department or group subqueries chosen by
    ''' ReportLevel 1, 2 or 3, while any other ReportType groups the detail rows directly.
    ''' OrderByString is appended right after the GROUP BY list, so it must be empty or begin with a
    ''' space and order by.
    ''' </summary>
    Private Function GroupingByReport(ByRef grandTotalQty As Double, ByRef grandTotalPrice As Decimal, _
                                        ByRef grandTotalSalePrice As Double, _
                                        ByVal AdditionalQuery As String, ByVal ExtraQuery As String, _
                                        ByVal SelectString As String, ByVal GroupByString As String, _
                                        ByVal OrderByString As String, ByVal NumDisplay As Integer, _
                                        ByVal groupOfShopID As String, ByVal ReportType As Integer, _
                                        ByVal ReportLevel As Integer, ByVal objCnn As MySqlConnection) As DataTable
        'ReportType: 1-cumulate
        '            other-detail
        Dim Query_Result As DataTable
        Dim Str_SelectQuery As String
        Dim SStr_Sql As String
        Dim FixTableName As String
        ' The same timestamp suffix names this call's three ordering tables.
        Dim TempTblName() As String = New String() {Now.Year.ToString, Now.Month.ToString, Now.Day.ToString, Now.Hour.ToString, Now.Minute.ToString, Now.Second.ToString, Now.Millisecond.ToString}
        FixTableName = String.Concat(TempTblName)
        Dim LimitLine, ProductName As String

        'Get grand total
        Str_SelectQuery = "SELECT " & _
                              "SUM(Amount) AS TotalQty, " & _
                              "Sum(IF(ProductSetType<0,TotalPrice, TotalRetailPrice)) as TotalPrice, " & _
                              "SUM(SalePrice) As TotalSalePrice" & _
                          " FROM DummyTran a " & _
                          "WHERE " & _
                              "TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND " & _
                              "ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & AdditionalQuery & ExtraQuery

        ' The grand-total query counts TotalPrice for negative set types and TotalRetailPrice
        ' otherwise, and leaves out order statuses 3 and 4 and set types -1 and -3.
        ' AdditionalQuery and ExtraQuery are appended as further conditions, so each must start
        ' with AND or be empty.
        Query_Result = objDB.List(Str_SelectQuery, objCnn)
        ' The totals start at zero so that a missing or NULL sum leaves 0.
        grandTotalQty = 0
        grandTotalPrice = 0

        grandTotalSalePrice = 0

        ' SUM over no matching rows still returns one row of NULLs, and the IsDBNull tests turn
        ' those into zeros.
        If Query_Result.Rows.Count > 0 Then
            If Not IsDBNull(Query_Result.Rows(0)("TotalQty")) Then
                grandTotalQty = CDbl(Query_Result.Rows(0)("TotalQty"))
            End If
            If Not IsDBNull(Query_Result.Rows(0)("TotalPrice")) Then
                grandTotalPrice = CDec(Query_Result.Rows(0)("TotalPrice"))
            End If
            If Not IsDBNull(Query_Result.Rows(0)("TotalSalePrice")) Then
                grandTotalSalePrice = CDbl(Query_Result.Rows(0)("TotalSalePrice"))
            End If
        End If

        'Check Num of Display
        LimitLine = ""
        ' LIMIT 0,N keeps the first N rows after ordering; a NumDisplay of 0 or less returns every
        ' row.
        If NumDisplay > 0 Then
            LimitLine = " limit 0," & NumDisplay.ToString
        End If

        ' The returned text is pasted as a column expression into the product ordering insert
        ' below.
        ProductName = ProductNameForReport(objCnn)

        ' Each ordering table numbers its rows through AUTO_INCREMENT in the order the insert's
        ' SELECT sorts them. For example, groups sorted by ProductLevelID and code get
        ' GroupOrdering 1, 2, 3, and SelectString and OrderByString can then use these numbers.
        If ReportType = 1 Then ' query for cumulate only
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & FixTableName, objCnn)
            objDB.sqlExecute("create table DummyGroupOrdering_" & FixTableName & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupID int, ProductGroupCode varchar(100), ProductGroupName varchar(200))", objCnn)
            SStr_Sql = "insert into DummyGroupOrdering_" & FixTableName & " (ProductGroupID,ProductGroupCode,ProductGroupName) Select ProductGroupID, ProductGroupCode, ProductGroupName From ProductGroup Order By ProductLevelID, ProductGroupCode"
            objDB.sqlExecute(SStr_Sql, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & FixTableName, objCnn)
            objDB.sqlExecute("create table DummyDeptOrdering_" & FixTableName & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptID int, ProductDeptCode varchar(100), ProductDeptName varchar(200))", objCnn)
            SStr_Sql = "insert into DummyDeptOrdering_" & FixTableName & " (ProductDeptID,ProductDeptCode,ProductDeptName) Select ProductDeptID,ProductDeptCode,ProductDeptName From ProductDept pd Order by ProductDeptCode"
            objDB.sqlExecute(SStr_Sql, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering_" & FixTableName, objCnn)
            objDB.sqlExecute("create table DummyProductOrdering_" & FixTableName & " (ProductOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductID int, ProductCode varchar(100), ProductName varchar(255))", objCnn)
            SStr_Sql = "insert into DummyProductOrdering_" & FixTableName & " (ProductID,ProductCode,ProductName) Select ProductID,ProductCode," & ProductName & " from Products p Order by ProductCode, ProductID "
            objDB.sqlExecute(SStr_Sql, objCnn)

            ' SalePercent is a fraction of the grand sale total, with a zero total replaced by 1,
            ' so 250 out of 1000 gives 0.25. A ReportLevel other than 1, 2 or 3 leaves
            ' Str_SelectQuery holding the grand-total query, and that query is what runs below.
            If ReportLevel = 1 Then
                Str_SelectQuery = "select " & SelectString & ",Sum(aa.TotalQty) as TotalQty, Sum(aa.TotalRetailPrice) as TotalRetailPrice, Sum(aa.TotalSale) as TotalSale,  Sum(aa.totalSale)/ IF (" & grandTotalSalePrice & " = 0, 1, " & grandTotalSalePrice & ") as SalePercent " & _
                           "From (" & _
                           "SELECT OtherFoodName, ProductID, ProductCode As ProductCode,SUM(Amount) AS TotalQty, " & _
                              " SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice, SUM(SalePrice) As TotalSale  FROM DummyTran a " & _
                           " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & AdditionalQuery & ExtraQuery & _
                           " GROUP BY OtherFoodName, ProductID, ProductCode) aa" & _
                           " Left outer join DummyProductOrdering_" & FixTableName & " p ON aa.ProductID=p.ProductID " & _
                           " GROUP BY " & GroupByString & OrderByString & LimitLine

            ElseIf ReportLevel = 2 Then
                ' Unlike level 1, the inner joins to Products and ProductDept drop lines whose
                ' ProductID has no product row, such as open items with ProductID 0.
                Str_SelectQuery = "select " & SelectString & ",Sum(aa.TotalQty) as TotalQty, Sum(aa.TotalRetailPrice) as TotalRetailPrice, Sum(aa.TotalSale) as TotalSale,  Sum(aa.totalSale)/ IF (" & grandTotalSalePrice & " = 0, 1, " & grandTotalSalePrice & ") as SalePercent " & _
                          "From (" & _
                          "SELECT pd.ProductDeptID, pd.ProductDeptCode, SUM(Amount) AS TotalQty, " & _
                             " SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice, SUM(SalePrice) As TotalSale " & _
                             "  FROM DummyTran a, Products p, ProductDept pd " & _
                          " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) AND " & _
                          " p.ProductID = a.ProductID AND pd.ProductDeptID = p.ProductDeptID " & AdditionalQuery & ExtraQuery & _
                          " GROUP BY pd.ProductDeptID, pd.ProductDeptCode) aa" & _
                          " Left outer join DummyDeptOrdering_" & FixTableName & " pd ON aa.ProductDeptID=pd.ProductDeptID" & _
                          " GROUP BY " & GroupByString & OrderByString & LimitLine

            ElseIf ReportLevel = 3 Then
                ' Groups by product group through Products, ProductDept and ProductGroup, with the
                ' same inner-join drop of unmatched lines. The outer query joins
                ' DummyGroupOrdering_ under the alias pg.
                Str_SelectQuery = "Select " & SelectString & ",Sum(aa.TotalQty) as TotalQty, Sum(aa.TotalRetailPrice) as TotalRetailPrice, Sum(aa.TotalSale) as TotalSale,  Sum(aa.totalSale)/ IF (" & grandTotalSalePrice & " = 0, 1, " & grandTotalSalePrice & ") as SalePercent " & _
                                "From (" & _
                               "SELECT pg.ProductGroupID, pg.ProductGroupCode, SUM(Amount) AS TotalQty, " & _
                               " SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As TotalSale " & _
                              " FROM DummyTran a, Products p, ProductDept pd, ProductGroup pg " & _
                              " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) AND " & _
                              " a.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID " & AdditionalQuery & ExtraQuery & _
                              " GROUP BY pg.ProductGroupID, pg.ProductGroupCode) aa " & _
                              " Left outer join DummyGroupOrdering_" & FixTableName & " pg ON aa.ProductGroupID=pg.ProductGroupID " & _
                              " GROUP BY " & GroupByString & OrderByString & LimitLine
            End If

        Else ' query detail of each day
            ' The detail query joins Products as p, so SelectString and GroupByString may use
            ' columns of a and p. No ordering tables exist in this mode.
            Str_SelectQuery = "SELECT " & SelectString & ",SUM(Amount) AS TotalQty," & _
                              "SUM(IF(ProductSetType>=0,TotalRetailPrice, " & _
                                " IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice, SUM(SalePrice) As TotalSale" & _
                              " FROM DummyTran a left outer join Products p ON a.ProductID=p.ProductID" & _
                              " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & AdditionalQuery & ExtraQuery & _
                              "  GROUP BY " & GroupByString & OrderByString & LimitLine

        End If
        SStr_Sql = Str_SelectQuery
        SStr_Sql = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) " & _
                                   "VALUES('" & Strings.Replace(SStr_Sql, "'", "''") & "', " & "{ts '" & Now.Year & Format(Now, "-MM-dd HH:mm:ss") & "'" & "})"

        ' Runs whichever query the branches above left in Str_SelectQuery.
        Query_Result = objDB.List(Str_SelectQuery, objCnn)

        ' DROP TABLE IF EXISTS also covers the detail mode, where these tables were never created.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & FixTableName, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & FixTableName, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering_" & FixTableName, objCnn)

        Return Query_Result

    End Function

End Class
