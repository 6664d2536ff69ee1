Imports System.Xml
Imports System.Collections.Specialized
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Reflection
Imports System.ComponentModel
Imports System.Resources
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Net
Imports System.Drawing
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Policy
Imports System.Text

''' <summary>
''' Client side machine licensing control
''' </summary>
''' <remarks>Use this component to control client side component licensing</remarks>
<ToolboxBitmap(GetType(Bitmap))>
Public Class ClientLicense
    Inherits System.ComponentModel.Component

    Private components As System.ComponentModel.IContainer

#Region "Internal storage"

    Private m_LicenseServers() As String          ' Web service master service and authentication URI
    Private m_ApplicationName As String           ' Notional application code (and file name on client side)
    Private m_AppPassword As String               ' Application password
    Private m_DemoDays As Int32                   ' Demo days
    Private m_LicenseFileName As String           ' Location of the license file
    Private m_newdoc As XmlDocument               ' Most recently loaded / downloaded / stored Certificate
    Private m_AdditionalSystemElements() As ISystemIdentifier ' Added to system fingerprint 
    Private m_CustomData As StringDictionary      ' Custom data written into the certificate
    Private m_PublicKey As String                 ' Public key
    Private m_AppNameLocked As Boolean            ' Set when the parameters become locked
    Private m_demorequest As Boolean              ' True when the current request is a demo request
    Private m_InstallThread As Thread             ' Holds the thread created for asynchronous install requests
    Private m_UseExternalFile As Boolean          ' When true the resource settings are used and cannot be changed
    Private m_ServerTimeoutSecs As Int32          ' Webservice timeout
    Private m_ResourceName As String              ' Resource name
    Private m_emptyinstall As Boolean             ' True when a pre-certificate has just been saved
    Private m_InstalledTempCertParams As SaveLicenseEventArgs  ' Recently installed temporary credential parameters
    Private m_InstallationDate As Date            ' Date that the installation was created
    Private m_ExpirationDate As Date              ' Date that the trial expires or subscription runs out
    Private m_dtRequireInternetTime As Boolean    ' Demos require internet time validation
    Private m_ExcludeDefaultSystemIdentifiers As Boolean = False
    <DoNotObfuscate()>
    Friend m_ClientTraceSwitch As New TraceSwitch("ClientLicenseSwitch", "Client diagnostics")
    <DoNotObfuscate()>
    Friend m_Trace As New TraceSource("ClientLicense", SourceLevels.Error)
    Friend _traceListener As DLSTraceListener = Nothing
    Private m_InternalLicenseFilePath As String = Nothing
    Private m_timerServerUsage As TimeServerOptions
    Private m_proxy As System.Net.WebProxy = Nothing      ' Network proxy for server calls
    Private m_credentials As System.Net.NetworkCredential = Nothing  ' Optional network credentials required to access proxy
    Private m_MatchAlgorithm As BuiltInMatchAlgorithms ' Policy used to match system
    Private m_Subscriptionexpires As Boolean      ' True when the key has been disabled
    Private m_subscriptionExpiration As Date = DateTime.MinValue   ' Date that this subscription expires. MinValue for no subscription
    Private m_VerificationMode As VerificationModes = VerificationModes.Normal ' Normal licensing mode or local only
    Private m_ExtraInstallData As IDictionary = Nothing   ' optional extra data to store in certificates
    Private m_VersionUpdateOnly As Boolean        ' True when an update rather than an activation is requested
    ''' <summary>
    ''' Default for ServerTimeout, passed unchanged to ActivationCaller.Timeout.
    ''' </summary>
    Private Const C_ServerTimeout As Integer = 7500
    ''' <summary>
    ''' Resource name of this library's own licensing data, loaded by EnsureSharedLicense.
    ''' </summary>
    Friend Const DefaultClientName As String = "DLS20Client"

    ' output fields
    Private m_DemoVersion, m_Licensed, m_DeferredLicense As Boolean ' States
    Private m_InstallError As InstallErrorResults ' Result from last installation operation
    Private m_IpResult As Int32                   ' Result from plugin if enabled
    Private m_TestMode As Boolean
    Private m_Expired As Boolean
    Private m_lastupdate As Date = Now            ' Date things last updated
    Private m_ResourceExactMatch As Boolean
    Private m_demodaysremaining As Int32          ' Number of days remaining in trial
    Private m_InstallationSerial As String        ' Serial number of this installation (GUID)
    Private m_RuntimeKey As String                ' Runtime key can be accessed 
    Private m_SubscriptionDaysremaining As Int32  ' Number of days until subscription expires
    Private m_certificateUpdateDate As DateTime   ' Last update (or install if no updates have been done)
    Private m_externalValidationData As String    ' The external validation string
    Private m_certificateVersion As Integer       ' Version of the certificate

    Private Const INTERNET_CONNECTION_MODEM As Integer = 1
    Private Const INTERNET_CONNECTION_LAN As Integer = 2
    Private Const INTERNET_CONNECTION_PROXY As Integer = 4
    Private Const INTERNET_CONNECTION_MODEM_BUSY As Integer = 8
    Private Const INTERNET_RAS_INSTALLED As Integer = 16
    Private Const INTERNET_CONNECTION_OFFLINE As Integer = 32
    Private Const INTERNET_CONNECTION_CONFIGURED As Integer = 64

    ''' <summary>
    ''' Shared by all instances. EnsureSharedLicense checks this library's own license once per
    ''' process and caches the outcome and the error text here.
    ''' </summary>
    Private Shared s_lockClientLicense As ClientLicense
    Private Shared s_clientLicenseChecked As Boolean
    Private Shared s_clientLicenseValid As Boolean
    Private Shared s_clientStartError As String

    Friend Declare Ansi Function InternetGetConnectedStateEx Lib "wininet.dll" (ByRef lpdwFlags As Integer, ByVal lpszConnectionName As StringBuilder, ByVal dwNameLen As Integer, ByVal dwReserved As Integer) As Boolean

    ''' <summary>
    ''' Shared pattern for names, passwords and custom data keys: one or more letters, digits or
    ''' underscores.
    ''' </summary>
    Friend Shared _identifierPattern As New Regex("^\w+$")

#End Region

