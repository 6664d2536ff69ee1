' Produces one SHA-256 hash, Base64-encoded, per disk found by DiskDriveInfo, computed over the
' model name joined to the serial number. Each source text and its hash go into the base value
' table. Returns Nothing when no disk yields a serial, so callers must treat a missing result as
' no fingerprint.
Imports System.Reflection

Friend Class HardDiskIdentifier
    Inherits IdentifierBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "HDInfo"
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
            Dim drives As ArrayList = DiskDriveInfo.GetDiskDrives
            Dim hashes As List(Of String)
            Dim devtxt As String
            Dim rval As String

            hashes = New List(Of String)
            ClearValues()
            If drives IsNot Nothing Then
                For Each drive As DiskDriveInfo In drives
                    ' Nothing also compares equal to "", so disks with no matched serial are
                    ' skipped.
                    If drive.SerialNumber = "" Then
                        Continue For
                    End If
                    devtxt = drive.Model & drive.SerialNumber
                    rval = Convert.ToBase64String(LicenseCrypto2.Sha256Hash(devtxt, False))
                    ' AddValue ignores text already present. Two drives with the same model and
                    ' serial therefore add one table entry but two hashes to the array.
                    AddValue(devtxt, rval)
                    hashes.Add(rval)
                Next
            End If
            If (hashes.Count > 0) Then
                Return hashes.ToArray
            Else
                Return Nothing
            End If

        End Get
    End Property


    Private _IsVirtualBox As Boolean = True

End Class
