Imports System.Data.SqlClient
Imports BackOfficeClass
Imports POSMySQL
Imports System.Runtime.InteropServices
Partial Public Class StReports

#Region "Stock Books"

    ''' <summary>
    ''' Builds a sales ranking from DummyTran as a DataTable, and writes the grand quantity and sale
    ''' totals into the two ByRef arguments. AdditionalQuery and ExtraQuery are pasted straight
    ''' after the fixed WHERE conditions, so each must be empty or start with " AND ". OrderByString
    ''' is appended directly after GroupByString, so it must carry its own leading space and ORDER
    ''' BY keyword. SelectString and GroupByString must name columns of the aliases that the chosen
    ''' branch exposes (aa with p, pd or pg, or a with p).
    ''' </summary>
    Public Function GroupingByReport_OldVersion(ByRef grandTotalQty As Double, ByRef grandTotal As Double, ByVal AdditionalQuery As String, ByVal ExtraQuery As String, _
                                         ByVal SelectString As String, _
                                         ByVal GroupByString As String, _
                                         ByVal OrderByString As String, _
                                         ByVal NumDisplay As Integer, ByVal ShopID As Integer, _
                                         ByVal ReportType As Integer, _
                                         ByVal ReportLevel As Integer, _
                                         ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable
        Dim ReportQuery, extraStr, dimProductName As String
        Dim objView As DataTable
        Dim DeleteQuery As String
        Dim CopyQuery As String
        Dim dt As DataTable


        '----------- for Sale Books ---------------
        Dim tempo(6) As String
        ' The suffix is the current time's parts joined without zero-padding, so its length
        ' varies: 2026-11-05 09:07:03.045 gives "202611597345". It keeps the three ordering tables
        ' of one call apart from those of another call on the same database.
        tempo(0) = Now.Year.ToString()
        tempo(1) = Now.Month.ToString()
        tempo(2) = Now.Day.ToString()
        tempo(3) = Now.Hour.ToString()
        tempo(4) = Now.Minute.ToString()
        tempo(5) = Now.Second.ToString()
        tempo(6) = Now.Millisecond.ToString()
        Dim tempCode As String = String.Concat(tempo)

        ' The grand totals use the same status filters as the detail queries but no LIMIT, so they
        ' cover every matching row even when NumDisplay shows only the top few.
        extraStr = "SELECT SUM(Amount) AS TotalQty,SUM(SalePrice) As TotalSale FROM DummyTran a " & _
                    "WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & _
                    AdditionalQuery & ExtraQuery
        dt = objDB.List(extraStr, objCnn)
        ' An aggregate with no GROUP BY returns one row even when nothing matches, with NULL sums;
        ' in that case the ByRef totals keep whatever the caller passed in.
        If dt.Rows.Count > 0 Then
            If Not IsDBNull(dt.Rows(0)("TotalQty")) Then
                grandTotalQty = dt.Rows(0)("TotalQty")
            End If
            If Not IsDBNull(dt.Rows(0)("TotalSale")) Then
                grandTotal = dt.Rows(0)("TotalSale")
            End If
        End If

        DeleteQuery = ""


        ' A positive NumDisplay becomes a LIMIT clause placed after the ORDER BY: 10 gives " limit
        ' 0,10". Zero or a negative value leaves the result unlimited.
        If NumDisplay > 0 Then
            DeleteQuery = " limit 0," & NumDisplay.ToString
        End If

        dimProductName = ProductNameForReport(objCnn)

        ' ReportType 1 copies each master table into a per-call table whose auto-increment key
        ' numbers its rows in code order; the report then joins on code. Any other ReportType
        ' joins Products directly by ProductID.
        If ReportType = 1 Then
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & tempCode, objCnn)
            ' NumCount records how many master rows share each code, because the copy is grouped
            ' by code and keeps one row per code.
            objDB.sqlExecute("create table DummyGroupOrdering_" & tempCode & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductGroupCode varchar(100), ProductGroupName varchar(200))", objCnn)
            CopyQuery = "insert into DummyGroupOrdering_" & tempCode & " (NumCount,ProductGroupCode,ProductGroupName) " & _
                "Select count(*), ProductGroupCode,ProductGroupName From ProductGroup group by ProductGroupCode order by ProductGroupCode"
            objDB.sqlExecute(CopyQuery, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & tempCode, objCnn)
            objDB.sqlExecute("create table DummyDeptOrdering_" & tempCode & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductDeptCode varchar(100), ProductDeptName varchar(200))", objCnn)
            CopyQuery = "insert into DummyDeptOrdering_" & tempCode & " (NumCount,ProductDeptCode,ProductDeptName) " & _
                "Select count(*),ProductDeptCode,ProductDeptName From ProductDept pd group by pd.ProductDeptCode order by ProductDeptCode"
            objDB.sqlExecute(CopyQuery, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering_" & tempCode, objCnn)
            objDB.sqlExecute("create table DummyProductOrdering_" & tempCode & " (ProductOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductCode varchar(100), ProductName varchar(255))", objCnn)
            ' ProductNameForReport supplies the Products column copied into ProductName, so level
            ' 1 rows show that name.
            CopyQuery = "insert into DummyProductOrdering_" & tempCode & " (NumCount,ProductCode,ProductName) " & _
                "Select count(*),ProductCode," & dimProductName & " from Products p group by p.ProductCode order by ProductCode"
            objDB.sqlExecute(CopyQuery, objCnn)

            ' Level 1 aggregates DummyTran per OtherFoodName and ProductCode before joining. The
            ' left join keeps sold items whose code has no Products row, leaving their p columns
            ' NULL.
            If ReportLevel = 1 Then
                ' TotalRetailPrice adds TotalRetailPrice for ProductSetType 0 or more, SalePrice
                ' for -4, and 0 for other types. For example, rows of type 0 (retail 100, sale
                ' 90), -4 (sale 20) and -2 (sale 5) give TotalRetailPrice 120 and TotalSale 115.
                ReportQuery = "select " & SelectString & ",aa.TotalQty,aa.TotalRetailPrice,aa.TotalSale From " & _
                    "(SELECT OtherFoodName, ProductCode As ProductCode,SUM(Amount) AS TotalQty, " & _
                    " SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As TotalSale " & _
                    " FROM DummyTran a " & _
                    " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & _
                    AdditionalQuery & ExtraQuery & " GROUP BY OtherFoodName, ProductCode) aa Left outer join DummyProductOrdering_" & tempCode & " p ON aa.ProductCode=p.ProductCode " & _
                    " GROUP BY " & GroupByString & OrderByString & DeleteQuery
            ElseIf ReportLevel = 2 Then
                ' Level 2 is the same two-step query, aggregated by ProductDeptCode and joined to
                ' the department ordering table under alias pd.
                ReportQuery = "select " & SelectString & ",aa.TotalQty,aa.TotalRetailPrice,aa.TotalSale From " & _
                    "(SELECT ProductDeptCode As ProductDeptCode,SUM(Amount) AS TotalQty, " & _
                    " SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice, SUM(SalePrice) As TotalSale  " & _
                    " FROM DummyTran a " & _
                    " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & _
                    AdditionalQuery & ExtraQuery & " GROUP BY ProductDeptCode) aa Left outer join DummyDeptOrdering_" & tempCode & " pd ON aa.ProductDeptCode=pd.ProductDeptCode" & _
                    " GROUP BY " & GroupByString & OrderByString & DeleteQuery
            ElseIf ReportLevel = 3 Then
                ' Level 3 aggregates by ProductGroupCode and joins the group ordering table under
                ' alias pg. Any ReportLevel other than 1, 2 or 3 leaves ReportQuery unset.
                ReportQuery = "Select " & SelectString & ",aa.TotalQty,aa.TotalRetailPrice,aa.TotalSale From " & _
                    "(SELECT ProductGroupCode As ProductGroupCode,SUM(Amount) AS TotalQty, " & _
                    " SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As TotalSale " & _
                    " FROM DummyTran a " & _
                    " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & _
                    AdditionalQuery & ExtraQuery & " GROUP BY ProductGroupCode) aa " & _
                    " Left outer join DummyGroupOrdering_" & tempCode & " pg ON aa.ProductGroupCode=pg.ProductGroupCode " & _
                    " GROUP BY " & GroupByString & OrderByString & DeleteQuery
            End If
        Else
            ' Single-step path: it aggregates and joins Products in one query, so SelectString may
            ' mix a and p columns.
            ReportQuery = "SELECT " & SelectString & ",SUM(Amount) AS TotalQty,SUM(IF(ProductSetType>=0,TotalRetailPrice, " & _
                " IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice, SUM(SalePrice) As TotalSale " & _
                "FROM DummyTran a left outer join Products p ON a.ProductID=p.ProductID " & _
                "WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & _
                AdditionalQuery & ExtraQuery & " " & _
                " GROUP BY " & GroupByString & OrderByString & DeleteQuery
        End If

        ' The ordering tables must still exist while this query runs, so the drops follow it.
        objView = objDB.List(ReportQuery, objCnn)

        ' Dropping with IF EXISTS also runs when ReportType is not 1 and nothing was created; each
        ' call removes only the tables carrying its own suffix.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & tempCode, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & tempCode, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering_" & tempCode, objCnn)


        Return objView

    End Function

    '*********************************************************************************************
    '       Top Sale 
    '*********************************************************************************************
    Public Function TopSaleReports(ByRef returnData As DataTable, ByRef grandTotalQty As Double, ByRef grandTotalPrice As Double, ByRef grandTotalSalePrice As Double, ByRef GraphData As DataSet, _
                                    ByVal GroupByParam As Integer, _
                                    ByVal StartDate As String, ByVal EndDate As String, _
                                    ByVal StartTime As String, ByVal EndTime As String, _
                                    ByVal groupOfShopID As String, _
                                    ByVal GroupCode As String, ByVal DeptCode As String, _
                                    ByVal NumDisplay As Integer, _
                                    ByVal DisplayGraph As Boolean, _
                                    ByVal LangID As Integer, _
                                    ByVal MemberIDList As String, _
                                    ByVal ReportType As Integer, _
                                    ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        ' Splits the request into shop-side filters (shops, members, dates, times) and
        ' product-side filters (group, department), then hands both to GroupingByReport at level 1
        ' with a sort chosen by GroupByParam. It always returns an empty string: the rows arrive
        ' in returnData and the totals in the ByRef arguments.
        Dim StringShopCondition As String = ""
        Dim StringProductCondition As String = ""
        Dim dbCon As DataTable
        Dim RegionName As String

        Dim SelectQuery As String
        Dim GroupByQuery As String
        Dim OrderByQuery As String
        Dim dimProductName As String

        '******************************
        'For Group Condition
        If groupOfShopID <> "" Then
            ' NumericIDList keeps only whole-number entries, so "3, x,5" becomes IN (3,5).
            StringShopCondition = StringShopCondition & " AND a.ShopID IN (" & NumericIDList(groupOfShopID) & ")"

        End If


        If Trim(MemberIDList) <> "" Then
            StringShopCondition = StringShopCondition & " AND a.MemberDiscountID IN (" & NumericIDList(MemberIDList) & ")"
        End If

        RegionName = ""
        ' "0" means no group filter. Otherwise the code must exist in ProductGroup, because the
        ' first returned row is read directly, and the filter uses the code as stored there.
        If GroupCode <> "0" Then
            dbCon = objDB.List("select * from ProductGroup where ProductGroupCode IN ('" & Replace(GroupCode, "'", "''") & "')", objCnn)

            RegionName = dbCon.Rows(0)("ProductGroupCode")
            StringProductCondition = StringProductCondition & " AND a.ProductGroupCode IN ('" & Replace(RegionName, "'", "''") & "')"
        End If
        ' When both a group and a department are given, both conditions are ANDed. RegionName then
        ' ends up holding the department code.
        If DeptCode <> "0" Then
            dbCon = objDB.List("select * from ProductDept where ProductDeptCode IN ('" & Replace(DeptCode, "'", "''") & "')", objCnn)

            RegionName = dbCon.Rows(0)("ProductDeptCode")
            StringProductCondition = StringProductCondition & " AND a.ProductDeptCode IN ('" & Replace(RegionName, "'", "''") & "')"
        End If

        ' The dates are inserted as-is, so they must already be SQL literals such as '2026-11-01'.
        ' The range is half-open: to cover all of November, pass '2026-11-01' and '2026-12-01'.
        If (StartDate <> "") And (EndDate <> "") Then
            StringShopCondition = StringShopCondition & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        If (StartTime <> "") And (EndTime <> "") Then
            ' Compares seconds since midnight of OpenTime, inclusive at both ends. A window such
            ' as 22:00 to 02:00 therefore matches nothing, because no time is both at least 22:00
            ' and at most 02:00.
            StringShopCondition = StringShopCondition & " AND (TIME_TO_SEC(a.OpenTime) >= TIME_TO_SEC('" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(StartTime) & "') AND TIME_TO_SEC(a.OpenTime) <= TIME_TO_SEC('" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(EndTime) & "') )"
        End If
        '------------------------------------------------
        Dim OrderByStr As String
        ' GroupByParam 2 ranks by quantity, 3 by sale ascending and 4 by quantity ascending; any
        ' other value keeps sale descending. The second key breaks ties.
        OrderByStr = " TotalSale desc, TotalQty desc "

        If GroupByParam = 2 Then
            OrderByStr = " TotalQty desc, TotalSale desc "
        ElseIf GroupByParam = 3 Then
            OrderByStr = " TotalSale asc, TotalQty asc "
        ElseIf GroupByParam = 4 Then
            OrderByStr = " TotalQty asc, TotalSale asc "
        End If

        dimProductName = ProductNameForReport(objCnn)
        SelectQuery = ""
        GroupByQuery = ""

        ' With ReportType 1, the name comes from the per-call product table through alias p.
        ' Otherwise it comes from the joined Products column named by ProductNameForReport. Either
        ' way, a missing product falls back to OtherFoodName.
        If ReportType = 1 Then
            SelectQuery = "OtherFoodName, p.ProductCode,IF(p.ProductName is NULL, OtherFoodName, p.ProductName) AS ProductName"
            GroupByQuery = "OtherFoodName, p.ProductCode"
        Else
            SelectQuery = "OtherFoodName, a.ProductCode,IF(p.ProductName is NULL, OtherFoodName, p." & dimProductName & ") AS ProductName"
            GroupByQuery = "OtherFoodName, a.ProductCode"
        End If

        OrderByQuery = OrderByStr
        ' The ORDER BY keyword is prefixed here, and level 1 asks for per-product rows.
        returnData = GroupingByReport(grandTotalQty, grandTotalPrice, grandTotalSalePrice, StringShopCondition, StringProductCondition, SelectQuery, GroupByQuery, " ORDER BY " & OrderByQuery, NumDisplay, groupOfShopID, ReportType, 1, objCnn)
        Return ""

    End Function
    '*********************************************************************************************


    '*********************************************************************************************
    '       Sharing Sale
    '*********************************************************************************************
    Public Function SharingSaleReports(ByRef returnData As DataTable, ByRef grandTotalQty As Double, ByRef grandTotalPrice As Double, ByRef grandTotalSalePrice As Double, ByRef GraphData As DataSet, _
                                 ByVal StartDate As String, ByVal EndDate As String, _
                                 ByVal groupOfShopID As String, _
                                 ByVal GroupCode As String, ByVal DeptCode As String, _
                                 ByVal DisplayGraph As Boolean, _
                                 ByVal LangID As Integer, _
                                 ByVal MemberIDList As String, _
                                 ByVal ReportType As Integer, _
                                 ByVal isOrderBySalePercent As Boolean, _
                                 ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        ' Shares the filter building of TopSaleReports but has no time window and no row limit.
        ' The grouping level depends on which filters are set: no group gives one row per group
        ' (level 3), a group without a department gives departments (level 2), and both give
        ' products (level 1).
        Dim StringShopCondition As String = ""
        Dim StringProductCondition As String = ""
        Dim dbCon As DataTable
        Dim RegionName As String

        Dim OrderByStr As String
        Dim SelectQuery As String
        Dim GroupByQuery As String
        Dim OrderingLevel As Integer


        '******************************
        'For Group Condition
        If groupOfShopID <> "" Then
            StringShopCondition = StringShopCondition & " AND a.ShopID IN (" & NumericIDList(groupOfShopID) & ")"

        End If


        If Trim(MemberIDList) <> "" Then
            StringShopCondition = StringShopCondition & " AND a.MemberDiscountID IN (" & NumericIDList(MemberIDList) & ")"
        End If

        RegionName = ""
        If GroupCode <> "0" Then
            dbCon = objDB.List("select * from ProductGroup where ProductGroupCode IN ('" & Replace(GroupCode, "'", "''") & "')", objCnn)

            RegionName = dbCon.Rows(0)("ProductGroupCode")
            StringProductCondition = StringProductCondition & " AND a.ProductGroupCode IN ('" & Replace(RegionName, "'", "''") & "')"
        End If
        If DeptCode <> "0" Then
            dbCon = objDB.List("select * from ProductDept where ProductDeptCode IN ('" & Replace(DeptCode, "'", "''") & "')", objCnn)

            RegionName = dbCon.Rows(0)("ProductDeptCode")
            StringProductCondition = StringProductCondition & " AND a.ProductDeptCode IN ('" & Replace(RegionName, "'", "''") & "')"
        End If

        If (StartDate <> "") And (EndDate <> "") Then
            StringShopCondition = StringShopCondition & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        '------------------------------------------------

        OrderByStr = " SalePriceBeforeVAT desc, totalAmount desc "

        Dim dimProduct As String
        dimProduct = ProductNameForReport(objCnn)

        OrderingLevel = 1
        If ReportType = 1 Then
            ' The branch tests GroupCode first, so a department code given without a group still
            ' yields group-level rows.
            If GroupCode = "0" Then
                SelectQuery = "pg.ProductGroupName As PName,pg.ProductGroupCode As PCode"
                GroupByQuery = "pg.ProductGroupName, pg.ProductGroupCode"

                ' Only ReportType 1 honours isOrderBySalePercent; it replaces the alphabetical
                ' order with SalePercent descending.
                If Not (isOrderBySalePercent) Then
                    OrderByStr = " Order By pg.ProductGroupName"
                Else
                    OrderByStr = " Order By SalePercent DESC "
                End If

                OrderingLevel = 3
            ElseIf DeptCode = "0" Then
                SelectQuery = "pd.ProductDeptName As PName, pd.ProductDeptCode As PCode"
                GroupByQuery = "pd.ProductDeptCode, pd.ProductDeptCode"
                If Not (isOrderBySalePercent) Then
                    OrderByStr = " Order By pd.ProductDeptName"
                Else
                    OrderByStr = " Order By SalePercent DESC "
                End If
                OrderingLevel = 2
            Else
                SelectQuery = "p.ProductName As PName, p.ProductCode As PCode"
                GroupByQuery = "p.ProductName, p.ProductCode"
                If Not (isOrderBySalePercent) Then
                    OrderByStr = " Order By p.ProductName"
                Else
                    OrderByStr = " Order By SalePercent DESC "
                End If
            End If
        Else
            ' For other report types, columns are unqualified and the order is always by name.
            If GroupCode = "0" Then
                SelectQuery = "ProductGroupName As PName,ProductGroupCode As PCode"
                GroupByQuery = "ProductGroupName, ProductGroupCode"
                OrderByStr = " Order By ProductGroupName"
            ElseIf DeptCode = "0" Then
                SelectQuery = "ProductDeptName As PName,ProductDeptCode As PCode"
                GroupByQuery = "ProductDeptName, ProductDeptCode"
                OrderByStr = " Order By ProductDeptName"
            Else
                ' The product level uses the ProductNameForReport column both to display and to
                ' sort.
                SelectQuery = "p." & dimProduct & " As PName,p.ProductCode As PCode"
                GroupByQuery = "p." & dimProduct & ", p.ProductCode"
                OrderByStr = " Order By p." & dimProduct
            End If
        End If


        ' Here OrderByStr already contains its ORDER BY keyword, unlike TopSaleReports, which adds
        ' it at the call. NumDisplay is passed as 0.
        returnData = GroupingByReport(grandTotalQty, grandTotalPrice, grandTotalSalePrice, StringShopCondition, StringProductCondition, SelectQuery, GroupByQuery, OrderByStr, 0, groupOfShopID, ReportType, OrderingLevel, objCnn)
        Return ""

    End Function

#End Region


    '*************************************************
    '   Voucher Reports
    '*************************************************
    Public Function VoucherReports(ByVal LangID As Integer, ByVal Radio1 As Boolean, ByVal Radio2 As Boolean, _
                                   ByVal selMonth As Integer, ByVal selYear As Integer, ByVal DateFrom As String, _
                                   ByVal DateTo As String, ByVal ShopID As Integer, ByVal VoucherHeader As String, _
                                   ByVal VoucherNumber As String, _
                                   ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable

        ' Lists paid transactions (status 2) settled by voucher or by pay type 7. It filters by
        ' shop, voucher header, voucher numbers, and either month and year (Radio1) or a date
        ' range (Radio2). Radio1 wins when both flags are set.
        Dim Query As String
        Dim ShopConstr As String = ""
        Dim VoucherNumberArr() As String, AddStr As String
        Dim i As Integer

        Dim OrderByStr As String


        If ShopID > 0 Then
            ' A ShopID of zero or less means every shop.
            ShopConstr = ShopConstr & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        If Trim(VoucherHeader) <> "" Then
            ShopConstr = ShopConstr & " AND i.VoucherHeader='" & Replace(VoucherHeader, "'", "''") & "'"
        End If

        ' VoucherNumber must not be Nothing, since it is split directly. Non-numeric entries are
        ' dropped, so "12,abc,15" filters on IN (12,15), and an empty or all-text list adds no
        ' voucher filter.
        VoucherNumberArr = VoucherNumber.Split(","c)
        AddStr = ""
        For i = 0 To VoucherNumberArr.Length - 1
            If IsNumeric(VoucherNumberArr(i)) Then
                If AddStr = "" Then
                    AddStr = AddStr & VoucherNumberArr(i)
                Else
                    AddStr = AddStr & "," & VoucherNumberArr(i)
                End If
            End If
        Next

        If Trim(AddStr) <> "" Then
            ShopConstr = ShopConstr & " AND h.VoucherID IN (" & AddStr & ")"
        End If


        ' Month and year are filtered independently, and a zero skips either one: month 3 with
        ' year 0 matches March of every year.
        If Radio1 = True Then
            If (selMonth > 0) And (IsNumeric(selMonth)) Then
                ShopConstr = ShopConstr & " AND MONTH(a.SaleDate)=" & selMonth.ToString
            End If
            If (selYear > 0) And (IsNumeric(selYear)) Then
                ShopConstr = ShopConstr & " AND YEAR(a.SaleDate)=" & selYear.ToString
            End If
        ElseIf Radio2 = True Then
            If (Trim(DateFrom) <> "") And (Trim(DateTo) <> "") Then
                ' BETWEEN includes both ends, and like the other date filters the values must be
                ' SQL literals.
                ShopConstr = ShopConstr & " AND a.SaleDate BETWEEN " & DateFrom & " AND " & DateTo
            End If
        End If

        ' Sorting first by VTypeID puts the cash rows of the second UNION branch, which carry 0,
        ' ahead of typed vouchers.
        OrderByStr = " Order By VTypeID,ShopID,SaleDate,VoucherID,ReceiptYear,ReceiptMonth,ReceiptID"

        Query = "select a.ShopName,a.ShopCode,a.ShopID," & _
            "a.TransactionID,a.ComputerID,a.SaleDate,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear," & _
            "a.TransactionStatusID,a.PaidAmount,a.PayTypeID,a.PayTypeName,e.DocumentTypeHeader,Trim(a.PaidByName) AS CashCouponNumber,  " & _
            "IF(i.TypeID is NULL, 0, i.TypeID)  AS VTypeID, g.VoucherID, i.VoucherHeader" & _
            " from DummyTranPayment a " & _
            "left outer join DocumentType e ON a.CloseComputerID=e.ComputerID AND e.LangID=1 AND e.DocumentTypeID=8 " & _
            "left outer join PayByVoucher g ON a.TransactionID=g.TransactionID AND a.ComputerID=g.ComputerID " & _
            "LEFT OUTER JOIN Vouchers h ON g.VoucherTypeID=h.VoucherTypeID AND g.VoucherID=h.VoucherID AND " & _
            " h.ComputerID=g.VoucherComputerID " & _
            "left outer join VoucherDetail i ON h.VoucherTypeID=i.VoucherTypeID " & _
            "where a.TransactionStatusID=2 AND (g.VoucherID is not NULL OR a.PayTypeID=7) " & ShopConstr & OrderByStr

        'NOTE:: criteria of 'a.PayTypeID=7' is for CASH payment (PayTypeID=7) which haven't been split to PayByVoucher table


        Query = "select Distinct a.ShopName,a.ShopCode,a.ShopID,a.TransactionID,a.ComputerID,a.SaleDate,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.TransactionStatusID, " & _
                "e.DocumentTypeHeader,'' AS CashCouponNumber, i.TypeID AS VTypeID, g.VoucherID, i.VoucherHeader " & _
                "from DummyTranPayment a left outer join DocumentType e ON a.CloseComputerID=e.ComputerID AND e.LangID=1 AND e.DocumentTypeID=8 " & _
                " Left outer join PayByVoucher g ON a.TransactionID=g.TransactionID AND a.ComputerID=g.ComputerID " & _
                " LEFT OUTER JOIN Vouchers h ON g.VoucherTypeID=h.VoucherTypeID AND g.VoucherID=h.VoucherID AND " & _
                " h.ComputerID=g.VoucherComputerID " & _
                " left outer join VoucherDetail i ON h.VoucherTypeID=i.VoucherTypeID " & _
                " where a.TransactionStatusID=2 AND g.VoucherID is not NULL AND a.PayTypeID <> 7 " & ShopConstr & _
                " UNION select Distinct a.ShopName,a.ShopCode,a.ShopID,a.TransactionID,a.ComputerID,a.SaleDate,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.TransactionStatusID, " & _
                "e.DocumentTypeHeader,Trim(a.PaidByName) AS CashCouponNumber,  0 AS VTypeID, 0 as VoucherID, '' as VoucherHeader " & _
                "from DummyTranPayment a left outer join DocumentType e ON a.CloseComputerID=e.ComputerID AND e.LangID=1 AND e.DocumentTypeID=8 " & _
                " Left outer join PayByVoucher g ON a.TransactionID=g.TransactionID AND a.ComputerID=g.ComputerID " & _
                " LEFT OUTER JOIN Vouchers h ON g.VoucherTypeID=h.VoucherTypeID AND g.VoucherID=h.VoucherID AND " & _
                " h.ComputerID=g.VoucherComputerID " & _
                " left outer join VoucherDetail i ON h.VoucherTypeID=i.VoucherTypeID " & _
                " where a.TransactionStatusID=2 AND a.PayTypeID=7 AND g.VoucherID IS NULL " & ShopConstr & OrderByStr

        ' The query in use is the UNION of voucher payments that are not pay type 7 with pay type
        ' 7 rows that have no PayByVoucher link. The UNION removes duplicate rows, and the
        ' trailing ORDER BY sorts the combined result. ShopConstr is added to both branches, so a
        ' voucher header or voucher number filter also excludes every cash row, whose h and i
        ' columns are NULL.
        Return objDB.List(Query, objCnn)


    End Function

    ''' <summary>
    ''' Splits on commas, trims each part and keeps those that parse as Long, rebuilding a comma
    ''' list of canonical numbers: " 4, 07,x,-2" gives "4,7,-2". The result contains only digits,
    ''' minus signs and commas, and is empty when no part parses.
    ''' </summary>
    Private Function NumericIDList(ByVal idList As String) As String
        Dim result As String = ""
        Dim value As Long
        For Each part As String In idList.Split(","c)
            If Long.TryParse(Trim(part), value) Then
                If result = "" Then
                    result = value.ToString
                Else
                    result = result & "," & value.ToString
                End If
            End If
        Next
        Return result
    End Function

End Class
