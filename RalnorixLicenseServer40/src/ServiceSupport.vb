Option Strict On
Option Explicit On

Imports System.Xml
Imports System.IO
Imports System.Security.Principal
Imports System.Reflection
Imports Ralnorix.Dls

''' <summary>
''' This class could be viewed as the primary interface to the license server functionality.
''' In prior implementations, two supporting classes implemented the licensing functionality: A web service
''' and a standalone ejx derived component. In this implementation the common code for these components
''' has been separated into the ServiceSupport class, which now forms the license server directly, without the need for
''' a separate licensing layer. This both simplifies the licensing server component count and improves testability
''' because this object can simply be instantiated and called without being bound to a specific hosting method.
''' </summary>
''' <remarks>This component targets the full 4.0 framework and is not compatible with the Client Profile version of the .NET framework</remarks>
Public Class ServiceSupport
    Implements Dls.IManagement

    ''' <summary>
    ''' Shared by every instance and set only by the shared constructor. It stays Nothing if the
    ''' config file could not be found or loaded.
    ''' </summary>
    Friend Shared _configDocument As XmlDocument

    ''' <summary>
    ''' This is the folder that holds the assembly's config file, or its "plugins" subfolder
    ''' when that exists. It stays Nothing if loading the config failed, because it is assigned
    ''' only after config.Load succeeds.
    ''' </summary>
    Friend Shared _pluginsFolder As String

    'Global server logging objects

    <DoNotObfuscate()>
    Friend Shared m_ServerTraceSwitch As New SourceSwitch("LicenseServerSwitch", "Error")

    ''' <summary>
    ''' The source starts at SourceLevels.Error, so Info and Verbose entries are dropped unless
    ''' configuration or code raises the level. The additionaldiagnostics case in
    ''' ServerDiagnostics raises it for one run.
    ''' </summary>
    <DoNotObfuscate()>
    Friend Shared m_Trace As New TraceSource("LicenseServer", SourceLevels.Error)

    ''' <summary>
    ''' This listener is shared by every instance in the AppDomain, so GetServerLog returns
    ''' entries from all of them. GetServerLog finds it by the name "globaltrace", so the two
    ''' names must match.
    ''' </summary>
    <DoNotObfuscate()>
    Friend Shared m_GlobalTraceListener As New DLSTraceListener("globaltrace")

    Shared Sub New()
        ' This stays Nothing if CodeBase cannot be read. New Uri then throws in the block
        ' below, and that is caught and logged like any other config load failure.
        Dim globalFilename As String = Nothing

        ' The listener is attached before the first ReportError call, so every entry that
        ' passes the trace level is captured, including this constructor's own.
        m_Trace.Listeners.Add(m_GlobalTraceListener)
        ' The level is copied once, when the type is initialised. In this file nothing copies
        ' it again, so later changes to m_ServerTraceSwitch do not reach LicenseValidator.
        LicenseValidator.LogLevel = m_ServerTraceSwitch.Level

        ReportError("Entering shared Service Support constructor at" & Now.ToString, TraceLevel.Verbose)

        Try
            'Potentially throws exception because of permissions
            globalFilename = Assembly.GetExecutingAssembly.CodeBase & ".config"
        Catch ex As Exception
            ReportError("Unable to retrieve config file name", ex, TraceLevel.Warning)
        End Try


        Dim config As XmlDocument
        Dim uri As Uri
        Dim dir As DirectoryInfo

        'The following is executed only once when the server starts
        Try
            config = New XmlDocument
            ' CodeBase is a file URI. LocalPath turns it into a file system path for
            ' DirectoryInfo and XmlDocument.Load.
            uri = New Uri(globalFilename)
            dir = New DirectoryInfo(uri.LocalPath)
            config.Load(uri.LocalPath)
            _configDocument = config
            ' dir points at the config file itself, so Parent is the folder that holds it. For
            ' example, C:\site\bin\Server.dll.config gives C:\site\bin.
            _pluginsFolder = dir.Parent.FullName
            ' The plugins subfolder is preferred only when it already exists. C:\site\bin
            ' becomes C:\site\bin\plugins; otherwise the assembly folder is used as is.
            If Directory.Exists(_pluginsFolder + "\plugins") Then _pluginsFolder = _pluginsFolder + "\plugins"
        Catch ex As Exception
            ReportError("Error loading config file: " + globalFilename + ", path: " + _pluginsFolder, ex, TraceLevel.Warning)
        End Try

        ReportError("Normal exit shared ServiceSupport constructor at " & Now.ToString, TraceLevel.Verbose)
    End Sub

    Private Sub ValidateLicense()
        _engine.ValidateLicense()
    End Sub

    Private Sub ValidateApplicationCount()
        _engine.ValidateApplicationCount()
    End Sub

    Friend Function IsFullyLicensed() As Boolean
        Return _engine.IsFullyLicensed
    End Function

    Public Function LicenseType() As Integer
        Return _engine.LicenseType
    End Function

    ''' <summary>
    ''' Set only by the public constructor. Instances made with the Friend constructor keep
    ''' Nothing here, so IsLocalIp must not be called on them.
    ''' </summary>
    Private filter As IpFilter
    Private _connectionString As String

    Public ReadOnly Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
    End Property

    Dim _connectionType As ConnectionKind
    Private _connectionTypeName As String
    Public ReadOnly Property ConnectionTypeName() As String
        Get
            Return _connectionTypeName
        End Get
    End Property

    ''' <summary>
    ''' Nothing until AllowedRoles is assigned. While it is Nothing, IsValidRole rejects every
    ''' user.
    ''' </summary>
    Dim _allowedRoles() As String
    Dim _engine As LicenseEngine

    ''' <summary>
    ''' Create the core management object for the MIS server. The connection string and connection type
    ''' are required, which allow the underlying storage to be a SQL, ODBC, OLEDB or provider specific
    ''' database. Localips are required as a security measure.
    ''' </summary>
    ''' <param name="ConnectionString">Connection string to be used to access data</param>
    ''' <param name="ConnectionTypeName">Connection type for database access. See remarks.</param>
    ''' <param name="LocalIps">Comma delimited list of IP address allowed to access licensing communication sink</param>
    ''' <remarks>
    ''' Use the following for the connection types:
    ''' Sql  - Use Sql Server
    ''' OleDb - Use OleDB
    ''' Odbc - Use the ODBC .NET layer
    ''' </remarks>
    Public Sub New(ByVal ConnectionString As String, ByVal ConnectionTypeName As String, ByVal LocalIps As String)
        ReportError("Entering ServiceSupport constructor at " & Now.ToString, TraceLevel.Info)

        ' Threads in this AppDomain that get no explicit principal will carry a
        ' WindowsPrincipal. IsValidRole relies on this to test 'domain\role' names against
        ' Windows groups.
        System.AppDomain.CurrentDomain.SetPrincipalPolicy(System.Security.Principal.PrincipalPolicy.WindowsPrincipal)

        ' The IP filter is built first. A bad LocalIps list rethrows, so no instance exists
        ' without a filter.
        Try
            filter = New IpFilter(LocalIps)
        Catch ex As Exception
            ReportError("Unable to create IP Filter ", ex, TraceLevel.Error)
            'Kill object activation
            Throw ex
        End Try

        _connectionString = ConnectionString
        ' In Visual Basic, Nothing compares equal to "", so a null connection string or type
        ' name is rejected here too. This also means ToLower below never sees Nothing.
        If _connectionString = "" OrElse ConnectionTypeName = "" Then Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.MissingConnectionString)
        _connectionTypeName = ConnectionTypeName

        ' Matching ignores case, so "SQL", "Sql" and "sql" all select MsSQLServer. Any other
        ' name throws InvalidConnectionType.
        Select Case ConnectionTypeName.ToLower
            Case "oledb"
                _connectionType = ConnectionKind.MsAccess
            Case "sql"
                _connectionType = ConnectionKind.MsSQLServer
            Case "odbc"
                _connectionType = ConnectionKind.MySQL
            Case Else
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidConnectionType)
        End Select

        ' The engine is created only after every argument check has passed. All public methods
        ' reach it through ValidateLicense and related calls.
        _engine = New LicenseEngine(_connectionString, _connectionType)

        ReportError("Exiting Service Support Constructor at " & Now.ToString, TraceLevel.Info)


    End Sub

    ''' <summary>
    ''' This constructor skips the IP filter and the type-name checks. filter and
    ''' _connectionTypeName stay Nothing.
    ''' </summary>
    Friend Sub New(ByVal ConnectionString As String, ByVal ConnectionType As ConnectionKind)
        _connectionString = ConnectionString
        _connectionType = ConnectionType
        _engine = New LicenseEngine(_connectionString, _connectionType)
    End Sub

    ''' <summary>
    ''' This method allows a secondary alternative to the DLS Manager add functionality
    ''' that allows installation codes to be added directly to the database. 
    ''' </summary>
    ''' <param name="alternatepath">Optional, this allows the call to be made only if the param matches the current server path</param>
    ''' <param name="InstallationCode">This is the installation Code or Codes if the server is configured for a single app.</param>
    ''' <returns>InstallError enum</returns>
    ''' <remarks>
    ''' Note that this is a convenience method and not supported in hosted environments that don't have access to logic or file directories of their own
    ''' making.
    ''' </remarks>
    Public Function HostedInstall(ByVal InstallationCode As String, Optional ByVal alternatepath As String = "") As InstallErrorResults
        Dim rc As InstallErrorResults = InstallErrorResults.FatalError

        'Hosted servers don't have a way to specify the installation directory in the config file.
        Dim context As System.Web.HttpContext = Nothing
        ' The request context is read only for logging and has no effect on rc. A missing
        ' context is logged as a warning and the install still goes ahead.
        If InstallationCode <> "" Then
            'Try to get the program registration first
            Try
                context = System.Web.HttpContext.Current
                If context IsNot Nothing Then
                    ReportError("host " & context.Request.Url.Host & ", LOCAL_ADDR " & context.Request.ServerVariables("LOCAL_ADDR"), TraceLevel.Info)
                Else
                    ReportError("Hosted Install - no request context", TraceLevel.Warning)
                End If
            Catch ex As Exception
                ReportError("Hosted install URI identifiers error", ex, TraceLevel.Error)
            End Try
        End If
        If alternatepath <> "" Then
            ' Only one trailing backslash is removed. "C:\site\" becomes "C:\site".
            If alternatepath.EndsWith("\") Then
                'Trim back to remove terminal backslash
                alternatepath = Left(alternatepath, alternatepath.Length - 1)
            End If
        End If
        ' Any exception from the full-edition attempt is reported as CertSaveError. That
        ' result is not retried as a single-app install.
        Try
            rc = _engine.InstallLicense(alternatepath, InstallationCode, False)
        Catch ex As Exception
            ReportError("Exception on Hosted Install (full edition): ", ex, TraceLevel.Error)
            rc = InstallErrorResults.CertSaveError
        End Try

        Try
            'On fail revert to single app edition.
            If rc = InstallErrorResults.InvalidCode Then
                ' The single-app attempt runs only after InvalidCode. Its result replaces rc
                ' only when it is something other than InvalidCode.
                Dim newrc = _engine.InstallLicense(alternatepath, InstallationCode, True)
                If newrc <> InstallErrorResults.InvalidCode Then rc = newrc
            End If
        Catch ex As Exception
            ReportError("Exception on Hosted Install (single app): ", ex, TraceLevel.Error)
        End Try

        ' The schema check runs on every path, including failed installs. Its errors are
        ' ignored and never change rc.
        Try
            CreateOrVerifyDB()
        Catch
        End Try

        Return rc
    End Function

#Region "IDMS"
    ''' <summary>
    ''' Test basic functionality of the license server
    ''' </summary>
    ''' <returns>Boolean - True if all tests passed.</returns>
    ''' <remarks>Not all possible errors are tested - this is not intended as a substitute 
    ''' for a comprehensive test suite. A implementation of IDMS that calls these functions
    ''' should be considered as a simple diagnostic tool. Will write error messages to any 
    ''' trace listeners that are instantiated.
    ''' </remarks>
    Public Function AdditionalDiagnostics() As Boolean Implements Dls.IManagement.AdditionalDiagnostics
        Dim rc As Boolean = True

        ' The license type is only reported and never sets rc to False, even for Unlicensed.
        ' Values not listed here log nothing.
        Select Case LicenseType()
            Case LicenseTypes.Unlicensed
                ReportError("The server is not licensed.", TraceLevel.Error)
            Case LicenseTypes.Singleuser
                ReportError("The server has a single application edition license.", TraceLevel.Warning)
            Case LicenseTypes.Full
                ReportError("The server is licensed.", TraceLevel.Info)
            Case LicenseTypes.Demo
                ReportError("The server is running under a demo license.", TraceLevel.Info)
        End Select



        ' A 1024-bit key is generated purely as a test and then discarded. An empty key string
        ' counts as failure.
        ReportError("Verifying encryption.", TraceLevel.Verbose)


        'Verify encryption functionality:
        If LicenseCrypto.GenerateKeyXml(1024) = "" Then
            rc = False
            ReportError("Unable to generate encryption key: Verify that the IIS worker process (ASPNET/NETWORK_SYSTEM/APPOOL...) has write permission to 'documents and settings\All Users\Application Data\Microsoft\Crypto\RSA\MachineKeys. If on a host that does not allow this, switch to the .NET 4.0 server that does not have this requirement", TraceLevel.Error)
        Else
            ReportError("Encryption verified", TraceLevel.Info)
        End If

        ReportError("Verifying database.", TraceLevel.Verbose)

        ' A database failure sets rc to False instead of throwing. Every check therefore runs
        ' and the caller gets a single Boolean.
        Try
            CreateOrVerifyDB()
            ReportError("Database verification complete.", TraceLevel.Info)
        Catch ex As Exception
            ReportError("Database verification failed.", ex, TraceLevel.Error)
            rc = False
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' Return an XML representation of the server diagnostic information
    ''' </summary>
    ''' <param name="Request">Identify the type of diagnostics request</param>
    ''' <returns>XML as string</returns>
    Public Function ServerDiagnostics(ByVal Request As String) As String Implements IManagement.ServerDiagnostics
        Dim rc As XDocument = Nothing
        ' This list is built on every call, but only the availablediagnostics case uses it.
        Dim plugininfo As XElement = ServerDataEntry.BuildDiagnosticList()

        Select Case Request
            Case "availablediagnostics"
                rc = New XDocument(New XDeclaration("1.0", "UTF-8", Nothing))
                ' Plugin diagnostic entries follow the four fixed ones. When there are none,
                ' the Nothing content adds nothing to the element.
                rc.Add(New XElement(XName.Get("availablediagnostics"),
                    New XElement(XName.Get("diagnosticinfo"), New XElement(XName.Get("name"), "serverdatainfo"), New XElement(XName.Get("description"), "List of installed plugins")),
                    New XElement(XName.Get("diagnosticinfo"), New XElement(XName.Get("name"), "additionaldiagnostics"), New XElement(XName.Get("description"), "Additional diagnostics trace")),
                    New XElement(XName.Get("diagnosticinfo"), New XElement(XName.Get("name"), "tracelog"), New XElement(XName.Get("description"), "Server trace log")),
                    New XElement(XName.Get("diagnosticinfo"), New XElement(XName.Get("name"), "licenseddomains"), New XElement(XName.Get("description"), "List of licensed domains for server")),
                    If(plugininfo.Elements().Count > 0, plugininfo.Elements(), Nothing)))

            Case "serverdatainfo"
                rc = ServerDataEntry.BuildRegistryDocument()

            Case "additionaldiagnostics"
                'Return a subset of the diagnostic log.
                Dim starttime As Date = Now
                ' Or-ing in Information lets the Info-level messages of AdditionalDiagnostics
                ' through. The old level is restored before the log is read. starttime was
                ' taken before the run, so only entries from this point on are returned.
                Dim OldLevel As SourceLevels = m_Trace.Switch.Level
                m_Trace.Switch.Level = m_Trace.Switch.Level Or SourceLevels.Information
                Try
                    AdditionalDiagnostics()
                Finally
                    m_Trace.Switch.Level = OldLevel
                End Try
                ' The upper bound is Date.MaxValue, so any entry written after starttime is
                ' included, including entries from other callers in that window.
                Return GetServerLog(starttime, Date.MaxValue)

            Case "tracelog"
                Return GetServerLog(Date.MinValue, Date.MaxValue)

            Case "licenseddomains"
                Return _engine.GetLicensedDomains().ToString
            Case Else
                'Check if it's a plugin command. Includes installation codes and registration guids
                rc = ServerDataEntry.BuildPluginDiagnostics(Request, Me)

                ' A plugin reply with no child elements counts as an unknown request. That
                ' reply is plain text, not XML.
                If rc.Root.Elements().Count > 0 Then
                    Return rc.ToString
                Else
                    Return "Invalid diagnostic type requested"
                End If
        End Select

        Return rc.ToString
    End Function


#End Region
#Region "License Server IMS"


    ''' <summary>
    ''' Returns a filtered summary of the current trace log as a string.
    ''' </summary>
    ''' <param name="mindate">Minimum date to return</param>
    ''' <param name="maxdate">Maximum date to return</param>
    ''' <returns>Trace log as string</returns>
    ''' <remarks>
    ''' The trace log is filtered to return only the items within the specified dates.
    ''' </remarks>
    Public Shared Function GetServerLog(ByVal mindate As Date, ByVal maxdate As Date) As String

        ' The DirectCast throws if the listener named "globaltrace" is missing or of another
        ' type. The shared constructor is what adds it.
        Return (DiagnosticLogEntry.PullLogData(mindate, maxdate, DirectCast(m_Trace.Listeners("globaltrace"), DLSTraceListener).Logdata).ToString)

    End Function


    ''' <summary>
    ''' Returns information about existing licensed applications published on the server
    ''' </summary>
    ''' <returns>Dataset with one row for each application published</returns>
    ''' <remarks>Will throw an exception if the server license is not valid.
    ''' </remarks>
    Public Function GetApplicationList() As DataSet Implements IManagement.GetApplicationList
        ' Every data method below follows the same pattern. It checks the server license
        ' first, opens its own LicenseStore, and disposes it in Finally on every path.
        ValidateLicense()
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Dim ds As DataSet

        ' A first failure is treated as a possibly missing schema. EnsureSchema runs, the read
        ' is retried once, and a second failure propagates. The store is disposed after both
        ' attempts.
        Try
            ds = m.GetApplicationList(False)
        Catch ex As Exception
            Try
                m.EnsureSchema()
                ds = m.GetApplicationList(False)
            Catch ex2 As Exception
                Throw ex2
            End Try
        Finally
            m.Dispose()
        End Try

        ' One application never triggers the count check. With two or more,
        ' ValidateApplicationCount may throw even though the list was already read.
        If ds.Tables(0).Rows.Count > 1 Then ValidateApplicationCount()
        Return ds

    End Function

    ''' <summary>
    ''' Returns the applications resource file created by DLS Manager.
    ''' </summary>
    ''' <param name="appname">Application name</param>
    ''' <param name="ServerUrl">Url for the server</param>
    ''' <returns>Byte array containing the resx file content.</returns>
    ''' <remarks>Will throw an exception if the requested app does not exist.
    ''' </remarks>
    Public Function GetApplicationResX(ByVal appname As String, ByVal ServerUrl As String) As Byte() Implements IManagement.GetApplicationResX
        ValidateLicense()
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Try
            Return m.GetResourceBytes(appname, ServerUrl)
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Create a new licensed application
    ''' </summary>
    ''' <param name="appname">Application name.</param>
    ''' <param name="appdescription">Application description</param>
    ''' <param name="warningcount">Should be 0 for now</param>
    ''' <param name="blockcount">Should be 0 for now</param>
    ''' <param name="demoexpiration">Demo code expiration time in days</param>
    ''' <param name="password">Code password used to protect .LIC file</param>
    ''' <param name="subscriptionexpiration">Subscription expiration period</param>
    ''' <param name="defaultcomparealgorithm">Default technique for verifying application authenticity</param>
    Public Sub CreateNewApplication(ByVal appname As String, ByVal appdescription As String, ByVal warningcount As Integer, ByVal blockcount As Integer, ByVal demoexpiration As Integer, ByVal password As String, ByVal subscriptionexpiration As Integer, ByVal defaultcomparealgorithm As BuiltInMatchAlgorithms) Implements IManagement.CreateNewApplication
        ValidateLicense()
        ' An empty password is replaced by eight random capital letters before any argument is
        ' checked.
        If password = "" Then
            Dim pwdsb As New Text.StringBuilder
            Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                Dim randombyte(0) As Byte
                ' The byte mod 25 is always 0..24, so Z is never produced. For example, a byte
                ' of 77 gives 77 mod 25 = 2, which is 'C'.
                For i As Integer = 1 To 8
                    rng.GetBytes(randombyte)
                    pwdsb.Append(Chr(65 + randombyte(0) Mod 25)) 'A..Y
                Next
            End Using
            password = pwdsb.ToString
        End If

        ' A Nothing name equals "" in Visual Basic and is rejected before IsMatch runs,
        ' because OrElse short-circuits. Names longer than 50 characters are rejected.
        If appname = "" OrElse ClientLicense._wordPattern.IsMatch(appname) = False OrElse appname.Length > 50 Then
            'Argument exception
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "AppName")
        End If

        ' Only the values 0, 1 and 2 are accepted.
        If defaultcomparealgorithm < BuiltInMatchAlgorithms.originalloose OrElse defaultcomparealgorithm > BuiltInMatchAlgorithms.tight Then
            'Argument exception
            Throw New ArgumentException(MachineLicenseException.GetLocalizedString("InvalidParameter"), "DefaultCompareAlgorithm")
        End If

        ' A negative subscription period is stored as 0 instead of being rejected.
        If subscriptionexpiration < 0 Then subscriptionexpiration = 0

        Dim m As New LicenseStore(_connectionString, _connectionType)
        Try
            Dim ds As DataSet = m.GetApplicationList(False)
            If ds.Tables(0).Rows.Count >= 1 Then
                'Safeguard against recent add of additional applications by a different instance
                'of the class 
                ValidateApplicationCount()
            End If
        Catch ex As Exception
            ' The store is disposed before any exception, such as the single-license one, is
            ' rethrown.
            m.Dispose()
            Throw ex
        End Try

        ' This uses the same single retry after EnsureSchema as GetApplicationList. The store
        ' is disposed after both attempts.
        Try
            m.AddApplication(appname, appdescription, warningcount, blockcount, demoexpiration, password, subscriptionexpiration, CInt(defaultcomparealgorithm))
        Catch ex As Exception
            Try
                m.EnsureSchema()
                m.AddApplication(appname, appdescription, warningcount, blockcount, demoexpiration, password, subscriptionexpiration, CInt(defaultcomparealgorithm))
            Catch ex2 As Exception
                Throw ex2
            End Try
        Finally
            m.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Get information about a specific published application. 
    ''' </summary>
    ''' <param name="appname">Application name</param>
    ''' <returns>DataSet. Info returned in table[0] with columns per DLS Server specification.</returns>
    Public Function GetApplicationInfo(ByVal appname As String) As DataSet Implements IManagement.GetApplicationInfo
        ValidateLicense()
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Try
            Return m.GetApplicationData(appname)
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Used to create and verify the database.
    ''' </summary>
    ''' <remarks>
    '''  Called for side effects!
    ''' </remarks>
    Public Sub CreateOrVerifyDB() Implements IManagement.CreateOrVerifyDatabase
        ' EnsureSchema errors propagate to the caller. HostedInstall swallows them and
        ' AdditionalDiagnostics turns them into a False result.
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Try
            m.EnsureSchema()
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Create new installation codes for an existing application
    ''' </summary>
    ''' <param name="appname">Existing application name contained on server</param>
    ''' <param name="codecount">Number of new codes</param>
    ''' <returns>Array of new codes as string</returns>
    Public Function GetNewInstallCodes(ByVal appname As String, ByVal codecount As Integer) As String() Implements IManagement.GetNewInstallCodes
        ValidateLicense()
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Dim rc As String() = Nothing
        Try
            ' A zero or negative count returns Nothing, not an empty array. The Finally still
            ' disposes the store.
            If codecount <= 0 Then
                Return rc
            End If

            'Limit the number of codes depending on the server license

            Dim maxdemo As Integer = -1
            ' A value of -1 means no cap. A license that is neither full nor demo skips the
            ' limit below.
            If IsFullyLicensed() Then
                'Support up to 1000 codes if the server is licensed!
                'This prevents floods but has no practical effect on real users.
                maxdemo = 1000
            ElseIf _engine.IsDemoLicensed Then
                maxdemo = 10
            End If

            If maxdemo >= 0 Then
                ' The cap counts every code this query returns for the application with no
                ' filters, not just the codes from this call.
                Dim ds As DataSet = m.GetFilteredInstallKeys(appname, Nothing, Nothing)
                Dim adjustment As Integer = ds.Tables(0).Rows.Count

                ' Example under a full license: 995 existing codes and a request for 20 gives
                ' 5 new codes. Under a demo license, 10 existing codes throws
                ' MaxDemoInstallCodes whatever codecount is.
                If adjustment < maxdemo Then
                    'Allow at least one more code
                    If codecount + adjustment > maxdemo Then codecount = maxdemo - adjustment
                Else
                    'No more codes allowed
                    Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.MaxDemoInstallCodes)
                End If
            End If


            rc = m.CreateInstallCodes(appname, codecount, Nothing)
            ' Plugins are notified only after the codes are created. They receive a cloned
            ' array, so changes they make to it do not reach the array returned to the caller.
            ServerDataEntry.InstallationCodesCreated(appname, Me, m, CType(rc.Clone, String()))
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try

        Return rc

    End Function

    ''' <summary>
    ''' Return a list of existing installation codes for an application. The installation codes are
    ''' filtered by the passed filter string. All codes are returned by default.
    ''' </summary>
    ''' <param name="appname">Name of application</param>
    ''' <param name="filter">Filtered view on activation codes. See remarks.</param>
    ''' <returns>DataSet with installation codes. Each installation code will be represented in DataSet.Tables(0)</returns>
    ''' <remarks>
    ''' See IManagement.InstallationCodesAsDataSet for mapping of returned values.
    ''' The filter string must be a valid InstallationCodeFilters enumeration from dls.interfaces
    ''' </remarks>
    Public Function GetExistingInstallCodes(ByVal appname As String, ByVal filter As String) As DataSet Implements IManagement.GetExistingInstallCodes
        ValidateLicense()
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Try
            ' The filter string goes in the third position; the second is passed as Nothing.
            Return m.GetFilteredInstallKeys(appname, Nothing, filter)
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Return a list of existing installation identifiers for an application, filtered by the passed filter strings.
    ''' </summary>
    ''' <param name="appname">Name of application</param>
    ''' <param name="filter">Filtered view on activation codes.</param>
    ''' <param name="userdefinedfilter">Additional user defined filter</param>
    ''' <param name="registrationtype">Registration type</param>
    ''' <returns>Array of installation identifiers</returns>
    Public Function GetExistingInstallCodes2(appname As String, filter As String, userdefinedfilter As String, registrationtype As Integer) As String() Implements IManagement.GetExistingInstallCodes2
        ValidateLicense()

        Dim m As New LicenseStore(_connectionString, _connectionType)
        Dim ds As DataSet

        Dim installguids As New List(Of String)
        Try
            ' The store fills installguids, and that list is what the caller receives.
            ds = m.GetFilteredInstallKeys(appname, filter, userdefinedfilter, registrationtype, installguids)
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try

        Return installguids.ToArray
    End Function

    Public Sub SetInstallCodeProperty(ByVal InstallGuid As String, ByVal PropertyName As String, ByVal PropertyValue As Object) Implements IManagement.SetInstallCodeProperty
        ValidateLicense()
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Try
            m.SetInstallCodeProperty(InstallGuid, PropertyName, PropertyValue)
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Returns the registration history of a specific installation code.
    ''' </summary>
    ''' <param name="Appname">Name of application</param>
    ''' <param name="InstallCode">Actual installation code (as string)</param>
    ''' <returns>
    ''' DataSet containing history information. See remarks.
    ''' </returns>
    ''' <remarks>
    ''' See IManagement.InstallKeyHistoryAsDataSet for information about the table format.
    ''' </remarks>
    Public Function GetInstallKeyInfo(ByVal Appname As String, ByVal InstallCode As String) As DataSet Implements IManagement.GetInstallKeyInfo
        ValidateLicense()
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Try
            Return m.GetInstallKeyInfo(Appname, InstallCode)
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Batch format of GetInstallKeyInfo 
    ''' </summary>
    ''' <param name="Appname">Application Name</param>
    ''' <param name="InstallCode">An array of installation codes to process as a batch.</param>
    ''' <returns>DataSet containing history information as passed in from GetInstallKeyInfo</returns>
    ''' <remarks>
    ''' See IManagement.InstallKeyHistoryAsDataSet for information about the table format.
    ''' </remarks>
    Public Function GetInstallKeyInfo2(ByVal Appname As String, ByVal InstallCode() As String) As DataSet Implements IManagement.GetInstallKeyInfo2
        ValidateLicense()
        'Arbitrarily limit the number of codes that can be processed at any one time to avoid
        'long delays during processing.
        Dim batchsize As Integer = 250
        Dim rc As DataSet = Nothing
        ' Each attempt reruns the whole request from the first code. The batch sizes tried are
        ' 250, 125, 62, 31 and 15, and a failure at 15 is rethrown. The loop ends only through
        ' Return or Throw.
        Do
            Try
                Return GetInstallKeyInfoBatch(Appname, InstallCode, batchsize)
            Catch se As SystemException
                'Lots of issues with processing data when there's too much. Just reduce the batch size and try again.
                If batchsize < 25 Then Throw se
                batchsize \= 2
            Catch ex As Exception
                ' Exceptions that are not SystemException are rethrown without a retry.
                Throw ex
            End Try
        Loop Until rc IsNot Nothing

        Return rc
    End Function

    Private Function GetInstallKeyInfoBatch(appname As String, installcode() As String, batchsize As Integer) As DataSet

        Dim m As New LicenseStore(_connectionString, _connectionType)
        Dim codecount As Integer
        Dim startindex As Integer
        Dim batch As DataSet

        Dim alldata As DataSet = Nothing
        Try
            ' Example: 600 codes with batchsize 250 give start indexes 0, 250 and 500. The
            ' batches hold 250, 250 and 100 codes.
            For startindex = 0 To UBound(installcode) Step batchsize
                codecount = UBound(installcode) - startindex + 1
                If codecount > batchsize Then codecount = batchsize

                Dim partialcodes(codecount - 1) As String
                Array.Copy(installcode, startindex, partialcodes, 0, codecount)
                batch = m.GetInstallKeyInfo2(appname, partialcodes)


                ' The first batch's DataSet becomes the result, and its Tables(0) receives the
                ' rows of later batches. Only table 0 is merged.
                If startindex = 0 Then
                    alldata = batch
                Else
                    For Each row As DataRow In batch.Tables(0).Rows
                        Dim newrow As DataRow = alldata.Tables(0).NewRow
                        ' ItemArray copies values by position, so every batch must return the
                        ' same column order.
                        newrow.ItemArray = row.ItemArray
                        alldata.Tables(0).Rows.Add(newrow)
                    Next
                End If
            Next
            ' AcceptChanges marks the copied rows as unchanged, so the result carries no
            ' pending changes.
            If alldata IsNot Nothing Then alldata.AcceptChanges()
            Return alldata
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get one row of information about a license
    ''' </summary>
    ''' <param name="UniqueInstallGUID">Unique id associated with an activation</param>
    ''' <returns>DataSet with one row of data for the selected activation</returns>
    ''' <remarks>See IManagement.UniqueInstallAsDataSet for column information and additional
    ''' comments</remarks>
    Public Function GetUniqueInstallInfo(ByVal UniqueInstallGUID As String) As DataSet Implements IManagement.GetUniqueInstallInfo
        ValidateLicense()
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Try
            Return m.GetAllInstallKeys(UniqueInstallGUID)
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the date that the license was last updated for registration.
    ''' </summary>
    ''' <param name="UniqueInstallGUID">Unique id associated with an activation</param>
    ''' <returns>Date type</returns>
    ''' <remarks>A date near today will be returned if the license does not exist or the date is otherwise
    ''' not available.
    ''' </remarks>
    Public Function LatestUpdate(ByVal UniqueInstallGUID As String) As Date Implements IManagement.LatestUpdate
        ValidateLicense()
        Dim ds As DataSet = GetUniqueInstallInfo(UniqueInstallGUID)

        ' A stored date is used only when exactly one row comes back and UpdatesDate is not
        ' DBNull.
        If Not ds Is Nothing AndAlso ds.Tables(0).Rows.Count = 1 AndAlso Not IsDBNull(ds.Tables(0).Rows(0).Item("UpdatesDate")) Then
            Return CDate(ds.Tables(0).Rows(0).Item("UpdatesDate"))
        End If

        'Failing that, provide an artificial date to avoid a thrown exception.
        'Actual exceptions should be reported above this level.
        Dim dt As Date = Now
        ' The time of day is dropped, so the fallback date is always at midnight.
        Dim d1 As New Date(dt.Year, Now.Month, Now.Day)

        'Add a random number of days from -100 to 99.
        Dim r As New Random
        ' Random.Next excludes its upper bound. Repeated calls for the same missing license
        ' can return different dates, and callers cannot tell them apart from real update
        ' dates.
        Return d1.AddDays(r.Next(-100, 100))

    End Function

    ''' <summary>
    ''' Return the value of a server meta variable.
    ''' </summary>
    ''' <param name="PluginInfo">Name of the plugin that stores the data</param>
    ''' <param name="appname">Application name</param>
    ''' <param name="keyvalue">Key value</param>
    ''' <param name="MetaName">Name of variable to retrieve</param>
    ''' <param name="embed">Returns whether the data is embedded within a license.</param>
    ''' <returns>Value saved under that metadata name.</returns>
    ''' <remarks>
    ''' See the documentation on ClientLicense.SetServerMetaVariable for detailed information.
    ''' </remarks>
    Public Function GetServerMetaVariable(ByVal PluginInfo As String, ByVal appname As String, ByVal keyvalue As String, ByVal MetaName As String, ByRef embed As Boolean) As Object Implements IManagement.GetServerMetaVariable
        ValidateLicense()
        ' Unlike the plain read methods, both meta variable calls also check the application
        ' count.
        ValidateApplicationCount()
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Dim rval As Object
        Try
            ' embed is returned by reference from the store together with the value.
            rval = m.GetServerMetaVariable(PluginInfo, appname, keyvalue, MetaName, embed)
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try
        Return rval
    End Function

    Public Sub SetServerMetaVariable(ByVal PluginInfo As String, ByVal appname As String, ByVal keyvalue As String, ByVal embed As Boolean, ByVal MetaName As String, ByVal MetaValue As Object) Implements IManagement.SetServerMetaVariable
        ValidateLicense()
        ValidateApplicationCount()
        Dim m As New LicenseStore(_connectionString, _connectionType)
        Try
            m.SetServerMetaVariable(PluginInfo, appname, keyvalue, embed, MetaName, MetaValue)
        Catch ex As Exception
            Throw ex
        Finally
            m.Dispose()
        End Try
    End Sub
