''' <summary>
''' Checks EncodingAnalyzer's Base64 and Base64URL decoders. Each returns a result that carries
''' Success, the original and decoded text, the encoding name and a content type for the decoded
''' text. The cases cover the eight-character minimum, the padding rules, the alphabet mapping,
''' UTF-8 validity and the share of printable characters that decoded text must reach.
''' </summary>
Public Class EncodingAnalyzerTests

    <Fact>
    Public Sub ValuesUnderEightCharactersAreNeverDecoded()
        ' "YWJj" is Base64 for "abc" and "YWJjZA" Base64URL for "abcd"; "YWJjZA==" is eight long.
        Assert.False(EncodingAnalyzer.TryDecodeBase64("YWJj").Success)
        Assert.False(EncodingAnalyzer.TryDecodeBase64Url("YWJjZA").Success)
        ' Eight characters is the threshold, so the padded form of the same four bytes does
        ' decode.
        Assert.Equal("abcd", EncodingAnalyzer.TryDecodeBase64("YWJjZA==").DecodedValue)
    End Sub

    <Fact>
    Public Sub StandardBase64NeedsALengthThatIsAMultipleOfFour()
        Dim result = EncodingAnalyzer.TryDecodeBase64("YWJjZGVmZw")

        Assert.False(result.Success)
        Assert.Equal("YWJjZGVmZw", result.OriginalValue)
        ' A failed result keeps the input as OriginalValue and leaves DecodedValue as the empty
        ' string.
        Assert.Equal(String.Empty, result.DecodedValue)
    End Sub

    <Theory>
    <InlineData("YWJjZGVmZw", "abcdefg")>
    <InlineData("PDw_Pz8-Pg", "<<???>>")>
    <InlineData("PDw_Pz8-Pg==", "<<???>>")>
    Public Sub Base64UrlMapsTheAlphabetAndRestoresPadding(value As String, expected As String)
        ' Base64URL input decodes with or without its padding, once - and _ are mapped to their
        ' standard Base64 counterparts.
        Dim result = EncodingAnalyzer.TryDecodeBase64Url(value)

        Assert.True(result.Success)
        Assert.Equal("Base64URL", result.Encoding)
        Assert.Equal(expected, result.DecodedValue)
        Assert.Equal("Plain Text", result.ContentType)
    End Sub

    <Fact>
    Public Sub BytesThatAreNotUtf8AreRejected()
        ' Both decode to FF FE FD FC FB FA.
        Assert.False(EncodingAnalyzer.TryDecodeBase64("//79/Pv6").Success)
        Assert.False(EncodingAnalyzer.TryDecodeBase64Url("__79_Pv6").Success)
    End Sub

    <Fact>
    Public Sub TextUnderEightyFivePercentPrintableIsRejected()
        ' Worked ratios, each over 20 characters: 17 printable is 85% and passes. 14 letters plus
        ' CR, LF and tab also pass, so those three whitespace controls count as printable. 16
        ' printable is 80% and fails.
        Assert.True(EncodingAnalyzer.TryDecodeBase64(ToBase64(17, 3)).Success)
        Assert.True(EncodingAnalyzer.TryDecodeBase64(ToBase64(14, 3, vbCrLf & vbTab)).Success)
        Assert.False(EncodingAnalyzer.TryDecodeBase64(ToBase64(16, 4)).Success)
    End Sub

    Private Shared Function ToBase64(printable As Integer, control As Integer, Optional tail As String = "") As String
        ' Joins runs of 'a' and U+0001 with an optional tail, then Base64-encodes the UTF-8 bytes.
        ' Every character used is one byte in UTF-8, so character counts equal byte counts.
        Dim text = New String("a"c, printable) & New String(ChrW(1), control) & tail
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function

End Class
