''' <summary>
''' Message source that is always ready and carries no payload, so a state waiting on it
''' proceeds at once.
''' </summary>
Public NotInheritable Class AlwaysSignaledMessageSource
    Implements IMessageSource

    Private aswh As AlwaysSignaledWaitHandle = New AlwaysSignaledWaitHandle

    ''' <summary>
    ''' Flags is normally None but the IMessageSource object is free to override this.
    ''' </summary>
    ReadOnly Property Flags() As MessageSourceFlags Implements IMessageSource.Flags
        Get
            Return MessageSourceFlags.None
        End Get
    End Property

    ''' <summary>
    ''' MessageReady always returns True.
    ''' </summary>
    ReadOnly Property MessageReady() As Boolean Implements IMessageSource.MessageReady
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' MessageReadySignal always returns a waithandle that is signaled
    ''' </summary>
    ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle Implements IMessageSource.MessageReadySignal
        Get
            ' Every instance returns the same shared handle, so a caller must not reset or
            ' close it.
            Return AlwaysSignaledWaitHandle.Handle
        End Get
    End Property

    ''' <summary>
    ''' RetrieveMessage always returns null. (Nothing)
    ''' </summary>
    ''' <returns>Null reference</returns>
    ''' <remarks>Retrieve message is not nescessary for this object because the message is empty.</remarks>
    Public Overloads Function RetrieveMessage() As Object Implements IMessageSource.RetrieveMessage
        Return Nothing
    End Function

    ''' <summary>
    ''' WaitExpiration property always returns the minimum value or TimeSpan.
    ''' </summary>
    ''' <remarks>There is no wait with this object since it is always signaled.
    ''' WaitExpiration setting is ignored.
    ''' </remarks>
    Public Property WaitExpiration() As System.DateTime Implements IMessageSource.WaitExpiration
        Get
            ' MinValue means no expiry applies. The setter discards its value, so this getter
            ' always returns MinValue.
            Return DateTime.MinValue
        End Get
        Set(ByVal Value As DateTime)

        End Set
    End Property

End Class

''' <summary>
''' Holds the one wait handle that is signalled from creation and never reset here.
''' </summary>
Friend NotInheritable Class AlwaysSignaledWaitHandle
    Public Shared ReadOnly Handle As System.Threading.WaitHandle = New System.Threading.ManualResetEvent(True)
End Class