#End Region

#Region " Role and IP Filtering"
    Public WriteOnly Property AllowedRoles() As String Implements IManagement.AllowedRoles
        Set(ByVal Value As String)
            ' Both commas and semicolons separate roles. Entries are not trimmed, so
            ' "DOMAIN\Admins; Ops" gives "DOMAIN\Admins" and " Ops". Empty entries are kept as
            ' empty role names.
            _allowedRoles = Value.Split(New Char() {","c, ";"c})
        End Set
    End Property

    ''' <summary>
    ''' Test if the user is in one of a comma delimited list of roles that
    ''' belong to the DLS administrator group.
    ''' </summary>
    ''' <param name="user">IPrincipal object, typically instantiated from the current thread</param>
    ''' <returns>True if the user is a member of one of the listed groups</returns>
    ''' <remarks>For NT users the form of the role name is 'domain\role'. A role is also
    ''' tested without its domain part.
    ''' </remarks>
    Function IsValidRole(ByVal user As IPrincipal) As Boolean Implements IManagement.IsValidRole
        ' Exit Function returns the default False, so no role is accepted until AllowedRoles
        ' has been set.
        If _allowedRoles Is Nothing Then Exit Function

        Dim rolename As String
        Dim slash As Integer
        For Each rolename In _allowedRoles

            'First see if we've got a match on the full name
            If user.IsInRole(rolename) Then Return True

            ' For "DOMAIN\Admins" both the full name and "Admins" are tested. A name ending in
            ' a backslash, such as "DOMAIN\", is tested only in full.
            slash = rolename.LastIndexOf("\"c)

            If slash >= 0 AndAlso slash < rolename.Length - 1 Then
                'See if we've got a match on a role without the domain
                If user.IsInRole(rolename.Substring(slash + 1)) Then Return True
            End If

        Next

        Return False
    End Function


    ''' <summary>
    ''' Test if the IP address is one that we are willing to accept licensing commands from.
    ''' </summary>
    ''' <param name="ipstring">Ip address</param>
    ''' <returns>True if we'll accept license requests from that IP</returns>
    ''' <remarks>
    ''' Should not be directly called.
    ''' </remarks>
    Public Function IsLocalIp(ByVal ipstring As String) As Boolean Implements IManagement.IsLocalIp
        ' This depends on the filter built by the public constructor.
        Return filter.IsAllowed(ipstring)
    End Function

#End Region

    ''' <summary>
    ''' Report errors to the trace log as strings.
    ''' </summary>
    ''' <param name="err">String to be reported</param>
    ''' <param name="severitylevel">TraceLevel for the entry.</param>
    ''' <remarks>
    ''' This method will be called from internal methods and other licensing objects
    ''' </remarks>
    Public Shared Sub ReportError(ByVal err As String, ByVal severitylevel As TraceLevel)
        ' The text is passed through GetLocalizedString before tracing, so a localized
        ' resource can replace it.
        Dim s As String = MachineLicenseException.GetLocalizedString(err)
        m_Trace.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(severitylevel), 0, New DiagnosticLogEntry(s))
        ' The source is flushed after every entry, so listeners have written it before the
        ' call returns and GetServerLog can see it.
        m_Trace.Flush()
    End Sub

    Public Shared Sub ReportError(ByVal err As String, ByVal ex As Exception, ByVal severitylevel As TraceLevel)
        Dim s As String = MachineLicenseException.GetLocalizedString(err)
        Dim diagnosticlog As New DiagnosticLogEntry(s, ex)
        m_Trace.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(severitylevel), 0, diagnosticlog)
        m_Trace.Flush()
    End Sub

    Public Shared Sub ReportError(ByVal err As DiagnosticLogEntry, ByVal severitylevel As TraceLevel)
        m_Trace.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(severitylevel), 0, err)
        m_Trace.Flush()
    End Sub

    ''' <summary>
    ''' This is private and reachable only through IManagement.Trace.
    ''' </summary>
    Private Sub TraceMessage(ByVal err As String, ByVal ex As Exception, ByVal severitylevel As TraceLevel) Implements IManagement.Trace
        ReportError(err, ex, severitylevel)
    End Sub

    Private Sub TraceMessage(ByVal err As String, ByVal severitylevel As TraceLevel) Implements IManagement.Trace
        ReportError(err, severitylevel)
    End Sub


