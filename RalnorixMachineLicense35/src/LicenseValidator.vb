Imports System.Xml

''' <summary>
''' Holds one application's licensing setup (name, password, install key, demo length, system
''' identifiers). It builds new license XML with CreateLicenseXml and checks existing XML with
''' ValidateCertificate. The result of each validation is kept in the protected fields and read back
''' through the read-only properties, so those properties describe only the most recent call.
''' </summary>
Friend Class LicenseValidator
    ''' <summary>
    ''' When set, CreateLicenseXml writes its Guid into an InstallKey element. ValidateCertificate
    ''' treats a certificate with an InstallKey as a full install rather than a demo.
    ''' </summary>
    Protected SourceKey As InstallationCode2
    Protected AppName As String
    Protected AppPassword As String
    Protected CustomDataValues As System.Collections.Specialized.StringDictionary 'Custom app data to be signed
    Protected DemoExpirationDays As Integer 'Number of days for demo validity, set to 0 for no demo.
    ''' <summary>
    ''' Set to the five defaults by the constructor and replaced by SetSystemIdentifiers.
    ''' ValidateCertificate checks only element 0 for the name DISABLECOMPARE, so its order matters.
    ''' </summary>
    Protected SystemIdentifiers() As ISystemIdentifier
    Protected ValidationResult As ValidationStatus 'Result of last validation attempt
    Protected IsDemoMode As Boolean 'Certificate was Demo active.
    Protected IsDemoExpired As Boolean 'Certificate is demo and has expired
    Protected IsVerified As Boolean 'Certificate signature was verified
    Protected ExpirationDateValue As DateTime 'Expiration date from certificate that validated
    Protected InstallationDateValue As DateTime 'Installation date of validated certificate
    ''' <summary>
    ''' CreateLicenseXml sets this to CurrentCertificateVersion. ValidateCertificate reads it from
    ''' the CertificateVersion tag and uses 1 when the tag is absent.
    ''' </summary>
    Protected CertificateVersionValue As Integer

    ''' <summary>
    ''' Subscription expiration is only evaluated for certificates whose version is greater than 1,
    ''' so version-1 certificates skip that step.
    ''' </summary>
    Public Const CurrentCertificateVersion As Integer = 2

    ''' <summary>
    ''' Shared across all instances. When True, identifier values may also contain a hyphen;
    ''' identifier names are always allowed one.
    ''' </summary>
    Protected Shared AllowHyphenInIdentifiers As Boolean

    ''' <summary>
    ''' When True, ValidateCertificate reports any demo certificate as DemoExpired whatever its
    ''' date, and DemoDaysRemainingValue is not computed.
    ''' </summary>
    Protected IgnoreDemoLimit As Boolean
    Protected CreatedAt As DateTime
    ''' <summary>
    ''' Read from UniqueInstallation/GUID during validation. RuntimeKey uses it in its "S," form.
    ''' </summary>
    Protected InstallationGuid As String
    Protected StoredRuntimeKey As String
    ''' <summary>
    ''' Assigned only on the unexpired demo path of ValidateCertificate; other paths leave it as it
    ''' was.
    ''' </summary>
    Protected DemoDaysRemainingValue As Integer
    ''' <summary>
    ''' Replaced by a new list at the start of every ValidateCertificate call. Log creates it on
    ''' demand if it is still Nothing.
    ''' </summary>
    Protected DiagnosticLog As List(Of DiagnosticLogEntry) = Nothing
    ''' <summary>
    ''' Shared by every instance: once HasInternetTime is True, every later validation in the
    ''' process uses this same instant instead of querying a time server again.
    ''' </summary>
    Protected Shared CachedInternetTime As DateTime
    ''' <summary>
    ''' Passed unchanged to SystemMatch.CheckInstallationMatch when comparing this machine with the
    ''' certificate's identifiers.
    ''' </summary>
    Protected MatchAlgorithm As BuiltInMatchAlgorithms = BuiltInMatchAlgorithms.originalloose
    Protected CertificateUpdateDateValue As DateTime = DateTime.MinValue
    Protected SubscriptionExpirationValue As DateTime
    ''' <summary>
    ''' -1 means no subscription date was found or it could not be decoded; 0 means the subscription
    ''' date is already past.
    ''' </summary>
    Protected SubscriptionDaysRemainingValue As Integer = -1
    ''' <summary>
    ''' Mirrors the flag stored in the certificate's KD tag, as last read or written by
    ''' ValidateKdTag.
    ''' </summary>
    Protected IsKdValid As Boolean = False

    ''' <summary>
    ''' Log compares this value numerically with a TraceLevel. With the default SourceLevels.Error
    ''' (3), Error (1), Warning (2) and Info (3) entries are kept, while Verbose (4) entries are
    ''' dropped.
    ''' </summary>
    Protected Shared CurrentLogLevel As System.Diagnostics.SourceLevels = System.Diagnostics.SourceLevels.Error
    Protected Shared HasInternetTime As Boolean = False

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
    Friend ReadOnly Property KeySource() As InstallationCode2
        Get
            Return SourceKey
        End Get
    End Property
    ''' <summary>
    ''' Emits one Identifier element per value, with a Name attribute set to the identifier's Name,
    ''' so a multi-valued identifier yields several elements with the same Name. The element is
    ''' returned unattached; the caller must insert it. ParseSystemIdentifiers reads this format
    ''' back.
    ''' </summary>
    Public Shared Function CreateSystemIdentifiersElement( _
        ByVal systemIDs As ISystemIdentifier(), ByVal doc As XmlDocument _
        ) As XmlElement

        Dim sysID As ISystemIdentifier
        Dim idvalue As String
        Dim idElement As XmlElement
        Dim idAtt As XmlAttribute
        Dim elSysID As XmlElement = doc.CreateElement("SystemIdentifiers")

        For Each sysID In systemIDs
            Dim values = sysID.Values

            ' An identifier with no values contributes nothing rather than an empty element.
            If values Is Nothing Then
                Continue For
            End If

            For Each idvalue In values
                idElement = doc.CreateElement("Identifier")
                idAtt = doc.CreateAttribute("Name")
                idAtt.Value = sysID.Name
                idElement.Attributes.Append(idAtt)
                idElement.AppendChild(doc.CreateTextNode(idvalue))
                elSysID.AppendChild(idElement)
            Next
        Next


        Return elSysID
    End Function

    ''' <summary>
    ''' Flattens the identifiers into (Name, value) pairs in the same order and with the same
    ''' skipping rule as CreateSystemIdentifiersElement. This keeps the live list comparable with
    ''' the pairs parsed back from a certificate.
    ''' </summary>
    Public Shared Function ToSystemIdentifierInfos( _
    ByVal ids() As ISystemIdentifier _
    ) As SystemIdentifierInfo()
        Dim sysID As ISystemIdentifier
        Dim info As New ArrayList
        For Each sysID In ids
            Dim values = sysID.Values

            If values Is Nothing Then
                Continue For
            End If


            Dim value As String
            For Each value In values
                info.Add(New SystemIdentifierInfo(sysID.Name, value))
            Next
        Next
        ' The typed ToArray overload gives a SystemIdentifierInfo array; with no values, the
        ' result is an empty array, not Nothing.
        Return CType(info.ToArray(GetType(SystemIdentifierInfo)), SystemIdentifierInfo())
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty array, when the whole list is rejected. ValidateCertificate
    ''' then fails with InvalidCertificate, because iterating over Nothing throws inside its Try.
    ''' </summary>
    Public Shared Function ParseSystemIdentifiers(ByVal doc As Xml.XmlElement) As SystemIdentifierInfo()

        Dim _info As New ArrayList
        Dim nodes As XmlNodeList
        nodes = doc.GetElementsByTagName("SystemIdentifiers")
        ' GetElementsByTagName searches all descendants, so two SystemIdentifiers elements
        ' anywhere below the root also count as invalid.
        If (nodes Is Nothing OrElse nodes.Count <> 1) Then
            Return Nothing
        End If
        Dim idroot As XmlElement = CType(nodes(0), XmlElement)
        nodes = idroot.GetElementsByTagName("Identifier")
        Dim idnode As XmlNode
        For Each idnode In nodes
            Try
                ' Only the first attribute is examined. An Identifier with no attributes throws
                ' here and ends up returning Nothing.
                If (idnode.Attributes(0).Name = "Name") Then
                    Dim idname As String = idnode.Attributes(0).Value
                    ' An empty Identifier element has no FirstChild, so this throws and the whole
                    ' parse returns Nothing.
                    Dim idvalue As String = idnode.FirstChild.Value
                    _info.Add(New SystemIdentifierInfo(idname, idvalue))
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        Next

        Return CType(_info.ToArray(GetType(SystemIdentifierInfo)), SystemIdentifierInfo())
    End Function


    ''' <summary>
    ''' Builds the default identifiers in a fixed order: machine name, NIC MAC, root volume, CPU,
    ''' hard disk. The order matters because SetSystemIdentifiers places these before any custom
    ''' ones. Any exception aborts the whole list; no partial result is returned.
    ''' </summary>
    Public Shared Function CreateDefaultSystemIdentifiers() As ISystemIdentifier()
        Dim _sysID As ISystemIdentifier
        Dim _sysids As New List(Of ISystemIdentifier)
        Try
            _sysID = New MachineNameIdentifier()
            If (Not _sysID Is Nothing) Then
                _sysids.Add(_sysID)
            End If

            _sysID = New NicMacIdentifier()
            If (Not _sysID Is Nothing) Then
                _sysids.Add(_sysID)
            End If


            _sysID = New RootVolumeIdentifier()
            If (Not _sysID Is Nothing) Then
                _sysids.Add(_sysID)
            End If

            _sysID = New CpuInfoIdentifier()
            If (Not _sysID Is Nothing) Then
                _sysids.Add(_sysID)
            End If
            _sysID = New HardDiskIdentifier()
            If (Not _sysID Is Nothing) Then
                _sysids.Add(_sysID)
            End If
        Catch CoEx As System.Runtime.InteropServices.COMException
            ' One specific COM error code is wrapped in the WMIError800705AF license exception,
            ' with the original exception as the inner exception. Every other COM error is
            ' rethrown unchanged.
            If (CoEx.ErrorCode = &H800705AF) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.WMIError800705AF, CoEx, Nothing)
            End If

            Throw CoEx
        Catch GeneralException As Exception
            Throw GeneralException
        End Try

        Return _sysids.ToArray
    End Function

    ''' <summary>Sets the system identifiers used to install and verify the application.</summary>
    ''' <param name="sysIDs">An array of ISystemIdentifier objects that are installation specific.</param>
    ''' <param name="replaceDefaults">If true, the defaults system identifiers are replaced with the specified set.
    ''' Note that you should include manually the DISABLECOMPARE identifier if you are replacing the defaults and do not want machine validation</param>
    ''' <remarks>
    ''' The default system identifiers used if this is not called are:
    ''' <list type="bullet">
    '''   <item>MachineNameIdentifier</item>
    '''   <item>NicMacIdentifier</item>
    '''   <item>RootVolumeIdentifier</item>
    '''   <item>CpuInfoIdentifier</item>
    '''   <item>HardDiskIdentifier</item>
    ''' </list>
    ''' If you specify a non-default system identifier and also specifiy replaceDefaults=true, you must manully include 
    ''' the DISABLECOMPARE identifier to disable machine specific verification.
    ''' </remarks>
    Public Sub SetSystemIdentifiers(ByVal sysIDs As ISystemIdentifier(), Optional ByVal replaceDefaults As Boolean = False)
        ' A Nothing argument leaves the current list untouched. In merge mode, for example, one
        ' custom identifier gives an array of six: the five defaults at indexes 0 to 4 and the
        ' custom one at index 5. A DISABLECOMPARE identifier passed in merge mode therefore never
        ' reaches index 0.
        If (sysIDs Is Nothing) Then Return
        If Not replaceDefaults Then
            ' The defaults are recreated here, so hardware queries run again and their COM
            ' exceptions can surface from this call.
            Dim defaultids() As ISystemIdentifier = LicenseValidator.CreateDefaultSystemIdentifiers
            ReDim SystemIdentifiers(sysIDs.Length + defaultids.Length - 1)
            defaultids.CopyTo(SystemIdentifiers, 0)
            sysIDs.CopyTo(SystemIdentifiers, defaultids.Length)
        Else
            ' Replace mode refuses an empty array, so it never leaves ValidateCertificate an empty
            ' list to index at 0.
            If sysIDs.Length < 1 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadSystemID2)
            End If
            ReDim SystemIdentifiers(sysIDs.Length - 1)
            sysIDs.CopyTo(SystemIdentifiers, 0)
        End If
    End Sub

    ''' <summary>Sets the system identifiers used to install and verify the application and writes them into the document.</summary>
    ''' <param name="sysIDs">An array of ISystemIdentifier objects that are installation specific.</param>
    ''' <param name="replaceDefaults">If true, the defaults system identifiers are replaced with the specified set.
    ''' Note that if you are replacing the defaults and do not want machine validation, you should include manually the
    ''' DISABLECOMPARE identifier as well.</param>
    ''' <remarks>
    ''' The default system identifiers used if this is not called are:
    ''' <list type="bullet">
    '''   <item>MachineNameIdentifier</item>
    '''   <item>NicMacIdentifier</item>
    '''   <item>RootVolumeIdentifier</item>
    '''   <item>CpuInfoIdentifier</item>
    '''   <item>HardDiskIdentifier</item>
    ''' </list>
    ''' </remarks>
    Public Sub UpdateSystemIdentifiers(ByVal sysIDs As ISystemIdentifier(), ByVal doc As XmlDocument, Optional ByVal replaceDefaults As Boolean = False)
        ' Because this call ignores Nothing, passing Nothing still rewrites the document from the
        ' current SystemIdentifiers list.
        SetSystemIdentifiers(sysIDs, replaceDefaults)
        If Not doc Is Nothing Then
            'Find the SystemIdentifier section of the document, delete it, and insert the new one.
            Dim idroots As XmlNodeList
            Dim elSysID As XmlElement
            'Remove duplicate tags so that only one remains.
            idroots = doc.GetElementsByTagName("SystemIdentifiers")
            ' Repeatedly removes the first match and re-queries, so the last SystemIdentifiers
            ' element in document order survives. Three elements, for example, lead to two
            ' removals.
            Do While idroots.Count > 1
                idroots.Item(0).ParentNode.RemoveChild(idroots.Item(0))
                idroots = doc.GetElementsByTagName("SystemIdentifiers")
            Loop
            elSysID = LicenseValidator.CreateSystemIdentifiersElement(Me.SystemIdentifiers, doc)
            If (idroots.Count = 1) Then
                idroots.Item(0).ParentNode.ReplaceChild(elSysID, idroots.Item(0))
            Else
                ' With no existing SystemIdentifiers element, the new one is appended to the first
                ' LicenseInfo. If there is no LicenseInfo either, the document is left unchanged.
                Dim elRoot As XmlElement = TryCast(doc.GetElementsByTagName("LicenseInfo").Item(0), XmlElement)
                If elRoot IsNot Nothing Then
                    elRoot.AppendChild(elSysID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Merges the Validators dictionaries of identifiers that implement ISystemIdentifier2, in
    ''' SystemIdentifiers order; for a duplicate key the first value wins. With no such identifiers,
    ''' an empty Hashtable is serialized.
    ''' </summary>
    Public Function SerializeValidators() As String
        If Me.SystemIdentifiers Is Nothing Then
            Return Nothing
        End If
        Dim sysID2 As ISystemIdentifier2
        Dim dictionary As New Hashtable
        Dim sysID As ISystemIdentifier
        Dim de As DictionaryEntry
        For Each sysID In Me.SystemIdentifiers
            If TypeOf sysID Is ISystemIdentifier2 Then
                sysID2 = CType(sysID, ISystemIdentifier2)

                For Each de In sysID2.Validators
                    If Not dictionary.ContainsKey(de.Key) Then
                        dictionary.Add(de.Key, de.Value)
                    End If
                Next
            End If
        Next

        Return DictionarySerializer.Serialize(dictionary)
    End Function

    ''' <summary>
    ''' Builds the default identifiers immediately, so hardware queries run during construction and
    ''' their exceptions propagate from New. CreatedAt uses the local clock.
    ''' </summary>
    Public Sub New(ByVal key As InstallationCode2, ByVal ApplicationName As String, ByVal Password As String, ByVal algorithm As BuiltInMatchAlgorithms, ByVal SubscriptionExpiration As DateTime)
        SourceKey = key
        AppName = ApplicationName
        AppPassword = Password
        SystemIdentifiers = LicenseValidator.CreateDefaultSystemIdentifiers()
        CreatedAt = Now
        MatchAlgorithm = algorithm
        SubscriptionExpirationValue = SubscriptionExpiration
    End Sub
    ''' <summary>Allows custom application data to be added to the license certificate. This data can be used by your
    ''' application to add data that can be retrieved and verified.</summary>
    ''' <value>The data to be added to the license certificate is in the form of a KeyValue data pair.</value>
    ''' <remarks>This data should be retrieved by the same control that issued it. 
    ''' Use Get to retrieve the previously set data from the certificate in the current installation.</remarks>
    Public Property CustomData() As System.Collections.Specialized.StringDictionary
        Get
            ' Returns the live dictionary; changes made through it go into the next certificate.
            ' ValidateCertificate also adds certificate items to this same object.
            Return CustomDataValues
        End Get
        Set(ByVal value As System.Collections.Specialized.StringDictionary)
            CustomDataValues = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a new dictionary that is independent of the stored one, and an empty one when no
    ''' custom data is set.
    ''' </summary>
    Public ReadOnly Property CustomDataCopy() As System.Collections.Specialized.StringDictionary
        Get
            If Not CustomDataValues Is Nothing Then
                Dim newDict As New System.Collections.Specialized.StringDictionary
                Dim key As String
                For Each key In CustomDataValues.Keys
                    newDict.Add(key, CustomDataValues(key))
                Next
                Return newDict
            Else
                Return New System.Collections.Specialized.StringDictionary
            End If
        End Get
    End Property

    ''' <summary>Sets or gets the demo expiration in days. Set to zero if a demo is not offered. Ignored if a full
    ''' license is installed.</summary>
    Public Property DemoExpiration() As Integer
        Get
            ' Read only by CreateLicenseXml: a nonzero value adds ExpirationDate tags that many
            ' days after installation, which makes the certificate a demo when no InstallKey is
            ' written.
            Return DemoExpirationDays
        End Get
        Set(ByVal value As Integer)
            DemoExpirationDays = value
        End Set
    End Property
    Friend ReadOnly Property MatchMode As BuiltInMatchAlgorithms
        Get
            Return MatchAlgorithm
        End Get
    End Property
    Friend ReadOnly Property SubscriptionDaysRemaining() As Integer
        Get
            Return SubscriptionDaysRemainingValue
        End Get
    End Property

    ''' <summary>
    ''' CreateLicenseXml reads the backing field directly, so an override of this getter does not
    ''' change the date written into a certificate.
    ''' </summary>
    Friend Overridable Property SubscriptionExpiration As DateTime
        Get
            Return SubscriptionExpirationValue
        End Get
        Set(ByVal value As DateTime)
            SubscriptionExpirationValue = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the time-only literal #12:00:00 AM# (the default DateTime) as the "no subscription
    ''' date" sentinel. Decoding errors propagate to the caller.
    ''' </summary>
    Protected Shared Function GetSubscriptionExpirationFromCertificate(ByVal doc As Xml.XmlDocument, ByVal Password As String) As DateTime
        'Checks the SubscriptionExpirationDate tag in the certificate
        If doc Is Nothing Then
            Return #12:00:00 AM#
        End If

        Dim subdate As DateTime
        Try
            Dim smalldate As String
            ' This overload locates LicenseInfo first. A missing or empty tag yields Nothing,
            ' which VB treats as equal to "" in the test below.
            smalldate = GetElementText(doc, "SubscriptionExpirationDate")
            If smalldate = "" Then
                Return #12:00:00 AM#
            Else
                subdate = DateCodec.DecodeDate(smalldate, Password)
                Return subdate
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Starts at the enum's default before any validation. It is set by ValidateCertificate and can
    ''' also be set to InvalidCertificate by ValidateKdTag.
    ''' </summary>
    Public ReadOnly Property Status() As ValidationStatus
        Get
            Return ValidationResult
        End Get
    End Property
    Public ReadOnly Property IsDemo() As Boolean
        Get
            Return IsDemoMode
        End Get
    End Property
    Public ReadOnly Property DemoExpired() As Boolean
        Get
            Return IsDemoExpired
        End Get
    End Property

    Public ReadOnly Property Verified() As Boolean
        Get
            Return IsVerified
        End Get
    End Property

    ''' <summary>Provides a way to keep track of the license status during execution</summary>
    ''' <value>A comma separated string. Returns Nothing unless the last validation succeeded.</value>
    Public ReadOnly Property RuntimeKey() As String
        Get
            ' Only the Success and TempSuccess results produce a key.
            If ValidationResult <> ValidationStatus.Success AndAlso ValidationResult <> ValidationStatus.TempSuccess Then
                Return Nothing
            End If
            ' The form "S,<installation GUID>,<stored key>" is used when the certificate carried a
            ' RuntimeKey.
            If StoredRuntimeKey <> "" Then
                Return "S," + InstallationGuid + "," + StoredRuntimeKey
            Else
                ' Otherwise the form is "D,<new GUID>,<base64 of that GUID's text encrypted with a
                ' key derived from AppPassword>". A fresh GUID is made on each read, so two reads
                ' never return the same D value.
                Dim rtkguid As Guid = System.Guid.NewGuid
                Return "D," + rtkguid.ToString + "," + Convert.ToBase64String(LicenseCrypto2.Encrypt(LicenseCrypto2.GetStringBytes(rtkguid.ToString), LicenseCrypto2.HashToKey(AppPassword), Nothing))
            End If
        End Get
    End Property

    Public ReadOnly Property DemoDaysRemaining() As Integer
        Get
            Return Me.DemoDaysRemainingValue
        End Get
    End Property
    Public ReadOnly Property InstallationDate() As DateTime
        Get
            Return InstallationDateValue
        End Get
    End Property
    Public ReadOnly Property InstallationGuidValue As String
        Get
            Return InstallationGuid
        End Get
    End Property
    ''' <summary>A multi-line string that contains a set of log entries pertaining to diagnostic information. It is intended to provide an easy way to get data out of the library.</summary>
    Public ReadOnly Property DiagnosticLogText As String
        Get
            ' Each entry from Log already ends with CRLF, so the extra CRLF added here leaves a
            ' blank line between entries.
            If (Me.DiagnosticLog Is Nothing) Then Return ""
            Dim _retval As New Text.StringBuilder
            Dim dlog As DiagnosticLogEntry
            For Each dlog In DiagnosticLog
                _retval.Append(dlog.ToString)
                _retval.Append(vbCrLf)
            Next
            Return _retval.ToString
        End Get
    End Property
    Public ReadOnly Property DiagnosticLogEntries As List(Of DiagnosticLogEntry)
        Get
            ' Returns the live list. The next ValidateCertificate replaces it, so a previously
            ' returned reference stops receiving entries.
            Return DiagnosticLog
        End Get
    End Property
    ''' <summary>
    ''' Shared: changing it affects logging for every instance.
    ''' </summary>
    Public Shared Property LogLevel As System.Diagnostics.SourceLevels
        Get
            Return CurrentLogLevel
        End Get
        Set(ByVal value As System.Diagnostics.SourceLevels)
            CurrentLogLevel = value
        End Set
    End Property

    ''' <summary>
    ''' For a full license this equals the installation date; for a demo it is the decoded demo
    ''' expiration.
    ''' </summary>
    Public ReadOnly Property ExpirationDate() As DateTime
        Get
            Return Me.ExpirationDateValue
        End Get
    End Property
    Public ReadOnly Property CertificateVersion() As Integer
        Get
            Return Me.CertificateVersionValue
        End Get
    End Property

    Public ReadOnly Property KdValid() As Boolean
        Get
            Return Me.IsKdValid
        End Get
    End Property
    Public ReadOnly Property CertificateUpdateDate As DateTime
        Get
            Return Me.CertificateUpdateDateValue
        End Get
    End Property

    ''' <summary>
    ''' Builds an unsigned LicenseInfo document from the current settings. As a side effect it also
    ''' sets CertificateVersionValue, InstallationDateValue and ExpirationDateValue, so the
    ''' properties reflect the new certificate without a validation.
    ''' </summary>
    Public Function CreateLicenseXml() As XmlDocument
        Dim doc As New XmlDocument()
        Dim dtm As DateTime
        Dim dtmCertUpdate As DateTime
        ' Now is read twice, so the installation and update stamps can differ by a few ticks.
        dtm = Now
        dtmCertUpdate = Now

        Dim rootnode As XmlElement 'root tag
        Dim elCurr As XmlElement 'Temporary node
        rootnode = doc.CreateElement("LicenseInfo")
        doc.AppendChild(rootnode)

        elCurr = doc.CreateElement("Application")   'Application name
        elCurr.AppendChild(doc.CreateElement("Name")) 'name tag
        elCurr.FirstChild.AppendChild(doc.CreateTextNode(AppName)) 'Name text
        rootnode.AppendChild(elCurr)

        elCurr = doc.CreateElement("CertificateVersion")
        elCurr.AppendChild(doc.CreateTextNode(LicenseValidator.CurrentCertificateVersion.ToString()))
        rootnode.AppendChild(elCurr)
        CertificateVersionValue = LicenseValidator.CurrentCertificateVersion

        'System ID
        rootnode.AppendChild(LicenseValidator.CreateSystemIdentifiersElement(SystemIdentifiers, doc))

        'Custom Info
        Dim noderoot As XmlElement
        Dim attribute As XmlAttribute
        Dim key As String
        If Not CustomDataValues Is Nothing Then
            noderoot = doc.CreateElement("CustomInformation")
            For Each key In CustomDataValues.Keys
                elCurr = doc.CreateElement("Item")
                attribute = doc.CreateAttribute("Name")
                ' EncodeName escapes characters that are not valid in XML names, such as a space
                ' becoming _x0020_. Values are escaped the same way, and ValidateCertificate
                ' reverses both with DecodeName. StringDictionary keys come back lower-cased.
                attribute.Value = System.Xml.XmlConvert.EncodeName(key)
                elCurr.Attributes.Append(attribute)
                elCurr.AppendChild(doc.CreateTextNode(System.Xml.XmlConvert.EncodeName(CustomDataValues.Item(key))))
                noderoot.AppendChild(elCurr)
            Next
            rootnode.AppendChild(noderoot)
        End If

        elCurr = doc.CreateElement("InstallationDate")
        ' Each date is written twice, in a binary and an XML encoding, both keyed by AppPassword.
        ' ValidateCertificate prefers the "S" variant and falls back to the first one.
        elCurr.AppendChild(doc.CreateTextNode(DateCodec.EncodeDateBinary(dtm, AppPassword)))
        rootnode.AppendChild(elCurr)
        elCurr = doc.CreateElement("InstallationDateS")
        elCurr.AppendChild(doc.CreateTextNode(DateCodec.EncodeDateXml(dtm, AppPassword)))
        rootnode.AppendChild(elCurr)

        elCurr = doc.CreateElement("CertificateUpdated")
        elCurr.AppendChild(doc.CreateTextNode(DateCodec.EncodeDateXml(dtmCertUpdate, AppPassword)))
        rootnode.AppendChild(elCurr)


        InstallationDateValue = dtm
        ' The expiration defaults to the installation time and is replaced only when a demo length
        ' is set.
        Me.ExpirationDateValue = dtm

        If Me.DemoExpirationDays <> 0 Then
            elCurr = doc.CreateElement("ExpirationDate")
            ' For example, DemoExpirationDays = 30 puts the expiration exactly 30 days after dtm,
            ' at the same time of day; a negative value puts it in the past.
            Dim dtmtmp As DateTime = dtm.AddDays(Me.DemoExpirationDays)
            Me.ExpirationDateValue = dtmtmp
            elCurr.AppendChild(doc.CreateTextNode(DateCodec.EncodeDateBinary(dtmtmp, AppPassword)))
            rootnode.AppendChild(elCurr)

            elCurr = doc.CreateElement("ExpirationDateS")
            elCurr.AppendChild(doc.CreateTextNode(DateCodec.EncodeDateXml(dtmtmp, AppPassword)))
            rootnode.AppendChild(elCurr)
        End If

        ' InstallKey marks a full install. A subscription date is written only with a key, and
        ' only when it differs from the default DateTime.
        If Not SourceKey Is Nothing Then
            elCurr = doc.CreateElement("InstallKey")
            elCurr.AppendChild(doc.CreateTextNode(SourceKey.Guid))
            rootnode.AppendChild(elCurr)

            If SubscriptionExpirationValue <> Nothing Then
                elCurr = doc.CreateElement("SubscriptionExpirationDate")
                elCurr.AppendChild(doc.CreateTextNode(DateCodec.EncodeDateXml(SubscriptionExpirationValue, AppPassword)))
                rootnode.AppendChild(elCurr)
            End If
        End If

        ' Adds a KD tag whose encrypted flag is False, so a freshly created certificate reports
        ' KdValid = False until the tag is rewritten.
        ValidateKdTag(doc, rootnode, True, False)

        Return doc

    End Function

    ''' <summary>
    ''' Returns the text of the first descendant with this tag. It returns Nothing when the tag is
    ''' missing, the element is empty, its first child is not plain text (for example a comment),
    ''' root is Nothing, or anything else throws.
    ''' </summary>
    Protected Shared Function GetElementText(ByVal root As XmlElement, ByVal TagName As String) As String
        Dim nodes As XmlNodeList
        Dim t As XmlText
        Dim elem_node As XmlElement
        Try
            nodes = root.GetElementsByTagName(TagName)
            If (nodes Is Nothing Or nodes.Count = 0) Then
                Return Nothing
            End If
            elem_node = CType(nodes.Item(0), XmlElement)
            'The text of the node must be a child of the node
            t = CType(elem_node.FirstChild, XmlText)
            Return t.Value
        Catch exngv As Exception
            Return Nothing
        End Try
    End Function

    Protected Friend Shared Function GetElementText(ByVal doc As XmlDocument, ByVal TagName As String) As String
        Dim nodes As XmlNodeList
        Dim t As XmlText
        Dim elem_node As XmlElement
        Try
            ' A Nothing document or one without a locatable LicenseInfo throws on the next call
            ' and ends up as Nothing.
            Dim root = LicenseValidator.FindLicenseInfoElement(doc)

            nodes = root.GetElementsByTagName(TagName)
            If (nodes Is Nothing Or nodes.Count = 0) Then
                Return Nothing
            End If
            elem_node = CType(nodes.Item(0), XmlElement)
            'The text of the node must be a child of the node
            t = CType(elem_node.FirstChild, XmlText)
            Return t.Value
        Catch exngv As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first failure: signature, application
    ''' name, certificate version, InstallKey presence, current time, installation and demo dates,
    ''' identifier format, machine match, subscription and KD, then GUID, runtime key and custom
    ''' data. On success it returns the LicenseInfo element; on failure it returns Nothing with
    ''' ValidationResult set.
    ''' </summary>
    Protected Friend Function ValidateCertificate( _
        ByVal Doc As System.Xml.XmlDocument, _
        ByVal licenseName As String, _
        ByVal verificationMode As VerificationModes, _
        ByVal noTimeServer As Boolean, _
        ByVal timeOptions As TimeServerOptions _
    ) As XmlElement
        Dim xlicinfo As XmlElement = Nothing
        Dim thisTime As DateTime
        Dim expdatestr As String
        Dim foundName As String
        Dim xlApp As XmlElement
        Dim nodesInstallKeys As XmlNodeList = Nothing

        'Create or reset the diagnostic log with basic information
        Me.DiagnosticLog = New List(Of DiagnosticLogEntry)

        ' The result starts as Success and is overwritten only on the paths that fail, so a run
        ' that passes every check leaves it Success.
        ValidationResult = ValidationStatus.Success
        IsDemoMode = False
        IsDemoExpired = False
        Me.IsVerified = False

        Me.Log("Validation start: " & Now.ToString, TraceLevel.Verbose)

        ' Verifies the signature of the document if there is one and locates the LicenseInfo tag.
        Dim verifyResults = LicenseCrypto.VerifyLicenseSignature(licenseName, Doc, xlicinfo)

        Log("VerifyDocResults: " & verifyResults.ToString, TraceLevel.Info)

        If (xlicinfo Is Nothing) Then
            Log("xlicinfo is null", TraceLevel.Warning)
        End If

        If verifyResults = LicenseCrypto.VerifyDocResults.SignatureVerificationFailure Then
            Me.ValidationResult = ValidationStatus.SignatureVerificationError
            Return Nothing
        ElseIf verifyResults = LicenseCrypto.VerifyDocResults.MissingSignature Then
            Try
                ' For unsigned documents, the first LicenseInfo element is used. If there is none,
                ' Item(0) gives Nothing, and the failure appears at the application-name check
                ' below.
                xlicinfo = CType(Doc.GetElementsByTagName("LicenseInfo").Item(0), XmlElement)
            Catch exxl As Exception
                Log("Unable to find/Load LicenseInfo tag in unsigned certificate", TraceLevel.Warning)

                Me.ValidationResult = ValidationStatus.InvalidCertificate
                Return Nothing
            End Try
        ElseIf verifyResults = LicenseCrypto.VerifyDocResults.Success Then
            Me.IsVerified = True
        End If

        Try
            'Fail if application names don't match.
            xlApp = CType(xlicinfo.GetElementsByTagName("Application").Item(0), XmlElement)
            foundName = GetElementText(xlApp, "Name")
            ' A missing Name tag gives Nothing, which does not equal a non-empty AppName, so it is
            ' reported as MissingOrIncorrectApplication.
            If (foundName <> Me.AppName) Then
                Log("Application name " & foundName & " does not match " & _
                    "certificate: " & AppName, TraceLevel.Warning)
                ValidationResult = ValidationStatus.MissingOrIncorrectApplication
                Return Nothing
            End If
        Catch ex As Exception
            Log("Exception occurred during validation: " & ex.Message, ex, TraceLevel.Warning)
            ValidationResult = ValidationStatus.MissingOrIncorrectApplication
            Return Nothing
        End Try

        Try
            'Set the certificate version
            Dim nodes As XmlNodeList
            nodes = xlicinfo.GetElementsByTagName("CertificateVersion")
            If (nodes Is Nothing OrElse nodes.Count = 0) Then
                ' A certificate without a version tag counts as version 1 and skips the
                ' subscription check later. A non-numeric version makes CInt throw, which is
                ' reported as InvalidCertificate.
                CertificateVersionValue = 1
            Else
                CertificateVersionValue = CInt(nodes.Item(0).FirstChild.Value)
            End If
        Catch ex As Exception
            Log("CertificateVersion element is not valid", ex, TraceLevel.Warning)
            ValidationResult = ValidationStatus.InvalidCertificate
            Return Nothing
        End Try

        Dim elInstallKey As XmlElement = Nothing
        Try
            ' Only the presence of InstallKey is used: it separates full installs from demos. Its
            ' value is not compared here.
            nodesInstallKeys = xlicinfo.GetElementsByTagName("InstallKey")
            If (Not nodesInstallKeys Is Nothing AndAlso nodesInstallKeys.Count > 0) Then
                elInstallKey = CType(nodesInstallKeys.Item(0), XmlElement)
            End If
        Catch
            'Ignore errors here and assume demo install.
        End Try

        ' The time source is chosen in this order: the cached network time, the local clock when
        ' disabled, a single network attempt that falls back to the local clock, or a second
        ' attempt path. Any successful network read is cached for the whole process.
        If HasInternetTime Then
            thisTime = CachedInternetTime
        ElseIf timeOptions = TimeServerOptions.Disable Then
            thisTime = Now
        ElseIf Not noTimeServer Then
            Dim tvals As New NetworkTimeClient
            Try
                thisTime = tvals.GetNetworkTime(200, 1)
                CachedInternetTime = thisTime
                HasInternetTime = True
            Catch ex As Exception
                Log("Failed to retreive Internet time (200): ", ex, TraceLevel.Warning)
                thisTime = Now
            End Try
        Else
            Dim tvals As New NetworkTimeClient
            Try
                thisTime = tvals.GetNetworkTime(150)
                CachedInternetTime = thisTime
                HasInternetTime = True
            Catch ex As Exception
                Log("Failed to retreive Internet time (150): ", ex, TraceLevel.Warning)
                ' A demo (no InstallKey) gets a further network attempt and fails with
                ' DemoNoInternetDate if that also fails; a full install falls back to the local
                ' clock.
                If (elInstallKey Is Nothing) Then
                    Try
                        thisTime = tvals.GetNetworkTime(500, 5)
                        CachedInternetTime = thisTime
                        HasInternetTime = True
                    Catch ex2 As Exception
                        Log("Failed to retreive Internet time (500): ", ex2, TraceLevel.Warning)
                        ValidationResult = ValidationStatus.DemoNoInternetDate
                        Return Nothing
                    End Try
                Else
                    thisTime = Now
                End If
            End Try
        End If

        Try
            Dim expdatestrs As String
            expdatestr = GetElementText(xlicinfo, "ExpirationDate")
            expdatestrs = GetElementText(xlicinfo, "ExpirationDateS")

            ' Missing expiration with no key is invalid; an expiration with no key means demo;
            ' with an InstallKey the certificate is full whether or not an expiration is present.
            If (expdatestr = "") Then
                If elInstallKey Is Nothing Then
                    Log("Missing expiration date on demo install", TraceLevel.Warning)
                    ValidationResult = ValidationStatus.InvalidCertificate
                    Return Nothing
                End If
            Else
                If elInstallKey Is Nothing Then
                    IsDemoMode = True
                End If
            End If


            Dim instdatestr = GetElementText(xlicinfo, "InstallationDate")
            Dim instdatestrsec = GetElementText(xlicinfo, "InstallationDateS")

            ' GetElementText also returns Nothing for an empty tag, so this catches both a missing
            ' and an empty InstallationDate.
            If (instdatestr Is Nothing) Then
                Log("Missing InstallationDate tag", TraceLevel.Warning)
                Me.ValidationResult = ValidationStatus.InvalidCertificate
                Return Nothing
            ElseIf instdatestrsec <> "" Then
                InstallationDateValue = DateCodec.DecodeDate(instdatestrsec, AppPassword)
            Else
                InstallationDateValue = DateCodec.DecodeDate(instdatestr, AppPassword)
            End If

            Dim certUpdatedDateStr = GetElementText(xlicinfo, "CertificateUpdated")
            If certUpdatedDateStr <> "" Then
                Me.CertificateUpdateDateValue = DateCodec.DecodeDate(certUpdatedDateStr, AppPassword)
            Else
                ' CType(Nothing, DateTime) is the default DateTime, the same value
                ' CertificateUpdateDate reports when no update stamp exists.
                Me.CertificateUpdateDateValue = CType(Nothing, DateTime)
            End If

            If IsDemoMode = True Then
                If expdatestrs <> "" Then
                    Me.ExpirationDateValue = DateCodec.DecodeDate(expdatestrs, AppPassword)
                Else
                    Me.ExpirationDateValue = DateCodec.DecodeDate(expdatestr, AppPassword)
                End If
                ' TimeSpan.Days truncates, so an expiration 2 days and 23 hours away gives
                ' DemoDaysRemaining = 2.
                If thisTime > ExpirationDateValue OrElse IgnoreDemoLimit Then
                    ValidationResult = ValidationStatus.DemoExpired
                    IsDemoExpired = True
                    Return Nothing
                Else
                    If Not IgnoreDemoLimit Then
                        Me.DemoDaysRemainingValue = ExpirationDateValue.Subtract(thisTime).Days
                    End If
                End If
            Else
                ' Full licenses report their installation date as the expiration date.
                Me.ExpirationDateValue = InstallationDateValue
            End If
            Dim sysIDs() As SystemIdentifierInfo
            sysIDs = ParseSystemIdentifiers(xlicinfo)

            Dim sysID As SystemIdentifierInfo
            ' Every identifier must pass length limits (value up to 64, name up to 50) and the
            ' character rules: word characters plus / = +, with hyphen always allowed in names.
            ' For example, the value "AB-12" is rejected unless AllowHyphenInIdentifiers is set.
            For Each sysID In sysIDs
                Dim sidRegex As Text.RegularExpressions.Regex
                If LicenseValidator.AllowHyphenInIdentifiers Then
                    sidRegex = New Text.RegularExpressions.Regex("^(\w|[/=\+-])+$")
                Else
                    sidRegex = New Text.RegularExpressions.Regex("^(\w|[/=\+])+$")
                End If

                Dim sidnameregex As New Text.RegularExpressions.Regex("^(\w|[/=\+-])+$")

                If sysID.Value.Length > 64 OrElse sysID.Name.Length > 50 Then
                    Log("Invalid system identifier format.", TraceLevel.Warning)
                    ValidationResult = ValidationStatus.InvalidCertificate
                    Return Nothing
                End If
                If Not sidnameregex.IsMatch(sysID.Name) OrElse Not sidRegex.IsMatch(sysID.Value) Then
                    Log("SystemIdentifier name or value is not valid.", TraceLevel.Warning)
                    ValidationResult = ValidationStatus.InvalidCertificate
                    Return Nothing
                End If
            Next


            ' The machine comparison is skipped when the NoSystemVerification bit is set or when
            ' the first configured identifier is named DISABLECOMPARE.
            If (verificationMode And VerificationModes.NoSystemVerification) = 0 AndAlso Not SystemIdentifiers(0).Name = "DISABLECOMPARE" Then
                Dim SysIDInfo() As SystemIdentifierInfo
                SysIDInfo = LicenseValidator.ToSystemIdentifierInfos(Me.SystemIdentifiers)

                If Not SystemMatch.CheckInstallationMatch(AppName, _
                  SysIDInfo, sysIDs, MatchAlgorithm, DataEntryTypes.NoEntry) Then
                    ValidationResult = ValidationStatus.IncorrectSystem
                    Return Nothing
                End If
            End If


            ' The whole Doc is passed here, not xlicinfo; the helper finds LicenseInfo itself. A
            ' decode error counts as "no date", which gives -1.
            If (verificationMode And VerificationModes.SkipExpirationDisableCheck) = 0 Then
                If CertificateVersionValue > 1 Then
                    Dim tExpire As DateTime
                    Try
                        tExpire = LicenseValidator.GetSubscriptionExpirationFromCertificate(Doc, Me.AppPassword)
                    Catch ex As Exception
                        Log("Error in GetSubscriptionExpirationFromCertificate: ", ex, TraceLevel.Warning)
                        tExpire = #12:00:00 AM#
                    End Try

                    If tExpire <> #12:00:00 AM# Then
                        If (tExpire < thisTime) Then
                            Me.SubscriptionDaysRemainingValue = 0
                        Else
                            ' CType from Double rounds to the nearest integer, with ties going to
                            ' the even number: 10.6 days gives 11, and 10.5 days gives 10.
                            Me.SubscriptionDaysRemainingValue = CType(tExpire.Subtract(thisTime).TotalDays, Integer)
                        End If
                    Else
                        Me.SubscriptionDaysRemainingValue = -1
                    End If
                End If

                ' In read mode the KD flag is taken from the document's encrypted tag; a missing
                ' tag makes KdValid False.
                Me.ValidateKdTag(Doc, xlicinfo, False, False)
            End If

            'Retrieve information from the LicenseInfo tag into the object
            Dim xGUID As XmlElement = CType(xlicinfo.GetElementsByTagName("UniqueInstallation").Item(0), XmlElement)
            InstallationGuid = GetElementText(xGUID, "GUID")
            Me.StoredRuntimeKey = GetElementText(xGUID, "RuntimeKey")

            Dim itemnode As XmlNodeList
            itemnode = xlicinfo.GetElementsByTagName("CustomInformation")
            If (Not itemnode Is Nothing AndAlso itemnode.Count = 1) Then
                Dim xdataitem As XmlElement
                Dim _key As String
                Dim _value As String
                ' Custom items are merged into any existing dictionary and existing keys are kept.
                ' An Item without a Name attribute throws and is reported as InvalidCertificate.
                For Each xdataitem In itemnode(0).ChildNodes
                    _key = System.Xml.XmlConvert.DecodeName(xdataitem.Attributes("Name").Value)
                    _value = System.Xml.XmlConvert.DecodeName(xdataitem.FirstChild.Value)
                    If (CustomDataValues Is Nothing) Then
                        CustomDataValues = New System.Collections.Specialized.StringDictionary
                    End If
                    If (Not CustomDataValues.ContainsKey(_key)) Then
                        CustomDataValues.Add(_key, _value)
                    End If
                Next
            End If
            Return xlicinfo

        Catch ioe As Exception
            Log("Exception during verification: ", ioe, TraceLevel.Warning)
            ValidationResult = ValidationStatus.InvalidCertificate
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' With addCert False it only reads the KD tag; with addCert True it creates or replaces the
    ''' tag's text with a new encrypted block that carries kdValidFlag. Both modes update IsKdValid
    ''' to match their return value.
    ''' </summary>
    Protected Friend Function ValidateKdTag(ByVal cert As XmlDocument, _
            ByVal licenseInfo As XmlElement, ByVal addCert As Boolean, _
            ByVal kdValidFlag As Boolean) As Boolean
        Dim kdnodes As XmlNodeList = licenseInfo.GetElementsByTagName("KD")
        If kdnodes Is Nothing OrElse kdnodes.Count = 0 Then
            If Not addCert Then
                Me.IsKdValid = False
                Return False
            End If
            Dim kdnt As XmlNode = cert.CreateElement("KD")
            kdnt.AppendChild(CreateCertificateTextNode(cert, kdValidFlag))
            licenseInfo.AppendChild(kdnt)
            Me.IsKdValid = kdValidFlag
            Return kdValidFlag
        Else
            Dim kdnt As XmlNode = kdnodes.Item(0)
            Try
                'Determine the current state of the tag from the doc, not from the variable
                If Not addCert Then 'Return whether the first decrypted byte of the KD value is nonzero.
                    Dim kdstr As String = kdnt.FirstChild.Value
                    Dim kdc() As Byte = LicenseCrypto2.Decrypt( _
                        Convert.FromBase64String(kdstr), _
                        LicenseCrypto2.HashToKey(AppPassword), Nothing)
                    If kdc(0) <> 0 Then
                        Me.IsKdValid = True
                        Return True
                    End If
                    Me.IsKdValid = False
                    Return False
                End If

                kdnt.ReplaceChild(CreateCertificateTextNode(cert, kdValidFlag), kdnt.FirstChild)
                Me.IsKdValid = kdValidFlag
                Return kdValidFlag
            Catch badkd As Exception
                Log("KD Tag is not valid: ", badkd, TraceLevel.Warning)
                ' A corrupt KD tag marks the last validation as InvalidCertificate, even though
                ' the caller receives only False.
                Me.ValidationResult = ValidationStatus.InvalidCertificate
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Builds a 16-byte block of random bytes with the flag in byte 0, encrypted with a key derived
    ''' from AppPassword, so two tags with the same flag still differ.
    ''' </summary>
    Private Function CreateCertificateTextNode(ByVal cert As XmlDocument, ByVal kdValidFlag As Boolean) As XmlNode
        ' The first decrypted byte marks the flag, all other bytes are random.
        Dim cb(15) As Byte
        Dim r As New System.Security.Cryptography.RNGCryptoServiceProvider
        r.GetBytes(cb)
        ' CByte(True) is 255 and CByte(False) is 0, which matches the nonzero test used when
        ' reading.
        cb(0) = CByte(kdValidFlag)
        Dim s As String = Convert.ToBase64String(LicenseCrypto2.Encrypt(cb, LicenseCrypto2.HashToKey(AppPassword), Nothing))
        Return cert.CreateTextNode(s)

    End Function

    ''' <summary>
    ''' Returns the first LicenseInfo element. If there is none, it returns the first Object element
    ''' whose Id attribute is "LicenseInfoId" (the Object element itself, not a child); otherwise it
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function FindLicenseInfoElement(ByVal doc As XmlDocument) As XmlElement
        If doc Is Nothing Then
            Return Nothing
        End If

        Dim licenseInfoElement As XmlElement = Nothing

        Dim nodes = doc.GetElementsByTagName("LicenseInfo")
        If nodes IsNot Nothing AndAlso nodes.Count <> 0 Then
            Return TryCast(nodes.Item(0), XmlElement)
        End If

        nodes = doc.GetElementsByTagName("Object")
        If nodes Is Nothing OrElse nodes.Count = 0 Then
            Return Nothing
        End If

        For Each n As XmlNode In nodes
            Dim idAttribute As XmlAttribute = n.Attributes("Id")
            If idAttribute IsNot Nothing AndAlso idAttribute.Value = "LicenseInfoId" Then
                licenseInfoElement = TryCast(n, XmlElement)
                Exit For
            End If
        Next

        Return licenseInfoElement
    End Function

    Protected Sub Log(ByVal logString As String, _
        ByVal logLevel As Diagnostics.TraceLevel)
        ' Forwards with no exception, so only the message line is recorded.
        Log(logString, Nothing, logLevel)
    End Sub
    ''' <summary>
    ''' Each entry holds the localized message followed by CRLF, then " - " plus the exception
    ''' message and the inner exception message when present. Entries above CurrentLogLevel are
    ''' dropped, and any error while logging is swallowed so logging never interrupts validation.
    ''' </summary>
    Protected Sub Log(ByVal logString As String, _
        ByVal exception As Exception, _
        ByVal logLevel As Diagnostics.TraceLevel)
        Try
            If (Me.DiagnosticLog Is Nothing) Then
                Me.DiagnosticLog = New List(Of DiagnosticLogEntry)
            End If
            If (CurrentLogLevel >= logLevel) Then
                Dim _sb As New Text.StringBuilder
                logString = MachineLicenseException.GetLocalizedString(logString)
                _sb.Append(logString)
                _sb.Append(vbCrLf)
                If Not exception Is Nothing Then
                    _sb.Append(" - " & exception.Message)
                    _sb.Append(vbCrLf)
                End If
                If (Not exception Is Nothing AndAlso Not exception.InnerException Is Nothing) Then
                    _sb.Append(" - Inner exception: " & exception.InnerException.Message)
                    _sb.Append(vbCrLf)
                End If
                Me.DiagnosticLog.Add(New DiagnosticLogEntry(_sb.ToString))
            End If
        Catch
            'Errors in trace log are to be ignored.
        End Try
    End Sub

End Class
