Imports System.Numerics
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The installation-code format shared by client and server. A code GUID and an application's
''' password give the code text (five groups of five upper-case letters or digits and one more,
''' joined by dashes), and the text with the same password gives the GUID back. The text holds
''' the GUID's 122 random bits (version 4 GUIDs; the version and variant bits are implied),
''' masked with a hash of the password, times a check range plus a check value hashed from the
''' password and the GUID. Text read with another password gives another GUID and IsValid False.
''' </summary>
Public Class InstallationCode2
    Private Const Digits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    Private Const CodeLength As Integer = 26
    Private Shared ReadOnly RandomRange As BigInteger = BigInteger.Pow(2, 122)
    Private Shared ReadOnly CheckRange As BigInteger = BigInteger.Pow(36, CodeLength) / RandomRange
    Private m_Guid As System.Guid
    Private m_Valid As Boolean = True

    ''' <summary>A code for a new random GUID.</summary>
    Public Sub New()
        Me.New(System.Guid.NewGuid())
    End Sub

    Public Sub New(ByVal CodeGuid As System.Guid)
        m_Guid = CodeGuid
    End Sub

    ''' <summary>Reads the code text (dashes optional) with the application's password.</summary>
    Public Sub New(ByVal Code As String, ByVal Password As String)
        Dim text As String = If(Code, "").Replace("-", "")
        Dim v As BigInteger = 0
        m_Valid = text.Length = CodeLength
        For Each c As Char In text
            If Digits.IndexOf(c) < 0 Then m_Valid = False : Return
            v = v * 36 + Digits.IndexOf(c)
        Next
        If Not m_Valid Then Return
        Dim r As BigInteger = BigInteger.Divide(v, CheckRange) Xor Mask(Password)
        If r >= RandomRange Then m_Valid = False : Return
        m_Guid = ToGuid(r)
        m_Valid = BigInteger.Remainder(v, CheckRange) = Check(Password)
    End Sub

    ''' <summary>The code text of this GUID for the application's password.</summary>
    Default Public ReadOnly Property Item(ByVal Password As String) As String
        Get
            Dim v As BigInteger = (FromGuid() Xor Mask(Password)) * CheckRange + Check(Password)
            Dim chars(CodeLength - 1) As Char
            For i As Integer = CodeLength - 1 To 0 Step -1
                chars(i) = Digits(CInt(BigInteger.Remainder(v, 36)))
                v = BigInteger.Divide(v, 36)
            Next
            Dim s As New String(chars)
            Return String.Join("-", s.Substring(0, 5), s.Substring(5, 5), s.Substring(10, 5), s.Substring(15, 5), s.Substring(20, 5), s.Substring(25))
        End Get
    End Property

    ''' <summary>False when the text was not made with this password, or is not a code at all.</summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return m_Valid
        End Get
    End Property

    ''' <summary>The code GUID as stored by the server (lower-case, no braces).</summary>
    Public ReadOnly Property Guid() As String
        Get
            Return m_Guid.ToString()
        End Get
    End Property

    Private Function FromGuid() As BigInteger
        Dim b() As Byte = m_Guid.ToByteArray()
        Dim r As BigInteger = 0
        For i As Integer = 0 To 15
            Select Case i
                Case 7 : r = (r << 4) Or (b(i) And &HF)
                Case 8 : r = (r << 6) Or (b(i) And &H3F)
                Case Else : r = (r << 8) Or b(i)
            End Select
        Next
        Return r
    End Function

    Private Shared Function ToGuid(ByVal r As BigInteger) As System.Guid
        Dim b(15) As Byte
        For i As Integer = 15 To 0 Step -1
            Dim bits As Integer = If(i = 7, 4, If(i = 8, 6, 8))
            b(i) = CByte(r And ((1 << bits) - 1))
            r >>= bits
        Next
        b(7) = b(7) Or CByte(&H40)
        b(8) = b(8) Or CByte(&H80)
        Return New System.Guid(b)
    End Function

    Private Shared Function Mask(ByVal Password As String) As BigInteger
        Return BigInteger.Remainder(Hash("mask", Password), RandomRange)
    End Function

    Private Function Check(ByVal Password As String) As BigInteger
        Return BigInteger.Remainder(Hash(m_Guid.ToString(), Password), CheckRange)
    End Function

    Private Shared Function Hash(ByVal Salt As String, ByVal Password As String) As BigInteger
        Using sha As SHA256 = SHA256.Create()
            Dim h() As Byte = sha.ComputeHash(Encoding.UTF8.GetBytes(Salt & ":" & Password))
            ReDim Preserve h(h.Length) ' a trailing zero byte keeps the number positive
            Return New BigInteger(h)
        End Using
    End Function
End Class
