''' <summary>Promotion, member, VAT and full-tax reports.</summary>
Public Class PromotionMemberTests
    Inherits ReportTest

    ''' <summary>
    ''' The base constructor rebuilds the sales work tables before each test.
    ''' </summary>
    Public Sub New(fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>
    ''' This is the exclusive upper bound, so the ranges below run through the end of April 2027.
    ''' </summary>
    Const May As String = "'2027-05-01'"

    ' Discounts from November 2026 to April 2027: Mary's member discount (10 on two lattes), and on Nick's latte a
    ' happy-hour price discount (5), a coupon (5) and a gift voucher (10).
    ReadOnly Discounts As String() = {"1:Member Discount:10.0000", "2:Happy Hour:5.0000", "3:Coupon 5:5.0000", "4:Gift Voucher 10:10.0000"}

    <Fact>
    Public Sub PromotionDiscountReportByProductAndByGroup()
        ' All three tables are filled ByRef by each report call.
        Dim summary As DataTable = Nothing, lines As DataTable = Nothing, promotions As DataTable = Nothing
        ' With 1 as the second argument, the promotion rows carry ShopName; with 0, they carry
        ' ProductGroupCode.
        Reports.PromotionDiscountReport(summary, 1, lines, promotions, November, May, 0, 1, 0, Cnn)
        Assert.Equal(Discounts, Rows(summary, "PromotionID", "PromotionName", "Discount"))
        ' Only the first promotion row is compared.
        Assert.Equal({"Shop One:P002:2.0000"}, Rows(promotions, "ShopName", "ProductCode", "Amount").Take(1))
        Reports.PromotionDiscountReport(summary, 0, lines, promotions, November, May, 0, 1, 0, Cnn)
        ' Every promoted line is expected to fall in group G02.
        Assert.Equal({"G02"}, Rows(promotions, "ProductGroupCode").Distinct())
        ' With 2 as the last argument, the summary is expected to keep only promotion 2.
        Reports.PromotionDiscountReport(summary, 1, lines, promotions, November, May, 0, 1, 2, Cnn)
        ' Discounts(1) is the second entry, which is promotion 2.
        Assert.Equal({Discounts(1)}, Rows(summary, "PromotionID", "PromotionName", "Discount"))
    End Sub

    <Fact>
    Public Sub PromotionDiscountSummaryReportCountsTheBills()
        Dim groups As DataTable = Nothing, summary As DataTable = Nothing, bills As DataTable = Nothing, promotions As DataTable = Nothing
        Reports.PromotionDiscountSummaryReport(groups, summary, 1, bills, promotions, November, May, 0, 1, 0, Cnn)
        ' Each of the four promotions was used on one bill.
        Assert.Equal({"1:1", "2:1", "3:1", "4:1"}, Rows(bills, "PromotionID", "TotalBill"))
        Assert.Equal(Discounts, Rows(promotions, "PromotionID", "PromotionName", "Discount"))
        Assert.Equal({"Drink"}, Rows(groups, "ProductGroupName"))
    End Sub

    <Fact>
    Public Sub MemberStatByMonthAndTopSpenders()
        Dim members As DataTable = Nothing, bills As DataTable = Nothing, favourite As DataTable = Nothing
        Reports.MemberStatByMonth(members, bills, 0, November, May, Cnn)
        ' Rows are month:year:bills:paid, and April 2027 is expected before November 2026.
        Assert.Equal({"4:2027:1:40.0000", "11:2026:1:110.0000"}, Rows(bills, "SaleMonth", "SaleYear", "TotalBill", "TotalPaid"))
        ' One member has bills in each month.
        Assert.Equal({"1", "1"}, Rows(members, "TotalMember"))
        Reports.MemberTopSpenderReport(members, favourite, 1, 0, November, May, Cnn)
        ' Only Mary's 110 is expected, not Nick's 40.
        Assert.Equal({"M001:Mary Moo:110.0000"}, Rows(members, "MemberCode", "MemberFullName", "TotalPaid"))
        ' The favourite shop is keyed by MemberID.
        Assert.Equal({"1:Shop One"}, Rows(favourite, "MemberID", "ShopName"))
    End Sub

    <Fact>
    Public Sub MemberStatisticsByShopByAgeGroupAndByUserDefinedField()
        Dim stats As DataTable = Nothing
        ' -10 groups by shop: two members, two bills, 110 + 40 = 150.
        Reports.MemberStatistics(stats, -10, 0, November, May, Cnn)
        Assert.Equal({"Shop One:2:2:150.0000"}, Rows(stats, "DisplayName", "TotalMember", "TotalBill", "TotalPaid"))
        ' -9 groups by age, and the member without an age falls under N/A.
        Reports.MemberStatistics(stats, -9, 0, November, May, Cnn)
        Assert.Equal({"N/A:40.0000", "Thirties:110.0000"}, Rows(stats, "DisplayName", "TotalPaid"))
        ' 1 groups by the user-defined field, with the same N/A row for Nick.
        Reports.MemberStatistics(stats, 1, 0, November, May, Cnn)
        Assert.Equal({"N/A:40.0000", "Gold:110.0000"}, Rows(stats, "DisplayName", "TotalPaid"))
    End Sub

    <Fact>
    Public Sub MemberPurchaseReportsByProductAndByReceiptAndMembersWithoutAge()
        Dim serviceCharge As Double
        ' The first argument picks the layout, 0 by product and 1 by receipt. The service charge
        ' is returned ByRef.
        Assert.Equal({"P002:2.0000:110.0000"}, Rows(Reports.MemberPurchaseReports(0, November, May, "1", 1, 1, serviceCharge, Cnn), "ProductCode", "Amount", "TotalSale"))
        Dim receipts = Reports.MemberPurchaseReports(1, November, December, "1", 0, 1, serviceCharge, Cnn)
        ' Only receipt 2 has a full tax invoice header, FTI.
        Assert.Equal({"1:RC:", "2:RC:FTI"}, Rows(receipts, "ReceiptID", "DocumentTypeHeader", "DocTypeHeader"))
        Assert.Equal({"M002:Nick Noage:40.0000"}, Rows(Reports.MemberNoAgeReports(0, November, May, "", 0, 1, Cnn), "MemberCode", "MemberFullName", "TotalPaid"))
    End Sub

    <Fact>
    Public Sub SaleVATReportsForAllShopsAndForOneAndFullTaxReports()
        ' The flag is changed for the shared database, and the Finally block resets it to 0 for
        ' later tests.
        Scalar("update Property set FrontSystemType=1")
        Try
            ' Vatable plus VAT gives each shop's sale: 252.33 + 17.67 = 270 and 65.42 + 4.58 = 70.
            Assert.Equal({"Shop One:REG-0001:1:3:252.33:17.67", "Shop Two:REG-0002:1:1:65.42:4.58"},
                Rows(Reports.SaleVATReports(November, December, 0, 1, 0, Cnn), "ShopName", "RegistrationNumber", "ReceiptID", "MaxReceiptID", "TransactionVatable", "TransactionVAT"))
            ' With 1 as the third argument, the result comes per receipt range. 149.53 and 102.80
            ' keep the same vatable ratio applied to 160 and 110.
            Assert.Equal({"1:1:149.53", "2:3:102.80"}, Rows(Reports.SaleVATReports(November, December, 1, 1, 0, Cnn), "ReceiptID", "MaxReceiptID", "TransactionVatable"))
        Finally
            Scalar("update Property set FrontSystemType=0")
        End Try
        ' After the reset, the per-receipt figures are expected to be the same.
        Assert.Equal({"1:1:149.53", "2:3:102.80"}, Rows(Reports.SaleVATReports(November, December, 1, 1, 0, Cnn), "ReceiptID", "MaxReceiptID", "TransactionVatable"))
        ' Full tax invoice 7 refers back to receipt RC 2, the 110 latte bill.
        Assert.Equal({"FTI:7:Acme Ltd:110.0000:RC:2:S01"}, Rows(Reports.FullTaxReports(November, December, 0, 1, Cnn),
            "DocumentTypeHeader", "ReceiptID", "InvoiceName", "PaymentAmount", "RefDocumentTypeHeader", "RefReceiptID", "ProductLevelCode"))
    End Sub
End Class
