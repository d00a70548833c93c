Imports System.Text
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl


Partial Public Class StReports

#Region "Sale Report Part"

    ''' <summary>
    ''' Builds per-product sales rows as HTML from dtTable and writes them to ResultString, with an
    ''' optional summary table after them. Grouping works by comparing each row with the one before
    ''' it, so rows must arrive sorted so that each group/department pair is contiguous. The output
    ''' starts with bare rows and ends with "&lt;/table&gt;", so the caller must already have opened
    ''' the table and written its header. grandTotal receives the final sub total.
    ''' </summary>
    Public Function SaleReportByProduct(ByRef ResultString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As String, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal StartTime As String, ByVal EndTime As String, ByVal objCnn As MySqlConnection) As String

        Dim strHTML As New System.Text.StringBuilder
        Dim i, seq As Integer
        Dim DeptCode, GroupCode As String
        ' Eight slots, 0 to 7, that are passed to SaleReportSummary. Per-row discount columns fill
        ' slots 1 to 6, slot 0 is set to the overall discount near the end, and slot 7 is not
        ' touched here.
        Dim discountArray(7) As Double
        Dim discountTotal As Double
        Dim SFont As String
        Dim strProductSettype As String

        discountTotal = 0

        ' Despite their names, grandTotalQuantity, grandTotalSales, grandTotalTotalDis and
        ' grandTotalNet are per-department running totals that reset on every group or department
        ' change. grandSubTotalLessDiscount and grandTotalTotalPrice run over the whole report.
        Dim grandSubTotalLessDiscount As Double = 0
        Dim grandTotalQuantity As Double = 0
        Dim grandTotalSales As Double = 0
        Dim grandTotalTotalDis As Double = 0
        Dim grandTotalNet As Double = 0
        Dim grandTotalTotalPrice As Double = 0

        ' Dept* totals hold the sum of the finished departments inside the current group and reset
        ' on each group change. DeptTotalServiceDis is never assigned after this line, so it stays
        ' zero in every formula that uses it.
        Dim DeptTotalQuantity As Double = 0
        Dim DeptTotalSales As Double = 0
        Dim DeptTotalDis As Double = 0
        Dim DeptTotalNet As Double = 0
        Dim GrandTotalInTotalDiscount As Double = 0
        Dim DeptTotalServiceDis As Double = 0
        Dim GrandTotalQty As Double = 0
        Dim totalService As Double = 0
        Dim VoidTotal As Double = 0

        Dim StrBGColor As String
        Dim strPercent As String
        Dim TotalCharged As Double

        StrBGColor = "white"

        SFont = "smallText"
        seq = 1

        ' The first pass sums quantity, net sale price and retail price over all rows, and these
        ' become the denominators for every percentage column. Example: if all rows sum to Amount
        ' 40, a row with Amount 4 shows 10.00%.
        Dim intTotalQty As Double
        Dim dblTotalPrice As Double
        dblTotalPrice = 0
        TotalCharged = 0
        intTotalQty = 0
        For i = 0 To dtTable.Rows.Count - 1
            intTotalQty += dtTable.Rows(i).Item("Amount")
            If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then
                dblTotalPrice += dtTable.Rows(i).Item("SalePrice")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                TotalCharged += dtTable.Rows(i).Item("TotalRetailPrice")
            End If

        Next

        Dim strDeptCode, strGroupCode As String
        strGroupCode = ""
        strDeptCode = ""
        ' The second pass writes one HTML row per product and emits summary rows whenever the
        ' group or department code differs from the previous row's.
        For i = 0 To dtTable.Rows.Count - 1
            ' A DBNull code is treated as an empty string, so rows with missing codes group
            ' together as one blank code.
            If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                GroupCode = dtTable.Rows(i).Item("ProductGroupCode")
            Else
                GroupCode = ""
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                DeptCode = dtTable.Rows(i).Item("ProductDeptCode")
            Else
                DeptCode = ""
            End If
            ' A change in either code closes the current department. Example: a row with group A
            ' and department 1 followed by one with A and 2 closes department 1 but not group A.
            If Not (strGroupCode = GroupCode And strDeptCode = DeptCode) Then
                ' The first row has no earlier department to summarise, so only its header is
                ' written.
                If Not i = 0 Then
                    'If Department Change
                    strHTML = strHTML.Append("<tr bgColor=""" & StrBGColor & """>")
                    strHTML = strHTML.Append("<td colspan=""4"" align=""right"" class=""" & SFont & """>Summary</td>")

                    strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalQuantity, "##,##0.0") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((grandTotalQuantity / intTotalQty * 100), "##,##0.00") & "%</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalSales, "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((grandTotalSales / TotalCharged * 100), "##,##0.00") & "%</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalTotalDis, "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalNet, "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((grandTotalNet / dblTotalPrice * 100), "##,##0.00") & "%</td>")
                    strHTML = strHTML.Append("<td></td></tr>")
                    ' The closed department's totals are rolled into the group totals before the
                    ' group check below, so a group summary always includes the department that
                    ' just closed.
                    DeptTotalDis += grandTotalTotalDis
                    DeptTotalQuantity += grandTotalQuantity
                    DeptTotalNet += grandTotalNet
                    DeptTotalSales += grandTotalSales
                End If
                ' Only a group change prints the gray group summary. It comes after the department
                ' summary, which keeps the department-then-group order.
                If strGroupCode <> GroupCode Then
                    If Not i = 0 Then
                        'If Group Change
                        strHTML = strHTML.Append("<tr bgColor=""" & GrayBGColor & """>")
                        ' Uses the previous row's group name because the current row already
                        ' belongs to the new group.
                        strHTML = strHTML.Append("<td colspan=""4"" align=""right"" class=""" + SFont + """>Summary for " + dtTable.Rows(i - 1).Item("ProductGroupName") + " group</td>")
                        strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(DeptTotalQuantity, "##,##0.0") & "</td>")
                        strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((DeptTotalQuantity / intTotalQty * 100), "##,##0.00") & "%</td>")
                        strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(DeptTotalSales, "##,##0.00") & "</td>")
                        strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((DeptTotalSales / TotalCharged * 100), "##,##0.00") & "%</td>")
                        strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(DeptTotalDis, "##,##0.00") & "</td>")
                        strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(DeptTotalNet, "##,##0.00") & "</td>")
                        strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((DeptTotalNet / dblTotalPrice * 100), "##,##0.00") & "%</td>")
                        strHTML = strHTML.Append("<td></td></tr>")
                    End If
                    'Reset other count items
                    DeptTotalQuantity = 0
                    ' Group totals reset on every group change, including at the first row, where
                    ' they are still zero.
                    DeptTotalSales = 0
                    DeptTotalNet = 0
                    DeptTotalDis = 0
                End If

                ' The header spans 12 columns, matching the 12 cells of each product row:
                ' sequence, code, name, unit price, quantity, quantity %, sales, sales %,
                ' discount, net, net % and VAT flag.
                strHTML = strHTML.Append("<tr><td colspan=""12"" class=""tdHeader"" bgColor=""" + AdminBGColor + """>" + dtTable.Rows(i).Item("ProductGroupName") + " :: " + dtTable.Rows(i).Item("ProductDeptName") + "</td></tr>")
                ' Numbering restarts at 1 for each department.
                seq = 1

                grandTotalQuantity = 0
                grandTotalTotalDis = 0
                grandTotalSales = 0
                grandTotalNet = 0
            End If
            strHTML = strHTML.Append("<tr bgColor=""" & StrBGColor & """>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & seq.ToString & ")</td>")

            If Not IsDBNull(dtTable.Rows(i).Item("ProductCode")) Then
                strHTML = strHTML.Append("<td align=""left"" class=""" & SFont & """>" & dtTable.Rows(i).Item("ProductCode") & "</td>")
            Else
                strHTML = strHTML.Append("<td align=""left"" class=""" & SFont & """>-</td>")
            End If
            ' A negative ProductSettype marks the name with "**". The mark is only added when
            ' ProductName is present, not to OtherFoodName.
            If dtTable.Rows(i).Item("ProductSettype") < 0 Then
                strProductSettype = "**"
            Else
                strProductSettype = ""
            End If

            ' The name falls back from ProductName to OtherFoodName, then to "-".
            If Not IsDBNull(dtTable.Rows(i).Item("ProductName")) Then
                strHTML = strHTML.Append("<td align=""left"" class=""" & SFont & """>" & dtTable.Rows(i).Item("ProductName") + strProductSettype & "</td>")
            ElseIf Not IsDBNull(dtTable.Rows(i).Item("OtherFoodName")) Then
                strHTML = strHTML.Append("<td align=""left"" class=""" & SFont & """>" & dtTable.Rows(i).Item("OtherFoodName") & "</td>")
            Else
                strHTML = strHTML.Append("<td align=""left"" class=""" & SFont & """>-</td>")
            End If

            ' The unit price is derived as TotalRetailPrice / Amount. For example, 150 / 3 shows
            ' 50.00. A zero or DBNull amount, or a DBNull price, shows "-".
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) And Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                If Not dtTable.Rows(i).Item("Amount") = 0 Then

                    strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((dtTable.Rows(i).Item("TotalRetailPrice") / dtTable.Rows(i).Item("Amount")), "##,##0.00") & "</td>")
                Else

                    strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & "-" & "</td>")
                End If
            Else

                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & "-" & "</td>")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) Then

                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(dtTable.Rows(i).Item("Amount"), "##,##0.0") & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(((dtTable.Rows(i).Item("Amount") / intTotalQty) * 100), "##,##0.00") & "%</td>")
                ' grandTotalQuantity feeds the department summary, and GrandTotalQty accumulates
                ' across the whole report for the Grand Total row.
                grandTotalQuantity = grandTotalQuantity + dtTable.Rows(i).Item("Amount")
                GrandTotalQty += dtTable.Rows(i).Item("Amount")
            Else
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & "-" & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & "-" & "</td>")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                ' grandTotalSales resets per department, while grandTotalTotalPrice keeps the
                ' report-wide retail total that the summary table uses.
                grandTotalSales += dtTable.Rows(i).Item("TotalRetailPrice")
                grandTotalTotalPrice += dtTable.Rows(i).Item("TotalRetailPrice")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice"), "##,##0.00") & "</td>")

                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(((dtTable.Rows(i).Item("TotalRetailPrice") / TotalCharged) * 100), "##,##0.00") & "%</td>")
            Else
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & "0.00" & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & "0.00" & "%</td>")
            End If
            ' The component discounts below are added both to g_dblTotalDis and to discountArray
            ' slots: 1 for price promotion, 2 member, 3 staff, 4 coupon, 5 voucher and 6 for both
            ' other-percent and each-product-other. Only the discountArray sums survive, because
            ' g_dblTotalDis is reassigned after them.
            Dim g_dblTotalDis As Double
            g_dblTotalDis = 0
            If Not IsDBNull(dtTable.Rows(i).Item("MemberDiscount")) Then
                g_dblTotalDis += dtTable.Rows(i).Item("MemberDiscount")
                DiscountArray(2) = discountArray(2) + dtTable.Rows(i).Item("MemberDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("StaffDiscount")) Then
                g_dblTotalDis += dtTable.Rows(i).Item("StaffDiscount")
                DiscountArray(3) = discountArray(3) + dtTable.Rows(i).Item("StaffDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("CouponDiscount")) Then
                g_dblTotalDis += dtTable.Rows(i).Item("CouponDiscount")
                DiscountArray(4) = discountArray(4) + dtTable.Rows(i).Item("CouponDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("OtherPercentDiscount")) Then
                g_dblTotalDis += dtTable.Rows(i).Item("OtherPercentDiscount")
                DiscountArray(6) = discountArray(6) + dtTable.Rows(i).Item("OtherPercentDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("EachProductOtherDiscount")) Then
                g_dblTotalDis += dtTable.Rows(i).Item("EachProductOtherDiscount")
                DiscountArray(6) = discountArray(6) + dtTable.Rows(i).Item("EachProductOtherDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("VoucherDiscount")) Then
                g_dblTotalDis += dtTable.Rows(i).Item("VoucherDiscount")
                DiscountArray(5) = discountArray(5) + dtTable.Rows(i).Item("VoucherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(i).Item("PricePromotionDiscount")) Then
                g_dblTotalDis += dtTable.Rows(i).Item("PricePromotionDiscount")
                DiscountArray(1) = discountArray(1) + dtTable.Rows(i).Item("PricePromotionDiscount")
            End If

            ' The displayed discount is TotalRetailPrice minus SalePrice, replacing the component
            ' sum. Example: retail 150 and sale price 135 show 15.00, and a DBNull SalePrice shows
            ' 0.00.
            If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then

                g_dblTotalDis = dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("SalePrice")
            Else

                g_dblTotalDis = 0
            End If

            ' The row discount adds to the department total and to the report-wide
            ' GrandTotalInTotalDiscount, which the Grand Total row and the summary table use.
            grandTotalTotalDis += g_dblTotalDis
            GrandTotalInTotalDiscount += g_dblTotalDis
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(g_dblTotalDis, "##,##0.00") & "</td>")

            If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(dtTable.Rows(i).Item("SalePrice"), "##,##0.00") & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(((dtTable.Rows(i).Item("SalePrice") / dblTotalPrice) * 100), "##,##0.00") & "%</td>")
                grandTotalNet += dtTable.Rows(i).Item("SalePrice")
                ' grandSubTotalLessDiscount here is the running sum of SalePrice. It is
                ' overwritten with a different formula if ShowSummary is set.
                grandSubTotalLessDiscount = grandSubTotalLessDiscount + dtTable.Rows(i).Item("SalePrice")

            Else

                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & "0.00" & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & "-" & "</td>")

            End If

            ' VATType 0 shows "N", 1 shows "V", and any other value shows "E".
            If dtTable.Rows(i).Item("VATType") = 0 Then
                strPercent = "N"
            ElseIf dtTable.Rows(i).Item("VATType") = 1 Then
                strPercent = "V"
            Else
                strPercent = "E"
            End If
            strHTML.Append("<td align=""center"" class=""" & SFont & """>" & strPercent & "</td>")

            strHTML.Append("</tr>")
            seq = seq + 1
            ' The current row's codes are stored only after its cells are written, so the next
            ' iteration compares against this row.
            If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                strGroupCode = dtTable.Rows(i).Item("ProductGroupCode")
            Else
                strGroupCode = ""
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                strDeptCode = dtTable.Rows(i).Item("ProductDeptCode")
            Else
                strDeptCode = ""
            End If
        Next

        ' The loop only closes a department or group when the code changes, so the last department
        ' and group are closed here. After the For loop, i equals Rows.Count, so Rows(i - 1) is
        ' the last row.
        If dtTable.Rows.Count > 0 Then
            'If Department Change
            strHTML = strHTML.Append("<tr bgColor=""" & StrBGColor & """>")
            strHTML = strHTML.Append("<td colspan=""4"" align=""right"" class=""" & SFont & """>Summary</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalQuantity, "##,##0.0") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((grandTotalQuantity / intTotalQty * 100), "##,##0.00") & "%</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalSales, "##,##0.00") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((grandTotalSales / TotalCharged * 100), "##,##0.00") & "%</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalTotalDis, "##,##0.00") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalNet, "##,##0.00") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((grandTotalNet / dblTotalPrice * 100), "##,##0.00") & "%</td>")
            strHTML = strHTML.Append("<td></td></tr>")

            ' This is always true inside the outer check, so the last group summary is always
            ' written.
            If dtTable.Rows.Count > 0 Then
                'If Group Change
                strHTML = strHTML.Append("<tr bgColor=""" & GrayBGColor & """>")
                strHTML = strHTML.Append("<td colspan=""4"" align=""right"" class=""" + SFont + """>Summary for " + dtTable.Rows(i - 1).Item("ProductGroupName") + " group</td>")
                ' The last department's totals were never rolled into the Dept* totals, because
                ' that only happens on a change, so they are added here. Example:
                ' DeptTotalQuantity 20 plus grandTotalQuantity 5 shows 25.0.
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(DeptTotalQuantity + grandTotalQuantity, "##,##0.0") & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(((DeptTotalQuantity + grandTotalQuantity) / intTotalQty * 100), "##,##0.00") & "%</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(DeptTotalSales + grandTotalSales, "##,##0.00") & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(((DeptTotalSales + grandTotalSales) / TotalCharged * 100), "##,##0.00") & "%</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(DeptTotalDis + grandTotalTotalDis, "##,##0.00") & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(DeptTotalNet + grandTotalNet, "##,##0.00") & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(((DeptTotalNet + grandTotalNet) / dblTotalPrice * 100), "##,##0.00") & "%</td>")
                strHTML = strHTML.Append("<td></td></tr>")
            End If

            ' The Grand Total row uses the report-wide accumulators rather than the per-department
            ' ones.
            strHTML = strHTML.Append("<tr bgColor=""" & StrBGColor & """>")
            strHTML = strHTML.Append("<td colspan=""4"" align=""right"" class=""" & SFont & """>Grand Total</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(GrandTotalQty, "##,##0.0") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(((GrandTotalQty / intTotalQty) * 100), "##,##0.00") & "%</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalTotalPrice, "##,##0.00") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(((grandTotalTotalPrice / TotalCharged) * 100), "##,##0.00") & "%</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(GrandTotalInTotalDiscount, "##,##0.00") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandSubTotalLessDiscount, "##,##0.00") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(((grandSubTotalLessDiscount / dblTotalPrice) * 100), "##,##0.00") & "%</td>")
            strHTML = strHTML.Append("<td></td></tr>")
        End If
        ' This closes the table the caller opened. The summary table below is a separate table.
        strHTML = strHTML.Append("</table>")

        ' The summary runs database queries through objCnn, writes a second table and appends
        ' SaleReportSummary's HTML.
        If ShowSummary Then
            Dim SQl As String = ""
            ' ShopID is a String compared with a number, so VB converts it. Zero or less adds no
            ' shop filter, and the same filter string is reused by every query below.
            If ShopID > 0 Then
                SQl = SQl & " AND a.ShopID = " & ShopID.ToString
            End If

            Dim dTable As DataTable
            Dim dblVAT As Double = 0

            ' A ShopID of 0 reads ProductLevel row 1. If that row is missing, the first
            ' non-deleted shop row is used.
            Dim intShopID As Integer = ShopID
            If ShopID = 0 Then
                intShopID = 1
            End If
            Dim dtPLev As DataTable = objDB.List("select * from ProductLevel where ProductLevelID=" & intShopID.ToString, objCnn)

            ' strVATType stays "V" unless DisplayReceiptVATableType is 2, which gives "E". "E"
            ' adds a VAT column and changes how service charge and total sale are computed.
            Dim strVATType As String = "V"

            If dtPLev.Rows.Count > 0 Then
                If dtPLev.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
                    strVATType = "E"
                End If
            Else
                dtPLev = objDB.List("select * from ProductLevel where IsShop=1 AND Deleted=0", objCnn)
                If dtPLev.Rows.Count > 0 Then
                    If dtPLev.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
                        strVATType = "E"
                    End If
                End If
            End If

            ' The time filters compare OpenTime in seconds since midnight, so they work
            ' independently of the date range. StartDate and EndDate are concatenated unquoted, so
            ' they must already be valid SQL expressions.
            If StartTime <> "" Then
                SQl = SQl & " AND ( TIME_TO_SEC(a.OpenTime) >= TIME_TO_SEC('" & MySqlHelper.EscapeString(StartTime) & "') )"
            End If
            If EndTime <> "" Then
                SQl = SQl & " AND ( TIME_TO_SEC(a.OpenTime) <= TIME_TO_SEC('" & MySqlHelper.EscapeString(EndTime) & "') )"
            End If

            'Service
            dTable = objDB.List("select SUM(a.ServiceCharge) AS ServiceCharge, SUM(a.ServiceChargeVAT) AS ServiceChargeVAT from  ordertransaction a WHERE TransactionStatusID=2 AND ReceiptID > 0 AND SaleDate >= " & StartDate & " AND SaleDate < " & EndDate & SQl, objCnn)
            ' The SUM query always returns one row. ServiceCharge is DBNull when no transactions
            ' match, and totalService then stays 0. Otherwise totalService includes the service
            ' charge VAT.
            If Not IsDBNull(dTable.Rows(0).Item("ServiceCharge")) Then
                totalService = dTable.Rows(0).Item("ServiceCharge") + dTable.Rows(0).Item("ServiceChargeVAT")
                dblVAT = dTable.Rows(0).Item("ServiceChargeVAT")
            Else
                totalService = 0
            End If
            strHTML = strHTML.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
            ' Colspan is 6 for "V" and 7 for "E", matching the extra VAT column written below.
            If strVATType = "V" Then
                strHTML = strHTML.Append("<tr><td colspan=""6"" align=""left"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & "Total Summary" & "</td></tr>")
            Else
                strHTML = strHTML.Append("<tr><td colspan=""7"" align=""left"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & "Total Summary" & "</td></tr>")
            End If
            strHTML = strHTML.Append("<tr bgColor=""" & "white" & """>")
            strHTML = strHTML.Append("<td align=""center"" class=""" & SFont & """>" & "Total Qty" & "</td>")
            strHTML = strHTML.Append("<td align=""center"" class=""" & SFont & """>" & "Total Price" & "</td>")
            strHTML = strHTML.Append("<td align=""center"" class=""" & SFont & """>" & "Total Discount" & "</td>")
            strHTML = strHTML.Append("<td align=""center"" class=""" & SFont & """>" & "Sub Total" & "</td>")
            strHTML = strHTML.Append("<td align=""center"" class=""" & SFont & """>" & "Service Charge" & "</td>")
            If strVATType = "E" Then
                strHTML = strHTML.Append("<td align=""center"" class=""" & SFont & """>" & "Product & Service VAT" & "</td>")
            End If
            strHTML = strHTML.Append("<td align=""center"" class=""" & SFont & """>" & "Total Sale" & "</td>")
            strHTML = strHTML.Append("</tr>")
            strHTML = strHTML.Append("<tr bgColor=""" & "white" & """>")

            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(GrandTotalQty, "##,##0.0") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalTotalPrice, "##,##0.00") & "</td>")
            ' Total discount is DeptTotalServiceDis, which is zero here, plus the report-wide row
            ' discounts.
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format((DeptTotalServiceDis + GrandTotalInTotalDiscount), "##,##0.00") & "</td>")


            ' Sub total is total price minus discounts. Example: 1000 - 0 - 120 = 880. The next
            ' line stores this in grandSubTotalLessDiscount, replacing the SalePrice sum, and that
            ' value is what grandTotal returns.
            strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandTotalTotalPrice - DeptTotalServiceDis - GrandTotalInTotalDiscount, "##,##0.00") & "</td>")
            grandSubTotalLessDiscount = grandTotalTotalPrice - DeptTotalServiceDis - GrandTotalInTotalDiscount
            ' For "V", the service charge is shown with its VAT included, and Total Sale is sub
            ' total plus service, for example 880 + 100 = 980.00.
            If strVATType = "V" Then
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(totalService, "##,##0.00") & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandSubTotalLessDiscount + totalService, "##,##0.00") & "</td>")
            Else
                ' For "E", the service charge is shown without its VAT. VAT is summed from
                ' TransactionExcludeVAT plus service VAT, and Total Sale adds the product VAT.
                ' Example: sub total 880, service 100 with VAT 7, and product VAT 61.6 show 93.00,
                ' 68.60 and 1041.60.
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(totalService - dblVAT, "##,##0.00") & "</td>")
                ' IFNULL makes TotalVAT 0 instead of DBNull when nothing matches, so the additions
                ' below always get a number.
                Dim dTableProductVAT As DataTable = objDB.List("select IFNULL(SUM(a.TransactionExcludeVAT),0) AS TotalVAT from  ordertransaction a WHERE TransactionStatusID=2 AND ReceiptID > 0 AND SaleDate >= " & StartDate & " AND SaleDate < " & EndDate & SQl, objCnn)
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(dTableProductVAT.Rows(0).Item("TotalVAT") + dblVAT, "##,##0.00") & "</td>")
                strHTML = strHTML.Append("<td align=""right"" class=""" & SFont & """>" & Format(grandSubTotalLessDiscount + totalService + dTableProductVAT.Rows(0).Item("TotalVAT"), "##,##0.00") & "</td>")
            End If

            strHTML = strHTML.Append("</tr>")
            strHTML = strHTML.Append("</table>")
            ' Slot 0 receives the overall discount shown in the summary table.
            discountArray(0) = DeptTotalServiceDis + GrandTotalInTotalDiscount

            ' The service discount, zero here, is added into slot 1 on top of the price-promotion
            ' sums.
            discountArray(1) = discountArray(1) + DeptTotalServiceDis

            'Void
            Dim dTableVoid As DataTable = objDB.List("select SUM(a.SalePrice) AS TotalVoid from  DummyTran a WHERE TransactionStatusID IN (5,8) AND ReceiptID > 0 AND DocType=8 AND SaleDate >= " & StartDate & " AND SaleDate < " & EndDate & SQl, objCnn)
            ' Void rows come from DummyTran with TransactionStatusID 5 or 8 and DocType 8.
            ' VoidTotal stays 0 when the SUM is DBNull.
            If Not IsDBNull(dTableVoid.Rows(0).Item("TotalVoid")) Then
                VoidTotal = dTableVoid.Rows(0).Item("TotalVoid")
            End If
            Dim summaryGrandTotal As Double
            Dim sumResult As String
            ' discountTotal is still 0 when passed, and grandSubTotalLessDiscount is the
            ' recomputed sub total. The returned HTML is appended after the totals table.
            sumResult = SaleReportSummary(summaryGrandTotal, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, discountTotal, grandSubTotalLessDiscount, VoidTotal, PaymentResult, PayByCreditMoney, DiscountArray, True, False, StartTime, EndTime, objCnn)
            strHTML = strHTML.Append(sumResult)
        End If
        ' Without ShowSummary, grandTotal is the sum of SalePrice. With ShowSummary, it is total
        ' price minus discounts.
        grandTotal = grandSubTotalLessDiscount
        ResultString = strHTML.ToString
    End Function
#End Region

End Class
