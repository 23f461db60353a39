Imports System.Numerics
Imports System.Security.Cryptography


Module ValidateBitCoinAddress


    ''' <param name="str">The string to be matched</param>
    ''' <param name="regexstr">The regular expression to be matched</param>
    Function MatchString(ByVal str As String, ByVal regexstr As String) As Boolean
        str = str.Trim()
        Dim regexObj As New System.Text.RegularExpressions.Regex(regexstr)
        Return regexObj.IsMatch(str)
    End Function

    ''' <summary>
    ''' The pattern only pre-filters by character set and length; the checksum in
    ''' get_bcaddress_version decides validity.
    ''' </summary>
    Function isValidBitcoinAddress(ByVal s As String) As Boolean
        'https://en.bitcoin.it/wiki/Address#Address_validation
        '1.Take a 160-bit hash of a public key (as usual).
        '2. Choose a network identifier (e.g.1byte 0x00 represents a Bitcoin address)
        '3. Perform a 160 - bit hash function and take the first 4 bytes as a checksum
        '4. Use Base58Check encoding

        '1. Take the correct number of leading zero bytes.
        '2. Convert those bytes to decimal.
        '3. Prepend the proper amount of leading "zero bytes" (1's in this case).

        '2. Drop the last 4 checksum bytes from the back of the bytes.
        '3. Perform a SHA - 256 hash on the bytes.
        '4. Perform a SHA - 256 hash on the result of step 3.
        '5. Compare the first 4 bytes of step 4 with the checksum from step 1.If they are equal,Return the address as valid.
        'https://introcs.cs.princeton.edu/java/32class/Base58.java.html
        'Alphanumeric characters l, I, O, and 0 are not used as they can be mistaken for other characters.
        Dim pattern = "[a-zA-Z1-9]{27,35}$"
        If MatchString(s, pattern) Then
            ' An empty result means decoding failed, the length was not 25 bytes, or the checksum
            ' did not match.
            If get_bcaddress_version(s.Trim()) <> "" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    '#Base58 encoding/decoding
    Function get_bcaddress_version(ByVal strAddress) As String

        Dim i As Integer
        Dim chksum(3) As Byte
        Dim bcbytes() As Byte
        Dim vcp(3) As Byte
        ' 25 bytes are expected: 1 version byte, 20 hash bytes and 4 checksum bytes.
        bcbytes = b58decode(CStr(strAddress), 25)

        If IsNothing(bcbytes) Then Return ""

        Dim bclen As Integer = bcbytes.GetLength(0)
        ' Upper bound bclen - 5 gives bclen - 4 elements, so a 25-byte address hashes its first 21
        ' bytes.
        Dim vh160(bclen - 5) As Byte

        Dim hs As New SHA256Managed()
        Dim first_sha As Byte()
        Dim second_sha As Byte()

        Dim ver As Byte = bcbytes(0)


        chksum = New Byte(3) {bcbytes(bclen - 4), bcbytes(bclen - 3), bcbytes(bclen - 2), bcbytes(bclen - 1)}

        For i = 0 To vh160.GetLength(0) - 1

            vh160(i) = bcbytes(i)

        Next i

        first_sha = hs.ComputeHash(vh160)

        second_sha = hs.ComputeHash(first_sha)
        hs.Dispose()

        vcp = New Byte(3) {second_sha(0), second_sha(1), second_sha(2), second_sha(3)}

        If vcp(0) = chksum(0) And vcp(1) = chksum(1) And vcp(2) = chksum(2) And vcp(3) = chksum(3) Then
            ' The version byte is returned as decimal text, so version 0 yields "0", which is
            ' still non-empty.
            Return ver.ToString
        Else
            Return ""
        End If

    End Function

    Public Function b58encode(ByVal b() As Byte) As String
        '#	Translated from Java:#
        'https://introcs.cs.princeton.edu/java/32class/Base58.java.html

        Dim chars As String = "123456789ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz"
        Dim base As BigInteger = 58
        Dim i As BigInteger
        Dim num As BigInteger = 0
        Dim str As String = ""
        Dim this6 As BigInteger = 0
        Dim that As BigInteger = 0
        Dim base256 As BigInteger = 256
        Dim j As Integer
        Dim n As Integer = b.GetLength(0) - 1
        j = 0

        ' The first byte is the most significant, so {1, 0} is read as 256.
        For i = n To 0 Step -1
            num = num + (BigInteger.Pow(base256, CInt(i)) * b(j))
            j += 1
        Next

        While num >= base
            this6 = num Mod base
            ' BigInteger division truncates, so 256 gives digit 24 ("R") and leaves 4 ("5"),
            ' encoding "5R".
            that = num / base
            str = chars.Chars(CInt(this6)) & str
            num = that
        End While

        str = chars.Chars(CInt(num)) & str

        ' Leading zero bytes add nothing to the number, so each one is restored as a leading "1".
        For i = 0 To n

            If b(CInt(i)) <> 0 Then Exit For

            str = chars.Chars(0) & str

        Next

        Return str

    End Function

    ''' <param name="bArr">an array of byte eg 2 byte array from address string</param>
    ''' <param name="pos">The index position to insert b, deliberately ignores previous contents eg 0 or 10 </param>
    Function insertat(ByVal b As Byte, ByVal bArr() As Byte, ByVal pos As Integer) As Byte()
        '#insert byte b into byte array
        If IsNothing(bArr) Then Return {b}
        ' The result is always one byte longer; pos must lie between 0 and the old length.
        Dim bArr2(bArr.GetLength(0)) As Byte
        Dim i As Integer

        If pos = -1 Then 'append
            For i = 0 To bArr.GetLength(0) - 1
                bArr2(i) = bArr(i)
            Next
            bArr2(bArr.GetLength(0)) = b
            Return bArr2
        ElseIf pos = 0 Then 'prepend
            bArr2(0) = b
            For i = 1 To bArr.GetLength(0)
                bArr2(i) = bArr(i - 1)
            Next
            Return bArr2
        Else 'insert enter at specified index
            For i = 0 To pos - 1
                bArr2(i) = bArr(i)
            Next
            bArr2(pos) = b
            For i = pos + 1 To bArr.GetLength(0)
                bArr2(i) = bArr(i - 1)
            Next
            Return bArr2
        End If
    End Function

    Public Function b58decode(ByVal v As String, ByVal l As Integer) As Byte()
        '#	Translated from Java:#
        'https://introcs.cs.princeton.edu/java/32class/Base58.java.html 

        '#	Decodes a Base58-encoded ByVal string v into the ByteArray. 	If l != 0, checks that the decoded array contains exactly l bytes.
        '#	This method is ByVal and safely returns Nothing on invalid data.

        Try
            Dim chars As String = "123456789ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz"
            Dim base As BigInteger = 58
            Dim temp As BigInteger
            Dim i As Integer
            Dim num As BigInteger = 0
            Dim that As BigInteger = 0
            Dim this6 As BigInteger = 0
            Dim base256 As BigInteger = 0
            Dim bytes() As Byte = Nothing

            ' Mid is 1-based, so i walks positions from the left while temp counts the power of 58
            ' from the most significant digit.
            For temp = Len(v) - 1 To 0 Step -1
                i += 1
                that = chars.IndexOf(Mid(v, i, 1))
                If that < 0 Then Return Nothing
                num = num + (BigInteger.Pow(base, CInt(temp)) * that)
            Next temp

            ' Bytes are peeled off from the least significant end and prepended, so they end up in
            ' big-endian order.
            While num >= 256
                this6 = num Mod 256
                base256 = num / 256
                bytes = insertat(CByte(this6), bytes, 0)
                num = base256
            End While

            bytes = insertat(CByte(num), bytes, 0)


            ' Each leading "1" stands for a zero byte that the numeric value cannot carry.
            For temp = 1 To Len(v)
                If Mid(v, CInt(temp), 1) <> chars.Chars(0) Then
                    Exit For
                Else
                    bytes = insertat(0, bytes, 0)
                End If
            Next temp

            ' The length is only checked when l is greater than 0.
            If l > 0 And bytes.GetLength(0) <> l Then Return Nothing

            Return bytes

        Catch ex As Exception
            ' Any exception during decoding is reported as Nothing.
            Return Nothing
        End Try


    End Function


End Module
