Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Xml.Linq

''' <summary>
''' Supports the public-key-based encryption process of License Server.
''' </summary>
''' <remarks>This is used for signing and verifying XML Certificates,
''' and for encrypting and returning the master key.
''' It uses a lock to protect the internal RSA Key from
''' being erased or re-encoded
''' by different threads simultaneously. An error in this situation would not
''' necessarily be reported as an exception, but would cause apparently
''' random failures due to keys being incorrectly set.
''' </remarks>
Friend Class LicenseCrypto

    Private Const hardkeysize As Integer = 1024


    ''' <summary>
    ''' RSAKey creation is relatively slow, so the key is created
    ''' on demand by InitRsa.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared pke As RSACryptoServiceProvider

    ''' <summary>
    ''' An object that lets us protect the pke variable
    ''' from multithreading failures.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared pkelock As New StringBuilder

    ''' <summary>
    ''' Records that the last InitRsa call set up the key: set by
    ''' InitRsa, reset to None by DeInitRsa after the key is cleared.
    ''' </summary>
    Private Shared impersonationLevel As TokenImpersonationLevel

    ''' <summary>
    ''' The debug switch is not initially set
    ''' </summary>
    Private Shared pkeenableannounce As BooleanSwitch = Nothing

    ''' <summary>
    ''' Traces encryption related data
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared _traceSource As New TraceSource("LicenseEncryption", SourceLevels.Off)

    Shared Sub New()
        _traceSource.Listeners.Add(ServiceSupport.m_GlobalTraceListener)
    End Sub


    ''' <summary>
    ''' Initializes the RSA key from the system key store
    ''' </summary>
    ''' <remarks>Call this ONLY from inside a lock on pkelock.
    ''' In the event of an error, it will throw an exception
    ''' with the pke key left in a cleared state</remarks>
    <System.Security.SecuritySafeCritical> _
    Private Shared Sub InitRsa()
        SyncLock pkelock
            'This code gets run under full .Net permissions, so we need
            'to add a cryptographic permission in order for the 
            'current process to run properly when restricted
            Dim cp As KeyContainerPermission = Nothing
            Try
                cp = New KeyContainerPermission(PermissionState.Unrestricted)
                cp.Assert()
            Catch ex As Exception
                'Do nothing. This exception is expected to occur in some environments.
            End Try

            FixDefaultOIDs()

            If (pke Is Nothing) Then
                Dim pkxml As String

                Try
                    'Always try user access first
                    TraceDiagnostic("InitRsakey attempt", TraceLevel.Verbose)
                    pke = New RSACryptoServiceProvider(hardkeysize, NewCspParameters(False))
                    pke.PersistKeyInCsp = False
                    pkxml = pke.ToXmlString(True)

                Catch ex As Exception
                    'First attempt is expected to fail if the process is running with limited file browsing access in some environments.

                    If (Not pke Is Nothing) Then
                        pke.Clear()
                    End If
                    pke = Nothing

                    TraceDiagnostic("InitRsakey", ex, TraceLevel.Warning)
                    Try
                        'Fall back to the machine key store
                        TraceDiagnostic("InitRsakey2 attempt", TraceLevel.Verbose)
                        pke = New RSACryptoServiceProvider(hardkeysize, NewCspParameters(True))

                        pke.PersistKeyInCsp = False
                        pkxml = pke.ToXmlString(True)

                    Catch ex2 As Exception
                        If (Not pke Is Nothing) Then
                            pke.Clear()
                        End If
                        pke = Nothing
                        TraceDiagnostic("InitRsakey2", ex2, TraceLevel.Error)
                        Throw ex2
                    End Try
                End Try
            End If

            impersonationLevel = TokenImpersonationLevel.Identification ' records that InitRsa succeeded
        End SyncLock
    End Sub

    ''' <summary>
    ''' Protects the RSA key from memory dumps after use by clearing
    ''' it out of the secured data.
    ''' </summary>
    ''' <remarks>Call this at the end of a locked function
    ''' that operates on pke. It is designed to work harmlessly
    ''' in the event of a failure in the way InitRsa operated.</remarks>
    Private Shared Sub DeInitRsa()
        'Impersonation-level gives us a chance to avoid DeInit
        'when initrsa failed
        If (impersonationLevel <> TokenImpersonationLevel.None) Then
            If Not (pke Is Nothing) Then
                Try
                    pke.Clear() 'Make sure that we're not leaving a key in memory dumps

                Catch ex As Exception
                End Try
                pke = Nothing
                impersonationLevel = TokenImpersonationLevel.None
            End If
        End If

    End Sub

    Private Shared Function NewCspParameters(ByVal useMachineKey As Boolean) As CspParameters
        Dim c As New CspParameters()

        c.Flags = CspProviderFlags.UseArchivableKey
        If (useMachineKey) Then
            c.KeyContainerName = "dlsstore"
            c.Flags = CspProviderFlags.UseMachineKeyStore
        Else
            If (useMachineKey) Then
                c.Flags = c.Flags Or CspProviderFlags.CreateEphemeralKey
            End If
            c.Flags = CspProviderFlags.NoPrompt
        End If
        Return c
    End Function

    ''' <summary>
    ''' Clears the RSA key held in memory.
    ''' </summary>
    ''' <remarks>May be useful in test harnesses.</remarks>
    Public Shared Sub ResetKey()
        Try
            SyncLock pkelock
                If Not (pke Is Nothing) Then
                    pke.Clear()
                    pke = Nothing
                    impersonationLevel = TokenImpersonationLevel.None
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Encrypts data for the purpose of the certificate XML
    ''' and per the requirements of the LicenseApi method GetMasterKey
    ''' </summary>
    ''' <param name="pkxml">Xml key string</param>
    ''' <param name="buf">Document to be encrypted</param>
    ''' <param name="encryptedkey">An output containing the encrypted key needed to decode</param>
    ''' <param name="clearkey">An output containing the clear key needed to decode</param>
    ''' <returns>The encrypted buffer</returns>
    ''' <remarks>The data itself is encrypted with a symmetric key, which is
    ''' then encrypted with the RSA key.</remarks>
    Public Shared Function EncryptDocument(ByVal pkxml As String, ByVal buf As XmlDocument, ByRef encryptedkey As Byte(), ByRef clearkey As Byte()) As Byte()
        Dim ret As Byte()

        ret = LicenseCrypto2.EncryptXml(buf, clearkey)

        Try
            SyncLock pkelock
                InitRsa()

                SetKey(pkxml)

                encryptedkey = pke.Encrypt(clearkey, False)
                DeInitRsa()
            End SyncLock

        Catch ex As Exception
            encryptedkey = clearkey 'Disables decryption and is used only in management center
        End Try

        Return ret

    End Function


    ''' <summary>
    ''' Encrypts a certificate for use with License Server. The certificate is returned as an XML document
    ''' </summary>
    ''' <param name="pkxml">Key for signing</param>
    ''' <param name="xmldata">Certificate data</param>
    ''' <param name="directguid">Specifies the guid expected for trusted components to launch</param>
    ''' <param name="extradata">Dictionary containing the extra data for the certificate</param>
    ''' <param name="encryptedkey">An output containing the encrypted key needed to decode</param>
    ''' <param name="clearkey">An output containing the clear key needed to decode. (For management center)</param>
    ''' <returns></returns>
    ''' <remarks>Try not to make the
    ''' dictionary too big; otherwise you risk having overlong certificates.</remarks>
    Public Shared Function CreateLicenseXml(ByVal pkxml As String, ByVal xmldata As XmlDocument, _
                                              ByVal directguid As String, ByVal extradata As IDictionary, _
                                              ByRef encryptedkey As Byte(), ByRef clearkey As Byte()) As XDocument
        Dim xRoot As XNamespace = XNamespace.Get("")

        Dim edlscName As XName = xRoot.GetName("edlsc")
        Dim versionName As XName = xRoot.GetName("version")
        Dim certName As XName = xRoot.GetName("cert")
        Dim directguidName As XName = xRoot.GetName("directguid")
        Dim encryptedkeyName As XName = xRoot.GetName("encryptedkey")
        Dim extradataName As XName = xRoot.GetName("extradata")

        Dim b64cert As String = Nothing

        Dim sencoded As String = Nothing

        'Encode the data
        Try
            clearkey = Nothing

            If Not (xmldata Is Nothing) Then
                b64cert = Convert.ToBase64String(LicenseCrypto2.EncryptXml(xmldata, clearkey))
            End If

            If clearkey Is Nothing Then
                clearkey = LicenseCrypto2.GenerateKey() 'if there is no cert, a key still has to be generated
            End If

            If (Not extradata Is Nothing) Then
                sencoded = Convert.ToBase64String(LicenseCrypto2.Encrypt(DictionarySerializer.BSerialize(extradata), clearkey, Nothing))
            End If

        Catch ex As Exception
            TraceDiagnostic("Unable to encrypt data from ECertificate", ex, TraceLevel.Error)
        End Try


        'Encode the clear key using the public key
        Try
            SyncLock pkelock
                InitRsa()

                SetKey(pkxml)

                encryptedkey = pke.Encrypt(clearkey, False)

                DeInitRsa()
            End SyncLock

        Catch ex As Exception
            TraceDiagnostic("Unable to encrypt RSA key for certificate", ex, TraceLevel.Error)
        End Try

        'Now write the XML document
        Dim wdoc As XDocument = New XDocument( _
            New XDeclaration("1.0", "UTF-8", Nothing), Nothing)


        With wdoc
            .Add(New XElement(edlscName,
                              New XAttribute(versionName, "1"),
                              New XElement(certName, b64cert),
                              New XElement(directguidName, directguid),
                              New XElement(encryptedkeyName, Convert.ToBase64String(encryptedkey)),
                              New XElement(extradataName, sencoded)))
        End With

        Return wdoc
    End Function

    ''' <summary>
    ''' Tests if an RSA key is valid. This method is for license server internal
    ''' use only and does not throw an exception.
    ''' </summary>
    ''' <param name="pkxml">The XML key to be tested</param>
    ''' <returns>True if the key is valid</returns>
    ''' <remarks>Use this for testing RSA keys generated server-side before
    ''' they are sent to the client. Intended for use by License Server and
    ''' by test harnesses.</remarks>
    Friend Shared Function CanAccessKeyContainer(ByVal pkxml As String) As Boolean
        Try
            SyncLock pkelock
                InitRsa()
                SetKey(pkxml)
                DeInitRsa()
            End SyncLock
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Shared Function GenerateKeyXml(Optional length As Integer = hardkeysize) As String

        Dim keystring As String = Nothing
        Dim tpke As RSACryptoServiceProvider = Nothing

        'Try to create a user-based key first
        Try
            tpke = New RSACryptoServiceProvider(length, NewCspParameters(False))
            tpke.PersistKeyInCsp = False
            keystring = tpke.ToXmlString(True)
            tpke.Clear()
            tpke = Nothing

        Catch ex As Exception
            TraceDiagnostic("user based key creation failed - trying machine based", ex, TraceLevel.Info)
            Try
                tpke = New RSACryptoServiceProvider(length, NewCspParameters(True))
                keystring = tpke.ToXmlString(True)
                tpke.Clear()
                tpke = Nothing
            Catch ex2 As Exception
                TraceDiagnostic("machine based key creation failed", ex2, TraceLevel.Error)
                Return Nothing
            End Try

        Finally
            If Not tpke Is Nothing Then
                Try
                    tpke.Clear()
                Catch exClear As Exception
                End Try
            End If
        End Try

        Return keystring
    End Function


    ''' <summary>
    ''' Returns the public part of an XML key
    ''' </summary>
    ''' <param name="pkxml">An XML form of the key</param>
    ''' <returns>The public key as XML, or Nothing if the key could not be loaded.</returns>
    Public Shared Function ExportPublicKeyXml(ByVal pkxml As String) As String
        Dim pkformarshal As String = Nothing
        Try
            SyncLock pkelock
                InitRsa()

                SetKey(pkxml)

                pkformarshal = pke.ToXmlString(False) 'false - public key only
            End SyncLock

        Catch ex As Exception

        End Try
        Return pkformarshal
    End Function

    ''' <summary>
    ''' Decrypts a block of encrypted data, usually a cert, which is passed as a byte array that was
    ''' loaded from a file or is to be passed to the method in the master catalog
    ''' </summary>
    ''' <param name="pkxml">An XML format containing a Public-Private key pair</param>
    ''' <param name="encryptedkey">The RSA encrypted key needed to decrypt encodeddata</param>
    ''' <param name="encodeddata">A byte array containing the data to decrypt. This data was previously
    ''' encrypted with the clear key.</param>
    ''' <param name="clearkey">An output containing the clear key needed to decode.</param>
    ''' <returns>An XML containing the decoded data, as an XML document</returns>
    ''' <remarks>This method can raise an exception if something goes wrong.</remarks>
    Public Shared Function DecryptCertificate(ByVal pkxml As String, ByVal encodeddata As Byte(), _
                                        ByVal encryptedkey As Byte(), ByRef clearkey As Byte()) As XmlDocument
        Dim doc As XmlDocument = Nothing
        Try
            SyncLock pkelock
                'Initialize pke
                InitRsa()
                ServiceSupport.ReportError("RSA Key Initialized. Encrypted key array length:" + encryptedkey.Length.ToString, TraceLevel.Verbose)

                SetKey(pkxml)

                ServiceSupport.ReportError("RSA Key loaded from pkxml", TraceLevel.Verbose)

                'Decipher the key to decipher the cert
                clearkey = pke.Decrypt(encryptedkey, False)
            End SyncLock

        Catch ex As Exception
            'This is ok if in license management mode - we are registering a new product and can set
            'a non-public key when doing so. The certificate will be encrypted with the clear key.

            clearkey = encryptedkey
            ServiceSupport.ReportError("BytesToCertificate: Assuming key is unencrypted (ok from management interface)", ex, TraceLevel.Info)

        End Try

        Try
            doc = LicenseCrypto2.DecryptXml(encodeddata, clearkey)

        Catch ex As Exception
            ServiceSupport.ReportError("Failure on RJDecryptXML. Keylength: " & CStr(clearkey.Length), ex, TraceLevel.Error)
            Throw ex

        End Try

        Return doc    'If you end up here when debugging, Check that a good public key/private key was
        'used to sign the certificate.

    End Function

    ''' <summary>
    ''' RSA Signs a GUID passed down by the server for the directguid method of operation
    ''' </summary>
    ''' <param name="pkxml">THe private key to sign with - required</param>
    ''' <param name="inguid">A GUID to sign</param>
    ''' <returns>A byte array, base64-encoded as a string, containing the digital signature</returns>
    Public Shared Function SignGuid(ByVal pkxml As String, ByVal inguid As Guid) As String

        Dim result As String

        Try
            Dim sig As Byte()
            SyncLock pkelock
                InitRsa()
                SetKey(pkxml)
                'The actual operation is really quite similar to what happens when signing an existing document,
                'except here we are signing the data of our GUID.
                sig = pke.SignData(inguid.ToByteArray, New SHA1Managed)
            End SyncLock

            result = Convert.ToBase64String(sig)

        Catch ex As Exception
            result = Nothing

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Extracts data from a certificate based on the specific form in the most recent version of license server
    ''' </summary>
    ''' <param name="mxml">The XMLdocument object</param>
    ''' <param name="clearkey">Clear key to use as the encode/decode key</param>
    ''' <param name="cert">Returns a certificate, as a Xml Object</param>
    ''' <param name="extradata">Returns the extra data</param>
    ''' <param name="directguid">Returns the direct GUID data</param>
    ''' <remarks>Will throw an exception if anything goes wrong</remarks>
    Public Shared Sub ExtractLicenseData(ByVal mxml As XDocument, ByVal clearkey As Byte(), _
                                  ByRef cert As XmlDocument, ByRef extradata As IDictionary, ByRef directguid As String)

        Try
            If mxml.Root.Element("cert").Value <> "" Then
                cert = LicenseCrypto2.DecryptXml(Convert.FromBase64String(mxml.Root.Element("cert").Value), clearkey)
            End If


        Catch ex As Exception
            TraceDiagnostic("Failure on RJDecryptXML", ex, TraceLevel.Error)
            Throw ex

        End Try

        Try
            directguid = mxml.Root.Element("directguid").Value
            If mxml.Root.Element("extradata").Value <> "" Then
                extradata = DictionarySerializer.BDeserialize(LicenseCrypto2.Decrypt(Convert.FromBase64String(mxml.Root.Element("extradata").Value), clearkey, Nothing))
            End If
        Catch ex2 As Exception
            TraceDiagnostic("Failure on extractdata", ex2, TraceLevel.Error)
            Throw ex2
        End Try

    End Sub
    ''' <summary>
    ''' Decrypts the key of a certificate with an XML key and extracts the certificate data
    ''' </summary>
    ''' <param name="pkxml">The RSA key</param>
    ''' <param name="mxml">The XMLdocument object</param>
    ''' <param name="clearkey">An output containing the clear key needed to decode.</param>
    ''' <param name="cert">Returns a certificate, as a Xml Object</param>
    ''' <param name="extradata">Returns the extra data</param>
    ''' <param name="directguid">Returns the direct GUID data from the certificate, as a string</param>
    ''' <remarks>Failures are traced, not thrown.</remarks>
    Public Shared Sub DecryptAndExtract(ByVal pkxml As String, ByVal mxml As XDocument, ByRef clearkey As Byte(), ByRef cert As XmlDocument, ByRef extradata As IDictionary, ByRef directguid As String)
        Try
            Dim expkey As Byte()

            expkey = Convert.FromBase64String(mxml.Root.Element("encryptedkey").Value)

            clearkey = DecryptSessionKey(pkxml, expkey)

            ExtractLicenseData(mxml, clearkey, cert, extradata, directguid)
        Catch ex As Exception
            TraceDiagnostic("Failure to decrypt and decode edlsc", ex, TraceLevel.Error)
        End Try

    End Sub

    Public Shared Sub DecryptAndExtract(ByVal rsa As RSACryptoServiceProvider, ByVal mxml As XDocument, ByRef clearkey As Byte(), ByRef cert As XmlDocument, ByRef extradata As IDictionary, ByRef directguid As String)
        Try
            Dim expkey As Byte()

            expkey = Convert.FromBase64String(mxml.Root.Element("encryptedkey").Value)

            clearkey = rsa.Decrypt(expkey, False)

            ExtractLicenseData(mxml, clearkey, cert, extradata, directguid)
        Catch ex As Exception
            TraceDiagnostic("Failure to decrypt and decode edlsc", ex, TraceLevel.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Decrypts a key using the RSA PKI process and returns the clear key
    ''' </summary>
    ''' <param name="pkxml">The Xml key with public and private key</param>
    ''' <param name="expkey">The key to be decrypted</param>
    ''' <returns>The clear key, or expkey itself if it could not be decrypted</returns>
    ''' <remarks>This function is used with license server registration related methods.</remarks>
    Public Shared Function DecryptSessionKey(ByVal pkxml As String, ByVal expkey As Byte()) As Byte()
        Dim clearkey As Byte()
        Try
            SyncLock pkelock
                InitRsa()
                TraceDiagnostic("RSA Key Initialized. Encrypted key array length:" & expkey.Length.ToString, TraceLevel.Verbose)

                SetKey(pkxml)

                TraceDiagnostic("RSA Key loaded from pkxml", TraceLevel.Verbose)
                clearkey = pke.Decrypt(expkey, False)
            End SyncLock

        Catch ex As Exception
            'This is ok if in license management mode - we are registering a new product and can set
            'a non-public key when doing so. The certificate will be encrypted with the clear key.
            clearkey = expkey
            TraceDiagnostic("BytesToCertificate: Assuming key is unencrypted (ok from management interface)", ex, TraceLevel.Info)

        End Try

        Return clearkey

    End Function

    ''' <summary>
    ''' Verifies a signature created by SignGuid
    ''' </summary>
    ''' <param name="pkxml">The key to verify with</param>
    ''' <param name="signature">The base64-encoded signature</param>
    ''' <param name="inguid">The GUID that was signed</param>
    ''' <returns>True if the signature is valid</returns>
    Public Shared Function VerifySignature(ByVal pkxml As String, ByVal signature As String, ByVal inguid As Guid) As Boolean
        Dim verified As Boolean
        Dim sig As Byte()
        Try
            SyncLock pkelock
                InitRsa()
                SetKey(pkxml)
                sig = Convert.FromBase64String(signature)
                verified = pke.VerifyData(inguid.ToByteArray, New SHA1Managed, sig)
                DeInitRsa()
                Return verified
            End SyncLock

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Signs the LicenseInfo part of a document. The document is replaced
    ''' by the signature, which holds the LicenseInfo content as its object.
    ''' </summary>
    ''' <param name="pkxml">The private key to sign with</param>
    ''' <param name="doc">The document to sign</param>
    ''' <returns>True if the document was signed</returns>
    Public Shared Function SignDocument(ByVal pkxml As String, ByVal doc As XmlDocument) As Boolean
        Dim sigxml As XmlNode
        Dim licenseinfo As XmlElement = CType(doc.GetElementsByTagName("LicenseInfo").Item(0), XmlElement)
        If licenseinfo Is Nothing Then
            Return False
        End If

        Try
            SyncLock pkelock
                InitRsa()
                Dim dataobj As System.Security.Cryptography.Xml.DataObject
                Dim sxml As New SignedXml(doc)
                dataobj = New System.Security.Cryptography.Xml.DataObject()
                dataobj.Id = "LicenseInfoId"
                dataobj.Data = licenseinfo.ChildNodes
                sxml.AddObject(dataobj)
                Dim sigref As New Reference()
                sigref.Uri = "#LicenseInfoId"
                sxml.AddReference(sigref)
                SetKey(pkxml)
                sxml.SigningKey = pke
                doc.RemoveAll()
                sxml.ComputeSignature()
                sigxml = sxml.GetXml()
                doc.AppendChild(sigxml)
                DeInitRsa()
            End SyncLock

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' VerifyDocument verifies that a signed envelope is valid.
    ''' The content of the signature's Object element is returned in validatedroot.
    ''' </summary>
    ''' <param name="pkxml">The key to verify with.</param>
    ''' <param name="doc">The signed xmldata. The signature is a descendent.</param>
    ''' <param name="validatedroot">A LicenseInfo element holding the signed content.</param>
    ''' <returns>Success if the signature verifies, otherwise the reason for the failure.</returns>
    <System.Security.SecuritySafeCritical> _
    Public Shared Function VerifyDocument(ByVal pkxml As String, ByVal doc As XmlDocument, ByRef validatedroot As XmlElement) As VerifyDocResults
        Dim sig As XmlElement
        Dim sxml As SignedXml
        Try

            sig = CType(doc.GetElementsByTagName("Signature").Item(0), XmlElement)
            If sig Is Nothing Then
                Return VerifyDocResults.MissingSignature
            End If

            sxml = New SignedXml(doc)
            sxml.LoadXml(sig)

            Dim sigverified As Boolean

            'The following needs to be wrapped in a lock so that
            'the verification of the signature of one thread is not
            'affected by the actions of another thread.
            SyncLock pkelock
                InitRsa()
                SetKey(pkxml)

                'This code goes under full .net permissions, so we need
                'to add a permission in order for the 
                'current process to run properly when restricted
                Dim rp As System.Security.PermissionSet = Nothing
                Try
                    Try
                        rp = New System.Security.PermissionSet(PermissionState.Unrestricted)
                        rp.Assert()
                    Catch ex As Exception
                    End Try

                    sigverified = sxml.CheckSignature(pke)
                    TraceDiagnostic("SigVerified result in pke.VerifyDoc " & sigverified.ToString, TraceLevel.Info)
                    DeInitRsa()

                    If Not sigverified Then
                        Return VerifyDocResults.SignatureVerificationFailure
                    End If

                Catch ex As CryptographicException
                    TraceDiagnostic("Exception in pke.VerifyDoc ", ex, TraceLevel.Info)
                    Return VerifyDocResults.SignatureVerificationFailure
                Finally
                    System.Security.CodeAccessPermission.RevertAssert()
                End Try

                'Create a new blank node and copy the signature's object children to it
                validatedroot = doc.CreateElement("LicenseInfo")

                Dim objectlist As XmlNodeList = sig.GetElementsByTagName("Object").Item(0).ChildNodes
                Dim i As Integer
                For i = 0 To objectlist.Count - 1
                    validatedroot.AppendChild(objectlist.Item(i).Clone)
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

    Private Shared Sub SetKey(ByVal pkxml As String)

        Try
            'Attempt 1 - use the key as-is and apply a fromxmlstring
            pke.FromXmlString(pkxml)
        Catch ex As Exception

            TraceDiagnostic("Attempting srsakeyreload", ex, TraceLevel.Verbose)

            Try
                'Attempt 2: Clear the pke key. Attempt to reload the new key
                pke.Clear()
            Catch ex2 As Exception
                TraceDiagnostic("srsakey Clear failed: ", ex2, TraceLevel.Verbose)
            End Try

            pke = Nothing
            Try
                'Reinitialize the key
                InitRsa()
            Catch ex2a As Exception
                TraceDiagnostic("InitRsa failed", ex2a, TraceLevel.Verbose)
            End Try

            'Attempt 3 - load the key, throw exception if pk is not valid in either source or target
            Try
                pke.FromXmlString(pkxml)
            Catch ex3 As Exception
                TraceDiagnostic("srsakeyreload failed", ex3, TraceLevel.Error)
                Throw ex3
            End Try
        End Try


    End Sub

    ''' <summary>
    ''' Adds each OID value of the CryptoConfig default OID table as a key of its own,
    ''' so that lookups by value succeed. This is done once per process.
    ''' </summary>
    <System.Security.SecuritySafeCritical> _
    Private Shared Sub FixDefaultOIDs()
        'Reflection is used because the framework version on the
        'remote computer is not known in advance.

        Static oidsdone As Boolean = False

        If oidsdone Then Exit Sub
        oidsdone = True

        Try
            Try
                Dim p As New ReflectionPermission(ReflectionPermissionFlag.MemberAccess)
                p.Assert()
            Catch ex As Exception

            End Try

            Dim cryptoConfigType As Type = GetType(CryptoConfig)

            'In .net 4.0, defaultOidHt became a property
            Dim oidprop As System.Reflection.PropertyInfo =
            cryptoConfigType.GetProperty("DefaultOidHT",
                                         Reflection.BindingFlags.NonPublic Or
                                         Reflection.BindingFlags.Static)

            'Make sure the property is triggered so that the table is initialized
            Dim o As Object = oidprop.GetValue(Nothing, Nothing)

            Dim defaultOidHTfield As System.Reflection.FieldInfo =
            cryptoConfigType.GetField("defaultOidHT",
                                      Reflection.BindingFlags.NonPublic Or
                                      Reflection.BindingFlags.Static)

            Try
                Dim cfgSystem As Hashtable = CType(defaultOidHTfield.GetValue(Nothing), Hashtable)

                If Not cfgSystem Is Nothing Then

                    Dim objclone As New Hashtable(cfgSystem)

                    For Each de As DictionaryEntry In objclone
                        If Not cfgSystem.ContainsKey(de.Value) Then
                            cfgSystem.Add(de.Value, de.Value)
                        End If

                    Next

                End If

            Catch ex As Exception
                'in .net 4.0, the type of defaultoidht is a generic dictionary,
                'so the reversed entries are added to it instead
                Dim cfgSystem As Dictionary(Of String, String) = CType(defaultOidHTfield.GetValue(Nothing), Dictionary(Of String, String))
                If Not cfgSystem Is Nothing Then
                    Dim objclone As New Dictionary(Of String, String)(cfgSystem)

                    For Each de As KeyValuePair(Of String, String) In objclone
                        If Not cfgSystem.ContainsKey(de.Value) Then
                            cfgSystem.Add(de.Value, de.Value)
                        End If
                    Next
                End If

            End Try

        Catch ex As Exception
            'No point in reporting this error
        End Try

    End Sub

    Friend Shared Sub TraceDiagnostic(ByVal message As String, ByVal ex As Exception, ByVal level As TraceLevel)
        _traceSource.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(level), 0, New DiagnosticLogEntry(message, ex))
        _traceSource.Flush()
    End Sub

    Friend Shared Sub TraceDiagnostic(ByVal message As String, ByVal level As TraceLevel)
        TraceDiagnostic(message, Nothing, level)
    End Sub

End Class

''' <summary>
''' Hashing that LicenseCrypto2 does not provide.
''' </summary>
Friend Class CryptoHelper
    ''' <summary>
    ''' MD5 digest of the string's bytes, UTF-8 when useutf8 is set and ASCII otherwise.
    ''' </summary>
    Friend Shared Function DoMd5Hash(ByVal str As String, ByVal useutf8 As Boolean) As Byte()
        Using md5 As MD5 = MD5.Create()
            Return md5.ComputeHash(LicenseCrypto2.GetStringBytes(str, useutf8))
        End Using
    End Function
End Class
