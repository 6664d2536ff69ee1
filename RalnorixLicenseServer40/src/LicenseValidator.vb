Imports System.Text.RegularExpressions
Imports System.Xml
Imports Ralnorix.Dls
Imports Ralnorix.Dls.SystemIdentifiers

''' <summary>
''' Holds the state of one machine certificate. CreateLicenseDocument builds a LicenseInfo document
''' for the current system. ValidateCertificate checks such a document and fills the status, dates,
''' GUID, runtime key, subscription and custom data fields that the read-only properties below
''' return.
''' </summary>
Friend Class LicenseValidator

    Protected Key As InstallationCode2
    Protected AppName As String
    Protected AppPassword As String
    Protected CustomDataStore As Collections.Specialized.StringDictionary
    ''' <summary>
    ''' Number of days added to the creation time to get the demo expiration; 0 means no
    ''' ExpirationDate elements are written.
    ''' </summary>
    Protected DemoDurationDays As Integer
    ''' <summary>
    ''' Null until SetSystemIdentifiers stores an array, or until CreateLicenseDocument or
    ''' ValidateCertificate fills it with CreateDefaultSystemIdentifiers.
    ''' </summary>
    Protected SystemIdentifiers() As ISystemIdentifier
    ''' <summary>
    ''' ValidateCertificate resets this to Success and the first failing check overwrites it;
    ''' UpdateKdTag can also set InvalidCertificate.
    ''' </summary>
    Protected ValidationResult As ValidationStatus
    Protected DemoInstall As Boolean
    Protected DemoExpired As Boolean
    Protected VerificationSuccess As Boolean
    Protected ExpirationTime As DateTime
    Protected InstallTime As DateTime
    Protected CertVersion As Integer
    Public Const LatestCertificateVersion As Integer = 2
    ''' <summary>
    ''' Shared by every instance: it switches both date-producing methods to CurrentTimestamp and
    ''' widens the identifier value pattern.
    ''' </summary>
    Protected Shared TestMode As Boolean
    Protected DisableExpirationCheck As Boolean
    ''' <summary>
    ''' Set to Now by the constructor; CreateLicenseDocument and ValidateCertificate read it instead
    ''' of Now only while TestMode is on.
    ''' </summary>
    Protected CurrentTimestamp As DateTime
    Protected Guid As String
    ''' <summary>
    ''' Text of the RuntimeKey element under UniqueInstallation, read by ValidateCertificate and
    ''' used by RuntimeKey to build an "S," key.
    ''' </summary>
    Protected StoredRuntimeKey As String
    Protected DemoDaysLeft As Integer
    ''' <summary>
    ''' Replaced by a new list at the start of each ValidateCertificate call; LogMessage also
    ''' creates it if it is still Nothing.
    ''' </summary>
    Protected DiagnosticEntries As List(Of DiagnosticLogEntry) = Nothing
    Protected Shared LogLevelSetting As SourceLevels = SourceLevels.Error
    Protected Shared LegacyFlag As Boolean = False
    Protected Shared DefaultTimestamp As DateTime
    ''' <summary>
    ''' Overwritten by the constructor's mode argument and passed to
    ''' SystemMatch.CheckInstallationMatch.
    ''' </summary>
    Protected MatchAlgorithm As BuiltInMatchAlgorithms = BuiltInMatchAlgorithms.originalloose

    ''' <summary>
    ''' Assigning Nothing to a DateTime gives DateTime.MinValue, which is also the value left when a
    ''' certificate has no CertificateUpdated element.
    ''' </summary>
    Protected CertificateUpdatedDate As DateTime = Nothing
    ''' <summary>
    ''' Written into new certificates only when it is not MinValue and a Key is present.
    ''' </summary>
    Protected SubscriptionEndDate As DateTime
    ''' <summary>
    ''' -1 means no subscription; ValidateCertificate sets 0 for a past date or the rounded number
    ''' of days left, only for certificate versions above 1.
    ''' </summary>
    Protected SubscriptionDays As Integer = -1
    ''' <summary>
    ''' Set only by UpdateKdTag, from the flag it writes or from the first decrypted byte it reads.
    ''' </summary>
    Protected KdVerified As Boolean = False

    Friend ReadOnly Property ApplicationName() As String
        Get
            Return AppName
        End Get
    End Property

    Friend ReadOnly Property ApplicationPassword() As String
        Get
            Return AppPassword
        End Get
    End Property

    Friend ReadOnly Property LicenseKeyInstance() As InstallationCode2
        Get
            Return Key
        End Get
    End Property

    ' An xml node defining list of identifiers
    Public Shared Function BuildSystemIdentifiersElement(ByVal SystemIDs() As ISystemIdentifier, ByVal doc As XmlDocument) As XmlElement
        ' Emits one Identifier element per value, so an identifier reporting three values gives
        ' three Identifier elements with the same Name attribute; identifiers whose Values is
        ' Nothing add nothing.
        Dim xe As XmlElement = doc.CreateElement("SystemIdentifiers")
        Dim x As XmlElement

        For Each sid As ISystemIdentifier In SystemIDs
            Dim sa() As String = sid.Values
            If Not sa Is Nothing Then
                For Each s As String In sa
                    x = doc.CreateElement("Identifier")
                    Dim a As XmlAttribute = doc.CreateAttribute("Name")
                    a.Value = sid.Name
                    x.Attributes.Append(a)
                    x.AppendChild(doc.CreateTextNode(s))
                    xe.AppendChild(x)
                Next
            End If
        Next

        ' The element is created by doc but not attached; the caller inserts it.
        Return xe
    End Function

    ''' <summary>
    ''' Flattens identifiers into name/value pairs the same way BuildSystemIdentifiersElement does;
    ''' ValidateCertificate uses the result as the current machine's side of the match.
    ''' </summary>
    Public Shared Function ToSystemIdentifierInfos(ByVal SystemIDs() As ISystemIdentifier) As Ralnorix.Dls.SystemIdentifierInfo()
        Dim alv As New ArrayList

        For Each sid As ISystemIdentifier In SystemIDs
            Dim sa() As String = sid.Values
            If Not sa Is Nothing Then
                For Each s As String In sa
                    alv.Add(New Ralnorix.Dls.SystemIdentifierInfo(sid.Name, s))
                Next
            End If
        Next

        ' An empty input, or one where every Values is Nothing, gives an empty array rather than
        ' Nothing.
        Return CType(alv.ToArray(GetType(Ralnorix.Dls.SystemIdentifierInfo)), Ralnorix.Dls.SystemIdentifierInfo())
    End Function

    ' This is a convenience function to return system id data 
    Public Shared Function ParseSystemIdentifiers(ByVal xe As XmlElement) As Ralnorix.Dls.SystemIdentifierInfo()
        Dim al As New ArrayList

        ' GetElementsByTagName searches all descendants, so exactly one SystemIdentifiers element
        ' anywhere below xe is required; none or several gives Nothing.
        Dim xl As XmlNodeList = xe.GetElementsByTagName("SystemIdentifiers")
        If (xl Is Nothing) OrElse (xl.Count <> 1) Then
            Return Nothing
        End If

        Dim x As XmlElement = CType(xl(0), XmlElement)

        xl = x.GetElementsByTagName("Identifier")
        Dim xf As XmlNode

        For Each xf In xl
            Try
                ' Only the first attribute is checked. An Identifier whose first attribute is not
                ' Name, or one with no attributes or no text child (which throws), makes the whole
                ' result Nothing instead of being skipped.
                If xf.Attributes.Item(0).Name = "Name" Then
                    Dim n As String = xf.Attributes.Item(0).Value

                    Dim v As String = xf.FirstChild.Value
                    al.Add(New Ralnorix.Dls.SystemIdentifierInfo(n, v))
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        Next

        Return CType(al.ToArray(GetType(Ralnorix.Dls.SystemIdentifierInfo)), Ralnorix.Dls.SystemIdentifierInfo())
    End Function

    ' This function returns the default list of identifiers
    Public Shared Function CreateDefaultSystemIdentifiers() As ISystemIdentifier()
        ' Builds the five built-in identifiers in a fixed order, MachineNameIdentifier first and
        ' HardDiskInfo last. SetSystemIdentifiers places them ahead of custom ones, so this order
        ' sets array positions and which validator key wins in SerializeValidators.
        Dim l As List(Of ISystemIdentifier) = New List(Of ISystemIdentifier)
        Dim si As ISystemIdentifier

        Try
            si = New MachineNameIdentifier
            ' A New expression never yields Nothing, so each of these checks passes and the list
            ' always holds five entries when no exception occurs.
            If Not (si Is Nothing) Then
                l.Add(si)
            End If

            si = New NicMacIdentifier
            If Not (si Is Nothing) Then
                l.Add(si)
            End If

            si = New RootVolumeIdentifier
            If Not (si Is Nothing) Then
                l.Add(si)
            End If

            si = New CpuInfo
            If Not (si Is Nothing) Then
                l.Add(si)
            End If

            si = New HardDiskInfo
            If Not (si Is Nothing) Then
                l.Add(si)
            End If

        Catch ex As System.Runtime.InteropServices.COMException
            ' One specific COM error code is wrapped in the WMIError800705AF exception type; any
            ' other COM error is rethrown as is.
            If (ex.ErrorCode = -2147023441) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.WMIError800705AF, ex, Nothing)
            End If

            Throw ex

        Catch ex As Exception
            Throw ex
        End Try

        Return l.ToArray
    End Function

    ''' <summary>
    ''' By default the stored array is the built-in identifiers followed by v. For example, five
    ''' defaults plus two custom identifiers give seven elements, with the custom ones at indexes 5
    ''' and 6.
    ''' </summary>
    Public Sub SetSystemIdentifiers(ByVal v() As ISystemIdentifier, Optional ByVal ExcludeProgrammedIDs As Boolean = False)
        ' In test mode the caller's identifiers are used as they are
        If (TestMode AndAlso Not (v Is Nothing)) Then
            SystemIdentifiers = v
            Return
        End If

        ' A null v outside test mode leaves the current array unchanged. A null v in test mode
        ' also reaches this line and returns.
        If (v Is Nothing) Then
            Return
        End If

        If (ExcludeProgrammedIDs = False) Then
            Dim siAdded() As ISystemIdentifier = CreateDefaultSystemIdentifiers()

            ' ReDim takes the upper bound, hence the minus one; the defaults are copied first and
            ' v starts right after them.
            ReDim SystemIdentifiers(v.Length + siAdded.Length - 1)
            siAdded.CopyTo(SystemIdentifiers, 0)
            v.CopyTo(SystemIdentifiers, siAdded.Length)
        Else
            ' Just store the custom identifiers; at least one is required
            Select Case v.Length
                Case Is >= 1
                    ReDim SystemIdentifiers(v.Length - 1)
                    v.CopyTo(SystemIdentifiers, 0)

                Case Else ' 0
                    ' Only the exclusion path rejects an empty array; with defaults included, an
                    ' empty v simply yields the defaults.
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadSystemID2)

            End Select
        End If
    End Sub

    Public Sub SaveSystemIdentifiers(ByVal v() As ISystemIdentifier, ByVal x As XmlDocument, Optional ByVal ExcludeProgrammedIDs As Boolean = False)
        ' The element written below is built from the combined SystemIdentifiers field, not from v
        ' alone.
        SetSystemIdentifiers(v, ExcludeProgrammedIDs)

        If (Not x Is Nothing) Then
            Dim xl As XmlNodeList = x.GetElementsByTagName("SystemIdentifiers")
            ' Removes from the front until one SystemIdentifiers element is left, re-querying
            ' after each removal, so the last one in document order is the one that gets replaced.
            While xl.Count > 1
                xl.Item(0).ParentNode.RemoveChild(xl.Item(0))
                xl = x.GetElementsByTagName("SystemIdentifiers")
            End While

            Dim xe As XmlElement = BuildSystemIdentifiersElement(SystemIdentifiers, x)
            If (xl.Count = 1) Then
                xl.Item(0).ParentNode.ReplaceChild(xe, xl.Item(0))
            Else
                ' Need to create SystemIDs in LicenseInfo tag
                Dim xlicinfo As XmlElement = TryCast(x.GetElementsByTagName("LicenseInfo").Item(0), XmlElement)
                If Not (xlicinfo Is Nothing) Then
                    xlicinfo.AppendChild(xe)
                End If
            End If
        End If
    End Sub

    ' Serializes the runtime identifiers
    Public Function SerializeValidators() As String
        If (SystemIdentifiers Is Nothing) Then
            Return Nothing
        End If

        ' Only identifiers implementing ISystemIdentifier2 contribute. The first one to supply a
        ' key wins and later duplicates are ignored, so array order decides which value is kept.
        Dim h As New Hashtable

        For Each sid As ISystemIdentifier In SystemIdentifiers
            If (TypeOf sid Is ISystemIdentifier2) Then
                Dim sid2 As ISystemIdentifier2 = CType(sid, ISystemIdentifier2)
                For Each k As DictionaryEntry In sid2.Validators
                    If (Not h.ContainsKey(k.Key)) Then
                        h.Add(k.Key, k.Value)
                    End If
                Next
            End If
        Next

        ' Returns Nothing when no identifiers are set; otherwise the merged table, possibly empty,
        ' is passed to DictionarySerializer.Serialize.
        Return DictionarySerializer.Serialize(h)
    End Function

    ' An xml node defining list of identifiers
    Public Shared Function BuildSystemIdentifierInfoElement(ByVal SystemIDs() As Ralnorix.Dls.SystemIdentifierInfo, ByVal doc As XmlDocument) As XmlElement
        Dim xe As XmlElement = doc.CreateElement("SystemIdentifiers")
        Dim x As XmlElement

        For Each s As Ralnorix.Dls.SystemIdentifierInfo In SystemIDs
            ' In VB a Nothing string compares equal to "", so entries with a missing or empty name
            ' or value are left out.
            If (s.Value <> "") AndAlso (s.Name <> "") Then
                x = doc.CreateElement("Identifier")
                Dim a As XmlAttribute = doc.CreateAttribute("Name")
                a.Value = s.Name
                x.Attributes.Append(a)
                x.AppendChild(doc.CreateTextNode(s.Value))

                xe.AppendChild(x)
            End If
        Next

        Return xe
    End Function

    Public Sub SaveSystemIdentifierInfos(ByVal v() As Ralnorix.Dls.SystemIdentifierInfo, ByVal x As XmlDocument)
        If (Not x Is Nothing) Then
            ' The document must contain a LicenseInfo element or an Object element with Id
            ' LicenseInfoId; otherwise o is Nothing and the next line throws.
            Dim o As XmlElement = FindLicenseInfoElement(x)
            Dim xl As XmlNodeList = o.GetElementsByTagName("SystemIdentifiers")
            While xl.Count > 1
                xl.Item(0).ParentNode.RemoveChild(xl.Item(0))
                xl = o.GetElementsByTagName("SystemIdentifiers")
            End While

            Dim xe As XmlElement = BuildSystemIdentifierInfoElement(v, x)
            If (xl.Count = 1) Then
                xl.Item(0).ParentNode.ReplaceChild(xe, xl.Item(0))
            Else
                ' Need to create SystemIDs Element
                o.AppendChild(xe)
            End If
        End If
    End Sub

    ' Implementations of Machine Certificate
    Public Sub New(ByVal x As InstallationCode2, ByVal ApplicationName As String, ByVal Password As String, ByVal mode As BuiltInMatchAlgorithms, ByVal SubscriptionExpiration As DateTime)
        ' A Nothing key is allowed; CreateLicenseDocument then writes no InstallKey, and
        ' ValidateCertificate treats such a certificate as a demo when it carries an
        ' ExpirationDate.
        Key = x
        AppName = ApplicationName
        AppPassword = Password
        SystemIdentifiers = Nothing

        ' Captured once here and used only while TestMode is on, unless CurrentTime is set later.
        CurrentTimestamp = Now
        Me.MatchAlgorithm = mode

        ' A Nothing (MinValue) date means CreateLicenseDocument writes no
        ' SubscriptionExpirationDate.
        SubscriptionEndDate = SubscriptionExpiration
    End Sub

    ' Returns the additional data provided with the machine license
    Public Property CustomData() As Collections.Specialized.StringDictionary
        Set(ByVal value As Collections.Specialized.StringDictionary)
            ' Stored by reference, so the entries ValidateCertificate merges from a certificate
            ' appear in the caller's dictionary.
            CustomDataStore = value
        End Set
        Get
            Return CustomDataStore
        End Get
    End Property

    ' Returns a copy of the additional data provided with the machine license
    Public ReadOnly Property CustomDataSnapshot() As Collections.Specialized.StringDictionary
        Get
            ' Never returns Nothing: callers get an empty dictionary when none is set, and changes
            ' to the returned copy do not reach CustomDataStore.
            If Not (CustomDataStore Is Nothing) Then
                Dim sd As New Collections.Specialized.StringDictionary

                For Each l As String In CustomDataStore.Keys
                    sd.Add(l, CustomDataStore(l))
                Next

                Return sd
            Else
                Return New Collections.Specialized.StringDictionary
            End If
        End Get
    End Property

    ' How long the issued certificate is valid. Used only to create new certificates and is not available separately when validating. 
    ' Can be set to 0 for unlimited in which case current time is used as expiration time.
    Public Property DemoExpiration() As Integer
        Get
            Return DemoDurationDays
        End Get
        Set(ByVal value As Integer)
            ' Negative values are accepted and give an ExpirationDate before the installation
            ' date, so such a demo validates as DemoExpired at once.
            DemoDurationDays = value
        End Set
    End Property

    ' The system ID matching mode for the provider
    Friend ReadOnly Property Algorithm() As BuiltInMatchAlgorithms
        Get
            Return MatchAlgorithm
        End Get
    End Property


    ' If positive, the time remaining information for the subscription. -1 means no subscriptions, 0 means expired subscription.
    Friend ReadOnly Property SubscriptionDaysRemaining() As Integer
        Get
            Return SubscriptionDays
        End Get
    End Property

    ''' <summary>
    ''' CreateLicenseDocument reads the backing field when it writes the subscription element.
    ''' </summary>
    Friend Overridable Property SubscriptionExpiration() As DateTime
        Get
            Return SubscriptionEndDate
        End Get
        Set(ByVal value As DateTime)
            SubscriptionEndDate = value

        End Set
    End Property

    ''' <summary>
    ''' Returns MinValue both for a null document and for a missing element, since a Nothing text
    ''' equals "" in VB. Decoding errors propagate, and ValidateCertificate treats them as having no
    ''' subscription.
    ''' </summary>
    Protected Shared Function GetSubscriptionExpiration(ByVal xdoc As XmlDocument, ByVal pwd As String) As DateTime
        If (xdoc Is Nothing) Then
            Return Nothing
        End If

        Try
            Dim st As String = GetElementTextFromDocument(xdoc, "SubscriptionExpirationDate")
            If (st = "") Then
                Return DateTime.MinValue
            End If

            Return DateCodec.DecodeDate(st, pwd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Shared across all instances; turning it on also replaces LicenseQueries.Base64Pattern with a
    ''' pattern that additionally accepts '-'.
    ''' </summary>
    Public Shared Property TestModeEnabled() As Boolean
        Set(ByVal value As Boolean)
            TestMode = value
            If (TestMode = True) Then
                LicenseQueries.Base64Pattern = New Regex("^(\w|[/=\+-])+$")
            End If
        End Set
        Get
            Return TestMode
        End Get
    End Property

    Public Property ExpirationDisabled() As Boolean
        Set(ByVal value As Boolean)
            DisableExpirationCheck = value
        End Set
        Get
            Return DisableExpirationCheck
        End Get
    End Property

    ''' <summary>
    ''' Lets the clock be moved for CreateLicenseDocument and ValidateCertificate, but only while
    ''' TestModeEnabled is true.
    ''' </summary>
    Public Property CurrentTime() As DateTime
        Set(ByVal value As DateTime)
            CurrentTimestamp = value
        End Set
        Get
            Return CurrentTimestamp
        End Get
    End Property

    ''' <summary>
    ''' Holds its value from the last ValidateCertificate call; UpdateKdTag can also change it.
    ''' </summary>
    Public ReadOnly Property Status() As ValidationStatus
        Get
            Return ValidationResult
        End Get
    End Property

    Public ReadOnly Property IsDemoInstall() As Boolean
        Get
            Return DemoInstall
        End Get
    End Property

    Public ReadOnly Property IsDemoExpired() As Boolean
        Get
            Return DemoExpired
        End Get
    End Property

    Public ReadOnly Property IsVerified() As Boolean
        Get
            Return VerificationSuccess
        End Get
    End Property

    Public ReadOnly Property RuntimeKey() As String
        Get
            ' The empty Case lets Success and TempSuccess fall through to build a key; every other
            ' status returns Nothing.
            Select Case ValidationResult
                Case ValidationStatus.Success, ValidationStatus.TempSuccess
                Case Else
                    Return Nothing
            End Select

            If (StoredRuntimeKey <> "") Then
                ' The result has the form "S,<Guid>,<stored key>", using values read from the
                ' certificate's UniqueInstallation element.
                Return "S," & Guid & "," & StoredRuntimeKey
            End If

            ' No installation key. This is a demo key built from a new GUID
            Dim g As System.Guid = System.Guid.NewGuid

            ' The result has the form "D,<guid>,<Base64 of the GUID bytes encrypted under a key
            ' hashed from AppPassword>"; a new GUID is made on every read, so two reads return
            ' different keys.
            Return "D," & g.ToString & "," & Convert.ToBase64String(LicenseCrypto2.Encrypt(g.ToByteArray, LicenseCrypto2.HashToKey(AppPassword), Nothing))
        End Get
    End Property

    Public ReadOnly Property DemoDaysRemaining() As Integer
        Get
            Return DemoDaysLeft
        End Get
    End Property

    Public ReadOnly Property InstallationDate() As DateTime
        Get
            Return InstallTime
        End Get
    End Property

    Public ReadOnly Property UniqueInstallationGuid() As String
        Get
            Return Guid
        End Get
    End Property

    Public ReadOnly Property DiagnosticLogText() As String
        Get
            ' Returns an empty string before anything has been logged; otherwise each entry is
            ' followed by CRLF.
            If (DiagnosticEntries Is Nothing) Then
                Return ""
            End If

            Dim sb As New System.Text.StringBuilder
            For Each d As DiagnosticLogEntry In DiagnosticEntries
                sb.Append(d.ToString())
                sb.Append(Chr(13) & Chr(10))
            Next

            Return sb.ToString
        End Get
    End Property

    Public ReadOnly Property DiagnosticLog() As List(Of DiagnosticLogEntry)
        Get
            ' Returns the live list, which the next ValidateCertificate call replaces with a new
            ' one.
            Return DiagnosticEntries
        End Get
    End Property

    Public Shared Property LogLevel() As SourceLevels
        Get
            Return LogLevelSetting
        End Get
        Set(ByVal value As SourceLevels)
            LogLevelSetting = value
        End Set
    End Property

    Public ReadOnly Property ExpirationDate() As DateTime
        Get
            ' After CreateLicenseDocument this is the creation time plus DemoDurationDays, or the
            ' creation time alone when that is 0. After ValidateCertificate it is the decoded demo
            ' expiration, or InstallTime for a full install.
            Return ExpirationTime
        End Get
    End Property

    Public ReadOnly Property CertificateVersion() As Integer
        Get
            Return CertVersion
        End Get
    End Property

    Public ReadOnly Property IsKdVerified() As Boolean
        Get
            Return KdVerified
        End Get
    End Property

    Public ReadOnly Property CertificateUpdateDate() As DateTime
        Get
            Return CertificateUpdatedDate
        End Get
    End Property

    ''' <summary>
    ''' Builds a new unsigned document with LicenseInfo as root, holding the application name,
    ''' version, identifiers, custom data, dates, optional install key and subscription, and a KD
    ''' element. It also sets CertVersion, InstallTime, ExpirationTime and KdVerified, and fills
    ''' SystemIdentifiers with defaults if it is empty.
    ''' </summary>
    Public Function CreateLicenseDocument() As XmlDocument
        Dim nowTime As DateTime
        Dim modtime As DateTime

        Dim xmldoc As New XmlDocument
        Dim xlicenseinfo As XmlElement

        nowTime = Now
        modtime = Now

        xlicenseinfo = xmldoc.CreateElement("LicenseInfo")
        xmldoc.AppendChild(xlicenseinfo)

        ' Support custom time for testing
        If TestMode Then
            nowTime = CurrentTimestamp
            modtime = CurrentTimestamp
        End If

        ' Add Application Section
        Dim xe As XmlElement
        xe = xmldoc.CreateElement("Application")
        xe.AppendChild(xmldoc.CreateElement("Name"))
        ' FirstChild is the Name element appended on the previous line.
        xe.FirstChild.AppendChild(xmldoc.CreateTextNode(AppName))
        xlicenseinfo.AppendChild(xe)

        ' Add the certificate version
        xe = xmldoc.CreateElement("CertificateVersion")
        ' Always writes LatestCertificateVersion (2), so new certificates get the version-above-1
        ' subscription handling in ValidateCertificate.
        xe.AppendChild(xmldoc.CreateTextNode(LatestCertificateVersion.ToString()))
        xlicenseinfo.AppendChild(xe)
        CertVersion = LatestCertificateVersion

        If (SystemIdentifiers Is Nothing) Then
            SystemIdentifiers = CreateDefaultSystemIdentifiers()
        End If
        ' Add the identifiers
        xlicenseinfo.AppendChild(BuildSystemIdentifiersElement(SystemIdentifiers, xmldoc))

        If Not (CustomDataStore Is Nothing) Then
            Dim xl As XmlElement
            xl = xmldoc.CreateElement("CustomInformation")

            For Each k As String In CustomDataStore.Keys
                xe = xmldoc.CreateElement("Item")
                Dim at As XmlAttribute = xmldoc.CreateAttribute("Name")
                ' Both key and value go through XmlConvert.EncodeName so that characters not valid
                ' in XML names are escaped; ValidateCertificate applies DecodeName to both.
                at.Value = XmlConvert.EncodeName(k)
                xe.Attributes.Append(at)
                xe.AppendChild(xmldoc.CreateTextNode(XmlConvert.EncodeName(CustomDataStore.Item(k))))

                xl.AppendChild(xe)
            Next

            xlicenseinfo.AppendChild(xl)
        End If

        ' Add dates
        xe = xmldoc.CreateElement("InstallationDate")
        ' Each date is stored twice, once with the binary encoder and once in the "S" element with
        ' the XML encoder; ValidateCertificate prefers the "S" element and falls back to the
        ' other.
        xe.AppendChild(xmldoc.CreateTextNode(DateCodec.EncodeDateBinary(nowTime, AppPassword)))
        xlicenseinfo.AppendChild(xe)

        xe = xmldoc.CreateElement("InstallationDateS")
        xe.AppendChild(xmldoc.CreateTextNode(DateCodec.EncodeDateXml(nowTime, AppPassword)))
        xlicenseinfo.AppendChild(xe)

        xe = xmldoc.CreateElement("CertificateUpdated")
        ' On creation the update time equals the installation time, because both come from Now or
        ' CurrentTimestamp.
        xe.AppendChild(xmldoc.CreateTextNode(DateCodec.EncodeDateXml(modtime, AppPassword)))
        xlicenseinfo.AppendChild(xe)

        InstallTime = nowTime
        ExpirationTime = nowTime

        If (DemoDurationDays <> 0) Then
            xe = xmldoc.CreateElement("ExpirationDate")
            ' For example, a nowTime at noon with DemoDurationDays 30 gives an expiration thirty
            ' days later at noon.
            Dim expdate As DateTime = nowTime.AddDays(DemoDurationDays)
            ExpirationTime = expdate
            xe.AppendChild(xmldoc.CreateTextNode(DateCodec.EncodeDateBinary(expdate, AppPassword)))
            xlicenseinfo.AppendChild(xe)

            xe = xmldoc.CreateElement("ExpirationDateS")
            xe.AppendChild(xmldoc.CreateTextNode(DateCodec.EncodeDateXml(expdate, AppPassword)))
            xlicenseinfo.AppendChild(xe)
        End If

        ' If we can, put in the install key element
        If Not (Key Is Nothing) Then
            xe = xmldoc.CreateElement("InstallKey")
            xe.AppendChild(xmldoc.CreateTextNode(Key.Guid))
            xlicenseinfo.AppendChild(xe)

            ' Nothing here means DateTime.MinValue, so a subscription is written only when a real
            ' date was supplied and only for certificates with an install key.
            If SubscriptionEndDate <> Nothing Then
                xe = xmldoc.CreateElement("SubscriptionExpirationDate")
                xe.AppendChild(xmldoc.CreateTextNode(DateCodec.EncodeDateXml(SubscriptionEndDate, AppPassword)))
                xlicenseinfo.AppendChild(xe)
            End If
        End If

        ' With add True and kd False, a KD element whose encrypted first byte is zero is appended,
        ' so KdVerified becomes False.
        UpdateKdTag(xmldoc, xlicenseinfo, True, False)

        Return xmldoc
    End Function

    ' These routines are used to get a member without knowing what the element ID is, just that it 
    ' corresponds to a member.
    Protected Shared Function GetElementText(ByVal x As XmlElement, ByVal membername As String) As String
        ' Returns the text of the first descendant with that name. A missing element, an empty
        ' element, or a first child that is not an XmlText (the cast throws) all give Nothing.
        Try
            Dim xl As XmlNodeList = x.GetElementsByTagName(membername)
            If xl Is Nothing Or xl.Count = 0 Then
                Return Nothing
            End If

            Dim cd As XmlText = CType(CType(xl.Item(0), XmlElement).FirstChild, XmlText)
            Return cd.Value
        Catch
            Return Nothing
        End Try
    End Function

    Protected Friend Shared Function GetElementTextFromDocument(ByVal x As XmlDocument, ByVal membername As String) As String
        Try
            ' If the document is null or has no license info element, licinfo is Nothing, the call
            ' throws, and the Catch returns Nothing.
            Dim licinfo As XmlElement = FindLicenseInfoElement(x)
            Dim xl As XmlNodeList = licinfo.GetElementsByTagName(membername)

            If xl Is Nothing Or xl.Count = 0 Then
                Return Nothing
            End If

            Dim cd As XmlText = CType(CType(xl.Item(0), XmlElement).FirstChild, XmlText)

            Return cd.Value
        Catch
            Return Nothing
        End Try
    End Function

    ' Sets machine level certificate information.
    Protected Friend Shared Sub SetElementText(ByVal x As XmlDocument, ByVal membername As String, ByVal memberval As String)
        Try
            ' A non-empty value replaces the first match or is appended when there is none. An
            ' empty value removes the first match, or does nothing when there is none. Errors are
            ' reported through ServiceSupport.ReportError rather than thrown.
            Dim licinfo As XmlElement = FindLicenseInfoElement(x)

            Dim xl As XmlNodeList = licinfo.GetElementsByTagName(membername)
            Dim co As XmlNode = Nothing
            If (memberval <> "") Then
                co = x.CreateElement(membername)
                co.AppendChild(x.CreateTextNode(memberval))
            End If
            If (xl Is Nothing Or xl.Count = 0) AndAlso Not (co Is Nothing) Then
                licinfo.AppendChild(co)
            Else
                ' RemoveChild and ReplaceChild require the match to be a direct child of licinfo;
                ' a deeper match throws and ends in the error report.
                If xl.Count > 0 Then
                    If (memberval = "") Then
                        licinfo.RemoveChild(xl.Item(0))
                    Else
                        licinfo.ReplaceChild(co, xl.Item(0))
                    End If
                End If
            End If
        Catch ex As Exception
            ServiceSupport.ReportError("Error in SetLicenseTextElement", ex, TraceLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs checks in a fixed order: signature, application name, version, install key, dates and
    ''' demo expiry, identifier format, machine match, subscription and KD, then GUID and custom
    ''' data. The first failure sets ValidationResult and returns Nothing; success returns the
    ''' LicenseInfo element.
    ''' </summary>
    Protected Friend Function ValidateCertificate(ByVal xdoc As XmlDocument, ByVal certGuid As String, ByVal vm As VerificationModes, ByVal verifyplatform As Boolean, ByVal useTimeServer As TimeServerOptions) As XmlElement

        Dim xlicinfo As XmlElement = Nothing

        Dim xKInstalls As XmlNodeList = Nothing
        Dim tenow As DateTime

        If (TestMode) Then
            tenow = CurrentTimestamp
        Else
            tenow = Now
        End If

        ' Don't include any time-based verification as part of this routine
        vm = vm And Not VerificationModes.NetworkTimeServer

        ' Initialize the diagnostic log
        DiagnosticEntries = New List(Of DiagnosticLogEntry)
        ValidationResult = ValidationStatus.Success
        DemoInstall = False
        DemoExpired = False
        VerificationSuccess = False

        LogMessage("Validation start: " & Now.ToString, TraceLevel.Verbose)

        ' First step - check the license signature.
        Dim vdr As LicenseCrypto.VerifyDocResults = LicenseCrypto.VerifyDocument(certGuid, xdoc, xlicinfo)

        LogMessage("VerifyDocResults: " & vdr.ToString, TraceLevel.Info)

        If (xlicinfo Is Nothing) Then
            LogMessage("xlicinfo is null", TraceLevel.Warning)
        End If

        Select Case vdr
            Case LicenseCrypto.VerifyDocResults.SignatureVerificationFailure
                ValidationResult = ValidationStatus.SignatureVerificationError
                Return Nothing

            ' For unsigned certificates the rest of the checks still run, but IsVerified stays
            ' False.
            Case LicenseCrypto.VerifyDocResults.MissingSignature
                ' Set the license info block from plain text. It is safe since
                ' we won't go past this point before verification
                Try
                    ' Item(0) of an empty list is Nothing and casts without error, so a missing
                    ' LicenseInfo is caught at the Application lookup and ends as
                    ' MissingOrIncorrectApplication.
                    xlicinfo = CType(xdoc.GetElementsByTagName("LicenseInfo").Item(0), XmlElement)
                Catch ex As Exception
                    LogMessage("Unable to find/Load LicenseInfo tag in unsigned certificate", TraceLevel.Warning)
                    ValidationResult = ValidationStatus.InvalidCertificate
                    Return Nothing
                End Try

            Case LicenseCrypto.VerifyDocResults.Success
                VerificationSuccess = True
        End Select

        Dim xappinfo As XmlElement
        Dim certAppName As String

        Try
            ' A missing Application element makes xappinfo Nothing and the name lookup returns
            ' Nothing, so the comparison fails and ValidationResult becomes
            ' MissingOrIncorrectApplication.
            xappinfo = CType(xlicinfo.GetElementsByTagName("Application").Item(0), XmlElement)
            certAppName = GetElementText(xappinfo, "Name")

            If certAppName <> Me.AppName Then
                LogMessage("Application name " & certAppName & " does not match certificate: " & Me.AppName, TraceLevel.Warning)
                ValidationResult = ValidationStatus.MissingOrIncorrectApplication
                Return Nothing
            End If
        Catch ex As Exception
            LogMessage("Exception occurred during validation: " & ex.Message, ex, TraceLevel.Warning)
            ValidationResult = ValidationStatus.MissingOrIncorrectApplication
            Return Nothing
        End Try

        Try
            Dim xcv As XmlNodeList = xlicinfo.GetElementsByTagName("CertificateVersion")
            If (xcv Is Nothing) OrElse xcv.Count = 0 Then
                ' Certificates without a version element count as version 1, which skips the
                ' subscription step below; non-numeric text makes CInt throw and the certificate
                ' invalid.
                CertVersion = 1
            Else
                CertVersion = CInt(xcv.Item(0).FirstChild.Value)
            End If
        Catch ex As Exception
            LogMessage("CertificateVersion element is not valid", ex, TraceLevel.Warning)
            ValidationResult = ValidationStatus.InvalidCertificate
            Return Nothing
        End Try

        ' Check for the install key member.
        Dim xInstallKey As XmlElement = Nothing
        Try
            xKInstalls = xlicinfo.GetElementsByTagName("InstallKey")
            If Not xKInstalls Is Nothing AndAlso xKInstalls.Count > 0 Then
                xInstallKey = CType(xKInstalls.Item(0), XmlElement)
            End If
        Catch
        End Try


        ' Step two - check expiration date.
        Try
            LogMessage("ValidateCertificate date validation", TraceLevel.Verbose)

            Dim exptime As String = GetElementText(xlicinfo, "ExpirationDate")
            Dim exptimes As String = GetElementText(xlicinfo, "ExpirationDateS")

            ' Four cases follow. No expiration with an install key is a full install. No
            ' expiration without a key is invalid. An expiration without a key is a demo. An
            ' expiration with a key is a full install whose expiration date is ignored.
            If (exptime = "") Then
                ' This is only legal if we are running the runtime key installed.
                If (Not xInstallKey Is Nothing) Then
                    GoTo pastdemoexpiration
                Else
                    LogMessage("Missing expiration date on demo install", TraceLevel.Warning)
                    ValidationResult = ValidationStatus.InvalidCertificate
                    Return Nothing
                End If
            Else
                If (xInstallKey Is Nothing) Then
                    DemoInstall = True
                End If
            End If

pastdemoexpiration:

            Dim instdate As String = GetElementText(xlicinfo, "InstallationDate")
            Dim instdates As String = GetElementText(xlicinfo, "InstallationDateS")

            ' Only the binary InstallationDate element must be present; the "S" form is preferred
            ' when it exists, and a decode failure throws into the outer Catch.
            If instdate Is Nothing Then
                LogMessage("Missing InstallationDate tag", TraceLevel.Warning)
                ValidationResult = ValidationStatus.InvalidCertificate
                Return Nothing
            End If

            If (instdates <> "") Then
                InstallTime = DateCodec.DecodeDate(instdates, AppPassword)
            Else
                InstallTime = DateCodec.DecodeDate(instdate, AppPassword)
            End If

            ' Get the most recent update date if possible
            LogMessage("ValidateCertificate update validation", TraceLevel.Verbose)
            Dim lastupdated As String = GetElementText(xlicinfo, "CertificateUpdated")
            If lastupdated <> "" Then
                CertificateUpdatedDate = DateCodec.DecodeDate(lastupdated, AppPassword)
            Else
                CertificateUpdatedDate = Nothing
            End If

            LogMessage("ValidateCertificate demo validation", TraceLevel.Verbose)
            If (DemoInstall = True) Then ' demo version
                If exptimes <> "" Then
                    ExpirationTime = DateCodec.DecodeDate(exptimes, AppPassword)
                Else
                    ExpirationTime = DateCodec.DecodeDate(exptime, AppPassword)
                End If

                If ((tenow > ExpirationTime) OrElse (DisableExpirationCheck)) Then
                    ValidationResult = ValidationStatus.DemoExpired
                    DemoExpired = True
                    Return Nothing
                Else
                    If Not DisableExpirationCheck Then
                        ' TimeSpan.Days truncates, so 2.9 days left reports 2.
                        DemoDaysLeft = ExpirationTime.Subtract(tenow).Days
                    End If
                End If
            Else
                ExpirationTime = InstallTime ' Full version expiration date is install date
            End If

            ' Check System IDs and match the vendor's system key to what we determine is the customer's system key.
            LogMessage("Identifier validation", TraceLevel.Verbose)
            Dim xsids() As Ralnorix.Dls.SystemIdentifierInfo = ParseSystemIdentifiers(xlicinfo)
            ' If ParseSystemIdentifiers returned Nothing, this loop throws and the outer Catch
            ' marks the certificate InvalidCertificate.
            For Each xid As Ralnorix.Dls.SystemIdentifierInfo In xsids
                Dim r As Regex
                If (TestMode) Then
                    ' In test mode, values may also contain '-'; names always may. Values are
                    ' limited to 64 characters and names to 50.
                    r = New Regex("^(\w|[/=\+-])+$")
                Else ' Insist on base64 strings
                    r = New Regex("^(\w|[/=\+])+$")
                End If

                Dim rname As New Regex("^(\w|[/=\+-])+$")
                If (xid.Value.Length > 64 OrElse xid.Name.Length > 50) Then
                    LogMessage("Invalid system identifier format.", TraceLevel.Warning)
                    ValidationResult = ValidationStatus.InvalidCertificate
                    Return Nothing
                End If
                If (Not rname.IsMatch(xid.Name) OrElse Not r.IsMatch(xid.Value)) Then
                    LogMessage("SystemIdentifier name or value is not valid.", TraceLevel.Warning)
                    ValidationResult = ValidationStatus.InvalidCertificate
                    Return Nothing
                End If

            Next

            LogMessage("ValidateCertificate identifier validation 2", TraceLevel.Verbose)
            ' Now it is verified, we can check the system IDs
            If (vm And VerificationModes.NoSystemVerification) = 0 Then
                If (SystemIdentifiers Is Nothing) Then
                    SystemIdentifiers = CreateDefaultSystemIdentifiers()
                End If

                ' Only the name of the first stored identifier is checked for DISABLECOMPARE.
                Select Case SystemIdentifiers(0).Name
                    Case "DISABLECOMPARE"

                    Case Else
                        Dim rcssids() As Ralnorix.Dls.SystemIdentifierInfo = ToSystemIdentifierInfos(SystemIdentifiers)
                        ' Compares the current machine's flattened identifiers with the ones
                        ' listed in the certificate, using the algorithm given to the constructor.
                        If Not SystemMatch.CheckInstallationMatch(Me.AppName, rcssids, xsids, Me.MatchAlgorithm, Nothing) Then
                            ValidationResult = ValidationStatus.IncorrectSystem
                            Return Nothing
                        End If
                        Exit Select
                End Select
            End If

            ' The SkipExpirationDisableCheck flag skips both the subscription calculation and the
            ' KD check.
            If (vm And VerificationModes.SkipExpirationDisableCheck) = 0 Then

                LogMessage("ValidateCertificate subscription validation", TraceLevel.Verbose)
                If CertVersion > 1 Then
                    ' Setup the expiration date.
                    Dim sed As DateTime
                    Try
                        sed = GetSubscriptionExpiration(xdoc, AppPassword)
                    Catch ex As Exception
                        LogMessage("Error in GetSubscriptionExpirationFromCertificate: ", ex, TraceLevel.Warning)
                        sed = Nothing
                    End Try
                    ' A missing or undecodable date leaves sed at MinValue and gives -1. CInt
                    ' rounds, so 10.6 days left reports 11, unlike DemoDaysLeft, which truncates.
                    If (sed <> Nothing) Then
                        If (sed < tenow) Then
                            SubscriptionDays = 0
                        Else
                            SubscriptionDays = CInt(sed.Subtract(tenow).TotalDays)
                        End If
                    Else
                        SubscriptionDays = -1
                    End If
                End If

                ' Validate the KD
                UpdateKdTag(xdoc, xlicinfo, False, False)
            End If

            LogMessage("ValidateCertificate uniqueid validation 2", TraceLevel.Verbose)
            ' Record the GUID
            Dim xUI As XmlElement = CType(xlicinfo.GetElementsByTagName("UniqueInstallation").Item(0), XmlElement)
            Guid = GetElementText(xUI, "GUID")
            StoredRuntimeKey = GetElementText(xUI, "RuntimeKey")

            ' Merge in custom data if present. No attempt to merge multiple custom data blocks.
            LogMessage("ValidateCertificate custom data merge", TraceLevel.Verbose)
            Dim xcd As XmlNodeList = xlicinfo.GetElementsByTagName("CustomInformation")
            ' Keys already in CustomDataStore keep their values. StringDictionary compares keys
            ' case-insensitively, and an Item without a Name attribute, or a child node that is
            ' not an element, throws into the outer Catch.
            If Not xcd Is Nothing AndAlso xcd.Count = 1 Then
                For Each xe As XmlElement In xcd.Item(0).ChildNodes
                    Dim itemKey As String = XmlConvert.DecodeName(xe.Attributes("Name").Value)
                    Dim value As String = XmlConvert.DecodeName(xe.FirstChild.Value)
                    If CustomDataStore Is Nothing Then
                        CustomDataStore = New Collections.Specialized.StringDictionary
                    End If
                    If Not CustomDataStore.ContainsKey(itemKey) Then
                        CustomDataStore.Add(itemKey, value)
                    End If
                Next
            End If

            Return xlicinfo ' Success
        Catch e As Exception
            LogMessage("Exception during verification: ", e, TraceLevel.Warning)
            LogMessage("Exception Stack trace: " & e.StackTrace, TraceLevel.Warning)
            ValidationResult = ValidationStatus.InvalidCertificate
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' With add False, reads the first KD element below h and sets KdVerified from its first
    ''' decrypted byte. With add True, appends a KD element or replaces its text so that it encodes
    ''' kd.
    ''' </summary>
    Protected Friend Function UpdateKdTag(ByVal x As XmlDocument, ByVal h As XmlElement, ByVal add As Boolean, ByVal kd As Boolean) As Boolean
        Dim xn As XmlNode
        Dim xnl As XmlNodeList

        xnl = h.GetElementsByTagName("KD")

        ' A missing KD in read mode is not treated as an error: it only clears KdVerified.
        If xnl Is Nothing OrElse xnl.Count = 0 Then
            If Not add Then
                KdVerified = False
                Return False
            End If

            xn = x.CreateElement("KD")
            xn.AppendChild(CreateKD(x, kd))

            h.AppendChild(xn)
            KdVerified = kd
            Return kd
        End If

        xn = xnl.Item(0)

        Try
            If Not add Then
                Dim txt As String
                Dim ddat() As Byte

                txt = xn.FirstChild.Value

                ' The key is derived from AppPassword, so a certificate made under another
                ' password, or one whose text is not Base64, ends in the Catch.
                ddat = LicenseCrypto2.Decrypt(Convert.FromBase64String(txt), LicenseCrypto2.HashToKey(Me.AppPassword), Nothing)
                If ddat(0) <> 0 Then
                    KdVerified = True
                    Return True
                Else
                    KdVerified = False
                    Return False
                End If

            Else
                ' Only the text child is swapped; the existing KD element keeps its place in the
                ' document.
                xn.ReplaceChild(CreateKD(x, kd), xn.FirstChild)
                KdVerified = kd
                Return kd
            End If

        Catch ex As Exception
            LogMessage("KD Tag is not valid: ", ex, TraceLevel.Warning)
            ValidationResult = ValidationStatus.InvalidCertificate
            Return False
        End Try
    End Function

    Private Function CreateKD(ByVal x As XmlDocument, ByVal kd As Boolean) As XmlNode
        ' Sixteen random bytes, of which only the first carries the flag, so two KD values with
        ' the same flag still differ.
        Dim b(15) As Byte ' 16 byte block cipher
        Using r As New System.Security.Cryptography.RNGCryptoServiceProvider
            r.GetBytes(b)
        End Using

        ' In VB, CByte(True) is 255 and CByte(False) is 0; UpdateKdTag only tests whether the byte
        ' is nonzero.
        b(0) = CByte(kd)
        Return x.CreateTextNode(Convert.ToBase64String(LicenseCrypto2.Encrypt(b, LicenseCrypto2.HashToKey(Me.AppPassword), Nothing)))
    End Function


    ''' <summary>
    ''' Prefers the first LicenseInfo element anywhere in the document; otherwise it returns the
    ''' first Object element whose Id attribute is LicenseInfoId, or Nothing.
    ''' </summary>
    Public Shared Function FindLicenseInfoElement(ByVal x As XmlDocument) As XmlElement
        If (x Is Nothing) Then
            Return Nothing
        End If

        Dim xl As XmlNodeList = x.GetElementsByTagName("LicenseInfo")
        If Not xl Is Nothing AndAlso xl.Count <> 0 Then
            Return TryCast(xl.Item(0), XmlElement)
        End If

        xl = x.GetElementsByTagName("Object")
        If xl Is Nothing OrElse xl.Count = 0 Then
            Return Nothing
        End If

        For Each xn As XmlNode In xl
            Dim xa As XmlAttribute = xn.Attributes("Id")

            If (Not xa Is Nothing) AndAlso (xa.Value = "LicenseInfoId") Then
                Return TryCast(xn, XmlElement)
            End If
        Next

        Return Nothing
    End Function

    Protected Sub LogMessage(ByVal message As String, ByVal level As TraceLevel)
        ' Convenience overload for messages that carry no exception.
        LogMessage(message, Nothing, level)
    End Sub

    Protected Sub LogMessage(ByVal message As String, ByVal inner As Exception, ByVal level As TraceLevel)
        Try
            If (DiagnosticEntries Is Nothing) Then
                DiagnosticEntries = New List(Of DiagnosticLogEntry)
            End If

            ' Compares numeric values across the two enums. With the default SourceLevels.Error
            ' (3), TraceLevel Error, Warning and Info (1 to 3) are kept and Verbose (4) is
            ' dropped.
            If (LogLevelSetting >= level) Then
                Dim sb As New System.Text.StringBuilder
                ' The message text is passed through MachineLicenseException.GetLocalizedString
                ' before it is stored.
                message = MachineLicenseException.GetLocalizedString(message)
                sb.Append(message)
                sb.Append(Chr(13) & Chr(10))

                If Not (inner Is Nothing) Then
                    sb.Append(" - " & inner.Message)
                    sb.Append(Chr(13) & Chr(10))

                    If Not (inner.InnerException Is Nothing) Then
                        sb.Append(" - Inner exception: " & inner.InnerException.Message)
                        sb.Append(Chr(13) & Chr(10))
                    End If
                End If

                ' Any exception while building or adding an entry is swallowed by the empty Catch,
                ' so logging cannot abort validation.
                DiagnosticEntries.Add(New DiagnosticLogEntry(sb.ToString))
            End If
        Catch
        End Try
    End Sub

End Class
