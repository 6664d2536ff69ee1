Imports System.Text
Imports System.Security
Imports System.Reflection

' IPHLPAPI helpfully provides a faster and less error prone way to reading the NICs, but 
' requires either unmanaged code permission or reflection permission. In networked situations
' reflection permission may not be granted.
Friend Class AdapterInfoReader
    ''' <summary>
    ''' These sizes come from the native adapter structure. The name and description fields
    ''' below add 4, giving 260 and 132 characters.
    ''' </summary>
    Private Const MAX_ADAPTER_DESCRIPTION_LENGTH As Integer = 128
    Private Const MAX_ADAPTER_NAME_LENGTH As Integer = 256
    Private Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8
    Private Const DEFAULT_MINIMUM_ENTITIES As Integer = 32

    Private Const MAX_HOSTNAME_LEN As Integer = 128
    Private Const MAX_DOMAIN_NAME_LEN As Integer = 128
    Private Const MAX_SCOPE_ID_LEN As Integer = 256

    ''' <summary>
    ''' This is returned when the supplied buffer is too small. The first call relies on it to
    ''' learn the needed size.
    ''' </summary>
    Private Const ERROR_BUFFER_OVERFLOW As Integer = 111

    ''' <summary>
    ''' These are the codes found in the Type field. HashAdapterAddress accepts only Ethernet, token
    ''' ring and FDDI.
    ''' </summary>
    Private Const MIB_IF_TYPE_OTHER As Integer = 1
    Private Const MIB_IF_TYPE_ETHERNET As Integer = 6
    Private Const MIB_IF_TYPE_TOKENRING As Integer = 9
    Private Const MIB_IF_TYPE_FDDI As Integer = 15
    Private Const MIB_IF_TYPE_PPP As Integer = 23
    Private Const MIB_IF_TYPE_LOOPBACK As Integer = 24
    Private Const MIB_IF_TYPE_SLIP As Integer = 28

    ''' <summary>
    ''' Ansi matches the single-byte strings that AdapterEntry reads from the native buffer.
    ''' </summary>
    Private Declare Ansi Function GetAdaptersInfo Lib "IPHLPAPI.DLL" (ByVal pAdapterInfo As IntPtr, ByRef pBufOutLen As Integer) As Integer


    ''' <summary>
    ''' Field order and sizes must match the native layout exactly. PtrToStructure reads it in
    ''' sequence, so a wrong size shifts every later field, including Next.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
    Private Class AdapterEntry
        ' pointer to next adapter in list
        Public [Next] As IntPtr
        ' combination of type and ID
        Public ComboIndex As Integer

        ' hardware   name
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=MAX_ADAPTER_NAME_LENGTH + 4)> _
        Public AdapterName As String
        ' hardware description
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=MAX_ADAPTER_DESCRIPTION_LENGTH + 4)> _
        Public Description As String

        ' address Length
        Public AddressLength As Integer
        ' array of address bytes
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=MAX_ADAPTER_ADDRESS_LENGTH)> _
        Public Address() As Byte

        ' some tallies
        Public Index As Integer
        ''' <summary>
        ''' This is compared with the MIB_IF_TYPE constants in HashAdapterAddress.
        ''' </summary>
        Public Type As Integer
        Public DhcpEnabled As Integer
        Public HaveWins As Integer

        ' IP Address list
        Public CurrentIpAddress As IntPtr
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=16)> _
        Public IpAddressString As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=16)> _
        Public IpMaskString As String
        Public IpContext As Integer

        ' gateway Address List
        Public IpAddressListNext As IntPtr
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=16)> _
        Public GatewayString As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=16)> _
        Public GatewayMaskString As String
        Public GatewayContext As Integer

        ' DHCP Server Address List
        Public GatewayListNext As IntPtr
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=16)> _
        Public DhcpServerString As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=16)> _
        Public DhcpServerMaskString As String
        Public DhcpContext As Integer

        Public HaveWinsFlag As Integer
        Public PrimaryWinsNext As IntPtr
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=16)> _
        Public PrimaryWinsString As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=16)> _
        Public PrimaryWinsMaskString As String
        Public PrimaryWinsContext As Integer

        Public SecondaryWinsNext As IntPtr
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=16)> _
        Public SecondaryWinsString As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=16)> _
        Public SecondaryWinsMaskString As String
        Public SecondaryWinsContext As Integer

        ' Lease Timespan
        Public LeaseObtained As Integer
        Public LeaseExpires As Integer

    End Class

    ' --- Private Methods ---
    Private Function HashAdapterAddress(ByVal ipAdapterInfo As AdapterEntry, ByVal ids As Hashtable) As String
        ' Only the first AddressLength bytes are used, e.g. 6 bytes give 12 hex characters.
        ' Other adapter types return Nothing and are left out by the caller.
        Dim sb As New StringBuilder
        Select Case ipAdapterInfo.Type
            Case MIB_IF_TYPE_TOKENRING, MIB_IF_TYPE_ETHERNET, MIB_IF_TYPE_FDDI
                For i As Integer = 0 To ipAdapterInfo.AddressLength - 1
                    sb.Append(String.Format("{0:X2}", ipAdapterInfo.Address(i)))
                Next

                Dim result As Byte() = LicenseCrypto2.Sha256Hash(sb.ToString, False)
                Dim rval As String = Convert.ToBase64String(result)

                If (ids IsNot Nothing) Then
                    ' Unlike AddValue, a second adapter reporting the same address makes Add
                    ' throw.
                    ids.Add(sb.ToString, rval)
                End If

                Return rval
        End Select
        Return Nothing
    End Function


    ' Returns nothing if host permissions are denied. Returns an array of strings otherwise
    <System.Security.SecuritySafeCritical()> _
    Friend Function GetMacAddresses(ByVal ids As Hashtable) As String()
        ' The table starts empty so that only this reading is recorded.
        If (ids IsNot Nothing) Then
            ids.Clear()
        End If
        Dim addressHash As String
        Dim size As Integer = 0
        Dim pInfo As [IntPtr]

        Dim ps As Security.PermissionSet = Nothing
        ' RevertAssert further down runs only when this assert was made.
        If (Assembly.GetExecutingAssembly Is Assembly.GetCallingAssembly) Then
            ' Privileged, but in my own assembly. So I can do this.
            ps = New System.Security.PermissionSet(Security.Permissions.PermissionState.None)
            ps.AddPermission(New System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode))
            ps.AddPermission(New System.Security.Permissions.ReflectionPermission(System.Security.Permissions.PermissionState.Unrestricted))
            ps.Assert()
        End If

        ' With a zero pointer and size 0, the call reports ERROR_BUFFER_OVERFLOW and writes
        ' the needed byte count into size. Any other result, including no adapters, returns
        ' Nothing.
        Dim Ret As Integer = GetAdaptersInfo(IntPtr.Zero, size)

        If (Ret = ERROR_BUFFER_OVERFLOW) Then

            ' Get actual adapters
            pInfo = Runtime.InteropServices.Marshal.AllocCoTaskMem(size)

            ' Initialize the memory to zero
            For i As Integer = 0 To size - 1
                ' The buffer is zero-filled before the second call writes into it.
                Runtime.InteropServices.Marshal.WriteByte(pInfo, i, 0)
            Next

            Dim arr As New ArrayList

            ' Get Adapters info
            Ret = GetAdaptersInfo(pInfo, size)
            ' A non-zero result skips the list. The buffer is still freed and an empty array
            ' is returned.
            If (Ret = 0) Then
                ' Enumerate all the adapters in the list pointed by
                ' pInfo by following the Next pointer.
                Dim IpAdapterInfoPtr As [IntPtr] = pInfo
                ' Do...Loop While assumes at least one entry after a successful call. The last
                ' entry's Next is zero.
                Do
                    ' Extract the adapter entry from the buffer pointed to by
                    ' IpAdapterInfoPtr
                    Dim ipAdapterInfo As AdapterEntry = DirectCast(Runtime.InteropServices.Marshal.PtrToStructure(IpAdapterInfoPtr, GetType(AdapterEntry)), AdapterEntry)

                    addressHash = HashAdapterAddress(ipAdapterInfo, ids)
                    If addressHash IsNot Nothing Then
                        arr.Add(addressHash)
                    End If

                    ' Next adapter in the list
                    IpAdapterInfoPtr = ipAdapterInfo.[Next]
                Loop While IpAdapterInfoPtr <> IntPtr.Zero
            End If

            ' Free system memory
            Runtime.InteropServices.Marshal.FreeCoTaskMem(pInfo)

            If ps IsNot Nothing Then
                Security.CodeAccessPermission.RevertAssert()
            End If

            ' Count is never negative, so once the size query succeeds an array, possibly
            ' empty, is returned.
            If arr.Count >= 0 Then
                Return DirectCast(arr.ToArray(GetType(String)), String())
            End If
        End If

        Return Nothing
    End Function

    Public Sub New()
    End Sub

End Class
