Imports System.Net
Imports Ralnorix.Dls.Interfaces40


''' <summary>
''' Filters to one or more IP addresses or an IP range
''' </summary>
''' <remarks>
''' The IpFilter class determines whether an IP Address falls within a selected range.
''' So, for example, the user can restrict access to the local machine by initializing IpFilter
''' with the single string "127.0.0.1", or run it within an internal company network by using
''' the string "10.0.0.0-10.255.255.255,192.168.0.0-192.168.255.255".
''' </remarks>
Friend Class IpFilter

	Private m_IPFilters As ArrayList
	Private Shared m_Loopback As IPAddress = IPAddress.Loopback

	'Define the various filters. Can be a single IP address or a complete string
	Public Sub New(ByVal IPFilters As String)
		m_IPFilters = New ArrayList()

		' A Nothing or empty filter string leaves no ranges, so every address is then refused.
		If IPFilters = "" Then Exit Sub

		' Commas and semicolons both separate entries; a dash inside an entry separates the two
		' ends of a range.
		Dim ipFilterList As String() = IPFilters.Split(New Char() {","c, ";"c})

		' One bad entry stops parsing of the rest, but ranges already added stay in force.
		Try
			For Each ipFilter As String In ipFilterList
				Dim addr1 As IPAddress
				Dim addr2 As IPAddress = Nothing

				Dim minMaxParts As String() = ipFilter.Split(New Char() {"-"c})

				' An entry with more than one dash is reported, then treated as the single address
				' before the first dash.
				If minMaxParts.Length > 2 Then
					ServiceSupport.ReportError("InvalidIpRange - " & ipFilter, Diagnostics.TraceLevel.Warning)
				End If

				' parse from the first string
				addr1 = IPAddress.Parse(minMaxParts(0).Trim())

				' parse the ending string only if it's included, if not use the first one
				If minMaxParts.Length = 2 Then
					addr2 = IPAddress.Parse(minMaxParts(1).Trim())
				Else
					addr2 = addr1
				End If

				' and add it to the list of ranges
				m_IPFilters.Add(New IpRange(addr1, addr2))

			Next
		Catch ex As Exception
			ServiceSupport.ReportError("InvalidIpRange - " & IPFilters, ex, Diagnostics.TraceLevel.Error)
		End Try
	End Sub

	Public Function IsAllowed(ByVal RemoteAddr As IPAddress) As Boolean
		Try
			Dim remote As Byte() = GetAddressBytes(RemoteAddr)

			Dim lowerInRange As Boolean = False ' We use these booleans to find out if the lower bytes are in the range
			Dim upperInRange As Boolean = False ' and if the bigger bytes are as well

			' now we are going to test are remote address is in any of the given ranges
			' so cycle through each range to match
			For Each cr As IpRange In m_IPFilters
				If cr.StartBytes.Length <> remote.Length Then Continue For
				'Loop through the 4 bytes of the Ipv4 or the 16 bytes of the Ipv6
				For i As Integer = 0 To cr.StartBytes.Length - 1

					lowerInRange = True
					If remote(i) < cr.StartBytes(i) Then
						lowerInRange = False
						Exit For
					ElseIf remote(i) > cr.StartBytes(i) Then
						Exit For
					End If
				Next

				If lowerInRange Then
					'Loop through the 4 bytes of the Ipv4 or the 16 bytes of the Ipv6
					For i As Integer = 0 To cr.EndBytes.Length - 1
						upperInRange = True
						If remote(i) > cr.EndBytes(i) Then
							upperInRange = False
							Exit For
						ElseIf remote(i) < cr.EndBytes(i) Then
							Exit For
						End If
					Next
				End If

				If lowerInRange AndAlso upperInRange Then
					Return True
				End If

			Next
			Return False
		Catch
			Return False
		End Try
	End Function

	Public Function IsAllowed(ByVal RemoteAddr As String) As Boolean
		If RemoteAddr Is Nothing Then
			Return False
		End If
		' A malformed string makes IPAddress.Parse throw here rather than return False.
		Return IsAllowed(IPAddress.Parse(RemoteAddr.Trim()))
	End Function

	Private Shared Function GetAddressBytes(ByVal address As IPAddress) As Byte()
		Return address.GetAddressBytes()
	End Function

	Private Class IpRange
		Public StartBytes As Byte()
		Public EndBytes As Byte()

		Public Sub New(ByVal start As IPAddress, ByVal [end] As IPAddress)
			StartBytes = GetAddressBytes(start)

			If [end] IsNot Nothing Then
				' Mixed families throw; the constructor's handler reports it and skips the
				' remaining entries.
				If start.AddressFamily <> [end].AddressFamily Then
					Throw New System.Exception("Start and end of IP Filter range must be the same IP Family (i.e. unable to mix ipV4 and ipV6 in a single filter)")
				End If

				EndBytes = GetAddressBytes([end])
			End If
		End Sub
	End Class
End Class
