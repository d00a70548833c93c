' Renders a sale-versus-cost report as HTML table rows from a DataTable of per-product sales
' figures, ending with the table's closing tag. The markup goes back through outString and the
' total sale price through grandTotal. A first pass over the rows sums quantity, sale price,
' retail and cost to serve as denominators for the share columns. A second pass writes one line
' per product, a summary row when the department changes and another when the product group
' changes, then a final department, group and grand total block. The costing mode read from the
' database decides how CostPerUnit is read and which cost cells become pop-up links, and rows must
' be ordered so each group and department is contiguous or a department is split into several
' blocks.
Imports System.Math
Imports System.Data.SqlClient
Imports System.Text
Imports System.Net
Imports BackOfficeClass
Imports BackOfficeClass.Configuration
Imports POSMySQL
Imports MySql.Data.MySqlClient
Imports CostingClassMySQL5.CostInfo

Partial Public Class StReports

#Region "Sale Cost Report"
    ''' <summary>
    ''' The table's opening tag and column headings are not written here, only the rows and the
    ''' closing tag. GrayBGColor colors group summary rows and AdminBGColor colors the group and
    ''' department header rows. SelMonth, SelYear, StartDate, EndDate and ShopID are only used as
    ''' query values in the cost links.
    ''' </summary>
    Function SaleCostReportByProductOutput(ByRef outString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal dtTable As DataTable, ByVal objCnn As MySqlConnection) As String
        Dim ProdGroup As String
        ' Both start as Nothing, which VB compares equal to an empty string. A first row whose
        ' group and department codes are both null or empty therefore matches them and gets no
        ' header row.
        Dim prevGroup As String
        Dim prevProductDept As String
        Dim ProductDept As String
        ' Row number shown in each product line's first cell; it restarts at 1 at every department
        ' header.
        Dim Counter As Integer
        Dim strOutput As String
        ' temp1 and temp2 hold the current row's sale price and line cost for the profit cells.
        ' They are reset for each row and stay 0 when SalePrice or CostPerUnit is null.
        Dim temp1 As Double = 0
        Dim temp2 As Double = 0
        Dim TempAmt As Double
        Dim SubTotalAmount As Double = 0
        Dim SubTotalRetailPrice As Double = 0
        Dim SubTotalDiscount As Double = 0
        Dim SubTotalSalePrice As Double = 0
        Dim SubTotalProductCost As Double = 0
        ' Whatever their names, SubTotalNetSales, TotalNetSales, TotalProductCost and
        ' GrandTotalNetSalesPercent carry group totals. When a department closes they receive its
        ' discount, quantity, sale price and retail respectively, and they are cleared when the
        ' group changes.
        Dim TotalProductCost As Double = 0
        Dim SubTotalNetSales As Double = 0
        Dim TotalNetSales As Double = 0
        ' The second pass adds each row into GrandTotalAmount, GrandTotalRetail,
        ' GrandTotalDiscount and GrandTotalSalePrice for the grand total row.
        ' GrandTotalRetailPrice and GrandTotalProductCost are filled only by the first pass.
        Dim GrandTotalAmount As Double = 0
        Dim GrandTotalRetailPrice As Double = 0
        Dim GrandTotalRetail As Double = 0
        Dim GrandTotalDiscount As Double = 0
        Dim GrandTotalSalePrice As Double = 0
        Dim GrandTotalProductCost As Double = 0
        ' Takes line cost row by row rather than per department and is cleared at each group
        ' change, so it holds the running cost of the current group.
        Dim GrandTotalProductCostPercent As Double = 0
        Dim GrandTotalNetSalesPercent As Double = 0
        Dim RowBGColor As String = "white"
        ' Discount buckets by index: 1 price promotion, 2 member, 3 staff, 4 coupon, 5 voucher,
        ' and 6 both other percent and each-product other discount. Indexes 0 and 7 are not
        ' touched here.
        Dim DiscountTotal(7) As Double
        Dim cPreference As CPreferences


        cPreference = New CPreferences()
        Dim costingType As Integer

        ' Mode -1 treats CostPerUnit as a per-unit cost for every row, multiplies it by Amount and
        ' draws no links. Any other value makes set types 6 and 7 carry the whole line cost in
        ' CostPerUnit and adds the detail pop-up links.
        costingType = CostInfo.ChkCostingType(objCnn)
        Dim SmallFont As String = "smallText"

        Counter = 1 'Initializing
        Dim SumTotalAmount As Double = 0
        Dim SumTotalDiscount As Double = 0
        Dim loop1 As Integer
        ' The first pass fills the denominators for the percentage columns before any row is
        ' written. SumTotalAmount is the total quantity, SumTotalDiscount is the total of
        ' SalePrice despite its name, and GrandTotalRetailPrice is the total retail.
        For loop1 = 0 To dtTable.Rows.Count - 1
            ' There is no DBNull check in this pass, so every row needs numeric Amount, SalePrice
            ' and TotalRetailPrice. Adding DBNull to a Double raises an error before any markup is
            ' built.
            SumTotalAmount = SumTotalAmount + dtTable.Rows(loop1).Item("Amount")
            SumTotalDiscount = SumTotalDiscount + dtTable.Rows(loop1).Item("SalePrice")
            GrandTotalRetailPrice = GrandTotalRetailPrice + dtTable.Rows(loop1).Item("TotalRetailPrice")
            If Not IsDBNull(dtTable.Rows(loop1).Item("CostPerUnit")) Then
                ' Set types 6 and 7 outside mode -1 already hold a line cost, so CostPerUnit is
                ' added as is; other rows add CostPerUnit times Amount, e.g. 2.50 × 4 = 10.00. The
                ' second pass uses the same rule, so the grand total cost agrees with the
                ' department costs.
                If (dtTable.Rows(loop1).Item("ProductSetType") = 6 Or dtTable.Rows(loop1).Item("ProductSetType") = 7) And costingType <> -1 Then
                    GrandTotalProductCost = GrandTotalProductCost + dtTable.Rows(loop1).Item("CostPerUnit")
                Else
                    GrandTotalProductCost = GrandTotalProductCost + (dtTable.Rows(loop1).Item("CostPerUnit") * dtTable.Rows(loop1).Item("Amount"))
                End If
            End If
        Next
        ' Every row, summary and total is appended to this one builder; Append returns the same
        ' builder, so the reassignment keeps one object.
        Dim strBuilder_ForEachRowHTML As New StringBuilder
        For loop1 = 0 To dtTable.Rows.Count - 1


            ' Null codes become empty strings so they can be compared with the previous row's
            ' codes.
            If Not IsDBNull(dtTable.Rows(loop1).Item("ProductGroupCode")) Then
                ProdGroup = dtTable.Rows(loop1).Item("ProductGroupCode")
            Else
                ProdGroup = ""
            End If

            If Not IsDBNull(dtTable.Rows(loop1).Item("ProductDeptCode")) Then
                ProductDept = dtTable.Rows(loop1).Item("ProductDeptCode")
            Else
                ProductDept = ""
            End If


            ' A new block starts when either code differs from the previous row. The empty Then
            ' branch lets a matching row fall straight through to its own product line.
            If prevGroup = ProdGroup And prevProductDept = ProductDept Then
            Else
                'Check and Reset SubTotals
                If loop1 <> 0 Then
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<tr bgColor=""" & RowBGColor & """>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td colspan=""4"" align=""right"" class=""" & SmallFont & """>" & "Summary for " & WebUtility.HtmlEncode(dtTable.Rows(loop1 - 1).Item("ProductDeptName").ToString()) & "</td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalAmount, "##,##0.0") & "</td>")
                    ' Share cells divide by the first-pass totals, giving a share of the whole
                    ' report: 12 units of a 48-unit total shows 25.00%. A zero total yields a
                    ' non-finite Double, not an exception, because these are Double divisions.
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((SubTotalAmount / SumTotalAmount * 100), "##,##0.00") & "%" & "</td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalRetailPrice, "##,##0.00") & "</td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((SubTotalRetailPrice / GrandTotalRetailPrice * 100), "##,##0.00") & "%" & "</td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalDiscount, "##,##0.00") & "</td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalSalePrice, "##,##0.00") & "</td>")
                    ' SumTotalDiscount holds the report's total sale price, so this is the
                    ' department's share of sales.
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((SubTotalSalePrice / SumTotalDiscount * 100), "##,##0.00") & "%" & "</td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td></td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalProductCost, "##,##0.00") & "</td>")
                    ' Cost percent is cost over sale price and profit is sale minus cost. A
                    ' department selling 200.00 at 80.00 cost shows 40.00%, then 120.00 profit at
                    ' 60.00%.
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((SubTotalProductCost * 100 / SubTotalSalePrice), "##,##0.00") & "%" & "</td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalSalePrice - SubTotalProductCost, "##,##0.00") & "</td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(((SubTotalSalePrice - SubTotalProductCost) * 100 / SubTotalSalePrice), "##,##0.00") & "%" & "</td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td></td></tr>")
                    ' Carries the closing department into the group carriers: discount, quantity,
                    ' sale price and retail. Cost needs no carrying because
                    ' GrandTotalProductCostPercent is added per row.
                    SubTotalNetSales = SubTotalNetSales + SubTotalDiscount
                    TotalNetSales = TotalNetSales + SubTotalAmount
                    TotalProductCost = TotalProductCost + SubTotalSalePrice
                    GrandTotalNetSalesPercent = GrandTotalNetSalesPercent + SubTotalRetailPrice
                End If

                ' Adding Summary row for each group of product
                If prevGroup <> ProdGroup Then
                    If loop1 <> 0 Then
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<tr bgColor=""" & GrayBGColor & """>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td colspan=""4"" align=""right"" class=""" & SmallFont & """>" & "Summary for " & WebUtility.HtmlEncode(dtTable.Rows(loop1 - 1).Item("ProductGroupName").ToString()) & " group</td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(TotalNetSales, "##,##0.0") & "</td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((TotalNetSales / SumTotalAmount * 100), "##,##0.00") & "%" & "</td>")
                        ' GrandTotalNetSalesPercent is the group's retail total here, measured
                        ' against the report's retail total.
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(GrandTotalNetSalesPercent, "##,##0.00") & "</td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((GrandTotalNetSalesPercent / GrandTotalRetailPrice * 100), "##,##0.00") & "%" & "</td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalNetSales, "##,##0.00") & "</td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(TotalProductCost, "##,##0.00") & "</td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(TotalProductCost / SumTotalDiscount * 100, "##,##0.00") & "%" & "</td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td></td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(GrandTotalProductCostPercent, "##,##0.00") & "</td>")
                        ' TotalProductCost holds the group's sale price, so cost 300.00 on sales
                        ' 1,000.00 shows 30.00%, then 700.00 profit at 70.00%.
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(GrandTotalProductCostPercent * 100 / (TotalProductCost), "##,##0.00") & "%" & "</td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(TotalProductCost - GrandTotalProductCostPercent, "##,##0.00") & "</td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(((TotalProductCost - GrandTotalProductCostPercent) * 100) / (TotalProductCost), "##,##0.00") & "%" & "</td>")
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td></td></tr>")
                    End If
                    ' The carriers are cleared after printing so the next group starts from zero.
                    ' This also runs on the first row, where they are already zero.
                    SubTotalNetSales = 0
                    TotalNetSales = 0
                    TotalProductCost = 0
                    GrandTotalNetSalesPercent = 0
                    GrandTotalProductCostPercent = 0
                End If


                ' A header spanning all 17 columns opens every department block, even when the
                ' group is unchanged. It names group and department from the current row,
                ' HTML-encoded.
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<tr><td colspan=""17"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & WebUtility.HtmlEncode(dtTable.Rows(loop1).Item("ProductGroupName").ToString()) & " :: " & WebUtility.HtmlEncode(dtTable.Rows(loop1).Item("ProductDeptName").ToString()) & "</td></tr>")

                ' Numbering and department subtotals restart for the new department.
                Counter = 1
                SubTotalAmount = 0
                SubTotalRetailPrice = 0
                SubTotalSalePrice = 0
                SubTotalDiscount = 0
                SubTotalProductCost = 0
            End If ' This is end of prev prodgroup and prev dept


            temp1 = 0
            temp2 = 0
            ' Cell order for a product line: number, code, name, unit price, quantity, quantity
            ' share, retail, retail share, discount, sale, sale share, unit cost, line cost, cost
            ' percent, profit, profit percent, VAT flag. That is 17 cells, matching the header
            ' span.
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<tr bgColor=""" & RowBGColor & """>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Counter.ToString & ")</td>")

            If Not IsDBNull(dtTable.Rows(loop1).Item("ProductCode")) Then
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""left"" class=""" & SmallFont & """>" & WebUtility.HtmlEncode(dtTable.Rows(loop1).Item("ProductCode").ToString()) & "</td>")
            Else
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""left"" class=""" & SmallFont & """>" & "-" & "</td>")
            End If

            Dim SetMarker As String
            ' A negative set type adds two asterisks to the name. The marker goes on before
            ' encoding and only when ProductName is present, not on OtherFoodName.
            If dtTable.Rows(loop1).Item("ProductSettype") < 0 Then SetMarker = "**" Else SetMarker = ""

            ' The name falls back from ProductName to OtherFoodName, then to a dash.
            If Not IsDBNull(dtTable.Rows(loop1).Item("ProductName")) Then
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""left"" class=""" & SmallFont & """>" & WebUtility.HtmlEncode(dtTable.Rows(loop1).Item("ProductName").ToString() & SetMarker) & "</td>")
            Else
                If Not IsDBNull(dtTable.Rows(loop1).Item("OtherFoodName")) Then
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""left"" class=""" & SmallFont & """>" & WebUtility.HtmlEncode(dtTable.Rows(loop1).Item("OtherFoodName").ToString()) & "</td>")
                Else
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""left"" class=""" & SmallFont & """>" & "-" & "</td>")
                End If
            End If

            ' Unit retail price is line retail divided by quantity, e.g. 45.00 / 3 = 15.00. A zero
            ' quantity or a null in either column shows a dash.
            If Not IsDBNull(dtTable.Rows(loop1).Item("Amount")) And Not IsDBNull(dtTable.Rows(loop1).Item("TotalRetailPrice")) Then
                If dtTable.Rows(loop1).Item("Amount") <> 0 Then
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(dtTable.Rows(loop1).Item("TotalRetailPrice") / dtTable.Rows(loop1).Item("Amount"), "##,##0.00") & "</td>")
                Else
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "-" & "</td>")
                End If
            Else
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "-" & "</td>")
            End If


            ' Quantity and its share of total quantity; the quantity is added to both the
            ' department and the grand quantity totals.
            If Not IsDBNull(dtTable.Rows(loop1).Item("Amount")) Then
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(dtTable.Rows(loop1).Item("Amount"), "##,##0.0") & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(((dtTable.Rows(loop1).Item("Amount")) / SumTotalAmount * 100), "##,##0.00") & "%" & "</td>")
                SubTotalAmount = SubTotalAmount + dtTable.Rows(loop1).Item("Amount")
                GrandTotalAmount = GrandTotalAmount + dtTable.Rows(loop1).Item("Amount")
            Else
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "-" & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "-" & "</td>")
            End If

            ' Retail 

            If Not IsDBNull(dtTable.Rows(loop1).Item("TotalRetailPrice")) Then ' Total Selling Price
                ' Retail is added to department and grand retail. Its share is taken against the
                ' first-pass retail total.
                SubTotalRetailPrice = SubTotalRetailPrice + dtTable.Rows(loop1).Item("TotalRetailPrice")
                GrandTotalRetail = GrandTotalRetail + dtTable.Rows(loop1).Item("TotalRetailPrice")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(dtTable.Rows(loop1).Item("TotalRetailPrice"), "##,##0.00") & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((dtTable.Rows(loop1).Item("TotalRetailPrice") / GrandTotalRetailPrice * 100), "##,##0.00") & "%" & "</td>")
            Else
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "0.00" & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "0.00%" & "</td>")
            End If

            ' Adding Member Discount & Staff Discount
            TempAmt = 0
            ' Null discount columns are skipped. These sums only feed TempAmt and the
            ' DiscountTotal buckets; TempAmt is overwritten below, so the discount cell does not
            ' depend on them.
            If Not IsDBNull(dtTable.Rows(loop1).Item("MemberDiscount")) Then
                TempAmt = TempAmt + dtTable.Rows(loop1).Item("MemberDiscount")
                DiscountTotal(2) = DiscountTotal(2) + dtTable.Rows(loop1).Item("MemberDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(loop1).Item("StaffDiscount")) Then
                TempAmt = TempAmt + dtTable.Rows(loop1).Item("StaffDiscount")
                DiscountTotal(3) = DiscountTotal(3) + dtTable.Rows(loop1).Item("StaffDiscount")
            End If

            ' Adding Coupon Discount
            If Not IsDBNull(dtTable.Rows(loop1).Item("CouponDiscount")) Then
                TempAmt = TempAmt + dtTable.Rows(loop1).Item("CouponDiscount")
                DiscountTotal(4) = DiscountTotal(4) + dtTable.Rows(loop1).Item("CouponDiscount")
            End If

            ' Adding Other Precent Discount
            If Not IsDBNull(dtTable.Rows(loop1).Item("OtherPercentDiscount")) Then
                TempAmt = TempAmt + dtTable.Rows(loop1).Item("OtherPercentDiscount")
                DiscountTotal(6) = DiscountTotal(6) + dtTable.Rows(loop1).Item("OtherPercentDiscount")
            End If

            ' Adding Each each product other discount
            If Not IsDBNull(dtTable.Rows(loop1).Item("EachProductOtherDiscount")) Then
                TempAmt = TempAmt + dtTable.Rows(loop1).Item("EachProductOtherDiscount")
                DiscountTotal(6) = DiscountTotal(6) + dtTable.Rows(loop1).Item("EachProductOtherDiscount")
            End If

            ' Adding Voucher Discount
            If Not IsDBNull(dtTable.Rows(loop1).Item("VoucherDiscount")) Then
                TempAmt = TempAmt + dtTable.Rows(loop1).Item("VoucherDiscount")
                DiscountTotal(5) = DiscountTotal(5) + dtTable.Rows(loop1).Item("VoucherDiscount")
            End If

            ' Adding Price Promotion Discount
            If Not IsDBNull(dtTable.Rows(loop1).Item("PricePromotionDiscount")) Then
                TempAmt = TempAmt + dtTable.Rows(loop1).Item("PricePromotionDiscount")
                DiscountTotal(1) = DiscountTotal(1) + dtTable.Rows(loop1).Item("PricePromotionDiscount")
            End If

            ' Instead of Summing all Discount value, we just check the Difference between TotalSaleAmount and SalePrice
            TempAmt = dtTable.Rows(loop1).Item("TotalRetailPrice") - dtTable.Rows(loop1).Item("SalePrice")
            ' The discount is retail minus sale price, e.g. 50.00 - 42.50 = 7.50, and goes into
            ' department and grand discount totals. A sale price above retail makes it negative.
            SubTotalDiscount = SubTotalDiscount + TempAmt
            GrandTotalDiscount = GrandTotalDiscount + TempAmt

            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(TempAmt, "##,##0.00") & "</td>")

            ' Netsales(2)
            If Not IsDBNull(dtTable.Rows(loop1).Item("SalePrice")) Then
                ' The sale price share uses SumTotalDiscount, the first-pass sale total. temp1
                ' keeps the sale price for the profit cells.
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(dtTable.Rows(loop1).Item("SalePrice"), "##,##0.00") & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((dtTable.Rows(loop1).Item("SalePrice") * 100 / SumTotalDiscount), "##,##0.00") & "%" & "</td>")
                SubTotalSalePrice = SubTotalSalePrice + dtTable.Rows(loop1).Item("SalePrice")
                GrandTotalSalePrice = GrandTotalSalePrice + dtTable.Rows(loop1).Item("SalePrice")
                temp1 = dtTable.Rows(loop1).Item("SalePrice")
            Else
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "0.00" & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "-" & "</td>")
            End If

            Dim vatTypeTxt As String
            ' The VAT flag is N for 0, V for 1 and E for any other value, shown in the last cell.
            If dtTable.Rows(loop1).Item("VATType") = 0 Then
                vatTypeTxt = "N"
            ElseIf dtTable.Rows(loop1).Item("VATType") = 1 Then
                vatTypeTxt = "V"
            Else
                vatTypeTxt = "E"
            End If

            ' Production Cost
            If Not IsDBNull(dtTable.Rows(loop1).Item("CostPerUnit")) Then

                ' In mode -1 no links are drawn: unit cost is CostPerUnit and line cost is
                ' CostPerUnit × Amount.
                If costingType = -1 Then
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(dtTable.Rows(loop1).Item("CostPerUnit"), "##,##0.00") & "</td>")
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(dtTable.Rows(loop1).Item("CostPerUnit") * dtTable.Rows(loop1).Item("Amount"), "##,##0.00") & "</td>")
                Else
                    ''for composite Product
                    If dtTable.Rows(loop1).Item("ProductSetType") = 6 Or dtTable.Rows(loop1).Item("ProductSetType") = 7 Then
                        ' For set types 6 and 7, the unit cost shown is the line cost divided by
                        ' quantity; for example, 12.00 over 3 gives 4.00. A zero quantity shows a dash.
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & If(dtTable.Rows(loop1).Item("Amount") <> 0, Format(dtTable.Rows(loop1).Item("CostPerUnit") / dtTable.Rows(loop1).Item("Amount"), "##,##0.00"), "-") & "</td>")
                    Else
                        ' Other set types link the unit cost to a product details pop-up. Dates
                        ' are percent-encoded, with a null date sent as empty. Any single quote
                        ' gets a backslash because the URL sits inside a single-quoted JavaScript
                        ' string.
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "<a class=""" & SmallFont & """ href=""JavaScript: newWindow = window.open(" & "'../Inventory/product_details.aspx?ProductID=" & dtTable.Rows(loop1).Item("ProductID").ToString & "&PMonthYearDate_Month=" & SelMonth.ToString & "&PMonthYearDate_Year=" & SelYear.ToString & "&StartDate=" & Replace(Uri.EscapeDataString(If(StartDate, "")), "'", "\'") & "&EndDate=" & Replace(Uri.EscapeDataString(If(EndDate, "")), "'", "\'") & "&ProductLevelID=" & ShopID.ToString & "&ProductSetType=" & dtTable.Rows(loop1).Item("ProductSetType").ToString & "'" & ", '', 'width=1000,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format(dtTable.Rows(loop1).Item("CostPerUnit"), "##,##0.00") & "</a>" & "</td>")
                    End If

                    If dtTable.Rows(loop1).Item("ProductSetType") = 6 Or dtTable.Rows(loop1).Item("ProductSetType") = 7 Then
                        ' For set types 6 and 7 the line cost, which is CostPerUnit itself, links
                        ' to a flexible product details pop-up with the same query values. Other
                        ' set types show CostPerUnit × Amount without a link.
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "<a class=""" & SmallFont & """ href=""JavaScript: newWindow = window.open(" & "'../Inventory/productflexible_details.aspx?ProductID=" & dtTable.Rows(loop1).Item("ProductID").ToString & "&PMonthYearDate_Month=" & SelMonth.ToString & "&PMonthYearDate_Year=" & SelYear.ToString & "&StartDate=" & Replace(Uri.EscapeDataString(If(StartDate, "")), "'", "\'") & "&EndDate=" & Replace(Uri.EscapeDataString(If(EndDate, "")), "'", "\'") & "&ProductLevelID=" & ShopID.ToString & "&ProductSetType=" & dtTable.Rows(loop1).Item("ProductSetType").ToString & "'" & ", '', 'width=1000,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & Format(dtTable.Rows(loop1).Item("CostPerUnit"), "##,##0.00") & "</a>" & "</td>")
                    Else
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(dtTable.Rows(loop1).Item("CostPerUnit") * dtTable.Rows(loop1).Item("Amount"), "##,##0.00") & "</td>")
                    End If
                End If
                ' Cost percent is line cost over sale price: 2.50 × 4 = 10.00 against 20.00 gives
                ' 50.00%. A null or zero sale price shows a dash. The line cost is chosen by the
                ' same set type and costing mode rule as the first pass.
                If Not IsDBNull(dtTable.Rows(loop1).Item("SalePrice")) Then
                    If dtTable.Rows(loop1).Item("SalePrice") <> 0 Then
                        If (dtTable.Rows(loop1).Item("ProductSetType") = 6 Or dtTable.Rows(loop1).Item("ProductSetType") = 7) And costingType <> -1 Then
                            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((dtTable.Rows(loop1).Item("CostPerUnit") * 100) / dtTable.Rows(loop1).Item("SalePrice"), "##,##0.00") & "%" & "</td>")
                        Else
                            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((dtTable.Rows(loop1).Item("CostPerUnit") * dtTable.Rows(loop1).Item("Amount") * 100) / dtTable.Rows(loop1).Item("SalePrice"), "##,##0.00") & "%" & "</td>")
                        End If
                    Else
                        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "-" & "</td>")
                    End If
                Else
                    strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "-" & "</td>")
                End If

                ' Line cost goes into the department cost, the group cost carrier and temp2. It
                ' must follow the first-pass rule, or the grand total cost would disagree with the
                ' department rows.
                If (dtTable.Rows(loop1).Item("ProductSetType") = 6 Or dtTable.Rows(loop1).Item("ProductSetType") = 7) And costingType <> -1 Then
                    SubTotalProductCost = SubTotalProductCost + dtTable.Rows(loop1).Item("CostPerUnit")
                    GrandTotalProductCostPercent = GrandTotalProductCostPercent + dtTable.Rows(loop1).Item("CostPerUnit")
                    temp2 = dtTable.Rows(loop1).Item("CostPerUnit")
                Else
                    SubTotalProductCost = SubTotalProductCost + (dtTable.Rows(loop1).Item("CostPerUnit") * dtTable.Rows(loop1).Item("Amount"))
                    GrandTotalProductCostPercent = GrandTotalProductCostPercent + (dtTable.Rows(loop1).Item("CostPerUnit") * dtTable.Rows(loop1).Item("Amount"))
                    temp2 = dtTable.Rows(loop1).Item("CostPerUnit") * dtTable.Rows(loop1).Item("Amount")
                End If

            Else
                ' A null cost fills the three cost cells with 0.00 and leaves temp2 at 0. Profit
                ' then equals the sale price and no cost is added to any total.
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "0.00" & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "0.00" & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "0.00" & "</td>")
            End If
            ' Production Profit Amount
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(temp1 - temp2, "##,##0.00") & "</td>")
            ' Production Profit Percentage
            If temp1 <> 0 Then
                ' Profit percent is (temp1 - temp2) over temp1: 20.00 - 10.00 = 10.00 shows
                ' 50.00%. A zero or null sale price shows a dash, while the profit amount above
                ' becomes minus the cost.
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(((temp1 - temp2) * 100 / temp1), "##,##0.00") & "%" & "</td>")
            Else
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & "-" & "</td>")
            End If

            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""center"" class=""" & SmallFont & """>" & vatTypeTxt & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("</tr>")


            ' This row's codes, with null as an empty string, are kept for the break test on the
            ' next row.
            Counter = Counter + 1
            If Not IsDBNull(dtTable.Rows(loop1).Item("ProductGroupCode")) Then
                prevGroup = dtTable.Rows(loop1).Item("ProductGroupCode")
            Else
                prevGroup = ""
            End If

            If Not IsDBNull(dtTable.Rows(loop1).Item("ProductDeptCode")) Then
                prevProductDept = dtTable.Rows(loop1).Item("ProductDeptCode")
            Else
                prevProductDept = ""
            End If

        Next
        ' End For For Each Row

        If dtTable.Rows.Count > 0 Then

            ' After For...Next the counter equals Rows.Count, so loop1 - 1 here is the last row,
            ' whose department and group are still open. On an empty table this block is skipped
            ' and only the closing tag is written.
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<tr bgColor=""" & RowBGColor & """>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td colspan=""4"" align=""right"" class=""" & SmallFont & """>" & "Summary for " & WebUtility.HtmlEncode(dtTable.Rows(loop1 - 1).Item("ProductDeptName").ToString()) & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalAmount, "##,##0.0") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((SubTotalAmount / SumTotalAmount * 100), "##,##0.00") & "%" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalRetailPrice, "##,##0.00") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((SubTotalRetailPrice / GrandTotalRetailPrice * 100), "##,##0.00") & "%" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalDiscount, "##,##0.00") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalSalePrice, "##,##0.00") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((SubTotalSalePrice / SumTotalDiscount * 100), "##,##0.00") & "%" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td></td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalProductCost, "##,##0.00") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((SubTotalProductCost * 100 / SubTotalSalePrice), "##,##0.00") & "%" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(SubTotalSalePrice - SubTotalProductCost, "##,##0.00") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(((SubTotalSalePrice - SubTotalProductCost) * 100 / (SubTotalSalePrice)), "##,##0.00") & "%" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td></td></tr>")

            If dtTable.Rows.Count > 0 Then
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<tr bgColor=""" & GrayBGColor & """>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td colspan=""4"" align=""right"" class=""" & SmallFont & """>" & "Summary for " & WebUtility.HtmlEncode(dtTable.Rows(loop1 - 1).Item("ProductGroupName").ToString()) & " group</td>")
                ' The last department was never carried into the group carriers, so each group
                ' figure adds its subtotal inline, e.g. quantity is TotalNetSales +
                ' SubTotalAmount. GrandTotalProductCostPercent is used alone because it already
                ' holds this department's rows.
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((TotalNetSales + SubTotalAmount), "##,##0.0") & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(((TotalNetSales + SubTotalAmount) / SumTotalAmount * 100), "##,##0.00") & "%" & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((GrandTotalNetSalesPercent + SubTotalRetailPrice), "##,##0.00") & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(((GrandTotalNetSalesPercent + SubTotalRetailPrice) / GrandTotalRetailPrice * 100), "##,##0.00") & "%" & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((SubTotalNetSales + SubTotalDiscount), "##,##0.00") & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((TotalProductCost + SubTotalSalePrice), "##,##0.00") & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(((TotalProductCost + SubTotalSalePrice) / SumTotalDiscount * 100), "##,##0.00") & "%" & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td></td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((GrandTotalProductCostPercent), "##,##0.00") & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(((GrandTotalProductCostPercent) * 100 / (TotalProductCost + SubTotalSalePrice)), "##,##0.00") & "%" & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((TotalProductCost + SubTotalSalePrice - GrandTotalProductCostPercent), "##,##0.00") & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((((TotalProductCost + SubTotalSalePrice - GrandTotalProductCostPercent) * 100) / (TotalProductCost + SubTotalSalePrice)), "##,##0.00") & "%" & "</td>")
                strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td></td></tr>")
            End If


            ''For Grand Total
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<tr bgColor=""" & RowBGColor & """>")
            ' Grand totals use the second-pass sums, except cost, which comes from the first pass.
            ' Because any null in those columns stops the first pass, the share columns read
            ' 100.00% whenever the totals are non-zero.
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td colspan=""4"" align=""right"" class=""" & SmallFont & """>" & "Grand Total" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(GrandTotalAmount, "##,##0.0") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((GrandTotalAmount / SumTotalAmount * 100), "##,##0.00") & "%" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(GrandTotalRetail, "##,##0.00") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((GrandTotalRetail / GrandTotalRetailPrice * 100), "##,##0.00") & "%" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(GrandTotalDiscount, "##,##0.00") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(GrandTotalSalePrice, "##,##0.00") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format((GrandTotalSalePrice / SumTotalDiscount * 100), "##,##0.00") & "%" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td></td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(GrandTotalProductCost, "##,##0.00") & "</td>")
            ' Cost percent and profit for the whole report: sales 5,000.00 at cost 3,500.00 show
            ' 70.00%, 1,500.00 and 30.00%.
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(GrandTotalProductCost * 100 / GrandTotalSalePrice, "##,##0.00") & "%" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(GrandTotalSalePrice - GrandTotalProductCost, "##,##0.00") & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td align=""right"" class=""" & SmallFont & """>" & Format(((GrandTotalSalePrice - GrandTotalProductCost) * 100) / GrandTotalSalePrice, "##,##0.00") & "%" & "</td>")
            strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("<td></td></tr>")


        End If

        ' The closing tag is written even when the table has no rows.
        strBuilder_ForEachRowHTML = strBuilder_ForEachRowHTML.Append("</table>")

        ' The markup reaches the caller through outString, and grandTotal receives the report's
        ' total sale price.
        outString = strBuilder_ForEachRowHTML.ToString()
        grandTotal = GrandTotalSalePrice
        Return strOutput
    End Function
#End Region

End Class
