''' <summary>Sales by product, department, new group, bakery group and stock-only pay types.</summary>
Public Class ProductSalesTests
    Inherits ReportTest

    ''' <summary>
    ''' xUnit makes a new instance for each test, so the base constructor rebuilds the sales work
    ''' tables with GenSaleData before every test.
    ''' </summary>
    Public Sub New(fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>
    ''' Per-product sums of completed November 2026 lines. The text holds a single lowercase
    ''' "where", which the shop-three call in the first test replaces to add "ShopID=3 AND"; a
    ''' second "where" would receive the filter as well.
    ''' </summary>
    Const ByProductSql As String = "select ProductGroupCode, ProductGroupName, ProductDeptCode, ProductDeptName, ProductCode, ProductName, OtherFoodName, ProductSetType, VATType, " &
        "SUM(Amount) AS Amount, SUM(TotalPrice) AS TotalPrice, SUM(TotalRetailPrice) AS TotalRetailPrice, SUM(SalePrice) AS SalePrice, SUM(MemberDiscount) AS MemberDiscount, " &
        "SUM(StaffDiscount) AS StaffDiscount, SUM(CouponDiscount) AS CouponDiscount, SUM(VoucherDiscount) AS VoucherDiscount, SUM(OtherPercentDiscount) AS OtherPercentDiscount, " &
        "SUM(EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(PricePromotionDiscount) AS PricePromotionDiscount from DummyTran where TransactionStatusID=2 " &
        "AND SaleDate >= '2026-11-01' AND SaleDate < '2026-12-01' group by ProductGroupCode, ProductGroupName, ProductDeptCode, ProductDeptName, ProductCode, ProductName, " &
        "OtherFoodName, ProductSetType, VATType order by ProductGroupCode, ProductDeptCode, ProductCode"

    ''' <summary>
    ''' The dates are spliced in as SQL literals that already carry their quotes, as the November
    ''' and December constants do. The range includes fromDate and excludes toDate, and
    ''' TotalPayDiscount is always 0.
    ''' </summary>
    Function Payments(fromDate As String, toDate As String) As DataTable
        Return Table("select PayTypeID, PayTypeName, SUM(PaidAmount) AS TotalPay, 0 AS TotalPayDiscount, SUM(PaymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt " &
            "from DummyTranPayment where TransactionStatusID=2 AND SaleDate >= " & fromDate & " AND SaleDate < " & toDate & " group by PayTypeID, PayTypeName, IsSale, IsVAT, IsOtherReceipt")
    End Function

    <Fact>
    Public Sub SaleReportByProductGivesQuantitySharesOfFractionalTotals()
        ' The report fills html, grandTotal and vat through its ByRef parameters.
        Dim html As String = "", grandTotal, vat As Double
        ' The quantity share is the item count over the 6.5 items sold: 3 / 6.5 = 46.15%.
        Reports.SaleReportByProduct(html, grandTotal, vat, True, "#eee", "#ccc", "0", 0, November, December, Table(ByProductSql),
            Payments(November, December), Table("select * from PayByCreditMoney"), "", "", Cnn)
        ' 6.5 items sold: 3 fried rice, 0.5 kg sugar, 3 lattes.
        Assert.Equal({"1)", "P001", "Fried Rice", "50.00", "3.0", "46.15%", "150.00"}, RowCells(html, "1)").Take(7))
        ' Half a kilo at 40.00 gives 20.00 and a share of 0.5 / 6.5 = 7.69%.
        Assert.Equal({"2)", "P003", "Sugar kg", "40.00", "0.5", "7.69%", "20.00"}, RowCells(html, "2)").Take(7))
        Assert.Contains("Summary for Drink group", html)
        ' 3 + 0.5 + 3 = 6.5 items, which make up the whole 100.00%.
        Assert.Equal({"Grand Total", "6.5", "100.00%", "350.00"}, RowCells(html, "Grand Total").Take(4))
        ' The ByRef total is checked apart from the printed Grand Total cell, and the two are
        ' expected to differ: 340 against 350.00.
        Assert.Equal(340, grandTotal)
        ' The whole row is compared, so the voided-bills row must have exactly these three cells.
        Assert.Equal({"Voided Bills", "1.0", "50.00"}, RowCells(html, "Voided Bills"))
        ' Shop three adds VAT on top and closed no bill in November.
        Reports.SaleReportByProduct(html, grandTotal, vat, True, "#eee", "#ccc", "3", 0, November, December, Table(ByProductSql.Replace("where", "where ShopID=3 AND")),
            Payments(November, December), Table("select * from PayByCreditMoney"), "", "", Cnn)
        ' Shop three sold nothing in November, so its quantity shares have a zero divisor, and the
        ' html must still show no NaN.
        Assert.DoesNotContain("NaN", html)
        ' The table is expected to end on a 0.00 cell.
        Assert.Contains(">0.00</td></tr></table>", html)
    End Sub

    <Fact>
    Public Sub SaleReportByDeptAllGroupsAndGroupedThroughGenOutputSaleByDept()
        ' The payments and credit tables start as Nothing and are filled ByRef by
        ' SaleReportByDept, then passed on unchanged to GenOutputSaleByDept.
        Dim output As String = "", grandTotal, vat As Double, graph As New DataSet, payments As DataTable = Nothing, credit As DataTable = Nothing
        ' With True, each group gets its own row.
        Dim allGroups = Reports.SaleReportByDept(True, output, grandTotal, vat, graph, payments, credit, November, December, 0, 0, 0, 0, Cnn)
        Assert.Equal({"Food", "Drink"}, Column(allGroups, "ProductDeptName"))
        Assert.Equal({"170.0000", "170.0000"}, Column(allGroups, "SalePrice"))
        ' These are the November pay totals by pay type, 230 + 110 = 340, matching the sales.
        Assert.Equal({"230.0000", "110.0000"}, Column(payments, "TotalPay"))
        Reports.GenOutputSaleByDept(output, grandTotal, vat, True, "#eee", "#ccc", allGroups, payments, credit, 0, November, December, Cnn)
        ' The Food group has 3.5 of the 6.5 items, which is 53.85%.
        Assert.Equal({"G01", "Food", "3.5", "53.85%", "170.00"}, RowCells(output, "G01").Take(5))
        ' With False and 2, the result is expected to narrow to the single group Food.
        Dim grouped = Reports.SaleReportByDept(False, output, grandTotal, vat, graph, payments, credit, November, December, 2, 0, 0, 0, Cnn)
        Assert.Equal({"Food"}, Column(grouped, "ProductGroupName"))
        Reports.GenOutputSaleByDept(output, grandTotal, vat, True, "#eee", "#ccc", grouped, payments, credit, 2, November, December, Cnn)
        ' Inside the narrowed report, department D01 is the whole of it: 1.5 items, 100.00%.
        Assert.Equal({"1.5", "100.00%", "70.00"}, RowCells(output, "D01").Skip(2).Take(3))
        ' A promotion price below retail (120 to 110) counts in the discount of the row, the group and the grand total.
        Dim promoted = Table("select 'G01' AS ProductGroupCode, 'Food' AS ProductGroupName, 'D01' AS ProductDeptCode, 'Rice' AS ProductDeptName, 2.0 AS Amount, 120.0 AS TotalRetailPrice, " &
            "110.0 AS TotalPrice, 100.0 AS SalePrice, 0 AS MemberDiscount, 0 AS StaffDiscount, 0 AS CouponDiscount, 0 AS OtherPercentDiscount, 0 AS EachProductOtherDiscount, 0 AS VoucherDiscount, 10 AS PricePromotionDiscount")
        ' This is a single hand-built row, so the department, group and grand-total discount cells
        ' must all agree.
        Reports.GenOutputSaleByDept(output, grandTotal, vat, False, "#eee", "#ccc", promoted, payments, credit, 0, November, December, Cnn)
        ' The department row has one more leading cell than the total rows, so its discount sits
        ' at index 6 rather than 5.
        Assert.Equal({"30.00", "30.00", "30.00"}, {RowCells(output, "D01")(6), RowCells(output, "Total for Food")(5), RowCells(output, "Grand Total")(5)})
    End Sub

    <Fact>
    Public Sub SaleReportByNewGroupAndItsSummaryByShop()
        ' Coffee is mapped into a group of type 2 as well; the first receipt gets a voided latte line.
        Scalar("insert into OrderDetail (OrderDetailID, TransactionID, ComputerID, ProductID, Amount, OrderStatusID) values (3, 1, 1, 2, 1, 3)")
        ' This is the discount detail of the added line, which has OrderStatusID 3, priced at 45.
        Scalar("insert into OrderDiscountDetail (OrderDetailID, TransactionID, ComputerID, Price, RetailPrice, TotalPrice, TotalRetailPrice, SalePrice) values (3, 1, 1, 45, 45, 45, 45, 45)")
        ' The Finally block deletes both inserted rows, so later tests that share the database see
        ' the seed unchanged.
        Try
            ' Run again because the base constructor built the work tables before the rows above
            ' were inserted.
            Reports.GenSaleData(Cnn)
            Dim output As String = "", grandTotal, vat As Double, graph As New DataSet, payments As DataTable = Nothing, credit As DataTable = Nothing
            Dim byGroup = Reports.SaleReportByNewGroup(1, output, grandTotal, vat, graph, payments, credit, November, December, 0, 0, 0, Cnn)
            ' P002 stays at 170, so the 45 of the added line is expected not to count.
            Assert.Equal({"P001:Kitchen:150.0000", "P002:Kitchen:170.0000", "P003:Kitchen:20.0000"}, Rows(byGroup, "ProductDeptCode", "ProductGroupName", "SalePrice"))
            Assert.Equal({"230.0000", "110.0000"}, Column(payments, "TotalPay"))
            ' Reset to Nothing so that the next assertion shows the summary call filled the table
            ' itself, rather than the earlier table lingering.
            payments = Nothing
            Dim byShop = Reports.SaleReportByNewGroupSummary(1, output, grandTotal, vat, graph, payments, credit, November, December, 0, 0, 0, Cnn)
            ' Split by shop, P001's 150 is 100 in S01 and 50 in S02.
            Assert.Equal({"S01:P001:100.0000", "S01:P002:170.0000", "S02:P001:50.0000", "S02:P003:20.0000"}, Rows(byShop, "ShopCode", "ProductDeptCode", "SalePrice"))
            Assert.Equal({"230.0000", "110.0000"}, Column(payments, "TotalPay"))
        Finally
            ' Both deletes match only the inserted OrderDetailID 3.
            Scalar("delete from OrderDetail where TransactionID=1 AND ComputerID=1 AND OrderDetailID=3")
            Scalar("delete from OrderDiscountDetail where TransactionID=1 AND ComputerID=1 AND OrderDetailID=3")
        End Try
    End Sub

    <Fact>
    Public Sub SaleReportBakeryGroupByShopAndSummedOverAllShops()
        Dim output As String = "", grandTotal, vat As Double, graph As New DataSet
        ' This covers December 2026. With False, the report is expected to give one row per shop,
        ' named in ProductGroupName.
        Dim byShop = Reports.SaleReportBakeryGroup(False, 1, output, grandTotal, vat, graph, December, January, 0, 0, 0, Cnn)
        Assert.Equal({"Shop One", "Shop Two"}, Column(byShop, "ProductGroupName"))
        Assert.Equal({"25", "25"}, Column(byShop, "ProductDeptCode"))
        Assert.Equal({"50.0000", "75.0000"}, Column(byShop, "SalePrice"))
        ' With True, the shops fold into a single summary row with 5 items.
        Dim allShops = Reports.SaleReportBakeryGroup(True, 1, output, grandTotal, vat, graph, December, January, 0, 0, 0, Cnn)
        Assert.Equal({"Summary for All Shops"}, Column(allShops, "ProductGroupName"))
        Assert.Equal({"5.0000"}, Column(allShops, "Amount"))
    End Sub

    <Fact>
    Public Sub GenSaleStockOnlyReportListsEachDayWithItsBillsAndNetSale()
        ' The test builds the per-day input itself, and COUNT(DISTINCT TransactionID, ComputerID)
        ' counts bills by their two-part key. Every discount column except the member discount is
        ' set to 0.
        Dim days = Table("select SaleDate, COUNT(DISTINCT TransactionID, ComputerID) AS TotalBill, SUM(TotalRetailPrice) AS RetailPrice, SUM(TotalPrice) AS Price, " &
            "SUM(SalePrice) AS SalePrice, SUM(MemberDiscount) AS MemberDiscount, 0 AS StaffDiscount, 0 AS CouponDiscount, 0 AS OtherPercentDiscount, 0 AS EachProductOtherDiscount, " &
            "0 AS VoucherDiscount, 0 AS OtherAmountDiscount, 0 AS PricePromotionDiscount, 0 AS ServiceCharge, 0 AS ServiceChargeVAT, 0 AS TransactionVAT, 0 AS TransactionVATable " &
            "from DummyTran where TransactionStatusID=2 AND ShopID=1 AND SaleDate >= '2026-11-01' AND SaleDate < '2026-12-01' group by SaleDate order by SaleDate")
        Dim payTypeList = Table("select * from PayType")
        ' The inputs the test does not exercise are passed as Nothing.
        Dim html = Reports.GenSaleStockOnlyReport(New DataSet, "#eee", "#ccc", 1, 0, November, December, days, Nothing, Nothing, payTypeList, Nothing, False, False, Cnn)
        ' Skip(1) drops the date cell. The cells are bills, retail price, discount and net sale.
        Assert.Equal({"1", "160.00", "0.00", "160.00"}, RowCells(html, "02/11/2026").Skip(1).Take(4))
        ' 120 less the 10 member discount gives 110.
        Assert.Equal({"1", "120.00", "10.00", "110.00"}, RowCells(html, "03/11/2026").Skip(1).Take(4))
        ' 160 + 110 = 270 for the month.
        Assert.Equal("270.00", RowCells(html, "Summary").Last())
    End Sub
End Class
