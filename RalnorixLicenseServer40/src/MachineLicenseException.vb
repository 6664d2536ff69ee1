Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Resources
Imports System.Globalization

''' <summary>
''' Builds license-error exceptions that each carry a code from the enum below and a message taken
''' from an embedded resource table. CreateException looks up the text keyed by the code's enum
''' name, formats it with any parameters, and records the code. GetLocalizedString runs the lookup,
''' creating one shared ResourceManager under a lock on first use. The constructors pass their
''' message through the same lookup again, so text that is not a resource key is kept unchanged.
''' </summary>
<DoNotObfuscate()> _
<Serializable()> _
Public NotInheritable Class MachineLicenseException
    Inherits ApplicationException

    Enum MachineLicenseExceptionTypes
        Undefined
        NoApplication
        InvalidDemoRequest
        InvalidInstallCode
        AsyncInProgress
        BadName
        BadSystemID
        NoResource
        NoServers
        InvalidCustomData
        LicenseFailure
        BadSystemID2
        InvalidISCertificate
        AlreadySigned
        PluginClientNoLicense
        ClientConfigurationError
        PluginCertRequired
        PluginNoServer
        WMIError800705AF
        ''' <summary>
        ''' Members after this one count on from 100, so PropertyFixed is 101; the members above
        ''' take 0 to 18, and no member has 19 to 99.
        ''' </summary>
        AppExists = 100
        PropertyFixed
        InvalidConnectionType
        MissingConnectionString
        BadCodeID
        ServerDemoExpired
        ServerUnlicensed
        MaxDemoInstallCodes
        NoODBC
        ServerDisabledOnSingleLicense
        BadDBType
        InvalidQueryTerm
        OleDBOn64Only
        InvalidWSParam
        PluginNotFound
        InvalidConnectionString
        CantOpenDBConnection
        InvalidParameter
        InvalidGUID
        InvalidPluginObject
        InvalidLicenseDependency
        InvalidLicenseResource
    End Enum

    ''' <summary>
    ''' Only CreateException sets this; every constructor leaves it at its default, Undefined.
    ''' </summary>
    Private m_ExceptionType As MachineLicenseExceptionTypes

#Disable Warning IDE1006 ' Naming Styles
    Private Shared m_ResourceManager As ResourceManager
#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' A one-element array used only as the lock object that guards creating and reading
    ''' m_ResourceManager.
    ''' </summary>
    Private Shared m_SyncRoot() As Integer = {0}

    Public ReadOnly Property ExceptionType() As MachineLicenseExceptionTypes
        Get
            Return m_ExceptionType
        End Get
    End Property

    Public Sub New(ByVal message As String)
        MyBase.New(GetLocalizedString(message))

    End Sub

    Public Sub New(ByVal message As String, ByVal innerexception As Exception)
        MyBase.New(GetLocalizedString(message), innerexception)
    End Sub

    Public Sub New()
        MyBase.New(GetLocalizedString("Undefined"))
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes) As MachineLicenseException
        ' The cast picks the three-argument overload, and the ParamArray receives Nothing, so the
        ' message is never formatted.
        Dim m As MachineLicenseException = CreateException(ExceptionType, DirectCast(Nothing, Exception), Nothing)
        m.m_ExceptionType = ExceptionType
        Return m
    End Function

    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes, ByVal ParamArray Parameters() As String) As MachineLicenseException
        Dim m As MachineLicenseException = CreateException(ExceptionType, Nothing, Parameters)
        m.m_ExceptionType = ExceptionType
        Return m
    End Function

    Friend Shared Function CreateException(ByVal ExceptionType As MachineLicenseExceptionTypes, ByVal InnerException As Exception, ByVal ParamArray Parameters() As String) As MachineLicenseException
        ' For a value with no enum member, such as 19, GetName returns Nothing. The lookup then
        ' fails, both strings are Nothing, and the message becomes "Undefined error".
        Dim ExceptionName As String = [Enum].GetName(GetType(MachineLicenseExceptionTypes), ExceptionType)
        Dim m As MachineLicenseException
        Dim Message As String = GetLocalizedString(ExceptionName)
        ' The lookup returns the key itself when no entry exists, so equality here means the
        ' resource is missing.
        If ExceptionName = Message Then
            Message = "Undefined error"
        End If


        If Not Parameters Is Nothing Then
            Try
                ' A bad template, such as "{1}" with one parameter, throws. The error is swallowed
                ' and the unformatted text is kept.
                Message = String.Format(CultureInfo.CurrentCulture, Message, Parameters)
            Catch
            End Try
        End If

        If InnerException Is Nothing Then
            m = New MachineLicenseException(Message)
        Else
            m = New MachineLicenseException(Message, InnerException)
        End If

        m.m_ExceptionType = ExceptionType

        Return m
    End Function

    Friend Shared Function GetLocalizedString(ByVal ExceptionName As String) As String
        Dim Message As String = ExceptionName
        Try
            ' The ResourceManager, and corresponding .RESX file is created automatically by VB.NET (and the IDE) 
            ' if you create a new exception using the VB.NET template. Name the new error file Errors.RESX 
            ' place in the same directory as this file
            SyncLock m_SyncRoot
                If m_ResourceManager Is Nothing Then
                    Dim LocationString As String = GetType(MachineLicenseException).Namespace + ".Errors"
                    m_ResourceManager = New ResourceManager(LocationString, GetType(MachineLicenseException).Assembly)
                End If
                ' A Nothing culture makes the lookup use the current UI culture.
                Message = m_ResourceManager.GetString(ExceptionName, Nothing)
                If Message Is Nothing Then
                    Message = ExceptionName
                End If
            End SyncLock
        Catch
            ' Any error and we'll just use the supplied message name
        End Try
        ' This is the key itself whenever the lookup finds no entry or throws.
        Return Message
    End Function

End Class
