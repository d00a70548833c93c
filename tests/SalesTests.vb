<Collection("Database")>
Public Class SalesTests
    ReadOnly Cnn As MySqlConnection
    ReadOnly Reports As New StReports()

    Public Sub New(fixture As DatabaseFixture)
        Cnn = fixture.Connection
        Reports.GenSaleData(Cnn)
    End Sub

    Function Scalar(sql As String) As Object
        Return New MySqlCommand(sql, Cnn).ExecuteScalar()
    End Function

    <Fact>
    Public Sub GenSaleDataCopiesEveryOrderAndPaymentLine()
        Assert.Equal(6L, Scalar("select count(*) from DummyTran"))
        Assert.Equal(4L, Scalar("select count(*) from DummyTranPayment"))
        Assert.Equal(340D, CDec(Scalar("select sum(SalePrice) from DummyTran where TransactionStatusID=2")))
    End Sub

    Function SalesAll(byShop As Boolean, groupBy As Integer, ByRef payTypes As DataTable) As String
        Dim output As String = "", total As Double, graph As New DataSet
        Return Reports.SaleReportsAll(payTypes, output, total, graph, True, "#eee", "#ccc", 1, 0, byShop, False, False, groupBy,
            "'2026-11-01'", "'2026-12-01'", 0, 0, 0, True, False, False, Cnn)
    End Function

    <Fact>
    Public Sub SaleReportsAllByShop()
        Dim payTypes As DataTable = Nothing
        Dim html = SalesAll(True, 0, payTypes)
        Assert.Contains("Shop One", html)
        Assert.Contains("Shop Two", html)
        Assert.Equal(2, payTypes.Rows.Count)
        Console.WriteLine(html)
    End Sub
End Class
