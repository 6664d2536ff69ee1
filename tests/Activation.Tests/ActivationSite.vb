Imports System.IO
Imports Server = Ralnorix.LicenseServer40

''' <summary>
''' The activation site (RalnorixLicenseServer40/site) under .ci/webhost on 127.0.0.1:18380,
''' on the database its web.config names, with applications made behind the server's license
''' check through its LicenseStore.
''' </summary>
Public Class ActivationSite
    Implements IDisposable

    Public Const Url As String = "http://127.0.0.1:18380"
    ''' <summary>
    ''' Four directories above the test binaries' folder. The .ci/webhost script and the site's
    ''' web.config paths are relative to it, and the script runs there.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' Taken from the add element whose key is ConnectionString. Single throws unless there is
    ''' exactly one.
    ''' </summary>
    Public Shared ReadOnly ConnectionString As String = XDocument.Load(Path.Combine(Root, "RalnorixLicenseServer40/site/web.config")).
        Descendants("add").Single(Function(e) e.@key = "ConnectionString").@value

    Public Sub New()
        ' The tables exist before the site starts, so the site never sees an empty database.
        Call New Server.ServiceSupport(ConnectionString, "odbc", "127.0.0.1").CreateOrVerifyDB()
        ' Fails the fixture if the host script does not report success.
        Assert.True(WebHost("start RalnorixLicenseServer40/site 18380"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        WebHost("stop 18380")
    End Sub

    Private Shared Function WebHost(args As String) As Boolean
        Dim p = Process.Start(New ProcessStartInfo("bash", ".ci/webhost " & args) With {.WorkingDirectory = Root, .UseShellExecute = False})
        ' Returns False when the script is still running after 150 s or exits with a nonzero code.
        Return p.WaitForExit(150000) AndAlso p.ExitCode = 0
    End Function

    ''' <summary>A new application (warning at 1 install, block at 2, 30 demo days); returns its public key.</summary>
    Public Shared Function NewApplication(name As String, password As String) As String
        Using store As New Server.LicenseStore(ConnectionString, Server.ConnectionKind.MySQL)
            store.AddApplication(name, "", 1, 2, 30, password, 0, BuiltInMatchAlgorithms.newdefault)
            ' Finds the new application's row by name in the list. Single throws unless exactly
            ' one row matches.
            Return CStr(store.GetApplicationList(True).Tables(0).Select("ApplicationName = '" & name & "'").Single()("SignatureKey"))
        End Using
    End Function

    Public Shared Function KeyPair(name As String) As String
        Using store As New Server.LicenseStore(ConnectionString, Server.ConnectionKind.MySQL)
            ' Reads SignatureKey from the first row of the application's raw data. The tests use
            ' it as the owner's key.
            Return CStr(store.GetRawApplicationData(name).Tables(0).Rows(0)("SignatureKey"))
        End Using
    End Function

    Public Shared Function NewCodes(name As String, count As Integer) As String()
        Using store As New Server.LicenseStore(ConnectionString, Server.ConnectionKind.MySQL)
            Return store.CreateInstallCodes(name, count, Nothing)
        End Using
    End Function
End Class

''' <summary>
''' Classes in the "Site" collection share one ActivationSite. It is started once before them and
''' disposed after them all.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of ActivationSite)
End Class
