Namespace Configuration
    ''' <summary>The shop database's preferences (table Property).</summary>
    Public Class CPreferences
        ''' <summary>The Property row of that PropertyID.</summary>
        Public Function PropertyInfo(ByVal PropertyID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim command As New MySqlCommand("select * from Property where PropertyID=@PropertyID", objCnn)
            command.Parameters.AddWithValue("@PropertyID", PropertyID)
            Return New POSMySQL.POSControl.CDBUtil().List(command)
        End Function
    End Class

    ''' <summary>Shops and branches (table ProductLevel).</summary>
    Public Class CCategory
        ''' <summary>The ProductLevel row of that ID; -999 gives every shop that is not deleted.</summary>
        Public Function GetProductLevel(ByVal ProductLevelID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim command As New MySqlCommand("select * from ProductLevel where (@ProductLevelID=-999 AND Deleted=0) OR ProductLevelID=@ProductLevelID order by ProductLevelOrder, ProductLevelID", objCnn)
            command.Parameters.AddWithValue("@ProductLevelID", ProductLevelID)
            Return New POSMySQL.POSControl.CDBUtil().List(command)
        End Function
    End Class

    ''' <summary>Property.FrontSystemType values.</summary>
    Public Enum FrontSystemType
        Bakery_mode = 1
    End Enum
End Namespace
