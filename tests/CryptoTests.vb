Imports System.Text

''' <summary>
''' Checks clsCrypto's Base64 and Triple DES helpers against the framework's own Base64 output and
''' by round trips.
''' </summary>
Public Class CryptoTests

    ''' <summary>
    ''' Test bytes are i*37 mod 256 for i from 1, so 37, 74, 111 and so on. Because 37 is odd, the
    ''' first 256 values all differ and none is 0.
    ''' </summary>
    Private Shared Function Data(ByVal intLength As Integer) As Byte()
        Return Enumerable.Range(1, intLength).Select(Function(i) CByte(i * 37 Mod 256)).ToArray
    End Function

    <Fact>
    Public Sub Base64OfFiles()
        ' A fresh folder with a GUID name keeps each run's files apart.
        Dim strDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)).FullName
        Dim bytes() As Byte = Data(200)
        File.WriteAllBytes(Path.Combine(strDir, "in"), bytes)
        ' Output files left longer by an earlier run are replaced whole.
        File.WriteAllBytes(Path.Combine(strDir, "b64"), Data(400))
        File.WriteAllBytes(Path.Combine(strDir, "out"), Data(400))
        Dim cCrypto As New clsCrypto
        cCrypto.B64EncodeFile(Path.Combine(strDir, "in"), Path.Combine(strDir, "b64"))
        ' The file encoder's output must equal Base64 with line breaks inserted, character for
        ' character.
        Assert.Equal(Convert.ToBase64String(bytes, Base64FormattingOptions.InsertLineBreaks), File.ReadAllText(Path.Combine(strDir, "b64")))
        cCrypto.B64DecodeFile(Path.Combine(strDir, "b64"), Path.Combine(strDir, "out"))
        Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(strDir, "out")))
        Directory.Delete(strDir, True)
    End Sub

    <Fact>
    Public Sub Base64OfBytesAndText()
        Dim cCrypto As New clsCrypto
        ' 0, 1 or 2 bytes over a multiple of three, a full line of 57, more than a line, and data
        ' whose last byte is 0.
        For Each bytes() As Byte In {Data(3), Data(4), Data(5), Data(57), Data(200), Data(73).Concat({0}).ToArray}
            ' Data never yields a 0 byte at these lengths, so the last case appends one. Line
            ' breaks are stripped before comparing because the encoders wrap their output.
            Dim strExpected As String = Convert.ToBase64String(bytes)
            Assert.Equal(strExpected, cCrypto.B64EncodeBytesToString(bytes).Replace(vbCrLf, ""))
            Assert.Equal(strExpected, Encoding.ASCII.GetString(cCrypto.B64EncodeBytesToBytes(bytes)).Replace(vbCrLf, ""))
            Assert.Equal(bytes, cCrypto.B64DecodeBytesToBytes(Encoding.ASCII.GetBytes(strExpected)))
        Next
        ' 58 bytes encode to 80 characters. A line holds 76 characters (57 bytes), so the output
        ' splits into lines of 76 and 4.
        Assert.Equal({76, 4}, Split(cCrypto.B64EncodeBytesToString(Data(58)), vbCrLf).Select(Function(s) s.Length))
        Dim strText As String = String.Concat(Enumerable.Repeat("Grüße, ", 20))
        ' Text is taken as UTF-8 before Base64, so the non-ASCII letters survive the round trip.
        Assert.Equal(Convert.ToBase64String(Encoding.UTF8.GetBytes("Grüße")), cCrypto.B64EncodeStringToString("Grüße"))
        Assert.Equal(strText, cCrypto.B64DecodeStringToString(cCrypto.B64EncodeStringToString(strText)))
        Assert.Equal("Grüße", cCrypto.B64DecodeBytesToString(Encoding.ASCII.GetBytes(cCrypto.B64EncodeStringToString("Grüße"))))
        Assert.Equal("", cCrypto.B64DecodeStringToString(""))
    End Sub

    <Fact>
    Public Sub TripleDESOfText()
        Dim cCrypto As New clsCrypto
        Dim strLong As String = New String("y"c, 70)
        ' This round trip runs before any key is set, so clsCrypto must start with a usable key.
        Assert.Equal(strLong, cCrypto.DESDecryptFromText64(cCrypto.DESEncryptToText64(strLong)))
        cCrypto.DESEncryptSetKey("twenty-four characters!!")
        Dim strEncrypted As String = cCrypto.DESEncryptToText64(strLong)
        Assert.Equal(strLong, cCrypto.DESDecryptFromText64(strEncrypted))
        Assert.Equal("abc", cCrypto.DESDecryptBytesToString(cCrypto.DESEncryptStringToBytes("abc")))
        ' Three bytes of text pad up to one 8-byte Triple DES block.
        Assert.Equal(8, cCrypto.DESEncryptStringToBytes("abc").Length)
        Assert.Equal("", cCrypto.DESDecryptFromText64(""))
        ' Another initialisation vector changes the cipher text.
        cCrypto.DESEncryptSetKey("twenty-four characters!!", "other iv")
        ' Same key, other initialisation vector: the cipher text must differ, which shows the
        ' vector passed to DESEncryptSetKey takes effect.
        Assert.NotEqual(strEncrypted, cCrypto.DESEncryptToText64(strLong))
    End Sub

End Class
