''' <summary>A caller-made system identifier (the client API's AdditionalSystemIdentifiers).</summary>
Friend Class FixedIdentifier
    Implements ISystemIdentifier
    Private ReadOnly _name As String, _values As String()
    ''' <summary>
    ''' Values returns the array exactly as passed, so one value and several values (ParamArray)
    ''' both work; nothing is validated.
    ''' </summary>
    Friend Sub New(name As String, ParamArray values As String())
        _name = name
        _values = values
    End Sub
    Public ReadOnly Property Name As String Implements ISystemIdentifier.Name
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property Values As String() Implements ISystemIdentifier.Values
        Get
            Return _values
        End Get
    End Property
End Class
