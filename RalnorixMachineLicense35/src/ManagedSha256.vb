Imports System.Security.Cryptography

''' <summary>
''' Implements a custom SHA256 algorithm for application in situations
''' where the Microsoft implementations are unavailable due to strict
''' FIPS 140 Compliance.
''' </summary>
Partial Public Class ManagedSha256
    Inherits SHA256

    ''' <summary>
    ''' Core routine to hash a portion of a byte array
    ''' </summary>
    ''' <param name="array">Data to hash</param>
    ''' <param name="ibStart">Start of hashing data</param>
    ''' <param name="cbSize">Amount of data to hash</param>
    Private Sub HashData(ByVal array As Byte(), ByVal ibStart As Integer, ByVal cbSize As Integer)
        ' bufferRemaining is the number of bytes that earlier calls left in m_buf, waiting to make
        ' up a full 64-byte block.
        Dim bufferRemaining As Integer

        Dim count As Integer = cbSize
        Dim srcOffset As Integer = ibStart
        ' m_bufferValid counts every byte fed in so far, so its low six bits give how full the
        ' block buffer is; for example, after 70 bytes, 70 And 63 gives 6.
        bufferRemaining = CType(m_bufferValid And CLng(63), Integer)

        ' The running total counts bytes, not blocks, and is advanced before any processing;
        ' EndHash later turns it into the bit length written in the padding.
        m_bufferValid += count

        ' These locals refer to the same arrays as the fields, so ProcessBlock updates the hash
        ' state in m_rgSHAdWords in place.
        Dim rgSHAdWords As Word32() = m_rgSHAdWords
        Dim blockBuffer As Byte() = m_buf
        Dim X As Word32() = m_X

        ' Handle part from buffer
        If bufferRemaining > 0 AndAlso bufferRemaining + count >= 64 Then
            ' For example, with 10 bytes buffered and 100 new ones, 54 bytes complete the block
            ' and 46 go on to the code below.
            Buffer.BlockCopy(array, srcOffset, m_buf, bufferRemaining, 64 - bufferRemaining)
            srcOffset += 64 - bufferRemaining
            count = count - (64 - bufferRemaining)

            ProcessBlock(X, rgSHAdWords, blockBuffer)
            bufferRemaining = 0
        End If

        ' Handle middle full blocks directly from input
        Do While count >= 64
            ' Each full block is still copied into m_buf, because ProcessBlock reads only
            ' blockBuffer, which is that same array.
            Buffer.BlockCopy(array, srcOffset, m_buf, 0, 64)
            srcOffset += 64
            count -= 64

            ProcessBlock(X, rgSHAdWords, blockBuffer)
        Loop

        ' Handle reminder at end
        If count > 0 Then
            ' bufferRemaining still holds the old fill level only when no block was processed;
            ' otherwise it was reset to 0, so leftovers start at the right offset. For example, 10
            ' buffered bytes plus 20 new ones skip both branches above and land at offsets 10 to
            ' 29.
            Buffer.BlockCopy(array, srcOffset, m_buf, bufferRemaining, count)
        End If
    End Sub

    ''' <summary>
    ''' Expands the first 16 words of the W array to all 64 words.
    ''' </summary>
    Private Shared Function ExpandSchedule(ByVal W As Word32()) As Boolean
        ' Each new word mixes four earlier ones; for example, W(16) uses W(14), W(9), W(1) and
        ' W(0), so words 0 to 15 must already hold the block.
        For i As Integer = 16 To 63
            W(i) = sigma1(W(i - 2)) + W(i - 7) + sigma0(W(i - 15)) + W(i - 16)
        Next
    End Function

    ''' <summary>
    ''' Hashes one 64 byte block into the current hash state.
    ''' </summary>
    Private Shared Sub ProcessBlock(ByRef W As Word32(), ByRef state As Word32(), ByRef block As Byte())
        Dim j As Integer
        Dim d, e, f, h, g As Word32
        ' The eight working variables start as copies of the running hash state.
        Dim a As Word32 = state(0)
        Dim b As Word32 = state(1)
        Dim c As Word32 = state(2)
        d = state(3)
        e = state(4)
        f = state(5)
        g = state(6)
        h = state(7)

        ' The 64-byte block is read big-endian into W(0) to W(15), and the remaining words are
        ' derived from them, so W is scratch space reused for every block.
        BytesToWords(W, 16, block)
        ExpandSchedule(W)

        j = 0
        Dim nextA2, nextA3, nextA4, nextE1, nextE2, nextE4, nextE3, temp, nextA1 As Word32
        ' Each pass runs eight rounds and eight passes give 64. Instead of shifting a to h after
        ' every round, each round stores its new E and A values under fresh names. After the
        ' eighth round the results land in h, g, f, e and d, c, b, a in exactly the roles the next
        ' pass expects.
        Do
            ' temp is h plus bigsigma1(e), plus ch of e, f and g, plus the round constant and the
            ' schedule word for index j.
            temp = h + CType(bigsigma1(e), Word32) + ch(e, f, g) + m_rgSHAdConstants(j) + W(j)
            nextE1 = d + temp
            ' The new A adds bigsigma0 and the majority of the three previous A values to temp;
            ' the new E adds temp to the value four places back.
            nextA1 = temp + bigsigma0(a) + CType(maj(a, b, c), Word32)
            j += 1

            temp = g + CType(bigsigma1(nextE1), Word32) + ch(nextE1, e, f) + m_rgSHAdConstants(j) + W(j)
            nextE2 = c + temp
            nextA2 = temp + bigsigma0(nextA1) + CType(maj(nextA1, a, b), Word32)
            j += 1

            temp = f + CType(bigsigma1(nextE2), Word32) + ch(nextE2, nextE1, e) + m_rgSHAdConstants(j) + W(j)
            nextE3 = b + temp
            nextA3 = temp + bigsigma0(nextA2) + CType(maj(nextA2, nextA1, a), Word32)
            j += 1

            temp = e + CType(bigsigma1(nextE3), Word32) + ch(nextE3, nextE2, nextE1) + m_rgSHAdConstants(j) + W(j)
            nextE4 = a + temp
            nextA4 = temp + bigsigma0(nextA3) + CType(maj(nextA3, nextA2, nextA1), Word32)
            j += 1

            temp = nextE1 + CType(bigsigma1(nextE4), Word32) + ch(nextE4, nextE3, nextE2) + m_rgSHAdConstants(j) + W(j)
            h = nextA1 + temp
            d = temp + bigsigma0(nextA4) + CType(maj(nextA4, nextA3, nextA2), Word32)
            j += 1

            temp = nextE2 + CType(bigsigma1(h), Word32) + ch(h, nextE4, nextE3) + m_rgSHAdConstants(j) + W(j)
            g = nextA2 + temp
            c = temp + bigsigma0(d) + CType(maj(d, nextA4, nextA3), Word32)
            j += 1

            temp = nextE3 + CType(bigsigma1(g), Word32) + ch(g, h, nextE4) + m_rgSHAdConstants(j) + W(j)
            f = nextA3 + temp
            b = temp + bigsigma0(c) + CType(maj(c, d, nextA4), Word32)
            j += 1

            temp = nextE4 + CType(bigsigma1(f), Word32) + ch(f, g, h) + m_rgSHAdConstants(j) + W(j)
            e = nextA4 + temp
            a = temp + bigsigma0(b) + CType(maj(b, c, d), Word32)
            j += 1
        Loop While j <= 63

        ' Adding the working values back into the state, wrapping modulo 2^32 through Word32,
        ' chains each block onto all the blocks before it.
        state(0) += a
        state(1) += b
        state(2) += c
        state(3) += d
        state(4) += e
        state(5) += f
        state(6) += g
        state(7) += h
    End Sub

    ''' <summary>
    ''' These two functions are from the FIPS 180-2 document.  
    ''' They are used during the init of the W array in the loop.
    ''' </summary>
    ''' <param name="w"></param>
    Private Shared Function sigma0(ByVal w As Word32) As Word32
        ' Rotations by 7 and 18 keep every bit, but the shift by 3 fills the top three bits with
        ' zeros instead of wrapped-around bits.
        Return CType(RotateRight(w, 7) Xor RotateRight(w, 18), Word32) Xor (w >> 3)
    End Function

    Private Shared Function bigsigma0(ByVal w As Word32) As Word32
        ' Only rotations are used here, so each input bit reaches three output positions.
        Return CType(RotateRight(w, 2) Xor RotateRight(w, 13) Xor RotateRight(w, 22), Word32)
    End Function

    Private Shared Function sigma1(ByVal w As Word32) As Word32
        Return CType(RotateRight(w, 17) Xor RotateRight(w, 19), Word32) Xor (w >> 10)
    End Function

    ''' <summary>
    ''' The result stays as UInt32 from RotateRight, and callers in ProcessBlock convert it back to
    ''' Word32.
    ''' </summary>
    Private Shared Function bigsigma1(ByVal w As Word32) As UInt32
        Return RotateRight(w, 6) Xor RotateRight(w, 11) Xor RotateRight(w, 25)
    End Function

    ''' <summary>
    ''' Writes the words as big endian bytes.
    ''' </summary>
    Friend Shared Sub WordsToBytes(ByVal bytes As Byte(), ByVal words As Word32(), ByVal count As Integer)
        Dim j As Integer
        Dim i As Integer = 0
        j = 0
        While i < count
            ' The most significant byte comes first: &H01020304 is written as 01 02 03 04 in
            ' bytes(j) to bytes(j+3), so bytes must hold at least 4 * count entries.
            bytes(j) = CByte(CUInt((words(i) >> 24) And CType(255UI, Word32)))
            bytes(j + 1) = CByte(CUInt((words(i) >> 16) And CType(255UI, Word32)))
            bytes(j + 2) = CByte(CUInt((words(i) >> 8) And CType(255UI, Word32)))
            bytes(j + 3) = CByte(CUInt(words(i) And CType(255UI, Word32)))
            i += 1
            j += 4
        End While
    End Sub

    ''' <summary>
    ''' Reads big endian bytes into words.
    ''' </summary>
    Friend Shared Sub BytesToWords(ByVal words As Word32(), ByVal count As Integer, ByVal bytes As Byte())
        Dim j As Integer
        Dim i As Integer = 0
        j = 0
        While i < count
            ' This is the inverse of WordsToBytes: the bytes 01 02 03 04 give &H01020304. It reads
            ' 4 * count bytes starting at index 0.
            words(i) = (CType(CUInt(bytes(j)), Word32) << 24) Or (CType(CUInt(bytes(j + 1)), Word32) << 16) Or (CType(CUInt(bytes(j + 2)), Word32) << 8) Or CType(CUInt(bytes(j + 3)), Word32)
            i += 1
            j += 4
        End While
    End Sub

    ''' <summary>
    ''' These are the sixty-four round constants, one per round, indexed by j in ProcessBlock; they
    ''' are shared and read-only because every instance uses the same values.
    ''' </summary>
    Private Shared ReadOnly m_rgSHAdConstants As Word32() = {&H428A2F98UI, &H71374491UI, &HB5C0FBCFUI, &HE9B5DBA5UI, &H3956C25BUI, &H59F111F1UI, &H923F82A4UI, &HAB1C5ED5UI, _
        &HD807AA98UI, &H12835B01UI, &H243185BEUI, &H550C7DC3UI, &H72BE5D74UI, &H80DEB1FEUI, &H9BDC06A7UI, &HC19BF174UI, _
        &HE49B69C1UI, &HEFBE4786UI, &HFC19DC6UI, &H240CA1CCUI, &H2DE92C6FUI, &H4A7484AAUI, &H5CB0A9DCUI, &H76F988DAUI, _
        &H983E5152UI, &HA831C66DUI, &HB00327C8UI, &HBF597FC7UI, &HC6E00BF3UI, &HD5A79147UI, &H6CA6351UI, &H14292967UI, _
        &H27B70A85UI, &H2E1B2138UI, &H4D2C6DFCUI, &H53380D13UI, &H650A7354UI, &H766A0ABBUI, &H81C2C92EUI, &H92722C85UI, _
        &HA2BFE8A1UI, &HA81A664BUI, &HC24B8B70UI, &HC76C51A3UI, &HD192E819UI, &HD6990624UI, &HF40E3585UI, &H106AA070UI, _
        &H19A4C116UI, &H1E376C08UI, &H2748774CUI, &H34B0BCB5UI, &H391C0CB3UI, &H4ED8AA4AUI, &H5B9CCA4FUI, &H682E6FF3UI, _
        &H748F82EEUI, &H78A5636FUI, &H84C87814UI, &H8CC70208UI, &H90BEFFFAUI, &HA4506CEBUI, &HBEF9A3F7UI, &HC67178F2UI}

End Class
