Imports System.Collections.Specialized
Imports System.IO
Imports System.Resources
Imports System.Xml

''' <summary>
''' Behind the server's license check: the store and the certificate signing that the licensed
''' methods and the activation call rest on.
''' </summary>
<Collection("MariaDB")>
Public Class StoreTests

    Private Const Password As String = "PASSWORD1"

    ''' <summary>A new application with warning at one install and block at two.</summary>
    Private Shared Function NewApp(store As LicenseStore) As String
        ' A fresh name per call, so tests that share the database never collide.
        Dim app = Db.NewAppName()
        store.AddApplication(app, "Test application", 1, 2, 30, Password, 0, BuiltInMatchAlgorithms.newdefault)
        Return app
    End Function

    Private Shared Function NewStore() As LicenseStore
        Return New LicenseStore(Db.ConnectionString, ConnectionKind.MySQL)
    End Function

    ' Job 4
    <Fact> Public Sub ApplicationKeepsKeyPairAndPasswordAndShipsThemInItsResource()
        Using store = NewStore()
            Dim app = NewApp(store)
            ' The raw data holds the password and the full key pair; the <D> element appears only
            ' in a private RSA key.
            Dim raw = store.GetRawApplicationData(app).Tables(0).Rows.Cast(Of DataRow).Single()
            Assert.Equal(Password, raw("ApplicationPassword"))
            Assert.Contains("<D>", CStr(raw("SignatureKey")))
            ' The application list returns only the public key, with a Modulus but no <D>.
            Dim listed = store.GetApplicationList(True).Tables(0).Select("ApplicationName = '" & app & "'").Single()
            Dim publicKey = CStr(listed("SignatureKey"))
            Assert.Contains("<Modulus>", publicKey)
            Assert.DoesNotContain("<D>", publicKey)

            ' The resource bytes form a ResX stream; a client built from them knows the
            ' application, its public key and the server URL passed in.
            Dim client As New ClientLicense(New ResXResourceReader(New MemoryStream(store.GetResourceBytes(app, "http://127.0.0.1/ls"))))
            Assert.Equal(app, client.ApplicationName)
            Assert.Equal(publicKey, client.PublicKey)
            Assert.Equal({"http://127.0.0.1/ls"}, client.LicenseServers)
            ' A code made for this application passes the client's own check.
            Assert.True(client.VerifyInstallationCode(store.CreateInstallCodes(app, 1, Nothing).Single()))
        End Using
    End Sub

    ' Job 4
    <Fact> Public Sub CodesAreFoundByFilterAndGuidAndTakeProperties()
        Using store = NewStore()
            Dim app = NewApp(store)
            ' The third argument gives each code its user-defined value by position: codes 0 and 2
            ' share one value, and code 1 gets an empty one.
            Dim codes = store.CreateInstallCodes(app, 3, {"acme", "", "acme"})
            ' Five groups of five word characters, each followed by a hyphen, then one more
            ' character: 26 characters, or 31 with hyphens.
            Assert.All(codes, Sub(c) Assert.Matches("^(\w{5}-){5}\w$", c))
            Dim found = Function(userDefined As String, codeStart As String) store.GetFilteredInstallKeys(app, userDefined, codeStart).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("InstallationCode"))).ToArray()
            Assert.Equal(codes.OrderBy(Function(c) c), found(Nothing, Nothing).OrderBy(Function(c) c))
            ' A trailing asterisk works as a wildcard, so this prefix finds only codes 0 and 2.
            Assert.Equal({codes(0), codes(2)}.OrderBy(Function(c) c), found("acm*", Nothing).OrderBy(Function(c) c))
            ' The same wildcard works on the code itself, here on its first four characters.
            Assert.Contains(codes(1), found(Nothing, codes(1).Substring(0, 4) & "*"))
            Dim notInstalled As New List(Of String)
            ' This overload fills notInstalled; none of the three codes has been activated, so all
            ' three come back.
            store.GetFilteredInstallKeys(app, Nothing, Nothing, 1, notInstalled)
            Assert.Equal(3, notInstalled.Count)

            Dim byGuid = store.GetInstallKeyInfo2(app, codes).Tables(0)
            Assert.Equal(codes.OrderBy(Function(c) c), byGuid.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("InstallationCode"))).OrderBy(Function(c) c))

            ' GetInstallCode returns the code's GUID, the same value as its CodeGUID column.
            Dim guid = store.GetInstallCode(app, codes(1))
            store.SetInstallCodeProperty(guid, "DisableKey", True)
            ' After this, the user-defined filter finds only code 1, now disabled.
            store.SetInstallCodeProperty(guid, "UserDefined", "vip")
            Dim vip = store.GetFilteredInstallKeys(app, "vip", Nothing).Tables(0).Rows.Cast(Of DataRow).Single()
            Assert.Equal(codes(1), vip("InstallationCode"))
            Assert.Equal(guid, vip("CodeGUID"))
            Assert.True(CBool(vip("DisableKey")))
            Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.PropertyFixed,
                         Assert.Throws(Of MachineLicenseException)(Sub() store.SetInstallCodeProperty(guid, "CodeGUID", "x")).ExceptionType)
        End Using
    End Sub

    ' Job 4
    <Fact> Public Sub ServerMetadataIsKeptPerPluginKeyAndEmbedFlag()
        Using store = NewStore()
            Dim app = NewApp(store)
            Dim code = store.CreateInstallCodes(app, 1, Nothing).Single()
            ' Values are kept per plug-in name, application and code, each with an embed flag that
            ' the getter returns by reference.
            store.SetServerMetaVariable("TestPlugin", app, code, True, "Seats", 5)
            store.SetServerMetaVariable("TestPlugin", app, code, False, "Note", "hello")
            Dim embed As Boolean
            Assert.Equal(5, store.GetServerMetaVariable("TestPlugin", app, code, "Seats", embed))
            Assert.True(embed)
            Assert.Equal("hello", store.GetServerMetaVariable("TestPlugin", app, code, "Note", embed))
            Assert.False(embed)
            ' Another plug-in name does not see TestPlugin's value.
            Assert.Null(store.GetServerMetaVariable("OtherPlugin", app, code, "Seats", embed))
            ' Setting Nothing removes the value, so reading it gives Nothing again.
            store.SetServerMetaVariable("TestPlugin", app, code, True, "Seats", Nothing)
            Assert.Null(store.GetServerMetaVariable("TestPlugin", app, code, "Seats", embed))
            Using metadata As New ServerMetadata(store)
                ' Asking for a new application name still yields a non-negative result.
                Assert.True(metadata.GetOrCreateExtension(Db.NewAppName(), True) >= 0)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends a client's request for the given system through the activation call and returns the
    ''' certificate the server signed, decrypted as the client would, or Nothing.
    ''' </summary>
    Private Shared Function Activate(server As ServiceSupport, app As String, keyPair As String, code As InstallationCode2, system As String, ByRef result As SigningResults, Optional customer As String = "acme") As XmlDocument
        Dim request As New LicenseValidator(code, app, Password, BuiltInMatchAlgorithms.newdefault, Nothing)
        request.SetSystemIdentifiers({New FixedIdentifier("NICMAC", system)}, True)
        ' StringDictionary stores keys in lower case, which is why the stored custom name reads
        ' customer.
        request.CustomData = New StringDictionary From {{"Customer", customer}}
        If code Is Nothing Then request.DemoExpiration = 30
        Dim sessionKey As Byte() = Nothing, clearKey As Byte() = Nothing, plugin As Integer
        ' Encrypts to the public key; sessionKey and clearKey come back by reference and are
        ' needed to decrypt the reply.
        Dim stream = LicenseCrypto.EncryptDocument(LicenseCrypto.ExportPublicKeyXml(keyPair), request.CreateLicenseDocument(), sessionKey, clearKey)
        Dim reply = server.RegisterLicense(app, stream, sessionKey, result, plugin)
        ' A refused request gets no reply, and the function then returns Nothing.
        Return If(reply Is Nothing, Nothing, LicenseCrypto.DecryptCertificate(keyPair, reply, sessionKey, clearKey))
    End Function

    Private Shared Function SignatureVerifies(keyPair As String, cert As XmlDocument) As Boolean
        Dim content As XmlElement = Nothing
        ' The signature is checked against the public half only.
        Return LicenseCrypto.VerifyDocument(LicenseCrypto.ExportPublicKeyXml(keyPair), cert, content) = LicenseCrypto.VerifyDocResults.Success
    End Function

    ' Job 5
    <Fact> Public Sub ActivationSignsCodeWarnsThenBlocksReuseRefusesUnknownCodeAndSignsDemo()
        Dim app, keyPair, code As String
        Using store = NewStore()
            app = NewApp(store)
            ' The full key pair, needed both to encrypt requests and to decrypt replies.
            keyPair = CStr(store.GetRawApplicationData(app).Tables(0).Rows(0)("SignatureKey"))
            code = store.CreateInstallCodes(app, 1, Nothing).Single()
        End Using
        Dim server As New ServiceSupport(Db.ConnectionString, "odbc", "127.0.0.1")
        Dim key As New InstallationCode2(code, Password), result As SigningResults

        ' With a warning at one install and a block at two: SYSTEMA is the first install,
        ' repeating it keeps its GUID, SYSTEMB gets a certificate with CodeReuseWarning, and
        ' SYSTEMC gets none, with CodeReuseBlock.
        Dim first = Activate(server, app, keyPair, key, "SYSTEMA", result)
        Assert.Equal(SigningResults.Success, result)
        Assert.True(SignatureVerifies(keyPair, first))
        ' The certificate names the code's GUID as its InstallKey.
        Assert.Equal(key.Guid, first.GetElementsByTagName("InstallKey")(0).InnerText)
        Dim again = Activate(server, app, keyPair, key, "SYSTEMA", result)
        Assert.Equal(SigningResults.Success, result)
        Assert.Equal(first.GetElementsByTagName("GUID")(0).InnerText, again.GetElementsByTagName("GUID")(0).InnerText)
        Assert.NotNull(Activate(server, app, keyPair, key, "SYSTEMB", result))
        Assert.Equal(SigningResults.CodeReuseWarning, result)
        Assert.Null(Activate(server, app, keyPair, key, "SYSTEMC", result))
        Assert.Equal(SigningResults.CodeReuseBlock, result)
        ' A code never created in the store is refused with InvalidCode.
        Assert.Null(Activate(server, app, keyPair, New InstallationCode2(), "SYSTEMD", result))
        Assert.Equal(SigningResults.InvalidCode, result)
        ' A demo request without a code is signed and carries an ExpirationDate.
        Dim demo = Activate(server, app, keyPair, Nothing, "SYSTEME", result)
        Assert.Equal(SigningResults.Success, result)
        Assert.True(SignatureVerifies(keyPair, demo))
        Assert.Equal(1, demo.GetElementsByTagName("ExpirationDate").Count)

        Using store = NewStore()
            Dim installs = store.GetInstallKeyInfo(app, code).Tables(0).Rows.Cast(Of DataRow)
            ' Only SYSTEMA and SYSTEMB made installs, and every install row carries the request's
            ' custom data.
            Assert.Equal(2, installs.Select(Function(r) r("UniqueInstallGUID")).Distinct().Count())
            Assert.All(installs, Sub(r) Assert.Equal({"customer", "acme"}, {r("CustomName"), r("CustomValue")}))
        End Using
        ' A reinstall stores its new custom data, cut to 255 characters as a new entry is.
        Activate(server, app, keyPair, key, "SYSTEMA", result, New String("x"c, 300))
        Assert.Equal(SigningResults.Success, result)
        Using store = NewStore()
            ' The row is found by the GUID of the first install, whose custom value now holds the
            ' new, shortened data.
            Dim reinstalled = store.GetInstallKeyInfo(app, code).Tables(0).Select("UniqueInstallGUID = '" & first.GetElementsByTagName("GUID")(0).InnerText & "'").Single()
            Assert.Equal(New String("x"c, 255), reinstalled("CustomValue"))
        End Using
    End Sub

    <Fact> Public Sub StoreRefusesDuplicateAppQuotedNameForeignCodeAndFixedColumn()
        Using store = NewStore()
            ' A second application, with its own password, supplies a code that belongs to it
            ' rather than to this one.
            Dim app = NewApp(store), other = Db.NewAppName()
            store.AddApplication(other, "", 1, 2, 30, "OTHERPASS", 0, BuiltInMatchAlgorithms.newdefault)
            Dim foreignCode = store.CreateInstallCodes(other, 1, Nothing).Single()
            Dim refusal = Function(action As Action) Assert.Throws(Of MachineLicenseException)(action).ExceptionType
            Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.AppExists,
                         refusal(Sub() store.AddApplication(app, "", 1, 2, 30, Password, 0, BuiltInMatchAlgorithms.newdefault)))
            ' Quotes are not accepted in an application name, and a code from the other
            ' application is refused for this one.
            Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, refusal(Sub() store.GetRawApplicationData("x' OR 'a'='a")))
            Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.InvalidInstallCode, refusal(Sub() store.GetInstallKeyInfo(app, foreignCode)))
            ' The password cannot be changed once the application exists.
            Assert.Equal(MachineLicenseException.MachineLicenseExceptionTypes.PropertyFixed, refusal(Sub() store.UpdateApplicationProperty(app, "ApplicationPassword", "NEWPASS")))
        End Using
    End Sub

    <Fact> Public Sub ActivationRequestNotMadeForTheApplicationKeyIsCertInvalid()
        Dim app, otherKeyPair As String
        Using store = NewStore()
            app = NewApp(store)
            Dim other = NewApp(store)
            ' The other application's key pair, so the request below is encrypted for the wrong
            ' key.
            otherKeyPair = CStr(store.GetRawApplicationData(other).Tables(0).Rows(0)("SignatureKey"))
        End Using
        Dim result As SigningResults
        ' A request encrypted for another application's key is refused with CertInvalid, and no
        ' certificate comes back.
        Assert.Null(Activate(New ServiceSupport(Db.ConnectionString, "odbc", "127.0.0.1"), app, otherKeyPair, Nothing, "SYSTEMF", result))
        Assert.Equal(SigningResults.CertInvalid, result)
    End Sub

End Class
