''' <summary>
''' Computes digests of text, mainly lowercased email addresses, using MD5, SHA-1 or a table-driven
''' CRC-32 written as a HashAlgorithm subclass. HashEmail lowercases and ASCII-encodes the address,
''' always runs CRC-32 over it, then chooses the output by hash type name. The CRC-32 class keeps a
''' running register across HashCore calls, and Initialize, called from each constructor, resets it.
''' </summary>
Module modSecurity

    Function HashEmail(sEmail As String, sHashType As String) As String

        Dim sHash As String = ""

        Dim objCRC32 As New CRC32
        Dim UE As New System.Text.UnicodeEncoding
        Dim byteValue As Byte()
        Dim byteHash As Byte()

        sEmail = LCase(sEmail)
        byteValue = System.Text.Encoding.ASCII.GetBytes(sEmail)

        byteHash = objCRC32.ComputeHash(byteValue)

        ' CRC32MD5 prefixes the CRC as an unsigned decimal plus '_', then falls through to the MD5
        ' branch below because it is not SHA1.
        If sHashType = "CRC32MD5" Then 'return both CRC32 and MD5 checksums ('_'-seperated):
            sHash = CType(BitConverter.ToUInt32(byteHash, 0), String) & "_"
        End If
        ' Any other type name, even an unknown one, yields 32 lowercase MD5 hex digits; SHA1
        ' yields 40.
        If sHashType = "SHA1" Then
            Dim SHA1 As New Security.Cryptography.SHA1CryptoServiceProvider
            Dim i As Integer

            byteHash = SHA1.ComputeHash(byteValue)
            For i = 0 To byteHash.Length - 1
                sHash = sHash & byteHash(i).ToString("x2")
            Next

        Else
            'Return only the MD5 checksum
            Dim MD5 As New Security.Cryptography.MD5CryptoServiceProvider 'System.Security.Cryptography.MD5CryptoServiceProvider
            Dim i As Integer

            byteHash = MD5.ComputeHash(byteValue)
            For i = 0 To byteHash.Length - 1
                sHash = sHash & byteHash(i).ToString("x2")
            Next
        End If

        Return sHash

    End Function

    Function notused_EncodeHash(sText As String) As String
        Dim Nibbles As String = ""
        Dim i As Integer

        If Len(sText) = 0 Then Return ""

        ' Translate the passed string into bytes.
        Dim encoder As System.Text.Encoder = System.Text.Encoding.Unicode.GetEncoder()
        Dim byteText(sText.Length * 2) As Byte
        encoder.GetBytes(sText.ToCharArray, 0, sText.Length, byteText, 0, True)

        ' Compute the hash.
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim byteHash() As Byte = md5.ComputeHash(byteText)

        ' Convert the encrypted bytes back to a string.
        Dim result As New System.Text.StringBuilder()

        For i = 0 To byteHash.Length - 1
            result.Append(byteHash(i).ToString("X2"))
        Next i

        Return result.ToString()
    End Function

    Public Class CRC32

        Inherits Security.Cryptography.HashAlgorithm

        ' CRC32 Polynomial
        Private Const _DefaultPolynomial As Integer = &HEDB88320

        Private _Table As Integer()

        ''' <summary>
        ''' &amp;HFFFFFFFF is -1 as an Integer, so the register starts with all 32 bits set.
        ''' </summary>
        Private _CRC32 As Integer = &HFFFFFFFF
        Private _Polynomial As Integer

        Public Sub New()
            MyBase.New()

            HashSizeValue = 32
            _Polynomial = _DefaultPolynomial

            Initialize()
        End Sub

        Public Sub New(ByVal Polynomial As Integer)
            MyBase.New()

            _Polynomial = Polynomial
            HashSizeValue = 32
            Initialize()
        End Sub

        Protected Overrides Sub HashCore(ByVal array As Byte(), ByVal ibStart As Integer, ByVal cbSize As Integer)
            Dim i As Integer
            Dim index As Integer

            For i = 0 To cbSize - 1
                ' The table index is the register's low byte XORed with the input byte, e.g.
                ' register all ones and byte &H61 give &HFF Xor &H61 = &H9E.
                index = (_CRC32 And &HFF) Xor array(i)
                ' Clearing the low byte, dividing by 256 and masking off the top byte turns signed
                ' division into a logical shift right by 8.
                _CRC32 = ((_CRC32 And &HFFFFFF00) \ &H100) And &HFFFFFF  ' nasty shr 8 with vb :/
                _CRC32 = _CRC32 Xor _Table(index)
            Next
        End Sub

        Protected Overrides Function HashFinal() As Byte()
            ' The register is inverted and laid out in machine byte order, which
            ' BitConverter.ToUInt32 in HashEmail reads back the same way.
            Return BitConverter.GetBytes(Not (_CRC32))
        End Function

        Public Overrides Sub Initialize()
            _CRC32 = &HFFFFFFFF
            _Table = BuildTable(_Polynomial)
        End Sub

        Private Shared Function BuildTable(ByVal Polynomial As Integer) As Integer()
            Dim Table(255) As Integer
            Dim entry As Integer
            Dim i As Integer
            Dim j As Integer

            For i = 0 To 255
                entry = i
                For j = 0 To 7
                    If (entry And 1) = 1 Then
                        ' Clearing bit 0 keeps the division exact, and masking the Long result to
                        ' 31 bits makes it a logical shift right by 1, even for negative entries.
                        entry = CInt(((entry And &HFFFFFFFE) \ 2L) And &H7FFFFFFFL)   ' // nasty shr 1 with vb :/
                        entry = entry Xor Polynomial
                    Else
                        entry = CInt(((entry And &HFFFFFFFE) \ 2L) And &H7FFFFFFFL)   ' // nasty shr 1 with vb :/
                    End If
                Next

                Table(i) = entry
            Next

            Return Table
        End Function
    End Class
End Module
