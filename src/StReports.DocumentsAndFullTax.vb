#Region "Imports"

Imports System.Data.SqlClient
Imports System.Data
Imports System.Math
Imports POSMySQL.GlobalFunctions
Imports CostingClassMySQL5.pRoMiSeCosting
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
#End Region

Partial Public Class StReports

#Region "Variable"

#End Region

#Region "SQL Data Control"

#Region "Pre Finish"

	''' <summary>
	''' Returns approved stock document detail lines dated within a range, one row per docdetail
	''' line. Each row is joined with its document type, document header, material, small unit,
	''' vendor, and the approving and inputting staff names. Optional filters narrow the rows by
	''' material, inventory level, language and a comma-separated list of document type ids; the
	''' type list also chooses the status rule and how the level filter is read. Rows are ordered by
	''' document date, then year, month and number.
	''' </summary>
	Function MaterialDocumentType(ByVal ProductLevelID As Integer, ByVal DocTypeIDList As String, ByVal MaterialID As Integer, _
	 ByVal StartDate As String, ByVal EndDate As String, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable

		Dim strWhere As String
        ' A MaterialID of zero or less keeps lines for every product.
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            strWhere += " AND c.ProductID=" & MaterialID.ToString
        End If
        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
            ' Only the exact single-id strings "3" and "1000" match here. For them the level is
            ' matched against b.ToInvID with b.ProductLevelID fixed at 1, so ProductLevelID 5 with
            ' list "3" adds "b.ProductLevelID=1 AND b.ToInvID=5". A list such as "3,17" falls
            ' through to the plain b.ProductLevelID test.
            If DocTypeIDList = "3" Or DocTypeIDList = "1000" Then
                strWhere += " AND b.ProductLevelID=1 AND b.ToInvID=" & ProductLevelID.ToString
            Else
                strWhere += " AND b.ProductLevelID=" & ProductLevelID.ToString
            End If
        End If
        ' List "17" or "1002" accepts documents in status 2, 3 or 4; any other list, including an
        ' empty one, keeps status 2 only.
        If DocTypeIDList = "17" Or DocTypeIDList = "1002" Then
            strWhere += " AND b.DocumentStatus IN (2,3,4)"
        Else
            strWhere += " AND b.DocumentStatus=2"
        End If
        If LangID > 0 And IsNumeric(LangID) Then
            strWhere += " AND a.LangID=" & LangID.ToString
        End If
        ' DocTypeIDList is placed inside IN (...) exactly as given, so it must already be a
        ' comma-separated list of numeric ids; an empty string drops the type filter.
        If DocTypeIDList <> "" Then
            strWhere += " AND a.DocumentTypeID IN (" & DocTypeIDList & ")"
        End If

        Dim dtbData As DataTable
        Dim strSQL As String


		' StartDate and EndDate are inserted into the SQL unquoted, so callers must pass
		' ready-made SQL date expressions. The range includes StartDate and excludes EndDate. The
		' staff, material, unit and vendor joins are outer joins, so a line keeps its row, with
		' nulls, when any of them has no match.
		strSQL = "select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff," & _
		 "a.DocumentTypeName,a.CalculateStandardProfitLoss,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber," & _
		 "a.MovementInStock, b.DocumentID,b.ShopID,b.ProductLevelID,c.*,m.MaterialName,m.MaterialID," & _
		 "d.UnitSmallID,d.UnitSmallName,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName " & _
		 "from documenttype a " & _
		 "inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID " & _
		 "inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID " & _
		 "left outer join materials m ON c.ProductID=m.MaterialID " & _
		 "left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID " & _
		 "left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND b.VendorShopID=v.ShopID " & _
		 "left outer join Staffs s ON b.ApproveBy=s.StaffID " & _
		 "left outer join Staffs s1 ON b.InputBy=s1.StaffID " & _
		 "where b.DocumentDate >= " & StartDate & " AND b.DocumentDate < " & EndDate & _
		 strWhere & _
		 " Order By b.DocumentDate,b.DocumentYear,b.DocumentMonth,b.DocumentNumber"

		dtbData = objDB.List(strSQL, objCnn)
		Return dtbData

	End Function

	''' <summary>
	''' Lists full tax invoices in a date range from two sources merged with UNION. The first takes
	''' invoices that reference document type 8, joined directly to their order transaction. The
	''' second takes invoices that reference type 33, reached through PayByCreditMoney: its
	''' CMTransactionID/CMComputerID point at the invoice and its TransactionID/ComputerID point at
	''' the original order. The referenced receipt number comes from the order in the first part and
	''' from the PayByCreditMoney row in the second.
	''' </summary>
	Function FullTaxReports(ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
		Dim dtbData As DataTable
		Dim strWhere As String = ""
        Dim strDBShopID As String
        Dim objCP As New BackOfficeClass.Configuration.CPreferences
        ' Rows(0) is read without a count check, so the property query for id 1 must return at
        ' least one row.
        Dim dtbPro As DataTable = objCP.PropertyInfo(1, objCnn)
        ' When ImportDataToCopyTable is 1, the transaction tables are read from per-shop copies
        ' named with the shop id padded to four digits: ShopID 7 gives "0007" and the table
        ' OrderTransactionFullTaxInvoice0007. An id of four or more digits gets no padding.
        ' Otherwise the base table names are used.
        If dtbPro.Rows(0)("ImportDataToCopyTable") = 1 Then
            Dim i As Integer
            Dim strPadding As String
            For i = 1 To 4 - Len(ShopID.ToString())
                strPadding = strPadding & "0"
            Next
            strDBShopID = strPadding & ShopID.ToString()
        Else
            strDBShopID = ""
        End If
        ' A ShopID of zero or less reads every shop in the chosen tables.
        If ShopID > 0 Then
			strWhere = strWhere & " AND ot.ShopID IN (" & ShopID.ToString & ")"
		End If
		' The range applies only when both dates are non-empty; as in the other reports they are
		' inserted as SQL expressions, with EndDate excluded.
		If StartDate <> "" And EndDate <> "" Then
			strWhere = strWhere & " AND (a.InvoiceDate >= " & StartDate & " AND a.InvoiceDate < " & EndDate & ")"
		End If

        Dim StrSQL As String
        ' The type header joins are outer joins and the LangID tests accept NULL, so an invoice
        ' whose type has no header row still appears with a null header. Only the first part
        ' rounds PaymentAmount and PaymentVAT to two places. UNION also removes rows that are
        ' identical across the two parts. strWhere is appended to both parts, so the shop and date
        ' filters apply to each.
        StrSQL = "SELECT a.DocType,c.DocumentTypeHeader,a.RefDocType,d.DocumentTypeHeader AS RefDocumentTypeHeader," & _
         "a.TransactionID,a.ComputerID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,InvoiceName,InvoiceNote,InvoiceDate," & _
         "Round(PaymentAmount,2) AS PaymentAmount,Round(a.PaymentVAT,2) AS PaymentVAT," & _
         "ot.ReceiptID AS RefReceiptID,ot.ReceiptMonth AS RefReceiptMonth,ot.ReceiptYear AS RefReceiptYear," & _
         "ot.TransactionStatusID,ot.ShopID,pl.ProductLevelName,pl.ProductLevelCode " & _
         " FROM OrderTransactionFullTaxInvoice" & strDBShopID & " a" & _
         " inner join OrderTransaction" & strDBShopID & " ot ON a.TransactionID=ot.TransactionID AND" & _
         " a.ComputerID=ot.ComputerID" & _
         " LEFT OUTER JOIN DocumentType c ON a.DocType=c.DocumentTypeID AND" & _
         " a.CloseComputerID=c.ComputerID" & _
         " LEFT OUTER JOIN DocumentType d ON a.RefDocType=d.DocumentTypeID AND" & _
         " a.CloseComputerID=d.ComputerID" & _
         " LEFT OUTER JOIN ProductLevel pl ON ot.ShopID=pl.ProductLevelID" & _
         " WHERE a.RefDocType=8 AND (c.LangID=" & LangID.ToString & " OR c.LangID is NULL)" & _
         " AND (d.LangID=" & LangID.ToString & " OR d.LangID is NULL) " & strWhere & _
         " UNION" & _
         " SELECT a.DocType,c.DocumentTypeHeader,a.RefDocType,d.DocumentTypeHeader AS RefDocumentTypeHeader," & _
         "a.TransactionID,a.ComputerID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,InvoiceName,InvoiceNote,InvoiceDate," & _
         "PaymentAmount,a.PaymentVAT," & _
         "b.ReceiptID AS RefReceiptID,b.ReceiptMonth AS RefReceiptMonth,b.ReceiptYear AS RefReceiptYear," & _
         "ot.TransactionStatusID,ot.ShopID,pl.ProductLevelName,pl.ProductLevelCode " & _
         " FROM OrderTransactionFullTaxInvoice" & strDBShopID & " a" & _
         " inner join PayByCreditMoney" & strDBShopID & " b ON a.TransactionID=b.CMTransactionID AND" & _
         " a.ComputerID=b.CMComputerID" & _
         " inner join OrderTransaction" & strDBShopID & " ot ON b.TransactionID=ot.TransactionID AND" & _
         " b.ComputerID=ot.ComputerID" & _
         " LEFT OUTER JOIN DocumentType c ON a.DocType=c.DocumentTypeID AND" & _
         " a.CloseComputerID=c.ComputerID" & _
         " LEFT OUTER JOIN DocumentType d ON a.RefDocType=d.DocumentTypeID AND" & _
         " a.CloseComputerID=d.ComputerID" & _
         " LEFT OUTER JOIN ProductLevel pl ON ot.ShopID=pl.ProductLevelID" & _
         " WHERE a.RefDocType=33 AND (c.LangID=" & LangID.ToString & " OR c.LangID is NULL)" & _
         " AND (d.LangID=" & LangID.ToString & " OR d.LangID is NULL) " & strWhere & _
         " ORDER BY ProductLevelCode,ReceiptYear,ReceiptMonth,ReceiptID"
        dtbData = objDB.List(StrSQL, objCnn)
        Return dtbData
    End Function

    ''' <summary>
    ''' Returns every column of the Document rows that match both the document id and the shop id,
    ''' or an empty table when none match.
    ''' </summary>
    Public Function GetDocTypeID(ByVal DocumentID As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Return objDB.List("SELECT * FROM Document WHERE DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString, objCnn)
    End Function

    ''' <summary>
    ''' Loads one document for display. The return value holds its detail lines with material code
    ''' and name, plus standard cost totals for the document's month and the month before.
    ''' VendorData receives the header row, enriched with vendor, staff names, status, payment term,
    ''' inventory names and the referenced document's type. The standard costs come from two
    ''' temporary tables that CostInfo.MaterialStdCost builds; both are dropped before returning.
    ''' </summary>
    Function DocumentData(ByRef VendorData As DataTable, ByVal MaterialID As Integer, ByVal DocumentID As Integer, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
		Dim strWhere As String = ""
		Dim strSQL As String
		Dim dtbData As DataTable
        Dim dtbDocument As DataTable
        Dim DocMonth As Integer
        Dim DocYear As Integer
        Dim PrevMonth As Integer
        Dim PrevYear As Integer
        Dim StdTableName As String
        Dim StdTableNamePrevMonth As String

		' Both filters are skipped at zero, so ShopID 0 and DocumentID 0 leave the queries below
		' unfiltered and return every document.
		If ShopID > 0 Then
			strWhere = strWhere & " AND a.ShopID = " & ShopID.ToString
		End If
		If DocumentID > 0 Then
			strWhere = strWhere & " AND a.DocumentID=" & DocumentID.ToString
		End If

        ' This lookup only supplies the month and year for the cost tables; when no row matches,
        ' the current month and year are used.
        dtbDocument = objDB.List("select * from document where DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString, objCnn)
        DocMonth = Now.Month
        DocYear = Now.Year
        If dtbDocument.Rows.Count > 0 Then
            DocMonth = dtbDocument.Rows(0)("DocumentMonth")
            DocYear = dtbDocument.Rows(0)("DocumentYear")
        End If
        PrevYear = DocYear
        ' January rolls back to December of the previous year: month 1 of year N gives month 12 of
        ' year N-1, while month 6 gives month 5 of the same year.
        If DocMonth = 1 Then
            PrevMonth = 12
            PrevYear = DocYear - 1
        Else
            PrevMonth = DocMonth - 1
        End If

        ' The table names carry a millisecond timestamp, so calls made in different milliseconds
        ' build and drop separate tables.
        Dim TempPath As String = Now.ToString("yyyyMMddHHmmssfff", Globalization.CultureInfo.InvariantCulture)
        StdTableName = "StandardCost_" & TempPath
        StdTableNamePrevMonth = "StandardCostPrevious_" & TempPath

        ' Both tables must exist before the query below, which joins them on MaterialID and reads
        ' TotalPrice and TotalAmount from them.
        Call CostInfo.MaterialStdCost(StdTableName, DocMonth, DocYear, ShopID, objCnn)
        Call CostInfo.MaterialStdCost(StdTableNamePrevMonth, PrevMonth, PrevYear, ShopID, objCnn)

        ' DocDetail is outer-joined, so a document without lines still yields one row with null
        ' detail columns. Materials missing from a cost table get 0 instead of null for the
        ' current and previous totals. The 0=0 condition lets each strWhere clause begin with AND.
        strSQL = "select a.*,b.*,b.ProductID As MaterialID,m.MaterialCode,m.MaterialName," & _
                 "IF(std.TotalPrice is NULL,0,std.TotalPrice) As TotalPrice,IF(std.TotalAmount is NULL,0,std.TotalAmount) As TotalAmount," & _
                    "IF(std2.TotalPrice is NULL,0,std2.TotalPrice) As TotalPricePrevious,IF(std2.TotalAmount is NULL,0,std2.TotalAmount) As TotalAmountPrevious" & _
                " from document a left outer join DocDetail b ON a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID" & _
                " left outer join " & StdTableName & " std ON b.ProductID=std.MaterialID" & _
                " left outer join " & StdTableNamePrevMonth & " std2 ON b.ProductID=std2.MaterialID" & _
                " left outer join Materials m ON b.ProductID=m.MaterialID" & _
                " where 0=0 " & strWhere & _
                " Order By a.DocumentID,b.DocDetailID"
        dtbData = objDB.List(strSQL, objCnn)

        ' The language-specific joins test LangID inside their ON clause, so a missing translation
        ' leaves a null column instead of removing the document row.
        strSQL = "select a.*,v.*,CONCAT(s1.StaffFirstName, ' ', s1.StaffLastName) AS InputStaff," & _
                    "CONCAT(s2.StaffFirstName, ' ', s2.StaffLastName) AS UpdateStaff," & _
                    "CONCAT(s3.StaffFirstName, ' ', s3.StaffLastName) AS ApproveStaff," & _
                    "CONCAT(s4.StaffFirstName, ' ', s4.StaffLastName) AS VoidStaff," & _
                    "CONCAT(s5.StaffFirstName, ' ', s5.StaffLastName) AS ReceiveStaff," & _
                    "dt.DocumentTypeHeader,dt.DocumentTypeName,ds.Description AS DocumentStatusText," & _
                    "tp.Description AS TermOfPaymentText,p.ProductLevelName AS ToInvName,pv.ProvinceName," & _
                    "dc.DocumentTypeID AS DocumentTypeIDRef, p1.ProductLevelName AS FromInvName" & _
                 " from document a" & _
                " left outer join Vendors v ON a.VendorID=v.VendorID AND a.VendorGroupID=v.VendorGroupID AND a.VendorShopID=v.ShopID" & _
                " left outer join Staffs s1 ON a.InputBy=s1.StaffID" & _
                " left outer join Staffs s2 ON a.UpdateBy=s2.StaffID" & _
                " left outer join Staffs s3 ON a.ApproveBy=s3.StaffID" & _
                " left outer join Staffs s4 ON a.VoidBy=s4.StaffID" & _
                " left outer join Staffs s5 ON a.ReceiveBy=s5.StaffID" & _
                " left outer join DocumentType dt ON a.DocumentTypeID=dt.DocumentTypeID AND a.ShopID=dt.ShopID AND dt.LangID=" & LangID.ToString & _
                " left outer join DocumentStatus ds ON a.DocumentStatus=ds.DocumentStatusID" & _
                " left outer join TermOfPayment tp ON a.TermOfPayment=tp.TermOfPaymentID AND tp.LangID=" & LangID.ToString & _
                " left outer join ProductLevel p ON a.ProductLevelID=p.ProductLevelID" & _
                " left outer join ProductLevel p1 ON a.FromInvID=p1.ProductLevelID" & _
                " left outer join Provinces pv ON v.VendorProvince=pv.ProvinceID AND pv.LangID=" & LangID.ToString & _
                " left outer join document dc ON a.DocumentIDRef=dc.DocumentID AND a.DocIDRefShopID=dc.ShopID" & _
                " where 0=0 " & strWhere
        VendorData = objDB.List(strSQL, objCnn)

        ' The cost tables are needed only by the detail query above, so they are dropped once both
        ' result tables are filled.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & StdTableName, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & StdTableNamePrevMonth, objCnn)
        Return dtbData

	End Function

	''' <summary>
	''' Works like DocumentData but without standard costs. The header in VendorData still comes
	''' from the given document. The returned lines, however, belong to the documents that reference
	''' it through DocumentIDRef and DocIDRefShopID, not to the document itself.
	''' </summary>
	Function DocumentDataPreFinish(ByRef VendorData As DataTable, ByVal MaterialID As Integer, ByVal DocumentID As Integer, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable

		Dim strWhere As String = ""
		Dim strWhereMovement As String = ""

		' Each filter is built twice: strWhere matches the document's own keys for the header, and
		' strWhereMovement matches the reference columns for the lines. With both ids at zero,
		' neither query is filtered.
		If ShopID > 0 Then
			strWhere = strWhere & " AND a.ShopID = " & ShopID.ToString
			strWhereMovement = strWhereMovement & " AND a.docidrefshopid = " & ShopID.ToString
		End If
		If DocumentID > 0 Then
			strWhere = strWhere & " AND a.DocumentID=" & DocumentID.ToString
			strWhereMovement = strWhereMovement & " AND a.documentidref=" & DocumentID.ToString
		End If
		Dim dtbData As DataTable
		Dim strSQL As String
		' The outer join to materials binds to docdetail b only, while document a is matched in
		' the WHERE clause. A line whose ProductID has no matching material keeps its row, with
		' null material columns.
		strSQL = "select m.MaterialID,m.MaterialCode,m.MaterialName,a.*,b.* from document a, docdetail b left outer join materials m ON b.ProductID=m.MaterialID where a.documentid=b.documentid and a.shopid=b.shopid " & strWhereMovement & " Order By a.DocumentID,b.DocDetailID"
        dtbData = objDB.List(strSQL, objCnn)

        strSQL = "select a.*,v.*,CONCAT(s1.StaffFirstName, ' ', s1.StaffLastName) AS InputStaff," & _
                 "CONCAT(s2.StaffFirstName, ' ', s2.StaffLastName) AS UpdateStaff," & _
                 "CONCAT(s3.StaffFirstName, ' ', s3.StaffLastName) AS ApproveStaff," & _
                 "CONCAT(s4.StaffFirstName, ' ', s4.StaffLastName) AS VoidStaff," & _
                 "CONCAT(s5.StaffFirstName, ' ', s5.StaffLastName) AS ReceiveStaff," & _
                 "dt.DocumentTypeHeader,dt.DocumentTypeName,ds.Description AS DocumentStatusText," & _
                 "tp.Description AS TermOfPaymentText,p.ProductLevelName AS ToInvName,pv.ProvinceName," & _
                 "dc.DocumentTypeID AS DocumentTypeIDRef, p1.ProductLevelName AS FromInvName" & _
                 " from document a" & _
                 " left outer join Vendors v ON a.VendorID=v.VendorID AND a.VendorGroupID=v.VendorGroupID AND a.VendorShopID=v.ShopID" & _
                 " left outer join Staffs s1 ON a.InputBy=s1.StaffID" & _
                 " left outer join Staffs s2 ON a.UpdateBy=s2.StaffID" & _
                 " left outer join Staffs s3 ON a.ApproveBy=s3.StaffID" & _
                 " left outer join Staffs s4 ON a.VoidBy=s4.StaffID" & _
                 " left outer join Staffs s5 ON a.ReceiveBy=s5.StaffID" & _
                 " left outer join DocumentType dt ON a.DocumentTypeID=dt.DocumentTypeID AND a.ShopID=dt.ShopID AND dt.LangID=" & LangID.ToString & _
                 " left outer join DocumentStatus ds ON a.DocumentStatus=ds.DocumentStatusID" & _
                 " left outer join TermOfPayment tp ON a.TermOfPayment=tp.TermOfPaymentID AND tp.LangID=" & LangID.ToString & _
                 " left outer join ProductLevel p ON a.ProductLevelID=p.ProductLevelID" & _
                 " left outer join ProductLevel p1 ON a.FromInvID=p1.ProductLevelID" & _
                 " left outer join Provinces pv ON v.VendorProvince=pv.ProvinceID AND pv.LangID=" & LangID.ToString & _
                 " left outer join document dc ON a.DocumentIDRef=dc.DocumentID AND a.DocIDRefShopID=dc.ShopID" & _
                 " where 0=0 " & strWhere
        ' This is the same header query as in DocumentData, so both methods fill VendorData with
        ' the same columns.
        VendorData = objDB.List(strSQL, objCnn)

		Return dtbData

	End Function

#End Region

#End Region


End Class
