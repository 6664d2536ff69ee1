Imports System.Reflection

''' <summary>
''' Used as a base class for classes that support the ISystemIdentifier interface.
''' </summary>
Friend MustInherit Class IdentifierBase
    Implements ISystemIdentifier2

    ' provides a default string table based on value.
    Private _validators As Hashtable = Nothing

    ''' <summary>
    ''' Records a raw source value mapped to its hash. Nothing is stored while the table is
    ''' Nothing, and a raw value already present keeps its first hash; Hashtable.Add would
    ''' otherwise throw on the duplicate key.
    ''' </summary>
    Protected Sub AddValue(val As String, hash As String)
        If (_validators Is Nothing) Then
            Return
        End If
        If (_validators.ContainsKey(val)) Then
            Return
        End If
        _validators.Add(val, hash)
    End Sub

    ''' <summary>
    ''' Each Values getter calls this before adding, so the table holds only the latest reading
    ''' and no entries from earlier calls.
    ''' </summary>
    Protected Sub ClearValues()
        If (_validators IsNot Nothing) Then
            _validators.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Exposes the same table so the adapter fallback can fill it directly. It stays Nothing
    ''' until Validators has been read.
    ''' </summary>
    Protected ReadOnly Property ValueTable As Hashtable
        Get
            Return _validators
        End Get
    End Property

    ' Verifies that the property has not changed.
    Public Overridable ReadOnly Property Validators As System.Collections.IDictionary Implements ISystemIdentifier2.Validators
        Get
            ' The table must exist before Values runs, because AddValue ignores entries while
            ' it is Nothing. Values is called only to fill the table; the returned array is
            ' not needed here.
            If (_validators Is Nothing) Then
                _validators = New Hashtable
                Dim vals() As String = Values()
            End If
            Return _validators
        End Get
    End Property

    Public MustOverride ReadOnly Property Name As String Implements ISystemIdentifier.Name

    Public MustOverride ReadOnly Property Values As String() Implements ISystemIdentifier.Values


    ''' <summary>
    ''' Returns true if the current system matches one of the validators.
    ''' </summary>
    Public Shared Function MatchesStoredValue(ByVal dictser As String, ByVal storedHashes() As String) As Boolean
        ' The serialized dictionary holds raw values as keys and their Base64 SHA-256 hashes
        ' as entries.
        Dim dict As System.Collections.IDictionary = DictionarySerializer.Deserialize(dictser)

        Dim val As String

        ' A stored hash counts only when an entry carries it and rehashing that entry's key
        ' gives the same hash, so an entry whose value no longer fits its key never matches.
        ' An empty storedHashes array returns False.
        For Each val In storedHashes

            For Each de As DictionaryEntry In dict
                If de.Value.ToString = val Then

                    ' Only one check with no entropy
                    If Convert.ToBase64String(LicenseCrypto2.Sha256Hash(CStr(de.Key), False)) = val Then
                        Return True
                    End If

                End If
            Next

        Next

        Return False ' no match found

    End Function
End Class

''' <summary>
''' Class to provide the computer name as the system identifier.
''' </summary>
Friend Class MachineNameIdentifier
    Inherits IdentifierBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "MachineName"
        End Get
    End Property

    Public Overrides ReadOnly Property Values As String()
        Get
            Try
                Try
                    ' The assert may throw under some hosts. That failure is ignored and
                    ' reading the name is still attempted.
                    Dim perm As New Security.Permissions.EnvironmentPermission(Security.Permissions.PermissionState.Unrestricted)
                    perm.Assert()
                Catch ex As Exception
                End Try

                Dim machine As String = Environment.MachineName

                Dim result As Byte() = LicenseCrypto2.Sha256Hash(machine, False) ' This should not have too much entropy because the same name will work on multiple machines
                Dim rval As String = Convert.ToBase64String(result)

                ClearValues()
                AddValue(machine, rval)

                ' This is a single-element array. Any exception yields Nothing, not an empty
                ' array.
                Return New String() {rval}
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
End Class


