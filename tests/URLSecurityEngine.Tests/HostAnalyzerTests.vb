''' <summary>
''' Feeds parsed System.Uri values to HostAnalyzer.Analyze and checks the host report it returns:
''' host type, IP flags, subdomain count, the punycode and Unicode forms, detected scripts and port
''' flags. Each test builds its own Uri, so Uri's parsing, such as how it treats a written default
''' port, shapes what Analyze sees.
''' </summary>
Public Class HostAnalyzerTests

    <Theory>
    <InlineData("http://127.0.0.1/", "IPv4 Address", True, False)>
    <InlineData("http://[::1]:8080/", "IPv6 Address", False, True)>
    Public Sub IpHostsHaveTheirTypeAndNoSubdomains(url As String, hostType As String, ipv4 As Boolean, ipv6 As Boolean)
        Dim result = HostAnalyzer.Analyze(New Uri(url))

        Assert.Equal(hostType, result.HostType)
        Assert.Equal(ipv4, result.IsIPv4)
        Assert.Equal(ipv6, result.IsIPv6)
        ' IP hosts are not split into labels, so they report no subdomains and no scripts.
        Assert.Equal(0, result.SubdomainCount)
        Assert.Equal(String.Empty, result.DetectedScripts)
    End Sub

    <Fact>
    Public Sub PunycodeHostIsDecodedAndItsScriptsReadFromUnicode()
        Dim result = HostAnalyzer.Analyze(New Uri("https://xn--pple-43d.com/"))

        Assert.True(result.HasPunycode)
        Assert.Equal("xn--pple-43d.com", result.AsciiHost)
        Assert.Equal(ChrW(&H430) & "pple.com", result.UnicodeHost)
        ' Scripts are read from the decoded Unicode host rather than the ASCII form, and are
        ' joined with a comma and a space.
        Assert.Equal("Cyrillic, Latin", result.DetectedScripts)
        Assert.True(result.HasMixedScripts)
    End Sub

    <Fact>
    Public Sub UnicodeHostIsMarkedPunycodeThroughItsAsciiForm()
        Dim result = HostAnalyzer.Analyze(New Uri("https://" & ChrW(&H430) & "pple.com/"))

        ' A host typed in Unicode is still flagged as punycode, because the flag is read from its
        ' ASCII form.
        Assert.True(result.HasPunycode)
        Assert.Equal("xn--pple-43d.com", result.AsciiHost)
        Assert.True(result.HasMixedScripts)

        Dim latin = HostAnalyzer.Analyze(New Uri("https://apple.com/"))
        Assert.False(latin.HasPunycode)
        Assert.False(latin.HasMixedScripts)
        Assert.Equal("Latin", latin.DetectedScripts)
    End Sub

    <Fact>
    Public Sub WrittenDefaultPortIsNotExplicit()
        Dim result = HostAnalyzer.Analyze(New Uri("https://example.com:443/"))

        Assert.Equal(443, result.Port)
        ' Port 443 written after https is treated as not explicit, so it is never flagged as
        ' nonstandard.
        Assert.False(result.HasExplicitPort)
        Assert.False(result.IsNonstandardPort)
    End Sub

    <Theory>
    <InlineData("http://example.com:8080/", True)>
    <InlineData("http://example.com:443/", True)>
    <InlineData("https://example.com:8443/", True)>
    <InlineData("ftp://example.com:2121/", True)>
    <InlineData("ws://example.com:8080/", False)>
    Public Sub NonstandardPortsOnlyForHttpHttpsAndFtp(url As String, nonstandard As Boolean)
        Dim result = HostAnalyzer.Analyze(New Uri(url))

        Assert.True(result.HasExplicitPort)
        ' For http, https and ftp, any explicit port other than the scheme's own default is
        ' nonstandard, even 443 on http. For other schemes, such as ws, no port is flagged.
        Assert.Equal(nonstandard, result.IsNonstandardPort)
    End Sub

    <Theory>
    <InlineData("a.b.example.com", 2)>
    <InlineData("example.co.uk", 1)>
    <InlineData("example.com", 0)>
    <InlineData("localhost", 0)>
    Public Sub CountsLabelsBeyondTheLastTwo(host As String, expected As Integer)
        ' Counts every label beyond the last two, with no public-suffix handling. example.co.uk
        ' has 3 labels, so it gives 3 minus 2, which is 1. The single label in localhost gives 0,
        ' not -1.
        Assert.Equal(expected, HostAnalyzer.Analyze(New Uri("http://" & host & "/")).SubdomainCount)
    End Sub

    <Fact>
    Public Sub NothingThrows()
        ' A Nothing Uri raises ArgumentNullException rather than returning an empty report.
        Assert.Throws(Of ArgumentNullException)(Function() HostAnalyzer.Analyze(Nothing))
    End Sub

End Class
