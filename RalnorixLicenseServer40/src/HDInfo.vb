Imports System.Management
Imports System.Reflection
Imports System.Text
Imports System.Security
Imports System.Security.Permissions

''' <summary>
''' Collects information about the fixed IDE and SCSI hard disks
''' of this system: model, device id, manufacturer, signature
''' and serial number.
''' </summary>
''' <remarks>
''' </remarks>
Friend Class DiskDrive
    Private _model As String
    Private _type As String
    Private _serial As String
    Private _deviceID As String
    Private _manufacturer As String
    Private _signature As String

    Public Property Model As String
        Get
            Return _model
        End Get
        Set(ByVal Value As String)
            _model = Value
        End Set
    End Property

    Public Property Type As String
        Get
            Return _type
        End Get
        Set(ByVal Value As String)
            _type = Value
        End Set
    End Property

    Public Property SerialNumber As String
        Get
            Return _serial
        End Get
        Set(ByVal Value As String)
            _serial = Value
        End Set
    End Property

    Public Property DeviceId As String
        Get
            Return _deviceID
        End Get
        Set(ByVal Value As String)
            _deviceID = Value
        End Set
    End Property

    Public Property Manufacturer As String
        Get
            Return _manufacturer
        End Get
        Set(ByVal Value As String)
            _manufacturer = Value
        End Set
    End Property

    Public Property Signature As String
        Get
            Return _signature
        End Get
        Set(ByVal Value As String)
            _signature = Value
        End Set
    End Property

    <SecuritySafeCritical()>
    Public Shared Function GetDiskDrives() As ArrayList
        ' Static locals keep their values across calls and are shared by all callers; lis
        ' serves only as the lock object.
        Static lis As New StringBuilder
        Static disks As ArrayList
        Static lastAssess As DateTime

        ' Sometimes the request takes a very long time and hangs the
        ' WMI functionality. Try "no more than 1 per few minutes"
        SyncLock lis
            Dim dd As DiskDrive

            ' A list younger than five minutes is returned as is. Every caller gets the same
            ' ArrayList instance, even if it ended up empty.
            If Not (disks Is Nothing) Then
                If (Now.Subtract(lastAssess).TotalMinutes < 5) Then
                    Return disks
                End If
            End If
            ' The cache is replaced and stamped before querying. If a query throws, the empty
            ' or partial list is what later calls get until five minutes pass.
            disks = New ArrayList
            lastAssess = Now

            Dim s As String
            Dim e As String


            Dim wmiOpt As New EnumerationOptions
            Dim wmiScope As New ManagementScope(ManagementPath.DefaultPath)

            ' Each WMI enumeration gives up after two seconds. A timeout surfaces as a
            ' ManagementException, which HardDiskInfo.Values retries.
            wmiOpt.Timeout = New TimeSpan(0, 0, 2)

            Dim ComputerNameQuery As New ObjectQuery( _
            "SELECT InterfaceType, MediaType, Model, DeviceID, Manufacturer, Signature FROM Win32_DiskDrive")
            Dim wmiSearcher As New ManagementObjectSearcher(wmiScope, ComputerNameQuery, wmiOpt)
            Dim wmiObject As ManagementObject

            If (wmiSearcher Is Nothing) Then
                Return Nothing
            End If

            For Each wmiObject In wmiSearcher.Get()
                s = TryCast(wmiObject("InterfaceType"), String)
                e = TryCast(wmiObject("MediaType"), String)
                Select Case s
                    Case "IDE", "SCSI"
                        ' A missing MediaType is accepted. Otherwise only media reported as
                        ' fixed hard disks are kept, which drops removable drives on these
                        ' interfaces.
                        If e Is Nothing OrElse (e.Contains("Fixed") AndAlso e.Contains("hard disk")) Then
                            dd = New DiskDrive
                            dd.Model = CStr(wmiObject("Model"))
                            dd.Type = s
                            dd.DeviceId = CStr(wmiObject("DeviceID"))
                            dd.Manufacturer = CStr(wmiObject("Manufacturer"))
                            dd.Signature = CStr(wmiObject("Signature"))
                            disks.Add(dd)
                        End If
                End Select
            Next
            ' With no fixed IDE or SCSI disk the result is Nothing, though the empty list
            ' stays cached.
            If disks.Count = 0 Then
                Return Nothing ' At least one disk has to be connected.
            End If

            ' Try to get the device serial
            Dim m As New ManagementObjectSearcher(wmiScope, _
                New ObjectQuery("SELECT Tag, SerialNumber FROM Win32_PhysicalMedia"), wmiOpt)

            If Not (m Is Nothing) Then
                For Each wmiObject In m.Get()

                    For Each dd In disks
                        ' Win32_PhysicalMedia is joined to the disks by comparing its Tag with
                        ' DeviceID. Disks without a match keep SerialNumber Nothing and add no
                        ' value later.
                        If TryCast(wmiObject("Tag"), String) = dd.DeviceId Then
                            dd.SerialNumber = CStr(wmiObject("SerialNumber"))
                            ' When the serial only repeats the model, or the generic driver is
                            ' reported as manufacturer, the disk Signature is appended so the
                            ' value differs between disks.
                            If dd.Model = dd.SerialNumber OrElse _
                                dd.Manufacturer.ToLower.Contains("standard disk drive") Then
                                dd.SerialNumber &= dd.Signature
                            End If
                        End If
                    Next
                Next
            End If

            Return disks
        End SyncLock
    End Function

End Class

''' <summary>
''' Builds identifier values from the model and serial number of the fixed disks.
''' </summary>
''' <remarks>
''' </remarks>
Friend Class HardDiskInfo
    Inherits SystemIdentifierBase

    Private FirstLoadDisk As Boolean = True

    Public Overrides ReadOnly Property Name As String
        Get
            Return "HDInfo"
        End Get
    End Property

    Public Overrides ReadOnly Property Values As String()
        <SecuritySafeCritical()>
        Get

            ' Same assert pattern as elsewhere: applied only when called from this assembly,
            ' and a failure to assert is ignored.
            If Assembly.GetExecutingAssembly Is Assembly.GetCallingAssembly Then
                Try
                    Dim p As New PermissionSet(PermissionState.None)
                    p.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
                    p.AddPermission(New FileIOPermission(PermissionState.Unrestricted))
                    p.Assert()
                Catch eExc As Exception
                End Try
            End If

            Dim i As Integer
            Dim drives As ArrayList = Nothing

            ' Up to six attempts. Any exception moves on to the next attempt, and a successful
            ' call exits the loop; if all fail, drives stays Nothing.
            For i = 0 To 5
                Try
                    drives = DiskDrive.GetDiskDrives
                Catch cox As ManagementException
                    If cox.ErrorCode = ManagementStatus.Timedout And (i < 4) Then
                        Continue For
                    End If
                    Dim b As New StringBuilder
                    b.Append("Error in hdinfo " & cox.Message & " wmi code: " & cox.ErrorCode.ToString)
                    b.Append(vbCrLf)
                    If Not (cox.ErrorInformation Is Nothing) Then
                        b.Append("ErrorInfo: " & cox.ErrorInformation.ToString)
                    End If
                    If Not (cox.InnerException Is Nothing) Then
                        b.Append(vbCrLf)
                        b.Append("Inner Error in hdinfo " & cox.InnerException.Message)
                    End If
                    Continue For

                Catch ex As Exception
                    Continue For
                End Try
                Exit For
            Next

            Dim v As New List(Of String)
            Dim t As String
            Dim r As String

            ' Return the set of information available from the disks
            ClearValues()

            If Not (drives Is Nothing) Then
                For Each di As DiskDrive In drives
                    ' Disks with no serial are skipped, so a machine whose serials cannot be
                    ' read yields Nothing.
                    If di.SerialNumber <> "" Then
                        ' Model and serial are joined without a separator, e.g. model "DiskA"
                        ' and serial "123" give "DiskA123", before LicenseCrypto2.Sha256Hash
                        ' and Base64 encoding.
                        t = di.Model & di.SerialNumber
                        r = Convert.ToBase64String(LicenseCrypto2.Sha256Hash(t, False))
                        AddValue(t, r)
                        v.Add(r)
                    End If

                Next
            End If


            If v.Count > 0 Then
                Return v.ToArray
            End If

            Return Nothing
        End Get
    End Property


End Class
