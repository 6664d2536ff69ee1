' Collects fixed IDE and SCSI disks from WMI's Win32_DiskDrive, then pairs each with a
' Win32_PhysicalMedia entry whose Tag equals the drive's DeviceID to get its serial number. The
' hard disk identifier then hashes model plus serial from this list. The properties are plain
' holders that only GetDiskDrives fills.
Imports System.Management

Friend Class DiskDriveInfo
    Private _Model, _Type, _SerialNumber, _DeviceId, _Manufacturer, _Signature As String

    ' Conceptually this class *should* implement sorting based on the name, but I don't need that here.

    ' User friendly name of the device
    Public Property Model() As String
        Get
            Return _Model
        End Get
        Set(ByVal Value As String)
            _Model = Value
        End Set
    End Property

    ' Type is either IDE,SCSI or possibly (not sure) IEEE1394 (FireWire) or USB
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal Value As String)
            _Type = Value
        End Set
    End Property

    ' Serial number of the device.
    Public Property SerialNumber() As String
        Get
            Return _SerialNumber
        End Get
        Set(ByVal Value As String)
            _SerialNumber = Value
        End Set
    End Property

    Public Property DeviceId() As String
        Get
            Return _DeviceId
        End Get
        Set(ByVal Value As String)
            _DeviceId = Value
        End Set
    End Property

    Public Property Manufacturer() As String
        Get
            Return _Manufacturer
        End Get
        Set(ByVal Value As String)
            _Manufacturer = Value
        End Set
    End Property

    ' Unique identifier of the device.
    Public Property Signature() As String
        Get
            Return _Signature
        End Get
        Set(ByVal value As String)
            _Signature = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when no disk qualifies. Otherwise returns an ArrayList of DiskDriveInfo,
    ''' where a drive left without a matching media entry has no serial number.
    ''' </summary>
    <Security.SecuritySafeCritical()> _
    Public Shared Function GetDiskDrives() As ArrayList
        Dim WMI As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive")

        If WMI Is Nothing Then
            Return Nothing
        End If

        Dim mo As ManagementObject
        Dim InterfaceType As String
        Dim MediaType As String


        Dim Devicelist As New ArrayList

        Dim DiskDev As DiskDriveInfo
        For Each mo In WMI.Get

            InterfaceType = TryCast(mo("InterfaceType"), String)
            MediaType = TryCast(mo("MediaType"), String)

            ' The interface match is exact and case-sensitive, and the media type must be missing
            ' or start with "Fixed hard disk". As a result, other interface types and removable
            ' media are skipped.
            If (InterfaceType IsNot Nothing) Then
                If (InterfaceType = "IDE" OrElse InterfaceType = "SCSI") Then
                    If MediaType Is Nothing OrElse MediaType.StartsWith("Fixed hard disk") Then

                        DiskDev = New DiskDriveInfo

                        DiskDev.Model = mo("Model")
                        DiskDev.Type = InterfaceType
                        ' Use this to search for physical disks and get their serials
                        DiskDev.DeviceId = mo("DeviceID")
                        DiskDev.Manufacturer = mo("Manufacturer")
                        ' The signature is kept as text so it can be appended to a weak serial
                        ' below.
                        DiskDev.Signature = mo("Signature")

                        Devicelist.Add(DiskDev)
                    End If
                End If
            End If
        Next


        ' Returning early skips the second WMI query when there is nothing to match.
        If Devicelist.Count = 0 Then Return Nothing

        WMI = New ManagementObjectSearcher("SELECT * FROM Win32_PhysicalMedia")

        If WMI IsNot Nothing Then
            For Each mo In WMI.Get
                ' Every media entry is compared with every drive. If a drive matches more than
                ' once, it keeps the last serial.
                For Each DiskDev In Devicelist
                    If TryCast(mo("Tag"), String) = DiskDev.DeviceId Then
                        DiskDev.SerialNumber = mo("SerialNumber")
                        ' When the serial merely repeats the model, or the manufacturer is the
                        ' generic driver name, the signature is appended to make the text more
                        ' specific. For example, serial "ABC" with signature "1234" becomes
                        ' "ABC1234".
                        If DiskDev.Model = DiskDev.SerialNumber OrElse DiskDev.Manufacturer.ToLower.Contains("standard disk drive") Then
                            DiskDev.SerialNumber &= DiskDev.Signature
                        End If
                    End If
                Next
            Next
        End If

        Return Devicelist
    End Function

End Class
