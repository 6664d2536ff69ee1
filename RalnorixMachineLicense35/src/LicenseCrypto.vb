Imports System.Security.Cryptography
Imports System.Text
Imports System.Security.Permissions
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Security
Imports System.Security.Principal
Imports System.Diagnostics

' Contains asymmetric certificate information
Friend Class LicenseCrypto

    Private Const RsaKeySize As Integer = 1024

    Private Shared RSAKey As RSACryptoServiceProvider
    Private Shared VerifySetting As Security.Principal.TokenImpersonationLevel
    Private Shared sbGate As New System.Text.StringBuilder

    Private Shared swCrypto As BooleanSwitch = Nothing

    Friend Shared LicenseTrace As New TraceSource("LicenseEncryption", SourceLevels.Error)

    ' Single instance method of setting up the key, whatever
    ' weirdness comes from Windows
    <SecuritySafeCritical()> _
    Private Shared Sub InitRSAKey()

        ' Prevent more than one thread at a time from doing this
        SyncLock sbGate
            Dim p As KeyContainerPermission = Nothing

            Try
                ' need access to the key container in order to use the RSA provider if not admin
                p = New KeyContainerPermission(PermissionState.Unrestricted)
                p.Assert()
            Catch e As Exception
            End Try


            AddLegacyCryptoOIDs()

            If RSAKey Is Nothing Then
                Try
                    ' Get and save the key
                    RSAKey = New RSACryptoServiceProvider(RsaKeySize, _
                            CreateCspParameters(False))
                    Dim st As String = RSAKey.ToXmlString(True)

                Catch ex As Exception ' keyset doesn't exist 
                    LogDiagnostic("InitRsakey", ex, TraceLevel.Warning)

                    ' Try system store instead
                    Try
                        RSAKey = New RSACryptoServiceProvider(RsaKeySize, _
                                CreateCspParameters(True))
                        Dim st As String = RSAKey.ToXmlString(True)

                    Catch ex1 As Exception
                        LogDiagnostic("InitRsakey", ex1, TraceLevel.[Error])

                        Throw ex1  ' Requires permission.

                    End Try

                End Try


            End If

            VerifySetting = Security.Principal.TokenImpersonationLevel.Identification ' records that the key is set up
        End SyncLock

    End Sub

    Private Shared Sub CleanupRSAKey()
        If Not VerifySetting = Security.Principal.TokenImpersonationLevel.None _
             AndAlso Not RSAKey Is Nothing Then
            Try
                RSAKey.Clear()
            Catch e As Exception
            End Try

            RSAKey = Nothing
            VerifySetting = Nothing

        End If
    End Sub

    Private Shared Function CreateCspParameters(ByVal bMachineKeystore As Boolean) As CspParameters

        Dim x = New CspParameters
        x.Flags = CspProviderFlags.UseArchivableKey

        If bMachineKeystore Then
            x.Flags = CspProviderFlags.UseMachineKeyStore
        Else
            x.Flags = CspProviderFlags.NoPrompt
        End If

        Return x

    End Function


    ''' <summary>
    ''' Releases the current RSA key
    ''' </summary>
    Public Shared Sub ClearKeys()
        Try
            SyncLock sbGate
                If Not RSAKey Is Nothing Then
                    RSAKey.Clear()
                    RSAKey = Nothing
                    VerifySetting = Nothing
                End If

            End SyncLock
        Catch e As Exception

        End Try
    End Sub

#Region "Public Encrypt Methods"

    ''' <summary>
    ''' Encrypts an xml document and encrypts the key used for it with the RSA key
    ''' </summary>
    ''' <returns>An encrypted binary array</returns>
    Public Shared Function EncryptLicenseData(ByVal strSerial As String, ByVal xd As XmlDocument, ByRef baEncryptedKey As Byte(), ByRef pt As Byte()) As Byte()

        Dim result As Byte()

        result = LicenseCrypto2.EncryptXml(xd, pt)
        Try
            SyncLock sbGate
                InitRSAKey()

                RefreshPrivateKey(strSerial)

                baEncryptedKey = RSAKey.Encrypt(pt, False)
                CleanupRSAKey()
            End SyncLock

        Catch e As Exception
            baEncryptedKey = pt
        End Try

        Return result
    End Function

    Public Shared Function BuildLicenseXml(ByVal strSerial As String, ByVal xd As XmlDocument, ByVal strGuid As String, ByVal ExtraData As IDictionary, ByRef CertificateKey() As Byte, ByRef XmlCertificateKey() As Byte) As XDocument

        Dim c As String = Nothing


        Dim ed As String = Nothing

        ' Get the certificate data as an encrypted XML object
        Try
            XmlCertificateKey = Nothing
            If Not xd Is Nothing Then
                c = Convert.ToBase64String(LicenseCrypto2.EncryptXml(xd, XmlCertificateKey))

            End If

            ' Get a new key if none was made for the certificate data
            If XmlCertificateKey Is Nothing Then
                XmlCertificateKey = LicenseCrypto2.GenerateKey()
            End If

            ' Encrypt the custom application settings data, if present
            If Not ExtraData Is Nothing Then
                ed = Convert.ToBase64String(LicenseCrypto2.Encrypt(DictionarySerializer.BSerialize(ExtraData), XmlCertificateKey, Nothing))
            End If
        Catch ex As Exception
            LogDiagnostic("Unable to encrypt data from ECertificate", ex, TraceLevel.Error)
        End Try

        ' Now encrypt and return the key
        Try
            SyncLock sbGate
                InitRSAKey()
                RefreshPrivateKey(strSerial)
                CertificateKey = RSAKey.Encrypt(XmlCertificateKey, False)
                CleanupRSAKey()
            End SyncLock

        Catch ex As Exception
            LogDiagnostic("Unable to encrypt RSA key for certificate", ex, TraceLevel.Error)
        End Try

        Return <?xml version="1.0" encoding="UTF-8"?><edlsc version="1"><cert><%= c %></cert><directguid><%= strGuid %></directguid><encryptedkey><%= Convert.ToBase64String(CertificateKey) %></encryptedkey><extradata><%= ed %></extradata></edlsc>

    End Function

    ''' <summary>
    ''' Returns True if the key for the given serial can be loaded
    ''' </summary>
    Friend Shared Function TestKeyContainer(ByVal strSerial As String) As Boolean

        Try
            SyncLock sbGate
                InitRSAKey()

                RefreshPrivateKey(strSerial)

                CleanupRSAKey()
            End SyncLock

            Return True
        Catch e As Exception
            Return False
        End Try

    End Function

