Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Xml

''' <summary>
''' This class contains various cryptographic functions provided by 
''' the framework, wrapped in try..catch blocks, together with
''' a custom SHA256 algorithm.
''' </summary>
''' <remarks>This file would be safe to release, but care has been taken
''' to keep code specifically related to licensing internal.
''' </remarks>
Friend Class LicenseCrypto2

    '*
    ' * This is an arbitrary vector, used for the rijndael algorithm.
    ' 
    Private Shared m_DefaultVector As Byte() = {9, &H22, &HD2, &H7A, 46, 8, &HD6, &H4D, &H62, 22, &HF4, &HBB, 29, 46, &H99, &H9A}

    '   
    'Check for FIPS Compliance. This becomes True if the operating system is set to FIPS-Compliant 
    'crypto, in which case we should use the AES library rather than the Rijndael managed implementation.
    '   
    Private Shared m_UseFIPS As Boolean = False
    Private Shared m_UseManagedSha256 As Boolean = False
    Private Shared m_DidCheck As Boolean = False

    ''' <summary>
    ''' Checks to see if the system is in a "FIPS Compliant" state.
    ''' This becomes relevant in how to provide implementations
    ''' of certain cryptographic primitives.
    ''' </summary>
    ''' <remarks>Under .NET in FIPS Compliance mode, an exception is thrown.</remarks>
    Public Shared ReadOnly Property UseFips() As Boolean
        Get
            If m_DidCheck Then Return m_UseFIPS

            Try
                Dim r As New RijndaelManaged
                LicenseCrypto.LogDiagnostic("Succesfully created RijndaelManaged object in UseFIPS", TraceLevel.Info)
            Catch ex As InvalidOperationException
                m_UseFIPS = True
                LicenseCrypto.LogDiagnostic("m_UseFIPS set to True after error ", ex, TraceLevel.Info)

                'Some computers don't have the SHA256 Crypto Service Provider, in which case
                'the custom SHA256 implementation is used instead.
                Try
                    Dim sha As New SHA256CryptoServiceProvider
                Catch ex2 As PlatformNotSupportedException
                    LicenseCrypto.LogDiagnostic("m_UseManagedSha256 set to True after error ", ex2, TraceLevel.Info)
                    m_UseManagedSha256 = True
                End Try
            Finally
                m_DidCheck = True
            End Try

            Return m_UseFIPS

        End Get
    End Property

    ''' <summary>
    ''' Decrypt a block of data symmetrically
    ''' </summary>
    ''' <param name="dataBuffer">Buffer containing the encrypted data</param>
    ''' <param name="key">The encryption key.</param>
    ''' <param name="vector">Optional vector.</param>
    Friend Shared Function Decrypt(ByVal dataBuffer As Byte(), ByVal key As Byte(), Optional ByVal vector As Byte() = Nothing) As Byte()

        If UseFips Then
            Return DecryptAes(dataBuffer, key, vector)
        End If

        Dim rm As RijndaelManaged = Nothing
        Try
            rm = New RijndaelManaged()

            Return DecryptWith(rm, dataBuffer, key, vector)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (rm Is Nothing) Then
                rm.Clear()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Decrypt a block of data symmetrically using AES
    ''' </summary>
    ''' <param name="dataBuffer">Buffer containing the encrypted data</param>
    ''' <param name="key">The encryption key.</param>
    ''' <param name="vector">Optional vector.</param>
    <SecuritySafeCritical()> _
    Friend Shared Function DecryptAes(ByVal dataBuffer As Byte(), ByVal key As Byte(), Optional ByVal vector As Byte() = Nothing) As Byte()

        Dim acsp As AesCryptoServiceProvider = Nothing
        Try
            GetSerializationPermissions().Assert()
        Catch ex As Exception
        End Try

        Try
            acsp = New AesCryptoServiceProvider()

            Return DecryptWith(acsp, dataBuffer, key, vector)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (acsp Is Nothing) Then
                acsp.Clear()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Generic symmetric decryption using the provided algorithm.
    ''' </summary>
    ''' <param name="sa">Symmetric Algorithm</param>
    ''' <param name="dataBuffer">Buffer containing the encrypted data</param>
    ''' <param name="key">The encryption key.</param>
    ''' <param name="vector">Optional vector.</param>
    Friend Shared Function DecryptWith(ByVal sa As SymmetricAlgorithm, ByVal dataBuffer As Byte(), ByVal key As Byte(), Optional ByVal vector As Byte() = Nothing) As Byte()
        Dim decryptorTransform As ICryptoTransform = Nothing

        Try

            sa.KeySize = 256

            ' We'll be using the CBC algorithm. This adds some security
            ' because a known plaintext attack is less effective than
            ' the simple EBC algorithm.
            sa.BlockSize = 128
            sa.FeedbackSize = 128

            sa.Key = key

            If vector Is Nothing Then
                sa.IV = m_DefaultVector
            Else
                sa.IV = vector
            End If

            ' Create a decryptor to perform the stream transform.
            decryptorTransform = sa.CreateDecryptor()

            Dim memStream As New MemoryStream(dataBuffer)
            Dim BufferLen As Integer = dataBuffer.Length

            Dim decryptStream As New CryptoStream(memStream, decryptorTransform, CryptoStreamMode.Read)

            Dim decryptedStream As New MemoryStream()

            If BufferLen > sa.BlockSize \ 8 Then
                'make room for padding in buffer
                BufferLen -= sa.BlockSize \ 8

                Dim tempbuf(BufferLen) As Byte
                decryptStream.Read(tempbuf, 0, BufferLen)
                decryptedStream.Write(tempbuf, 0, BufferLen)
            End If

            Dim onebyte As Integer
            Do
                onebyte = decryptStream.ReadByte()
                If onebyte < 0 Then
                    Exit Do
                End If
                decryptedStream.WriteByte(Convert.ToByte(onebyte))
            Loop

            Return decryptedStream.ToArray

        Catch ex As Exception
            Throw ex
        Finally
            If decryptorTransform IsNot Nothing Then
                decryptorTransform.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Decrypt a document into XML
    ''' Successful decryption does not indicate that the key is valid!
    ''' </summary>
    ''' <param name="VaultBuf">Buffer containing the encrypted data.</param>
    ''' <param name="key">Required key.</param>
    Friend Shared Function DecryptXml(ByVal VaultBuf As Byte(), ByVal key As Byte()) As XmlDocument
        Dim rm As RijndaelManaged = Nothing

        If UseFips Then
            Return DecryptXmlAes(VaultBuf, key)
        End If

        Try
            rm = New RijndaelManaged()
            Return DecryptXmlWith(rm, VaultBuf, key)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (rm Is Nothing) Then
                rm.Clear()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Decrypt a document into XML using AES
    ''' Successful decryption does not indicate that the key is valid!
    ''' </summary>
    ''' <param name="VaultBuf">Buffer containing the encrypted data.</param>
    ''' <param name="key">Required key.</param>
    Friend Shared Function DecryptXmlAes(ByVal VaultBuf As Byte(), ByVal key As Byte()) As XmlDocument
        Dim acsp As AesCryptoServiceProvider = Nothing
        Try
            GetSerializationPermissions().Assert()
        Catch ex As Exception
        End Try

        Try
            acsp = New AesCryptoServiceProvider()
            Return DecryptXmlWith(acsp, VaultBuf, key)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (acsp Is Nothing) Then
                acsp.Clear()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Decrypt a document into XML using generic symmetric encryption
    ''' </summary>
    ''' <param name="sa">Symmetric Algorithm</param>
    ''' <param name="VaultBuf">Buffer containing the encrypted data.</param>
    ''' <param name="key">Required key.</param>
    Friend Shared Function DecryptXmlWith(ByVal sa As SymmetricAlgorithm, ByVal VaultBuf As Byte(), ByVal key As Byte()) As XmlDocument
        Dim decryptorTransform As ICryptoTransform = Nothing

        Try
            sa.KeySize = 256

            ' We'll be using the CBC algorithm. This adds some security
            ' because a known plaintext attack is less effective than
            ' the simple EBC algorithm.
            sa.BlockSize = 128
            sa.FeedbackSize = 128

            sa.Key = key
            sa.IV = m_DefaultVector

            ' Create a decryptor to perform the stream transform.
            decryptorTransform = sa.CreateDecryptor()

            Dim memstream As New MemoryStream(VaultBuf)


            Dim cstream As New CryptoStream(memstream, decryptorTransform, _
                CryptoStreamMode.Read)

            ' Do the actual decryption
            Dim xdoc As New XmlDocument
            xdoc.Load(cstream)

            Return xdoc

        Catch ex As Exception
            Throw ex
        Finally
            If decryptorTransform IsNot Nothing Then
                decryptorTransform.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Given an XML document, create an encrypted buffer.
    ''' </summary>
    ''' <param name="xdoc">XML Document to turn into ciphertext</param>
    ''' <param name="key">Set on return to key.</param>
    Friend Shared Function EncryptXml(ByVal xdoc As XmlDocument, ByRef key As Byte()) As Byte()

        Dim rm As RijndaelManaged = Nothing

        If UseFips Then
            Return EncryptXmlAes(xdoc, key)
        End If

        Try
            rm = New RijndaelManaged()

            Return EncryptXmlWith(rm, xdoc, key)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (rm Is Nothing) Then
                rm.Clear()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Given an XML document, create an encrypted buffer using AES.
    ''' </summary>
    ''' <param name="xdoc">XML Document to turn into ciphertext</param>
    ''' <param name="key">Set on return to key.</param>
    <SecuritySafeCritical()> _
    Friend Shared Function EncryptXmlAes(ByVal xdoc As XmlDocument, ByRef key As Byte()) As Byte()
        Dim acsp As AesCryptoServiceProvider = Nothing
        Try
            GetSerializationPermissions().Assert()
        Catch ex As Exception
        End Try

        Try
            acsp = New AesCryptoServiceProvider()

            Return EncryptXmlWith(acsp, xdoc, key)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (acsp Is Nothing) Then
                acsp.Clear()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Given an XML document, use generic symmetric crypto to encrypt
    ''' </summary>
    ''' <param name="sa">Symmetric Algorithm</param>
    ''' <param name="xdoc">XML Document to turn into ciphertext</param>
    ''' <param name="key">Set on return to key.</param>
    Friend Shared Function EncryptXmlWith(ByVal sa As SymmetricAlgorithm, ByVal xdoc As XmlDocument, ByRef key As Byte()) As Byte()
        Dim encryptorTransform As ICryptoTransform = Nothing
        Dim cstream As CryptoStream = Nothing

        Try
            sa.KeySize = 256

            ' We'll be using the CBC algorithm. This adds some security
            ' because a known plaintext attack is less effective than
            ' the simple EBC algorithm.
            sa.BlockSize = 128
            sa.FeedbackSize = 128
            sa.IV = m_DefaultVector

            ' Generate a new key to use for this encryption, then put it.
            sa.GenerateKey()
            key = sa.Key

            ' Create a encryptor to perform the stream transform.
            encryptorTransform = sa.CreateEncryptor()

            Dim memstream As New MemoryStream()

            cstream = New CryptoStream(memstream, encryptorTransform, _
                CryptoStreamMode.Write)

            ' Do the actual encryption.

            ' Save the document to the Crypto stream.
            ' This will write to the underlying encryption stream.

            xdoc.Save(cstream)
            cstream.Flush()
            cstream.FlushFinalBlock()

            Return memstream.ToArray

        Catch ex As Exception
            Throw ex
        Finally
            If Not (cstream Is Nothing) Then
                cstream.Close()
            End If
            If encryptorTransform IsNot Nothing Then
                encryptorTransform.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Encrypt a block of data symmetrically.
    ''' </summary>
    ''' <param name="dataBuffer">Data to encrypt.</param>
    ''' <param name="key">The encryption key.</param>
    ''' <param name="vector">Optonal vector. Normally uses an internal default vector.</param>
    ''' <remarks>Returns Nothing on failure.</remarks>
    Friend Shared Function Encrypt(ByVal dataBuffer As Byte(), ByVal key As Byte(), Optional ByVal vector As Byte() = Nothing) As Byte()

        Dim rm As RijndaelManaged = Nothing

        If UseFips Then
            Return EncryptAes(dataBuffer, key, vector)
        End If

        ' Create an instance of the algorithm and set the key to use.
        Try
            rm = New RijndaelManaged()

            Return EncryptWith(rm, dataBuffer, key, vector)
        Catch ex As Exception
            Return Nothing
        Finally
            If Not (rm Is Nothing) Then
                rm.Clear()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Encrypt a block of data symmetrically using AES.
    ''' </summary>
    ''' <param name="dataBuffer">Data to encrypt.</param>
    ''' <param name="key">The encryption key.</param>
    ''' <param name="vector">Optonal vector. Normally uses an internal default vector.</param>
    ''' <remarks>Returns Nothing on failure.</remarks>
    <SecuritySafeCritical()> _
    Friend Shared Function EncryptAes(ByVal dataBuffer As Byte(), ByVal key As Byte(), Optional ByVal vector As Byte() = Nothing) As Byte()
        Dim acsp As AesCryptoServiceProvider = Nothing
        Try
            GetSerializationPermissions().Assert()
        Catch ex As Exception
        End Try

        Try
            acsp = New AesCryptoServiceProvider()

            Return EncryptWith(acsp, dataBuffer, key, vector)
        Catch ex As Exception
            Return Nothing
        Finally
            If Not (acsp Is Nothing) Then
                acsp.Clear()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Encrypt a block of data using generic symmetric crypto.
    ''' </summary>
    ''' <param name="sa">Symmetric Algorithm</param>
    ''' <param name="dataBuffer">Data to encrypt.</param>
    ''' <param name="key">The encryption key.</param>
    ''' <param name="vector">Optonal vector. Normally uses an internal default vector.</param>
    Friend Shared Function EncryptWith(ByVal sa As SymmetricAlgorithm, ByVal dataBuffer As Byte(), ByVal key As Byte(), Optional ByVal vector As Byte() = Nothing) As Byte()

        Dim encryptorTransform As ICryptoTransform = Nothing
        Dim cstream As CryptoStream = Nothing

        Try
            sa.KeySize = 256

            ' We'll be using the CBC algorithm. This adds some security
            ' because a known plaintext attack is less effective than
            ' the simple EBC algorithm.
            sa.BlockSize = 128
            sa.FeedbackSize = 128

            sa.Key = key

            If vector Is Nothing Then
                sa.IV = m_DefaultVector
            Else
                sa.IV = vector
            End If

            ' Create a encryptor to perform the stream transform.
            encryptorTransform = sa.CreateEncryptor()

            Dim memstream As New MemoryStream()

            cstream = New CryptoStream(memstream, encryptorTransform, _
                CryptoStreamMode.Write)

            cstream.Write(dataBuffer, 0, dataBuffer.Length)
            cstream.Flush()
            cstream.FlushFinalBlock()

            Return memstream.ToArray()

        Catch ex As Exception
            Throw ex
        Finally
            If Not (cstream Is Nothing) Then
                cstream.Close()
            End If
            If Not (encryptorTransform Is Nothing) Then
                encryptorTransform.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Generate a random key.
    ''' </summary>
    ''' <returns>Returns the key.</returns>
    Friend Shared Function GenerateKey() As Byte()

        If UseFips Then
            Return GenerateKeyAes()
        End If

        Dim rm As New RijndaelManaged()
        Dim key As Byte() = GenerateKeyWith(rm)
        rm.Clear()
        Return key

    End Function

    <SecuritySafeCritical()> _
    Friend Shared Function GenerateKeyAes() As Byte()
        Try
            GetSerializationPermissions().Assert()
        Catch ex As Exception
        End Try

        Dim acsp As New AesCryptoServiceProvider()

        Dim key As Byte() = GenerateKeyWith(acsp)
        acsp.Clear()
        Return key

    End Function

    Friend Shared Function GenerateKeyWith(ByVal sa As SymmetricAlgorithm) As Byte()
        sa.KeySize = 256
        sa.BlockSize = 128
        sa.FeedbackSize = 128

        'Set the default vector
        sa.IV = m_DefaultVector

        'Generate a random key.
        sa.GenerateKey()

        Return sa.Key
    End Function

    ''' <summary>
    ''' Hash a string and returns just the required number of bytes.
    ''' </summary>
    ''' <param name="str">String to hash</param>
    ''' <returns>Returns 16 bytes of the SHA1 hash of the string, starting at offset 2.</returns>
    Friend Shared Function HashToKey(ByVal str As String) As Byte()
        Dim ret(15) As Byte
        Dim sha1 As Byte() = Sha1Hash(str)
        Array.Copy(sha1, 2, ret, 0, 16)
        Return ret
    End Function

    Friend Shared Function Sha1Hash(ByVal str As String) As Byte()
        If UseFips Then
            Return Sha1CspHash(str)
        End If

        Dim sha1m As New SHA1Managed()
        sha1m.ComputeHash(GetStringBytes(str, False))
        Dim ret As Byte() = sha1m.Hash
        sha1m.Clear()
        Return ret
    End Function

    ''' <summary>
    ''' Uses the SHA-256 algorithm to produce a hash digest for a string.
    ''' </summary>
    ''' <param name="str">String to hash.</param>
    ''' <param name="useutf8">Set True to use UTF8 encoding</param>
    ''' <returns>Returns 32 byte buffer containing the hash.</returns>
    Friend Shared Function Sha256Hash(ByVal str As String, Optional ByVal useutf8 As Boolean = False) As Byte()

        If m_UseManagedSha256 Then Return Sha256ManagedHash(str, useutf8)

        If UseFips Then
            Return Sha256CspHash(str, useutf8)
        End If

        Dim sha256 As New SHA256Managed()
        sha256.ComputeHash(GetStringBytes(str, useutf8))
        Dim ret As Byte() = sha256.Hash
        sha256.Clear()
        Return ret
    End Function

    Friend Shared Function Sha1CspHash(ByVal str As String) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider()
        sha1.ComputeHash(GetStringBytes(str, False))
        Dim ret As Byte() = sha1.Hash
        sha1.Clear()
        Return ret
    End Function

    Friend Shared Function Sha256CspHash(ByVal str As String, Optional ByVal useutf8 As Boolean = False) As Byte()
        Dim sha256 As New SHA256CryptoServiceProvider
        sha256.ComputeHash(GetStringBytes(str, useutf8))
        Dim ret As Byte() = sha256.Hash
        sha256.Clear()
        Return ret
    End Function

    Friend Shared Function Sha256ManagedHash(ByVal str As String, Optional ByVal useutf8 As Boolean = False) As Byte()
        Dim sha256 As New ManagedSha256
        sha256.ComputeHash(GetStringBytes(str, useutf8))
        Dim ret As Byte() = sha256.Hash
        sha256.Clear()
        Return ret
    End Function

    ''' <summary>
    ''' Converts a string to an array of bytes.
    ''' </summary>
    ''' <param name="str">String to convert</param>
    ''' <param name="useutf8">Set True to use UTF8 encoding, otherwise ASCII is used</param>
    Friend Shared Function GetStringBytes(ByVal str As String, Optional ByVal useutf8 As Boolean = False) As System.Byte()
        If useutf8 Then
            Return System.Text.Encoding.UTF8().GetBytes(str)
        End If

        Return System.Text.Encoding.ASCII().GetBytes(str)
    End Function

    ''' <summary>
    ''' Convert a buffer to an ASCII string. String will be the same length.
    ''' Does not fail.
    ''' </summary>
    ''' <param name="buf"></param>
    Friend Shared Function BytesToAscii(ByVal buf As Byte()) As String
        Return System.Text.Encoding.ASCII().GetString(buf)
    End Function

    Private Shared Function GetSerializationPermissions() As PermissionSet
        Dim pset As New PermissionSet(PermissionState.None)
        pset.AddPermission(New SecurityPermission(SecurityPermissionFlag.SerializationFormatter))
        Return pset
    End Function

End Class