#Region "New and Initialization"
    ''' <summary>
    ''' Constructor, allows container to be defined
    ''' </summary>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)

        Me.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
        InitializeTraceCapability()

    End Sub

    Public Sub New()
        MyBase.New()

        InitializeTraceCapability()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Disposes the object and disposes of the resources that the object is holding.
    ''' </summary>
    ''' <param name="disposing">Determines whether to release both managed and unmanaged resources or just unmanaged resources.</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If

        LicenseCrypto.ClearKeys()
        ' The listener was also added to the shared LicenseCrypto trace source, which outlives
        ' this instance. Removing it stops crypto messages reaching a disposed instance's log;
        ' a failure to remove is ignored.
        Try
            LicenseCrypto.LicenseTrace.Listeners.Remove(_traceListener)
        Catch ex As Exception
        End Try
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Save license file event
    ''' </summary>
    ''' <remarks>Happens when a certificate is saved and allows custom configuration</remarks>
    Public Event SaveLicense(ByVal sender As Object, ByVal e As SaveLicenseEventArgs)

    ''' <summary>
    ''' Event used when a previously installed temporary license file must be removed and replaced
    ''' </summary>
    Public Event KillRecentLicense(ByVal sender As Object, ByVal e As SaveLicenseEventArgs)

    ''' <summary>
    ''' One listener is added to both this instance's source and the shared LicenseCrypto
    ''' source, so the diagnostics text shows messages from both. This also sets the default
    ''' server timeout, so every constructor must call it.
    ''' </summary>
    Private Sub InitializeTraceCapability()
        ' Me.New() has already set up the container constructor's listener; a second one would
        ' stay on the shared crypto trace after Dispose.
        If _traceListener IsNot Nothing Then Exit Sub
        _traceListener = New DLSTraceListener()
        m_Trace.Listeners.Add(_traceListener)
        LicenseCrypto.LicenseTrace.Listeners.Add(_traceListener)
        m_ServerTimeoutSecs = C_ServerTimeout
    End Sub

#End Region

#Region "Public Properties"

    Public Sub New(ByVal ApplicationName As String, ByVal Password As String, ByVal PublicKey As String)

        ' Same rules as the property setters: the name is 1 to 50 word characters, the
        ' password 1 to 12, and the key must be non-empty. The match algorithm here is
        ' newdefault; an instance loaded from a resource uses originalloose unless the
        ' resource sets "f".
        InitializeTraceCapability()

        If ApplicationName = "" OrElse Not _identifierPattern.IsMatch(ApplicationName) OrElse ApplicationName.Length > 50 Then
            Trace("Invalid ApplicationName parameter to MachineLicense constructor", TraceLevel.Error)
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "ApplicationName")
        End If

        If Password = "" OrElse Not _identifierPattern.IsMatch(Password) OrElse Password.Length > 12 Then
            Trace("Invalid password parameter to MachineLicense constructor", TraceLevel.Error)
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "Password")
        End If

        If PublicKey = "" Then
            Trace("Invalid public key to MachineLicense constructor", TraceLevel.Error)
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "PublicKey")
        End If
        m_ApplicationName = ApplicationName
        m_AppPassword = Password
        m_PublicKey = PublicKey
        m_MatchAlgorithm = BuiltInMatchAlgorithms.newdefault

    End Sub

    ''' <summary>
    ''' Initializes the class and loads the resource containing the licensing information
    ''' </summary>
    ''' <param name="ResourceName">Name of the resource where embedded licensing information is stored.</param>
    <SecuritySafeCritical()>
    Public Sub New(ByVal ResourceName As String)
        ' GetCallingAssembly is evaluated here, so the resource is looked up in the assembly
        ' that called this constructor.
        LoadFromResource(ResourceName, Assembly.GetCallingAssembly())
    End Sub

    ''' <summary>
    ''' Initializes the class and loads the resource containing the licensing information
    ''' </summary>
    ''' <param name="ResourceName">Name of the resource where embedded licensing information is stored.</param>
    ''' <param name="AssemblyContainingResource">Assembly containing the resource</param>
    <SecurityCritical()>
    Public Sub New(ByVal ResourceName As String, ByVal AssemblyContainingResource As Assembly)
        LoadFromResource(ResourceName, AssemblyContainingResource)
    End Sub

    ''' <summary>
    ''' Initializes the class and loads the resource containing the licensing information
    ''' </summary>
    ''' <param name="rr">Resource reader containing the licensing information</param>
    <SecurityCritical()>
    Public Sub New(ByVal rr As IResourceReader)
        InitializeTraceCapability()
        LoadResource(rr)
    End Sub

    ''' <summary>
    ''' Loads the internal class settings from a resourcefile
    ''' </summary>
    ''' <param name="ResourceName">Name of the resource file to be loaded</param>
    <SecuritySafeCritical()>
    Private Sub LoadFromResource(ByVal ResourceName As String, ByVal CallerAssembly As Assembly)

        ' Tries the given assembly first, then the ASP.NET app_GlobalResources assembly. If
        ' that assembly does not exist, the first failure is rethrown instead of the
        ' FileNotFoundException.
        InitializeTraceCapability()

        Try
            LoadFromResourceAlreadySecure(CallerAssembly, ResourceName)
        Catch ex As Exception
            Trace("Failed resource load from current assembly, trying from app_GlobalResources", TraceLevel.Warning)
            Try
                LoadFromResourceAlreadySecure(Assembly.Load("app_GlobalResources"), ResourceName)

            Catch fe As FileNotFoundException
                Trace("Resource not found in assembly and app_GlobalResources file not found - no resource loaded", TraceLevel.Error)
                Throw ex
            Catch ex2 As Exception
                Trace("Failed resource load from assembly and app_GlobalResources - no resource loaded", TraceLevel.Error)
                Throw ex2
            End Try
        End Try
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Specifies the URL of the web-service providing licensing to this client. 
    ''' </summary>
    ''' <value>Array of urls of the form "http://host/path/activator.asmx"</value>
    ''' <remarks>If a url does not end with activator.asmx it will be appended</remarks>
    <Description("URL of license servers to use")>
    <Category("Licensing")>
    Public Property LicenseServers() As String()
        Get
            Return m_LicenseServers
        End Get
        Set(ByVal Value As String())
            ' When settings come from a resource, Nothing is ignored so the resource's server
            ' survives. Otherwise Nothing clears the list.
            If m_UseExternalFile AndAlso Value Is Nothing Then Exit Property
            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            If Value Is Nothing Then
                m_LicenseServers = Value
            Else
                For I As Int32 = 0 To Value.Length - 1
                    Dim Licenseserver As String = Value(I)
                    If Not Licenseserver.ToLower.EndsWith("activator.asmx") Then
                        If Not Licenseserver.EndsWith("/") Then Licenseserver += "/"
                        Licenseserver += "activator.asmx"
                        Value(I) = Licenseserver
                    End If
                Next
                ' An empty array is accepted; installs then report NoLicenseServers.
                m_LicenseServers = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Controls the timeout used when activating using a web service
    ''' </summary>
    <System.ComponentModel.DefaultValue(C_ServerTimeout)>
    <System.ComponentModel.Description("Timeout to use when contacting licensing servers")>
    <System.ComponentModel.Category("Licensing")>
    Public Property ServerTimeout() As Integer
        Get
            Return m_ServerTimeoutSecs
        End Get
        Set(ByVal value As Integer)
            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            ' There is no range check; the value goes to ActivationCaller.Timeout for each
            ' request.
            m_ServerTimeoutSecs = value
        End Set
    End Property

    ''' <summary>
    ''' Name of application, component or package being licensed. This is not localized. 
    ''' </summary>
    ''' <value>This is used as a default value for the filename to be stored in.</value>
    <Description("Identifies the application or component being licensed")>
    <Category("Licensing")>
    Public Property ApplicationName() As String
        Get
            Return m_ApplicationName
        End Get
        Set(ByVal Value As String)
            ' Once settings come from a resource, this and the other configuration setters
            ' silently ignore new values.
            If m_UseExternalFile Then Exit Property

            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            ' An empty name is ignored rather than rejected.
            If Value = "" Then Exit Property
            If Not _identifierPattern.IsMatch(Value) OrElse Value.Length > 50 Then
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "ApplicationName")
            End If
            m_ApplicationName = Value
            ' Clearing the cached file name makes LicenseFilePath derive a new one from the
            ' new name.
            m_LicenseFileName = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Specifies which of the system matching algorithms to use. 
    ''' </summary>
    <Description("Identifies the built-in system matching algorithm to use")>
    <Category("Licensing")>
    Public Property DefaultMatchAlgorithm() As Integer
        Get
            Return CInt(m_MatchAlgorithm)
        End Get
        Set(ByVal Value As Integer)
            If m_UseExternalFile Then Exit Property

            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            ' Only 0, 1 and 2 are accepted; the integer is cast straight to
            ' BuiltInMatchAlgorithms.
            If Value < 0 OrElse Value > 2 Then
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "DefaultMatchAlgorithm")
            End If
            m_MatchAlgorithm = CType(Value, BuiltInMatchAlgorithms)
        End Set
    End Property

    ''' <summary>
    ''' Specifies the verification mode
    ''' </summary>
    ''' <remarks>If LocalOnly is specified verification is done locally and the activation 
    ''' servers are never contacted. </remarks>
    <Description("Specifies the operation mode during verification")>
    <Category("Licensing")>
    Public Property VerificationMode() As VerificationModes
        Get
            Return m_VerificationMode
        End Get
        Set(ByVal Value As VerificationModes)
            ' There is no lock check, so the mode may change while a background request runs.
            m_VerificationMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Name of resource containing the license information
    ''' </summary>
    <Description("Identifies the name of the resource file containing licensing information")>
    <Category("Licensing")>
    Public Property ResourceName() As String
        Get
            Return m_ResourceName
        End Get
        <SecuritySafeCritical()>
        Set(ByVal Value As String)
            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            m_ResourceName = Value
            ' In the designer only the name is stored. At run time the resource is loaded from
            ' the calling assembly or app_GlobalResources. The configuration setters start
            ' ignoring changes only after a successful load; the constructors that load a
            ' resource do not set this.
            If Not DesignMode Then
                Try
                    LoadFromResourceAlreadySecure(Assembly.GetCallingAssembly(), m_ResourceName)
                Catch ex As Exception
                    Try
                        LoadFromResourceAlreadySecure(Assembly.Load("app_GlobalResources"), m_ResourceName)

                    Catch ex2 As Exception
                        ' When both loads fail, the error from the calling assembly is
                        ' rethrown.
                        Throw ex
                    End Try
                End Try

                m_UseExternalFile = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Specifies public key for the Application
    ''' </summary>
    <Description("Specifies the public key for the licenesed application")>
    <Category("Licensing")>
    Public Property PublicKey() As String
        Get
            Return m_PublicKey
        End Get
        Set(ByVal Value As String)
            If m_UseExternalFile Then Exit Property

            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            m_PublicKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Contain the application password for decryption
    ''' </summary>
    Public WriteOnly Property ApplicationPassword() As String
        Set(ByVal value As String)
            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            ' The value is validated even when it will be ignored, so an invalid password
            ' throws in both cases.
            If value = "" OrElse Not _identifierPattern.IsMatch(value) OrElse value.Length > 12 Then
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "PasswordString")
            End If
            If m_UseExternalFile Then Exit Property

            m_AppPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The number of days the demo version should be valid for
    ''' </summary>
    ''' <remarks>Acceptable values are from 0 to 365. 0 means that no demo support is provided</remarks>
    <System.ComponentModel.DefaultValue(0)>
    <System.ComponentModel.Category("Licensing")>
    <System.ComponentModel.Description("The number of days a demo installation is valid. Zero for no demo support")>
    Public Property DemoExpiration() As Integer
        Get
            Return m_DemoDays
        End Get
        Set(ByVal Value As Integer)
            If m_UseExternalFile Then Exit Property

            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            If Value < 0 Or Value > 365 Then
                Throw New ArgumentOutOfRangeException("Days")
            End If
            m_DemoDays = Value
        End Set
    End Property

    ''' <summary>
    ''' Allows a subscription to be set programatically during installation or upgrade.
    ''' </summary>
    ''' <value>Number of days or -1 for no subscription.</value>
    <Category("Licensing")>
    <DefaultValue(0)>
    <System.ComponentModel.Description("The number of days an installation is valid. -1 for no subscription support")>
    Public Property SubscriptionExpiration() As Integer
        Get
            If m_subscriptionExpiration = DateTime.MinValue Then Return -1
            ' CInt rounds to the nearest whole day, ties to even: 2.6 days gives 3, 2.5 gives
            ' 2 and 0.4 gives 0. Expired dates clamp to 0, and -1 means no subscription.
            Dim days As Integer = CInt(m_subscriptionExpiration.Subtract(Now).TotalDays)
            If days < 0 Then Return 0                     ' Returns zero if already expired
            Return days
        End Get
        Set(ByVal value As Integer)
            If m_UseExternalFile Then Exit Property

            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            If value < -1 Then
                Throw New ArgumentOutOfRangeException("Subscription Days")
            End If

            ' Both 0 and -1 mean no subscription, so reading back after setting 0 gives -1. A
            ' positive value counts from now: 30 set today fixes the expiry 30 days ahead,
            ' whatever the installation date.
            If value <= 0 Then
                m_subscriptionExpiration = DateTime.MinValue
            Else
                m_subscriptionExpiration = Now.AddDays(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Specifies the web proxy to use to communicate with the license servers
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Proxy() As WebProxy
        Get
            Return m_proxy
        End Get
        Set(ByVal value As WebProxy)
            m_proxy = value
        End Set
    End Property

    ''' <summary>
    ''' Specifies credentials for a web proxy
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Credentials() As NetworkCredential
        Get
            Return m_credentials
        End Get
        Set(ByVal value As NetworkCredential)
            m_credentials = value
        End Set
    End Property

    ''' <summary>
    ''' For internal use only - path to license file
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public WriteOnly Property InternalLicenseFilePath() As String
        Set(ByVal Value As String)
            m_InternalLicenseFilePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Full path for locating the XML file which contains
    ''' activation information. By default derived from the ApplicationName 
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LicenseFilePath() As String
        Get
            ' Derived once from ApplicationName and cached until the name changes or a path is
            ' set. Throws NoApplication while no name is known.
            If m_LicenseFileName Is Nothing Then

                If m_ApplicationName = "" Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
                End If
                m_LicenseFileName = LicensePathResolver.GuessLicensePath(m_ApplicationName, False)
            End If
            Return m_LicenseFileName
        End Get
        Set(ByVal Value As String)
            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            ' Only the syntax is checked; the file need not exist.
            If Value = "" OrElse Value.IndexOfAny(Path.GetInvalidPathChars) >= 0 Then
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "LicenseFilePath")
            End If
            m_LicenseFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' When true, if additional SystemIdentifiers are specified, the default built in 
    ''' identifiers will be removed from the system identifier list. By default this is 
    ''' False and both default (built in) and custom system identifiers are used.
    ''' </summary>
    <System.ComponentModel.Description("When true, if additional SystemIdentifiers are specified, the default identifiers will be removed from the system identifier list")>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Category("Licensing")>
    Public Property ExcludeDefaultSystemIdentifiers() As Boolean
        Get
            Return m_ExcludeDefaultSystemIdentifiers
        End Get
        Set(ByVal value As Boolean)
            m_ExcludeDefaultSystemIdentifiers = value
        End Set
    End Property

    ''' <summary>
    ''' Specifies additional hardware (or other) identifiers.
    ''' </summary>
    ''' <value>Array of SystemIdentifier classes</value>
    ''' <remarks>These identifiers are added to the hardware key</remarks>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AdditionalSystemIdentifiers() As ISystemIdentifier()
        Get
            Return m_AdditionalSystemElements
        End Get
        Set(ByVal Value As ISystemIdentifier())
            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            ' The array is stored after the loop, so an exception for any identifier leaves
            ' the previous array in place.
            For Each Identifier As ISystemIdentifier In Value
                LicensePathResolver.ValidateLicenseNames(Identifier.Name, Identifier.Values)
            Next
            m_AdditionalSystemElements = Value
        End Set
    End Property

    ''' <summary>
    ''' Custom data to be written into the certificate and verified during installation and upgrading
    ''' </summary>
    ''' <remarks>Name/Value format is required. Names must be at most 64 characters
    ''' and contain only word characters. Values must be 1 to 255 characters long.</remarks>
    <Browsable(False)>
    Public Property CustomData() As StringDictionary
        Get
            Return m_CustomData
        End Get
        Set(ByVal Value As StringDictionary)
            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If

            If Value Is Nothing Then
                m_CustomData = Value
                Exit Property
            End If

            ' StringDictionary keeps keys in lower case, so the names checked and written into
            ' the certificate are lower case.
            For Each key As String In Value.Keys
                If key.Length > 64 Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                End If
                If Not _identifierPattern.IsMatch(key) Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                End If
                If Value.Item(key).Length > 255 OrElse Value.Item(key).Length = 0 Then
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
                End If
            Next

            m_CustomData = Value
        End Set
    End Property

#Region "Timer Server Settings"

    ''' <summary>
    ''' Specifies whether demos require an internet connection for date time validation
    ''' </summary>
    <Category("Licensing")>
    <DefaultValue(False)>
    <Description("Specifies whether demos require an internet connection for date time validation.")>
    Public Property DemoRequireInternet() As Boolean
        Get
            Return m_dtRequireInternetTime
        End Get
        Set(ByVal value As Boolean)
            m_dtRequireInternetTime = value
        End Set
    End Property

    <Category("Licensing"), Description("Specify use of timer servers")>
    Public Property TimerServerSettings() As TimeServerOptions
        Get
            Return m_timerServerUsage
        End Get
        Set(ByVal value As TimeServerOptions)
            m_timerServerUsage = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Optional extra data to be stored in certificate during installation or upgrade
    ''' </summary>
    <Browsable(False)>
    Public Property ExtraInstallData() As IDictionary
        Get
            Return m_ExtraInstallData
        End Get
        Set(ByVal Value As IDictionary)
            If m_AppNameLocked Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            ' An empty dictionary is stored as Nothing, so DoSyncInstall sends no extra data
            ' at all.
            If Value Is Nothing OrElse Value.Count = 0 Then
                m_ExtraInstallData = Nothing
            Else
                m_ExtraInstallData = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates whether the current key is a demo key.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property DemoVersion() As Boolean
        Get
            Return m_DemoVersion
        End Get
    End Property

    ''' <summary>
    ''' Returns true when the installation is licensed (either permanently or temporarily)
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Licensed() As Boolean
        Get
            Return m_Licensed
        End Get
    End Property

    ''' <summary>
    ''' True if the current certificate presented is based on an earlier server response and 
    ''' may not contain the most up to date server data. 
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property DeferredLicense() As Boolean
        Get
            Return m_DeferredLicense
        End Get
    End Property

    ''' <summary>
    ''' Contains the result of the last activation operation (may be out of date!)
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property InstallError() As InstallErrorResults
        Get
            Return m_InstallError
        End Get
    End Property

    ''' <summary>
    ''' Contains the result of the last plugin operation (may be out of date!)
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property InstallPluginResult() As Int32
        Get
            Return m_IpResult
        End Get
    End Property

    ''' <summary>
    ''' Returns a reference to the thread created to perform online activation and verification
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property InstallThread() As Thread
        Get
            Return m_InstallThread
        End Get
    End Property

    ''' <summary>
    ''' The number of days remaining in a trial or demo period
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property DemoDaysRemaining() As Integer
        Get
            Return m_demodaysremaining
        End Get
    End Property

    ''' <summary>
    ''' The number of days that the subscription is still active (-1 means no subscription).
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property SubscriptionDaysRemaining() As Integer
        Get
            Return m_SubscriptionDaysremaining
        End Get
    End Property

    ''' <summary>
    ''' Retrieves the installation serial number
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property InstallationSerial() As String
        Get
            Return m_InstallationSerial
        End Get
    End Property

    ''' <summary>
    ''' Returns the date of the certificate installation
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property InstallationDate() As Date
        Get
            Return m_InstallationDate
        End Get
    End Property

    ''' <summary>
    ''' Date when the certificate expires
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ExpirationDate() As Date
        Get
            Return m_ExpirationDate
        End Get
    End Property

    ''' <summary>
    ''' Shows if the key has been disabled
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property KeyDisabled() As Boolean
        Get
            Return m_Subscriptionexpires
        End Get
    End Property

    ''' <summary>
    ''' Returns a copy of the internally held certificate in Xml format.
    ''' </summary>
    ''' <value>The certificate in XML format or Nothing</value> 
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Certificate() As XmlDocument
        Get
            If m_newdoc Is Nothing Then Return Nothing
            ' Callers get a clone and cannot alter the held certificate. The Friend setter
            ' stores the reference as given.
            Return CType(m_newdoc.Clone, XmlDocument)
        End Get
        Friend Set(ByVal value As XmlDocument)
            m_newdoc = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the server data stored in our certificates.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ServerData() As String
        Get
            If m_newdoc Is Nothing Then Return Nothing
            Return LicenseValidator.GetElementText(m_newdoc, "ServerData")
        End Get
    End Property

    ''' <summary>
    ''' Returns the server meta data stored in our certificates.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ServerMetaData() As IDictionary
        Get
            If m_newdoc Is Nothing Then Return Nothing
            ' Stored as Base64 of a serialized dictionary. An empty element gives Nothing, and
            ' any decoding failure is traced and also gives Nothing.
            Dim serializedDict As String = LicenseValidator.GetElementText(m_newdoc, "ServerMetaData")
            If serializedDict = "" Then Return Nothing

            Dim dict As IDictionary
            Try
                Dim serializedbyte As Byte() = Convert.FromBase64String(serializedDict)
                dict = DictionarySerializer.BDeserialize(serializedbyte)
            Catch ex As Exception
                Trace("Error in ServerMetaData ", ex, TraceLevel.Error)
                dict = Nothing
            End Try

            Return dict
        End Get
    End Property

    ''' <summary>
    ''' Returns the last certificate validation string. May be null.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ExternalCertificateValidationInfo() As String
        Get
            ' Returns Nothing whenever no certificate is held, even if an earlier validation
            ' left data behind.
            If m_newdoc Is Nothing Then Return Nothing

            Return m_externalValidationData
        End Get
    End Property

    ''' <summary>
    ''' Gets the date of the last certificate update
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property CertificateUpdateDate() As DateTime
        Get
            Return m_certificateUpdateDate
        End Get
    End Property

    ''' <summary>
    ''' Gets the certificate version.
    ''' </summary>
    ''' <value>Certificate Version or 0 if not licensed</value>
    <Browsable(False)>
    Public ReadOnly Property CertificateVersion() As Integer
        Get
            Return m_certificateVersion
        End Get
    End Property

