Imports System.Reflection
Imports System.Text
Imports System.Diagnostics
Imports System.Windows.Forms

''' <summary>
''' The basic state machine implementation.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class StateMachineBase
    Implements IMessageSource, IDisposable

    Friend mObjects As Hashtable
    Friend mInitialState As String
    Friend mEndState As String
    Friend mCurrentState As State
    Friend mEndStateFlag As Boolean
    Friend mTransitionMonitor As StateTransition
    Friend mStateMachineFlags As StateMachineFlags
    Friend mWaitExpiration As DateTime

    '------Friend because interpreted statemachine uses these
    Friend Shared tracer As New SCTraceSwitch
    Friend mException As Exception
    Friend mAborted As Boolean     'Makes it easy for the state to check if it should stop while waiting

    Private mName As String
    Private Shared m_licenseException As Exception

    ''' <summary>
    ''' Name of the state machine, if any. Used by ToString.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' </remarks>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    ''' <summary>
    ''' The End State name to identify which state indicates termination
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property EndStateName() As String
        Get
            Return mEndState
        End Get
    End Property

    Protected Friend Overridable Function GetState(ByVal StateName As String) As State
        ' An unknown name throws StateException instead of returning Nothing.
        Dim st As State = CType(mObjects(StateName), State)
        If st Is Nothing Then
            Throw New StateException("InvalidState")
        End If
        Return st
    End Function

    Public Delegate Sub ReachedEndStateEventHandler(ByVal sender As Object)
    Public Event ReachedEndState As ReachedEndStateEventHandler

    ''' <summary>
    ''' Raises the ReachedEndState event
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub RaiseEndStateEvent(ByVal sender As StateMachineBase)
        RaiseEvent ReachedEndState(sender)
    End Sub

#Region "Initialization code, should be called in sub new()"

    ''' <summary>
    ''' Initializes the state engine. This should be called in the sub new()
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Initialize(ByVal flags As StateMachineFlags, ByVal States() As State)


        ' Ensure that the license state of the code is OK.
        Try
            ' The Catch below also receives the exceptions thrown here, so every failure,
            ' including DemoExpired, reaches the caller as LicenseViolation with the caught
            ' exception inside. The last failure is kept in a shared field.
            If Not Licenser.IsLicenseValid Then
                If Licenser.InEvaluationPeriod Then
                    Throw New StateException("DemoExpired")
                End If
                Throw New StateException("LicenseViolation", m_licenseException)
            End If
        Catch ex As Exception
            m_licenseException = ex
            Throw New StateException("LicenseViolation", m_licenseException)
        End Try

        mStateMachineFlags = flags

        ' An array defines the states in order. Nothing means the states come from ContainsState
        ' attributes on the derived class.
        If States IsNot Nothing Then
            InitStates(States) 'Initialize from collection
        Else
            InitStates()    'Initialize from custom attributes
        End If

        ' Whichever source was used, it must yield both an initial and an end state, and the two
        ' must differ.
        If mInitialState Is Nothing Then
            Throw New StateException("BadInitialState")
        End If

        If mEndState Is Nothing Then
            Throw New StateException("BadEndState")
        End If

        If mInitialState = mEndState Then
            Throw New StateException("InitialAndEndMatch")
        End If

    End Sub

    ''' <summary>
    ''' Receives the name of each state the machine moves to.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property StateTransitionMonitor() As StateTransition
        Set(ByVal Value As StateTransition)
            mTransitionMonitor = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the state machine making it available for another iteration. Will throw StateException if the 
    ''' final state hasn't been reached.
    ''' </summary>
    ''' <remarks>Once an end state is reached the state machine is put into a 
    ''' final state meaning it can no longer accept messages. This function returns
    ''' the state machine to the initial state so it can be reused.</remarks>
    Public Overridable Sub Reset()

        ' Only a finished machine can be reset. Clearing the current state makes the next start
        ' enter the initial state again.
        If Not mEndStateFlag Then
            Throw New StateException("EndStateReset")
        End If

        mEndStateFlag = False
        ' A completion signal set when the machine finished is cleared for the next run.
        SyncLock SyncRoot
            If m_CompleteSignal IsNot Nothing Then m_CompleteSignal.Reset()
        End SyncLock

        If tracer.OnReset Then
            Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.Reset, Me, Nothing, Nothing, Nothing), "StateCoder")
        End If

        mCurrentState = Nothing
        mAborted = False

    End Sub

    Friend Sub DoSetEndState(ByVal doevent As Boolean)

        mCurrentState = GetState(mEndState)

        mEndStateFlag = True

        Dim eventdone As Boolean
        ' By default the ReachedEndState event is raised before the completion signal is set, and
        ' the RaiseEndStateEventAfterSignal flag reverses that order. In either case the event is
        ' raised once here.
        If (mStateMachineFlags And StateMachineFlags.RaiseEndStateEventAfterSignal) = 0 Then
            RaiseEndStateEvent(Me)
            eventdone = True
        End If

        'Notify if we have a completion signal and we are blocked
        SyncLock SyncRoot
            If m_CompleteSignal IsNot Nothing Then
                m_CompleteSignal.Set()
            End If
        End SyncLock

        If Not eventdone Then
            RaiseEndStateEvent(Me)
        End If

        If tracer.OnFinalState Then
            Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.FinalState, Me, Nothing, Nothing, Nothing), "StateCoder")
        End If
    End Sub

    Protected Overridable Sub CallCurrentEnterState()
        If tracer.OnEnterState Then
            Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.EnterState, Me, Nothing, Nothing, Nothing), "StateCoder")
        End If

        Try
            ' Exceptions from EnterState go to the current state through SendException instead of
            ' reaching the caller.
            mCurrentState.EnterState()
        Catch ex As Exception
            SendException(ex)
        End Try

        ' EnterState may move the machine on, so the check uses whatever state is current after
        ' the call. The flag keeps DoSetEndState from running twice when a nested transition
        ' already reached the end.
        If mCurrentState.ToString = mEndState Then
            If Not mEndStateFlag Then
                DoSetEndState(False)
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Sets the current state to newstate and enters it.
    ''' </summary>
    ''' <param name="newstate"></param>
    ''' <remarks></remarks>
    Friend Sub DoSetState(ByVal newstate As String)

        ' Once in the end state the machine cannot move; only Reset makes it usable again. A
        ' request to enter the end state again returns quietly, which covers the forced end on
        ' abort.
        If Not (mCurrentState Is Nothing) Then
            If mCurrentState.ToString = mEndState Then
                If newstate = mEndState Then
                    'Redundant. State machine is being shutdown.
                    Return
                End If

                'We can't leave the final state.
                Throw New StateException("InvalidState")
            End If
        End If


        Try
            mCurrentState = GetState(newstate)
        Catch ex As Exception
            Throw ex
        End Try

        If tracer.OnStateTransition Then
            Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.StateTransition, Me, Nothing, Nothing, Nothing), "StateCoder")
        End If

        '----Some apps/designs need to identify state transitions.

        If Not (mTransitionMonitor Is Nothing) Then
            ' The monitor receives the new state's name before that state's EnterState runs.
            mTransitionMonitor(newstate)
        End If

        CallCurrentEnterState()
    End Sub

    Protected Overridable Sub SendMessage(ByVal msg As Object, ByVal source As IMessageSource)
        If tracer.OnMessageReceived Then
            Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.MessageReceived, Me, msg, source, Nothing), "StateCoder")
        End If
        mCurrentState.MessageReceived(msg, source)
    End Sub

    ''' <summary>
    ''' The LastException property gives the user code an opportunity to 
    ''' retrieve the exception object and deal with it
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overridable Property LastException() As Exception
        Get
            Return mException
        End Get
        Set(ByVal value As Exception)
            mException = value
        End Set
    End Property
    Protected Overridable Sub SendException(ByVal ex As Exception)
        If tracer.OnExceptionReceived Then
            Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.ExceptionReceived, Me, Nothing, Nothing, ex), "StateCoder")
        End If
        ' The current state sees every exception first, including an abort. Only with
        ' ForceEndStateOnAbort is the machine then moved to its end state.
        mCurrentState.ExceptionReceived(ex)

        If TypeOf ex Is StateAbortException Then
            If (Me.mStateMachineFlags And StateMachineFlags.ForceEndStateOnAbort) <> 0 Then
                DoSetState(mEndState)
                mAborted = True
            End If
        End If

    End Sub

    Public Overridable Sub AbortStateMachine()
        ' Aborting a machine that has already finished does nothing.
        If mEndStateFlag Then Return


        SendException(New StateAbortException)

        mAborted = True
    End Sub


    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        SyncLock SyncRoot
            If Not (m_CompleteSignal Is Nothing) Then
                m_CompleteSignal.Close()
                m_CompleteSignal = Nothing
            End If
        End SyncLock

        GC.SuppressFinalize(Me)
    End Sub

    Public Overridable Function RetrieveMessage() As Object Implements IMessageSource.RetrieveMessage
        Return Nothing
    End Function

    Private m_CompleteSignal As System.Threading.ManualResetEvent
    ''' <summary>
    ''' This lock is shared by every state machine, so creating and setting completion signals is
    ''' serialized across all instances.
    ''' </summary>
    Private Shared SyncRoot As New StringBuilder("$X")

    Public ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle Implements IMessageSource.MessageReadySignal
        Get
            SyncLock SyncRoot
                If m_CompleteSignal Is Nothing Then
                    ' The event starts signalled if the end state was already reached, so a caller
                    ' that asks for the signal late does not block.
                    m_CompleteSignal = New System.Threading.ManualResetEvent(mEndStateFlag)
                    ' Dispose suppresses finalization when it closes the signal, so creating a new
                    ' signal registers the object for finalization again.
                    GC.ReRegisterForFinalize(Me)
                End If
                Return m_CompleteSignal
            End SyncLock
        End Get
    End Property

    Public Overridable ReadOnly Property MessageReady() As Boolean Implements IMessageSource.MessageReady
        Get
            ' As a message source, the machine is ready once it has reached its end state.
            Return mEndStateFlag
        End Get
    End Property

    Public Overridable Property WaitExpiration() As DateTime Implements IMessageSource.WaitExpiration
        Get
            Return mWaitExpiration
        End Get
        Set(ByVal value As DateTime)
            mWaitExpiration = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the name concatenated with the class name, or
    '''  just the class name if no name given
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        If Name Is Nothing Then
            Return Me.GetType.Name
        Else

            Return Me.GetType.Name & " (" & mName & ")"
        End If
    End Function

    ''' <summary>
    ''' Sets the trace level, affecting all state machines throughout StateCoder
    ''' </summary>
    ''' <param name="options"></param>
    ''' <remarks></remarks>
    Protected Shared Sub SetTraceLevel(ByVal options As SCTraceSwitch.TraceOptions)
        tracer.Level = options
    End Sub

    Public Overridable ReadOnly Property Flags() As MessageSourceFlags Implements IMessageSource.Flags
        Get
            Return MessageSourceFlags.OneShot
        End Get
    End Property

