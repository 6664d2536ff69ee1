Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Net
Imports System.Reflection
Imports System.Resources
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Security.Policy
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml

''' <summary>
''' License component used on the client side. It holds the application identity (name, password and
''' public key) and a list of license servers. It reads and checks a certificate through
''' LicenseValidator. It creates, activates or updates certificates by calling the servers through
''' ActivationCaller, either on the calling thread or on a background thread that raises
''' DeferredInstallComplete when it finishes.
''' </summary>
<ToolboxBitmap(GetType(Bitmap))> _
Public Class ClientLicense
   Inherits Component

   ''' <summary>
   ''' Designer container that Dispose releases. The empty InitializeComponent never assigns it, so
   ''' in the code here it stays Nothing unless a designer sets it.
   ''' </summary>
   Private components As System.ComponentModel.IContainer

   ''' <summary>
   ''' Shared across the AppDomain. VerifyDesignTimeLicense creates this default license object once
   ''' and locks on it while verifying.
   ''' </summary>
   Private Shared StoredDefaultLicense As ClientLicense
   ''' <summary>
   ''' Set after the first default-license check, so later calls reuse the cached outcome instead of
   ''' verifying again.
   ''' </summary>
   Private Shared DefaultLicenseVerifyTried As Boolean
   ''' <summary>
   ''' True when the first default-license check returned Success or TempSuccess; a later call with
   ''' this False rethrows InvalidLicenseDependency.
   ''' </summary>
   Private Shared DefaultLicenseVerifySuccess As Boolean
   ''' <summary>
   ''' Localized description of the failed default-license result. It is passed into the
   ''' InvalidLicenseDependency exception on each repeat failure.
   ''' </summary>
   Private Shared DefaultLicenseException As String

   ''' <summary>
   ''' Resource name that VerifyDesignTimeLicense gives to the shared default license object it
   ''' constructs.
   ''' </summary>
   Friend Const DefaultProductName As String = "DLS20Server"
   Friend Const SingleServerProductName As String = "DLS20SingleServer"

#Region "Identity and Servers"

   ''' <summary>
   ''' Server URLs tried in array order. The LicenseServers setter makes each one end in
   ''' activator.asmx, but the resource key DefaultHost stores its value here directly, without that
   ''' suffix.
   ''' </summary>
   Private m_LicenseServers() As String
   ''' <summary>
   ''' Must match ^\w+$ and be at most 50 characters when set through the constructor or the setter.
   ''' A resource "d" entry bypasses those checks.
   ''' </summary>
   Private m_ApplicationName As String
   ''' <summary>
   ''' Must match ^\w+$ and be at most 12 characters when set through the constructor or
   ''' ApplicationPassword. A resource load instead decrypts it with a key derived from the
   ''' application name.
   ''' </summary>
   Private m_Password As String
   ''' <summary>
   ''' Demo length in days, limited to 0..365 by its setter; InstallDemo refuses a value of zero or
   ''' less.
   ''' </summary>
   Private m_DemoExpiration As Integer
   ''' <summary>
   ''' Lazily filled by the LicenseFilePath getter from the application name. It is reset to Nothing
   ''' whenever the name changes, so the path is guessed again for the new name.
   ''' </summary>
   Private m_LicenseFilePath As String
   ''' <summary>
   ''' Current certificate. VerifyLicense sets it to a clone of the source or to the disk copy,
   ''' InstallLicense and InstallDemo set it to a new unsigned document, SaveLicenseFile sets it to
   ''' the document it saves, and KillRecentTempCert clears it.
   ''' </summary>
   Private m_Certificate As XmlDocument
   ''' <summary>
   ''' Extra identifiers passed to LicenseValidator.SetSystemIdentifiers together with
   ''' m_ExcludeDefaults, both when verifying and when creating certificates.
   ''' </summary>
   Private m_AdditionalSystemIdentifers() As ISystemIdentifier
   Private m_CustomData As StringDictionary
   Private m_PublicKey As String
   ''' <summary>
   ''' True only between DoInstallAsync starting the background thread and the Finally of
   ''' DoInstallOrUpdateSync. While it is set, most setters and entry points throw AsyncInProgress.
   ''' </summary>
   Private PropertiesComplete As Boolean
   Private m_DeferredBackgroundMode As Boolean
   ''' <summary>
   ''' Set True by the ResourceName setter after a resource loads. From then on the ApplicationName,
   ''' PublicKey, DemoExpiration, SubscriptionExpiration, DefaultMatchAlgorithm and
   ''' ApplicationPassword setters exit silently, and LicenseServers ignores Nothing.
   ''' </summary>
   Private m_ActivationAsync As Boolean
   ''' <summary>
   ''' Passed to ActivationCaller.Timeout in PluginCommand and DoInstallOrUpdateSync; CommonInit
   ''' starts it at 10000.
   ''' </summary>
   Private m_ServerTimeout As Integer
   Private m_ResourceName As String
   ''' <summary>
   ''' True once InstallLicense or InstallDemo has saved an unsigned certificate before contacting a
   ''' server. DoInstallOrUpdateSync reads it and resets it, so a rejection removes the saved file
   ''' at most once.
   ''' </summary>
   Private m_InstalledTempCert As Boolean
   ''' <summary>
   ''' Clone of the save arguments from the last SaveLicenseFile call that got past the SaveLicense
   ''' event. KillRecentTempCert uses it to find the file it must delete.
   ''' </summary>
   Private m_InstalledTempCertParams As SaveLicenseEventArgs

   ' Default match algorithm
   Private m_BuiltInMatchAlg As BuiltInMatchAlgorithms

   ' License has been disabled
   Private m_LicenseDisabled As Boolean

   ' Tracking information taken from certificate
   ' Dates and Expiration
   Private m_InstallDate As DateTime
   ''' <summary>
   ''' Copied from the validator on each VerifyLicense call; ClearInstallErrors leaves it unchanged.
   ''' </summary>
   Private m_ExpirationDate As DateTime

   ''' <summary>
   ''' Forwarded to ValidateCertificate, together with m_TimeServer, when a certificate is checked.
   ''' </summary>
   Private m_DemoRequireInternet As Boolean
   ''' <summary>
   ''' When True and additional identifiers are given, the validator drops its default identifiers,
   ''' as the property description states.
   ''' </summary>
   Private m_ExcludeDefaults As Boolean = False


#End Region

#Region "State information"
   ' State machine variables
   ' Object State
   Private m_DemoVersion As Boolean
   ''' <summary>
   ''' Set by VerifyLicense for a non-demo certificate that is not key-disabled and has subscription
   ''' days left; ClearInstallErrors resets it.
   ''' </summary>
   Private m_Licensed As Boolean
   ''' <summary>
   ''' True while the license rests on an unsigned certificate that still needs a server signature.
   ''' It is cleared once a server result is saved or judged final.
   ''' </summary>
   Private m_DeferredLicense As Boolean
   ''' <summary>
   ''' Result of the last install or update. ClearInstallErrors resets it to NoOperationCalled, and
   ''' SaveLicenseFile may overwrite it with CertSaveError or a demo status.
   ''' </summary>
   Private m_InstallError As InstallErrorResults
   ''' <summary>
   ''' Filled by reference through the Activate2 or Update server call and exposed as
   ''' InstallPluginResult.
   ''' </summary>
   Private m_PluginError As Integer
   ''' <summary>
   ''' When True, no certificate is read from or written to disk, VerifyDesignTimeLicense is
   ''' skipped, and DoInstallOrUpdateSync returns DeferServerError without calling a server.
   ''' </summary>
   Private m_DirectLicense As Boolean
   ''' <summary>
   ''' Copied to LicenseValidator.ExpirationDisabled before each verification or certificate
   ''' creation.
   ''' </summary>
   Private m_ExpirationDisabled As Boolean
   Private m_InstallTime As DateTime = Now
   'Certificate status
   Private m_DemoDaysRemaining As Integer
   ''' <summary>
   ''' Unique installation GUID taken from a successfully validated certificate. LastUpdateDate
   ''' returns MinValue while it is empty.
   ''' </summary>
   Private m_InstallKey As String
   ''' <summary>
   ''' Runtime key taken from the validator; VerifyRuntimeKey checks keys of this form.
   ''' </summary>
   Private m_RuntimeKey As String
   ''' <summary>
   ''' Days left from the validator. ClearInstallErrors sets -1 for unknown, and 0 makes
   ''' VerifyLicense return SubscriptionExpired.
   ''' </summary>
   Private m_SubscriptionDaysRemaining As Integer
   Private m_CertDate As DateTime
   ''' <summary>
   ''' Serialized validator list from the last verification, exposed through
   ''' ExternalCertificateValidationInfo only while a certificate is loaded.
   ''' </summary>
   Private m_ExtCertValidation As String
   Private m_CertVersion As Integer
#End Region


#Region "Trace Switch Code"
   ' To enable tracing on a component:
   ' 1. Add a <componentName.exe.config> file to the AppPath <bin>
   ' 2. Add the following lines to <componentName.exe.config>
   ' <system.diagnostics>
   '    <switches>
   '        <add name="ClientLicenseSwitch" value="4" />
   '    </switches>
   ' </system.diagnostics>
   ' To stop the Trace messages, either change value to 0 or rename/remove the the .config file.
   '
   ' Trace Levels: 0=off, 1=error, 2=warning, 3=info, 4=verbose

   <DoNotObfuscate()> _
   Friend m_ClientTraceSwitch As New TraceSwitch("ClientLicenseSwitch", "Client diagnostics")
   ' This class handles client side tracing
   <DoNotObfuscate()> _
   Friend m_Trace As New TraceSource("ClientLicense", SourceLevels.Error)

   ' Actual trace listener
   Friend _traceListener As DLSTraceListener = Nothing
   ''' <summary>
   ''' Path given to the shared default license object, but only at the moment
   ''' VerifyDesignTimeLicense first creates it.
   ''' </summary>
   Private m_InternalLicenseFilePath As String = Nothing
#End Region

   ''' <summary>
   ''' Time server options forwarded to ValidateCertificate for date checks.
   ''' </summary>
   Private m_TimeServer As TimeServerOptions


#Region "Timeserver code"
   ''' <summary>
   ''' When set, applied to each ActivationCaller in LastUpdateDate, PluginCommand and
   ''' DoInstallOrUpdateSync.
   ''' </summary>
   Private m_WebProxy As WebProxy = Nothing
   ''' <summary>
   ''' When set, applied as caller credentials at the same three server-call sites as the proxy.
   ''' </summary>
   Private m_NetCred As NetworkCredential = Nothing
#End Region



#Region "License State code"

    ''' <summary>
    ''' The time-only literal #12:00:00 AM# is the default DateTime value. It serves as the marker
    ''' for no subscription end date, and the SubscriptionExpiration getter returns -1 for it.
    ''' </summary>
    Private m_SubscriptionExpirationDate As DateTime = #12:00:00 AM#
    ''' <summary>
    ''' When this includes the LocalOnly flag, VerifyLicense accepts an unsigned certificate as
    ''' TempSuccess without contacting a server.
    ''' </summary>
    Private m_VerificationModes As VerificationModes = VerificationModes.Normal
    ''' <summary>
    ''' Dictionary that DoInstallOrUpdateSync serializes and encrypts with the session key and sends
    ''' with Activate2 or Update. Nothing means no extra data is sent.
    ''' </summary>
    Private _ExtraInstallData As IDictionary = Nothing
    ''' <summary>
    ''' Raised before writing, with the proposed location. A handler may change the path or mode;
    ''' the CustomSave mode means the handler has stored the document itself.
    ''' </summary>
    Public Event SaveLicense(ByVal sender As Object, ByVal e As SaveLicenseEventArgs)
    ''' <summary>
    ''' Raised by KillRecentTempCert with a clone of the last save arguments, so a handler can undo
    ''' a custom save.
    ''' </summary>
    Public Event KillRecentLicense(ByVal sender As Object, ByVal e As SaveLicenseEventArgs)

#End Region


    Friend Declare Ansi Function InternetGetConnectedStateEx Lib "wininet.dll" _
       (ByRef p0 As Integer, ByVal p1 As StringBuilder, ByVal p2 As Integer, ByVal p3 As Integer) As Boolean

   ''' <summary>
   ''' Matches a string made wholly of word characters, with at least one. It checks names,
   ''' passwords and custom data keys, so "My_App1" passes and "My App" fails.
   ''' </summary>
   Friend Shared _wordPattern As New Regex("^\w+$")

   ''' <summary>
   ''' MyClass.New() runs CommonInit and InitializeComponent before the component is added to the
   ''' container.
   ''' </summary>
   Public Sub New(ByVal Container As System.ComponentModel.IContainer)
      MyClass.New()

      'Required for Windows.Forms Class Composition Designer support
      Container.Add(Me)
      CommonInit()

   End Sub

   Public Sub New()
      MyBase.New()

      CommonInit()
      InitializeComponent()

   End Sub

   ''' <summary>
   ''' Disposes the designer container, then detaches this instance's listener from the shared
   ''' LicenseCrypto trace source before base disposal.
   ''' </summary>
   Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' It is possible for components to be disposed multiple times. There is a possibility that
        ' the listeners have already been removed by the time Dispose(True) is called.
        ' catch any exceptions arising from attempts to remove the listeners again, since
        ' this doesn't have any functional effect anyways.
        Try
            ' LicenseCrypto._traceSource is shared by all instances, so each instance removes the
            ' listener that its own CommonInit added.
            LicenseCrypto._traceSource.Listeners.Remove(_traceListener)
        Catch ex As Exception

        End Try
        ' Base disposal runs last, after the listener is gone, whatever the outcome of the removal
        ' attempt.
        MyBase.Dispose(disposing)

    End Sub

#Region "ClientLicense design support"
   <DebuggerStepThrough()> _
   Private Sub InitializeComponent()
   End Sub

   ''' <summary>
   ''' Creates this instance's DLSTraceListener, which collects the entries read by the
   ''' GetDiagnostics methods. The listener is attached both to the instance source and to the
   ''' shared LicenseCrypto source, so crypto messages land in the same log.
   ''' </summary>
   Private Sub CommonInit()
      ' Add the application trace listeneners. These will collect all diagnostic data 
      ' from all components referenced by this component.

      _traceListener = New DLSTraceListener
      m_Trace.Listeners.Add(_traceListener)
      ' LicenseValidator.LogLevel is assigned through the type, so the level of the most recently
      ' initialized or configured instance applies to all validators.
      LicenseValidator.LogLevel = m_Trace.Switch.Level
      LicenseCrypto._traceSource.Listeners.Add(_traceListener)

      ' 10000, matching the DefaultValue attribute on ServerTimeout.
      m_ServerTimeout = 10000

   End Sub

   <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
   Public Property DiagnosticLevel() As SourceLevels
      Get
         ' Returns Off when no switch is attached, rather than failing on a missing switch.
         If Not m_Trace.Switch Is Nothing Then
            Return m_Trace.Switch.Level
         Else
            Return SourceLevels.Off
         End If
      End Get
      Set(ByVal Value As SourceLevels)
            ' Replaces the switch with one built from the enum name, for example "Verbose". The
            ' level is then mirrored to LicenseValidator and to the shared LicenseCrypto source,
            ' which other instances also use.
            m_Trace.Switch = New SourceSwitch("InternalSwitch", Value.ToString)
            LicenseValidator.LogLevel = m_Trace.Switch.Level
            LicenseCrypto._traceSource.Switch.Level = m_Trace.Switch.Level
      End Set
   End Property

#End Region

#Region "Safe ClientLicense initialization"

   ''' <summary>
   ''' Builds a license from explicit values and checks them before storing anything. On invalid
   ''' input it traces the problem and throws ArgumentException naming the bad parameter.
   ''' </summary>
   Public Sub New(ByVal ApplicationName As String, ByVal Password As String, ByVal PublicKey As String)
      MyBase.New()

      CommonInit()


      ' Validate parameters
      If ApplicationName = "" OrElse Not _wordPattern.IsMatch(ApplicationName) OrElse ApplicationName.Length > 50 Then
         Trace("Invalid ApplicationName parameter to MachineLicense constructor", TraceLevel.Error)
         Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "ApplicationName")
      End If

      ' Password rule: 1 to 12 word characters. For example, "abc123" passes and "abc-123" fails.
      If Password = "" OrElse Not _wordPattern.IsMatch(Password) OrElse Password.Length > 12 Then
         Trace("Invalid password parameter to MachineLicense constructor", TraceLevel.Error)
         Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "Password")
      End If

      ' The key is only checked for being non-empty here; its format is checked when a certificate
      ' is validated.
      If PublicKey = "" Then
         Trace("Invalid public key to MachineLicense constructor", TraceLevel.Error)
         Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "PublicKey")
      End If

      m_ApplicationName = ApplicationName
      m_Password = Password
      m_PublicKey = PublicKey
      ' Explicit construction uses the newdefault match algorithm, whereas a resource load starts
      ' from originalloose unless its "f" entry overrides it.
      m_BuiltInMatchAlg = BuiltInMatchAlgorithms.newdefault

   End Sub

    ' Initialize with a particular resource - this allows you to specify a non-default resource name
   <SecuritySafeCritical()> _
   Public Sub New(ByVal ResourceName As String)
      MyBase.New()

      ' GetCallingAssembly is evaluated here, in the constructor, so it names the assembly of the
      ' code constructing the license, not this library.
      LoadFromResource(ResourceName, System.Reflection.Assembly.GetCallingAssembly())
   End Sub

   <SecurityCritical()> _
   Public Sub New(ByVal ResourceName As String, ByVal AssemblyContainingResource As Assembly)
      MyBase.New()

      ' Loads from the given assembly, with the same app_GlobalResources fallback as the other
      ' resource constructors.
      LoadFromResource(ResourceName, AssemblyContainingResource)
   End Sub

   <SecurityCritical()> _
   Public Sub New(ByVal rr As System.Resources.IResourceReader)
      MyBase.New()
      CommonInit()

      ' Reads the entries straight from the reader. The originalloose fallback set in
      ' LoadFromResourceAssembly is skipped, so without an "f" entry the match algorithm keeps its
      ' field default.
      LoadFromResourceReader(rr)

   End Sub

    ' Isolate security critical call to Assembly.GetManifestResourceStream
    ' and LoadFromResourceReader
    <SecuritySafeCritical()> _
    Private Sub LoadFromResource(ByVal resourceName As String, ByVal resourceAssembly As Reflection.Assembly)
        ' CommonInit runs before loading so that resource-loading traces reach this instance's
        ' listener.
        CommonInit()

        Try
            ' The first attempt uses the given assembly. If it throws, the ASP.NET
            ' app_GlobalResources assembly is tried with the same resource name.
            LoadFromResourceAssembly(resourceAssembly, resourceName)
        Catch e As Exception
            Trace("Failed resource load from current assembly, trying from app_GlobalResources", TraceLevel.Warning)
            Try
                LoadFromResourceAssembly(Assembly.Load("app_GlobalResources"), resourceName)
            Catch verr As FileNotFoundException
                Trace("Resource not found in assembly and app_GlobalResources file not found - no resource loaded", TraceLevel.Error)
                ' When the fallback assembly cannot be found, the first exception is rethrown, so
                ' the caller sees why the original assembly failed.
                Throw e

            Catch ex As Exception
                Trace("Failed resource load from assembly and app_GlobalResources - no resource loaded", TraceLevel.Error)
                ' When the fallback assembly exists but loading from it fails, its own exception
                ' is rethrown instead.
                Throw ex
            End Try
        End Try
    End Sub

