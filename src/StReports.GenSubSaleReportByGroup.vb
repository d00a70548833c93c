' Builds one grey "Sub Total" HTML table row as a string from totals and per-column arrays that
' the caller has already computed. The connection argument is never read. Cells run in a fixed
' order: bill and customer counts, one cell per ColumnData row, the amount, discount, service and
' VAT figures, two averages, one cell per pay type with a credit card breakdown after pay type 2,
' then the payment total, the difference and an optional prepaid column. Each array is read by the
' row index of its matching table.
Imports POSMySQL.Utilities
Imports BackOfficeClass
Imports CostingClassMySQL5

Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

Partial Public Class StReports

    Public Function GenSubSaleReportByGroup(ByVal HavePrepaidDiscount As Boolean, ByVal DisplayVATType As String, ByVal ColumnData As DataTable, ByVal PayTypeList As DataTable, ByVal SumSubSaleGroup() As Double, ByVal SumSubPayment() As Double, ByVal SumSubPaymentDiscount() As Double, ByVal CCTypeList As DataTable, ByVal SumSubCCType() As Double, ByVal SubTotalBill As Double, ByVal SubTotalCustomer As Double, ByVal SubTotalServiceCharge As Double, ByVal SubTotalServiceChargeVAT As Double, ByVal SubTotalAmount As Double, ByVal SubTotalDiscount As Double, ByVal SubTotalSale As Double, ByVal SubTotalVatable As Double, ByVal SubTotalVAT As Double, ByVal SubPayment As Double, ByVal objCnn As MySqlConnection) As String
        Dim msg As New System.Text.StringBuilder, i As Integer, J As Integer, tmp As String, SubNetSale As Double, PrepaidDis As Double

        PrepaidDis = 0
        msg = msg.Append("<tr bgColor=""#ebebeb"">")
        msg = msg.Append("<td align=""right"" class=""smallText"">Sub Total</td>")
        ' When the bill count is zero, this cell shows a dash, so the row keeps its columns.
        If SubTotalBill > 0 Then
            msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalBill, "##,##0") & "</td>")
        Else
            msg = msg.Append("<td align=""right"" class=""smallText"">-</td>")
        End If
        msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalCustomer, "##,##0") & "</td>")
        ' SumSubSaleGroup is read by ColumnData row position, so it must hold at least
        ' ColumnData.Rows.Count entries in the same order as the group columns.
        For i = 0 To (ColumnData.Rows.Count - 1)
            If SumSubSaleGroup(i) <> 0 Then
                msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SumSubSaleGroup(i), "##,##0.00") & "</td>")
            Else
                msg = msg.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
            End If
        Next
        ' The first amount cell adds the discount back onto the amount, so the row reads gross,
        ' discount, net. For example, 900 plus 100 shows 1,000.00.
        msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalAmount + SubTotalDiscount, "##,##0.00") & "</td>")
        msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalDiscount, "##,##0.00") & "</td>")
        msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalAmount, "##,##0.00") & "</td>")
        msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalServiceCharge, "##,##0.00") & "</td>")
        msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalSale, "##,##0.00") & "</td>")
        ' With "E" the vatable figure is shown as passed. Otherwise the VAT is taken out of it, so
        ' 1,070 with 70 VAT shows 1,000.00.
        If DisplayVATType = "E" Then
            msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalVatable, "##,##0.00") & "</td>")
        Else
            msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalVatable - SubTotalVAT, "##,##0.00") & "</td>")
        End If
        msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalVAT, "##,##0.00") & "</td>")
        ' Only type "E" emits the sale-plus-VAT cell, so rows of other types have one cell fewer.
        ' SubNetSale is the figure that payments are compared against below.
        If DisplayVATType = "E" Then
            msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalSale + SubTotalVAT, "##,##0.00") & "</td>")
            SubNetSale = SubTotalSale + SubTotalVAT
        Else
            SubNetSale = SubTotalSale
        End If
        ' Both averages divide SubTotalSale, not SubNetSale, and show a dash instead of dividing
        ' by zero.
        msg = msg.Append("<td align=""right"" class=""smallText"">" & If(SubTotalCustomer <> 0, Format(SubTotalSale / SubTotalCustomer, "##,##0.00"), "-") & "</td>")
        msg = msg.Append("<td align=""right"" class=""smallText"">" & If(SubTotalBill <> 0, Format(SubTotalSale / SubTotalBill, "##,##0.00"), "-") & "</td>")
        For i = 0 To (PayTypeList.Rows.Count - 1)
            ' A positive pay-type discount is appended after a slash, as in "500.00/20.00". It is
            ' only shown when that payment is nonzero, but it is always added to PrepaidDis.
            If SumSubPaymentDiscount(i) > 0 Then
                tmp = "/" & Format(SumSubPaymentDiscount(i), "##,##0.00")
            Else
                tmp = ""
            End If
            PrepaidDis += SumSubPaymentDiscount(i)
            If SumSubPayment(i) = 0 Then
                msg = msg.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
            Else
                msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SumSubPayment(i), "##,##0.00") & tmp & "</td>")
            End If
            ' Straight after pay type 2, one cell per CCTypeList row is emitted. SumSubCCType is
            ' read by that row index.
            If PayTypeList.Rows(i).Item("PayTypeID") = 2 Then
                For J = 0 To CCTypeList.Rows.Count - 1
                    If SumSubCCType(J) = 0 Then
                        msg = msg.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
                    Else
                        msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SumSubCCType(J), "##,##0.00") & "</td>")
                    End If
                Next
            End If
        Next
        msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubPayment, "##,##0.00") & "</td>")
        ' Both sides are rounded to two places so that sub-cent leftovers don't show as a
        ' difference. The shown value is payment minus net sale, so 1,000.00 against 1,070.00
        ' gives -70.00.
        If System.Math.Round(SubNetSale, 2) - System.Math.Round(SubPayment, 2) <> 0 Then
            msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubPayment - SubNetSale, "##,##0.00") & "</td>")
        Else
            msg = msg.Append("<td align=""right"" class=""smallText"">" & "-" & "</td>")
        End If
        ' This column takes the sum of every pay-type discount off the payment total.
        If HavePrepaidDiscount Then
            msg = msg.Append("<td align=""right"" class=""smallText"">" & Format(SubPayment - PrepaidDis, "##,##0.00") & "</td>")

        End If

        msg = msg.Append("</tr>")

        Return msg.ToString
    End Function

End Class