#End Region

#Region "Public Decrypt Methods"

    ''' <summary>
    ''' Take our encoded document and put it back together
    ''' </summary>
    ''' <param name="edlsc">The license document</param>
    ''' <param name="pt">The key used to decrypt the certificate and the extra data</param>
    Public Shared Sub ExtractCertificateAndData(ByVal edlsc As XDocument, ByVal pt() As Byte, ByRef xd As XmlDocument, ByRef ht As IDictionary, ByRef strGuid As String)

        Try
            If Not edlsc.Root.Element("cert").Value = "" Then
                xd = LicenseCrypto2.DecryptXml(Convert.FromBase64String(edlsc.Root.Element("cert").Value), pt)
            End If

        Catch ex As Exception
            LogDiagnostic("Failure on RJDecryptXML", ex, TraceLevel.Error)
            Throw ex
        End Try

        Try
            ' Put back our ExtraData
            strGuid = edlsc.Root.Element("directguid").Value

            If Not edlsc.Root.Element("extradata").Value = "" Then
                ht = DictionarySerializer.BDeserialize(LicenseCrypto2.Decrypt(Convert.FromBase64String(edlsc.Root.Element("extradata").Value), pt, Nothing))
            End If
        Catch ex As Exception
            LogDiagnostic("Failure on extractdata", ex, TraceLevel.Error)
            Throw ex
        End Try

    End Sub

    Public Shared Sub DecryptLicenseDocument(ByVal strSerial As String, ByVal edlsc As XDocument, ByRef pt As Byte(), ByRef xd As XmlDocument, ByRef ht As IDictionary, ByRef strGuid As String)

        ' Restore the key (pt) from the encrypted key in the document,
        ' then use it to decrypt everything else.
        Try

            Dim encryptedKey() As Byte = Convert.FromBase64String(edlsc.Root.Element("encryptedkey").Value)

            pt = DecryptKey(strSerial, encryptedKey)

            ExtractCertificateAndData(edlsc, pt, xd, ht, strGuid)

        Catch ex As Exception
            LogDiagnostic("Failure to decrypt and decode edlsc", ex, TraceLevel.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Restores readable key for use in managed config interface
    ''' </summary>
    ''' <param name="encryptedKey">The encrypted key</param>
    Public Shared Function DecryptKey(ByVal strSerial As String, ByVal encryptedKey As Byte()) As Byte()
        Try
            SyncLock sbGate
                InitRSAKey()
                LogDiagnostic("RSA Key Initialized. Encrypted key array length:" & encryptedKey.Length.ToString(), TraceLevel.Verbose)

                RefreshPrivateKey(strSerial)
                LogDiagnostic("RSA Key loaded from pkxml", TraceLevel.Verbose)

                Dim pt() As Byte = RSAKey.Decrypt(encryptedKey, False)
                Return pt
            End SyncLock
        Catch ex As Exception
            LogDiagnostic("BytesToCertificate: Assuming key is unencrypted (ok from management interface)", ex, TraceLevel.Info)
            Return encryptedKey  ' Key is not encrypted (most probably from a management interface)
        End Try
    End Function


#End Region

#Region "Signing"

    ''' <summary>
    ''' Verifies a signature of a GUID with the key for the given serial
    ''' </summary>
    ''' <param name="strSerial">Key information</param>
    ''' <param name="strVerifySig">Base64 signature</param>
    ''' <param name="bytQuery">The signed GUID</param>
    ''' <returns>True if the signature is valid</returns>
    Public Shared Function VerifySignature(ByVal strSerial As String, ByVal strVerifySig As String, ByVal bytQuery As Guid) As Boolean

        Dim vbsignature As Boolean
        Dim bytredirect() As Byte

        Try
            SyncLock sbGate
                InitRSAKey()
                RefreshPrivateKey(strSerial)
                ' Convert signature to a byte array
                bytredirect = Convert.FromBase64String(strVerifySig)
                vbsignature = RSAKey.VerifyData(bytQuery.ToByteArray, New SHA1Managed(), bytredirect)
                CleanupRSAKey()
            End SyncLock

            Return vbsignature
        Catch e As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Verify that the xml document passed contains a valid signature with
    ''' the given serial number. Fail if it doesn't.
    ''' </summary>
    ''' <param name="strSerial">Serial Number used to check signature</param>
    ''' <param name="doc">The signed document</param>
    ''' <param name="elTid">An element that will receive the license information</param>
    ''' <returns>Verification result</returns>
    <SecuritySafeCritical()> _
    Public Shared Function VerifyLicenseSignature(ByVal strSerial As String, ByVal doc As XmlDocument, ByRef elTid As XmlElement) As VerifyDocResults
        Dim sxm As SignedXml

        Dim licXMLElement As XmlElement

        Dim fValid As Boolean

        Dim objs As XmlNodeList

        Dim i As Integer

        ' Verify license information
        Try
            licXMLElement = CType(doc.GetElementsByTagName("Signature").Item(0), XmlElement)

            If licXMLElement Is Nothing Then
                Return VerifyDocResults.MissingSignature
            End If

            sxm = New SignedXml(doc)
            sxm.LoadXml(licXMLElement)

            SyncLock sbGate

                InitRSAKey()
                RefreshPrivateKey(strSerial)
                Dim ps As PermissionSet = Nothing

                Try
                    Try
                        ps = New PermissionSet(PermissionState.Unrestricted)
                        ps.Assert()
                    Catch ex As Exception
                    End Try

                    fValid = sxm.CheckSignature(RSAKey)
                    CleanupRSAKey()
                    If Not fValid Then
                        Return VerifyDocResults.SignatureVerificationFailure
                    End If
                Catch ex As CryptographicException
                    Return VerifyDocResults.SignatureVerificationFailure
                Finally
                    CodeAccessPermission.RevertAssert()
                End Try

                elTid = doc.CreateElement("LicenseInfo")

                objs = licXMLElement.GetElementsByTagName("Object").Item(0).ChildNodes

                For i = 0 To objs.Count - 1
                    elTid.AppendChild(objs(i).Clone())
                Next

            End SyncLock

        Catch ex As Exception
            Return VerifyDocResults.SignatureVerificationFailure
        End Try

        Return VerifyDocResults.Success

    End Function

    Public Enum VerifyDocResults
        Success = 0
        MissingSignature = 1
        SignatureVerificationFailure = 2
    End Enum