#End Region

#End Region

#Region "Certificate Management Methods"

    ''' <summary>
    ''' Verifies the license information and retrieves and updates it if necessary
    ''' </summary>
    ''' <param name="DeferredCheckInBackground">If set and license verification is required, a separate
    ''' thread will be created to retrieve and install the credentials asynchronously.</param>
    ''' <returns>Validity status</returns>
    Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean) As ValidationStatus
        Return VerifyLicense(DeferredCheckInBackground, CType(Nothing, XmlDocument))
    End Function

    ''' <summary>
    ''' Verifies the license info and updates it in an isolated storage location
    ''' </summary>
    ''' <param name="DeferredCheckInBackground">Set to True to allow a license update</param>
    ''' <param name="IsolatedStorageName">Isolated storage file to use</param>
    ''' <param name="StorageMode">Previously used isolated storage mode</param>
    <SecuritySafeCritical()>
    Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean, ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes) As ValidationStatus
        ' Any failure to open or parse the stored file, including a missing file, becomes
        ' InvalidCertificate and clears the held certificate.
        Try
            Return VerifyLicense(DeferredCheckInBackground, GetCertificateFromIsolatedStorage(IsolatedStorageName, StorageMode))
        Catch ex As Exception
            m_newdoc = Nothing
            Return ValidationStatus.InvalidCertificate
        End Try
    End Function

    <SecuritySafeCritical()>
    Private Function GetCertificateFromIsolatedStorage(ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes) As XmlDocument
        Try
            Dim p As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
            p.Assert()
        Catch ex As Exception
            Trace("Unable to assert Isolated Storage permission during MachineLicense VerifyLicense", TraceLevel.Verbose)
        End Try

        Dim tempdoc As New XmlDocument

        Dim myisostore As System.IO.IsolatedStorage.IsolatedStorageFile = GetIsoStorageFile(StorageMode)

        ' An empty name falls back to the application's default relative path, the same
        ' fallback used when storing.
        If IsolatedStorageName = "" Then IsolatedStorageName = LicensePathResolver.LicenseFileRelativePath(m_ApplicationName)
        ' FileMode.Open throws when the file does not exist; callers turn that into
        ' InvalidCertificate.
        Dim infile As IsolatedStorageFileStream = New IsolatedStorageFileStream(IsolatedStorageName, FileMode.Open, myisostore)
        tempdoc.Load(infile)
        infile.Close()
        myisostore.Close()
        infile.Dispose()
        myisostore.Dispose()

        Return tempdoc
    End Function

    ''' <summary>
    ''' Verifies the license information and retrieves and updates it if necessary
    ''' </summary>
    ''' <param name="DeferredCheckInBackground">Set to True to create a separate secondary thread for online verification if necessary</param>
    ''' <param name="SourceDocument">Optional XML document containing certificate to be verified. May be nothing</param>
    ''' <returns>Validity status</returns>
    Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean, ByVal SourceDocument As XmlDocument) As ValidationStatus
        ' Outputs are reset first. A failing call then leaves Licensed, DemoVersion, the dates
        ' and the serial at their empty values instead of the previous result.
        InitializeLicenseData()

        If m_AppNameLocked Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        If m_ApplicationName = "" OrElse m_AppPassword = "" OrElse m_PublicKey = "" Then
            Trace("ApplicationName, Password or PublicKey are not set in VerifyLicense", TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        ' A caller's document is cloned, so later signing or saving never changes it. Without
        ' one, the file at LicenseFilePath is read, and any read or parse error leaves
        ' m_newdoc Nothing.
        If SourceDocument IsNot Nothing Then
            m_newdoc = CType(SourceDocument.Clone, XmlDocument)
        Else
            LoadLicenseFile()
        End If

        If m_newdoc Is Nothing Then
            Trace("License file " & LicenseFilePath & " not loaded during VerifyLicense", TraceLevel.Error)
            Return ValidationStatus.InvalidCertificate
        End If

        ' The subscription expiration comes from SubscriptionExpiration or the resource;
        ' MinValue means no subscription.
        Dim CV As New LicenseValidator(Nothing, m_ApplicationName, m_AppPassword, m_MatchAlgorithm, m_subscriptionExpiration)

        CV.SetSystemIdentifiers(m_AdditionalSystemElements, m_ExcludeDefaultSystemIdentifiers)
        CV.CustomData = m_CustomData
        CV.ValidateCertificate(m_newdoc, m_PublicKey, m_VerificationMode, m_dtRequireInternetTime, m_timerServerUsage)

        DLSTraceListener.AppendToTraceLogs(m_Trace, CV.DiagnosticLogEntries)
        Trace("VerifyLicense: ValidateCertificate returns " & [Enum].GetName(GetType(ValidationStatus), CV.Status), TraceLevel.Info)

        m_CustomData = CV.CustomData      ' This is not changed during validation
        ' Calculated by ValidateCertificate
        m_externalValidationData = CV.SerializeValidators()
        m_InstallationDate = CV.InstallationDate
        m_ExpirationDate = CV.ExpirationDate
        m_SubscriptionDaysremaining = CV.SubscriptionDaysRemaining
        m_Subscriptionexpires = CV.KdValid
        m_certificateUpdateDate = CV.CertificateUpdateDate
        m_certificateVersion = CV.CertificateVersion

        ' Check if failure at ValidateCertificate and return failure unless demo

        If CV.Status <> ValidationStatus.Success Then Return CV.Status
        ' A demo whose installation date is more than one day after the local clock counts as
        ' expired. Setting the clock back more than a day ends the trial rather than extending
        ' it.
        If CV.IsDemo Then
            If CV.DemoExpired Then Return ValidationStatus.DemoExpired
            If CV.InstallationDate > Now.AddDays(1) Then Return ValidationStatus.DemoExpired
        End If

        ' The serial is set only after validation passed. A failed check leaves it "", and
        ' LastUpdateDate then asks no server.
        m_InstallationSerial = CV.InstallationGuidValue

        If CV.IsDemo Then
            m_DemoVersion = True
            m_demodaysremaining = CV.DemoDaysRemaining
        Else
            ' When KdValid is set, the installation is reported as not licensed and
            ' KeyDisabled returns True.
            If CV.KdValid Then
                m_Licensed = False
                m_Subscriptionexpires = True
            Else
                m_Licensed = True
                m_Subscriptionexpires = False
            End If
            ' SubscriptionDaysRemaining is -1 for no subscription and 0 once expired, so only
            ' 0 withdraws the license.
            If m_SubscriptionDaysremaining = 0 Then
                m_Licensed = False ' Cannot be licensed if expired
            End If
        End If

        m_RuntimeKey = CV.RuntimeKey

        ' A signed certificate is final here. No server is contacted, whatever the
        ' verification mode or background flag.
        If CV.Verified Then
            Trace("VerifyLicense: Signature exists", TraceLevel.Info)

            If m_SubscriptionDaysremaining = 0 Then
                Return ValidationStatus.SubscriptionExpired
            End If
            If m_Subscriptionexpires Then
                Return ValidationStatus.InstallKeyDisabled
            Else
                Return ValidationStatus.Success
            End If

        End If

        ' From here on the certificate carries no server signature, yet it still grants
        ' temporary rights.
        If CV.IsDemo Then
            m_DemoVersion = True
        Else
            m_Licensed = True
        End If

        ' If downloading or transfer are not required just return
        If (m_VerificationMode And VerificationModes.LocalOnly) <> 0 Then
            ' VerificationMode is tested as a bit flag. With LocalOnly set, the servers are
            ' never contacted and the best result is TempSuccess.
            m_DeferredLicense = True

            If m_SubscriptionDaysremaining = 0 Then
                Return ValidationStatus.SubscriptionExpired
            End If

            Return ValidationStatus.TempSuccess
        End If

        ' so signed remains false and we are ready to get a new signature
        CV.UpdateSystemIdentifiers(m_AdditionalSystemElements, m_newdoc, m_ExcludeDefaultSystemIdentifiers)

        ' The background path returns TempSuccess at once. The real outcome arrives through
        ' DeferredInstallComplete and InstallError, and setters throw AsyncInProgress until
        ' then.
        If DeferredCheckInBackground Then
            m_DeferredLicense = True
            CreateThread()
            m_InstallError = InstallErrorResults.AsyncRequestStarted
            Trace("VerifyLicense: Async Install started", TraceLevel.Verbose)
            If m_SubscriptionDaysremaining = 0 Then
                Return ValidationStatus.SubscriptionExpired
            End If
            Return ValidationStatus.TempSuccess
        Else
            m_InstallError = DoSyncInstall()
            Trace("VerifyLicense: Sync Install - result: " & [Enum].GetName(GetType(InstallErrorResults), m_InstallError), TraceLevel.Info)

            ' CodeReuseWarning and InstallKeyDisabled still count as a completed server
            ' answer. Every other result leaves the certificate deferred and reports
            ' TempSuccess, an unreachable server included.
            Select Case m_InstallError
                Case InstallErrorResults.NoError, InstallErrorResults.CodeReuseWarning, InstallErrorResults.InstallKeyDisabled
                    m_DeferredLicense = False
                    If m_SubscriptionDaysremaining = 0 Then
                        Return ValidationStatus.SubscriptionExpired
                    End If
                    If m_Subscriptionexpires Then
                        Return ValidationStatus.InstallKeyDisabled
                    Else
                        Return ValidationStatus.Success
                    End If
                Case Else
                    m_DeferredLicense = True
                    If m_SubscriptionDaysremaining = 0 Then
                        Return ValidationStatus.SubscriptionExpired
                    End If
                    Return ValidationStatus.TempSuccess
            End Select
        End If
    End Function

    ''' <summary>
    ''' Specifically updates the license information
    ''' </summary>
    ''' <param name="InstallAsync">Indicate whether an asynchronous request is being made, in which case operation will be carried out in the background </param>
    ''' <returns>Returns the install result or AsyncRequest started.</returns>
    Public Function UpdateLicense(ByVal InstallAsync As Boolean) As InstallErrorResults
        Return UpdateCertificate(InstallAsync, Nothing)
    End Function

    ''' <summary>
    ''' Allows updating of a license stored in isolated storage
    ''' </summary>
    ''' <param name="InstallAsync">When true runs the update in a background thread</param>
    ''' <param name="IsolatedStorageName">Name of isolated storage file</param>
    ''' <param name="StorageMode">Mode of isolated storage</param>
    Public Function UpdateLicense(ByVal InstallAsync As Boolean, ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes) As InstallErrorResults
        Try
            ' A file that cannot be read or parsed is reported as InvalidCertificate before
            ' any update is tried.
            Return UpdateCertificate(InstallAsync, GetCertificateFromIsolatedStorage(IsolatedStorageName, StorageMode))
        Catch ex As Exception
            Return InstallErrorResults.InvalidCertificate
        End Try
    End Function

    ''' <summary>
    ''' Specifically updates the license information using a certificate content provided as a source
    ''' </summary>
    ''' <param name="InstallAsync">Indicate whether an asynchronous request is being made, in which case operation will be carried out in the background </param>
    ''' <param name="SourceDocument">Contains the signed source certificate or nothing to grab it from the LicenseFilePath </param>
    ''' <returns>Returns the install result or AsyncRequest started.</returns>
    Public Function UpdateLicense(ByVal InstallAsync As Boolean, ByVal SourceDocument As XmlDocument) As InstallErrorResults
        Return UpdateCertificate(InstallAsync, SourceDocument)
    End Function

    ''' <summary>
    ''' Updates the license information 
    ''' </summary>
    Private Function UpdateCertificate(ByVal InstallAsync As Boolean, ByVal SourceDocument As XmlDocument) As InstallErrorResults
        EnsureSharedLicense()
        InitializeLicenseData()
        ' The first pass is local only and shows whether the stored certificate is still
        ' unsigned. TempSuccess means unsigned; the second pass in Normal mode then activates
        ' it rather than sending an update.
        Dim savedVerificationMode As VerificationModes = m_VerificationMode
        VerificationMode = VerificationModes.LocalOnly
        Dim ValStatus As ValidationStatus = VerifyLicense(False, SourceDocument)

        If ValStatus = ValidationStatus.TempSuccess Then
            VerificationMode = VerificationModes.Normal
            ValStatus = VerifyLicense(InstallAsync, SourceDocument)

            If ValStatus = ValidationStatus.Success Then
                Return m_InstallError
            Else
                Return InstallErrorResults.AsyncRequestStarted
            End If
        Else
            ' A signed or failing certificate falls through to an update request, with the
            ' caller's verification mode restored.
            VerificationMode = savedVerificationMode
        End If

        If Not m_TestMode Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Return InstallErrorResults.NoLicenseServers
            End If
        End If
        m_demorequest = False

        ' m_VersionUpdateOnly must be set after the VerifyLicense calls above, because
        ' InitializeLicenseData inside them resets it. It makes DoSyncInstall call Update
        ' instead of Activate2.
        If InstallAsync Then
            m_VersionUpdateOnly = True
            m_DeferredLicense = True
            CreateThread()
            m_InstallError = InstallErrorResults.AsyncRequestStarted
        Else
            m_VersionUpdateOnly = True
            m_InstallError = DoSyncInstall()
        End If

        Return m_InstallError
    End Function
#End Region

#Region "InstallLicense"

    ''' <summary>
    ''' Installs the license information
    ''' </summary>
    ''' <param name="InstallationCode">Text containing the product code and serial</param>
    ''' <param name="InstallMode">Direction for activation result and timing</param>
    ''' <returns>Result of immediate installation or AsyncRequestStarted if a background thread is used</returns>
    Public Function InstallLicense(ByVal InstallationCode As String, ByVal InstallMode As InstallationModes) As InstallErrorResults
        InitializeLicenseData()
        EnsureSharedLicense()

        If m_AppNameLocked Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        If m_ApplicationName = "" OrElse m_AppPassword = "" OrElse m_PublicKey = "" Then
            Trace("Application name, password or public key is not set", TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        ' Only SyncActivationRequired needs servers up front. The deferred modes accept an
        ' empty list, keep the saved pre-certificate and report NoLicenseServers from
        ' DoSyncInstall.
        If Not m_TestMode AndAlso InstallMode = InstallationModes.SyncActivationRequired Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If

        ' The code is checked locally against the application password, so a malformed code
        ' never reaches a server.
        Dim CodeVal As New InstallationCode2(InstallationCode, m_AppPassword)

        If CodeVal.IsValid = False Then Return InstallErrorResults.InvalidCode

        ' Create our certificate source based on the code 
        Dim PreCertificate As New LicenseValidator(CodeVal, m_ApplicationName, m_AppPassword, m_MatchAlgorithm, m_subscriptionExpiration)
        PreCertificate.SetSystemIdentifiers(m_AdditionalSystemElements, m_ExcludeDefaultSystemIdentifiers)
        PreCertificate.CustomData = m_CustomData
        ' The pre-certificate is unsigned. It becomes m_newdoc, which DoSyncInstall sends.
        m_newdoc = PreCertificate.CreateLicenseXml()

        m_demorequest = False

        Select Case InstallMode

            ' The pre-certificate is saved first, so the application can run deferred while
            ' the thread activates. m_emptyinstall lets DoSyncInstall delete it again if the
            ' server rejects the code.
            Case InstallationModes.AsyncAllowDeferred

                ' First save the precert
                SaveLicenseFile(m_newdoc, False)

                ' SaveLicenseFile reports failure only through m_InstallError.
                ' InitializeLicenseData set it to NoOperationCalled above, so CertSaveError
                ' here can only come from this save.
                If m_InstallError = InstallErrorResults.CertSaveError Then
                    Return m_InstallError
                End If

                m_emptyinstall = True
                m_DeferredLicense = True
                CreateThread()
                Return InstallErrorResults.AsyncRequestStarted

            ' Nothing is written before the server answers; only a signed reply is saved.
            Case InstallationModes.SyncActivationRequired
                m_InstallError = DoSyncInstall()
                Return m_InstallError

            ' Same as the asynchronous mode, but the activation runs on the caller's thread.
            Case InstallationModes.SyncAllowDeferred
                SaveLicenseFile(m_newdoc, False)

                If m_InstallError = InstallErrorResults.CertSaveError Then
                    Return m_InstallError
                End If

                m_DeferredLicense = True
                m_emptyinstall = True
                m_InstallError = DoSyncInstall()
                Return m_InstallError

        End Select
    End Function

    ''' <summary>
    ''' Allows installation of a Demo. 
    ''' </summary>
    ''' <param name="InstallMode">Specifies if the demo is to be installed synchronously, deferred synchronously if it cannot activate
    '''  or asynchronously</param>
    ''' <returns>Error code or info</returns>
    ''' <remarks>DemoExpiration must be set in order to use this method.</remarks>
    Public Function InstallDemo(ByVal InstallMode As InstallationModes) As InstallErrorResults
        InitializeLicenseData()
        EnsureSharedLicense()

        If m_AppNameLocked Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        If Not m_TestMode AndAlso InstallMode = InstallationModes.SyncActivationRequired Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If

        If m_ApplicationName = "" OrElse m_AppPassword = "" OrElse m_PublicKey = "" Then
            Trace("Application name, password or public key is not set", TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        ' DemoExpiration must be positive; 0 means no demo support.
        If m_DemoDays <= 0 Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidDemoRequest)
        End If

        ' Create our certificate source based on the number of demo days
        Dim ap As New LicenseValidator(Nothing, m_ApplicationName, m_AppPassword, m_MatchAlgorithm, m_subscriptionExpiration)
        ap.SetSystemIdentifiers(m_AdditionalSystemElements, m_ExcludeDefaultSystemIdentifiers)
        ap.CustomData = m_CustomData
        ap.DemoExpiration = m_DemoDays
        m_newdoc = ap.CreateLicenseXml()
        If InstallMode <> InstallationModes.SyncActivationRequired Then
            ' Save license file
            SaveLicenseFile(m_newdoc, False)
        End If
        m_demorequest = True

        Select Case InstallMode

            Case InstallationModes.AsyncAllowDeferred

                ' First save the precert
                SaveLicenseFile(m_newdoc, False)

                If m_InstallError = InstallErrorResults.CertSaveError Then
                    Return m_InstallError
                End If

                m_emptyinstall = True
                m_DeferredLicense = True
                CreateThread()
                Return InstallErrorResults.AsyncRequestStarted

            ' No pre-certificate is written in this mode, so a failed activation leaves no
            ' demo behind.
            Case InstallationModes.SyncActivationRequired
                m_InstallError = DoSyncInstall()
                Return m_InstallError

            Case InstallationModes.SyncAllowDeferred
                SaveLicenseFile(m_newdoc, False)

                If m_InstallError = InstallErrorResults.CertSaveError Then
                    Return m_InstallError
                End If

                m_emptyinstall = True
                m_DeferredLicense = True
                m_InstallError = DoSyncInstall()
                Return m_InstallError

        End Select
    End Function

    ''' <summary>
    ''' Contains the RuntimeKey that will be verified during VerifyRuntimeKey. 
    ''' </summary>
    ''' <remarks>Available only after the VerifyLicense call.</remarks>
    Public ReadOnly Property RuntimeKey() As String
        Get
            Return m_RuntimeKey
        End Get
    End Property

    ''' <summary>
    ''' Verifies the Runtime Key stored and exchanged with the server
    ''' </summary>
    ''' <returns>True if runtimekey passed, False if not.</returns>
    Public Function VerifyRuntimeKey(ByVal runtimekey As String) As Boolean
        ' A key has three comma-separated parts: a type letter, a value and a proof. For "S"
        ' the proof is checked as a signature over the GUID in the second part, using the
        ' public key. For "D" the third part is decrypted with a key derived from the
        ' application password and compared with the second part. Any parse or crypto
        ' exception yields False.
        If runtimekey = "" Then Return False
        Try
            Dim sarray() As String = runtimekey.Split(New Char() {","c})
            If sarray.Length <> 3 Then Return False

            Select Case sarray(0)
                Case "S" ' certificate based
                    Dim id As New Guid(sarray(1))
                    Return LicenseCrypto.VerifySignature(m_PublicKey, sarray(2), id)

                Case "D" ' known to the server
                    If sarray(1) = LicenseCrypto2.BytesToAscii(LicenseCrypto2.Decrypt(Convert.FromBase64String(sarray(2)),
                        LicenseCrypto2.HashToKey(m_AppPassword), Nothing)) Then
                        Return True
                    Else
                        Return False
                    End If
                Case Else
                    Return False
            End Select
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Verifies that an installation code is correctly formed and decryptable
    ''' </summary>
    ''' <param name="InstallCode">Installation code received from seller</param>
    ''' <returns>Returns a validity of the product code</returns>
    Public Function VerifyInstallationCode(ByVal InstallCode As String) As Boolean
        ' A local check only, using the password configured at the time of the call; no server
        ' is contacted.
        Dim CodeVal As New InstallationCode2(InstallCode, m_AppPassword)
        Return CodeVal.IsValid
    End Function

    ''' <summary>
    ''' Retrieves the result after completion of deferred installation - either License, Update or Demo
    ''' </summary>
    Public Event DeferredInstallComplete(ByVal Sender As Object, ByVal e As ClientLicenseEventArgs)

    ''' <summary>
    ''' Returns a string readable result of a ValidationStatus
    ''' </summary>
    Public Function GetResultDescription(ByVal ValidationResult As ValidationStatus) As String
        Dim result As String = System.Enum.GetName(GetType(ValidationStatus), ValidationResult)
        Return MachineLicenseException.GetLocalizedString(result)
    End Function

    ''' <summary>
    ''' Returns a string readable result of an InstallErrorResult
    ''' </summary>
    Public Function GetResultDescription(ByVal InstallationResult As InstallErrorResults) As String
        Dim result As String = System.Enum.GetName(GetType(InstallErrorResults), InstallationResult)
        ' GetName returns Nothing for values not defined in the enum, and Nothing equals "" in
        ' VB. Values from 10000 up are plugin codes: 10005 gives the PluginBlock text followed
        ' by " 10005".
        If result = "" AndAlso InstallationResult >= 10000 Then
            Return MachineLicenseException.GetLocalizedString(InstallErrorResults.PluginBlock.ToString) & " " & InstallationResult.ToString
        End If
        Return MachineLicenseException.GetLocalizedString(result)
    End Function

#End Region

#Region "Miscellaneous functions - Updates, Plugins, EDLSC"

    ''' <summary>
    ''' Connects to the server to check for any updates
    ''' </summary>
    ''' <returns>The date of the newer version or MinValue if no new version is available</returns>
    Public Function LastUpdateDate() As Date
        ' Needs InstallationSerial from a successful VerifyLicense; without it no server is
        ' asked.
        If m_InstallationSerial = "" Then Return DateTime.MinValue
        Dim activator As New ActivationCaller
        Dim returner As DateTime
        Dim found As Boolean = False
        activator.AllowAutoRedirect = True

        ' Servers are tried in order. One that throws or reports MinValue is skipped, and the
        ' first real date wins.
        For Each servername As String In m_LicenseServers
            activator.Url = servername
            If Not m_proxy Is Nothing Then
                activator.Proxy = m_proxy
            End If
            If Not m_credentials Is Nothing Then
                activator.Credentials = m_credentials
            End If
            returner = DateTime.MinValue
            Try
                returner = activator.LatestUpdate(m_InstallationSerial)
            Catch ex As Exception
                ' Ignore error, try the next server
            End Try

            If returner > DateTime.MinValue Then
                Return returner
            End If

        Next

        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' Executes a plugin method on the server and returns the result
    ''' </summary>
    ''' <param name="objectname">Name of the plugin object</param>
    ''' <param name="DirectGUID">Must be given when the certificate is skipped</param>
    ''' <param name="params">Parameters passed to the plugin</param>
    ''' <param name="SkipCertificate">When true, no certificate is sent</param>
    Public Function PluginCommand(ByVal objectname As String, ByVal DirectGUID As String, ByVal params As IDictionary, ByVal SkipCertificate As Boolean) As Object
        Dim activator As ActivationCaller

        Dim edlsc As String
        Dim symmetrickey As Byte() = Nothing
        Dim hashkey As Byte() = Nothing
        Dim encryptedresult As Byte()
        Dim decrypted As Byte()
        Dim result As IDictionary = Nothing ' return value
        Dim activatesuccess As Boolean

        EnsureSharedLicense()

        If m_ApplicationName = "" OrElse m_AppPassword = "" OrElse m_PublicKey = "" Then
            Trace("ApplicationName, Password or PublicKey are not set in PluginCommand", TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        If objectname = "" Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "ObjectName")
        End If

        ' Unless the certificate is skipped, the last VerifyLicense must have found a licensed
        ' or demo installation whose key is not disabled.
        If Not SkipCertificate Then
            If (m_newdoc Is Nothing) OrElse Not (Licensed Or DemoVersion) OrElse KeyDisabled Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PluginClientNoLicense)
            End If
        End If

        If Not m_TestMode Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If

        ' Without a certificate, the GUID is the only identification sent, so it is required.
        If SkipCertificate AndAlso DirectGUID = "" Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PluginCertRequired)
        End If

        Try
            ' BuildLicenseXml fills hashkey, and the server reply below is decrypted with that
            ' same key.
            edlsc = LicenseCrypto.BuildLicenseXml(m_PublicKey, If(SkipCertificate, Nothing, m_newdoc), DirectGUID, params, symmetrickey, hashkey).ToString

        Catch ex As Exception
            Trace("Unable to create eCertificate", ex, TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.ClientConfigurationError, ex, Nothing)
        End Try

        ' The loop below stops at the first server that answers without an exception, so the
        ' command runs once. activatesuccess records that one did.
        activator = New ActivationCaller
        activator.Timeout = m_ServerTimeoutSecs
        activator.AllowAutoRedirect = True

        ' Go through the list 
        For Each servername As String In m_LicenseServers
            activator.Url = servername

            If Not m_proxy Is Nothing Then
                activator.Proxy = m_proxy
            End If

            If Not m_credentials Is Nothing Then
                activator.Credentials = m_credentials
            End If

            Try
                Trace("Calling PluginCommand on: " & activator.Url & " at " & Now.ToString, TraceLevel.Verbose)
                encryptedresult = activator.ClientPluginCall(objectname, m_ApplicationName, edlsc)

                ' Only comes here in the case the call was a success 
                If Not encryptedresult Is Nothing Then
                    decrypted = LicenseCrypto2.Decrypt(encryptedresult, hashkey, Nothing)
                    result = DictionarySerializer.BDeserialize(decrypted)
                End If
                Trace("Update complete at: " & activator.Url & " at " & Now.ToString, TraceLevel.Verbose)
                activatesuccess = True
                Exit For
            Catch ex As Exception
                Trace("Exception on Activation server " & activator.Url, ex, TraceLevel.Error)
            End Try
        Next

        If activatesuccess = False Then
            Trace("No server was succesfully reached", TraceLevel.Warning)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PluginNoServer)
        End If

        ' A reply holding only the key "dlsresult" is unwrapped to that single value; any
        ' other dictionary is returned whole.
        If Not result Is Nothing AndAlso result.Keys.Count = 1 AndAlso result.Contains("dlsresult") Then
            Return result.Item("dlsresult")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Creates an encrypted and encoded representation of the underlying license information 
    ''' used to request an activation or update for an application. 
    ''' </summary>
    ''' <returns>XML document containing a license file.</returns>
    Public Function GetEDLSC() As System.Xml.Linq.XDocument
        Dim newdoc As System.Xml.Linq.XDocument   ' return value

        Dim symmetricencryptkey As Byte() = Nothing
        Dim hashkey As Byte() = Nothing
        Dim ExtraData As IDictionary = Nothing

        EnsureSharedLicense()

        If m_ApplicationName = "" OrElse m_AppPassword = "" OrElse m_PublicKey = "" Then
            Trace("ApplicationName, Password or PublicKey are not set in GetEDLSC", TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        Try
            ' m_newdoc is the certificate from the last verify, install or save, and
            ' ExtraInstallData travels with it.
            newdoc = LicenseCrypto.BuildLicenseXml(m_PublicKey, m_newdoc, Nothing, ExtraInstallData, symmetricencryptkey, hashkey)
        Catch ex As Exception
            Trace("Unable to create eCertificate", ex, TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.ClientConfigurationError, ex, Nothing)
        End Try

        Return newdoc

    End Function

    ''' <summary>
    ''' Verifies the EDLSC Payload and installs the license
    ''' </summary>
    ''' <returns>Validation status of the contained certificate</returns>
    Public Function VerifyEDLSC(ByVal edlsc As System.Xml.Linq.XDocument) As ValidationStatus
        Dim CertificateContent As XmlDocument = Nothing
        Dim certificatestring As String = Nothing
        Dim ExtraData As IDictionary = Nothing
        Dim certificateenckey As Byte() = Nothing  ' The encrypted key

        Try

            LicenseCrypto.DecryptLicenseDocument(m_PublicKey, edlsc, certificateenckey, CertificateContent, ExtraData, certificatestring)

        Catch ex As Exception

            Trace("Unable to process incoming EDLSC file in VerifyEDLSC", ex, TraceLevel.Error)
            Return ValidationStatus.InvalidCertificate

        End Try

        ' ExtraInstallData is replaced by what the payload carried, Nothing included, before
        ' verification. Like the property setter, this throws AsyncInProgress while a
        ' background request runs.
        ExtraInstallData = ExtraData
        Return VerifyLicense(False, CertificateContent)
    End Function

    ''' <summary>
    ''' Verifies the EDLSC Payload using a symmetric key and installs the license
    ''' </summary>
    ''' <returns>Validation status of the contained certificate</returns>
    Public Function VerifyEDLSC(ByVal edlsc As System.Xml.Linq.XDocument, ByVal SymmetricKey As Byte()) As ValidationStatus
        Dim CertificateContent As XmlDocument = Nothing
        Dim certificatestring As String = Nothing
        Dim ExtraData As IDictionary = Nothing

        Try
            ' This overload decrypts with a symmetric key the caller already holds, instead of
            ' the public key.
            LicenseCrypto.ExtractCertificateAndData(edlsc, SymmetricKey, CertificateContent, ExtraData, certificatestring)

        Catch ex As Exception

            Trace("Unable to process incoming EDLSC file in VerifyEDLSC", ex, TraceLevel.Error)
            Return ValidationStatus.InvalidCertificate

        End Try

        ExtraInstallData = ExtraData
        Return VerifyLicense(False, CertificateContent)
    End Function

#End Region

#Region "LicenseFile and SaveLicense"

#Region "RegisterResources"

    ''' <summary>
    ''' Loads the resource containing the licensing information from an assembly
    ''' </summary>
    ''' <param name="ResourceName">Name of the resource where embedded licensing information is stored.</param>
    <SecuritySafeCritical()>
    Private Sub LoadFromResourceAlreadySecure(ByVal callerassembly As Assembly, ByVal ResourceName As String)

        ' Finds a manifest resource whose name ends with ResourceName plus ".resources". Names
        ' are compared without regard to case and on whole dot-separated parts.
        Dim resourceNames As String()
        Dim lowerName As String
        Dim nameParts As String()
        Dim partCount As Integer

        Dim resinput As Stream = Nothing
        Dim rr As ResourceReader = Nothing

        ' Assert resource serialization permission 

        Try
            ' A refused assert is only traced; loading continues with the caller's own
            ' permissions.
            Dim secpermit As New SecurityPermission(SecurityPermissionFlag.SerializationFormatter)
            secpermit.Assert()
        Catch ex As Exception
            Trace("Unable to assert serialization permission during MachineLicense LoadFromResource", TraceLevel.Info)
        End Try

        If m_AppNameLocked Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If
        Try

            resourceNames = callerassembly.GetManifestResourceNames()
            If resourceNames Is Nothing Then
                Trace("No resources found in calling assembly (MachineLicense LoadFromResource)", TraceLevel.Error)
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidLicenseResource, DirectCast(Nothing, Exception), ResourceName)
            End If

            ' Example: "License" becomes "license.resources", which has 2 parts.
            ' "MyApp.Properties.License.resources" has 4 parts, and its last 2 joined give
            ' "license.resources", a match. "MyLicense.resources" does not match, because
            ' parts are compared whole. The first match wins; with none, the name is used as
            ' given, without the ".resources" suffix.
            lowerName = (ResourceName & ".resources").ToLower
            Dim separators As Char() = New Char() {"."c}
            nameParts = lowerName.Split(separators)
            partCount = nameParts.Length

            For Each candidate As String In resourceNames
                Dim candidateParts As String() = candidate.ToLower.Split(separators)
                Dim candidateCount As Integer = candidateParts.Length

                If partCount = candidateCount Then
                    If lowerName = candidate.ToLower Then
                        ResourceName = candidate
                        Exit For
                    End If
                ElseIf candidateCount > partCount Then
                    Dim s As String = String.Join(".", candidateParts, candidateCount - partCount, partCount)

                    If lowerName = s Then
                        ResourceName = candidate
                        Exit For
                    End If
                End If
            Next

            Trace("Found Resource " & ResourceName & "(MachineLicense LoadFromResource)", TraceLevel.Verbose)
            resinput = callerassembly.GetManifestResourceStream(ResourceName)
            If resinput Is Nothing Then
                Trace("Unable to obtain resource stream for " & ResourceName & "(MachineLicense LoadFromResource)", TraceLevel.Error)
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidLicenseResource, ResourceName)
            End If

            ' Permit loading of licensing resource streams saved under the old algorithm. 
            m_MatchAlgorithm = BuiltInMatchAlgorithms.originalloose

            ' The algorithm is set before LoadResource, so an "f" entry in the resource can
            ' replace it.
            rr = New ResourceReader(resinput)

            LoadResource(rr)

        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before the stream it reads, on success and on failure
            ' alike.
            If Not rr Is Nothing Then rr.Close()
            If Not resinput Is Nothing Then resinput.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Entries may come in any order. The password is decrypted only after the loop, because
    ''' its key is derived from the application name in entry "d". Values read here bypass the
    ''' property setters, so their range and pattern checks are not applied, nor is the
    ''' activator.asmx suffix added to the server. A value of the wrong type throws on
    ''' conversion and ends in ErrorInResource.
    ''' </summary>
    Private Sub LoadResource(ByVal rr As IResourceReader)

        Dim remainingbinaryresource As Byte() = Nothing
        Dim li As Integer
        Dim des As System.Collections.IDictionaryEnumerator
        Dim s As String

        Try
            des = rr.GetEnumerator

            Do While des.MoveNext
                Trace("MachineLicense LoadFromResource: Reading: " & des.Key.ToString, TraceLevel.Info)

                s = des.Key.ToString  ' Access the key value
                If s = "a" Then ' demoexpiration
                    m_DemoDays = CInt(des.Value)
                ElseIf s = "b" Then
                    remainingbinaryresource = CType(des.Value, Byte())
                ElseIf s = "c" Then
                    m_PublicKey = des.Value.ToString
                ElseIf s = "d" Then
                    m_ApplicationName = des.Value.ToString
                    m_LicenseFileName = Nothing
                ElseIf s = "e" Then
                    li = CInt(des.Value)
                    ' An "e" of 0 means no subscription. Any other value counts days from when
                    ' the resource is loaded, not from installation: 30 expires thirty days
                    ' after loading, and -5 is already expired.
                    If li = 0 Then
                        m_subscriptionExpiration = DateTime.MinValue
                    Else
                        m_subscriptionExpiration = Now.AddDays(li)
                    End If
                ElseIf s = "f" Then
                    m_MatchAlgorithm = CType(des.Value, BuiltInMatchAlgorithms)
                ElseIf s = "DefaultHost" Then
                    ' A resource names at most one server, stored exactly as given.
                    m_LicenseServers = New String() {des.Value.ToString}
                End If
            Loop
            m_AppPassword = LicenseCrypto2.BytesToAscii(LicenseCrypto2.Decrypt(remainingbinaryresource, LicenseCrypto2.HashToKey(m_ApplicationName), Nothing))
        Catch ex As Exception
            Trace("MachineLicense LoadFromResource unable to decrypt password: " & ex.Message, TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidLicenseResource, ex, ResourceName)
        End Try

    End Sub
