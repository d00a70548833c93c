Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh test database made from db/schema.sql and seed.sql, on the server that the setting
''' REPORT_DB_CONNECTION names (db/start.sh starts it).
''' </summary>
Public Class DatabaseFixture
    Implements IDisposable

    ''' <summary>
    ''' Opened once in the constructor and shared by every test class in the Database collection
    ''' until Dispose closes it.
    ''' </summary>
    Public ReadOnly Connection As MySqlConnection

    Public Sub New()
        ' Without the environment variable, a local server on port 3307 with the database shop is
        ' used.
        Dim builder As New MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("REPORT_DB_CONNECTION"),
            "Server=127.0.0.1;Port=3307;Uid=root;Database=shop;CharSet=utf8mb4;SslMode=None"))
        ' The suffix keeps the configured database itself out of the drop below: shop becomes
        ' shop_test.
        builder.Database = builder.Database & "_test"
        Dim database As String = builder.Database
        ' Cleared so the server connection does not select the database it is about to drop and
        ' create.
        builder.Database = ""
        Using server As New MySqlConnection(builder.ConnectionString)
            server.Open()
            Call New MySqlCommand("DROP DATABASE IF EXISTS `" & database & "`; CREATE DATABASE `" & database & "` CHARACTER SET utf8mb4", server).ExecuteNonQuery()
        End Using
        builder.Database = database
        Connection = New MySqlConnection(builder.ConnectionString)
        Connection.Open()
        ' The schema runs before the seed, and both files are read from the test output folder.
        For Each script In {"schema.sql", "seed.sql"}
            Call New MySqlScript(Connection, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, script))).Execute()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Dispose()
    End Sub
End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class