#End Region

#Region "Licensing Server Information - pulled from resources"
   ' Also have LicenseFilePath in Activation Properties Code

   <Category("Licensing"), Description("URL of license servers to use")> _
   Public Property LicenseServers() As String()
      Get
         ' Returns the stored array itself, so changes a caller makes to it alter the server list.
         Return m_LicenseServers
      End Get
      Set(ByVal Value As String())
         ' After a resource load, assigning Nothing is ignored, so a DefaultHost taken from the
         ' resource is not cleared.
         If m_ActivationAsync AndAlso Value Is Nothing Then
            Exit Property
         End If

         ' The server list cannot change while a background install is using it.
         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
         End If

                ' Append activator.asmx to each server URL that does not already end with it
                If Value IsNot Nothing Then
                    Dim sserver As String
                    For i As Integer = 0 To Value.Length - 1
                        sserver = Value(i)
                        ' The check ignores case, so a URL ending in "Activator.ASMX" is left
                        ' unchanged.
                        If sserver.ToLower.EndsWith("activator.asmx") Then
                            Continue For ' don't do anything
                        End If
                        If Not sserver.EndsWith("/") Then
                            sserver += "/"
                        End If
                        sserver += "activator.asmx"
                        ' The caller's array is rewritten in place and then stored, so the caller
                        ' sees the normalized URLs too.
                        Value(i) = sserver
                    Next
                End If

            m_LicenseServers = Value
      End Set
   End Property

   <Category("Licensing"), Description("Timeout to use when contacting licensing servers"), DefaultValue(10000)> _
   Public Property ServerTimeout() As Integer
      Get
         Return m_ServerTimeout
      End Get
      Set(ByVal Value As Integer)
         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
         End If

         ' No range check is made; the value goes unchanged to ActivationCaller.Timeout.
         m_ServerTimeout = Value
      End Set
   End Property

#End Region

#Region "Application Identifiers"

    <Category("Licensing"), Description("Identifies the application or component being licensed")> _
   Public Property ApplicationName() As String
      Get
         Return m_ApplicationName
      End Get
      Set(ByVal Value As String)
         ' Silently ignored once a resource has supplied the identity.
         If m_ActivationAsync Then
            Exit Property
         End If

         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
         End If

         ' nothing resets
         If Value = "" Then
            ' Assigning an empty string keeps the current name instead of clearing it.
            Exit Property
         End If

         ' restricted set of chars or less than 50 chars
         If Not _wordPattern.IsMatch(Value) OrElse Value.Length > 50 Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "ApplicationName")
         End If

         m_ApplicationName = Value
         ' Clearing the cached path makes the next LicenseFilePath read guess a path from the new
         ' name.
         m_LicenseFilePath = Nothing
      End Set
    End Property

   <Category("Licensing"), Description("Identifies the built-in system matching algorithm to use")> _
   Public Property DefaultMatchAlgorithm() As Int32
      Get
         Return m_BuiltInMatchAlg
      End Get
      Set(ByVal Value As Int32)
         If m_ActivationAsync Then
            Exit Property
         End If

         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
         End If

         ' Only 0, 1 and 2 are accepted before the value is cast to BuiltInMatchAlgorithms.
         If Value < 0 OrElse Value > 2 Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "DefaultMatchAlgorithm")
         End If

         m_BuiltInMatchAlg = CType(Value, BuiltInMatchAlgorithms)
      End Set
   End Property

   <Category("Licensing"), Description("Specifies the operation mode during verification")> _
   Public Property VerificationMode() As VerificationModes
      Get
         Return m_VerificationModes
      End Get
      Set(ByVal Value As VerificationModes)
         ' There is no AsyncInProgress check here, unlike most setters. UpdateLicenseInternal
         ' itself switches this value between LocalOnly and Normal.
         m_VerificationModes = Value
      End Set
   End Property

   <Category("Licensing"), Description("Identifies the name of the resource file containing licensing information")> _
   Public Property ResourceName() As String
      Get
         Return m_ResourceName
      End Get

      <SecuritySafeCritical()> _
      Set(ByVal Value As String)
         ' Loads the identity from the named resource at once, outside design mode, and then
         ' freezes the identity setters through m_ActivationAsync.
         Dim callassembly As System.Reflection.Assembly
         Dim eoriginal, edefault As Exception

        If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        ' The name is stored before loading, so it stays set even when the load below throws.
        m_ResourceName = Value

            If Not DesignMode AndAlso m_ResourceName <> "" Then
                Try

                    ' The assembly calling this setter is searched first.
                    callassembly = Assembly.GetCallingAssembly
                    LoadFromResourceAssembly(callassembly, m_ResourceName)
                Catch eoriginal

                    Try
                        LoadFromResourceAssembly(Assembly.Load("app_GlobalResources"), m_ResourceName)

                    Catch edefault
                        ' If app_GlobalResources also fails, the first error is thrown, because it
                        ' describes the caller's own assembly.
                        Throw eoriginal
                    End Try
                End Try
                ' Only a successful load reaches this line, so a failed load leaves the identity
                ' setters usable.
                m_ActivationAsync = True
            End If
      End Set
    End Property


   <Category("Licensing"), Description("Specifies the public key for the licenesed application")> _
   Public Property PublicKey() As String
      Get
         Return m_PublicKey
      End Get
      Set(ByVal Value As String)
         ' Ignored once a resource has supplied the key.
         If m_ActivationAsync Then
            Exit Property
         End If

         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
         End If

         ' For clients, this sets the public key used for verification of the Licensing Certificate
         m_PublicKey = Value
      End Set
   End Property

   Public WriteOnly Property ApplicationPassword() As String
      Set(ByVal Value As String)
         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
         End If

         ' Validation runs before the m_ActivationAsync check, so an invalid password throws even
         ' when the assignment would otherwise be ignored.
         If Value = "" OrElse Not _wordPattern.IsMatch(Value) OrElse Value.Length > 12 Then
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "PasswordString")
         End If

         If m_ActivationAsync Then
            Exit Property
         End If

         m_Password = Value
      End Set
   End Property

   ' This is the number of days that a demo version will be active
   <Category("Licensing"), Description("The number of days a demo installation is valid. Zero for no demo support"), _
      DefaultValue(0)> _
   Public Property DemoExpiration() As Integer
      Get
         Return m_DemoExpiration
      End Get
      Set(ByVal Value As Integer)
         If m_ActivationAsync Then
            Exit Property
         End If

         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
         End If


         ' Not worth even special logging here the programmer is doing something weird.
         If Value < 0 Or Value > 365 Then
            Throw New ArgumentOutOfRangeException("Days")
         End If

         m_DemoExpiration = Value
      End Set
   End Property


   <Category("Licensing"), Description("The number of days an installation is valid. -1 for no subscription support"), DefaultValue(0)> _
   Public Property SubscriptionExpiration() As Integer
      Get
         ' The no-end marker reads back as -1.
         If m_SubscriptionExpirationDate = #12:00:00 AM# Then
            Return -1
         End If

         ' Get the number of days
         Dim d As Integer
         ' CInt rounds half to even, so 10.6 days ahead reads 11 and 2.5 reads 2. A date in the
         ' past is clamped to 0 below.
         d = CInt(m_SubscriptionExpirationDate.Subtract(Now()).TotalDays)
         If d < 0 Then
            Return 0
         End If
         Return d

      End Get
      Set(ByVal Value As Integer)
         ' Ignored once a resource has supplied the subscription length.
         If m_ActivationAsync Then
            Exit Property
         End If

         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
         End If

         ' Use -1 for "no end date"
         If Value < -1 Then
            Throw New ArgumentOutOfRangeException("Subscription Days")
         End If

         ' This simply sets the default end date in the certificate
         ' as no longer valid after the installation period is over
         If Value <= 0 Then
             m_SubscriptionExpirationDate = #12:00:00 AM#
         Else
             ' An absolute date is stored, so the getter counts down. Setting 30 reads back as
             ' about 29 a day later.
             m_SubscriptionExpirationDate = Now.AddDays(Value)
         End If

      End Set
   End Property

#End Region

