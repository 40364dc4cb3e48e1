''' <summary>
''' Checks UrlAnalyzer.Analyze, which takes a URL string and returns its query parameters, each with
''' raw and decoded parts and an encoding result, together with any nested URLs found by decoding
''' parameter values.
''' </summary>
Public Class UrlAnalyzerTests

    <Theory>
    <InlineData(Nothing)>
    <InlineData(" ")>
    <InlineData("www.example.com/login?id=1")>
    <InlineData("login.html")>
    Public Sub BlankOrRelativeInputThrows(url As String)
        ' Nothing, blanks, and URLs without a scheme all throw ArgumentException; none of them is
        ' accepted as a relative Uri.
        Assert.Throws(Of ArgumentException)(Function() UrlAnalyzer.Analyze(url))
    End Sub

    <Fact>
    Public Sub QuerySplitsBeforeDecoding()
        Dim result = UrlAnalyzer.Analyze("https://example.com/?a%26b=c%3Dd&x=b=c&&flag&r=1&r=2")
        Dim pairs = result.Parameters.Select(Function(p) p.DecodedName & "|" & p.DecodedValue)

        ' The query is split on & and = before percent-decoding, so an encoded & or = stays inside
        ' the name or value. Only the first = splits a pair, and the empty segment from && is
        ' dropped. A name without = gets an empty value, and repeated names keep both entries in
        ' order.
        Assert.Equal({"a&b|c=d", "x|b=c", "flag|", "r|1", "r|2"}, pairs)
        Assert.Equal("a%26b", result.Parameters(0).RawName)
        Assert.Equal("c%3Dd", result.Parameters(0).RawValue)
    End Sub

    <Fact>
    Public Sub Base64ValueDecodingToAUrlAddsANestedUrl()
        ' Base64 of "https://evil.example/x?y=1", percent-encoded padding included.
        Dim result = UrlAnalyzer.Analyze("https://example.com/?next=aHR0cHM6Ly9ldmlsLmV4YW1wbGUveD95PTE%3D&plain=aGVsbG8gd29ybGQ=")

        Dim nested = Assert.Single(result.NestedUrls)
        Assert.Equal("next", nested.SourceParameter)
        Assert.Equal("Base64", nested.Encoding)
        Assert.Equal("aHR0cHM6Ly9ldmlsLmV4YW1wbGUveD95PTE%3D", nested.OriginalValue)
        Assert.Equal("https://evil.example/x?y=1", nested.Destination)
        Assert.Equal("evil.example", nested.Host)
        Assert.Equal("?y=1", nested.Query)
        ' Depth 1 marks a URL found directly in a top-level parameter. The value that decodes to
        ' ordinary text adds no nested URL but still keeps its decoded value.
        Assert.Equal(1, nested.Depth)
        Assert.Equal("hello world", result.Parameters(1).EncodingResult.DecodedValue)
    End Sub

End Class