#Region "Constructors for subclasses only"
    Protected Sub New()

    End Sub
#End Region

    Private Sub InitStates(ByVal States() As State)

        Dim st As State
        mObjects = New Hashtable

        ' The first element is the initial state and the last is the end state, so a one-element
        ' array makes them equal and Initialize rejects it. States are keyed by ToString, which
        ' must be unique.
        mInitialState = States(0).ToString
        mEndState = States(UBound(States)).ToString
        Dim sName As String
        For Each st In States
            st.SetMachine(Me)
            sName = st.ToString
            If mObjects.ContainsKey(sName) Then
                Throw New StateException("DuplicateStateName")
            End If
            mObjects.Add(sName, st)

        Next
    End Sub

    Private Sub InitStates()
        Dim attrib As Attribute
        Dim containattrib As ContainsStateAttribute
        Dim myattribs() As Object

        Dim st As State
        Dim sName As String
        Dim exType As Type = Me.GetType

        mObjects = New Hashtable

        mInitialState = Nothing
        mEndState = Nothing

        myattribs = exType.GetCustomAttributes(True)

        Dim loadtype As Integer

        For Each attrib In myattribs
            If TypeOf attrib Is ContainsStateAttribute Then
                containattrib = CType(attrib, ContainsStateAttribute)
                loadtype = 0
                st = containattrib.LoadStateObject(loadtype, Me)


                ' Attribute-loaded states are keyed by type name, so two attributes that load the
                ' same state type fail with DuplicateStateName.
                sName = st.GetType.Name

                If mObjects.ContainsKey(sName) Then
                    Throw New StateException("DuplicateStateName")
                End If

                ' After LoadStateObject, a loadtype of 1 marks the initial state, 2 marks the end
                ' state, and any other value marks an ordinary state.
                Select Case loadtype
                    Case 1
                        ' VB compares Nothing as equal to "", so the first initial state passes
                        ' this check and a second one fails. The end-state check below works the
                        ' same way.
                        If mInitialState <> "" Then
                            'We can't have two initial states.
                            Throw New StateException("BadInitialState")
                        End If
                        mInitialState = sName
                    Case 2
                        If mEndState <> "" Then
                            'We can't have two end states.
                            Throw New StateException("BadEndState")
                        End If
                        mEndState = sName
                End Select

                mObjects.Add(sName, st)
            End If
        Next

    End Sub

