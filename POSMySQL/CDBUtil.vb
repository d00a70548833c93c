Namespace POSControl
    ''' <summary>
    ''' Runs the reports' SQL on the connection that the caller opened.
    ''' </summary>
    Public Class CDBUtil
        ''' <summary>Fills a DataTable from the query; a SQL error throws.</summary>
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Return List(New MySqlCommand(sql, objCnn))
        End Function

        ''' <summary>Fills a DataTable from a command that carries its own parameters.</summary>
        Public Function List(ByVal command As MySqlCommand) As DataTable
            Dim result As New DataTable
            Using adapter As New MySqlDataAdapter(command)
                adapter.Fill(result)
            End Using
            Return result
        End Function

        ''' <summary>Runs one statement and returns the number of rows it touched; a SQL error throws.</summary>
        Public Function sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection) As Integer
            Using command As New MySqlCommand(sql, objCnn)
                Return command.ExecuteNonQuery()
            End Using
        End Function
    End Class
End Namespace