#End Region

#Region "Key Management"


    ''' <summary>
    ''' Attempt to refresh the RSA key
    ''' </summary>
    ''' <param name="strPKXML">Key information</param>
    Private Shared Sub RefreshPrivateKey(ByVal strPKXML As String)

        Try
            RSAKey.FromXmlString(strPKXML)  ' Import public or private key (private key includes public key as well)
            Exit Sub
        Catch e As Exception
            LogDiagnostic("Attempting srsakeyreload", e, TraceLevel.Verbose)
        End Try

        Try
            RSAKey.Clear()
        Catch e As Exception
            LogDiagnostic("srsakey Clear failed: ", e, TraceLevel.Verbose)
        End Try

        RSAKey = Nothing

        Try
            InitRSAKey()
        Catch e As Exception
            LogDiagnostic("InitRsa failed", e, TraceLevel.Verbose)
        End Try

        Try
            ' try again.
            RSAKey.FromXmlString(strPKXML)  ' Import public or private key (private key includes public key as well)
        Catch e As Exception
            ' The key could not be loaded
            LogDiagnostic("srsakeyreload failed", e, TraceLevel.Error)
            Throw e
        End Try

    End Sub

    ' Makes sure the CryptoConfig OID tables are set up, then adds each OID
    ' value as a key of its own. Reflection is used to reach the tables.
    <SecuritySafeCritical()> _
    Private Shared Sub AddLegacyCryptoOIDs()
        Static addedLegacyCryptoOIDs As Boolean = False

        If addedLegacyCryptoOIDs Then
            Return
        End If
        addedLegacyCryptoOIDs = True

        Try
            Dim configType = GetType(System.Security.Cryptography.CryptoConfig)

            Dim privbinding As System.Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static

            Try
                Dim p As New System.Security.Permissions.ReflectionPermission(Security.Permissions.ReflectionPermissionFlag.MemberAccess)
                p.Assert()
            Catch ex As Exception
            End Try

            ' Make sure these tables get setup
            Dim prop As Reflection.PropertyInfo = configType.GetProperty("DefaultOidHT", privbinding)
            prop.GetValue(Nothing, Nothing)

            Dim fi As Reflection.FieldInfo = configType.GetField("defaultOidHT", privbinding)

            Try
                Dim defaultOidHT1 As Hashtable = CType(fi.GetValue(Nothing), Hashtable)
                If Not defaultOidHT1 Is Nothing Then

                    Dim hsh As New Hashtable(defaultOidHT1)
                    For Each de As DictionaryEntry In hsh
                        If Not defaultOidHT1.ContainsKey(de.Value) Then
                            defaultOidHT1.Add(de.Value, de.Value)
                        End If
                    Next
                End If

            Catch e As Exception
                ' Newer frameworks use a Dictionary instead of a Hashtable
                Dim defaultOidHT1 As System.Collections.Generic.Dictionary(Of String, String) = CType(fi.GetValue(Nothing), System.Collections.Generic.Dictionary(Of String, String))
                If Not defaultOidHT1 Is Nothing Then

                    Dim hsh As New System.Collections.Generic.Dictionary(Of String, String)(defaultOidHT1)

                    For Each kvp As KeyValuePair(Of String, String) In hsh
                        If Not defaultOidHT1.ContainsKey(kvp.Value) Then
                            defaultOidHT1.Add(kvp.Value, kvp.Value)
                        End If
                    Next

                End If

            End Try

        Catch ex As Exception
        End Try
    End Sub


#End Region

#Region "Diagnostics"

    ''' <summary>
    ''' Quick way to trace events, especially errors and warnings without holding up the app.
    ''' </summary>
    ''' <param name="strMsg">String that identifies this event or error</param>
    ''' <param name="ex">Exception that generated this error, if any</param>
    ''' <param name="level">For logging purposes. See System.Diagnostics</param>
    Friend Shared Sub LogDiagnostic(ByVal strMsg As String, ByVal ex As Exception, ByVal level As TraceLevel)

        ' We do not localize error messages because they are fairly technical.
        LicenseTrace.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(level), 0, New DiagnosticLogEntry(strMsg, ex))

    End Sub


    Friend Shared Sub LogDiagnostic(ByVal strMsg As String, ByVal level As TraceLevel)
        LogDiagnostic(strMsg, Nothing, level)
    End Sub

#End Region

End Class
