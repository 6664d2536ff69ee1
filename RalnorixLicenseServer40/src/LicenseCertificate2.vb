Friend Class LicenseCertificate2
    Inherits LicenseValidator


    ''' <summary>
    ''' ExpirationTime can be moved by UpdateCertificateDates, so read this after that call.
    ''' </summary>
    Friend ReadOnly Property CertificateExpirationDate() As DateTime
        Get
            Return ExpirationTime
        End Get
    End Property

    ''' <summary>
    ''' This setting gates server data and metadata. Set it before calling GetSignedBytes or
    ''' GetSignedXmlString.
    ''' </summary>
    Friend Property HasFullLicense() As Boolean
        Get
            Return mHasFullLicense
        End Get
        Set(value As Boolean)
            mHasFullLicense = value
        End Set
    End Property

    ''' <summary>
    ''' Must be above zero for preview identifiers and server data. Set it before signing.
    ''' </summary>
    Friend Property ServerLicenseLevel() As Integer
        Get
            Return mServerLicenseLevel
        End Get
        Set(value As Integer)
            mServerLicenseLevel = value
        End Set
    End Property


    ''' <summary>
    ''' We use this to validate the xml signature
    ''' </summary>
    Private mXml As System.Xml.XmlDocument

    Private mPublicKey As String

    ''' <summary>
    ''' The session key that encrypts the reply.
    ''' </summary>
    Private mSessionKey As Byte()

    ''' <summary>
    ''' On load, we store extra data here. Just a dictionary.
    ''' </summary>
    Private mExtraInstallData As System.Collections.IDictionary = Nothing

    ''' <summary>
    ''' HasFullLicense is a licensing value that is kept in memory.
    ''' </summary>
    Private mHasFullLicense As Boolean

    Private mServerLicenseLevel As Integer


    Friend Overrides Property SubscriptionExpiration() As DateTime
        Get
            ' Before XML is attached, the cached SubscriptionEndDate is the only source.
            If mXml Is Nothing Then
                Return SubscriptionEndDate
            End If

            Try
                SubscriptionEndDate = GetSubscriptionExpiration(mXml, AppPassword)
                Return SubscriptionEndDate
            Catch ex As Exception
                ServiceSupport.ReportError("Error in LicenseCertificate2:Get - SubscriptionExpirationDate", ex, TraceLevel.Error)
                Throw ex
            End Try
        End Get

        Set(ByVal Value As DateTime)

            ' Before XML is attached, the value is only cached.
            If mXml Is Nothing Then
                SubscriptionEndDate = Value
                Return
            End If

            ' This call sits outside the Try, so a failure here is not reported before it
            ' propagates.
            Dim objLicenseInfo As System.Xml.XmlElement = FindLicenseInfoElement(mXml)

            Try
                Dim objList As System.Xml.XmlNodeList
                Dim objNode As System.Xml.XmlNode

                ' Only the first SubscriptionExpirationDate in the document is replaced or
                ' removed.
                objList = mXml.GetElementsByTagName("SubscriptionExpirationDate")
                objNode = mXml.CreateElement("SubscriptionExpirationDate")
                objNode.AppendChild(mXml.CreateTextNode(DateCodec.EncodeDateXml(Value, AppPassword)))

                ' DateTime.MinValue means no subscription: it is never added, and an existing
                ' element is removed.
                If objList Is Nothing OrElse objList.Count = 0 Then
                    If Value <> DateTime.MinValue Then
                        objLicenseInfo.AppendChild(objNode)
                    End If
                Else
                    If Value <> DateTime.MinValue Then
                        objLicenseInfo.ReplaceChild(objNode, objList.Item(0))
                    Else
                        objLicenseInfo.RemoveChild(objList.Item(0))
                    End If
                End If

            Catch ex As Exception
                ServiceSupport.ReportError("Error in LicenseCertificate2:Set - SubscriptionExpirationDate", ex, TraceLevel.Error)
                Throw ex
            Finally
                ' The cached value is set even when the XML edit fails. While mXml is set, the
                ' getter reads the XML again and does not return this cache.
                SubscriptionEndDate = Value

            End Try
        End Set
    End Property


    Friend ReadOnly Property ExtraInstallData As System.Collections.IDictionary
        Get
            Return mExtraInstallData
        End Get

    End Property

    ''' <summary>
    ''' A certificate without a CertificateVersion element always uses originalloose. Otherwise the
    ''' package's DefaultCompareAlgorithm integer is cast to the enum without a range check.
    ''' </summary>
    Private Shared Function GetCorrectMatchAlgorithm(ByVal PackageInfo As System.Data.DataRow, ByVal fullXml As System.Xml.XmlDocument) As BuiltInMatchAlgorithms
        Try
            'Determine if we're in the new world (1.1) or backversion - and files need to be upgraded.
            Dim objList As System.Xml.XmlNodeList
            objList = fullXml.GetElementsByTagName("CertificateVersion")

            If objList Is Nothing OrElse objList.Count = 0 Then
                'We're in the old world - there is only one possibility.
                Return BuiltInMatchAlgorithms.originalloose
            Else
                Dim nVersion As Integer = CType(PackageInfo("DefaultCompareAlgorithm"), Integer)
                Return CType(nVersion, BuiltInMatchAlgorithms)
            End If

        Catch ex As Exception
            ServiceSupport.ReportError("Error in GetCorrectMatchAlgorithm", ex, TraceLevel.Error)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' This version assumes that the data stream retrieved from the element
    ''' is first rearranged into XML and then just calls its sister with text
    ''' </summary>
    ''' <param name="AppPassword">The password that decrypts the databsae data</param>
    ''' <param name="CertStream">The inbound stream for the certificate, at the start of the certificate data.</param>
    ''' <param name="SigningResult">The output argument that is of the signingresults type from dls.InternalRegister</param>
    ''' <param name="dbs">A storage class. See the SigningSink example in the virtual IIS web sample. </param>
    ''' <param name="AllowResign">True allows identical certificates to be resigned. This is used to update licenses
    ''' from the web or to resend them to customers. </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateFromByteStream(ByVal AppPassword As String, ByVal CertStream() As Byte, ByVal AccessKey() As Byte, ByRef SigningResult As SigningResults, ByVal dbs As LicenseStore, ByVal AllowResign As Boolean, Optional ByVal ExtraData() As Byte = Nothing) As LicenseCertificate2
        'Supporting arrays
        Dim dsInternal As System.Data.DataSet = Nothing
        Dim packageData As System.Data.DataRow

        Dim mk As InstallationCode2
        Dim licenseInfo As System.Xml.XmlElement
        Dim cert2 As LicenseCertificate2 = Nothing

        Dim nExpirationDays As Integer

        Dim strPrivateKey As String
        Dim strPublicKey As String

        Dim sessionKey() As Byte = Nothing

        'Extra installation data
        Dim deserializedData As System.Collections.IDictionary = Nothing

        ' SigningResult starts as Success and is only overwritten. A returned certificate can
        ' still carry CertInvalid or DemoExpired from the status check, so callers must read
        ' SigningResult as well as testing for Nothing.
        SigningResult = SigningResults.Success

        ServiceSupport.ReportError("Entering CreateFromByteStream " & CStr(IIf(ExtraData IsNot Nothing, " Extradata found", "No ExtraData found")), TraceLevel.Verbose)

        Try
            dsInternal = dbs.GetRawApplicationData(AppPassword)
        Catch errMlic As MachineLicenseException
            Select Case errMlic.ExceptionType
                Case MachineLicenseException.MachineLicenseExceptionTypes.NoApplication, MachineLicenseException.MachineLicenseExceptionTypes.BadName
                    SigningResult = SigningResults.NoSuchApplication
                Case Else
                    SigningResult = SigningResults.ServerError
            End Select
            ' Returns Nothing; the result code separates an unknown application from other store
            ' errors.
            Exit Function
        Catch ex As Exception
            ServiceSupport.ReportError("Error in CreateFromByteStream", ex, TraceLevel.Error)
            SigningResult = SigningResults.ServerError
            Return Nothing
        End Try

        ' Only the first row of the first table is used. A DBNull DemoExpirationDays throws here
        ' outside any Try.
        packageData = dsInternal.Tables(0).Rows(0)
        strPrivateKey = packageData("ApplicationPassword").ToString()
        strPublicKey = packageData("SignatureKey").ToString()
        nExpirationDays = CType(packageData("DemoExpirationDays"), Integer)

        'We parse the outer part of the message first to verify the signature 
        Dim outerXml As System.Xml.XmlDocument = Nothing

        Try
            ' Any exception here is logged and becomes CertInvalid through the Nothing check
            ' below.
            outerXml = LicenseCrypto.DecryptCertificate(strPublicKey, CertStream, AccessKey, sessionKey)
        Catch ex As Exception
            'If we decrypt the data, then we're in business. If not, the cert is invalid at this point.
            ServiceSupport.ReportError("Unable to decrypt certificate", ex, TraceLevel.Error)
        End Try

        If outerXml Is Nothing Then
            SigningResult = SigningResults.CertInvalid
            Return Nothing
        End If

        'Begin, extra installation data.
        Try
            ' ExtraData failures are only logged; the certificate is still built with
            ' mExtraInstallData left as Nothing.
            If ExtraData IsNot Nothing Then
                Dim bytData() As Byte = LicenseCrypto2.Decrypt(ExtraData, sessionKey, Nothing)
                deserializedData = DictionarySerializer.BDeserialize(bytData)
            End If
        Catch ex As Exception
            ServiceSupport.ReportError("Unable to deserialize extradata in LicenseCertificate2", ex, TraceLevel.Error)
        End Try
        'End, extra installation data.

        mk = Nothing
        Dim nodeList As System.Xml.XmlNodeList = outerXml.GetElementsByTagName("InstallKey")

        ' The InstallKey is read only when exactly one such element exists. Zero or several leave
        ' mk as Nothing. Text that is not a GUID gives InvalidCode.
        If Not nodeList Is Nothing AndAlso nodeList.Count = 1 Then
            Dim strInstallKey As String = nodeList(0).FirstChild.Value
            Try
                Dim igInstallKey As New System.Guid(strInstallKey)
                mk = New InstallationCode2(igInstallKey)
            Catch ex As Exception
                SigningResult = SigningResults.InvalidCode
                Return Nothing
            End Try
        End If

        Try
            Dim matchAlgorithm As BuiltInMatchAlgorithms = GetCorrectMatchAlgorithm(packageData, outerXml)
            cert2 = New LicenseCertificate2(mk, AppPassword, strPrivateKey, matchAlgorithm, GetSubscriptionExpiration(outerXml, strPrivateKey))

            'Install the session key
            cert2.mSessionKey = sessionKey

            cert2.mXml = outerXml
            cert2.mPublicKey = strPublicKey

            cert2.mExtraInstallData = deserializedData

            'Validate what we have on disk to spot errors in the license certificate
            '-> Do not test system identifiers yet. This happens only in activation.
            licenseInfo = cert2.ValidateCertificate(outerXml, strPublicKey, VerificationModes.NoSystemVerification Or VerificationModes.SkipExpirationDisableCheck, False, TimeServerOptions.Disable)

            ' Statuses other than these leave SigningResult unchanged, and the certificate is
            ' still returned.
            Select Case cert2.Status
                Case ValidationStatus.MissingOrIncorrectApplication, ValidationStatus.InvalidCertificate
                    SigningResult = SigningResults.CertInvalid
                Case ValidationStatus.DemoExpired
                    SigningResult = SigningResults.DemoExpired
            End Select

            'Check for resign. We can only check this before actual update, but do so here for convenience.
            If cert2.IsVerified AndAlso Not AllowResign AndAlso Not mk Is Nothing Then
                SigningResult = SigningResults.AlreadySigned
                Return Nothing
            End If
        Catch ex As Exception
            If cert2 IsNot Nothing AndAlso cert2.DiagnosticEntries IsNot Nothing Then cert2.LogMessage("Error creating cert: ", ex, TraceLevel.Error)
            SigningResult = SigningResults.CertInvalid
            Return Nothing
        End Try

        ' When DemoExpirationDays is negative, the expiry becomes Date.MaxValue. Otherwise the
        ' expiry is at most the install time plus that many days.
        cert2.UpdateCertificateDates(nExpirationDays, Date.MaxValue)

        Return cert2

    End Function

    ''' <summary>
    ''' Creates a new license certificate from a string in XML format. This is used
    ''' to create a new certificate on the client by reading the string from disk.
    ''' The cert stream represents a file from install.mlic.
    ''' </summary>
    ''' <param name="AppPassword">The password that decrypts the databsae data</param>
    ''' <param name="SignedXml">The inbound stream for the certificate, at the start of the certificate data.</param>
    ''' <param name="SignatureKey">Is the string containing the public key</param>
    ''' <param name="SigningResult">The output argument that is of the signingresults type from dls.InternalRegister</param>
    ''' <param name="dbs">A storage class. See the SigningSink example in the virtual IIS web sample. </param>
    ''' <param name="AllowResign">True allows identical certificates to be resigned. This is used to update licenses
    ''' from the web or to resend them to customers. </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateFromXml(ByVal AppPassword As String, ByVal SignedXml As String, ByRef SigningResult As SigningResults, ByVal SignatureKey As String, ByVal dbs As LicenseStore, ByVal AllowResign As Boolean, ByVal IsSigned As Boolean, Optional ByVal ExtraData As System.Collections.IDictionary = Nothing) As LicenseCertificate2
        'Supporting arrays
        Dim dsInternal As System.Data.DataSet = Nothing
        Dim packageData As System.Data.DataRow

        Dim mk As InstallationCode2
        Dim licenseInfo As System.Xml.XmlElement
        Dim cert2 As LicenseCertificate2 = Nothing

        Dim nExpirationDays As Integer

        Dim strPrivateKey As String
        Dim strPublicKey As String

        Dim fullXml As System.Xml.XmlDocument
        Dim sessionKey() As Byte = Nothing

        SigningResult = SigningResults.Success

        Try
            dsInternal = dbs.GetRawApplicationData(AppPassword)
        Catch errMlic As MachineLicenseException
            Select Case errMlic.ExceptionType
                Case MachineLicenseException.MachineLicenseExceptionTypes.NoApplication, MachineLicenseException.MachineLicenseExceptionTypes.BadName
                    SigningResult = SigningResults.NoSuchApplication
                Case Else
                    SigningResult = SigningResults.ServerError
            End Select
            Exit Function
        Catch ex As Exception
            SigningResult = SigningResults.ServerError
            Exit Function
        End Try

        packageData = dsInternal.Tables(0).Rows(0)
        strPrivateKey = packageData("ApplicationPassword").ToString()
        strPublicKey = packageData("SignatureKey").ToString()
        nExpirationDays = CType(packageData("DemoExpirationDays"), Integer)

        fullXml = New System.Xml.XmlDocument
        ' LoadXml is not caught, so malformed XML reaches the caller as an exception instead of
        ' CertInvalid.
        fullXml.LoadXml(SignedXml)


        mk = Nothing
        Dim nodeList As System.Xml.XmlNodeList = fullXml.GetElementsByTagName("InstallKey")

        ' A signed input is stripped down to its unsigned content in two cases: when resigning is
        ' allowed, or when it has no InstallKey and a SignatureKey was supplied. The unsigned copy
        ' is rebuilt from the Object element.
        If fullXml.GetElementsByTagName("Signature").Count > 0 Then
            If AllowResign OrElse ((nodeList Is Nothing OrElse nodeList.Count = 0) AndAlso SignatureKey <> "") Then
                Dim unsignedXml As System.Xml.XmlDocument = CreateXmlWithoutSignature(fullXml)
                If unsignedXml Is Nothing Then
                    SigningResult = SigningResults.CertInvalid
                    Return Nothing
                End If
                fullXml = unsignedXml
                ' The earlier nodeList belongs to the discarded signed document, so it must be
                ' queried again on the new one.
                nodeList = fullXml.GetElementsByTagName("InstallKey")
            End If
        End If

        If Not nodeList Is Nothing AndAlso nodeList.Count = 1 Then
            Dim strInstallKey As String = nodeList(0).FirstChild.Value
            Try
                Dim igInstallKey As New System.Guid(strInstallKey)
                mk = New InstallationCode2(igInstallKey)
            Catch ex As Exception
                SigningResult = SigningResults.InvalidCode
                Return Nothing
            End Try
        End If

        ' Without an InstallKey, one is built from SignatureKey and the application password. It
        ' is inserted after ExpirationDateS, or after InstallationDateS if ExpirationDateS is
        ' missing. If neither exists, datenodeList(0) is Nothing and the insert throws outside any
        ' Try.
        If mk Is Nothing AndAlso SignatureKey <> "" Then
            mk = New InstallationCode2(SignatureKey, strPrivateKey)
            If Not mk.IsValid Then
                SigningResult = SigningResults.InvalidCode
                Return Nothing
            End If

            'Sign the new cert with a new installation key.
            Dim datenodeList As System.Xml.XmlNodeList = fullXml.GetElementsByTagName("ExpirationDateS")
            If datenodeList Is Nothing OrElse datenodeList.Count = 0 Then
                datenodeList = fullXml.GetElementsByTagName("InstallationDateS")
            End If
            Dim installnode As System.Xml.XmlNode = fullXml.CreateElement("InstallKey")
            installnode.AppendChild(fullXml.CreateTextNode(mk.Guid))

            datenodeList(0).ParentNode.InsertAfter(installnode, datenodeList(0))
        End If

        Try
            Dim matchAlgorithm As BuiltInMatchAlgorithms = GetCorrectMatchAlgorithm(packageData, fullXml)
            cert2 = New LicenseCertificate2(mk, AppPassword, strPrivateKey, matchAlgorithm, GetSubscriptionExpiration(fullXml, strPrivateKey))

            'Install the session key
            cert2.mSessionKey = sessionKey

            cert2.mXml = fullXml
            cert2.mPublicKey = strPublicKey
            cert2.mExtraInstallData = ExtraData

            'Validate what we have on disk to spot errors in the license certificate
            '-> Do not test system identifiers yet. This happens only in activation.
            licenseInfo = cert2.ValidateCertificate(fullXml, strPublicKey, VerificationModes.NoSystemVerification Or VerificationModes.SkipExpirationDisableCheck, False, TimeServerOptions.Disable)

            Select Case cert2.Status
                Case ValidationStatus.MissingOrIncorrectApplication, ValidationStatus.InvalidCertificate
                    SigningResult = SigningResults.CertInvalid
                Case ValidationStatus.DemoExpired
                    SigningResult = SigningResults.DemoExpired
            End Select

            'Check for resign. We can only check this before actual update, but do so here for convenience.
            If cert2.IsVerified AndAlso Not IsSigned AndAlso Not mk Is Nothing Then
                SigningResult = SigningResults.AlreadySigned
                Return Nothing
            End If
        Catch ex As Exception
            If Not cert2 Is Nothing AndAlso Not cert2.DiagnosticEntries Is Nothing Then
                cert2.LogMessage("Error creating cert: ", ex, TraceLevel.Error)
            End If
            SigningResult = SigningResults.CertInvalid
            Return Nothing
        End Try

        cert2.UpdateCertificateDates(nExpirationDays, Date.MaxValue)

        Return cert2

    End Function


    ''' <summary>
    ''' Used to remove the XML signature
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveXmlSignature()

        'Only do something if necessary
        If Not IsVerified Then
            Exit Sub
        End If

        ' On failure, the signed document and VerificationSuccess stay as they were.
        Dim newXml As System.Xml.XmlDocument = CreateXmlWithoutSignature(mXml)
        If newXml Is Nothing Then
            ServiceSupport.ReportError("Error in RemoveXmlSignature - failed to remove signature on update", TraceLevel.Error)
            Exit Sub
        End If
        mXml = newXml
        ' Cleared because the document no longer carries a signature.
        VerificationSuccess = False
    End Sub

    ''' <summary>
    ''' Only the inner XML of the first Object element survives, wrapped in a new LicenseInfo root.
    ''' Signature and all other content is dropped. Any failure, including a missing Object element,
    ''' returns Nothing.
    ''' </summary>
    Private Shared Function CreateXmlWithoutSignature(xml As System.Xml.XmlDocument) As System.Xml.XmlDocument
        Try
            Dim objObjNode As System.Xml.XmlNode = xml.GetElementsByTagName("Object").Item(0)
            Dim tempXml As New System.Xml.XmlDocument
            tempXml.AppendChild(tempXml.CreateElement("LicenseInfo"))
            tempXml.FirstChild.InnerXml = objObjNode.InnerXml
            Return tempXml

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets the expiration date for the evaluation version
    ''' </summary>
    ''' <param name="DaysUntilExpirationFromInstallation"></param>
    ''' <remarks></remarks>
    Friend Sub UpdateCertificateDates(ByVal DaysUntilExpirationFromInstallation As Integer, ByVal FixedExpirationDate As Date)
        'The call will fail if the old xml is not present and this happens to be the first sign
        Dim eltLicenseInfo As System.Xml.XmlElement
        Dim nlnode As System.Xml.XmlNodeList
        ' get current date
        'Expiration will be set so that it does not expire today but tomorrow at the same time.

        Dim dtnow As DateTime = Now
        ' TestMode replaces the clock with CurrentTimestamp so the date rules can be run at a
        ' fixed time.
        If TestMode Then
            dtnow = CurrentTimestamp
        End If

        ' We need to store the UpdateTime back in the object
        If True Then
            ' If update node exists update the node with new text value
            nlnode = mXml.GetElementsByTagName("CertificateUpdated")
            ' CertificateUpdated is appended under the first LicenseInfo element, or under the
            ' first Object element when there is no LicenseInfo. If neither exists, Item(0) is
            ' Nothing and the append throws.
            If nlnode Is Nothing OrElse nlnode.Count = 0 Then
                nlnode = mXml.GetElementsByTagName("LicenseInfo")

                If nlnode.Count = 0 Then
                    nlnode = mXml.GetElementsByTagName("Object")
                End If

                Dim objnode As System.Xml.XmlNode

                objnode = mXml.CreateElement("CertificateUpdated")
                nlnode.Item(0).AppendChild(objnode)
                objnode.AppendChild(mXml.CreateTextNode(DateCodec.EncodeDateXml(dtnow, AppPassword)))
            Else
                nlnode.Item(0).ReplaceChild(mXml.CreateTextNode(DateCodec.EncodeDateXml(dtnow, AppPassword)), nlnode.Item(0).FirstChild)
            End If
        End If

        ' Now set the expiration date depending on date logic
        If InstallTime > dtnow.AddDays(1) Then
            'The installation date is a calendar date. If this ever happens, and the clock got set short 
            'in the past, then let's at least prevent information from getting totally deleted.
            nlnode = mXml.GetElementsByTagName("InstallationDate")

            ' An install time more than a day ahead of now is reset to now in both
            ' InstallationDate and InstallationDateS. A missing or duplicated node exits before
            ' the expiration is touched.
            If nlnode Is Nothing Then
                Exit Sub
            ElseIf nlnode.Count = 1 Then
                eltLicenseInfo = CType(nlnode.Item(0), System.Xml.XmlElement)
                If eltLicenseInfo.ChildNodes.Count = 1 Then
                    ' InstallationDate and ExpirationDate are written with
                    ' DateCodec.EncodeDateBinary, while the S-suffixed nodes use
                    ' DateCodec.EncodeDateXml. Keep each node on its own codec.
                    InstallTime = dtnow
                    'replace the datetime in object tag with the current datetime
                    eltLicenseInfo.ReplaceChild(mXml.CreateTextNode(DateCodec.EncodeDateBinary(InstallTime, AppPassword)), eltLicenseInfo.FirstChild)
                End If
            Else
                Exit Sub
            End If


            nlnode = mXml.GetElementsByTagName("InstallationDateS")

            If nlnode Is Nothing Then
                Exit Sub
            ElseIf nlnode.Count = 1 Then
                eltLicenseInfo = CType(nlnode.Item(0), System.Xml.XmlElement)
                If eltLicenseInfo.ChildNodes.Count = 1 Then
                    InstallTime = dtnow
                    eltLicenseInfo.ReplaceChild(mXml.CreateTextNode(DateCodec.EncodeDateXml(InstallTime, AppPassword)), eltLicenseInfo.FirstChild)
                End If
            Else
                Exit Sub
            End If

        End If

        ' A demo period is only ever shortened, never extended, with one day of slack. With 30
        ' days and install time T, a current expiry of T+45 is cut to T+30, while a current expiry
        ' of T+31 or T+20 is left unchanged.
        If DaysUntilExpirationFromInstallation >= 0 Then
            ' Now check data time setting statud
            If InstallTime.AddDays(DaysUntilExpirationFromInstallation + 1) >= ExpirationTime Then
                Exit Sub
            End If
            ExpirationTime = InstallTime.AddDays(DaysUntilExpirationFromInstallation)
        Else
            ' A negative day count applies the fixed date, compared by date only, so a difference
            ' in time of day does not rewrite the node. The factories pass Date.MaxValue for this
            ' case.
            If ExpirationTime.Date = FixedExpirationDate.Date Then
                Exit Sub
            End If
            ExpirationTime = FixedExpirationDate
        End If

        'Create or replace the node in here.
        nlnode = mXml.GetElementsByTagName("ExpirationDate")

        ' ExpirationDate is rewritten only when exactly one such element exists and it has a
        ' single child. Otherwise it is left untouched while ExpirationDateS may still be updated.
        If nlnode IsNot Nothing AndAlso nlnode.Count = 1 Then
            eltLicenseInfo = CType(nlnode.Item(0), System.Xml.XmlElement)
            If eltLicenseInfo.ChildNodes.Count = 1 Then
                'replace the datetime in object tag with the current datetime
                eltLicenseInfo.ReplaceChild(mXml.CreateTextNode(DateCodec.EncodeDateBinary(ExpirationTime, AppPassword)), eltLicenseInfo.FirstChild)
            End If
        End If

        nlnode = mXml.GetElementsByTagName("ExpirationDateS")

        If nlnode Is Nothing Then

        ElseIf nlnode.Count = 1 Then
            eltLicenseInfo = CType(nlnode.Item(0), System.Xml.XmlElement)
            If eltLicenseInfo.ChildNodes.Count = 1 Then
                'replace the datetime in object tag with the current datetime
                eltLicenseInfo.ReplaceChild(mXml.CreateTextNode(DateCodec.EncodeDateXml(ExpirationTime, AppPassword)), eltLicenseInfo.FirstChild)
            End If
        Else
            ' ExpirationTime has already changed in memory even when no node is written.
            Exit Sub
        End If

    End Sub

    Public Sub New(ByVal InstallCode As InstallationCode2, ByVal ApplicationName As String, ByVal Password As String, ByVal MatchCondition As BuiltInMatchAlgorithms, ByVal SubscriptionExpiration As DateTime)
        MyBase.New(InstallCode, ApplicationName, Password, MatchCondition, SubscriptionExpiration)
    End Sub


    ''' <summary>
    ''' False if the current certificate was sold. Makes sure there is no double-activation.
    ''' </summary>
    Private Function OkToSign(ByRef SigningResult As SigningResults, ByVal dbs As LicenseStore) As Boolean
        ' Invalid certificates and already verified ones are refused. Every other status,
        ' including DemoExpired, may be signed.
        Select Case Status
            Case ValidationStatus.MissingOrIncorrectApplication, ValidationStatus.InvalidCertificate
                SigningResult = SigningResults.CertInvalid
                Return False
            Case Else
                'Check for resign. We can only check this before actual update, but do so here for convenience.
                If IsVerified Then
                    SigningResult = SigningResults.AlreadySigned
                    Return False
                End If
                Return True
        End Select

    End Function

    ''' <summary>
    ''' During registration we show valid in response to a retained cert
    ''' </summary>
    ''' <param name="SigningResult"></param>
    ''' <param name="dbs">a datastorage class</param>
    ''' <param name="UserProvidedCode">true when the user provides a code</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OkToRegister(ByRef SigningResult As SigningResults, ByVal dbs As LicenseStore, ByVal UserProvidedCode As Boolean) As Boolean
        Dim ServerData As String = Nothing
        Dim userKey As String = Nothing

        'This function returns true if we already have something installed or are obtaining
        'license data. SigningResult is a class-wide return code. 

        If Not OkToSign(SigningResult, dbs) Then
            Return False
        End If

        Dim systemIDs() As Ralnorix.Dls.SystemIdentifierInfo

        'Now we do the work of registration.
        Dim rootElement As System.Xml.XmlElement
        ' An XML declaration as first child is skipped, and the root element is then taken to be
        ' the second child. Any other node before the root breaks the cast.
        If mXml.FirstChild.Name = "xml" Then
            rootElement = CType(mXml.ChildNodes(1), System.Xml.XmlElement)
        Else
            rootElement = CType(mXml.FirstChild, System.Xml.XmlElement)
        End If

        Try
            ' Only InvalidCastException maps to CertInvalid; other exceptions propagate.
            systemIDs = ParseSystemIdentifiers(rootElement)
        Catch invex As InvalidCastException
            SigningResult = SigningResults.CertInvalid
            Return False
        Catch ex As Exception
            Throw ex
        End Try

        Dim UID As String = Nothing

        ' UID is read only when the user supplied a code. A missing UniqueInstallation or GUID
        ' leaves UID as Nothing without any report.
        If UserProvidedCode Then
            'Look for the GUID that is being submitted in the certificate
            Try
                Dim n As System.Xml.XmlNode = mXml.GetElementsByTagName("UniqueInstallation").Item(0)
                UID = n("GUID").FirstChild.Value
            Catch ex As Exception

            End Try
        End If

        ' Every registered certificate is stamped as version 2. From then on,
        ' GetCorrectMatchAlgorithm uses the package algorithm for it.
        SetElementText(mXml, "CertificateVersion", CStr(2))
        CertVersion = 2


        Dim providePreviewSIDs As Boolean = False

        ' Preview identifiers, server data and server metadata all require HasFullLicense to be
        ' False and ServerLicenseLevel to be above zero.
        If Not HasFullLicense AndAlso ServerLicenseLevel > 0 Then
            providePreviewSIDs = ServerDataEntry.PreviewCertSystemIdentifiers(Me, dbs, UserProvidedCode, UID, systemIDs)
        Else
            ServiceSupport.ReportError("Preview System Identifiers disabled due to insufficient server license", TraceLevel.Info)
        End If

        If providePreviewSIDs Then
            SaveSystemIdentifierInfos(systemIDs, mXml)
        End If

        ServiceSupport.ReportError("LC2 dbs.InternalRegister at " & Now.ToString, TraceLevel.Verbose)

        SigningResult = dbs.RegisterCertificate(AppName, Key, UID, systemIDs, CustomDataStore, Me, UserProvidedCode)

        ServiceSupport.ReportError("LC2 dbs.InternalRegister returned at " & Now.ToString, TraceLevel.Verbose)

        'This is not so critical: if the data retrieval fails, still update the file return success.

        Select Case SigningResult
            ' These results go on to signing even when they are not Success. When True is
            ' returned, SigningResult still holds that code.
            Case SigningResults.Success, SigningResults.DemoExpired, SigningResults.CodeReuseWarning, _
                SigningResults.DemoInstallOnRegisteredSystem, SigningResults.SubscriptionExpired, SigningResults.InstallKeyDisabled

                If Not Key Is Nothing Then
                    userKey = Key(AppPassword)
                End If

                'Here's where we provide for server data.
                If Not HasFullLicense AndAlso ServerLicenseLevel > 0 AndAlso _
                ServerDataEntry.HasProvideServerDataEntry(AppName, "ProvideServerData") Then
                    ServerData = ServerDataEntry.GetServerDataBase64(AppName, UID, userKey, CustomDataSnapshot)
                End If

                If Not HasFullLicense AndAlso ServerLicenseLevel > 0 Then
                    ServerDataEntry.ProvideServerData2(Me, dbs, 0, UserProvidedCode, UID, SigningResult, systemIDs)
                Else
                    ServiceSupport.ReportError("Provide Server Data disabled due to insufficient server license", TraceLevel.Info)
                End If

                If True Then
                    Dim metaDataText As String = Nothing
                    Dim metaDp As New ServerMetadata(dbs)
                    'Here's where we generate the server meta data.
                    Try
                        If Not HasFullLicense AndAlso ServerLicenseLevel > 0 Then
                            metaDataText = metaDp.GetMergedMetaData(AppName, userKey, UID)
                        Else
                            ServiceSupport.ReportError("Not embedding server metadata to insufficient server license", TraceLevel.Info)
                        End If
                    Catch ex As Exception
                        ServiceSupport.ReportError("Unable to retrieve ServerData from database", ex, TraceLevel.Error)
                    Finally
                        If Not metaDp Is Nothing Then
                            CType(metaDp, IDisposable).Dispose()
                        End If
                    End Try

                    ServiceSupport.ReportError("LC2 InternalRegister returned at " & Now.ToString, TraceLevel.Verbose)

                    'Otherwise, insert the unique install keys in the certificate and sign it.
                    Dim nLicenseInfo As System.Xml.XmlElement = CType(mXml.GetElementsByTagName("LicenseInfo").Item(0), System.Xml.XmlElement)
                    ' New Guid(UID) requires UID to hold GUID text at this point; otherwise the
                    ' exception leaves this method.
                    If Not UserProvidedCode Then
                        'Remove any existing unique install code
                        Dim listUnique As System.Xml.XmlNodeList

                        listUnique = mXml.GetElementsByTagName("UniqueInstallation")

                        If Not listUnique Is Nothing AndAlso listUnique.Count > 0 Then
                            'Remove it.
                            listUnique.Item(0).ParentNode.RemoveChild(listUnique.Item(0))
                        End If

                        Dim nUniqueInstall As System.Xml.XmlElement = mXml.CreateElement("UniqueInstallation")
                        Dim nGuidNode As System.Xml.XmlElement = mXml.CreateElement("GUID")
                        nGuidNode.AppendChild(mXml.CreateTextNode(UID))
                        nUniqueInstall.AppendChild(nGuidNode)

                        nGuidNode = mXml.CreateElement("RuntimeKey")
                        Dim installGuid As New Guid(UID)

                        ServiceSupport.ReportError("LC2: About to sign runtime key at " & Now.ToString, TraceLevel.Verbose)

                        ' The runtime key is the install GUID signed with mPublicKey. It is stored
                        ' next to the GUID inside UniqueInstallation.
                        Dim RuntimeKey As String = LicenseCrypto.SignGuid(mPublicKey, installGuid)

                        ServiceSupport.ReportError("LC2: runtime key signed at " & Now.ToString, TraceLevel.Verbose)

                        nGuidNode.AppendChild(mXml.CreateTextNode(RuntimeKey))
                        nUniqueInstall.AppendChild(nGuidNode)

                        nLicenseInfo.AppendChild(nUniqueInstall)
                    End If

                    ' ServerData and ServerMetaData must be written before SignDocument. Any
                    ' change to the document after signing invalidates the signature.
                    SetElementText(mXml, "ServerData", ServerData)
                    SetElementText(mXml, "ServerMetaData", metaDataText)


                    ServiceSupport.ReportError("LC2: About to sign XML " & Now.ToString, TraceLevel.Verbose)
                    ' A signing failure replaces any earlier code with ServerError.
                    If LicenseCrypto.SignDocument(mPublicKey, mXml) Then
                        Return True
                    Else
                        SigningResult = SigningResults.ServerError
                        Return False
                    End If


                End If
            ' All of these return False, and the GetSigned methods then return Nothing.
            Case SigningResults.InvalidCode, SigningResults.CodeReuseBlock, SigningResults.ServerError, SigningResults.AlreadySigned _
                            , SigningResults.NoSuchApplication, SigningResults.NoLicenseServer, SigningResults.NoDemoUpdate 'Cannot register

                Return False

            Case Else  'in these cases, return false
                Return False

        End Select

    End Function

    ''' <summary>
    ''' Write out the new certificate information. This includes
    ''' updating the system information, license information, expration date, 
    ''' checksum, etc
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSignedBytes(ByRef SigningResult As SigningResults, ByVal dbs As LicenseStore, ByVal UserProvidedCode As Boolean) As Byte()
        Dim vOkay As Boolean
        Dim objStms As System.IO.MemoryStream
        Dim vReturn() As Byte

        vOkay = OkToRegister(SigningResult, dbs, UserProvidedCode)
        If Not vOkay Then
            Return Nothing
        End If

        objStms = New System.IO.MemoryStream
        ' The saved XML bytes go through LicenseCrypto2.Encrypt with the array kept from
        ' CreateFromByteStream.
        mXml.Save(objStms)
        objStms.Flush()

        vReturn = objStms.ToArray
        Return LicenseCrypto2.Encrypt(vReturn, mSessionKey, Nothing)

    End Function
    ''' <summary>
    ''' Essentially wraps InternalRegister, collects server data and server metadata
    ''' if necessary. In uninstall mode, performs the same things as InternalRegister
    ''' but does not sign the xml
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSignedXmlString(ByRef SigningResult As SigningResults, ByVal dbs As LicenseStore, ByVal UserProvidedCode As Boolean) As String
        Dim vOkay As Boolean
        Dim objStms As System.IO.StringWriter

        ' Returns Nothing whenever OkToRegister refuses; SigningResult holds the reason.
        vOkay = OkToRegister(SigningResult, dbs, UserProvidedCode)
        If Not vOkay Then
            Return Nothing
        End If

        Dim psbText As New System.Text.StringBuilder
        objStms = New System.IO.StringWriter(psbText)
        mXml.Save(objStms)
        objStms.Flush()

        Return psbText.ToString

    End Function

    ''' <summary>
    ''' This version of Uninstall, to be called by ValidateMlic, performs all the
    ''' reporting functions of Uinstall and returns the certificate text modified
    ''' to reflect the effects of uninstalling.
    ''' </summary>
    ''' <param name="SigningResult"></param>
    ''' <param name="dbs"></param>
    ''' <param name="NewExpirationTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSignedXmlForInstallation(ByRef SigningResult As SigningResults, ByVal dbs As LicenseStore, ByVal NewExpirationTime As DateTime) As String
        ' Negative days make the fixed NewExpirationTime apply. The XML is already changed when a
        ' later CertInvalid return happens.
        UpdateCertificateDates(-1, NewExpirationTime)
        Dim uniquestring As String


        Try
            Dim n As System.Xml.XmlNode = mXml.GetElementsByTagName("UniqueInstallation").Item(0)
            uniquestring = n("GUID").FirstChild.Value

        Catch ex As Exception
            SigningResult = SigningResults.CertInvalid
            Return Nothing
        End Try

        ' The result of UpdateDemoExpiration does not stop signing. SigningResult keeps it unless
        ' SignDocument fails.
        SigningResult = dbs.UpdateDemoExpiration(uniquestring, NewExpirationTime, Me)

        If Not LicenseCrypto.SignDocument(mPublicKey, mXml) Then
            SigningResult = SigningResults.ServerError
            Return Nothing
        End If

        Dim objStms As System.IO.StringWriter
        Dim strText As New System.Text.StringBuilder

        objStms = New System.IO.StringWriter(strText)
        mXml.Save(objStms)
        objStms.Flush()

        Return strText.ToString

    End Function

    ''' <summary>
    ''' Errors are logged and rethrown. The document is not signed again here.
    ''' </summary>
    Friend Sub DisableCertificate(UserPresent As Boolean)
        Try
            Dim eltLicenseInfo As System.Xml.XmlElement = FindLicenseInfoElement(mXml)
            UpdateKdTag(mXml, eltLicenseInfo, True, UserPresent)
        Catch ex As Exception
            ServiceSupport.ReportError("Error in DisableCert", ex, TraceLevel.Error)
            Throw ex
        End Try
    End Sub

End Class
