''' <summary>
''' Contains information returned from a time server request
''' </summary>
<System.Security.SecuritySafeCritical()> _
Class TimeServerReply

    Public Sub New(ByVal result As String, ByVal rxtime As Date)
        _rxTime = rxtime
        _sResult = result
        _serverTime = ParseReturnData()
    End Sub

    Public ReadOnly Property ServerTime() As Date
        Get
            Return _serverTime
        End Get
    End Property

    ''' <summary>
    ''' Indicates the server's health marker - how close to synchronized it is
    ''' </summary>
    Public ReadOnly Property Stratum() As Integer
        Get
            Return _marker
        End Get
    End Property

    Public Function GetOffset() As TimeSpan
        Return TimeSpan.FromTicks(_rxTime.Ticks).Subtract(TimeSpan.FromTicks(_serverTime.Ticks))
    End Function

    Private _rxTime As Date
    Private _marker As Integer

    Private Shared reTimestamp As New System.Text.RegularExpressions.Regex("\d{5}\s(\d\d)-(\d\d)-(\d\d)\s(\d\d):(\d\d):(\d\d)\s\d\d\s\d\s(\d)")
    Private _sResult As String
    Private _serverTime As Date

    ''' <summary>
    ''' Parses the time the server returned and converts it to local time
    ''' </summary>
    ''' <returns>Local date and time</returns>
    Private Function ParseReturnData() As Date

        Dim parsedTime As Date


        Dim m As System.Text.RegularExpressions.Match = reTimestamp.Match(_sResult)

        parsedTime = New Date(2000 + CInt(m.Groups(1).Value), CInt(m.Groups(2).Value), _
            CInt(m.Groups(3).Value), CInt(m.Groups(4).Value), _
            CInt(m.Groups(5).Value), CInt(m.Groups(6).Value))

        ' Give back as local time
        parsedTime = parsedTime.ToLocalTime()

        _marker = CInt(m.Groups(7).Value)
        Return parsedTime

    End Function


    ' Returns the time as a string
    Public Overrides Function ToString() As String
        Return _serverTime.ToString()
    End Function

End Class


