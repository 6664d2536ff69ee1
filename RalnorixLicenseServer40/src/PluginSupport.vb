' Carries the context of one license operation to a plugin through IPluginSupport: a product being
' produced, an installation being deactivated, or a remote plugin call. Each of the three
' constructors sets the installation type and copies the connection settings from a LicenseStore.
' Metadata dictionaries keyed by the installation code or by the unique install GUID are read from
' the database on first access and kept in fields. SaveServerMetadata writes back whichever server
' dictionaries were loaded, and BuildPluginSupportXml serializes the identity fields plus any
' loaded metadata. CertificateVerificationSnapshot freezes a verified ClientLicense's results so
' they can be exposed as ExternalClientCertificateInfo.
Imports Ralnorix.Dls
Imports System.Xml.Linq
Imports Ralnorix.Dls.Interfaces40

''' <summary>
''' One instance serves one operation, and its metadata caches live only as long as the instance, so
''' a fresh instance always rereads from the database.
''' </summary>
Friend Class LicensePluginSupport
    Implements IPluginSupport


    'This shares information between the plugin in development
    'and the actual output routine associated with it.
    Private _applicationName As String
    ''' <summary>
    ''' Key for turning code GUIDs into installation code text and back, in the constructors,
    ''' CodeGUIDToInstallCode and InstallCodeToCodeGUID.
    ''' </summary>
    Private _applicationPassword As String
    Private _codeUsage As Integer
    ''' <summary>
    ''' Stays Nothing when no installation code is known; the produce constructor then picks
    ''' UniqueCode, and the install code metadata getters return Nothing without touching the
    ''' database.
    ''' </summary>
    Private _installationCode As String = Nothing
    Private _installCodeGuid As String = Nothing
    Private _installationType As Ralnorix.Dls.InstallationTypeEnum
    Private _connectionString As String
    Private _connectionType As ConnectionKind
    Private _uniqueInstallGuid As String
    ''' <summary>
    ''' These four dictionaries are caches, where Nothing means not yet loaded. Each getter passes
    ''' both fields of its pair (install code or unique GUID) to LoadServerMetaData and then returns
    ''' its own field, so the code relies on the load setting both.
    ''' </summary>
    Private _installCodeServerData As IDictionary = Nothing
    Private _uniqueCodeServerData As IDictionary = Nothing
    Private _installCodePluginData As IDictionary = Nothing
    Private _uniqueCodePluginData As IDictionary = Nothing
    ''' <summary>
    ''' Set only through SetMatchedGuids; otherwise they stay Nothing.
    ''' </summary>
    Private _demoMatchedGuid, _installMatchedGuid As String
    Private _pluginObjectName As String = Nothing
    Private _customData As System.Collections.Specialized.StringDictionary = Nothing
    Private _extraInstallData As System.Collections.IDictionary = Nothing
    Private _externalCommandOrGuid As String = Nothing
    Private _commandParameters As System.Collections.IDictionary = Nothing

    ''' <summary>
    ''' Filled by the produce constructor, parsed from the signed document by the remote
    ''' constructor, or replaced by the CertificateSystemIds setter.
    ''' </summary>
    Private _systemIds() As Ralnorix.Dls.SystemIdentifierInfo = Nothing
    ''' <summary>
    ''' Holds the SigningResults value as an Integer; it stays 0 for the deactivate and remote
    ''' constructors.
    ''' </summary>
    Private _signingResults As Integer = 0
    ''' <summary>
    ''' Only the CertificateSystemIds setter sets this flag, and nothing here clears it; Friend lets
    ''' code elsewhere in the assembly see that a plugin replaced the identifiers.
    ''' </summary>
    Friend _certificateSystemIdsChanged As Boolean = False


    ''' <summary>
    ''' Assigned only by the remote constructor when it is given a document, so it is Nothing in
    ''' every other case.
    ''' </summary>
    Private _certificateInfo As CertificateVerificationSnapshot

    ''' <summary>
    ''' Builds a pluginsupport element with application, installcode, uniqueinstallguid and
    ''' pluginobject children, followed by one element for each metadata cache already loaded. For
    ''' example, if only the install code server data was read, the result has the four text
    ''' children plus a single InstallCodeServerData element.
    ''' </summary>
    Function BuildPluginSupportXml() As XElement
        ' An empty namespace keeps every element name unqualified.
        Dim ns As XNamespace = ""
        Const PluginSupportElement As String = "pluginsupport"
        Const ApplicationElement As String = "application"
        Const InstallCodeElement As String = "installcode"
        Const UniqueInstallGUIDElement As String = "uniqueinstallguid"
        Const PluginObjectElement As String = "pluginobject"
        Dim re, ret As XElement
        re = New XElement(ns.GetName(PluginSupportElement))
        With re
            ret = New XElement(ns.GetName(ApplicationElement))
            ' A Nothing string adds no content, so a missing value yields an empty element rather
            ' than no element.
            ret.Add(_applicationName)
            .Add(ret)

            ret = New XElement(ns.GetName(InstallCodeElement))
            ret.Add(_installationCode)
            .Add(ret)

            ret = New XElement(ns.GetName(UniqueInstallGUIDElement))
            ret.Add(_uniqueInstallGuid)
            .Add(ret)

            ret = New XElement(ns.GetName(PluginObjectElement))
            ret.Add(_pluginObjectName)
            .Add(ret)


            'Build metadata in XML format
            .Add(If(_installCodeServerData Is Nothing, Nothing, MetadataXmlConverter.ToXElement(_installCodeServerData, "InstallCodeServerData")))
            ' When a cache is Nothing the If yields Nothing, which XContainer.Add ignores, so
            ' metadata that was never loaded leaves no element at all.
            .Add(If(_uniqueCodeServerData Is Nothing, Nothing, MetadataXmlConverter.ToXElement(_uniqueCodeServerData, "UniqueCodeServerData")))
            .Add(If(_installCodePluginData Is Nothing, Nothing, MetadataXmlConverter.ToXElement(_installCodePluginData, "InstallCodePluginData")))
            .Add(If(_uniqueCodePluginData Is Nothing, Nothing, MetadataXmlConverter.ToXElement(_uniqueCodePluginData, "UniqueCodePluginData")))
        End With
        Return re

    End Function

    'Used for the Produce routine
    Sub New(ByVal appInfo As LicenseCertificate2, ByVal dbs As LicenseStore, ByVal codeUsage As Integer, ByVal ensureInstallCode As Boolean, ByVal UniqueInstallGUID As String, ByVal signing As SigningResults, ByVal systemIds As SystemIdentifierInfo())
        ' Produce path: takes its identity from the certificate and the database, the supplied
        ' usage count, signing outcome and system identifiers; command parameters stay Nothing.
        _applicationName = appInfo.ApplicationName
        _applicationPassword = appInfo.ApplicationPassword
        _codeUsage = codeUsage
        If appInfo.LicenseKeyInstance IsNot Nothing Then
            ' Indexing the key instance with the application password yields the installation code
            ' text; the GUID is kept as well so that SaveServerMetadata can pass it along.
            _installationCode = appInfo.LicenseKeyInstance(_applicationPassword)
            _installCodeGuid = appInfo.LicenseKeyInstance.Guid
        End If
        ' ensureInstallCode wins outright and gives EnsureInstallCode. Otherwise a certificate
        ' without a key instance leaves _installationCode Nothing and gives UniqueCode, while one
        ' with a key gives InstallationCode.
        If ensureInstallCode Then _installationType = Dls.InstallationTypeEnum.EnsureInstallCode Else _installationType = If(_installationCode Is Nothing, Dls.InstallationTypeEnum.UniqueCode, Dls.InstallationTypeEnum.InstallationCode)
        _connectionString = dbs.ConnectionString
        _connectionType = dbs.ConnectionType
        _uniqueInstallGuid = UniqueInstallGUID
        _extraInstallData = appInfo.ExtraInstallData
        _customData = appInfo.CustomDataSnapshot
        ' Stored as its numeric value so SystemSigningResults can return it as an Integer.
        _signingResults = CInt(signing)
        _systemIds = systemIds
    End Sub

    'Used for the Deactivate routine
    Sub New(ByVal dbs As LicenseStore, ByVal appname As String, ByVal pluginCommand As String, ByVal InstallCode As String, ByVal UniqueInstallGUID As String, ByVal Parameters As System.Collections.IDictionary)
        ' Deactivate path: the code GUID is looked up in the database from the application name
        ' and code text. Usage count, custom data and system identifiers keep their defaults.
        _externalCommandOrGuid = pluginCommand
        _installationCode = InstallCode
        _installCodeGuid = dbs.GetInstallCode(appname, InstallCode)
        _uniqueInstallGuid = UniqueInstallGUID
        _commandParameters = Parameters
        _applicationName = appname
        _applicationPassword = dbs.GetApplicationPassword(appname)
        _installationType = Dls.InstallationTypeEnum.DeactivateInstall
        _connectionString = dbs.ConnectionString
        _connectionType = dbs.ConnectionType
    End Sub

    'Used for remote plugin calls
    Sub New(ByVal dbs As LicenseStore, ByVal appname As String, ByVal doc As System.Xml.XmlDocument, ByVal DirectGUID As String, ByVal Parameters As System.Collections.IDictionary)
        ' The application data is read even when doc is Nothing, but the SignatureKey row is used
        ' only when a document is verified; Rows(0) throws if the application has no row.
        Dim ds As DataSet = dbs.GetApplicationData(appname)

        _applicationPassword = dbs.GetApplicationPassword(appname)
        _applicationName = appname
        _installationType = Dls.InstallationTypeEnum.DirectExecution
        _connectionString = dbs.ConnectionString
        _connectionType = dbs.ConnectionType
        _commandParameters = Parameters
        _externalCommandOrGuid = DirectGUID

        If doc IsNot Nothing Then
            Dim cl As ClientLicense

            Try
                ' The license is built from the stored signature key, so verification checks the
                ' document against this application's key.
                cl = New ClientLicense(appname, _applicationPassword, CStr(ds.Tables(0).Rows(0).Item("SignatureKey")))
                ' The two mode flags are combined with Or so that both apply together.
                cl.VerificationMode = VerificationModes.LocalOnly Or VerificationModes.NoSystemVerification

                Dim status As ValidationStatus = cl.VerifyLicense(False, doc)

                ' Only these two statuses stop the call; any other status, such as a demo or
                ' expired license, continues, and the plugin can inspect it through
                ' ExternalClientCertificateInfo.
                Select Case status
                    Case ValidationStatus.InvalidCertificate, ValidationStatus.SignatureVerificationError
                        Throw New Exception("Remote plugin call blocked. Certificate validation status: " & cl.GetResultDescription(status))
                End Select

                ' The unique GUID comes from the verified certificate rather than from the caller.
                _uniqueInstallGuid = cl.InstallationSerial

                'get the install code either from the certificate or from the database.
                Dim installkey As String

                ' In VB a Nothing string compares equal to "", so both a missing and an empty
                ' InstallKey skip the block and leave the install code fields Nothing.
                installkey = LicenseValidator.GetElementTextFromDocument(doc, "InstallKey")

                If installkey <> "" Then
                    ' A malformed GUID makes New Guid throw, and that exception leaves the
                    ' constructor through the rethrow below.
                    Dim installCodeFromKey As New InstallationCode2(New Guid(installkey))
                    _installationCode = installCodeFromKey(_applicationPassword)
                    _installCodeGuid = installkey
                End If

                'Get the system identifier information from the signature
                _systemIds = LicenseValidator.ParseSystemIdentifiers(LicenseValidator.FindLicenseInfoElement(doc))
                'Get the client certificate information from the signature
                _certificateInfo = New CertificateVerificationSnapshot(cl)

            Catch ex As Exception

                ' Rethrowing means no instance is created when verification or parsing fails.
                Throw ex
            End Try
        End If


    End Sub

    ''' <summary>
    ''' This is the only way to set the two matched GUIDs, and both are replaced together.
    ''' </summary>
    Friend Sub SetMatchedGuids(ByVal installMatched As String, ByVal demoMatched As String)
        _installMatchedGuid = installMatched
        _demoMatchedGuid = demoMatched
    End Sub


    ''' <summary>
    ''' Also the extension name under which metadata is loaded and saved, so it must be set before
    ''' the metadata getters or SaveServerMetadata are used.
    ''' </summary>
    Public Property PluginObjectName() As String
        Get
            Return _pluginObjectName
        End Get
        Set(ByVal value As String)
            _pluginObjectName = value
        End Set
    End Property


    ''' <summary>
    ''' Exposes the same field to plugins as read-only through the interface, while PluginObjectName
    ''' stays writable for code in this assembly.
    ''' </summary>
    Private ReadOnly Property CurrentPluginObjectName() As String Implements IPluginSupport.CurrentPluginObjectName
        Get
            Return _pluginObjectName
        End Get
    End Property

    ReadOnly Property ApplicationName() As String Implements IPluginSupport.ApplicationName
        Get
            Return _applicationName
        End Get
    End Property


    ''' <summary>
    ''' Generates an Installation Code from the specified Install GUID
    ''' </summary>
    ''' <param name="GUID">A code GUID. This must be present in the database in order to be processed</param>
    ''' <returns>The code GUID formatted as a install code, if the code GUID exists. Otherwise, returns nothing</returns>
    Function CodeGUIDToInstallCode(ByVal GUID As String) As String Implements IPluginSupport.CodeGUIDToInstallCode
        ' No database is consulted: the result depends only on the GUID and the application
        ' password, and any failure, such as a malformed or Nothing GUID, returns Nothing.
        Try
            Dim codeGuid As New Guid(GUID)
            Dim code As New InstallationCode2(codeGuid)
            Return code(_applicationPassword)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Generates an Install GUID from the specified Installation Code
    ''' </summary>
    ''' <param name="installcode">The Installation Code to convert</param>
    ''' <returns>The Code GUID corresponding to the specified Installation Code, if it is present in the database. 
    ''' Returns nothing if the Installation Code cannot be found.</returns>
    Function InstallCodeToCodeGUID(ByVal installcode As String) As String Implements IPluginSupport.InstallCodeToCodeGUID
        Try
            ' The reverse of CodeGUIDToInstallCode; code text that cannot be parsed with this
            ' password returns Nothing instead of throwing.
            Dim code As New InstallationCode2(installcode, _applicationPassword)
            Return code.Guid
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ReadOnly Property CodeUsage() As Integer Implements IPluginSupport.CodeUsage
        Get
            ' Nonzero only when set by the produce constructor; the other constructors leave it 0.
            Return _codeUsage
        End Get
    End Property

    ReadOnly Property DemoMatchedUniqueInstallGUID() As String Implements IPluginSupport.DemoMatchedUniqueInstallGUID
        Get
            Return _demoMatchedGuid
        End Get
    End Property

    ReadOnly Property InstallMatchedUniuqeInstallGUID() As String Implements IPluginSupport.InstallMatchedUniuqeInstallGUID
        Get
            Return _installMatchedGuid
        End Get
    End Property

    ReadOnly Property CustomData() As System.Collections.Specialized.StringDictionary Implements IPluginSupport.CustomData
        Get
            Return _customData
        End Get
    End Property


    ReadOnly Property InstallationCode() As String Implements IPluginSupport.InstallationCode
        Get
            Return _installationCode
        End Get
    End Property


    ReadOnly Property InstallationType() As InstallationTypeEnum Implements IPluginSupport.InstallationType
        Get
            Return _installationType
        End Get
    End Property

    ''' <summary>
    ''' Will be non-zero if a call is made on SystemVerificationNeeded
    ''' </summary>
    ReadOnly Property SystemSigningResults() As Integer Implements IPluginSupport.SystemSigningResults
        Get
            ' Reports the value captured by the produce constructor and is 0 otherwise.
            Return _signingResults
        End Get
    End Property

    ReadOnly Property InstallCodePluginMetadata() As IDictionary Implements IPluginSupport.InstallCodePluginMetadata
        Get
            'first check the cache in case it has already been set
            If _installCodePluginData IsNot Nothing Then Return _installCodePluginData 'Cache the value


            ' Without an installation code there is no key to load by, so Nothing is returned and
            ' nothing is cached.
            If _installationCode Is Nothing Then Return Nothing

            ' Each load opens its own connection, and the Finally disposes the ServerMetadata
            ' whether or not the load throws.
            With New ServerMetadata(New DatabaseHelper(DatabaseHelper.CreateConnection(_connectionString, _connectionType), _connectionType))
                Try
                    ' Reading creates the extension as SaveServerMetadata does, so the id is never
                    ' negative (which LoadServerMetaData would take as every extension).
                    Dim id As Integer = .GetOrCreateExtension(PluginObjectName, True)
                    ' If the load leaves this field Nothing, the next read goes to the database
                    ' again.
                    .LoadServerMetaData(id, _applicationName, _installationCode, _installCodeServerData, _installCodePluginData)
                Catch ex As Exception
                    Throw ex
                Finally
                    .Dispose()
                End Try
            End With

            Return _installCodePluginData
        End Get
    End Property

    ReadOnly Property InstallCodeServerMetadata() As IDictionary Implements IPluginSupport.InstallCodeServerMetadata
        Get
            ' Loads the same pair as InstallCodePluginMetadata, so whichever of the two is read
            ' first usually fills the cache for both.
            If _installCodeServerData IsNot Nothing Then Return _installCodeServerData

            If _installationCode Is Nothing Then Return Nothing

            With New ServerMetadata(New DatabaseHelper(DatabaseHelper.CreateConnection(_connectionString, _connectionType), _connectionType))
                Try
                    Dim id As Integer = .GetOrCreateExtension(PluginObjectName, True)
                    .LoadServerMetaData(id, _applicationName, _installationCode, _installCodeServerData, _installCodePluginData)
                Catch ex As Exception
                    Throw ex
                Finally
                    .Dispose()
                End Try
            End With

            Return _installCodeServerData
        End Get
    End Property

    ReadOnly Property UniqueCodePluginMetadata() As IDictionary Implements IPluginSupport.UniqueCodePluginMetadata
        Get
            'first check the cache in case it has already been set
            If _uniqueCodePluginData IsNot Nothing Then Return _uniqueCodePluginData 'Cache the value


            ' Keyed by the unique install GUID, which is Nothing, for example, for a remote call
            ' made without a document.
            If _uniqueInstallGuid Is Nothing Then Return Nothing

            With New ServerMetadata(New DatabaseHelper(DatabaseHelper.CreateConnection(_connectionString, _connectionType), _connectionType))
                Try
                    ' Because the extension is created if absent, even a read can add an extension
                    ' row for a new plugin object name.
                    Dim id As Integer = .GetOrCreateExtension(PluginObjectName, True)
                    .LoadServerMetaData(id, _applicationName, _uniqueInstallGuid, _uniqueCodeServerData, _uniqueCodePluginData)
                Catch ex As Exception
                    Throw ex
                Finally
                    .Dispose()
                End Try
            End With

            Return _uniqueCodePluginData
        End Get
    End Property

    ReadOnly Property UniqueCodeServerMetadata() As IDictionary Implements IPluginSupport.UniqueCodeServerMetadata
        Get
            'first check the cache in case it has already been set
            If _uniqueCodeServerData IsNot Nothing Then Return _uniqueCodeServerData

            ' With no unique GUID there is nothing to look up, so Nothing is returned.
            If _uniqueInstallGuid Is Nothing Then Return Nothing

            With New ServerMetadata(New DatabaseHelper(DatabaseHelper.CreateConnection(_connectionString, _connectionType), _connectionType))
                Try
                    Dim id As Integer = .GetOrCreateExtension(PluginObjectName, True)
                    ' Shares the database call with UniqueCodePluginMetadata; a later read of
                    ' either returns the cached field.
                    .LoadServerMetaData(id, _applicationName, _uniqueInstallGuid, _uniqueCodeServerData, _uniqueCodePluginData)
                Catch ex As Exception
                    Throw ex
                Finally
                    .Dispose()
                End Try
            End With

            Return _uniqueCodeServerData
        End Get
    End Property

    ReadOnly Property UniqueInstallGUID() As String Implements IPluginSupport.UniqueInstallGUID
        Get
            Return _uniqueInstallGuid
        End Get
    End Property

    ReadOnly Property ExtraInstallData() As IDictionary Implements IPluginSupport.ExtraInstallData
        Get
            Return _extraInstallData
        End Get
    End Property

    ''' <summary>
    ''' Saves changes to dictionary entries
    ''' </summary>
    Sub SaveServerMetadata()
        ' Unique GUID entries are saved first, then installation code entries, and one
        ' ServerMetadata is opened at most once for both. A pair is saved only if its server
        ' dictionary was loaded; if both were, a single connection handles two saves. If the first
        ' save throws, the second is skipped.
        Dim PlugId As Integer
        Dim dbs As ServerMetadata = Nothing
        Try
            'update the unique code entries
            'first open the plugin database
            If _uniqueCodeServerData IsNot Nothing Then
                dbs = New ServerMetadata(New DatabaseHelper(DatabaseHelper.CreateConnection(_connectionString, _connectionType), _connectionType))
                PlugId = dbs.GetOrCreateExtension(PluginObjectName, True)

                'Update the unique code
                dbs.SaveServerMetaData(PlugId, _applicationName, _uniqueInstallGuid, _uniqueCodeServerData, _uniqueCodePluginData, Nothing)
            End If

            If _installCodeServerData IsNot Nothing Then
                ' When only the install code data was loaded, the connection and extension id are
                ' created here; otherwise the PlugId from the first block is reused.
                If dbs Is Nothing Then
                    dbs = New ServerMetadata(New DatabaseHelper(DatabaseHelper.CreateConnection(_connectionString, _connectionType), _connectionType))
                    PlugId = dbs.GetOrCreateExtension(PluginObjectName, True)
                End If

                'Update the install code
                dbs.SaveServerMetaData(PlugId, _applicationName, _installationCode, _installCodeServerData, _installCodePluginData, _installCodeGuid)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs on success and on failure, so the connection never outlives the call.
            If dbs IsNot Nothing Then dbs.Dispose()
        End Try


    End Sub


    ReadOnly Property CommandParameters() As IDictionary Implements IPluginSupport.CommandParameters
        Get
            ' Set only by the deactivate and remote constructors; Nothing for produce.
            Return _commandParameters
        End Get
    End Property


    Property CertificateSystemIds() As SystemIdentifierInfo() Implements IPluginSupport.CertificateSystemIds
        Get
            ' Each item is copied into a new array, so changes a plugin makes to the returned
            ' objects or array never reach _systemIds.
            If _systemIds Is Nothing Then Return Nothing
            Dim sc As New List(Of SystemIdentifierInfo)
            Dim si As SystemIdentifierInfo
            For Each si In _systemIds
                'We set up new SystemIdentifierInfo objects because otherwise this value could affect
                'what was produced in the certificate.
                sc.Add(New SystemIdentifierInfo(si.Name, si.Value))
            Next
            Return sc.ToArray

        End Get
        Set(ByVal value As SystemIdentifierInfo())
            'When the CertfifcateSystemIds are set, we also tell each disabled system identifier
            'to go ahead and write it's own value. The assumption is hat if a plugin overrides
            'CertificateSystemIds, it also disables all system IDs being read in the post-verification step.
            If value Is Nothing OrElse value.Count = 0 Then Throw New ArgumentNullException("CertificateSystemIds", "You may not remove all system identifiers from a certificate")
            ' Each name and value pair must pass ValidateLicenseName first; if one throws,
            ' _systemIds keeps its old value because the assignment comes after the loop. The
            ' passed array itself is stored, not a copy.
            For Each sysid As SystemIdentifierInfo In value
                LicensePathResolver.ValidateLicenseName(sysid.Name, sysid.Value)
            Next

            _systemIds = value
            ' Lets the caller detect that the plugin replaced the identifiers.
            _certificateSystemIdsChanged = True
        End Set
    End Property

    ''' <summary>
    ''' Nothing unless the remote constructor verified a document.
    ''' </summary>
    ReadOnly Property ExternalClientCertificateInfo() As ICertificateVerificationResults Implements IPluginSupport.ExternalClientCertificateInfo
        Get
            Return _certificateInfo
        End Get
    End Property

    ReadOnly Property ExternalPluginCommandOrGUID() As String Implements IPluginSupport.ExternalPluginCommandOrGUID
        Get
            Return _externalCommandOrGuid
        End Get
    End Property


    Function ExternalCertificateIDValidation(ByVal ExternalCertificateValidationInfo As String) As Boolean Implements IPluginSupport.ExternalCertificateIDValidation
        ' Returns False when no identifiers are known or the input is Nothing.
        If _systemIds Is Nothing OrElse ExternalCertificateValidationInfo Is Nothing Then Return False

        Dim vals As New List(Of String)
        ' Collects only the values, so identifiers that differ by name but share a value count
        ' once for matching purposes. For example, identifiers with values A and B produce the
        ' list {A, B}.
        For Each check As SystemIdentifierInfo In _systemIds
            vals.Add(check.Value)
        Next

        ' Returns whatever ContainsAnyValue answers for the input and the collected values.
        Return SystemIdentifierBase.ContainsAnyValue(ExternalCertificateValidationInfo, vals.ToArray)

    End Function


    Public Function EncryptServerData(ByVal encryptkey As String, ByVal iv() As Byte, ByVal serverdatastring As String) As Byte() Implements IPluginSupport.EncryptServerData
        ' Delegates to ClientLicense with the same key, IV and text.
        Return ClientLicense.EncryptServerDataCore(encryptkey, iv, serverdatastring)
    End Function

    Public Function GetEncryptedServerData(ByVal encryptkey As String, ByVal iv() As Byte, ByVal data As String) As String Implements IPluginSupport.GetEncryptedServerData
        ' Calls DecryptServerData, the counterpart of EncryptServerDataCore, with the same key and
        ' IV.
        Return ClientLicense.DecryptServerData(encryptkey, iv, data)
    End Function

