''' <summary>
''' One test per job of the command line, each beside its harmless mistake.
''' </summary>
Public Class ProgramJobTests

    ' Header {"alg":"HS256","typ":"JWT"}, payload {"sub":"1","aud":["a",5,"b"],"exp":1700000000}.
    Private Const Jwt As String = "eyJhbGciOiJIUzI1NiIsInR5cCI6IkpXVCJ9.eyJzdWIiOiIxIiwiYXVkIjpbImEiLDUsImIiXSwiZXhwIjoxNzAwMDAwMDAwfQ.sig"

    ' Base64 of "https://evil.example/x?y=1".
    Private Const NestedBase64 As String = "aHR0cHM6Ly9ldmlsLmV4YW1wbGUveD95PTE="

    ''' <summary>
    ''' Combines user-info, an explicit 8443 port on https, a JWT parameter and a Base64 parameter
    ''' that decodes to a URL, so one run produces each finding that the text and JSON tests look
    ''' for. The = padding is left raw in the query.
    ''' </summary>
    Private Const RiskyUrl As String = "https://user:pw@www.example.com:8443/p?token=" & Jwt & "&next=" & NestedBase64

    <Fact>
    Public Sub NoArgumentsShowsUsageAndExitsOne()
        ' With no arguments, the program prints usage on standard output and exits with code 1.
        Dim run = ProgramRunner.Run()

        Assert.Equal(1, run.ExitCode)
        Assert.Contains("Usage", run.Output)
        Assert.Contains("--value ""<value>""", run.Output)
    End Sub

    <Fact>
    Public Sub TermsPrintsTheTerms()
        ' --terms is a complete job on its own and exits with 0.
        Dim run = ProgramRunner.Run("--terms")

        Assert.Equal(0, run.ExitCode)
        Assert.Contains("SOFTWARE TERMS AND DISCLAIMER", run.Output)
        Assert.Contains("accepts these terms.", run.Output)
    End Sub

    <Fact>
    Public Sub UrlTextReportsEverySectionAndTheVerdict()
        ' A bare URL argument selects URL analysis in text mode. Warnings print as [!] and info as
        ' [i], each followed by its source in brackets, and the verdict line closes the report.
        Dim run = ProgramRunner.Run(RiskyUrl)

        Assert.Equal(0, run.ExitCode)
        For Each expected In {"HOST ANALYSIS", "QUERY PARAMETERS", "JWT ANALYSIS", "NESTED URLS", "INDICATORS",
                              "[!] URL contains user-info before the actual hostname. [Host]",
                              "[!] URL uses an explicit nonstandard port for the specified scheme. [Host]",
                              "[i] JSON Web Token (JWT) detected. [token]",
                              "[i] Base64-encoded query parameter detected. [next]",
                              "[i] Encoded nested URL detected. [next]",
                              "Destination      : https://evil.example/x?y=1",
                              "RESULT: POTENTIALLY RISKY URL CHARACTERISTICS DETECTED"}
            Assert.Contains(expected, run.Output)
        Next
    End Sub

    <Theory>
    <InlineData("www.example.com/login?id=1")>
    <InlineData("http://")>
    Public Sub UrlTextRejectsRelativeOrInvalidUrl(url As String)
        ' A URL without a scheme, or a scheme with no host, gives an error on standard output and
        ' exit code 1.
        Dim run = ProgramRunner.Run(url)

        Assert.Equal(1, run.ExitCode)
        Assert.Contains("ERROR", run.Output)
        Assert.Contains("not a valid absolute URL", run.Output)
    End Sub

    <Fact>
    Public Sub UrlJsonHoldsParametersNestedUrlsAndIndicators()
        Dim run = ProgramRunner.Run(RiskyUrl, "--json")

        Assert.Equal(0, run.ExitCode)
        ' The whole of standard output must parse as one JSON document, so nothing else may be
        ' printed in JSON mode.
        Using document = JsonDocument.Parse(run.Output)
            Dim root = document.RootElement
            Assert.Equal("url", root.GetProperty("analysis").GetProperty("mode").GetString())

            Dim parameters = root.GetProperty("parameters")
            Assert.Equal(2, parameters.GetArrayLength())
            ' Both parameters are kept in query order, and the JWT's audience array, which holds
            ' a, 5 and b, is reported as "a, b".
            Assert.Equal("a, b", parameters(0).GetProperty("jwt").GetProperty("audience").GetString())
            Assert.Equal("Base64", parameters(1).GetProperty("encoding").GetProperty("type").GetString())

            ' The nested URL keeps the raw query value, padding included, and reports the host of
            ' the decoded destination.
            Dim nested = root.GetProperty("nestedUrls")(0)
            Assert.Equal("next", nested.GetProperty("sourceParameter").GetString())
            Assert.Equal(NestedBase64, nested.GetProperty("originalValue").GetString())
            Assert.Equal("evil.example", nested.GetProperty("host").GetString())

            Dim ids = root.GetProperty("indicators").EnumerateArray().Select(Function(i) i.GetProperty("id").GetString())
            ' Host findings come before the token and next parameter findings, and the nested URL
            ' comes last.
            Assert.Equal({"USERINFO_PRESENT", "NONSTANDARD_PORT", "JWT_PRESENT", "BASE64_CONTENT", "NESTED_URL"}, ids)
        End Using
    End Sub

    <Fact>
    Public Sub UrlJsonErrorGoesToStandardErrorOnly()
        ' In JSON mode an error goes only to standard error and starts with "ERROR:", so standard
        ' output stays empty rather than holding text that is not JSON.
        Dim run = ProgramRunner.Run("not a url", "--json")

        Assert.Equal(1, run.ExitCode)
        Assert.Equal(String.Empty, run.Output)
        Assert.StartsWith("ERROR:", run.Error)
    End Sub

    <Fact>
    Public Sub ValueTextShowsDecodedDataAndContentType()
        ' --value analyzes one string rather than a URL. The Base64 text is decoded, and the
        ' decoded text is then classified, here as an email address.
        Dim run = ProgramRunner.Run("--value", "dG9tQGV4YW1wbGUuY29t")

        Assert.Equal(0, run.ExitCode)
        Assert.Contains("Encoding      : Base64", run.Output)
        Assert.Contains("Decoded Data  : tom@example.com", run.Output)
        Assert.Contains("Content Type  : Email Address", run.Output)
    End Sub

    <Fact>
    Public Sub ValueWithoutValueIsAnError()
        ' --value as the last argument leaves nothing to analyze. In text mode the message goes to
        ' standard output and the run exits with 1.
        Dim run = ProgramRunner.Run("--value")

        Assert.Equal(1, run.ExitCode)
        Assert.Contains("ERROR: --value requires a value to analyze.", run.Output)
    End Sub

    <Fact>
    Public Sub ValueJsonReportsJwt()
        ' A whole JWT given as the value is classified as JWT, and the JSON report adds a jwt
        ' object with the header fields, the claims and the parsed payload.
        Dim run = ProgramRunner.Run("--value", Jwt, "--json")

        Assert.Equal(0, run.ExitCode)
        Using document = JsonDocument.Parse(run.Output)
            Dim root = document.RootElement
            Assert.Equal("JWT", root.GetProperty("value").GetProperty("contentType").GetString())
            Dim token = root.GetProperty("jwt")
            Assert.Equal("HS256", token.GetProperty("algorithm").GetString())
            ' exp is a JSON integer in the payload, so it comes back as a 64-bit number.
            Assert.Equal(1700000000L, token.GetProperty("expirationUnix").GetInt64())
            Assert.Equal("1", token.GetProperty("payload").GetProperty("sub").GetString())
        End Using
    End Sub

    <Fact>
    Public Sub ValueJsonWithoutValueWritesTheErrorToStandardError()
        ' --json right after --value is not taken as the value, so the missing-value error is
        ' reported, this time on standard error.
        Dim run = ProgramRunner.Run("--value", "--json")

        Assert.Equal(1, run.ExitCode)
        Assert.Equal(String.Empty, run.Output)
        Assert.Contains("ERROR: --value requires a value to analyze.", run.Error)
    End Sub

End Class
