Imports BackOfficeClass.Configuration
Imports BackOfficeClass.Report
Imports MySql.Data.MySqlClient
Imports CostingClassMySQL5.pRoMiSeCosting

Partial Public Class StReports

    ''' <summary>
    ''' Builds a sale and cost summary per product department and group from completed bills in
    ''' DummyTran. It follows the same filter and helper-table steps as the per-product report, adds
    ''' a per-product quantity table, and picks one of two cost formulas by costing type. The rows
    ''' go to SaleCostReportByProductDeptOutput, which fills outputString and grandTotal, and that
    ''' string is returned.
    ''' </summary>
    Public Function SaleCostReportByProductDept(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As String
        Dim ShopStringSQL As String
        Dim DummyTable As String

        Dim RS As DataTable
        Dim i As Integer
        Dim SQL As String
        Dim WhereString As String = ""
        Dim ConfigurationObj As New CPreferences
        Dim PrefDT As DataTable
        Dim CostingType As Integer
        Dim EnableNotInRevenue As Boolean
        Dim ShopListString As String = ""
        Dim RandomKey As String
        Dim DummyFlexTable As String
        Dim DummyFlexQtyTable As String

        Dim CategoryObj As CCategory
        Dim LatestProductLevelDT As DataTable

        PrefDT = ConfigurationObj.PropertyInfo(1, objCnn)

        ' Read once, then used both for the cost-scaling update and to choose which summary query
        ' runs.
        CostingType = CostInfo.ChkCostingType(objCnn)

        EnableNotInRevenue = False
        Try
            ' Relies on implicit conversion. A missing row or column, or an unconvertible value,
            ' falls into the Catch and leaves the flag False.
            EnableNotInRevenue = PrefDT.Rows(0)("EnableNotInRevenue")
        Catch ex As Exception
            EnableNotInRevenue = False
        End Try
        ' With ShopID 0 the list holds every level from GetProductLevel(-999), prefixed with "0".
        ' Levels 2 and 4 give "0,2,4". The filter below applies the list only when ShopID > 0.
        If ShopID = 0 Then
            CategoryObj = New CCategory
            LatestProductLevelDT = CategoryObj.GetProductLevel(-999, objCnn)

            For i = 0 To LatestProductLevelDT.Rows.Count - 1
                ShopListString = ShopListString & "," & LatestProductLevelDT.Rows(i)("ProductLevelID").ToString
            Next

            If ShopListString <> "" Then
                ShopListString = "0" & ShopListString
            End If
        Else
            ShopListString = ShopID.ToString
        End If

        ' Restricts the report to one bill only when both IDs are positive.
        If TransactionID > 0 And ComputerID > 0 Then
            WhereString = WhereString & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        If ShopID > 0 Then
            WhereString = WhereString & " AND a.ShopID IN (" & ShopListString & ")"

            ' ShopStringSQL starts as Nothing, and VB concatenation treats Nothing as an empty
            ' string.
            ShopStringSQL = ShopStringSQL & " AND ShopID IN (" & ShopListString & ")"
        End If

        If Not StartDate = "" And Not EndDate = "" Then
            ' The dates are inserted unquoted, so callers pass ready SQL date expressions. The
            ' start is inclusive and the end exclusive.
            WhereString = WhereString & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            ShopStringSQL = ShopStringSQL & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
        End If

        ' Trim of Nothing returns "", so with no shop or date filter the string becomes " AND
        ' 0=1", which matches no rows.
        If Trim(ShopStringSQL) = "" Then
            ShopStringSQL = " AND 0=1"
        End If

        ' RandomKey holds the current time to the millisecond in invariant digits and suffixes
        ' every helper table of this run.
        RandomKey = Now.ToString("yyyyMMddHHmmssfff", Globalization.CultureInfo.InvariantCulture)

        DummyTable = "DummyCostTable_" & RandomKey
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & RandomKey, objCnn)
        ' Auto-numbered rows rank group codes alphabetically for the final ORDER BY. The dept
        ' table below does the same for department codes.
        objDB.sqlExecute("create table DummyGroupOrdering_" & RandomKey & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyGroupOrdering_" & RandomKey & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & RandomKey, objCnn)
        objDB.sqlExecute("create table DummyDeptOrdering_" & RandomKey & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyDeptOrdering_" & RandomKey & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)

        ' The update and both summary queries read ProductID and TotalProductCost from the table
        ' filled here.
        ProductStdCost(DummyTable, ShopID, SelMonth, SelYear, objCnn)

        DummyFlexTable = "Flexible_" & RandomKey
        objDB.sqlExecute("DROP TABLE IF EXISTS " & DummyFlexTable, objCnn)

        ' Holds, per transaction, computer and order link, the summed sale price of the lines
        ' linked under that order line.
        objDB.sqlExecute("create table if not exists " & DummyFlexTable & " (TransactionID int, ComputerID int, OrderLinkID int, TotalLinkPrice decimal(18,4), KEY KEYIndex(TransactionID,ComputerID,OrderLinkID))", objCnn)

        ' The inner join with orderproductlinkdetail limits the sum to linked lines, grouped by
        ' the OrderLinkID they belong to.
        SQL = "select a.TransactionID,a.ComputerID,x.OrderLinkID,SUM(a.SalePrice) " & _
                "from DummyTran a,  " & _
                "orderproductlinkdetail x where a.OrderDetailID=x.OrderDetailID " & _
                "AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID " & WhereString & _
                " GROUP BY a.TransactionID,a.ComputerID,x.OrderLinkID"

        objDB.sqlExecute("insert into " & DummyFlexTable & " " & SQL, objCnn)

        DummyFlexQtyTable = "FlexibleQty_" & RandomKey

        objDB.sqlExecute("DROP TABLE IF EXISTS " & DummyFlexQtyTable, objCnn)

        ' Per-product total quantity. It is kept as a table because both the scaling update and
        ' the second summary query read it.
        objDB.sqlExecute("create table if not exists " & DummyFlexQtyTable & " (ProductID int, TotalQty decimal(18,4), KEY KEYIndex(ProductID))", objCnn)

        ' Counts only status-2 receipt lines of set types 6 and 7 within the same filters. For
        ' example, lines of 1 and 3 units give TotalQty 4.
        SQL = "select a.ProductID,SUM(a.Amount) " & _
                "from DummyTran a " & _
                "where a.TransactionStatusID=2 AND ReceiptID > 0 AND a.ProductSetType IN (6,7) " & WhereString & _
                " GROUP BY ProductID"

        objDB.sqlExecute("insert into " & DummyFlexQtyTable & " " & SQL, objCnn)
        If CostingType <> -1 Then
            ' Turns the stored cost for those products into cost times total quantity, for example
            ' 2.5 × 4 = 10. Products absent from the quantity table are left unchanged.
            objDB.sqlExecute("update " & DummyTable & " std, " & DummyFlexQtyTable & " y set std.TotalProductCost=std.TotalProductCost*y.TotalQty where std.ProductID=y.ProductID", objCnn)
        End If

        ' In this branch the cost table was not scaled, so each line's cost is cost times Amount,
        ' summed per group. For example, cost 3 with line amounts 2 and 5 gives 21. Products with
        ' no cost row give NULL, which SUM skips.
        If CostingType = -1 Then

            SQL = "SELECT a.ProductDeptCode,a.ProductGroupCode, a.ProductDeptName,a.ProductGroupName,SUM(std.TotalProductCost*Amount) As " & _
                    "TotalCost,SUM(Amount) AS Amount," & _
                    "SUM(TotalPrice) AS TotalPrice," & _
                    "SUM(IF(ProductSetType>=0,IF(z.TotalLinkPrice is NULL,TotalRetailPrice,TotalRetailPrice+z.TotalLinkPrice),IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice," & _
                "SUM(IF(z.TotalLinkPrice is NULL,SalePrice,SalePrice+z.TotalLinkPrice)) As SalePrice," & _
                    " SUM(MemberDiscount) AS MemberDiscount," & _
                    " SUM(StaffDiscount) AS StaffDiscount," & _
                    " SUM(CouponDiscount) AS CouponDiscount," & _
                    " SUM(VoucherDiscount) AS VoucherDiscount," & _
                    " SUM(a.OtherPercentDiscount) AS OtherPercentDiscount," & _
                    " SUM(EachProductOtherDiscount) AS EachProductOtherDiscount," & _
                    " SUM(PricePromotionDiscount) AS PricePromotionDiscount " & _
                    "FROM DummyTran a left outer join DummyGroupOrdering_" & RandomKey & " g1 on a.ProductGroupCode=g1.ProductGroupCode left outer join DummyDeptOrdering_" & RandomKey & " d1 ON a.ProductDeptCode=d1.ProductDeptCode" & _
                " left outer join " & DummyTable & " std" & _
                " ON a.ProductID=std.ProductID" & _
                " left outer join OrderProductLinkDetail x" & _
                " ON a.OrderDetailID=x.OrderDetailID" & _
                " AND a.TransactionID=x.TransactionID" & _
                " AND a.ComputerID=x.ComputerID" & _
                " left outer join " & DummyFlexTable & " z ON" & _
                " a.OrderDetailID=z.OrderLinkID" & _
                " AND a.TransactionID=z.TransactionID" & _
                " AND a.ComputerID=z.ComputerID" & _
                " WHERE x.ProductID is NULL" & _
                " AND TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType >= 0 " & WhereString & _
                " group by a.ProductDeptCode,a.ProductGroupCode, a.ProductDeptName,a.ProductGroupName order by g1.GroupOrdering,d1.DeptOrdering"

        Else
            ' For set types 6 and 7 the scaled cost is divided back by TotalQty before multiplying
            ' by the line Amount. For example, 10 / 4 × 1 = 2.5 for a one-unit line. Other types
            ' use cost × Amount. As in the per-product report, linked child lines are excluded and
            ' their prices are added to the parent through z. Groups are ordered by group rank,
            ' then department rank.
            SQL = "SELECT a.ProductDeptCode,a.ProductGroupCode, a.ProductDeptName,a.ProductGroupName,SUM(IF(ProductSetType = 6 Or ProductSetType = 7,std.TotalProductCost/y.TotalQty*Amount,std.TotalProductCost*Amount)) As " & _
                    "TotalCost,SUM(Amount) AS Amount," & _
                    "SUM(TotalPrice) AS TotalPrice," & _
                    "SUM(IF(ProductSetType>=0,IF(z.TotalLinkPrice is NULL,TotalRetailPrice,TotalRetailPrice+z.TotalLinkPrice),IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice," & _
                "SUM(IF(z.TotalLinkPrice is NULL,SalePrice,SalePrice+z.TotalLinkPrice)) As SalePrice," & _
                    " SUM(MemberDiscount) AS MemberDiscount," & _
                    " SUM(StaffDiscount) AS StaffDiscount," & _
                    " SUM(CouponDiscount) AS CouponDiscount," & _
                    " SUM(VoucherDiscount) AS VoucherDiscount," & _
                    " SUM(a.OtherPercentDiscount) AS OtherPercentDiscount," & _
                    " SUM(EachProductOtherDiscount) AS EachProductOtherDiscount," & _
                    " SUM(PricePromotionDiscount) AS PricePromotionDiscount " & _
                    "FROM DummyTran a left outer join DummyGroupOrdering_" & RandomKey & " g1 on a.ProductGroupCode=g1.ProductGroupCode left outer join DummyDeptOrdering_" & RandomKey & " d1 ON a.ProductDeptCode=d1.ProductDeptCode" & _
                " left outer join " & DummyTable & " std" & _
                " ON a.ProductID=std.ProductID" & _
                " left outer join OrderProductLinkDetail x" & _
                " ON a.OrderDetailID=x.OrderDetailID" & _
                " AND a.TransactionID=x.TransactionID" & _
                " AND a.ComputerID=x.ComputerID" & _
                " left outer join " & DummyFlexTable & " z ON" & _
                " a.OrderDetailID=z.OrderLinkID" & _
                " AND a.TransactionID=z.TransactionID" & _
                " AND a.ComputerID=z.ComputerID" & _
                " left outer join " & DummyFlexQtyTable & " y ON a.ProductID=y.ProductID WHERE x.ProductID is NULL" & _
                " AND TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType >= 0 " & WhereString & _
                " group by a.ProductDeptCode,a.ProductGroupCode, a.ProductDeptName,a.ProductGroupName order by g1.GroupOrdering,d1.DeptOrdering"

        End If

        RS = objDB.List(SQL, objCnn)

        ' Cleared before the output routine accumulates the HTML and totals into them.
        outputString = ""
        grandTotal = 0

        SaleCostReportByProductDeptOutput(outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, RS, objCnn)

        ' These drops run only after everything above has finished without an exception. IF EXISTS
        ' leaves names that were never created, such as the pay-type table, as no-ops.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & DummyFlexTable, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & DummyFlexQtyTable, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS " & DummyTable, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & RandomKey, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & RandomKey, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & RandomKey, objCnn)

        Return outputString
    End Function

End Class
