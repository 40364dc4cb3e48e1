' Breaks a parsed Uri's host into facts used for indicators. Analyze copies the host, port and
' user-info from the Uri, classifies the host as IPv4, IPv6 or domain, and runs IDN conversion and
' a script census for domains only. The subdomain count is derived last from the same host type.
' All helpers write into the one HostAnalysisResult in place, so AnalyzeHostType must run before
' the steps that read HostType.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets

Public NotInheritable Class HostAnalyzer
    Private Sub New()
    End Sub

    Public Shared Function Analyze(ByVal uri As Uri) As HostAnalysisResult

        If uri Is Nothing Then
            Throw New ArgumentNullException(NameOf(uri))
        End If

        Dim result As New HostAnalysisResult With {.Host = uri.Host, .Port = uri.Port, .UserInfo = uri.UserInfo, .HasUserInfo = Not String.IsNullOrEmpty(uri.UserInfo), .HasExplicitPort = HasExplicitPort(uri), .IsNonstandardPort = IsNonstandardPort(uri)}

        AnalyzeHostType(uri.Host, result)

        If String.Equals(result.HostType, "Domain", StringComparison.OrdinalIgnoreCase) Then
            AnalyzeIdn(uri.Host, result)
        End If

        result.SubdomainCount = CountSubdomains(uri.Host, result.HostType)

        Return result

    End Function

    Private Shared Sub AnalyzeHostType(ByVal host As String, ByVal result As HostAnalysisResult)
        Dim address As IPAddress = Nothing

        If IPAddress.TryParse(host, address) Then
            Select Case address.AddressFamily
                Case AddressFamily.InterNetwork
                    result.HostType = "IPv4 Address"
                    result.IsIPv4 = True
                    Exit Sub

                Case AddressFamily.InterNetworkV6
                    result.HostType = "IPv6 Address"
                    result.IsIPv6 = True
                    Exit Sub
            End Select
        End If

        ' Anything that is not an IP literal, including names that are not valid DNS names, is
        ' treated as a domain.
        result.HostType = "Domain"
    End Sub

    ''' <summary>
    ''' Both host forms are first set to the raw host so they stay filled if the mapping throws. A
    ''' host with "xn--" labels is decoded to Unicode; otherwise it is encoded to ASCII. Scripts are
    ''' then counted on the Unicode form, so Punycode labels count in their real script.
    ''' </summary>
    Private Shared Sub AnalyzeIdn(ByVal host As String, ByVal result As HostAnalysisResult)
        result.AsciiHost = host
        result.UnicodeHost = host
        result.HasPunycode = HasPunycode(host)

        Try
            Dim idnMapping As New IdnMapping()

            If result.HasPunycode Then
                result.AsciiHost = host
                result.UnicodeHost = idnMapping.GetUnicode(host)
            Else
                Dim ascii = idnMapping.GetAscii(host)
                result.AsciiHost = ascii

                ' The case-insensitive comparison treats an all-ASCII host that differs only in
                ' letter case as unchanged.
                If Not String.Equals(ascii, host, StringComparison.OrdinalIgnoreCase) Then
                    result.HasPunycode = HasPunycode(ascii)
                    result.UnicodeHost = host
                End If
            End If

            AnalyzeScripts(result.UnicodeHost, result)
        Catch ex As ArgumentException
            result.AsciiHost = host
            result.UnicodeHost = host
            AnalyzeScripts(host, result)
        End Try
    End Sub

    ''' <summary>
    ''' True when any dot-separated label starts with "xn--" in any case, e.g.
    ''' "XN--bcher-kva.example".
    ''' </summary>
    Private Shared Function HasPunycode(ByVal host As String) As Boolean
        If String.IsNullOrWhiteSpace(host) Then
            Return False
        End If

        For Each label In host.Split("."c)
            If label.StartsWith("xn--", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Dots, hyphens and digits are skipped as script-neutral, as are characters GetScriptName does
    ''' not map, so "a1-b.com" yields only Latin. The names are sorted and joined, e.g. "Cyrillic,
    ''' Latin".
    ''' </summary>
    Private Shared Sub AnalyzeScripts(ByVal host As String, ByVal result As HostAnalysisResult)
        Dim scripts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each c In host
            If c = "."c OrElse c = "-"c OrElse Char.IsDigit(c) Then
                Continue For
            End If

            Dim script = GetScriptName(c)

            If Not String.IsNullOrEmpty(script) Then
                scripts.Add(script)
            End If
        Next

        result.HasMixedScripts = scripts.Count > 1

        If scripts.Count > 0 Then
            Dim ordered = New List(Of String)(scripts)
            ordered.Sort(StringComparer.OrdinalIgnoreCase)

            result.DetectedScripts = String.Join(", ", ordered)
        End If
    End Sub

    ''' <summary>
    ''' Maps a character to a script by fixed code-point ranges; only eight script names are
    ''' produced, and every other character returns an empty string, which AnalyzeScripts ignores.
    ''' </summary>
    Private Shared Function GetScriptName(ByVal character As Char) As String
        Select Case AscW(character)
            Case AscW("A"c) To AscW("Z"c), AscW("a"c) To AscW("z"c)
                Return "Latin"
            Case &HC0 To &H24F
                Return "Latin"
            Case &H370 To &H3FF
                Return "Greek"
            Case &H400 To &H52F
                Return "Cyrillic"
            Case &H590 To &H5FF
                Return "Hebrew"
            Case &H600 To &H6FF
                Return "Arabic"
            Case &H3040 To &H309F
                Return "Hiragana"
            Case &H30A0 To &H30FF
                Return "Katakana"
            Case &H4E00 To &H9FFF
                Return "CJK"
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function HasExplicitPort(ByVal uri As Uri) As Boolean
        If uri Is Nothing Then
            Return False
        End If

        Return Not uri.IsDefaultPort
    End Function

    Private Shared Function IsNonstandardPort(ByVal uri As Uri) As Boolean
        If uri Is Nothing Then
            Return False
        End If

        If uri.IsDefaultPort Then
            Return False
        End If

        Select Case uri.Scheme.ToLowerInvariant()
            Case "http"
                Return uri.Port <> 80

            Case "https"
                Return uri.Port <> 443

            Case "ftp"
                Return uri.Port <> 21

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Counts every label beyond the last two: "a.b.example.com" has 4 labels and gives 2,
    ''' "example.com" gives 0, and IP hosts always give 0.
    ''' </summary>
    Private Shared Function CountSubdomains(ByVal host As String,
                                            ByVal hostType As String) As Integer

        If Not String.Equals(hostType, "Domain", StringComparison.OrdinalIgnoreCase) Then
            Return 0
        End If

        If String.IsNullOrWhiteSpace(host) Then
            Return 0
        End If

        Dim parts = host.Split("."c)

        If parts.Length <= 2 Then
            Return 0
        End If

        Return parts.Length - 2
    End Function


End Class