End Class

''' <summary>
''' A single threaded state machine.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class UnmanagedStateMachine
    Inherits StateMachineBase


    Public Sub New()
        Initialize(StateMachineFlags.None, Nothing)
    End Sub

    Public Sub New(ByVal flags As StateMachineFlags)
        Initialize(flags, Nothing)
    End Sub

    Public Sub New(ByVal flags As StateMachineFlags, ByVal States() As DynamicState)
        ' A missing or empty array is rejected here because InitStates reads its first and last
        ' elements.
        If (States Is Nothing) OrElse (UBound(States) < 0) Then
            Throw New StateException("IllegalParameterValue")
        End If

        Initialize(flags, States)
    End Sub
    Private m_initialized As Boolean

    Public Overloads Sub SendMessage(ByVal msg As Object, ByVal source As IMessageSource)
        'If Me.State is nothing the machine hasn't been initialized. This should be handled transparently.

        If Not m_initialized OrElse mCurrentState Is Nothing Then
            ' The first message, and the first after Reset, enters the initial state before it
            ' is delivered, so no separate start call is needed. If entering fails, the next
            ' message tries again.
            If mCurrentState Is Nothing Then
                DoSetState(mInitialState)
                m_initialized = True
            End If
        End If
        MyBase.SendMessage(msg, source)
    End Sub

    Public Shadows Sub SendException(ByVal ex As Exception)
        MyBase.SendException(ex)
    End Sub

    Public NotOverridable Overrides ReadOnly Property MessageReady() As Boolean
        Get
            Return mEndStateFlag
        End Get
    End Property
