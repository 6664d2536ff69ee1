Imports System.Web

Imports Ralnorix.Dls
Imports System.Text.RegularExpressions
Imports System.IO

''' <summary>
''' Verify the the HTTP Host matches a domain
''' </summary>
Public Class domainidentifier
    Implements ISystemIdentifier2


    Private m_request As HttpRequest
    Private m_validators As New Hashtable

    ''' <summary>
    ''' Creates a new DomainIdentifier. Use GetSystemIdentifierArray to create an instance.
    ''' </summary>
    ''' <param name="req">HTTP request object</param>
    Private Sub New(req As HttpRequest)
        m_request = req
    End Sub

    Public ReadOnly Property Name() As String Implements ISystemIdentifier2.Name
        Get
            Return "DLS_domaininfo2"
        End Get
    End Property

    Public ReadOnly Property Values() As String() Implements ISystemIdentifier2.Values
        Get
            If m_request Is Nothing Then Return Nothing
            Dim result As String()

            ReDim result(0)
            Dim stringtohash As String
            'Stringtohash includes some machine info plus any application suffix
            'so other applications on this domain but a different path will be different.
            stringtohash = Domainhost(m_request) + m_request.ApplicationPath

            'Take MD5 hash of machine info and use first part. 
            result(0) = Convert.ToBase64String(CryptoHelper.DoMd5Hash(stringtohash.ToLower, True))
            m_validators.Clear()
            'This identifier only has a validator in dynamic mode because it needs the applicationpath
            m_validators.Add(stringtohash, result(0))
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Returns an array 
    ''' containing one initialized instance of this object
    ''' </summary>
    ''' <remarks>Used to create the System Identifier array</remarks>
    Public Shared Function GetSystemIdentifierArray(req As HttpRequest) As ISystemIdentifier2()
        Dim result(0) As ISystemIdentifier2
        result(0) = New domainidentifier(req)
        Return result
    End Function

    Public ReadOnly Property Validators As System.Collections.IDictionary Implements ISystemIdentifier2.Validators
        Get
            Return m_validators
        End Get
    End Property

    ''' <summary>
    ''' Return a DNS style machine name based on this servers perspective of the request.
    ''' </summary>
    ''' <param name="req">HTTPRequest code</param>
    ''' <returns>Fully qualifid machine name by which domain was accessed or "" if it
    ''' could not determine the name by which the user accessed this server.</returns>
    Private Shared Function Domainhost(req As HttpRequest) As String


        If req Is Nothing Then
            Return "" 'No request information? No access!
        End If

        Dim result As String = ""
        '1. Try to get the original requested machine. i.e. the DNS name used to access
        'the site without any internal forwarding.
        If Not req.ServerVariables("HTTP_X_FORWARDED_HOST") Is Nothing Then
            result = req.ServerVariables("HTTP_X_FORWARDED_HOST")
        End If

        'If there is no X_Forwarded_Host then try the host header.

        '2. The host_name tried the actual DNS machine name. This may be an alias so we use the HTTP Host header sent by 
        ' the client
        If (result = "") Then
            If Not req.Headers.Item("Host") Is Nothing Then
                result = req.Headers.Item("Host")
            End If
        End If

        '2.5 if there isn't a host header (HTTP/1.0 or else a system with it turned off), we'll try the environment 
        '   variable HTTP_HOST. Internet Information Server appears to set this even if the header isn't sent
        If (result = "") Then
            If Not req.ServerVariables("HTTP_HOST") Is Nothing Then
                result = req.ServerVariables("HTTP_HOST")
            End If
        End If

        '3. Finally fall back to the host of the request URL
        If (result = "") Then
            'If it is not sent, use this machine name.
            result = req.Url.Host
        End If


        If result = "" Then
            'No host header and not http
            Return ""
        End If

        If result.Contains(":") Then
            'Host header can optionally include the port. 80 isn't needed and would confuse the
            'domain identifier. Any other port is explicitly set and should be kept
            If result.Trim.EndsWith(":80") OrElse result.Trim.EndsWith(":443") OrElse result.StartsWith("localhost:") Then
                result = result.Substring(0, result.IndexOf(":"))
            End If
        End If

        Return result.ToLower

    End Function

    ''' <summary>
    ''' Reports if this request appears to come from the server itself.
    ''' </summary>
    ''' <returns>True if accessed from the server</returns>
    Public Shared Function IsLocal(req As System.Web.HttpRequest) As Boolean
        Dim domain As String = Domainhost(req)
        If domain = "" Then Return True 'No host header, no need for domain validation.
        ' The connecting address must be local, and so must every address a forwarding
        ' proxy reports for the original client.
        If Not IsLocalAddress(req.UserHostAddress, req) Then Return False
        Dim forwardedFor As String = req.ServerVariables("HTTP_X_FORWARDED_FOR")
        If Not forwardedFor Is Nothing Then
            For Each forwardedAddress As String In forwardedFor.Split(","c)
                If Not IsLocalAddress(forwardedAddress.Trim, req) Then Return False
            Next
        End If
        Return True
    End Function

    Private Shared Function IsLocalAddress(address As String, req As HttpRequest) As Boolean
        If String.IsNullOrEmpty(address) Then Return False
        Return address = "127.0.0.1" OrElse address = "::1" OrElse _
             address = req.ServerVariables("LOCAL_ADDR")
    End Function

    ''' <summary>
    ''' Convert a basename into a complete file name for a domainidentifier2 query.
    ''' </summary>
    ''' <param name="req">Web request which needs to be tansformed</param>
    ''' <param name="basename">Basename original</param>
    ''' <returns>Filename to use in request for this machine.</returns>
    Public Shared Function DomainToDlscName(req As HttpRequest, ByVal basename As String) As String
        If req Is Nothing Then Return Nothing
        If basename.EndsWith(".dlsc") Then
            basename = basename.Substring(0, basename.Length - 5)
        End If

        ' If the request is local, then of course the IP address is local so don't even
        '   look at the HTTP Host header.
        If IsLocal(req) Then
            Return basename + ".dlsc"
        End If

        Dim domainsystem As String = Domainhost(req) + "_" + req.ApplicationPath
        domainsystem = Regex.Replace(domainsystem, "[\\\% /\:]", "_").ToLower
        Return basename + "_" + domainsystem + ".dlsc"
    End Function

    ''' <summary>
    ''' Return the path 
    ''' </summary>
    ''' <param name="basename">Base path name</param>
    Public Shared Function DlscPathToTry(basename As String) As String
        If System.IO.File.Exists(basename) Then Return basename

        'Looks for path*.*\extension
        Dim directoryName As String = Path.GetDirectoryName(basename)
        Dim filename As String = Path.GetFileNameWithoutExtension(basename)
        Dim f As String()
        f = Directory.GetFiles(directoryName, filename + "*.dlsc")
        If Not f Is Nothing AndAlso f.Length > 0 Then
            Return f(0)
        End If

        Return basename
    End Function

