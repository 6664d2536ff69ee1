''' <summary>
''' This attribute is used to mark classes or methods which should be obfuscated
''' using the LicenseProvider obfuscation. Currently unimplemented.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method Or AttributeTargets.Field)> _
Class ObfuscateAttribute
    Inherits Attribute
End Class

''' <summary>
''' Indicates here should be no obfuscation for this class or method.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Method Or AttributeTargets.Field Or AttributeTargets.Parameter)> _
Class DoNotObfuscateAttribute
    Inherits Attribute
End Class

''' <summary>
''' Used to mark an obfuscatable block.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)> _
Class ObfuscateBlockAttribute
    Inherits Attribute

    ''' <summary>
    ''' Stored only and never read back within this class.
    ''' </summary>
    Private _block As String

    ''' <summary>
    ''' AllowMultiple lets one assembly carry several of these attributes, each with its own block
    ''' string.
    ''' </summary>
    Sub New(ByVal block As String)
        _block = block
    End Sub
End Class
