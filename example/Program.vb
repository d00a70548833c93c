''' <summary>
''' Builds the sales work tables and prints the sales-by-shop report of a date range as HTML.
''' Usage: dotnet run --project example [START END], dates as yyyy-MM-dd (END excluded).
''' </summary>
Module Program
    Sub Main(args As String())
        Dim connectionString = If(Environment.GetEnvironmentVariable("REPORT_DB_CONNECTION"),
            "Server=127.0.0.1;Port=3307;Uid=root;Database=shop;CharSet=utf8mb4;SslMode=None")
        Dim startDate = If(args.Length > 1, args(0), Today.AddDays(1 - Today.Day).ToString("yyyy-MM-dd"))
        Dim endDate = If(args.Length > 1, args(1), Today.AddDays(1 - Today.Day).AddMonths(1).ToString("yyyy-MM-dd"))
        Using connection As New MySqlConnection(connectionString)
            connection.Open()
            Dim reports As New ReportModuleMySQL5.StReports()
            reports.GenSaleData(connection)
            Dim payTypes As DataTable = Nothing, output As String = "", grandTotal As Double, graph As New DataSet
            Dim html = reports.SaleReportsAll(payTypes, output, grandTotal, graph, True, "#eeeeee", "#cccccc", 1, 0, True, False, False, 0,
                "'" & startDate & "'", "'" & endDate & "'", 0, 0, 0, True, False, False, connection)
            Console.WriteLine("<table>" & html)
        End Using
    End Sub
End Module
