''' <summary>
''' Drives JwtAnalyzer.Analyze with tokens built here from JSON header and payload segments, and
''' checks the returned JwtResult. The second argument is a parameter name that comes back as
''' SourceParameter. The cases cover the segment count, an empty signature, JSON that is not an
''' object, claim conversion and undecodable segments.
''' </summary>
Public Class JwtAnalyzerTests

    Private Shared ReadOnly Header As String = Segment("{""alg"":""HS256"",""typ"":""JWT""}")
    Private Shared ReadOnly Payload As String = Segment("{""sub"":""1""}")

    ''' <summary>
    ''' Encodes JSON as unpadded Base64URL: standard Base64 with its = padding trimmed and + and /
    ''' replaced by - and _.
    ''' </summary>
    Private Shared Function Segment(json As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(json)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    <Theory>
    <InlineData(2, False)>
    <InlineData(3, True)>
    <InlineData(4, False)>
    <InlineData(5, False)>
    Public Sub OnlyThreeSegmentsSucceed(count As Integer, expected As Boolean)
        ' Takes the first count segments, so 2 drops the signature and 4 or 5 add extra segments;
        ' only exactly three pass.
        Dim parts = {Header, Payload, "sig", "x", "y"}.Take(count)

        Assert.Equal(expected, JwtAnalyzer.Analyze(String.Join("."c, parts), "t").Success)
    End Sub

    <Fact>
    Public Sub EmptySignatureSegmentSucceedsWithoutSignature()
        ' A trailing dot gives an empty third segment. That still makes three segments, but the
        ' result reports no signature.
        Dim result = JwtAnalyzer.Analyze(Header & "." & Payload & ".", "t")

        Assert.True(result.Success)
        Assert.False(result.HasSignature)
        Assert.Equal("1", result.Subject)
    End Sub

    <Fact>
    Public Sub HeaderThatIsNotAJsonObjectFails()
        Dim result = JwtAnalyzer.Analyze(Segment("[""HS256""]") & "." & Payload & ".sig", "t")

        ' A header that decodes to a JSON array fails the whole token, and HeaderJson stays empty.
        Assert.False(result.Success)
        Assert.Equal(String.Empty, result.HeaderJson)
    End Sub

    <Theory>
    <InlineData("not json")>
    <InlineData("[1]")>
    Public Sub BadPayloadLeavesTheHeaderFieldsSet(payloadText As String)
        ' A payload that is not JSON, or is a JSON array, fails the result. Algorithm and
        ' TokenType from the valid header are still filled in.
        Dim result = JwtAnalyzer.Analyze(Header & "." & Segment(payloadText) & ".sig", "t")

        Assert.False(result.Success)
        Assert.Equal("HS256", result.Algorithm)
        Assert.Equal("JWT", result.TokenType)
        Assert.Equal(String.Empty, result.PayloadJson)
    End Sub

    <Fact>
    Public Sub ArrayAudienceIsJoinedSkippingNonStrings()
        ' An array aud claim keeps only non-empty strings, joined with a comma and a space. Here
        ' 5, the empty string and null are skipped, giving "a, b".
        Dim token = Header & "." & Segment("{""aud"":[""a"",5,"""",null,""b""]}") & ".sig"

        Assert.Equal("a, b", JwtAnalyzer.Analyze(token, "t").Audience)
    End Sub

    <Fact>
    Public Sub NonIntegerTimesAreNothing()
        ' Only integral JSON numbers become Unix times: 1.5 and the string "100" give Nothing,
        ' while the number 100 gives 100. None of these fails the token.
        Dim token = Header & "." & Segment("{""exp"":1.5,""iat"":""100"",""nbf"":100}") & ".sig"
        Dim result = JwtAnalyzer.Analyze(token, "t")

        Assert.True(result.Success)
        Assert.Null(result.ExpirationUnix)
        Assert.Null(result.IssuedAtUnix)
        Assert.Equal(100L, result.NotBeforeUnix)
    End Sub

    <Theory>
    <InlineData("a")>
    <InlineData("!!!!")>
    <InlineData("__79_Pv6")>
    Public Sub InvalidBase64UrlOrUtf8FailsWithoutThrowing(badHeader As String)
        ' A header that is too short, one with characters outside the alphabet and one whose bytes
        ' are not UTF-8 each yield a failed result instead of an exception, with SourceParameter
        ' still set.
        Dim result = JwtAnalyzer.Analyze(badHeader & "." & Payload & ".sig", "t")

        Assert.False(result.Success)
        Assert.Equal("t", result.SourceParameter)
    End Sub

End Class
