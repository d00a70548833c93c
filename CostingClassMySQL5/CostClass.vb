Namespace pRoMiSeCosting
    ''' <summary>
    ''' Material costs for the cost reports, computed from the stock documents.
    ''' </summary>
    Public Class CostClass
        ''' <summary>
        ''' Creates (or replaces) table TableName with one row per material (every row of Materials) for that
        ''' month: the stock at the month's start, from its approved opening documents (DocumentTypeID 10), valued
        ''' at what they carry; the month's approved receipts into stock from outside (FromInvID 0), the opening
        ''' documents left out; and their sums. Zeros where a material has no document in the month. ShopID 0
        ''' takes every shop.
        ''' </summary>
        Public Sub MaterialStdCost(ByVal TableName As String, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal ShopID As Integer, ByVal objCnn As MySqlConnection)
            Dim objDB As New POSMySQL.POSControl.CDBUtil()
            objDB.sqlExecute("DROP TABLE IF EXISTS " & TableName, objCnn)
            objDB.sqlExecute("create table " & TableName & " (MaterialID int, BeginningAmount decimal(18,4), BeginningPricePerUnit decimal(18,4), RecTotalAmount decimal(18,4), RecTotalPrice decimal(18,4), TotalAmount decimal(18,4), TotalPrice decimal(18,4), KEY MaterialIndex (MaterialID))", objCnn)
            Dim command As New MySqlCommand("insert into " & TableName & " select m.MaterialID, IFNULL(BeginningAmount,0), IFNULL(BeginningPrice/NULLIF(BeginningAmount,0),0), " &
                "IFNULL(RecTotalAmount,0), IFNULL(RecTotalPrice,0), IFNULL(BeginningAmount+RecTotalAmount,0), IFNULL(BeginningPrice+RecTotalPrice,0) from Materials m left outer join (" &
                "select b.ProductID, SUM(IF(a.DocumentTypeID=10, b.UnitSmallAmount, 0)) AS BeginningAmount, SUM(IF(a.DocumentTypeID=10, b.ProductNetPrice, 0)) AS BeginningPrice, " &
                "SUM(IF(a.DocumentTypeID<>10 AND dt.MovementInStock=1 AND a.FromInvID=0, b.UnitSmallAmount, 0)) AS RecTotalAmount, " &
                "SUM(IF(a.DocumentTypeID<>10 AND dt.MovementInStock=1 AND a.FromInvID=0, b.ProductNetPrice, 0)) AS RecTotalPrice " &
                "from document a inner join docdetail b ON a.DocumentID=b.DocumentID AND a.ShopID=b.ShopID " &
                "left outer join DocumentType dt ON a.DocumentTypeID=dt.DocumentTypeID AND a.ShopID=dt.ShopID AND dt.LangID=1 " &
                "where a.DocumentStatus=2 AND a.DocumentDate >= @StartDate AND a.DocumentDate < @EndDate AND (@ShopID=0 OR a.ProductLevelID=@ShopID) " &
                "group by b.ProductID) std ON m.MaterialID=std.ProductID", objCnn)
            Dim StartDate As New Date(SelYear, SelMonth, 1)
            command.Parameters.AddWithValue("@StartDate", StartDate)
            command.Parameters.AddWithValue("@EndDate", StartDate.AddMonths(1))
            command.Parameters.AddWithValue("@ShopID", ShopID)
            command.ExecuteNonQuery()
        End Sub

        ''' <summary>The costing method set in Property.CostingType; -1 when none is set.</summary>
        Public Function ChkCostingType(ByVal objCnn As MySqlConnection) As Integer
            Dim dtProperty As DataTable = New BackOfficeClass.Configuration.CPreferences().PropertyInfo(1, objCnn)
            If dtProperty.Rows.Count = 0 OrElse IsDBNull(dtProperty.Rows(0)("CostingType")) Then Return -1
            Return CInt(dtProperty.Rows(0)("CostingType"))
        End Function
    End Class
End Namespace
