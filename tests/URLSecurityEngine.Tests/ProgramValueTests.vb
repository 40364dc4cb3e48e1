''' <summary>
''' The precedence of --value through the program: a token, then percent, then Base64 of that.
''' </summary>
Public Class ProgramValueTests

    ''' <summary>
    ''' The Base64 of a URL with its = padding percent-encoded as %3D, so reaching the URL takes two
    ''' decoding steps.
    ''' </summary>
    Private Const PercentEncodedBase64 As String = "aHR0cHM6Ly9ldmlsLmV4YW1wbGUveD95PTE%3D"

    <Fact>
    Public Sub PercentSectionPrintsBeforeTheBase64Section()
        Dim output = ProgramRunner.Run("--value", PercentEncodedBase64).Output

        ' Finds each report section by its exact run of consecutive lines, joined with
        ' Environment.NewLine.
        Dim percent = output.IndexOf("Encoding      : Percent" & Environment.NewLine &
                                     "Decoded Data  : aHR0cHM6Ly9ldmlsLmV4YW1wbGUveD95PTE=", StringComparison.Ordinal)
        Dim base64 = output.IndexOf("Encoding      : Base64" & Environment.NewLine &
                                    "Decoded Data  : https://evil.example/x?y=1" & Environment.NewLine &
                                    "Content Type  : URL", StringComparison.Ordinal)
        ' An upper bound of base64 - 1 makes the check fail if either section is missing (-1) or
        ' if the Percent section comes second.
        Assert.InRange(percent, 0, base64 - 1)
    End Sub

    <Fact>
    Public Sub JsonBase64DecodeOverwritesThePercentResult()
        ' JSON holds a single value object, so the later Base64 step replaces the Percent result.
        ' jwt is null because the value is not a token.
        Dim run = ProgramRunner.Run("--value", PercentEncodedBase64, "--json")

        Using document = JsonDocument.Parse(run.Output)
            Dim value = document.RootElement.GetProperty("value")
            Assert.Equal("Base64", value.GetProperty("encoding").GetString())
            Assert.Equal("https://evil.example/x?y=1", value.GetProperty("decodedValue").GetString())
            Assert.Equal("URL", value.GetProperty("contentType").GetString())
            Assert.Equal(JsonValueKind.Null, document.RootElement.GetProperty("jwt").ValueKind)
        End Using
    End Sub

    <Fact>
    Public Sub PlainValueReportsNoEncoding()
        ' Text with no encoding gets a fallback message and no Encoding line.
        Dim run = ProgramRunner.Run("--value", "hello")

        Assert.Equal(0, run.ExitCode)
        Assert.Contains("No supported encoding or structured token detected.", run.Output)
        Assert.DoesNotContain("Encoding      :", run.Output)
    End Sub

End Class
