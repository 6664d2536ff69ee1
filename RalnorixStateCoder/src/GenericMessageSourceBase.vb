''' <summary>
''' Base class that implements commonly used IMessageSource functionality. 
''' The class is optimized around pull-mode sources but allows asynchronous notifications, 
''' which are implemented using the SetExistingWaitHandle procedure.
''' </summary> 
''' <remarks>
''' A wait handle is only created if MessageReadySignal is accessed, preserving resources.
''' In the pull style of programming, the RetrieveMessage function is called and this
''' is sufficient for most implementations. To support the push style, the class allocates or
''' creates a ManualResetEvent that is signaled when a message is ready. The class implementing
''' IMessageSource is responsible to calling SetExistingWaitHandle whenever the ready condition
''' changes from a False to True or from True to False.
''' 
''' This class can be used as the basis of a single-message, multiple-message or synchronous/ASynchronous 
''' message source. 
''' 
''' </remarks>
Public MustInherit Class GenericMessageSourceBase
    Implements IMessageSource
    Implements IDisposable

    ''' <summary>
    ''' Waithandle that is created when MessageReadySignal is first accessed
    ''' </summary>
    Private asigevent As System.Threading.ManualResetEvent

    ''' <summary>
    ''' WaitExpiration is store here… only useful for asynchronous messages.
    ''' </summary>
    Private m_waitexpires As DateTime

    ''' <summary>
    ''' Flags property returns this
    ''' </summary>
    Private m_srcflags As MessageSourceFlags = MessageSourceFlags.None

    ''' <summary>
    ''' Called by the derived class to set or reset the associated WaitHandle 
    ''' </summary>
    ''' <param name="signaled">specifies whether it is signaled or not</param>
    ''' <remarks>The wait handle allocated here is only used for programmatic
    ''' wait purposes, although this does require a little more time.</remarks>
    Protected Sub SetExistingWaitHandle(ByVal signaled As Boolean)
        ' Until MessageReadySignal is first read there is no event, so set and reset calls do
        ' nothing. A new event takes its initial state from MessageReady instead.
        If Not asigevent Is Nothing Then
            If signaled Then
                asigevent.Set()
            Else
                asigevent.Reset()
            End If
        End If
    End Sub

    ''' <summary>
    ''' For pull-based members, the class implementing IMessageSource is responsible to implement
    ''' core functionality here.
    ''' </summary>
    Public MustOverride Function RetrieveMessage() As Object Implements IMessageSource.RetrieveMessage


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Ensures that the class enters a consistent state after Dispose is called and is unreferenceable
    ''' </summary>
    Overridable Sub Dispose() Implements IDisposable.Dispose
        ' Closes the event only if one was ever created. A caller still holding the handle
        ' from MessageReadySignal then holds a closed handle.
        GC.SuppressFinalize(Me)
        If Not asigevent Is Nothing Then
            asigevent.Close()
        End If
    End Sub

    ''' <summary>
    ''' See comments in on IMessageSource MessageSignalreadySignal
    ''' </summary>
    Public ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle Implements IMessageSource.MessageReadySignal
        Get
            ' There are three cases: ready with no event, not ready with no event, and an
            ' existing event that is resynchronised.
            If asigevent Is Nothing Then
                If MessageReady Then
                    ' When already ready, the shared always-signalled handle is returned and
                    ' no event is created. A later access while not ready creates the event
                    ' then.
                    Return AlwaysSignaledWaitHandle.Handle
                Else
                    ' The initial state mirrors MessageReady, and later changes reach it only
                    ' through SetExistingWaitHandle.
                    asigevent = New System.Threading.ManualResetEvent(MessageReady)
                End If
            Else
                ' Each access resynchronises the existing event with MessageReady. A handle
                ' fetched again is therefore correct even if the derived class did not reset
                ' it when the ready condition ended.
                SetExistingWaitHandle(MessageReady)
            End If
            Return asigevent
        End Get
    End Property

    ''' <summary>
    ''' Can be overridden by derived class to return expiration date at which a signalled message becomes unvalid (when grabbed by
    ''' a state machine). This has no effect when the message is delivered synchronously (within the same thread) or messagequeue is disabled.
    ''' </summary>
    ''' <remarks>
    ''' The message will remain valid until MessageReady becomes false if this is not overridden.
    ''' </remarks>
    Public Overridable Property WaitExpiration() As System.DateTime Implements IMessageSource.WaitExpiration
        Get
            ' DateTime.MinValue until a value is assigned.
            Return m_waitexpires
        End Get
        Set(ByVal Value As DateTime)
            m_waitexpires = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to SourceFlags, which derived classes set or override.
    ''' </summary>
    Private ReadOnly Property Flags() As MessageSourceFlags Implements IMessageSource.Flags
        Get
            Return SourceFlags
        End Get
    End Property

    ''' <summary>
    ''' Flags property exposed here (less IMessageSource wording)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overridable Property SourceFlags() As MessageSourceFlags
        Get
            Return m_srcflags
        End Get
        Set(ByVal value As MessageSourceFlags)
            m_srcflags = value
        End Set
    End Property


    ''' <summary>
    ''' MessageReadySignal reads this to decide the state of the handle it returns.
    ''' </summary>
    Public MustOverride ReadOnly Property MessageReady() As Boolean Implements IMessageSource.MessageReady

End Class
