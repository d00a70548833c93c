Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports Enterprise.CostingMySQL5.Product
Imports BackOfficeClass
Imports System.Text
Imports POSMySQL.GlobalsUtil
Imports MySql.Data.MySqlClient.MySqlConnection

Partial Public Class StReports

    ''' <summary>
    ''' Generate sale reports by group
    ''' </summary>
    Public Function GenSaleReportByGroup(ByVal ColSpan As Integer, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ColumnData As DataTable, ByVal dtTable As DataTable, ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal CCTypeList As DataTable, ByVal CCTypeData As DataTable, ByVal VoidData As DataTable, ByVal ReportDate As String, ByVal objCnn As MySqlConnection) As String
        ' The rows of the report body build up in this StringBuilder, which is returned as one
        ' string. Only table rows are appended (transaction lines, session headers and subtotals,
        ' a spacer and the grand total row), so the caller writes the opening table tag and the
        ' column headers, and those headers must match the cell order produced here.
        Dim strReturnString As New StringBuilder

        Dim Unit As Double

        ' i walks dtTable and later the grand-total loops, j walks group columns or pay types, k
        ' walks the rows inside them, and cc walks credit card types.
        Dim i As Integer, j As Integer
        Dim k As Integer, cc As Integer

        Dim ShopName As String
        Dim ReceiptNo As String
        Dim ReceiptSuffix As String
        Dim DocumentTypeHeader As String
        Dim LinkStartDate As String
        Dim LinkEndDate As String
        Dim HyperLinkClass As String
        Dim cashRebate As String

        Dim FilterString As String
        Dim drSelectRows() As DataRow
        Dim bPayTypeFound As Boolean
        Dim drSelectVoidRows() As DataRow
        Dim drSelectCCData() As DataRow

        Dim ReceiptHeader As String

        ' These grand totals gather across the whole report. Apart from the void count and void
        ' amount, they grow only from completed transactions (TransactionStatusID 2). Voided lines
        ' still appear in the body but add nothing to these figures.
        Dim grandTotalBill As Integer = 0
        Dim grandTotalCustomer As Integer = 0
        Dim dblGrandTotalVAT As Double = 0
        Dim dblGrandTotalServiceCharge As Double = 0
        Dim dblGrandTotalServiceChargeVAT As Double = 0
        Dim dblGrandTotalNoVAT As Double = 0
        Dim dblGrandTotalAmount As Double
        Dim dblGrandTotalVATable As Double = 0
        Dim dblGrandTotalExcVAT As Double = 0
        Dim dblGrandTotalIncVAT As Double = 0
        Dim dblGrandTotalNetSale As Double = 0
        Dim dblGrandTotalDisc As Double = 0
        Dim dblGrandTotalPay As Double = 0
        Dim dblGrandTotalNoSale As Double
        Dim dblTotalPrePaidDisc As Double = 0
        Dim dblTotalNoVoid As Double = 0
        Dim dblTotalVoid As Double = 0

        ' These hold the payments of the current transaction line only. They are reset before each
        ' line's pay-type loop and take amounts whatever the transaction's status, so a voided
        ' line is still checked against its own bill amount.
        Dim dblTotalPay As Double = 0
        Dim dblTotalPayDisc As Double = 0
        Dim dblTotalPayNoSale As Double = 0

        ' These are the sum of RetailPrice and the sum of TotalDiscount over the current
        ' transaction's group rows. Both are reset before each transaction's group columns are
        ' built.
        Dim dblGroupTotalAmount As Double
        Dim dblTotalDisc As Double = 0

        ' dblBillAmount is the computed bill of the transaction line being written. It is compared
        ' with that line's payments to fill the difference column.
        Dim dblBillAmount As Double

        ' These are per-session subtotals. They are cleared at each session header and handed to
        ' GenSubSaleReportByGroup when a session ends. Only the session view (ViewOption 1 with a
        ' specific shop) resets and writes them.
        Dim dblSubTotalTransactionAmount As Double
        Dim dblSubTotalNetSale As Double
        Dim dblSubTotalBill As Double
        Dim dblSubTotalCustomer As Double
        Dim dblSubTotalDisc As Double
        Dim dblSubTotalExcVAT As Double
        Dim dblSubTotalServiceCharge As Double
        Dim dblSubTotalServiceChargeVAT As Double
        Dim dblSubTotalVAT As Double
        Dim dblSubTotalVATable As Double

        Dim bShowVoid As Boolean = False
        Dim bShowPrepaidDiscount As Boolean = False

        ' Each of these arrays has one slot per pay type or per card type. TotalPaySale,
        ' TotalPayCC and TotalPrePaid gather report-wide amounts for the grand total row. A list
        ' with no rows gives an upper bound of -1, which in VB is an empty array, so the loops
        ' over it simply do not run.
        Dim TotalPaySale(PayTypeList.Rows.Count - 1) As Double
        Dim TotalPayCC(CCTypeList.Rows.Count - 1) As Double
        Dim TotalPrePaid(PayTypeList.Rows.Count - 1) As Double

        ' These arrays are sized below with ReDim. TotalGroupGroup keeps report-wide retail per
        ' group column. TotalVAT, TotalSale, TotalCC and TotalPrePaidDisc are per-session
        ' counterparts of the group, pay-type and card totals, and they are zeroed at every
        ' session header. TotalVAT gathers the same RetailPrice units as TotalGroupGroup, limited
        ' to one session.
        Dim TotalGroupGroup() As Double
        Dim TotalVAT() As Double
        Dim TotalSale() As Double
        Dim TotalCC() As Double
        Dim TotalPrePaidDisc() As Double

        Dim SessionKeyCompareField As String

        ' Years are read through the invariant culture, so the four-digit year is the Gregorian
        ' one whatever the thread's culture is. The daily drill-down dates below depend on this.
        Dim ci As CultureInfo
        ci = CultureInfo.InvariantCulture

        For i = 0 To PayTypeList.Rows.Count - 1
            TotalPaySale(i) = 0
            TotalPrePaid(i) = 0

            ' If even one pay type has a positive PrepaidDiscountPercent, an extra column (payment
            ' net of prepaid discount) is added to every transaction line and to the grand total
            ' row.
            If PayTypeList.Rows(i).Item("PrepaidDiscountPercent") > 0 Then
                bShowPrepaidDiscount = True
            End If

        Next

        For i = 0 To CCTypeList.Rows.Count - 1
            TotalPayCC(i) = 0
        Next

        ' ReDim creates fresh arrays sized to the current lists. Their slots line up by index with
        ' the rows of ColumnData, PayTypeList and CCTypeList.
        ReDim TotalGroupGroup(ColumnData.Rows.Count - 1)

        For i = 0 To ColumnData.Rows.Count - 1
            TotalGroupGroup(i) = 0
        Next

        ReDim TotalVAT(ColumnData.Rows.Count - 1)
        ReDim TotalSale(PayTypeList.Rows.Count - 1)
        ReDim TotalCC(CCTypeList.Rows.Count - 1)
        ReDim TotalPrePaidDisc(PayTypeList.Rows.Count - 1)

        ReceiptHeader = ""

        Dim ConfigPref As New BackOfficeClass.Configuration.CPreferences

        Dim drShop As DataTable
        Dim ShopVATType As String
        Dim drFrontSystemConfig As DataTable
        Dim drDocType As DataTable

        '' Get vat type for shop
        drShop = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)
        ' ShopVATType is "V" unless an exclusive display (DisplayReceiptVATableType 2) applies.
        ' With ShopID 0 the report covers all shops, and a single non-deleted ProductLevel of type
        ' 2 switches the whole report to "E"; each row's own ShopVATType then picks the formula.
        ' For a specific shop its own row decides, and Rows(0) is read with no count check, so the
        ' shop ID must exist.
        ShopVATType = "V"
        If ShopID = 0 Then
            Dim drVATTable As DataTable

            drVATTable = objDB.List("select count(*) As TotalRecord from ProductLevel where DisplayReceiptVATableType=2 AND Deleted=0", objCnn)

            If drVATTable.Rows(0).Item("TotalRecord") > 0 Then
                ShopVATType = "E"
            End If

        ElseIf drShop.Rows(0).Item("DisplayReceiptVATableType") = 2 Then
            ShopVATType = "E"
        End If

        '' Get Front System Config
        drFrontSystemConfig = ConfigPref.PropertyInfo(1, objCnn)

        '' Get document header for reprint receipt
        drDocType = GetDocType(POSDocType.ReprintReceipt, POSDocumentType.AllDocOnline, 8, 1, objCnn)

        '' Get document type header for reprint receipt
        If drDocType.Rows.Count > 0 Then
            ' DocumentTypeHeader stays unset when no document type row or header is found. It is
            ' used as the receipt prefix for non-invoice documents outside bakery mode.
            If Not IsDBNull(drDocType.Rows(0).Item("DocumentTypeHeader")) Then
                DocumentTypeHeader = drDocType.Rows(0).Item("DocumentTypeHeader")
            End If
        End If

        ' The key starts empty, so the first row opens a transaction line. A new line opens
        ' whenever the key differs from the previous row's key. This means the rows of one
        ' transaction must be adjacent: a transaction split into two runs gets two lines, and its
        ' bills and payments are counted twice.
        Dim TransactionKeyCompareField As String
        TransactionKeyCompareField = ""

        dblBillAmount = 0

        ' Each dtTable row carries the fields of one transaction (TotalBill, ServiceCharge,
        ' TransactionVAT and so on, read from the first row of each run) together with the fields
        ' of one product group (ProductGroupCode, RetailPrice, TotalDiscount, gathered through
        ' Select).
        For i = 0 To dtTable.Rows.Count - 1
            ' Session grouping applies only in receipt view for one shop. In that mode the rows
            ' must also be ordered so that each SessionKey forms one run.
            If ViewOption = 1 And ShopID > 0 Then
                ' SessionKeyCompareField starts unset, so the first row normally opens a session
                ' header. The value is updated at the end of each iteration.
                If dtTable.Rows(i).Item("SessionKey") <> SessionKeyCompareField Then
                    Dim closeStaff As String

                    closeStaff = ""
                    If Not IsDBNull(dtTable.Rows(i).Item("CloseStaff")) Then
                        ' Staff names are HTML-encoded, so markup characters in a name show as
                        ' text inside the header cell.
                        closeStaff += " (closed by: " + System.Net.WebUtility.HtmlEncode(dtTable.Rows(i).Item("CloseStaff").ToString()) + ")"
                    Else
                        closeStaff += " (closed by: -)"
                    End If

                    If Not IsDBNull(dtTable.Rows(i).Item("RegistrationNumber")) Then
                        closeStaff += " Terminal: " + dtTable.Rows(i).Item("RegistrationNumber")
                    End If

                    ' When the session is closed, the duration shows open and close times. An open
                    ' session with a valid open time shows "N/A" as its end, and anything else
                    ' shows a dash. The closed case formats OpenSessionDateTime without a date
                    ' check, so that field is expected to be set whenever CloseSessionDateTime is
                    ' set.
                    If Not IsDBNull(dtTable.Rows(i).Item("CloseSessionDateTime")) Then
                        closeStaff += " Duration: " + Format(dtTable.Rows(i).Item("OpenSessionDateTime"), "HH:mm:ss") + " - " + Format(dtTable.Rows(i).Item("CloseSessionDateTime"), "HH:mm:ss")
                    Else
                        If IsDate(dtTable.Rows(i).Item("OpenSessionDateTime")) Then
                            closeStaff += " Duration: " + Format(dtTable.Rows(i).Item("OpenSessionDateTime"), "HH:mm:ss") + " - N/A"
                        Else
                            closeStaff += " Duration: -"
                        End If
                    End If

                    ''String Report For Open Bal
                    strReturnString = strReturnString.Append("<tr bgColor=""white"">")
                    ' The session header is a single cell spanning ColSpan columns: the opening
                    ' staff followed by the closing staff, terminal and duration text built above.
                    strReturnString = strReturnString.Append("<td colspan=""" + ColSpan.ToString + """ align=""left"" class=""smallText"">" + System.Net.WebUtility.HtmlEncode(dtTable.Rows(i).Item("OpenStaff").ToString()) + closeStaff + "</td>")

                    ' The session accumulators are cleared here, before the first transaction of
                    ' the session adds to them, so each subtotal covers exactly one run of
                    ' SessionKey.
                    For j = 0 To ColumnData.Rows.Count - 1
                        TotalVAT(j) = 0
                    Next

                    For j = 0 To PayTypeList.Rows.Count - 1
                        TotalSale(j) = 0
                        TotalPrePaidDisc(j) = 0
                    Next

                    For j = 0 To CCTypeList.Rows.Count - 1
                        TotalCC(j) = 0
                    Next

                    dblSubTotalTransactionAmount = 0
                    dblSubTotalServiceCharge = 0
                    dblSubTotalServiceChargeVAT = 0
                    dblSubTotalVAT = 0
                    dblSubTotalVATable = 0
                    dblSubTotalCustomer = 0
                    dblSubTotalNetSale = 0
                    dblSubTotalDisc = 0
                    dblSubTotalExcVAT = 0
                    dblSubTotalBill = 0
                End If
            End If

            ' The first row of each transaction produces the whole line. The label, the counts,
            ' the group columns, the totals, the payments and the voids are all written during
            ' this single pass.
            If dtTable.Rows(i).Item("TransactionKey") <> TransactionKeyCompareField Then
                ''Check Show All
                If ShopID = 0 Then
                    ' For the all-shops report the label is the shop code, and the links on this
                    ' line use the full report date range.
                    ShopName = dtTable.Rows(i).Item("ShopCode")
                    LinkStartDate = StartDate
                    LinkEndDate = EndDate
                Else
                    ' Receipt view shows a receipt number. LinkStartDate and LinkEndDate are not
                    ' set in this branch, and the links that use them (card, credit card type and
                    ' void) are written only when ViewOption is not 1.
                    If ViewOption = 1 Then
                        Dim SaleDoc As String

                        SaleDoc = ""
                        ' Invoices take the header stored on the row. Other documents take the
                        ' row's header only in bakery mode and otherwise use the reprint-receipt
                        ' header looked up earlier.
                        If dtTable.Rows(i).Item("DocType") = POSDocumentType.Sale_INV Then
                            If Not IsDBNull(dtTable.Rows(i).Item("DocumentTypeHeader")) Then
                                SaleDoc = dtTable.Rows(i).Item("DocumentTypeHeader")
                            End If
                        Else
                            If drFrontSystemConfig.Rows(0).Item("FrontSystemType") = BackOfficeClass.Configuration.FrontSystemType.Bakery_mode Then
                                If Not IsDBNull(dtTable.Rows(i).Item("DocumentTypeHeader")) Then
                                    SaleDoc = dtTable.Rows(i).Item("DocumentTypeHeader")
                                End If
                            Else
                                SaleDoc = DocumentTypeHeader
                            End If
                        End If

                        ' If any one of ReceiptID, ReceiptMonth or ReceiptYear is null, the
                        ' receipt number becomes "-", and at 609 it is written as plain text with
                        ' no detail link.
                        If IsDBNull(dtTable.Rows(i).Item("ReceiptID")) Or IsDBNull(dtTable.Rows(i).Item("ReceiptMonth")) Or IsDBNull(dtTable.Rows(i).Item("ReceiptYear")) Then
                            ReceiptNo = "-"
                        Else
                            ReceiptNo = FormatDocNumber.GetReceiptHeader(SaleDoc, dtTable.Rows(i).Item("ReceiptYear"), dtTable.Rows(i).Item("ReceiptMonth"), dtTable.Rows(i).Item("ReceiptID"))
                        End If

                        ' When DocTypeHeader is present, a second document number built from the
                        ' F-prefixed year, month and ID fields is added under the receipt number
                        ' after a line break.
                        If Not IsDBNull(dtTable.Rows(i).Item("DocTypeHeader")) Then
                            ReceiptHeader = "<br>" + FormatDocNumber.GetReceiptHeader(dtTable.Rows(i).Item("DocTypeHeader"), dtTable.Rows(i).Item("FReceiptYear"), dtTable.Rows(i).Item("FReceiptMonth"), dtTable.Rows(i).Item("FReceiptID"))
                        Else
                            ReceiptHeader = ""
                        End If

                        If ReceiptNo <> "-" Then
                            ShopName = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" + dtTable.Rows(i).Item("ComputerID").ToString + "&ShopID=" + ShopID.ToString + "&TransactionID=" + dtTable.Rows(i).Item("TransactionID").ToString + "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + ReceiptNo + "</a>" + ReceiptSuffix + ReceiptHeader
                        Else
                            ShopName = ReceiptNo + ReceiptSuffix
                        End If
                    Else
                        ' In the daily view for one shop, each transaction line is labelled with
                        ' its sale date. The class is red for any status other than 2.
                        HyperLinkClass = If(dtTable.Rows(i).Item("TransactionStatusID") = 2, "smallText", "smallRedText")
                        ' The drill-down range runs from the sale day to the following day.
                        ' DateAdd carries over month and year boundaries, so a sale on the last
                        ' day of a year gets an end date in the next year.
                        LinkStartDate = DateTimeUtil.FormatDate(Day(dtTable.Rows(i).Item("SaleDate")), Month(dtTable.Rows(i).Item("SaleDate")), CType(dtTable.Rows(i).Item("SaleDate"), DateTime).ToString("yyyy", ci))

                        Dim d As New DateTime(CType(CType(dtTable.Rows(i).Item("SaleDate"), DateTime).ToString("yyyy", ci), Integer), Month(dtTable.Rows(i).Item("SaleDate")), Day(dtTable.Rows(i).Item("SaleDate")), 0, 0, 0)
                        d = DateAdd("d", 1, d)
                        LinkEndDate = DateTimeUtil.FormatDate(Day(d), Month(d), d.ToString("yyyy", ci))
                        ' The date link opens this same report in receipt view (ViewOption=1) for
                        ' that shop and day. Every date value passes through EncodeLinkValue
                        ' because it sits inside a single-quoted JavaScript string.
                        ShopName = "<a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'report_sale_bygroup_mysql5.aspx?ViewOption=1&from=drilldown&ShopID=" + dtTable.Rows(i).Item("ShopID").ToString() + "&ReportDate=" + EncodeLinkValue(DateTimeUtil.FormatDateTime(dtTable.Rows(i).Item("SaleDate"), "DateOnly")) + "&StartDate=" + EncodeLinkValue(LinkStartDate) + "&EndDate=" + EncodeLinkValue(LinkEndDate) + "', '', 'width=1000,height=800,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + DateTimeUtil.FormatDateTime(dtTable.Rows(i).Item("SaleDate"), "DateOnly") + "</a>"
                    End If
                End If

                ' Only completed transactions add to bill, customer, VAT, VATable and
                ' service-charge totals. Any other status is drawn in red with " (Voided)"
                ' appended to the label and contributes nothing here.
                If dtTable.Rows(i).Item("TransactionStatusID") = 2 Then '' If sale is completed
                    HyperLinkClass = "smallText"
                    dblGrandTotalServiceChargeVAT = dblGrandTotalServiceChargeVAT + dtTable.Rows(i).Item("ServiceChargeVAT")

                    dblGrandTotalNoVAT = dblGrandTotalNoVAT + (dblGroupTotalAmount - dtTable.Rows(i).Item("TransactionVAT"))
                    dblGrandTotalVAT = dblGrandTotalVAT + dtTable.Rows(i).Item("TransactionVAT")

                    grandTotalCustomer = grandTotalCustomer + dtTable.Rows(i).Item("TotalCustomer")
                    dblSubTotalServiceChargeVAT = dblSubTotalServiceChargeVAT + dtTable.Rows(i).Item("ServiceChargeVAT")
                    dblSubTotalVAT = dblSubTotalVAT + dtTable.Rows(i).Item("TransactionVAT")

                    dblSubTotalCustomer = dblSubTotalCustomer + dtTable.Rows(i).Item("TotalCustomer")

                    dblSubTotalBill = dblSubTotalBill + dtTable.Rows(i).Item("TotalBill")

                    grandTotalBill = grandTotalBill + dtTable.Rows(i).Item("TotalBill")
                    ' For "V" reports VATable is summed as stored, and service charge includes its
                    ' VAT.
                    If ShopVATType = "V" Then
                        dblGrandTotalVATable = dblGrandTotalVATable + dtTable.Rows(i).Item("TransactionVATable")
                        dblSubTotalVATable = dblSubTotalVATable + dtTable.Rows(i).Item("TransactionVATable")

                        dblSubTotalServiceCharge = dblSubTotalServiceCharge + (dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT"))
                        dblGrandTotalServiceCharge = dblGrandTotalServiceCharge + (dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT"))
                    Else
                        ' For "E" reports VATable is stored net of VAT, so the grand row at 954
                        ' prints it unchanged, while "V" subtracts VAT at 957. Both therefore show
                        ' the same figure: VATable 107 with VAT 7 gives 100 either way.
                        dblGrandTotalVATable = dblGrandTotalVATable + (dtTable.Rows(i).Item("TransactionVATable") - dtTable.Rows(i).Item("TransactionVAT"))
                        dblSubTotalVATable = dblSubTotalVATable + (dtTable.Rows(i).Item("TransactionVATable") - dtTable.Rows(i).Item("TransactionVAT"))

                        ' Service-charge VAT is added only for rows whose own ShopVATType is not
                        ' 2, which keeps exclusive shops' service charge free of VAT.
                        dblSubTotalServiceCharge = dblSubTotalServiceCharge + dtTable.Rows(i).Item("ServiceCharge") + If(dtTable.Rows(i).Item("ShopVATType") <> 2, dtTable.Rows(i).Item("ServiceChargeVAT"), 0)
                        dblGrandTotalServiceCharge = dblGrandTotalServiceCharge + dtTable.Rows(i).Item("ServiceCharge") + If(dtTable.Rows(i).Item("ShopVATType") <> 2, dtTable.Rows(i).Item("ServiceChargeVAT"), 0)
                    End If
                Else
                    HyperLinkClass = "smallRedText"
                    ShopName = ShopName & " (Voided)"
                End If

                ''For element in header
                strReturnString = strReturnString.Append("<tr bgColor=""white"">")
                strReturnString = strReturnString.Append("<td align=""left"" class=""" + HyperLinkClass + """>" + ShopName + "</td>")

                ' The all-shops report has an extra shop-name column. Its link drills into that
                ' one shop with the same ViewOption, report date and range.
                If ShopID = 0 Then
                    strReturnString = strReturnString.Append("<td align=""left"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'report_sale_bygroup_mysql5.aspx?ViewOption=" + ViewOption.ToString + "&from=drilldown&ShopID=" + dtTable.Rows(i).Item("ShopID").ToString() + "&ReportDate=" + EncodeLinkValue(ReportDate) + "&StartDate=" + EncodeLinkValue(LinkStartDate) + "&EndDate=" + EncodeLinkValue(LinkEndDate) + "', '', 'width=1000,height=800,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + dtTable.Rows(i).Item("ShopName") + "</a></td>")
                End If

                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("TotalBill"), "##,##0") + "</td>")
                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("TotalCustomer"), "##,##0") + "</td>")

                ' The transaction's group sums restart at zero. They are rebuilt from its selected
                ' rows before any total or bill amount is computed.
                dblGroupTotalAmount = 0
                dblTotalDisc = 0

                ' The key is placed in single quotes inside a DataTable filter expression, so it
                ' must not itself contain a quote.
                FilterString = "TransactionKey = '" + dtTable.Rows(i).Item("TransactionKey") + "'"

                ''Get the data from Another Table
                drSelectRows = dtTable.Select(FilterString)

                ' One cell is written per ColumnData group, in ColumnData order. This order has to
                ' match the group columns of the header and the grand total row.
                For j = 0 To ColumnData.Rows.Count - 1
                    bPayTypeFound = False

                    ' Every row of the transaction whose group matches writes a cell. A group is
                    ' therefore expected at most once per transaction, because a repeat would add
                    ' a second cell and shift the columns after it.
                    For k = 0 To drSelectRows.GetUpperBound(0)
                        If ColumnData.Rows(j).Item("ProductGroupCode") = drSelectRows(k).Item("ProductGroupCode") Then

                            ' Both branches take RetailPrice, so the VAT type does not change the
                            ' group cells.
                            If ShopVATType = "V" Then
                                Unit = drSelectRows(k).Item("RetailPrice")
                            Else
                                Unit = drSelectRows(k).Item("RetailPrice")
                            End If
                            ' Retail and discount add to this line's sums for every status. The
                            ' report and session column totals take them only when the transaction
                            ' is completed. Discounts on groups missing from ColumnData are not
                            ' counted.
                            dblGroupTotalAmount = dblGroupTotalAmount + Unit

                            dblTotalDisc = dblTotalDisc + drSelectRows(k).Item("TotalDiscount")

                            If drSelectRows(k).Item("TransactionStatusID") = 2 Then
                                HyperLinkClass = "smallText"
                                TotalGroupGroup(j) += Unit
                                TotalVAT(j) += Unit
                            Else
                                HyperLinkClass = "smallRedText"
                            End If

                            ' A group present with zero retail shows a dash, the same as a group
                            ' with no row at all.
                            If Unit <> 0 Then
                                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(Unit, "##,##0.00") + "</td>")
                            Else
                                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + "-" + "</td>")
                            End If

                            bPayTypeFound = True
                        End If
                    Next

                    ' No row for this group in the transaction gives a dash, so the cell count
                    ' stays fixed.
                    If bPayTypeFound = False Then
                        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + "-" + "</td>")
                    End If
                Next

                ' In "V" reports the bill is gross retail plus service charge plus service-charge
                ' VAT minus discount.
                If ShopVATType = "V" Then
                    If dtTable.Rows(i).Item("TransactionStatusID") = 2 Then

                        dblGrandTotalNetSale += dblGroupTotalAmount - dblTotalDisc
                        dblGrandTotalDisc += dblTotalDisc
                        ' ExcVAT and IncVAT receive the same amount here, so for "V" reports the
                        ' grand difference at 1013 compares payments with this sum.
                        dblGrandTotalExcVAT = dblGrandTotalExcVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc)

                        dblSubTotalNetSale += dblGroupTotalAmount - dblTotalDisc
                        dblSubTotalDisc += dblTotalDisc
                        dblSubTotalExcVAT = dblSubTotalExcVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc)

                        dblGrandTotalIncVAT = dblGrandTotalIncVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc)
                    End If

                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblGroupTotalAmount, "##,##0.00") + "</td>")
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblTotalDisc, "##,##0.00") + "</td>")
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblGroupTotalAmount - dblTotalDisc, "##,##0.00") + "</td>")
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT"), "##,##0.00") + "</td>")
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc, "##,##0.00") + "</td>")
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("TransactionVATable") - dtTable.Rows(i).Item("TransactionVAT"), "##,##0.00") + "</td>")
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("TransactionVAT"), "##,##0.00") + "</td>")
                    ' Per-customer shows a dash when TotalCustomer is 0. Per-bill divides by
                    ' TotalBill with no such check.
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + If(dtTable.Rows(i).Item("TotalCustomer") <> 0, Format((dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc) / dtTable.Rows(i).Item("TotalCustomer"), "##,##0.00"), "-") + "</td>")
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format((dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc) / dtTable.Rows(i).Item("TotalBill"), "##,##0.00") + "</td>")

                    ' For gross 500, discount 50, service charge 40 and service-charge VAT 2.80,
                    ' the bill is 492.80.
                    dblBillAmount = dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc
                Else
                    ' In "E" reports, net sale and discount are taken the same way as in "V".
                    ' Exclusive shops then add their VAT on top of the service charge, while
                    ' inclusive shops use the "V" formula.
                    If dtTable.Rows(i).Item("TransactionStatusID") = 2 Then '' If sale is completed

                        dblGrandTotalNetSale += dblGroupTotalAmount - dblTotalDisc
                        dblGrandTotalDisc += dblTotalDisc

                        dblSubTotalNetSale += dblGroupTotalAmount - dblTotalDisc
                        dblSubTotalDisc += dblTotalDisc

                        ' For all shops, each row's ShopVATType picks the formula. A single shop
                        ' that reached this branch is itself exclusive, so it always uses the
                        ' exclusive formula.
                        If ShopID = 0 Then
                            If dtTable.Rows(i).Item("ShopVATType") = 2 Then
                                ' For gross 500, discount 50, service charge 45 and VAT 34.65,
                                ' this adds 495 to ExcVAT and 529.65 to IncVAT.
                                dblGrandTotalExcVAT = dblGrandTotalExcVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc)
                                dblSubTotalExcVAT = dblSubTotalExcVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc)

                                dblGrandTotalIncVAT = dblGrandTotalIncVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc + dtTable.Rows(i).Item("TransactionVAT"))
                            Else
                                dblGrandTotalExcVAT = dblGrandTotalExcVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc)
                                dblSubTotalExcVAT = dblSubTotalExcVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc)

                                dblGrandTotalIncVAT = dblGrandTotalIncVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc)
                            End If
                        Else
                            dblGrandTotalExcVAT = dblGrandTotalExcVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc)
                            dblSubTotalExcVAT = dblSubTotalExcVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc)

                            dblGrandTotalIncVAT = dblGrandTotalIncVAT + (dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc + dtTable.Rows(i).Item("TransactionVAT"))
                        End If
                    End If

                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblGroupTotalAmount, "##,##0.00") + "</td>")
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblTotalDisc, "##,##0.00") + "</td>")
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblGroupTotalAmount - dblTotalDisc, "##,##0.00") + "</td>")

                    ' Exclusive rows show the pre-VAT total followed by an inc-VAT total.
                    ' Inclusive rows repeat the same total in that slot. Either way every "E" line
                    ' has ten value cells, matching the extra inc-VAT cell of the grand row.
                    If dtTable.Rows(i).Item("ShopVATType") = 2 Then '' If shop is exclusive
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("ServiceCharge"), "##,##0.00") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc, "##,##0.00") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("TransactionVATable") - dtTable.Rows(i).Item("TransactionVAT"), "##,##0.00") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("TransactionVAT"), "##,##0.00") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc + dtTable.Rows(i).Item("TransactionVAT"), "##,##0.00") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + If(dtTable.Rows(i).Item("TotalCustomer") <> 0, Format((dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc) / dtTable.Rows(i).Item("TotalCustomer"), "##,##0.00"), "-") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format((dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc) / dtTable.Rows(i).Item("TotalBill"), "##,##0.00") + "</td>")

                        ' The exclusive bill includes VAT, so in the example above the payments
                        ' are checked against 529.65, while the per-customer and per-bill figures
                        ' use 495.
                        dblBillAmount = dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") - dblTotalDisc + dtTable.Rows(i).Item("TransactionVAT")
                    Else '' If shop is inclusive
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT"), "##,##0.00") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc, "##,##0.00") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("TransactionVATable") - dtTable.Rows(i).Item("TransactionVAT"), "##,##0.00") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dtTable.Rows(i).Item("TransactionVAT"), "##,##0.00") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc, "##,##0.00") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + If(dtTable.Rows(i).Item("TotalCustomer") <> 0, Format((dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc) / dtTable.Rows(i).Item("TotalCustomer"), "##,##0.00"), "-") + "</td>")
                        strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format((dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc) / dtTable.Rows(i).Item("TotalBill"), "##,##0.00") + "</td>")

                        dblBillAmount = dblGroupTotalAmount + dtTable.Rows(i).Item("ServiceCharge") + dtTable.Rows(i).Item("ServiceChargeVAT") - dblTotalDisc
                    End If
                End If

                ' The line's payment sums restart here and gather matching PayTypeData rows for
                ' every status.
                dblTotalPay = 0
                dblTotalPayNoSale = 0
                dblTotalPayDisc = 0

                ' Pay-type columns follow PayTypeList order, with the card-type columns inserted
                ' right after pay type 2. The grand row from 970 repeats exactly this order.
                For j = 0 To PayTypeList.Rows.Count - 1
                    bPayTypeFound = False

                    For k = 0 To PayTypeData.Rows.Count - 1
                        ' All of PayTypeData is scanned for each pay type. Every row matching both
                        ' the pay type and the transaction key writes a cell, so one row per pair
                        ' is expected.
                        If PayTypeData.Rows(k).Item("PayTypeID") = PayTypeList.Rows(j).Item("PayTypeID") And dtTable.Rows(i).Item("TransactionKey") = PayTypeData.Rows(k).Item("TransactionKey") Then
                            ' Completed payments feed both the report totals (TotalPaySale,
                            ' TotalPrePaid, dblGrandTotalPay) and the session totals (TotalSale,
                            ' TotalPrePaidDisc, dblSubTotalTransactionAmount).
                            If dtTable.Rows(i).Item("TransactionStatusID") = 2 Then '' If sale is completed
                                HyperLinkClass = "smallText"
                                TotalPaySale(j) += CDbl(PayTypeData.Rows(k).Item("TotalPay"))

                                TotalPrePaid(j) += CDbl(PayTypeData.Rows(k).Item("TotalPayDiscount"))

                                dblGrandTotalPay += PayTypeData.Rows(k).Item("TotalPay")

                                TotalSale(j) += CDbl(PayTypeData.Rows(k).Item("TotalPay"))
                                TotalPrePaidDisc(j) += CDbl(PayTypeData.Rows(k).Item("TotalPayDiscount"))

                                dblSubTotalTransactionAmount += CDbl(PayTypeData.Rows(k).Item("TotalPay"))
                            Else
                                HyperLinkClass = "smallRedText"
                            End If

                            ' Pay types not marked IsSale add to the line's no-sale amount
                            ' whatever the transaction status.
                            If PayTypeData.Rows(k).Item("IsSale") = 1 Then
                            Else
                                dblTotalPayNoSale += CDbl(PayTypeData.Rows(k).Item("TotalPay"))
                            End If

                            ' A payment with a prepaid discount shows as "pay/discount", for
                            ' example 500.00/25.00, and has no link.
                            If PayTypeData.Rows(k).Item("TotalPayDiscount") > 0 Then
                                strReturnString = strReturnString.Append("<td bgColor=""#ccffff"" align=""right"" class=""" + HyperLinkClass + """>" + Format(PayTypeData.Rows(k).Item("TotalPay"), "##,##0.00") + "/" + Format(PayTypeData.Rows(k).Item("TotalPayDiscount"), "##,##0.00") + "</td>")

                            Else
                                ' Outside receipt view, a card payment without discount links to
                                ' the credit card report with CCTypeID -1 for this shop and link
                                ' range.
                                If PayTypeList.Rows(j).Item("PayTypeID") = 2 And ViewOption <> 1 Then '' Check if shows credit card independently in sale report or not
                                    strReturnString = strReturnString.Append("<td bgColor=""#ccffff"" align=""right"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=-1&ShopID=" + dtTable.Rows(i).Item("ShopID").ToString() + "&StartDate=" + EncodeLinkValue(LinkStartDate) + "&EndDate=" + EncodeLinkValue(LinkEndDate) + "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + Format(PayTypeData.Rows(k).Item("TotalPay"), "##,##0.00") + "</a></td>")
                                Else
                                    strReturnString = strReturnString.Append("<td bgColor=""#ccffff"" align=""right"" class=""" + HyperLinkClass + """>" + Format(PayTypeData.Rows(k).Item("TotalPay"), "##,##0.00") + "</td>")
                                End If
                            End If

                            dblTotalPayDisc += PayTypeData.Rows(k).Item("TotalPayDiscount")
                            dblTotalPay += PayTypeData.Rows(k).Item("TotalPay")

                            bPayTypeFound = True
                        End If
                    Next

                    If bPayTypeFound = False Then
                        strReturnString = strReturnString.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">" + "-" + "</td>")
                    End If

                    ' After the card pay type, one column per card type follows. Only the first
                    ' CCTypeData row matching the transaction and card type is shown and counted.
                    If PayTypeList.Rows(j).Item("PayTypeID") = 2 Then
                        For cc = 0 To CCTypeList.Rows.Count - 1
                            FilterString = "TransactionKey = '" + dtTable.Rows(i).Item("TransactionKey") + "' AND CCTypeID=" + (CCTypeList.Rows(cc).Item("CCTypeID").ToString)

                            drSelectCCData = CCTypeData.Select(FilterString)

                            If drSelectCCData.GetUpperBound(0) >= 0 Then
                                If ViewOption <> 1 Then
                                    strReturnString = strReturnString.Append("<td bgColor=""#ffff99"" align=""right"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=" + CCTypeList.Rows(cc).Item("CCTypeID").ToString() + "&ShopID=" + dtTable.Rows(i).Item("ShopID").ToString() + "&StartDate=" + EncodeLinkValue(LinkStartDate) + "&EndDate=" + EncodeLinkValue(LinkEndDate) + "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + Format(drSelectCCData(0).Item("TotalPay"), "##,##0.00") + "</a></td>")
                                Else
                                    strReturnString = strReturnString.Append("<td bgColor=""#ffff99"" align=""right"" class=""" + HyperLinkClass + """>" + Format(drSelectCCData(0).Item("TotalPay"), "##,##0.00") + "</td>")
                                End If

                                ' Card-type totals grow only for completed transactions, even
                                ' though the amount is shown for every status.
                                If dtTable.Rows(i).Item("TransactionStatusID") = 2 Then
                                    TotalPayCC(cc) += CDbl(drSelectCCData(0).Item("TotalPay"))
                                    TotalCC(cc) += drSelectCCData(0).Item("TotalPay")
                                End If
                            Else
                                ' An empty cell keeps the card-type columns aligned when this
                                ' transaction has no payment of that type.
                                strReturnString = strReturnString.Append("<td bgColor=""#ffff99"" align=""right"" class=""" + HyperLinkClass + """></td>")
                            End If
                        Next
                    End If
                Next

                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblTotalPay, "##,##0.00") + "</td>")

                ' Both values are rounded to two decimals before comparing, so tiny floating-point
                ' remainders show as a dash. A bill of 492.80 paid with 500 shows 7.20.
                If Math.Round(dblBillAmount, 2) - Math.Round(dblTotalPay, 2) <> 0 Then
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblTotalPay - dblBillAmount, "##,##0.00") + "</td>")
                Else
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + "-" + "</td>")
                End If

                ' This column shows the payment net of prepaid discounts, for example 500 with a
                ' 25 discount shows 475.00.
                If bShowPrepaidDiscount = True Then
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblTotalPay - dblTotalPayDisc, "##,##0.00") + "</td>")
                End If

                If bShowVoid = True Then
                    If dblTotalPayNoSale > 0 Then
                        strReturnString = strReturnString.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" + HyperLinkClass + """>" + Format(dblTotalPayNoSale, "##,##0.00") + "</td>")
                    Else
                        strReturnString = strReturnString.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" + HyperLinkClass + """>" + "-" + "</td>")
                    End If

                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(dblTotalPay - dblTotalPayNoSale, "##,##0.00") + "</td>")
                End If

                ' Void columns exist only outside receipt view. They use the first VoidData row
                ' for the transaction, and their totals are added whatever the transaction status.
                If ViewOption <> 1 Then
                    FilterString = "TransactionKey = '" + dtTable.Rows(i).Item("TransactionKey") + "'"

                    '' Get the data from Another Table
                    drSelectVoidRows = VoidData.Select(FilterString)
                    If drSelectVoidRows.GetUpperBound(0) >= 0 Then
                        strReturnString = strReturnString.Append("<td bgColor=""#ffdab9"" align=""right"" class=""" + HyperLinkClass + """>" + Format(drSelectVoidRows(0).Item("NoVoid"), "##,##0") + "</td>")
                        strReturnString = strReturnString.Append("<td bgColor=""#ffdab9"" align=""right"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'report_void.aspx?ShopID=" + dtTable.Rows(i).Item("ShopID").ToString() + "&StartDate=" + EncodeLinkValue(LinkStartDate) + "&EndDate=" + EncodeLinkValue(LinkEndDate) + "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + Format(drSelectVoidRows(0).Item("VoidAmount"), "##,##0.00") + "</a></td>")

                        dblTotalNoVoid = dblTotalNoVoid + drSelectVoidRows(0).Item("NoVoid")
                        dblTotalVoid = dblTotalVoid + drSelectVoidRows(0).Item("VoidAmount")
                    Else
                        ' Two blank cells keep the void columns aligned when the transaction has
                        ' no void data.
                        strReturnString = strReturnString.Append("<td bgColor=""#ffdab9"" align=""center"" class=""" + HyperLinkClass + """>" + "&nbsp;" + "</td>")
                        strReturnString = strReturnString.Append("<td bgColor=""#ffdab9"" align=""center"" class=""" + HyperLinkClass + """>" + "&nbsp;" + "</td>")
                    End If
                End If

                strReturnString = strReturnString.Append("</tr>")
            End If

            ' The key of every row is stored, not only of rows that opened a line, so the later
            ' rows of the same transaction are skipped.
            TransactionKeyCompareField = dtTable.Rows(i).Item("TransactionKey")
            If ViewOption = 1 And ShopID > 0 Then
                SessionKeyCompareField = dtTable.Rows(i).Item("SessionKey")

                ' A look-ahead at the next row's SessionKey closes the session after its last
                ' transaction and writes its subtotal from the session arrays and sums.
                If i < dtTable.Rows.Count - 1 Then
                    If dtTable.Rows(i + 1).Item("SessionKey") <> SessionKeyCompareField Then
                        strReturnString = strReturnString.Append(GenSubSaleReportByGroup(bShowPrepaidDiscount, ShopVATType, ColumnData, PayTypeList, TotalVAT, TotalSale, TotalPrePaidDisc, CCTypeList, TotalCC, dblSubTotalBill, dblSubTotalCustomer, dblSubTotalServiceCharge, dblSubTotalServiceChargeVAT, dblSubTotalNetSale, dblSubTotalDisc, dblSubTotalExcVAT, dblSubTotalVATable, dblSubTotalVAT, dblSubTotalTransactionAmount, objCnn))
                    End If
                End If
            End If
        Next

        ' The last session has no following row, so its subtotal is written here. With an empty
        ' dtTable, a subtotal of zeros is still written.
        If ViewOption = 1 And ShopID > 0 Then
            strReturnString = strReturnString.Append(GenSubSaleReportByGroup(bShowPrepaidDiscount, ShopVATType, ColumnData, PayTypeList, TotalVAT, TotalSale, TotalPrePaidDisc, CCTypeList, TotalCC, dblSubTotalBill, dblSubTotalCustomer, dblSubTotalServiceCharge, dblSubTotalServiceChargeVAT, dblSubTotalNetSale, dblSubTotalDisc, dblSubTotalExcVAT, dblSubTotalVATable, dblSubTotalVAT, dblSubTotalTransactionAmount, objCnn))
        End If

        ' This is rebuilt below from the per-pay-type sale totals of pay types not marked IsSale.
        dblGrandTotalNoSale = 0

        ' A spacer row spanning ColSpan columns separates the body from the grand total row.
        strReturnString = strReturnString.Append("<tr><td height=""10px"" colspan=""" + ColSpan.ToString + """></td></tr>")
        strReturnString = strReturnString.Append("<tr bgColor=""#ebebeb"">")

        ' The label spans two columns in the all-shops report to cover the extra shop-name column.
        If ShopID = 0 Then
            strReturnString = strReturnString.Append("<td colspan=""2"" align=""right"" class=""smallText"">Grand Total</td>")
        Else
            strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">Grand Total</td>")
        End If
        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(grandTotalBill, "##,##0") + "</td>")
        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(grandTotalCustomer, "##,##0") + "</td>")

        ' Group totals come from TotalGroupGroup, which holds completed transactions only, in
        ' ColumnData order.
        For i = 0 To ColumnData.Rows.Count - 1
            strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(TotalGroupGroup(i), "##,##0.00") + "</td>")
        Next

        ' Gross is rebuilt as net plus discount. With net 450 and discount 50 it prints 500.00.
        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalNetSale + dblGrandTotalDisc, "##,##0.00") + "</td>")
        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalDisc, "##,##0.00") + "</td>")
        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalNetSale, "##,##0.00") + "</td>")
        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalServiceCharge, "##,##0.00") + "</td>")
        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalExcVAT, "##,##0.00") + "</td>")

        If ShopVATType = "E" Then
            strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalVATable, "##,##0.00") + "</td>")
        Else
            strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalVATable - dblGrandTotalVAT, "##,##0.00") + "</td>")
        End If

        ' The grand difference at 1013 uses the inc-VAT total.
        dblGrandTotalAmount = dblGrandTotalIncVAT
        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalVAT, "##,##0.00") + "</td>")

        ' The inc-VAT cell appears only for "E" reports, matching the tenth value cell of every
        ' "E" transaction line.
        If ShopVATType = "E" Then
            strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalIncVAT, "##,##0.00") + "</td>")
        End If

        ' Per-customer and per-bill use the pre-VAT total and show a dash when the divisor is
        ' zero.
        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + If(grandTotalCustomer <> 0, Format(dblGrandTotalExcVAT / grandTotalCustomer, "##,##0.00"), "-") + "</td>")
        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + If(grandTotalBill <> 0, Format(dblGrandTotalExcVAT / grandTotalBill, "##,##0.00"), "-") + "</td>")

        For i = 0 To PayTypeList.Rows.Count - 1
            ' Both branches use the same class. Pay types not marked IsSale also add their sale
            ' total to dblGrandTotalNoSale.
            If PayTypeList.Rows(i).Item("IsSale") = 1 Then
                HyperLinkClass = "smallText"

            Else
                ''Skip Other Receipt and SD
                HyperLinkClass = "smallText"
                dblGrandTotalNoSale += TotalPaySale(i)
            End If

            dblTotalPrePaidDisc += TotalPrePaid(i)

            ' A pay type with prepaid discounts gets "/discount" appended to its total, for
            ' example 1,000.00/50.00.
            If TotalPrePaid(i) > 0 Then
                cashRebate = "/" + Format(TotalPrePaid(i), "##,##0.00")
            Else
                cashRebate = ""
            End If

            ' Pay type 7, and sale pay types of 10 or above that are not other receipts, link to
            ' the coupon and voucher report. Types 2, 5 and 3 link to their own reports, and any
            ' other type is plain text. All links use the report range rather than per-line dates.
            If PayTypeList.Rows(i).Item("PayTypeID") = 7 Or (PayTypeList.Rows(i).Item("PayTypeID") >= 10 And PayTypeList.Rows(i).Item("IsSale") = 1 And PayTypeList.Rows(i).Item("IsOtherReceipt") = 0) Then

                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'coupon_voucher.aspx?ViewOption=0&PayTypeID=" + PayTypeList.Rows(i).Item("PayTypeID").ToString() + "&ShopID=" + ShopID.ToString() + "&StartDate=" + EncodeLinkValue(StartDate) + "&EndDate=" + EncodeLinkValue(EndDate) + "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + Format(TotalPaySale(i), "##,##0.00") + cashRebate + "</a></td>")
            ElseIf PayTypeList.Rows(i).Item("PayTypeID") = 2 Then
                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&CCTypeID=-1&ShopID=" + ShopID.ToString() + "&StartDate=" + EncodeLinkValue(StartDate) + "&EndDate=" + EncodeLinkValue(EndDate) + "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + Format(TotalPaySale(i), "##,##0.00") + cashRebate + "</a></td>")
            ElseIf PayTypeList.Rows(i).Item("PayTypeID") = 5 Then
                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=5&ShopID=" + ShopID.ToString() + "&StartDate=" + EncodeLinkValue(StartDate) + "&EndDate=" + EncodeLinkValue(EndDate) + "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + Format(TotalPaySale(i), "##,##0.00") + cashRebate + "</a></td>")
            ElseIf PayTypeList.Rows(i).Item("PayTypeID") = 3 Then
                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=3&ShopID=" + ShopID.ToString() + "&StartDate=" + EncodeLinkValue(StartDate) + "&EndDate=" + EncodeLinkValue(EndDate) + "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + Format(TotalPaySale(i), "##,##0.00") + cashRebate + "</a></td>")
            ElseIf PayTypeList.Rows(i).Item("PayTypeID") = PayType.Foc Then
                ' The Foc case opens the credit-money report with a fixed PayTypeID in the link.
                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'report_creditmoney.aspx?ViewOption=1&PayTypeID=9&ShopID=" + ShopID.ToString() + "&StartDate=" + EncodeLinkValue(StartDate) + "&EndDate=" + EncodeLinkValue(EndDate) + "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + Format(TotalPaySale(i), "##,##0.00") + cashRebate + "</a></td>")
            Else
                strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """>" + Format(TotalPaySale(i), "##,##0.00") + cashRebate + "</td>")
            End If

            ' Card-type totals follow pay type 2 in the same position as on each transaction line.
            If PayTypeList.Rows(i).Item("PayTypeID") = 2 Then
                For j = 0 To CCTypeList.Rows.Count - 1
                    strReturnString = strReturnString.Append("<td align=""right"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'CreditCard/CreditCard_SaleReport.aspx?ViewOption=0&" + "CCTypeID=" + CCTypeList.Rows(j).Item("CCTypeID").ToString() + "&ShopID=" + ShopID.ToString() + "&StartDate=" + EncodeLinkValue(StartDate) + "&EndDate=" + EncodeLinkValue(EndDate) + "', '', 'width=700,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + Format(TotalPayCC(j), "##,##0.00") + "</a></td>")
                Next
            End If

        Next

        strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalPay, "##,##0.00") + "</td>")

        ' The grand difference repeats the line rule: both values are rounded to two decimals, and
        ' the cell shows payments minus the inc-VAT total.
        If Math.Round(dblGrandTotalAmount, 2) - Math.Round(dblGrandTotalPay, 2) <> 0 Then
            strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalPay - dblGrandTotalAmount, "##,##0.00") + "</td>")
        Else
            strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + "-" + "</td>")
        End If

        ' The report-wide prepaid column subtracts all prepaid discounts from all completed
        ' payments.
        If bShowPrepaidDiscount = True Then
            strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalPay - dblTotalPrePaidDisc, "##,##0.00") + "</td>")
        End If

        If bShowVoid = True Then
            If dblGrandTotalNoSale > 0 Then
                strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalNoSale, "##,##0.00") + "</td>")
            Else
                strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + "-" + "</td>")
            End If

            strReturnString = strReturnString.Append("<td align=""right"" class=""smallText"">" + Format(dblGrandTotalPay - dblGrandTotalNoSale, "##,##0.00") + "</td>")
        End If

        '' Grand total VOID
        If ViewOption <> 1 Then
            strReturnString = strReturnString.Append("<td bgColor=""#ffdab9"" align=""right"" class=""smallText"">" + Format(dblTotalNoVoid, "##,##0") + "</td>")
            ' The void total links to the void report for the whole shop selection and report
            ' range.
            strReturnString = strReturnString.Append("<td bgColor=""#ffdab9"" align=""right"" class=""" + HyperLinkClass + """><a class=""" + HyperLinkClass + """ href=""JavaScript: newWindow = window.open( 'report_void.aspx?ShopID=" + ShopID.ToString() + "&StartDate=" + EncodeLinkValue(StartDate) + "&EndDate=" + EncodeLinkValue(EndDate) + "', '', 'width=900,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" + Format(dblTotalVoid, "##,##0.00") + "</a></td>")
        End If

        strReturnString = strReturnString.Append("</tr>")

        Return strReturnString.ToString
    End Function

    ''' <summary>
    ''' Values are escaped for use inside a single-quoted JavaScript string in an href.
    ''' </summary>
    Private Shared Function EncodeLinkValue(ByVal value As String) As String
        ' Unset values, such as link dates never assigned, become an empty parameter, because
        ' EscapeDataString throws on Nothing.
        If value Is Nothing Then
            Return ""
        End If
        ' EscapeDataString percent-encodes the value. The Replace turns any apostrophe it leaves
        ' into %27, so a value cannot end the quoted window.open argument.
        Return System.Uri.EscapeDataString(value).Replace("'", "%27")
    End Function

End Class
