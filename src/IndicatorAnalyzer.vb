' Rebuilds the indicator list of a UrlAnalysisResult from analysis already stored in it. Analyze
' clears Indicators, then runs the host, parameter and nested-URL passes in that order, each
' appending through AddIndicator. The list is therefore grouped in that order, and a repeated call
' replaces entries rather than duplicating them. HostAnalysis, Parameters and NestedUrls are only
' read here, so they must be filled before Analyze is called.
Option Explicit On
Option Infer On
Option Strict On

Public NotInheritable Class IndicatorAnalyzer
    Private Sub New()
    End Sub

    Public Shared Sub Analyze(ByVal result As UrlAnalysisResult)

        If result Is Nothing Then
            Throw New ArgumentNullException(NameOf(result))
        End If

        result.Indicators.Clear()

        AnalyzeHost(result)
        AnalyzeParameters(result)
        AnalyzeNestedUrls(result)

    End Sub

    ''' <summary>
    ''' Each host flag maps to its own indicator, so several can fire for one host; when
    ''' HostAnalysis is Nothing no host indicators are added.
    ''' </summary>
    Private Shared Sub AnalyzeHost(ByVal result As UrlAnalysisResult)
        If result.HostAnalysis IsNot Nothing Then
            Dim h = result.HostAnalysis

            If h.HasUserInfo Then
                AddIndicator(result, "USERINFO_PRESENT", "Warning", "URL contains user-info before the actual hostname.", "Host")
            End If

            If h.IsNonstandardPort Then
                AddIndicator(result, "NONSTANDARD_PORT", "Warning", "URL uses an explicit nonstandard port for the specified scheme.", "Host")
            End If

            ' IPv4 and IPv6 hosts share the single IP_ADDRESS_HOST identifier.
            If h.IsIPv4 OrElse h.IsIPv6 Then
                AddIndicator(result, "IP_ADDRESS_HOST", "Info", "URL uses a literal IP address as the hostname.", "Host")
            End If

            If h.HasPunycode Then
                AddIndicator(result, "IDN_HOST", "Info", "Internationalized domain name (IDN/Punycode) detected.", "Host")
            End If

            If h.HasMixedScripts Then
                AddIndicator(result, "MIXED_SCRIPT_HOST", "Warning", "Internationalized hostname contains characters from multiple Unicode scripts.", "Host")
            End If
        End If

    End Sub

    Private Shared Sub AnalyzeParameters(ByVal result As UrlAnalysisResult)
        For Each parameter In result.Parameters
            Dim parameterName = GetParameterName(parameter)

            ' Only successful decodes count, and Encoding must equal "Base64" or "Base64URL", the
            ' strings EncodingAnalyzer sets; any other value adds nothing. One parameter can yield
            ' both an encoding and a JWT indicator.
            If parameter.EncodingResult IsNot Nothing AndAlso parameter.EncodingResult.Success Then
                If String.Equals(parameter.EncodingResult.Encoding, "Base64", StringComparison.OrdinalIgnoreCase) Then
                    AddIndicator(result, "BASE64_CONTENT", "Info",
                    "Base64-encoded query parameter detected.",
                    parameterName)
                ElseIf String.Equals(parameter.EncodingResult.Encoding, "Base64URL", StringComparison.OrdinalIgnoreCase) Then
                    AddIndicator(result, "BASE64URL_CONTENT", "Info",
                    "Base64URL-encoded query parameter detected.",
                    parameterName)
                End If
            End If

            If parameter.JwtResult IsNot Nothing AndAlso parameter.JwtResult.Success Then
                AddIndicator(result, "JWT_PRESENT", "Info", "JSON Web Token (JWT) detected.", parameterName)
            End If
        Next
    End Sub

    Private Shared Sub AnalyzeNestedUrls(ByVal result As UrlAnalysisResult)

        For Each nested In result.NestedUrls
            ' The source falls back to "URL" when the nested URL has no source parameter.
            AddIndicator(result, "NESTED_URL", "Info", "Encoded nested URL detected.", If(String.IsNullOrEmpty(nested.SourceParameter), "URL", nested.SourceParameter))
        Next

    End Sub

    ''' <summary>
    ''' Prefers the decoded name, then the raw name, then the "(unnamed)" placeholder, so an
    ''' indicator's source is never empty.
    ''' </summary>
    Private Shared Function GetParameterName(ByVal parameter As ParameterResult) As String
        If Not String.IsNullOrEmpty(parameter.DecodedName) Then
            Return parameter.DecodedName
        End If

        If Not String.IsNullOrEmpty(parameter.RawName) Then
            Return parameter.RawName
        End If

        Return "(unnamed)"
    End Function

    ''' <summary>
    ''' Appends a new Indicator without checking for duplicates, so two parameters with the same
    ''' name produce two separate entries.
    ''' </summary>
    Private Shared Sub AddIndicator(ByVal result As UrlAnalysisResult,
                                    ByVal id As String,
                                    ByVal level As String,
                                    ByVal description As String,
                                    ByVal source As String)

        Dim indicator As New Indicator With {.Id = id, .Level = level, .Description = description, .Source = source}

        result.Indicators.Add(indicator)

    End Sub

End Class