End Class

''' <summary>
''' A managed state machine which registers the thread and participates
''' in the thread sharing and pooling strategies. It will be automatically
''' registered upon arriving at a non-final state. StateMachine supports
''' multiple sources of messages.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class StateMachine
    Inherits StateMachineBase
    Implements IStateMachine

#Region "Initialization code"

    ''' <summary>
    ''' Creates the state machine and sets an initial state. Note this will automatically
    ''' register the state machine upon reaching the first non-final state so there
    ''' can be a slight delay
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        mInitial = True
        Initialize(StateMachineFlags.None, Nothing)
    End Sub

    Public Sub New(ByVal flags As StateMachineFlags)
        mInitial = True
        Initialize(flags, Nothing)
    End Sub

    ''' <summary>
    ''' Creates the state machine and sets an initial state. Note this will automatically
    ''' register the state machine upon reaching the first non-final state so there
    ''' can be a slight delay
    ''' </summary>
    ''' <param name="States">Collection of DynamicState objects that form a state collection.</param>
    ''' <remarks>The initial state is the first one in the array, the end state is the last one.</remarks>
    Public Sub New(ByVal flags As StateMachineFlags, ByVal States() As DynamicState)
        mInitial = True
        If (States Is Nothing) OrElse (UBound(States) < 0) Then
            Throw New StateException("IllegalParameterValue")
        End If

        Initialize(flags, States)
    End Sub

    Private mInitial As Boolean

    ''' <summary>
    ''' This wakes up the state machine by entering the initial state.
    ''' It should be called before the state machine is allowed to be utilized.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub [Start]()
        ' mInitial is cleared only when the machine registers, and Reset sets it again.
        If Not mInitial Then
            Throw New StateException("MachineAlreadyStarted")
        End If
        ' If entering the initial state did not already reach the end state, a message source must
        ' be set by now, usually from the initial state's EnterState.
        DoSetState(mInitialState)

        If mActiveMessageSources Is Nothing Then
            If Not mEndStateFlag Then
                Throw New StateException("MissingMessageSource")
            End If
        End If
    End Sub

    Private mInEnter As Boolean

    ''' <summary>
    ''' Overrides the base class calling of the state's enter method. It uses the
    ''' detection of InEnter to determine whether to call register.
    ''' </summary>
    ''' <remarks></remarks>
    Protected NotOverridable Overrides Sub CallCurrentEnterState()
        Dim prev As Boolean

        ' The previous value is saved and restored because EnterState may change state again,
        ' which calls this method recursively.
        prev = mInEnter
        mInEnter = True
        If tracer.OnEnterState Then
            Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.EnterState, Me, Nothing, Nothing, Nothing), "StateCoder")
        End If

        Try
            mCurrentState.EnterState()
        Catch ex As Exception
            ' Errors raised while the state handles the exception are dropped, so the end-state
            ' and registration checks below still run.
            Try
                SendException(ex)
            Catch ex2 As Exception
                'We are swallowing all errors raised by exception handlers
            End Try

        End Try
        mInEnter = prev

        If mCurrentState.ToString = mEndState Then
            If Not mEndStateFlag Then
                DoSetEndState(False)
                ' Clearing the sources disposes those flagged AutoDispose, and the finished
                ' machine gets no more messages.
                ActiveMessageSources = Nothing  'Stop getting messages
            End If
        Else
            ' Registration happens only on the outermost EnterState call and only before the end
            ' state is reached. A transition made from inside EnterState therefore does not
            ' register twice, and a machine that goes straight to its end state is never
            ' registered.
            If mInitial And Not mInEnter And Not mEndStateFlag Then
                mInitial = False
                Try
                    StateManager.RegisterNewStateMachine(Me, mStateMachineFlags)
                Catch ex As Exception
                    ' On failure mInitial is set again, so a later transition can retry
                    ' registration. The exception still reaches the caller.
                    mInitial = True
                    Throw ex
                End Try
            End If
        End If
    End Sub