''' <summary>
''' Returns the MAC addresses of the network interface without regard for whether the adapter is enabled.
''' </summary>
Friend Class NicMacIdentifier
    Inherits IdentifierBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "NICMAC"
        End Get
    End Property

    Public Overrides ReadOnly Property Values As String()
        <System.Security.SecuritySafeCritical()> _
        Get
            ' The assert is made only when the immediate caller is this assembly.
            If (Assembly.GetExecutingAssembly Is Assembly.GetCallingAssembly) Then
                Try ' Privileged, but in my own assembly. So I can do this.
                    Dim ps As New System.Security.PermissionSet(Security.Permissions.PermissionState.None)
                    ps.AddPermission(New System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode))
                    ps.AddPermission(New System.Security.Permissions.FileIOPermission(System.Security.Permissions.PermissionState.Unrestricted))
                    ps.Assert()
                Catch ex As Exception
                End Try
            End If

            ' Every interface is listed here, whether it is up or down.
            Dim interfaces() As Net.NetworkInformation.NetworkInterface = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            Dim proptext As New List(Of String)

            ClearValues()

            Try
                For Each netinter As Net.NetworkInformation.NetworkInterface In interfaces
                    Dim idtext As New System.Text.StringBuilder

                    ' Only use interfaces that are likely to be correct
                    ' Ethernet and wireless.
                    ' Perhaps not wireless. I can't check the SSID.

                    Select Case netinter.NetworkInterfaceType
                        ' The empty Case arms leave the Select just as Wireless80211 does, so
                        ' all five types are kept. Any other type, such as loopback or tunnel,
                        ' is skipped.
                        Case Net.NetworkInformation.NetworkInterfaceType.Ethernet
                        Case Net.NetworkInformation.NetworkInterfaceType.Fddi
                        Case Net.NetworkInformation.NetworkInterfaceType.TokenRing
                        Case Net.NetworkInformation.NetworkInterfaceType.GigabitEthernet
                        Case Net.NetworkInformation.NetworkInterfaceType.Wireless80211
                            ' ok
                        Case Else
                            Continue For
                    End Select

                    Dim physaddr As Net.NetworkInformation.PhysicalAddress = netinter.GetPhysicalAddress


                    ' The address is written as uppercase hex with no separators, e.g. bytes
                    ' 00 1A 2B become "001A2B". AdapterInfoReader uses the same form, so both
                    ' paths give the same hash for one address.
                    For Each by As Byte In physaddr.GetAddressBytes
                        idtext.Append(String.Format("{0:X2}", by))
                    Next

                    Dim result As Byte() = LicenseCrypto2.Sha256Hash(idtext.ToString, False)
                    Dim rval As String = Convert.ToBase64String(result)

                    proptext.Add(rval)
                    AddValue(idtext.ToString, rval)

                Next
                ' This may be an empty array when no interface qualifies. Only an exception
                ' leads to the fallback.
                Return proptext.ToArray()
            Catch ex As Exception
                ' Drop back on this method. Not general enough to destroy the app, though.
            End Try

            ' The fallback clears and refills the same table, so entries added before the
            ' exception are dropped.
            Dim adapterReader As New AdapterInfoReader
            Return adapterReader.GetMacAddresses(ValueTable)

        End Get
    End Property

End Class


''' <summary>
''' Returns the serial number of the BIOS. This is used to bind to just the motherboard. 
''' </summary>
Friend Class BiosSerialIdentifier
    Inherits IdentifierBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "BIOSSerial"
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

            ' Create WMI query object
            Dim searcher As New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_BIOS")

            'Set the timeout avoidance
            searcher.Options.Timeout = Management.ManagementOptions.InfiniteTimeout
            ' The call blocks until WMI has the full result instead of returning at once.
            searcher.Options.ReturnImmediately = False

            Dim enumBIOS As System.Management.ManagementObjectCollection = searcher.Get
            Dim mo As System.Management.ManagementObject = Nothing

            ' Only the first BIOS instance is used, because every path in the Try returns. A
            ' missing SerialNumber or any error gives Nothing.
            For Each mo In enumBIOS
                Try
                    Dim val As Object = mo("SerialNumber")

                    If (val IsNot Nothing) Then


                        Dim rval As String = Convert.ToBase64String(LicenseCrypto2.Sha256Hash(val.ToString, False))

                        ClearValues()
                        AddValue(val.ToString, rval)

                        Return New String() {rval}
                    Else
                        Return Nothing
                    End If

                Catch
                    Return Nothing
                Finally
                    ' Free resources
                    enumBIOS.Dispose()
                    searcher.Dispose()
                End Try
            Next

            Return Nothing
        End Get
    End Property

End Class
