Imports System.Reflection
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions

''' <summary>
''' Class to get the cpu information.
''' </summary>
Friend Class CpuInfo
    Inherits SystemIdentifierBase

    Private _cpuHash As String

    Private Declare Auto Sub GetSystemInfo Lib "kernel32" _
           Alias "GetSystemInfo" (<[In](), Out()> _
           ByVal sysinfo As SystemInfo)

    Private Declare Auto Sub GetNativeSystemInfo Lib "kernel32" _
           Alias "GetNativeSystemInfo" (<[In](), Out()> _
           ByVal sysinfo As SystemInfo)

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "CPUInfo"
        End Get
    End Property

    Public Overrides ReadOnly Property Values() As String()
        <SecuritySafeCritical()>
        Get
            If Assembly.GetExecutingAssembly Is Assembly.GetCallingAssembly Then
                Try
                    Dim p As New PermissionSet(PermissionState.None)
                    p.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
                    p.AddPermission(New FileIOPermission(PermissionState.Unrestricted))
                    p.Assert()
                Catch ex As Exception
                End Try
            End If


            Dim pc As New SystemInfo
            Try
                ' GetNativeSystemInfo reports the real architecture to a 32-bit process on
                ' 64-bit Windows. If the export is missing the call throws, and GetSystemInfo
                ' is used instead.
                GetNativeSystemInfo(pc)
            Catch ex As Exception
                GetSystemInfo(pc)
            End Try

            Dim fromCPU As New StringBuilder
            ' Numbers are appended as decimal text without separators, e.g. architecture 9, 4
            ' processors, level 6, revision 1 give "9461" plus vendor and product. Different
            ' values can join to the same text.
            fromCPU.Append(pc.ProcessorArchitecture)
            fromCPU.Append(pc.NumberOfProcessors)
            fromCPU.Append(pc.ProcessorLevel)
            fromCPU.Append(pc.ProcessorRevision)
            ' Reading BaseBoard here triggers its shared constructor, so the first Values call
            ' also pays for the WMI baseboard query.
            fromCPU.Append(BaseBoard.Manufacturer) ' Vendor
            fromCPU.Append(BaseBoard.Product) ' Model

            _cpuHash = Convert.ToBase64String(LicenseCrypto2.Sha256Hash(fromCPU.ToString, False))

            Dim out(0) As String

            ClearValues()
            AddValue(fromCPU.ToString, _cpuHash)

            out(0) = _cpuHash
            Return out
        End Get

    End Property


    ''' <summary>
    ''' Layout follows SYSTEM_INFO. The first two UShort fields stand in for the OEM union, and
    ''' field order must not change.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Class SystemInfo
        Public ProcessorArchitecture As UShort
        Public Reserved As UShort
        Public PageSize As UInteger
        Public MinimumApplicationAddress As IntPtr
        Public MaximumApplicationAddress As IntPtr
        Public ActiveProcessorMask As IntPtr
        Public NumberOfProcessors As UInteger
        Public ProcessorType As UInteger
        Public AllocationGranularity As UInteger
        Public ProcessorLevel As UShort
        Public ProcessorRevision As UShort
    End Class

End Class