#End Region

    Protected Overrides Sub SendMessage(ByVal msg As Object, ByVal source As IMessageSource) Implements IStateMachine.SendMessage
        MyBase.SendMessage(msg, source)
    End Sub

    Protected Overrides Sub SendException(ByVal ex As Exception) Implements IStateMachine.SendException
        MyBase.SendException(ex)
    End Sub

    Private ReadOnly Property InEndState() As Boolean Implements IStateMachine.InEndState
        Get
            Return mEndStateFlag
        End Get
    End Property

    Public Overrides Sub AbortStateMachine()
        ' The thread that holds the machine performs the abort. If the machine is not registered,
        ' only mAborted is set.
        StateManager.AbortStateMachine(Me)
        mAborted = True
    End Sub

    Public NotOverridable Overrides ReadOnly Property MessageReady() As Boolean
        Get
            Return mEndStateFlag
        End Get
    End Property

    ''' <summary>
    ''' Listed in order by precedence. 
    ''' </summary>
    ''' <remarks></remarks>
    Private mActiveMessageSources() As IMessageSource

    Private Property Activated() As IMessageSource() Implements IStateMachine.ActiveMessageSources
        Get
            Return mActiveMessageSources
        End Get
        Set(ByVal Value As IMessageSource())
            ' The interface setter stores the array directly and, unlike ActiveMessageSources,
            ' disposes none of the old sources.
            mActiveMessageSources = Value
        End Set
    End Property

    Public Property ActiveMessageSources() As IMessageSource()
        Get
            Return mActiveMessageSources
        End Get
        Set(ByVal value As IMessageSource())
            ' A finished machine refuses new sources before any old one is touched.
            If mEndStateFlag AndAlso value IsNot Nothing Then
                Throw New StateException("InvalidMessageSource")
            End If
            ' Old sources flagged AutoDispose are disposed before being replaced. Any failure,
            ' including a source that is not IDisposable, is ignored.
            If mActiveMessageSources IsNot Nothing Then
                Dim src As IMessageSource
                Dim disp As IDisposable
                For Each src In mActiveMessageSources
                    If (src.Flags And MessageSourceFlags.AutoDispose) <> 0 Then
                        Try
                            disp = CType(src, IDisposable)
                            disp.Dispose()
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
            mActiveMessageSources = value
            If value Is Nothing Then
                Return
            End If
        End Set
    End Property

    Public WriteOnly Property ActiveMessageSource() As IMessageSource
        Set(ByVal value As IMessageSource)
            If value Is Nothing Then
                ActiveMessageSources = Nothing
            Else
                ' A single source is stored as a one-element array.
                Dim newvalue(0) As IMessageSource
                newvalue(0) = value
                ActiveMessageSources = newvalue
            End If
        End Set
    End Property

    Protected Overrides Sub RaiseEndStateEvent(ByVal sender As StateMachineBase)
        ' An exception from any handler ends the loop, so later handlers are not called, and it is
        ' not passed to the caller.
        Try
            Dim baseType As Type = GetType(StateMachineBase)
            ' Reads the private field VB keeps for the base class's ReachedEndState event to get
            ' its handler list, because a derived class cannot raise the base class event
            ' directly. The result is Nothing when no handler is attached.
            Dim fieldValue As Object = baseType.InvokeMember("ReachedEndStateEvent", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.GetField, Nothing, Me, Nothing)

            If Not (fieldValue Is Nothing) Then
                Dim eventDelegate As MulticastDelegate = CType(fieldValue, MulticastDelegate)
                Dim handlers() As [Delegate] = eventDelegate.GetInvocationList()
                Dim handler As [Delegate]

                ' A handler whose target is a Control runs through Control.Invoke, so it executes
                ' on that control's thread and this call waits for it to finish.
                For Each handler In handlers
                    Dim trusted As Boolean = False
                    If (handler.Target IsNot Nothing) AndAlso _
                        handler.Target.GetType().IsSubclassOf(GetType(Control)) Then
                        Dim frm As Control = CType(handler.Target, Control)
                        frm.Invoke(handler, New Object() {sender})
                        trusted = True 'Events always fire sync within GUI
                    End If

                    'Recognise the BeginInvoke strategy too
                    If (Not trusted) _
                      AndAlso (handler.Target IsNot Nothing) _
                      AndAlso handler.Target.GetType().IsSubclassOf(GetType(MulticastDelegate)) _
                      AndAlso (handler.Method.Name = "Invoke") Then
                        ' This branch handles a handler that is another delegate's Invoke method.
                        ' When that inner delegate targets a Control, it is also run synchronously
                        ' through Control.Invoke.
                        Dim multi As MulticastDelegate = DirectCast(handler.Target, MulticastDelegate)
                        If multi.Target IsNot Nothing AndAlso multi.Target.GetType().IsSubclassOf(GetType(Control)) Then
                            Dim frm As Control = CType(multi.Target, Control)
                            frm.Invoke(multi, New Object() {sender})
                            trusted = True 'We can't just BeginInvoke with a work queue storm problem
                        End If
                    End If

                    ' Every other handler runs directly on the thread that reached the end state.
                    If Not trusted Then
                        DirectCast(handler, StateMachineBase.ReachedEndStateEventHandler).Invoke(sender)
                        'The problem with BeginInvoke is it leads to serious issues with queue saturation
                    End If

                Next

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Custom implementation of reset for managed state machines. This one waits until
    ''' the state machine is no longer registered.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Reset()
        'Wait till its unregistered 
        If Not mEndStateFlag Then
            Throw New StateException("EndStateReset")
        End If
        ' Spins without pausing until no managed thread holds the machine. After that, mInitial is
        ' set so Start can run again.
        Do While StateManager.IsStateMachineRegistered(Me)
            '---Keep trying until it successfully leaves.
        Loop
        mInitial = True

        MyBase.Reset()
    End Sub

End Class
