'A State object is defined by inheriting from this class and overriding the methods/events that 
'are to be defined for this state. Leaving out a method or event is treated as if it is inherited 
'for the current state.

Public MustInherit Class State(Of StateMachineBaseType As StateMachineBase)
    Inherits State
    'For strong typing, a state class can inherit from this derived generic class
    'instead of from State. This class is generic to allow for strong typing
    'for a state object to access its containing machine. This allows a state
    'object to directly interact with other states, without any extra machine 
    'level messages.

    Friend Overloads Sub SetMachine(ByVal o As StateMachineBaseType)
        ' Accepts only the typed machine, so a typed state cannot be attached to a machine of
        ' another type through this overload.
        MyBase.SetMachine(o)
    End Sub

    ''' <summary>
    ''' Returns the object the base property holds, typed as StateMachineBaseType, so a state
    ''' can call its own machine's members without casting.
    ''' </summary>
    Protected Overridable Shadows ReadOnly Property Machine() As StateMachineBaseType
        Get
            Return MyBase.Machine
        End Get
    End Property

    'The usual constructor for the state does nothing. It is not strictly
    'necessary to declare it to implement the state object.
    Public Sub New(ByVal Machine As StateMachineBaseType)
        MyBase.New(Machine)
    End Sub

    ''' <summary>
    ''' Lets a derived state declare a parameterless constructor; LoadStateObject creates states
    ''' that way and attaches the machine afterwards.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub

End Class