#End Region

    ''' <summary>
    '''  Loads the license file.
    ''' </summary>
    Private Sub LoadLicenseFile()
        Dim doc As New XmlDocument
        Try
            doc.Load(LicenseFilePath)
            m_newdoc = doc
        Catch ex As Exception
            Trace(ex.Message, TraceLevel.Error)
            m_newdoc = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Saves a license document
    ''' </summary>
    ''' <remarks>Operates using the standard LicenseFilePath 
    ''' or the LicenseFilePath specified in the SaveLicense event</remarks>
    <SecuritySafeCritical()>
    Private Sub SaveLicenseFile(ByVal source As XmlDocument, ByVal DontOverwrite As Boolean)

        Trace("SaveLicenseFile called", TraceLevel.Verbose)
        If source Is Nothing Then
            Trace("SaveLicenseFile called with null document", TraceLevel.Warning)
            Exit Sub
        End If

        ' The document becomes the held certificate before any save is tried, so it stays
        ' current even if writing fails.
        m_newdoc = source
        Dim activeDiskName As String
        activeDiskName = m_LicenseFileName

        ' Nothing and "" both take the derived path here.
        If activeDiskName = "" Then activeDiskName = LicensePathResolver.GuessLicensePath(m_ApplicationName, True)

        Dim sle As New SaveLicenseEventArgs(source, activeDiskName, DontOverwrite, m_ApplicationName)

        Try
            ' A SaveLicense handler may change the path or the mode. If it left the suggested
            ' path alone, no path was set explicitly and the mode is SaveToDisk, the file goes
            ' to the path derived with False instead.
            RaiseEvent SaveLicense(Me, sle)

            If sle.LicenseFilePath = activeDiskName AndAlso m_LicenseFileName = "" AndAlso sle.SaveLicenseMode = SaveLicenseModes.SaveToDisk Then
                sle.LicenseFilePath = LicensePathResolver.GuessLicensePath(m_ApplicationName, False)
            End If

            ' Store a clone of the event arguments so that in the event 
            ' our certificate path is changed later we still know where it was
            ' stored temporarily. This allows reset. 
            m_InstalledTempCertParams = CType(sle.Clone, SaveLicenseEventArgs)

            ' With CustomSave the handler does the storing and nothing is written here. The
            ' parameters kept above still let KillRecentLicense find it.
            If sle.SaveLicenseMode = SaveLicenseModes.CustomSave Then
                Trace("Exiting SaveLicenseFile - CustomSave mode", TraceLevel.Verbose)
                Exit Sub
            End If
        Catch ex As Exception
            ' Errors are reported only by setting m_InstallError to CertSaveError; callers
            ' must check it after the call.
            Trace("Exception during SaveLicense event: ", ex, TraceLevel.Error)
            m_InstallError = InstallErrorResults.CertSaveError
            Exit Sub
        End Try

        'Save the license file.
        Select Case sle.SaveLicenseMode

            Case SaveLicenseModes.SaveToDisk
                Try
                    ' DontOverwrite leaves an existing file untouched and returns silently.
                    ' When no file exists, a DemoInstallOnRegisteredSystem result becomes
                    ' DemoInstallOnPrevRegisteredSystem before the write.
                    If DontOverwrite Then
                        Dim licenseFile As New FileInfo(sle.LicenseFilePath)
                        If (licenseFile.Exists) Then
                            ' file exists and we don't want to replace it
                            Trace("Exiting SafeLicenseFile - file exists and DontOverwrite specified", TraceLevel.Info)
                            Exit Sub
                        End If

                        ' Reset results for silent installations
                        If m_InstallError = InstallErrorResults.DemoInstallOnRegisteredSystem Then
                            m_InstallError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                        End If
                    End If
                    source.Save(sle.LicenseFilePath)
                Catch ex As Exception
                    Trace("Exception saving license file: ", ex, TraceLevel.Error)
                    ' Permissions problem or some other issue
                    m_InstallError = InstallErrorResults.CertSaveError

                End Try

            Case SaveLicenseModes.SaveToMachineIsolatedStorage, SaveLicenseModes.SaveToUserIsolatedStorage,
                    SaveLicenseModes.SaveToMachineThenUserIsolatedStorage

                Try
                    Dim p As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                    p.Assert()
                Catch ex As Exception
                    Trace("Unable to assert Isolated Storage permission during MachineLicense SaveLicenseFile", TraceLevel.Verbose)
                End Try
                Try
                    ' For SaveToMachineThenUserIsolatedStorage this may be the user store,
                    ' when the machine store is unavailable.
                    Dim myisostore As System.IO.IsolatedStorage.IsolatedStorageFile = GetIsoStorageFile(sle.SaveLicenseMode)

                    If DontOverwrite Then
                        Dim fileNames As String() = myisostore.GetFileNames(sle.IsolatedStorageName)

                        If fileNames IsNot Nothing AndAlso fileNames.Length > 0 Then
                            ' file exists and we don't want to replace it
                            Trace("Exiting SafeLicenseFile - isolated storage file exists and DontOverwrite specified", TraceLevel.Info)
                            Exit Sub
                        End If

                        ' Reset results for silent installations
                        If m_InstallError = InstallErrorResults.DemoInstallOnRegisteredSystem Then
                            m_InstallError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                        End If
                    End If

                    ' Creating the directory is best effort. A bare file name such as
                    ' "app.lic" gives "" here, and any failure is ignored; the file creation
                    ' below reports real problems.
                    Dim dname As String = Path.GetDirectoryName(sle.IsolatedStorageName)
                    Try
                        myisostore.CreateDirectory(dname)
                    Catch ex As Exception
                    End Try
                    ' FileMode.Create replaces an existing file.
                    Dim outfile As IsolatedStorageFileStream = New IsolatedStorageFileStream(sle.IsolatedStorageName, FileMode.Create, myisostore)

                    source.Save(outfile)
                    outfile.Close()
                    outfile.Dispose()

                    myisostore.Close()
                    myisostore.Dispose()
                Catch ex As Exception
                    Trace("Exception saving license file: ", ex, TraceLevel.Error)
                    ' Permissions problem or some other issue
                    m_InstallError = InstallErrorResults.CertSaveError
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' The machine-scoped modes try the machine store first.
    ''' SaveToMachineThenUserIsolatedStorage falls back to the user store;
    ''' SaveToMachineIsolatedStorage does not and yields Nothing, as do SaveToDisk and
    ''' CustomSave. With strong-name host evidence, the StrongName evidence type identifies both
    ''' domain and assembly.
    ''' </summary>
    Private Function GetIsoStorageFile(ByVal ssm As SaveLicenseModes) As System.IO.IsolatedStorage.IsolatedStorageFile
        Dim isoFile As System.IO.IsolatedStorage.IsolatedStorageFile = Nothing

        Try
            If ssm = SaveLicenseModes.SaveToMachineIsolatedStorage OrElse ssm = SaveLicenseModes.SaveToMachineThenUserIsolatedStorage Then
                If AppDomainHasStrongName() Then
                    isoFile = IsolatedStorageFile.GetStore(IsolatedStorageScope.Machine Or IsolatedStorageScope.Domain Or IsolatedStorageScope.Assembly, GetType(StrongName), GetType(StrongName))
                Else
                    isoFile = IsolatedStorageFile.GetMachineStoreForDomain
                End If

                Trace("Succesfully created machine store (isolated storage)", TraceLevel.Verbose)
                Return isoFile
            End If
        Catch ex As Exception
            ' Not permitted or not available 
            Trace("Unable to create machine store (isolated storage): ", ex, TraceLevel.Info)
        End Try

        Try
            If ssm = SaveLicenseModes.SaveToMachineThenUserIsolatedStorage OrElse ssm = SaveLicenseModes.SaveToUserIsolatedStorage Then
                If AppDomainHasStrongName() Then
                    isoFile = IsolatedStorageFile.GetStore(IsolatedStorageScope.User Or IsolatedStorageScope.Domain Or IsolatedStorageScope.Assembly, GetType(StrongName), GetType(StrongName))
                Else
                    isoFile = IsolatedStorageFile.GetUserStoreForDomain
                End If
            End If
            Trace("Succesfully created user store (isolated storage)", TraceLevel.Info)
            Return isoFile
        Catch ex As Exception
            ' Not permitted or not available 
            Trace("Unable to create user store (isolated storage): ", ex, TraceLevel.Error)
        End Try
        Return Nothing

    End Function

    <SecuritySafeCritical()>
    Private Function AppDomainHasStrongName() As Boolean

        Try
            Dim p As New SecurityPermission(SecurityPermissionFlag.ControlEvidence)
            p.Assert()

        Catch ex As Exception
            Trace("Unable to assert ControlEvidence permission during MachineLicense AppDomainHasStrongName", TraceLevel.Verbose)
        End Try

        ' Only host evidence is examined.
        Dim appEvidence As Evidence = AppDomain.CurrentDomain.Evidence
        Dim eEnumerator As System.Collections.IEnumerator = appEvidence.GetHostEnumerator()
        While eEnumerator.MoveNext()
            If Not eEnumerator.Current Is Nothing AndAlso TypeOf eEnumerator.Current Is StrongName Then
                Return True
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' Calls the KillRecentLicense event and removes the recently saved temporary certificate
    ''' </summary>
    Private Sub KillRecentInstalledTempCert()

        ' The parameters come from the last SaveLicenseFile. They are not cleared afterwards,
        ' so a second call acts on the same location.
        If m_InstalledTempCertParams Is Nothing Then
            Trace("KillRecentTempCert called when m_InstalledTempCertParams is null", TraceLevel.Warning)
            Exit Sub
        End If

        Try
            ' Handlers get a clone, so they cannot change where the deletion below acts.
            ' Exceptions from handlers are only traced.
            RaiseEvent KillRecentLicense(Me, CType(m_InstalledTempCertParams.Clone, SaveLicenseEventArgs))
        Catch ex As Exception
            Trace("KillRecentTempCert exception raised in KillRecentLicense event", ex, TraceLevel.Warning)
        End Try

        Select Case m_InstalledTempCertParams.SaveLicenseMode

            ' For CustomSave the KillRecentLicense handler is the only thing that removes the
            ' certificate.
            Case SaveLicenseModes.CustomSave
            Case SaveLicenseModes.SaveToDisk
                Try
                    Dim FInfo As New FileInfo(m_InstalledTempCertParams.LicenseFilePath)
                    If FInfo.Exists Then
                        FInfo.Delete()
                    End If
                Catch
                    ' Just never mind if anything happens here
                    Trace("KillRecentTempCert failed to delete temp file", TraceLevel.Warning)
                End Try

            Case SaveLicenseModes.SaveToMachineIsolatedStorage,
                    SaveLicenseModes.SaveToUserIsolatedStorage, SaveLicenseModes.SaveToMachineThenUserIsolatedStorage
                Try
                    Dim p As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                    p.Assert()
                Catch ex As Exception
                    Trace("Unable to assert Isolated Storage permission during MachineLicense KillRecentTempCert", TraceLevel.Verbose)
                End Try
                Try
                    Dim isoStore As System.IO.IsolatedStorage.IsolatedStorageFile = GetIsoStorageFile(m_InstalledTempCertParams.SaveLicenseMode)

                    Dim fileNames As String() = isoStore.GetFileNames(m_InstalledTempCertParams.IsolatedStorageName)
                    If fileNames IsNot Nothing AndAlso fileNames.Length > 0 Then
                        isoStore.DeleteFile(m_InstalledTempCertParams.IsolatedStorageName)
                    End If

                    isoStore.Close()
                    isoStore.Dispose()
                Catch ex As Exception
                    Trace("KillRecentTempCert failed to delete isolated storage temp file: " & m_InstalledTempCertParams.IsolatedStorageName, TraceLevel.Warning)
                End Try

        End Select

        ' The held certificate and the deferred state are cleared even when deletion failed.
        m_newdoc = Nothing
        m_DeferredLicense = False
    End Sub

