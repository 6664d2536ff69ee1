''' <summary>
''' Client-side checks that need no server, covering installation code format and password binding,
''' the result for a missing license, server data encryption, and the component license provider.
''' LicensedPart accepts only the key "good", and LicenseManager.Validate reaches it through the
''' DlsProvider named in its attribute. That provider must turn "good" into a DlsLicense and refuse
''' both a wrong key and an object that is not such a component.
''' </summary>
Public Class ClientLicenseTests
    <Fact> Public Sub InstallationCodeIsValidOnlyForItsPassword()
        Dim lic = Create("CodeApp")
        Dim code As String = New InstallationCode2().Item("secret1")
        ' Five groups of five word characters, each followed by a hyphen, then one final
        ' character, making 31 characters.
        Assert.Matches("^(\w{5}-){5}\w$", code)
        Assert.True(lic.VerifyInstallationCode(code))
        Assert.False(Create("CodeApp").VerifyInstallationCode(New InstallationCode2().Item("secret2")))
        ' Replaces the fourth character with A or B, whichever differs, so the code changes in
        ' exactly one place.
        Dim changed As String = code.Substring(0, 3) & If(code(3) = "A"c, "B", "A") & code.Substring(4)
        Assert.False(lic.VerifyInstallationCode(changed))
        Assert.False(lic.VerifyInstallationCode(""))
    End Sub

    <Fact> Public Sub MissingLicenseIsReportedWithTrace()
        Dim lic = Create("MissingApp")
        Dim status = lic.VerifyLicense(False)
        Assert.Equal(ValidationStatus.InvalidCertificate, status)
        Assert.False(lic.Licensed)
        Assert.Equal("No valid license was found.", lic.GetResultDescription(status))
        Assert.Contains("not loaded", lic.GetDiagnosticsText())
        Assert.NotNull(lic.GetDiagnosticsXML().Root)
    End Sub
End Class


Public Class ServerDataAndProviderTests
    <Fact> Public Sub ServerDataRoundTrips()
        Dim lic = Create("DataApp")
        ' The IV holds the bytes 1 to 16.
        Dim iv() As Byte = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim encrypted As Byte() = lic.EncryptServerData("key", iv, "server data")
        Dim cipher As String = Convert.ToBase64String(encrypted)
        Assert.Equal("server data", lic.GetEncryptedServerData("key", iv, cipher))
        ' Decrypting with another key must not give back the original text.
        Assert.NotEqual("server data", lic.GetEncryptedServerData("other", iv, cipher))
    End Sub

    <ComponentModel.LicenseProvider(GetType(DlsProvider))>
    Public Class LicensedPart
        Implements IDlsLicensedComponent
        Public Key As String
        Public Function VerifyLicenseKey(key As String) As Boolean Implements IDlsLicensedComponent.VerifyLicenseKey
            Return key = "good"
        End Function
        Public Function GetLicenseKey(mode As ComponentModel.LicenseUsageMode) As String Implements IDlsLicensedComponent.GetLicenseKey
            ' Hands out the key only when it verifies, otherwise an empty string.
            Return If(VerifyLicenseKey(Key), Key, "")
        End Function
    End Class

    <Fact> Public Sub DlsProviderLicensesOnlyAVerifiedComponent()
        Dim lic = ComponentModel.LicenseManager.Validate(GetType(LicensedPart), New LicensedPart With {.Key = "good"})
        Assert.Equal("good", Assert.IsType(Of DlsLicense)(lic).LicenseKey)
        Assert.Throws(Of ComponentModel.LicenseException)(Function() ComponentModel.LicenseManager.Validate(GetType(LicensedPart), New LicensedPart With {.Key = "bad"}))
        ' A plain Object without the component interface is refused as well.
        Assert.Throws(Of ComponentModel.LicenseException)(Function() ComponentModel.LicenseManager.Validate(GetType(LicensedPart), New Object()))
    End Sub
End Class
