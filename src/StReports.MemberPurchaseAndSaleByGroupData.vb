Imports System
Imports System.Configuration
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports BackOfficeClass
Imports CostingClassMySQL5
Partial Public Class StReports
#Region "Other Reports"
#Region "Member Reports"
    ''' <summary>
    ''' Returns paid receipts (TransactionStatusID 2, ReceiptID above 0) for member reports in one
    ''' of two shapes. ViewOption 0 totals quantity and sale per product; any other value lists one
    ''' row per receipt with its document and full tax invoice headers. ShopList, the date pair and
    ''' MemberID narrow both shapes, and each is skipped when empty or zero.
    ''' </summary>
    Public Function MemberPurchaseReports(ByVal ViewOption As Integer, _
                                      ByVal StartDate As String, _
                                      ByVal EndDate As String, _
                                      ByVal ShopList As String, _
                                      ByVal MemberID As Integer, _
                                      ByVal LangID As Integer, _
                                      ByRef grandTotalServiceCharge As Double, _
                                      ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim strWhere As String
        Dim dt As DataTable
        strWhere = ""
        ' ShopList is pasted into an IN list as given, so it must already be comma-separated
        ' numbers, e.g. "1,4".
        If ShopList <> "" Then
            strWhere &= " AND a.ShopID IN (" & ShopList & ")"
        End If
        ' The date filter needs both ends; with only one supplied, no date limit is applied. The
        ' range is half-open: SaleDate from StartDate up to, but not including, EndDate.
        If StartDate <> "" And EndDate <> "" Then
            strWhere &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' MemberID is matched against the transaction's MemberDiscountID.
        If MemberID > 0 Then
            strWhere &= " AND a.MemberDiscountID IN (" & MemberID.ToString & ")"
        End If
        ' Rows are grouped per product, order status, set type and VAT type, so one product can
        ' appear on several rows. Amount sums orderdetail quantities and TotalSale sums the
        ' discount detail sale prices. Set types -1 and -3 are left out, and the result is sorted
        ' by Amount, largest first.
        If ViewOption = 0 Then 'by product
            strSQL = "SELECT a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, " + _
                    "p.ProductCode,p.ProductName, p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName," + _
                    "SUM(b.Amount) AS Amount,SUM(c.SalePrice) AS TotalSale " + _
                    "FROM ordertransaction a left outer join orderdetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " + _
                    "left outer join OrderDiscountDetail c ON b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " + _
                    "left outer join Products p ON b.ProductID=p.ProductID " + _
                    "left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID " + _
                    "left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID " + _
                    "WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID=2 " & strWhere & "  GROUP BY " & _
                    "a.TransactionStatusID,b.ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName, p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName ORDER BY Amount DESC"

            dt = objDB.List(strSQL, objCnn)
            Return dt
        Else 'view by receipt
            ' DummyDocType holds the headers of document type 11 in the requested language, and
            ' the full tax invoices below are joined to it. It is created just before the query
            ' and dropped after it, and SaleReportByGroupMySQL5 uses the same table name.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
            objDB.sqlExecute("create table DummyDocType (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
            objDB.sqlExecute("insert into DummyDocType select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" + LangID.ToString, objCnn)
            ' TotalSale sums PayDetail amounts per transaction. dt.LangID sits in the WHERE
            ' clause, so a receipt whose DocType has no DocumentType row for the closing computer
            ' in that language is dropped, not shown with a blank header. Rows sort by date, shop
            ' and receipt number.
            strSQL = "select a.ShopID,pl.ProductLevelName AS ShopName,a.SaleDate,a.PaidTime," + _
                    "a.TransactionID,a.ComputerID,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear," + _
                    "SUM(b.Amount) AS TotalSale," + _
                    "dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth," + _
                    "ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader from ordertransaction a " + _
                    "left outer join PayDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " + _
                    "left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND a.CloseComputerID=dt.ComputerID " + _
                    "left outer join OrderTransactionFullTaxInvoice ft ON a.TransactionID=ft.TransactionID AND a.ComputerID=ft.ComputerID " + _
                    "left outer join DummyDocType dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID " + _
                    "left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID " + _
                    "where a.ReceiptID > 0 AND a.TransactionStatusID=2 AND dt.LangID=" + LangID.ToString + strWhere + " " + _
                    "group by a.ShopID,pl.ProductLevelName,a.SaleDate,a.PaidTime,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.ReceiptID," + _
                    "a.ReceiptMonth,a.ReceiptYear Order By a.SaleDate,a.ShopID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
            dt = objDB.List(strSQL, objCnn)
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
            Return dt
        End If
    End Function
    ''' <summary>
    ''' Lists members with no birthday on record who have paid receipts, with the total each has
    ''' paid, sorted by first and last name. It applies the same shop, date and member filters as
    ''' MemberPurchaseReports.
    ''' </summary>
    Public Function MemberNoAgeReports(ByVal ViewOption As Integer, _
                                          ByVal StartDate As String, _
                                          ByVal EndDate As String, _
                                          ByVal ShopList As String, _
                                          ByVal MemberID As Integer, _
                                          ByVal LangID As Integer, _
                                          ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim strWhere As String
        Dim dt As DataTable
        strWhere = ""
        If ShopList <> "" Then
            strWhere &= " AND a.ShopID IN (" & ShopList & ")"
        End If
        If StartDate <> "" And EndDate <> "" Then
            strWhere &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        If MemberID > 0 Then
            strWhere &= " AND a.MemberDiscountID IN (" & MemberID.ToString & ")"
        End If
        ' Because the joins are inner, a member appears only with at least one matching payment
        ' row; TotalPaid sums PayDetail amounts over all of that member's receipts in range.
        strSQL = "select m.MemberID,TRIM(CONCAT(m.MemberFirstName,' ',m.MemberLastName)) AS MemberFullName,m.MemberCode,m.MemberBirthDay,SUM(b.Amount) As TotalPaid " + _
                "from ordertransaction a, paydetail b, members m " + _
                "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.MemberDiscountID=m.MemberID AND a.TransactionStatusID=2 AND a.ReceiptID>0 AND m.MemberBirthDay is NULL " + strWhere + " " + _
                "group by m.MemberID,m.MemberFirstName,m.MemberLastName,m.MemberCode,m.MemberBirthDay order by m.MemberFirstName,m.MemberLastName"
        dt = objDB.List(strSQL, objCnn)
        Return dt
    End Function
#End Region

    ''' <summary>
    ''' Lists the pay types used by paid receipts in a period, one row per pay type, ordered by
    ''' PayTypeID. GenSubSaleReportByGroup walks the payment columns in this row order. Pay types
    ''' meant only for stock are kept out by excluding their sale document types.
    ''' </summary>
    Public Function GetSalePayType(ByVal ShopID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strDate As String = ""
        Dim strSQL As String
        Dim DTDocType As DataTable
        Dim List As DataTable
        Dim strDayCloseIDList As String
        Dim i As Integer = 0
        ' ShopID "0" means every shop, and any other non-empty value is pasted in as an IN list. A
        ' missing date or an empty ShopID adds 0=1, so the query returns no rows instead of every
        ' row.
        If ShopID = "0" And StartDate <> "" And EndDate <> "" Then
            strDate = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ")"
        ElseIf ShopID <> "" And StartDate <> "" And EndDate <> "" Then
            strDate = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND ShopID IN (" & ShopID & ")"
        Else
            strDate = " AND 0=1"
        End If
        'get payment type receipt
        DTDocType = PayTypeOnlyStockData(0, 0, 1, objCnn)
        strDayCloseIDList = ""
        For i = 0 To DTDocType.Rows.Count - 1
            strDayCloseIDList &= "," & DTDocType.Rows(i).Item("SaleDocumentTypeID").ToString
        Next
        strDayCloseIDList = "0" & strDayCloseIDList
        If DTDocType.Rows.Count > 0 Then
            strDate &= " AND a.DocType NOT IN (" & strDayCloseIDList & ")"
        End If
        ' count(*) counts payment rows per pay type, not receipts.
        strSQL = "select count(*),PayTypeID,c.PayType AS PayTypeName,c.PrepaidDiscountPercent,c.IsVAT,c.IsSale,c.IsOtherReceipt " + _
                  "from OrderTransaction a, PayDetail b, PayType c " + _
                  "where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID AND TransactionStatusID=2 AND ReceiptID>0 " + _
                  "" + strDate + " group by PayTypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by PayTypeID"
        List = objDB.List(strSQL, objCnn)
        Return List
    End Function
    ''' <summary>
    ''' Lists the credit card types used by pay type 2 payments on paid receipts, with the same shop
    ''' and date rules as GetSalePayType. A payment with no matching card type becomes CCTypeID 0
    ''' and 'N/A'. The order uses the joined table's CCTypeID, so that unmatched group, whose value
    ''' is NULL there, comes first. GenSubSaleReportByGroup places the card columns in this row
    ''' order, right after pay type 2.
    ''' </summary>
    Public Function GetSaleCCType(ByVal ShopID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim strDate As String = ""
        Dim strSQL As String
        Dim List As DataTable
        If ShopID = "0" And StartDate <> "" And EndDate <> "" Then
            strDate = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ")"
        ElseIf ShopID <> "" And StartDate <> "" And EndDate <> "" Then
            strDate = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND ShopID IN (" & ShopID & ")"
        Else
            strDate = " AND 0=1"
        End If
        strSQL = "select count(*),IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType " + _
                  "from OrderTransaction a left outer join PayDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID left outer join " + _
                  "CreditCardType c ON b.CreditCardType=c.CCTypeID where b.PayTypeID=2 AND TransactionStatusID=2 AND ReceiptID>0 " + _
                  "" + strDate + " group by c.CCTypeID,c.CreditCardType order by c.CCTypeID"
        List = objDB.List(strSQL, objCnn)
        Return List
    End Function
    ''' <summary>
    ''' Lists undeleted pay types flagged IsOtherReceipt=1, with their pay type group name and
    ''' PaymentTypeMaterialDocument rows, ordered by PayTypeOrdering and then TypeID. Each of the
    ''' three ID arguments filters only when it is above zero. Inner joins drop pay types that lack
    ''' a group or a material document mapping, and a pay type with several mapping rows appears
    ''' once per row.
    ''' </summary>
    Public Function PayTypeOnlyStockData(ByVal PayTypeGroupID As Integer, ByVal PayTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strWhere As String = ""
        Dim strSQL As String
        Dim AllData As DataTable
        If PayTypeGroupID > 0 Then
            strWhere &= " AND a.PayTypeGroupID=" & PayTypeGroupID.ToString
        End If
        If PayTypeID > 0 Then
            strWhere &= " AND a.TypeID=" & PayTypeID.ToString
        End If
        If LangID > 0 Then
            strWhere &= " AND b.LangID=" & LangID.ToString
        End If
        strWhere &= " AND a.IsOtherReceipt=1" 'view only stock document
        strSQL = "select a.*,b.PayTypeGroupName,c.* from PayType a, PayTypeGroup b, PaymentTypeMaterialDocument c where a.PayTypeGroupID=b.PayTypeGroupID AND a.TypeID=c.PayTypeID AND a.Deleted=0 " & strWhere & " order by a.PayTypeOrdering,a.TypeID"
        AllData = objDB.List(strSQL, objCnn)
        Return AllData
    End Function
#End Region


    ''' <summary>
    ''' Collects every dataset for the sale-by-group report. Product group columns, pay and card
    ''' type lists, and per-row payment, card and void data come back through the ByRef arguments,
    ''' and the main sale rows are the return value. Sales figures are read from Dummy report tables
    ''' that this method does not fill, and payment figures from the transaction tables. ShopID 0
    ''' always gives the by-shop view; ViewOption chooses between the transaction and date views
    ''' only when a shop is given.
    ''' </summary>
    Public Function SaleReportByGroupMySQL5(ByRef ColumnData As DataTable, ByRef PayTypeList As DataTable, ByRef PayTypeData As DataTable, ByRef CCTypeList As DataTable, ByRef CCTypeData As DataTable, ByRef VoidData As DataTable, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strTransactionID As String = ""
        Dim strNewShopCode As String
        Dim strNewShopID As String
        Dim DTResult As DataTable
        Dim DTMappingTable As DataTable
        Dim strSQL As String
        Dim strPayTypeSQL, strCCTypeSQL, strVoidSQL As String
        Dim i As Integer
        Dim ProductGroupMapping As Boolean = False
        Dim ClsReportP As New BackOfficeClass.Configuration.CPreferences
        ' When the first PropertyInfo row has ImportDataToCopyTable 1, the shop ID is left-padded
        ' with zeros to four digits and used as a table suffix. For example, ShopID 7 becomes
        ' "0007", and the queries then read ordertransaction0007 and paydetail0007. Otherwise the
        ' suffix is empty and the base tables are read.
        Dim DTPreferences As DataTable = ClsReportP.PropertyInfo(1, objCnn)
        If DTPreferences.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            For i = 1 To 4 - Len(ShopID.ToString)
                strNewShopID = strNewShopID + "0"
            Next
            strNewShopCode = strNewShopID + ShopID.ToString
        Else
            strNewShopCode = ""
        End If
        ' strTransactionID collects the filter shared by all the queries. It limits to one
        ' transaction only when both IDs are positive, to one shop when ShopID is positive, and to
        ' the half-open date range when both dates are given.
        If TransactionID > 0 And ComputerID > 0 Then
            strTransactionID = " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If
        If ShopID > 0 Then
            strTransactionID &= " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        If StartDate <> "" And EndDate <> "" Then
            strTransactionID &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' These lists always query the unsuffixed OrderTransaction and PayDetail tables. Their row
        ' order fixes the payment and card columns of the report.
        PayTypeList = GetSalePayType(ShopID.ToString, StartDate, EndDate, objCnn)
        CCTypeList = GetSaleCCType(ShopID.ToString, StartDate, EndDate, objCnn)
        Dim DTProductGroupMapping1 As DataTable

        DTMappingTable = objDB.List("show tables like 'ProductGroupMapping'", objCnn)
        ProductGroupMapping = False
        If DTMappingTable.Rows.Count > 0 Then
            DTProductGroupMapping1 = objDB.List("select * from ProductGroupMapping", objCnn)
            If DTProductGroupMapping1.Rows.Count > 0 Then
                ProductGroupMapping = True
            End If
        End If
        ' ColumnData holds one row per product group with non-zero quantity and sale in range,
        ' ordered by ProductGroupOrdering and then name. This row order is the index order of the
        ' sale group columns, as SumSubSaleGroup is read in GenSubSaleReportByGroup.
        strSQL = "select sum(Amount),ProductGroupCode,ProductGroupName from DummySaleGroupSummary_Report a where a.TransactionStatusID=2 " & strTransactionID & " group by ProductGroupCode,ProductGroupName having sum(Amount)<>0 AND sum(SalePrice)<>0 order by ProductGroupOrdering,ProductGroupName"
        ColumnData = objDB.List(strSQL, objCnn)


        ' DummyDocType is rebuilt with the document type 11 headers for LangID. Only the
        ' transaction view reads it, and it stays in place after this method returns.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("create table DummyDocType (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
        objDB.sqlExecute("insert into DummyDocType select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" + LangID.ToString, objCnn)

        ' By-shop rows are summed per shop and product group, and TransactionKey is the shop code,
        ' which is also the key of the matching pay and card rows. TotalDiscount adds the listed
        ' discount columns plus TotalRetailPrice minus Price, e.g. retail 120, price 100 and a
        ' member discount of 5 give 25.
        If ShopID = 0 Then 'view by shop

            strSQL = "select a.ShopVATType,a.ShopID,a.ShopCode,a.ShopName,a.ShopCode As TransactionKey,2 As TransactionStatusID,c.ProductGroupCode,c.ProductGroupName," + _
                "SUM(Round(a.TransactionVATable,2)) As TransactionVATable,SUM(a.TotalBill) As TotalBill,SUM(a.NoCustomer) AS TotalCustomer," + _
                "SUM(a.TransactionVAT) As TransactionVAT,SUM(Round(a.TransactionExcludeVAT,2)) As TransactionExcludeVAT," + _
                "SUM(Round(a.ServiceCharge,2)) As ServiceCharge,SUM(Round(a.ServiceChargeVAT,2)) As ServiceChargeVAT," + _
                "SUM(c.Amount) AS Amount,SUM(c.Price) As Price,SUM(c.RetailPrice) As RetailPrice,SUM(c.VATAmount) AS VATAmount, " + _
                "SUM(c.SalePrice) As SalePrice," + _
                    "SUM(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount " + _
                    "FROM DummyOrderTransactionByShop_Report a, DummySaleGroupSummary_ReportByShop c " + _
                    "where a.ShopID=c.ShopID AND a.SaleDate=c.SaleDate " & strTransactionID & " " + _
                    "GROUP BY a.ShopID,a.ShopCode,a.ShopName,c.ProductGroupCode,c.ProductGroupName Order By a.ShopCode,ServiceCharge DESC, TransactionVATAble DESC"
            ' TotalPayDiscount rounds each payment's prepaid discount to cents before summing,
            ' e.g. 1,000 at 5 percent gives 50.00. This is the discount shown after the slash in
            ' each payment cell.
            strPayTypeSQL = "select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelCode AS TransactionKey,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & strNewShopCode & " a, paydetail" & strNewShopCode & " b, paytype c, ProductLevel pl" & " " + _
                       "where a.transactionid=b.transactionid and a.computerid=b.computerid and a.ShopID=pl.ProductLevelID and a.TransactionStatusID=2 and b.PayTypeID=c.TypeID " & strTransactionID & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName order by pl.ProductLevelCode"
            strCCTypeSQL = "select a.ShopID,pl.ProductLevelCode As ShopCode,pl.ProductLevelName As ShopName,pl.ProductLevelCode AS TransactionKey,IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType," + _
                    "SUM(b.Amount) AS TotalPay " + _
                    "from ordertransaction" & strNewShopCode & " a left outer join paydetail" & strNewShopCode & " b ON a.transactionid=b.transactionid and a.computerid=b.computerid " + _
                    "left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID where a.ReceiptID>0 AND a.TransactionStatusID=2 AND b.PayTypeID=2 " & strTransactionID & " " + _
                    "group by c.CCTypeID,c.CreditCardType,a.ShopID,pl.ProductLevelCode,pl.ProductLevelName order by pl.ProductLevelCode"
            ' Void counts and amounts come from DummySaleSummaryPayment_Report, keyed by shop and
            ' the TransactionKey stored there.
            strVoidSQL = "select a.ShopID,a.TransactionKey,SUM(a.NoVoid) AS NoVoid,SUM(a.VoidAmount) AS VoidAmount from DummySaleSummaryPayment_Report a where 0=0 " & strTransactionID & " group by a.ShopID,a.TransactionKey"
        ElseIf ViewOption = 1 Then 'view by transaction
            ' One row per transaction and product group, keyed "T=<TransactionID>:C=<ComputerID>"
            ' so that pay and card rows can be matched, with TotalBill fixed at 1. DocumentType is
            ' joined on either the closing computer or the shop, and dt.LangID in the WHERE clause
            ' drops receipts without a document type row in that language. The session and staff
            ' joins add the open and close staff names and the ss.* columns.
            strSQL = "select c.ShopVATType,a.ShopID,CAST(CONCAT('S=',a.SessionID,':C=',a.CloseComputerID) AS CHAR(200)) AS SessionKey,CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey," + _
                       "a.TransactionID,a.ComputerID,c.ProductGroupCode,c.ProductGroupName,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader," + _
                       "ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader," + _
                       "Round(a.TransactionVATable,2) As TransactionVATable,1 As TotalBill,a.NoCustomer AS TotalCustomer,Round(a.TransactionVAT,2) As TransactionVAT,Round(a.TransactionExcludeVAT,2) As TransactionExcludeVAT," + _
                       "Round(a.ServiceCharge,2) As ServiceCharge,Round(a.ServiceChargeVAT,2) As ServiceChargeVAT,c.Amount AS Amount,c.Price,c.RetailPrice,c.VATAmount, c.SalePrice," + _
                       "(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount," + _
                       "CONCAT(os.StaffFirstName, ' ',os.StaffLastName) AS OpenStaff,CONCAT(cs.StaffFirstName, ' ',cs.StaffLastName) AS CloseStaff,ss.*,t.RegistrationNumber " + _
                       "FROM OrderTransaction a inner join DummySaleGroupSummary_Report c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID " + _
                       "left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) " + _
                       "left outer join OrderTransactionFullTaxInvoice" & strNewShopCode & " ft ON a.TransactionID=ft.TransactionID AND a.ComputerID=ft.ComputerID " + _
                       "left outer join DummyDocType dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID " + _
                       "left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID " + _
                       "left outer join ComputerName t on a.CloseComputerID=t.ComputerID " + _
                       "left outer join staffs os ON ss.OpenStaffID=os.StaffID left outer join staffs cs ON ss.CloseStaffID=cs.StaffID where a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & strTransactionID & " Order By a.SessionID,a.CloseComputerID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
            ' Pay rows per transaction use the same key format as the main query.
            ' TransactionStatusID and DocType come back with each row, so the caller can tell paid
            ' receipts from the others.
            strPayTypeSQL = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction a, paydetail b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID " & strTransactionID & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
            strCCTypeSQL = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,b.PayTypeID,IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType," + _
                      "SUM(b.Amount) AS TotalPay " + _
                      "from ordertransaction" & strNewShopCode & " a left outer join paydetail" & strNewShopCode & " b ON a.transactionid=b.transactionid and a.computerid=b.computerid " + _
                      "left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID where b.PayTypeID=2 " & strTransactionID & " " + _
                      "group by c.CCTypeID,c.CreditCardType,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
            ' The transaction view has no void data; this single row, with an empty key and zeros,
            ' gives VoidData the expected columns.
            strVoidSQL = "select '' As TransactionKey,0 As NoVoid, 0 As VoidAmount"
        Else 'view by date
            ' Daily rows are summed per shop, day and product group. The key is DATE_FORMAT with
            ' '%d%m%Y', a two-digit day and month and then a four-digit year, e.g. day 5 of month
            ' 3 starts "0503". The pay, card and void queries build the same key.
            strSQL = "select c.ShopVATType,c.ShopID,a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') As TransactionKey,2 As TransactionStatusID,c.ProductGroupCode,c.ProductGroupName," + _
                      "SUM(Round(a.TransactionVATable,2)) As TransactionVATable,SUM(a.TotalBill) As TotalBill,SUM(a.NoCustomer) AS TotalCustomer," + _
                      "SUM(a.TransactionVAT) As TransactionVAT,SUM(Round(a.TransactionExcludeVAT,2)) As TransactionExcludeVAT," + _
                      "SUM(Round(a.ServiceCharge,2)) As ServiceCharge,SUM(Round(a.ServiceChargeVAT,2)) As ServiceChargeVAT," + _
                      "SUM(c.Amount) AS Amount,SUM(c.Price) As Price,SUM(c.RetailPrice) As RetailPrice,SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) As SalePrice," + _
                      "SUM(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.TotalRetailPrice-c.Price)) AS TotalDiscount " + _
                      "FROM DummyOrderTransactionByDate_Report a, DummySaleGroupSummary_ReportByDate c " + _
                      "where a.SaleDate=c.SaleDate AND a.ShopID=c.ShopID " & strTransactionID & " " + _
                      "GROUP BY c.ShopVATType,c.ShopID,a.SaleDate,c.ProductGroupCode,c.ProductGroupName Order By a.SaleDate"
            strPayTypeSQL = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & strNewShopCode & " a, paydetail" & strNewShopCode & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and a.TransactionStatusID=2 and b.PayTypeID=c.TypeID " & strTransactionID & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.SaleDate order by a.SaleDate"
            strCCTypeSQL = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey,IF(c.CCTypeID is NULL,0,c.CCTypeID) As CCTypeID,IF(c.CreditCardType is NULL,'N/A',c.CreditCardType) As CreditCardType," + _
                    "SUM(b.Amount) AS TotalPay " + _
                    "from ordertransaction" & strNewShopCode & " a left outer join paydetail" & strNewShopCode & " b ON a.transactionid=b.transactionid and a.computerid=b.computerid " + _
                    "left outer join CreditCardType c ON b.CreditCardType=c.CCTypeID where a.ReceiptID>0 AND a.TransactionStatusID=2 AND b.PayTypeID=2 " & strTransactionID & " " + _
                    "group by c.CCTypeID,c.CreditCardType,a.SaleDate order by a.SaleDate"
            ' Voids are receipts that have a receipt number but a status other than 2. NoVoid
            ' counts distinct TransactionID and ComputerID pairs, and VoidAmount sums their
            ' payments.
            strVoidSQL = "select a.SaleDate,DATE_FORMAT(a.SaleDate,'%d%m%Y') AS TransactionKey,count(distinct a.TransactionID,a.ComputerID) As NoVoid,SUM(b.Amount) As VoidAmount from OrderTransaction a, PayDetail b where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND a.ReceiptID>0 AND a.TransactionStatusID<>2 " & strTransactionID & " group by a.SaleDate"
        End If
        ' The three detail queries run once the branch has chosen their SQL, and the main sale
        ' rows are read last and returned.
        PayTypeData = objDB.List(strPayTypeSQL, objCnn)
        CCTypeData = objDB.List(strCCTypeSQL, objCnn)
        VoidData = objDB.List(strVoidSQL, objCnn)

        DTResult = objDB.List(strSQL, objCnn)
        Return DTResult
    End Function
End Class
