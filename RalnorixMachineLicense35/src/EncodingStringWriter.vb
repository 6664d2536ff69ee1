' StringWriter that reports the Encoding given to its constructor instead of the base default,
' while the text still collects in memory or in the supplied StringBuilder.
Imports System.IO
Imports System.Text


Class EncodingStringWriter
    Inherits StringWriter

    Private enc As Encoding

    Public Sub New(ByVal encoding As Encoding)
        MyBase.New()
        enc = encoding
    End Sub

    Public Sub New(ByVal builder As StringBuilder, ByVal encoding As Encoding)
        MyBase.New(builder)
        enc = encoding
    End Sub

    Public Overrides ReadOnly Property Encoding() As Encoding
        Get
            Return enc
        End Get
    End Property
End Class
