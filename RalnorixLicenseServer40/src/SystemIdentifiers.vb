Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Security
Imports System.Security.Permissions
Imports System.Text
Imports Ralnorix.Dls.Interfaces40

''' <summary>
''' Each identifier returns base64 hashed values from Values and, once Validators has been read,
''' keeps a table from each plain value to its hashed form.
''' </summary>
Friend MustInherit Class SystemIdentifierBase
    Implements ISystemIdentifier2


    ''' <summary>
    ''' Holds each identifer which may be acceptable for a specific DLS specified hint.
    ''' </summary>
    ''' <remarks></remarks>
    Private mHash As Hashtable

    Public MustOverride ReadOnly Property Name() As String Implements ISystemIdentifier2.Name

    ''' <summary>
    ''' Returns values to be sent to the license server in reverse order of acceptability. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' The value returned to the user will be the first acceptable at the validating server. If an item
    ''' of specific hardware (such as the MAC) requires encryption in the DLS server license itself,
    ''' it can be specified in both hashed and unhashed form, allowing a user who encrypts initially
    ''' or enters the value from the selection list to succeed in licensing.
    ''' </remarks>
    Public MustOverride ReadOnly Property Values() As String() Implements ISystemIdentifier2.Values

    ''' <summary>
    '''  Add a single item to the list of acceptable values
    ''' </summary>
    ''' <param name="Decrypted"></param>
    ''' <param name="Encrypted"></param>
    ''' <remarks></remarks>
    Protected Sub AddValue(ByVal Decrypted As String, ByVal Encrypted As String)
        ' Until Validators has created the table, values are not recorded; for a repeated plain
        ' value the first hashed form is kept.
        If mHash Is Nothing Then Return     ' object generation
        If mHash.ContainsKey(Decrypted) Then Return 'Already present
        mHash.Add(Decrypted, Encrypted)
    End Sub

    ''' <summary>
    ''' Clear the list of acceptable values 
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub ClearValues()
        If mHash IsNot Nothing Then
            mHash.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Provide access to validators for other instances or extensions of this object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property Cache() As Hashtable
        Get
            Return mHash
        End Get
    End Property

    ''' <summary>
    '''  Detects when the server passes out the Hint intended for this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Validators() As IDictionary Implements ISystemIdentifier2.Validators
        Get
            ' The table must exist before Values is read, because AddValue ignores calls while it
            ' is Nothing; v is read only for that side effect.
            If mHash Is Nothing Then        'Typically in non-editing case where hints are rarely needed
                mHash = New Hashtable       'Use values derived from license server
                Dim v As String() = Values  'Initialize Validators
            End If
            Return mHash
        End Get
    End Property

    ''' <summary>
    ''' Determines whether any of the given values is found in the serialized validator list.
    ''' </summary>
    Public Shared Function ContainsAnyValue(ByVal serialized As String, ByVal values As String()) As Boolean
        ' An entry matches only if its stored value equals the given value and is also the base64
        ' hash of its own key, so an entry whose key and value disagree never matches. An empty
        ' values array gives False.
        Dim validators As IDictionary = DictionarySerializer.Deserialize(serialized)
        For Each value As String In values
            For Each entry As DictionaryEntry In validators
                If entry.Value.ToString() = value AndAlso Convert.ToBase64String(LicenseCrypto2.Sha256Hash(CStr(entry.Key), False)) = value Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

End Class

Friend Class MachineNameIdentifier
    Inherits SystemIdentifierBase

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "MachineName"
        End Get
    End Property

    ''' <summary>
    ''' Returns the machine name in encrypted form 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' In some situations (running as a service as SYSTEM) the machine name function
    ''' can return an empty string.</remarks>
    Public Overrides ReadOnly Property Values() As String()
        Get
            ' Any failure yields Nothing rather than an exception.
            Try
                Try
                    ' A failed assert is ignored; if reading the name then fails, the outer
                    ' handler returns Nothing.
                    Dim perm As New EnvironmentPermission(PermissionState.Unrestricted)
                    perm.Assert()
                Catch ex As Exception
                End Try

                Dim machname As String = System.Environment.MachineName
                ' ContainsAnyValue recomputes this with the same call and second argument; both
                ' must stay in step or no stored value will match.
                Dim md() As Byte = LicenseCrypto2.Sha256Hash(machname, False)
                Dim smd As String = Convert.ToBase64String(md)
                ' Clearing first leaves only the current name in the table.
                ClearValues()
                AddValue(machname, smd)
                Dim res(0) As String
                res(0) = smd
                Return res
            Catch
                Return Nothing
            End Try
        End Get
    End Property
