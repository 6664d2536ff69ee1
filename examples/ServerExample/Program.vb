''' <summary>
''' The license server library on a local MariaDB reached through ODBC: creates or verifies the
''' server's tables, runs the diagnostics, prints the server's own license state and shows a
''' management call that the server's license check refuses. The connection string is read from
''' RALNORIX_CONNECTION; without it the database that .ci/mariadb starts is used.
''' </summary>
Public Module Program
    Public Function Main() As Integer
        Dim connection = If(Environment.GetEnvironmentVariable("RALNORIX_CONNECTION"),
            "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3307;Database=ralnorix_test;Uid=ralnorix;Pwd=ralnorix-test;Option=2")
        Dim server As New ServiceSupport(connection, "odbc", "127.0.0.1")

        server.CreateOrVerifyDB()
        Console.WriteLine("Database tables created or verified.")

        Console.WriteLine("Diagnostics passed: " & server.AdditionalDiagnostics().ToString())
        For Each entry In XDocument.Parse(server.ServerDiagnostics("additionaldiagnostics")).Root.Elements("diagnosticentry")
            Console.WriteLine("  [" & entry.Element("eventtype").Value & "] " & entry.Element("message").Value.Trim())
        Next

        Console.WriteLine("Server license: " & CType(server.LicenseType(), LicenseTypes).ToString())
        Try
            server.GetApplicationList()
            Console.WriteLine("GetApplicationList answered.")
        Catch ex As MachineLicenseException
            Console.WriteLine("GetApplicationList refused: " & ex.ExceptionType.ToString() & " (" & ex.Message & ")")
        End Try
        Return 0
    End Function
End Module
