''' <summary>
''' Tests the sales reports against fixed dummy transactions on the shared connection. Most tests
''' get report HTML from SalesAll, which wraps SaleReportsAll with fixed colours, flags and period,
''' then compare the cells of one labelled row. The figures agree across tests: three bills worth
''' 350 less a 10 discount give 340 net, and adding the 50 voided or credit amount gives 390. Tests
''' that add a document type or switch on the copy-table setting undo it in a Finally block.
''' </summary>
Public Class SalesTests
    Inherits ReportTest

    Public Sub New(fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>
    ''' Only byShop, groupBy and shopID vary between callers, and every call also asserts that the
    ''' payment-type table lists Cash then Credit Card.
    ''' </summary>
    Function SalesAll(byShop As Boolean, groupBy As Integer, Optional shopID As Integer = 0) As String
        ' payTypes starts as Nothing and is read straight after the call, so SaleReportsAll must
        ' fill it.
        Dim payTypes As DataTable = Nothing, output As String = "", total As Double, graph As New DataSet
        Dim html = Reports.SaleReportsAll(payTypes, output, total, graph, True, "#eee", "#ccc", 1, 0, byShop, False, False, groupBy,
            November, December, shopID, 0, 0, True, False, False, Cnn)
        Assert.Equal({"Cash", "Credit Card"}, Column(payTypes, "PayTypeName"))
        Return html
    End Function

    <Fact>
    Public Sub GenSaleDataCopiesEveryOrderAndPaymentLine()
        ' Expects 23 order lines and 18 payment lines.
        Assert.Equal(23L, Scalar("select count(*) from DummyTran"))
        Assert.Equal(18L, Scalar("select count(*) from DummyTranPayment"))
        ' Only lines with status 2 count towards this 1100 total.
        Assert.Equal(1100D, CDec(Scalar("select sum(SalePrice) from DummyTran where TransactionStatusID=2")))
        ' Product 3's code, name, department and group are stored on the line itself, so reading
        ' them needs no join.
        Assert.Equal({"P003", "Sugar kg", "D01", "Rice", "G01", "Food"}, Table("select ProductCode, ProductName, ProductDeptCode, ProductDeptName, ProductGroupCode, ProductGroupName from DummyTran where ProductID=3").Rows(0).ItemArray.Select(Function(v) CStr(v)))
    End Sub

    <Fact>
    Public Sub SaleReportsAllByShopSumsEachShopAndLeavesOutTheVoidedBill()
        Dim html = SalesAll(True, 0)
        Dim shopOne = RowCells(html, "Shop One"), summary = RowCells(html, "Summary")
        ' Cells 1 to 4 are bills, gross, discount and net: 280 - 10 = 270 for shop one.
        Assert.Equal({"2", "280.00", "10.00", "270.00"}, shopOne.Skip(1).Take(4))
        ' The payment split for shop one, 160 + 110, equals its 270 net.
        Assert.Equal({"160.00", "110.00"}, shopOne.Skip(9).Take(2))
        Assert.Equal({"1", "70.00"}, RowCells(html, "Shop Two").Skip(1).Take(2))
        Assert.Equal({"3", "350.00", "10.00", "340.00"}, summary.Skip(1).Take(4))
        ' Cash's share is 230 / 340 = 0.67647, shown rounded as 67.65%.
        Assert.Equal({"Cash", "230.00", "67.65%"}, RowCells(html, "Cash"))
        ' The voided sale invoice is no voided bill.
        Assert.Equal({"Voided Bills", "1.0", "50.00"}, RowCells(html, "Voided Bills"))
        ' 340 net plus the 50 voided gives 390 over 4 bills.
        Assert.Equal({"Total Bills", "4.0", "390.00"}, RowCells(html, "Total Bills"))
    End Sub

    <Fact>
    Public Sub SaleReportsAllKeepsTheCustomerCellsWhenNoBillHasCustomers()
        ' Clears the customer count on every line so that no bill has customers.
        Scalar("update DummyTran set NoCustomer=0")
        Dim html = SalesAll(True, 0)
        ' With no customers, cells 13 and 14 still appear, as "0" and "-", rather than being
        ' dropped.
        Assert.Equal({"0", "-"}, RowCells(html, "Shop One").Skip(13).Take(2))
        Assert.Equal({"0", "-"}, RowCells(html, "Summary").Skip(13).Take(2))
    End Sub

    <Fact>
    Public Sub SaleReportByDateInReceiptModeWithoutADepositHeaderAndTheSummaryWithCreditMoney()
        ' Shapes the status 2 payments into the columns the summary reads, with the discount
        ' column set to zero.
        Dim payments = Table("select PayTypeID, PayTypeName, SUM(PaidAmount) AS TotalPay, 0 AS TotalPayDiscount, SUM(PaymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from DummyTranPayment where TransactionStatusID=2 group by PayTypeID, PayTypeName, IsSale, IsVAT, IsOtherReceipt")
        Dim credit = Table("select 50.0 AS TotalPay, 3.27 AS TotalVAT, 1 AS PayTypeID, 'Cash' AS PayTypeName")
        ' Adds a 'Deposit' document type (ID 35) for this test only, and the Finally block deletes
        ' it even when an assertion fails.
        Scalar("insert into DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName) values (35, 1, 0, 1, 'Deposit')")
        Try
            ' The `where 0=1` queries give empty tables that keep their columns, so the report
            ' sees no customers and no pay types.
            Dim html = Reports.SaleReportByDate(New DataSet, "#eee", "#ccc", 1, 0, November, December, Table("select 0 AS TotalCustomer from DummyTran where 0=1"),
                payments, credit, Table("select * from PayType where 0=1"), payments, False, True, False, Cnn)
            Assert.Equal({"0", "-"}, RowCells(html, "Summary").TakeLast(2))
        Finally
            Scalar("delete from DocumentType where DocumentTypeID=35")
        End Try
        ' The final sale amount carries the credit money paid in the period.
        Dim finalSale As Double
        ' New Double(7) {} passes eight zeros. finalSale starts at 0 and comes back as the net
        ' sale of 340 plus the credit row's 50 TotalPay.
        Reports.SaleReportSummary(finalSale, "#eee", "#ccc", 0, 0, November, December, 0, 340, 0, payments, credit, New Double(7) {}, False, False, "", "", Cnn)
        Assert.Equal(390, finalSale)
    End Sub

    <Fact>
    Public Sub SaleReportsAllByWeekdayAndByHour()
        ' groupBy 1 groups by weekday: Monday's 230 plus Tuesday's 110 net gives the 340 total.
        Dim byDay = SalesAll(False, 1)
        Assert.Equal({"2", "230.00"}, RowCells(byDay, "Monday").Skip(1).Take(2))
        Assert.Equal({"1", "120.00", "10.00", "110.00"}, RowCells(byDay, "Tuesday").Skip(1).Take(4))
        ' groupBy 0 without shops groups by hour; cell 4 of the summary row is the 340 net.
        Dim byHour = SalesAll(False, 0)
        Assert.Equal({"1", "160.00"}, RowCells(byHour, "10 - 11").Skip(1).Take(2))
        Assert.Equal({"1", "70.00"}, RowCells(byHour, "18 - 19").Skip(1).Take(2))
        Assert.Equal("340.00", RowCells(byHour, "Summary")(4))
    End Sub

    <Fact>
    Public Sub SaleReportsAllInCopyTableModeReadsTheShopsCopyTables()
        ' Switches on the copy-table setting, and the Finally block switches it off again.
        Scalar("update Property set ImportDataToCopyTable=1")
        ' `if not exists` lets the empty copy table, built like PayByCreditMoney, survive repeated
        ' runs.
        Scalar("create table if not exists paybycreditmoney0001 like PayByCreditMoney")
        Try
            ' With shopID 1, only shop one's 2 bills and 280 appear, and shop two is absent.
            Dim html = SalesAll(True, 0, 1)
            Assert.Equal({"2", "280.00"}, RowCells(html, "Shop One").Skip(1).Take(2))
            Assert.DoesNotContain("Shop Two", html)
        Finally
            Scalar("update Property set ImportDataToCopyTable=0")
        End Try
    End Sub

    <Fact>
    Public Sub GetDocTypeAndNotInRevenueType()
        ' The first row for these arguments has header RC.
        Assert.Equal("RC", CStr(Reports.GetDocType(1, 0, 8, 1, Cnn).Rows(0)("DocumentTypeHeader")))
        ' A first argument of 0 leaves out Full Tax Invoice, and 1 includes it.
        Assert.DoesNotContain("Full Tax Invoice", Column(Reports.GetDocType(0, -1, "", 1, Cnn), "DocumentTypeName"))
        Assert.Contains("Full Tax Invoice", Column(Reports.GetDocType(1, -1, "", 1, Cnn), "DocumentTypeName"))
        ' Only Gift Voucher is listed as outside revenue.
        Assert.Equal({"Gift Voucher"}, Column(Reports.NotInRevenueType(Cnn), "NotInRevenueName"))
    End Sub
End Class
