Imports System.IO

''' <summary>
''' This object wraps a stream and let's you use it to provide signaled IO
''' </summary>
''' <remarks></remarks>
Public Class StreamMessageSource
    Inherits MarshalByRefObject
    Implements IMessageSource, IDisposable

    Private mstream As Stream
    Private masync As IAsyncResult
    Private mreadyevent As System.Threading.WaitHandle
    Private merror As Exception
    Private mbytesread As Integer

    Public Sub New(ByVal WrapsStream As Stream)
        mstream = WrapsStream
    End Sub

    Private Sub EndRead(ByVal ar As System.IAsyncResult)
        ' BeginRead holds the lock until masync is set, so a completion on another thread waits
        ' for it. A read that completes synchronously also calls back from inside
        ' mstream.BeginRead, before masync is set; that call returns and BeginRead ends the read.
        SyncLock Me
            If ar IsNot masync Then Return
        End SyncLock
        Try
            ' Each completion replaces the previous error, so RetrieveMessage returns Nothing
            ' after a successful operation.
            merror = Nothing
            mbytesread = mstream.EndRead(ar)
        Catch ex As Exception
            merror = ex
        End Try
        masync = Nothing
    End Sub

    Private Sub EndWrite(ByVal ar As System.IAsyncResult)
        ' As in EndRead, so each write is ended once.
        SyncLock Me
            If ar IsNot masync Then Return
        End SyncLock
        Try
            merror = Nothing
            mstream.EndWrite(ar)
        Catch ex As Exception
            merror = ex
        End Try
        masync = Nothing
    End Sub

    Public ReadOnly Property BytesRead() As Integer
        Get
            ' This holds the count from the last completed read, and writes do not reset it.
            Return mbytesread
        End Get
    End Property

    Public ReadOnly Property InternalStream() As System.IO.Stream
        Get
            Return mstream
        End Get
    End Property

    ''' <summary>
    ''' Begins a read operation
    ''' </summary>
    ''' <param name="Buffer"></param>
    ''' <param name="Offset"></param>
    ''' <param name="Count"></param>
    ''' <remarks></remarks>
    Public Sub BeginRead(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer)
        If mstream Is Nothing Then
            Throw New StateException("WrappedObjectMissing")
        End If

        ' Only one read or write may be pending at a time. The completion routine clears masync,
        ' which allows the next call.
        If Not (masync Is Nothing) Then
            Throw New StateException("AsyncInProgress")
        End If


        SyncLock Me
            masync = mstream.BeginRead(Buffer, Offset, Count, AddressOf EndRead, Nothing)

            If masync.CompletedSynchronously Then
                EndRead(masync)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Begins a write operation on the stream.
    ''' </summary>
    ''' <param name="Buffer"></param>
    ''' <param name="Offset"></param>
    ''' <param name="Count"></param>
    ''' <remarks></remarks>
    Public Sub BeginWrite(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer)
        If mstream Is Nothing Then
            Throw New StateException("WrappedObjectMissing")
        End If

        If Not (masync Is Nothing) Then
            Throw New StateException("AsyncInProgress")
        End If


        SyncLock Me
            masync = mstream.BeginWrite(Buffer, Offset, Count, AddressOf EndWrite, Nothing)

            If masync.CompletedSynchronously Then
                EndWrite(masync)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' True if no operation is pending or the pending operation has completed
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property MessageReady() As Boolean Implements IMessageSource.MessageReady
        Get
            ' Read once, as the completion routine clears it on another thread.
            Dim ar As IAsyncResult = masync
            If ar Is Nothing Then
                Return True
            Else
                Return ar.IsCompleted
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the async handle is async is active. Otherwise, returns
    '''  a waithandle that's pre-set.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle Implements IMessageSource.MessageReadySignal
        Get
            ' With nothing pending, a pre-set event, made once and kept until an operation
            ' starts, is returned so a waiter returns at once. While an operation is pending,
            ' the stream's own wait handle is used.
            Dim ar As IAsyncResult = masync
            If ar Is Nothing Then
                If mreadyevent Is Nothing Then mreadyevent = New System.Threading.ManualResetEvent(True)
                Return mreadyevent
            Else
                If Not (mreadyevent Is Nothing) Then
                    mreadyevent.Close()
                    mreadyevent = Nothing
                End If
                Return ar.AsyncWaitHandle
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns None so the message source remains active
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Flags() As MessageSourceFlags Implements IMessageSource.Flags
        Get
            ' The flags are None, not AutoDispose, so replacing a machine's sources does not close
            ' this wrapper or its stream.
            Return MessageSourceFlags.None
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the default Date and the setter ignores its value.
    ''' </summary>
    Public Property WaitExpiration() As Date Implements IMessageSource.WaitExpiration
        Get

        End Get
        Set(ByVal Value As Date)

        End Set
    End Property

    ''' <summary>
    ''' Returns any error. Never raises an exception
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RetrieveMessage() As Object Implements IMessageSource.RetrieveMessage
        Return merror
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        If Not (mreadyevent Is Nothing) Then
            mreadyevent.Close()
        End If

        If Not (mstream Is Nothing) Then
            ' Disposing the wrapper also closes the wrapped stream.
            mstream.Close()
        End If
        GC.SuppressFinalize(Me)
    End Sub

End Class
