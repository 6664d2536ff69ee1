Imports System.Xml.Serialization

Public Enum TimeServerOptions
    ''' <summary>
    ''' Brackets let the keyword Default serve as a member name.
    ''' </summary>
    [Default]
    Disable
End Enum

Public Enum SaveLicenseModes
    SaveToDisk
    CustomSave
    SaveToMachineIsolatedStorage
    SaveToUserIsolatedStorage
    SaveToMachineThenUserIsolatedStorage
End Enum

''' <summary>
''' XML serialization puts this type in the given namespace; members count up from 0 (UpdateConflict
''' is 14), so inserting one mid-list shifts every later integer value.
''' </summary>
<XmlType(Namespace:="http://licenseserver.ralnorix.com/")> Public Enum SigningResults
    Success
    DemoExpired
    InvalidCode
    CodeReuseWarning
    CodeReuseBlock
    CertInvalid
    ServerError
    AlreadySigned
    NoSuchApplication
    DemoInstallOnRegisteredSystem
    NoLicenseServer
    SubscriptionExpired
    NoDemoUpdate
    InstallKeyDisabled
    UpdateConflict
    ''' <summary>
    ''' Pinned at 10000, apart from the consecutive run, so it keeps its value when members are
    ''' added above it.
    ''' </summary>
    PluginBlock = 10000
End Enum

Public Enum InstallErrorResults
    NoError
    CodeReuseWarning
    DeferServerError
    AsyncRequestStarted
    NoLicenseServers
    DemoInstallOnPrevRegisteredSystem
    InstallKeyDisabled
    ''' <summary>
    ''' Explicit values restart numbering: NoError to InstallKeyDisabled are 0 to 6, FatalError is
    ''' 99, and InvalidCode at 100 starts a second run ending with UpdateDBConflict at 110.
    ''' </summary>
    FatalError = 99
    InvalidCode = 100
    CodeReuseBlocked
    InvalidCertificate
    ServerError
    NoSuchApplication
    DemoInstallOnRegisteredSystem
    DemoExpired
    CertSaveError
    NoOperationCalled
    SubscriptionExpired
    UpdateDBConflict
    ''' <summary>
    ''' Matches the numeric value of SigningResults.PluginBlock.
    ''' </summary>
    PluginBlock = 10000
End Enum

Public Enum InstallationModes
    SyncActivationRequired
    SyncAllowDeferred
    AsyncAllowDeferred
End Enum

Public Enum ValidationStatus
    Success
    TempSuccess
    MissingOrIncorrectApplication
    SignatureVerificationError
    InvalidCertificate
    MissingInstallKey
    IncorrectSystem
    DemoExpired
    DemoNoInternetDate
    SubscriptionExpired
    InstallKeyDisabled
End Enum

''' <summary>
''' Members combine with Or; Normal (0) sets none. A new flag needs the next free bit, &amp;H10.
''' </summary>
<Flags()> Public Enum VerificationModes
    Normal = 0
    LocalOnly = &H1
    NoSystemVerification = &H2
    SkipExpirationDisableCheck = &H4
    NetworkTimeServer = &H8
End Enum
