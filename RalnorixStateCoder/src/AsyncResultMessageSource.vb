' Turns an IAsyncResult into a message source that becomes ready once the operation finishes, and
' whose message is that IAsyncResult itself. Each instance adds itself to a shared list when
' constructed and removes itself on Dispose. The callback from GetAsyncCallbackFunction searches
' that list for the instance holding the finished IAsyncResult and calls its overridable
' AsyncCallbackFunction. A callback that runs before its instance is constructed finds no match
' and does nothing.
Imports System.Threading
Imports System.Collections

''' <summary>
''' Base class for async results.
''' </summary>
Public Class AsyncResultMessageSource
    Implements IMessageSource

    Implements IDisposable

    Private m_waitexpires As DateTime
    Private m_async As IAsyncResult

    ''' <summary>
    ''' Shared by every instance and guarded by its SyncRoot; an instance that is never disposed
    ''' stays referenced here.
    ''' </summary>
    Private Shared allitems As New ArrayList

    Public Sub New(ByVal [Async] As IAsyncResult)

        If [Async] Is Nothing Then
            Throw New StateException("InvalidParameterValue")
        End If

        m_async = [Async]
        SyncLock allitems.SyncRoot
            allitems.Add(Me)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Dispose of the object and remove it from the list of pending async results
    ''' </summary>
    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
        Try
            SyncLock allitems.SyncRoot
                If (allitems.Contains(Me)) Then
                    allitems.Remove(Me)
                End If
            End SyncLock
        Catch

        End Try
    End Sub

    Public Overridable Function RetrieveMessage() As Object Implements IMessageSource.RetrieveMessage
        Return m_async
    End Function

    Public ReadOnly Property MessageReady() As Boolean Implements IMessageSource.MessageReady
        Get
            ' True once the operation has finished, whether or not it finished synchronously.
            If m_async.CompletedSynchronously = True Or m_async.IsCompleted = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle Implements IMessageSource.MessageReadySignal
        Get
            ' After a synchronous completion, the shared handle that is signalled from creation is
            ' returned in place of the operation's own handle.
            If m_async.CompletedSynchronously = True Then
                Return AlwaysSignaledWaitHandle.Handle
            End If
            Return m_async.AsyncWaitHandle
        End Get
    End Property

    ''' <summary>
    ''' To use the async methods, pass this as a callback to the ASync call.
    ''' </summary>
    Public Shared Function GetAsyncCallbackFunction() As AsyncCallback
        Return AddressOf LaunchAsyncCall
    End Function

    Private Shared Sub LaunchAsyncCall(ByVal o As IAsyncResult)

        Dim x As AsyncResultMessageSource = Nothing

        SyncLock allitems.SyncRoot

            Dim i As Integer
            For i = 0 To allitems.Count - 1
                x = DirectCast(allitems(i), AsyncResultMessageSource)

                ' Matches by reference, and only the first match is called. The call runs under
                ' the list lock, so other threads cannot register or dispose instances meanwhile.
                If x.m_async Is o Then

                    x.AsyncCallbackFunction(o)

                    Exit For
                End If
            Next
        End SyncLock

    End Sub

    Overridable Sub AsyncCallbackFunction(ByVal ar As IAsyncResult)

    End Sub

    Public Overridable Property WaitExpiration() As System.DateTime Implements IMessageSource.WaitExpiration
        Get
            Return m_waitexpires
        End Get
        Set(ByVal Value As DateTime)
            m_waitexpires = Value
        End Set
    End Property

    Overridable ReadOnly Property Flags() As MessageSourceFlags Implements IMessageSource.Flags
        Get
            Return MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose
        End Get
    End Property

End Class
