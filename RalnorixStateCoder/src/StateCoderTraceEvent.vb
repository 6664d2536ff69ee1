' Captures a snapshot of one state machine event as strings, so a trace listener such as
' SCTraceListener can store or print it after the machine has moved on. The constructor copies the
' machine's name, type name and current state at the moment of the call, then fills only the
' fields its TraceOptions kind needs. EventType and ToString both read the kept kind, which the
' constructor reduces to Off for any value it doesn't handle.
Imports System.Text
Public Class StateCoderTraceEvent

    ''' <summary>
    ''' After construction this holds one single named option; combined flags and All are replaced
    ''' by Off.
    ''' </summary>
    Private mTraceType As SCTraceSwitch.TraceOptions
    Private mMachineName As String
    Private mMachineType As String
    Private mMessage As String
    Private mMessageSource As String
    Private mState As String
    Private mException As String

    Public ReadOnly Property EventType() As String
        Get
            Return [Enum].GetName(GetType(SCTraceSwitch.TraceOptions), mTraceType)
        End Get
    End Property

    Public ReadOnly Property MachineName() As String
        Get
            Return mMachineName
        End Get
    End Property

    Public ReadOnly Property MachineType() As String
        Get
            Return mMachineType
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return mMessage
        End Get
    End Property

    Public ReadOnly Property MessageSource() As String
        Get
            Return mMessageSource
        End Get
    End Property

    Public ReadOnly Property CurrentState() As String
        Get
            Return mState
        End Get
    End Property

    Public ReadOnly Property ExceptionDescription() As String
        Get
            Return mException
        End Get
    End Property

    ''' <summary>
    ''' The ex argument is read only for ExceptionReceived and source only for MessageReceived; each
    ''' must be non-Nothing in its case, since ToString is called on it without a check.
    ''' </summary>
    Public Sub New(ByVal TraceType As SCTraceSwitch.TraceOptions, ByVal Machine As StateMachineBase, ByVal msg As Object, ByVal source As Object, ByVal ex As Exception)
        mMachineName = Machine.Name
        mMachineType = Machine.GetType.Name
        ' Machine and its current state must not be Nothing, or construction throws.
        mState = Machine.mCurrentState.ToString

        mTraceType = TraceType
        Select Case TraceType
            Case SCTraceSwitch.TraceOptions.ExceptionReceived
                ' Keeps the full exception text, stack trace included, followed by the message
                ' again after a colon.
                mException = ex.ToString & ":" & ex.Message
            Case SCTraceSwitch.TraceOptions.MessageReceived
                If msg IsNot Nothing Then
                    ' A failing ToString on the message is swallowed, which leaves Message as
                    ' Nothing so the event is still recorded.
                    Try
                        mMessage = msg.ToString()
                    Catch exx As Exception
                    End Try
                End If
                mMessageSource = source.ToString
            Case SCTraceSwitch.TraceOptions.EnterState, SCTraceSwitch.TraceOptions.StateTransition, SCTraceSwitch.TraceOptions.FinalState, SCTraceSwitch.TraceOptions.Reset
                'absolutely nothing
            Case Else
                ' Any other kind, such as a combined mask, becomes Off, so ToString returns
                ' Nothing for it.
                mTraceType = SCTraceSwitch.TraceOptions.Off
        End Select
    End Sub

    ''' <summary>
    ''' Gives the type name alone when the name is empty or Nothing; otherwise type Pump with name
    ''' Main yields "Pump (Main)".
    ''' </summary>
    Private Function GetMachineId() As String
        If mMachineName IsNot Nothing AndAlso mMachineName.Length > 0 Then
            Return mMachineType & " (" & mMachineName & ")"
        End If
        Return mMachineType
    End Function

    Public Overrides Function ToString() As String
        Select Case mTraceType
            Case SCTraceSwitch.TraceOptions.Reset
                Return GetMachineId() & ": State machine reset"
            Case SCTraceSwitch.TraceOptions.FinalState
                Return GetMachineId() & ": In final state"
            Case SCTraceSwitch.TraceOptions.EnterState
                Return GetMachineId() & ": Entering State: " & mState
            Case SCTraceSwitch.TraceOptions.StateTransition
                Return GetMachineId() & ": Transition to State: " & mState
            Case SCTraceSwitch.TraceOptions.MessageReceived
                ' Builds a four-line text; the last line ends right after its label when no
                ' message text was captured.
                Dim sb As New StringBuilder
                sb.Append(GetMachineId)
                sb.Append(": Message Received")
                sb.Append(vbCrLf)
                sb.Append("  for state: ")
                sb.Append(mState)
                sb.Append(vbCrLf)
                sb.Append("  Source is: ")
                sb.Append(mMessageSource)
                sb.Append(vbCrLf)
                sb.Append("  Message is: ")
                If mMessage IsNot Nothing Then
                    sb.Append(mMessage)
                End If
                Return sb.ToString
            Case SCTraceSwitch.TraceOptions.ExceptionReceived
                Dim sb As New StringBuilder
                sb.Append(GetMachineId)
                sb.Append(": Exception Received")
                sb.Append(vbCrLf)
                sb.Append("  for state: ")
                sb.Append(mState)
                sb.Append(vbCrLf)
                sb.Append("  Exception is: ")
                sb.Append(mException)
                Return sb.ToString
            Case Else
                Return Nothing
        End Select
    End Function
End Class
