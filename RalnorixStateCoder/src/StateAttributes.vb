Imports System.Reflection

'Attributes that allow automatic loading of a state machine

<AttributeUsage(AttributeTargets.Class)> Public Class InitialStateAttribute
    Inherits Attribute
End Class

<AttributeUsage(AttributeTargets.Class)> Public Class FinalStateAttribute
    Inherits Attribute
End Class

''' <summary>
''' AllowMultiple lets one machine class list each of its states with one attribute per state.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)> Public Class ContainsStateAttribute
    Inherits Attribute

    Private mName As String
    ''' <summary>
    ''' StateTypeName must be the full type name including its namespace, because
    ''' Assembly.GetType is given it unchanged.
    ''' </summary>
    Public Sub New(ByVal StateTypeName As String)
        Name = StateTypeName
    End Sub

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    'Load a state object and set its status
    Public Function LoadStateObject(ByRef StateType As Integer, ByVal machine As StateMachineBase) As State
        Dim curAssm As Assembly
        Dim Type As System.Type = Nothing
        Dim curTypeName As String = mName
        Dim curAssemblies() As Assembly = AppDomain.CurrentDomain.GetAssemblies()

        'find the assembly that contains our current type
        For Each curAssm In curAssemblies
            Type = curAssm.GetType(curTypeName)
            If Not (Type Is Nothing) Then Exit For
        Next

        If Type Is Nothing Then
            Throw New StateInvalidException(curTypeName)
        End If

        If Not (Type.IsSubclassOf(GetType(State))) Then
            Throw New StateInvalidException(curTypeName)
        End If

        'Determine if the class has any of our interesting attributes
        Dim MyAttributes() As Object = Type.GetCustomAttributes(False)
        Dim curattr As Object
        For Each curattr In MyAttributes
            ' A class marked both initial and final throws, in whichever order the two
            ' attributes come.
            If TypeOf curattr Is InitialStateAttribute Then
                If StateType = 2 Then
                    Throw New StateException("InitialAndEndMatch")
                End If
                StateType = 1
            End If
            If TypeOf curattr Is FinalStateAttribute Then
                If StateType = 1 Then
                    Throw New StateException("InitialAndEndMatch")
                End If
                StateType = 2
            End If
        Next

        'Create the actual new state and attach it to the machine
        Dim CurState As State = DirectCast(Activator.CreateInstance(Type), State)
        CurState.SetMachine(machine)

        Return CurState
    End Function ' LoadStateObject
End Class
