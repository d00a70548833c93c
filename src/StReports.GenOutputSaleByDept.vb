' Renders a sale-by-department report as HTML table rows grouped by product group, from dtTable
' rows that must arrive with each group's rows adjacent, because a group break is detected only
' when the group code changes. A first pass sums the quantity, retail and sale columns over every
' row to serve as percentage denominators. A second pass writes a header row when the group
' changes, one detail row per department, and a subtotal row when a group ends. After the loop,
' the last group's subtotal, a grand total row and the closing table tag are appended. When
' ShowSummary is set, discount totals gathered in MatrixValue are passed to SaleReportSummary,
' whose HTML is appended last.
Imports POSMySQL.LibPOS
Imports MySql.Data.MySqlClient
Partial Public Class StReports

    ''' <summary>
    ''' The report is built in the ByRef outputString; callers read the HTML from that argument.
    ''' </summary>
    Public Function GenOutputSaleByDept(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, _
                                        ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, _
                                        ByVal ShopID As Integer, ByVal StartDate As String, ByVal EndDate As String, _
                                        ByVal objCnn As MySqlConnection) As String

        ' Anything the caller passed in outputString is discarded here.
        outputString = ""
        ' Holds the previous row's group code; it starts as Nothing, which VB string comparison
        ' treats as "", so a first row whose group code is null or empty gets no header row.
        Dim strCondition As String
        Dim ProductGroupCode As String
        Dim ProductName As String
        Dim intCounter As Integer
        Dim intCount As Integer
        ' Discount breakdown handed to SaleReportSummary: slot 1 price promotion (plus the
        ' retail-versus-TotalPrice difference added at the end), 2 member, 3 staff, 4 coupon, 5
        ' voucher, 6 other-percent and per-product other discounts, and 0 the grand total of the
        ' discount column, set after the loop.
        Dim MatrixValue(7) As Double
        Dim TotalLoss As Double
        Dim DeptSaleTotal As Double
        Dim TotalGrandSaleTotal As Double
        Dim GroupDeptTotal As Double
        Dim GroupRetailTotal As Double
        Dim GroupProfitDeptTotal As Double
        Dim GroupAmount As Double
        Dim GrandSumSalePrice As Double
        Dim GrandDeptRetailTotal As Double
        Dim GrandGroupProfitDeptTotal As Double
        Dim GrandAmount As Double
        Dim GrandSaleTotalRetailPrice As Double
        Dim GrandTotalSumSalePrice As Double
        Dim SumRetailPriceShow As Double
        Dim GrandSumRetailPriceShowExcludeFree As Double
        Dim GrandSumRetailPriceShow As Double

        Dim SalePrice1 As Double
        Dim BackgroundColor As String

        Dim discAmout As Double

        Dim AmountHead As Double

        Dim TotalRetailPrice As Double


        BackgroundColor = "white"
        Dim classFont As String = "smallText"


        ' Starts at 1 and only grows, so the later test intCounter > 0 always holds and the final
        ' subtotal depends on the row count alone.
        intCounter = 1

        TotalGrandSaleTotal = 0
        GrandAmount = 0

        GrandSaleTotalRetailPrice = 0
        GrandTotalSumSalePrice = 0
        GrandSumRetailPriceShowExcludeFree = 0
        GrandSumRetailPriceShow = 0


        ' Collects one row per product group with its name and summed SalePrice, added each time a
        ' group subtotal is written.
        Dim dt As DataTable = New DataTable("ParentTable")

        Dim col As DataColumn = New DataColumn()

        col.DataType = System.Type.GetType("System.String")
        col.ColumnName = "ProductGroupName"
        dt.Columns.Add(col)

        col = New DataColumn()
        col.DataType = System.Type.GetType("System.Double")
        col.ColumnName = "ProductGroupSale"
        dt.Columns.Add(col)


        ' These three sums are the denominators for every percentage column; each row must carry
        ' non-null TotalRetailPrice, SalePrice and Amount, since adding DBNull to a Double throws,
        ' and a zero sum gives NaN or Infinity rather than an exception.
        For intCount = 0 To dtTable.Rows.Count - 1
            GrandSumRetailPriceShowExcludeFree = GrandSumRetailPriceShowExcludeFree + dtTable.Rows(intCount).Item("TotalRetailPrice")
            GrandSumRetailPriceShow = GrandSumRetailPriceShow + dtTable.Rows(intCount).Item("SalePrice")
            TotalGrandSaleTotal = TotalGrandSaleTotal + dtTable.Rows(intCount).Item("Amount")
        Next

        For intCount = 0 To dtTable.Rows.Count - 1


            If Not (IsDBNull(dtTable.Rows(intCount).Item("ProductGroupCode"))) Then
                ProductGroupCode = dtTable.Rows(intCount).Item("ProductGroupCode")
            Else
                ProductGroupCode = ""
            End If

            '********* Totaling Group *********'

            If ProductGroupCode <> strCondition Then

                ' With group codes A, A, B: row 0 writes only A's header, row 1 matches, and row 2
                ' closes A with a subtotal, resets the group sums and writes B's header; B's
                ' subtotal is written after the loop.
                If intCount <> 0 Then
                    outputString = outputString & "<tr bgColor=""" & BackgroundColor & """>"

                    ' The name is taken from the previous row because the current row already
                    ' belongs to the next group.
                    outputString += "<td colspan=""2"" align=""right"" class=""" + classFont + """>Total for " + dtTable.Rows(intCount - 1).Item("ProductGroupName") + "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(GroupAmount, "##,##0.0") & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((GroupAmount / TotalGrandSaleTotal) * 100, "##,##0.00") & "%</td>"
                    outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(GroupRetailTotal, "##,##0.00") & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((GroupRetailTotal / GrandSumRetailPriceShowExcludeFree) * 100, "##,##0.00") & "%</td>"

                    ' GroupDeptTotal plus GroupProfitDeptTotal equals the sum of the discount
                    ' cells written for this group's detail rows.
                    outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(GroupDeptTotal + GroupProfitDeptTotal, "##,##0.00") & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(DeptSaleTotal, "##,##0.00") & "</td>"

                    outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((DeptSaleTotal / GrandSumRetailPriceShow) * 100, "##,##0.00") & "%</td>"

                    outputString = outputString & "</tr>"

                    ' Records the finished group's sale total before the group accumulators are
                    ' cleared below.
                    Dim row As DataRow = dt.NewRow()
                    row("ProductGroupName") = dtTable.Rows(intCount - 1).Item("ProductGroupName")
                    row("ProductGroupSale") = DeptSaleTotal

                    dt.Rows.Add(row)

                    ' Clearing these sums keeps each subtotal limited to its own group; grand
                    ' accumulators are not reset.
                    GroupProfitDeptTotal = 0
                    GroupDeptTotal = 0
                    DeptSaleTotal = 0
                    GroupRetailTotal = 0
                    GroupAmount = 0
                End If

                ' The header spans ten columns and uses the admin background colour, separating it
                ' from detail rows.
                outputString += "<tr><td colspan=""10"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(intCount).Item("ProductGroupName") + "</td></tr>"
            End If


            outputString = outputString & "<tr bgColor=""" & BackgroundColor & """>"


            If Not (IsDBNull(dtTable.Rows(intCount).Item("ProductDeptCode"))) Then
                outputString += "<td align=""left"" class=""" & classFont & """>" & dtTable.Rows(intCount).Item("ProductDeptCode") & "</td>"
            Else
                outputString = outputString & "<td align=""left"" class=""" & classFont & """>-</td>"
            End If

            If Not (IsDBNull(dtTable.Rows(intCount).Item("ProductDeptName"))) Then
                outputString += "<td align=""left"" class=""" & classFont & """>" & dtTable.Rows(intCount).Item("ProductDeptName") + ProductName & "</td>"
            Else
                outputString = outputString & "<td align=""left"" class=""" & classFont & """>-</td>"
            End If


            If Not (IsDBNull(dtTable.Rows(intCount).Item("Amount"))) Then
                ' Quantity is shown with one decimal place, while money columns use two.
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(dtTable.Rows(intCount).Item("Amount"), "##,##0.0") & "</td>"
                AmountHead = dtTable.Rows(intCount).Item("Amount")

                GroupAmount = GroupAmount + AmountHead
                GrandAmount = GrandAmount + AmountHead
                ' Share of total quantity: with row amounts 3 and 1, TotalGrandSaleTotal is 4, so
                ' the rows show 75.00% and 25.00%.
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((((AmountHead) / TotalGrandSaleTotal) * 100), "##,##0.00") & "%</td>"
            Else
                ' A null Amount shows dashes and adds nothing to the group or grand quantity sums.
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>-</td>"
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>-</td>"
                AmountHead = 0
            End If

            If Not (IsDBNull(dtTable.Rows(intCount).Item("TotalRetailPrice"))) Then
                SumRetailPriceShow = dtTable.Rows(intCount).Item("TotalRetailPrice")
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(SumRetailPriceShow, "##,##0.00") & "</td>"
                ' The retail share divides by the retail sum from the first pass, so the shares
                ' across all rows add up to 100%.
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((SumRetailPriceShow / GrandSumRetailPriceShowExcludeFree) * 100, "##,##0.00") & "%</td>"

                GroupRetailTotal = GroupRetailTotal + dtTable.Rows(intCount).Item("TotalRetailPrice")
                GrandSaleTotalRetailPrice = GrandSaleTotalRetailPrice + dtTable.Rows(intCount).Item("TotalRetailPrice")
            Else
                ' A null retail price shows zeros and leaves the group and grand retail sums
                ' unchanged.
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>0.00</td>"
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>0.00%</td>"
            End If


            ' TotalLoss is retail minus TotalPrice; it is computed only when both are present and
            ' feeds both the group and grand loss sums.
            If Not (IsDBNull(dtTable.Rows(intCount).Item("TotalRetailPrice"))) And Not (IsDBNull(dtTable.Rows(intCount).Item("TotalPrice"))) Then
                TotalLoss = dtTable.Rows(intCount).Item("TotalRetailPrice") - dtTable.Rows(intCount).Item("TotalPrice")
                GroupProfitDeptTotal = GroupProfitDeptTotal + (dtTable.Rows(intCount).Item("TotalRetailPrice") - dtTable.Rows(intCount).Item("TotalPrice"))
                GrandGroupProfitDeptTotal = GrandGroupProfitDeptTotal + ((dtTable.Rows(intCount).Item("TotalRetailPrice") - dtTable.Rows(intCount).Item("TotalPrice")))
            Else
                TotalLoss = 0
            End If

            ' Each discount column present on the row is added to discAmout and to its MatrixValue
            ' slot; both other-discount columns share slot 6.
            discAmout = 0

            If Not (IsDBNull(dtTable.Rows(intCount).Item("MemberDiscount"))) Then
                discAmout = discAmout + dtTable.Rows(intCount).Item("MemberDiscount")
                MatrixValue(2) = MatrixValue(2) + dtTable.Rows(intCount).Item("MemberDiscount")
            End If

            If Not (IsDBNull(dtTable.Rows(intCount).Item("StaffDiscount"))) Then
                discAmout = discAmout + dtTable.Rows(intCount).Item("StaffDiscount")
                MatrixValue(3) = MatrixValue(3) + dtTable.Rows(intCount).Item("StaffDiscount")
            End If

            If Not (IsDBNull(dtTable.Rows(intCount).Item("CouponDiscount"))) Then
                discAmout = discAmout + dtTable.Rows(intCount).Item("CouponDiscount")
                MatrixValue(4) = MatrixValue(4) + dtTable.Rows(intCount).Item("CouponDiscount")
            End If

            If Not (IsDBNull(dtTable.Rows(intCount).Item("OtherPercentDiscount"))) Then
                discAmout = discAmout + dtTable.Rows(intCount).Item("OtherPercentDiscount")
                MatrixValue(6) = MatrixValue(6) + dtTable.Rows(intCount).Item("OtherPercentDiscount")
            End If

            If Not (IsDBNull(dtTable.Rows(intCount).Item("EachProductOtherDiscount"))) Then
                discAmout = discAmout + dtTable.Rows(intCount).Item("EachProductOtherDiscount")
                MatrixValue(6) = MatrixValue(6) + dtTable.Rows(intCount).Item("EachProductOtherDiscount")
            End If

            If Not (IsDBNull(dtTable.Rows(intCount).Item("VoucherDiscount"))) Then
                discAmout = discAmout + dtTable.Rows(intCount).Item("VoucherDiscount")
                MatrixValue(5) = MatrixValue(5) + dtTable.Rows(intCount).Item("VoucherDiscount")
            End If

            If Not (IsDBNull(dtTable.Rows(intCount).Item("PricePromotionDiscount"))) Then
                discAmout = discAmout + dtTable.Rows(intCount).Item("PricePromotionDiscount")
                MatrixValue(1) = MatrixValue(1) + dtTable.Rows(intCount).Item("PricePromotionDiscount")
            End If


            ' The per-row discount sum built above is replaced by retail minus sale, so the
            ' discount columns reach the output only through MatrixValue; this line reads both
            ' columns without a null check.
            discAmout = (dtTable.Rows(intCount).Item("TotalRetailPrice") - dtTable.Rows(intCount).Item("SalePrice"))
            GroupDeptTotal = GroupDeptTotal + (dtTable.Rows(intCount).Item("TotalRetailPrice") - dtTable.Rows(intCount).Item("SalePrice"))
            GrandDeptRetailTotal = GrandDeptRetailTotal + (dtTable.Rows(intCount).Item("TotalRetailPrice") - dtTable.Rows(intCount).Item("SalePrice"))

            ' Shown value is (retail - sale) + (retail - TotalPrice): retail 100, sale 90 and
            ' TotalPrice 95 give 10 + 5 = 15.00.
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((discAmout + TotalLoss), "##,##0.00") & "</td>"


            If Not (IsDBNull(dtTable.Rows(intCount).Item("SalePrice"))) Then
                SalePrice1 = dtTable.Rows(intCount).Item("SalePrice")
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(SalePrice1, "##,##0.00") & "</td>"
                ' The sale share divides by the SalePrice sum from the first pass, matching the
                ' denominator used by the subtotal and grand rows.
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((SalePrice1 / GrandSumRetailPriceShow) * 100, "##,##0.00") & "%</td>"
                DeptSaleTotal = DeptSaleTotal + SalePrice1
                GrandSumSalePrice = GrandSumSalePrice + SalePrice1
            Else
                ' A null SalePrice shows zeros and adds nothing to DeptSaleTotal or
                ' GrandSumSalePrice.
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>0.00</td>"
                outputString = outputString & "<td align=""right"" class=""" & classFont & """>0.00%</td>"
            End If

            outputString = outputString & "</tr>"

            intCounter = intCounter + 1
            If Not (IsDBNull(dtTable.Rows(intCount).Item("ProductGroupCode"))) Then
                ' Stored after the row is written so the next iteration can tell whether it starts
                ' a new group.
                strCondition = dtTable.Rows(intCount).Item("ProductGroupCode")
            Else
                strCondition = ""
            End If
        Next


        ' After the For loop intCount equals dtTable.Rows.Count, so intCount - 1 below is the last
        ' row, whose group is still open and gets its subtotal here.
        If intCounter > 0 And dtTable.Rows.Count > 0 Then
            outputString = outputString & "<tr bgColor=""" & BackgroundColor & """>"

            If intCount > 0 Then
                outputString += "<td colspan=""2"" align=""right"" class=""" + classFont + """>Total for " + dtTable.Rows(intCount - 1).Item("ProductGroupName") + "</td>"
            Else
                outputString = outputString & "<td colspan=""2"" align=""right"" class=""" & classFont & """></td>"
            End If

            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(GroupAmount, "##,##0.0") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((GroupAmount / TotalGrandSaleTotal) * 100, "##,##0.00") & "%</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(GroupRetailTotal, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((GroupRetailTotal / GrandSumRetailPriceShowExcludeFree) * 100, "##,##0.00") & "%</td>"

            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(GroupDeptTotal + GroupProfitDeptTotal, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(DeptSaleTotal, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((DeptSaleTotal / GrandSumRetailPriceShow) * 100, "##,##0.00") & "%</td>"

            outputString = outputString & "</tr>"

            ' Adds the last group's entry to dt, which the in-loop break never does for the final
            ' group.
            Dim row As DataRow = dt.NewRow()
            row("ProductGroupName") = dtTable.Rows(intCount - 1).Item("ProductGroupName")
            row("ProductGroupSale") = DeptSaleTotal

            dt.Rows.Add(row)
        End If

        ' Grand totals use the accumulators that were never reset, over the same denominators, so
        ' the quantity percentage is 100% whenever no Amount was null.
        If dtTable.Rows.Count > 0 Then
            outputString = outputString & "<tr bgColor=""" & GrayBGColor & """>"

            outputString = outputString & "<td colspan=""2"" align=""right"" class=""" & classFont & """>Grand Total</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(GrandAmount, "##,##0.0") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((GrandAmount / TotalGrandSaleTotal) * 100, "##,##0.00") & "%</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(GrandSaleTotalRetailPrice, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((GrandSaleTotalRetailPrice / GrandSumRetailPriceShowExcludeFree) * 100, "##,##0.00") & "%</td>"

            ' Matches the sum of every detail row's discount cell.
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(GrandDeptRetailTotal + GrandGroupProfitDeptTotal, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format(GrandSumSalePrice, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & classFont & """>" & Format((GrandSumSalePrice / GrandSumRetailPriceShow) * 100, "##,##0.00") & "%</td>"

            outputString = outputString & "</tr>"
        End If

        ' Only the closing tag is written; the table is closed even when dtTable has no rows.
        outputString = outputString & "</table>"

        ' Slot 0 gets the grand discount-column total, and the retail-versus-TotalPrice part is
        ' also added to the price promotion slot.
        MatrixValue(0) = GrandGroupProfitDeptTotal + GrandDeptRetailTotal
        MatrixValue(1) = MatrixValue(1) + GrandGroupProfitDeptTotal

        Dim summaryText As String = ""
        If ShowSummary Then
            ' The summary receives the MatrixValue breakdown, the grand sale total and the payment
            ' tables, and runs queries through objCnn inside SaleReportSummary.
            summaryText = SaleReportSummary(TotalRetailPrice, GrayBGColor, AdminBGColor, ShopID, 0, StartDate, EndDate, GrandTotalSumSalePrice, GrandSumSalePrice, 0, PaymentResult, PayByCreditMoney, _
                                                                 MatrixValue, True, False, "", "", objCnn)
        End If

        ' When ShowSummary is false, summaryText stays empty and nothing follows the table.
        outputString = outputString & summaryText

    End Function

End Class
