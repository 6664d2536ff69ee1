''' <summary>
''' One name/value pair of a system's identifiers, as stored with an installation and compared
''' by the system match algorithms (equal when both name and value are equal).
''' </summary>
<Serializable()> Public Class SystemIdentifierInfo
    Private m_Name As String
    Private m_Value As String

    Public Sub New(ByVal Name As String, ByVal Value As String)
        m_Name = Name
        m_Value = Value
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Value() As String
        Get
            Return m_Value
        End Get
    End Property

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As SystemIdentifierInfo = TryCast(obj, SystemIdentifierInfo)
        Return other IsNot Nothing AndAlso String.Equals(m_Name, other.m_Name) AndAlso String.Equals(m_Value, other.m_Value)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return (m_Name & ChrW(0) & m_Value).GetHashCode()
    End Function
End Class

''' <summary>A source of system identifiers: a name and the values it reads on this system.</summary>
Public Interface ISystemIdentifier
    ReadOnly Property Name() As String
    ReadOnly Property Values() As String()
End Interface

''' <summary>A system identifier that also hands validators (name to value) into the certificate.</summary>
Public Interface ISystemIdentifier2
    Inherits ISystemIdentifier
    ReadOnly Property Validators() As IDictionary
End Interface

''' <summary>The built-in system match algorithms, in the order of the DefaultCompareAlgorithm column.</summary>
Public Enum BuiltInMatchAlgorithms
    originalloose = 0
    newdefault = 1
    tight = 2
End Enum

''' <summary>What kind of entry a registration made, handed to notify objects and match algorithms.</summary>
Public Enum DataEntryTypes
    NoEntry
    Installed
    Updated
    InvalidCode
    MatchForUpdate
    SystemData
End Enum

''' <summary>The kind of request a plug-in is called for.</summary>
Public Enum InstallationTypeEnum
    InstallationCode
    UniqueCode
    EnsureInstallCode
    DeactivateInstall
    DirectExecution
End Enum

''' <summary>A configured system match algorithm.</summary>
Public Interface ISystemMatch
    Function CheckInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function CheckDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
End Interface

''' <summary>A configured system match algorithm that can fall back on the built-in ones.</summary>
Public Interface ISystemMatch2
    Function CheckInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo, ByVal DefaultImplementations As IDefaultSystemMatchers, ByVal MatchSource As DataEntryTypes) As Boolean
    Function CheckDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo, ByVal DefaultImplementations As IDefaultSystemMatchers, ByVal MatchSource As DataEntryTypes) As Boolean
End Interface

''' <summary>The built-in match algorithms, handed to ISystemMatch2 objects.</summary>
Public Interface IDefaultSystemMatchers
    Function DefaultDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function DefaultInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function OriginalDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function OriginalInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function TightDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
    Function TightInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
End Interface
