''' <summary>
''' Underlying class for all states in the state machine, with message handlers
''' being called when events take place. Messages may take place on the thread
''' of the sender or on their own thread. The EnterState procedure indicates 
''' that the state machine has entered a new state and this is where you can specify
''' the next state or next states. 
''' </summary>
Public MustInherit Class State

    ''' <summary>
    ''' State machine that this state belongs to.
    ''' </summary>
    Private m_statemachine As StateMachineBase

    ' True while processing the exception
    Private AbortOnException As Boolean
    ''' <summary>
    ''' Used by StateMachine only
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable ReadOnly Property Machine() As StateMachineBase
        Get
            Return m_statemachine
        End Get
    End Property

    ''' <summary>
    ''' Used internally by the state machine, not accessible to application developers
    ''' </summary>
    ''' <param name="o">existing machine to be assigned to the state</param>
    ''' <remarks>Used internally when creating the machine.</remarks>
    Friend Sub SetMachine(ByVal o As StateMachineBase)
        ' The machine can be assigned only once. This also throws MachineSetTwice if the
        ' constructor already assigned it.
        If m_statemachine Is Nothing Then
            m_statemachine = o
        Else
            Throw New StateException("MachineSetTwice")
        End If
    End Sub

    ''' <summary>
    ''' Moves the state machine to the specified next state. If it fails due to an 
    ''' invalid next state, the transition state handler is called. If the
    ''' executing code is in the transtate's transition state handler, the statemachine
    ''' is gracefully aborted.
    ''' </summary>
    ''' <param name="TheNextState">Name of the next state. Name must be in the current.
    ''' transition table provided when the state machine is specified</param>
    ''' <remarks>StateMachine tests if the next state is valid at compile-time. Passing
    ''' an invalid next state at run-time will cause the ExceptionReceived method of the
    ''' state to be called. (and StateCoderTraceEvent if tracing of exceptions is enabled) 
    ''' </remarks>
    Protected Sub NextState(ByVal TheNextState As String)

        ' Always ignore NextState after abort has been requested. 
        If Machine.mAborted Then Return

        Try
            m_statemachine.DoSetState(TheNextState)

        Catch sx As StateException

            ' AbortOnException is True while ExceptionReceived runs. A StateException raised
            ' by NextState inside it, such as an invalid transtate, aborts the machine instead
            ' of recursing.
            If AbortOnException Then
                ' Nested exceptions occured, abort machine gracefully 
                m_statemachine.AbortStateMachine()

            Else
                AbortOnException = True
                If StateMachineBase.tracer.OnExceptionReceived Then
                    Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.ExceptionReceived, m_statemachine, Nothing, Nothing, sx), "StateCoder")
                End If

                ExceptionReceived(sx)
                ' If ExceptionReceived throws, this line is skipped and the flag stays True,
                ' so the next StateException aborts the machine.
                AbortOnException = False

            End If

        Catch ex As Exception
            ' Any other failure, e.g. from the transition monitor or the registration of the
            ' machine, reaches the caller instead of passing for a completed transition. The
            ' machine passes one from EnterState, or from a message on its managed thread, to
            ' its current state.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Called when the machine first enters the state. This is where you can select a state
    ''' using NextState
    ''' </summary>
    ''' <remarks>The state machine is treated as having entered this state once EnterState is
    ''' called.</remarks>
    Public Overridable Sub EnterState()

    End Sub

    ''' <summary>
    ''' Called when a message notification has been received. The MessageReceived sub is
    ''' also called when an asynchronous event from another thread is received. In general,
    ''' EnterState should not access data uses by MessageReceived but rather pass
    ''' it on if this is necessary.
    ''' </summary>
    ''' <param name="message">Details of the message</param>
    ''' <param name="source">message source object that triggered the message receipt event</param>
    ''' <remarks>By default, the message source is asynchronously notified when the state
    ''' enters a state. By adding the NoEnter flag, the message is sent in the same thread as
    ''' the EnterState method.</remarks>
    Public Overridable Sub MessageReceived(ByVal message As Object, ByVal source As IMessageSource)

    End Sub

    ''' <summary>
    ''' Called when an exception occurs within a state. This would typically happen if there
    ''' is an invalid call to NextState. By default, a call to nextstate invokes the transtate
    '''</summary>
    ''' <param name="ex">Specifies the exception that was thrown </param>
    ''' <remarks>If you wish, you can change the type of exception thrown.
    ''' The state machine is designed to throw StateException when a known problem occurs in the state machine.
    ''' This includes receiving messages or changing states too fast or being given 
    ''' invalid inputs. StateException covers all invalid operations and is sometimes the 
    ''' result of an unrecoverable error. Unexpected failures, however, should not fail and
    ''' should be handled consistently regardless of the state machine.
    ''' </remarks>
    Public Overridable Sub ExceptionReceived(ByVal ex As Exception)
        ' Records the exception and moves to the end state, the transtate. If that transition
        ' also fails, NextState aborts the machine.
        m_statemachine.LastException = ex
        NextState(Machine.mEndState)
    End Sub

    ''' <summary>
    ''' Returns the name of the state.
    ''' </summary>
    ''' <returns>Name of the type of the state</returns>
    ''' <remarks>Overload this method to return the most appropriate message. This can speed up access to the
    ''' state queue where the name of the state is regularly required for logging purposes. </remarks>
    Public Overrides Function ToString() As String
        ' The type name, computed by reflection on every call.
        Return Me.GetType().Name
    End Function

    ''' <summary>
    ''' State objects should only be created by passing a statemachine parameter to their consutrctor.
    ''' If you create a simple state without a state machine, you can use this constructor.
    ''' </summary>
    ''' <param name="Machine"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Machine As StateMachineBase)
        ' A machine assigned here makes any later SetMachine call throw.
        m_statemachine = Machine
    End Sub

    ''' <summary>
    ''' Leaves the machine unset. SetMachine must assign it before NextState runs, because
    ''' NextState reads Machine outside its Try block.
    ''' </summary>
    Protected Sub New()

    End Sub

End Class
