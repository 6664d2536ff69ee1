'A dynamic state is a state object whose name is supplied when it is created.
Public MustInherit Class DynamicState
    Inherits State
    ''' <summary>
    ''' Set once by the constructor and never changed, so the state's name is fixed for its
    ''' lifetime.
    ''' </summary>
    Private _name As String ' Will be set via constructor

    Public Sub New(ByVal StateName As String)
        _name = StateName
    End Sub

    ''' <summary>
    ''' NotOverridable so ToString always returns the constructor's name; trace events record
    ''' the current state through ToString. A Nothing StateName gives Nothing here.
    ''' </summary>
    Public NotOverridable Overrides Function ToString() As String
        Return _name
    End Function

End Class

''' <summary>
''' Typed variant of DynamicState, with the same name handling and typed Machine access as
''' State(Of T).
''' </summary>
Public MustInherit Class DynamicState(Of StateMachineBaseType As StateMachineBase)
    Inherits DynamicState
    'For strong typing, a state class can inherit from this derived generic class
    'instead of from DynamicState. This class is generic to allow for strong typing
    'for a state object to access its containing machine. This allows a state
    'object to directly interact with other states, without any extra machine 
    'level messages.

    Friend Overloads Sub SetMachine(ByVal o As StateMachineBaseType)
        MyBase.SetMachine(o)
    End Sub

    Protected Overridable Shadows ReadOnly Property Machine() As StateMachineBaseType
        Get
            Return MyBase.Machine
        End Get
    End Property

    Public Sub New(ByVal StateName As String)
        MyBase.New(StateName)
    End Sub
End Class
