''' <summary>Stock card, material documents, branch cost, transfers and report log.</summary>
Public Class StockTests
    Inherits ReportTest

    Public Sub New(fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ' Shop one's rice in November 2026: 10 kg on hand at 40 by the opening document, 10 kg received at 50 (standard
    ' cost 45), 2 kg transferred to shop two, 4 kg used; the cancelled 100 kg receipt and the opening document that
    ' was not approved count nowhere. Palm oil is new: 5 kg received at 60, 1 kg used.

    <Fact>
    Public Sub StockCardReportGivesBeginningReceiptsAndMovementsPerGroup()
        ' All three tables start as Nothing and are read back after the call.
        Dim card As DataTable = Nothing, groups As DataTable = Nothing, groupsOut As DataTable = Nothing
        Reports.StockCardReport("", "", card, groups, groupsOut, 1, 11, 2026, "a.MaterialCode", Cnn)
        Dim rice = card.Rows(0)
        ' Beginning 10 x 40 = 400 plus 500 received gives 900 for 20 kg in total.
        Assert.Equal({"Rice", "10.0000", "40.0000", "10.0000", "500.0000", "20.0000", "900.0000"},
            {"MaterialName", "BeginningAmount", "BeginningPricePerUnit", "RecTotalAmount", "RecTotalPrice", "TotalAmount", "TotalPrice"}.Select(Function(c) CStr(rice(c))))
        ' Movements are signed by slot: 0 is the opening stock, 1 is received, and 2 and 3 are the
        ' transfer and the usage, given as negatives.
        Assert.Equal({"10.0000", "400.0000", "10.0000", "-2.0000", "-4.0000"},
            {"NetSmallAmount0", "ProductNetPrice0", "NetSmallAmount1", "NetSmallAmount2", "NetSmallAmount3"}.Select(Function(c) CStr(rice(c))))
        ' Row 2 is palm oil, with no opening stock: 5 x 60 = 300.
        Assert.Equal({"Palm Oil", "0.0000", "5.0000", "300.0000", "300.0000"},
            {"MaterialName", "BeginningAmount", "RecTotalAmount", "RecTotalPrice", "TotalPrice"}.Select(Function(c) CStr(card.Rows(2)(c))))
        ' Inbound group headers come in this order, and usage is the only outbound group.
        Assert.Equal({"REC", "TRF", "รับโอนจากสาขา"}, Column(groups, "GroupHeader"))
        Assert.Equal({"USE"}, Column(groupsOut, "GroupHeader"))
    End Sub

    <Fact>
    Public Sub StockCardAllReportBalancesEachShopAtStandardCost()
        Dim all As DataTable = Nothing, materials As DataTable = Nothing
        Reports.StockCardAllReport(all, materials, "StockAll", Nothing, 11, 2026, "a.MaterialCode", Cnn)
        ' Shop one's rice is 10 + 10 - 2 - 4 = 14 and its palm oil is 5 - 1 = 4. Each row is
        ' sorted first, so row order does not matter, and "0.##" turns 45.0000 into 45.
        Assert.Equal({"S01:M001:14.0000:45", "S01:M002:30.0000:3", "S01:M003:4.0000:60", "S02:M001:1.0000:45"},
            all.AsEnumerable().Select(Function(r) String.Join(":", r("ShopCode"), r("MaterialCode"), r("Qty"), CDec(r("PricePerUnit")).ToString("0.##"))).OrderBy(Function(row) row))
        Assert.Equal({"M001", "M002", "M003"}, Column(materials, "MaterialCode"))
    End Sub

    <Fact>
    Public Sub MaterialDocumentMovementAndDocumentTypes()
        Assert.Equal({"Rice Mill", "Rice Mill"}, Column(Reports.MaterialDocument(1, 1, 0, 11, 2026, 1, Cnn), "VendorName"))
        Dim movement = Reports.MaterialMovement(1, 1, 11, 2026, 1, Cnn)
        ' Unlike the stock card, movement quantities are unsigned: the transfer and usage appear
        ' as 2 and 4.
        Assert.Equal({"Opening Balance", "Receive", "Transfer Out", "Usage"}, Column(movement, "DocumentTypeName"))
        Assert.Equal({"10.0000", "10.0000", "2.0000", "4.0000"}, Column(movement, "UnitSmallAmount"))
        ' The document type IDs come back in this order, not sorted.
        Assert.Equal({"10", "1", "25", "20"}, Column(Reports.MaterialDocumentType(1, "", 1, November, December, 1, Cnn), "DocumentTypeID"))
        Assert.Equal({"1"}, Column(Reports.GetDocTypeID(2, 1, Cnn), "DocumentTypeID"))
    End Sub

    <Fact>
    Public Sub DocumentDataNamesTheVendorOfItsVendorShop()
        Dim vendor As DataTable = Nothing
        Dim lines = Reports.DocumentData(vendor, 0, 2, 1, 1, Cnn)
        ' Document 2 totals 900 for 20 kg, which is the 400 opening value plus the 500 receipt.
        Assert.Equal({"900.0000", "20.0000", "400.0000"}, {"TotalPrice", "TotalAmount", "TotalPricePrevious"}.Select(Function(c) CStr(lines.Rows(0)(c))))
        Assert.Equal({"Rice Mill"}, Column(vendor, "VendorName"))
        ' Document 3 of shop two still yields Rice Mill as the vendor.
        Reports.DocumentData(vendor, 0, 3, 2, 1, Cnn)
        Assert.Equal({"Rice Mill"}, Column(vendor, "VendorName"))
        ' The following document is shop two's eggs, and the vendor table is refilled with Rice
        ' Mill.
        Dim following = Reports.DocumentDataPreFinish(vendor, 0, 2, 1, 1, Cnn)
        Assert.Equal({"Eggs for shop two"}, Column(following, "Remark"))
        Assert.Equal({"Rice Mill"}, Column(vendor, "VendorName"))
    End Sub

    <Fact>
    Public Sub GenBranchCostDataValuesEachGroupAtStandardCost()
        ' Writes the month's rows into ReportBranchCostTable_11_2026 and records the run in
        ' HistoryGenData.
        Reports.GenBranchCostData(0, 0, 11, 2026, Cnn)
        Dim cost = Table("select ShopID, DocumentTypeGroupID, TotalPrice from ReportBranchCostTable_11_2026 order by ShopID, DocumentTypeGroupID")
        ' The opening stock (9999) at October's cost: rice 10 x 40, eggs 30 x 3; palm oil, new in November, at 60.
        Assert.Equal({"1:1:750.0000", "1:2:-90.0000", "1:3:-240.0000", "1:7777:960.0000", "1:9999:490.0000", "2:2:90.0000", "2:7777:45.0000", "2:8888:45.0000"},
            Rows(cost, "ShopID", "DocumentTypeGroupID", "TotalPrice"))
        ' Exactly one history row exists for November 2026.
        Assert.Equal(1L, Scalar("select count(*) from HistoryGenData where GenMonth=11 AND GenYear=2026"))
    End Sub

    <Fact>
    Public Sub DocumentByGroupReportLeavesTheGroupsDocumentsInItsTable()
        ' The report leaves its rows in the DocByGroup table that the test queries next.
        Reports.DocumentByGroupReport("DocByGroup", 1, 1, November, December, 11, 2026, 1, "", Cnn)
        Dim docs = Table("select DocumentID, VendorName, TotalDocPrice, TotalDocPricePrevious, TotalNetPrice from DocByGroup")
        ' Document 2 holds 750 at standard cost, against 400 from before and 800 net.
        Assert.Equal({"2", "Rice Mill", "750.0000", "400.0000", "800.0000"}, docs.Rows(0).ItemArray.Select(Function(v) CStr(v)))
        Assert.Equal(1, docs.Rows.Count)
    End Sub

    <Fact>
    Public Sub BranchTransferAndReportLog()
        Dim transfers = Reports.BranchTransfer("", "", 0, November, December, 1, "", Cnn)
        ' Each row is Property:TotalQty, in this order.
        Assert.Equal({"1:1.0000", "2:2.0000"}, Rows(transfers, "Property", "TotalQty"))
        ' The log names the branch cost and stock card reports.
        Assert.Equal({"Branch cost", "Stock card"}, Column(Reports.ReportLog(Cnn), "ReportName"))
    End Sub
End Class
