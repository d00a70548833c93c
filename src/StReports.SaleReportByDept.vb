Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Partial Public Class StReports

    ''' <summary>
    ''' Builds the department sales table, or with ShowGroup the product group sales table, from
    ''' DummyTran, and fills PaymentResult and PayByCreditMoney through ByRef. The filters are
    ''' assembled once into two SQL fragments and the ordering tables are rebuilt. Then the
    ''' credit-money summary, the payment summary and the main sales query run on objCnn, in that
    ''' order. outputString comes back empty and grandTotal as 0; VATTotal and GraphData are not
    ''' assigned here.
    ''' </summary>
    Public Function SaleReportByDept(ByVal ShowGroup As Boolean, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef PaymentResult As DataTable, ByRef PayByCreditMoney As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal ReportType As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = ""
        Dim CopyTableSuffix, rndKey As String
        Dim objBOPref As BackOfficeClass.Configuration.CPreferences = New BackOfficeClass.Configuration.CPreferences()
        ' Row 0 of the preferences for id 1 must exist. Its ImportDataToCopyTable flag decides
        ' whether credit-money payments are read from a per-shop copy table.
        Dim dtPref As DataTable = objBOPref.PropertyInfo(1, objCnn)
        Dim iCopyCr As Integer
        Dim ZeroPadding As String = ""
        Dim strFilterAdd As String
        Dim strSQL_Cr As String

        ' With the flag on, the shop id is left-padded with zeros to four digits to form the table
        ' suffix. ShopID 7 has length 1, so the loop runs three times and the table becomes
        ' paybycreditmoney0007. ShopID 12345 runs the loop zero times and keeps all five digits.
        If dtPref.Rows(0)("ImportDataToCopyTable") = 1 Then
            For iCopyCr = 1 To 4 - Len(ShopID.ToString)
                ZeroPadding += "0"
            Next
            CopyTableSuffix = ZeroPadding + ShopID.ToString
        Else
            CopyTableSuffix = ""
        End If
        ' strSQL collects extra WHERE conditions, each starting with AND, for queries that alias
        ' DummyTran or DummyTranPayment as a. A single transaction is picked only when both ids
        ' are positive; otherwise rows are limited to DocType 8. The two filters never apply
        ' together.
        If TransactionID > 0 And ComputerID > 0 Then
            strSQL = strSQL & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        Else
            strSQL = strSQL & " AND a.DocType=8"
        End If

        ' strFilterAdd carries the same shop and date limits for the credit-money table, which
        ' uses unprefixed ShopID and PayDate instead of a.ShopID and a.SaleDate.
        strFilterAdd = ""
        ' A ShopID of 0 or below adds no shop limit, so sales from every shop are summed together.
        If ShopID > 0 Then
            strSQL = strSQL & " AND a.ShopID IN (" & ShopID.ToString & ")"
            strFilterAdd = strFilterAdd & " AND ShopID IN (" & ShopID.ToString & ")"
        End If

        ' A date limit is added only when both dates are non-empty; one date alone adds nothing.
        ' The dates are pasted into the SQL verbatim, so each must already be a valid SQL date
        ' expression, quotes included. The range is half-open, so rows dated exactly EndDate are
        ' excluded.
        If StartDate <> "" And EndDate <> "" Then
            strSQL = strSQL & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            strFilterAdd = strFilterAdd & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
        End If
        ' With no shop and no date limit, the always-false 0=1 makes the credit-money summary
        ' return no rows rather than every credit payment on record.
        If Trim(strFilterAdd) = "" Then
            strFilterAdd = " AND 0=1"
        End If

        ' Sums credit-money payments with status 2 per payment type. The left join keeps payment
        ' types that are missing from paytype, giving them a null PayTypeName.
        strSQL_Cr = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & CopyTableSuffix & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & strFilterAdd & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
        PayByCreditMoney = objDB.List(strSQL_Cr, objCnn)

        ' rndKey names the ordering tables and ends up as "A". Every call therefore drops and
        ' recreates DummyGroupOrdering_A and DummyDeptOrdering_A.
        rndKey = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString
        rndKey = "A"

        ' ShowGroup False yields one row per department with its group; True collapses departments
        ' into one row per product group. ReportType 1 keeps only ProductSetType >= 0 rows, while
        ' other report types keep every type except -1 and -3.
        If ShowGroup = False Then
            If ReportType = 1 Then

                Dim chkNotPriceTWCount As Boolean = False
                If chkNotPriceTWCount = True Then
                    Dim strAddSQL As String = ""

                    If ShopID > 0 Then
                        strAddSQL = " AND ProductLevelID=" & ShopID.ToString
                    End If
                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & rndKey, objCnn)
                    objDB.sqlExecute("create table DummyGroupOrdering_" & rndKey & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductGroupCode varchar(100), ProductGroupName varchar(200))", objCnn)
                    objDB.sqlExecute("insert into DummyGroupOrdering_" & rndKey & " (NumCount,ProductGroupCode,ProductGroupName) select count(*),ProductGroupCode,ProductGroupName from ProductGroup where ProductGroupCode NOT LIKE '%TW:%'" & strAddSQL & " group by ProductGroupCode order by ProductGroupCode", objCnn)
                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & rndKey, objCnn)
                    objDB.sqlExecute("create table DummyDeptOrdering_" & rndKey & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductDeptCode varchar(100), ProductDeptName varchar(200))", objCnn)
                    objDB.sqlExecute("insert into DummyDeptOrdering_" & rndKey & " (NumCount,ProductDeptCode,ProductDeptName) select count(*),pd.ProductDeptCode,pd.ProductDeptName from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pd.ProductDeptCode NOT LIKE '%TW:%'" & strAddSQL & " group by pd.ProductDeptCode  order by ProductDeptCode", objCnn)
                    strSQL_Cr = "select * from (SELECT REPLACE(pd.ProductDeptCode,'TW:','') As ProductDeptCode" & _
                    ",REPLACE(pg.ProductGroupCode,'TW:','') As ProductGroupCode" & _
                    ",SUM(Amount) AS Amount" & _
                    ",SUM(TotalPrice) AS TotalPrice" & _
                    ",SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice" & _
                    ",SUM(SalePrice) As SalePrice" & _
                    ", SUM(MemberDiscount) AS MemberDiscount" & _
                    ", SUM(StaffDiscount) AS StaffDiscount" & _
                    ", SUM(CouponDiscount) AS CouponDiscount" & _
                    ", SUM(VoucherDiscount) AS VoucherDiscount" & _
                    ", SUM(OtherPercentDiscount) AS OtherPercentDiscount" & _
                    ", SUM(EachProductOtherDiscount) AS EachProductOtherDiscount" & _
                    ", SUM(PricePromotionDiscount) AS PricePromotionDiscount" & _
                    " FROM DummyTran a" & _
                    " left outer join Products p ON a.ProductID=p.ProductID" & _
                    " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
                    " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" & _
                    " WHERE TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType >= 0 " & strSQL & _
                    " group by REPLACE(pd.ProductDeptCode,'TW:',''),REPLACE(pg.ProductGroupCode,'TW:','')) aa" & _
                    " left outer join DummyGroupOrdering_" & rndKey & " g1" & _
                    " on aa.ProductGroupCode=g1.ProductGroupCode" & _
                    " left outer join DummyDeptOrdering_" & rndKey & " d1" & _
                    " ON aa.ProductDeptCode=d1.ProductDeptCode" & _
                    " order by g1.GroupOrdering,d1.DeptOrdering"
                Else
                    Dim strAddSQL As String = ""

                    If ShopID > 0 Then
                        strAddSQL = " AND ProductLevelID=" & ShopID.ToString
                    End If
                    ' The ordering tables turn sorted codes into sequence numbers. Each is dropped
                    ' and recreated so AUTO_INCREMENT restarts, and rows are inserted in code
                    ' order, so codes G01, G02, G10 get GroupOrdering 1, 2, 3; the main query
                    ' sorts by these numbers. Grouping by code keeps one row per code, which stops
                    ' the later join from repeating and double-summing sales rows. NumCount
                    ' records how many source rows shared that code.
                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & rndKey, objCnn)
                    objDB.sqlExecute("create table DummyGroupOrdering_" & rndKey & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductGroupCode varchar(100), ProductGroupName varchar(200))", objCnn)
                    Dim strOrderCommand As String = "Insert into DummyGroupOrdering_" & rndKey & " (NumCount,ProductGroupCode,ProductGroupName) " & _
                    " select count(*),ProductGroupCode,ProductGroupName from ProductGroup group by ProductGroupCode order by ProductGroupCode"
                    objDB.sqlExecute(strOrderCommand, objCnn)

                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & rndKey, objCnn)
                    ' Department numbers are assigned by ProductDeptCode alone, so a department
                    ' code that appears under several groups still gets a single DeptOrdering.
                    objDB.sqlExecute("create table DummyDeptOrdering_" & rndKey & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductDeptCode varchar(100), ProductDeptName varchar(200))", objCnn)
                    strOrderCommand = "Insert into DummyDeptOrdering_" & rndKey & " (NumCount,ProductDeptCode,ProductDeptName) " & _
                    "select count(*),pd.ProductDeptCode,pd.ProductDeptName from ProductDept pd group by pd.ProductDeptCode  order by ProductDeptCode"
                    objDB.sqlExecute(strOrderCommand, objCnn)

                    ' Returns one row per department and group code pair. Under ReportType 1 the
                    ' ProductSetType >= 0 filter means the TotalRetailPrice IF always picks
                    ' TotalRetailPrice itself. Every join is a left outer join, so sales whose
                    ' product, department or group is missing are summed under null codes, and
                    ' their null ordering numbers sort first.
                    strSQL_Cr = "SELECT pd.ProductDeptCode As ProductDeptCode, pd.ProductDeptName as ProductDeptName, " & _
                    " pg.ProductGroupCode As ProductGroupCode, pg.ProductGroupName as ProductGroupName, SUM(Amount) AS Amount, " & _
                    " SUM(TotalPrice) AS TotalPrice,SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice, " & _
                    " SUM(SalePrice) As SalePrice, SUM(MemberDiscount) AS MemberDiscount," & _
                    " SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, " & _
                    " SUM(VoucherDiscount) AS VoucherDiscount, SUM(OtherPercentDiscount) AS OtherPercentDiscount, " & _
                    " SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, " & _
                    " SUM(PricePromotionDiscount) AS PricePromotionDiscount, g1.GroupOrdering, d1.DeptOrdering  " & _
                    " FROM DummyTran a" & _
                    " left outer join Products p ON a.ProductID=p.ProductID " & _
                    " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " & _
                    " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
                    " left outer join DummyGroupOrdering_" & rndKey & " g1 on pg.ProductGroupCode = g1.ProductGroupCode " & _
                    " left outer join DummyDeptOrdering_" & rndKey & " d1 ON pd.ProductDeptCode = d1.ProductDeptCode" & _
                    " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType >= 0 " & strSQL & _
                    " Group By pd.ProductDeptCode, pg.ProductGroupCode, g1.GroupOrdering, d1.DeptOrdering, pd.ProductDeptName, pg.ProductGroupName" & _
                    " Order By GroupOrdering, DeptOrdering "


                    strOrderCommand = strSQL_Cr

                    strOrderCommand = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(strOrderCommand, "'", "''") & "', {ts '2015-07-28 18:00:00'})"
                End If
            Else
                ' For other report types the ordering tables hold only distinct codes, with no
                ' counts or names. DISTINCT already keeps one row per code, so the join cannot
                ' multiply sales rows.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & rndKey, objCnn)
                objDB.sqlExecute("create table DummyGroupOrdering_" & rndKey & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
                objDB.sqlExecute("insert into DummyGroupOrdering_" & rndKey & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & rndKey, objCnn)
                objDB.sqlExecute("create table DummyDeptOrdering_" & rndKey & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
                objDB.sqlExecute("insert into DummyDeptOrdering_" & rndKey & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)
                ' Negative set types other than -1 and -3 reach the sums here. For ProductSetType
                ' -4, TotalRetailPrice takes SalePrice. Other negative types add 0 to
                ' TotalRetailPrice while still adding to Amount, TotalPrice and SalePrice. For
                ' example, a -4 row with SalePrice 50 and a normal row with TotalRetailPrice 120
                ' give TotalRetailPrice 170.
                strSQL_Cr = "SELECT pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName,g1.GroupOrdering,d1.DeptOrdering" & _
                ",SUM(Amount) AS Amount" & _
                ",SUM(TotalPrice) AS TotalPrice" & _
                ",SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice" & _
                ",SUM(SalePrice) As SalePrice" & _
                ", SUM(MemberDiscount) AS MemberDiscount" & _
                ", SUM(StaffDiscount) AS StaffDiscount" & _
                ", SUM(CouponDiscount) AS CouponDiscount" & _
                ", SUM(VoucherDiscount) AS VoucherDiscount" & _
                ", SUM(OtherPercentDiscount) AS OtherPercentDiscount" & _
                ", SUM(EachProductOtherDiscount) AS EachProductOtherDiscount" & _
                ", SUM(PricePromotionDiscount) AS PricePromotionDiscount " & _
                " FROM DummyTran a" & _
                " left outer join Products p ON a.ProductID=p.ProductID " & _
                " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " & _
                " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
                " left outer join DummyGroupOrdering_" & rndKey & " g1 on pg.ProductGroupCode=g1.ProductGroupCode " & _
                " left outer join DummyDeptOrdering_" & rndKey & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode " & _
                " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strSQL & _
                " group by pd.ProductDeptCode,pg.ProductGroupCode, pd.ProductDeptName,pg.ProductGroupName,g1.GroupOrdering,d1.DeptOrdering " & _
                " order by g1.GroupOrdering,d1.DeptOrdering"

                Dim strOrderCommand As String
                strOrderCommand = strSQL_Cr

                strOrderCommand = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(strOrderCommand, "'", "''") & "', {ts '2015-07-28 18:00:00'})"
            End If
        Else
            ' With ShowGroup, each product group is returned as if it were a department of one
            ' group named All Groups with GroupOrdering 1, keeping the department report's column
            ' names. ProductDeptCode holds the group code and DeptOrdering the group's sequence
            ' number, so the rows come out as one flat list sorted by group code.
            If ReportType = 1 Then
                Dim chkNotPriceTWCount As Boolean = False
                If chkNotPriceTWCount = True Then
                    Dim strAddSQL As String = ""

                    If ShopID > 0 Then
                        strAddSQL = " AND ProductLevelID=" & ShopID.ToString
                    End If
                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & rndKey, objCnn)
                    objDB.sqlExecute("create table DummyGroupOrdering_" & rndKey & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductGroupCode varchar(100), ProductGroupName varchar(200))", objCnn)
                    objDB.sqlExecute("insert into DummyGroupOrdering_" & rndKey & " (NumCount,ProductGroupCode,ProductGroupName) select count(*),ProductGroupCode,ProductGroupName from ProductGroup where ProductGroupCode NOT LIKE '%TW:%'" & strAddSQL & " group by ProductGroupCode order by ProductGroupCode", objCnn)
                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & rndKey, objCnn)
                    objDB.sqlExecute("create table DummyDeptOrdering_" & rndKey & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductDeptCode varchar(100), ProductDeptName varchar(200))", objCnn)
                    objDB.sqlExecute("insert into DummyDeptOrdering_" & rndKey & " (NumCount,ProductDeptCode,ProductDeptName) select count(*),pd.ProductDeptCode,pd.ProductDeptName from ProductDept pd, ProductGroup pg where pd.ProductGroupID=pg.ProductGroupID AND pd.ProductDeptCode NOT LIKE '%TW:%'" & strAddSQL & " group by pd.ProductDeptCode  order by ProductDeptCode", objCnn)
                    strSQL_Cr = "select aa.*,1 As GroupOrdering,g1.GroupOrdering As DeptOrdering,'All Groups' As ProductGroupName" & _
                    ",g1.ProductGroupName As ProductDeptName" & _
                    ",'' As ProductGroupCode" & _
                    " from (SELECT REPLACE(pg.ProductGroupCode,'TW:','') As ProductDeptCode" & _
                    ",SUM(Amount) AS Amount" & _
                    ",SUM(TotalPrice) AS TotalPrice" & _
                    ",SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice" & _
                    ",SUM(SalePrice) As SalePrice" & _
                    ", SUM(MemberDiscount) AS MemberDiscount" & _
                    ", SUM(StaffDiscount) AS StaffDiscount" & _
                    ", SUM(CouponDiscount) AS CouponDiscount" & _
                    ", SUM(VoucherDiscount) AS VoucherDiscount" & _
                    ", SUM(OtherPercentDiscount) AS OtherPercentDiscount" & _
                    ", SUM(EachProductOtherDiscount) AS EachProductOtherDiscount" & _
                    ", SUM(PricePromotionDiscount) AS PricePromotionDiscount" & _
                    " FROM DummyTran a" & _
                    " left outer join Products p ON a.ProductID=p.ProductID" & _
                    " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
                    " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" & _
                    " WHERE TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType >= 0 " & strSQL & _
                    " group by REPLACE(pg.ProductGroupCode,'TW:','')) aa" & _
                    " left outer join DummyGroupOrdering_" & rndKey & " g1 on aa.ProductDeptCode=g1.ProductGroupCode" & _
                    " order by g1.GroupOrdering"
                Else
                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & rndKey, objCnn)
                    objDB.sqlExecute("create table DummyGroupOrdering_" & rndKey & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductGroupCode varchar(100), ProductGroupName varchar(200))", objCnn)
                    ' ProductGroupName stored here becomes ProductDeptName in the output of this
                    ' branch, so the ordering table supplies the group names.
                    Dim strOrderCommand As String = "insert into DummyGroupOrdering_" & rndKey & " (NumCount,ProductGroupCode,ProductGroupName) " & _
                    " select count(*),ProductGroupCode,ProductGroupName from ProductGroup group by ProductGroupCode order by ProductGroupCode"
                    objDB.sqlExecute(strOrderCommand, objCnn)

                    objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & rndKey, objCnn)
                    objDB.sqlExecute("create table DummyDeptOrdering_" & rndKey & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, NumCount int, ProductDeptCode varchar(100), ProductDeptName varchar(200))", objCnn)
                    strOrderCommand = "insert into DummyDeptOrdering_" & rndKey & " (NumCount,ProductDeptCode,ProductDeptName) " & _
                    " select count(*),pd.ProductDeptCode,pd.ProductDeptName from ProductDept pd group by pd.ProductDeptCode" & _
                    " order by ProductDeptCode"
                    objDB.sqlExecute(strOrderCommand, objCnn)

                    ' Grouping by the ordering row and the group code yields one row per group
                    ' code. Sales with no group fall into a single row with null code and null
                    ' ordering, which sorts first.
                    strSQL_Cr = "SELECT  1 As GroupOrdering, g1.GroupOrdering As DeptOrdering, 'All Groups' As ProductGroupName, g1.ProductGroupName As ProductDeptName, " & _
                    " '' As ProductGroupCode, pg.ProductGroupCode As ProductDeptCode, SUM(Amount) AS Amount, SUM(TotalPrice) AS TotalPrice, " & _
                    " SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As SalePrice, " & _
                    " SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, " & _
                    " SUM(VoucherDiscount) AS VoucherDiscount, SUM(OtherPercentDiscount) AS OtherPercentDiscount, " & _
                    " SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount " & _
                    " FROM DummyTran a" & _
                    " left outer join Products p ON a.ProductID=p.ProductID " & _
                    " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " & _
                    " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
                    " left outer join DummyGroupOrdering_" & rndKey & " g1 on pg.ProductGroupCode = g1.ProductGroupCode" & _
                    " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType >= 0 " & strSQL & _
                    " group by g1.GroupOrdering, g1.ProductGroupName, pg.ProductGroupCode " & _
                    " order by GroupOrdering, DeptOrdering "


                    strOrderCommand = strSQL_Cr

                    strOrderCommand = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & Replace(strOrderCommand, "'", "''") & "', {ts '2015-07-28 18:00:00'})"
                End If
            Else
                ' As in the non-grouped branch, only distinct codes are stored; the department
                ' table is rebuilt even though the query below joins only the group table.
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & rndKey, objCnn)
                objDB.sqlExecute("create table DummyGroupOrdering_" & rndKey & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
                objDB.sqlExecute("insert into DummyGroupOrdering_" & rndKey & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)
                objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & rndKey, objCnn)
                objDB.sqlExecute("create table DummyDeptOrdering_" & rndKey & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
                objDB.sqlExecute("insert into DummyDeptOrdering_" & rndKey & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)
                ' The group name here comes from ProductGroup itself. Because the query also
                ' groups by that name, two groups that share a code but have different names give
                ' two rows with the same DeptOrdering.
                strSQL_Cr = "SELECT pg.ProductGroupCode As ProductDeptCode,'' As ProductGroupCode, pg.ProductGroupName As ProductDeptName,'All Groups' As ProductGroupName" & _
                ",1 As GroupOrdering,g1.GroupOrdering As DeptOrdering" & _
                ",SUM(Amount) AS Amount" & _
                ",SUM(TotalPrice) AS TotalPrice" & _
                ",SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice" & _
                ",SUM(SalePrice) As SalePrice" & _
                ", SUM(MemberDiscount) AS MemberDiscount" & _
                ", SUM(StaffDiscount) AS StaffDiscount" & _
                ", SUM(CouponDiscount) AS CouponDiscount" & _
                ", SUM(VoucherDiscount) AS VoucherDiscount" & _
                ", SUM(OtherPercentDiscount) AS OtherPercentDiscount" & _
                ", SUM(EachProductOtherDiscount) AS EachProductOtherDiscount" & _
                ", SUM(PricePromotionDiscount) AS PricePromotionDiscount " & _
                " FROM DummyTran a" & _
                " left outer join Products p ON a.ProductID=p.ProductID " & _
                " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " & _
                " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " & _
                " left outer join DummyGroupOrdering_" & rndKey & " g1 on pg.ProductGroupCode=g1.ProductGroupCode " & _
                " WHERE TransactionStatusID=2 AND OrderStatusID NOT IN (3,4) AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & strSQL & _
                " group by pg.ProductGroupCode,pg.ProductGroupName,g1.GroupOrdering " & _
                " order by g1.GroupOrdering"

            End If
        End If

        ' Payment totals are split by pay type and by IsSale, IsVAT and IsOtherReceipt. They reuse
        ' strSQL because DummyTranPayment is also aliased a, so the shop, date and DocType or
        ' transaction limits match the sales query. TotalPayDiscount rounds each payment's
        ' discount to two places before summing; for example, 250.00 at 7.5 percent adds 18.75.
        ' IsSale DESC puts the higher IsSale value first within each pay type.
        Dim strSQLPayment As String = "select PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from DummyTranPayment a where TransactionStatusID=2 " & strSQL & " group by PayTypeID,PayTypeName,IsSale,IsVAT, IsOtherReceipt order by PayTypeID,PayTypeName,IsSale DESC "
        PaymentResult = objDB.List(strSQLPayment, objCnn)

        ' The sales query reads the ordering tables created above. Those tables stay in the
        ' database after the call until the next call drops them.
        Dim dtList As DataTable = objDB.List(strSQL_Cr, objCnn)

        outputString = ""

        grandTotal = 0
        Return dtList
    End Function

End Class
