Imports System
Imports System.Text
Imports System.Collections
Imports System.Threading
Imports System.IO

#Region "Parsing Stream Reader"


''' <summary>
''' ParsingStream Reader reads from a Stream and parses the Stream into discrete messages grouped
''' by the IMessageParser interface. The message source can be used as a 
''' <code>
'''     While (GetWaitResult(dmsrc.MessageReadySignal,tim) = WaitResult.Success) 
'''        ' Read something from the ASCII string 'reader' in a separate thread
'''        Msg = dmsrc.RetrieveMessage()
'''     End While
''' </code>
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class ParsingStreamReader
    Inherits GenericMessageSourceBase

    ''' <summary>
    ''' Messages that have been processed and are ready for queueing.
    ''' </summary>
    Private que As Queue = New Queue

    ''' <summary>
    ''' The stream from which all data is read. 
    ''' </summary>
    Private m_baseStream As Stream

    Private m_Encoder As Encoding

    ''' <summary>
    ''' One decoder for the whole stream, so a character split across reads is kept whole.
    ''' </summary>
    Private decoder As Decoder

    Private m_parser As IMessageParser

    ''' <summary>
    ''' Size of each read. In ReadSingleChars mode it is also the number of single bytes
    ''' collected before decoding.
    ''' </summary>
    Private Const mem_blksize As Integer = 1024

    ''' <summary>
    ''' When the queue holds this many messages, reading pauses until RetrieveMessage drains it
    ''' below the limit.
    ''' </summary>
    Private msgqueuedepth As Integer = 128

    ''' <summary>
    ''' The array has mem_blksize + 1 elements because VB bounds are inclusive. Reads fill at
    ''' most mem_blksize bytes.
    ''' </summary>
    Private readbuffer(mem_blksize) As Byte

    ''' <summary>
    ''' One-byte target for reads in ReadSingleChars mode.
    ''' </summary>
    Private flushvariable(0) As Byte

    ''' <summary>
    ''' Unparsed characters left from the previous block, prepended before the next block is
    ''' decoded.
    ''' </summary>
    Private cachedstring As Char()

    Private streamFlags As ParsingStreamReaderFlags

    ''' <summary>
    ''' Set when queue becomes full of messages but more arrive. 
    ''' </summary>
    Private remainingbuffer As Boolean

    ''' <summary>
    ''' Number of bytes actually read in readbuffer. 
    ''' </summary>
    Private charsRead As Integer

    ''' <summary>
    ''' Used for ParsingStreamReader to detect a receive failure when the
    ''' underlying stream is not readable. 
    ''' </summary>
    Private brokentimer As Threading.Timer

    ''' <summary>
    ''' Pass it the stream you are reading and an encoding.
    ''' If encoding is Nothing UTF8Encoding is used
    ''' </summary>
    ''' <param name="BaseStream"></param>
    ''' <param name="Parser"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal BaseStream As Stream, ByVal Parser As IMessageParser)
        Me.New(BaseStream, New UTF8Encoding, Parser, ParsingStreamReaderFlags.None)
    End Sub

    ''' <summary>
    ''' Similar to New(ByVal o as stream, byval p as parser) except that the behaviour is modified by streamflags
    ''' </summary>
    ''' <param name="BaseStream"></param>
    ''' <param name="Parser"></param>
    ''' <param name="flags"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal BaseStream As Stream, ByVal Parser As IMessageParser, ByVal flags As ParsingStreamReaderFlags)
        Me.New(BaseStream, New UTF8Encoding, Parser, flags)
    End Sub

    ''' <summary>
    ''' Pass it the stream you are reading and an encoding. Use Ascii or UTF8 unless you need something more aggressive
    ''' Parser incorporates code to extract messages from an array of characters
    ''' </summary>
    ''' <param name="BaseStream"></param>
    ''' <param name="UseEncoder"></param>
    ''' <param name="Parser"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal BaseStream As Stream, ByVal UseEncoder As Encoding, ByVal Parser As IMessageParser)
        Me.New(BaseStream, UseEncoder, Parser, ParsingStreamReaderFlags.None)
    End Sub

    ''' <summary>
    ''' Pass it the stream you are reading and an encoding. Use Ascii or UTF8 unless you need something more aggressive
    ''' Parser incorporates code to extract messages from an array of characters,
    ''' Flags specifies that behaviour of ParsingStreamReader
    ''' </summary>
    ''' <param name="BaseStream"></param>
    ''' <param name="UseEncoder"></param>
    ''' <param name="Parser"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal BaseStream As Stream, ByVal UseEncoder As Encoding, ByVal Parser As IMessageParser, ByVal flags As ParsingStreamReaderFlags)

        ' Or evaluates both operands, and either being Nothing throws.
        If BaseStream Is Nothing Or Parser Is Nothing Then Throw New StateException("IllegalParameterValue")
        m_baseStream = BaseStream
        If UseEncoder Is Nothing Then UseEncoder = New UTF8Encoding
        m_Encoder = UseEncoder
        decoder = m_Encoder.GetDecoder()

        m_parser = Parser

        streamFlags = flags

        ' The timer is created disabled. BeginRead arms it for 200 ms on each single-byte
        ' read, so collected bytes are decoded after a pause without waiting for a full block.
        If streamFlags And ParsingStreamReaderFlags.ReadSingleChars Then
            ' Start brokentimer and check it on each callback inside the wait handle
            brokentimer = New Threading.Timer(AddressOf BrokenProc, Nothing, Timeout.Infinite, Timeout.Infinite)
        End If


        ' With RequireExplicitStart, no read starts until StartRead is called.
        If (flags And ParsingStreamReaderFlags.RequireExplicitStart) = 0 Then
            'Start asynchronous read process by initiating aysnchronous read
            BeginRead()
        End If

    End Sub

    ' Supports calls to callback, WaitProc and the end of the reads to convert the 
    ' Bytes read into strings in the queue 
    Private Sub ProcessBytes(ByVal Read As Integer)

        Dim charCount As Integer
        Dim charsout As Char()

        ' A zero count is the end-of-stream signal, sent through StopRead.
        If Read = 0 Then
            ' This is the last time ProcessBytes will be called.
            ' Assume that there are no more characters. 
            ' Hence the string is forced out of the queue.
            If Not cachedstring Is Nothing And ((streamFlags And ParsingStreamReaderFlags.QueueFinalChars) <> 0) Then
                que.Enqueue(New String(cachedstring))
            End If
            ' Nothing is queued as the end-of-stream marker, and readers receive it after the
            ' last message.
            que.Enqueue(Nothing)
        Else

            charCount = decoder.GetCharCount(readbuffer, 0, Read)
            Dim initlength As Integer

            If Not cachedstring Is Nothing Then
                initlength = cachedstring.Length
                ' For example, 3 cached characters plus 5 decoded ones give an array of 8,
                ' decoded into offset 3.
                ReDim charsout(charCount + initlength - 1)
                cachedstring.CopyTo(charsout, 0)
                cachedstring = Nothing
            Else
                ReDim charsout(charCount - 1)
                initlength = 0
            End If
            decoder.GetChars(readbuffer, 0, Read, charsout, initlength)

            ' Parse may shrink charsout or set it to Nothing. Whatever remains is cached for
            ' the next block.
            m_parser.Parse(que, charsout)

            If Not charsout Is Nothing AndAlso charsout.Length > 0 Then
                cachedstring = charsout
            End If
        End If

        ' The signal is only set here. RetrieveMessage resets it when the last item leaves.
        If que.Count > 0 Then SetExistingWaitHandle(True)

    End Sub

    Private Sub BrokenProc(ByVal o As Object)
        ' Takes the same lock as ReadProc and RetrieveMessage, so a timer flush cannot
        ' interleave with a read completion.
        SyncLock que
            If charsRead > 0 Then
                ProcessBytes(charsRead)
                ' Cleared after processing, so the same collected bytes are not decoded twice.
                charsRead = 0
            End If
        End SyncLock
    End Sub

    Private Sub ReadProc(ByVal o As IAsyncResult)

        Dim read As Integer

        SyncLock que


            Try

                read = m_baseStream.EndRead(o)

                ' Comparing the flags to Nothing compares them to zero. In ReadSingleChars
                ' mode each byte read is appended to readbuffer.
                If read = 1 And (Not ((streamFlags And ParsingStreamReaderFlags.ReadSingleChars) = Nothing)) Then
                    ' Using ReadSingleChars mode, the single character is actually a dummy
                    ' To detect the disappearance of the connection. 
                    readbuffer(charsRead) = flushvariable(0)
                    charsRead += 1
                    ' A full block is processed as one read and collection restarts at 0.
                    If charsRead = mem_blksize Then
                        read = charsRead
                        charsRead = 0
                    Else
                        ' Don't process or start reading, keep on reading characters until mem_blksize is met. 
                        BeginRead()
                        Exit Sub
                    End If
                End If

                If read > 0 Then
                    'Processes only the number of characters actually read, store the remaindec in ccached string
                    ProcessBytes(read)

                    ' Below the depth the next read starts at once. Otherwise remainingbuffer
                    ' records the paused loop for RetrieveMessage to resume.
                    If que.Count < msgqueuedepth Then
                        ' start another read immediately
                        BeginRead()
                    Else
                        remainingbuffer = True
                    End If

                Else
                    ' It might cause asynchronous deadlock if you Dispose of the stream within a EndRead. 
                    If (streamFlags And ParsingStreamReaderFlags.RequireExplicitStart) = 0 Then
                        ' End of stream. With RequireExplicitStart, StopRead is left to the
                        ' caller.
                        StopRead()
                    End If
                End If

            Catch ex As Exception
                ' Assume the DLLs are not loaded, and that the assembly is unloading.
                StopRead()
            End Try

        End SyncLock

    End Sub

    Public Sub StopRead()

        ' Under the lock that ReadProc, BrokenProc and RetrieveMessage take: queues the bytes
        ' still collected in ReadSingleChars mode, the final text and the end marker, then
        ' detaches the stream without closing it. RetrieveMessage does not restart reads once
        ' m_baseStream is Nothing.
        SyncLock que
            BrokenProc(Nothing)
            ProcessBytes(0)

            m_baseStream = Nothing
        End SyncLock

    End Sub

    Private Sub BeginRead()

        Try
            Dim read As IAsyncResult

            If (streamFlags And ParsingStreamReaderFlags.ReadSingleChars) Then
                read = m_baseStream.BeginRead(flushvariable, 0, 1, AddressOf ReadProc, Nothing)
                ' The flush timer is restarted on every single-byte read.
                brokentimer.Change(200, Timeout.Infinite)
            Else
                read = m_baseStream.BeginRead(readbuffer, 0, mem_blksize, AddressOf ReadProc, Nothing)
            End If
        Catch ex As Exception
            ' A failure to begin a read ends the stream the same way as end of data.
            StopRead()
        End Try

    End Sub

    Public Sub StartRead()
        ' Allowed only with RequireExplicitStart. Each call begins one read, and the loop then
        ' continues until the queue is full or the stream ends.
        If (streamFlags And ParsingStreamReaderFlags.RequireExplicitStart) = 0 Then
            ' StartRead can be used to Restart the async loop. However,
            ' If ParsingStream reader was started automaticaly, there isn't any
            ' need to call StartRead.
            Throw New StateException("CantCallStartRead")
        End If

        BeginRead()

    End Sub

    Public Property MaxInternalQueueSize() As Integer
        Get
            Return msgqueuedepth
        End Get
        Set(ByVal Value As Integer)
            ' Values below 32 throw StateException.
            If Value < 32 Then Throw New StateException("IllegalParameterValue")
            msgqueuedepth = Value
        End Set
    End Property

    Public Overrides ReadOnly Property MessageReady() As Boolean
        Get
            Return que.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Removes one item from the ReadParsingQueue
    ''' </summary>
    Public Overrides Function RetrieveMessage() As Object

        Dim retval As Object

        SyncLock que

            If que.Count > 0 Then
                ' Resumes a paused read loop once the queue is below the depth, before the
                ' item is removed.
                If que.Count < msgqueuedepth AndAlso Not m_baseStream Is Nothing AndAlso remainingbuffer Then
                    remainingbuffer = False
                    BeginRead()
                End If

                If que.Count = 1 Then
                    If m_baseStream Is Nothing AndAlso Not que.Peek Is Nothing Then
                        ' There will still be a message to read after retrieving the last message
                        ' Therefore ensure that the message ready is left false.
                        que.Enqueue(Nothing)
                    Else
                        ' The last item is leaving, so the signal is reset under the lock,
                        ' where ProcessBytes cannot set it concurrently.
                        SetExistingWaitHandle(False)
                    End If
                End If

                retval = que.Dequeue

            Else
                Return Nothing
            End If
        End SyncLock

        Return retval
    End Function


End Class
#End Region
