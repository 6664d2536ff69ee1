''' <summary>
''' SHA256 hash algorithm implemented in managed code using Word32 arithmetic.
''' </summary>
''' <remarks></remarks>
Public Class ManagedSha256
	Inherits System.Security.Cryptography.SHA256

	'Vars 
	Private Shared mask As Long
	Private Shared umask As ULong
	Private mState(7) As Word32
	''' <summary>
	''' Total bytes hashed so far, not bits; converted to bits when padding.
	''' </summary>
	Private count As Long
	Private buffer(63) As Byte
    Private mSchedule(63) As Word32

	Public Sub New()
		' Set the initial hash state
		ResetState()
	End Sub 'New

	'______________________________________________________________________
	'SHA256 Final Transform
	'
	'Ends the hash computation
	'After ending the hash computation, the object data is no longer valid 
	'and the Initialize() method must be called again.
	Private Function FinalHash() As Byte()
		Dim hash As Byte() = New Byte(31) {}
		Dim nZeros As Integer

		' Pad to 448 mod 512
		nZeros = 64 - CType(count And 63, Integer)
		If nZeros <= 8 Then nZeros += 64
		Dim bits As Long
		Dim padding As Byte() = New Byte(nZeros - 1) {}

		padding(0) = 128 ' &10000000
		' The length field is the message length in bits, big-endian: 3 bytes gives 24.
		bits = count * 8

		padding(nZeros - 8) = CType((bits >> 56) And 255, Byte)
		padding(nZeros - 7) = CType((bits >> 48) And 255, Byte)
		padding(nZeros - 6) = CType((bits >> 40) And 255, Byte)
		padding(nZeros - 5) = CType((bits >> 32) And 255, Byte)
		padding(nZeros - 4) = CType((bits >> 24) And 255, Byte)
		padding(nZeros - 3) = CType((bits >> 16) And 255, Byte)
		padding(nZeros - 2) = CType((bits >> 8) And 255, Byte)
		padding(nZeros - 1) = CType(bits And 255, Byte)

		' Hash padding
		HashData(padding, 0, padding.Length)

		' Return hash
		WordsToBytes(hash, mState, 8)

		' Set this to the HashValue
		Me.HashValue = hash

		Return hash
	End Function 'FinalHash

	'______________________________________________________________________
	'Run the hashing algorithm
	Private Sub HashData(ByVal partIn As Byte(), ByVal ibStart As Integer, ByVal cbSize As Integer)
		Dim inputLen As Integer = cbSize
		Dim bufferLen As Integer
		Dim partInLen As Integer
		Dim partInBase As Integer

		' Initialize 
		partInBase = ibStart

		partInLen = inputLen
		' Bytes already waiting in the buffer from earlier calls; read before count is increased.
		bufferLen = CType(count And 63, Integer)
		count += inputLen

		Dim pState As Word32()
		Dim pbuffer As Byte()
        Dim pSchedule() As Word32

        ' These name the same arrays, so the transform updates mState and buffer in place.
        pState = mState
		pbuffer = buffer
		pSchedule = mSchedule

		' Top up a partly filled buffer to a full block first, so later full blocks start at
		' offset 0.
		If (bufferLen > 0 AndAlso bufferLen + inputLen >= 64) Then
			System.Buffer.BlockCopy(partIn, partInBase, buffer, bufferLen, 64 - bufferLen)
			partInBase += (64 - bufferLen)
			partInLen -= (64 - bufferLen)

			SHA256Transform(pSchedule, pState, pbuffer)
			bufferLen = 0
		End If

		' Copy the remaining input data into our buffer...
		While partInLen >= 64
			System.Buffer.BlockCopy(partIn, partInBase, buffer, 0, 64)
			partInBase += 64
			partInLen -= 64
			SHA256Transform(pSchedule, pState, pbuffer)
		End While

		' A tail of fewer than 64 bytes waits in the buffer for the next call or for the padding.
		If partInLen > 0 Then
			System.Buffer.BlockCopy(partIn, partInBase, buffer, bufferLen, partInLen)
		End If

	End Sub 'HashData

	Private Shared Function Ch(ByVal x As Word32, ByVal y As Word32, ByVal z As Word32) As Word32
		' x Xor all-ones is the bitwise Not of x: each bit comes from y where x is 1 and from z
		' where x is 0.
		Return CType(((x And y) Xor ((x Xor CType(UInt32.MaxValue, Word32)) And z)), Word32)
	End Function 'Ch

    '______________________________________________________________________
    'HashCore
    '
    'Used to calculate the hash value of the state of the object.
    Protected Overrides Sub HashCore(ByVal rgb() As Byte, ByVal ibStart As Integer, ByVal cbSize As Integer)
        ' Do the hash computation.
        HashData(rgb, ibStart, cbSize)
    End Sub 'HashCore

    '______________________________________________________________________
    'Helper function
    '
    'Used to finalise the hash and clear the resources
    Protected Overrides Function HashFinal() As Byte()
        ' Do the hash finalisation and return the hash value.
        Return FinalHash()
    End Function 'HashFinal

    Public Overrides Sub Initialize()
        ' Reset object to original values
        ResetState()

        '
        ' Initial memory fillings - this may not be necessary but I doubt it hurts.
        '

        System.Array.Clear(buffer, 0, buffer.Length)
        ' mSchedule is rebuilt for every block, so clearing it only drops data from the last block.
        System.Array.Clear(mSchedule, 0, mSchedule.Length)

    End Sub 'Initialize

    Private Sub ResetState()
        Me.count = 0

        ' SHA-256 initial hash values; any change alters every digest.
        mState(0) = &H6A09E667UI
        mState(1) = &HBB67AE85UI
        mState(2) = &H3C6EF372UI
        mState(3) = &HA54FF53AUI
        mState(4) = &H510E527FUI
        mState(5) = &H9B05688CUI
        mState(6) = &H1F83D9ABUI
        mState(7) = &H5BE0CD19UI
    End Sub 'ResetState

    Private Shared Function Maj(ByVal a As UInt32, ByVal b As UInt32, ByVal c As UInt32) As UInt32
        Return ((a And b) Xor (a And c) Xor (b And c))
    End Function 'MAJ

    ''' <summary>
    ''' Rotate right by y bits: RotateRight(&amp;H1UI, 1) = &amp;H80000000UI.
    ''' </summary>
    Private Shared Function RotateRight(ByVal x As UInt32, ByVal y As Integer) As UInt32
        Return ((x >> y) Or (x << (32 - y)))
    End Function 'RotateRight

    Private Shared Sub SHA256ExpandMessageBlocks(ByVal data() As Word32)
        Dim t As Integer
        For t = 16 To 63
            ' Sigma0 here (rotations 17 and 19, shift 10) is applied to word t-2 and Sigma1
            ' (rotations 7 and 18, shift 3) to word t-15; the sums wrap mod 2^32 through Word32
            ' addition.
            data(t) = CType((Sigma0(data(t - 2)) + data(t - 7) + Sigma1(data(t - 15)) + data(t - 16)), Word32)
        Next t

    End Sub 'SHA256ExpandMessageBlocks

    ''' <summary>
    ''' Main hashing routine. Takes the 64 byte block held in the buffer, expands it
    ''' into the message schedule and applies the 64 rounds of SHA-256, eight rounds
    ''' per pass, adding the result to the hash state.
    ''' </summary>
    ''' <param name="data">Message schedule</param>
    ''' <param name="hash">Hash State</param>
    ''' <param name="buffer">Block of bytes to hash</param>
    Private Shared Sub SHA256Transform(ByRef data() As Word32, ByRef hash() As Word32, ByRef buffer() As Byte)
        Dim I As Integer
        Dim D As Word32
        Dim E As Word32
        Dim F As Word32
        Dim H As Word32
        Dim G As Word32
        Dim A As Word32 = hash(0)
        Dim B As Word32 = hash(1)
        Dim C As Word32 = hash(2)
        Const SZ As Integer = 16
        '
        ' Initialize working variables
        '
        D = hash(3)
        E = hash(4)
        F = hash(5)
        G = hash(6)
        H = hash(7)

        ' Initialize the list with our content. Values between 0-15
        BytesToWords(data, SZ, buffer)
        SHA256ExpandMessageBlocks(data)

        Dim A2 As Word32
        Dim A3 As Word32
        Dim A4 As Word32
        Dim E1 As Word32
        Dim E2 As Word32
        Dim E4 As Word32
        Dim E3 As Word32
        Dim T1 As Word32
        Dim A1 As Word32
        For I = 0 To 63
            T1 = H + CType(Sum1(E), Word32) + Ch(E, F, G) + K(I) + data(I)
            E1 = D + T1
            A1 = T1 + Sum0(A) + CType(Maj(A, B, C), Word32)
            I += 1
            T1 = G + CType(Sum1(E1), Word32) + Ch(E1, E, F) + K(I) + data(I)
            E2 = C + T1
            A2 = T1 + Sum0(A1) + CType(Maj(A1, A, B), Word32)
            I += 1
            T1 = F + CType(Sum1(E2), Word32) + Ch(E2, E1, E) + K(I) + data(I)
            E3 = B + T1
            A3 = T1 + Sum0(A2) + CType(Maj(A2, A1, A), Word32)
            I += 1
            T1 = E + CType(Sum1(E3), Word32) + Ch(E3, E2, E1) + K(I) + data(I)
            E4 = A + T1
            A4 = T1 + Sum0(A3) + CType(Maj(A3, A2, A1), Word32)
            I += 1
            T1 = E1 + CType(Sum1(E4), Word32) + Ch(E4, E3, E2) + K(I) + data(I)
            H = A1 + T1
            D = T1 + Sum0(A4) + CType(Maj(A4, A3, A2), Word32)
            I += 1
            T1 = E2 + CType(Sum1(H), Word32) + Ch(H, E4, E3) + K(I) + data(I)
            G = A2 + T1
            C = T1 + Sum0(D) + CType(Maj(D, A4, A3), Word32)
            I += 1
            T1 = E3 + CType(Sum1(G), Word32) + Ch(G, H, E4) + K(I) + data(I)
            F = A3 + T1
            B = T1 + Sum0(C) + CType(Maj(C, D, A4), Word32)
            I += 1
            T1 = E4 + CType(Sum1(F), Word32) + Ch(F, G, H) + K(I) + data(I)
            E = A4 + T1
            A = T1 + Sum0(B) + CType(Maj(B, C, D), Word32)
        Next I

        ' The block's result is added to the chaining state with 32-bit wraparound.
        hash(0) = hash(0) + A
        hash(1) = hash(1) + B
        hash(2) = hash(2) + C
        hash(3) = hash(3) + D
        hash(4) = hash(4) + E
        hash(5) = hash(5) + F
        hash(6) = hash(6) + G
        hash(7) = hash(7) + H
    End Sub 'SHA256Transform

    Private Shared Function Sigma1(ByVal x As Word32) As Word32
        Return CType(RotateRight(x, 7) Xor RotateRight(x, 18), Word32) Xor (x >> 3)
    End Function 'Sigma1

    Private Shared Function Sum0(ByVal x As Word32) As Word32
        Return CType(RotateRight(x, 2) Xor RotateRight(x, 13) Xor RotateRight(x, 22), Word32)
    End Function 'Sum0

    Private Shared Function Sigma0(ByVal x As Word32) As Word32
        Return CType(RotateRight(x, 17) Xor RotateRight(x, 19), Word32) Xor (x >> 10)
    End Function 'Sigma0

    Private Shared Function Sum1(ByVal x As Word32) As UInt32
        Return RotateRight(x, 6) Xor RotateRight(x, 11) Xor RotateRight(x, 25)
    End Function 'Sum1

    ''' <summary>
    ''' Writes each word as 4 big-endian bytes; output needs at least 4 * length bytes.
    ''' </summary>
    Friend Shared Sub WordsToBytes(ByVal output As Byte(), ByVal input As Word32(), ByVal length As Integer)
        Dim j As Integer
        Dim i As Integer = 0
        j = 0
        While i < length
            output(j) = CByte(CUInt(input(i) >> 24 And CType(255UI, Word32)))
            output(j + 1) = CByte(CUInt(input(i) >> 16 And CType(255UI, Word32)))
            output(j + 2) = CByte(CUInt(input(i) >> 8 And CType(255UI, Word32)))
            output(j + 3) = CByte(CUInt(input(i) And CType(255UI, Word32)))
            i += 1
            j += 4
        End While
    End Sub 'WordsToBytes

    ''' <summary>
    ''' Reads 4 * length bytes big-endian; 16 words take the whole 64-byte block.
    ''' </summary>
    Friend Shared Sub BytesToWords(ByVal output As Word32(), ByVal length As Integer, ByVal input As Byte())
        Dim j As Integer
        Dim i As Integer = 0
        j = 0
        While i < length
            ' Shifts bind tighter than Or in VB, so each byte is moved into place before
            ' combining.
            output(i) = CType(CUInt(input(j)), Word32) << 24 Or CType(CUInt(input(j + 1)), Word32) << 16 Or CType(CUInt(input(j + 2)), Word32) << 8 Or CType(CUInt(input(j + 3)), Word32)
            i += 1
            j += 4
        End While
    End Sub 'BytesToWords

    'K contains the first 32 bits from the cubic roots of the first 64 prime numbers
    'from 2 to 311
    Private Shared ReadOnly K() As Word32 = New Word32(63) { _
         &H428A2F98UI, &H71374491UI, &HB5C0FBCFUI, &HE9B5DBA5UI, &H3956C25BUI, _
         &H59F111F1UI, &H923F82A4UI, &HAB1C5ED5UI, &HD807AA98UI, &H12835B01UI, _
         &H243185BEUI, &H550C7DC3UI, &H72BE5D74UI, &H80DEB1FEUI, &H9BDC06A7UI, _
         &HC19BF174UI, &HE49B69C1UI, &HEFBE4786UI, &HFC19DC6UI, &H240CA1CCUI, _
         &H2DE92C6FUI, &H4A7484AAUI, &H5CB0A9DCUI, &H76F988DAUI, &H983E5152UI, _
         &HA831C66DUI, &HB00327C8UI, &HBF597FC7UI, &HC6E00BF3UI, &HD5A79147UI, _
         &H6CA6351UI, &H14292967UI, &H27B70A85UI, &H2E1B2138UI, &H4D2C6DFCUI, _
         &H53380D13UI, &H650A7354UI, &H766A0ABBUI, &H81C2C92EUI, &H92722C85UI, _
         &HA2BFE8A1UI, &HA81A664BUI, &HC24B8B70UI, &HC76C51A3UI, &HD192E819UI, _
         &HD6990624UI, &HF40E3585UI, &H106AA070UI, &H19A4C116UI, &H1E376C08UI, _
         &H2748774CUI, &H34B0BCB5UI, &H391C0CB3UI, &H4ED8AA4AUI, &H5B9CCA4FUI, _
         &H682E6FF3UI, &H748F82EEUI, &H78A5636FUI, &H84C87814UI, &H8CC70208UI, _
         &H90BEFFFAUI, &HA4506CEBUI, &HBEF9A3F7UI, &HC67178F2UI}

End Class 'ManagedSha256