End Class

''' <summary>
''' Checks if the domain in the system identifiers match.
''' </summary>
Public Class DomainSystemMatch
    Implements ISystemMatch2

    Private Function CheckMatch(ByVal Identifiers() As SystemIdentifierInfo, _
        ByVal ExistingEntries() As SystemIdentifierInfo, _
        ByVal DefaultImplementations As IDefaultSystemMatchers, _
        ByVal MatchSource As DataEntryTypes, ByVal DemoMatch As Boolean) As Boolean

        'Domain handling scenarios

        Dim DnsNameOnRegistry As Integer = -1
        Dim DnsNameOnChallenge As Integer = -1

        'Find what we want
        For n As Integer = 0 To Identifiers.Length - 1
            If Identifiers(n).Name = "DLS_domaininfo2" Then
                DnsNameOnRegistry = n
            End If
        Next

        For n As Integer = 0 To ExistingEntries.Length - 1
            If ExistingEntries(n).Name = "DLS_domaininfo2" Then
                DnsNameOnChallenge = n
            End If
        Next


        If (DnsNameOnChallenge >= 0) AndAlso (DnsNameOnRegistry >= 0) Then
            'Handles the easy case where we have a name on the challenge and
            'a name on the registration

            If Identifiers(DnsNameOnRegistry).Value = ExistingEntries(DnsNameOnChallenge).Value Then
                Return True 'Match names, we're good on DNS
            Else
                Return False 'Names don't match clearly we don't like this
            End If

        ElseIf (DnsNameOnRegistry >= 0) AndAlso (DnsNameOnChallenge < 0) Then
            Return False 'Our registration name but coming with no name in the challenge - that's bad
        ElseIf (DnsNameOnRegistry < 0) AndAlso (DnsNameOnChallenge >= 0) Then
            'We have a name on the challenge but not on the registration
            If MatchSource = DataEntryTypes.SystemData Then
                'We're just checking if box "A" has the match to the registration 
                'via System/Cloud. We're okay with this, just ignore the domain
                If ExistingEntries.Length = 1 Then
                    Return False 'Nothing besides the domain name to match on
                End If
                'We can do a new match with a section which excludes the domain
                Dim l As New List(Of SystemIdentifierInfo)
                For i As Integer = 0 To ExistingEntries.Length - 1
                    If (i <> DnsNameOnChallenge) Then
                        l.Add(ExistingEntries(i))
                    End If
                Next
                If DemoMatch Then
                    Return DefaultImplementations.DefaultDemoMatch(Identifiers, l.ToArray)
                Else
                    Return DefaultImplementations.DefaultInstallationMatch(Identifiers, l.ToArray)
                End If
            Else
                'Any other source provides a DNS name that isn't registered. That's bad so reject it.
                Return False
            End If
        Else
            'Both are missing. Just go on and let default processing handle the remaining IDs.
            If DemoMatch Then
                Return DefaultImplementations.DefaultDemoMatch(Identifiers, ExistingEntries)
            Else
                Return DefaultImplementations.DefaultInstallationMatch(Identifiers, ExistingEntries)
            End If

        End If

    End Function

    ''' <summary>
    '''  Check to see if the system identifier info appears to match.
    ''' </summary>
    ''' <param name="Identifiers">The system identifiers from the current attempted match</param>
    ''' <param name="ExistingEntries">The system identifiers registered for this code</param>
    ''' <param name="DefaultImplementations">Default system matcher providing the default
    '''  implementation of default system matching. </param>
    ''' <returns>True to indicate a match False in most cases indicate no match.</returns>
    Public Function CheckDemoMatch(Identifiers() As Dls.SystemIdentifierInfo, _
                                   ExistingEntries() As Dls.SystemIdentifierInfo, _
                                   DefaultImplementations As Dls.IDefaultSystemMatchers, _
                                   MatchSource As Dls.DataEntryTypes) As Boolean Implements Dls.ISystemMatch2.CheckDemoMatch
        Trace.WriteLine("DomainDemoMatch reached")
        Return CheckMatch(Identifiers, ExistingEntries, DefaultImplementations, MatchSource, True)
    End Function

    Public Function CheckInstallationMatch(Identifiers() As SystemIdentifierInfo, _
                                          ExistingEntries() As SystemIdentifierInfo, _
                                          DefaultImplementations As IDefaultSystemMatchers, _
                                          MatchSource As DataEntryTypes) As Boolean Implements ISystemMatch2.CheckInstallationMatch
        Trace.WriteLine("DomainInstallationMatch reached")
        Return CheckMatch(Identifiers, ExistingEntries, DefaultImplementations, MatchSource, False)
    End Function
End Class
