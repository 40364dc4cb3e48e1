''' <summary>
''' Pins down the label that ContentClassifier.Classify returns for a string. Each theory feeds
''' pairs of input and expected label into the same single assertion. Together the cases show the
''' scheme filter for URLs, the checks that follow it, the bracket rule for JSON, the accepted path
''' shapes and blank input.
''' </summary>
Public Class ContentClassifierTests

    <Theory>
    <InlineData("http://tom@example.com/a", "URL")>
    <InlineData("HTTPS://example.com", "URL")>
    <InlineData("ftp://files.example.com/x", "URL")>
    <InlineData("mailto:tom@example.com", "Plain Text")>
    <InlineData("ws://example.com/", "Plain Text")>
    <InlineData("file:///etc/passwd", "Plain Text")>
    Public Sub OnlyHttpHttpsAndFtpCountAsUrl(value As String, expected As String)
        ' Only http, https and ftp give "URL", and the scheme is matched without regard to case,
        ' as the upper-case HTTPS row shows. The mailto, ws and file schemes fall through and end
        ' as "Plain Text".
        Assert.Equal(expected, ContentClassifier.Classify(value))
    End Sub

    <Theory>
    <InlineData("tom@example.com", "Email Address")>
    <InlineData("Tom <tom@example.com>", "Plain Text")>
    <InlineData("127.0.0.1", "IPv4 Address")>
    <InlineData("42", "Plain Text")>
    <InlineData("3.14", "Plain Text")>
    <InlineData("::1", "IPv6 Address")>
    <InlineData("d3b07384-d9a0-4c9f-8f3b-1a2b3c4d5e6f", "GUID")>
    <InlineData("hello world", "Plain Text")>
    Public Sub DetectsEachTypeInOrder(value As String, expected As String)
        ' A bare address counts as an email, but the form with a display name and angle brackets
        ' does not. Bare numbers such as 42 or 3.14 stay "Plain Text".
        Assert.Equal(expected, ContentClassifier.Classify(value))
    End Sub

    <Theory>
    <InlineData(" {""a"":1} ", "JSON")>
    <InlineData("[1, 2]", "JSON")>
    <InlineData("true", "Plain Text")>
    <InlineData("{not json}", "Plain Text")>
    <InlineData("[1}", "Plain Text")>
    Public Sub JsonNeedsMatchingOuterBrackets(value As String, expected As String)
        ' Surrounding spaces are tolerated, but the text must open and close with a matching brace
        ' or bracket pair and also parse. A bare JSON literal such as true is "Plain Text".
        Assert.Equal(expected, ContentClassifier.Classify(value))
    End Sub

    ' Drive and rooted paths parse as file: URIs, which are not URLs, so they reach the path tests.
    <Theory>
    <InlineData("C:\Temp\x.txt", "Windows File Path")>
    <InlineData("C:/Temp", "Windows File Path")>
    <InlineData("\\server\share", "Windows File Path")>
    <InlineData("C:", "Plain Text")>
    <InlineData("/etc/passwd", "Unix File Path")>
    Public Sub RecognisesDriveUncAndUnixPaths(value As String, expected As String)
        ' A drive letter alone is not enough for a Windows path. Either slash after the drive
        ' counts, and so does a UNC prefix.
        Assert.Equal(expected, ContentClassifier.Classify(value))
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("")>
    <InlineData("  ")>
    Public Sub BlankInputIsUnknown(value As String)
        ' Nothing, empty and whitespace-only input all give "Unknown" rather than "Plain Text".
        Assert.Equal("Unknown", ContentClassifier.Classify(value))
    End Sub

End Class
