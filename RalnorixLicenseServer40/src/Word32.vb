''' <summary>
''' Unsigned 32 bit value whose arithmetic wraps around instead of overflowing.
''' </summary>
''' <remarks></remarks>
Public Structure Word32
    ''' <summary>
    ''' The only instance state; every operator reads and rebuilds this raw unsigned value.
    ''' </summary>
    Private n As UInt32

    Private Shared _umask As ULong
    Private Shared mask As Int64

    Public Shared ReadOnly Property umask() As ULong
        Get
            Return _umask
        End Get
    End Property

    ''' <summary>
    ''' Builds the 32-bit all-ones mask: Int32.MaxValue shifted left once gives &amp;HFFFFFFFE, and
    ''' Or 1 makes &amp;HFFFFFFFF, kept as Int64 and ULong for the wide constructors.
    ''' </summary>
    Shared Sub New()
        mask = Int32.MaxValue
        mask <<= 1
        mask = mask Or 1L
        _umask = Convert.ToUInt64(mask)
    End Sub

    Public Sub New(ByVal u As UInt32)
        n = u
    End Sub
    ''' <summary>
    ''' Keeps only the low 32 bits, so larger values wrap instead of making Convert.ToUInt32 throw.
    ''' </summary>
    Public Sub New(ByVal u As UInt64)
        n = Convert.ToUInt32(u And _umask)
    End Sub
    ''' <summary>
    ''' Negative inputs wrap too: -1 And &amp;HFFFFFFFF gives 4294967295. An Int32 argument is
    ''' sign-extended to Int64 first, so it behaves the same.
    ''' </summary>
    Public Sub New(ByVal u As Int64)
        n = Convert.ToUInt32(u And mask)
    End Sub
    Public Sub New(ByVal u As Int32)
        n = Convert.ToUInt32(u And mask)
    End Sub

    Public Shared Operator =(ByVal x As Word32, ByVal y As Word32) As Boolean
        If x.n = y.n Then
            Return True
        End If
        Return False
    End Operator

    Public Shared Operator <>(ByVal x As Word32, ByVal y As Word32) As Boolean
        If x.n <> y.n Then
            Return True
        End If
        Return False
    End Operator

    ''' <summary>
    ''' Shifts the raw UInt32; bits pushed past bit 31 are lost.
    ''' </summary>
    Public Shared Operator <<(ByVal x As Word32, ByVal y As Int32) As Word32
        Return CType(x.n << y, Word32)
    End Operator

    Public Shared Operator >>(ByVal x As Word32, ByVal y As Int32) As Word32
        Return CType(x.n >> y, Word32)
    End Operator

    Public Shared Widening Operator CType(ByVal u As Word32) As UInt32
        Return u.n
    End Operator

    Public Shared Widening Operator CType(ByVal u As UInt32) As Word32
        Return New Word32(u)
    End Operator

    ''' <summary>
    ''' Adds in 64 bits so the carry survives, then the UInt64 constructor drops it: &amp;HFFFFFFFF
    ''' + 1 gives &amp;H100000000, stored as 0.
    ''' </summary>
    Public Shared Operator +(ByVal x As Word32, ByVal y As Word32) As Word32
        Dim add As UInt64 = x.n
        add = add + y.n
        Return New Word32(add)
    End Operator

    ''' <summary>
    ''' Subtracts in Int64 so the result can go negative, and the Int64 constructor wraps it: 0 - 1
    ''' gives -1, stored as &amp;HFFFFFFFF.
    ''' </summary>
    Public Shared Operator -(ByVal x As Word32, ByVal y As Word32) As Word32
        Dim add As Int64 = x.n
        add = add - y.n
        Return New Word32(add)
    End Operator

    Public Shared Operator Xor(ByVal x As Word32, ByVal y As Word32) As Word32
        Return CType(x.n Xor y.n, Word32)
    End Operator

    Public Shared Operator And(ByVal x As Word32, ByVal y As Word32) As Word32
        Return CType(x.n And y.n, Word32)
    End Operator

    Public Shared Operator Or(ByVal x As Word32, ByVal y As Word32) As Word32
        Return CType(x.n Or y.n, Word32)
    End Operator
End Structure
