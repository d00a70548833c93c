' Builds the HTML body of a sales report: one table row per entry of dtTable (a date, a numeric
' period, a shop or a single receipt), then a grey totals row, then an optional summary block from
' SaleReportSummary. Each row shows retail price, summed discounts, sale price, service charge and
' VAT figures, then one cell per pay type, found by matching PayTypeData rows to the report row by
' transaction, shop or sale date. Running totals, the per-pay-type arrays and the DiscountData
' buckets are filled while rows are written, and are only read after the loop. The totals row and
' the summary therefore depend on that single pass. The same pass adds a "Data" table to GraphData
' with one description/value pair per row for charting.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Imports BackOfficeClass.Utilities
Imports CenLib
Imports CenLib.DateTimeUtil
Imports BackOfficeClass
Imports MySql.Data.MySqlClient

Partial Public Class StReports


    ''' <summary>
    ''' Returns the markup as a string and changes GraphData by adding a table to it. With
    ''' DisplayReceipt set, each row is a receipt: only rows with TransactionStatusID 2 are
    ''' totalled, and the others are shown as voided. Without it, every row is totalled and a
    ''' bill-count column is added. PayTypeList fixes the pay-type columns and their order, while
    ''' PayTypeData supplies the amounts. The numeric columns read without an IsDBNull guard
    ''' (SalePrice, ServiceCharge, ServiceChargeVAT, TransactionVAT, TransactionVATable,
    ''' TransactionExcludeVAT) must hold numbers, because the late-bound arithmetic cannot add
    ''' DBNull.
    ''' </summary>
    Public Function SaleReportByDate(ByRef GraphData As DataSet, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                   ByVal ShopID As Integer, ByVal ViewOption As Integer, _
                    ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, _
                    ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal displaygraph As Boolean, ByVal DisplayReceipt As Boolean, ByVal DisplaySummary As Boolean, ByVal objCnn As MySqlConnection) As String
        Dim CPre As New BackOfficeClass.Configuration.CPreferences
        ' Row 0 of the property table is read for SummaryPrepaidInSaleReport, EnableNotInRevenue
        ' and FrontSystemType, so at least one row must come back.
        Dim dtPro As DataTable = CPre.PropertyInfo(1, objCnn)

        Dim TextBuilder As New StringBuilder

        Dim PayDiscountText As String
        ' Reset for every PayTypeData candidate; true when that payment row belongs to the current
        ' report row.
        Dim RowKeyMatches As Boolean

        Dim TotalRetailPrice As Double = 0
        Dim TotalSalePrice_Wage As Double = 0

        Dim TotalSaleServiceCharge As Double = 0
        Dim TotalServiceCharge As Double = 0
        Dim TotalSaleUnVatable As Double = 0

        Dim TotalSaleVatPrice As Double = 0
        Dim TotalPrivilegeDiscountVatable As Double = 0
        Dim TotalSaleRetailPrice As Double = 0
        Dim SumNumBill As Integer = 0
        Dim TotalCustomer As Integer = 0
        Dim TotalCreditGuestPay As Double = 0
        ' Grand total of every counted payment across all pay types. It is the base for the totals
        ' row's payment, difference and per-customer cells.
        Dim TotalPaySpecial As Double = 0
        Dim TotalSaleDiscount As Double = 0
        Dim TotalSalePrice As Double = 0

        Dim TotalSaleOnlyPrice As Double

        ' Both flags add columns to every data row and to the totals row, so they must be settled
        ' before the first row is written; otherwise the cell counts would disagree.
        Dim HasSalePayType As Boolean = False
        Dim HasPrepaidDiscount As Boolean = False
        ' Discount buckets handed to SaleReportSummary: 1 is price promotion plus the
        ' retail-minus-price gap, 2 member, 3 staff, 4 coupon, 5 voucher, and 6 the three "other"
        ' discounts. Slot 0 is set after the loop to the overall discount total.
        Dim DiscountData(7) As Double
        ' Reused inside each row: first it holds the row's discount sum, then it is overwritten
        ' with the amount the payments are compared against.
        Dim TotalSoldPrice As Double = 0

        ' Sum of each counted row's sale price plus service charges (and, in "E" mode,
        ' excluded-VAT amounts); the totals row compares it with TotalPaySpecial.
        Dim TotalSalePrice_ServiceCharge As Double = 0
        ' Indexed in step with PayTypeList rows, so index i always refers to the same pay type in
        ' the data rows and in the totals row. An empty PayTypeList gives empty arrays.
        Dim TotalPay(PayTypeList.Rows.Count - 1) As Double
        Dim TotalPayDiscount(PayTypeList.Rows.Count - 1) As Double

        Dim TotalUsedPackage As Double
        Dim SumNYInRevenue As Double
        Dim SumUsedPackage As Double

        For i = 0 To PayTypeList.Rows.Count - 1
            TotalPay(i) = 0
            TotalPayDiscount(i) = 0
            ' HasSalePayType needs both a pay type with IsSale = 0 and the
            ' SummaryPrepaidInSaleReport property set to 1. HasPrepaidDiscount needs any pay type
            ' with a positive PrepaidDiscountPercent.
            If PayTypeList.Rows(i)("IsSale") = 0 Then
                If dtPro.Rows(0)("SummaryPrepaidInSaleReport") = 1 Then
                    HasSalePayType = True
                End If
            End If
            If PayTypeList.Rows(i)("PrepaidDiscountPercent") > 0 Then
                HasPrepaidDiscount = True
            End If

        Next
        Dim DTTemp As DataTable
        ' Tables.Add rejects a second table with the same name, so a GraphData that already holds
        ' a "Data" table makes this call throw.
        DTTemp = GraphData.Tables.Add("Data")
        DTTemp.Columns.Add("Description")
        DTTemp.Columns.Add("Value1", GetType(Double))


        Dim ReceiptHeader As String
        Dim SaveFullReceiptNumber As String

        Dim Svdate, FullReceiptNumber As String
        Dim strColor As String
        Dim PayTypeCellWritten As Boolean
        Dim SvYear As String
        FullReceiptNumber = ""
        SaveFullReceiptNumber = ""
        Dim cpro1 As DataTable
        ' ShopID 0 reads product level 1 for its display settings; any other ShopID reads its own
        ' level. Row 0 must exist in either case.
        If ShopID = 0 Then
            cpro1 = objDB.List("select * from ProductLevel where ProductLevelID=" & "1", objCnn)
        Else
            cpro1 = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        End If
        Dim VTableType As String = "V"
        ' DisplayReceiptVATableType 2 selects the "E" column layout; any other value keeps "V".
        ' This choice changes both the row cells and the totals-row cells below.
        If cpro1.Rows(0)("DisplayReceiptVATableType") = 2 Then
            VTableType = "E"
        End If
        Dim isstandaloneShop As Boolean = False
        ' ShopType 1 marks a standalone shop. In receipt mode this adds a TableName column and
        ' widens the totals label to two columns.
        If cpro1.Rows(0)("ShopType") = 1 Then
            isstandaloneShop = True
        End If
        ReceiptHeader = ""
        ' The two document headers are looked up once, before the loop, because the receipt-number
        ' branch may use them for every row. Both stay empty when DisplayReceipt is false or no
        ' header row exists.
        If DisplayReceipt = True Then
            Dim dtHeader As DataTable
            ' The type 8 header is the default receipt prefix for rows that match none of the
            ' other prefix rules.
            dtHeader = GetDocType(POSMySQL.GlobalsUtil.POSDocType.ReprintReceipt, POSMySQL.GlobalsUtil.POSDocumentType.AllDocOnline, 8, 1, objCnn)
            If dtHeader.Rows.Count > 0 Then
                If Not IsDBNull(dtHeader.Rows(0)("DocumentTypeHeader")) Then
                    ReceiptHeader = CStr(dtHeader.Rows(0)("DocumentTypeHeader"))
                End If
            End If
            Dim dtHeader35 As DataTable
            ' The type 35 header is kept for rows whose DocType is 35.
            dtHeader35 = GetDocType(POSMySQL.GlobalsUtil.POSDocType.ReprintReceipt, POSMySQL.GlobalsUtil.POSDocumentType.AllDocOnline, 35, 1, objCnn)
            If dtHeader35.Rows.Count > 0 Then
                If Not IsDBNull(dtHeader35.Rows(0)("DocumentTypeHeader")) Then SaveFullReceiptNumber = CStr(dtHeader35.Rows(0)("DocumentTypeHeader"))

            End If
        End If
        Dim EnableNotInRevenue As Boolean = False
        ' Any failure reading the property (a missing column or a value that cannot convert)
        ' leaves the not-in-revenue columns off. When the property is on, it also turns on the
        ' prepaid column.
        Try
            EnableNotInRevenue = dtPro.Rows(0)("EnableNotInRevenue")

            If EnableNotInRevenue Then
                HasPrepaidDiscount = True
            End If

        Catch ex As Exception
            EnableNotInRevenue = False
        End Try

        ' Each not-in-revenue type adds one column per row. Its value is read from dtTable column
        ' "TotalNotInRevenue" plus the type's ID, and SumNotInRevenue keeps one total per type in
        ' the same order.
        Dim dtNotRev As DataTable = NotInRevenueType(objCnn)
        Dim SumNotInRevenue(dtNotRev.Rows.Count - 1) As Double
        Dim SumNotInRevenueAll As Double = 0
        For i = 0 To dtNotRev.Rows.Count - 1
            SumNotInRevenue(i) = 0
        Next


        TotalUsedPackage = 0
        SumUsedPackage = 0
        SvYear = ""
        RowKeyMatches = False
        ' Main pass: each dtTable row yields one graph row and one HTML row, and adds to the
        ' running totals.
        For dtRow = 0 To dtTable.Rows.Count - 1
            ' Must be reset here, since the previous row left its payment-comparison amount in it.
            TotalSoldPrice = 0
            'finding discount
            If DisplayReceipt = True Then
                ' In receipt mode, only rows with status 2 gather discounts. Other rows show a
                ' discount of 0 and add nothing to DiscountData.
                If dtTable.Rows(dtRow)("TransactionStatusID") = 2 Then
                    If Not IsDBNull(dtTable.Rows(dtRow)("MemberDiscount")) Then
                        TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("MemberDiscount"))
                        DiscountData(2) += CDbl(dtTable.Rows(dtRow)("MemberDiscount"))
                    End If
                    If Not IsDBNull(dtTable.Rows(dtRow)("StaffDiscount")) Then
                        TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("StaffDiscount"))
                        DiscountData(3) += CDbl(dtTable.Rows(dtRow)("StaffDiscount"))
                    End If
                    If Not IsDBNull(dtTable.Rows(dtRow)("CouponDiscount")) Then
                        TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("CouponDiscount"))
                        DiscountData(4) += CDbl(dtTable.Rows(dtRow)("CouponDiscount"))
                    End If
                    ' The percent, per-product and amount "other" discounts all go to bucket 6, so
                    ' the summary sees them as one figure.
                    If Not IsDBNull(dtTable.Rows(dtRow)("OtherPercentDiscount")) Then
                        TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("OtherPercentDiscount"))
                        DiscountData(6) += CDbl(dtTable.Rows(dtRow)("OtherPercentDiscount"))
                    End If
                    If Not IsDBNull(dtTable.Rows(dtRow)("EachProductOtherDiscount")) Then
                        TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("EachProductOtherDiscount"))
                        DiscountData(6) += CDbl(dtTable.Rows(dtRow)("EachProductOtherDiscount"))
                    End If

                    If Not IsDBNull(dtTable.Rows(dtRow)("VoucherDiscount")) Then
                        TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("VoucherDiscount"))
                        DiscountData(5) += CDbl(dtTable.Rows(dtRow)("VoucherDiscount"))
                    End If

                    If Not IsDBNull(dtTable.Rows(dtRow)("OtherAmountDiscount")) Then
                        TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("OtherAmountDiscount"))
                        DiscountData(6) += CDbl(dtTable.Rows(dtRow)("OtherAmountDiscount"))
                    End If

                    If Not IsDBNull(dtTable.Rows(dtRow)("PricePromotionDiscount")) Then
                        TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("PricePromotionDiscount"))
                        DiscountData(1) += CDbl(dtTable.Rows(dtRow)("PricePromotionDiscount"))
                    End If

                    ' The gap between RetailPrice and Price counts as promotion discount. Example:
                    ' RetailPrice 120 and Price 100 add 20 to TotalSoldPrice and to bucket 1; with
                    ' a MemberDiscount of 5, the row's discount cell shows 25.
                    If Not IsDBNull(dtTable.Rows(dtRow)("RetailPrice")) And Not IsDBNull(dtTable.Rows(dtRow)("Price")) Then
                        TotalSoldPrice += (dtTable.Rows(dtRow)("RetailPrice") - dtTable.Rows(dtRow)("Price"))
                        DiscountData(1) += (dtTable.Rows(dtRow)("RetailPrice") - dtTable.Rows(dtRow)("Price"))
                    End If
                End If
            Else
                ' Outside receipt mode, the same discount columns are summed for every row, with
                ' no status filter.
                If Not IsDBNull(dtTable.Rows(dtRow)("MemberDiscount")) Then
                    TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("MemberDiscount"))
                    DiscountData(2) += CDbl(dtTable.Rows(dtRow)("MemberDiscount"))
                End If
                If Not IsDBNull(dtTable.Rows(dtRow)("StaffDiscount")) Then
                    TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("StaffDiscount"))
                    DiscountData(3) += CDbl(dtTable.Rows(dtRow)("StaffDiscount"))
                End If
                If Not IsDBNull(dtTable.Rows(dtRow)("CouponDiscount")) Then
                    TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("CouponDiscount"))
                    DiscountData(4) += CDbl(dtTable.Rows(dtRow)("CouponDiscount"))
                End If
                If Not IsDBNull(dtTable.Rows(dtRow)("OtherPercentDiscount")) Then
                    TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("OtherPercentDiscount"))
                    DiscountData(6) += CDbl(dtTable.Rows(dtRow)("OtherPercentDiscount"))
                End If
                If Not IsDBNull(dtTable.Rows(dtRow)("EachProductOtherDiscount")) Then
                    TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("EachProductOtherDiscount"))
                    DiscountData(6) += CDbl(dtTable.Rows(dtRow)("EachProductOtherDiscount"))
                End If
                If Not IsDBNull(dtTable.Rows(dtRow)("VoucherDiscount")) Then
                    TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("VoucherDiscount"))
                    DiscountData(5) += CDbl(dtTable.Rows(dtRow)("VoucherDiscount"))
                End If

                If Not IsDBNull(dtTable.Rows(dtRow)("OtherAmountDiscount")) Then
                    TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("OtherAmountDiscount"))
                    DiscountData(6) += CDbl(dtTable.Rows(dtRow)("OtherAmountDiscount"))
                End If

                If Not IsDBNull(dtTable.Rows(dtRow)("PricePromotionDiscount")) Then
                    TotalSoldPrice += CDbl(dtTable.Rows(dtRow)("PricePromotionDiscount"))
                    DiscountData(1) += CDbl(dtTable.Rows(dtRow)("PricePromotionDiscount"))
                End If

                If Not IsDBNull(dtTable.Rows(dtRow)("RetailPrice")) And Not IsDBNull(dtTable.Rows(dtRow)("Price")) Then
                    TotalSoldPrice += (dtTable.Rows(dtRow)("RetailPrice") - dtTable.Rows(dtRow)("Price"))
                    DiscountData(1) += (dtTable.Rows(dtRow)("RetailPrice") - dtTable.Rows(dtRow)("Price"))
                End If
            End If


            'end sum total discount

            Dim RowSalePrice As Double = CDbl(dtTable.Rows(dtRow)("SalePrice"))
            ' Default row label; the receipt branch below replaces it with a receipt number or
            ' "-".
            SvYear = dtTable.Rows(dtRow)("SaleDate").ToString
            'Add Datarow to be Graph data
            Dim DRTemp As DataRow
            ' The graph row is added for every row, voided receipts included, with the row's
            ' SalePrice as Value1.
            DRTemp = DTTemp.NewRow
            ' For a date, the graph shows only the day of the month, while the table cell shows
            ' the date-only formatted value.
            If IsDate(dtTable.Rows(dtRow)("SaleDate")) Then
                DRTemp("Description") = DateAndTime.Day(dtTable.Rows(dtRow)("SaleDate"))
                Svdate = DateTimeUtil.FormatDateTime(CDate(dtTable.Rows(dtRow)("SaleDate")), "DateOnly")
            ElseIf IsNumeric(dtTable.Rows(dtRow)("SaleDate")) Then
                Dim Tmp As Integer
                ' A numeric SaleDate is shown as a range to the next value; for example 9 becomes
                ' "9 - 10" in both the graph and the table.
                Tmp = dtTable.Rows(dtRow)("SaleDate") + 1
                DRTemp("Description") = dtTable.Rows(dtRow)("SaleDate").ToString & " - " & Tmp.ToString
                Svdate = dtTable.Rows(dtRow)("SaleDate").ToString & " - " & Tmp.ToString
            ElseIf dtTable.Columns.Contains("TransactionID") Then
                ' Receipt mode: the label becomes the formatted receipt number, linked to the bill
                ' details page.
                Dim RcHead1 As String
                RcHead1 = ""
                ' The receipt prefix comes from the row's own header for a sale invoice (DocType 37) or
                ' in bakery mode. It comes from the type 35 header for DocType 35, and from
                ' the type 8 header for everything else.
                If dtTable.Rows(dtRow)("DocType") = POSMySQL.GlobalsUtil.POSDocumentType.Sale_INV Then
                    If Not IsDBNull(dtTable.Rows(dtRow)("DocumentTypeHeader")) Then
                        RcHead1 = dtTable.Rows(dtRow)("DocumentTypeHeader")
                    End If
                ElseIf dtPro.Rows(0)("FrontSystemType") = Configuration.FrontSystemType.Bakery_mode Then
                    If Not IsDBNull(dtTable.Rows(dtRow)("DocumentTypeHeader")) Then
                        RcHead1 = dtTable.Rows(dtRow)("DocumentTypeHeader")
                    End If
                ElseIf dtTable.Rows(dtRow)("DocType") = 35 Then
                    RcHead1 = SaveFullReceiptNumber

                Else
                    RcHead1 = ReceiptHeader
                End If

                ' If any part of the receipt number is null, the label is "-", and no link is
                ' built below.
                If IsDBNull(dtTable.Rows(dtRow)("ReceiptID")) Or IsDBNull(dtTable.Rows(dtRow)("ReceiptMonth")) Or IsDBNull(dtTable.Rows(dtRow)("ReceiptYear")) Then
                    SvYear = "-"
                Else
                    ' GetReceiptHeader combines the chosen prefix with the receipt's year, month
                    ' and ID.
                    SvYear = FormatDocNumber.GetReceiptHeader(RcHead1, CInt(dtTable.Rows(dtRow)("ReceiptYear")), CInt(dtTable.Rows(dtRow)("ReceiptMonth")), dtTable.Rows(dtRow)("ReceiptID"))

                End If

                ' A second number, built from DocTypeHeader and the F-prefixed receipt fields, is
                ' appended after a line break. Otherwise it is cleared, so no earlier row's number
                ' is carried over.
                If Not IsDBNull(dtTable.Rows(dtRow)("DocTypeHeader")) Then
                    FullReceiptNumber = "<br>" & FormatDocNumber.GetReceiptHeader(dtTable.Rows(dtRow)("DocTypeHeader"), CInt(dtTable.Rows(dtRow)("FReceiptYear")), CInt(dtTable.Rows(dtRow)("FReceiptMonth")), dtTable.Rows(dtRow)("FReceiptID"))
                Else
                    FullReceiptNumber = ""
                End If

                If SvYear <> "-" Then
                    ' The popup link passes ComputerID, ShopID and TransactionID to
                    ' BillDetails.aspx, which is enough to identify one transaction.
                    Svdate = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(dtRow)("ComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtTable.Rows(dtRow)("TransactionID").ToString() & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & SvYear & "</a>" & FullReceiptNumber
                Else
                    Svdate = SvYear
                End If
                DRTemp("Description") = Svdate
            Else
                ' Any other SaleDate value is used as it is, for both the graph and the cell.
                DRTemp("Description") = dtTable.Rows(dtRow)("SaleDate")
                Svdate = dtTable.Rows(dtRow)("SaleDate")
            End If


            ' Value1 is typed Double, so RowSalePrice is stored without formatting.
            DRTemp("Value1") = RowSalePrice
            DTTemp.Rows.Add(DRTemp)
            ' These running totals feed the totals row and the summary. In receipt mode, only rows
            ' with status 2 add to them.
            If DisplayReceipt = True Then
                If dtTable.Rows(dtRow)("TransactionStatusID") = 2 Then
                    strColor = "smallText"
                    TotalRetailPrice += dtTable.Rows(dtRow)("RetailPrice")
                    TotalSalePrice_Wage += TotalSoldPrice
                    ' TotalSaleServiceCharge includes the service-charge VAT, while
                    ' TotalServiceCharge holds only that VAT. Their difference in the "E" totals
                    ' row is therefore the plain service charge.
                    TotalSaleServiceCharge += dtTable.Rows(dtRow)("ServiceCharge") + dtTable.Rows(dtRow)("ServiceChargeVAT")
                    TotalServiceCharge += dtTable.Rows(dtRow)("ServiceChargeVAT")
                    TotalSaleUnVatable += dtTable.Rows(dtRow)("TransactionExcludeVAT")
                    TotalSaleVatPrice += RowSalePrice - dtTable.Rows(dtRow)("TransactionVAT")
                    TotalPrivilegeDiscountVatable += dtTable.Rows(dtRow)("TransactionVAT")
                    TotalSaleRetailPrice += RowSalePrice
                    TotalSalePrice += dtTable.Rows(dtRow)("TransactionVATable")
                    If dtTable.Columns.Contains("TotalCustomer") Then TotalCustomer += dtTable.Rows(dtRow)("TotalCustomer")
                Else
                    ' A row with any other status is shown in red with " (Voided)" appended, and
                    ' adds nothing to the totals.
                    strColor = "smallRedText"
                    Svdate += " (Voided)"
                End If
            Else
                strColor = "smallText"
                TotalRetailPrice += dtTable.Rows(dtRow)("RetailPrice")
                TotalSalePrice_Wage += TotalSoldPrice
                TotalSaleServiceCharge += dtTable.Rows(dtRow)("ServiceCharge") + dtTable.Rows(dtRow)("ServiceChargeVAT")
                TotalServiceCharge += dtTable.Rows(dtRow)("ServiceChargeVAT")
                TotalSaleUnVatable += dtTable.Rows(dtRow)("TransactionExcludeVAT")
                TotalSaleVatPrice += RowSalePrice - dtTable.Rows(dtRow)("TransactionVAT")
                TotalPrivilegeDiscountVatable += dtTable.Rows(dtRow)("TransactionVAT")
                TotalSaleRetailPrice += RowSalePrice
                TotalSalePrice += dtTable.Rows(dtRow)("TransactionVATable")

                ' The customer count is summed wherever the column is present (in receipt mode for
                ' paid receipts only), and the totals row shows customer cells whenever it is.
                If dtTable.Columns.Contains("TotalCustomer") Then
                    TotalCustomer += dtTable.Rows(dtRow)("TotalCustomer")
                End If
            End If

            ' The cell order written here must match the column order of the report header and of
            ' the totals row below.
            TextBuilder = TextBuilder.Append("<tr bgColor=""white"">")
            TextBuilder = TextBuilder.Append("<td align=""left"" class=""" & strColor & """>" & Svdate & "</td>")
            ' The TableName column appears only for standalone shops in receipt mode, the same
            ' condition that widens the totals label.
            If DisplayReceipt And isstandaloneShop Then
                TextBuilder = TextBuilder.Append(("<td align=""left"" class=""" & strColor) + """>" + dtTable.Rows(dtRow)("TableName") + "</td>")
            End If
            ' In date mode, each row carries a bill count, and the counts are summed for the
            ' totals row.
            If DisplayReceipt = False Then
                SumNumBill += dtTable.Rows(dtRow)("TotalBill")
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(dtTable.Rows(dtRow)("TotalBill"), "##,##0") & "</td>")
            End If

            TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(dtTable.Rows(dtRow)("RetailPrice"), "##,##0.00") & "</td>")
            ' Shows the discount sum collected above, before TotalSoldPrice is reused for the
            ' payment comparison.
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(TotalSoldPrice, "##,##0.00") & "</td>")
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(RowSalePrice, "##,##0.00") & "</td>")
            ' The "V" layout shows service charge including its VAT, the sale total with service
            ' charge, then the VATable and VAT amounts.
            If VTableType = "V" Then
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(dtTable.Rows(dtRow)("ServiceCharge") + dtTable.Rows(dtRow)("ServiceChargeVAT"), "##,##0.00") & "</td>")
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(RowSalePrice + dtTable.Rows(dtRow)("ServiceCharge") + dtTable.Rows(dtRow)("ServiceChargeVAT"), "##,##0.00") & "</td>")
                If DisplayReceipt = True Then
                    If dtTable.Rows(dtRow)("TransactionStatusID") = 2 Then
                        TotalSalePrice_ServiceCharge += RowSalePrice + dtTable.Rows(dtRow)("ServiceCharge") + dtTable.Rows(dtRow)("ServiceChargeVAT") 'plus service charge
                    End If
                Else
                    TotalSalePrice_ServiceCharge += RowSalePrice + dtTable.Rows(dtRow)("ServiceCharge") + dtTable.Rows(dtRow)("ServiceChargeVAT") 'plus service charge

                End If

                ' Example: SalePrice 100, ServiceCharge 10 and ServiceChargeVAT 0.70 give 110.70.
                ' Payments summing to exactly 110.70 show a dash in the difference cell.
                TotalSoldPrice = RowSalePrice + dtTable.Rows(dtRow)("ServiceCharge") + dtTable.Rows(dtRow)("ServiceChargeVAT")

                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(dtTable.Rows(dtRow)("TransactionVATable"), "##,##0.00") & "</td>")
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(dtTable.Rows(dtRow)("TransactionVAT"), "##,##0.00") & "</td>")
            Else
                ' The "E" layout shows service charge without its VAT, and ends with a total that
                ' adds back the service-charge VAT and the excluded-VAT amount.
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(dtTable.Rows(dtRow)("ServiceCharge"), "##,##0.00") & "</td>")
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(RowSalePrice + dtTable.Rows(dtRow)("ServiceCharge"), "##,##0.00") & "</td>")
                TotalSoldPrice = RowSalePrice + dtTable.Rows(dtRow)("ServiceCharge")
                If DisplayReceipt = True Then
                    If dtTable.Rows(dtRow)("TransactionStatusID") = 2 Then
                        ' In this layout the amount counted toward TotalSalePrice_ServiceCharge
                        ' also includes TransactionExcludeVAT, so it matches the last cell of the
                        ' row.
                        TotalSalePrice_ServiceCharge += RowSalePrice + dtTable.Rows(dtRow)("ServiceCharge") + dtTable.Rows(dtRow)("ServiceChargeVAT") + dtTable.Rows(dtRow)("TransactionExcludeVAT") 'service charge + exclude VAT

                    End If
                Else
                    TotalSalePrice_ServiceCharge += RowSalePrice + dtTable.Rows(dtRow)("ServiceCharge") + dtTable.Rows(dtRow)("ServiceChargeVAT") + dtTable.Rows(dtRow)("TransactionExcludeVAT") 'service charge + exclude VAT
                End If
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(dtTable.Rows(dtRow)("TransactionVAT"), "##,##0.00") & "</td>")
                ' Example: SalePrice 100, ServiceCharge 10, ServiceChargeVAT 0.70 and
                ' TransactionExcludeVAT 5 give 115.70 in the last cell and in the payment
                ' comparison.
                TotalSoldPrice += dtTable.Rows(dtRow)("ServiceChargeVAT") + dtTable.Rows(dtRow)("TransactionExcludeVAT") 'last column
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(TotalSoldPrice, "##,##0.00") & "</td>")


            End If

            ' Per-row payment sums. SumPayDiscount holds payments of pay types whose IsSale is not
            ' 1, SumPayServiceCharge holds the TotalPayDiscount amounts, and SumPayPrice holds
            ' every matched payment.
            Dim SumPayDiscount As Double = 0
            Dim SumPayPrice As Double = 0
            Dim SumPayServiceCharge As Double = 0

            ' For each pay type, every PayTypeData row is scanned. Each match appends its own
            ' cell, so rows stay aligned with the header only if at most one payment row matches
            ' each pay type for a report row.
            For i = 0 To PayTypeList.Rows.Count - 1
                PayTypeCellWritten = False
                For j = 0 To PayTypeData.Rows.Count - 1
                    RowKeyMatches = False
                    ' The matching key follows dtTable's shape: TransactionID plus ComputerID for
                    ' receipts, ShopID for per-shop rows, and otherwise the SaleDate text.
                    If dtTable.Columns.Contains("TransactionID") Then
                        If dtTable.Rows(dtRow)("TransactionID") = PayTypeData.Rows(j)("TransactionID") And dtTable.Rows(dtRow)("ComputerID") = PayTypeData.Rows(j)("ComputerID") Then
                            RowKeyMatches = True
                        End If

                    ElseIf dtTable.Columns.Contains("ShopID") Then
                        If dtTable.Rows(dtRow)("ShopID") = PayTypeData.Rows(j)("ShopID") Then
                            RowKeyMatches = True
                        End If
                    Else
                        If dtTable.Rows(dtRow)("SaleDate").ToString = PayTypeData.Rows(j)("SaleDate").ToString Then
                            RowKeyMatches = True
                        End If

                    End If


                    If PayTypeData.Rows(j)("PayTypeID") = PayTypeList.Rows(i)("PayTypeID") And RowKeyMatches = True Then


                        If DisplayReceipt = True Then
                            ' A voided receipt's payments still get a cell and still add to the
                            ' row's SumPayPrice, but are kept out of TotalPay, TotalPayDiscount
                            ' and TotalPaySpecial.
                            If dtTable.Rows(dtRow)("TransactionStatusID") = 2 Then
                                strColor = "smallText"
                                TotalPay(i) += PayTypeData.Rows(j)("TotalPay")
                                TotalPayDiscount(i) += PayTypeData.Rows(j)("TotalPayDiscount")
                                TotalPaySpecial += PayTypeData.Rows(j)("TotalPay")
                            Else
                                strColor = "smallRedText"


                            End If
                        Else
                            strColor = "smallText"
                            TotalPay(i) += PayTypeData.Rows(j)("TotalPay")
                            TotalPayDiscount(i) += PayTypeData.Rows(j)("TotalPayDiscount")
                            TotalPaySpecial += PayTypeData.Rows(j)("TotalPay")

                        End If
                        ' Only payments whose IsSale is not 1 go into SumPayDiscount, which feeds
                        ' the yellow column and the sale-only figure.
                        If PayTypeData.Rows(j)("IsSale") = 1 Then

                        Else
                            SumPayDiscount += PayTypeData.Rows(j)("TotalPay")

                        End If


                        ' A payment with a positive TotalPayDiscount is shown as "pay/discount";
                        ' for example, 500 and 20 show as 500.00/20.00.
                        If PayTypeData.Rows(j)("TotalPayDiscount") > 0 Then
                            TextBuilder = TextBuilder.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & strColor & """>" & Format(PayTypeData.Rows(j)("TotalPay"), "##,##0.00") & "/" & Format(PayTypeData.Rows(j)("TotalPayDiscount"), "##,##0.00") & "</td>")
                        Else
                            TextBuilder = TextBuilder.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & strColor & """>" & Format(PayTypeData.Rows(j)("TotalPay"), "##,##0.00") & "</td>")
                        End If

                        ' This sum is subtracted in the prepaid column for the row.
                        SumPayServiceCharge += PayTypeData.Rows(j)("TotalPayDiscount")
                        SumPayPrice += PayTypeData.Rows(j)("TotalPay")
                        PayTypeCellWritten = True
                    End If

                Next
                ' A pay type with no matching payment gets a dash, so the row keeps one cell per
                ' pay type.
                If PayTypeCellWritten = False Then
                    TextBuilder = TextBuilder.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">-</td>")
                End If
            Next


            ' Total of all payments matched to this row, voided receipts included.
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(SumPayPrice, "##,##0.00") & "</td>")
            'end pay type

            If TotalSoldPrice = SumPayPrice Then
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>-</td>")
            Else

                ' When the amounts differ, the cell shows payments minus TotalSoldPrice; for
                ' example, 120 paid against 115.70 shows 4.30. A voided receipt always shows a
                ' dash in this case.
                If DisplayReceipt = True Then
                    If dtTable.Rows(dtRow)("TransactionStatusID") = 2 Then
                        TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format((SumPayPrice - TotalSoldPrice), "##,##0.00") & "</td>")
                    Else
                        TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>-</td>")
                    End If
                Else

                    TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format((SumPayPrice - TotalSoldPrice), "##,##0.00") & "</td>")


                End If
            End If
            ' Average spend per customer is the row's payment total divided by its customer count;
            ' for example, 900 over 3 customers shows 300.00. A count of 0 shows a dash.
            If dtTable.Columns.Contains("TotalCustomer") Then
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(dtTable.Rows(dtRow)("TotalCustomer"), "##,##0") & "</td>")
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & If(dtTable.Rows(dtRow)("TotalCustomer") <> 0, Format(SumPayPrice / dtTable.Rows(dtRow)("TotalCustomer"), "##,##0.00"), "-") & "</td>")
            End If
            ' Not-in-revenue amounts are shown in parentheses. Their row sum and the row's
            ' used-package amount feed the prepaid column that follows.
            If EnableNotInRevenue Then
                SumNYInRevenue = 0
                SumUsedPackage = 0
                For i = 0 To dtNotRev.Rows.Count - 1

                    ' dtTable must contain a "TotalNotInRevenue" column for every ID in dtNotRev,
                    ' and a TotalUsedPackage column, whenever this feature is on.
                    If Not IsDBNull(dtTable.Rows(dtRow)("TotalNotInRevenue" & dtNotRev.Rows(i)("NotInRevenueID").ToString)) Then
                        TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>(" & Format(dtTable.Rows(dtRow)("TotalNotInRevenue" & dtNotRev.Rows(i)("NotInRevenueID").ToString), "##,##0.00") & ")</td>")
                        SumNYInRevenue += dtTable.Rows(dtRow)("TotalNotInRevenue" & dtNotRev.Rows(i)("NotInRevenueID").ToString)
                        SumNotInRevenue(i) += dtTable.Rows(dtRow)("TotalNotInRevenue" & dtNotRev.Rows(i)("NotInRevenueID").ToString)

                    Else
                        TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>-</td>")

                    End If
                Next
                If Not IsDBNull(dtTable.Rows(dtRow)("TotalUsedPackage")) Then
                    TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(dtTable.Rows(dtRow)("TotalUsedPackage"), "##,##0.00") & "</td>")
                    ' SumUsedPackage holds only this row's value, while TotalUsedPackage carries
                    ' the running total for the totals row.
                    SumUsedPackage = dtTable.Rows(dtRow)("TotalUsedPackage")
                    TotalUsedPackage += dtTable.Rows(dtRow)("TotalUsedPackage")
                Else
                    TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>-</td>")

                End If
            End If
            ' Example: payments 500, pay discounts 20, not-in-revenue 50 and used package 30 give
            ' 500 - 20 - 50 + 30 = 460.00. With the feature off, the two not-in-revenue terms stay
            ' 0.
            If HasPrepaidDiscount Then
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format((SumPayPrice - SumPayServiceCharge - SumNYInRevenue + SumUsedPackage), "##,##0.00") & "</td>")
            End If
            ' The yellow cell shows payments by pay types whose IsSale is not 1. The cell after it
            ' shows the rest of the payments; for example, 500 total with 120 such payments shows
            ' 380.00.
            If HasSalePayType Then
                If SumPayDiscount > 0 Then
                    TextBuilder = TextBuilder.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & strColor & """>" & Format(SumPayDiscount, "##,##0.00") & "</td>")

                Else
                    TextBuilder = TextBuilder.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & strColor & """>-</td>")

                End If
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format((SumPayPrice - SumPayDiscount), "##,##0.00") & "</td>")
            End If

            TextBuilder = TextBuilder.Append("</tr>")


        Next
        ' Filled in the totals loop below from the TotalPay of pay types whose IsSale is not 1.
        TotalSaleOnlyPrice = 0

        '=======================================================================================================
        'End display sale data
        '=======================================================================================================
        'Pure sale

        TextBuilder = TextBuilder.Append("<tr bgColor=""#ebebeb"">")
        ' The label spans two cells when the TableName column is present, which keeps the totals
        ' row aligned with the data rows.
        If DisplayReceipt And isstandaloneShop Then
            TextBuilder = TextBuilder.Append("<td align=""right"" colspan=""2"" class=""smallText"">" & "Summary" & "</td>")
        Else
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & "Summary" & "</td>")
        End If
        If DisplayReceipt = False Then
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format(SumNumBill, "##,##0") & "</td>")
        End If
        TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format(TotalRetailPrice, "##,##0.00") & "</td>")
        TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format(TotalSalePrice_Wage, "##,##0.00") & "</td>")
        TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format(TotalSaleRetailPrice, "##,##0.00") & "</td>")
        ' The "V" totals mirror the row cells: service charge with its VAT, sale total with
        ' service charge, VATable total and VAT total.
        If VTableType = "V" Then


            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format(TotalSaleServiceCharge, "##,##0.00") & "</td>")
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format((TotalSaleRetailPrice + TotalSaleServiceCharge), "##,##0.00") & "</td>")
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format(TotalSalePrice, "##,##0.00") & "</td>")
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format(TotalPrivilegeDiscountVatable, "##,##0.00") & "</td>")

        Else
            ' Subtracting the VAT part leaves the plain service charge, matching the "E" row
            ' cells.
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format((TotalSaleServiceCharge - TotalServiceCharge), "##,##0.00") & "</td>")


            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format((TotalSaleRetailPrice + TotalSaleServiceCharge - TotalServiceCharge), "##,##0.00") & "</td>")
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format(TotalPrivilegeDiscountVatable, "##,##0.00") & "</td>")
            ' The last "E" total adds sale price, full service charge and excluded-VAT amounts,
            ' which matches the sum of the rows' last cells.
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format((TotalSaleRetailPrice + TotalSaleServiceCharge + TotalSaleUnVatable), "##,##0.00") & "</td>")

        End If
        ' One totals cell per pay type, in PayTypeList order, using the totals kept only for
        ' counted rows.
        For i = 0 To PayTypeList.Rows.Count - 1
            If PayTypeList.Rows(i)("IsSale") = 1 Then
                strColor = "smallText"
            Else
                strColor = "smallText"
                ' Pay types whose IsSale is not 1 add their total to TotalSaleOnlyPrice.
                TotalSaleOnlyPrice += TotalPay(i)


            End If
            ' Every pay type's discount total adds to TotalSaleDiscount, which the prepaid total
            ' subtracts.
            TotalSaleDiscount += TotalPayDiscount(i)

            If TotalPayDiscount(i) > 0 Then
                PayDiscountText = "/" & Format(TotalPayDiscount(i), "##,##0.00")
            Else
                PayDiscountText = ""
            End If

            ' With ShopID 0 the totals are plain text; otherwise some pay types link to a detail
            ' report for the same shop and date range.
            If ShopID = 0 Then
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(TotalPay(i), "##,##0.00") & PayDiscountText & "</td>")

            ElseIf PayTypeList.Rows(i)("PayTypeID") = 7 Or (PayTypeList.Rows(i)("PayTypeID") >= 10 And PayTypeList.Rows(i)("IsSale") = 1 And PayTypeList.Rows(i)("IsOtherReceipt") = 0) Then
                ' Pay type 7, and sale pay types from 10 up that are not other-receipt types, link
                ' to the coupon/voucher report.
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """><a class=""" & strColor & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & PayTypeList.Rows(i)("PayTypeID").ToString & "&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportDateParam(StartDate) & "&EndDate=" & EscapeReportDateParam(EndDate) & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format(TotalPay(i), "##,##0.00") & PayDiscountText & "</a></td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = 2 Then 'credit card
                ' Pay type 2 links to the credit card sale report.
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """><a class=""" & strColor & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportDateParam(StartDate) & "&EndDate=" & EscapeReportDateParam(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format(TotalPay(i), "##,##0.00") & PayDiscountText & "</a></td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = 5 Then
                ' Pay types 5 and 3 link to the credit money report with their own PayTypeID.
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """><a class=""" & strColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportDateParam(StartDate) & "&EndDate=" & EscapeReportDateParam(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format(TotalPay(i), "##,##0.00") & PayDiscountText & "</a></td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = 3 Then
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """><a class=""" & strColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportDateParam(StartDate) & "&EndDate=" & EscapeReportDateParam(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format(TotalPay(i), "##,##0.00") & PayDiscountText & "</a></td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = POSMySQL.GlobalsUtil.PayType.Foc Then
                ' The Foc pay type links to the same credit money report and passes PayTypeID 9.
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """><a class=""" & strColor & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportDateParam(StartDate) & "&EndDate=" & EscapeReportDateParam(EndDate) & "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format(TotalPay(i), "##,##0.00") & PayDiscountText & "</a></td>")
            Else
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(TotalPay(i), "##,##0.00") & PayDiscountText & "</td>")

            End If

        Next


        ' Grand payment total for all counted rows.
        TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format((TotalPaySpecial), "##,##0.00") & "</td>")

        ' Positive when counted payments exceed the counted sale totals; for example, 1,000.00
        ' paid against 990.00 shows 10.00.
        If TotalSalePrice_ServiceCharge <> TotalPaySpecial Then
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format((TotalPaySpecial - TotalSalePrice_ServiceCharge), "##,##0.00") & "</td>")

        Else
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">-</td>")

        End If
        ' These customer cells reuse the class left in strColor by the pay-type loop. The average
        ' divides the grand payment total by the customer count, or shows a dash when the count is
        ' 0.
        If dtTable.Columns.Contains("TotalCustomer") Then
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & Format(TotalCustomer, "##,##0") & "</td>")
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""" & strColor & """>" & If(TotalCustomer <> 0, Format(TotalPaySpecial / TotalCustomer, "##,##0.00"), "-") & "</td>")

        End If

        ' Only positive per-type totals are shown and added to SumNotInRevenueAll; zero or
        ' negative totals show a dash and are left out of the prepaid total.
        If EnableNotInRevenue Then
            For i = 0 To dtNotRev.Rows.Count - 1

                If SumNotInRevenue(i) > 0 Then

                    ' Only the first not-in-revenue type links to the package summary report.
                    If i = 0 Then
                        TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_packagesummary.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportDateParam(StartDate) & "&EndDate=" & EscapeReportDateParam(EndDate) & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & "(" & Format(SumNotInRevenue(i), "##,##0.00") & ")" & "</a></td>")
                    Else
                        TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & "(" & Format(SumNotInRevenue(i), "##,##0.00") & ")" & "</td>")
                    End If
                    SumNotInRevenueAll += SumNotInRevenue(i)
                Else
                    TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">-</td>")

                End If
            Next
            ' A positive used-package total links to the service package report.
            If TotalUsedPackage > 0 Then


                TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_service_package.aspx?DisplayOnly=yes&ShopID=" & ShopID.ToString & "&StartDate=" & EscapeReportDateParam(StartDate) & "&EndDate=" & EscapeReportDateParam(EndDate) & "', '', 'width=1000,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format(TotalUsedPackage, "##,##0.00") & "</a></td>")
            Else
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">-</td>")

            End If

        End If

        ' Mirrors the row formula using totals. Example: 10,000 paid, 200 pay discounts, 500
        ' not-in-revenue and 300 used package give 9,600.00.
        If HasPrepaidDiscount Then
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format((TotalPaySpecial - TotalSaleDiscount - SumNotInRevenueAll + TotalUsedPackage), "##,##0.00") & "</td>")

        End If
        ' Splits the grand payment total into payments by pay types whose IsSale is not 1 and the
        ' remainder.
        If HasSalePayType Then
            If TotalSaleOnlyPrice > 0 Then
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format(TotalSaleOnlyPrice, "##,##0.00") & "</td>")
            Else
                TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">-</td>")

            End If
            TextBuilder = TextBuilder.Append("<td align=""right"" class=""smallText"">" & Format(TotalPaySpecial - TotalSaleOnlyPrice, "##,##0.00") & "</td>")

        End If


        TextBuilder = TextBuilder.Append("</tr>")



        ' The returned string begins with the first data row and ends with this closing table tag.
        TextBuilder = TextBuilder.Append("</table>")
        ' Slot 0 receives the discount total of all counted rows before the buckets go to the
        ' summary.
        DiscountData(0) = TotalSalePrice_Wage
        If DisplaySummary = True Then
            Dim CreditMoneyList As String
            Dim TotalPrepaid As Double
            ' The summary receives the VAT and sale-price totals, the discount buckets and both
            ' payment tables. Its markup is appended after the closed table.
            CreditMoneyList = SaleReportSummary(TotalPrepaid, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, TotalPrivilegeDiscountVatable, TotalSaleRetailPrice, TotalCreditGuestPay, PaymentResult, PayByCreditMoney, DiscountData, True, False, "", "", objCnn)
            TextBuilder = TextBuilder.Append(CreditMoneyList)
        End If

        ' The function's value is the accumulated markup, with or without the summary.
        SaleReportByDate = TextBuilder.ToString()

        '=======================================================================================================
        'End Pure sale
        '=======================================================================================================
    End Function

    ''' <summary>
    ''' Percent-encodes a date string so characters such as spaces, slashes or ampersands cannot
    ''' break the popup link's query string; Nothing becomes an empty value.
    ''' </summary>
    Private Shared Function EscapeReportDateParam(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Uri.EscapeDataString(Value)
    End Function

End Class
