''' <summary>
''' Queues the messages pushed with SendMessage, signalling the wait handle as each one arrives, and
''' hands them out one at a time through RetrieveMessage, which returns Nothing when the queue is
''' empty; because Nothing is refused on sending, a Nothing result means no message was waiting.
''' </summary>
Public NotInheritable Class ManualMessageSource
    Inherits GenericMessageSourceBase


    Private msgqueue As Queue = Queue.Synchronized(New Queue)

    Public Overrides ReadOnly Property MessageReady() As Boolean
        Get
            Return msgqueue.Count > 0
        End Get
    End Property

    Public Overrides Function RetrieveMessage() As Object
        If msgqueue.Count > 0 Then
            Return msgqueue.Dequeue
        Else
            Return Nothing
        End If
    End Function

    Public Sub SendMessage(ByVal obj As Object)

        If obj Is Nothing Then
            Throw New StateException("IllegalParameterValue")
        End If

        msgqueue.Enqueue(obj)
        SetExistingWaitHandle(True)
    End Sub
End Class
