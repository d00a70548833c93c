Imports System.Math
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports BackOfficeClass.Configuration

Partial Public Class StReports

    ''' <summary>
    ''' Spreads each bill's service charge plus its VAT across that bill's payments, in proportion
    ''' to each payment's share of the bill's paid total. It sums the shares per pay type and
    ''' renders a three-column HTML table with each type's percentage of the total.
    ''' </summary>
    Public Function ServiceChargeSummary(ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As String
        Dim myTable As DataTable
        Dim i, j As Integer

        Dim returnStr As String, SQL As String
        Dim tmpStr As String = ""
        Dim subTotal As Double

        Dim str_Where As String = ""

        ''--Check Level of Staff--''
        If ShopID = 0 Then
            ' Builds a comma list of product level ids prefixed with "0". Rows 3 and 7 give
            ' ",3,7", which becomes "0,3,7". The shop filter below is added only when ShopID > 0,
            ' so with ShopID 0 the query covers all shops.
            Dim dtShop As DataTable = getInfo.GetProductLevel(-999, objCnn)
            For j = 0 To dtShop.Rows.Count - 1
                tmpStr = tmpStr & "," & dtShop.Rows(j)("ProductLevelID").ToString()
            Next
            If tmpStr <> "" Then
                tmpStr = "0" & tmpStr
            End If
        Else
            tmpStr = ShopID.ToString
        End If

        ' The dates must arrive as SQL date literals. The range includes StartDate and excludes
        ' EndDate.
        If StartDate <> "" And EndDate <> "" Then
            str_Where = str_Where + " AND (a.SaleDate >= " + StartDate + " AND a.SaleDate < " + EndDate + ")"
        End If

        If ShopID > 0 Then
            str_Where = str_Where + " AND a.ShopID IN (" & tmpStr & ")"
        End If

        ' str_Where is appended to both the outer query and the per-bill total subquery, so both
        ' see the same rows.
        str_Where = str_Where + " AND a.DocType=8 AND a.TransactionStatusID=2 AND a.ReceiptID>0"

        ''Prepare Result Page''
        SQL = "select a.PayTypeID,a.PayTypeName,IFNULL(SUM(a.PaidAmount*(a.ServiceCharge+a.ServiceChargeVAT)/d.PayAmount),0) As ServiceChargePay from DummyTranPayment a, (select a.TransactionID,a.ComputerID,SUM(a.PaidAmount) As PayAmount From DummyTranPayment a where 0=0 " & str_Where & " group by a.TransactionID,a.ComputerID) d where a.TransactionID=d.TransactionID AND a.ComputerID=d.ComputerID " & str_Where & " group by a.PayTypeID,a.PayTypeName order by a.PayTypeID"

        returnStr = ""
        returnStr = returnStr & "<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        returnStr = returnStr & "<tr bgColor=""" & AdminBGColor & """>"
        returnStr = returnStr & "<td colspan=""3"" align=""center"" class=""tdHeader"">Service Charge Summary</td>"
        returnStr = returnStr & "</tr>"

        returnStr = returnStr & "<tr bgColor=""" & AdminBGColor & """>"
        returnStr = returnStr & "<td align=""center"" class=""tdHeader"">Payment Type</td>"
        returnStr = returnStr & "<td align=""center"" class=""tdHeader"">Service Charge</td>"
        returnStr = returnStr & "<td align=""center"" class=""tdHeader"">%</td>"
        returnStr = returnStr & "</tr>"

        ' Each payment gets PaidAmount × (ServiceCharge + ServiceChargeVAT) / bill paid total. For
        ' a bill with 10.00 charge and 0.70 VAT, paid 60 cash and 40 card, cash gets 60 × 10.70 /
        ' 100 = 6.42 and card gets 4.28. IFNULL turns an all-NULL sum into 0.
        myTable = objDB.List(SQL, objCnn)

        ' tmpStr is reused here as the CSS class for every data cell.
        tmpStr = "smallText"
        subTotal = 0
        ' The first pass totals all rows so the second pass can show each row's share.
        For i = 0 To myTable.Rows.Count - 1
            subTotal += myTable.Rows(i)("ServiceChargePay")
        Next
        For i = 0 To myTable.Rows.Count - 1
            returnStr = returnStr & "<tr>"
            returnStr += "<td align=""right"" class=""" + tmpStr + """>" + myTable.Rows(i)("PayTypeName") + "</td>"
            returnStr = returnStr & "<td class=""" & tmpStr & """ align=""right"">" & Format(myTable.Rows(i)("ServiceChargePay"), "##,##0.00") & "</td>"
            ' A zero total would divide by zero, so "-" is shown instead. For example, 6.42 of
            ' 10.70 shows 60.00%.
            returnStr = returnStr & "<td class=""" & tmpStr & """ align=""right"">" & If(subTotal <> 0, Format(((myTable.Rows(i)("ServiceChargePay") * 100) / subTotal), "##,##0.00") & "%", "-") & "</td>"

            returnStr = returnStr & "</tr>"
        Next

        returnStr = returnStr & "<tr bgColor=""" & GrayBGColor & """>"
        returnStr = returnStr & "<td align=""right"" class=""" & tmpStr & """>" & "Total" & "</td>"
        returnStr = returnStr & "<td class=""" & tmpStr & """ align=""right"">" & Format(subTotal, "##,##0.00") & "</td>"
        ' The total row always shows 100.00%, even when the total is zero.
        returnStr = returnStr & "<td class=""" & tmpStr & """ align=""right"">" & Format(100, "##,##0.00") & "%</td>"
        returnStr = returnStr & "</tr>"

        returnStr = returnStr & "</table>"

        Return returnStr
    End Function

    ''' <summary>
    ''' Returns the Products column to use as the product name, chosen by ProgramPropertyValue
    ''' (ProgramTypeID 2, PropertyID 8, KeyID 1). A value of 1 picks ProductName1 and 97 picks
    ''' ProductDesp. A missing row, non-numeric text or any other value keeps ProductName. Callers
    ''' splice the result into SQL as a column name.
    ''' </summary>
    Public Function ProductNameForReport(ByVal objCnn As MySqlConnection) As String
        Dim dtOption As New DataTable
        Dim sqlSearchOption As String = "ProductName"
        dtOption = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=8 AND KeyID=1", objCnn)

        If dtOption.Rows.Count > 0 Then
            If IsNumeric(dtOption.Rows(0)("PropertyValue")) = True Then
                If dtOption.Rows(0)("PropertyValue") = 1 Then
                    sqlSearchOption = "ProductName1"
                ElseIf dtOption.Rows(0)("PropertyValue") = 97 Then
                    sqlSearchOption = "ProductDesp"
                End If
            End If
        End If
        Return (sqlSearchOption)
    End Function

    ''' <summary>
    ''' Fills dtTable with one row per shop and sale date, with day, month, year and MySQL DayOfWeek
    ''' (1 = Sunday) as separate columns. ReportType 1 sums item SalePrice from DummyTran, excluding
    ''' ProductSetType -1 and -3. Any other value sums PaidAmount from DummyTranPayment.
    ''' </summary>
    Public Function DailySaleByShopReport(ByRef dtTable As DataTable, ByVal ReportType As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal OrderBy As String, ByVal objCnn As MySqlConnection) As String
        Dim str_Where As String = ""
        Dim result As String
        Dim SQL As String

        'Prepare Condition
        If StartDate <> "" And EndDate <> "" Then
            str_Where = str_Where + " AND (a.SaleDate >= " + StartDate + " AND a.SaleDate < " + EndDate + ")"
        End If

        str_Where = str_Where + " AND a.DocType=8"
        If ReportType = 1 Then
            SQL = "select a.ShopID,a.ShopName,DayOfMonth(a.SaleDate) As SaleDay,MONTH(a.SaleDate) As SaleMonth,YEAR(a.SaleDate) As SaleYear,DayOfWeek(a.SaleDate) As DayOfWeekVal,SUM(a.SalePrice) As TotalSale from DummyTran a where a.TransactionStatusID=2 AND a.ReceiptID>0 AND a.ProductSetType NOT IN (-1,-3) " & str_Where & " group by a.ShopID,a.ShopName,a.SaleDate"
        Else
            SQL = "select a.ShopID,a.ShopName,DayOfMonth(a.SaleDate) As SaleDay,MONTH(a.SaleDate) As SaleMonth,YEAR(a.SaleDate) As SaleYear,DayOfWeek(a.SaleDate) As DayOfWeekVal,SUM(a.PaidAmount) As TotalSale from DummyTranPayment a where a.TransactionStatusID=2 AND a.ReceiptID>0 " & str_Where & " group by a.ShopID,a.ShopName,a.SaleDate"
        End If

        dtTable = objDB.List(SQL, objCnn)
        Return result
    End Function

    ''' <summary>
    ''' Works in a fixed order. It ranks groups, departments and products into per-call tables and
    ''' copies the filtered sales with those ranks into DummyPLUReport_. It then reads that table
    ''' twice, as ProductData (shops merged) and dtTable (per shop). Finally it loads main prices
    ''' into ProductPrice and drops all the per-call tables.
    ''' </summary>
    Public Function PLUSaleByShopReport(ByRef ProductData As DataTable, ByRef ProductPrice As DataTable, ByRef dtTable As DataTable, ByVal ReportType As Integer, ByVal groupOfShopID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal OrderBy As String, ByVal StaffID As Integer, ByVal includeBonusProduct As Boolean, ByVal objCnn As MySqlConnection) As String
        Dim dtShop As DataTable
        Dim j As Integer

        Dim SQL As String

        Dim str_Where As String = ""
        Dim str_Having As String

        Dim str_ProductGroup_Where As String = ""

        ' The chosen name column is used in both product ordering inserts.
        Dim sqlSearchOption As String = ProductNameForReport(objCnn)

        Dim tmpStr, DummyNo As String

        '============================================================== Start of Create Auto Group and Dept Ordering ===================================================================
        DummyNo = Now.ToString("yyyyMMddHHmmssfff", Globalization.CultureInfo.InvariantCulture)

        ' Widens the catalogue filter to every shop whose MasterShop matches a nonzero
        ' MasterShopLink of a requested shop, then adds the requested ids. For example, "3" linked
        ' to master 1, with shops 5 and 6 under master 1, gives "5, 6, 3". With no link, the list
        ' stays "3". Sales are still filtered by the original groupOfShopID.
        If groupOfShopID <> "" Then
            SQL = "Select Distinct ProductLevelID From ProductLevel " & _
                       " Where MasterShop IN (Select Distinct MasterShopLink From ProductLevel Where MasterShopLink <> 0 AND ProductLevelID IN (" & groupOfShopID & ")) "
            dtShop = objDB.List(SQL, objCnn)
            If dtShop.Rows.Count = 0 Then
                tmpStr = groupOfShopID
            Else
                tmpStr = ""
                For j = 0 To dtShop.Rows.Count - 1
                    tmpStr &= dtShop.Rows(j)("ProductLevelID") & ", "
                Next
                tmpStr = tmpStr & groupOfShopID
            End If
            str_ProductGroup_Where = " AND pg.ProductLevelID IN (" & tmpStr & ") "
        Else
            ' With no shop list, the ordering tables cover the whole catalogue.
            str_ProductGroup_Where = " "
        End If

        If StartDate <> "" And EndDate <> "" Then
            str_Where = str_Where + " AND (a.SaleDate >= " + StartDate + " AND a.SaleDate < " + EndDate + ")"
        End If
        If groupOfShopID <> "" Then
            str_Where = str_Where + " AND a.ShopID IN (" + groupOfShopID + ") "
        End If

        str_Where = str_Where + " AND a.DocType=8"

        str_Having = ""

        ' Every temporary table name ends in DummyNo, the call's millisecond timestamp, so
        ' concurrent runs stay apart.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & DummyNo, objCnn)
        ' AUTO_INCREMENT numbers rows in insert order. Because the insert is sorted by
        ' ProductGroupCode, GroupOrdering is the rank of the code: codes "A10" and "B02" get 1 and
        ' 2. Codes containing "TW:" are left out, and grouping by code gives one row per code.
        objDB.sqlExecute("create table DummyGroupOrdering_" & DummyNo & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductGroupCode varchar(100), ProductGroupName varchar(200))", objCnn)
        SQL = "insert into DummyGroupOrdering_" & DummyNo & " (NumCount,ProductGroupCode,ProductGroupName) select count(*),ProductGroupCode,ProductGroupName from ProductGroup pg " & _
           " where ProductGroupCode NOT LIKE '%TW:%'" & str_Having & str_ProductGroup_Where & " group by ProductGroupCode order by ProductGroupCode "
        objDB.sqlExecute(SQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & DummyNo, objCnn)
        ' Ranks department codes the same way. The join to ProductGroup lets the shop list filter
        ' departments.
        objDB.sqlExecute("create table DummyDeptOrdering_" & DummyNo & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductDeptCode varchar(100), ProductDeptName varchar(200))", objCnn)
        SQL = "insert into DummyDeptOrdering_" & DummyNo & " (NumCount,ProductDeptCode,ProductDeptName) select count(*),pd.ProductDeptCode,pd.ProductDeptName from ProductDept pd, ProductGroup pg" & _
           " where pd.ProductGroupID = pg.ProductGroupID AND pd.ProductDeptCode NOT LIKE '%TW:%'" & str_Having & str_ProductGroup_Where & _
           " group by pd.ProductDeptCode  order by ProductDeptCode"

        objDB.sqlExecute(SQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering_" & DummyNo, objCnn)
        objDB.sqlExecute("create table DummyProductOrdering_" & DummyNo & " (ProductOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductCode varchar(100), ProductName varchar(255))", objCnn)


        ' Ranks codes of products that are not deleted, with the name taken from the configured
        ' column.
        SQL = "insert into DummyProductOrdering_" & DummyNo & " (NumCount,ProductCode,ProductName) select count(*),ProductCode," + sqlSearchOption + " from Products p, ProductDept pd, ProductGroup pg where p.Deleted = 0 AND p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND  ProductCode NOT LIKE '%TW:%'" & str_Having & str_ProductGroup_Where & " group by p.ProductCode  order by ProductCode"
        objDB.sqlExecute(SQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering2_" & DummyNo, objCnn)
        ' A second table holds deleted products, so items sold before deletion still get a name.
        ' Only the first table supplies ProductOrdering.
        objDB.sqlExecute("create table DummyProductOrdering2_" & DummyNo & " (ProductOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductCode varchar(100), ProductName varchar(255))", objCnn)

        '--- To Pick Deleted Product Into Report
        SQL = "insert into DummyProductOrdering2_" & DummyNo & " (NumCount,ProductCode,ProductName) select count(*),ProductCode," + sqlSearchOption + " from Products p, ProductDept pd, ProductGroup pg" & _
              " where p.Deleted=1 AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID AND ProductCode NOT LIKE '%TW:%'" & str_Having & str_ProductGroup_Where & " group by p.ProductCode  order by ProductCode"
        objDB.sqlExecute(SQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPLUReport_" & DummyNo, objCnn)
        objDB.sqlExecute("create table DummyPLUReport_" & DummyNo & " (GroupOrdering int, DeptOrdering int, ProductOrdering int, ShopID int, ShopName varchar(200), OtherFoodName varchar(255), ProductCode varchar(100), ProductDeptCode varchar(100), ProductGroupCode varchar(100), ProductName varchar(255), ProductDeptName varchar(255), ProductGroupName varchar(255), TotalQty decimal(18,4), TotalPrice decimal(18,4), TotalRetailPrice decimal(18,4), SalePrice decimal(18,4), OrderStatusID tinyint)", objCnn)


        ' Order statuses 3 and 4 are always excluded. Status 5 is also excluded unless
        ' includeBonusProduct is True.
        Dim excludedOrderStatus As String = " 3,4 "    ''--Void and Discount Product
        If includeBonusProduct = False Then excludedOrderStatus += ",5"

        ' Retail value per row depends on ProductSetType. At 0 or above it uses TotalRetailPrice.
        ' At -4 it uses SalePrice. Other negatives use TotalPrice. Left joins keep sales whose
        ' product is missing, with null codes and ranks. A name from p1 is preferred and p2 is the
        ' fallback.
        SQL = "Select GroupOrdering,DeptOrdering,p1.ProductOrdering,ShopID,ShopName,OtherFoodName,aa.ProductCode,aa.ProductDeptCode,aa.ProductGroupCode, " & _
              " IF(p1.ProductName is NULL,p2.ProductName,p1.ProductName) As ProductName,ProductDeptName,ProductGroupName,Amount,TotalPrice,TotalRetailPrice, SalePrice, OrderStatusID From" & _
              " (SELECT a.ShopID,a.ShopName,OtherFoodName, p.ProductCode AS ProductCode, pd.ProductDeptCode As ProductDeptCode, " & _
              " pg.ProductGroupCode As ProductGroupCode,SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice, " & _
              " SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,IF (ProductSetType<0, TotalPrice,0)))) AS TotalRetailPrice, " & _
              " SUM(SalePrice) As SalePrice, " & _
              " SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, " & _
              " SUM(OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
              " SUM(PricePromotionDiscount) AS PricePromotionDiscount, a.OrderStatusID " & _
              " FROM DummyTran a left outer join Products p ON a.ProductID=p.ProductID " & _
              " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " & _
              " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
              " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (" & excludedOrderStatus & ") AND ReceiptID > 0 " & str_Where & _
              " group by a.ShopID,a.ShopName,OtherFoodName,OrderStatusID,ProductSetType,a.VATType, p.ProductCode, pd.ProductDeptCode,pg.ProductGroupCode, a.OrderStatusID) aa" & _
              " Left outer join DummyGroupOrdering_" & DummyNo & " g1 on aa.ProductGroupCode=g1.ProductGroupCode" & _
              " Left outer join DummyDeptOrdering_" & DummyNo & " d1 ON aa.ProductDeptCode=d1.ProductDeptCode" & _
              " Left outer join DummyProductOrdering_" & DummyNo & " p1 ON aa.ProductCode=p1.ProductCode" & _
              " Left outer join DummyProductOrdering2_" & DummyNo & " p2 ON aa.ProductCode=p2.ProductCode" & _
              " Order by g1.GroupOrdering,d1.DeptOrdering,p1.ProductName "

        ' Columns are filled by position, so Amount lands in TotalQty. Both lists must keep the
        ' same order.
        objDB.sqlExecute("insert into DummyPLUReport_" & DummyNo & " (GroupOrdering,DeptOrdering,ProductOrdering,ShopID,ShopName,OtherFoodName,ProductCode,ProductDeptCode,ProductGroupCode,ProductName,ProductDeptName,ProductGroupName,TotalQty,TotalPrice,TotalRetailPrice,SalePrice, OrderStatusID) " & SQL, objCnn)

        ' Status 2 is folded into 1 so the reads below merge them into a single row per product.
        SQL = "Update DummyPLUReport_" & DummyNo & " Set OrderStatusID = 1 where OrderStatusID = 2"
        objDB.sqlExecute(SQL, objCnn)

        ' Null group or department ranks are read as 0. Grouping without ShopID adds up every
        ' shop's rows for a product.
        SQL = "select count(*),IF(GroupOrdering is NULL,0,GroupOrdering) As GroupOrdering,IF(DeptOrdering is NULL,0,DeptOrdering) As DeptOrdering, ProductOrdering,ProductCode,OtherFoodName,ProductName,ProductDeptCode,ProductDeptName,ProductGroupCode,ProductGroupName," & _
              " OrderStatusID, Sum(TotalRetailPrice) as TotalRetailPrice, Sum(TotalPrice) as totalPrice, Sum(TotalQty) as TotalQty" & _
              " From DummyPLUReport_" & DummyNo & " group by GroupOrdering,DeptOrdering,ProductOrdering,ProductCode,OtherFoodName,ProductName,ProductDeptCode, " & _
              " ProductDeptName,ProductGroupCode,ProductGroupName, OrderStatusID Order by GroupOrdering,DeptOrdering,ProductOrdering, OrderStatusID "
        ProductData = objDB.List(SQL, objCnn)

        ' Same totals as above, but kept per shop and ShopName.
        SQL = "Select GroupOrdering,DeptOrdering,ProductOrdering,ShopID,ShopName,OtherFoodName,ProductCode,ProductDeptCode,ProductGroupCode,ProductName, " & _
              " ProductDeptName,ProductGroupName, OrderStatusID, SUM(TotalQty) As TotalQty,SUM(TotalPrice) As TotalPrice,SUM(TotalRetailPrice) As TotalRetailPrice, " & _
              " SUM(SalePrice) As SalePrice From DummyPLUReport_" & DummyNo & " Group by GroupOrdering,DeptOrdering,ProductOrdering,ShopID,ShopName,OtherFoodName,ProductCode,ProductDeptCode,ProductGroupCode,ProductName," & _
              " ProductDeptName,ProductGroupName, OrderStatusID "
        dtTable = objDB.List(SQL, objCnn)


        ' Single quotes in the SQL are doubled so the text fits inside a quoted literal. The time
        ' uses the {ts '...'} timestamp escape.
        SQL = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" _
        & Replace(SQL, "'", "''") & "', {ts '" _
        & Now.Year & Format(Now(), "-MM-dd HH:mm:ss") _
        & "'})"

        ' Lists main prices only (mainprice=1). Rows for products that are not deleted come before
        ' deleted ones, and higher prices come first.
        SQL = "select ProductCode,pp.productprice from Products p, productprice pp where p.productid=pp.productid and pp.mainprice=1 order by p.Deleted,pp.productprice desc"

        ProductPrice = objDB.List(SQL, objCnn)

        ' DROP TABLE IF EXISTS does nothing for a name that was never created, so every suffix can
        ' be dropped unconditionally.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & DummyNo, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & DummyNo, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering_" & DummyNo, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPLUReport_" & DummyNo, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProductOrdering2_" & DummyNo, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & DummyNo, objCnn)
    End Function
End Class
