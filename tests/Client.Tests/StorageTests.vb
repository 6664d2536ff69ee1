''' <summary>
''' Checks where a license installed with deferral allowed ends up, and that it later verifies as a
''' temporary success. One test runs IsolatedStorageScenario in a separate application domain and
''' compares the space-joined results of its steps with one expected string. The other installs to
''' the license file on disk and verifies that file with a second ClientLicense. Both use LocalOnly
''' verification, so the install reports NoLicenseServers.
''' </summary>
Public Class LicenseStorageTests
    ''' <summary>
    ''' Runs in a domain without strong-name evidence, as an application's own domain is: the
    ''' test runner's strong name would send ClientLicense to the strong-name store.
    ''' </summary>
    <Fact> Public Sub DeferredLicenseGoesWhereTheSaveLicenseHandlerSays()
        ' Reuses this domain's setup so the test assemblies resolve there; the Finally unloads the
        ' domain even when an assertion fails.
        Dim domain = AppDomain.CreateDomain("iso", New Security.Policy.Evidence(), AppDomain.CurrentDomain.SetupInformation)
        Try
            ' IsolatedStorageScenario derives from MarshalByRefObject, so this is a proxy and Run
            ' executes inside the new domain.
            Dim scenario = DirectCast(domain.CreateInstanceAndUnwrap(GetType(IsolatedStorageScenario).Assembly.FullName, GetType(IsolatedStorageScenario).FullName), IsolatedStorageScenario)
            ' Step by step: the install finds no servers; there is no file at LicenseFilePath
            ' because the handler chose isolated storage; the stored unsigned document holds an
            ' InstallKey; storing it as signed gives InvalidCertificate; verifying gives
            ' TempSuccess; after deletion, verification fails again.
            Assert.Equal("NoLicenseServers False True InvalidCertificate TempSuccess InvalidCertificate", scenario.Run())
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    <Fact> Public Sub DeferredLicenseOnDiskVerifiesAsTempSuccess()
        Dim lic = Create("DiskApp")
        lic.VerificationMode = VerificationModes.LocalOnly
        Assert.Equal(InstallErrorResults.NoLicenseServers, lic.InstallLicense(New InstallationCode2().Item("secret1"), InstallationModes.SyncAllowDeferred))
        Assert.True(IO.File.Exists(lic.LicenseFilePath))
        ' Create gives each object its own temporary path, so the second object must be pointed at
        ' the first one's file.
        Dim again = Create("DiskApp")
        again.LicenseFilePath = lic.LicenseFilePath
        again.VerificationMode = VerificationModes.LocalOnly
        Assert.Equal(ValidationStatus.TempSuccess, again.VerifyLicense(False))
        Assert.True(again.DeferredLicense)
        Assert.True(again.VerifyRuntimeKey(again.RuntimeKey))
    End Sub
End Class

Public Class IsolatedStorageScenario
    Inherits MarshalByRefObject

    Public Function Run() As String
        Dim lic = Create("StoreApp")
        lic.VerificationMode = VerificationModes.LocalOnly
        ' A fresh name keeps this run from reading a store left by an earlier one.
        Dim isoName As String = "storeapp-" & Guid.NewGuid().ToString("N") & ".lic"
        AddHandler lic.SaveLicense, Sub(s, e)
                                        e.SaveLicenseMode = SaveLicenseModes.SaveToUserIsolatedStorage
                                        e.IsolatedStorageName = isoName
                                    End Sub
        Dim results As New List(Of String)
        results.Add(lic.InstallLicense(New InstallationCode2().Item("secret1"), InstallationModes.SyncAllowDeferred).ToString())
        results.Add(IO.File.Exists(lic.LicenseFilePath).ToString())
        Dim stored = lic.VerifyAndRetrieveUnsignedCertificate(isoName, SaveLicenseModes.SaveToUserIsolatedStorage)
        results.Add((stored.SelectSingleNode("//InstallKey") IsNot Nothing).ToString())
        results.Add(lic.StoreOrUpdateSignedCertificate(isoName, SaveLicenseModes.SaveToUserIsolatedStorage, stored).ToString())
        results.Add(lic.VerifyLicense(False, isoName, SaveLicenseModes.SaveToUserIsolatedStorage).ToString())
        lic.DeleteExistingCertificate(isoName, SaveLicenseModes.SaveToUserIsolatedStorage)
        results.Add(lic.VerifyLicense(False, isoName, SaveLicenseModes.SaveToUserIsolatedStorage).ToString())
        Return String.Join(" ", results)
    End Function
End Class
