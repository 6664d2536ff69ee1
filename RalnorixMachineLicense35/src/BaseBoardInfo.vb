' Reads the baseboard product and manufacturer strings once, through a WMI query on
' Win32_BaseBoard run in the shared constructor, and keeps them in shared fields that the CPU
' identifier folds into its fingerprint. While reading, it also sets a shared virtual-machine flag
' when either string contains a marker phrase. Nothing reruns the query, so the values stay as
' first read for the life of the process.
Imports System.Management
Imports System.Reflection

''' <summary>
''' Class to determine the manufacturer and product of the baseboard
''' </summary>
Friend Class BaseBoardInfo
    Private Shared _Product As String
    Private Shared _Manufacturer As String
    Private Shared _IsVirtual As Boolean


    ''' <summary>
    ''' The shared constructor runs once, before the first use of any shared member. The permission
    ''' assert is tried only when the caller is this assembly, and a failed assert is swallowed so
    ''' the query still runs with whatever rights are granted.
    ''' </summary>
    <Security.SecuritySafeCritical()> _
    Shared Sub New()
        If (Assembly.GetExecutingAssembly Is Assembly.GetCallingAssembly) Then
            Try ' Privileged, but in my own assembly. So I can do this.
                Dim ps As New System.Security.PermissionSet(Security.Permissions.PermissionState.None)
                ps.AddPermission(New System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode))
                ps.AddPermission(New System.Security.Permissions.FileIOPermission(System.Security.Permissions.PermissionState.Unrestricted))
                ps.Assert()
            Catch ex As Exception
            End Try
        End If
        ' Create WMI query object
        Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_BaseBoard")


        Dim enumBaseBoard As ManagementObjectCollection = searcher.Get
        Dim mo As ManagementObject
        Dim name As String

        ' With several baseboard objects, a later non-empty value overwrites an earlier one, so
        ' the last board wins.
        For Each mo In enumBaseBoard
            name = mo("Product")

            ' In Visual Basic, Nothing compares equal to "", so a missing property leaves the
            ' earlier value in place.
            If (name <> "") Then
                _Product = name
                If (name.ToLower.Contains("virtual")) Then
                    _IsVirtual = True
                End If
            End If
            name = mo("Manufacturer")
            If (name <> "") Then
                _Manufacturer = name
                ' The flag is only ever set, never reset, so one match on either field keeps it
                ' True.
                If (name.ToLower.Contains("microsoft corporation")) Then
                    _IsVirtual = True
                End If

            End If

        Next
    End Sub

    Friend Shared ReadOnly Property Manufacturer As String
        Get
            Return _Manufacturer
        End Get
    End Property
    Friend Shared ReadOnly Property Product As String
        Get
            Return _Product
        End Get
    End Property

    Friend ReadOnly Property IsVirtual As Boolean
        Get
            Return _IsVirtual
        End Get
    End Property

End Class
