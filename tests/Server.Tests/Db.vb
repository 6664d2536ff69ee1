Imports System.Data.Odbc

''' <summary>
''' The test database: RALNORIX_CONNECTION, or the MariaDB server that .ci/mariadb starts.
''' </summary>
Friend Module Db
    Friend ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("RALNORIX_CONNECTION"),
        "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3307;Database=ralnorix_test;Uid=ralnorix;Pwd=ralnorix-test;Option=2")

    Friend ReadOnly Tables As String() = {"Application", "InstallationCodes", "SystemIdentifiers", "UniqueInstalls",
        "CustomData", "Extensions", "ServerMetaData", "ServerLicenseCertificates"}

    Friend Function Query(sql As String) As DataTable
        Using c As New OdbcConnection(ConnectionString), da As New OdbcDataAdapter(sql, c)
            Dim t As New DataTable
            da.Fill(t)
            Return t
        End Using
    End Function

    Friend Sub DropTables()
        Using c As New OdbcConnection(ConnectionString), cmd As New OdbcCommand("DROP TABLE IF EXISTS " & String.Join(", ", Tables), c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A fresh application name (word characters, at most 50).</summary>
    Friend Function NewAppName() As String
        Return "App" & Guid.NewGuid().ToString("N").Substring(0, 16)
    End Function
End Module

''' <summary>
''' Starts the database tests on an empty schema made by the server itself.
''' </summary>
Public Class DatabaseFixture
    Public Sub New()
        Db.DropTables()
        Call New ServiceSupport(Db.ConnectionString, "odbc", "127.0.0.1").CreateOrVerifyDB()
    End Sub
End Class

<CollectionDefinition("MariaDB")>
Public Class MariaDbCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class