End Class

''' <summary>
''' Copies every result when constructed, so the values stay fixed even if the ClientLicense changes
''' or is reused later.
''' </summary>
Friend Class CertificateVerificationSnapshot
    Implements ICertificateVerificationResults

    Private _certificate As System.Xml.XmlDocument
    Private _deferredLicense As Boolean
    Private _demoDaysRemaining As Integer
    Private _demoVersion As Boolean
    Private _expirationDate As Date
    Private _installationDate As Date
    Private _installationSerial As String
    Private _keyDisabled As Boolean
    Private _licensed As Boolean
    Private _serverData As String
    Private _serverMetaData As System.Collections.IDictionary
    Private _subscriptionDaysRemaining As Integer
    Private _certificateUpdateDate As Date
    Private _certificateVersion As Integer

    Sub New(ByVal license As ClientLicense)
        ' XmlNode.Clone makes a deep copy, so later edits to the license's document do not reach
        ' this snapshot.
        _certificate = license.Certificate.Clone
        _deferredLicense = license.DeferredLicense
        _demoDaysRemaining = license.DemoDaysRemaining
        _demoVersion = license.DemoVersion
        _expirationDate = license.ExpirationDate
        _installationDate = license.InstallationDate
        _installationSerial = license.InstallationSerial
        _keyDisabled = license.KeyDisabled
        _licensed = license.Licensed
        _serverData = license.ServerData
        _serverMetaData = license.ServerMetaData
        _subscriptionDaysRemaining = license.SubscriptionDaysRemaining
        _certificateUpdateDate = license.CertificateUpdateDate
        _certificateVersion = license.CertificateVersion
    End Sub

    ReadOnly Property Certificate() As System.Xml.XmlDocument Implements ICertificateVerificationResults.Certificate
        Get
            ' Returns the cloned document itself, so a caller's edits change the snapshot's copy
            ' for every later reader.
            Return _certificate
        End Get
    End Property


    ReadOnly Property DeferredLicense() As Boolean Implements ICertificateVerificationResults.DeferredLicense
        Get
            Return _deferredLicense
        End Get
    End Property

    ReadOnly Property DemoDaysRemaining() As Integer Implements ICertificateVerificationResults.DemoDaysRemaining
        Get
            Return _demoDaysRemaining
        End Get
    End Property

    ReadOnly Property DemoVersion() As Boolean Implements ICertificateVerificationResults.DemoVersion
        Get
            Return _demoVersion
        End Get
    End Property


    ReadOnly Property ExpirationDate() As Date Implements ICertificateVerificationResults.ExpirationDate
        Get
            Return _expirationDate
        End Get
    End Property


    ReadOnly Property InstallationDate() As Date Implements ICertificateVerificationResults.InstallationDate
        Get
            Return _installationDate
        End Get
    End Property


    ReadOnly Property KeyDisabled() As Boolean Implements ICertificateVerificationResults.KeyDisabled
        Get
            Return _keyDisabled
        End Get
    End Property

    ReadOnly Property Licensed() As Boolean Implements ICertificateVerificationResults.Licensed
        Get
            Return _licensed
        End Get
    End Property

    ReadOnly Property ServerData() As String Implements ICertificateVerificationResults.ServerData
        Get
            Return _serverData
        End Get
    End Property

    ReadOnly Property ServerMetaData() As System.Collections.IDictionary Implements ICertificateVerificationResults.ServerMetaData
        Get
            Return _serverMetaData
        End Get
    End Property


    ReadOnly Property SubscriptionDaysRemaining() As Integer Implements ICertificateVerificationResults.SubscriptionDaysRemaining
        Get
            Return _subscriptionDaysRemaining
        End Get
    End Property


    ReadOnly Property CertificateUpdateDate() As Date Implements ICertificateVerificationResults.CertificateUpdateDate
        Get
            Return _certificateUpdateDate
        End Get
    End Property


    ReadOnly Property CertificateVersion() As Integer Implements ICertificateVerificationResults.CertificateVersion
        Get
            Return _certificateVersion
        End Get
    End Property

End Class
