Imports System.Globalization

Namespace GlobalFunctions
    ''' <summary>
    ''' Dates as the reports paste them into SQL (quoted literals) or show them.
    ''' </summary>
    Public Class MyDateTime
        ''' <summary>Now, as a quoted SQL datetime literal.</summary>
        Public Function CurrentDateTime() As String
            Return "'" & Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>The day, month and year as a quoted SQL date literal.</summary>
        Public Function FormatDate(ByVal SelDay As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer) As String
            Return "'" & New Date(SelYear, SelMonth, SelDay).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>The date as display text; "DateOnly" leaves out the time.</summary>
        Public Function FormatDateTime(ByVal Value As Date, ByVal FormatType As String) As String
            If FormatType = "DateOnly" Then
                Return Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
            End If
            Return Value.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Printed document numbers.
    ''' </summary>
    Public Class FormatText
        ''' <summary>The document number: header text, two-digit year and month, then the running number.</summary>
        Public Function GetReceiptHeader(ByVal Header As String, ByVal DocYear As Integer, ByVal DocMonth As Integer, ByVal DocID As Integer) As String
            Return Header & (DocYear Mod 100).ToString("00") & DocMonth.ToString("00") & "/" & DocID.ToString("00000")
        End Function
    End Class
End Namespace
