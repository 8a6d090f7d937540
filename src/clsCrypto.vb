Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
''' <summary>
''' Each instance keeps its own Triple DES key and IV and its own Base64 lookup tables. B64Init
''' fills the tables on the first Base64 call. The DES text methods chain both halves: they encrypt
''' UTF-8 text to bytes and then to Base64, and going back they decode the Base64 before decrypting.
''' </summary>
Public Class clsCrypto

    ''' <summary>
    ''' Key and IV used by every encrypt and decrypt call until DESEncryptSetKey replaces them; 24
    ''' bytes is a three-key Triple DES key and 8 bytes is one DES block.
    ''' </summary>
    Dim DESKey As Byte() = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24}
    Dim DESIv As Byte() = {1, 2, 3, 4, 5, 6, 7, 8}
    ''' <summary>
    ''' Set only at the end of B64Init, so the tables are built once per instance; each public
    ''' Base64 entry point checks it first.
    ''' </summary>
    Private bB64Init As Boolean = False
    ''' <summary>
    ''' Single-byte encoder tables: e1 maps a byte to the character for its top six bits, e4 maps it
    ''' to the character for its low six bits.
    ''' </summary>
    Private e1(255) As Byte
    Private e4(255) As Byte
    ''' <summary>
    ''' Pair tables, 256 by 256 so that one lookup replaces the bit shifts: e2 joins the low two
    ''' bits of one byte with the high four of the next, and e3 joins the low four with the high
    ''' two.
    ''' </summary>
    Private e2(255, 255) As Byte
    Private e3(255, 255) As Byte
    ''' <summary>
    ''' Decoder tables indexed by two character codes, each giving one output byte from two adjacent
    ''' characters of a four-character group; they stop at 122, the code of "z", so codes above 122
    ''' fall outside them.
    ''' </summary>
    Private d1(122, 122) As Byte
    Private d2(122, 122) As Byte
    Private d3(122, 122) As Byte
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Reads the whole file into memory, encodes it into one preallocated buffer and writes that
    ''' buffer to ToFile; the return value is always an empty string.
    ''' </summary>
    Public Function B64EncodeFile(ByVal FromFile As String, ByVal ToFile As String) As String
        If bB64Init = False Then B64Init()
        Dim iTotChars As Long
        Dim strBuffer() As Byte
        Dim [sByte]() As Byte
        Dim s As FileStream = File.Open(FromFile, FileMode.Open, FileAccess.Read)
        Dim s1 As New BinaryReader(s)
        [sByte] = s1.ReadBytes(s.Length)
        s1.Close()
        s.Close()
        iTotChars = [sByte].Length
        ' Output is laid out as lines of 57 input bytes (19 groups, 76 characters), each ending in
        ' CR LF, followed by the remaining bytes; iLastPart is below 57, so it fits a Byte.
        Dim iNoLines57 As Long = iTotChars \ 57
        Dim iLastPart As Byte = iTotChars Mod 57
        Dim iLenLastPart As Long
        ' Despite the name, this is the character count for the whole input, 4 for each started
        ' group of 3 bytes. With 60 bytes that is 80 characters, and 2 more for the one CR LF give
        ' an 82-byte buffer.
        If iTotChars Mod 3 <> 0 Then
            iLenLastPart = (4 * (iTotChars \ 3)) + 4
        Else
            iLenLastPart = 4 * (iTotChars \ 3)
        End If
        ' Empty input gives ReDim of -1, which makes a zero-length buffer and an empty output
        ' file.
        ReDim strBuffer(iNoLines57 * 2 + iLenLastPart - 1)
        Dim sub1 As Long
        Dim pntBuf As Long = 0
        Dim sub2 As Long
        Dim pntsByte As Long
        For sub1 = 0 To iNoLines57 - 1
            ' Steps through 0, 3, ... 54, which is nineteen groups covering exactly the 57 bytes
            ' of a line.
            For sub2 = 0 To 55 Step 3
                pntsByte = (sub1 * 57) + sub2
                ' For example "Man" (77, 97, 110) becomes the indices 19, 22, 5, 46, which is
                ' "TWFu".
                strBuffer(pntBuf) = e1([sByte](pntsByte))
                strBuffer(pntBuf + 1) = e2([sByte](pntsByte), [sByte](pntsByte + 1))
                strBuffer(pntBuf + 2) = e3([sByte](pntsByte + 1), [sByte](pntsByte + 2))
                strBuffer(pntBuf + 3) = e4([sByte](pntsByte + 2))
                pntBuf += 4
            Next
            strBuffer(pntBuf) = 13         'CR
            strBuffer(pntBuf + 1) = 10     'LF
            pntBuf += 2
        Next
        Dim iLastNo3 As Byte = iLastPart \ 3
        Dim iLastLeft As Byte = iLastPart Mod 3
        Dim pntLast As Long
        ' After the line loop sub1 equals iNoLines57, so pntLast is the index just before the
        ' first byte not yet encoded, and the loop below adds 1, 4, 7 and so on to it.
        If iNoLines57 <> 0 Then
            pntLast = (sub1 * 57) - 1     'lo metto qua per incrementarlo senza problemi
        Else
            pntLast = -1
        End If
        ' With iLastNo3 full groups left, the range 1 To 3*iLastNo3-2 runs exactly iLastNo3 times;
        ' for 0 it does not run.
        For sub2 = 1 To iLastNo3 * 3 - 2 Step 3
            pntsByte = pntLast + sub2
            strBuffer(pntBuf) = e1([sByte](pntsByte))
            strBuffer(pntBuf + 1) = e2([sByte](pntsByte), [sByte](pntsByte + 1))
            strBuffer(pntBuf + 2) = e3([sByte](pntsByte + 1), [sByte](pntsByte + 2))
            strBuffer(pntBuf + 3) = e4([sByte](pntsByte + 2))
            pntBuf += 4
        Next
        ' One leftover byte gives two characters and "==", so 77 gives "TQ=="; two leftover bytes
        ' give three characters and one "=". The missing low bits come from a zero byte.
        If iLastLeft = 1 Then
            strBuffer(pntBuf) = e1([sByte](UBound([sByte])))
            strBuffer(pntBuf + 1) = e2([sByte](UBound([sByte])), 0)
            strBuffer(pntBuf + 2) = 61   '(=)
            strBuffer(pntBuf + 3) = 61   '(=)
        ElseIf iLastLeft = 2 Then
            strBuffer(pntBuf) = e1([sByte](UBound([sByte]) - 1))
            strBuffer(pntBuf + 1) = e2([sByte](UBound([sByte]) - 1), [sByte](UBound([sByte])))
            strBuffer(pntBuf + 2) = e3([sByte](UBound([sByte])), 0)
            strBuffer(pntBuf + 3) = 61   '(=)
        End If
        '---writes the output file
        s = File.Open(ToFile, FileMode.Create, FileAccess.Write)
        Dim s2 As New BinaryWriter(s)
        s2.Write(strBuffer)
        s2.Close()
        s.Close()
        Return ""
    End Function
    ''' <summary>
    ''' Reads the whole file, drops control bytes, decodes each four characters into three bytes and
    ''' writes the result; the return value is always an empty string.
    ''' </summary>
    Public Function B64DecodeFile(ByVal FromFile As String, ByVal ToFile As String) As String
        If bB64Init = False Then B64Init()
        Dim iTotLen As Long
        Dim cleanByte() As Byte
        Dim pnt As Long
        Dim ctr As Long
        Dim strBuffer() As Byte
        Dim [sByte]() As Byte
        Dim s As FileStream = File.Open(FromFile, FileMode.Open, FileAccess.Read)
        Dim s1 As New BinaryReader(s)
        [sByte] = s1.ReadBytes(s.Length)
        s1.Close()
        s.Close()
        ReDim cleanByte(UBound([sByte]))
        iTotLen = 0
        Dim wcChar As Boolean       'conterrà True se il carattere è valido
        For ctr = 0 To UBound([sByte])
            ' Bytes with code 13 or below (CR, LF, tab and other control codes) are skipped so
            ' that the line-broken output of B64EncodeFile decodes; spaces are kept.
            wcChar = ([sByte](ctr) > 13)
            If wcChar = True Then
                cleanByte(iTotLen) = [sByte](ctr)
                iTotLen += 1
            End If
        Next
        pnt = 0
        ' Each four-character group yields three bytes, and the filtered length is expected to be
        ' a multiple of 4; for example 8 characters allocate 6 bytes.
        Dim iTotBytes3 As Long = iTotLen / 4
        ReDim strBuffer(iTotBytes3 * 3 - 1)                 'allocazione array
        For ctr = 0 To iTotLen - 4 Step 4
            ' Each group c1 c2 c3 c4 gives d1(c1,c2), d2(c2,c3) and d3(c3,c4); "=" has no entry in
            ' the character map, so it decodes as zero bits.
            strBuffer(pnt) = d1(cleanByte(ctr), cleanByte(ctr + 1))          'put in the string
            strBuffer(pnt + 1) = d2(cleanByte(ctr + 1), cleanByte(ctr + 2))
            strBuffer(pnt + 2) = d3(cleanByte(ctr + 2), cleanByte(ctr + 3))
            pnt += 3
        Next
        ' A trailing "==" means only the first of the last three bytes is data, and a single "="
        ' means the first two are, so the buffer is cut by 2 or by 1.
        If iTotLen >= 2 AndAlso cleanByte(iTotLen - 1) = 61 AndAlso cleanByte(iTotLen - 2) = 61 Then
            ReDim Preserve strBuffer(UBound(strBuffer) - 2)
        ElseIf iTotLen >= 2 AndAlso cleanByte(iTotLen - 1) = 61 AndAlso cleanByte(iTotLen - 2) <> 61 Then
            ReDim Preserve strBuffer(UBound(strBuffer) - 1)
        End If

        s = File.Open(ToFile, FileMode.Create, FileAccess.Write)
        Dim s2 As New BinaryWriter(s)
        s2.Write(strBuffer)
        s2.Close()
        s.Close()
        Return ""
    End Function

    ''' <summary>
    ''' The encoder emits only ASCII codes, so the UTF-8 conversion yields one character per byte,
    ''' line breaks included.
    ''' </summary>
    Public Function B64EncodeBytesToString(ByVal byteStream As Byte()) As String
        Dim [sByte]() As Byte = B64EncodeBytesToBytes(byteStream)
        Dim UtfEnc As UTF8Encoding = New UTF8Encoding()
        Return UtfEnc.GetString([sByte])
    End Function
    ''' <summary>
    ''' Same layout as B64EncodeFile, but it works on an array in memory and returns the encoded
    ''' bytes with CR LF after every 76 characters.
    ''' </summary>
    Public Function B64EncodeBytesToBytes(ByVal byteStream As Byte()) As Byte()
        If bB64Init = False Then B64Init()

        Dim iTotChars As Long = byteStream.Length
        Dim strBuffer() As Byte
        Dim iNoLines57 As Long = iTotChars \ 57
        Dim iLastPart As Byte = iTotChars Mod 57
        Dim iLenLastPart As Long

        If iTotChars Mod 3 <> 0 Then
            iLenLastPart = (4 * (iTotChars \ 3)) + 4
        Else
            iLenLastPart = 4 * (iTotChars \ 3)
        End If

        ReDim strBuffer(iNoLines57 * 2 + iLenLastPart - 1)
        Dim sub1 As Long
        Dim pntBuf As Long = 0
        Dim sub2 As Long
        Dim pntsByte As Long
        For sub1 = 0 To iNoLines57 - 1
            For sub2 = 0 To 55 Step 3
                pntsByte = (sub1 * 57) + sub2
                strBuffer(pntBuf) = e1(byteStream(pntsByte))
                strBuffer(pntBuf + 1) = e2(byteStream(pntsByte), byteStream(pntsByte + 1))
                strBuffer(pntBuf + 2) = e3(byteStream(pntsByte + 1), byteStream(pntsByte + 2))
                strBuffer(pntBuf + 3) = e4(byteStream(pntsByte + 2))
                pntBuf += 4
            Next
            strBuffer(pntBuf) = 13         'CR
            strBuffer(pntBuf + 1) = 10     'LF
            pntBuf += 2
        Next
        Dim iLastNo3 As Byte = iLastPart \ 3
        Dim iLastLeft As Byte = iLastPart Mod 3
        Dim pntLast As Long
        If iNoLines57 <> 0 Then
            pntLast = (sub1 * 57) - 1     'lo metto qua per incrementarlo senza problemi
        Else
            pntLast = -1
        End If
        For sub2 = 1 To iLastNo3 * 3 - 2 Step 3
            pntsByte = pntLast + sub2
            strBuffer(pntBuf) = e1(byteStream(pntsByte))
            strBuffer(pntBuf + 1) = e2(byteStream(pntsByte), byteStream(pntsByte + 1))
            strBuffer(pntBuf + 2) = e3(byteStream(pntsByte + 1), byteStream(pntsByte + 2))
            strBuffer(pntBuf + 3) = e4(byteStream(pntsByte + 2))
            pntBuf += 4
        Next
        If iLastLeft = 1 Then
            strBuffer(pntBuf) = e1(byteStream(UBound(byteStream)))
            strBuffer(pntBuf + 1) = e2(byteStream(UBound(byteStream)), 0)
            strBuffer(pntBuf + 2) = 61   '(=)
            strBuffer(pntBuf + 3) = 61   '(=)
        ElseIf iLastLeft = 2 Then
            strBuffer(pntBuf) = e1(byteStream(UBound(byteStream) - 1))
            strBuffer(pntBuf + 1) = e2(byteStream(UBound(byteStream) - 1), byteStream(UBound(byteStream)))
            strBuffer(pntBuf + 2) = e3(byteStream(UBound(byteStream)), 0)
            strBuffer(pntBuf + 3) = 61   '(=)
        End If
        Return strBuffer

    End Function
    ''' <summary>
    ''' The text is encoded as its UTF-8 bytes, so non-ASCII characters survive a round trip through
    ''' B64DecodeStringToString.
    ''' </summary>
    Public Function B64EncodeStringToString(ByVal txtStream As String) As String
        ' Convert from string to bytes
        Dim UtfEnc As UTF8Encoding = New UTF8Encoding()
        Dim [sByte]() As Byte = UtfEnc.GetBytes(txtStream)

        'Perform encoding
        Return B64EncodeBytesToString([sByte])
    End Function
    ''' <summary>
    ''' CR LF pairs are removed here because B64DecodeBytesToBytes decodes every byte as part of a
    ''' group and does not skip line breaks; empty input returns early.
    ''' </summary>
    Public Function B64DecodeStringToString(ByVal txtStream As String) As String
        If txtStream = "" Then Return ""

        txtStream = Replace(txtStream, vbCrLf, "")

        ' Convert from string to bytes
        Dim UtfEnc As UTF8Encoding = New UTF8Encoding()
        Dim [sByte]() As Byte = UtfEnc.GetBytes(txtStream)

        Return B64DecodeBytesToString([sByte])
    End Function
    ''' <summary>
    ''' Expects input with no line breaks, a length that is a multiple of 4 and at least two bytes,
    ''' since the padding checks read the last two bytes.
    ''' </summary>
    Public Function B64DecodeBytesToBytes(ByVal byteStream As Byte()) As Byte()
        If bB64Init = False Then B64Init()

        Dim pnt As Long
        Dim ctr As Long
        Dim strBuffer() As Byte

        Dim iTotBytes3 As Long = byteStream.Length

        pnt = 0
        ' The buffer starts larger than the three bytes per group that are actually written, and
        ' it is cut to size below.
        ReDim strBuffer(CLng(iTotBytes3 / 4) * 4 - 1)                 'allocazione array
        For ctr = 0 To iTotBytes3 - 4 Step 4
            strBuffer(pnt) = d1(byteStream(ctr), byteStream(ctr + 1))          'put in the string
            strBuffer(pnt + 1) = d2(byteStream(ctr + 1), byteStream(ctr + 2))
            strBuffer(pnt + 2) = d3(byteStream(ctr + 2), byteStream(ctr + 3))
            pnt += 3
        Next

        ' Each "=" of padding at the end stands for a decoded byte that is not data.
        ctr = pnt - 1
        ' ctr starts at the index of the last written byte. For "TQ==" pnt is 3, so ctr starts at
        ' 2 and ends at 0 after both checks, keeping one byte.
        If byteStream(iTotBytes3 - 1) = 61 Then ctr -= 1
        If byteStream(iTotBytes3 - 2) = 61 Then ctr -= 1
        ' ReDim Preserve shrinks the buffer to ctr+1 bytes, dropping the surplus allocation and
        ' the padding bytes together.
        ReDim Preserve strBuffer(ctr)
        Return strBuffer

    End Function
    ''' <summary>
    ''' The decoded bytes are read as UTF-8, the inverse of B64EncodeStringToString.
    ''' </summary>
    Public Function B64DecodeBytesToString(ByVal byteStream As Byte()) As String
        Return New UTF8Encoding().GetString(B64DecodeBytesToBytes(byteStream))
    End Function


    '-----private functions-------

    Private Sub B64Init()
        Dim ctr, ctr1 As Long
        ' pEnc is the 64-character alphabet and pdec is its inverse by character code; every other
        ' code, "=" included, stays 0 in pdec.
        Dim pEnc(63) As Byte
        Dim pdec(255) As Byte

        'populate the translation tables
        For ctr = 0 To 25
            pEnc(ctr) = ctr + Asc("A")
            pEnc(26 + ctr) = ctr + Asc("a")
        Next
        ' Positions 52 to 61 are the digits: 52 - 4 = 48, the code of "0".
        For ctr = 52 To 61
            pEnc(ctr) = ctr - 4
        Next
        pEnc(62) = Asc("+")
        pEnc(63) = Asc("/")

        For ctr = Asc("A") To Asc("Z")
            pdec(ctr) = ctr - Asc("A")
        Next
        For ctr = Asc("a") To Asc("z")
            ' Lowercase letters take the values 26 to 51: "a" is 97 and "G" is 71, so 97 - 71 =
            ' 26.
            pdec(ctr) = ctr - Asc("G")
        Next
        For ctr = Asc("0") To Asc("9")
            ' Digits take the values 52 to 61: "0" is 48, and adding 4 gives 52.
            pdec(ctr) = ctr + 4
        Next
        pdec(Asc("+")) = 62
        pdec(Asc("/")) = 63

        '--------- for the encoder----
        For ctr = 0 To 255
            ' e1 keeps the top six bits of a byte (division by 4) and e4 keeps the low six (Mod
            ' 64).
            e1(ctr) = pEnc((ctr \ 4))
            e4(ctr) = pEnc(ctr Mod &H40)
            For ctr1 = 0 To 255
                ' For 77 followed by 97, (77 Mod 4) * 16 + 97 \ 16 = 16 + 6 = 22, which is the
                ' character "W".
                e2(ctr, ctr1) = pEnc((ctr Mod 4) * 16 + ctr1 \ 16)
                e3(ctr, ctr1) = pEnc((ctr Mod 16) * 4 + ctr1 \ &H40)
            Next
        Next
        '------ for the decoding-----
        For ctr = 0 To 122
            For ctr1 = 0 To 122
                ' Every result stays within 0 to 255, for example d1 is at most 63 * 4 + 3, so the
                ' Byte assignment never overflows.
                d1(ctr, ctr1) = (pdec(ctr) * 4) + (pdec(ctr1) \ &H10)
                d2(ctr, ctr1) = ((pdec(ctr) Mod &H10) * &H10) + (pdec(ctr1) \ 4)
                d3(ctr, ctr1) = ((pdec(ctr) Mod 4) * &H40) + pdec(ctr1)
            Next
        Next
        ' The flag is set last, so an exception partway through leaves it False and the next call
        ' rebuilds the tables.
        bB64Init = True
    End Sub
    ''' <summary>
    ''' Pads short strings with spaces and cuts long ones to 24 and 8 characters. The UTF-8 arrays
    ''' are 24 and 8 bytes long only when those characters are ASCII. The return value is always an
    ''' empty string.
    ''' </summary>
    Public Function DESEncryptSetKey( _
                                        ByVal strKey24 As String, _
                                        Optional ByVal strInitVector8 As String = "ralvovex" _
                                    ) As String
        Dim key, iv As String
        Dim UtfEnc As UTF8Encoding = New UTF8Encoding()

        key = strKey24.PadRight(24).Substring(0, 24)
        DESKey = UtfEnc.GetBytes(key)

        iv = strInitVector8.PadRight(8).Substring(0, 8)
        DESIv = UtfEnc.GetBytes(iv)

        UtfEnc = Nothing
        Return ""
    End Function
    ''' <summary>
    ''' The result is Base64 text with CR LF after every 76 characters, which DESDecryptFromText64
    ''' accepts.
    ''' </summary>
    Public Function DESEncryptToText64(ByVal strText As String) As String
        Return B64EncodeBytesToString(DESEncryptStringToBytes(strText))
    End Function
    Public Function DESEncryptStringToBytes( _
        ByVal plainText As String _
    ) As Byte()

        ' Convert from string to bytes
        Dim UtfEnc As UTF8Encoding = New UTF8Encoding()
        Dim plainBytes() As Byte = UtfEnc.GetBytes(plainText)

        'Perform encoding
        Dim DES As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
        Dim encrypto As ICryptoTransform = DES.CreateEncryptor(DESKey, DESIv)
        Dim msEncrypt As MemoryStream = New MemoryStream()
        Dim csEncrypt As CryptoStream = New CryptoStream(msEncrypt, encrypto, CryptoStreamMode.Write)
        csEncrypt.Write(plainBytes, 0, plainBytes.Length)
        ' FlushFinalBlock writes the padded last block; msEncrypt is read before csEncrypt.Close
        ' because closing the CryptoStream also closes the memory stream under it.
        csEncrypt.FlushFinalBlock()
        ' Writing left the position at the end, so it is rewound to read the ciphertext from the
        ' start.
        msEncrypt.Position = 0
        Dim cyphertext(msEncrypt.Length() - 1) As Byte
        msEncrypt.Read(cyphertext, 0, msEncrypt.Length())
        csEncrypt.Close()

        Return cyphertext
    End Function
    ''' <summary>
    ''' CR LF pairs are removed because the Base64 decoder treats every byte as a character of a
    ''' group.
    ''' </summary>
    Public Function DESDecryptFromText64(ByVal strText As String) As String
        If strText = "" Then Return ""

        strText = Replace(strText, vbCrLf, "")

        ' Convert from string to bytes
        Dim UtfEnc As UTF8Encoding = New UTF8Encoding()
        Dim plainBytes() As Byte = UtfEnc.GetBytes(strText)

        Dim cypherBytes = B64DecodeBytesToBytes(plainBytes)
        Return DESDecryptBytesToString(cypherBytes)
    End Function
    ''' <summary>
    ''' Returns an empty string when the decryptor can't be built from the current key and IV, or
    ''' when the final block fails to decrypt or unpad.
    ''' </summary>
    Public Function DESDecryptBytesToString(ByVal inputInBytes As Byte()) As String
        Dim DES As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
        Dim decrypto As ICryptoTransform

        Try
            ' CreateDecryptor throws when the key length is not valid for Triple DES, for example
            ' after DESEncryptSetKey is given non-ASCII characters.
            decrypto = DES.CreateDecryptor(DESKey, DESIv)
        Catch ex As Exception
            Return ""
        End Try

        Dim msDecrypt As MemoryStream = New MemoryStream()
        Dim csDecrypt As CryptoStream = New CryptoStream(msDecrypt, decrypto, CryptoStreamMode.Write)
        csDecrypt.Write(inputInBytes, 0, inputInBytes.Length)

        Try
            ' With PKCS7 padding, this is where a wrong key or IV, or damaged or truncated
            ' ciphertext, usually shows up as an exception.
            csDecrypt.FlushFinalBlock()
        Catch ex As Exception
            Return ""
        End Try

        msDecrypt.Position = 0
        Dim plainBytes(msDecrypt.Length() - 1) As Byte
        msDecrypt.Read(plainBytes, 0, msDecrypt.Length)
        csDecrypt.Close()

        ' Convert from bytes to String
        Dim UtfEnc As UTF8Encoding = New UTF8Encoding()
        ' UTF-8 decoding mirrors the UTF-8 encoding done in DESEncryptStringToBytes.
        Return UtfEnc.GetString(plainBytes)

    End Function
End Class
