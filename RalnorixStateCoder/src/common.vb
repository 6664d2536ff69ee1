Imports System.Threading

''' <summary>
''' A state transition delegate is the target for a state machine event
''' or method that starts a new state.
''' </summary>
''' <param name="EnteringState">The name of the state being entered.</param>
Public Delegate Sub StateTransition(ByVal EnteringState As String)

''' <summary>
''' Various options to state machine creation
''' </summary>

<Flags()> Public Enum StateMachineFlags
    None = 0
    ' We create the state machine in a new thread
    CreateInNewThread = 1
    ' Whenever the state machine is aborted, force the state machine into the end state
    ForceEndStateOnAbort = 2
    ' Raise the end state transition event after signalling the end state transition to 
    ' any state machine waiting for a join.
    ' This flag applies only to state machines not in a SMThread group.
    RaiseEndStateEventAfterSignal = 4
End Enum

''' <summary>
''' The parsing type is the mode of parsing. Each parsing type represents one
''' style of determining when a message is ready. LineBreak parsing identifies that each message
''' is a single line of text and that the lines are terminated by line breaks.
''' Regular expression parsing is implemented in terms of a regular expression, where each match
''' represents one message.
''' Custom parsing means that a custom function determines if the current message is ready.
''' </summary>
Public Enum ParsingType
    LineBreak = 1
    RegularExpression = 98
    Custom = 99
End Enum

''' <summary>
''' Flags that affect operation of the parsing stream reader
''' </summary>
<Flags()> Public Enum ParsingStreamReaderFlags
    None = 0
    ' The start of a new message is not implied by the last message ending, but is explicitly
    ' specified.
    RequireExplicitStart = 1
    ' The final characters of the stream are queued as a message.
    QueueFinalChars = 2
    ReadSingleChars = 4
End Enum

''' <summary>
''' The reasons for a license exception
''' </summary>
Public Enum RalnorixLicenseExceptionType
    InvalidInstallationCode = 0
    NoRegistryAccess = 1
    ReinstallAttempt = 2
    InvalidRuntimeCertificate = 3
    InvalidEmbeddedCertificate = 4
    InvalidDistributionCertificate = 5
    DuplicateInstallCodeLicenseViolation = 6
    ProductNotInstalled = 7
    DuplicateEmbeddedCodeLicenseViolation = 8
    InvalidEmbeddedInstallCode = 9
End Enum

''' <summary>
''' A parser that splits incoming chars into messages on a queue
''' </summary>
Public Interface IMessageParser
    Sub Parse(ByVal que As Queue, ByRef Chars() As Char)
End Interface

''' <summary>
''' A state machine that receives messages from its active message sources
''' </summary>
Public Interface IStateMachine
    ''' <summary>
    ''' Nothing means the machine is finished with its group and is removed on the next pass.
    ''' The group thread may shrink this array in place when a one-shot source fires.
    ''' </summary>
    Property ActiveMessageSources() As IMessageSource()
    ''' <summary>
    ''' A machine in its end state is removed without being sent a StateAbortException.
    ''' </summary>
    ReadOnly Property InEndState() As Boolean
    ''' <summary>
    ''' The group thread calls this one message at a time under its call lock, so a handler is
    ''' never re-entered by its own group.
    ''' </summary>
    Sub SendMessage(ByVal Message As Object, ByVal Source As IMessageSource)
    ''' <summary>
    ''' Also receives StateTimeoutException, StateAbortException and failures from message
    ''' retrieval. Exceptions thrown from here are ignored.
    ''' </summary>
    Sub SendException(ByVal ex As Exception)
End Interface
