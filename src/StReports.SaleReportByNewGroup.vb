Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Partial Public Class StReports

    ''' <summary>
    ''' Lists sales per product under the product new groups of one group type, together with the
    ''' same payment and credit-money summaries as the department report. Departments reach new
    ''' groups through ProductNewGroupMapping by ProductDeptCode. outputString comes back empty and
    ''' grandTotal as 0; VATTotal and GraphData are not assigned.
    ''' </summary>
    Public Function SaleReportByNewGroup(ByVal NewGroupTypeID As Integer, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef PaymentResult As DataTable, ByRef PayByCreditMoney As DataTable, ByVal StartDate As String, ByVal EndDate As String, _
  ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim TypeCondition As String = ""
        Dim DBName, SQL, SQLPayment As String
        Dim objDT As DataTable
        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        Dim objDTP As DataTable
        Dim LookInCopy As String = ""

        objDTP = objPref.PropertyInfo(1, objCnn)

        ' Uses the same four-digit suffix rule, so ShopID 7 gives "0007". newDBName starts as
        ' Nothing, which VB concatenation treats as empty. A shop id of four or more digits leaves
        ' the loop idle, and the suffix is the id alone.
        If objDTP.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim newDBName As String
            For i As Integer = 1 To 4 - Len(ShopID.ToString)
                newDBName += "0"
            Next
            DBName = newDBName & ShopID.ToString()
        Else
            DBName = ""
        End If
        ' There is no DocType fallback here. Unless both ids are positive, every document type
        ' within the shop and date limits is summed.
        If TransactionID > 0 And ComputerID > 0 Then
            TypeCondition &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If
        If ShopID > 0 Then
            TypeCondition &= " AND a.ShopID IN (" & ShopID.ToString & ")"
            LookInCopy &= " AND ShopID IN (" & ShopID.ToString & ")"
        End If

        ' Both dates must be non-empty SQL date expressions, pasted verbatim. The range is
        ' half-open, so EndDate itself is excluded.
        If StartDate <> "" And EndDate <> "" Then
            TypeCondition &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            LookInCopy &= " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
        End If

        ' With no shop or date limit, 0=1 makes the credit-money summary return no rows.
        If Trim(LookInCopy) = "" Then
            LookInCopy = " AND 0=1"
        End If

        SQL = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & DBName & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & LookInCopy & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"

        PayByCreditMoney = objDB.List(SQL, objCnn)

        ' The ProductNewGroupType test in WHERE discards rows whose left joins found no new group,
        ' so products of unmapped departments are left out. A department mapped to two groups of
        ' that type shows its products under both. Rows are ordered by each group's
        ' ProductNewGroupOrdering, then by product code.
        SQL = "SELECT pg.ProductNewGroupID AS ProductGroupID,p.ProductCode AS ProductDeptCode,pg.ProductNewGroupCode AS ProductGroupCode, p.ProductName AS ProductDeptName,pg.ProductNewGroupName AS ProductGroupName,SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice,SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount FROM DummyTran a left outer join Products p ON a.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductNewGroupMapping pm ON pd.ProductDeptCode=pm.ProductDeptCode left outer join ProductNewGroup pg ON pm.ProductNewGroupID=pg.ProductNewGroupID WHERE TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) AND OrderStatusID NOT IN (3,4) AND pg.ProductNewGroupType=" & NewGroupTypeID.ToString & " " & TypeCondition & " GROUP BY pg.ProductNewGroupID,p.ProductCode,pg.ProductNewGroupCode, p.ProductName,pg.ProductNewGroupName ORDER BY pg.ProductNewGroupOrdering,p.ProductCode"

        ' The payment summary shares TypeCondition because DummyTranPayment is also aliased a, so
        ' its shop, date and transaction limits match the sales rows.
        SQLPayment = "select PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from DummyTranPayment a where TransactionStatusID=2 " & TypeCondition & " group by PayTypeID,PayTypeName,IsSale,IsVAT, IsOtherReceipt order by PayTypeID,PayTypeName,IsSale DESC "

        PaymentResult = objDB.List(SQLPayment, objCnn)

        objDT = objDB.List(SQL, objCnn)


        outputString = ""
        grandTotal = 0
        Return objDT

    End Function

    ''' <summary>
    ''' Works like SaleReportByNewGroup, but the sales rows are also grouped by the ShopCode and
    ''' ShopName stored on DummyTran, giving one block of groups per shop. The payment and
    ''' credit-money totals are still not split by shop.
    ''' </summary>
    Public Function SaleReportByNewGroupSummary(ByVal NewGroupTypeID As Integer, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef PaymentResult As DataTable, ByRef PayByCreditMoney As DataTable, ByVal StartDate As String, ByVal EndDate As String, _
  ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim TypeCondition As String = ""
        Dim DBName, SQL, SQLPayment As String
        Dim objDT As DataTable
        Dim objPref As New BackOfficeClass.Configuration.CPreferences
        Dim objDTP As DataTable
        Dim LookInCopy As String = ""

        objDTP = objPref.PropertyInfo(1, objCnn)

        ' Copy-table suffix is built the same way: four digits, zero-padded, or the id alone when
        ' it has four or more digits.
        If objDTP.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim newDBName As String
            For i As Integer = 1 To 4 - Len(ShopID.ToString)
                newDBName += "0"
            Next
            DBName = newDBName & ShopID.ToString()
        Else
            DBName = ""
        End If
        If TransactionID > 0 And ComputerID > 0 Then
            TypeCondition &= " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If
        If ShopID > 0 Then
            TypeCondition &= " AND a.ShopID IN (" & ShopID.ToString & ")"
            LookInCopy &= " AND ShopID IN (" & ShopID.ToString & ")"
        End If

        If StartDate <> "" And EndDate <> "" Then
            TypeCondition &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            LookInCopy &= " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
        End If

        If Trim(LookInCopy) = "" Then
            LookInCopy = " AND 0=1"
        End If

        SQL = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & DBName & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & LookInCopy & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"

        PayByCreditMoney = objDB.List(SQL, objCnn)

        ' ShopCode leads the ORDER BY, so each shop's rows stay together. Within a shop, rows
        ' follow ProductNewGroupOrdering and then ProductCode.
        SQL = "SELECT a.ShopCode,a.ShopName,pg.ProductNewGroupID AS ProductGroupID,p.ProductCode AS ProductDeptCode,pg.ProductNewGroupCode AS ProductGroupCode, p.ProductName AS ProductDeptName,pg.ProductNewGroupName AS ProductGroupName,SUM(Amount) AS Amount,SUM(TotalPrice) AS TotalPrice,SUM(IF(ProductSetType>=0,TotalRetailPrice,IF(ProductSetType=-4,SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) As SalePrice, SUM(MemberDiscount) AS MemberDiscount, SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(OtherPercentDiscount) AS OtherPercentDiscount, SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount FROM DummyTran a left outer join Products p ON a.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductNewGroupMapping pm ON pd.ProductDeptCode=pm.ProductDeptCode left outer join ProductNewGroup pg ON pm.ProductNewGroupID=pg.ProductNewGroupID WHERE TransactionStatusID=2 AND ReceiptID > 0 AND ProductSetType NOT IN (-1,-3) AND OrderStatusID NOT IN (3,4) AND pg.ProductNewGroupType=" & NewGroupTypeID.ToString & " " & TypeCondition & " GROUP BY a.ShopCode,a.ShopName,pg.ProductNewGroupID,p.ProductCode,pg.ProductNewGroupCode, p.ProductName,pg.ProductNewGroupName ORDER BY a.ShopCode,pg.ProductNewGroupOrdering,p.ProductCode"

        SQLPayment = "select PayTypeID,PayTypeName,SUM(PaidAmount) AS TotalPay,SUM(Round(PaidAmount*PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from DummyTranPayment a where TransactionStatusID=2 " & TypeCondition & " group by PayTypeID,PayTypeName,IsSale,IsVAT, IsOtherReceipt order by PayTypeID,PayTypeName,IsSale DESC "

        PaymentResult = objDB.List(SQLPayment, objCnn)

        objDT = objDB.List(SQL, objCnn)


        outputString = ""
        grandTotal = 0
        Return objDT

    End Function

End Class
