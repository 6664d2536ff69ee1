Imports System.IO

''' <summary>
''' Shares the single site fixture, so the tests here need their own application names to keep
''' apart.
''' </summary>
<Collection("Site")>
Public Class ActivationTests
    Private Const Password As String = "secret1"
    ''' <summary>
    ''' A fresh 12-character suffix per test instance gives each test its own application on the
    ''' shared database.
    ''' </summary>
    Private ReadOnly App As String = "Act" & Guid.NewGuid().ToString("N").Substring(0, 12)
    Private ReadOnly PublicKey As String

    ''' <summary>
    ''' The site parameter makes xUnit hand in the fixture. The application is made on the already
    ''' running site.
    ''' </summary>
    Public Sub New(site As ActivationSite)
        PublicKey = ActivationSite.NewApplication(App, Password)
    End Sub

    ''' <summary>
    ''' Builds a client bound to a fixed fake MAC. By default it gets its own new temp license file,
    ''' so tests never read each other's licenses.
    ''' </summary>
    Private Function Client(Optional machine As String = "AABBCC000001", Optional licenseFile As String = Nothing, Optional server As String = ActivationSite.Url, Optional appName As String = Nothing) As ClientLicense
        Dim lic As New ClientLicense(If(appName, App), Password, PublicKey)
        lic.LicenseServers = {server}
        lic.ExcludeDefaultSystemIdentifiers = True
        lic.AdditionalSystemIdentifiers = {New FixedIdentifier("NICMAC", machine)}
        lic.TimerServerSettings = TimeServerOptions.Disable
        ' Passing an existing file lets a second client verify what the first installed.
        lic.LicenseFilePath = If(licenseFile, Path.Combine(Path.GetTempPath(), App & Guid.NewGuid().ToString("N") & ".lic"))
        Return lic
    End Function

    <Fact> Public Sub InstalledLicenseVerifiesWithRuntimeKey()
        Dim lic = Client()
        Assert.Equal(InstallErrorResults.NoError, lic.InstallLicense(ActivationSite.NewCodes(App, 1)(0), InstallationModes.SyncActivationRequired))
        Assert.True(File.Exists(lic.LicenseFilePath))
        Dim again = Client(licenseFile:=lic.LicenseFilePath)
        Assert.Equal(ValidationStatus.Success, again.VerifyLicense(False))
        Assert.True(again.Licensed)
        Assert.False(String.IsNullOrEmpty(again.InstallationSerial))
        ' The runtime key starts with "S,". Swapping that prefix for "D," must make it fail to
        ' verify.
        Assert.StartsWith("S,", again.RuntimeKey)
        Assert.True(again.VerifyRuntimeKey(again.RuntimeKey))
        Assert.False(again.VerifyRuntimeKey(again.RuntimeKey.Replace("S,", "D,")))
        ' User isolated storage, from a domain without the test runner's strong-name evidence.
        Dim domain = AppDomain.CreateDomain("iso", New Security.Policy.Evidence(), AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim store = DirectCast(domain.CreateInstanceAndUnwrap(GetType(IsolatedStore).Assembly.FullName, GetType(IsolatedStore).FullName), IsolatedStore)
            ' Expects three results in order: storing succeeds, verifying succeeds, and after the
            ' delete, verifying finds no valid certificate.
            Assert.Equal("NoError Success InvalidCertificate", store.RoundTrip(App, Password, PublicKey, again.Certificate.OuterXml))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    <Fact> Public Sub DeferredModesReportTheirResult()
        Dim code = ActivationSite.NewCodes(App, 2)
        ' The first code is installed synchronously here and used again offline at the end.
        Assert.Equal(InstallErrorResults.NoError, Client().InstallLicense(code(0), InstallationModes.SyncAllowDeferred))

        Dim lic = Client()
        Dim completed As New Threading.ManualResetEventSlim()
        ' Set to a value the event must overwrite, so a handler that never ran shows up as a
        ' failure.
        Dim result As InstallErrorResults = InstallErrorResults.NoOperationCalled
        AddHandler lic.DeferredInstallComplete, Sub(s, e)
                                                    result = e.InstallResults
                                                    completed.Set()
                                                End Sub
        ' Returns at once with AsyncRequestStarted. The real result arrives through the event,
        ' which the test waits up to 60 s for.
        Assert.Equal(InstallErrorResults.AsyncRequestStarted, lic.InstallLicense(code(1), InstallationModes.AsyncAllowDeferred))
        Assert.True(completed.Wait(60000))
        Assert.Equal(InstallErrorResults.NoError, result)

        ' A client pointed at a server address on which no license server answers.
        Dim offline = Client(server:="http://127.0.0.1:9")
        ' Even with deferral allowed, an unreachable server reports NoLicenseServers.
        Assert.Equal(InstallErrorResults.NoLicenseServers, offline.InstallLicense(code(0), InstallationModes.SyncAllowDeferred))
        offline.VerificationMode = VerificationModes.LocalOnly
        ' Local-only verification of the deferred install gives TempSuccess and marks the license
        ' as deferred.
        Assert.Equal(ValidationStatus.TempSuccess, offline.VerifyLicense(False))
        Assert.True(offline.DeferredLicense)
    End Sub

    <Fact> Public Sub CodesAreRefusedLocallyByTheServerAndPastTheBlockCount()
        Dim other = "Oth" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ActivationSite.NewApplication(other, Password)
        ' A code made for another password is refused as InvalidCode.
        Assert.Equal(InstallErrorResults.InvalidCode, Client().InstallLicense(New InstallationCode2().Item("secret2"), InstallationModes.SyncActivationRequired))
        ' A code issued for a different application on the same server is also refused as
        ' InvalidCode.
        Assert.Equal(InstallErrorResults.InvalidCode, Client().InstallLicense(ActivationSite.NewCodes(other, 1)(0), InstallationModes.SyncActivationRequired))
        Dim stranger = Client(appName:="No" & App)
        ' An application name the server does not know gives NoSuchApplication, whose text is
        ' checked next.
        Assert.Equal(InstallErrorResults.NoSuchApplication, stranger.InstallLicense(New InstallationCode2().Item(Password), InstallationModes.SyncActivationRequired))
        Assert.Equal("The license server does not know the application.", stranger.GetResultDescription(InstallErrorResults.NoSuchApplication))
        Dim code = ActivationSite.NewCodes(App, 1)(0)
        ' One code on three machines follows the application's limits: the first install succeeds,
        ' the second warns, and the third is blocked.
        Assert.Equal(InstallErrorResults.NoError, Client("AABBCC000001").InstallLicense(code, InstallationModes.SyncActivationRequired))
        Assert.Equal(InstallErrorResults.CodeReuseWarning, Client("AABBCC000002").InstallLicense(code, InstallationModes.SyncActivationRequired))
        Assert.Equal(InstallErrorResults.CodeReuseBlocked, Client("AABBCC000003").InstallLicense(code, InstallationModes.SyncActivationRequired))
    End Sub

    <Fact> Public Sub DemoRunsForTheApplicationsDemoDays()
        Dim lic = Client()
        ' Both clients use the same demo length as the application's 30 demo days.
        lic.DemoExpiration = 30
        Assert.Equal(InstallErrorResults.NoError, lic.InstallDemo(InstallationModes.SyncActivationRequired))
        Dim again = Client(licenseFile:=lic.LicenseFilePath)
        again.DemoExpiration = 30
        Assert.Equal(ValidationStatus.Success, again.VerifyLicense(False))
        Assert.True(again.DemoVersion)
        ' Allows 29 or 30, since a day boundary may pass between install and check.
        Assert.InRange(again.DemoDaysRemaining, 29, 30)
    End Sub

    <Fact> Public Sub LicenseOnAnotherSystemIsRefused()
        Dim lic = Client()
        Assert.Equal(InstallErrorResults.NoError, lic.InstallLicense(ActivationSite.NewCodes(App, 1)(0), InstallationModes.SyncActivationRequired))
        ' Same license file but a different MAC, so verification reports the wrong system.
        Assert.Equal(ValidationStatus.IncorrectSystem, Client("DDEEFF000001", lic.LicenseFilePath).VerifyLicense(False))
    End Sub

    <Fact> Public Sub LicensedServerCallsReportTheServersRefusal()
        Dim lic = Client()
        Assert.Equal(InstallErrorResults.NoError, lic.InstallLicense(ActivationSite.NewCodes(App, 1)(0), InstallationModes.SyncActivationRequired))
        Assert.Equal(ValidationStatus.Success, lic.VerifyLicense(False))
        ' The site's server is not licensed itself, so the calls that need a licensed server fail
        ' in their own ways. Update reports no servers, the update date stays at Date.MinValue,
        ' and a plugin command throws PluginNoServer.
        Assert.Equal(InstallErrorResults.NoLicenseServers, lic.UpdateLicense(False))
        Assert.Equal(Date.MinValue, lic.LastUpdateDate())
        Dim refused = Assert.Throws(Of MachineLicenseException)(Function() lic.PluginCommand("ExamplePlugin", Nothing, New Hashtable(), False))
        Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.PluginNoServer, refused.ExceptionType)
        Assert.Contains("The license server is not licensed", lic.GetDiagnosticsText())
    End Sub

    <Fact> Public Sub ServerTimeAndEncryptedCertificateRoundTrip()
        ' Server time must be within five minutes of local time either way.
        Assert.InRange(Client().GetActivationServerTime(5000), Date.Now.AddMinutes(-5), Date.Now.AddMinutes(5))
        Dim lic = Client()
        Assert.Equal(InstallErrorResults.NoError, lic.InstallLicense(ActivationSite.NewCodes(App, 1)(0), InstallationModes.SyncActivationRequired))
        Dim edlsc = lic.GetEDLSC()
        ' The certificate's key is encrypted for the application's private key, which its owner holds.
        Dim owner As New ClientLicense(App, Password, ActivationSite.KeyPair(App)) With {.ExcludeDefaultSystemIdentifiers = True, .TimerServerSettings = TimeServerOptions.Disable}
        owner.AdditionalSystemIdentifiers = {New FixedIdentifier("NICMAC", "AABBCC000001")}
        Assert.Equal(ValidationStatus.Success, owner.VerifyEDLSC(edlsc))
        ' A normal client holding only the public key cannot read the certificate.
        Assert.Equal(ValidationStatus.InvalidCertificate, Client().VerifyEDLSC(edlsc))
    End Sub
