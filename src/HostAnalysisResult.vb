' Holds the host findings that HostAnalyzer.Analyze fills in and IndicatorAnalyzer turns into
' indicators; the IDN and script fields keep their defaults unless the host was classified as a
' domain.
Option Explicit On
Option Infer On
Option Strict On

Public NotInheritable Class HostAnalysisResult
    Public Property Host As String = String.Empty
    Public Property HostType As String = String.Empty
    Public Property IsIPv4 As Boolean
    Public Property IsIPv6 As Boolean

    Public Property HasPunycode As Boolean
    Public Property AsciiHost As String = String.Empty
    Public Property UnicodeHost As String = String.Empty

    Public Property HasMixedScripts As Boolean
    Public Property DetectedScripts As String = String.Empty

    Public Property HasUserInfo As Boolean
    Public Property UserInfo As String = String.Empty
    Public Property HasExplicitPort As Boolean
    Public Property IsNonstandardPort As Boolean

    Public Property Port As Integer
    Public Property SubdomainCount As Integer
End Class
