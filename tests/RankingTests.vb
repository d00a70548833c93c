''' <summary>Rankings, sharing, vouchers, PLU, daily sale, service charge and product lists.</summary>
Public Class RankingTests
    Inherits ReportTest

    ''' <summary>
    ''' The base constructor rebuilds the sales work tables before each test.
    ''' </summary>
    Public Sub New(fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    <Fact>
    Public Sub TopSaleReportsRanksProductsBySaleAndByQuantity()
        Dim top As DataTable = Nothing, qty, price, sale As Double
        ' The table is expected to list two products, while the ByRef totals cover all three: 3 +
        ' 0.5 + 3 = 6.5 items and 170 + 150 + 20 = 340.
        Reports.TopSaleReports(top, qty, price, sale, New DataSet, 1, November, December, "", "", "", "0", "0", 2, False, 1, "", 0, Cnn)
        Assert.Equal({"P002", "P001"}, Column(top, "ProductCode"))
        Assert.Equal({"170.0000", "150.0000"}, Column(top, "TotalSale"))
        Assert.Equal(6.5, qty)
        Assert.Equal(340, sale)
        ' Filtered to shop 1, G01 and D01, only fried rice remains, with 100 of its 150 (the other
        ' 50 were sold in shop two).
        Reports.TopSaleReports(top, qty, price, sale, New DataSet, 4, November, December, "", "", "1", "G01", "D01", 0, False, 1, "", 0, Cnn)
        Assert.Equal({"P001"}, Column(top, "ProductCode"))
        Assert.Equal(100, sale)
    End Sub

    <Fact>
    Public Sub SharingSaleReportsFiltersByGroupAndDepartment()
        Dim shares As DataTable = Nothing, qty, price, sale As Double
        ' With no group or department filter, the rows are groups, both at 170.
        Reports.SharingSaleReports(shares, qty, price, sale, New DataSet, November, December, "", "0", "0", False, 1, "", 0, False, Cnn)
        Assert.Equal({"G02", "G01"}, Column(shares, "PCode"))
        Assert.Equal(340, sale)
        ' The D01 filter keeps fried rice and sugar: 3 + 0.5 = 3.5 items, 150 + 20 = 170.
        Reports.SharingSaleReports(shares, qty, price, sale, New DataSet, November, December, "", "0", "D01", False, 1, "", 1, False, Cnn)
        Assert.Equal({"G01:3.5000:170.0000"}, Rows(shares, "PCode", "TotalQty", "TotalSale"))
        ' A group code with department "0" lists that group's departments in PName.
        Reports.SharingSaleReports(shares, qty, price, sale, New DataSet, November, December, "", "G01", "0", False, 1, "", 0, False, Cnn)
        Assert.Equal({"Rice"}, Column(shares, "PName"))
        ' A group plus a department lists products, here the lattes at 170.
        Reports.SharingSaleReports(shares, qty, price, sale, New DataSet, November, December, "", "G02", "D02", False, 1, "", 0, False, Cnn)
        Assert.Equal({"P002"}, Column(shares, "PCode"))
        Assert.Equal(170, sale)
    End Sub

    <Fact>
    Public Sub GroupingByReportOldVersionAtEachLevel()
        Dim qty, sale As Double
        ' A fragment beginning with AND, appended to the report's own conditions.
        Dim where = " AND SaleDate >= '2026-11-01' AND SaleDate < '2026-12-01'"
        ' Ordered by sale, 170 > 150 > 20.
        Dim byProduct = Reports.GroupingByReport_OldVersion(qty, sale, where, "", "aa.ProductCode", "aa.ProductCode", " ORDER BY TotalSale DESC", 0, 0, 1, 1, Cnn)
        Assert.Equal({"P002", "P001", "P003"}, Column(byProduct, "ProductCode"))
        Assert.Equal(340, sale)
        ' Coffee and Rice both sold 170, so the name decides the order.
        Dim byDept = Reports.GroupingByReport_OldVersion(qty, sale, where, "", "pd.ProductDeptName", "pd.ProductDeptName", " ORDER BY TotalSale DESC, ProductDeptName", 0, 0, 1, 2, Cnn)
        Assert.Equal({"Coffee", "Rice"}, Column(byDept, "ProductDeptName"))
        Dim byGroup = Reports.GroupingByReport_OldVersion(qty, sale, where, "", "pg.ProductGroupName", "pg.ProductGroupName", " ORDER BY ProductGroupName", 0, 0, 1, 3, Cnn)
        Assert.Equal({"170.0000", "170.0000"}, Column(byGroup, "TotalSale"))
        ' With these flags, only Fried Rice is expected.
        Dim plain = Reports.GroupingByReport_OldVersion(qty, sale, where, "", "p.ProductName", "p.ProductName", " ORDER BY ProductName", 1, 0, 0, 1, Cnn)
        Assert.Equal({"Fried Rice"}, Column(plain, "ProductName"))
    End Sub

    <Fact>
    Public Sub VoucherReportsByMonthAndByDateRange()
        ' This selects by month, January 2027.
        Dim byMonth = Reports.VoucherReports(1, True, False, 1, 2027, "", "", 0, "", "", Cnn)
        Assert.Equal({"0", "5"}, Column(byMonth, "VTypeID"))
        Assert.Equal({"CP-001", ""}, Column(byMonth, "CashCouponNumber"))
        ' The date bounds are quoted SQL literals, like the constants.
        Dim byRange = Reports.VoucherReports(1, False, True, 0, 0, "'2027-01-05'", "'2027-01-05'", 1, "GV", "1001", Cnn)
        Assert.Equal({"1001"}, Column(byRange, "VoucherID"))
    End Sub

    <Fact>
    Public Sub ProductNameForReportFollowsTheProgramProperty()
        ' With no property row, the plain column name is returned.
        Assert.Equal("ProductName", Reports.ProductNameForReport(Cnn))
        Scalar("insert into ProgramPropertyValue values (2, 8, 1, '1')")
        Try
            Assert.Equal("ProductName1", Reports.ProductNameForReport(Cnn))
        Finally
            ' This deletes every row of the table, not only the one inserted.
            Scalar("delete from ProgramPropertyValue")
        End Try
    End Sub

    <Fact>
    Public Sub ServiceChargeSummarySplitsTheChargeOverThePayments()
        ' Shop two's January service charge split over its payments: 3.87 + 1.48 = 5.35.
        Dim oneShop = Reports.ServiceChargeSummary("#eee", "#ccc", 2, January, "'2027-02-01'", Cnn)
        Assert.Equal({"Cash Coupon", "3.87"}, RowCells(oneShop, "Cash Coupon").Take(2))
        Assert.Equal({"Cash", "1.48"}, RowCells(oneShop, "Cash").Take(2))
        Dim allShops = Reports.ServiceChargeSummary("#eee", "#ccc", 0, January, "'2027-02-01'", Cnn)
        ' The all-shop total equals shop two's two shares.
        Assert.Equal("5.35", RowCells(allShops, "Total")(1))
    End Sub

    <Fact>
    Public Sub DailySaleByShopReportFromSalesAndFromPayments()
        Dim days As DataTable = Nothing
        Reports.DailySaleByShopReport(days, 1, November, December, "", Cnn)
        ' 160 + 110 + 70 = 340, the November sale.
        Assert.Equal({"160.0000", "110.0000", "70.0000"}, Column(days, "TotalSale"))
        Reports.DailySaleByShopReport(days, 0, January, "'2027-02-01'", "", Cnn)
        Assert.Equal({"60.0000", "55.3500"}, Column(days, "TotalSale"))
    End Sub

    <Fact>
    Public Sub PLUSaleByShopReportWithAndWithoutBonusProducts()
        ' The Finally block sets every OrderDetail row back to status 1.
        Scalar("update OrderDetail set OrderStatusID=5 where TransactionID=1 AND ComputerID=2 AND OrderDetailID=2")
        Try
            ' Rebuilt so the changed status reaches the work tables.
            Reports.GenSaleData(Cnn)
            Dim products As DataTable = Nothing, prices As DataTable = Nothing, byShop As DataTable = Nothing
            ' With True, all three products are expected, with four rows of prices and of shop
            ' splits.
            Reports.PLUSaleByShopReport(products, prices, byShop, 0, "", November, December, "", 0, True, Cnn)
            Assert.Equal({"P001", "P003", "P002"}, Column(products, "ProductCode"))
            Assert.Equal(4, byShop.Rows.Count)
            Assert.Equal(4, prices.Rows.Count)
            ' With "2" and False, a single fried-rice row with one item remains.
            Reports.PLUSaleByShopReport(products, prices, byShop, 0, "2", November, December, "", 0, False, Cnn)
            Assert.Equal({"P001"}, Column(products, "ProductCode"))
            Assert.Equal({"1.0000"}, Column(products, "TotalQty"))
        Finally
            Scalar("update OrderDetail set OrderStatusID=1")
        End Try
    End Sub

    <Fact>
    Public Sub ReportProductListInItsOrder()
        ' Lists come in their set order, and "1" keeps only the second list.
        Assert.Equal({"Bakery", "Best sellers"}, Column(Reports.ReportProductList("", Cnn), "ListName"))
        Assert.Equal({"Best sellers"}, Column(Reports.ReportProductList("1", Cnn), "ListName"))
    End Sub
End Class
