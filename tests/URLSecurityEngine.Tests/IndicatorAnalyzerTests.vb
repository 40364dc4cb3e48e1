''' <summary>
''' Checks that IndicatorAnalyzer.Analyze turns an already-filled UrlAnalysisResult into an ordered
''' list of indicators, each with an id, a level and a source. Host flags come first, then the
''' encoding and JWT findings for each parameter in turn, then nested URLs.
''' </summary>
Public Class IndicatorAnalyzerTests

    ''' <summary>
    ''' Builds a successful decode result with only its encoding name set.
    ''' </summary>
    Private Shared Function Decoded(encoding As String) As DecodeResult
        Return New DecodeResult With {.Success = True, .Encoding = encoding}
    End Function

    <Fact>
    Public Sub LevelsOrderAndSourcesFollowTheFindings()
        Dim result As New UrlAnalysisResult With {
            .HostAnalysis = New HostAnalysisResult With {.HasUserInfo = True, .IsNonstandardPort = True, .IsIPv6 = True, .HasPunycode = True, .HasMixedScripts = True}
        }
        result.Parameters.Add(New ParameterResult With {.RawName = "raw", .DecodedName = "token", .EncodingResult = Decoded("Base64"), .JwtResult = New JwtResult With {.Success = True}})
        result.Parameters.Add(New ParameterResult With {.RawName = "rawOnly", .EncodingResult = Decoded("Base64URL")})
        ' The lower-case "base64" still yields BASE64_CONTENT, so the encoding name is matched
        ' without regard to case. A JwtResult that is not a success adds no JWT finding.
        result.Parameters.Add(New ParameterResult With {.EncodingResult = Decoded("base64"), .JwtResult = New JwtResult()})
        result.Parameters.Add(New ParameterResult With {.RawName = "other", .EncodingResult = Decoded("Percent")})
        ' Percent encoding and a Base64 result without Success add nothing.
        result.Parameters.Add(New ParameterResult With {.RawName = "failed", .EncodingResult = New DecodeResult With {.Encoding = "Base64"}})
        result.NestedUrls.Add(New NestedUrlResult With {.SourceParameter = "next"})
        result.NestedUrls.Add(New NestedUrlResult())

        IndicatorAnalyzer.Analyze(result)
        ' The second call leaves exactly the same list, with nothing duplicated.
        IndicatorAnalyzer.Analyze(result)

        ' For a parameter, the source is DecodedName, then RawName, then "(unnamed)"; so "token"
        ' wins over "raw". A nested URL uses its SourceParameter or else "URL". An IPv6 host is
        ' only Info, while mixed scripts are a Warning.
        Dim found = result.Indicators.Select(Function(i) i.Id & "|" & i.Level & "|" & i.Source)
        Assert.Equal({
            "USERINFO_PRESENT|Warning|Host",
            "NONSTANDARD_PORT|Warning|Host",
            "IP_ADDRESS_HOST|Info|Host",
            "IDN_HOST|Info|Host",
            "MIXED_SCRIPT_HOST|Warning|Host",
            "BASE64_CONTENT|Info|token",
            "JWT_PRESENT|Info|token",
            "BASE64URL_CONTENT|Info|rawOnly",
            "BASE64_CONTENT|Info|(unnamed)",
            "NESTED_URL|Info|next",
            "NESTED_URL|Info|URL"}, found)
    End Sub

    <Fact>
    Public Sub NoHostAnalysisAddsNoHostFindings()
        Dim result As New UrlAnalysisResult()

        ' With HostAnalysis left as Nothing and no parameters or nested URLs, no indicator is
        ' added, whereas a Nothing result throws.
        IndicatorAnalyzer.Analyze(result)

        Assert.Empty(result.Indicators)
        Assert.Throws(Of ArgumentNullException)(Sub() IndicatorAnalyzer.Analyze(Nothing))
    End Sub

End Class
