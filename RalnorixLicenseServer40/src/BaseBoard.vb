Imports System.Management
Imports System.Reflection
Imports System.Security
Imports System.Security.Permissions

''' <summary>
''' This attempts to create unique hardware identifiers.
''' </summary>
''' <remarks>Note that this should not deal with unique identifiers
''' provided by software. </remarks>
Friend Class BaseBoard

    Private Shared _hardwareVendor As String = ""
    Private Shared _hardwareModel As String = ""
    ''' <summary>
    ''' Set only by the shared constructor and never reset afterwards.
    ''' </summary>
    Private Shared _VMHost As Boolean

    ''' <summary>
    ''' The hardware vendor of this system as reported
    ''' by the baseboard.
    ''' This should be stable and consistent in value and should not change
    ''' from each invocation.
    ''' If this contains "microsoft corporation", then running from a virtual
    ''' machine should be assumed.
    ''' </summary>
    Friend Shared ReadOnly Property Manufacturer As String
        Get
            Return _hardwareVendor
        End Get
    End Property

    ''' <summary>
    ''' The hardware model of this system as reported
    ''' by the baseboard.
    ''' This should be stable and consistent in value and should not change
    ''' from each invocation.
    ''' </summary>
    Friend Shared ReadOnly Property Product As String
        Get
            Return _hardwareModel
        End Get
    End Property


    ''' <summary>
    ''' Returns true if system appears to be a virtual machine
    ''' </summary>
    ''' <remarks>This may not be true for all virtual machines</remarks>
    Friend ReadOnly Property IsVirtual As Boolean
        Get
            Return _VMHost
        End Get
    End Property

    ''' <summary>
    ''' Runs once per application domain, before the first use of any shared member. Every
    ''' exception is swallowed, leaving vendor and product "" and IsVirtual False.
    ''' </summary>
    <SecuritySafeCritical()>
    Shared Sub New()

        If Assembly.GetExecutingAssembly Is Assembly.GetCallingAssembly Then
            Try
                Dim p As New PermissionSet(PermissionState.None)
                p.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
                p.AddPermission(New FileIOPermission(PermissionState.Unrestricted))
                p.Assert()
            Catch eExc As Exception
            End Try
        End If


        Dim s As String
        Dim wmiQuery As ManagementObjectSearcher
        Dim wmibaseBoard As ManagementObject
        Dim wmiobjcollection As ManagementObjectCollection

        Try
            wmiQuery = New ManagementObjectSearcher(("SELECT * FROM Win32_BaseBoard"))
            wmiobjcollection = wmiQuery.Get()

            ' With several baseboard entries, the last non-empty Product and Manufacturer win,
            ' while IsVirtual stays True once any entry matches.
            For Each wmibaseBoard In wmiobjcollection
                s = CStr(wmibaseBoard("Product"))
                If s <> "" Then
                    _hardwareModel = s
                    If s.ToLower.Contains("virtual") Then
                        _VMHost = True
                    End If
                End If
                s = CStr(wmibaseBoard("Manufacturer"))
                If s <> "" Then
                    _hardwareVendor = s
                    ' The text is lowercased first, so any casing of the vendor name counts as
                    ' virtual.
                    If s.ToLower.Contains("microsoft corporation") Then
                        _VMHost = True
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub
End Class
