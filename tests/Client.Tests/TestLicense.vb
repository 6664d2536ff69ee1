Imports System.Security.Cryptography

''' <summary>Makes ClientLicense objects as a caller on this machine would: its own identifier, no time server.</summary>
Public Module TestLicense
    ''' <summary>
    ''' One key pair per application domain, made when the module is first used; PublicKey exports
    ''' only its public half.
    ''' </summary>
    Public ReadOnly KeyPair As String = New RSACryptoServiceProvider(1024).ToXmlString(True)

    Public Function PublicKey() As String
        Using rsa As New RSACryptoServiceProvider()
            rsa.FromXmlString(KeyPair)
            Return rsa.ToXmlString(False)
        End Using
    End Function

    Public Function Create(appName As String, Optional machine As String = "machineA") As ClientLicense
        Dim lic As New ClientLicense(appName, "secret1", PublicKey())
        ' Only the fixed NICMAC identifier describes the machine, so a different machine argument
        ' acts as another computer.
        lic.ExcludeDefaultSystemIdentifiers = True
        lic.AdditionalSystemIdentifiers = {New FixedIdentifier("NICMAC", machine)}
        lic.TimerServerSettings = TimeServerOptions.Disable
        ' A unique temporary file per call, so objects never share a license file unless a test
        ' sets the path.
        lic.LicenseFilePath = IO.Path.Combine(IO.Path.GetTempPath(), appName & "-" & Guid.NewGuid().ToString("N") & ".lic")
        Return lic
    End Function
End Module
