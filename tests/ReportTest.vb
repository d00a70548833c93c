''' <summary>The base of the report tests: the seeded database, a StReports and fresh sales work tables.</summary>
<Collection("Database")>
Public MustInherit Class ReportTest
    Protected ReadOnly Cnn As MySqlConnection
    Protected ReadOnly Reports As New StReports()
    Protected Const November As String = "'2026-11-01'", December As String = "'2026-12-01'", January As String = "'2027-01-01'"

    Protected Sub New(fixture As DatabaseFixture)
        Cnn = fixture.Connection
        Reports.GenSaleData(Cnn)
    End Sub

    Protected Function Scalar(sql As String) As Object
        Return New MySqlCommand(sql, Cnn).ExecuteScalar()
    End Function

    Protected Function Table(sql As String) As DataTable
        Return New POSMySQL.POSControl.CDBUtil().List(sql, Cnn)
    End Function

    ''' <summary>The values of one column of a DataTable, as text.</summary>
    Protected Shared Function Column(data As DataTable, name As String) As String()
        Return data.AsEnumerable().Select(Function(r) Convert.ToString(r(name), Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function

    ''' <summary>Each row of a DataTable as the values of the named columns joined with ":".</summary>
    Protected Shared Function Rows(data As DataTable, ParamArray names As String()) As String()
        Return data.AsEnumerable().Select(Function(r) String.Join(":", names.Select(Function(n) Convert.ToString(r(n))))).ToArray()
    End Function
End Class
