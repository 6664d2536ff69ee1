' Builds one hardware fingerprint from the processor details reported by the kernel system-info
' call plus the baseboard manufacturer and product, hashes it with SHA-256 and returns it
' Base64-encoded. The plain text and its hash are also recorded in the base class value table, so
' stored hashes can later be checked against the raw source. Each read of Values rebuilds the
' string from scratch.
Imports System.Reflection

Friend Class CpuInfoIdentifier
    Inherits IdentifierBase

    Private _identifier As String

    Public Overrides ReadOnly Property Name As String
        Get
            Return "CPUInfo"
        End Get
    End Property

    ''' <summary>
    ''' Always returns a one-element array, because the fallback call covers the case where the
    ''' native call throws.
    ''' </summary>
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

            Dim si As New SystemInfoStruct

            ' GetNativeSystemInfo reports the real architecture even for a 32-bit process on
            ' 64-bit Windows. If that entry point is missing or fails, any exception falls back to
            ' GetSystemInfo.
            Try
                GetNativeSystemInfo(si)
            Catch ex As Exception
                GetSystemInfo(si)
            End Try

            ' The fields are appended with no separators. For example, architecture 9, 4
            ' processors, level 6 and revision 15 give "94615". This means different field
            ' combinations can produce the same text.
            Dim sb As New Text.StringBuilder

            ' Create a string based on the number of processors and their revisions.
            sb.Append(si.ProcessorArchitecture) ' The processor architecture number
            ' 0 = x86
            ' 9 = x64
            ' 6 = Itanium
            ' 0xffff = unknown
            sb.Append(si.NumberOfProcessors) ' A number of processors.
            sb.Append(si.ProcessorLevel) ' The processor level. 
            sb.Append(si.ProcessorRevision) ' Processor revision 
            ' The first touch of BaseBoardInfo here triggers its shared constructor and WMI query.
            ' A Nothing value appends nothing.
            sb.Append(BaseBoardInfo.Manufacturer)
            sb.Append(BaseBoardInfo.Product)

            Dim result As Byte() = LicenseCrypto2.Sha256Hash(sb.ToString, False)
            Dim rval As String = Convert.ToBase64String(result)

            ' Clearing first keeps the table limited to the current source text. Both calls do
            ' nothing until Validators has created the table.
            ClearValues()
            AddValue(sb.ToString, rval)

            Return New String() {rval}
        End Get
    End Property

    ''' <summary>
    ''' This is declared as a class, so passing it ByVal hands over a reference. The In/Out
    ''' attributes make the marshaller copy the native results back into this object.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
    Private Class SystemInfoStruct
        Public ProcessorArchitecture As UInt16
        Public Reserved As UInt16
        Public PageSize As UInt32
        Public MinimumApplicationAddress As IntPtr
        Public MaximumApplicationAddress As IntPtr
        Public ActiveProcessorMask As IntPtr
        Public NumberOfProcessors As UInt32
        Public ProcessorType As UInt32
        Public AllocationGranularity As UInt32
        Public ProcessorLevel As UInt16
        Public ProcessorRevision As UInt16
    End Class


    Private Declare Auto Sub GetSystemInfo Lib "kernel32" (<Runtime.InteropServices.In(), Runtime.InteropServices.Out()> ByVal lpSystemInfo As SystemInfoStruct)

    Private Declare Auto Sub GetNativeSystemInfo Lib "kernel32" (<Runtime.InteropServices.In(), Runtime.InteropServices.Out()> ByVal lpSystemInfo As SystemInfoStruct)
End Class
