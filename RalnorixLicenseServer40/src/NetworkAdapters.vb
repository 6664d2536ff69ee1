Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions

''' <summary>
''' Uses a relatively simple method to read network adapter
''' information and generate machine identifier values.
'''
''' This information is available in many versions of Windows, but it is
''' more likely to change and behave differently depending on the target system.
''' </summary>
''' <remarks></remarks>
Friend Class NetworkAdapters

    Private Const MAX_ADAPTER_DESCRIPTION_LENGTH As Integer = 128
    Private Const MAX_ADAPTER_NAME_LENGTH As Integer = 256
    Private Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8
    Private Const DEFAULT_MINIMUM_ENTITIES As Integer = 32
    Private Const MAX_HOSTNAME_LEN As Integer = 128
    Private Const MAX_DOMAIN_NAME_LEN As Integer = 128
    Private Const MAX_SCOPE_ID_LEN As Integer = 256
    Private Const ERROR_BUFFER_OVERFLOW As Integer = 111
    Private Const MIB_IF_TYPE_OTHER As Integer = 1
    Private Const MIB_IF_TYPE_ETHERNET As Integer = 6
    Private Const MIB_IF_TYPE_TOKENRING As Integer = 9
    Private Const MIB_IF_TYPE_FDDI As Integer = 15
    Private Const MIB_IF_TYPE_PPP As Integer = 23
    Private Const MIB_IF_TYPE_LOOPBACK As Integer = 24
    Private Const MIB_IF_TYPE_SLIP As Integer = 28

    ''' <summary>
    ''' Called twice: first with a null buffer so the API writes the required byte count into
    ''' sizePointer, then again with a buffer of that size.
    ''' </summary>
    Private Declare Function GetAdaptersInfo Lib "IPHLPAPI.DLL" (adapterInfo As IntPtr, ByRef sizePointer As Integer) As Integer


    ''' <summary>
    ''' Returns the encoded mac addresses of all network
    ''' adapters. Note that for other than Ethernet cards, these addresses
    ''' may not have the same stability as ethernet or natively installed cards.
    ''' </summary>
    <SecuritySafeCritical()>
    Friend Function GetAdapterHashes(h As Hashtable) As String()

        Dim adStr As String

        ' The caller's table is emptied so it maps only the adapters found by this call, from
        ' hex address to encoded value.
        If Not (h Is Nothing) Then h.Clear()

        Dim bufferSize As Integer = 0
        Dim pStruct As IntPtr
        Dim ps As PermissionSet = Nothing
        Dim status As Integer

        ' Permissions are asserted only when the caller is this assembly; the matching
        ' RevertAssert runs only inside the buffer-overflow branch below.
        If Assembly.GetExecutingAssembly Is Assembly.GetCallingAssembly Then
            ps = New PermissionSet(PermissionState.None)
            ps.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
            ps.AddPermission(New ReflectionPermission(PermissionState.Unrestricted))
            ps.Assert()
        End If

        ' To optimize against handling linked list,
        ' allocate aggregate memory of all adapters and use to populate the names
        ' The way we read the completion status should ensure that the APP should
        ' not be vulnerable to an overflow issue

        status = GetAdaptersInfo(IntPtr.Zero, bufferSize)
        ' 111 is ERROR_BUFFER_OVERFLOW, the expected answer to the sizing call. Any other
        ' status, such as no adapters present, falls through to return Nothing.
        If status = ERROR_BUFFER_OVERFLOW Then ' buffer overflow.
            pStruct = Marshal.AllocCoTaskMem(bufferSize)

            ' Zeroize the allocated buffer -- also ensures termination
            For i As Integer = 0 To bufferSize - 1
                Marshal.WriteByte(pStruct, i, 0)
            Next

            Dim arr As New ArrayList
            ' If the adapter set changes between the two calls this can fail; then no entry is
            ' read and an empty array is returned.
            status = GetAdaptersInfo(pStruct, bufferSize)
            If status = 0 Then
                Dim thisp As IntPtr = pStruct
                Dim adapter As AdapterInfo

                ' Now populate the AdapterInfo structure and walk the linked list
                Do
                    ' PtrToStructure copies each entry into a managed AdapterInfo, but Next
                    ' still points into pStruct, so the walk must finish before the buffer is
                    ' freed.
                    adapter = DirectCast(Marshal.PtrToStructure(thisp, GetType(AdapterInfo)), AdapterInfo)

                    adStr = GetMacAddr(adapter, h)
                    If Not (adStr Is Nothing) Then arr.Add(adStr)
                    thisp = adapter.Next
                Loop While (thisp <> IntPtr.Zero)
            End If

            ' Freed only after the list walk, since every Next pointer lies inside this block.
            Marshal.FreeCoTaskMem(pStruct)

            If Not (ps Is Nothing) Then
                CodeAccessPermission.RevertAssert()
            End If

            If arr.Count >= 0 Then
                ' An empty array, not Nothing, means the sizing call succeeded but no
                ' Ethernet, token ring or FDDI adapter was found.
                Return DirectCast(arr.ToArray(GetType(String)), String())
            End If
        End If

        Return Nothing
    End Function

    Private Function GetMacAddr(ai As AdapterInfo, h As Hashtable) As String
        Dim b As New Text.StringBuilder
        Dim s As String

        Select Case ai.Type
            ' Only these media types contribute. PPP, loopback, SLIP and all other types
            ' return Nothing and are left out of the result.
            Case MIB_IF_TYPE_ETHERNET, MIB_IF_TYPE_TOKENRING, MIB_IF_TYPE_FDDI

                ' This should return 6, but it could be updated with time
                For i As Integer = 0 To ai.AddressLength - 1
                    b.Append(String.Format("{0:X2}", ai.Address(i)))
                Next
                s = Convert.ToBase64String(LicenseCrypto2.Sha256Hash(b.ToString, False))
                If Not (h Is Nothing) Then
                    ' The hex text is the key, so Hashtable.Add throws ArgumentException if
                    ' two adapters report the same address.
                    h.Add(b.ToString, s)
                End If
                Return s
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Field order and sizes follow IP_ADAPTER_INFO from the IP Helper API. Each IP address
    ''' list head is laid out inline as pointer, 16-character address, 16-character mask and
    ''' context. Reordering or resizing any field shifts every later field read by
    ''' PtrToStructure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Class AdapterInfo

        Public [Next] As IntPtr
        Public ComboIndex As Integer

        ''' <summary>
        ''' The +4 matches the extra bytes the native structure reserves after the name and the
        ''' description.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_ADAPTER_NAME_LENGTH + 4)> _
        Public AdapterName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_ADAPTER_DESCRIPTION_LENGTH + 4)> _
        Public Description As String

        Public AddressLength As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_ADAPTER_ADDRESS_LENGTH)> _
        Public Address As Byte() '[MAX_ADAPTER_ADDRESS_LENGTH];

        Public Index As Integer
        Public Type As Integer

        Public DhcpEnabled As Integer
        Public CurrentIpAddressIndex As Integer

        Public IpAddressListPtr As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public IpAddress As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public IpMask As String
        Public ContextId As Integer

        Public GatewayListPtr As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public GatewayAddress As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public GatewayMask As String
        Public HaveWins As Integer

        Public DhcpServerPtr As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public DhcpServerAddress As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public DhcpServerMask As String
        Public LeaseObtainedLow As Integer
        Public LeaseObtainedHigh As Integer

        Public PrimaryWinsPtr As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public PrimaryWinsAddress As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public PrimaryWinsMask As String
        Public SecondaryWinsPtrIndex As Integer

        Public SecondaryWinsPtr As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public SecondaryWinsAddress As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
        Public SecondaryWinsMask As String
        Public LeaseExpiresLow As Integer
        Public LeaseExpiresHigh As Integer
        Public Reserved As Integer
    End Class
End Class