#Region "Custom Verification Items"

   <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
   Public Property Proxy() As WebProxy
      Get
         Return m_WebProxy
      End Get
      Set(ByVal Value As WebProxy)
         ' Not checked against PropertiesComplete, so a new proxy is used by later server calls.
         m_WebProxy = Value
      End Set
   End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Credentials() As NetworkCredential
        Get
            Return m_NetCred
        End Get
        Set(ByVal Value As NetworkCredential)
            m_NetCred = Value
        End Set
    End Property

   <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
   Public WriteOnly Property InternalLicenseFilePath As String
      Set(ByVal Value As String)
         ' Used only by VerifyDesignTimeLicense, and only when it creates the shared default
         ' license object.
         m_InternalLicenseFilePath = Value
      End Set
   End Property

   ' This is the application license path when running - setting path changes the
   ' default
   <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
   Public Property LicenseFilePath() As String
      Get
         ' The path is guessed on first read from the application name and then cached until the
         ' name changes.
         If m_LicenseFilePath Is Nothing Then
            If m_ApplicationName = "" Then
               ' Without an application name no path can be guessed, so NoApplication is thrown.
               Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
            End If

            m_LicenseFilePath = LicensePathResolver.GuessLicensePath(m_ApplicationName, False)
         End If

         Return m_LicenseFilePath
      End Get
      Set(ByVal Value As String)
         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
         End If

         ' Set license file path 
            If Value = "" OrElse Value.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then
                ' An empty path, or one containing a character from Path.GetInvalidPathChars,
                ' throws ArgumentException.
                Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "LicenseFilePath")
            Else
                ' allow license file path 
                m_LicenseFilePath = Value
            End If
      End Set
   End Property

    <Category("Licensing"), _
     Description("When true, if additional SystemIdentifiers are specified, the default identifiers will be removed from the system identifier list"), _
     DefaultValue(False)> Public Property ExcludeDefaultSystemIdentifiers() As Boolean
        Get
            Return m_ExcludeDefaults
        End Get
        Set(ByVal value As Boolean)
            ' Read by each verification and certificate creation through SetSystemIdentifiers.
            m_ExcludeDefaults = value
        End Set
    End Property

   ' This contains an optional array of identifiers added to the standard identifier set or
   ' replacing that set.
   <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
   Public Property AdditionalSystemIdentifiers() As ISystemIdentifier()
      Get
         Return m_AdditionalSystemIdentifers
      End Get
      Set(ByVal Value As ISystemIdentifier())
         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        'Normal handling 
        For Each s As ISystemIdentifier In Value
            ' Each identifier's name and values are checked before the array is stored, so one bad
            ' identifier leaves the previous array in place.
            LicensePathResolver.ValidateLicenseNames(s.Name, s.Values)
        Next

        m_AdditionalSystemIdentifers = Value
      End Set
   End Property

   ' This contains custom data placed into the license.
   <Browsable(False)> _
   Public Property CustomData() As StringDictionary
      Get
         ' VerifyLicense replaces this dictionary with the validator's CustomData, so after
         ' verification it holds the data read from the certificate.
         Return m_CustomData
      End Get
      Set(ByVal Value As StringDictionary)
         If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
         End If

         ' Validate data - doing it here means that err "early" when a 
         ' programmer tries to set invalid custom data.
         If Value Is Nothing Then ' allow clearing of custom data
            ' Nothing clears the custom data without validation.
            m_CustomData = Value
            Exit Property
         End If

         Dim s As String

         ' Applies these rules:
         ' Key up to 64 chars, custom data value 1 to 255 chars

         For Each s In Value.Keys
            ' Key rule: 1 to 64 word characters; "Seats" passes and "Seat count" fails the
            ' pattern.
            If s.Length > 64 Then
               Throw MachineLicenseException.CreateException( _
                        MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
            End If

            If Not _wordPattern.IsMatch(s) Then
               Throw MachineLicenseException.CreateException( _
                        MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
            End If

            ' Value rule: 1 to 255 characters, so an empty value is rejected.
            If Value(s).Length > 255 OrElse Value(s).Length = 0 Then
               Throw MachineLicenseException.CreateException( _
                        MachineLicenseException.MachineLicenseExceptionTypes.InvalidCustomData)
            End If
        Next

        ' The dictionary is stored only after each key and value has passed.
        m_CustomData = Value
      End Set
   End Property

   <Category("Licensing"), _
        Description("Specifies whether demos require an internet connection for date time validation."), _
        DefaultValue(False)> _
    Public Property DemoRequireInternet As Boolean
        Get
            Return m_DemoRequireInternet
        End Get
        Set(ByVal value As Boolean)
            ' Read when ValidateCertificate checks dates for a demo certificate.
            m_DemoRequireInternet = value
        End Set
    End Property

   <Category("Licensing"), Description("Specify use of timer servers")> _
   Public Property TimerServerSettings() As TimeServerOptions
      Get
         Return m_TimeServer
      End Get
      Set(ByVal Value As TimeServerOptions)
         ' Not guarded by PropertiesComplete; the value is read by the next verification.
         m_TimeServer = Value
      End Set
    End Property

    <Browsable(False)> _
    Public Property ExtraInstallData() As IDictionary
        Get
            Return _ExtraInstallData
        End Get
        Set(ByVal value As IDictionary)
            If PropertiesComplete Then
                Throw MachineLicenseException.CreateException( _
                        MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
            End If
            ' An empty dictionary is stored as Nothing, so DoInstallOrUpdateSync sends no extra
            ' data for it.
            If (value Is Nothing) OrElse (value.Count = 0) Then
                _ExtraInstallData = Nothing
                Exit Property
            End If
            _ExtraInstallData = value
        End Set
    End Property
#End Region

#Region "Licensing Status Information"

   <Browsable(False)> _
   Public ReadOnly Property DemoVersion() As Boolean
      Get
         ' Set by VerifyLicense for a demo certificate; reset by ClearInstallErrors.
         Return m_DemoVersion
      End Get
   End Property

   ' Machine has a valid license
   <Browsable(False)> _
   Public ReadOnly Property Licensed() As Boolean
      Get
         ' False when the key is disabled or the subscription has 0 days left, even for a signed
         ' certificate.
         Return m_Licensed
      End Get
   End Property

   ' Operating in deferred mode - connected to an activation server but awaiting
   ' response from license registration authority for extended time
   <Browsable(False)> _
   Public ReadOnly Property DeferredLicense() As Boolean
      Get
         ' True while the license rests on an unsigned certificate awaiting a server signature.
         Return m_DeferredLicense
      End Get
   End Property

   ' Last error, if any occured in the registration process
   <Browsable(False)> _
    Public ReadOnly Property InstallError() As InstallErrorResults
        Get
            ' NoOperationCalled after a reset; AsyncRequestStarted while a background install
            ' runs.
            Return m_InstallError
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property InstallPluginResult As Integer
        Get
            ' Value returned by reference from the last Activate2 or Update server call.
            Return m_PluginError
        End Get
   End Property

   <Browsable(False)> _
    Public ReadOnly Property InstallThread As System.Threading.Thread
        Get
            ' The background thread sets the field to Nothing when it finishes, so Nothing means
            ' no install is running.
            Return m_InstallThread
        End Get
    End Property

   <Browsable(False)> _
    Public ReadOnly Property DemoDaysRemaining() As Integer
        Get
            ' Copied from the validator for demo certificates only; otherwise it keeps its last
            ' value.
            Return m_DemoDaysRemaining
        End Get
    End Property

   <Browsable(False)> _
   Public ReadOnly Property SubscriptionDaysRemaining() As Integer
      Get
         ' -1 after a reset means unknown; 0 means expired.
         Return m_SubscriptionDaysRemaining
      End Get
   End Property

   <Browsable(False)> _
   Public ReadOnly Property InstallationSerial() As String
      Get
         ' The unique installation GUID of the last successfully validated certificate; empty
         ' after a reset.
         Return m_InstallKey
      End Get
   End Property

   ' Licensing installation and expiration date
   <Browsable(False)> _
   Public ReadOnly Property InstallationDate() As Date
      Get
         ' Reset to the default date by ClearInstallErrors.
         Return m_InstallDate
      End Get
   End Property

   ''' <summary>
   ''' Date that subscription will expire
   ''' </summary>
   ''' <remarks> The ExpirationDate is the date that the subscription expires. The License is valid until this date.</remarks>
   <Browsable(False)> _
   Public ReadOnly Property ExpirationDate() As Date
      Get
         ' Not reset by ClearInstallErrors; overwritten by the next verification.
         Return m_ExpirationDate
      End Get
   End Property


   ' If the key is disabled
   <Browsable(False)> _
   Public ReadOnly Property KeyDisabled() As Boolean
      Get
         ' Reflects the validator's key-disabled result from the last verification.
         Return m_LicenseDisabled
      End Get
   End Property

#End Region

#Region "Information that has not been localized"
   <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
   Public Property Certificate() As XmlDocument
      Get
            ' Returns a clone, so changes by a caller do not alter the certificate held here.
            If m_Certificate Is Nothing Then Return Nothing
            Return CType(m_Certificate.Clone, XmlDocument)
      End Get
      Friend Set(ByVal value As XmlDocument)
         ' Internal setter used to install a certificate directly without validation.
         m_Certificate = value
      End Set
   End Property

   ' Get additional information from the activation certificate
   <Browsable(False)> _
   Public ReadOnly Property [ServerData]() As String
      Get
         If m_Certificate Is Nothing Then Return Nothing
         ' Raw text of the certificate's ServerData element, or Nothing when no certificate is
         ' loaded.
         Return LicenseValidator.GetElementTextFromDocument(m_Certificate, "ServerData")
      End Get
   End Property

    ' Get additional information from the activation certificate
    <Browsable(False)> _
    Public ReadOnly Property [ServerMetaData]() As IDictionary
        Get
            If m_Certificate Is Nothing Then Return Nothing

            Dim s As String
            ' The element holds base64 text of a dictionary serialized with
            ' DictionarySerializer.BSerialize.
            s = LicenseValidator.GetElementTextFromDocument(m_Certificate, "ServerMetaData")
            ' An empty element means no metadata and returns Nothing.
            If s = "" Then
                Return Nothing
            End If

            Dim CertBytes As Byte()
            Dim SourceDictionary As IDictionary
            Try
                CertBytes = Convert.FromBase64String(s)
                SourceDictionary = DictionarySerializer.BDeserialize(CertBytes)

            Catch ex As Exception
                ' A decoding error is traced and reported as Nothing rather than thrown.
                Trace("Error in ServerMetaData ", ex, TraceLevel.Error)
                SourceDictionary = Nothing
            End Try

            Return SourceDictionary
        End Get
    End Property

    ' Get additional information from the activation certificate
    <Browsable(False)> _
    Public ReadOnly Property ExternalCertificateValidationInfo() As String
        Get
            If m_Certificate Is Nothing Then Return Nothing
            ' Hidden while no certificate is loaded, even if an earlier verification filled the
            ' field.
            Return m_ExtCertValidation
        End Get
    End Property

   ' Get additional information from the activation certificate
   <Browsable(False)> _
   Public ReadOnly Property [CertificateUpdateDate]() As DateTime
        Get
         ' Reset by ClearInstallErrors; filled from the certificate by VerifyLicense.
         Return m_CertDate
      End Get
    End Property

   ' Get additional information from the activation certificate
    <Browsable(False)> _
    Public ReadOnly Property [CertificateVersion]() As Integer
        Get
            ' 0 after a reset.
            Return m_CertVersion
        End Get
    End Property

#End Region

#Region "VerifyLicense"

    Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean) As ValidationStatus
        ' CType(Nothing, XmlDocument) selects the document overload, which loads the certificate
        ' from the license file path.
        Return VerifyLicense(DeferredCheckInBackground, CType(Nothing, XmlDocument))
    End Function

    <SecuritySafeCritical()> _
    Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean, ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes) As ValidationStatus
        ' Both loading and verification run inside this Try, so a missing isolated-storage file,
        ' bad XML or an exception from VerifyLicense all become InvalidCertificate.
        Try
            Return VerifyLicense(DeferredCheckInBackground, LoadCertFromIsolatedStorage(IsolatedStorageName, StorageMode))
        Catch ex As Exception
            ' The certificate is cleared so that no stale document remains after a failed load.
            m_Certificate = Nothing
            Return ValidationStatus.InvalidCertificate
        End Try
    End Function

    <SecuritySafeCritical()> _
    Private Function LoadCertFromIsolatedStorage(ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes) As XmlDocument
        Dim isFile As IsolatedStorageFile
        Dim isfileStream As IsolatedStorageFileStream
        Dim xmlDoc As XmlDocument

        Try
            Dim fp As IsolatedStorageFilePermission = New IsolatedStorageFilePermission(PermissionState.Unrestricted)
            ' A failed Assert is only traced; opening the file below still decides whether access
            ' works.
            fp.Assert()
        Catch exc As Exception
            Trace("Unable to assert Isolated Storage permission during MachineLicense VerifyLicense", TraceLevel.Verbose)
        End Try

        xmlDoc = New XmlDocument
        ' With no resolver, the XmlDocument does not fetch external resources such as DTDs while
        ' loading.
        xmlDoc.XmlResolver = Nothing
        ' Machine, user or machine-then-user storage is picked by StorageMode; see
        ' GetIsolatedStorageFile.
        isFile = GetIsolatedStorageFile(StorageMode)
        If IsolatedStorageName = "" Then
            IsolatedStorageName = LicensePathResolver.LicenseFileRelativePath(m_ApplicationName)
        End If
        isfileStream = New IsolatedStorageFileStream(IsolatedStorageName, FileMode.Open, isFile)

        ' Load to memory
        xmlDoc.Load(isfileStream)

        isfileStream.Close()
        isFile.Close()
        isfileStream.Dispose()
        isFile.Dispose()

        Return xmlDoc
    End Function

    ''' <summary>
    ''' Main verification. It checks the certificate locally and, for an unsigned certificate, may
    ''' contact the servers to activate it, synchronously or on a background thread. The return
    ''' value is the combined status, and the result properties are updated along the way.
    ''' </summary>
    Public Function VerifyLicense(ByVal DeferredCheckInBackground As Boolean, ByVal SourceDocument As XmlDocument) As ValidationStatus
        ' The reset comes first, so the status properties describe only this call even when it
        ' throws or returns early. It also clears m_doupdate, so a server call started from here
        ' uses Activate2.
        ClearInstallErrors()

        If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        ' All three identity values are required, because the validator needs the name and
        ' password and the signature check needs the public key.
        If m_ApplicationName = "" OrElse m_Password = "" OrElse m_PublicKey = "" Then
            Trace("ApplicationName, Password or PublicKey are not set in VerifyLicense", TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        If SourceDocument IsNot Nothing Then
            ' The source is cloned, so later changes by the caller do not affect the stored
            ' certificate.
            m_Certificate = CType(SourceDocument.Clone, XmlDocument)
        Else
            ' Loads from LicenseFilePath. For a direct license this does nothing and the current
            ' certificate is kept.
            LoadCertFromDisk()
        End If

        If m_Certificate Is Nothing Then
            Trace("License file " & LicenseFilePath & " not loaded during VerifyLicense", TraceLevel.Error)
            Return ValidationStatus.InvalidCertificate
        End If

        ' No installation code is given, because the certificate is only being checked here.
        Dim validator As New LicenseValidator(Nothing, m_ApplicationName, m_Password, m_BuiltInMatchAlg, m_SubscriptionExpirationDate)
        validator.ExpirationDisabled = m_ExpirationDisabled
        validator.SetSystemIdentifiers(m_AdditionalSystemIdentifers, m_ExcludeDefaults)
        validator.CustomData = m_CustomData
        validator.ValidateCertificate(m_Certificate, m_PublicKey, m_VerificationModes, m_DemoRequireInternet, m_TimeServer)
        ' The validator's own log is appended to this instance's trace so that GetDiagnostics
        ' methods include it.
        DLSTraceListener.AppendToTraceLogs(m_Trace, validator.DiagnosticLog)
        Trace("VerifyLicense: ValidateCertificate returns " & [Enum].GetName(GetType(ValidationStatus), validator.Status), TraceLevel.Info)

        ' Pull the certificate information
        m_CustomData = validator.CustomData
        m_ExtCertValidation = validator.SerializeValidators()
        m_InstallDate = validator.InstallationDate
        m_ExpirationDate = validator.ExpirationDate
        m_SubscriptionDaysRemaining = validator.SubscriptionDaysRemaining
        m_LicenseDisabled = validator.IsKdVerified
        m_CertDate = validator.CertificateUpdateDate
        m_CertVersion = validator.CertificateVersion

        ' The values above are copied before the status check, so dates and flags are available
        ' even when validation fails.
        If validator.Status <> ValidationStatus.Success Then
            Return validator.Status
        End If

        ' A demo fails when the validator reports it expired, or when its install date is more
        ' than a day ahead of now. For example, a date recorded three days ahead after the clock
        ' was set back gives DemoExpired.
        If validator.IsDemoInstall Then
            If validator.IsDemoExpired Then
                Return ValidationStatus.DemoExpired
            End If
            If validator.InstallationDate > Now.AddDays(1) Then
                Return ValidationStatus.DemoExpired
            End If
        End If

        ' The installation GUID is kept only once the certificate has passed validation and the
        ' demo checks.
        m_InstallKey = validator.UniqueInstallationGuid

        If validator.IsDemoInstall Then
            m_DemoVersion = True
            m_DemoDaysRemaining = validator.DemoDaysRemaining
        Else
            ' A disabled key clears Licensed and sets KeyDisabled.
            If validator.IsKdVerified Then
                m_Licensed = False
                m_LicenseDisabled = True
            Else
                m_Licensed = True
                m_LicenseDisabled = False
            End If
            ' A subscription with 0 days left clears Licensed even when the key is valid.
            If m_SubscriptionDaysRemaining = 0 Then
                m_Licensed = False
            End If
        End If

        m_RuntimeKey = validator.RuntimeKey

        ' A signed certificate needs no server call. The checks apply in this order:
        ' SubscriptionExpired, then InstallKeyDisabled, then Success.
        If validator.IsVerified Then
            Trace("VerifyLicense: Signature exists", TraceLevel.Info)
            If m_SubscriptionDaysRemaining = 0 Then
                Return ValidationStatus.SubscriptionExpired
            End If
            If m_LicenseDisabled Then
                Return ValidationStatus.InstallKeyDisabled
            End If
            Return ValidationStatus.Success
        End If

        ' Unsigned certificate - temporary license
        If validator.IsDemoInstall Then
            m_DemoVersion = True
        Else
            m_Licensed = True
        End If

        ' In LocalOnly mode the call stops here with a deferred license and never contacts a
        ' server.
        If (m_VerificationModes And VerificationModes.LocalOnly) <> 0 Then
            m_DeferredLicense = True
            If m_SubscriptionDaysRemaining = 0 Then
                Return ValidationStatus.SubscriptionExpired
            End If
            Return ValidationStatus.TempSuccess
        End If

        ' Identifiers are written into the certificate before it is encrypted and sent for
        ' signing.
        validator.SaveSystemIdentifiers(m_AdditionalSystemIdentifers, m_Certificate, False)

        ' The background path returns TempSuccess at once; the final result arrives through
        ' DeferredInstallComplete.
        If DeferredCheckInBackground Then
            m_DeferredLicense = True
            ' DoInstallAsync sets PropertiesComplete, so most setters throw until the thread
            ' finishes.
            DoInstallAsync()
            m_InstallError = InstallErrorResults.AsyncRequestStarted
            Trace("VerifyLicense: Async Install started", TraceLevel.Verbose)
            If m_SubscriptionDaysRemaining = 0 Then
                Return ValidationStatus.SubscriptionExpired
            End If
            Return ValidationStatus.TempSuccess
        End If

        ' A synchronous server call is made here. Because m_doupdate was cleared at the top, it
        ' uses Activate2.
        m_InstallError = DoInstallOrUpdateSync()
        Trace("VerifyLicense: Sync Install - result: " & [Enum].GetName(GetType(InstallErrorResults), m_InstallError), TraceLevel.Info)

        Select Case m_InstallError
            ' These results settle the license, so the deferred flag clears. The returned status
            ' still uses the subscription days and disabled flag set from the local certificate
            ' above.
            Case InstallErrorResults.NoError, InstallErrorResults.CodeReuseWarning, InstallErrorResults.InstallKeyDisabled
                m_DeferredLicense = False
                If m_SubscriptionDaysRemaining = 0 Then
                    Return ValidationStatus.SubscriptionExpired
                End If
                If m_LicenseDisabled Then
                    Return ValidationStatus.InstallKeyDisabled
                End If
                Return ValidationStatus.Success
            Case Else
                ' Other results, such as an unreachable server, keep the temporary license usable
                ' as TempSuccess.
                m_DeferredLicense = True
                If m_SubscriptionDaysRemaining = 0 Then
                    Return ValidationStatus.SubscriptionExpired
                End If
                Return ValidationStatus.TempSuccess
        End Select
    End Function

#End Region

#Region "Activation Properties code - resource reburisement"

   ' Certificate validity properties - these are loaded from the resource file.
   ' The important information is the application name, the encrypted password and
   ' the public key. Other values such as the match algorithm, demo and subscription
   ' periods and the default host are loaded if present.

   <SecuritySafeCritical()> _
   Private Sub LoadFromResourceAssembly(ByVal sa As Assembly, ByVal resname As String)
      ' Load licensing information from the named resource in the specified assembly

      Dim theResources As ResourceReader = Nothing
        ' Stream of the resource; the Finally block closes it after the reader.
        Dim rs As System.IO.Stream = Nothing

        Try
            Dim sp = New System.Security.Permissions.SecurityPermission(SecurityPermissionFlag.SerializationFormatter)
            ' The assertion supports ResourceReader deserialization; if it fails, that is only
            ' traced.
            sp.Assert()
        Catch ex As Exception
            Trace("Unable to assert serialization permission during MachineLicense LoadFromResource", TraceLevel.Info)
        End Try


        ' Loading replaces the identity, so it is refused while a background install runs.
        If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If


        Try

            Dim ls() As String
            ls = sa.GetManifestResourceNames

            ' A Nothing name list is turned into InvalidLicenseResource.
            If ls Is Nothing Then
                Trace("No resources found in calling assembly (MachineLicense LoadFromResource)", _
                TraceLevel.Error)
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidLicenseResource, Nothing, New String() {resname})
            End If

            Dim rfilename As String
            ' The name is lowercased and ".resources" is appended, so "License" becomes
            ' "license.resources", which has two dot-separated parts.
            rfilename = (resname & ".resources").ToLower

            ' FIND THE RESOURCE FILE NAME!!! (can be important!)
            ' Can be full name or partial name
            Dim template As String() = rfilename.Split("."c)
            Dim templatecount = template.Length
            Dim rsplit As String()
            Dim rcount As Integer
            Dim partialname As String
            For Each resource As String In ls
                ' Split name
                rsplit = resource.ToLower.Split("."c)
                rcount = rsplit.Length

                ' With equal part counts the whole name must match, ignoring case.
                If templatecount = rcount Then
                    If rfilename = resource.ToLower Then
                        resname = resource
                        Exit For
                    End If
                ElseIf rcount > templatecount Then
                    ' A longer manifest name is compared on its last parts.
                    ' "Root.Sub.License.resources" gives "license.resources" and matches, and
                    ' resname becomes the full manifest name. The first match in listing order
                    ' wins.
                    partialname = String.Join(".", rsplit, rcount - templatecount, templatecount)
                    If rfilename = partialname Then
                        resname = resource
                        Exit For
                    End If
                End If
            Next


            Trace("Found Resource " & resname & "(MachineLicense LoadFromResource)", TraceLevel.Verbose)

            ' If no manifest name matched, resname is still the name as given and this lookup
            ' usually fails.
            rs = sa.GetManifestResourceStream(resname)
            If rs Is Nothing Then
                Trace("Unable to obtain resource stream for " & resname & "(MachineLicense LoadFromResource)", TraceLevel.Error)
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidLicenseResource, New String() {resname})
            End If


            ' Fallback to the original match for data built with previous versions
            m_BuiltInMatchAlg = BuiltInMatchAlgorithms.originalloose

            theResources = New ResourceReader(rs)
            LoadFromResourceReader(theResources)

        Catch exc As Exception
            ' The exception is rethrown; the Finally block still closes the reader and the stream.
            Throw exc
        Finally
            If Not theResources Is Nothing Then
                theResources.Close()
            End If
                If Not rs Is Nothing Then
                    rs.Close()
                End If
        End Try

    End Sub

   ''' <summary>
   ''' Copies the license settings from the reader by key: "a" demo days, "b" encrypted password
   ''' bytes, "c" public key, "d" application name, "e" subscription days, "f" match algorithm, and
   ''' DefaultHost for the single server. Unknown keys are ignored.
   ''' </summary>
   Private Sub LoadFromResourceReader(ByVal theResources As IResourceReader)
      Dim bin() As Byte = Nothing
      Dim etor As IDictionaryEnumerator
      Dim temp As Integer

      Try
         etor = theResources.GetEnumerator()
         While etor.MoveNext
            Trace("MachineLicense LoadFromResource: Reading: " & etor.Key.ToString, TraceLevel.Info)
            Select Case etor.Key.ToString

               Case "a"
                  m_DemoExpiration = CInt(etor.Value)

               Case "b"
                  bin = CType(etor.Value, Byte())

               Case "c"
                  m_PublicKey = etor.Value.ToString

               Case "d"
                  m_ApplicationName = etor.Value.ToString
                  ' A new name clears the cached license path, as in the ApplicationName setter.
                  m_LicenseFilePath = Nothing

               Case "e"
                  temp = CInt(etor.Value)
                  ' A value of 0 means no end date. Any other value n gives a date n days after
                  ' the moment of loading, so each load restarts the period.
                  If temp = 0 Then
                        m_SubscriptionExpirationDate = #12:00:00 AM#
                    Else
                        m_SubscriptionExpirationDate = Now.AddDays(temp)
                    End If

               Case "f"
                  m_BuiltInMatchAlg = CType(CInt(etor.Value), BuiltInMatchAlgorithms)

               Case "DefaultHost"
                  ' Stored directly, bypassing the LicenseServers setter, so activator.asmx is not
                  ' appended here.
                  m_LicenseServers = {etor.Value.ToString}
            End Select
         End While

            ' Decrypt password
            m_Password = LicenseCrypto2.BytesToAscii(LicenseCrypto2.Decrypt(bin, LicenseCrypto2.HashToKey(m_ApplicationName), Nothing))

         Catch exc As Exception
            ' The password is decrypted after the loop, with a key derived from the application
            ' name, so the "d" entry must be present. Any failure in reading or decrypting is
            ' reported as InvalidLicenseResource with the original as inner exception.
            Trace("MachineLicense LoadFromResource unable to decrypt password: " & exc.Message, TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidLicenseResource, exc, New String() {ResourceName})
        End Try

   End Sub


   ''' <summary>
   ''' Loads the certificate from LicenseFilePath. A load failure is traced and leaves m_Certificate
   ''' as Nothing.
   ''' </summary>
   Private Sub LoadCertFromDisk()
      Dim xmlDoc As XmlDocument = New XmlDocument
      ' Disables external resource resolution, as for the other documents loaded here.
      xmlDoc.XmlResolver = Nothing

      ' Simply return without loading anything for a direct license
      If m_DirectLicense Then
         Exit Sub
      End If

      Try
         ' The LicenseFilePath getter may guess a path from the application name, and it throws
         ' NoApplication if there is no name.
         xmlDoc.Load(LicenseFilePath)
         m_Certificate = xmlDoc

      Catch ex As Exception
         Trace(ex.Message, TraceLevel.Error)
         m_Certificate = Nothing

      End Try

   End Sub


   ''' <summary>
   ''' Stores a certificate and records it as current. The SaveLicense event may redirect the save
   ''' or take it over. Failures are reported through m_InstallError as CertSaveError rather than
   ''' thrown.
   ''' </summary>
   <SecuritySafeCritical()> _
   Private Sub SaveLicenseFile(ByVal xd As XmlDocument, ByVal dontoverwrite As Boolean)
      ' Saves the license to disk or isolated storage, or leaves saving to a
      ' SaveLicense event handler in custom save mode
      Trace("SaveLicenseFile called", TraceLevel.Verbose)

            ' A Nothing document is ignored, and the current certificate is kept.
            If xd Is Nothing Then
                Trace("SaveLicenseFile called with null document", TraceLevel.Warning)
                Exit Sub
            End If
            ' The document becomes current before the direct-license exit, so a direct license
            ' holds it only in memory.
            m_Certificate = xd

            If m_DirectLicense Then
                Exit Sub
            End If


      Dim storageinfo As String
      storageinfo = m_LicenseFilePath
      ' Without an explicit path, the location offered to the handler comes from GuessLicensePath
      ' with True.
      If storageinfo = "" Then
                storageinfo = LicensePathResolver.GuessLicensePath(m_ApplicationName, True)
            End If
            Dim slea = New SaveLicenseEventArgs(xd, storageinfo, dontoverwrite, m_ApplicationName)


            ' Allow a user to override the default location
            Try
                ' Pass the name and a string reference to the event.
                RaiseEvent SaveLicense(Me, slea)

                ' Make sure the certificate filename is actually changed by the
                ' SaveLicense event
                If slea.LicenseFilePath = storageinfo AndAlso m_LicenseFilePath = "" AndAlso slea.SaveLicenseMode = SaveLicenseModes.SaveToDisk Then
                    ' If the handler left the offered path unchanged, no explicit path was set,
                    ' and the mode is disk, the file goes instead to the path given by
                    ' GuessLicensePath with False. That is the same path the LicenseFilePath
                    ' getter guesses.
                    slea.LicenseFilePath = LicensePathResolver.GuessLicensePath(m_ApplicationName, False)
                End If

                ' Save the args in a temporary variable. In case of a problem we can send the event again to try to remove the license
                m_InstalledTempCertParams = CType(slea.Clone, SaveLicenseEventArgs)

                ' If we have custom saving, just save it and leave.
                If slea.SaveLicenseMode = SaveLicenseModes.CustomSave Then
                    ' In custom mode the handler has stored the document, so nothing is written
                    ' here. The cloned arguments still allow KillRecentTempCert to raise
                    ' KillRecentLicense.
                    Trace("Exiting SaveLicenseFile - CustomSave mode", TraceLevel.Verbose)
                    Exit Sub
                End If

            Catch exc As Exception
                Trace("Exception during SaveLicense event: ", exc, TraceLevel.Error)
                ' An exception from a handler aborts the save before anything is written.
                m_InstallError = InstallErrorResults.CertSaveError
                Exit Sub
            End Try


            Select Case slea.SaveLicenseMode
                Case SaveLicenseModes.SaveToDisk
                    Try
                        ' With dontoverwrite, an existing file is kept. DoInstallOrUpdateSync sets
                        ' that flag only for DemoInstallOnRegisteredSystem, so a demo certificate
                        ' never replaces a license file already on disk.
                        If dontoverwrite Then
                            Dim ffile As New FileInfo(slea.LicenseFilePath)
                            If ffile.Exists Then
                                Trace("Exiting SafeLicenseFile - file exists and DontOverwrite specified", TraceLevel.Info)
                                Exit Sub
                            Else
                                ' If no file exists, the demo is written anyway and the result
                                ' changes to DemoInstallOnPrevRegisteredSystem.
                                If m_InstallError = InstallErrorResults.DemoInstallOnRegisteredSystem Then
                                    m_InstallError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                                End If
                            End If
                        End If

                        xd.Save(slea.LicenseFilePath)
                    Catch exc As Exception
                        Trace("Exception saving license file: ", exc, TraceLevel.Error)
                        ' Write errors are recorded rather than thrown, so callers test
                        ' m_InstallError afterwards.
                        m_InstallError = InstallErrorResults.CertSaveError
                    End Try


                ' The three isolated-storage modes share one path; GetIsolatedStorageFile picks
                ' the store from the mode.
                Case SaveLicenseModes.SaveToMachineIsolatedStorage, SaveLicenseModes.SaveToUserIsolatedStorage, SaveLicenseModes.SaveToMachineThenUserIsolatedStorage
              Try
                  Dim fp As IsolatedStorageFilePermission = New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                  fp.Assert()
              Catch exc As Exception
                  Trace("Unable to assert Isolated Storage permission during MachineLicense SaveLicenseFile", TraceLevel.Verbose)
              End Try

              Try
                  ' Get an isolated store
                  Dim isf As IsolatedStorageFile = _
                      GetIsolatedStorageFile(slea.SaveLicenseMode)


                  If dontoverwrite Then
                            ' GetFileNames with the full name as its pattern returns a match when
                            ' the file already exists.
                            Dim fileNames As String() = isf.GetFileNames(slea.IsolatedStorageName)
                            If Not fileNames Is Nothing AndAlso fileNames.Length > 0 Then
                                Trace("Exiting SafeLicenseFile - isolated storage file exists and DontOverwrite specified", TraceLevel.Info)
                                Exit Sub
                            Else
                                If m_InstallError = InstallErrorResults.DemoInstallOnRegisteredSystem Then
                                    m_InstallError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
                                End If
                            End If
                  End If

                  ' Create directory
                  Dim dn As String = Path.GetDirectoryName(slea.IsolatedStorageName)
                        If Not isf.DirectoryExists(dn) Then
                            ' The folder part of the name is created first, because a nested name
                            ' cannot be opened otherwise.
                            isf.CreateDirectory(dn)
                        End If

                        ' Initialize a new IsolatedStorageFileStream
                        ' object within isolated storage.
                        Dim SecondaryStream As IsolatedStorageFileStream = New IsolatedStorageFileStream( _
                                    slea.IsolatedStorageName, FileMode.Create, isf)

                        ' Save file to the stream
                        xd.Save(SecondaryStream)
                  ' FileMode.Create above truncates an existing file, so the saved document fully
                  ' replaces it.
                  SecondaryStream.Close()
                  SecondaryStream.Dispose()

                  isf.Close()
                  isf.Dispose()
              Catch exc As Exception
                  Trace("Exception saving license file: ", exc, TraceLevel.Error)
                  ' This also catches a Nothing store returned by GetIsolatedStorageFile and
                  ' records it as CertSaveError.
                  m_InstallError = InstallErrorResults.CertSaveError
              End Try
            End Select

   End Sub

   ''' <summary>
   ''' Returns the isolated store for a save mode. Machine modes try the machine store first, and
   ''' the user store is tried only for the user and machine-then-user modes. Other modes, or a
   ''' failed attempt, give Nothing.
   ''' </summary>
   Private Function GetIsolatedStorageFile(ByVal mode As SaveLicenseModes) As IsolatedStorageFile
      Dim isf As IsolatedStorageFile = Nothing

      ' Allow local machine storage - lasts through uninstalls/reinstalls of application
      Try
         If mode = SaveLicenseModes.SaveToMachineIsolatedStorage OrElse _
            mode = SaveLicenseModes.SaveToMachineThenUserIsolatedStorage Then

            ' A strong-named AppDomain gets the store through GetStore with explicit StrongName
            ' evidence types rather than through the domain helper.
            If AppDomainHasStrongName() Then
               ' Create specific store using old method - this avoids mono incompatibility
               isf = _
                  IsolatedStorageFile.GetStore(IsolatedStorageScope.Machine Or _
                                   IsolatedStorageScope.Domain Or _
                                   IsolatedStorageScope.Assembly, _
                                   GetType(StrongName), _
                                   GetType(StrongName))

            Else
               isf = IsolatedStorageFile.GetMachineStoreForDomain
            End If

            Trace("Succesfully created machine store (isolated storage)", TraceLevel.Verbose)
            ' The machine store is returned as soon as it is created, so machine-then-user falls
            ' back to the user store only when creation fails.
            Return isf
         End If
        Catch ex As Exception
            ' After a failure for SaveToMachineIsolatedStorage, the user block below is skipped
            ' and Nothing is returned.
            Trace("Unable to create machine store (isolated storage): ", ex, TraceLevel.Info)
        End Try

        Try
            If mode = SaveLicenseModes.SaveToMachineThenUserIsolatedStorage OrElse _
               mode = SaveLicenseModes.SaveToUserIsolatedStorage Then

            If AppDomainHasStrongName() Then
               ' Create specific store using old method - this avoids mono incompatibility
               isf = _
                  IsolatedStorageFile.GetStore(IsolatedStorageScope.User Or _
                                   IsolatedStorageScope.Domain Or _
                                   IsolatedStorageScope.Assembly, _
                                   GetType(StrongName), _
                                   GetType(StrongName))
            Else
               isf = IsolatedStorageFile.GetUserStoreForDomain
            End If
         End If
         Trace("Succesfully created user store (isolated storage)", TraceLevel.Info)
        Catch exc As Exception
            Trace("Unable to create user store (isolated storage): ", exc, TraceLevel.Error)
            ' A user-store failure returns Nothing; callers then fail when they use the store.
            Return Nothing
        End Try

        Return isf
    End Function

    <SecuritySafeCritical()> _
    Private Function AppDomainHasStrongName() As Boolean
        Try
            Dim sp As New SecurityPermission(SecurityPermissionFlag.ControlEvidence)
            ' The assertion supports reading AppDomain evidence; if it fails, that is only traced.
            sp.Assert()
        Catch ex As Exception
            Trace("Unable to assert ControlEvidence permission during MachineLicense AppDomainHasStrongName", TraceLevel.Verbose)
        End Try

        Dim sn As System.Security.Policy.StrongName
        sn = AppDomain.CurrentDomain.Evidence.GetHostEvidence(Of System.Security.Policy.StrongName)()

        If Not sn Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function


   ' Kills recent and removes it
    Private Sub KillRecentTempCert()

      ' A direct license has no stored file, so only the in-memory state is dropped.
      If m_DirectLicense Then
         m_Certificate = Nothing
         m_DeferredLicense = False
         Exit Sub
      End If

        ' Without recorded save arguments there is nothing to locate, and the current certificate
        ' is kept.
        If m_InstalledTempCertParams Is Nothing Then
            Trace("KillRecentTempCert called when m_InstalledTempCertParams is null", TraceLevel.Warning)
            Exit Sub
        End If

        Try
            ' The handler receives a clone, so it cannot alter the recorded arguments used for the
            ' deletion below.
            RaiseEvent KillRecentLicense(Me, CType(m_InstalledTempCertParams.Clone, SaveLicenseEventArgs))
        Catch exc As Exception
            Trace("KillRecentTempCert exception raised in KillRecentLicense event", exc, TraceLevel.Warning)
        End Try

        Select Case m_InstalledTempCertParams.SaveLicenseMode
            Case SaveLicenseModes.CustomSave
                ' Do nothing
            Case SaveLicenseModes.SaveToDisk
                Try
                    Dim ffile As New FileInfo(m_InstalledTempCertParams.LicenseFilePath)
                    If ffile.Exists Then
                        ' Only the recorded file is deleted, and a deletion failure is traced as a
                        ' warning.
                        ffile.Delete()
                    End If
                Catch
                    Trace("KillRecentTempCert failed to delete temp file", TraceLevel.Warning)
                End Try

            Case SaveLicenseModes.SaveToMachineIsolatedStorage, SaveLicenseModes.SaveToUserIsolatedStorage, SaveLicenseModes.SaveToMachineThenUserIsolatedStorage
                Try
                    Dim fp As IsolatedStorageFilePermission = New IsolatedStorageFilePermission(PermissionState.Unrestricted)
                    fp.Assert()
                Catch exc As Exception
                    Trace("Unable to assert Isolated Storage permission during MachineLicense KillRecentTempCert", TraceLevel.Verbose)
                End Try

                Try
                    Dim isf As IsolatedStorageFile = GetIsolatedStorageFile(m_InstalledTempCertParams.SaveLicenseMode)

                    ' Delete temp file
                    Dim fileNames As String() = isf.GetFileNames(m_InstalledTempCertParams.IsolatedStorageName)
                    ' The file is deleted only when GetFileNames finds it, so an absent file is
                    ' not an error.
                    If Not fileNames Is Nothing AndAlso fileNames.Length > 0 Then
                        isf.DeleteFile(m_InstalledTempCertParams.IsolatedStorageName)
                    End If

                    isf.Close()
                    isf.Dispose()
                Catch ex As Exception
                    Trace("KillRecentTempCert failed to delete isolated storage temp file: " & m_InstalledTempCertParams.IsolatedStorageName, TraceLevel.Warning)
                End Try
        End Select

        ' The certificate and the deferred state are cleared after each removal attempt, whether
        ' or not a file was deleted.
        m_Certificate = Nothing
        m_DeferredLicense = False
    End Sub


#End Region

#Region "UpdateLicense"

    Public Function UpdateLicense(ByVal InstallAsync As Boolean) As InstallErrorResults
        ' Nothing makes the verification load the certificate from the license file path.
        Return UpdateLicenseInternal(InstallAsync, Nothing)
    End Function

    Public Function UpdateLicense(ByVal InstallAsync As Boolean, ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes) As InstallErrorResults
        ' An exception from the isolated-storage load or the update becomes InvalidCertificate.
        Try
            Return UpdateLicenseInternal(InstallAsync, LoadCertFromIsolatedStorage(IsolatedStorageName, StorageMode))
        Catch ex As Exception
            Return InstallErrorResults.InvalidCertificate
        End Try
    End Function

    Public Function UpdateLicense(ByVal InstallAsync As Boolean, ByVal SourceDocument As XmlDocument) As InstallErrorResults
        Return UpdateLicenseInternal(InstallAsync, SourceDocument)
    End Function

    ''' <summary>
    ''' First checks the current certificate locally. An unsigned one is activated through the
    ''' normal verification path. Otherwise the servers are asked to update the certificate, in the
    ''' background or synchronously.
    ''' </summary>
    Private Function UpdateLicenseInternal(ByVal InstallAsync As Boolean, ByVal SourceDocument As XmlDocument) As InstallErrorResults

        ' The design-time dependency check runs first, and it throws InvalidLicenseDependency when
        ' the default license fails.
        VerifyDesignTimeLicense(True)
        ClearInstallErrors()

        ' The caller's mode is saved because LocalOnly is forced for the first check.
        Dim allowlevel As VerificationModes = VerificationMode
        Me.VerificationMode = VerificationModes.LocalOnly
        Dim result As ValidationStatus = VerifyLicense(False, SourceDocument)

        ' TempSuccess in LocalOnly mode means the certificate is unsigned, so it needs activation
        ' rather than an update.
        If result = ValidationStatus.TempSuccess Then
            ' Local license is temporary - verify normally
            Me.VerificationMode = VerificationModes.Normal
            ' This branch returns before the saved mode is restored, so VerificationMode is left
            ' at Normal.
            result = VerifyLicense(InstallAsync, SourceDocument)
            ' Will also perform Activation/Update steps as necessary
            If result = ValidationStatus.Success Then
                ' m_InstallError holds the result of the activation attempt; any non-Success
                ' status reads as AsyncRequestStarted.
                Return m_InstallError
            Else
                ' must still contact the internet
                Return InstallErrorResults.AsyncRequestStarted
            End If
        End If

        ' no longer in the local-only mode, restore set mode
        Me.VerificationMode = allowlevel

        ' Both in manual and deferred only, require an activation server
        ' Except when using a direct license
        If Not m_DirectLicense Then
            ' Checked here because DoInstallOrUpdateSync would otherwise report NoLicenseServers
            ' from deeper in.
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Return InstallErrorResults.NoLicenseServers
            End If
        End If

        m_DeferredBackgroundMode = False

        If InstallAsync Then
            ' Deferred mode
            m_doupdate = True
            m_DeferredLicense = True
            DoInstallAsync()
            m_InstallError = InstallErrorResults.AsyncRequestStarted
        Else
            'Manual mode
            m_doupdate = True
            ' With m_doupdate set, DoInstallOrUpdateSync calls Update instead of Activate2 and
            ' never removes a temporary certificate.
            m_InstallError = DoInstallOrUpdateSync()
        End If

        Return m_InstallError
    End Function

#End Region

#Region "Synchronous Installation Code via Activation"
    ' Actual activation/update code

    Public Function InstallLicense(ByVal InstallationCode As String, ByVal InstallMode As InstallationModes) As InstallErrorResults
        ' Status is cleared before the checks, so a call that throws leaves the reset flags in
        ' place.
        ClearInstallErrors()
        VerifyDesignTimeLicense(False)

        If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        If m_ApplicationName = "" OrElse m_Password = "" OrElse m_PublicKey = "" Then
            Trace("Application name, password or public key is not set", TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        ' Ensure valid activation server list
        If Not m_DirectLicense AndAlso (InstallMode = InstallationModes.SyncActivationRequired) Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If

        ' The code is checked against the application password; a wrong code returns InvalidCode
        ' before any certificate is built.
        Dim ic As New InstallationCode2(InstallationCode, m_Password)
        If Not ic.IsValid Then
            Return InstallErrorResults.InvalidCode
        End If

        Dim x As New LicenseValidator(ic, m_ApplicationName, m_Password, m_BuiltInMatchAlg, _
                              m_SubscriptionExpirationDate)

        x.ExpirationDisabled = m_ExpirationDisabled

        ' Add additional activation properties
        x.SetSystemIdentifiers(m_AdditionalSystemIdentifers, m_ExcludeDefaults)
        x.CustomData = m_CustomData

        ' The new certificate is unsigned until a server signs it.
        m_Certificate = x.CreateLicenseDocument()

        m_DeferredBackgroundMode = False
        Select Case InstallMode
            Case InstallationModes.AsyncAllowDeferred
                ' Async Installation
                SaveLicenseFile(m_Certificate, False)

                ' A failed temporary save returns before the thread starts, so there is no
                ' activation without a stored certificate.
                If m_InstallError = InstallErrorResults.CertSaveError Then
                    Return m_InstallError
                End If

                m_InstalledTempCert = True
                m_DeferredLicense = True

                ' This STARTS the thread and
                ' when the thread exits, it raises the DeferredInstallComplete event.
                DoInstallAsync()

                ' The final result arrives through DeferredInstallComplete, raised from the
                ' background thread.
                Return InstallErrorResults.AsyncRequestStarted

            Case InstallationModes.SyncActivationRequired
                ' Sync Installation
                m_InstallError = DoInstallOrUpdateSync()
                Return m_InstallError

            Case InstallationModes.SyncAllowDeferred
                ' Sync Installation with deferred ability
                SaveLicenseFile(m_Certificate, False)

                If m_InstallError = InstallErrorResults.CertSaveError Then
                    Return m_InstallError
                End If

                m_DeferredLicense = True
                m_InstalledTempCert = True

                ' The temporary certificate stays in place if the server cannot be reached, and it
                ' is removed on a rejection result.
                m_InstallError = DoInstallOrUpdateSync()
                Return m_InstallError
        End Select

    End Function

   ''' <summary>
   ''' Creates an unsigned demo certificate lasting DemoExpiration days and installs it like
   ''' InstallLicense, with the same three modes.
   ''' </summary>
   Public Function InstallDemo(ByVal InstallMode As InstallationModes) As InstallErrorResults
      ClearInstallErrors()
      VerifyDesignTimeLicense(False)

        If PropertiesComplete Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AsyncInProgress)
        End If

        ' Ensure valid activation server list
        If Not m_DirectLicense AndAlso (InstallMode = InstallationModes.SyncActivationRequired) Then
            If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
            End If
        End If

        If m_ApplicationName = "" OrElse m_Password = "" OrElse m_PublicKey = "" Then
            Trace("Application name, password or public key is not set", TraceLevel.Error)
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
        End If

        ' DemoExpiration 0 means no demo support, so InvalidDemoRequest is thrown.
        If m_DemoExpiration <= 0 Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidDemoRequest)
        End If

        Dim x As LicenseValidator
        x = New LicenseValidator(Nothing, m_ApplicationName, m_Password, m_BuiltInMatchAlg, m_SubscriptionExpirationDate)

        x.ExpirationDisabled = m_ExpirationDisabled

        ' Add additional activation properties
        x.SetSystemIdentifiers(m_AdditionalSystemIdentifers, m_ExcludeDefaults)
        x.CustomData = m_CustomData

        ' The demo length is set on the validator after it is created.
        x.DemoExpiration = m_DemoExpiration

        m_Certificate = x.CreateLicenseDocument()

        ' For every mode except SyncActivationRequired, the certificate is stored here.
        If InstallMode <> InstallationModes.SyncActivationRequired Then
            ' Just save the certificate
            SaveLicenseFile(m_Certificate, False)
        End If

        m_DeferredBackgroundMode = True
        Select Case InstallMode
            Case InstallationModes.AsyncAllowDeferred
                ' Async Installation
                SaveLicenseFile(m_Certificate, False)

                If m_InstallError = InstallErrorResults.CertSaveError Then
                    Return m_InstallError
                End If

                ' Set up for installation
                m_InstalledTempCert = True
                m_DeferredLicense = True
                DoInstallAsync()
                ' The outcome arrives later through DeferredInstallComplete.
                Return InstallErrorResults.AsyncRequestStarted

            Case InstallationModes.SyncActivationRequired
                ' Sync Installation
                m_InstallError = DoInstallOrUpdateSync()
                Return m_InstallError

            Case InstallationModes.SyncAllowDeferred
                ' Sync Installation with deferred ability
                SaveLicenseFile(m_Certificate, False)

                If m_InstallError = InstallErrorResults.CertSaveError Then
                    Return m_InstallError
                End If

                ' Set up for installation
                m_InstalledTempCert = True
                m_DeferredLicense = True
                m_InstallError = DoInstallOrUpdateSync()

                Return m_InstallError
        End Select

    End Function


    Public ReadOnly Property RuntimeKey As String
        Get
            ' Set from the validator during VerifyLicense and not cleared by ClearInstallErrors.
            Return m_RuntimeKey
        End Get
    End Property

   ' This verifies that the runtime key is correct.
   Public Function VerifyRuntimeKey(ByVal runtimekey As String) As Boolean
      ' A key has exactly three comma-separated parts: a kind letter, a value, and a proof. Any
      ' other shape or a parse error gives False.
      If runtimekey = "" Then
         Return False
      End If

      Dim parts As String()
      Try
         Dim keyparts As String = runtimekey

         Dim guidpart As Guid

         parts = keyparts.Split(","c)

         If parts.Length <> 3 Then
            Return False
         End If


         Select Case parts(0)
            ' "S": the second part must parse as a GUID, and the third part is checked as a
            ' signature of that GUID against the public key.
            Case "S"
               guidpart = New Guid(parts(1))
               Return LicenseCrypto.VerifySignature(m_PublicKey, parts(2), guidpart)
            Case "D"
               ' "D": the third part is base64 data decrypted with a key derived from the
               ' application password, and the result must equal the second part.
               If parts(1) <> LicenseCrypto2.BytesToAscii(LicenseCrypto2.Decrypt(Convert.FromBase64String(parts(2)), LicenseCrypto2.HashToKey(m_Password), Nothing)) Then
                  Return False
               End If
               Return True
            Case Else
               Return False
         End Select

      Catch
         ' Bad base64, a bad GUID or a decryption error gives False rather than an exception.
         Return False

      End Try

   End Function


   ' Verify the Installation code without creating an installation object
   Public Function VerifyInstallationCode(ByVal InstallCode As String) As Boolean
      ' Checks a code without creating a certificate or changing any status.
      Dim ic As New InstallationCode2(InstallCode, m_Password)
      Return ic.IsValid
   End Function

   ''' <summary>
   ''' Raised on the background install thread after PropertiesComplete is cleared, so handlers run
   ''' on that thread and may change properties again.
   ''' </summary>
   Public Event DeferredInstallComplete(ByVal Sender As Object, ByVal e As ClientLicenseEventArgs)

   ''' <summary>
   ''' Looks up the localized text by the enum member's name.
   ''' </summary>
   Public Function GetResultDescription(ByVal ValidationResult As ValidationStatus) As String
      Dim resultname As String = [Enum].GetName(GetType(ValidationStatus), ValidationResult)
      Return MachineLicenseException.GetLocalizedString(resultname)
   End Function

   Public Function GetResultDescription(ByVal InstallationResult As InstallErrorResults) As String
      Dim resultname As String = [Enum].GetName(GetType(InstallErrorResults), InstallationResult)
      ' Undefined values of 10000 or more get the PluginBlock text plus the number; 10005 becomes
      ' that text followed by " 10005", because ToString of an undefined value is its number.
      If resultname = "" AndAlso CInt(InstallationResult) >= 10000 Then
         Return MachineLicenseException.GetLocalizedString(InstallErrorResults.PluginBlock.ToString) & " " & InstallationResult.ToString
      End If
      Return MachineLicenseException.GetLocalizedString(resultname)
   End Function

   Public Function LastUpdateDate() As DateTime
      ' Without an installation GUID there is nothing to query, so MinValue is returned.
      If m_InstallKey = "" Then
         Return DateTime.MinValue
      End If

      Dim caller As New ActivationCaller()
      Dim result As DateTime
      caller.AllowAutoRedirect = True

      ' Servers are asked in order. The first answer later than MinValue is returned, and
      ' exceptions are swallowed so the next server is tried.
      For Each server As String In m_LicenseServers
         caller.Url = server
         If m_WebProxy IsNot Nothing Then
            caller.Proxy = m_WebProxy
         End If
         If m_NetCred IsNot Nothing Then
            caller.Credentials = m_NetCred
         End If
         result = DateTime.MinValue
         Try
            result = caller.LatestUpdate(m_InstallKey)
         Catch ex As Exception
         End Try
         If result > DateTime.MinValue Then
            Return result
         End If
      Next

      Return DateTime.MinValue
   End Function

   ''' <summary>
   ''' Sends a plugin request to the license servers in an encrypted envelope and returns the
   ''' decrypted answer. A single "dlsresult" entry is unwrapped; otherwise the dictionary is
   ''' returned.
   ''' </summary>
   Public Function PluginCommand(ByVal objectname As String, ByVal DirectGUID As String, ByVal params As IDictionary, ByVal SkipCertificate As Boolean) As Object
      Dim success As Boolean
      Dim caller As ActivationCaller
      Dim certificatestring, server As String
      Dim results As IDictionary
      Dim response() As Byte
      Dim encryptedKey() As Byte = Nothing
      Dim sessionKey() As Byte = Nothing
      results = Nothing

      ' The design-time dependency check runs with DefaultLicenseCheck set, so it is skipped under
      ' web.config.
      VerifyDesignTimeLicense(True)

      If m_ApplicationName = "" OrElse m_Password = "" OrElse m_PublicKey = "" Then
         Trace("ApplicationName, Password or PublicKey are not set in PluginCommand", TraceLevel.Error)
         Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
      End If

      If objectname = "" Then
         Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "ObjectName")
      End If

      If Not SkipCertificate Then
         ' Unless SkipCertificate is set, a loaded certificate that is licensed or a demo, and not
         ' disabled, is required.
         If m_Certificate Is Nothing OrElse Not (Licensed Or DemoVersion) OrElse KeyDisabled Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PluginClientNoLicense)
         End If
      End If

      If Not m_DirectLicense Then
         If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoServers)
         End If
      End If

      ' Skipping the certificate requires a DirectGUID to identify the caller instead.
      If SkipCertificate AndAlso DirectGUID = "" Then
         Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PluginCertRequired)
      End If

      Try
         ' CreateLicenseXml fills sessionKey, and the response is decrypted with that key below.
         certificatestring = LicenseCrypto.CreateLicenseXml(m_PublicKey, If(SkipCertificate, Nothing, m_Certificate), DirectGUID, params, encryptedKey, sessionKey).ToString
      Catch ex As Exception
         Trace("Unable to create eCertificate", ex, TraceLevel.Error)
         Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.ClientConfigurationError, ex, CType(Nothing, String()))
      End Try

      caller = New ActivationCaller()
      caller.Timeout = m_ServerTimeout
      caller.AllowAutoRedirect = True

      ' The loop does not stop after a success, so results keeps the last server response that was
      ' not Nothing.
      For Each server In m_LicenseServers
         caller.Url = server
         If m_WebProxy IsNot Nothing Then
            caller.Proxy = m_WebProxy
         End If
         If m_NetCred IsNot Nothing Then
            caller.Credentials = m_NetCred
         End If
         Try
            Trace("Calling PluginCommand on: " & caller.Url & " at " & Now.ToString, TraceLevel.Verbose)
            response = caller.ClientPluginCall(objectname, m_ApplicationName, certificatestring)
            ' A Nothing response still counts as a success but does not replace results.
            If response IsNot Nothing Then
               results = DictionarySerializer.BDeserialize(LicenseCrypto2.Decrypt(response, sessionKey, Nothing))
            End If
            Trace("Update complete at: " & caller.Url & " at " & Now.ToString, TraceLevel.Verbose)
            success = True
         Catch ex As Exception
            Trace("Exception on Activation server " & caller.Url, ex, TraceLevel.Error)
         End Try
      Next

      ' PluginNoServer is thrown only when no server call completed.
      If Not success Then
         Trace("No server was succesfully reached", TraceLevel.Warning)
         Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.PluginNoServer)
      End If

      ' For example, a reply of {"dlsresult": 42} returns 42.
      If results IsNot Nothing AndAlso results.Keys.Count = 1 AndAlso results.Contains("dlsresult") Then
         Return results("dlsresult")
      End If
      Return results
   End Function

   Public Function GetEDLSC() As XDocument
      ' Uses the application's own public key for the envelope.
      Return GetEDLSC(m_PublicKey)
   End Function

   Public Function GetEDLSC(ByVal AlternateKey As String) As XDocument
      Dim result As XDocument
      Dim encryptedKey() As Byte = Nothing
      Dim sessionKey() As Byte = Nothing

      VerifyDesignTimeLicense(False)

      If m_ApplicationName = "" OrElse m_Password = "" OrElse AlternateKey = "" Then
         Trace("ApplicationName, Password or PublicKey are not set in GetEDLSC", TraceLevel.Error)
         Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.NoApplication)
      End If

      Try
         ' The current certificate and ExtraInstallData are packed into the XML. The session key
         ' is not kept, so the caller cannot decrypt a reply to this envelope here.
         result = LicenseCrypto.CreateLicenseXml(AlternateKey, m_Certificate, Nothing, ExtraInstallData, encryptedKey, sessionKey)
      Catch ex As Exception
         Trace("Unable to create eCertificate", ex, TraceLevel.Error)
         Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.ClientConfigurationError, ex, CType(Nothing, String()))
      End Try

      Return result
   End Function

   ''' <summary>
   ''' Unpacks an envelope with the public key, takes its extra data, and verifies the certificate
   ''' it contains.
   ''' </summary>
   Public Function VerifyEDLSC(ByVal edlsc As XDocument) As ValidationStatus
      Dim cert As XmlDocument = Nothing
      Dim serverdata As String = Nothing
      Dim extradata As IDictionary = Nothing
      Dim sessionKey() As Byte = Nothing

      Try
         LicenseCrypto.DecryptAndExtract(m_PublicKey, edlsc, sessionKey, cert, extradata, serverdata)
      Catch ex As Exception
         Trace("Unable to process incoming EDLSC file in VerifyEDLSC", ex, TraceLevel.Error)
         ' A decryption or format error returns InvalidCertificate without changing the current
         ' certificate.
         Return ValidationStatus.InvalidCertificate
      End Try

      ' This setter throws AsyncInProgress during a background install and stores empty data as
      ' Nothing.
      ExtraInstallData = extradata
      ' VerifyLicense is called with False, so an unsigned certificate inside is activated
      ' synchronously unless LocalOnly is set.
      Return VerifyLicense(False, cert)
   End Function

   Public Function VerifyEDLSC(ByVal edlsc As XDocument, ByVal SymmetricKey() As Byte) As ValidationStatus
      Dim cert As XmlDocument = Nothing
      Dim serverdata As String = Nothing
      Dim extradata As IDictionary = Nothing

      Try
         ' Uses a symmetric key the caller already holds instead of unwrapping one with the public
         ' key.
         LicenseCrypto.ExtractLicenseData(edlsc, SymmetricKey, cert, extradata, serverdata)
      Catch ex As Exception
         Trace("Unable to process incoming EDLSC file in VerifyEDLSC", ex, TraceLevel.Error)
         Return ValidationStatus.InvalidCertificate
      End Try

      ExtraInstallData = extradata
      Return VerifyLicense(False, cert)
   End Function

   ''' <summary>
   ''' Shared helper for a holder of the RSA key. It returns False on any extraction error and True
   ''' otherwise, with cert and params filled.
   ''' </summary>
   Public Shared Function DecryptAndDecodeEDLSC(ByVal edlsc As XDocument, ByVal rsakey As RSACryptoServiceProvider, ByRef cert As XmlDocument, ByRef params As IDictionary) As Boolean
      Dim serverdata As String = Nothing
      Dim sessionKey() As Byte = Nothing

      Try
         LicenseCrypto.DecryptAndExtract(rsakey, edlsc, sessionKey, cert, params, serverdata)
      Catch ex As Exception
         Return False
      End Try

      Return True
   End Function


#End Region

#Region "Asynchronous Installation Code"

   ''' <summary>
   ''' When True, DoInstallOrUpdateSync calls Update and keeps any temporary certificate. Only
   ''' UpdateLicenseInternal sets it, and ClearInstallErrors resets it.
   ''' </summary>
   Private m_doupdate As Boolean
   ' Contains the background installation thread
   Private m_InstallThread As Thread

   ' This performs an asynchronous installation. The installation runs on a
   ' background thread and raises the DeferredInstallComplete event when done.
   ' While it runs, PropertiesComplete is set and property changes are disallowed.

   Private Function DoInstallAsync() As InstallErrorResults

      ' The thread runs DoInstallOrUpdateSync and clears this field when it ends.
      m_InstallThread = New Thread(AddressOf DoActivateOrUpgradeThread)
      m_InstallThread.Name = "InstallActivationThread"

      ' PropertiesComplete is set before Start, so the Finally block in DoInstallOrUpdateSync sees
      ' it, clears it, and raises DeferredInstallComplete.
      PropertiesComplete = True
      m_InstallThread.Start()

      ' Callers here ignore this value and set m_InstallError themselves.
      Return InstallErrorResults.AsyncRequestStarted
   End Function

   ' Background thread code
    Private Sub DoActivateOrUpgradeThread()
        DoInstallOrUpdateSync()

        ' Clearing the field lets InstallThread report that no install is running.
        m_InstallThread = Nothing ' self destruct
   End Sub

   ' Contacts the license servers to activate or update the current certificate
   Private Function DoInstallOrUpdateSync() As InstallErrorResults
      ' Sends the current certificate to the servers for activation or update, decrypts and saves
      ' a returned document, and maps the server result to m_InstallError. On the background
      ' thread it finishes by raising DeferredInstallComplete.
      Dim demoNoOverwrite As Boolean
      Dim signingResult As SigningResults
      Dim serverReached As Boolean
      Dim responseBytes(), certBytes() As Byte
      Dim extraData() As Byte
      Dim removeTempCert As Boolean
      Dim newdoc As XmlDocument
      Dim encryptedKey() As Byte = Nothing
      Dim sessionKey() As Byte = Nothing
      Dim caller As ActivationCaller
      Dim resultname As String

      responseBytes = Nothing
      extraData = Nothing
      newdoc = Nothing

      ' The temporary flag is consumed here, so a later call does not remove the same file again.
      removeTempCert = m_InstalledTempCert
      m_InstalledTempCert = False
      If m_doupdate Then
         ' An update never deletes the existing certificate, whatever the server answers.
         removeTempCert = False
      End If

      If Not m_DirectLicense Then
         If m_LicenseServers Is Nothing OrElse m_LicenseServers.Length = 0 Then
            m_InstallError = InstallErrorResults.NoLicenseServers
            Return m_InstallError
         End If
      End If

      Trace("DoSyncInstall called at " & Now.ToString, TraceLevel.Verbose)

      Try
         Try
            ' EncryptDocument fills encryptedKey and sessionKey. The extra data is encrypted with
            ' the same sessionKey, and the server response is decrypted with it below.
            certBytes = LicenseCrypto.EncryptDocument(m_PublicKey, m_Certificate, encryptedKey, sessionKey)
            If _ExtraInstallData IsNot Nothing Then
               extraData = LicenseCrypto2.Encrypt(DictionarySerializer.BSerialize(_ExtraInstallData), sessionKey, Nothing)
            End If
            Trace("CertificateToBytes complete at " & Now.ToString, TraceLevel.Verbose)
            ' Both the encrypted certificate and the key are needed for the server call, so the
            ' absence of either gives InvalidCertificate.
            If certBytes Is Nothing OrElse encryptedKey Is Nothing Then
               Trace("CertificateToBytes failed: ", TraceLevel.Error)
               If certBytes Is Nothing Then
                  Trace("No certificate returned", TraceLevel.Error)
               End If
               If encryptedKey Is Nothing Then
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

         If m_DirectLicense Then
            ' A direct license never contacts a server; DeferServerError keeps its certificate
            ' deferred.
            m_InstallError = InstallErrorResults.DeferServerError
            Return InstallErrorResults.DeferServerError
         End If

         caller = New ActivationCaller()
         caller.Timeout = m_ServerTimeout
         caller.AllowAutoRedirect = True

         For Each server As String In m_LicenseServers
            Try
               ' A URL the caller rejects is traced, and the call below still goes ahead.
               caller.Url = server
            Catch ex As Exception
               Trace("DoSyncInstall: Invalid License Server URL", ex, TraceLevel.Warning)
            End Try
            If m_WebProxy IsNot Nothing Then
               caller.Proxy = m_WebProxy
            End If
            If m_NetCred IsNot Nothing Then
               caller.Credentials = m_NetCred
            End If

            Try
               If m_doupdate Then
                  Trace("Calling Update on: " & caller.Url & " at " & Now.ToString, TraceLevel.Verbose)
                  ' Update carries the certificate, the encrypted key and the extra data.
                  ' signingResult and m_PluginError return by reference.
                  responseBytes = caller.Update(m_ApplicationName, certBytes, encryptedKey, signingResult, m_PluginError, extraData)
                  Trace("Update complete at: " & caller.Url & " at " & Now.ToString, TraceLevel.Verbose)
               Else
                  Trace("Calling Activate on: " & caller.Url & " at " & Now.ToString, TraceLevel.Verbose)
                  responseBytes = caller.Activate2(m_ApplicationName, certBytes, encryptedKey, signingResult, m_PluginError, extraData)
                  Trace("Activate complete at: " & caller.Url & " at " & Now.ToString, TraceLevel.Verbose)
               End If

               If responseBytes IsNot Nothing Then
                  Trace("Byte stream returned - decrypting", TraceLevel.Verbose)
                  ' A Nothing response means the server sent no document, and no save happens
                  ' later.
                  responseBytes = LicenseCrypto2.Decrypt(responseBytes, sessionKey, Nothing)
               Else
                  Trace("DoSyncInstall: No byte stream returned", TraceLevel.Info)
               End If

               ' Set for any call that returned, even one whose result sends the loop on to the
               ' next server.
               serverReached = True
               resultname = [Enum].GetName(GetType(SigningResults), signingResult)
               Trace("Signing results: " & resultname, TraceLevel.Info)

               Select Case signingResult
                  ' ServerError and NoSuchApplication are treated as problems of that server, so
                  ' the next server is tried; any other result ends the loop.
                  Case SigningResults.ServerError, SigningResults.NoSuchApplication
                     Trace(" - continuing to next server at " & Now.ToString, TraceLevel.Info)
                     Continue For
                  Case Else
                     Trace(" - operation complete at " & Now.ToString, TraceLevel.Info)
                     Exit For
               End Select
            Catch ex As Exception
               Trace("Exception on Activation server " & caller.Url, ex, TraceLevel.Error)
            End Try
         Next

         If Not serverReached Then
            Trace("No server was succesfully reached", TraceLevel.Warning)
            ' No call completed, so the result becomes NoLicenseServer, which maps to
            ' NoLicenseServers.
            signingResult = SigningResults.NoLicenseServer
         End If

         If responseBytes IsNot Nothing Then
            Dim ms As New MemoryStream(responseBytes)
            newdoc = New XmlDocument
            ' Disables external resource resolution for the returned XML, as for the other loaded
            ' documents.
            newdoc.XmlResolver = Nothing
            newdoc.Load(ms)
            Trace("Bytestream loaded into XML", TraceLevel.Verbose)
         Else
            Trace("DoSyncInstall: No bytestream retreived", TraceLevel.Warning)
         End If

         Trace("DoSyncInstall signingresults: " & signingResult.ToString, TraceLevel.Info)

         ' Maps signing results to install results. The rejections AlreadySigned, CertInvalid,
         ' CodeReuseBlock and InvalidCode also remove a temporary certificate that this install
         ' saved.
         Select Case signingResult
            Case SigningResults.AlreadySigned
               m_InstallError = InstallErrorResults.InvalidCertificate
               If removeTempCert Then
                  KillRecentTempCert()
               End If
            Case SigningResults.CertInvalid
               m_InstallError = InstallErrorResults.InvalidCertificate
               If removeTempCert Then
                  KillRecentTempCert()
               End If
            Case SigningResults.CodeReuseBlock
               m_InstallError = InstallErrorResults.CodeReuseBlocked
               If removeTempCert Then
                  KillRecentTempCert()
               End If
            Case SigningResults.CodeReuseWarning
               m_InstallError = InstallErrorResults.CodeReuseWarning
            Case SigningResults.DemoExpired
               m_InstallError = InstallErrorResults.DemoExpired
            Case SigningResults.DemoInstallOnRegisteredSystem
               ' A demo on a previously registered system counts as "previously registered" when a
               ' temporary demo file was just saved, or when a deferred demo is being activated.
               ' Otherwise the returned demo document must not overwrite an existing license.
               If removeTempCert Then
                  m_InstallError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
               ElseIf m_DeferredLicense AndAlso m_DemoVersion Then
                  m_InstallError = InstallErrorResults.DemoInstallOnPrevRegisteredSystem
               Else
                  m_InstallError = InstallErrorResults.DemoInstallOnRegisteredSystem
                  demoNoOverwrite = True
               End If
            Case SigningResults.InvalidCode
               m_InstallError = InstallErrorResults.InvalidCode
               If removeTempCert Then
                  KillRecentTempCert()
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

         ' A returned document is saved whatever the mapped result. The deferred flag clears
         ' unless saving failed.
         If newdoc IsNot Nothing Then
            SaveLicenseFile(newdoc, demoNoOverwrite)
            If m_InstallError <> InstallErrorResults.CertSaveError Then
               m_DeferredLicense = False
            End If
         Else
            Trace("DoSyncInstall: No final processing - newdoc is null", TraceLevel.Info)
         End If

         Return m_InstallError

      Catch ex As Exception
         Trace("DoSyncInstall: Exception occurred", ex, TraceLevel.Error)
         ' Any other exception, such as malformed returned XML, is reported as ServerError.
         m_InstallError = InstallErrorResults.ServerError
         Return m_InstallError
      Finally
         ' Only a background install has PropertiesComplete set. It is cleared before the event is
         ' raised, so handlers can change properties or start another install.
         If PropertiesComplete Then
            PropertiesComplete = False
            RaiseEvent DeferredInstallComplete(Me, New ClientLicenseEventArgs(m_InstallError))
         End If
      End Try
   End Function


#End Region

#Region "VB and .NET Debugging"

   ''' <summary>
   ''' Converts the TraceLevel to a TraceEventType and wraps the message so the listener can store
   ''' it as a DiagnosticLogEntry; the flush makes each entry visible at once.
   ''' </summary>
   Public Sub Trace(ByVal message As String, ByVal level As System.Diagnostics.TraceLevel)
        m_Trace.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(level), 0, New DiagnosticLogEntry(message))
        m_Trace.Flush()
    End Sub

    ''' <summary>
    ''' Same as the message-only overload, but the exception is kept in the entry.
    ''' </summary>
    Public Sub Trace(ByVal message As String, ByVal ex As Exception, ByVal level As System.Diagnostics.TraceLevel)
        m_Trace.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(level), 0, New DiagnosticLogEntry(message, ex))
        m_Trace.Flush()
    End Sub

   Public Function GetDiagnosticsText() As String
        ' MinValue to MaxValue selects all entries collected by this instance's listener.
        Return DiagnosticLogEntry.PullTextLogData(Date.MinValue, Date.MaxValue, _traceListener.Logdata)
    End Function

    Public Function GetDiagnosticsXML() As XDocument
        Return DiagnosticLogEntry.PullLogData(Date.MinValue, Date.MaxValue, _traceListener.Logdata)
    End Function

    Public Function GetDiagnosticInfo() As List(Of DiagnosticLogEntry)
        ' Returns the listener's own list, so later traces appear in it.
        Return _traceListener.Logdata
    End Function

