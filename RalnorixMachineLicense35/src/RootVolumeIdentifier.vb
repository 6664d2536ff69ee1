' Fingerprints the volume holding the Windows system directory by its volume serial number. The
' serial is turned into hex text, hashed with SHA-256 and Base64-encoded, and the hex text with
' its hash goes into the base value table. Returns Nothing when the volume information call fails.
Imports System.Reflection

''' <summary>
''' Provides support for getting the volume ID of the root volume. 
''' </summary>
''' <remarks>This value will not change until the machine is reformatted.</remarks>
Friend Class RootVolumeIdentifier
    Inherits IdentifierBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "RootVolumeID"
        End Get
    End Property

    Public Overrides ReadOnly Property Values As String()
        <System.Security.SecuritySafeCritical()> _
        Get
            If (Assembly.GetExecutingAssembly Is Assembly.GetCallingAssembly) Then
                Try ' Privileged, but in my own assembly. So I can do this.
                    Dim ps As New System.Security.PermissionSet(Security.Permissions.PermissionState.None)
                    ps.AddPermission(New System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode))
                    ps.AddPermission(New System.Security.Permissions.FileIOPermission(System.Security.Permissions.PermissionState.Unrestricted))
                    ps.Assert()
                Catch ex As Exception

                End Try
            End If

            ' For a system directory of "C:\Windows\system32" this gives "C:\". The trailing
            ' backslash is part of the root path the API receives.
            Dim driveName As String = System.IO.Directory.GetDirectoryRoot(Environment.SystemDirectory)
            Dim VolSerial As Integer

            ' Zero is passed for the name buffers and sizes, so only the serial number is filled.
            ' A nonzero return means success.
            If (GetVolumeInformation(driveName, 0, 0, VolSerial, 0, 0, 0, 0)) Then
                ' Hex renders a negative Integer as its 32-bit two's complement and drops leading
                ' zeros. For example, -1 gives "FFFFFFFF", 305419896 gives "12345678", and 255
                ' gives "FF".
                Dim serialHex As String = Hex(VolSerial)

                Dim rval As String = Convert.ToBase64String(LicenseCrypto2.Sha256Hash(serialHex, False))


                ClearValues()
                AddValue(serialHex, rval)

                Return New String() {rval}
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The buffer parameters are declared as Integer, so only zero (null) can be passed for them.
    ''' Only the serial number is returned, through ByRef.
    ''' </summary>
    Private Declare Auto Function GetVolumeInformation Lib "kernel32" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As Integer, _
                            ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, _
                            ByVal lpMaximumComponentLength As Integer, ByVal lpFileSystemFlags As Integer, _
                            ByVal lpFileSystemNameBuffer As Integer, ByVal nFileSystemNameSize As Integer) As Integer

End Class
