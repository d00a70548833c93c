''' <summary>The sale-by-group report: its data by shop, by bill and by date, pay and card types, and its HTML.</summary>
Public Class SaleByGroupTests
    Inherits ReportTest

    ''' <summary>
    ''' The base constructor rebuilds the sales work tables before each test.
    ''' </summary>
    Public Sub New(fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>Runs SaleReportByGroupMySQL5 for November 2026 and renders its tables with GenSaleReportByGroup.</summary>
    Function SaleByGroup(shopID As Integer, viewOption As Integer, ByRef main As DataTable, ByRef payData As DataTable, ByRef ccData As DataTable, ByRef voids As DataTable,
                         Optional fromDate As String = November, Optional toDate As String = December) As String
        ' Tables the report fills ByRef that the tests never return.
        Dim columns As DataTable = Nothing, payList As DataTable = Nothing, ccList As DataTable = Nothing
        main = Reports.SaleReportByGroupMySQL5(columns, payList, payData, ccList, ccData, voids, viewOption, fromDate, toDate, shopID, 0, 0, 1, Cnn)
        ' The column and card-type lists are only checked for November, whose seed they match.
        If fromDate = November Then
            ' Sorted so the check does not depend on row order.
            Assert.Equal({"G01", "G02"}, Column(columns, "ProductGroupCode").OrderBy(Function(c) c))
            Assert.Equal({"VISA"}, Column(ccList, "CreditCardType"))
        End If
        Return Reports.GenSaleReportByGroup(20, "#eee", "#ccc", shopID, viewOption, fromDate, toDate, columns, main, payList, payData, ccList, ccData, voids, "", Cnn)
    End Function

    <Fact>
    Public Sub SaleByGroupReceiptPrefixesBakeryModeAndTheFocLink()
        Dim main As DataTable = Nothing, payData As DataTable = Nothing, ccData As DataTable = Nothing, voids As DataTable = Nothing
        ' This is shop one by bill for March 2027, whose receipt numbers carry 2703 and an INV
        ' prefix.
        Dim html = SaleByGroup(1, 1, main, payData, ccData, voids, "'2027-03-01'", "'2027-04-01'")
        Assert.Contains(">INV2703/00001<", html)
        ' The free-of-charge pay type links to the credit-money page.
        Assert.Contains("report_creditmoney.aspx?ViewOption=1&PayTypeID=9&", html)
        ' Shop two numbers its receipts with RC.
        Assert.Contains(">RC2703/00001<", SaleByGroup(2, 1, main, payData, ccData, voids, "'2027-03-01'", "'2027-04-01'"))
        ' The Finally block resets the flag so later tests see the seed.
        Scalar("update Property set FrontSystemType=1")
        Try
            ' With the flag set, shop two's prefix becomes RB.
            Assert.Contains(">RB2703/00001<", SaleByGroup(2, 1, main, payData, ccData, voids, "'2027-03-01'", "'2027-04-01'"))
        Finally
            Scalar("update Property set FrontSystemType=0")
        End Try
    End Sub

    <Fact>
    Public Sub SaleReportByGroupByShop()
        Dim main As DataTable = Nothing, payData As DataTable = Nothing, ccData As DataTable = Nothing, voids As DataTable = Nothing
        ' Shop 0 with view 0 gives the by-shop layout.
        Dim html = SaleByGroup(0, 0, main, payData, ccData, voids)
        ' Each group of a shop has its row, with zeros for the bakery that sold in December only.
        Assert.Equal({"S01:G01:100.0000", "S01:G02:170.0000", "S01:G03:0.0000", "S02:G01:70.0000", "S02:G03:0.0000"},
            Rows(main, "ShopCode", "ProductGroupCode", "SalePrice").OrderBy(Function(s) s))
        ' S01 pays 160 + 110 = 270, and S02 pays 70.
        Assert.Equal({"S01:1:160.0000", "S01:2:110.0000", "S02:1:70.0000"}, Rows(payData, "TransactionKey", "PayTypeID", "TotalPay").OrderBy(Function(s) s))
        Assert.Equal({"S01:1:50.0000"}, Rows(voids, "TransactionKey", "NoVoid", "VoidAmount"))
        Dim shopOne = RowCells(html, "S01")
        ' 100 + 180 = 280 before discount, and 280 - 10 = 270, the shop's paid total.
        Assert.Equal({"S01", "Shop One", "2", "3", "100.00", "180.00", "280.00", "10.00", "270.00"}, shopOne.Take(9))
        ' The last two cells are the void count and the void amount.
        Assert.Equal({"1", "50.00"}, shopOne.Skip(shopOne.Length - 2))
    End Sub

    <Fact>
    Public Sub SaleReportByGroupByShopCountsEveryDayOfTheShop()
        ' May 2027: shop one sold food on the 3rd and drinks on the 4th, with a void on each day; shop three adds VAT on top.
        Dim main As DataTable = Nothing, payData As DataTable = Nothing, ccData As DataTable = Nothing, voids As DataTable = Nothing
        Dim html = SaleByGroup(0, 0, main, payData, ccData, voids, "'2027-05-01'", "'2027-06-01'")
        ' Both voided bills of the month are counted: 2 bills, 110.
        Assert.Equal({"S01:2:110.0000"}, Rows(voids, "TransactionKey", "NoVoid", "VoidAmount"))
        Dim shopOne = RowCells(html, "S01"), grand = RowCells(html, "Grand Total")
        Assert.Equal({"2", "3", "100.00", "60.00"}, shopOne.Skip(2).Take(4))
        Assert.Equal({"2", "110.00"}, shopOne.Skip(shopOne.Length - 2))
        ' The service charge of shop one shows with its VAT (10.70), shop three's without (5.00).
        Assert.Equal({"10.70", "5.00"}, {shopOne(9), RowCells(html, "S03")(9)})
        Assert.Equal({"3", "7"}, grand.Skip(1).Take(2))
        ' 10.70 + 5.00 = 15.70.
        Assert.Equal("15.70", grand(8))
        ' The voids in the grand total equal shop one's, since only shop one voided.
        Assert.Equal({"2", "110.00"}, grand.Skip(grand.Length - 2))
    End Sub

    <Fact>
    Public Sub SaleReportByGroupByBillListsVoidedReceiptsOutsideTheTotals()
        Dim main As DataTable = Nothing, payData As DataTable = Nothing, ccData As DataTable = Nothing, voids As DataTable = Nothing
        Dim html = SaleByGroup(1, 1, main, payData, ccData, voids, "'2027-05-01'", "'2027-06-01'")
        ' Single makes exactly one row mention the receipt, and that row must be styled red.
        Assert.Contains("smallRedText", html.Split("<tr").Single(Function(row) row.Contains(">RC2705/00002<")))
        ' The voided receipt gets a labelled row of its own, outside the totals.
        Assert.Equal({"1", "1", "50.00"}, RowCells(html, "RC2705/00002 (Voided)").Skip(1).Take(3))
        ' Cash, Credit Card, VISA and the total pay leave out the voided card payment of 50.
        Dim grand = RowCells(html, "Grand Total")
        ' 100 + 60 = 160, without the voided receipt.
        Assert.Equal({"2", "3", "100.00", "60.00", "160.00"}, grand.Skip(1).Take(5))
        ' Skip(14) lands on the pay columns.
        Assert.Equal({"110.70", "60.00", "60.00", "170.70"}, grand.Skip(14).Take(4))
    End Sub

    <Fact>
    Public Sub SaleReportByGroupByBillWithSessionsAndTheFullTaxInvoice()
        Dim main As DataTable = Nothing, payData As DataTable = Nothing, ccData As DataTable = Nothing, voids As DataTable = Nothing
        Dim html = SaleByGroup(1, 1, main, payData, ccData, voids)
        ' Receipt 1 has two groups; receipt 3 and the sale invoice (9) were voided.
        Assert.Equal({"T=1:C=1:S=1:C=1:", "T=1:C=1:S=1:C=1:", "T=2:C=1:S=2:C=1:7", "T=3:C=1:S=2:C=1:", "T=9:C=1:S=2:C=1:"},
            Rows(main, "TransactionKey", "SessionKey", "FReceiptID").OrderBy(Function(s) s))
        ' Only receipt 2 paid by card, 110 on VISA.
        Assert.Equal({"T=2:C=1:VISA:110.0000"}, Rows(ccData, "TransactionKey", "CreditCardType", "TotalPay"))
        Assert.Equal({"RC2611/00001", "1", "2", "100.00", "60.00", "160.00"}, RowCells(html, "RC2611/00001").Take(6))
        Assert.Contains("FTI2611/00007", html)
        ' The first Sub Total closes session 1, which holds receipt 1 alone, so it repeats that
        ' receipt's figures.
        Assert.Equal({"Sub Total", "1", "2", "100.00", "60.00", "160.00"}, RowCells(html, "Sub Total").Take(6))
        Assert.Contains("Bob Roy (closed by: Ann Lee) Terminal: REG-0001", html)
        ' Markup in a staff name must reach the html escaped, and the Finally block restores the
        ' name.
        Scalar("update Staffs set StaffLastName='<i>Lee' where StaffFirstName='Ann'")
        Try
            Assert.Contains("(closed by: Ann &lt;i&gt;Lee)", SaleByGroup(1, 1, main, payData, ccData, voids))
        Finally
            Scalar("update Staffs set StaffLastName='Lee' where StaffFirstName='Ann'")
        End Try
    End Sub

    <Fact>
    Public Sub SaleReportByGroupByDate()
        Dim main As DataTable = Nothing, payData As DataTable = Nothing, ccData As DataTable = Nothing, voids As DataTable = Nothing
        ' View 0 for a single shop groups by date, keyed as ddMMyyyy.
        Dim html = SaleByGroup(1, 0, main, payData, ccData, voids)
        Assert.Equal({"02112026:G01:100.0000", "02112026:G02:60.0000", "03112026:G02:110.0000"}, Rows(main, "TransactionKey", "ProductGroupCode", "SalePrice").OrderBy(Function(s) s))
        Assert.Equal({"03112026:1:50.0000"}, Rows(voids, "TransactionKey", "NoVoid", "VoidAmount"))
        ' 100 + 60 = 160 on 2 November.
        Assert.Equal({"02/11/2026", "1", "2", "100.00", "60.00", "160.00"}, RowCells(html, "02/11/2026").Take(6))
    End Sub

    <Fact>
    Public Sub PayTypeListsLeaveOutStockOnlyReceipts()
        ' Only the stock-only pay type is listed here, and it is expected to be left out of the
        ' sale pay-type list below.
        Assert.Equal({"Staff Meal"}, Column(Reports.PayTypeOnlyStockData(0, 0, 1, Cnn), "PayType"))
        Assert.Equal({"Cash", "Credit Card"}, Column(Reports.GetSalePayType("0", November, December, Cnn), "PayTypeName"))
        Assert.Equal({"VISA"}, Column(Reports.GetSaleCCType("1", November, December, Cnn), "CreditCardType"))
    End Sub
End Class