End Class


' Standard System.NET.NetworkInformation version, very likely wrong in VM
Friend Class NicMacIdentifier
    Inherits SystemIdentifierBase

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "NICMAC"
        End Get
    End Property


    ''' <summary>
    ''' Used only as a lock object shared by every instance.
    ''' </summary>
    Private Shared SyncRoot As New System.Text.StringBuilder()

    Private Shared _cachedResult As List(Of String)

    Private Shared _cacheGetTime As DateTime

    ''' <summary>
    ''' Returns the MAC addresses of all physical network interfaces
    ''' encrypted as a string.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This uses the .net 2 System.Net.NetworkInformation</remarks>
    Public Overrides ReadOnly Property Values() As String()
        <SecuritySafeCriticalAttribute()> _
        Get
            ' This code is deliberately singletonish because the function
            ' is relatively expensive but also likely to be used with the same
            ' result many times in a licensing context. Also, the locks should protect against
            ' unexpected security exceptions due to strong named assemblies in .NET 4 changes
            SyncLock SyncRoot
                ' The result is shared by all instances for five minutes. A cache hit returns
                ' before ClearValues and AddValue, so it is taken only while this instance keeps
                ' no validator table (Cache), which it would leave empty.
                ' ToArray hands out a copy, so callers cannot change the cache.
                If _cachedResult IsNot Nothing AndAlso Cache Is Nothing AndAlso Now.Subtract(_cacheGetTime).TotalMinutes < 5 Then
                    Return _cachedResult.ToArray()
                End If

                ' Permissions are asserted only when the caller is this same assembly; a failed
                ' assert is ignored.
                If System.Reflection.Assembly.GetExecutingAssembly() Is System.Reflection.Assembly.GetCallingAssembly() Then
                    Try
                        Dim pset As PermissionSet = New PermissionSet(PermissionState.None)
                        Dim perm As New SecurityPermission(SecurityPermissionFlag.UnmanagedCode)
                        pset.AddPermission(perm)
                        Dim fperm As New FileIOPermission(PermissionState.Unrestricted)
                        pset.AddPermission(fperm)
                        pset.Assert()
                    Catch ex As Exception
                    End Try
                End If


                Dim interfaces As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
                Dim macAddresses As New List(Of String)()
                ClearValues()

                Try
                    For Each adapter As NetworkInterface In interfaces
                        Dim sb As New StringBuilder()
                        'Select only ethernet, fddi, token ring, gigabit or wifi interfaces
                        If adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse adapter.NetworkInterfaceType = NetworkInterfaceType.Fddi OrElse adapter.NetworkInterfaceType = NetworkInterfaceType.TokenRing OrElse adapter.NetworkInterfaceType = NetworkInterfaceType.GigabitEthernet OrElse adapter.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then
                            Dim temp As PhysicalAddress = adapter.GetPhysicalAddress()
                            For Each b As Byte In temp.GetAddressBytes()
                                ' Uppercase hex pairs with no separators, e.g. bytes 00 1A 2B give
                                ' "001A2B"; this string is the plain-form key.
                                sb.Append(String.Format("{0:X2}", b))
                            Next

                            ' The License server's other components typically accept values in base 64 format
                            Dim smd As String = Convert.ToBase64String(LicenseCrypto2.Sha256Hash(sb.ToString(), False))
                            macAddresses.Add(smd)
                            AddValue(sb.ToString(), smd)

                        End If
                    Next
                    _cachedResult = New List(Of String)(macAddresses)
                    _cacheGetTime = Now
                    ' With no matching adapter this is an empty array, not Nothing, and it is
                    ' cached like any other result.
                    Return macAddresses.ToArray()
                Catch ex As Exception
                End Try

                ' Reached only if the loop above threw; the cache is refreshed with whatever this
                ' path returns.
                Dim sd As New NetworkAdapters()
                ' Cache is this instance's table, which is Nothing until Validators has been read.
                Dim strval As String() = sd.GetAdapterHashes(Cache)
                _cachedResult = New List(Of String)(strval)
                _cacheGetTime = Now
                Return strval
            End SyncLock
        End Get
    End Property
End Class

