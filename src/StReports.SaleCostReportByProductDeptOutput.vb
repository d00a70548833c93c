' Builds the HTML rows of a sales-versus-cost report grouped by product group, with one table row
' per record of the supplied DataTable. A first pass over the rows totals quantity, sale price,
' retail price and cost for the whole report, so that every row and summary can show its share of
' those totals. A second pass writes a header row whenever the group code changes, a detail row
' per record, and a summary row for the group that has just ended; group sub-totals are reset at
' each change while grand totals keep growing. After the loop the last group's summary and a
' grand-total row are written, the table is closed, and the summed sale price is handed back
' through grandTotal. Rows must arrive ordered by ProductGroupCode, because a group break is
' detected only by comparing each row with the one before it.
Imports POSMySQL.DbReportClass
Imports BackOfficeClass.Configuration
Imports BackOfficeClass.Security
Imports CostingClassMySQL5.Costing
Imports CostingClassMySQL5.StockReport
Imports ReportModuleMySQL5.Procurement
Imports POSMySQL.DbProductClass
Imports POSMySQL.DbShopClass
Imports MySql.Data.MySqlClient

Partial Public Class StReports
    ''' <summary>
    ''' Appends to outputString, which is cleared first, so the caller gets only this report's rows
    ''' followed by a closing table tag. Each detail row has sixteen cells, matching the
    ''' sixteen-column group header and the summary rows' four-column label plus twelve value cells.
    ''' </summary>
    Function SaleCostReportByProductDeptOutput(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal dtTable As DataTable, ByVal objCnn As MySqlConnection) As String
        outputString = ""
        Dim ProductDeptCode As String
        Dim ProductGroupCode As String
        Dim groupCode As String

        ' Per-row sale price and cost used for the gross profit and margin cells; both are zeroed
        ' before each row so a DBNull value shows as zero rather than the previous row's figure.
        Dim TotalProductSalePrice As Double
        ' Group-level sums (cost, quantity, discount, sale price, retail price) are reset at each
        ' group change; the Grand and Sub-retail sums are never reset and feed the final row.
        Dim SubCostTotal As Double
        Dim GrandCostTotal As Double
        Dim GrandTotalProductSalePrice As Double
        Dim GrayTotalProductOtherDisc As Double
        Dim SubTotalProductRetailPrice As Double
        Dim TotalProductRetailPrice, TotalProductCost As Double
        Dim TotalOtherDiscount As Double = 0
        Dim TotalSaleAmount2 As Double = 0
        Dim SubTotalProductSalePriceNoTax As Double = 0
        Dim rowCount As Integer = 1
        Dim ProductGroup2 As String
        ' Despite its name, this sums the Amount column over all rows and is shown as the
        ' grand-total quantity.
        Dim TotalRetailPrice As Double = 0
        Dim PercentDiscount(7) As Double
        Dim lineColor As String = "white"
        Dim GrandCost As Double = 0
        Dim ColorStyle As String = "smallText"

        Dim TotalSaleQty As Double = 0
        Dim TotalSale2 As Double = 0
        Dim tmpProductGroup2Qty As Double = 0
        Dim i As Integer
        ' Pre-pass totals used as denominators for every percentage column. For example, with
        ' Amount values 5, 10 and 5 the report quantity is 20, so a row with 5 shows 25.00%. Cost
        ' skips DBNull, while Amount, SalePrice and TotalRetailPrice are added unchecked.
        For x As Integer = 0 To dtTable.Rows.Count - 1
            tmpProductGroup2Qty = tmpProductGroup2Qty + dtTable.Rows(x).Item("Amount")
            TotalSale2 = TotalSale2 + dtTable.Rows(x).Item("SalePrice")
            TotalSaleAmount2 = TotalSaleAmount2 + dtTable.Rows(x).Item("TotalRetailPrice")
            If Not IsDBNull(dtTable.Rows(x).Item("TotalCost")) Then
                GrandCost = GrandCost + dtTable.Rows(x).Item("TotalCost")
            End If
        Next
        ' The loop variable is declared outside the loop so that after it ends, i equals the row
        ' count and i - 1 points at the last row for the final summary.
        For i = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                ProductGroupCode = dtTable.Rows(i).Item("ProductGroupCode")
            Else
                ProductGroupCode = ""
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                ProductDeptCode = dtTable.Rows(i).Item("ProductDeptCode")
            Else
                ProductDeptCode = ""
            End If

            'Print Group Header
            If ProductGroup2 <> ProductGroupCode Then
                ' A group change on the first row only prints a header; on later rows the finished
                ' group's summary is written first, using the previous row's name because the
                ' current row already belongs to the new group.
                If i <> 0 Then

                    outputString = outputString & "<tr bgColor=""" & lineColor & """>"
                    outputString = outputString & "<td colspan=""4"" align=""right"" class=""" & ColorStyle & """>" & "Summary for " & dtTable.Rows(i - 1).Item("ProductGroupName") & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalSaleQty, "##,##0.0") & "</td>"
                    ' Group quantity as a share of the whole report, e.g. 8 out of 20 gives
                    ' 40.00%.
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalSaleQty / tmpProductGroup2Qty * 100, "##,##0.00") & "%</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalProductRetailPrice, "##,##0.00") & "</td>"
                    ' Group retail value over the report's retail total from the pre-pass.
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalProductRetailPrice / TotalSaleAmount2 * 100, "##,##0.00") & "%</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalOtherDiscount, "##,##0.00") & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(SubTotalProductSalePriceNoTax, "##,##0.00") & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(SubTotalProductSalePriceNoTax / TotalSale2 * 100, "##,##0.00") & "%</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(SubCostTotal, "##,##0.00") & "</td>"
                    ' Group cost as a percentage of group sale price, e.g. cost 150 over sale 200
                    ' gives 75.00%; the next two cells are the group's gross profit (50) and
                    ' margin (25.00%).
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(SubCostTotal * 100 / SubTotalProductSalePriceNoTax, "##,##0.00") & "%</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(SubTotalProductSalePriceNoTax - SubCostTotal, "##,##0.00") & "</td>"
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format((SubTotalProductSalePriceNoTax - SubCostTotal) * 100 / SubTotalProductSalePriceNoTax, "##,##0.00") & "%</td>"
                    outputString = outputString & "<td></td></tr>"

                End If
                ' The header spans all sixteen columns and uses the admin background colour passed
                ' in by the caller.
                outputString = outputString & "<tr><td colspan=""16"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & dtTable.Rows(i).Item("ProductGroupName") & "</td></tr>"
                ' Row numbering restarts at 1 within each group, and the sub-totals are cleared so
                ' the next summary covers only this group's rows.
                rowCount = 1
                TotalSaleQty = 0
                TotalOtherDiscount = 0
                SubTotalProductSalePriceNoTax = 0
                TotalProductRetailPrice = 0
                SubCostTotal = 0
            End If

            ' Cleared so that a row whose SalePrice or TotalCost is DBNull contributes zero to its
            ' gross profit and margin cells.
            TotalProductSalePrice = 0
            TotalProductCost = 0
            outputString = outputString & "<tr bgColor=""" & lineColor & """>"
            ' Running position inside the current group, shown as "1)", "2)" and so on.
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & rowCount.ToString & ")" & "</td>"
            If Not IsDBNull(dtTable.Rows(i).Item("ProductDeptCode")) Then
                outputString = outputString & "<td align=""left"" class=""" & ColorStyle & """>" & dtTable.Rows(i).Item("ProductDeptCode") & "</td>"
            Else
                outputString = outputString & "<td align=""left"" class=""" & ColorStyle & """>" & "-" & "</td>"
            End If
            outputString = outputString & "<td align=""left"" class=""" & ColorStyle & """>" & dtTable.Rows(i).Item("ProductDeptName") & "</td>"

            'Quantity & Olny Price of an item
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) And Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                If dtTable.Rows(i).Item("Amount") <> 0 Then
                    ' Unit price derived from the row totals, e.g. retail 300 for an Amount of 4
                    ' gives 75.00; a zero or missing amount shows a dash instead.
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice") / dtTable.Rows(i).Item("Amount"), "##,##0.00") & "</td>"
                Else
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "-" & "</td>"
                End If
            Else
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "-" & "</td>"
            End If

            'Adding Qty
            If Not IsDBNull(dtTable.Rows(i).Item("Amount")) Then
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(dtTable.Rows(i).Item("Amount"), "##,##0.0") & "</td>"
                ' The row's quantity over the whole report's quantity from the pre-pass.
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(dtTable.Rows(i).Item("Amount") / tmpProductGroup2Qty * 100, "##,##0.00") & "%</td>"
                ' Quantity is added both to the group sum and to the report-wide sum used in the
                ' grand-total row.
                TotalSaleQty = TotalSaleQty + dtTable.Rows(i).Item("Amount")
                TotalRetailPrice = TotalRetailPrice + dtTable.Rows(i).Item("Amount")
            Else
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "-" & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "-" & "</td>"
            End If

            'total not disc, yes disc
            If Not IsDBNull(dtTable.Rows(i).Item("TotalRetailPrice")) Then
                ' Retail value goes into both the group sum and a sum that is never reset, which
                ' becomes the grand-total retail cell.
                TotalProductRetailPrice = TotalProductRetailPrice + dtTable.Rows(i).Item("TotalRetailPrice")
                SubTotalProductRetailPrice = SubTotalProductRetailPrice + dtTable.Rows(i).Item("TotalRetailPrice")
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice"), "##,##0.00") & "</td>"
                ' Share of the report-wide retail total.
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(dtTable.Rows(i).Item("TotalRetailPrice") / TotalSaleAmount2 * 100, "##,##0.00") & "%</td>"
            Else
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "0.00" & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "0.00%" & "</td>"
            End If


            'discount
            Dim discount As Double = 0

            ' Each discount type found on the row is added to the row's discount and to a per-type
            ' slot in PercentDiscount; both other-discount columns share slot 6.
            If Not IsDBNull(dtTable.Rows(i).Item("MemberDiscount")) Then
                discount = discount + dtTable.Rows(i).Item("MemberDiscount")
                PercentDiscount(2) += dtTable.Rows(i).Item("MemberDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("StaffDiscount")) Then
                discount = discount + dtTable.Rows(i).Item("StaffDiscount")
                PercentDiscount(3) += dtTable.Rows(i).Item("StaffDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("CouponDiscount")) Then
                discount = discount + dtTable.Rows(i).Item("CouponDiscount")
                PercentDiscount(4) += dtTable.Rows(i).Item("CouponDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("OtherPercentDiscount")) Then
                discount = discount + dtTable.Rows(i).Item("OtherPercentDiscount")
                PercentDiscount(6) += dtTable.Rows(i).Item("OtherPercentDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("EachProductOtherDiscount")) Then
                discount = discount + dtTable.Rows(i).Item("EachProductOtherDiscount")
                PercentDiscount(6) += dtTable.Rows(i).Item("EachProductOtherDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("VoucherDiscount")) Then
                discount = discount + dtTable.Rows(i).Item("VoucherDiscount")
                PercentDiscount(5) += dtTable.Rows(i).Item("VoucherDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(i).Item("PricePromotionDiscount")) Then
                discount = discount + dtTable.Rows(i).Item("PricePromotionDiscount")
                PercentDiscount(1) += dtTable.Rows(i).Item("PricePromotionDiscount")
            End If

            ' The discount cell shows the difference between retail and sale price, e.g. retail
            ' 250 and sale 200 give 50.00.
            discount = dtTable.Rows(i).Item("TotalRetailPrice") - dtTable.Rows(i).Item("SalePrice")

            ' The same difference is added to the group sum and to the report-wide sum shown in
            ' the grand-total row.
            TotalOtherDiscount = TotalOtherDiscount + discount
            GrayTotalProductOtherDisc = GrayTotalProductOtherDisc + discount
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(discount, "##,##0.00") & "</td>"

            'sale price incl taxes
            If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(dtTable.Rows(i).Item("SalePrice"), "##,##0.00") & "</td>"
                ' Row sale price over the report's total sale price.
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(dtTable.Rows(i).Item("SalePrice") * 100 / TotalSale2, "##,##0.00") & "%</td>"
                SubTotalProductSalePriceNoTax = SubTotalProductSalePriceNoTax + dtTable.Rows(i).Item("SalePrice")
                GrandTotalProductSalePrice = GrandTotalProductSalePrice + dtTable.Rows(i).Item("SalePrice")
                ' The sale price is kept for this row's gross profit and margin, and also added to
                ' the group and grand sums that drive the summary and the returned grandTotal.
                TotalProductSalePrice = dtTable.Rows(i).Item("SalePrice")
            Else
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "0.00" & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "-" & "</td>"
            End If

            Dim tempcondition As String = ""

            'cost incl tax
            If Not IsDBNull(dtTable.Rows(i).Item("TotalCost")) Then
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(dtTable.Rows(i).Item("TotalCost"), "##,##0.00") & "</td>"
                If Not IsDBNull(dtTable.Rows(i).Item("SalePrice")) Then
                    If dtTable.Rows(i).Item("SalePrice") <> 0 Then
                        ' Cost as a percentage of this row's sale price; a zero or missing sale
                        ' price shows a dash instead.
                        outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(dtTable.Rows(i).Item("TotalCost") * 100 / dtTable.Rows(i).Item("SalePrice"), "##,##0.00") & "%</td>"
                    Else
                        outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "-" & "</td>"
                    End If
                Else
                    outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "-" & "</td>"
                End If
                SubCostTotal = SubCostTotal + dtTable.Rows(i).Item("TotalCost")
                GrandCostTotal = GrandCostTotal + dtTable.Rows(i).Item("TotalCost")
                ' Cost feeds the group summary and the per-row gross profit; a DBNull cost leaves
                ' both unchanged and shows 0.00 in its two cells.
                TotalProductCost = dtTable.Rows(i).Item("TotalCost")

            Else

                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "0.00" & "</td>"
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "0.00" & "</td>"
            End If

            'GP
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalProductSalePrice - TotalProductCost, "##,##0.00") & "</td>"

            'Margin %
            If TotalProductSalePrice <> 0 Then
                ' Margin is gross profit over sale price, e.g. sale 200 and cost 150 give 50.00
                ' profit and 25.00%; a zero sale price shows a dash.
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format((TotalProductSalePrice - TotalProductCost) * 100 / TotalProductSalePrice, "##,##0.00") & "%</td>"
            Else
                outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & "-" & "</td>"
            End If

            ' The last cell is always written empty, keeping each detail row at sixteen cells.
            outputString = outputString & "<td align=""center"" class=""" & ColorStyle & """>" & tempcondition & "</td>"

            outputString = outputString & "</tr>"
            rowCount = rowCount + 1
            ' The row's group code is remembered for the next iteration's comparison; DBNull maps
            ' to an empty string, the same as in the check at the top of the loop.
            If Not IsDBNull(dtTable.Rows(i).Item("ProductGroupCode")) Then
                ProductGroup2 = dtTable.Rows(i).Item("ProductGroupCode")
            Else
                ProductGroup2 = ""
            End If
        Next
        ' With no rows nothing beyond the closing tag is written, so an empty table produces no
        ' summary or totals.
        If dtTable.Rows.Count > 0 Then

            'Print Last Summary
            outputString = outputString & "<tr bgColor=""" & lineColor & """>"
            ' The loop has finished, so i equals the row count and i - 1 is the last row, whose
            ' group has not yet had its summary printed.
            outputString = outputString & "<td colspan=""4"" align=""right"" class=""" & ColorStyle & """>" & "Summary for " & dtTable.Rows(i - 1).Item("ProductGroupName") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalSaleQty, "##,##0.0") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalSaleQty / tmpProductGroup2Qty * 100, "##,##0.00") & "%</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalProductRetailPrice, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalProductRetailPrice / TotalSaleAmount2 * 100, "##,##0.00") & "%</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(TotalOtherDiscount, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(SubTotalProductSalePriceNoTax, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(SubTotalProductSalePriceNoTax / TotalSale2 * 100, "##,##0.00") & "%</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(SubCostTotal, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(SubCostTotal * 100 / SubTotalProductSalePriceNoTax, "##,##0.00") & "%</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format(SubTotalProductSalePriceNoTax - SubCostTotal, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """>" & Format((SubTotalProductSalePriceNoTax - SubCostTotal) * 100 / SubTotalProductSalePriceNoTax, "##,##0.00") & "%</td>"
            outputString = outputString & "<td></td></tr>"

            'Print Last total
            outputString = outputString & "<tr bgColor=""" & lineColor & """>"
            ' The grand-total row uses the never-reset sums rather than the per-group ones, so it
            ' covers every row in the table.
            outputString = outputString & "<td colspan=""4"" align=""right"" class=""" & ColorStyle & """" & ">Grand Total</td>"
            ' Report-wide quantity and its share of the pre-pass quantity, which is 100% when
            ' every row had a non-null Amount.
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format(TotalRetailPrice, "##,##0.0") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format(TotalRetailPrice / tmpProductGroup2Qty * 100, "##,##0.00") & "%</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format(SubTotalProductRetailPrice, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format(SubTotalProductRetailPrice / TotalSaleAmount2 * 100, "##,##0.00") & "%</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format(GrayTotalProductOtherDisc, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format(GrandTotalProductSalePrice, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format(GrandTotalProductSalePrice / TotalSale2 * 100, "##,##0.00") & "%</td>"
            ' Cost uses the pre-pass total, which adds the same non-null TotalCost values as
            ' GrandCostTotal in the main loop, so the two sums are equal.
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format(GrandCost, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format(GrandCost * 100 / GrandTotalProductSalePrice, "##,##0.00") & "%</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format(GrandTotalProductSalePrice - GrandCost, "##,##0.00") & "</td>"
            outputString = outputString & "<td align=""right"" class=""" & ColorStyle & """" & ">" & Format((GrandTotalProductSalePrice - GrandCost) * 100 / GrandTotalProductSalePrice, "##,##0.00") & "%</td>"
            outputString = outputString & "<td></td></tr>"

        End If


        ' The table is closed here whether or not any rows were written.
        outputString = outputString & "</table>"
        ' Only the summed sale price is returned through grandTotal; the cost and discount totals
        ' stay inside the HTML.
        grandTotal = GrandTotalProductSalePrice
        Return groupCode

    End Function

End Class