#End Region

#Region "Simple object encryption code"
   Private Shared Function GetBytes(ByVal str As String) As Byte()
      ' ASCII encoding turns characters outside 0 to 127 into "?", so text that must survive the
      ' round trip needs to be plain ASCII.
      Return System.Text.Encoding.ASCII.GetBytes(str)
   End Function

   Private Shared Function GetString(ByVal bytes() As Byte) As String
      Return System.Text.Encoding.ASCII.GetString(bytes)
   End Function

   Private Shared Function Encrypt(ByVal clearText() As Byte, _
         ByVal key() As Byte, ByVal iv() As Byte) As Byte()
      Return LicenseCrypto2.Encrypt(clearText, key, iv)
   End Function

   Private Shared Function Decrypt(ByVal cipherText() As Byte, _
         ByVal key() As Byte, ByVal iv() As Byte) As Byte()
      Return LicenseCrypto2.Decrypt(cipherText, key, iv)
   End Function

   Private Shared Function DecodeKey(ByVal hashedkey As String) As Byte()
      ' Derives key material from the string with LicenseCrypto2.Sha1Hash; the server-data methods
      ' take 16 bytes of it.
      Return LicenseCrypto2.Sha1Hash(hashedkey)
   End Function

   Private Shared Function EncodedKey(ByVal unhashedKey As String) As Byte()
      Return LicenseCrypto2.Sha256Hash(unhashedKey, False)
   End Function
