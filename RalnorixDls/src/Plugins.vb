Imports System.Security.Principal

''' <summary>
''' The license server's management surface, implemented by ServiceSupport and handed to plug-ins.
''' </summary>
Public Interface IManagement
    Function AdditionalDiagnostics() As Boolean
    Function ServerDiagnostics(ByVal Request As String) As String
    Function GetApplicationList() As DataSet
    Function GetApplicationResX(ByVal appname As String, ByVal ServerUrl As String) As Byte()
    ''' <summary>
    ''' defaultcomparealgorithm takes a BuiltInMatchAlgorithms value (originalloose 0, newdefault 1,
    ''' tight 2), whose order follows the DefaultCompareAlgorithm column. The other arguments line
    ''' up with the Application columns that GetApplicationListQuery reads: WarningCount,
    ''' BlockCount, DemoExpirationDays, ApplicationPassword and SubscriptionExpirationDays.
    ''' </summary>
    Sub CreateNewApplication(ByVal appname As String, ByVal appdescription As String, ByVal warningcount As Integer, ByVal blockcount As Integer, ByVal demoexpiration As Integer, ByVal password As String, ByVal subscriptionexpiration As Integer, ByVal defaultcomparealgorithm As BuiltInMatchAlgorithms)
    Function GetApplicationInfo(ByVal appname As String) As DataSet
    Sub CreateOrVerifyDatabase()
    Function GetNewInstallCodes(ByVal appname As String, ByVal codecount As Integer) As String()
    Function GetExistingInstallCodes(ByVal appname As String, ByVal filter As String) As DataSet
    ''' <summary>
    ''' Unlike GetExistingInstallCodes, this returns a plain string array rather than a DataSet. It
    ''' also takes a separate user-defined filter and an integer registration type.
    ''' </summary>
    Function GetExistingInstallCodes2(appname As String, filter As String, userdefinedfilter As String, registrationtype As Integer) As String()
    Sub SetInstallCodeProperty(ByVal InstallGuid As String, ByVal PropertyName As String, ByVal PropertyValue As Object)
    Function GetInstallKeyInfo(ByVal Appname As String, ByVal InstallCode As String) As DataSet
    ''' <summary>
    ''' Takes several installation codes in one call, where GetInstallKeyInfo takes one.
    ''' </summary>
    Function GetInstallKeyInfo2(ByVal Appname As String, ByVal InstallCode() As String) As DataSet
    Function GetUniqueInstallInfo(ByVal UniqueInstallGUID As String) As DataSet
    Function LatestUpdate(ByVal UniqueInstallGUID As String) As Date
    ''' <summary>
    ''' embed is ByRef, so it comes back as a second result next to the returned value.
    ''' SetServerMetaVariable takes embed ByVal as an input.
    ''' </summary>
    Function GetServerMetaVariable(ByVal PluginInfo As String, ByVal appname As String, ByVal keyvalue As String, ByVal MetaName As String, ByRef embed As Boolean) As Object
    Sub SetServerMetaVariable(ByVal PluginInfo As String, ByVal appname As String, ByVal keyvalue As String, ByVal embed As Boolean, ByVal MetaName As String, ByVal MetaValue As Object)
    ''' <summary>
    ''' Write-only, so the roles cannot be read back through this interface; IsValidRole is the only
    ''' member here that checks a principal.
    ''' </summary>
    WriteOnly Property AllowedRoles() As String
    Function IsValidRole(ByVal user As IPrincipal) As Boolean
    Function IsLocalIp(ByVal ipstring As String) As Boolean
    ''' <summary>
    ''' Same as the overload below, with an exception attached to the entry.
    ''' </summary>
    Sub Trace(ByVal err As String, ByVal ex As Exception, ByVal severitylevel As TraceLevel)
    Sub Trace(ByVal err As String, ByVal severitylevel As TraceLevel)
    ''' <summary>
    ''' Works on byte arrays plus a symmetric key, where RegisterLicense and UpdateLicense take
    ''' strings. The signing outcome and the plug-in's result come back through the ByRef Results
    ''' and PluginResult, besides the returned bytes.
    ''' </summary>
    Function RegisterLicenseWithResult(ByVal AppName As String, ByVal datastream As Byte(), ByVal symmetrickey As Byte(), ByRef Results As SigningResults, ByRef PluginResult As Integer) As Byte()
    Function RegisterLicense(ByVal AppName As String, ByVal datastream As String, ByVal BackupInstallCode As String, ByRef Results As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData() As Byte) As String
    Function UpdateLicense(ByVal AppName As String, ByVal datastream As String, ByRef Results As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData() As Byte) As String
    ''' <summary>
    ''' Unlike RegisterLicense and UpdateLicense, there is no ByRef PluginResult and no extra
    ''' install data.
    ''' </summary>
    Function UpdateDemoDLSCDate(ByVal AppName As String, ByVal datastream As String, ByVal newdate As Date, ByRef Results As SigningResults) As String
    Function PluginCommand(ByVal PluginObjectName As String, ByVal appname As String, ByVal Command As String, ByVal InstallCode As String, ByVal UniqueInstallGUID As String, ByVal ParameterInfo() As Byte) As Object
    ''' <summary>
    ''' Same as PluginCommand, except the parameters arrive as an IDictionary instead of a byte
    ''' array.
    ''' </summary>
    Function PluginCommandWithDictionary(ByVal PluginObjectName As String, ByVal appname As String, ByVal Command As String, ByVal InstallCode As String, ByVal UniqueInstallGUID As String, ByVal Parameters As System.Collections.IDictionary) As Object
    Function GetActivePlugins(ByVal appname As String) As String()
