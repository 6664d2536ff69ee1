Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports System.IO
Imports System.Threading
Imports System.Xml

''' <summary>
''' A fresh database ralnorix_plugins with the applications that RalnorixLicenseServer40.dll.config
''' names (PluginApp: the example plug-in and notify object; MatchApp: DomainSystemMatch) and a
''' PlainApp without plug-ins. The example plug-in writes its calls to the file EXAMPLEPLUGIN_LOG.
''' </summary>
Public Class PluginFixture
    Implements IDisposable
    ''' <summary>
    ''' Points at the plug-in tests' own database, which the constructor drops and creates anew on
    ''' each run.
    ''' </summary>
    Friend Const ConnectionString As String = "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3307;Database=ralnorix_plugins;Uid=ralnorix;Pwd=ralnorix-test;Option=2"
    Friend Const Password As String = "PASSWORD1"
    Friend Shared ReadOnly LogFile As String = Path.Combine(Path.GetTempPath(), "ExamplePlugin-" & Guid.NewGuid().ToString("N") & ".log")

    Public Sub New()
        ' Connects through the other test database instead, since the plug-in database may be
        ' absent and is about to be dropped.
        Using c As New OdbcConnection(ConnectionString.Replace("ralnorix_plugins", "ralnorix_test")), cmd As New OdbcCommand("DROP DATABASE IF EXISTS ralnorix_plugins", c)
            c.Open()
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE DATABASE IF NOT EXISTS ralnorix_plugins"
            cmd.ExecuteNonQuery()
        End Using
        ' Set for this process before any server object is built here, so every later server in
        ' the run logs to the same unique file.
        Environment.SetEnvironmentVariable("EXAMPLEPLUGIN_LOG", LogFile)
        ' The server makes the empty schema itself; the applications are then added directly
        ' through LicenseStore.
        Call New ServiceSupport(ConnectionString, "odbc", "127.0.0.1").CreateOrVerifyDB()
        Using store As New LicenseStore(ConnectionString, ConnectionKind.MySQL)
            For Each app In {"PluginApp", "MatchApp", "PlainApp"}
                ' All three share the password and install limits, so only the server's
                ' configuration sets them apart.
                store.AddApplication(app, "", 1, 2, 30, Password, 0, BuiltInMatchAlgorithms.newdefault)
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' File.Delete does nothing when the plug-in never wrote the log.
        File.Delete(LogFile)
    End Sub
End Class


''' <summary>
''' The example plug-in configured beside the server. The server is unlicensed: the tests begin
''' behind its license checks, through LicenseStore, LicenseCertificate2 and ServerDataEntry.
''' </summary>
Public Class PluginTests
    Implements IClassFixture(Of PluginFixture)

    Private Const Password As String = PluginFixture.Password
    ''' <summary>
    ''' The configured object name; Job 3 also passes it upper-cased, and the lookup still succeeds.
    ''' </summary>
    Private Const PluginName As String = "ExamplePlugin.LicensePlugin"

    Private Shared Function NewStore() As LicenseStore
        Return New LicenseStore(PluginFixture.ConnectionString, ConnectionKind.MySQL)
    End Function

    Private Shared Function NewServer() As ServiceSupport
        Return New ServiceSupport(PluginFixture.ConnectionString, "odbc", "127.0.0.1")
    End Function

    Private Shared Function NewCode(app As String) As String
        Using store = NewStore()
            Return store.CreateInstallCodes(app, 1, Nothing).Single()
        End Using
    End Function

    Private Shared Function KeyPair(app As String) As String
        Using store = NewStore()
            ' SignatureKey holds the full key pair, which Register needs both to encrypt the
            ' request and to decrypt the reply.
            Return CStr(store.GetRawApplicationData(app).Tables(0).Rows(0)("SignatureKey"))
        End Using
    End Function

    Private Shared Function Log() As String()
        ' Empty until the plug-in writes its first call.
        Return If(File.Exists(PluginFixture.LogFile), File.ReadAllLines(PluginFixture.LogFile), {})
    End Function

    Private Class Registration
        ''' <summary>
        ''' Keeps the encrypted request and its session key, so Job 1 can feed the same request to
        ''' LicenseCertificate2 again.
        ''' </summary>
        Public Stream, SessionKey As Byte(), Result As SigningResults, PluginResult As Integer, Cert As XmlDocument
    End Class

    ''' <summary>
    ''' A client's request for the system through the activation call (which runs unlicensed), and
    ''' the certificate the server signed, decrypted as the client would, or Nothing.
    ''' </summary>
    Private Shared Function Register(app As String, code As String, system As String, Optional domain As String = Nothing, Optional block As Boolean = False) As Registration
        Dim ids As New List(Of ISystemIdentifier) From {New FixedIdentifier("NICMAC", system)}
        ' The domain identifier is sent only when one is given; Job 6's domain match compares it.
        If domain IsNot Nothing Then ids.Add(New FixedIdentifier("DLS_domaininfo2", domain))
        ' A Nothing code makes a demo request, which also needs DemoExpiration, set below.
        Dim request As New LicenseValidator(If(code Is Nothing, Nothing, New InstallationCode2(code, Password)), app, Password, BuiltInMatchAlgorithms.newdefault, Nothing)
        request.SetSystemIdentifiers(ids.ToArray(), True)
        If code Is Nothing Then request.DemoExpiration = 30
        request.CustomData = New StringDictionary From {{"customer", "acme"}}
        ' Job 1 expects a request carrying this value to end in PluginBlock.
        If block Then request.CustomData("block") = "yes"
        Dim keys = KeyPair(app), clearKey As Byte() = Nothing, r As New Registration
        ' Encrypts to the public half; SessionKey and clearKey come back by reference and are
        ' needed again to decrypt the reply.
        r.Stream = LicenseCrypto.EncryptDocument(LicenseCrypto.ExportPublicKeyXml(keys), request.CreateLicenseDocument(), r.SessionKey, clearKey)
        ' Result and PluginResult are filled by reference; a refused request returns Nothing, and
        ' Cert then stays Nothing.
        Dim reply = NewServer().RegisterLicense(app, r.Stream, r.SessionKey, r.Result, r.PluginResult)
        If reply IsNot Nothing Then r.Cert = LicenseCrypto.DecryptCertificate(keys, reply, r.SessionKey, clearKey)
        Return r
    End Function

    Private Shared Function InstallGuid(cert As XmlDocument) As String
        ' The GUID element names the unique install, which stays the same when the same system
        ' registers the code again.
        Return cert.GetElementsByTagName("GUID")(0).InnerText
    End Function

    Private Shared Function Refusal(action As Action) As MachineLicenseException.MachineLicenseExceptionTypes
        Return Assert.Throws(Of MachineLicenseException)(action).ExceptionType
    End Function

    ' Job 1
    <Fact> Public Sub PreviewBlocksOrPassesAndServerDataReachesTheClient()
        Dim code = NewCode("PluginApp")
        Dim blocked = Register("PluginApp", code, "SYSA", block:=True)
        Assert.Null(blocked.Cert)
        Assert.Equal(SigningResults.PluginBlock, blocked.Result)
        ' Worked: 10000, plus 100 times the error offset 3 that Job 4's diagnostics report for
        ' this plug-in, plus the InvalidCode value.
        Assert.Equal(10000 + 3 * 100 + SigningResults.InvalidCode, blocked.PluginResult)
        Dim passed = Register("PluginApp", code, "SYSA")
        Assert.Equal(SigningResults.Success, passed.Result)
        ' The blocked request and the passed one each leave one preview line for this code.
        Assert.Equal(2, Log().Count(Function(l) l = "PreviewCertificate|PluginApp|" & code & "|InstallationCode"))
        ' A code entered on a machine that holds a demo install is previewed as well.
        Assert.Equal(SigningResults.Success, Register("PluginApp", Nothing, "SYSD").Result)
        Assert.Equal(SigningResults.PluginBlock, Register("PluginApp", NewCode("PluginApp"), "SYSD", block:=True).Result)

        ' The unlicensed server signs without server data or metadata (LicenseCertificate2.OkToRegister
        ' embeds them only when ServerLicenseLevel > 0). Behind that check, its steps on this request:
        Assert.Equal(0, passed.Cert.GetElementsByTagName("ServerData").Count)
        Dim keys = KeyPair("PluginApp"), uid = InstallGuid(passed.Cert), content As XmlElement = Nothing, result As SigningResults
        Dim doc As New XmlDocument
        Using store = NewStore(), metadata As New ServerMetadata(store)
            ' Replays the same encrypted request with its session key, as the server does when
            ' signing it.
            Dim authority = LicenseCertificate2.CreateFromByteStream("PluginApp", passed.Stream, passed.SessionKey, result, store, False)
            Dim serverData = ServerDataEntry.GetServerDataBase64("PluginApp", uid, code, authority.CustomDataSnapshot)
            ' PlainApp has no plug-in configured, so it gets no server data.
            Assert.Null(ServerDataEntry.GetServerDataBase64("PlainApp", uid, code, authority.CustomDataSnapshot))
            ServerDataEntry.ProvideServerData2(authority, store, 0, False, uid, SigningResults.Success, Nothing)
            ' VerifyDocument hands back the signed content. It is copied into a new document so
            ' that both data elements can be added and the whole re-signed with the application's
            ' key.
            Assert.Equal(LicenseCrypto.VerifyDocResults.Success, LicenseCrypto.VerifyDocument(LicenseCrypto.ExportPublicKeyXml(keys), passed.Cert, content))
            doc.AppendChild(doc.ImportNode(content, True))
            LicenseValidator.SetElementText(doc, "ServerData", serverData)
            LicenseValidator.SetElementText(doc, "ServerMetaData", metadata.GetMergedMetaData("PluginApp", code, uid))
            Assert.True(LicenseCrypto.SignDocument(keys, doc))
        End Using

        ' The client reports the same NICMAC value that the certificate was registered for, so it
        ' matches.
        Dim client As New Ralnorix.MachineLicense35.ClientLicense("PluginApp", Password, LicenseCrypto.ExportPublicKeyXml(keys)) With {
            .ExcludeDefaultSystemIdentifiers = True, .AdditionalSystemIdentifiers = {New FixedIdentifier("NICMAC", "SYSA")},
            .TimerServerSettings = TimeServerOptions.Disable}
        Assert.Equal(ValidationStatus.Success, client.VerifyLicense(False, doc))
        ' The server data decodes to the request's custom data pair, written as key=value in
        ' UTF-8.
        Assert.Equal("customer=acme", Text.Encoding.UTF8.GetString(Convert.FromBase64String(client.ServerData)))
        ' The merged metadata reaches the client, where Seats is read back as the string 5.
        Assert.Equal("5", client.ServerMetaData("Seats"))
    End Sub

    ' Job 2
    <Fact> Public Sub CreatedCodesAreHandedToThePlugin()
        Dim server = NewServer()
        ' The public method is refused while the server is unlicensed, so the codes come straight
        ' from the store and are handed to ServerDataEntry.
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.ServerUnlicensed, Refusal(Sub() server.GetNewInstallCodes("PluginApp", 2)))
        Using store = NewStore()
            Dim codes = store.CreateInstallCodes("PluginApp", 2, Nothing)
            ServerDataEntry.InstallationCodesCreated("PluginApp", server, store, codes)
            ' The plug-in logs all the created codes on one line, comma-joined in the order the
            ' store returned them.
            Assert.Contains("InstallationCodesCreated|PluginApp|" & String.Join(",", codes), Log())
        End Using
    End Sub

    ' Job 3
    <Fact> Public Sub ExternalCommandIsAnsweredByTheNamedPluginOnly()
        Dim server = NewServer(), code = NewCode("PluginApp")
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.ServerUnlicensed,
                     Refusal(Sub() server.PluginCommand(PluginName, "PluginApp", "codeguid", code, Nothing, CType(Nothing, IDictionary))))
        Using store = NewStore()
            ' The upper-cased name still finds the plug-in, and the command's answer equals the
            ' code's GUID from the store.
            Assert.Equal(store.GetInstallCode("PluginApp", code), ServerDataEntry.RunExternalCommand(server, store, PluginName.ToUpper(), "PluginApp", "codeguid", code, Nothing, Nothing))
            Assert.Contains("ExternalCommand|PluginApp|codeguid|" & code, Log())
            ' The same plug-in name under PlainApp, which has none configured, is refused with
            ' InvalidPluginObject.
            Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.InvalidPluginObject,
                         Refusal(Sub() ServerDataEntry.RunExternalCommand(server, store, PluginName, "PlainApp", "codeguid", code, Nothing, Nothing)))
        End Using
    End Sub

    ' Job 4
    <Fact> Public Sub DiagnosticsListThePluginsAndAskThemForTheirs()
        Dim server = NewServer()
        ' availablediagnostics lists one diagnosticinfo per type, and the plug-in's name must be
        ' among them.
        Dim available = XDocument.Parse(server.ServerDiagnostics("availablediagnostics")).Root.Elements("diagnosticinfo").Select(Function(e) e.Element("name").Value)
        Assert.Contains(PluginName, available)
        Dim info = XDocument.Parse(server.ServerDiagnostics("serverdatainfo")).Root
        Dim entry = info.Elements("serverdataentry").Single()
        ' Compares the values pairwise: the application, the object name, two true flags, and the
        ' error offset 3 that Job 1 relies on.
        Assert.Equal({"PluginApp", PluginName, "true", "true", "3"}, {"application", "objectname", "provideserverdata", "implementsiplugin", "erroroffset"}.Select(Function(n) entry.Element(n).Value))
        Dim match = info.Element("SystemMatchProcessors").Elements("SystemMatch").Single()
        ' The match processor lists its application in lower case, together with the full type
        ' name of DomainSystemMatch.
        Assert.Equal({"matchapp", GetType(DomainSystemMatch).FullName}, {match.Element("application").Value, match.Element("matchobject").Value})
        ' Asking for the plug-in's own name returns its plugindiagnostic, again with the
        ' application in lower case.
        Dim own = XDocument.Parse(server.ServerDiagnostics(PluginName)).Root.Elements("plugindiagnostic").Single()
        Assert.Equal({"pluginapp", "ExamplePlugin serves pluginapp"}, {own.Element("appname").Value, own.Element("result").Value})
        ' An unknown type returns a message string rather than throwing.
        Assert.Equal("Invalid diagnostic type requested", server.ServerDiagnostics("NoSuch.Plugin"))
    End Sub

    ' Job 5
    <Fact> Public Sub NotifyObjectIsToldOfTheRegistrationAndTheUpdate()
        ' This registration and the update below are expected to leave an Installed line and an
        ' Updated line for this install's GUID.
        Dim cert = Register("PluginApp", NewCode("PluginApp"), "SYSN").Cert
        Dim keys = KeyPair("PluginApp"), sessionKey As Byte() = Nothing, clearKey As Byte() = Nothing, result As SigningResults
        ' The server's UpdateLicense steps on the signed certificate, behind its license check.
        Using store = NewStore()
            ' Encrypts the signed certificate back into a request and parses it, passing True
            ' where Job 1's replay passed False.
            Dim update = LicenseCertificate2.CreateFromByteStream("PluginApp", LicenseCrypto.EncryptDocument(LicenseCrypto.ExportPublicKeyXml(keys), cert, sessionKey, clearKey), sessionKey, result, store, True)
            ' The old signature is dropped before GetSignedBytes signs again.
            update.RemoveXmlSignature()
            Assert.NotNull(update.GetSignedBytes(result, store, True))
        End Using
        For Each line In {"Installed", "Updated"}.Select(Function(t) "LicenseDataEntered|" & InstallGuid(cert) & "|" & t)
            ' The notify lines can appear after the calls return, so each is polled for up to ten
            ' seconds, in 50 ms steps, before the final assertion.
            Dim deadline = Now.AddSeconds(10)
            While Not Log().Contains(line) AndAlso Now < deadline
                Thread.Sleep(50)
            End While
            Assert.Contains(line, Log())
        Next
    End Sub

    ' Job 6
    <Fact> Public Sub DomainMatchDecidesForItsApplicationInsteadOfTheBuiltIn()
        ' After a first install on SYS1/siteA, DomainSystemMatch (MatchApp) finds it by the site and the
        ' built-in match (PlainApp) by the NIC: that registration is the same install, the other a new one.
        For Each c In {("MatchApp", "SYS2", "siteA", "SYS1", "siteB"), ("PlainApp", "SYS1", "siteB", "SYS2", "siteA")}
            ' Item2 and Item3 give the system that should be found as the first install, and Item4
            ' and Item5 the one that should become a new install; each application gets a fresh
            ' code.
            Dim app = c.Item1, code = NewCode(app), first = InstallGuid(Register(app, code, "SYS1", "siteA").Cert)
            Dim found = Register(app, code, c.Item2, c.Item3), other = Register(app, code, c.Item4, c.Item5)
            Assert.Equal({SigningResults.Success, SigningResults.CodeReuseWarning}, {found.Result, other.Result})
            Assert.Equal(first, InstallGuid(found.Cert))
            Assert.NotEqual(first, InstallGuid(other.Cert))
        Next
    End Sub

End Class