#End Region

#Region "Utility functions to encrypt and decrypt server data"

   ''' <summary>
   ''' Reverses EncryptServerDataCore. The data is base64 of UTF-16 text that is itself base64 of
   ''' the ciphertext. The clear text is decrypted with a 16-byte key cut from the hashed key
   ''' string, and any failure returns Nothing.
   ''' </summary>
   Friend Shared Function DecryptServerData(ByVal encryptkey As String, ByVal iv() As Byte, ByVal data As String) As String

      Dim ServerDatabaseKey(15) As Byte
        Dim uc As New UnicodeEncoding()
        Dim ServerData() As Byte
        Dim clearserverdata() As Byte

      Try
         ' Array.Copy takes bytes 2 through 17, so the hash must be at least 18 bytes long; a
         ' shorter one throws, and the Catch turns that into Nothing.
         Dim secretkey() As Byte = DecodeKey(encryptkey)
         ' We need to convert back!
         Array.Copy(secretkey, 2, ServerDatabaseKey, 0, 16)

         Dim temp As String
         Dim uc1 As New UnicodeEncoding
         Dim bs() As Byte = Convert.FromBase64String(data)
         ' The outer base64 yields UTF-16 bytes, which are turned back into the inner base64 text.
         temp = New String(uc1.GetChars(bs))

            clearserverdata = Convert.FromBase64String(temp)

            ServerData = Decrypt(clearserverdata, ServerDatabaseKey, iv)
            ' A Nothing decryption result is passed on as Nothing.
            If ServerData Is Nothing Then
                Return Nothing
            End If

            temp = GetString(ServerData)
         Return temp

      Catch ex As Exception
            Return Nothing
        End Try
      End Function

   Public Function GetEncryptedServerData(ByVal encryptkey As String, ByVal iv() As Byte, ByVal data As String) As String
      ' Forwards to DecryptServerData, so it returns the decrypted text.
      Return DecryptServerData(encryptkey, iv, data)
   End Function

   ''' <summary>
   ''' Encrypts ASCII text with the 16-byte key derived as in DecryptServerData. The ciphertext is
   ''' then written as base64 and returned as UTF-16 bytes; a 16-byte ciphertext gives 24 base64
   ''' characters and 48 bytes.
   ''' </summary>
   Friend Shared Function EncryptServerDataCore(ByVal encryptkey As String, ByVal iv() As Byte, ByVal serverdatastring As String) As Byte()
      ' build encrypted server data - 
      Dim ServerDatabaseKey(15) As Byte
        Dim uc As New UnicodeEncoding()
        Dim ServerData() As Byte
        Dim serverstring As String

      Try
         Dim secretkey() As Byte = DecodeKey(encryptkey)
         ' We need to convert back!
         Array.Copy(secretkey, 2, ServerDatabaseKey, 0, 16)

         Dim clearserverdata() As Byte = GetBytes(serverdatastring)
            ' The caller supplies the IV, and it must be the same one used for decryption.
            ServerData = Encrypt(clearserverdata, ServerDatabaseKey, iv)
            If ServerData Is Nothing Then
                Return Nothing
            End If

            serverstring = Convert.ToBase64String(ServerData)

            Dim b() As Byte
            Dim uc1 As New UnicodeEncoding
            b = uc1.GetBytes(serverstring)

         Return b

      Catch ex As Exception
            ' Any error returns Nothing rather than throwing.
            Return Nothing
        End Try
   End Function

   Public Function EncryptServerData(ByVal encryptkey As String, ByVal iv() As Byte, ByVal serverdatastring As String) As Byte()
      Return EncryptServerDataCore(encryptkey, iv, serverdatastring)
   End Function

