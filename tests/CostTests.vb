''' <summary>Sale-versus-cost reports and the product standard cost.</summary>
Public Class CostTests
    Inherits ReportTest

    ''' <summary>
    ''' Each test reads and writes the shared database held by the fixture.
    ''' </summary>
    Public Sub New(fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>
    ''' Fills CostTest for November 2026 and compares only products with a computed cost, written as
    ''' ProductID:TotalProductCost.
    ''' </summary>
    <Fact>
    Public Sub ProductStdCostPricesRecipesAndSetsAtTheMaterialStandardCost()
        Reports.ProductStdCost("CostTest", 0, 11, 2026, Cnn)
        Dim cost = Table("select ProductID, TotalProductCost from CostTest where TotalProductCost is not NULL order by ProductID")
        ' The duo set's fried rice and rice bowl each give 0.2 kg of rice; the bowl's ended recipe counts nowhere.
        Assert.Equal({"1:12.0000", "5:24.0000", "6:11.2500", "7:21.0000", "8:9.0000"}, Rows(cost, "ProductID", "TotalProductCost"))
    End Sub

    ''' <summary>
    ''' November at shop one: material 1 opens with 10 at 40 (400) and receives 10 for 500, giving
    ''' 20 for 900. Material 2 opens with 30 at 3, giving 90. Material 3 only receives 5 for 300.
    ''' </summary>
    <Fact>
    Public Sub MaterialStdCostValuesTheOpeningDocumentAndTheMonthsReceipts()
        Dim costing As New CostingClassMySQL5.pRoMiSeCosting.CostClass()
        costing.MaterialStdCost("StdTest", 11, 2026, 1, Cnn)
        Dim std = Table("select * from StdTest order by MaterialID")
        Dim columns = {"MaterialID", "BeginningAmount", "BeginningPricePerUnit", "RecTotalAmount", "RecTotalPrice", "TotalAmount", "TotalPrice"}
        Assert.Equal({"1:10.0000:40.0000:10.0000:500.0000:20.0000:900.0000", "2:30.0000:3.0000:0.0000:0.0000:30.0000:90.0000",
            "3:0.0000:0.0000:5.0000:300.0000:5.0000:300.0000"}, Rows(std, columns))
        ' December has no document at shop one: every material has its row, and nothing is carried over from November.
        costing.MaterialStdCost("StdTest", 12, 2026, 1, Cnn)
        Assert.Equal({"1:0.0000:0.0000:0.0000:0.0000:0.0000:0.0000", "2:0.0000:0.0000:0.0000:0.0000:0.0000:0.0000",
            "3:0.0000:0.0000:0.0000:0.0000:0.0000:0.0000"}, Rows(Table("select * from StdTest order by MaterialID"), columns))
    End Sub

    ''' <summary>
    ''' Runs the product or department sale-cost report for the given date literals, with month 11
    ''' of 2026 as the costing period, and returns the HTML written to output.
    ''' </summary>
    Function SaleCost(byDept As Boolean, fromDate As String, toDate As String) As String
        Dim payTypes As DataTable = Nothing, output As String = "", total, vat As Double
        If byDept Then
            Reports.SaleCostReportByProductDept(payTypes, output, total, vat, New DataSet, True, "#eee", "#ccc", 1, 0, False, True, False, 0, fromDate, toDate, 0, 0, 0, True, 11, 2026, Cnn)
        Else
            Reports.SaleCostReportByProduct(payTypes, output, total, vat, New DataSet, True, "#eee", "#ccc", 1, 0, False, True, False, 0, fromDate, toDate, 0, 0, 0, True, 11, 2026, Cnn)
        End If
        Return output
    End Function

    ''' <summary>
    ''' Fried rice costs 36 against a sale of 150, which is 24%, leaving a margin of 114, or 76%.
    ''' Its 3 items are 46.15% of the 6.5 sold.
    ''' </summary>
    <Fact>
    Public Sub SaleCostReportByProductGivesUnitAndLineCosts()
        Dim html = SaleCost(False, November, December)
        ' Fried rice: 3 sold for 150 at a unit cost of 12; the half kilo of sugar keeps its 7.69% share of 6.5 items.
        Assert.Equal({"P001", "Fried Rice", "50.00", "3.0", "46.15%", "150.00"}, RowCells(html, "1)").Skip(1).Take(6))
        Assert.Equal({"12.00", "36.00", "24.00%", "114.00", "76.00%"}, RowCells(html, "1)").Skip(11).Take(5))
        Assert.Equal({"0.5", "7.69%"}, RowCells(html, "2)").Skip(4).Take(2))
        ' Two lunch boxes carry their flexible latte line (30 + 20) and cost 2 x 11.25; the rice set costs two fried rice.
        Dim sets = SaleCost(False, "'2027-02-01'", "'2027-03-01'")
        Assert.Equal({"P006", "Lunch Box", "25.00"}, RowCells(sets, "1)").Skip(1).Take(3))
        ' Lunch boxes: 22.50 of 50 is 45%, leaving 27.50 (55%). The rice set: 24 of 90 is 26.67%,
        ' leaving 66.
        Assert.Equal({"11.25", "22.50", "45.00%", "27.50", "55.00%"}, RowCells(sets, "1)").Skip(11).Take(5))
        Assert.Equal({"24.00", "24.00", "26.67%", "66.00", "73.33%"}, RowCells(sets, "2)").Skip(11).Take(5))
    End Sub

    ''' <summary>
    ''' CostingType is restored to -1 in Finally, so a failed assertion does not leak the setting
    ''' into other tests.
    ''' </summary>
    <Fact>
    Public Sub FlexibleSetsCostTheSameWhenACostingMethodIsSet()
        Scalar("update Property set CostingType=2")
        Try
            Dim linked = SaleCost(False, "'2027-02-01'", "'2027-03-01'")
            Assert.Contains("product_details.aspx?ProductID=5&", linked)
            Assert.Equal({"11.25", "22.50", "45.00%", "27.50"}, RowCells(linked, "1)").Skip(11).Take(4))
            Assert.Equal({"24.00", "24.00", "26.67%", "66.00"}, RowCells(linked, "2)").Skip(11).Take(4))
            ' The grand total cost is 22.50 + 24.00 = 46.50, which is 33.21% of the 140 sold (50 +
            ' 90). The department report reaches the same figure on its single row.
            Assert.Equal({"46.50", "33.21%"}, RowCells(linked, "Grand Total").Skip(9).Take(2))
            Assert.Equal({"46.50", "33.21%"}, RowCells(SaleCost(True, "'2027-02-01'", "'2027-03-01'"), "1)").Skip(11).Take(2))
            ' A lunch box line of no quantity has no unit cost.
            Scalar("update DummyTran set Amount=0 where ProductSetType=6")
            Assert.Equal("-", RowCells(SaleCost(False, "'2027-02-01'", "'2027-03-01'"), "1)")(11))
        Finally
            Scalar("update Property set CostingType=-1")
        End Try
    End Sub

    ''' <summary>
    ''' The Rice department sells 3.5 of the 6.5 items (53.85%) for 170, an average of 48.57. Its
    ''' cost of 36 is 21.18%, leaving 134 (78.82%).
    ''' </summary>
    <Fact>
    Public Sub SaleCostReportByProductDeptGivesCostAndMarginPerDepartment()
        Dim html = SaleCost(True, November, December)
        Assert.Equal({"D01", "Rice", "48.57", "3.5", "53.85%", "170.00"}, RowCells(html, "1)").Skip(1).Take(6))
        Assert.Equal({"36.00", "21.18%", "134.00", "78.82%"}, RowCells(html, "1)").Skip(11).Take(4))
        Assert.Equal({"Grand Total", "6.5", "100.00%"}, RowCells(html, "Grand Total").Take(3))
        ' The report must leave no table whose name starts with "flexible" in the current schema.
        Assert.Equal(0L, Scalar("select count(*) from information_schema.tables where table_schema=database() and table_name like 'flexible%'"))
    End Sub
End Class