Class NetworkTimeClient
    ' Servers may run on a nonstandard port: don't support this yet.
    ' Daytime protocol servers, queried on TCP port 13
    Private Shared servers() As String = {"129.6.15.28", _
        "129.6.15.29", _
            "132.163.4.101", _
            "132.163.4.102", _
            "132.163.4.103", _
            "128.138.140.44", _
            "192.43.244.18", _
            "131.107.1.10", _
            "69.25.96.13", _
            "216.200.93.8", _
            "208.184.49.9", _
            "207.126.98.204", _
            "207.200.81.113", _
            "64.236.96.53"}

    Private Shared port As Integer = 13
    Private Shared serverEndPoints() As Net.IPEndPoint

    Shared Sub New()
        Dim tmp As Net.IPEndPoint
        Dim i, n, j As Integer

        n = servers.Length - 1

        ReDim serverEndPoints(n)

        For i = 0 To n
            serverEndPoints(i) = New Net.IPEndPoint(Net.IPAddress.Parse(servers(i)), port)
        Next

        ' Randomize the order
        Dim r As New Random
        For i = 0 To n
            j = r.Next(0, n)
            tmp = serverEndPoints(i)
            serverEndPoints(i) = serverEndPoints(j)
            serverEndPoints(j) = tmp
        Next

    End Sub

    ''' <summary>
    ''' Gets time from the first server that responds
    ''' </summary>
    ''' <returns>Current internet time</returns>
    ''' <param name="timeoutMS">number of milliseconds to wait</param>
    Public Function GetNetworkTime(ByVal timeoutMS As Integer) As Date

        Return GetNetworkTime(timeoutMS, 0)

    End Function


    ''' <summary>
    ''' Gets time from the first server that responds
    ''' </summary>
    ''' <returns>Current internet time</returns>
    ''' <param name="timeoutMS">number of milliseconds to wait</param>
    ''' <param name="maxServer">not used; at most five servers are asked</param>
    Public Function GetNetworkTime(ByVal timeoutMS As Integer, ByVal maxServer As Integer) As Date

        Dim ar As Collections.ArrayList
        Dim tsr As TimeServerReply

        Try
            ar = GatherResponses(timeoutMS, True, 5)
            tsr = CType(ar(0), TimeServerReply)
        Catch e As Exception
            Throw New ApplicationException("No time servers found")
        End Try

        Return tsr.ServerTime

    End Function


    ''' <summary>
    ''' Gets time from a small group of servers that are in synch
    ''' </summary>
    ''' <returns>Current internet time</returns>
    ''' <param name="timeoutMS">Timeout in milliseconds</param>
    ''' <param name="firstSynchedServer">stop asking for more time after one server marks itself as synched</param>
    ''' <param name="maxServer">Maximum # of servers to try for time</param>
    Private Function GatherResponses(ByVal timeoutMS As Integer, Optional ByVal firstSynchedServer As Boolean = True, Optional ByVal maxServer As Integer = 0) As Collections.ArrayList

        Dim i, s As Integer

        Dim arResults As New Collections.ArrayList


        s = serverEndPoints.Length - 1

        If maxServer > 0 AndAlso maxServer <= s Then
            s = maxServer - 1
        End If

        For i = 0 To s
            Dim tsr As TimeServerReply = SingleQuery(timeoutMS, serverEndPoints(i))

            If tsr IsNot Nothing Then
                If firstSynchedServer Then
                    If tsr.Stratum <= 1 Then
                        arResults.Add(tsr)
                        Return arResults
                    End If
                Else
                    arResults.Add(tsr)
                End If
            End If

        Next

        Return arResults

    End Function

    ''' <summary>
    ''' Query the server for the time
    ''' </summary>
    Private Function SingleQuery(ByVal timeoutMS As Integer, ByVal ep As Net.IPEndPoint) As TimeServerReply

        Dim resultTime As Date
        Dim ascii As New System.Text.ASCIIEncoding()
        Dim client As New TimedTcpClient
        Dim sb As New System.Text.StringBuilder

        Try
            client.ConnectTimeout = timeoutMS
            client.Connect(ep)
        Catch ex As Exception
            client.Close()
            Return Nothing
        End Try

        ' Be sure ample time after connection to get the time!
        client.ReceiveTimeout = timeoutMS

        Dim x As System.Net.Sockets.NetworkStream = client.GetStream

        If x.CanRead Then
            Try

                ' Read from the server until we get a * terminator
                Dim ch As Char
                Do
                    ch = Chr(x.ReadByte())
                    sb.Append(ch)

                Loop While ch <> "*"c

                resultTime = Now()
            Catch ex As Exception
            End Try
        End If


        x.Close()
        client.Close()

        ' No result is a no-pay
        If sb.Length = 0 OrElse resultTime = Nothing Then
            Return Nothing
        End If

        Return New TimeServerReply(sb.ToString, resultTime)

    End Function

End Class


''' <summary>
''' Attaches an async event that makes certain we don't hang
''' the application if the server is so busy that it won't complete
''' the response.
''' </summary>
<System.Security.SecuritySafeCritical()> _
Class TimedTcpClient
    Inherits Net.Sockets.TcpClient

    Private ar As IAsyncResult

    Friend ConnectTimeout As Integer = 150

    Public Sub New()

    End Sub

    <System.Security.SecuritySafeCritical()> _
    Public Overloads Sub Connect(ByVal ipe As Net.IPEndPoint)
        Try
            Dim sockper As New Net.SocketPermission(Net.NetworkAccess.Connect, Net.TransportType.Tcp, "*.*.*.*", 13)
            sockper.Assert()
        Catch ex As Exception
        End Try

        ar = Client.BeginConnect(ipe, AddressOf OnEndConnect, Nothing)
        ar.AsyncWaitHandle.WaitOne(ConnectTimeout, False)
        If Client.Connected = False Then
            Throw New ApplicationException("Unable to connect")
        End If
    End Sub

    ' Completes the asynchronous connect; failures are ignored
    Private Sub OnEndConnect(ByVal ar As IAsyncResult)
        Try
            Client.EndConnect(ar)
        Catch e As Exception
        End Try
    End Sub

End Class
