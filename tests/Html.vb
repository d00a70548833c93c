Imports System.Text.RegularExpressions

''' <summary>Reads the cells of the HTML rows that the reports return.</summary>
Public Module Html
    ''' <summary>The texts of the cells of the first row whose first cell reads Label (tags stripped).</summary>
    Public Function RowCells(html As String, label As String) As String()
        For Each row In html.Split("<tr")
            Dim cells = Regex.Matches(row, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).
                Select(Function(c) Regex.Replace(c.Groups(1).Value, "<[^>]+>", "").Trim()).ToArray()
            If cells.Length > 0 AndAlso cells(0) = label Then Return cells
        Next
        Throw New Xunit.Sdk.XunitException("no row " & label & " in " & html)
    End Function
End Module