End Interface

''' <summary>What the server hands a plug-in about the request it is called for.</summary>
Public Interface IPluginSupport
    ReadOnly Property CurrentPluginObjectName() As String
    ReadOnly Property ApplicationName() As String
    ''' <summary>
    ''' InstallationCode2 needs the application's password in both directions. These two conversions
    ''' take only the GUID or the code text.
    ''' </summary>
    Function CodeGUIDToInstallCode(ByVal GUID As String) As String
    Function InstallCodeToCodeGUID(ByVal installcode As String) As String
    ReadOnly Property CodeUsage() As Integer
    ReadOnly Property DemoMatchedUniqueInstallGUID() As String
    ReadOnly Property InstallMatchedUniuqeInstallGUID() As String
    ReadOnly Property CustomData() As System.Collections.Specialized.StringDictionary
    ReadOnly Property InstallationCode() As String
    ''' <summary>
    ''' One of InstallationCode, UniqueCode, EnsureInstallCode, DeactivateInstall or
    ''' DirectExecution.
    ''' </summary>
    ReadOnly Property InstallationType() As InstallationTypeEnum
    ''' <summary>
    ''' Typed Integer here, while PreviewCertificate returns SigningResults.
    ''' </summary>
    ReadOnly Property SystemSigningResults() As Integer
    ReadOnly Property InstallCodePluginMetadata() As IDictionary
    ReadOnly Property InstallCodeServerMetadata() As IDictionary
    ReadOnly Property UniqueCodePluginMetadata() As IDictionary
    ReadOnly Property UniqueCodeServerMetadata() As IDictionary
    ReadOnly Property UniqueInstallGUID() As String
    ReadOnly Property ExtraInstallData() As IDictionary
    ReadOnly Property CommandParameters() As IDictionary
    ''' <summary>
    ''' The only property of IPluginSupport with a setter. Its SystemIdentifierInfo items compare
    ''' equal when both name and value are equal.
    ''' </summary>
    Property CertificateSystemIds() As SystemIdentifierInfo()
    ReadOnly Property ExternalClientCertificateInfo() As ICertificateVerificationResults
    ReadOnly Property ExternalPluginCommandOrGUID() As String
    Function ExternalCertificateIDValidation(ByVal ExternalCertificateValidationInfo As String) As Boolean
    ''' <summary>
    ''' Both encryption members take the key as a string and an IV as bytes. This one returns bytes,
    ''' and GetEncryptedServerData returns a string.
    ''' </summary>
    Function EncryptServerData(ByVal encryptkey As String, ByVal iv() As Byte, ByVal serverdatastring As String) As Byte()
    Function GetEncryptedServerData(ByVal encryptkey As String, ByVal iv() As Byte, ByVal data As String) As String
End Interface

''' <summary>The verified client certificate that came with an external client command.</summary>
Public Interface ICertificateVerificationResults
    ''' <summary>
    ''' The certificate comes as a whole XML document; the other members expose single values from
    ''' it.
    ''' </summary>
    ReadOnly Property Certificate() As System.Xml.XmlDocument
    ReadOnly Property DeferredLicense() As Boolean
    ReadOnly Property DemoDaysRemaining() As Integer
    ReadOnly Property DemoVersion() As Boolean
    ReadOnly Property ExpirationDate() As Date
    ReadOnly Property InstallationDate() As Date
    ReadOnly Property KeyDisabled() As Boolean
    ReadOnly Property Licensed() As Boolean
    ReadOnly Property ServerData() As String
    ReadOnly Property ServerMetaData() As System.Collections.IDictionary
    ReadOnly Property SubscriptionDaysRemaining() As Integer
    ReadOnly Property CertificateUpdateDate() As Date
    ReadOnly Property CertificateVersion() As Integer
End Interface

''' <summary>
''' A server plug-in named in the server's ProvideServerData configuration. PreviewCertificate
''' may block an installation; a result other than Success becomes PluginBlock range results.
''' </summary>
Public Interface IPlugin
    ''' <summary>
    ''' Runs with both the request view and the management surface, so a plug-in can query the
    ''' database before giving its result.
    ''' </summary>
    Function PreviewCertificate(ByVal PluginSupport As IPluginSupport, ByVal Management As IManagement) As SigningResults
    Sub ProvideServerData2(ByVal PluginSupport As IPluginSupport, ByVal Management As IManagement)
    Function ExternalCommand(ByVal PluginSupport As IPluginSupport, ByVal Management As IManagement) As Object
    ''' <summary>
    ''' Receives the new code strings as an array, together with the same support and management
    ''' objects as the other calls.
    ''' </summary>
    Sub InstallationCodesCreated(ByVal PluginSupport As IPluginSupport, ByVal Management As IManagement, ByVal Codes() As String)
    ReadOnly Property DiagnosticInfoAvailable() As Boolean
    ''' <summary>
    ''' Takes only the application name and the management surface, with no IPluginSupport, so no
    ''' request data is available here.
    ''' </summary>
    Function ProvideDiagnosticInfo(ByVal AppName As String, ByVal Management As IManagement) As String
End Interface

''' <summary>A notify object named in the server's LicenseDataNotify configuration.</summary>
Public Interface ILicenseDataEntry
    ''' <summary>
    ''' EntryType is one of NoEntry, Installed, Updated, InvalidCode, MatchForUpdate or SystemData.
    ''' </summary>
    Sub LicenseDataEntered(ByVal Code As String, ByVal EntryType As DataEntryTypes)
End Interface