End Class


''' <summary>
''' A MarshalByRefObject so the round trip runs inside the other domain, with only strings crossing
''' back.
''' </summary>
Public Class IsolatedStore
    Inherits MarshalByRefObject

    ''' <summary>Stores a signed license in user isolated storage, verifies it there, and deletes it.</summary>
    Public Function RoundTrip(app As String, password As String, publicKey As String, certificate As String) As String
        Dim lic As New ClientLicense(app, password, publicKey) With {.ExcludeDefaultSystemIdentifiers = True, .TimerServerSettings = TimeServerOptions.Disable}
        lic.AdditionalSystemIdentifiers = {New FixedIdentifier("NICMAC", "AABBCC000001")}
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(certificate)
        Dim results As New List(Of String)
        ' File name, storage mode and certificate are the same for all three steps, so each step
        ' acts on the one stored entry.
        results.Add(lic.StoreOrUpdateSignedCertificate(app & ".lic", SaveLicenseModes.SaveToUserIsolatedStorage, doc).ToString())
        results.Add(lic.VerifyLicense(False, app & ".lic", SaveLicenseModes.SaveToUserIsolatedStorage).ToString())
        lic.DeleteExistingCertificate(app & ".lic", SaveLicenseModes.SaveToUserIsolatedStorage)
        results.Add(lic.VerifyLicense(False, app & ".lic", SaveLicenseModes.SaveToUserIsolatedStorage).ToString())
        Return String.Join(" ", results)
    End Function
End Class
