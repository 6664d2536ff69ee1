Imports System
Imports System.IO
Imports System.Threading
Imports System.Text

#Region "QueuedStream"

' QueuedStream makes up for the lack of queuing I/O stream by providing an infinite memory buffer on
' which you can perform operations of a standard stream. This is useful for code that 
' needs to respond to remote clients (for example) without slowing them down. The stream supports
' an indefinite length queue of bytes. The class is based on a MemoryStream.
'
'     To use this class, use it as you would MemoryStream or any other stream works.
'     The only different is that there is no support for the position, seek or setlength
'     functions. Also  reading from the stream will block until there is one byte 
' available. 

Public Class QueuedStream
    Inherits Stream

    ''' <summary>
    ''' Holds only unread bytes. After a partial read, the remainder is copied into a new stream
    ''' that starts at 0.
    ''' </summary>
    Private ms As System.IO.MemoryStream = New System.IO.MemoryStream
    ''' <summary>
    ''' Signalled while data is available or after Close. Readers and WaitProc threads block on
    ''' it.
    ''' </summary>
    Private msready As Threading.ManualResetEvent = New ManualResetEvent(False)

    Private m_isClosed As Boolean

    ''' <summary>
    ''' Lock object used to synchronize access to the underlying memory stream.
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_syncroot As New StringBuilder

    ''' <summary>
    ''' Internally used by the queued stream and exposed so that it can be used as a 
    ''' lock target.
    ''' </summary>
    '''
    ReadOnly Property SyncRoot() As Object
        Get
            Return m_syncroot
        End Get
    End Property

    ''' <summary>
    ''' Used to indicate that the underlying stream has been closed 
    ''' </summary>
    ReadOnly Property IsClosed() As Boolean
        Get
            Return m_isClosed
        End Get
    End Property

    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub Flush()
        ms.Flush()
    End Sub

    Public Overrides ReadOnly Property Length() As Long
        Get
            ' The count of unread bytes, read under the lock, as Read replaces ms.
            SyncLock m_syncroot
                Return ms.Length
            End SyncLock
        End Get
    End Property

    Public Overrides Property Position() As Long
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Long)
            Throw New NotSupportedException
        End Set
    End Property

    ' Slow reading of a byte 
    Public Overrides Function ReadByte() As Integer

        Try
            Threading.Monitor.Enter(m_syncroot)
            ' Returns -1 once closed. Otherwise MyBase.ReadByte reads through Read, which
            ' blocks while the stream is empty; the lock is released before it.
            If m_isClosed Then
                Return -1
            End If

        Catch ex As Exception
            Throw ex
        Finally
            Threading.Monitor.Exit(m_syncroot)
        End Try

        Return MyBase.ReadByte()

    End Function

    ' Description: Reads a sequence of bytes from the current stream, and advances the position within the stream by the number of bytes read. 
    ' Returns: The total number of bytes actually read into the buffer, or 0 once the stream is closed.
    ' Argument: A byte array that receives the bytes read.
    ' Arguments: Offset within the buffer at which to begin storing the bytes read.
    ' Arguments: Maximum number of bytes to be read from the stream.
    Public Overrides Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer

        ' When empty, the lock is released before waiting so writers can add data, then
        ' reacquired; the wait is repeated while another reader took the data first.
        Threading.Monitor.Enter(m_syncroot)
        While Not m_isClosed AndAlso ms.Length = 0
            Threading.Monitor.Exit(m_syncroot)
            ' If the stream is empty, the wait handle will be unnsignalled forcing
            ' A thread to sleep on it here and be signalled when data arrives.
            msready.WaitOne()
            Threading.Monitor.Enter(m_syncroot)
        End While

        Try
            ' After Close every read returns 0, which signals end of stream.
            If m_isClosed Then
                Return 0
            End If

            ' note: This may be slow.
            ms.Seek(0, SeekOrigin.Begin)
            Dim bytesread As Integer = ms.Read(buffer, offset, count)

            Dim len As Integer = CInt(ms.Length)
            If bytesread = len Then
                ' Everything read. Reset the stream
                ms.Close()
                ms = New MemoryStream
            Else
                ' Bytes remain in the stream.  Resetting 
                ' the stream is quite slow, so allocate an 
                ' offset 
                Dim ms2 As New MemoryStream
                Dim d As Byte() = ms.ToArray
                ' For example, with 10 bytes buffered and 4 read, the position is 4 and bytes
                ' 4 to 9 (6 bytes) are copied into ms2.
                ms2.Write(d, CInt(ms.Position), len - bytesread)

                ms.Close()
                ms = ms2

            End If

            ' Reset only when empty, so later readers do not block while data remains.
            If ms.Length = 0 Then
                msready.Reset()
            End If

            Return bytesread

        Catch ex As Exception

        Finally
            Threading.Monitor.Exit(m_syncroot)
        End Try


    End Function

    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
        Throw New NotSupportedException
    End Function

    Public Overrides Sub SetLength(ByVal value As Long)
        Throw New NotSupportedException
    End Sub

    ' Writes count bytes from the array buffer to a sequence of bytes from the current stream, 
    ' and advances the position within the stream by the number of bytes written. 
    Public Overrides Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)

        Threading.Monitor.Enter(m_syncroot)
        Try

            ' Appends at the end. Read always seeks back to 0 before reading.
            ms.Seek(0, SeekOrigin.End)
            ms.Write(buffer, offset, count)
            ms.Flush()

            ' Wakes blocked Read calls and WaitProc threads.
            msready.Set()

        Catch ex As Exception
            Throw
        Finally
            Threading.Monitor.Exit(m_syncroot)
        End Try

    End Sub

    ''' <summary>
    ''' Releases the resources associated with the QueuedStream. 
    ''' </summary>
    ''' <remarks>
    ''' Upon closing a QueuedStream, any unread data is discarded. As any concurrent task
    ''' is based on an Aysnchronous thread, it is important that the QueuedStream is not
    ''' closed while EndRead is being called unless BeginRead has been called and is not
    ''' in the process of calling WaitOne.
    ''' </remarks>
    Public Overrides Sub Close()

        Threading.Monitor.Enter(m_syncroot)
        ' m_isClosed is set and msready signalled under the lock, so every waiter wakes and
        ' sees the closed state.
        MyBase.Close()
        m_isClosed = True
        ms.Close()
        ' Stays signalled after Close, so later waits return immediately.
        msready.Set()
        Threading.Monitor.Exit(m_syncroot)

    End Sub

    Protected Overrides Function CreateWaitHandle() As System.Threading.WaitHandle
        ' The base Stream's wait handle is the same data-available event.
        Return msready
    End Function

    ''' <summary>
    ''' If data is buffered, the read completes on the caller's thread and the callback runs
    ''' before BeginRead returns. Otherwise each call starts its own background thread to wait.
    ''' </summary>
    Public Overrides Function BeginRead(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult

        ' Attempting a synchronous read immediately. If this succeeds
        ' no thread need be allocated.
        Threading.Monitor.Enter(m_syncroot)
        Dim taskobj As New QSTaskInfo(buffer, offset, count, callback, state, Me)

        If Not m_isClosed AndAlso ms.Length > 0 Then
            Try
                ' Read reenters the reentrant monitor and does not block, because ms is not
                ' empty.
                taskobj.readresult = Read(buffer, offset, count)
            Catch ex As Exception

            Finally
                Threading.Monitor.Exit(m_syncroot)
            End Try
            taskobj.finished = True
            taskobj.is_synchronized_at_begin_read = True

            ' Set event here to return state synchronously. 
            taskobj.doneevent.Set()

            If (taskobj.userCallback IsNot Nothing) Then
                taskobj.userCallback.Invoke(taskobj)
            End If

            Return taskobj
        End If
        Threading.Monitor.Exit(m_syncroot)

        ' Note how closely this follows IAsyncResult guidelines for implementation
        ' Create an asynchronous task for WaitProc
        taskobj.waittask = New Thread(AddressOf taskobj.WaitProc)
        ' A background thread, so a pending wait does not keep the process alive.
        taskobj.waittask.IsBackground = True
        taskobj.waittask.Start()

        ' return immediately 
        Return taskobj

    End Function

    Friend Sub WaitProc(ByVal o As QSTaskInfo)

        ' Wait until there is actually data to read. If data is already available,
        ' WaitOne will return immediately. 
        Try

            msready.WaitOne()

        Catch ex As ThreadAbortException
            ex = ex
        Catch ex As Exception
            ex = ex
        End Try

        ' A call to Close() causes a race condition that can cause
        ' an extra zero read to take place. This is not a problem because
        ' This wait thread is not guaranteed to end and it is always
        ' excited without this check. 

        Threading.Monitor.Enter(m_syncroot)
        ' Woken, but another reader took the data, so this waits again.
        If Not m_isClosed AndAlso ms.Length = 0 Then
            ' another thread has interfered by performing a blocking
            ' read.
            Threading.Monitor.Exit(m_syncroot)

            WaitProc(o)
            Exit Sub
        End If

        If Not m_isClosed Then
            ' ms is not empty and the lock is held, so Read returns without blocking.
            o.readresult = Read(o.bufferarg, o.offsetarg, o.countarg)
        Else
            ' Indicate that 0 bytes are available due to Queue closing
            o.readresult = 0
        End If
        ' finished is set before doneevent and the callback, so IsCompleted is True inside the
        ' callback.
        o.finished = True
        Threading.Monitor.Exit(m_syncroot)

        ' Set event here to return state asynchronously. 
        o.doneevent.Set()

        If (o.userCallback IsNot Nothing) Then
            o.userCallback.Invoke(o)
        End If


    End Sub
    Public Overrides Function EndRead(ByVal asyncResult As System.IAsyncResult) As Integer

        Dim taskobj As QSTaskInfo = CType(asyncResult, QSTaskInfo)

        ' EndRead waits until an unfinished read completes, then returns its readresult.
        If Not taskobj.IsCompleted Then taskobj.doneevent.WaitOne()

        Return taskobj.readresult
    End Function


    ''' <summary>
    ''' The IAsyncResult for one BeginRead call. doneevent is signalled when the read completes.
    ''' </summary>
    Public Class QSTaskInfo
        Implements IAsyncResult

        Friend doneevent As Threading.ManualResetEvent = Nothing
        Friend waittask As Threading.Thread = Nothing
        Friend finished As Boolean = False
        Friend bufferarg As Byte()
        Friend offsetarg As Integer
        Friend countarg As Integer
        Friend userCallback As AsyncCallback
        Private userstate As Object
        Friend readresult As Integer
        Friend is_synchronized_at_begin_read As Boolean
        Private linkedstream As QueuedStream

        Public Sub New(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal callback As AsyncCallback, ByVal state As Object, ByVal queue As QueuedStream)

            bufferarg = buffer
            offsetarg = offset
            countarg = count
            userCallback = callback
            userstate = state
            doneevent = New Threading.ManualResetEvent(False)
            linkedstream = queue
            is_synchronized_at_begin_read = False

        End Sub

        ' Required by IAsyncResult
        ReadOnly Property AsyncState() As Object Implements System.IAsyncResult.AsyncState
            Get
                Return userstate
            End Get
        End Property

        ' Required by IAsyncResult
        ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements System.IAsyncResult.AsyncWaitHandle
            Get
                Return doneevent
            End Get
        End Property

        ' Required by IAsyncResult
        ReadOnly Property CompletedSynchronously() As Boolean Implements System.IAsyncResult.CompletedSynchronously
            Get
                ' True only when data was already buffered at BeginRead.
                Return is_synchronized_at_begin_read
            End Get
        End Property

        ' Required by IAsyncResult
        ReadOnly Property IsCompleted() As Boolean Implements System.IAsyncResult.IsCompleted
            Get
                Return finished
            End Get
        End Property


        Sub WaitProc()
            linkedstream.WaitProc(Me)
        End Sub

    End Class

End Class
#End Region