#End Region

#Region "Isolated Storage licensing code"
   ''' <summary>
   ''' Reads an unsigned certificate from isolated storage and verifies it. The document is returned
   ''' only if the license is still deferred afterwards. Any failure, including an already signed
   ''' certificate, is thrown as InvalidISCertificate.
   ''' </summary>
   <SecuritySafeCritical()> _
   Public Function VerifyAndRetrieveUnsignedCertificate(ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes) As XmlDocument
      Dim xmlDoc As XmlDocument = New XmlDocument
      Dim isfileStream As IsolatedStorageFileStream = Nothing
      Dim isFile As IsolatedStorageFile = Nothing
      ' Disables external resource resolution for the stored XML.
      xmlDoc.XmlResolver = Nothing

      Try
         Dim fp As IsolatedStorageFilePermission = New IsolatedStorageFilePermission(PermissionState.Unrestricted)
         fp.Assert()
      Catch exc As Exception
         Trace("Unable to assert Isolated Storage permission during MachineLicense VerifyAndRetrieveUnsignedCertificate", TraceLevel.Verbose)
      End Try

      Try
         isFile = GetIsolatedStorageFile(StorageMode)
         If IsolatedStorageName = "" Then
            IsolatedStorageName = LicensePathResolver.LicenseFileRelativePath(m_ApplicationName)
         End If
            isfileStream = _
                New IsolatedStorageFileStream(IsolatedStorageName, FileMode.Open, isFile)

            ' Load to memory
            xmlDoc.Load(isfileStream)

            ' Close and work strictly with the Xml data
            isfileStream.Close()
            isFile.Close()
            isfileStream.Dispose()
            isFile.Dispose()

            ' With LocalOnly set, an unsigned certificate stays deferred without a server call. In
            ' Normal mode VerifyLicense first tries to activate it, and a successful activation
            ' makes the next check throw AlreadySigned.
            Select Case VerifyLicense(False, xmlDoc)
                Case ValidationStatus.Success, ValidationStatus.TempSuccess
                    If DeferredLicense Then
                        ' Return the verified cert document
                        Return Certificate
                    Else
                        ' This exception is caught by the Catch below and rethrown as
                        ' InvalidISCertificate with it as the inner exception.
                        Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.AlreadySigned)
                    End If

                Case Else
                    Throw MachineLicenseException.CreateException( _
                                MachineLicenseException.MachineLicenseExceptionTypes.InvalidISCertificate, "See inner exception")
            End Select

        Catch ex As Exception
            ' Clears the certificate so that no half-verified document remains.
            m_Certificate = Nothing
            Throw MachineLicenseException.CreateException( _
                        MachineLicenseException.MachineLicenseExceptionTypes.InvalidISCertificate, ex, "See inner exception")

        Finally
            If Not isfileStream Is Nothing Then
               isfileStream.Close()
            End If
            If Not isFile Is Nothing Then
               isFile.Close()
            End If
        End Try
   End Function

   ''' <summary>
   ''' Stores a certificate in isolated storage only when verification returns Success. Any
   ''' exception, including one from verification, becomes CertSaveError.
   ''' </summary>
   <SecuritySafeCritical()> _
   Public Function StoreOrUpdateSignedCertificate(ByVal IsolatedStorageName As String, _
                ByVal StorageMode As SaveLicenseModes, ByVal xdoc As XmlDocument) As InstallErrorResults
      Dim isFile As IsolatedStorageFile = Nothing
      Dim isfileStream As IsolatedStorageFileStream = Nothing
      Dim result As ValidationStatus


        Try
            Dim fp As IsolatedStorageFilePermission = New IsolatedStorageFilePermission(PermissionState.Unrestricted)
            fp.Assert()
        Catch exc As Exception
            Trace("Unable to assert Isolated Storage permission during MachineLicense StoreOrUpdateSignedCertificate", TraceLevel.Verbose)
        End Try

        Try
            ' Verify the certificate's validity and update internal members
            result = VerifyLicense(False, xdoc)
            ' TempSuccess and every other non-Success status are refused, so an unsigned
            ' certificate is not stored here.
            Select Case result
                Case ValidationStatus.Success
                    ' Nothing to do
                Case Else
                   Return InstallErrorResults.InvalidCertificate
            End Select

            isFile = GetIsolatedStorageFile(StorageMode)
            If IsolatedStorageName = "" Then
                IsolatedStorageName = LicensePathResolver.LicenseFileRelativePath(m_ApplicationName)
            End If

            ' FileMode.Create replaces an existing stored certificate.
            isfileStream = _
                New IsolatedStorageFileStream(IsolatedStorageName, FileMode.Create, isFile)

            xdoc.Save(isfileStream)

            isfileStream.Close()
            isFile.Close()
            isfileStream.Dispose()
            isFile.Dispose()

            Return InstallErrorResults.NoError

        Catch ex As Exception
            Return InstallErrorResults.CertSaveError
        Finally
           If Not isfileStream Is Nothing Then
              isfileStream.Close()
           End If
           If Not isFile Is Nothing Then
              isFile.Close()
           End If
        End Try

    End Function

   ''' <summary>
   ''' Deletes the stored certificate file and suppresses errors. The verification first loads the
   ''' certificate into this instance, and the delete below runs whatever it returns.
   ''' </summary>
   <SecuritySafeCritical()> _
   Public Sub DeleteExistingCertificate(ByVal IsolatedStorageName As String, ByVal StorageMode As SaveLicenseModes)
      Dim isfileStream As IsolatedStorageFileStream = Nothing
      Dim isFile As IsolatedStorageFile = Nothing

      ' Load the license into memory- ensure license is valid
      If VerifyLicense(False, IsolatedStorageName, StorageMode) <> ValidationStatus.InvalidCertificate Then
         Try
            Dim fp As IsolatedStorageFilePermission = New IsolatedStorageFilePermission(PermissionState.Unrestricted)
            fp.Assert()
         Catch exc As Exception
            Trace("Unable to assert Isolated Storage permission during MachineLicense DeleteExistingCertificate", TraceLevel.Verbose)
         End Try
      End If

      Try
         isFile = GetIsolatedStorageFile(StorageMode)
         If IsolatedStorageName = "" Then
            IsolatedStorageName = LicensePathResolver.LicenseFileRelativePath(m_ApplicationName)
         End If

         ' An empty name has already been replaced by the default relative license path.
         isFile.DeleteFile(IsolatedStorageName)

         isFile.Close()
         isFile.Dispose()
         Exit Sub

      Catch ex As Exception
         ' Suppress exceptions - same as a file not found exception.
      Finally
         If Not isFile Is Nothing Then
            isFile.Close()
         End If
      End Try
   End Sub


#End Region

#Region "Internal Properties to manage default methods"

   ''' <summary>
   ''' Checks, once per AppDomain, that the library's own default license verifies while a debugger
   ''' is attached. Failure throws InvalidLicenseDependency, and the cached failure is rethrown on
   ''' later calls.
   ''' </summary>
   Friend Sub VerifyDesignTimeLicense(Optional ByVal DefaultLicenseCheck As Boolean = False)
      ' Without an attached debugger the check is skipped entirely.
      If Not Debugger.IsAttached Then
         Exit Sub
      End If

      ' no verification if license has been set directly
      If m_DirectLicense Then
         Exit Sub
      End If

      ' Skip verification if running in ASP.NET context to avoid static issues with web config
      Dim sp As String
      If DefaultLicenseCheck Then
        ' The file name of the AppDomain's configuration file decides whether the process runs
        ' under web.config.
        sp = Path.GetFileName(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
          If sp <> "" AndAlso sp.ToLower.Contains("web.config") Then
              Exit Sub
          End If
      End If


      Dim result As ValidationStatus
        ' Reuse the result of a previous default license check
        If DefaultLicenseVerifyTried Then
            If Not DefaultLicenseVerifySuccess Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidLicenseDependency, New String() {DefaultLicenseException})
            End If
            Exit Sub
        End If

      ' Read or create the default component
      If StoredDefaultLicense Is Nothing Then
         ' The constructor's GetCallingAssembly is evaluated in this method, so the resource is
         ' looked up in this library's assembly, with the app_GlobalResources fallback.
         StoredDefaultLicense = New ClientLicense(DefaultProductName)

         ' Set the path to the default license file
         If m_InternalLicenseFilePath <> "" Then
            ' The internal path applies only to the first instance that creates the shared object;
            ' later instances' paths are ignored.
            StoredDefaultLicense.LicenseFilePath = m_InternalLicenseFilePath
         End If

      End If

      SyncLock StoredDefaultLicense
         ' VerifyLicense(True) may start a background activation for the default license and
         ' return TempSuccess, which counts as a pass.
         result = StoredDefaultLicense.VerifyLicense(True)

         DefaultLicenseVerifyTried = True
         Select Case (result)
             Case ValidationStatus.Success, ValidationStatus.TempSuccess
                 DefaultLicenseVerifySuccess = True
             Case Else
                 ' The description is cached before throwing, so later calls report the same
                 ' reason.
                 DefaultLicenseException = GetResultDescription(result)
                 Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidLicenseDependency, New String() {DefaultLicenseException})
         End Select
      End SyncLock

    End Sub

#End Region

#Region "Installation state reset"
   ' Clear the installation result codes
   Private Sub ClearInstallErrors()
      ' Resets the per-call result flags before a verification or install. m_Certificate,
      ' m_RuntimeKey and m_ExpirationDate keep their values until the next validation replaces
      ' them.
      m_DemoVersion = False
      m_Licensed = False
      m_DeferredLicense = False
      m_InstallError = InstallErrorResults.NoOperationCalled
      m_LicenseDisabled = False
      m_doupdate = False
      ' -1 marks the days as unknown, which is distinct from 0, the value the verification checks
      ' treat as expired.
      m_SubscriptionDaysRemaining = -1
      m_InstallKey = ""
      m_InstallDate = Nothing
      m_CertDate = Nothing
      m_CertVersion = 0
   End Sub


#End Region

End Class
