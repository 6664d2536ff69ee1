Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Serialize a dictionary, or the contents of a dictionary
''' </summary>
''' <remarks>This cannot directly serialize a dictionary which isn't possible.
''' </remarks>
Public Class DictionarySerializer
    Implements System.Xml.Serialization.IXmlSerializable

    Private m_dictionary As IDictionary

    Private Shared Function StringToStream(ByVal source As String) As MemoryStream
        Dim strm As New MemoryStream
        Dim s As New StreamWriter(strm)
        s.Write(source)
        s.Flush()
        strm.Seek(0, SeekOrigin.Begin)
        Return strm
    End Function

    Private Shared Function StreamToString(ByVal strm As Stream) As String
        strm.Seek(0, SeekOrigin.Begin)
        Dim r As New StreamReader(strm)
        Return r.ReadToEnd
    End Function


    ''' <summary>
    ''' Creates an empty DictionarySerializer
    ''' </summary>
    Public Sub New()
        m_dictionary = New Hashtable
    End Sub


    ''' <summary>
    ''' Creates a DictionaryXmlSerializer object that serializes 
    ''' the specified Dictionary.
    ''' </summary>
    ''' <param name="sourcedictionary">Dictionary to serialize</param>
    Public Sub New(ByVal sourcedictionary As IDictionary)
        m_dictionary = sourcedictionary
    End Sub

    ''' <summary>
    ''' Serialize an object to an XML string
    ''' </summary>
    ''' <param name="obj">Object to be serialized</param>
    ''' <remarks>This works on any object (unlike the extension stuff for some reason)</remarks>
    Public Shared Function XmlSerialize(ByVal obj As Object) As String
        If obj Is Nothing Then
            Return Nothing
        End If
        Dim strm As New IO.MemoryStream
        Dim s As New XmlSerializer(obj.GetType)
        s.Serialize(strm, obj)

        XmlSerialize = StreamToString(strm)
        strm.Close()


    End Function

    Public Shared Function XmlDeserialize(ByVal source As String, ByVal typename As String) As Object

        Dim strm As Stream = StringToStream(source)
        Dim s As New XmlSerializer(Type.GetType(typename, False, True))
        XmlDeserialize = s.Deserialize(strm)
        strm.Close()


    End Function

    ''' <summary>
    ''' Serialize a Dictionary to the passed stream
    ''' </summary>
    ''' <param name="strm">Stream</param>
    ''' <param name="dictionary">Dictionary</param>
    Public Shared Sub Serialize(ByVal strm As Stream, ByVal dictionary As IDictionary)
        Dim ds As New DictionarySerializer(dictionary)
        Dim dict As New XmlSerializer(GetType(DictionarySerializer))
        dict.Serialize(strm, ds)
    End Sub

    ''' <summary>
    ''' Deserialize a Dictionary from a stream
    ''' </summary>
    ''' <param name="strm">Source stream, positions at start of Dictionary</param>
    ''' <returns>Hashtable containing Dictionary data</returns>
    Public Shared Function Deserialize(ByVal strm As Stream) As IDictionary
        Dim dict As New XmlSerializer(GetType(DictionarySerializer))
        Dim ds As DictionarySerializer = dict.Deserialize(strm)
        Deserialize = ds.m_dictionary
    End Function

    ''' <summary>
    ''' Serialize Dictionary to a string
    ''' </summary>
    ''' <param name="dictionary">Dictionary to serialize</param>
    ''' <returns>String containing serializable data</returns>
    Public Shared Function Serialize(ByVal dictionary As IDictionary) As String
        If dictionary Is Nothing Then
            Return Nothing
        End If
        Dim strm As New IO.MemoryStream
        Serialize(strm, dictionary)
        Serialize = StreamToString(strm)
        strm.Close()
    End Function

    ''' <summary>
    ''' Deserialize a Dictionary from a string
    ''' </summary>
    ''' <param name="s">String containing dictionary serialization</param>
    ''' <returns>Dictionary containing original data</returns>
    Public Shared Function Deserialize(ByVal s As String) As IDictionary
        Dim m As MemoryStream = StringToStream(s)
        Deserialize = Deserialize(m)
        m.Close()
    End Function

    ''' <summary>
    ''' Serialize Dictionary to a byte array
    ''' </summary>
    ''' <param name="dictionary">Dictionary to serialize</param>
    ''' <returns>Byte array containing serializable data</returns>
    Public Shared Function BSerialize(ByVal dictionary As IDictionary) As Byte()
        If dictionary Is Nothing Then Return Nothing
        Dim m As New IO.MemoryStream
        Serialize(m, dictionary)
        BSerialize = Array.CreateInstance(GetType(Byte), m.Length)
        m.Seek(0, SeekOrigin.Begin)
        m.Read(BSerialize, 0, BSerialize.Length)
    End Function

    ''' <summary>
    ''' Deserialize a Dictionary from a byte array
    ''' </summary>
    ''' <param name="b">Byte array</param>
    ''' <returns>Dictionary containing original data</returns>
    Public Shared Function BDeserialize(ByVal b() As Byte) As IDictionary
        If b Is Nothing Then Return Nothing
        Dim m As New MemoryStream(b)
        BDeserialize = Deserialize(m)
        m.Close()
    End Function

    ''' <summary>
    ''' IXMLSerializable implementation for XmlSerializer
    ''' </summary>
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml

        reader.Read()
        reader.ReadStartElement("dictionary")
        While reader.NodeType <> Xml.XmlNodeType.EndElement
            reader.ReadStartElement("item")
            Dim key As Object
            Dim keytype As String = reader.ReadElementString("keytype")
            Dim value As Object
            Dim valuetype As String = reader.ReadElementString("valuetype")

            If keytype = GetType(String).FullName Then
                key = reader.ReadElementString("key")
            Else
                Dim skey As New XmlSerializer(Type.GetType(keytype, False, True))
                key = skey.Deserialize(reader)
            End If

            If valuetype = GetType(String).FullName Then
                value = reader.ReadElementString("value")
            Else
                Dim svalue As New XmlSerializer(Type.GetType(valuetype, False, True))
                value = svalue.Deserialize(reader)
            End If

            reader.ReadEndElement()
            reader.MoveToContent()
            m_dictionary.Add(key, value)
        End While
        reader.ReadEndElement()
    End Sub

    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        writer.WriteStartElement("dictionary")

        For Each key As Object In m_dictionary.Keys
            Dim value As Object = m_dictionary(key)
            ' A Nothing value is written as a nil Object. Types other than String carry their
            ' assembly, so ReadXml finds them outside mscorlib and this assembly too.
            Dim valuetype As Type = If(value Is Nothing, GetType(Object), value.GetType)
            writer.WriteStartElement("item")
            writer.WriteElementString("keytype", If(TypeOf key Is String, key.GetType.FullName, key.GetType.AssemblyQualifiedName))
            writer.WriteElementString("valuetype", If(TypeOf value Is String, valuetype.FullName, valuetype.AssemblyQualifiedName))

            If TypeOf key Is String Then
                writer.WriteElementString("key", key.ToString)
            Else
                Dim skey As New XmlSerializer(key.GetType)
                skey.Serialize(writer, key)
            End If

            If TypeOf value Is String Then
                writer.WriteElementString("value", value.ToString)
            Else
                Dim svalue As New XmlSerializer(valuetype)
                svalue.Serialize(writer, value)
            End If

            writer.WriteEndElement()

        Next
        writer.WriteEndElement()
    End Sub
End Class