#Region "Responses to ClientLicense"


    ''' <summary>
    ''' Register the license for an application.
    ''' </summary>
    ''' <param name="AppName">Public application name</param>
    ''' <param name="datastream">License certificate(.DLSC)</param>
    ''' <param name="symmetrickey">Symmetric key encrypted with client public key</param>
    ''' <param name="Results">Result of the registration check (see remarks)</param>
    ''' <param name="PluginResult">Non zero only if plugins are used for registration. 
    ''' Value returned is PluginResult + PluginBase (10000)</param>
    ''' <param name="ExtraData">Optional plugin extradata may be passed depending on
    ''' the plugin implementation - may be null.</param>
    ''' <returns>Encrypted datastream used to reregister with server, encrypted with the same session key.</returns>
    ''' <remarks>Returns a null if the registration fails and sets results appropriately.
    ''' Will throw an exception if the server or database is unavailable. 
    ''' </remarks>
    Function RegisterLicense(ByVal AppName As String, ByVal datastream As Byte(), ByVal symmetrickey As Byte(), ByRef Results As SigningResults, ByRef PluginResult As Integer, ByVal ExtraData As Byte()) As Byte()

        Dim Cert As LicenseCertificate2
        ReportError("Entering RegisterLicense at " & Now.ToString, TraceLevel.Info)

        Results = SigningResults.Success
        Dim newstream As Byte() = Nothing

        ' The outer Finally disposes this store on every path, including the early Return
        ' Nothing.
        Dim fact As New LicenseStore(_connectionString, _connectionType)
        fact.SuppressNotifications = _engine.IsFullyLicensed
        Try
            Try
                ReportError("Decrypting license certificate at " & Now.ToString, TraceLevel.Verbose)
                ' The False flag marks a new registration; UpdateLicense passes True.
                Cert = LicenseCertificate2.CreateFromByteStream(AppName, datastream, symmetrickey, Results, fact, False, ExtraData)

                ' The server's current license state is copied onto every certificate built
                ' here, before any signing.
                If Cert IsNot Nothing Then
                    Cert.HasFullLicense = _engine.IsFullyLicensed
                    Cert.ServerLicenseLevel = _engine.LicenseType
                End If
                ReportError("License certificate decrypted at " & Now.ToString, TraceLevel.Verbose)
            Catch e As Exception ' Return an error response and give up, let the client invoke another request if they want
                ReportError("Unable to build certificate from byte stream: " + e.Message, TraceLevel.Error)
                Throw e
            End Try

            ' On failure the method returns Nothing, and Results holds the reason. The
            ' certificate's own diagnostic log goes to the trace log when it has one.
            If Results <> SigningResults.Success Then
                If Cert Is Nothing OrElse Cert.DiagnosticLogText Is Nothing Then
                    ReportError("Unable to create license certificate from incomming datastream. App:" _
                                 & AppName & " - " & Now.ToString, TraceLevel.Error)
                Else
                    DLSTraceListener.AppendToTraceLogs(m_Trace, Cert.DiagnosticLog)
                End If
                Return Nothing
            End If

            Try
                ReportError("Registering license certificate at " & Now.ToString, TraceLevel.Verbose)
                newstream = Cert.GetSignedBytes(Results, fact, False)

                ' Plugin results keep their full value, including the 10000 base. For example,
                ' plugin code 5 arrives as 10005 in PluginResult, and Results becomes
                ' PluginBlock.
                If Results >= SigningResults.PluginBlock Then
                    PluginResult = CInt(Results)
                    Results = SigningResults.PluginBlock
                End If
                ReportError("License certificate registered at " & Now.ToString, TraceLevel.Verbose)
            Catch ex As Exception
                ReportError("Unable to register new certificate: ", ex, TraceLevel.Error)
                ' A signing exception is logged and turned into ServerError with a Nothing
                ' return instead of being thrown.
                Results = SigningResults.ServerError
            End Try
        Catch ex As Exception
            Throw ex
        Finally
            fact.Dispose()
        End Try

        ReportError("Exiting RegisterLicense at " & Now.ToString, TraceLevel.Info)

        Return newstream

    End Function

    Public Function RegisterLicense(ByVal AppName As String, ByVal datastream As Byte(), ByVal symmetrickey As Byte(), ByRef Results As SigningResults, ByRef PluginResult As Integer) As Byte() Implements IManagement.RegisterLicenseWithResult
        Return RegisterLicense(AppName, datastream, symmetrickey, Results, PluginResult, Nothing)
    End Function

    Function UpdateLicense(ByVal AppName As String, ByVal datastream As Byte(), ByVal symmetrickey As Byte(), ByRef Results As SigningResults, ByRef PluginResult As Integer, ByVal ExtraData As Byte()) As Byte()
        Dim Cert As LicenseCertificate2

        ReportError("Entering UpdateLicense at " & Now.ToString, TraceLevel.Info)
        ' License failures are logged and rethrown before any store is opened.
        Try
            ValidateLicense()
        Catch ex As Exception
            ReportError("License error during UpdateLicense " & Now.ToString, ex, TraceLevel.Error)
            Throw ex
        End Try

        Results = SigningResults.Success
        Dim newstream As Byte() = Nothing
        Dim fact As New LicenseStore(_connectionString, _connectionType)
        fact.SuppressNotifications = _engine.IsFullyLicensed
        Try
            Try
                ReportError("Decrypting license certificate at " & Now.ToString, TraceLevel.Verbose)
                Cert = LicenseCertificate2.CreateFromByteStream(AppName, datastream, symmetrickey, Results, fact, True, ExtraData)
                If Cert IsNot Nothing Then
                    Cert.HasFullLicense = _engine.IsFullyLicensed
                    Cert.ServerLicenseLevel = _engine.LicenseType
                End If

                ' Plugin results are moved before the success check. A plugin block here
                ' therefore ends in Return Nothing with Results set to PluginBlock.
                If Results >= SigningResults.PluginBlock Then
                    PluginResult = CInt(Results)
                    Results = SigningResults.PluginBlock
                End If
                ReportError("License certificate decrypted at " & Now.ToString, TraceLevel.Verbose)
            Catch e As Exception ' Return an error response and give up, let the client invoke another request if they want
                ReportError("Unable to build certificate from byte stream: " + e.Message, TraceLevel.Error)
                Throw e
            End Try

            If Results <> SigningResults.Success Then
                If Cert Is Nothing OrElse Cert.DiagnosticLogText = "" Then
                    ReportError("Unable to create license certificate from incomming datastream. App:" _
                                 & AppName & " - " & Now.ToString, TraceLevel.Error)
                Else
                    DLSTraceListener.AppendToTraceLogs(m_Trace, Cert.DiagnosticLog)
                End If
                Return Nothing
            End If

            ' Demo installations are never updated here. The caller gets NoDemoUpdate and
            ' Nothing.
            If Cert.IsDemoInstall Then
                Results = SigningResults.NoDemoUpdate
                Return Nothing
            End If

            ' The fallback uses the five-argument overload, which passes Nothing as ExtraData,
            ' and opens its own store. This store is still disposed by the Finally.
            If Cert.IsVerified = False Then
                'Fail over to new registration.
                Return RegisterLicense(AppName, datastream, symmetrickey, Results, PluginResult)
            End If

            'We now have a non-demo registration and it can be updated.
            Cert.RemoveXmlSignature()

            Try
                ReportError("Registering license certificate at " & Now.ToString, TraceLevel.Verbose)
                newstream = Cert.GetSignedBytes(Results, fact, True)

                If Results >= SigningResults.PluginBlock Then
                    PluginResult = CInt(Results)
                    Results = SigningResults.PluginBlock
                End If
                ReportError("License certificate registered at " & Now.ToString, TraceLevel.Verbose)
            Catch ex As Exception
                ReportError("Unable to register new certificate: ", ex, TraceLevel.Error)
                Results = SigningResults.ServerError
            End Try

        Catch FailoverException As Exception
            Throw FailoverException
        Finally
            fact.Dispose()
        End Try

        ReportError("Exiting RegisterLicense at " & Now.ToString, TraceLevel.Info)

        Return newstream

    End Function

    ''' <summary>
    ''' Register the license for an application.
    ''' </summary>
    ''' <param name="AppName">Public application name</param>
    ''' <param name="datastream">String containing the license data</param>
    ''' <param name="BackupInstallCode">Optional installation code to use instead of the one in the license data</param>
    ''' <param name="Results">Results of the registration check (various)</param>
    ''' <param name="PluginResult">See ClientLicense.PluginResult. Can be ignored.</param>
    ''' <param name="ExtraInstallData">Optional data passed through to installation plugins. May be null.</param>
    ''' <returns>A string containing the license key for this application.</returns>
    ''' <remarks>Returns a null if the registration fails and sets results appropriately.
    ''' Will throw an exception if the server or database is unavailable.
    ''' </remarks>
    Function RegisterLicense(ByVal AppName As String, ByVal datastream As String, ByVal BackupInstallCode As String, ByRef Results As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData As System.Collections.IDictionary) As String
        ' A backup code is used only when one is given. Nothing counts as empty in the
        ' comparison below.
        Dim usebackupcode As Boolean
        Results = SigningResults.Success
        Try
            ValidateLicense()
        Catch ex As Exception
            ReportError("License error during RegisterLicense " & Now.ToString, ex, TraceLevel.Error)
            Throw ex
        End Try

        Dim newstream As String = Nothing
        Dim fact As New LicenseStore(_connectionString, _connectionType)
        fact.SuppressNotifications = _engine.IsFullyLicensed
        Dim Cert As LicenseCertificate2
        Try
            If BackupInstallCode <> "" Then
                usebackupcode = True
            End If

            Cert = LicenseCertificate2.CreateFromXml(AppName, datastream, Results, BackupInstallCode, fact, usebackupcode, False, ExtraInstallData)
            If Cert IsNot Nothing Then
                Cert.HasFullLicense = _engine.IsFullyLicensed
                Cert.ServerLicenseLevel = _engine.LicenseType
            End If

            ' Plugin results are checked before success. A plugin block while the certificate
            ' is built returns Nothing with PluginBlock.
            If Results >= SigningResults.PluginBlock Then
                PluginResult = CInt(Results)
                Results = SigningResults.PluginBlock
            End If

            If Results <> SigningResults.Success Then
                If Cert Is Nothing OrElse Cert.DiagnosticLogText = "" Then
                    'Failed to create cert object
                    ReportError("Unable to create license certificate from incomming datastream. App:" _
                                    & AppName & " - " & Now.ToString, TraceLevel.Error)
                Else
                    DLSTraceListener.AppendToTraceLogs(m_Trace, Cert.DiagnosticLog)
                End If
                Return Nothing
            End If

            Try
                ' False signs a new registration; UpdateLicense passes True.
                newstream = Cert.GetSignedXmlString(Results, fact, False)
                If Results >= SigningResults.PluginBlock Then
                    PluginResult = CInt(Results)
                    Results = SigningResults.PluginBlock
                End If
            Catch ex As Exception
                ReportError("Unable to register new certificate: ", ex, TraceLevel.Error)
                Results = SigningResults.ServerError
            End Try

        Catch ex As Exception
            Throw ex
        Finally
            fact.Dispose()
        End Try

        Return newstream

    End Function

    Public Function RegisterLicense(ByVal AppName As String, ByVal datastream As String, ByVal BackupInstallCode As String, ByRef Results As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData() As Byte) As String Implements IManagement.RegisterLicense
        Dim ExtraData As System.Collections.IDictionary = Nothing
        ' ExtraData stays Nothing when ExtraInstallData is Nothing or cannot be read.
        ' Registration continues either way.
        Try
            If ExtraInstallData IsNot Nothing Then
                ExtraData = DictionarySerializer.BDeserialize(ExtraInstallData)
            End If
        Catch ex As Exception
            'No extra data available. No errors need be reported.
        End Try
        Return RegisterLicense(AppName, datastream, BackupInstallCode, Results, PluginResult, ExtraData)
    End Function

    ''' <summary>
    ''' UpdateLicense if a license exists that is not a demo license. Falls back to RegisterLicense
    ''' if the existing license cannot be verified.
    ''' </summary>
    ''' <param name="AppName">Public application name</param>
    ''' <param name="datastream">String containing the license data</param>
    ''' <param name="ExtraInstallData">Optional serialized data to passed through to installation plugin for additional processing. May be null or empty.</param>
    ''' <param name="Results">Results of the registration check (various)</param>
    ''' <param name="PluginResult">See ClientLicense.PluginResult. Can be ignored.</param>
    ''' <returns>A string containing the license key for this application.</returns>
    ''' <remarks>Returns a null if the registration fails and sets results appropriately.
    ''' Will throw an exception if the server or database is unavailable.
    ''' </remarks>
    Function UpdateLicense(ByVal AppName As String, ByVal datastream As String, ByRef Results As SigningResults, ByRef PluginResult As Integer, ByVal ExtraInstallData() As Byte) As String Implements IManagement.UpdateLicense

        Dim Cert As LicenseCertificate2
        Dim ExtraData As System.Collections.IDictionary = Nothing
        Results = SigningResults.Success
        ValidateLicense()
        ' Both checks run before the store is created, so a failure here leaves nothing to
        ' dispose.
        ValidateApplicationCount()
        Dim newstream As String = Nothing
        Dim fact As New LicenseStore(_connectionString, _connectionType)
        fact.SuppressNotifications = _engine.IsFullyLicensed

        'DeserializeDictionary
        Try
            ' BDeserialize is called even when ExtraInstallData is Nothing. Any exception
            ' leaves ExtraData as Nothing.
            ExtraData = DictionarySerializer.BDeserialize(ExtraInstallData)
        Catch
            'No extra data available. No errors need be reported.
        End Try

        Try

            Cert = LicenseCertificate2.CreateFromXml(AppName, datastream, Results, Nothing, fact, False, True, ExtraData)
            If Cert IsNot Nothing Then
                Cert.HasFullLicense = _engine.IsFullyLicensed
                Cert.ServerLicenseLevel = _engine.LicenseType
            End If

            If Results >= SigningResults.PluginBlock Then
                PluginResult = CInt(Results)
                Results = SigningResults.PluginBlock
            End If

            If Results <> SigningResults.Success Then
                If Cert Is Nothing OrElse Cert.DiagnosticLogText = "" Then
                    'Failed to create cert object
                    ReportError("Unable to create license certificate from incomming datastream. App:" _
                                    & AppName & " - " & Now.ToString, TraceLevel.Error)
                Else
                    DLSTraceListener.AppendToTraceLogs(m_Trace, Cert.DiagnosticLog)
                End If
                Return Nothing
            End If

            If Cert.IsDemoInstall Then
                'Demo installations are not updated; return a blank.
                Results = SigningResults.NoDemoUpdate
                Return Nothing
            End If

            'Fail over to Register if the existing registration cannot be verified. 
            If Cert.IsVerified = False Then
                ' The fallback keeps ExtraData but passes no backup installation code.
                Return RegisterLicense(AppName, datastream, Nothing, Results, PluginResult, ExtraData)
            End If

            'We have a non-demo registration and it can be updated.
            Cert.RemoveXmlSignature()

            Try
                newstream = Cert.GetSignedXmlString(Results, fact, True)
                If Results >= SigningResults.PluginBlock Then
                    PluginResult = CInt(Results)
                    Results = SigningResults.PluginBlock
                End If

            Catch FailoverException As Exception ' skip this update
                ReportError("Unable to update certificate: ", FailoverException, TraceLevel.Error)
                Results = SigningResults.ServerError
            End Try

        Catch UnhandledException As Exception
            Throw UnhandledException
        Finally
            fact.Dispose()
        End Try

        Return newstream

    End Function

    ''' <summary>
    ''' Update the expiration date for a demo installation code only. A valid demo code must already exist.
    ''' </summary>
    ''' <param name="AppName">Public application name</param>
    ''' <param name="datastream">String containing the license data</param>
    ''' <param name="newdate">New expiration date for the demo</param>
    ''' <param name="Results">Results of the registration check (various)</param>
    ''' <returns>A string containing the license key for this application.</returns>
    ''' <remarks>Returns a null if the registration fails and sets results appropriately.
    ''' Will throw an exception if the server or database is unavailable.
    ''' </remarks>
    Function UpdateDemoDLSCDate(ByVal AppName As String, ByVal datastream As String, ByVal newdate As Date, ByRef Results As SigningResults) As String Implements IManagement.UpdateDemoDLSCDate

        Dim Cert As LicenseCertificate2
        Results = SigningResults.Success
        ValidateLicense()
        ' newdate is compared with the current time, not just the date, so a time earlier
        ' today is rejected.
        If newdate < Now Then 'Registration date must be in the future
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.InvalidParameter, DirectCast(Nothing, Exception), "Expiration Date < Today")
        End If

        Dim newstream As String = Nothing
        Dim fact As New LicenseStore(_connectionString, _connectionType)
        fact.SuppressNotifications = _engine.IsFullyLicensed
        Try


            Cert = LicenseCertificate2.CreateFromXml(AppName, datastream, Results, Nothing, fact, True, True, Nothing)
            If Cert IsNot Nothing Then
                Cert.HasFullLicense = _engine.IsFullyLicensed
                Cert.ServerLicenseLevel = _engine.LicenseType
            End If

            ' This method has no PluginResult parameter, so the plugin code is lost.
            ' PluginBlock then fails the success check below.
            If Results >= SigningResults.PluginBlock Then
                Results = SigningResults.PluginBlock
            End If

            ' DemoExpired is accepted alongside Success, so an expired demo can still get a
            ' new date.
            If Results <> SigningResults.Success AndAlso Results <> SigningResults.DemoExpired Then
                If Cert Is Nothing OrElse Cert.DiagnosticLogText = "" Then
                    'Failed to create cert object
                    ReportError("Unable to create license certificate from incomming datastream. App:" _
                                    & AppName & " - " & Now.ToString, TraceLevel.Error)
                Else
                    DLSTraceListener.AppendToTraceLogs(m_Trace, Cert.DiagnosticLog)
                End If
                Return Nothing
            End If

            Try
                newstream = Cert.GetSignedXmlForInstallation(Results, fact, newdate)
            Catch FailoverException As Exception ' skip this update
                ReportError("Unable to register new certificate: ", FailoverException, TraceLevel.Error)
                Results = SigningResults.ServerError
            End Try

        Catch RealException As Exception
            Throw RealException
        Finally
            fact.Dispose()
        End Try

        Return newstream

    End Function

    ''' <summary>
    ''' Decrypt a signed request for the encryption key
    ''' </summary>
    ''' <param name="AppName">A valid application name identifying a PublicKey</param>
    ''' <param name="signedkey">Signed encrypted key for decryption</param>
    ''' <returns>Encrypted key on success, Nothing (null) on failure</returns>
    ''' <remarks>Should be accessible via a variety of channels including web service, DLS sink and embedded
    ''' server components.
    ''' </remarks>
    Public Function DecryptEDlscKey(ByVal AppName As String, ByVal signedkey As Byte()) As Byte()
        ValidateLicense()
        Dim m As LicenseStore
        Dim rc As Byte() = Nothing
        m = New LicenseStore(_connectionString, _connectionType)
        m.SuppressNotifications = _engine.IsFullyLicensed
        Try
            ' The application's SignatureKey comes from the first row. An unknown AppName
            ' throws inside this Try, and the caller gets Nothing rather than an exception.
            Dim cn As DataSet = m.GetRawApplicationData(AppName)
            Dim key As String = CStr(cn.Tables(0).Rows(0).Item("SignatureKey"))
            rc = LicenseCrypto.DecryptSessionKey(key, signedkey)
        Catch ex As Exception
            ReportError("Unable to decrypt requested signed key", ex, TraceLevel.Error)
        Finally
            m.Dispose()
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' Forwards a client plugin request to the named server plugin.
    ''' </summary>
    ''' <param name="pluginobjectname">Class name of the server plugin object</param>
    ''' <param name="AppName">Application name associated with the request</param>
    ''' <param name="datastream">XML string containing the signed request</param>
    ''' <returns>Encrypted serialized dictionary holding the plugin result, or Nothing</returns>
    Function ClientPluginCall(ByVal pluginobjectname As String, ByVal AppName As String, ByVal datastream As String) As Byte()
        ValidateLicense()
        ValidateApplicationCount()
        Dim sessionKey As Byte() = Nothing
        Dim sigdoc As XmlDocument = Nothing
        Dim cmd As String = Nothing
        Dim ExtraData As System.Collections.IDictionary = Nothing
        Dim key As String
        Dim rObject As Object = Nothing

        ' This Try has no Finally, so the store is disposed explicitly before the early
        ' Return.
        Dim fact As New LicenseStore(_connectionString, _connectionType)
        fact.SuppressNotifications = _engine.IsFullyLicensed

        Try

            Dim ds As DataSet = fact.GetRawApplicationData(AppName)
            key = CStr(ds.Tables(0).Rows(0).Item("SignatureKey"))
            ' The value DecryptAndExtract writes into sessionKey is used at the end to encrypt
            ' the reply.
            LicenseCrypto.DecryptAndExtract(key, XDocument.Parse(datastream), sessionKey, sigdoc, ExtraData, cmd)

        Catch ex As Exception
            ReportError("Unable to process incoming ClientPlugin command", ex, TraceLevel.Error)
            fact.Dispose()
            Return Nothing
        End Try

        'Return via http cannot be digitally signed, but we'll encrypt it for security.

        Try
            ' Plugin exceptions are not caught here. They propagate after the Finally disposes
            ' the store.
            rObject = ServerDataEntry.RunExternalClientCommand(Me, fact, pluginobjectname, AppName, sigdoc, cmd, ExtraData)
        Finally
            fact.Dispose()
        End Try

        ' A Nothing result from the plugin is returned as Nothing, without encryption.
        If rObject Is Nothing Then
            Return Nothing
        ElseIf TypeOf (rObject) Is IDictionary Then
            Return LicenseCrypto2.Encrypt(DictionarySerializer.BSerialize(DirectCast(rObject, IDictionary)), sessionKey, Nothing)
        Else
            'Create a single dictionary entry called dlsresult containing the object
            Dim ht As New Hashtable
            ht.Add("dlsresult", rObject)
            Return LicenseCrypto2.Encrypt(DictionarySerializer.BSerialize(ht), sessionKey, Nothing)

        End If
    End Function

    ''' <summary>
    ''' Sends a command to the named server plugin.
    ''' </summary>
    ''' <param name="PluginObjectName">Name of the plugin class contained as a separate DLL on the server.</param>
    ''' <param name="appname">Application name for which the command applies (required).</param>
    ''' <param name="Command">Command to send to the plugin</param>
    ''' <param name="InstallCode">Optional install code to associate with the command</param>
    ''' <param name="UniqueInstallGUID">Unique identifier to associate with the command.</param>
    ''' <param name="ParameterInfo">Optional serialized data dictionary to pass as parameters to the command</param>
    ''' <returns>Unspecified variant type determined by the plugin implementation</returns>
    ''' <remarks>
    ''' Variables passed through DictionarySerializer.BSerialize and BDeserialize. Passed as byte array. 
    ''' </remarks>
    Public Function PluginCommand(ByVal PluginObjectName As String, ByVal appname As String, ByVal Command As String, ByVal InstallCode As String, ByVal UniqueInstallGUID As String, ByVal ParameterInfo() As Byte) As Object Implements IManagement.PluginCommand
        Dim d As IDictionary
        Try
            ValidateLicense()
        Catch ex As Exception
            ReportError("License error during PluginCommand " & Now.ToString, ex, TraceLevel.Error)
            Throw ex
        End Try

        d = Nothing
        ' Nothing ParameterInfo gives a Nothing dictionary. Unlike the registration paths, a
        ' deserialization failure here is rethrown.
        If ParameterInfo IsNot Nothing Then
            Try
                d = DictionarySerializer.BDeserialize(ParameterInfo)
            Catch ex As Exception
                ReportError("Unable to deserialize parameters on PluginCommand call", ex, TraceLevel.Error)
                Throw ex
            End Try
        End If

        ' The dictionary overload checks the license again and also the application count.
        Return PluginCommand(PluginObjectName, appname, Command, InstallCode, UniqueInstallGUID, d)
    End Function

    Public Function PluginCommand(ByVal PluginObjectName As String, ByVal appname As String, ByVal Command As String, ByVal InstallCode As String, ByVal UniqueInstallGUID As String, ByVal Parameters As System.Collections.IDictionary) As Object Implements IManagement.PluginCommandWithDictionary
        ValidateLicense()
        ValidateApplicationCount()

        Dim fact As New LicenseStore(_connectionString, _connectionType)
        fact.SuppressNotifications = _engine.IsFullyLicensed
        Try
            ' The Finally disposes the store only after the plugin has returned.
            Return ServerDataEntry.RunExternalCommand(Me, fact, PluginObjectName, appname, Command, InstallCode, UniqueInstallGUID, Parameters)
        Catch ex As Exception
            ReportError(String.Format("Exception on PluginCommand {0} plugin {1} app {2}", Command, PluginObjectName, appname), ex, TraceLevel.Error)
            Throw ex
        Finally
            fact.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Called on a strictly informational basis. Returns the names of the plugins
    ''' that are active for an application.
    ''' </summary>
    ''' <param name="appname">Appname</param>
    ''' <returns>Array of plugin class names</returns>
    Public Function GetActivePlugins(ByVal appname As String) As String() Implements IManagement.GetActivePlugins
        ValidateLicense()
        ValidateApplicationCount()
        Try
            Return ServerDataEntry.GetActivePlugins(appname)
        Catch ex As Exception
            ReportError(String.Format("Exception on GetActivePlugins for application {0}", appname), ex, TraceLevel.Error)
            Throw ex
        End Try
    End Function

#End Region


End Class