' Get serial number from BIOS as reported by WMI
Friend Class BiosSerialIdentifier
    Inherits SystemIdentifierBase

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "BIOSSerial"
        End Get
    End Property

    Public Overrides ReadOnly Property Values() As String()
        <SecuritySafeCriticalAttribute()> _
        Get
            If System.Reflection.Assembly.GetExecutingAssembly() Is System.Reflection.Assembly.GetCallingAssembly() Then
                Try
                    Dim pset As PermissionSet = New PermissionSet(PermissionState.None)
                    Dim perm As New SecurityPermission(SecurityPermissionFlag.UnmanagedCode)
                    pset.AddPermission(perm)
                    Dim fperm As New FileIOPermission(PermissionState.Unrestricted)
                    pset.AddPermission(fperm)
                    pset.Assert()
                Catch ex As Exception
                End Try
            End If


            Dim oMs As New ManagementObjectSearcher("SELECT * FROM Win32_BIOS")
            ' Blocks until WMI answers; there is no time limit.
            oMs.Options.Timeout = ManagementOptions.InfiniteTimeout
            oMs.Options.ReturnImmediately = False
            Dim manOC As ManagementObjectCollection = oMs.Get()
            Dim man As ManagementObject = Nothing


            ' Only the first BIOS object is used: every path through the body returns, and Finally
            ' disposes the collection and searcher.
            For Each man In manOC
                Try
                    Dim oval As Object = man("SerialNumber")
                    If oval IsNot Nothing Then
                        Dim td As Byte() = LicenseCrypto2.Sha256Hash(oval.ToString(), False)
                        Dim sd As String = Convert.ToBase64String(td)
                        ClearValues()
                        AddValue(oval.ToString(), sd)
                        Dim res(0) As String
                        res(0) = sd
                        Return res
                    End If
                    ' A null serial gives Nothing.
                    Return Nothing
                Catch
                    Return Nothing
                Finally
                    manOC.Dispose()
                    oMs.Dispose()
                End Try
            Next
            ' No Win32_BIOS instance gives Nothing.
            manOC.Dispose()
            oMs.Dispose()
            Return Nothing
        End Get
    End Property
End Class

' Get volume ID of a root drive 
Friend Class RootVolumeIdentifier
    Inherits SystemIdentifierBase

    ''' <summary>
    ''' Only the serial-number output lpVolumeSerialNumber is used; the buffers and sizes are passed as 0.
    ''' </summary>
    Private Declare Auto Function GetVolumeInformation Lib "kernel32" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As Integer, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByVal lpMaximumComponentLength As Integer, ByVal lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As Integer, ByVal nFileSystemNameSize As Integer) As Integer

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "RootVolumeID"
        End Get
    End Property

    Public Overrides ReadOnly Property Values() As String()
        <SecuritySafeCriticalAttribute()> _
        Get
            If System.Reflection.Assembly.GetExecutingAssembly() Is System.Reflection.Assembly.GetCallingAssembly() Then
                Try
                    Dim pset As PermissionSet = New PermissionSet(PermissionState.None)
                    Dim perm As New SecurityPermission(SecurityPermissionFlag.UnmanagedCode)
                    pset.AddPermission(perm)
                    Dim fperm As New FileIOPermission(PermissionState.Unrestricted)
                    pset.AddPermission(fperm)
                    pset.Assert()
                Catch ex As Exception
                End Try
            End If

            ' Root of the drive holding the system directory, e.g. "C:\" for
            ' "C:\Windows\system32".
            Dim strName As String = System.IO.Directory.GetDirectoryRoot(System.Environment.SystemDirectory)
            Dim serNum As Integer
            ' A nonzero return means success; on failure Nothing is returned, not an empty array.
            If GetVolumeInformation(strName, 0, 0, serNum, 0, 0, 0, 0) <> 0 Then
                ' Hex prints the Integer without leading zeros and negative serials as two's
                ' complement: &H0012ABCD gives "12ABCD", -1 gives "FFFFFFFF".
                Dim strID As String = Hex(serNum)
                Dim bR As Byte() = LicenseCrypto2.Sha256Hash(strID, False)
                Dim strRes As String = Convert.ToBase64String(bR)

                ClearValues()
                AddValue(strID, strRes)
                Dim res(0) As String
                res(0) = strRes
                Return res
            Else
                Return Nothing
            End If
        End Get
    End Property

End Class
