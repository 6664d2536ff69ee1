Imports System.Security.Principal

''' <summary>
''' The public face of the server on the MariaDB test database: construction, schema, the refusals of
''' the unlicensed server, diagnostics, roles and addresses.
''' </summary>
<Collection("MariaDB")>
Public Class ServiceSupportTests

    ''' <summary>
    ''' Each call makes a new server object; localIps lists the addresses it treats as local.
    ''' </summary>
    Private Shared Function NewServer(Optional localIps As String = "127.0.0.1") As ServiceSupport
        Return New ServiceSupport(Db.ConnectionString, "odbc", localIps)
    End Function

    Private Shared Function Refusal(action As Action) As MachineLicenseException.MachineLicenseExceptionTypes
        Return Assert.Throws(Of MachineLicenseException)(action).ExceptionType
    End Function

    ' Job 1
    <Fact> Public Sub ConstructorTakesOdbcAndRefusesUnknownTypeAndMissingConnection()
        Assert.Equal("odbc", NewServer().ConnectionTypeName)
        ' Construction itself fails, both for an unknown type name and for an empty connection
        ' string, each with its own exception type.
        Dim ex = Assert.Throws(Of MachineLicenseException)(Function() New ServiceSupport(Db.ConnectionString, "postgres", "127.0.0.1"))
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.InvalidConnectionType, ex.ExceptionType)
        Assert.StartsWith("The connection type is not valid", ex.Message)
        ex = Assert.Throws(Of MachineLicenseException)(Function() New ServiceSupport("", "odbc", "127.0.0.1"))
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.MissingConnectionString, ex.ExceptionType)
    End Sub

    ' Job 2
    <Fact> Public Sub CreateOrVerifyDBCreatesEveryTableThenVerifiesWithoutChange()
        ' Drops every table of the shared database. The collection keeps these tests from running
        ' alongside the others, and the calls below recreate the schema they need.
        Db.DropTables()
        ' Captures each table's definition as SHOW CREATE TABLE text joined by line feeds, so two
        ' runs compare as one string.
        Dim schema = Function() String.Join(vbLf, Db.Tables.Select(Function(t) Db.Query("SHOW CREATE TABLE " & t).Rows(0)(1)))
        NewServer().CreateOrVerifyDB()
        Dim created = schema()
        ' A second call on an existing schema must leave every definition unchanged.
        NewServer().CreateOrVerifyDB()
        Assert.Equal(created, schema())
    End Sub

    ' Job 3
    <Fact> Public Sub UnlicensedServerRefusesLicensedMethodsAndHostedInstall()
        Dim s = NewServer()
        Assert.Equal(CInt(LicenseTypes.Unlicensed), s.LicenseType())
        Dim unlicensed = MachineLicenseException.MachineLicenseExceptionTypes.ServerUnlicensed
        Assert.Equal(unlicensed, Refusal(Sub() s.GetApplicationList()))
        Assert.Equal(unlicensed, Refusal(Sub() s.CreateNewApplication(Db.NewAppName(), "", 0, 1, 30, "", 0, BuiltInMatchAlgorithms.newdefault)))
        Assert.Equal(unlicensed, Refusal(Sub() s.GetNewInstallCodes("AnyApp", 1)))
        Assert.Equal(unlicensed, Refusal(Sub() s.SetServerMetaVariable("Plugin", "AnyApp", "key", False, "name", "value")))
        ' The hosted install reports NoSuchApplication rather than throwing.
        Assert.Equal(InstallErrorResults.NoSuchApplication, s.HostedInstall(New InstallationCode2().Item("PASSWORD1")))
        ' This diagnostic answers with an empty element instead of a refusal.
        Assert.Equal("<licenseddomains />", s.ServerDiagnostics("licenseddomains"))
    End Sub

    ' Job 6
    <Fact> Public Sub DiagnosticsRunAndServerLogHoldsEntriesBetweenDates()
        Dim s = NewServer()
        Assert.True(s.AdditionalDiagnostics())
        Dim additional = s.ServerDiagnostics("additionaldiagnostics")
        Assert.Contains("The server is not licensed.", additional)
        Assert.Contains("Encryption verified", additional)

        Dim marker = Guid.NewGuid().ToString()
        ' Before and after bracket the logged entry: the first query must find it, and the second,
        ' which ends one tick earlier, must not.
        Dim before = Now
        ServiceSupport.ReportError("marker " & marker, TraceLevel.Error)
        Dim after = Now
        Assert.Contains(marker, ServiceSupport.GetServerLog(before, after))
        Assert.DoesNotContain(marker, ServiceSupport.GetServerLog(Date.MinValue, before.AddTicks(-1)))
        ' The same entry appears in the tracelog diagnostic with its event type.
        Dim entries = XDocument.Parse(s.ServerDiagnostics("tracelog")).Root.Elements("diagnosticentry")
        Assert.Contains(entries, Function(e) e.Element("message").Value = "marker " & marker AndAlso e.Element("eventtype").Value = "Error")
    End Sub

    ' Job 7
    <Fact> Public Sub AllowedRolesAndLocalIpsDecideWhoIsServed()
        ' Local addresses are comma-separated and may be single addresses or start-end ranges.
        Dim s = NewServer("127.0.0.1, 10.0.0.0-10.255.255.255")
        Dim admin As New GenericPrincipal(New GenericIdentity("ann"), {"Admins"})
        ' With no roles set, no principal is served.
        Assert.False(s.IsValidRole(admin))
        ' Roles are separated by semicolons. Below, the domain-qualified entry matches a principal
        ' whose role lacks the prefix, while a role equal to the prefix alone matches nothing.
        s.AllowedRoles = "CORP\Admins;Ops"
        Assert.True(s.IsValidRole(admin))
        Assert.True(s.IsValidRole(New GenericPrincipal(New GenericIdentity("olf"), {"Ops"})))
        Assert.False(s.IsValidRole(New GenericPrincipal(New GenericIdentity("bob"), {"Users", "CORP"})))
        ' An address inside the listed range is local; the address just past its upper end, an
        ' unlisted private address and an IPv6 address are not.
        Assert.True(s.IsLocalIp("127.0.0.1"))
        Assert.True(s.IsLocalIp("10.200.3.4"))
        Assert.False(s.IsLocalIp("11.0.0.0"))
        Assert.False(s.IsLocalIp("192.168.1.10"))
        Assert.False(s.IsLocalIp("a00::1"))
    End Sub

End Class
