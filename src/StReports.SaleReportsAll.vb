Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports POSMySQL.Data

Partial Public Class StReports
    ''' <summary>
    ''' Builds the WHERE tail from optional filters, each starting with " AND" so it can follow the
    ''' LangID clause. Type 0 keeps only rows with ShowOnSearch=1. A negative ComputerID skips the
    ''' computer filter, while 0 still filters on ComputerID=0.
    ''' </summary>
    Function GetDocType(ByVal Type As Integer, ByVal ComputerID As Integer, ByVal DocumentTypeID As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim condition, sql As String
        condition = ""
        If Type = 0 Then
            condition += " AND ShowOnSearch=1"
        End If
        If ComputerID >= 0 Then
            condition = condition & " AND ComputerID=" & ComputerID.ToString
        End If

        ' AndAlso stops before the numeric comparison when the text is not numeric. For example,
        ' "5" adds DocumentTypeID=5, while "", "abc" and "0" add no filter.
        If IsNumeric(DocumentTypeID) AndAlso DocumentTypeID > 0 Then
            condition = condition & " AND DocumentTypeID=" & DocumentTypeID.ToString
        End If
        sql = "SELECT * FROM DocumentType WHERE LangID=" & LangID.ToString & " " & condition & " Order By DocumentTypeName"
        Return objDB.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Lists the not-in-revenue entries that at least one ProductType points to, ordered by
    ''' NotInRevenueID. If the query throws, it runs a query whose condition 0=1 matches nothing, so
    ''' the caller gets an empty table instead of an exception.
    ''' </summary>
    Function NotInRevenueType(ByVal objCnn As MySqlConnection) As DataTable
        Try
            Return objDB.List("select a.* from ProductNotInRevenueType a, ProductType b where a.NotInRevenueID=b.NotInRevenue order by a.NotInRevenueID", objCnn)
        Catch ex As Exception
            Return objDB.List("select * from bankname where 0=1", objCnn)
        End Try

    End Function
    ''' <summary>
    ''' Works in a fixed order. It builds filters, fills a per-call pay type table, and sets
    ''' PayTypeList from it. It then picks one of three summary queries: per shop when ReportByBill
    ''' is True, per weekday when GroupByParam is 1, otherwise per hour. The results go to
    ''' SaleReportByDate for the HTML, and the pay type table is dropped afterwards.
    ''' </summary>
    Function SaleReportsAll(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef GraphData As DataSet, ByVal ShowSummary As Boolean, _
     ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, _
     ByVal ViewOption As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByTime As Boolean, ByVal GroupByParam As Integer, _
     ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal DisplaySummary As Boolean, ByVal ExpandReceipt As Boolean, ByVal DisplayGraph As Boolean, ByVal objCnn As MySqlConnection) As String
        ' condition filters DummyTran/DummyTranPayment rows by SaleDate. condition2 filters
        ' paybycreditmoney rows by PayDate.
        Dim condition As String = ""
        Dim CopyTableSuffix As String
        Dim condition2 As String
        Dim objPreferences As New BackOfficeClass.Configuration.CPreferences

        Dim dsData, dsData2, PropertyInfo, dsData3 As DataTable
        Dim SaleTableHTML As String = ""
        PropertyInfo = objPreferences.PropertyInfo(1, objCnn)
        Dim j, i As Integer
        Dim ShopIDArr() As String
        Dim TempTableName As String
        ' Both ids must be positive to narrow the report to one transaction, because a transaction
        ' is identified by the pair.
        If TransactionID > 0 And ComputerID > 0 Then
            condition = condition & " AND ( TransactionID = " & TransactionID.ToString & " AND ComputerID = " & ComputerID.ToString & ")"
        End If
        condition2 = ""
        If ShopID > 0 Then
            condition = condition & " AND ShopID IN (" & ShopID.ToString & ")"
            condition2 = condition2 & " AND ShopID IN (" & ShopID.ToString & ")"
        End If

        ' The dates are spliced into the SQL unchanged, so they must already be complete SQL date
        ' literals. The range is half-open: sales on EndDate itself are excluded.
        If StartDate <> "" And EndDate <> "" Then
            condition = condition & " AND (SaleDate >= " & StartDate & " AND SaleDate < " & EndDate & ")"
            condition2 = condition2 & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
        End If
        ' With neither a shop nor a date filter, the credit-money query is forced to return no
        ' rows rather than every payment ever recorded.
        If Trim(condition2) = "" Then
            condition2 = " AND 0=1"
        End If

        condition = condition & " AND DocType=8"

        Dim sql, sql2, sql21, sql3, sql4 As String

        ' A timestamp to the millisecond gives each call its own DummyPayType_ table name, so
        ' reports running at the same time do not share rows.
        TempTableName = Now.ToString("yyyyMMddHHmmssfff", Globalization.CultureInfo.InvariantCulture)
        j = 0
        ' When ImportDataToCopyTable is nonzero, credit-money rows are read from a per-shop copy
        ' table whose suffix is the shop id left-padded with zeros to 4 digits. ShopID 12 gives
        ' Len 2, so the loop adds "00" and the table becomes paybycreditmoney0012. An id with 4 or
        ' more digits is used unpadded.
        If PropertyInfo.Rows(0).Item("ImportDataToCopyTable") = 0 Then
            CopyTableSuffix = ""
        Else
            CopyTableSuffix = ""
            ShopIDArr = ShopID.ToString.Split(",")
            For i = 1 To 4 - Len(ShopIDArr(j).ToString)
                CopyTableSuffix = CopyTableSuffix + "0"
            Next
            CopyTableSuffix = CopyTableSuffix + ShopIDArr(j).ToString
            condition = condition & " AND ShopID IN (" & ShopIDArr(j).ToString & ")"
            condition2 = condition2 & " AND ShopID IN (" & ShopIDArr(j).ToString & ")"
        End If
        ' Totals credit-money payments with status 2 per pay type and shop. The left join keeps
        ' payments whose type has no paytype row, with a null name.
        sql2 = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & CopyTableSuffix & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & condition2 & " group by a.PayTypeID,b.PayType,ShopID order by a.PayTypeID,b.PayType,ShopID"
        dsData2 = objDB.List(sql2, objCnn)
        ' Drops any table left under the same name so the create below cannot fail on an existing
        ' table.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & TempTableName, objCnn)
        objDB.sqlExecute("create table DummyPayType_" & TempTableName & " (PayTypeID int NOT NULL , PayTypeName varchar(100), TotalPay decimal(18,4), TotalPayDiscount decimal(18,4), TotalVAT decimal(18,4), IsSale tinyint, IsVAT tinyint, IsOtherReceipt tinyint)", objCnn)
        ' The discount is rounded per payment row before summing. For example, 150.00 paid at 5%
        ' gives 7.50.
        sql21 = "select PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from DummyTranPayment a where a.TransactionStatusID=2 " & condition & " group by PayTypeID,PayTypeName,IsSale,IsVAT, IsOtherReceipt order by PayTypeID,PayTypeName,IsSale DESC "
        ' INSERT ... SELECT maps columns by position, so the select list of sql21 must stay in the
        ' same order as the columns created above.
        objDB.sqlExecute("insert into DummyPayType_" & TempTableName & " " & sql21, objCnn)

        ' Takes the pay type attributes from the PayType master, not from the totals. The inner
        ' join drops pay type ids missing from PayType.
        PayTypeList = objDB.List("select count(*),PayTypeID,c.PayType As PayTypeName,c.PrepaidDiscountPercent,c.IsVAT,c.IsSale,c.IsOtherReceipt from DummyPayType_" & TempTableName & " a, PayType c where a.PayTypeID=c.TypeID group by PayTypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by PayTypeID", objCnn)

        ' ReportByBill takes priority over GroupByParam.
        If ReportByBill = True Then
            ' The innermost query groups item rows by transaction, which collapses each bill to
            ' one row. Bill-level fields such as NoCustomer and TransactionVAT are then summed
            ' once per bill, not once per item. Item sums come from a separate per-shop subquery
            ' joined on ShopID. The shop name is also aliased as SaleDate, so the renderer's label
            ' column shows the shop.
            sql = "select p.ProductLevelName As SaleDate,aa.ShopID,p.ProductLevelName As ShopName,p.ProductLevelCode As ShopCode,aa.TransactionVATable,aa.TotalBill,aa.TotalCustomer,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount" &
            " from (select a.ShopID,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) As TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT from ( select count(*),NoCustomer,ShopID,TransactionID,ComputerID,TransactionVatable,TransactionVAT,TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT,OtherAmountDiscount from DummyTran where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & condition & " group by ShopID,TransactionID,ComputerID,TransactionVatable,TransactionVAT) a group by a.ShopID ) aa, " &
            " (select ShopID,SUM(Amount) AS Amount,SUM(c.TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, c.TotalRetailPrice, 0)) AS RetailPrice, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount from DummyTran c where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & condition & " GROUP BY ShopID) bb, ProductLevel p where aa.ShopID=bb.ShopID AND aa.ShopID=p.ProductLevelID"
            sql3 = "select a.ShopID,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment a where a.TransactionStatusID=2 " & condition & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,a.ShopID "
        ElseIf GroupByParam = 1 Then
            ' DAYNAME supplies the label. WEEKDAY (0 = Monday) is the join key between the bill
            ' and item subqueries and sets the sort order, so rows run Monday to Sunday.
            sql = "select aa.DespString As SaleDate,aa.TransactionVATable,aa.TotalBill,aa.TotalCustomer,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount" &
            " from (select DAYNAME(SaleDate) As DespString,WEEKDAY(SaleDate) As DespValue,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) As TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT from ( select count(*),NoCustomer,SaleDate,TransactionID,ComputerID,TransactionVatable,TransactionVAT,TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT,OtherAmountDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & condition & " group by SaleDate,TransactionID,ComputerID,TransactionVatable,TransactionVAT) a group by WEEKDAY(SaleDate) ) aa, " &
            " (select DAYNAME(SaleDate) As DespString,WEEKDAY(SaleDate) As DespValue,SUM(Amount) AS Amount,SUM(TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, TotalRetailPrice, 0)) AS RetailPrice, SUM(SalePrice) AS SalePrice,SUM(MemberDiscount) AS MemberDiscount,SUM(StaffDiscount) AS StaffDiscount,SUM(CouponDiscount) AS CouponDiscount,SUM(VoucherDiscount) AS VoucherDiscount,SUM(OtherPercentDiscount) AS OtherPercentDiscount,SUM(EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(PricePromotionDiscount) AS PricePromotionDiscount from DummyTran  a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & condition & " GROUP BY WEEKDAY(SaleDate)) bb where aa.DespValue=bb.DespValue " &
            " Order By aa.DespValue"
            sql3 = "select DAYNAME(a.SaleDate) AS SaleDate,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment a where a.TransactionStatusID=2 " & condition & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,WEEKDAY(a.SaleDate) order by WEEKDAY(a.SaleDate),a.PayTypeID"
        Else
            ' Buckets by the hour of OpenTime (0 to 23), with the hour used as both the label and
            ' the join key.
            sql = "select aa.DespString As SaleDate,aa.TransactionVATable,aa.TotalBill,aa.TotalCustomer,aa.OtherAmountDiscount,aa.TransactionVAT,aa.TransactionExcludeVAT,aa.ServiceCharge,aa.ServiceChargeVAT,bb.Amount,bb.Price,bb.RetailPrice,bb.SalePrice,bb.MemberDiscount,bb.StaffDiscount,bb.CouponDiscount,bb.VoucherDiscount,bb.OtherPercentDiscount,bb.EachProductOtherDiscount,bb.PricePromotionDiscount" &
            " from (select HOUR(OpenTime) As DespString,HOUR(OpenTime) As DespValue,SUM(a.TransactionVATable) AS TransactionVATable,count(distinct a.TransactionID,a.ComputerID) AS TotalBill,SUM(a.NoCustomer) As TotalCustomer,SUM(a.OtherAmountDiscount) AS OtherAmountDiscount,SUM(a.TransactionVAT) AS TransactionVAT,SUM(a.TransactionExcludeVAT) AS TransactionExcludeVAT,SUM(a.ServiceCharge) AS ServiceCharge,SUM(a.ServiceChargeVAT) AS ServiceChargeVAT from ( select count(*),NoCustomer,OpenTime,TransactionID,ComputerID,TransactionVatable,TransactionVAT,TransactionExcludeVAT,ServiceCharge,ServiceChargeVAT,OtherAmountDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & condition & " group by OpenTime,TransactionID,ComputerID,TransactionVatable,TransactionVAT) a group by HOUR(OpenTime) ) aa, " &
            " (select HOUR(OpenTime) As DespString,HOUR(OpenTime) As DespValue,SUM(Amount) AS Amount,SUM(TotalPrice) AS Price,SUM(IF(ProductSetType >= 0, TotalRetailPrice, 0)) AS RetailPrice, SUM(SalePrice) AS SalePrice,SUM(MemberDiscount) AS MemberDiscount,SUM(StaffDiscount) AS StaffDiscount,SUM(CouponDiscount) AS CouponDiscount,SUM(VoucherDiscount) AS VoucherDiscount,SUM(OtherPercentDiscount) AS OtherPercentDiscount,SUM(EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(PricePromotionDiscount) AS PricePromotionDiscount from DummyTran a where TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) " & condition & " GROUP BY HOUR(OpenTime)) bb where aa.DespValue=bb.DespValue " &
            " Order By aa.DespValue"
            sql3 = "select HOUR(a.OpenTime) AS SaleDate,a.PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from DummyTranPayment a where a.TransactionStatusID=2 " & condition & " group by PayTypeID,a.PayTypeName,IsSale,IsVAT,HOUR(a.OpenTime) order by HOUR(a.OpenTime),a.PayTypeID"
        End If
        ' Reads the pay type totals back with sale types first within each pay type. It must run
        ' before the table is dropped below.
        sql4 = "select * from DummyPayType_" & TempTableName & " order by PayTypeID,PayTypeName,IsSale DESC"

        dsData = objDB.List(sql, objCnn)
        dsData3 = objDB.List(sql3, objCnn)
        ' The sql4 query is executed inline, while DummyPayType_ still exists.
        SaleTableHTML = SaleReportByDate(GraphData, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dsData, objDB.List(sql4, objCnn), dsData2, PayTypeList, dsData3, DisplayGraph, False, DisplaySummary, objCnn)

        ' Removes this call's pay type table once the HTML has been built.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayType_" & TempTableName, objCnn)

        Return SaleTableHTML
    End Function
End Class
