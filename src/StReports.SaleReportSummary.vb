Imports POSMySQL.POSControl
Imports BackOfficeClass.Configuration
Imports MySql.Data.MySqlClient


Partial Public Class StReports

    ''' <summary>
    ''' Builds the HTML payment-summary section of a sale report and returns it as one string, and
    ''' also sets FinalSaleAmount through ByRef to the after-VAT sale total plus any credit money
    ''' sold. It works from the caller's pre-aggregated PaymentResult and PayByCreditMoney tables.
    ''' It renders one row per payment type with VAT, share, discount and net-share columns, then a
    ''' totals row and, when a stored preference is set, an amount-difference row and a
    ''' prepaid-exclusion row, followed by a credit-money block. When ShowStatistics is set it adds
    ''' side-by-side tables: discounts from DiscountArray, and customer, bill and void figures
    ''' queried with shared shop and time filters. Later rows depend on totals built in earlier
    ''' loops, so the order of the passes over PaymentResult matters.
    ''' </summary>
    Public Function SaleReportSummary(ByRef FinalSaleAmount As Double, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                            ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, _
                            ByVal grandTotalVAT As Double, ByVal grandTotalAfterVAT As Double, ByVal grandTotalVoid As Double, _
                            ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, _
                            ByVal DiscountArray() As Double, ByVal ShowStatistics As Boolean, ByVal VATDisplay As Boolean, _
                            ByVal StartTime As String, ByVal EndTime As String, ByVal objCnn As MySqlConnection) As String

        Dim i As Integer
        ' Starts as the sum of TotalPay over rows with IsSale = 1, used for the prepaid-exclusion
        ' row. After the payment table is closed it is overwritten with grandTotalAfterVAT and
        ' becomes the base for every discount percentage.
        Dim GrandTotalEC As Double = 0
        Dim SummaryOutput As String = ""
        Dim PayTypeName As String
        Dim CreditMoneyBackOffice As Double
        Dim TotalCreditMoney As Double
        Dim TotalVATColspan As String
        ' Sums TotalVAT over payment rows whose IsVAT is not 1. It only grows when VATDisplay is
        ' on, and it is subtracted from grandTotalVAT in the prepaid-exclusion and credit-money
        ' total rows.
        Dim CreditVAT As Double = 0
        Dim PayTypeStatus As String
        Dim GrandTotalPay As Double = 0
        ' Sum of TotalPayDiscount over every payment row, built during the rendering pass and
        ' shown in the totals row.
        Dim GrandTotalPayDiscount As Double
        Dim blnHaveDiscount As Boolean
        ' Difference between the payment total and the caller's after-VAT total, measured in whole
        ' cents so that floating-point residue does not count as a difference.
        Dim TotalAmountDiff As Double
        Dim objPrefer As CPreferences
        Dim PreferenceResult As DataTable
        Dim objResult As DataTable
        Dim UsedBill, VoidedBill, TotalCustomer As Double
        Dim TransactionQty As DataTable
        Dim TransactionResult As DataTable
        Dim SQL As String
        Dim VATFilterResult As DataTable
        Dim CompanyVAT As Double = 0
        ' Despite its name, this holds the net amount (TotalPay minus TotalPayDiscount) summed
        ' over every payment row. It is the denominator of the second % column.
        Dim TotalCreditMoneyAmount As Double

        ' Reads the shop's VAT rate. If there is no profile row or the value is null, the rate
        ' stays 0, and the per-row credit-money VAT below then works out to 0.00.
        VATFilterResult = objDB.List("SELECT CompanyVAT FROM CompanyProfile WHERE CompanyID=" & ShopID.ToString, objCnn)
        If VATFilterResult.Rows.Count > 0 Then
            If Not IsDBNull(VATFilterResult.Rows(0)("CompanyVAT")) Then
                CompanyVAT = VATFilterResult.Rows(0)("CompanyVAT")
            Else
                CompanyVAT = 0
            End If
        End If

        ' First pass: all totals must be known before any row is rendered. Each row's percentages
        ' divide by GrandTotalPay and TotalCreditMoneyAmount, and whether any row has a discount
        ' decides how many columns the header gets.
        blnHaveDiscount = False
        TotalCreditMoneyAmount = 0
        For i = 0 To PaymentResult.Rows.Count - 1
            GrandTotalPay = GrandTotalPay + PaymentResult.Rows(i).Item("TotalPay")
            TotalCreditMoneyAmount = TotalCreditMoneyAmount + (PaymentResult.Rows(i).Item("TotalPay") - PaymentResult.Rows(i).Item("TotalPayDiscount"))
            ' Only a strictly positive discount on some row turns on the three extra discount
            ' columns. Zero or negative discounts leave the table at its base width.
            If PaymentResult.Rows(i).Item("TotalPayDiscount") > 0 Then blnHaveDiscount = True
        Next
        ' The header span must match the column count. The base is Payment Type, Amount and % (3);
        ' VAT adds 1; discounts add Disc, Actual and % (3). With VAT shown and a discount present
        ' this gives 1+1+1+1+3 = 7.
        If Not VATDisplay Then
            If blnHaveDiscount Then
                TotalVATColspan = "6"
            Else
                TotalVATColspan = "3"
            End If
        Else
            TotalVATColspan = If(blnHaveDiscount, "7", "4")
        End If
        ' Opens the payment table, which stays open through the credit-money rows and is closed
        ' after that block.
        SummaryOutput = SummaryOutput & "<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"

        SummaryOutput = SummaryOutput & "<tr bgColor=""" & AdminBGColor & """>"
        SummaryOutput = SummaryOutput & "<td colspan=""" & TotalVATColspan.ToString & """ align=""center"" class=""tdHeader"">Payment Summary</td>"
        SummaryOutput = SummaryOutput & "</tr>"
        SummaryOutput = SummaryOutput & "<tr bgColor=""" & AdminBGColor & """>"

        SummaryOutput = SummaryOutput & "<td align=""center"" class=""tdHeader"">Payment Type</td>"
        If VATDisplay Then SummaryOutput = SummaryOutput & "<td align=""center"" class=""tdHeader"">VAT</td>"
        SummaryOutput = SummaryOutput & "<td align=""center"" class=""tdHeader"">Amount</td>"
        SummaryOutput = SummaryOutput & "<td align=""center"" class=""tdHeader"">%</td>"
        If blnHaveDiscount Then
            SummaryOutput = SummaryOutput & "<td align=""center"" class=""tdHeader"">Disc</td>"
            SummaryOutput = SummaryOutput & "<td align=""center"" class=""tdHeader"">Actual</td>"
            SummaryOutput = SummaryOutput & "<td align=""center"" class=""tdHeader"">%</td>"
        End If
        SummaryOutput = SummaryOutput & "</tr>"

        GrandTotalPayDiscount = 0
        ' Second pass renders one row per payment type and accumulates GrandTotalEC and
        ' GrandTotalPayDiscount as it goes.
        For i = 0 To PaymentResult.Rows.Count - 1
            ' Only rows with IsSale = 1 add to GrandTotalEC. Both branches set the same CSS class,
            ' so the flag changes the totals and not the styling.
            If PaymentResult.Rows(i).Item("IsSale") = 1 Then
                GrandTotalEC = GrandTotalEC + PaymentResult.Rows(i).Item("TotalPay")
                PayTypeStatus = "smallText"
            Else
                PayTypeStatus = "smallText"
            End If
            GrandTotalPayDiscount = GrandTotalPayDiscount + PaymentResult.Rows(i).Item("TotalPayDiscount")

            SummaryOutput = SummaryOutput & "<tr>"
            'if Restaurant
            If ShopID = 0 Then
                ' With ShopID 0 every payment type is shown as plain text with no popup link. Link
                ' building is done only for a specific shop.
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """>" & PaymentResult.Rows(i).Item("PayTypeName") & "</td>"
            Else
                ' Tested before the single-ID branches; those IDs (2, 5, 3, 9) are all below 10
                ' and not 7, so the branches never overlap. For example, PayTypeID 12 with
                ' IsOtherReceipt 0 and IsSale 1 gets the coupon/voucher link, while PayTypeID 12
                ' with IsSale 0 falls to the plain-name branch. Single quotes in the dates are
                ' backslash-escaped because the URL sits inside a JavaScript single-quoted string.
                If PaymentResult.Rows(i).Item("PayTypeID") = 7 Or _
                    (PaymentResult.Rows(i).Item("PayTypeID") >= 10 And PaymentResult.Rows(i).Item("IsOtherReceipt") = 0 And PaymentResult.Rows(i).Item("IsSale") = 1) Then
                    ' 7 = Predeposit Sale >9 No Sale Case (If  <> 9, Sale Case -> Credit Money)
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """><a class=""" & PayTypeStatus & """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" & _
                                    PaymentResult.Rows(i).Item("PayTypeID").ToString & _
                                    "&ShopID=" & ShopID.ToString & _
                                    "&StartDate=" & Replace(StartDate, "'", "\'") & _
                                    "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                    "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                    PaymentResult.Rows(i).Item("PayTypeName") & "</a></td>"
                ElseIf PaymentResult.Rows(i).Item("PayTypeID") = 2 Then 'Credit Card
                    ' The credit-card drill-down receives ViewOption=0 plus the shop and dates but
                    ' no PayTypeID, and it opens a wider window than the coupon/voucher popup.
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """><a class=""" & PayTypeStatus & """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0" & _
                                    "&ShopID=" & ShopID.ToString & _
                                    "&StartDate=" & Replace(StartDate, "'", "\'") & _
                                    "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                    "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                    PaymentResult.Rows(i).Item("PayTypeName") & "</a></td>"
                ElseIf PaymentResult.Rows(i).Item("PayTypeID") = 5 Then 'Credit Money
                    ' Credit money, coupon and prepaid card rows share one report page with
                    ' ViewOption=1; only the fixed PayTypeID in the URL differs between them.
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """><a class=""" & PayTypeStatus & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5" & _
                                    "&ShopID=" & ShopID.ToString & _
                                    "&StartDate=" & Replace(StartDate, "'", "\'") & _
                                    "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                    "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                    PaymentResult.Rows(i).Item("PayTypeName") & "</a></td>"
                ElseIf PaymentResult.Rows(i).Item("PayTypeID") = 3 Then 'Coupon
                    ' Same page as the credit-money link, with PayTypeID fixed at 3.
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """><a class=""" & PayTypeStatus & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3" & _
                                    "&ShopID=" & ShopID.ToString & _
                                    "&StartDate=" & Replace(StartDate, "'", "\'") & _
                                    "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                    "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                    PaymentResult.Rows(i).Item("PayTypeName") & "</a></td>"
                ElseIf PaymentResult.Rows(i).Item("PayTypeID") = 9 Then 'Prepaid Card
                    ' Same page again, with PayTypeID fixed at 9.
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """><a class=""" & PayTypeStatus & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9" & _
                                    "&ShopID=" & ShopID.ToString & _
                                    "&StartDate=" & Replace(StartDate, "'", "\'") & _
                                    "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                    "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & _
                                    PaymentResult.Rows(i).Item("PayTypeName") & "</a></td>"
                Else
                    ' Any other PayTypeID is shown as plain text without a drill-down.
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """>" & PaymentResult.Rows(i).Item("PayTypeName") & "</td>"
                End If
            End If
            If VATDisplay Then
                ' A row with IsVAT = 1 shows a dash and its VAT stays out of CreditVAT. Every
                ' other row shows its TotalVAT and adds it to CreditVAT.
                If PaymentResult.Rows(i).Item("IsVAT") = 1 Then ' Credit Voucher VAT = 1 , Receive Payment = 0
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """>-</td>"
                Else
                    CreditVAT = CreditVAT + PaymentResult.Rows(i).Item("TotalVAT")
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """>" & Format(PaymentResult.Rows(i).Item("TotalVAT"), "##,##0.00") & "</td>"
                End If
            End If

            ' The format "##,##0.00" adds thousands separators and two decimals, so 1234.5 prints
            ' as "1,234.50".
            SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(PaymentResult.Rows(i).Item("TotalPay"), "##,##0.00") & "</td>"
            ' Share of the gross payment total: with TotalPay 250 and GrandTotalPay 1000, this
            ' prints 25.00%.
            SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format((PaymentResult.Rows(i).Item("TotalPay") / GrandTotalPay) * 100, "##,##0.00") & "%</td>"
            If blnHaveDiscount Then
                ' A dash fills the Disc cell for rows without a positive discount, so every row
                ' keeps the same number of cells as the header.
                If PaymentResult.Rows(i).Item("TotalPayDiscount") > 0 Then  ' fill discount
                    SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(PaymentResult.Rows(i).Item("TotalPayDiscount"), "##,##0.00") & "</td>"
                Else
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """>-</td>"
                End If
                ' Actual is the row's payment after its discount, for example 250 - 50 = 200.
                SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(PaymentResult.Rows(i).Item("TotalPay") - PaymentResult.Rows(i).Item("TotalPayDiscount"), "##,##0.00") & "</td>"
                ' Share of the net total: with TotalPay 250, a discount of 50 and
                ' TotalCreditMoneyAmount 800, this gives 200*100/800 = 25.00%.
                SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format((((PaymentResult.Rows(i).Item("TotalPay") - PaymentResult.Rows(i).Item("TotalPayDiscount")) * 100) / TotalCreditMoneyAmount), "##,##0.00") & "%</td>"
            End If
            SummaryOutput = SummaryOutput & "</tr>"
        Next

        PayTypeStatus = "smallText"


        ' Totals row. Its VAT cell shows the caller's grandTotalVAT rather than a sum of the row
        ' VAT cells, and both % cells are fixed at 100.00%.
        SummaryOutput = SummaryOutput & "<tr bgColor=""" & GrayBGColor & """>"
        SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """>Total Payment</td>"
        If VATDisplay Then SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(grandTotalVAT, "##,##0.00") & "</td>"

        SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(GrandTotalPay, "##,##0.00") & "</td>"
        SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">100.00%</td>"
        If blnHaveDiscount Then
            SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(GrandTotalPayDiscount, "##,##0.00") & "</td>"
            ' This equals TotalCreditMoneyAmount from the first pass, up to floating-point
            ' rounding, so the Actual % column adds up to the 100.00% shown beside it.
            SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format((GrandTotalPay - GrandTotalPayDiscount), "##,##0.00") & "</td>"
            SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">100.00%</td>"
        End If
        SummaryOutput = SummaryOutput & "</tr>"

        objPrefer = New CPreferences
        ' Preferences are read from the first row of the table returned for property 1. Only the
        ' SummaryPrepaidInSaleReport flag is used.
        PreferenceResult = objPrefer.PropertyInfo(1, objCnn)
        ' Rounding both sides to whole cents keeps floating-point noise from showing a difference.
        ' For example, 1000.004 and 1000.001 both become 100000, so the difference is 0 and no row
        ' is added.
        TotalAmountDiff = Math.Round(GrandTotalPay * 100) - Math.Round(grandTotalAfterVAT * 100)

        ' The amount-difference and prepaid-exclusion rows are added only when the preference
        ' equals 1.
        If PreferenceResult.Rows(0)("SummaryPrepaidInSaleReport") = 1 Then
            If TotalAmountDiff <> 0 Then
                SummaryOutput = SummaryOutput & "<tr>"
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """>Amount Diff</td>"
                If VATDisplay Then SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">-</td>"

                ' Shows the unrounded difference. For example, 1000.00 paid against 990.50 after
                ' VAT prints 9.50.
                SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format((GrandTotalPay - grandTotalAfterVAT), "##,##0.00") & "</td>"
                SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">-</td>"

                SummaryOutput = SummaryOutput & "</tr>"
            End If

            ' This row appears when some of the payment total came from rows whose IsSale is not
            ' 1. It shows the IsSale-only total, with the VAT of IsVAT rows taken out of
            ' grandTotalVAT.
            If GrandTotalPay <> GrandTotalEC Then
                SummaryOutput = SummaryOutput & "<tr bgColor=""#ebebeb"">"
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """>Total Payment (Not count prepaid payment)</td>"
                If VATDisplay Then SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(grandTotalVAT - CreditVAT, "##,##0.00") & "</td>"
                SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(GrandTotalEC, "##,##0.00") & "</td>"
                SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">-</td>"

                SummaryOutput = SummaryOutput & "</tr>"
            End If
        End If

        PayTypeStatus = "smallText"
        'Credit Money 
        TotalCreditMoney = 0
        ' FinalSaleAmount starts at the caller's after-VAT total. The credit-money block raises it
        ' further down only when that block has a positive total.
        FinalSaleAmount = grandTotalAfterVAT
        CreditMoneyBackOffice = 0

        If PayByCreditMoney.Rows.Count > 0 Then
            ' First loop: totals the credit money so each row below can show its share. Rows with
            ' a null TotalPay are skipped in both loops.
            For i = 0 To PayByCreditMoney.Rows.Count - 1
                If Not IsDBNull(PayByCreditMoney.Rows(i).Item("TotalPay")) Then
                    TotalCreditMoney = TotalCreditMoney + PayByCreditMoney.Rows(i).Item("TotalPay")
                End If
            Next
            For i = 0 To PayByCreditMoney.Rows.Count - 1
                ' Only rows with a TotalPay produce output. Their TotalVAT column is summed into
                ' CreditMoneyBackOffice for the summary VAT cell, separately from the per-row VAT
                ' computed from CompanyVAT.
                If Not IsDBNull(PayByCreditMoney.Rows(i).Item("TotalPay")) Then
                    ' Add Credit Money When Payment
                    CreditMoneyBackOffice = CreditMoneyBackOffice + PayByCreditMoney.Rows(i).Item("TotalVAT")
                    SummaryOutput = SummaryOutput & "<tr>"

                    ' A null PayTypeName is labelled "Back Office" in the link text.
                    If Not IsDBNull(PayByCreditMoney.Rows(i).Item("PayTypeName")) Then
                        PayTypeName = PayByCreditMoney.Rows(i).Item("PayTypeName")
                    Else : PayTypeName = "Back Office"
                    End If

                    ' The link carries the row's own PayTypeID with ViewOption=0 and passes no
                    ' ShopID, unlike the payment-row links above.
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """><a class=""" & PayTypeStatus & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=" & _
                                        PayByCreditMoney.Rows(i).Item("PayTypeID").ToString & _
                                        "&StartDate=" & Replace(StartDate, "'", "\'") & _
                                        "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                        "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Credit Money: Paid By " & PayTypeName & "</a></td>"

                    If VATDisplay Then
                        ' Takes the VAT share out of a VAT-inclusive amount as amount *
                        ' rate/(rate+100). At a rate of 7, an amount of 107 gives 107*7/107 =
                        ' 7.00.
                        SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(PayByCreditMoney.Rows(i).Item("TotalPay") * (CompanyVAT / (CompanyVAT + 100)), "##,##0.00") & "</td>"
                    End If

                    SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(PayByCreditMoney.Rows(i).Item("TotalPay"), "##,##0.00") & "</td>"
                    ' Share of the credit-money total: 300 out of a total of 1200 prints 25.00%.
                    SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format((PayByCreditMoney.Rows(i).Item("TotalPay") / TotalCreditMoney) * 100, "##,##0.00") & "%</td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
            Next

            ' The summary rows and the FinalSaleAmount increase happen only for a positive
            ' credit-money total. Otherwise FinalSaleAmount stays at grandTotalAfterVAT.
            If TotalCreditMoney > 0 Then
                SummaryOutput = SummaryOutput & "<tr bgColor=""#eeeeee"">"
                ' The summary link passes PayTypeID=-1 instead of a specific type.
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """><a class=""" & PayTypeStatus & """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=0&PayTypeID=-1&StartDate=" & _
                                    Replace(StartDate, "'", "\'") & _
                                    "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                    "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Summary Credit Money</a></td>"
                If VATDisplay Then SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(CreditMoneyBackOffice, "##,##0.00") & "</td>"

                SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(TotalCreditMoney, "##,##0.00") & "</td>"
                SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">100.00%</td>"
                SummaryOutput = SummaryOutput & "</tr>"

                'New Summary Field
                SummaryOutput = SummaryOutput & "<tr bgColor=""#ebebeb"">"
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""" & PayTypeStatus & """>Total Payment (include credit money)</td>"
                ' Combined VAT is the grand VAT plus the credit-money VAT minus the VAT of
                ' non-IsVAT payment rows. For example, 70 + 7 - 5 prints 72.00.
                If VATDisplay Then SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(grandTotalVAT + CreditMoneyBackOffice - CreditVAT, "##,##0.00") & "</td>"
                ' The gross payment total plus the credit-money total, for example 1000 + 1200 =
                ' 2,200.00.
                SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">" & Format(GrandTotalPay + TotalCreditMoney, "##,##0.00") & "</td>"
                SummaryOutput = SummaryOutput & "<td class=""" & PayTypeStatus & """ align=""right"">-</td>"

                SummaryOutput = SummaryOutput & "</tr>"
                ' The credit money sold is reported to the caller on top of the after-VAT sale
                ' total.
                FinalSaleAmount = FinalSaleAmount + TotalCreditMoney
            End If
        End If
        ' Closes the payment table opened before the header row.
        SummaryOutput = SummaryOutput & "</table>"

        ' From here on, GrandTotalEC is the base for the discount percentages. For example, a
        ' discount of 50 on an after-VAT total of 1000 shows 5.00%.
        GrandTotalEC = grandTotalAfterVAT

        ' The statistics tables sit side by side, each in its own cell of a one-row wrapper table.
        If ShowStatistics Then
            SummaryOutput = SummaryOutput & "<br><table><tr>"

            ' DiscountArray needs at least seven entries. Index 0 is the overall total, and
            ' indexes 1 to 6 are price, member, staff, coupon, voucher and other discounts. The
            ' whole discount table is left out when the total is 0.
            If DiscountArray(0) <> 0 Then
                ' Build Discount Summary Output
                SummaryOutput = SummaryOutput & "<td valign=""top"">"
                SummaryOutput = SummaryOutput & "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                SummaryOutput = SummaryOutput & "<tr>"
                SummaryOutput = SummaryOutput & "<td colspan=""3"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Discount Summary (% based on " & Format(GrandTotalEC, "##,##0.00") & ")</td>"
                SummaryOutput = SummaryOutput & "</tr>"
                SummaryOutput = SummaryOutput & "<tr>"
                SummaryOutput = SummaryOutput & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Name</td>"
                SummaryOutput = SummaryOutput & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Discount</td>"
                SummaryOutput = SummaryOutput & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>%</td>"
                SummaryOutput = SummaryOutput & "</tr>"
                ' Each category row appears only when its amount is non-zero, so empty categories
                ' add no line.
                If DiscountArray(1) <> 0 Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText"">Price Discount</td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(1), "##,##0.00") & " </td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(1) * 100 / GrandTotalEC, "##,##0.00") & "%</td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
                If DiscountArray(2) <> 0 Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText"">Member Discount</td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(2), "##,##0.00") & " </td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(2) * 100 / GrandTotalEC, "##,##0.00") & "%</td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
                If DiscountArray(3) <> 0 Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText"">Staff Discount</td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(3), "##,##0.00") & " </td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(3) * 100 / GrandTotalEC, "##,##0.00") & "%</td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
                If DiscountArray(4) <> 0 Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    ' The coupon and voucher rows link to the same page as the coupon/voucher
                    ' payment rows, using ViewOption 4 and 5 instead of a PayTypeID.
                    SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=4" & _
                                                    "&ShopID=" & ShopID.ToString & _
                                                    "&StartDate=" & Replace(StartDate, "'", "\'") & _
                                                    "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                                    "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Coupon Discount</a></td>"

                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(4), "##,##0.00") & " </td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(4) * 100 / GrandTotalEC, "##,##0.00") & "%</td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
                If DiscountArray(5) <> 0 Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText""><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=5" & _
                                                    "&ShopID=" & ShopID.ToString & _
                                                    "&StartDate=" & Replace(StartDate, "'", "\'") & _
                                                    "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                                    "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Voucher Discount</a></td>"

                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(5), "##,##0.00") & " </td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(5) * 100 / GrandTotalEC, "##,##0.00") & "%</td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
                If DiscountArray(6) <> 0 Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText"">Other Discount</td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(6), "##,##0.00") & " </td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(DiscountArray(6) * 100 / GrandTotalEC, "##,##0.00") & "%</td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
                ' The outer check already guarantees a non-zero total, so the Total Discount row
                ' appears whenever the discount table does.
                If DiscountArray(0) <> 0 Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    ' This is the one place the caller's ViewOption is used; it is passed on to
                    ' the promotion-by-product popup.
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """><a class=""smallText"" href=""JavaScript: newWindow = window.open( 'report_promotion_byproduct.aspx?ViewOption=" & ViewOption.ToString & _
                                                    "&ShopID=" & ShopID.ToString & _
                                                    "&StartDate=" & Replace(StartDate, "'", "\'") & _
                                                    "&EndDate=" & Replace(EndDate, "'", "\'") & _
                                                    "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">Total Discount</a></td>"

                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & Format(DiscountArray(0), "##,##0.00") & " </td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"" bgColor=""" & GrayBGColor & """>" & Format(DiscountArray(0) * 100 / GrandTotalEC, "##,##0.00") & "%</td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
                SummaryOutput = SummaryOutput & "</table>"

                SummaryOutput = SummaryOutput & "</td>"
            End If

            ' One filter fragment is shared by the bill, quantity and void queries, so all three
            ' see the same shop and time window. A ShopID of 0 or below adds no shop filter.
            SQL = ""
            If ShopID > 0 Then
                SQL = SQL & " AND ShopID=" & ShopID.ToString
            End If
            If StartTime <> "" Then
                ' TIME_TO_SEC compares only the time of day. A window of 08:00 to 17:00 therefore
                ' keeps bills opened within those hours on every day of the date range, and both
                ' bounds are inclusive.
                SQL = SQL & " AND ( TIME_TO_SEC(OpenTime) >= TIME_TO_SEC('" & MySqlHelper.EscapeString(StartTime) & "') )"
            End If
            If EndTime <> "" Then
                SQL = SQL & " AND ( TIME_TO_SEC(OpenTime) <= TIME_TO_SEC('" & MySqlHelper.EscapeString(EndTime) & "') )"
            End If
            ' StartDate and EndDate are concatenated without quotes, so the caller must pass them
            ' in a form MySQL accepts as-is. The range is half-open (start included, end
            ' excluded), and results come back grouped by transaction status.
            TransactionResult = objDB.List("select count(*) AS TotalBill, SUM(NoCustomer) AS TotalCustomer, TransactionStatusID from OrderTransaction where (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND DocType=8 AND ReceiptID>0 " & SQL & " GROUP BY TransactionStatusID", objCnn)

            ' Item quantity counts only status-2 transactions whose order status is not 3, with
            ' the same date and filter fragment as the bill query.
            TransactionQty = objDB.List("select SUM(Amount) AS TotalQty from DummyTran where (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND TransactionStatusID=2 AND DocType=8 AND ReceiptID>0 AND OrderStatusID<>3 " & SQL, objCnn)
            ' The counters start at zero so that the Bill Statistics check below sees zero when no
            ' bill rows come back.
            UsedBill = 0
            TotalCustomer = 0
            VoidedBill = 0
            ' Only the first row's nulls are checked before summing. An empty or null result skips
            ' the Statistics table and leaves all three counters at zero.
            If TransactionResult.Rows.Count > 0 AndAlso (Not IsDBNull(TransactionResult.Rows(0).Item("TotalBill")) And Not IsDBNull(TransactionResult.Rows(0).Item("TotalCustomer"))) Then
                For i = 0 To TransactionResult.Rows.Count - 1
                    ' Status 2 counts as used bills and adds to the customer total. Any other
                    ' status counts as voided.
                    If TransactionResult.Rows(i).Item("TransactionStatusID") = 2 Then
                        UsedBill = UsedBill + TransactionResult.Rows(i).Item("TotalBill")
                        TotalCustomer = TotalCustomer + TransactionResult.Rows(i).Item("TotalCustomer")
                    Else
                        VoidedBill = VoidedBill + TransactionResult.Rows(i).Item("TotalBill")
                    End If
                Next

                ' Statistics cell. Counts are Doubles, so they print with one decimal.
                SummaryOutput = SummaryOutput & "<td valign=""top"">"
                SummaryOutput = SummaryOutput & "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                SummaryOutput = SummaryOutput & "<tr>"
                SummaryOutput = SummaryOutput & "<td colspan=""4"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Statistics</td>"
                SummaryOutput = SummaryOutput & "</tr>"
                SummaryOutput = SummaryOutput & "<tr>"
                SummaryOutput = SummaryOutput & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """></td>"
                SummaryOutput = SummaryOutput & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>#</td>"
                SummaryOutput = SummaryOutput & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Total</td>"
                SummaryOutput = SummaryOutput & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Avg.</td>"
                SummaryOutput = SummaryOutput & "</tr>"

                SummaryOutput = SummaryOutput & "<tr>"
                SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText"">Avg Per Customer</td>"
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(TotalCustomer, "##,##0.0") & " </td>"
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(grandTotalAfterVAT, "##,##0.00") & " </td>"
                ' For example, 1000 after VAT over 40 customers gives 25.00. A customer count of
                ' zero prints a dash instead of dividing.
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & If(TotalCustomer <> 0, Format(grandTotalAfterVAT / TotalCustomer, "##,##0.00"), "-") & "</td>"
                SummaryOutput = SummaryOutput & "</tr>"
                SummaryOutput = SummaryOutput & "<tr>"
                SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText"">Avg Per Bill</td>"
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(UsedBill, "##,##0.0") & " </td>"
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(grandTotalAfterVAT, "##,##0.0") & " </td>"
                SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & If(UsedBill <> 0, Format(grandTotalAfterVAT / UsedBill, "##,##0.00"), "-") & "</td>"
                SummaryOutput = SummaryOutput & "</tr>"
                ' The items row is added only when the quantity query returned a non-null sum.
                If Not IsDBNull(TransactionQty.Rows(0).Item("totalQty")) Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText"">Avg Items Per Bill</td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(UsedBill, "##,##0.0") & " </td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(TransactionQty.Rows(0).Item("totalQty"), "##,##0.00") & " </td>"
                    ' For example, 120 items over 40 used bills gives 3.00 items per bill.
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & If(UsedBill <> 0, Format(TransactionQty.Rows(0).Item("totalQty") / UsedBill, "##,##0.00"), "-") & "</td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
                SummaryOutput = SummaryOutput & "</table>"

                SummaryOutput = SummaryOutput & "</td>"
            End If
            ' Bill Statistics appears whenever any used or voided bill was counted, independent of
            ' the discount table.
            If UsedBill > 0 Or VoidedBill > 0 Then
                SummaryOutput = SummaryOutput & "<td valign=""top"">"
                SummaryOutput = SummaryOutput & "<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                SummaryOutput = SummaryOutput & "<tr>"
                SummaryOutput = SummaryOutput & "<td colspan=""4"" align=""center"" class=""tdHeader"" bgColor=""" & AdminBGColor & """>Bill Statistics</td>"
                SummaryOutput = SummaryOutput & "</tr>"
                SummaryOutput = SummaryOutput & "<tr>"
                SummaryOutput = SummaryOutput & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """></td>"
                SummaryOutput = SummaryOutput & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>#</td>"
                SummaryOutput = SummaryOutput & "<td align=""center"" class=""smallText"" bgColor=""" & GrayBGColor & """>Amount</td>"
                SummaryOutput = SummaryOutput & "</tr>"
                If UsedBill > 0 Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText"">Used Bills</td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(UsedBill, "##,##0.0") & " </td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(grandTotalAfterVAT, "##,##0.00") & " </td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If

                If VoidedBill > 0 Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText"">Voided Bills</td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(VoidedBill, "##,##0.0") & " </td>"

                    ' When the caller passed no void total, it is computed here by summing
                    ' SalePrice over non-status-2 rows with the same filters. Because
                    ' grandTotalVoid is ByVal, only the local copy changes and the caller's value
                    ' is unaffected.
                    If grandTotalVoid = 0 And VoidedBill > 0 Then

                        objResult = objDB.List("select SUM(SalePrice) AS TransactionPrice from DummyTran a where a.receiptid>0 and a.transactionstatusid<>2 AND DocType=8 AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") " & SQL, objCnn)

                        If Not IsDBNull(objResult.Rows(0).Item("TransactionPrice")) Then
                            grandTotalVoid = objResult.Rows(0).Item("TransactionPrice")
                        End If

                    End If
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(grandTotalVoid, "##,##0.00") & " </td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
                ' The total-bills row appears only when both kinds of bill exist. Its amount is
                ' the after-VAT total plus the void total, for example 1000 + 150 = 1,150.00.
                If UsedBill > 0 And VoidedBill > 0 Then
                    SummaryOutput = SummaryOutput & "<tr>"
                    SummaryOutput = SummaryOutput & "<td align=""left"" class=""smallText"">Total Bills</td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(UsedBill + VoidedBill, "##,##0.0") & " </td>"
                    SummaryOutput = SummaryOutput & "<td align=""right"" class=""smallText"">" & Format(grandTotalAfterVAT + grandTotalVoid, "##,##0.00") & " </td>"
                    SummaryOutput = SummaryOutput & "</tr>"
                End If
            End If


            ' Closes the statistics wrapper table.
            SummaryOutput = SummaryOutput & "</table>"
            SummaryOutput = SummaryOutput & "</td>"
            SummaryOutput = SummaryOutput & "</tr></table>"


        End If

        ' Returns the accumulated HTML. FinalSaleAmount was already set before the statistics
        ' section, so the caller receives both results together.
        Return SummaryOutput

    End Function


End Class
