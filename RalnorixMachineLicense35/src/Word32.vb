Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

''' <summary>
''' Wraps a UInt32 so that addition and subtraction wrap modulo 2^32, as the SHA-256 rounds require,
''' instead of raising overflow errors; ManagedSha256 does all its word arithmetic through this
''' type.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure Word32

    Private _value As UInt32

    ''' <summary>
    ''' Builds the 32-bit all-ones mask: Int32.MaxValue held as Int64 and shifted left gives
    ''' &amp;HFFFFFFFE, and Or 1 gives &amp;HFFFFFFFF. It is kept as both Int64 and UInt64 for the
    ''' signed and unsigned constructors.
    ''' </summary>
    Shared Sub New()
        _mask = Int32.MaxValue
        _mask <<= 1
        _mask = _mask Or 1L
        _umask = Convert.ToUInt64(_mask)
    End Sub

    Public Shared ReadOnly Property umask() As UInt64
        Get
            Return _umask
        End Get
    End Property

    Public Sub New(ByVal u As UInt32)
        _value = u
    End Sub

    Public Sub New(ByVal u As UInt64)
        ' Only the low 32 bits are kept, so &H100000001 becomes 1 and Convert.ToUInt32 cannot
        ' overflow.
        _value = Convert.ToUInt32(u And _umask)
    End Sub

    Public Sub New(ByVal u As Int64)
        ' For negative input, the mask keeps the two's complement low bits, so -1 becomes
        ' &HFFFFFFFF.
        _value = Convert.ToUInt32(u And _mask)
    End Sub

    Public Sub New(ByVal u As Int32)
        ' The Int32 is sign-extended to Int64 before the mask is applied, so -2 becomes
        ' &HFFFFFFFE.
        _value = Convert.ToUInt32(u And _mask)
    End Sub

    Public Shared Operator =(ByVal a As Word32, ByVal b As Word32) As Boolean
        If a._value = b._value Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <>(ByVal a As Word32, ByVal b As Word32) As Boolean
        If a._value <> b._value Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <<(ByVal a As Word32, ByVal b As Integer) As Word32
        ' Bits shifted past bit 31 are dropped by the UInt32 shift, and VB masks the shift count
        ' to 0 through 31.
        Return CType(a._value << b, Word32)
    End Operator

    Public Shared Operator >>(ByVal a As Word32, ByVal b As Integer) As Word32
        Return CType(a._value >> b, Word32)
    End Operator


    Public Shared Widening Operator CType(ByVal a As Word32) As UInt32
        Return a._value
    End Operator

    Public Shared Widening Operator CType(ByVal a As UInt32) As Word32
        Return New Word32(a)
    End Operator

    Public Shared Operator +(ByVal a As Word32, ByVal b As Word32) As Word32
        'Uses the limited unsigned values to perform a maths operation without overflow errors.
        Dim u As UInt64 = a._value

        ' For example, &HFFFFFFFF + 2 sums to &H100000001 in UInt64, and the UInt64 constructor
        ' trims it to 1.
        u += b._value
        Return New Word32(u)
    End Operator

    Public Shared Operator -(ByVal a As Word32, ByVal b As Word32) As Word32
        'Uses the limited signed values to perform a maths operation without overflow errors.
        Dim u As Int64 = a._value

        ' For example, 1 - 2 gives -1 as Int64, which the Int64 constructor maps to &HFFFFFFFF.
        u -= b._value
        Return New Word32(u)
    End Operator

    Public Shared Operator Xor(ByVal a As Word32, ByVal b As Word32) As Word32
        Return CType(a._value Xor b._value, Word32)
    End Operator

    Public Shared Operator And(ByVal a As Word32, ByVal b As Word32) As Word32
        Return CType(a._value And b._value, Word32)
    End Operator

    Public Shared Operator Or(ByVal a As Word32, ByVal b As Word32) As Word32
        Return CType(a._value Or b._value, Word32)
    End Operator

    Private Shared _umask As UInt64
    Private Shared _mask As Int64
End Structure

Partial Public Class ManagedSha256
    Inherits SHA256

#Region "Initialization"

    Public Sub New()
        ' The new arrays start zeroed, so only the hash state needs setting: the eight state
        ' words, one 64-byte block buffer and the 64-word schedule.
        m_rgSHAdWords = New Word32(7) {}
        m_buf = New Byte(63) {}
        m_X = New Word32(63) {}

        InitHash()
    End Sub

#End Region

#Region "Private Implementation"

    Private m_buf As Byte()
    ''' <summary>
    ''' This is the total number of bytes hashed; its low six bits give the buffered count, and
    ''' multiplied by 8 it becomes the encoded message length.
    ''' </summary>
    Private m_bufferValid As Long

    Private m_rgSHAdWords As Word32()

    '// W array
    Private m_X As Word32()

    '// final result
    Private Function EndHash() As Byte()
        Dim hashBytes As Byte()


        Dim PadLen As Integer
        Dim LenHi As Int64
        Dim padding As Byte()


        hashBytes = New Byte(31) {}
        ' PadLen is the space left in the current block, and padding needs the &H80 byte plus
        ' eight length bytes, so at least 9. For example, 55 buffered bytes give exactly 9; 56
        ' give 8, so the padding grows to 72 and spills into a second block; 0 buffered gives a
        ' full 64-byte block.
        PadLen = 64 - CInt(m_bufferValid And 63)
        If PadLen <= 8 Then
            '//If no room for 64-bit length, round up to the next block.
            PadLen += 64
        End If

        padding = New Byte(PadLen - 1) {}
        padding(0) = &H80


        '// output the length of the entire hashed data, in bits
        LenHi = m_bufferValid * 8

        ' The bit length goes big-endian into the last eight padding bytes; the bytes between &H80
        ' and the length stay zero from array creation.
        padding(PadLen - 8) = CByte((LenHi >> 56) And &HFFL)
        padding(PadLen - 7) = CByte((LenHi >> 48) And &HFFL)
        padding(PadLen - 6) = CByte((LenHi >> 40) And &HFFL)
        padding(PadLen - 5) = CByte((LenHi >> 32) And &HFFL)
        padding(PadLen - 4) = CByte((LenHi >> 24) And &HFFL)
        padding(PadLen - 3) = CByte((LenHi >> 16) And &HFFL)
        padding(PadLen - 2) = CByte((LenHi >> 8) And &HFFL)
        padding(PadLen - 1) = CByte(LenHi And &HFFL)
        ' The padding ends exactly on a block boundary, so every block gets processed. This call
        ' also raises m_bufferValid, which is why LenHi was taken first.
        HashData(padding, 0, padding.Length)

        ' Output the hash
        WordsToBytes(hashBytes, m_rgSHAdWords, 8)
        ' HashValue is the HashAlgorithm base field behind the Hash property.
        HashValue = hashBytes

        Return hashBytes
    End Function

    '// This function retrieves a bit
    Private Shared Function ch(ByVal x As Word32, ByVal y As Word32, ByVal z As Word32) As Word32
        ' Xor with all ones acts as bitwise Not, so each result bit comes from y where x is 1 and
        ' from z where x is 0. For example, x=&HF0, y=&HAA, z=&H55 gives &HA0 Xor &H05 = &HA5.
        Return (x And y) Xor ((x Xor CType(UInteger.MaxValue, Word32)) And z)
    End Function

    Protected Overrides Sub HashCore(ByVal rgb As Byte(), ByVal ibStart As Integer, ByVal cbSize As Integer)
        HashData(rgb, ibStart, cbSize)
    End Sub

    Protected Overrides Function HashFinal() As Byte()
        Return EndHash()
    End Function


    ''' <summary>
    ''' Besides restoring the state, this clears the buffer and schedule so that no bytes of the
    ''' previous message remain.
    ''' </summary>
    Public Overrides Sub Initialize()
        InitHash()
        Array.Clear(m_buf, 0, m_buf.Length)
        Array.Clear(m_X, 0, m_X.Length)
    End Sub

    '// Initialize the hash
    Private Sub InitHash()
        ' The byte count restarts at zero, and the eight words below are the SHA-256 initial hash
        ' values every message starts from.
        m_bufferValid = 0

        m_rgSHAdWords(0) = &H6A09E667UI
        m_rgSHAdWords(1) = &HBB67AE85UI
        m_rgSHAdWords(2) = &H3C6EF372UI
        m_rgSHAdWords(3) = &HA54FF53AUI
        m_rgSHAdWords(4) = &H510E527FUI
        m_rgSHAdWords(5) = &H9B05688CUI
        m_rgSHAdWords(6) = &H1F83D9ABUI
        m_rgSHAdWords(7) = &H5BE0CD19UI

    End Sub


    ''' <summary>
    ''' Each result bit is the value held by at least two of x, y and z; Word32 arguments widen to
    ''' UInt32 here.
    ''' </summary>
    Private Shared Function maj(ByVal x As UInt32, ByVal y As UInt32, ByVal z As UInt32) As UInt32
        Return (x And y) Xor (x And z) Xor (y And z)
    End Function

    Private Shared Function RotateRight(ByVal w As UInt32, ByVal n As Integer) As UInt32
        ' Bits shifted out at the low end come back in at the top; for example, RotateRight(1, 1)
        ' gives &H80000000. Callers pass n from 2 to 25.
        Return w >> n Or w << (32 - n)
    End Function


#End Region

End Class
