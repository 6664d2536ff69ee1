''' <summary>
''' A diagnostics switch named "StateCoderSwitch" whose integer setting is read as a bit mask of
''' TraceOptions, and the base Switch class may load that setting from application configuration
''' under that name. Each On property tests a single bit, so a setting of 10 (8 Or 2) turns on only
''' OnExceptionReceived and OnMessageReceived. All (255) sets every defined bit, while Off and
''' Undefined are both 0 and turn every property false. Level casts between the setting and the enum
''' without a range check, so undefined bits are kept as they are.
''' </summary>
Public Class SCTraceSwitch
    Inherits System.Diagnostics.Switch

    <FlagsAttribute()> Public Enum TraceOptions As Integer
        Off = 0
        Undefined = 0
        EnterState = 1
        MessageReceived = 2
        StateTransition = 4
        ExceptionReceived = 8
        FinalState = 16
        Reset = 32
        All = 255
    End Enum

    Public Sub New()
        MyBase.New("StateCoderSwitch", "StateCoder state machine tracing")
    End Sub

    Public Property Level() As TraceOptions
        Get
            Return CType(SwitchSetting, TraceOptions)
        End Get
        Set(ByVal Value As TraceOptions)
            SwitchSetting = CInt(Value)
        End Set
    End Property

    Public ReadOnly Property OnEnterState() As Boolean
        Get
            Return (SwitchSetting And TraceOptions.EnterState) <> 0
        End Get
    End Property

    Public ReadOnly Property OnMessageReceived() As Boolean
        Get
            Return (SwitchSetting And TraceOptions.MessageReceived) <> 0
        End Get
    End Property

    Public ReadOnly Property OnStateTransition() As Boolean
        Get
            Return (SwitchSetting And TraceOptions.StateTransition) <> 0
        End Get
    End Property

    Public ReadOnly Property OnExceptionReceived() As Boolean
        Get
            Return (SwitchSetting And TraceOptions.ExceptionReceived) <> 0
        End Get
    End Property

    Public ReadOnly Property OnFinalState() As Boolean
        Get
            Return (SwitchSetting And TraceOptions.FinalState) <> 0
        End Get
    End Property

    Public ReadOnly Property OnReset() As Boolean
        Get
            Return (SwitchSetting And TraceOptions.Reset) <> 0
        End Get
    End Property
End Class