#End Region

#Region "Miscellanous methods"

    ''' <summary>
    ''' Does the install activation synchronously and returns the result.
    ''' </summary>
    ''' <returns>Indication of the install result</returns>
    Private Function DoSyncInstall() As InstallErrorResults
        ' Sends the held certificate to each server in order and stores any signed reply. A
        ' direct call from VerifyLicense, UpdateCertificate or an install method runs with the
        ' lock clear and raises no event.
        Dim saveemptyflag As Boolean
        Dim signed As SigningResults
        Dim done As Boolean
        Dim newsd As Byte() = Nothing          ' Serverdata
        Dim bytestorage As Byte()
        Dim extradatabytes As Byte() = Nothing
        Dim wasEmptyInstall As Boolean
        Dim newdoc As XmlDocument = Nothing
        Dim symmetricencryptkey As Byte() = Nothing
        Dim hashkey As Byte() = Nothing
        Dim activator As ActivationCaller
        Dim alg As String

        ' The flag is read and cleared at once, so it applies to this attempt only. An update
        ' request always treats it as False, so a rejected update never removes the stored
        ' certificate.
        wasEmptyInstall = m_emptyinstall
        m_emptyinstall = False
        If m_VersionUpdateOnly Then
            wasEmptyInstall = False
        End If

        If Not m_TestMode Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                m_InstallError = InstallErrorResults.NoLicenseServers
                Return m_InstallError
            End If
        End If

        Trace("DoSyncInstall called at " & Now.ToString, TraceLevel.Verbose)

        Try
            Try
                ' This call fills symmetricencryptkey and hashkey for this request. The same
                ' hashkey encrypts the extra data and later decrypts the server reply, so all
                ' three must come from this one call.
                bytestorage = LicenseCrypto.EncryptLicenseData(m_PublicKey, m_newdoc, symmetricencryptkey, hashkey)
                If Not m_ExtraInstallData Is Nothing Then
                    extradatabytes = LicenseCrypto2.Encrypt(DictionarySerializer.BSerialize(m_ExtraInstallData), hashkey, Nothing)
                End If
                Trace("CertificateToBytes complete at " & Now.ToString, TraceLevel.Verbose)
                ' Both values are needed. Either one missing ends the attempt as
                ' InvalidCertificate before any server is called.
                If bytestorage Is Nothing OrElse symmetricencryptkey Is Nothing Then
                    Trace("CertificateToBytes failed: ", TraceLevel.Error)
                    If bytestorage Is Nothing Then
                        Trace("No certificate returned", TraceLevel.Error)
                    End If
                    If symmetricencryptkey Is Nothing Then
                        Trace("No symmetric key generated", TraceLevel.Error)
                    End If
                    m_InstallError = InstallErrorResults.InvalidCertificate
                    Return InstallErrorResults.InvalidCertificate
                End If
            Catch ex As Exception
                Trace("Exception on CertificateToBytes: ", ex, TraceLevel.Error)
                m_InstallError = InstallErrorResults.InvalidCertificate
                Return InstallErrorResults.InvalidCertificate
            End Try

            ' Test mode builds the request but never calls a server. It reports
            ' DeferServerError, which removes nothing, so the deferred install modes keep
            ' their saved pre-certificate.
            If m_TestMode Then
                m_InstallError = InstallErrorResults.DeferServerError
                Return InstallErrorResults.DeferServerError
            End If

            ' Go through the list 

            activator = New ActivationCaller
            activator.Timeout = m_ServerTimeoutSecs
            activator.AllowAutoRedirect = True
            For Each ServerURL As String In m_LicenseServers
                ' Each server name represents a potential fail-over so we must go
                ' through the servers in order.
                Try
                    activator.Url = ServerURL
                Catch ex As Exception
                    Trace("DoSyncInstall: Invalid License Server URL", ex, TraceLevel.Warning)
                End Try

                If Not m_proxy Is Nothing Then
                    activator.Proxy = m_proxy
                End If

                If Not m_credentials Is Nothing Then
                    activator.Credentials = m_credentials
                End If

                Try
                    If m_VersionUpdateOnly Then
                        Trace("Calling Update on: " & activator.Url & " at " & Now.ToString, TraceLevel.Verbose)
                        newsd = activator.Update(m_ApplicationName, bytestorage, symmetricencryptkey, signed, m_IpResult, extradatabytes)
                        Trace("Update complete at: " & activator.Url & " at " & Now.ToString, TraceLevel.Verbose)
                    Else
                        Trace("Calling Activate on: " & activator.Url & " at " & Now.ToString, TraceLevel.Verbose)
                        newsd = activator.Activate2(m_ApplicationName, bytestorage, symmetricencryptkey, signed, m_IpResult, extradatabytes)
                        Trace("Activate complete at: " & activator.Url & " at " & Now.ToString, TraceLevel.Verbose)
                    End If

                    ' A Nothing reply is not an error. done is still set and the verdict alone
                    ' decides what follows; no document will be saved.
                    If Not newsd Is Nothing Then
                        Trace("Byte stream returned - decrypting", TraceLevel.Verbose)
                        newsd = LicenseCrypto2.Decrypt(newsd, hashkey, Nothing)
                    Else
                        Trace("DoSyncInstall: No byte stream returned", TraceLevel.Info)
                    End If

                    done = True

                    alg = [Enum].GetName(GetType(SigningResults), signed)
                    Trace("Signing results: " & alg, TraceLevel.Info)
                    ' ServerError and NoSuchApplication move on to the next server. Any other
                    ' verdict ends the loop, a rejection included. If the last server answers
                    ' ServerError, the loop ends with that verdict, because done is already
                    ' True.
                    Select Case signed
                        Case SigningResults.ServerError, SigningResults.NoSuchApplication
                            Trace(" - continuing to next server at " & Now.ToString, TraceLevel.Info)
                            Continue For
                        Case Else
                            Trace(" - operation complete at " & Now.ToString, TraceLevel.Info)
                            Exit For

                    End Select
                Catch ex As Exception

                    ' Server unreachable or something strange
                    Trace("Exception on Activation server " & activator.Url, ex, TraceLevel.Error)
                End Try
            Next

            ' Only when every server threw is the verdict replaced by NoLicenseServer.
            If done = False Then ' Go through all servers, all failed
                Trace("No server was succesfully reached", TraceLevel.Warning)
                signed = SigningResults.NoLicenseServer
            End If

            ' Return result version of the certificate (if exists)
            If Not newsd Is Nothing Then
                Dim ms As New MemoryStream(newsd)

                newdoc = New XmlDocument
                ' XmlDocument.Load throws on a malformed reply; the outer Catch then reports
                ' ServerError.
                newdoc.Load(ms)
                Trace("Bytestream loaded into XML", TraceLevel.Verbose)
            Else
                Trace("DoSyncInstall: No bytestream retreived", TraceLevel.Warning)
            End If

            Trace("DoSyncInstall signingresults: " & signed.ToString, TraceLevel.Info)
            ' Four rejections also remove the pre-certificate: AlreadySigned, CertInvalid,
            ' CodeReuseBlock and InvalidCode. This happens only when this attempt follows an
            ' install that saved one.
            Select Case signed
                Case SigningResults.AlreadySigned ' Shouldn't happen 
                    m_InstallError = InstallErrorResults.InvalidCertificate
                    If wasEmptyInstall Then
                        KillRecentInstalledTempCert()
                    End If

                Case SigningResults.CertInvalid
                    m_InstallError = InstallErrorResults.InvalidCertificate
                    If wasEmptyInstall Then
                        KillRecentInstalledTempCert()
                    End If

                Case SigningResults.CodeReuseBlock
                    m_InstallError = InstallErrorResults.CodeReuseBlocked
                    If wasEmptyInstall Then
                        KillRecentInstalledTempCert()
                    End If

                Case SigningResults.CodeReuseWarning
                    m_InstallError = InstallErrorResults.CodeReuseWarning

                Case SigningResults.DemoExpired
                    m_InstallError = InstallErrorResults.DemoExpired

                ' Right after a deferred install, or while an unsigned demo is being checked
                ' in the background, this becomes DemoInstallOnPrevRegisteredSystem. Otherwise
                ' saveemptyflag makes the save below skip an existing file. If no file exists
                ' yet, SaveLicenseFile changes the result to DemoInstallOnPrevRegisteredSystem
                ' before writing.
                Case SigningResults.DemoInstallOnRegisteredSystem

                    If wasEmptyInstall Then
                        m_InstallError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                    ElseIf m_DeferredLicense AndAlso m_DemoVersion Then
                        m_InstallError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                    Else
                        m_InstallError = InstallErrorResults.DemoInstallOnRegisteredSystem
                        saveemptyflag = True
                    End If

                Case SigningResults.InvalidCode
                    m_InstallError = InstallErrorResults.InvalidCode
                    If wasEmptyInstall Then
                        KillRecentInstalledTempCert()
                    End If

                Case SigningResults.NoSuchApplication
                    m_InstallError = InstallErrorResults.NoSuchApplication

                Case SigningResults.ServerError
                    m_InstallError = InstallErrorResults.ServerError

                Case SigningResults.Success
                    m_InstallError = InstallErrorResults.NoError

                Case SigningResults.NoLicenseServer
                    m_InstallError = InstallErrorResults.NoLicenseServers

                Case SigningResults.SubscriptionExpired
                    m_InstallError = InstallErrorResults.SubscriptionExpired

                Case SigningResults.InstallKeyDisabled
                    m_InstallError = InstallErrorResults.InstallKeyDisabled

                Case SigningResults.UpdateConflict
                    m_InstallError = InstallErrorResults.UpdateDBConflict

                Case SigningResults.PluginBlock
                    m_InstallError = InstallErrorResults.PluginBlock

            End Select

            ' saveemptyflag becomes the DontOverwrite argument. DeferredLicense is cleared
            ' only when the save did not report CertSaveError, so a signed certificate that
            ' could not be stored still counts as deferred. Without a reply document nothing
            ' is saved and DeferredLicense keeps its value.
            If Not newdoc Is Nothing Then
                ' Saving the license file MUST be done BEFORE clearing the empty installed flag
                SaveLicenseFile(newdoc, saveemptyflag)
                If m_InstallError <> InstallErrorResults.CertSaveError Then
                    m_DeferredLicense = False
                End If
            Else
                Trace("DoSyncInstall: No final processing - newdoc is null", TraceLevel.Info)

            End If

            Return m_InstallError
        Catch ex As Exception
            ' Anything thrown outside the per-server calls is reported as ServerError.
            Trace("DoSyncInstall: Exception occurred", ex, TraceLevel.Error)
            m_InstallError = InstallErrorResults.ServerError
            Return m_InstallError
        Finally
            ' Only a run started by CreateThread has the lock set, so this is where an
            ' asynchronous request ends. The lock is released before the event is raised, so a
            ' handler can call back into this instance without AsyncInProgress. The event is
            ' raised on the install thread, not on the thread that started the request.
            If m_AppNameLocked Then
                ' Come out of an asynchronous call
                m_AppNameLocked = False
                RaiseEvent DeferredInstallComplete(Me, New ClientLicenseEventArgs(m_InstallError))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Creates a thread which calls the sync install
    ''' </summary>
    Private Function CreateThread() As InstallErrorResults
        ' The lock is set before Start, so no setter or other verify or install call can run
        ' until DoSyncInstall releases it. The thread is a foreground thread, so the process
        ' does not end until the activation attempt has finished.
        m_InstallThread = New Thread(AddressOf ActivationThread)

        m_InstallThread.Name = "InstallActivationThread"
        ' The install thread's stack holds no application code, so the license path is resolved
        ' here, on the caller's thread.
        If m_LicenseFileName Is Nothing Then m_LicenseFileName = LicensePathResolver.GuessLicensePath(m_ApplicationName, False)

        ' Lock the parameters
        m_AppNameLocked = True
        ' Start it up
        m_InstallThread.Start()

        ' All callers ignore this value and set m_InstallError themselves.
        Return InstallErrorResults.AsyncRequestStarted
    End Function

    ''' <summary>
    ''' Launches in a background thread to call DoSyncInstall
    ''' </summary>
    Private Sub ActivationThread()
        ' We don't need to return the result
        DoSyncInstall()
        ' Cleared only after DoSyncInstall returns, so InstallThread is Nothing once the work
        ' has finished, DeferredInstallComplete handlers included.
        m_InstallThread = Nothing
    End Sub

    ''' <summary>
    ''' Initialize variables before install, verifylicense
    ''' </summary>
    Private Sub InitializeLicenseData()
        ' Resets outputs only; configuration and the held certificate are kept. Runs at the
        ' start of every verify and install.
        m_DemoVersion = False
        m_Licensed = False
        m_DeferredLicense = False
        m_InstallError = InstallErrorResults.NoOperationCalled
        m_Subscriptionexpires = False
        m_VersionUpdateOnly = False
        m_SubscriptionDaysremaining = -1        ' -1 indicates that any value is acceptable
        m_InstallationSerial = ""
        m_InstallationDate = DateTime.MinValue
        m_certificateUpdateDate = DateTime.MinValue
        m_certificateVersion = 0
    End Sub

    ''' <summary>
    ''' Outputs traces with timestamp
    ''' </summary>
    ''' <param name="message">Message to trace</param>
    ''' <param name="level">Level of trace to use</param>
    Public Sub Trace(ByVal message As String, ByVal level As TraceLevel)
        ' m_Trace was created with SourceLevels.Error. Info and Verbose messages are dropped
        ' unless the application configuration raises the level of the "ClientLicense" source.
        ' Flushing after each entry keeps the log complete if the process ends abruptly.
        m_Trace.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(level), 0, New DiagnosticLogEntry(message))
        m_Trace.Flush()
    End Sub

    ''' <summary>
    ''' Outputs traces with timestamp
    ''' </summary>
    ''' <param name="message">Message to trace</param>
    ''' <param name="ex">Exception to trace</param>
    ''' <param name="level">Level of trace to use</param>
    Public Sub Trace(ByVal message As String, ByVal ex As Exception, ByVal level As TraceLevel)
        m_Trace.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(level), 0, New DiagnosticLogEntry(message, ex))
        m_Trace.Flush()
    End Sub

    ''' <summary>
    ''' Retrieves the log in text format
    ''' </summary>
    ''' <returns>Text information</returns>
    Public Function GetDiagnosticsText() As String
        Return DiagnosticLogEntry.PullTextLogData(Date.MinValue, Date.MaxValue, _traceListener.Logdata)
    End Function

    Public Function GetDiagnosticsXML() As System.Xml.Linq.XDocument
        Return DiagnosticLogEntry.PullLogData(Date.MinValue, Date.MaxValue, _traceListener.Logdata)
    End Function

    ''' <summary>
    ''' Any failure returns MinValue; WaitTime goes straight to GetNetworkTime.
    ''' </summary>
    Public Function GetInternetTime(Optional ByVal WaitTime As Integer = 150) As Date
        Try
            Dim tu As New NetworkTimeClient
            Dim outtime As Date = tu.GetNetworkTime(WaitTime)
            Return outtime
        Catch ex As Exception
            Return DateTime.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Returns the current time using the activation servers. 
    ''' </summary>
    ''' <param name="waittime">Timeout for each server</param>
    Public Function GetActivationServerTime(Optional ByVal waittime As Integer = 150) As Date
        Dim activator As New ActivationCaller
        Dim returner As DateTime
        Dim found As Boolean = False
        activator.Timeout = waittime
        activator.AllowAutoRedirect = True
        ' The first server that reports a date wins, and MinValue is returned when none does.
        ' waittime is the request Timeout for each server.
        For Each servername As String In m_LicenseServers
            activator.Url = servername
            If Not m_proxy Is Nothing Then
                activator.Proxy = m_proxy
            End If
            If Not m_credentials Is Nothing Then
                activator.Credentials = m_credentials
            End If
            returner = activator.GetServerDate(found)
            If found Then
                Return returner
            End If
        Next
        Return DateTime.MinValue
    End Function

#End Region

    Private Shared Function GetBytes(ByVal s As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(s)
    End Function

    Private Shared Function GetString(ByVal s As Byte()) As String
        Return System.Text.Encoding.ASCII.GetString(s)
    End Function

    Private Shared Function CryptEncode(ByVal InputData As Byte(), ByVal HashKey As Byte(), ByVal EncryptedKeyData As Byte()) As Byte()
        Return LicenseCrypto2.Encrypt(InputData, HashKey, EncryptedKeyData)
    End Function

    Private Shared Function CryptDecode(ByVal InputData As Byte(), ByVal HashKey As Byte(), ByVal EncryptedKeyData As Byte()) As Byte()
        Return LicenseCrypto2.Decrypt(InputData, HashKey, EncryptedKeyData)
    End Function

    Private Shared Function CryptSHA1(ByVal str As String) As Byte()
        Return LicenseCrypto2.Sha1Hash(str)
    End Function

    Private Shared Function CryptSHA2_256(ByVal str As String) As Byte()
        Return LicenseCrypto2.Sha256Hash(str, False)
    End Function

    ''' <summary>
    ''' Reverses EncryptServerDataBytes. data is Base64 of UTF-16 bytes, which in turn spell the
    ''' Base64 of the ciphertext. Any failure returns Nothing.
    ''' </summary>
    Friend Shared Function DecryptServerData(ByVal encryptkey As String, ByVal iv As Byte(), ByVal data As String) As String

        Dim decryptmem, encrypted As Byte()
        Dim symiv(15) As Byte

        Try
            ' Pad to size and convert to hash
            Dim encryptkeyhash As Byte() = CryptSHA1(encryptkey)
            ' Needs a hash of at least 18 bytes. A 20-byte SHA-1 hash supplies bytes 2 to 17
            ' as the 16-byte symiv, which goes in the HashKey position, while iv goes in the
            ' EncryptedKeyData position.
            Array.Copy(encryptkeyhash, 2, symiv, 0, 16)

            Dim base64Text As String
            Dim decoded As Byte()
            Dim unicode As New UnicodeEncoding
            decoded = System.Convert.FromBase64String(data)
            base64Text = unicode.GetChars(decoded)
            encrypted = System.Convert.FromBase64String(base64Text)

            decryptmem = CryptDecode(encrypted, symiv, iv)

            If decryptmem Is Nothing Then
                Return Nothing
            End If

            ' Decoded as ASCII, so only 7-bit text survives the round trip.
            Return GetString(decryptmem)
        Catch ex As Exception
            ' Swallow everything and register decrypt failure
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Decrypts; see DecryptServerData.
    ''' </summary>
    Public Function GetEncryptedServerData(ByVal encryptkey As String, ByVal iv As Byte(), ByVal data As String) As String
        Return DecryptServerData(encryptkey, iv, data)
    End Function

    Friend Shared Function EncryptServerDataBytes(ByVal encryptkey As String, ByVal iv As Byte(), ByVal serverdatastring As String) As Byte()

        Dim encrypted As Byte()
        Dim base64Text As String
        Dim symiv(15) As Byte

        Try
            ' Pad to size and convert to hash
            Dim encryptkeyhash As Byte() = CryptSHA1(encryptkey)
            Array.Copy(encryptkeyhash, 2, symiv, 0, 16)  ' 16 bytes (:2 - 128 bits)

            ' ASCII encoding turns every non-ASCII character into '?', and DecryptServerData
            ' cannot recover the original.
            Dim decrypted As Byte() = GetBytes(serverdatastring)
            encrypted = CryptEncode(decrypted, symiv, iv)

            If encrypted Is Nothing Then Return Nothing

            base64Text = Convert.ToBase64String(encrypted)

            Dim encoded As Byte()
            Dim unicode As New UnicodeEncoding
            ' The result is the UTF-16 bytes of the Base64 text, twice its length: a 16-byte
            ' ciphertext gives 24 Base64 characters and 48 bytes.
            encoded = unicode.GetBytes(base64Text)

            Return encoded

        Catch ex As Exception
            ' Swallow everything and register encrypt failure
            Return Nothing
        End Try
    End Function

    Public Function EncryptServerData(ByVal encryptkey As String, ByVal iv As Byte(), ByVal serverdatastring As String) As Byte()
        Return EncryptServerDataBytes(encryptkey, iv, serverdatastring)
    End Function

    ''' <summary>
    ''' Verifies the license file pre-installation and returns the XmlDocument for storage.
    ''' </summary>
    ''' <returns>An XmlDocument</returns>
    <SecuritySafeCritical()>
    Public Function VerifyAndRetrieveUnsignedCertificate(ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes) As XmlDocument
        ' Returns the stored certificate only while it is still unsigned. VerifyLicense runs
        ' in the current VerificationMode, so in Normal mode it first tries a synchronous
        ' activation. If that signs the certificate, the call fails with AlreadySigned. Every
        ' failure, AlreadySigned included, is wrapped as InvalidCertificate and clears the
        ' held certificate.
        Dim tempdoc As New XmlDocument
        Dim infile As IsolatedStorageFileStream = Nothing
        Dim myisostore As System.IO.IsolatedStorage.IsolatedStorageFile = Nothing

        Try
            Dim p As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
            p.Assert()
        Catch ex As Exception
            Trace("Unable to assert Isolated Storage permission during MachineLicense VerifyAndRetrieveUnsignedCertificate", TraceLevel.Verbose)
        End Try

        Try
            myisostore = GetIsoStorageFile(StorageMode)

            If IsolatedStorageName = "" Then IsolatedStorageName = LicensePathResolver.LicenseFileRelativePath(m_ApplicationName)
            infile = New IsolatedStorageFileStream(IsolatedStorageName, FileMode.Open, myisostore)
            tempdoc.Load(infile)
            infile.Close()
            myisostore.Close()
            infile.Dispose()
            myisostore.Dispose()

            ' Verify the document has not been modified

            Select Case VerifyLicense(False, tempdoc)
                Case ValidationStatus.Success, ValidationStatus.TempSuccess
                    If DeferredLicense Then
                        Return Certificate
                    Else
                        Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AlreadySigned)
                    End If
                Case Else
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidISCertificate, "See inner exception")
            End Select
        Catch ex As Exception
            m_newdoc = Nothing
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidISCertificate, ex, "See inner exception")
        Finally
            If Not infile Is Nothing Then
                infile.Close()
            End If
            If Not myisostore Is Nothing Then
                myisostore.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Verifies and stores a previously verified certificate.
    ''' </summary>
    ''' <returns>Result of store operation</returns>
    <SecuritySafeCritical()>
    Public Function StoreOrUpdateSignedCertificate(ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes, ByVal xdoc As XmlDocument) As InstallErrorResults
        Dim myisostore As System.IO.IsolatedStorage.IsolatedStorageFile = Nothing
        Dim outfile As IsolatedStorageFileStream = Nothing

        Try
            Dim p As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
            p.Assert()
        Catch ex As Exception
            Trace("Unable to assert Isolated Storage permission during MachineLicense StoreOrUpdateSignedCertificate", TraceLevel.Verbose)
        End Try

        Try
            ' Only Success allows the write. TempSuccess and every failure return
            ' InvalidCertificate and leave storage untouched. Any exception from verifying or
            ' writing becomes CertSaveError.
            Select Case VerifyLicense(False, xdoc)
                Case ValidationStatus.Success
                    ' OK to store 
                Case Else
                    Return InstallErrorResults.InvalidCertificate
            End Select

            myisostore = GetIsoStorageFile(StorageMode)

            If IsolatedStorageName = "" Then IsolatedStorageName = LicensePathResolver.LicenseFileRelativePath(m_ApplicationName)
            ' FileMode.Create replaces an existing certificate.
            outfile = New IsolatedStorageFileStream(IsolatedStorageName, FileMode.Create, myisostore)
            xdoc.Save(outfile)
            outfile.Close()
            myisostore.Close()
            outfile.Dispose()
            myisostore.Dispose()
            Return InstallErrorResults.NoError
        Catch ex As Exception
            Return InstallErrorResults.CertSaveError
        Finally

            If Not outfile Is Nothing Then
                outfile.Close()
            End If
            If Not myisostore Is Nothing Then
                myisostore.Close()
            End If
        End Try
    End Function

    <SecuritySafeCritical()>
    Public Sub DeleteExistingCertificate(ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes)
        Dim myisostore As System.IO.IsolatedStorage.IsolatedStorageFile = Nothing
        Dim outfile As IsolatedStorageFileStream = Nothing

        ' The delete below is tried whatever the status, and all its errors are ignored.
        ' Verifying has its usual side effects: it replaces the held certificate and, in
        ' Normal mode, may contact the servers for an unsigned one.
        If Me.VerifyLicense(False, IsolatedStorageName, StorageMode) <> ValidationStatus.InvalidCertificate Then
            Try
                Dim p As New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                p.Assert()
            Catch ex As Exception
                Trace("Unable to assert Isolated Storage permission during MachineLicense DeleteExistingCertificate", TraceLevel.Verbose)
            End Try
        End If

        Try
            myisostore = GetIsoStorageFile(StorageMode)
            If IsolatedStorageName = "" Then IsolatedStorageName = LicensePathResolver.LicenseFileRelativePath(m_ApplicationName)
            myisostore.DeleteFile(IsolatedStorageName)
            myisostore.Close()
            myisostore.Dispose()
        Catch ex As Exception
        Finally
            If Not myisostore Is Nothing Then
                myisostore.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Checks this library's own license, only while a debugger is attached and not in test
    ''' mode. The check runs once per process: success is cached, and a failure's message is
    ''' kept and thrown again on every later call.
    ''' </summary>
    Friend Sub EnsureSharedLicense()
        Dim vr As ValidationStatus

        ' Used in debug mode only
        If Debugger.IsAttached = False Then Exit Sub
        If m_TestMode Then Exit Sub

        If s_clientLicenseChecked Then
            If Not s_clientLicenseValid Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.LicenseFailure, s_clientStartError)
            End If
        Else
            If s_lockClientLicense Is Nothing Then
                ' Because the resource constructor is called from here, it sees this library
                ' as the calling assembly and loads this library's own licensing resource.
                ' InternalLicenseFilePath applies only if this instance is the one that
                ' creates the checker.
                s_lockClientLicense = New ClientLicense(DefaultClientName)

                ' Now look for locally specified path
                If m_InternalLicenseFilePath <> "" Then
                    s_lockClientLicense.LicenseFilePath = m_InternalLicenseFilePath
                End If

            End If

            SyncLock s_lockClientLicense ' only one user can access this
                ' The background flag lets an unsigned certificate be activated without
                ' blocking, and TempSuccess counts as valid.
                vr = s_lockClientLicense.VerifyLicense(True)
                s_clientLicenseChecked = True
                Select Case vr
                    Case ValidationStatus.Success, ValidationStatus.TempSuccess
                        s_clientLicenseValid = True
                        Return
                    Case Else
                        s_clientStartError = GetResultDescription(vr)
                        Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.LicenseFailure, s_clientStartError)
                End Select
            End SyncLock
        End If
    End Sub

End Class
