' Gives each StReports instance its own helper objects, created along with the instance, for the
' class's members to use.
Imports System
Imports System.Data.OleDb
Imports MySql.Data
Imports MySql.Data.Types
Imports BackOfficeClass

Partial Public Class StReports
    ''' <summary>
    ''' Dim fields at class level are Private, so these helpers are reachable only inside StReports.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil()
    Dim DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
    Dim FormatDocNumber As New POSMySQL.GlobalFunctions.FormatText()
    Dim getInfo As New BackOfficeClass.Configuration.CCategory()
    Dim CostInfo As New CostingClassMySQL5.pRoMiSeCosting.CostClass
End Class
