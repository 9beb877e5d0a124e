' Computes a 32-character lowercase hex response to a challenge string from a product key and a
' product id. GetChallengeResponse hashes the challenge plus the key with MD5. It then mixes the
' hash words with the challenge plus the id in a modular loop to get a 64-bit value, and XORs that
' value into both halves of the hash. ByteEndianSwapInt32 reverses the byte order of the two
' 32-bit loop results before they are joined.
Imports System.Security.Cryptography

Module ChallengeResponder

    ''' <summary>
    ''' Reverses the byte order of a 32-bit value, so &amp;H12345678 becomes &amp;H78563412; both
    ''' loop results pass through here before they are combined.
    ''' </summary>
    Private Function ByteEndianSwapInt32(ByVal value As UInt32) As UInt32
        Return CUInt((value >> 24) And &HFFUL Or ((value >> 16) And &HFFUL) << 8 Or ((value >> 8) And &HFFUL) << 16 Or (value And &HFFUL) << 24)
    End Function

    Public Function GetChallengeResponse(ByVal productKey As String, ByVal productId As String, ByVal challengeCode As String) As String
        Dim Md5Hash() As Byte
        Dim Key0, Key1, HashKey As UInt64
        Dim ChallengeInfo, Common, Signature As String
        Dim Md5Ints() As UInt32
        Dim ChallengeHash() As UInt32
        Dim Temp() As UInt32
        Dim high, low, edi As UInt64
        Dim pos, lastPos As Integer

        ' The hashed text uses the product key and the mixed text uses the product id; both start
        ' with the challenge.
        Common = challengeCode & productKey
        ChallengeInfo = challengeCode & productId
        ' The loop below reads exactly 40 characters as ten 32-bit words, so shorter text is
        ' padded with '0' characters. Characters past the 40th are never read by the fixed
        ' indexes.
        ChallengeInfo = ChallengeInfo.PadRight(40, "0")

        Using Md5Provider As New Security.Cryptography.MD5CryptoServiceProvider
            Md5Hash = Md5Provider.ComputeHash(System.Text.Encoding.ASCII.GetBytes(Common))
        End Using

        ' Reads the 16 hash bytes as four little-endian 32-bit words. And binds tighter than Or,
        ' so the mask applies only to the top-byte term; that clears bit 31 and keeps each word
        ' below 2^31.
        ReDim Temp(3)
        Temp(0) = Md5Hash(0) Or _
                   CUInt(Md5Hash(1)) << 8 Or _
                   CUInt(Md5Hash(2)) << 16 Or _
                   CUInt(Md5Hash(3)) << 24 And &H7FFFFFFFUI
        Temp(1) = Md5Hash(4) Or _
                   CUInt(Md5Hash(5)) << 8 Or _
                   CUInt(Md5Hash(6)) << 16 Or _
                   CUInt(Md5Hash(7)) << 24 And &H7FFFFFFFUI
        Temp(2) = Md5Hash(8) Or _
                   CUInt(Md5Hash(9)) << 8 Or _
                   CUInt(Md5Hash(10)) << 16 Or _
                   CUInt(Md5Hash(11)) << 24 And &H7FFFFFFFUI
        Temp(3) = Md5Hash(12) Or _
                   CUInt(Md5Hash(13)) << 8 Or _
                   CUInt(Md5Hash(14)) << 16 Or _
                   CUInt(Md5Hash(15)) << 24 And &H7FFFFFFFUI
        Md5Ints = Temp

        ' Packs the 40 characters little-endian, four per word, so the first character lands in
        ' the low byte of word 0 and the 40th in the high byte of word 9.
        ReDim Temp(9)
        Temp(0) = Convert.ToUInt32(ChallengeInfo.Chars(0)) Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(1)) << 8 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(2)) << 16 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(3)) << 24
        Temp(1) = Convert.ToUInt32(ChallengeInfo.Chars(4)) Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(5)) << 8 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(6)) << 16 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(7)) << 24
        Temp(2) = Convert.ToUInt32(ChallengeInfo.Chars(8)) Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(9)) << 8 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(10)) << 16 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(11)) << 24
        Temp(3) = Convert.ToUInt32(ChallengeInfo.Chars(12)) Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(13)) << 8 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(14)) << 16 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(15)) << 24
        Temp(4) = Convert.ToUInt32(ChallengeInfo.Chars(16)) Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(17)) << 8 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(18)) << 16 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(19)) << 24
        Temp(5) = Convert.ToUInt32(ChallengeInfo.Chars(20)) Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(21)) << 8 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(22)) << 16 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(23)) << 24
        Temp(6) = Convert.ToUInt32(ChallengeInfo.Chars(24)) Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(25)) << 8 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(26)) << 16 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(27)) << 24
        Temp(7) = Convert.ToUInt32(ChallengeInfo.Chars(28)) Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(29)) << 8 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(30)) << 16 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(31)) << 24
        Temp(8) = Convert.ToUInt32(ChallengeInfo.Chars(32)) Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(33)) << 8 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(34)) << 16 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(35)) << 24
        Temp(9) = Convert.ToUInt32(ChallengeInfo.Chars(36)) Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(37)) << 8 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(38)) << 16 Or _
                   Convert.ToUInt32(ChallengeInfo.Chars(39)) << 24
        ChallengeHash = Temp
        lastPos = ChallengeHash.GetUpperBound(0)
        low = 0
        high = 0
        ' Walks the ten words in five pairs. For each pair, the even word is scaled modulo
        ' &H7FFFFFFF, gets the previous low added, and goes through the multiply-add with
        ' Md5Ints(0) and Md5Ints(1). The odd word is added to that result and goes through the
        ' multiply-add with Md5Ints(2) and Md5Ints(3).
        For pos = 0 To lastPos Step 2
            edi = ChallengeHash(pos)
            edi = CULng((242854337 * edi) Mod &H7FFFFFFF)
            edi += low
            edi = Md5Ints(0) * edi + Md5Ints(1)
            edi = edi Mod &H7FFFFFFFUL
            low = ChallengeHash(pos + 1)
            low = (low + edi) Mod &H7FFFFFFFUL
            low = Md5Ints(2) * low + Md5Ints(3)
            low = low Mod &H7FFFFFFFUL
            ' high sums both results of every pair and is not reduced inside the loop. Five
            ' additions of values below 2^31 stay well inside UInt64; high is reduced after the
            ' loop.
            high += low + edi
        Next
        ' Both totals are offset by the second and fourth hash words, reduced, and byte-swapped,
        ' and then joined with low in the upper 32 bits.
        low = ByteEndianSwapInt32(CUInt((low + Md5Ints(1)) Mod &H7FFFFFFFUL))
        high = ByteEndianSwapInt32(CUInt((high + Md5Ints(3)) Mod &H7FFFFFFFUL))
        HashKey = low << 32 Or high

        ' Key0 and Key1 read the hash bytes big-endian, unlike Md5Ints above, so the first hash
        ' byte becomes the most significant byte of Key0.
        Key0 = CULng(Md5Hash(0)) << 56 Or CULng(Md5Hash(1)) << 48 Or CULng(Md5Hash(2)) << 40 Or CULng(Md5Hash(3)) << 32 Or CULng(Md5Hash(4)) << 24 Or CULng(Md5Hash(5)) << 16 Or CULng(Md5Hash(6)) << 8 Or Md5Hash(7)
        Key1 = CULng(Md5Hash(8)) << 56 Or CULng(Md5Hash(9)) << 48 Or CULng(Md5Hash(10)) << 40 Or CULng(Md5Hash(11)) << 32 Or CULng(Md5Hash(12)) << 24 Or CULng(Md5Hash(13)) << 16 Or CULng(Md5Hash(14)) << 8 Or Md5Hash(15)

        ' Each half is formatted as lowercase hex and left-padded with zeros to 16 digits, so the
        ' response always has 32 characters.
        Signature = String.Format("{0:x2}", Key0 Xor HashKey).PadLeft(16, "0"c) & String.Format("{0:x2}", Key1 Xor HashKey).PadLeft(16, "0"c)
        Return Signature
    End Function

End Module
