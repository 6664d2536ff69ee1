' Turns a date into an encrypted Base64 string and back, keyed by a passphrase passed through
' LicenseCrypto2.HashToKey. Each encoder serializes the date into a memory stream, either with
' BinaryFormatter or XmlSerializer, then encrypts the bytes and Base64-encodes them. DecodeDate
' reverses those steps. Because it cannot tell which encoder made the text, it tries XML first,
' then binary with simple assembly names, then binary with full names. Both directions must use
' the same passphrase.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Security.Permissions
Imports System.Security
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Friend Class DateCodec

    ''' <summary>
    ''' Returns date encrypted as a B64 encoded string
    ''' Date is serialized with binary serialization.
    ''' </summary>
    ''' <history>
    ''' Date     Reason
    ''' 09/05/06 Serialize with requested permissions.
    ''' 12/02/07 Binary serialization
    ''' </history>
    <System.Security.SecuritySafeCritical>
    Friend Shared Function EncodeDateBinary(ByVal dat As Date, ByVal sPhrase As String) As String
        Dim FS As New System.IO.MemoryStream
        Dim fazz As New BinaryFormatter
        Dim holder As New PermissionSet(PermissionState.None)
        holder.AddPermission(New SecurityPermission(SecurityPermissionFlag.SerializationFormatter))
        ' The assertion lets serialization proceed even when callers lack the formatter
        ' permission, and it stays in effect for the rest of the method.
        holder.Assert()
        ' Simple style records the assembly name without version details, which is the binary form
        ' DecodeDate tries first.
        fazz.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
        fazz.Serialize(FS, dat)
        FS.Flush()
        ' ToArray copies the whole stream contents whatever the current position, so no rewind is
        ' needed before encrypting.
        Dim outbuf() As Byte = LicenseCrypto2.Encrypt(FS.ToArray, LicenseCrypto2.HashToKey(sPhrase), Nothing)

        FS.Close()
        Return Convert.ToBase64String(outbuf)
    End Function

    <System.Security.SecuritySafeCritical>
    Friend Shared Function EncodeDateXml(ByVal dat As Date, ByVal sPhrase As String) As String
        Dim FS As New System.IO.MemoryStream
        Dim fazz As New XmlSerializer(GetType(Date))
        Dim holder As New PermissionSet(PermissionState.None)
        holder.AddPermission(New SecurityPermission(SecurityPermissionFlag.SerializationFormatter))
        holder.Assert()
        fazz.Serialize(FS, dat)
        FS.Flush()
        Dim outbuf() As Byte = LicenseCrypto2.Encrypt(FS.ToArray, LicenseCrypto2.HashToKey(sPhrase), Nothing)

        FS.Close()
        Return Convert.ToBase64String(outbuf)
    End Function


    Friend Shared Function DecodeDate(ByVal sMsg As String, ByVal sPhrase As String) As Date
        Dim ser As BinaryFormatter


        ' Invalid Base64 or a decryption failure throws straight out of this method, before any
        ' format is tried.
        Dim buf() As Byte = LicenseCrypto2.Decrypt(Convert.FromBase64String(sMsg), LicenseCrypto2.HashToKey(sPhrase), Nothing)

        Dim ms As New System.IO.MemoryStream(buf)

        Dim serX As New XmlSerializer(GetType(Date))
        Dim datX As Date
        Try
            ' Any exception here, including binary data that is not XML, falls through to the
            ' binary attempts.
            datX = CType(serX.Deserialize(ms), Date)
            ms.Close()
            Return datX
        Catch ex As Exception
            'Do nothing, we'll try with the binary formatter
        End Try

        ser = New BinaryFormatter
        ser.Binder = New DateOnlyBinder
        Dim dVal As Date
        Try
            ser.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
            ' The XML attempt may have moved the position, so the stream is rewound before each
            ' binary read.
            ms.Seek(0, SeekOrigin.Begin)
            dVal = CType(ser.Deserialize(ms), Date)
        Catch ex As Exception
            'We'll try full format
            ser.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Full
            ms.Seek(0, SeekOrigin.Begin)
            ' If this last attempt also fails, the exception propagates to the caller and the
            ' stream is not closed.
            dVal = CType(ser.Deserialize(ms), Date)

        End Try
        ms.Close()
        Return dVal

    End Function

    ' Only a date may be read back from the binary data.
    Private NotInheritable Class DateOnlyBinder
        Inherits SerializationBinder

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Only the full type name is compared and the assembly name is ignored, so both
            ' assembly styles pass.
            If typeName = GetType(Date).FullName Then
                Return GetType(Date)
            End If
            ' Throwing here rejects any other type, and the simple-style attempt's catch then
            ' retries with full style.
            Throw New SerializationException("Unexpected type in date data: " & typeName)
        End Function
    End Class
End Class
