Imports System.Data
Imports System.Math
Imports System.Data.SqlClient
Imports POSMySQL.POSControl.CDBUtil
Imports POSMySQL.GlobalFunctions.MyDateTime
Imports CostingClassMySQL5.pRoMiSeCosting
Imports ClassReportFormat5.ReportClass.TerminologyFormat
Imports MySql.Data.MySqlClient

Partial Public Class StReports

    ''' <summary>
    ''' Builds a per-product sale and cost report for completed bills in DummyTran, which must
    ''' already exist on objCnn. It narrows the rows by bill, shop and date, and builds helper
    ''' tables whose names end in a per-run timestamp. It then runs one grouped query and passes the
    ''' rows to SaleCostReportByProductOutput. That call fills outputString and grandTotal, and the
    ''' same string is returned.
    ''' </summary>
    Public Function SaleCostReportByProduct(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String
        Dim SQL As String, j As Integer
        Dim objRs As DataTable
        Dim SQLExtend As String = ""
        Dim EnableNotInRevenue As Boolean
        '---- Cost Information
        Dim CostTable As String
        Dim FlexibleQuantityTable As String
        Dim WhereExtend As String = ""

        Dim PrefObj As New BackOfficeClass.Configuration.CPreferences
        Dim PrefTable As DataTable
        ' Any failure reading the flag leaves it False: no preference row, a missing column, or a
        ' DBNull value that CBool cannot convert.
        PrefTable = PrefObj.PropertyInfo(1, objCnn)
        EnableNotInRevenue = False
        Try
            EnableNotInRevenue = CBool(PrefTable.Rows(0).Item("EnableNotInRevenue"))

        Catch ex As Exception
            EnableNotInRevenue = False
        End Try
        Dim ListOfShopID As String = ""

        ' With ShopID 0 the list is built from every level returned by GetProductLevel(-999).
        ' Levels 3 and 5 give ",3,5", which becomes "0,3,5". An empty result leaves the list "".
        ' The filters below use the list only when ShopID > 0.
        If ShopID = 0 Then
            Dim CategoryObj As New BackOfficeClass.Configuration.CCategory
            Dim CategoryTable As DataTable
            CategoryTable = CategoryObj.GetProductLevel(-999, objCnn)
            For j = 0 To CategoryTable.Rows.Count - 1
                ListOfShopID = ListOfShopID & "," & CategoryTable.Rows(j).Item("ProductLevelID").ToString
            Next
            If ListOfShopID <> "" Then
                ListOfShopID = "0" & ListOfShopID
            End If
        Else
            ListOfShopID = ShopID.ToString
        End If

        '--- Subselect & filtering
        If TransactionID > 0 And ComputerID > 0 Then
            WhereExtend = WhereExtend & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        If ShopID > 0 Then

            WhereExtend = WhereExtend & " AND a.ShopID IN (" & ListOfShopID & ")"
            SQLExtend = SQLExtend & " AND ShopID IN (" & ListOfShopID & ")"

        End If

        ' StartDate and EndDate are spliced in verbatim, so each must already be a complete SQL
        ' date expression, including any quotes. The range includes the start and excludes the
        ' end.
        If (StartDate <> "") And (EndDate <> "") Then
            WhereExtend = WhereExtend & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            SQLExtend = SQLExtend & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
        End If
        ' With neither a shop nor a date filter, SQLExtend becomes " AND 0=1", which makes any
        ' query it is appended to return no rows.
        If Trim(SQLExtend) = "" Then
            SQLExtend = " AND 0=1"
        End If
        FlexibleQuantityTable = ""
        Dim SQLQuery As String

        Dim CurrDate As String
        ' Current time to the millisecond in invariant-culture digits. The suffix gives this run's
        ' helper tables their own names.
        CurrDate = Now.ToString("yyyyMMddHHmmssfff", Globalization.CultureInfo.InvariantCulture)
        CostTable = "DummyCostTable_" & CurrDate
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & CurrDate, objCnn)
        ' AUTO_INCREMENT ranks the distinct group codes alphabetically (codes "B" and "A" give
        ' A=1, B=2), so the final ORDER BY can sort by group rank. The dept table below works the
        ' same way.
        objDB.sqlExecute("create table DummyGroupOrdering_" & CurrDate & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyGroupOrdering_" & CurrDate & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & CurrDate, objCnn)
        objDB.sqlExecute("create table DummyDeptOrdering_" & CurrDate & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyDeptOrdering_" & CurrDate & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)


        ' The update and the main join below read ProductID and TotalProductCost from the table
        ' filled here.
        ProductStdCost(CostTable, ShopID, SelMonth, SelYear, objCnn)
        If CostInfo.ChkCostingType(objCnn) <> -1 Then
            ' Scales each product's cost by the quantity sold as set types 6 and 7 under the same
            ' filters. For example, cost 2.5 with quantity 4 becomes 10. Products with no such
            ' sales keep their value, because the update joins only ProductIDs present in y.
            objDB.sqlExecute("update " & CostTable & " std, (select ProductID,SUM(Amount) AS TotalQty from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType IN (6,7) " & WhereExtend & " group by ProductID) y set std.TotalProductCost=std.TotalProductCost*y.TotalQty where std.ProductID=y.ProductID", objCnn)
        End If
        FlexibleQuantityTable = "Flexible_" & CurrDate
        objDB.sqlExecute("DROP TABLE IF EXISTS " & FlexibleQuantityTable, objCnn)
        ' One row per transaction, computer and order link. The composite key matches the three
        ' columns used to join it later.
        objDB.sqlExecute("create table if not exists " & FlexibleQuantityTable & " (TransactionID int, ComputerID int, OrderLinkID int, TotalLinkPrice decimal(18,4), KEY KEYIndex(TransactionID,ComputerID,OrderLinkID))", objCnn)
        ' The inner join keeps only lines recorded in orderproductlinkdetail. Their sale prices
        ' are summed per OrderLinkID so the linked parent line can absorb them.
        SQLQuery = "select a.TransactionID,a.ComputerID,x.OrderLinkID,SUM(a.SalePrice) from DummyTran a,  orderproductlinkdetail x where a.OrderDetailID=x.OrderDetailID AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID " & _
        WhereExtend & " GROUP BY a.TransactionID,a.ComputerID,x.OrderLinkID"
        objDB.sqlExecute("insert into " & FlexibleQuantityTable & " " & SQLQuery, objCnn)
        ' Lines that appear in OrderProductLinkDetail are dropped (x.ProductID is NULL), so linked
        ' child items are not listed on their own. Their summed prices reach the parent through z,
        ' where the parent's OrderDetailID equals OrderLinkID. For example, a parent at 100 with
        ' children at 20 and 30 reports SalePrice 150. Only status-2 lines with a receipt are
        ' counted. Rows are ordered by group rank, then dept rank, then name, then cost.
        SQL = "SELECT OtherFoodName,ProductSetType,a.VATType, a.ProductID,a.ProductCode,a.ProductName, a.ProductDeptCode,a.ProductGroupCode, a.ProductDeptName,a.ProductGroupName,std.TotalProductCost As CostPerUnit,SUM(Amount) AS Amount," & _
        "SUM(TotalPrice) AS TotalPrice,SUM(IF(ProductSetType>=0,IF(z.TotalLinkPrice is NULL,TotalRetailPrice,TotalRetailPrice+z.TotalLinkPrice),IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(IF(z.TotalLinkPrice is NULL,SalePrice,SalePrice+z.TotalLinkPrice)) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(a.OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount " & _
        "FROM DummyTran a left outer join DummyGroupOrdering_" & CurrDate & " g1 on a.ProductGroupCode=g1.ProductGroupCode left outer join DummyDeptOrdering_" & CurrDate & " d1 ON a.ProductDeptCode=d1.ProductDeptCode left outer join " & CostTable & " std ON a.ProductID=std.ProductID " & _
        "left outer join OrderProductLinkDetail x ON a.OrderDetailID=x.OrderDetailID AND a.TransactionID=x.TransactionID AND a.ComputerID=x.ComputerID left outer join " & FlexibleQuantityTable & " z ON a.OrderDetailID=z.OrderLinkID AND a.TransactionID=z.TransactionID AND a.ComputerID=z.ComputerID " & _
        "WHERE x.ProductID is NULL AND TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType >= 0 " & WhereExtend & " group by OtherFoodName,ProductSetType,a.VATType,a.ProductID, a.ProductCode,a.ProductName, a.ProductDeptCode,a.ProductGroupCode, a.ProductDeptName,a.ProductGroupName order by g1.GroupOrdering,d1.DeptOrdering,a.ProductName,std.TotalProductCost"
        objRs = objDB.List(SQL, objCnn)
        SQLQuery = SQLQuery & "<br>" & DateTimeUtil.CurrentDateTime()
        ' Reset before the output routine accumulates into them.
        outputString = ""
        grandTotal = 0
        Call SaleCostReportByProductOutput(outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, _
        ShopID, ViewOption, StartDate, EndDate, SelMonth, SelYear, objRs, objCnn)
        '--- Remove intermediate table
        objDB.sqlExecute("DROP TABLE IF EXISTS " & FlexibleQuantityTable, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & CostTable, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType_" & CurrDate, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleSummary", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductRevenue1", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyUsedPackage", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & CurrDate, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & CurrDate, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & CurrDate, objCnn)
        Return outputString

    End Function
End Class
