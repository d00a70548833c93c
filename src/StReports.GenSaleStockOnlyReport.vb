' Builds the body of an HTML sales table, with one row per entry of dtTable followed by a summary
' row and a closing table tag, and returns it as a string. At the same time it adds a "Data" table
' to GraphData holding one description and sale amount per input row for charting. DisplayReceipt
' switches between per-receipt output and per-period output. In per-receipt output, rows whose
' TransactionStatusID is not 11 are shown in red as voided and left out of the totals, and extra
' payment columns are emitted. In per-period output, every row counts and a bill count column is
' emitted. ShopType is read from ProductLevel for ShopID and adds a table name column in receipt
' mode.
Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
Imports BackOfficeClass
Partial Public Class StReports

    ''' <summary>
    ''' Precondition: GraphData must not already contain a table named "Data", because Tables.Add
    ''' throws a DuplicateNameException on a second call with the same DataSet. dtTable must carry
    ''' every column read below, including SalePrice, RetailPrice, ServiceCharge, ServiceChargeVAT,
    ''' TransactionVAT, TransactionVATable and all the discount columns. It also needs
    ''' TransactionStatusID in receipt mode and TotalBill otherwise. The result has no opening table
    ''' tag or header row.
    ''' </summary>
    Public Function GenSaleStockOnlyReport(ByRef GraphData As DataSet, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal displaygraph As Boolean, ByVal DisplayReceipt As Boolean, ByVal objCnn As MySqlConnection) As String
        Dim curPref As New BackOfficeClass.Configuration.CPreferences

        ' Row 0 of this table is read only inside the pay type loop, and only when some pay type
        ' has IsSale equal to 0.
        Dim PropertyInfo As DataTable = curPref.PropertyInfo(1, objCnn)

        Dim SaleDetails As New StringBuilder

        Dim i As Integer
        Dim TotalBaseInclVAT As Double
        Dim Summary As Double
        Dim TotalVAT As Double
        Dim SaleAmount As Double
        Dim TotalSaleQty As Integer
        Dim Total As Double
        Dim VAT As Double
        Dim DetailDiscount As Double = 0
        Dim DetailAmount As Double
        Dim totalDetailDiscount As Double
        Dim ReceiptRecord As Integer
        Dim MemberDiscount As Double
        Dim StaffDiscount As Double
        Dim CouponDiscount As Double
        Dim VATable As Double
        Dim ShopType As Boolean
        Dim BGcolor As String
        Dim UsedPrepaid As Boolean
        Dim ReceiptHeader As String
        Dim SumBreakDown() As Double
        Dim ReceiptDate As String
        Dim ReceiptHeaderStr As String
        Dim myRow As DataRow
        Dim lastReceipt As String
        Dim PayTypeVatableStr() As Double
        Dim PayTypeSummaryStr() As Double


        Total = 0
        totalDetailDiscount = 0
        TotalBaseInclVAT = 0
        TotalVAT = 0
        Summary = 0
        VAT = 0
        SaleAmount = 0
        TotalSaleQty = 0
        MemberDiscount = 0
        StaffDiscount = 0
        CouponDiscount = 0
        VATable = 0
        UsedPrepaid = False
        ' Discount buckets: 0 holds the grand discount total (set at the end), 1 holds price
        ' promotion plus the retail-to-price difference, 2 member, 3 staff, 4 coupon, 5 voucher,
        ' and 6 the three "other" discounts.
        ReDim SumBreakDown(7)
        ' With an empty PayTypeList these become zero-length arrays, since ReDim to -1 is valid,
        ' and the loop below does not run.
        ReDim PayTypeVatableStr(PayTypeList.Rows.Count - 1)
        ReDim PayTypeSummaryStr(PayTypeList.Rows.Count - 1)

        Dim DataTab As DataTable
        Dim DayDetail As String

        ' UsedPrepaid becomes True when at least one pay type is not a sale type and the
        ' preference row enables prepaid summaries.
        For i = 0 To PayTypeList.Rows.Count - 1
            PayTypeVatableStr(i) = 0
            PayTypeSummaryStr(i) = 0

            If PayTypeList.Rows(i).Item("IsSale") = 0 Then
                If PropertyInfo.Rows(0).Item("SummaryPrepaidInSaleReport") = 1 Then
                    UsedPrepaid = True
                End If
            End If
        Next

        ' Each dtTable row adds exactly one graph row here, whether voided or not, so the chart
        ' and the HTML rows stay in step.
        DataTab = GraphData.Tables.Add("Data")
        DataTab.Columns.Add("Description")
        DataTab.Columns.Add("Value1", GetType(Double))


        DayDetail = ""
        ' The shop lookup must return a row, because Rows(0) below throws on an empty result.
        Dim dtCheck As DataTable = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)

        ShopType = False
        ' The Item values are Objects, so this comparison and the arithmetic below depend on late
        ' binding with implicit numeric conversion.
        If dtCheck.Rows(0).Item("ShopType") = 1 Then
            ShopType = True
        End If

        ' DetailDiscount is reset for each row, so the discount cell shows only that row's
        ' discounts.
        For ReceiptRecord = 0 To dtTable.Rows.Count - 1
            DetailDiscount = 0
            If DisplayReceipt Then

                ' Only status 11 rows add to the discount buckets in receipt mode. Other rows keep
                ' DetailDiscount at 0, and their discount cell shows 0.00.
                If dtTable.Rows(ReceiptRecord).Item("TransactionStatusID") = 11 Then
                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("MemberDiscount")) Then
                        '11 - 20 Aug 09
                        DetailDiscount += dtTable.Rows(ReceiptRecord).Item("MemberDiscount")

                        ' Each non-null discount column is added both to this row's total and to
                        ' its SumBreakDown bucket. Null columns are skipped, because adding DBNull
                        ' would throw.
                        SumBreakDown(2) += dtTable.Rows(ReceiptRecord).Item("MemberDiscount")

                    End If

                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("StaffDiscount")) Then
                        '11 - 20 Aug 09
                        DetailDiscount += dtTable.Rows(ReceiptRecord).Item("StaffDiscount")

                        SumBreakDown(3) += dtTable.Rows(ReceiptRecord).Item("StaffDiscount")

                    End If

                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("CouponDiscount")) Then
                        '11 - 20 Aug 09
                        DetailDiscount += dtTable.Rows(ReceiptRecord).Item("CouponDiscount")

                        SumBreakDown(4) += dtTable.Rows(ReceiptRecord).Item("CouponDiscount")

                    End If

                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("OtherPercentDiscount")) Then
                        '11 - 20 Aug 09
                        DetailDiscount += dtTable.Rows(ReceiptRecord).Item("OtherPercentDiscount")

                        ' OtherPercentDiscount, EachProductOtherDiscount and OtherAmountDiscount
                        ' all share bucket 6.
                        SumBreakDown(6) += dtTable.Rows(ReceiptRecord).Item("OtherPercentDiscount")

                    End If

                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("EachProductOtherDiscount")) Then
                        '11 - 20 Aug 09
                        DetailDiscount += dtTable.Rows(ReceiptRecord).Item("EachProductOtherDiscount")
                        SumBreakDown(6) += dtTable.Rows(ReceiptRecord).Item("EachProductOtherDiscount")

                    End If

                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("VoucherDiscount")) Then
                        '11 - 20 Aug 09
                        DetailDiscount += dtTable.Rows(ReceiptRecord).Item("VoucherDiscount")

                        SumBreakDown(5) += dtTable.Rows(ReceiptRecord).Item("VoucherDiscount")

                    End If

                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("OtherAmountDiscount")) Then
                        '11 - 20 Aug 09
                        DetailDiscount += dtTable.Rows(ReceiptRecord).Item("OtherAmountDiscount")

                        SumBreakDown(6) += dtTable.Rows(ReceiptRecord).Item("OtherAmountDiscount")

                    End If

                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("PricePromotionDiscount")) Then
                        '11 - 20 Aug 09
                        DetailDiscount += dtTable.Rows(ReceiptRecord).Item("PricePromotionDiscount")

                        ' Price promotion and the retail-to-selling-price gap share bucket 1.
                        SumBreakDown(1) += dtTable.Rows(ReceiptRecord).Item("PricePromotionDiscount")
                    End If

                    ' Markdown counts as a discount only when both prices are present. For
                    ' example, RetailPrice 120 and Price 100 add 20 to DetailDiscount and to
                    ' bucket 1.
                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("Price")) Then
                        DetailDiscount += (dtTable.Rows(ReceiptRecord).Item("RetailPrice") - dtTable.Rows(ReceiptRecord).Item("Price"))
                        SumBreakDown(1) += (dtTable.Rows(ReceiptRecord).Item("RetailPrice") - dtTable.Rows(ReceiptRecord).Item("Price"))
                    End If
                End If
            Else
                ' In per-period output there is no status check, so every row's discounts are
                ' counted in the same buckets as above.
                If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("MemberDiscount")) Then
                    '11 - 20 Aug 09
                    DetailDiscount += dtTable.Rows(ReceiptRecord).Item("MemberDiscount")
                    SumBreakDown(2) += dtTable.Rows(ReceiptRecord).Item("MemberDiscount")

                End If

                If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("StaffDiscount")) Then
                    '11 - 20 Aug 09
                    DetailDiscount += dtTable.Rows(ReceiptRecord).Item("StaffDiscount")

                    SumBreakDown(3) += dtTable.Rows(ReceiptRecord).Item("StaffDiscount")

                End If

                If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("CouponDiscount")) Then
                    '11 - 20 Aug 09
                    DetailDiscount += dtTable.Rows(ReceiptRecord).Item("CouponDiscount")

                    SumBreakDown(4) += dtTable.Rows(ReceiptRecord).Item("CouponDiscount")

                End If

                If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("OtherPercentDiscount")) Then
                    '11 - 20 Aug 09
                    DetailDiscount += dtTable.Rows(ReceiptRecord).Item("OtherPercentDiscount")

                    SumBreakDown(6) += dtTable.Rows(ReceiptRecord).Item("OtherPercentDiscount")

                End If

                If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("EachProductOtherDiscount")) Then
                    '11 - 20 Aug 09
                    DetailDiscount += dtTable.Rows(ReceiptRecord).Item("EachProductOtherDiscount")

                    SumBreakDown(6) += dtTable.Rows(ReceiptRecord).Item("EachProductOtherDiscount")

                End If

                If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("VoucherDiscount")) Then
                    '11 - 20 Aug 09
                    DetailDiscount += dtTable.Rows(ReceiptRecord).Item("VoucherDiscount")

                    SumBreakDown(5) += dtTable.Rows(ReceiptRecord).Item("VoucherDiscount")

                End If

                If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("OtherAmountDiscount")) Then
                    '11 - 20 Aug 09
                    DetailDiscount += dtTable.Rows(ReceiptRecord).Item("OtherAmountDiscount")

                    SumBreakDown(6) += dtTable.Rows(ReceiptRecord).Item("OtherAmountDiscount")

                End If

                If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("PricePromotionDiscount")) Then
                    '11 - 20 Aug 09
                    DetailDiscount += dtTable.Rows(ReceiptRecord).Item("PricePromotionDiscount")

                    SumBreakDown(1) += dtTable.Rows(ReceiptRecord).Item("PricePromotionDiscount")
                End If

                If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("RetailPrice")) And Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("Price")) Then
                    DetailDiscount += (dtTable.Rows(ReceiptRecord).Item("RetailPrice") - dtTable.Rows(ReceiptRecord).Item("Price"))

                    SumBreakDown(1) += (dtTable.Rows(ReceiptRecord).Item("RetailPrice") - dtTable.Rows(ReceiptRecord).Item("Price"))

                End If

            End If
            '22 - 19 Aug 09

            DetailAmount = dtTable.Rows(ReceiptRecord).Item("SalePrice")

            ' The Description format depends on the SaleDate type. Dates become a day number,
            ' numbers become a range label, and anything else becomes a receipt label when
            ' TransactionID exists.
            myRow = DataTab.NewRow

            '24 - 19 Aug 09
            If IsDate(dtTable.Rows(ReceiptRecord).Item("SaleDate")) Then
                ' Only the day of the month is kept for the graph label, for example "15" for a
                ' sale on the fifteenth. The HTML cell gets the formatted date instead.
                myRow.Item("Description") = Day(dtTable.Rows(ReceiptRecord).Item("SaleDate"))

                ReceiptDate = DateTimeUtil.FormatDateTime(dtTable.Rows(ReceiptRecord).Item("SaleDate"), "DateOnly")

            ElseIf IsNumeric(dtTable.Rows(ReceiptRecord).Item("SaleDate")) Then
                ' A numeric SaleDate is shown as a span from the value to the value plus one, so 9
                ' becomes "9 - 10" in both the graph and the table.
                Dim ProductLevel As Integer = dtTable.Rows(ReceiptRecord).Item("SaleDate") + 1
                myRow.Item("Description") = dtTable.Rows(ReceiptRecord).Item("SaleDate").ToString & " - " & ProductLevel.ToString
                ReceiptDate = dtTable.Rows(ReceiptRecord).Item("SaleDate").ToString & " - " & ProductLevel.ToString
            Else


                ' The presence of a TransactionID column marks receipt-level data and switches to
                ' receipt number labels.
                If dtTable.Columns.Contains("TransactionID") Then
                    ReceiptHeaderStr = ""
                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("DocumentTypeHeader")) Then
                        ReceiptHeaderStr = dtTable.Rows(ReceiptRecord).Item("DocumentTypeHeader")
                    End If

                    ' If any of ReceiptID, ReceiptMonth or ReceiptYear is null, the label falls
                    ' back to "-", which also suppresses the bill link below.
                    If IsDBNull(dtTable.Rows(ReceiptRecord).Item("ReceiptID")) Or IsDBNull(dtTable.Rows(ReceiptRecord).Item("ReceiptMonth")) Or IsDBNull(dtTable.Rows(ReceiptRecord).Item("ReceiptYear")) Then
                        ReceiptHeader = "-"
                    Else
                        ReceiptHeader = FormatDocNumber.GetReceiptHeader(ReceiptHeaderStr, dtTable.Rows(ReceiptRecord).Item("ReceiptYear"), dtTable.Rows(ReceiptRecord).Item("ReceiptMonth"), dtTable.Rows(ReceiptRecord).Item("ReceiptID"))
                    End If


                    '26 - 19 Aug 09
                    If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("DocTypeHeader")) Then
                        ' When a second document header exists, its number, built from the
                        ' FReceipt columns, is shown on a new line under the receipt number.
                        ' Otherwise DayDetail is cleared so that a value from an earlier row is
                        ' not carried over.
                        DayDetail = "<br>" + FormatDocNumber.GetReceiptHeader(dtTable.Rows(ReceiptRecord).Item("DocTypeHeader"), dtTable.Rows(ReceiptRecord).Item("FReceiptYear"), dtTable.Rows(ReceiptRecord).Item("FReceiptMonth"), dtTable.Rows(ReceiptRecord).Item("FReceiptID"))
                    Else
                        DayDetail = ""
                    End If

                    ' A valid receipt number becomes a link that opens BillDetails.aspx in a
                    ' pop-up window. The link is keyed by ComputerID, ShopID and TransactionID.
                    If ReceiptHeader <> "-" Then
                        '27 - 19 Aug 09
                        ReceiptDate = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" + dtTable.Rows(ReceiptRecord).Item("ComputerID").ToString + _
                                        "&ShopID=" + ShopID.ToString + "&TransactionID=" + dtTable.Rows(ReceiptRecord).Item("TransactionID").ToString + "', '', " + _
                                        "'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + ReceiptHeader + "</a>" + lastReceipt + DayDetail
                    Else
                        ' Without a receipt number the plain "-" is shown, with no link.
                        ReceiptDate = ReceiptHeader + lastReceipt
                    End If

                    myRow.Item("Description") = ReceiptDate
                Else
                    ' When SaleDate is neither a date nor a number and there is no TransactionID,
                    ' the raw value is used for both the graph and the table.
                    myRow.Item("Description") = dtTable.Rows(ReceiptRecord).Item("SaleDate")
                    ReceiptDate = dtTable.Rows(ReceiptRecord).Item("SaleDate")
                End If
            End If

            'graph
            myRow.Item("Value1") = DetailAmount

            ' The graph row is added before the voided check, so voided receipts still plot their
            ' SalePrice and keep a label without the "(Voided)" suffix.
            DataTab.Rows.Add(myRow)

            ' Totals take only status 11 rows in receipt mode. Summary is the sale amount net of
            ' transaction VAT. For example, SalePrice 107 with TransactionVAT 7 adds 100 to
            ' Summary, 7 to VAT and 107 to SaleAmount.
            If DisplayReceipt Then
                If dtTable.Rows(ReceiptRecord).Item("TransactionStatusID") = 11 Then
                    BGcolor = "smallText"
                    Total += dtTable.Rows(ReceiptRecord).Item("RetailPrice")
                    totalDetailDiscount = totalDetailDiscount + DetailDiscount
                    TotalBaseInclVAT += dtTable.Rows(ReceiptRecord).Item("ServiceCharge") + dtTable.Rows(ReceiptRecord).Item("ServiceChargeVAT")
                    TotalVAT += dtTable.Rows(ReceiptRecord).Item("ServiceChargeVAT")
                    Summary += DetailAmount - dtTable.Rows(ReceiptRecord).Item("TransactionVAT")
                    VAT += dtTable.Rows(ReceiptRecord).Item("TransactionVAT")
                    SaleAmount += DetailAmount
                    VATable += dtTable.Rows(ReceiptRecord).Item("TransactionVATable")
                Else
                    ' A voided row is still emitted, but in red and with the suffix. None of its
                    ' values reach the summary row.
                    BGcolor = "smallRedText"
                    ReceiptDate = ReceiptDate + " (Voided)"
                End If
            Else

                ' In per-period output every row is treated as a normal sale and accumulated the
                ' same way.
                BGcolor = "smallText"
                Total += dtTable.Rows(ReceiptRecord).Item("RetailPrice")
                totalDetailDiscount = totalDetailDiscount + DetailDiscount
                TotalBaseInclVAT += dtTable.Rows(ReceiptRecord).Item("ServiceCharge") + dtTable.Rows(ReceiptRecord).Item("ServiceChargeVAT")
                TotalVAT += dtTable.Rows(ReceiptRecord).Item("ServiceChargeVAT")
                Summary += DetailAmount - dtTable.Rows(ReceiptRecord).Item("TransactionVAT")
                VAT += dtTable.Rows(ReceiptRecord).Item("TransactionVAT")
                SaleAmount += DetailAmount
                VATable += dtTable.Rows(ReceiptRecord).Item("TransactionVATable")
            End If

            ' The cell order here must match the summary row built after the loop: label, optional
            ' receipt columns, optional bill count, then retail, discount and sale amount.
            SaleDetails = SaleDetails.Append("<tr bgColor=""white"">")

            SaleDetails = SaleDetails.Append("<td align=""left"" class=""" + BGcolor + """>" + ReceiptDate + "</td>")

            If DisplayReceipt Then
                ' In receipt mode, pay type, paying staff and payer name follow the receipt label.
                ' A null payer name is shown as "-".
                SaleDetails = SaleDetails.Append("<td align=""left"" class=""" + BGcolor + """>" + dtTable.Rows(ReceiptRecord).Item("PayTypeName") + "</td>")

                SaleDetails = SaleDetails.Append("<td align=""left"" class=""" + BGcolor + """>" + dtTable.Rows(ReceiptRecord).Item("PaidStaffName") + "</td>")
                If Not IsDBNull(dtTable.Rows(ReceiptRecord).Item("PaidByName")) Then
                    SaleDetails = SaleDetails.Append("<td align=""left"" class=""" + BGcolor + """>" + dtTable.Rows(ReceiptRecord).Item("PaidByName") + "</td>")
                Else
                    SaleDetails = SaleDetails.Append("<td align=""left"" class=""" + BGcolor + """>" + "-" + "</td>")
                End If


            End If
            ' The table name column appears only for receipt output at a shop whose ShopType is 1.
            ' The summary colspan of 5 accounts for it.
            If DisplayReceipt And ShopType Then
                SaleDetails = SaleDetails.Append("<td align=""left"" class=""" + BGcolor + """>" + dtTable.Rows(ReceiptRecord).Item("TableName") + "</td>")
            End If

            If DisplayReceipt = False Then
                ' Per-period rows carry a TotalBill count, which is summed into TotalSaleQty and
                ' shown without decimals.
                TotalSaleQty = TotalSaleQty + dtTable.Rows(ReceiptRecord).Item("TotalBill")
                SaleDetails = SaleDetails.Append("<td align=""right"" class=""" + BGcolor + """>" + Format(dtTable.Rows(ReceiptRecord).Item("TotalBill"), "##,##0") + "</td>")
            End If

            ' The retail price is the pre-discount amount, DetailDiscount is this row's summed
            ' discounts, and DetailAmount is SalePrice. All three use two-decimal,
            ' thousands-grouped formatting.
            SaleDetails = SaleDetails.Append("<td align=""right"" class=""" + BGcolor + """>" + Format(dtTable.Rows(ReceiptRecord).Item("RetailPrice"), "##,##0.00") + "</td>")

            SaleDetails = SaleDetails.Append("<td align=""right"" class=""" + BGcolor + """>" + Format(DetailDiscount, "##,##0.00") + "</td>")

            SaleDetails = SaleDetails.Append("<td align=""right"" class=""" + BGcolor + """>" + Format(DetailAmount, "##,##0.00") + "</td>")

            MemberDiscount = 0
            StaffDiscount = 0
            CouponDiscount = 0


            SaleDetails = SaleDetails.Append("</tr>")
        Next

        ' The summary label's colspan must cover the leading text columns. It is 5 in receipt mode
        ' with ShopType, 4 when ViewOption is 0, and 1 otherwise.
        SaleDetails = SaleDetails.Append("<tr bgColor=""#ebebeb"">")
        If DisplayReceipt And ShopType Then
            SaleDetails = SaleDetails.Append("<td align=""right"" colspan=""5"" class=""smallText"">Summary</td>")
        ElseIf ViewOption = 0 Then
            SaleDetails = SaleDetails.Append("<td align=""right"" colspan=""4"" class=""smallText"">Summary</td>")
        Else
            SaleDetails = SaleDetails.Append("<td align=""right"" class=""smallText"">Summary</td>")
        End If

        ' The quantity total appears only in per-period output, matching the bill count cell
        ' emitted per row.
        If DisplayReceipt = False Then
            SaleDetails = SaleDetails.Append("<td align=""right"" class=""smallText"">" & Format(TotalSaleQty, "##,##0") & "</td>")
        End If

        ' The three money totals line up with the retail, discount and sale amount columns of the
        ' detail rows.
        SaleDetails = SaleDetails.Append("<td align=""right"" class=""smallText"">" + Format(Total, "##,##0.00") + "</td>")
        SaleDetails = SaleDetails.Append("<td align=""right"" class=""smallText"">" + Format(totalDetailDiscount, "##,##0.00") + "</td>")
        SaleDetails = SaleDetails.Append("<td align=""right"" class=""smallText"">" + Format(SaleAmount, "##,##0.00") + "</td>")


        SaleDetails = SaleDetails.Append("</tr>")

        ' Only the closing tag is written, so the returned markup is meant to follow an opening
        ' table tag and header.
        SaleDetails = SaleDetails.Append("</table>")

        ' Bucket 0 receives the grand discount, which equals the sum of the discount column in the
        ' summary row.
        SumBreakDown(0) = totalDetailDiscount

        ' The graph data is returned separately through the GraphData argument, which is passed
        ' ByRef.
        Return SaleDetails.ToString

    End Function

End Class
