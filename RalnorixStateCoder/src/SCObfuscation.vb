''' <summary>
''' ObfuscateAttribute is used to specify that obfuscation is acceptable for the member, field, or class to
''' which it is applied. When not applied to anything else, applies to the state or message type
''' </summary>
''' <remarks></remarks>
<System.AttributeUsage( _
System.AttributeTargets.Class _
Or System.AttributeTargets.Struct _
Or System.AttributeTargets.Method _
Or System.AttributeTargets.Field _
)> _
Friend Class ObfuscateAttribute
    Inherits System.Attribute

End Class

''' <summary>
''' Forces the specified language member, field, parameter, or class to not be renamed when an obfuscator is used. 
''' </summary>
<System.AttributeUsage( _
System.AttributeTargets.Class _
Or System.AttributeTargets.Struct _
Or System.AttributeTargets.Method _
Or System.AttributeTargets.Field _
Or System.AttributeTargets.Parameter _
)> _
Friend Class DoNotObfuscateAttribute
    Inherits System.Attribute

End Class

''' <summary>
''' Specifies the name of the obfuscation block and its start.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)> _
Friend Class ObfuscateBlockAttribute
    Inherits System.Attribute

    ''' <summary>
    ''' Applies only at assembly level and may be repeated, one instance per block name.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        BlockName = Name
    End Sub

    Private BlockName As String


End Class
