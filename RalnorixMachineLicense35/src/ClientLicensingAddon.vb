Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Security.Cryptography
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports System.Threading
Imports System.Security
Imports System.Web.Services.Protocols
Imports Microsoft.Win32
Imports System.Management
Imports System.IO.IsolatedStorage
Imports System.Text


#Region "ClientLicenseEventArgs Class"

'This class carries the installerrorcode to the event so cleanup can be done for corrupted locally-stored licenses.
Public Class ClientLicenseEventArgs
    Inherits EventArgs
    Public InstallResults As InstallErrorResults
    Public Sub New(ByVal results As InstallErrorResults)
        InstallResults = results
    End Sub
End Class
#End Region

#Region "SaveLicenseEventArgs Class"
''' <summary>
''' Carries the license document and where and how to save it. Clone copies every field and
''' clones the document, so a handler can keep or edit its copy without touching the sender's.
''' </summary>
Public Class SaveLicenseEventArgs
    Inherits EventArgs
    Implements ICloneable

    'LicenseFilePath will be the full path to the custom location for the Desa.LicString file later

    Private LicenseFilePath_ As String
    Private IsolatedStorageName_ As String
    Private xdoc As XmlDocument
    Private SaveMode_ As SaveLicenseModes
    Private DontOverwriteExistingLicense_ As Boolean

    Public Property LicenseFilePath() As String
        Get
            Return LicenseFilePath_
        End Get
        Set(ByVal value As String)
            LicenseFilePath_ = value
        End Set
    End Property

    Public Property IsolatedStorageName() As String
        Get
            Return IsolatedStorageName_
        End Get
        Set(ByVal value As String)
            IsolatedStorageName_ = value
        End Set
    End Property

    Public Property SaveLicenseMode() As SaveLicenseModes
        Get
            Return SaveMode_
        End Get
        Set(ByVal value As SaveLicenseModes)
            SaveMode_ = value
        End Set
    End Property

    Public ReadOnly Property XMLDoc() As XmlDocument
        Get
            Return xdoc
        End Get
    End Property

    Public ReadOnly Property DoNotOverwriteExistingLicense() As Boolean
        Get
            Return DontOverwriteExistingLicense_
        End Get
    End Property

    Public Sub New(ByVal doc As XmlDocument, ByVal licpath As String, ByVal DontOverwrite As Boolean, ByVal appname As String)
        ' The document is cloned so later edits by the caller do not reach the event data, and
        ' edits through XMLDoc do not reach the caller. A Nothing doc throws
        ' NullReferenceException here.
        xdoc = DirectCast(doc.Clone(), XmlDocument)
        IsolatedStorageName_ = Nothing
        LicenseFilePath_ = licpath
        ' New event data always starts in disk mode, and a handler sets SaveLicenseMode to
        ' choose otherwise.
        SaveMode_ = SaveLicenseModes.SaveToDisk
        DontOverwriteExistingLicense_ = DontOverwrite
        'Get this now while the thread can see the isolated storage name. I guess the storage name might change during cleanup
        'so get it here.
        IsolatedStorageName_ = LicensePathResolver.LicenseFileRelativePath(appname)
    End Sub

    ''' <summary>
    ''' Used only by Clone, which fills every field itself.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copy As New SaveLicenseEventArgs
        copy.DontOverwriteExistingLicense_ = DontOverwriteExistingLicense_
        copy.IsolatedStorageName_ = IsolatedStorageName_
        copy.LicenseFilePath_ = LicenseFilePath_
        copy.SaveMode_ = SaveMode_
        copy.xdoc = DirectCast(xdoc.Clone(), XmlDocument)
        Return copy
    End Function
End Class

#End Region


Public Class DlsLicense
    Inherits License

    Private runtimeKeyValue As String

    Public Sub New(ByVal RuntimeKey As String)
        Me.runtimeKeyValue = RuntimeKey
    End Sub

    Public Overrides ReadOnly Property LicenseKey() As String
        Get
            Return runtimeKeyValue
        End Get
    End Property

    Public Overrides Sub Dispose()
    End Sub
End Class

Public Class DlsProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' Shared by all providers. It is non-Nothing only while GetLicenseKey runs inside the
    ''' lock, so component code can read the current context during that call.
    ''' </summary>
    Friend Shared _activeContext As LicenseContext
    Private unit As IDlsLicensedComponent
    ''' <summary>
    ''' This StringBuilder serves only as the lock object.
    ''' </summary>
    Friend Shared _licenseLock As New System.Text.StringBuilder

    Public Overloads Overrides Function GetLicense(ByVal context As LicenseContext, ByVal mytype As System.Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License

        ' A missing context, or a component that does not implement IDlsLicensedComponent,
        ' fails the same way as a rejected key: an exception when allowed, else Nothing.
        If (context Is Nothing) OrElse Not (TypeOf instance Is IDlsLicensedComponent) Then
            If allowExceptions Then
                Throw New LicenseException(mytype)
            End If

            Return Nothing
        End If

        Me.unit = DirectCast(instance, IDlsLicensedComponent)

        Dim licKey As String

        ' Only at runtime is the saved key tried first. At design time the component is always
        ' asked for a key.
        If context.UsageMode = LicenseUsageMode.Runtime Then
            licKey = context.GetSavedLicenseKey(mytype, Nothing)
            ' Both Nothing and an empty key compare equal to "" here, so either one skips
            ' verification.
            If licKey <> "" Then
                'Feed the key to the verification function
                If unit.VerifyLicenseKey(licKey) Then
                    Return New DlsLicense(licKey)
                End If
            End If
        End If

        'we need a reentrancy lock here because the license context is stored in a shared var
        SyncLock DlsProvider._licenseLock

            DlsProvider._activeContext = context

            licKey = Me.unit.GetLicenseKey(context.UsageMode)

            DlsProvider._activeContext = Nothing
        End SyncLock
        ' Only a non-empty key is saved back into the context, so the next runtime call can
        ' verify it without calling GetLicenseKey.
        If licKey <> "" Then
            context.SetSavedLicenseKey(mytype, licKey)
            Return New DlsLicense(licKey)
        End If

        If allowExceptions Then
            Throw New LicenseException(mytype)
        End If

        Return Nothing

    End Function

End Class

''' <summary>
''' Implemented by a component licensed through DlsProvider: it checks a saved key and gives a
''' key for the usage mode (an empty one when it has none).
''' </summary>
Public Interface IDlsLicensedComponent
    Function VerifyLicenseKey(ByVal key As String) As Boolean
    Function GetLicenseKey(ByVal UsageMode As LicenseUsageMode) As String
End Interface
