#Region "Import"
Imports System
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Math
#End Region

Partial Public Class StReports

#Region "Material Document"
    ''' <summary>
    ''' Returns the detail lines of status-2 documents dated inside one calendar month, each joined
    ''' with document type, material, small unit, vendor, input and approving staff, and the source
    ''' product level. Optional filters narrow it by material, product level, language and document
    ''' type group; the group value 9999 gets special handling below. Left joins keep a line even
    ''' when its material, unit, vendor, staff or level row is missing, leaving those names NULL.
    ''' </summary>
    Public Function MaterialDocument(ByVal ProductLevelID As Integer, ByVal DocumentTypeGroupID As Integer, ByVal MaterialID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim StartPeriod, EndPeriod As String
        Dim SMonth, EMonth As Integer
        Dim SYear, EYear As Integer
        Dim SQLstr As String
        Dim WClause As String
        Dim DocGroup As Integer

        ' The month window ends on the first day of the following month, so December rolls over
        ' into January of the next year. For example, SelMonth 12 of year Y gives 12/Y up to
        ' 1/Y+1, while SelMonth 4 gives 4/Y up to 5/Y.
        If SelMonth = 12 Then
            SMonth = SelMonth
            EMonth = 1
            SYear = SelYear
            EYear = SelYear + 1
        Else
            SMonth = SelMonth
            EMonth = SelMonth + 1
            SYear = SelYear
            EYear = SelYear
        End If
        ' Both period strings are pasted into the SQL unquoted, so the query relies on FormatDate
        ' returning a complete date literal. The query tests >= start and < end, so the window
        ' covers the whole last day of the month and nothing of the next.
        StartPeriod = DateTimeUtil.FormatDate(1, SMonth, SYear)
        EndPeriod = DateTimeUtil.FormatDate(1, EMonth, EYear)

        ' An Integer always passes IsNumeric, so each filter really depends only on the value
        ' being above zero. Zero or a negative ID leaves that column unfiltered.
        If MaterialID > 0 And IsNumeric(MaterialID) Then
            WClause = WClause & " AND c.ProductID=" & MaterialID.ToString
        End If
        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
            WClause = WClause & " AND b.ProductLevelID=" & ProductLevelID.ToString
        End If
        If LangID > 0 And IsNumeric(LangID) Then
            WClause = WClause & " AND a.LangID=" & LangID.ToString
        End If

        ' 9999 is not looked up as a group of its own here. It borrows group 2's document types,
        ' and the FromInvID test further down is what separates it from a plain group 2 request.
        DocGroup = DocumentTypeGroupID
        If DocumentTypeGroupID = 9999 Then
            DocGroup = 2
        End If

        Dim DocGrTable As DataTable
        Dim DocListStr As String
        Dim cntDoc As Integer
        ' Only a positive DocumentTypeGroupID triggers the group lookup; zero returns documents of
        ' every type.
        If DocumentTypeGroupID > 0 Then
            DocGrTable = objDB.List("select DocumentTypeID from DocumentTypeGroupValue where DocumentTypeGroupID=" & DocGroup.ToString, objCnn)
            DocListStr = ""
            For cntDoc = 0 To DocGrTable.Rows.Count - 1
                DocListStr = DocListStr & "," & DocGrTable.Rows(cntDoc).Item("DocumentTypeID").ToString
            Next
            ' The list is seeded with -999 so the leading comma from the loop still forms a valid
            ' IN list, e.g. types 3 and 7 give IN (-999,3,7). If the group has no types, no type
            ' filter is added at all, but the FromInvID test below still applies.
            If DocListStr <> "" Then
                WClause = WClause & " AND a.DocumentTypeID IN (-999" & DocListStr & ")"
            End If
            ' Group 2 keeps documents whose FromInvID is 1, and 9999 keeps all the others, so the
            ' two requests split the same document types into disjoint sets.
            If DocumentTypeGroupID = 9999 Then
                WClause = WClause & " AND b.FromInvID<>1"
            ElseIf DocumentTypeGroupID = 2 Then
                WClause = WClause & " AND b.FromInvID=1"
            End If
        End If

        ' Only DocumentStatus 2 documents are returned, with the optional filters appended after
        ' the date range. c.* brings every docdetail column, and FromInvName is the name of the
        ' product level given by FromInvID.
        SQLstr = "select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff,a.DocumentTypeName,a.CalculateStandardProfitLoss,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber,a.MovementInStock,b.InvoiceRef, b.DocumentID,b.ShopID,b.ProductLevelID,c.*,m.MaterialName,m.MaterialID,d.UnitSmallID,d.UnitSmallName,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName,pl.ProductLevelName As FromInvName from documenttype a inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID left outer join materials m ON c.ProductID=m.MaterialID left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND b.VendorShopID=v.ShopID left outer join Staffs s ON b.ApproveBy=s.StaffID left outer join Staffs s1 ON b.InputBy=s1.StaffID left outer join ProductLevel pl ON b.FromInvID=pl.ProductLevelID where  b.DocumentStatus=2 AND b.DocumentDate >= " & StartPeriod & " AND b.DocumentDate < " & EndPeriod & WClause

        Return objDB.List(SQLstr, objCnn)
    End Function
#End Region

#Region "Material Movement"
    ''' <summary>
    ''' Lists status-2 document lines for one month with the same material, level and language
    ''' filters as MaterialDocument, but with no group filter and with a fixed sort order for a
    ''' movement view. The group tables are joined only to supply the sort key.
    ''' </summary>
    Public Function MaterialMovement(ByVal ProductLevelID As Integer, ByVal MaterialID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        Dim StartPeriod, EndPeriod As String
        Dim SMonth, EMonth As Integer
        Dim SYear, EYear As Integer
        Dim SQLstr As String
        Dim WClause As String

        If SelMonth = 12 Then
            SMonth = SelMonth
            EMonth = 1
            SYear = SelYear
            EYear = SelYear + 1
        Else
            SMonth = SelMonth
            EMonth = SelMonth + 1
            SYear = SelYear
            EYear = SelYear
        End If
        StartPeriod = DateTimeUtil.FormatDate(1, SMonth, SYear)
        EndPeriod = DateTimeUtil.FormatDate(1, EMonth, EYear)

        If MaterialID > 0 And IsNumeric(MaterialID) Then
            WClause = WClause & " AND c.ProductID=" & MaterialID.ToString
        End If
        If ProductLevelID > 0 And IsNumeric(ProductLevelID) Then
            WClause = WClause & " AND b.ProductLevelID=" & ProductLevelID.ToString
        End If
        If LangID > 0 And IsNumeric(LangID) Then
            WClause = WClause & " AND a.LangID=" & LangID.ToString
        End If

        ' Lines are ordered by document date, then by the Ordering of the document type's group,
        ' then by insert time, so documents on the same day follow group order. A type with no
        ' group row gets a NULL Ordering, which MySQL sorts ahead of other values.
        SQLstr = "select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff,a.DocumentTypeName,a.CalculateStandardProfitLoss,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber,a.MovementInStock,b.InvoiceRef, b.DocumentID,b.ShopID,b.ProductLevelID,c.*,m.MaterialID,m.MaterialName,d.UnitSmallName,d.UnitSmallID,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName from documenttype a inner join document b ON a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID inner join docdetail c ON b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID left outer join materials m ON c.ProductID=m.MaterialID left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND b.VendorShopID=v.ShopID left outer join Staffs s ON b.ApproveBy=s.StaffID left outer join Staffs s1 ON b.InputBy=s1.StaffID left outer join DocumentTypeGroupValue a1 ON a.DocumentTypeID=a1.DocumentTypeID left outer join DocumentTypeGroup a2 ON a1.DocumentTypeGroupID=a2.DocumentTypeGroupID where b.DocumentStatus=2 AND b.DocumentDate >= " & StartPeriod & " AND b.DocumentDate < " & EndPeriod & WClause & " Order By b.DocumentDate,a2.Ordering,b.InsertDate"

        Return objDB.List(SQLstr, objCnn)
    End Function
#End Region

    ''' <summary>
    ''' Returns every ReportLog row, newest first. Any failure, including a missing table, is
    ''' swallowed and yields an empty DataTable without columns, so callers must not assume the log
    ''' columns exist.
    ''' </summary>
    Public Function ReportLog(ByVal objCnn As MySqlConnection) As DataTable

        Dim dt As DataTable
        Try
            dt = objDB.List("select * from ReportLog order by LogDateTime Desc", objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try
        Return dt

    End Function

#Region " StockCardAllReport "

    ''' <summary>
    ''' Fills dtTable and MaterialTable for one month through its ByRef arguments and returns
    ''' Nothing. It first creates a standard cost table named TableNameString plus "_Std" via
    ''' CostInfo.MaterialStdCost. It then reads the month's DummyDocument movements against that
    ''' table and finally drops it. The name must not clash with a table another caller is using at
    ''' the same time.
    ''' </summary>
    Public Function StockCardAllReport(ByRef dtTable As DataTable, ByRef MaterialTable As DataTable, ByVal TableNameString As String, ByVal ShopData As DataTable, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal OrderParam As String, ByVal objCnn As MySqlConnection) As String

        Dim BCString As String = ""
        Dim cnt As Integer
        Dim PeriodEndDate, StartPeriod As String
        Dim SMonth, EMonth As Integer
        Dim SYear, EYear As Integer
        Dim StdTableName As String
        Dim ProdInfoTable As DataTable
   
        If SelMonth = 12 Then
            SMonth = SelMonth
            EMonth = 1
            SYear = SelYear
            EYear = SelYear + 1
        Else
            SMonth = SelMonth
            EMonth = SelMonth + 1
            SYear = SelYear
            EYear = SelYear
        End If
        StartPeriod = DateTimeUtil.FormatDate(1, SMonth, SYear)
        PeriodEndDate = DateTimeUtil.FormatDate(1, EMonth, EYear)

        ' The standard cost is computed for the shop in DefaultCalculateCostShopID of the first
        ' Property row. An empty Property table makes Rows(0) throw before any table is created.
        ProdInfoTable = objDB.List("select * from Property", objCnn)

        StdTableName = TableNameString & "_Std"

        CostInfo.MaterialStdCost(StdTableName, SelMonth, SelYear, ProdInfoTable.Rows(0).Item("DefaultCalculateCostShopID"), objCnn)

        Dim ProfitLossTable As DataTable
        Dim HCLocationID As Integer
        ProfitLossTable = New DataTable
        ProfitLossTable = objDB.List("select CalculateCostType,count(*) from ProductLevel where Deleted=0 group by CalculateCostType", objCnn)
        HCLocationID = 0
        For cnt = 0 To ProfitLossTable.Rows.Count - 1
            HCLocationID = ProfitLossTable.Rows(cnt).Item("CalculateCostType")
        Next

        'Table Section
        BCString = " select sum(a.MovementInStock*a.UnitSmallAmount) AS Qty, a.ProductLevelID,a.MaterialID,(std.TotalPrice/std.TotalAmount) AS PricePerUnit,a.MaterialCode,a.MaterialName,a.ShopCode,a.ShopName,a.UnitSmallName,a.UnitSmallID FROM DummyDocument a" & _
            " left outer join " & StdTableName & " std ON a.MaterialID=std.MaterialID" & _
            " left outer join UnitSmall us ON a.UnitSmallID=us.UnitSmallID" & _
            " where a.DocumentDate >= " & StartPeriod & _
            " AND a.DocumentDate < " & PeriodEndDate & _
            " group by a.ProductLevelID,a.MaterialID,std.TotalPrice,std.TotalAmount,a.MaterialCode,a.MaterialName,a.ShopCode,a.ShopName,a.UnitSmallName,a.UnitSmallID"
        ' dtTable holds one row per product level and material. Qty nets the movements as
        ' MovementInStock times UnitSmallAmount, so ins and outs cancel, e.g. +10 and -4 give 6.
        ' PricePerUnit divides the standard table's TotalPrice by TotalAmount, e.g. 500 / 100 = 5.
        ' A material missing from that table gets NULL through the left join, and a zero
        ' TotalAmount also yields NULL in MySQL.
        dtTable = objDB.List(BCString, objCnn)

        ' MaterialTable lists each material and small unit that moved in the month. OrderParam is
        ' pasted in as the ORDER BY clause, so it must name columns of alias a or of the select
        ' list.
        MaterialTable = objDB.List("select count(*),a.MaterialID,a.MaterialCode,a.MaterialName,a.UnitSmallID,a.UnitSmallName FROM DummyDocument a where a.DocumentDate >= " & StartPeriod & " AND a.DocumentDate < " & PeriodEndDate & " group by a.MaterialID,a.MaterialCode,a.MaterialName,a.UnitSmallID,a.UnitSmallName order by " & OrderParam, objCnn)

        ' The standard table is dropped only after both queries have read it.
        objDB.sqlExecute("DROP TABLE IF EXISTS " & StdTableName, objCnn)

        Return Nothing
    End Function
#End Region

#Region " GenBranchCostData "
    ''' <summary>
    ''' Rebuilds ReportBranchCostTable_&lt;month&gt;_&lt;year&gt; with the month's stock movement
    ''' values per product level, document type group and material grouping. It then logs the run in
    ''' HistoryGenData and returns Nothing. Values are priced from two standard cost snapshots, one
    ''' for the previous month and one for the selected month. CostInfo.MaterialStdCost builds them
    ''' into fixed-name tables, which are dropped at the end. Running the method again for the same
    ''' month replaces the earlier result table.
    ''' </summary>
    Public Function GenBranchCostData(ByVal ListType As Integer, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal objCnn As MySqlConnection) As String

        Dim WhereClause As String
        Dim BCString As String = ""
        Dim cnt As Integer
        Dim PeriodEndDate, StartPeriod As String
        Dim SMonth, EMonth, PreMonth As Integer
        Dim SYear, EYear, PreYear As Integer
        Dim ShopIDStr As String
        Dim ProdTable As DataTable
        Dim StartDateStr, GenStartDateTime As String

        WhereClause = ""
        ' ListType 0 means every material grouping; any other value limits rows to that
        ' gp.GroupingID.
        If Trim(ListType) <> 0 Then
            WhereClause = WhereClause & " AND gp.GroupingID=" & ListType.ToString
        End If

        ShopIDStr = ShopID.ToString
        ' ShopID 0 expands to every level returned by GetProductLevel(-999). ShopIDStr already
        ' starts as "0" and gets another "0" in front, so levels 3 and 5 give IN (00,3,5), where
        ' 00 is simply the number 0.
        If ShopID = 0 Then
            ProdTable = getInfo.GetProductLevel(-999, objCnn)
            For cnt = 0 To ProdTable.Rows.Count - 1
                ShopIDStr = ShopIDStr & "," & ProdTable.Rows(cnt).Item("ProductLevelID").ToString
            Next
            ShopIDStr = "0" & ShopIDStr
            WhereClause = WhereClause & " AND a.ProductLevelID IN (" & ShopIDStr & ")"
        Else
            WhereClause = WhereClause & " AND a.ProductLevelID=" & ShopID.ToString
        End If

        If SelMonth = 12 Then
            SMonth = SelMonth
            EMonth = 1
            SYear = SelYear
            EYear = SelYear + 1
        Else
            SMonth = SelMonth
            EMonth = SelMonth + 1
            SYear = SelYear
            EYear = SelYear
        End If
        StartPeriod = DateTimeUtil.FormatDate(1, SMonth, SYear)
        PeriodEndDate = DateTimeUtil.FormatDate(1, EMonth, EYear)

        ' Taken before any table work, so HistoryGenData can record both when generation started
        ' and when the insert finished.
        StartDateStr = DateTimeUtil.CurrentDateTime

        ' Month-specific copies of the document type group tables are rebuilt from scratch on each
        ' run, so the extra groups added below never touch the shared DocumentTypeGroup tables.
        objDB.sqlExecute("DROP TABLE IF EXISTS DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString, objCnn)
        objDB.sqlExecute("create table DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID int PRIMARY KEY, GroupHeader varchar(50), GroupName varchar(100), GroupProperty smallint, ActualCost tinyint, Ordering smallint) ENGINE=InnoDB", objCnn)
        objDB.sqlExecute("create table DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID int , DocumentTypeID int, PRIMARY KEY(DocumentTypeGroupID,DocumentTypeID)) ENGINE=InnoDB", objCnn)
        objDB.sqlExecute("insert into DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering) " & _
                " select DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering from DocumentTypeGroup ", objCnn)
        objDB.sqlExecute("insert into DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,DocumentTypeID) " & _
                " select DocumentTypeGroupID,DocumentTypeID from DocumentTypeGroupValue ", objCnn)
        ' Group 9999 is added as 'Beginning' and holds only document type 10; the query below
        ' prices it at the previous month's cost.
        objDB.sqlExecute("insert into DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering) " & _
                              "values (9999,'Beginning','Beginning',99,1,1)", objCnn)
        objDB.sqlExecute("insert into DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,DocumentTypeID) " & _
                "values (9999,10)", objCnn)
        ' Group 8888 receives every document type of group 2, so the same documents can be split
        ' by FromInvID: group 2 takes FromInvID 1 and 8888 takes the rest.
        objDB.sqlExecute("insert into DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,GroupHeader,GroupName,GroupProperty,ActualCost,Ordering) " & _
                              "values (8888,'รับโอนจากสาขา','รับโอนจากสาขา',1,0,35)", objCnn)
        objDB.sqlExecute("insert into DocTypeGroupValue_" & SelMonth.ToString & "_" & SelYear.ToString & " (DocumentTypeGroupID,DocumentTypeID) " & _
                " select 8888,DocumentTypeID from DocumentTypeGroupValue where DocumentTypeGroupID=2", objCnn)

        'Previous Month
        PreYear = SelYear
        ' January looks back to December of the previous year, e.g. SelMonth 1 of Y gives PreMonth
        ' 12 of Y-1.
        If SelMonth = 1 Then
            PreMonth = 12
            PreYear = SelYear - 1
        Else
            PreMonth = SelMonth - 1
        End If

        ' Both cost snapshots use the given ShopID, which is 0 when every level is reported. The
        ' first three union parts inner-join both snapshots, so a material missing from either
        ' snapshot drops out of those parts.
        CostInfo.MaterialStdCost("DummyMaterialStandardCostPreviousMonth", PreMonth, PreYear, ShopID, objCnn)

        'SelMonth
        CostInfo.MaterialStdCost("DummyMaterialStandardCost", SelMonth, SelYear, ShopID, objCnn)

        ' Four unioned parts feed the result. The first covers every group except 2 and 8888 and
        ' values each line as TotalPrice × UnitSmallAmount × MovementInStock / TotalAmount, e.g.
        ' 200/50 = 4 per unit, so 10 units out (-1) give -40. Group 9999 uses the previous month's
        ' snapshot and the other groups the current one; a zero price or amount contributes 0. The
        ' second part keeps group 2 with FromInvID 1. The third values group 8888 with FromInvID
        ' not 1, without the movement sign. The fourth adds a fixed group 7777 with property 77,
        ' netting all lines per grouping.
        BCString = " (select a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName , sum(IF(c.DocumentTypeGroupID = 9999,IF(e2.TotalPrice<>0 AND e2.TotalAmount <> 0, (e2.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e2.TotalAmount,0),IF(e.TotalPrice<>0 AND e.TotalAmount <> 0, (e.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e.TotalAmount,0) )) AS TotalPrice  " & _
                    " from document a, docdetail b, DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " c, doctypegroupvalue_" & SelMonth.ToString & "_" & SelYear.ToString & " d, DummyMaterialStandardCost e, ProductLevel pl, Materials m, MaterialDept md, Report_Material_Grouping gp, DocumentType dt, DummyMaterialStandardCostPreviousMonth e2 " & _
                    " where a.DocumentStatus=2 and a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=d.DocumentTypeID " & WhereClause & _
                    " and d.DocumentTypeGroupID=c.DocumentTypeGroupID and b.ProductID=e.MaterialID and b.ProductID=e2.MaterialID and c.GroupProperty<>0 " & _
                    " and md.MaterialDeptCode=gp.MaterialDeptCode and a.DocumentTypeID=dt.DocumentTypeID and a.ShopID=dt.ShopID and dt.LangID=1 " & _
                    " and a.ProductLevelID=pl.ProductLevelID and b.ProductID=m.MaterialID and m.MaterialDeptID=md.MaterialDeptID " & _
                    " and a.DocumentDate >= " & StartPeriod & " AND a.DocumentDate < " & PeriodEndDate & _
                    " and c.DocumentTypeGroupID<>2 AND c.DocumentTypeGroupID<>8888" & _
                    " group by a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName) " & _
                    " UNION (select a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName , sum(IF(c.DocumentTypeGroupID = 9999,IF(e2.TotalPrice<>0 AND e2.TotalAmount <> 0, (e2.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e2.TotalAmount,0),IF(e.TotalPrice<>0 AND e.TotalAmount <> 0, (e.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e.TotalAmount,0) )) AS TotalPrice  " & _
                    " from document a, docdetail b, DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " c, doctypegroupvalue_" & SelMonth.ToString & "_" & SelYear.ToString & " d, DummyMaterialStandardCost e, ProductLevel pl, Materials m, MaterialDept md, Report_Material_Grouping gp, DocumentType dt, DummyMaterialStandardCostPreviousMonth e2 " & _
                    " where a.DocumentStatus=2 and a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=d.DocumentTypeID " & WhereClause & _
                    " and d.DocumentTypeGroupID=c.DocumentTypeGroupID and b.ProductID=e.MaterialID and b.ProductID=e2.MaterialID and c.GroupProperty<>0 " & _
                    " and md.MaterialDeptCode=gp.MaterialDeptCode and a.DocumentTypeID=dt.DocumentTypeID and a.ShopID=dt.ShopID and dt.LangID=1 " & _
                    " and a.ProductLevelID=pl.ProductLevelID and b.ProductID=m.MaterialID and m.MaterialDeptID=md.MaterialDeptID " & _
                    " and a.DocumentDate >= " & StartPeriod & " AND a.DocumentDate < " & PeriodEndDate & _
                    " and c.DocumentTypeGroupID=2 AND FromInvID=1" & _
                    " group by a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName) " & _
                    " UNION (select a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName , sum(IF(e.TotalPrice<>0 AND e.TotalAmount <> 0, (e.TotalPrice*b.UnitSmallAmount)/e.TotalAmount,0) ) AS TotalPrice  " & _
                    " from document a, docdetail b, DocTypeGroup_" & SelMonth.ToString & "_" & SelYear.ToString & " c, doctypegroupvalue_" & SelMonth.ToString & "_" & SelYear.ToString & " d, DummyMaterialStandardCost e, ProductLevel pl, Materials m, MaterialDept md, Report_Material_Grouping gp, DummyMaterialStandardCostPreviousMonth e2 " & _
                    " where a.DocumentStatus=2 and a.documentid=b.documentid and a.shopid=b.shopid and a.documenttypeid=d.DocumentTypeID " & WhereClause & _
                    " and d.DocumentTypeGroupID=c.DocumentTypeGroupID and b.ProductID=e.MaterialID and b.ProductID=e2.MaterialID and c.GroupProperty<>0 " & _
                    " and md.MaterialDeptCode=gp.MaterialDeptCode " & _
                    "  and a.ProductLevelID=pl.ProductLevelID and b.ProductID=m.MaterialID and m.MaterialDeptID=md.MaterialDeptID " & _
                    " and a.DocumentDate >= " & StartPeriod & " AND a.DocumentDate < " & PeriodEndDate & _
                    " and c.DocumentTypeGroupID=8888 AND FromInvID<>1" & _
                    " group by a.ProductLevelID,pl.ProductLevelName, c.DocumentTypeGroupID, c.GroupName, c.GroupProperty, gp.GroupingID, gp.SubGroupingID, gp.GroupingName) " & _
                    " UNION (select a.ProductLevelID,pl.ProductLevelName, 7777, 'คงเหลือวัตถุดิบ', 77, gp.GroupingID, gp.SubGroupingID, gp.GroupingName , sum(IF(e.TotalPrice<>0 AND e.TotalAmount <> 0, (e.TotalPrice*b.UnitSmallAmount*dt.MovementInStock)/e.TotalAmount,0) ) AS TotalPrice  " & _
                    " from document a, docdetail b, DummyMaterialStandardCost e, ProductLevel pl, documenttype dt, Materials m, MaterialDept md, Report_Material_Grouping gp " & _
                    " where a.DocumentStatus=2 and a.documentid=b.documentid and a.shopid=b.shopid " & WhereClause & _
                    " and b.ProductID=e.MaterialID and a.DocumentTypeID=dt.DocumentTypeID and a.ShopID=dt.ShopID and dt.LangID=1 " & _
                    " and md.MaterialDeptCode=gp.MaterialDeptCode " & _
                    "  and a.ProductLevelID=pl.ProductLevelID and b.ProductID=m.MaterialID and m.MaterialDeptID=md.MaterialDeptID " & _
                    " and a.DocumentDate >= " & StartPeriod & " AND a.DocumentDate < " & PeriodEndDate & _
                 " group by a.ProductLevelID,pl.ProductLevelName, gp.GroupingID, gp.SubGroupingID, gp.GroupingName)"

        ' The result table is dropped and recreated for the month and year, with indexes on shop,
        ' group, group property and sub-grouping for later lookups.
        objDB.sqlExecute("DROP TABLE IF EXISTS ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString, objCnn)
        objDB.sqlExecute("create table ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " (ShopID int , ShopName varchar(100), DocumentTypeGroupID int, GroupName varchar(100), GroupProperty smallint, GroupingID int, SubGroupingID int, GroupingName varchar(100), TotalPrice decimal(18,4)) ENGINE=InnoDB", objCnn)
        objDB.sqlExecute("alter table ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " add index `Index1` (`ShopID`, `GroupProperty`, `SubGroupingID`);", objCnn)
        objDB.sqlExecute("alter table ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " add index `Index2` (`ShopID`, `DocumentTypeGroupID`, `GroupProperty`, `SubGroupingID`);", objCnn)
        ' The insert has no column list, so the select's column order fills the table by position:
        ' ProductLevelID lands in ShopID and ProductLevelName in ShopName.
        objDB.sqlExecute("insert into ReportBranchCostTable_" & SelMonth.ToString & "_" & SelYear.ToString & " " & BCString, objCnn)

        GenStartDateTime = DateTimeUtil.CurrentDateTime
        ' GenDataID 1 marks a BranchCostData run. Both timestamps are pasted unquoted, like the
        ' period strings.
        objDB.sqlExecute("insert into HistoryGenData (GenDataID,GenDataName,GenMonth,GenYear,GenDateTime,StartGenDateTime) values (1,'BranchCostData'," & SelMonth.ToString & "," & SelYear.ToString & "," & GenStartDateTime & "," & StartDateStr & ")", objCnn)

        ' The snapshot tables have fixed names shared by every run of this method and are dropped
        ' only after the insert has read them.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCostPreviousMonth", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMaterialStandardCost", objCnn)

        Return Nothing

    End Function
#End Region

End Class
