''' <summary>
''' Public entry point for analyzing URLs and sub-URLs.
''' </summary>
Public NotInheritable Class UrlAnalyzer
    ''' <summary>
    ''' The constructor is private, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the result in a fixed order: component fields, then host analysis, then parameters
    ''' and nested URLs, and finally indicators over the filled result.
    ''' </summary>
    Public Shared Function Analyze(url As String) As UrlAnalysisResult
        If String.IsNullOrWhiteSpace(url) Then
            Throw New ArgumentException("A URL must be provided.", NameOf(url))
        End If

        Dim parsedUri As Uri = Nothing
        ' Relative input such as "/path?x=1" fails here and throws rather than returning a partial
        ' result.
        If Not Uri.TryCreate(url, UriKind.Absolute, parsedUri) Then
            Throw New ArgumentException("The supplied value is not a valid absolute URL.", NameOf(url))
        End If

        Dim result As New UrlAnalysisResult() With {
            .OriginalUrl = url,
            .Scheme = parsedUri.Scheme,
            .Host = parsedUri.Host,
            .Port = parsedUri.Port,
            .IsDefaultPort = parsedUri.IsDefaultPort,
            .Path = parsedUri.AbsolutePath,
            .Query = parsedUri.Query,
            .Fragment = parsedUri.Fragment,
            .UserInfo = parsedUri.UserInfo
        }

        result.HostAnalysis = HostAnalyzer.Analyze(parsedUri)

        ' Uri.Query gives the still-escaped query with its "?", so splitting happens before any
        ' percent-decoding.
        ParseQueryParameters(parsedUri.Query, result)

        ' Runs last because it receives the whole result, including Parameters and NestedUrls.
        IndicatorAnalyzer.Analyze(result)

        Return result
    End Function

    Private Shared Sub ParseQueryParameters(query As String, result As UrlAnalysisResult)
        If String.IsNullOrEmpty(query) Then
            Return
        End If

        Dim trimmed As String = query
        If trimmed.StartsWith("?", StringComparison.Ordinal) Then
            trimmed = trimmed.Substring(1)
        End If

        If trimmed.Length = 0 Then
            Return
        End If

        ' Empty entries are kept by the split and skipped below; "a=1&&b" gives "a=1", "" and "b".
        Dim segments As String() = trimmed.Split("&"c, StringSplitOptions.None)
        For Each segment In segments
            If segment.Length = 0 Then
                Continue For
            End If

            ' Only the first "=" separates name from value: "x=a=b" gives name "x" and value
            ' "a=b", while a segment with no "=" gets an empty value.
            Dim equalsIndex As Integer = segment.IndexOf("="c)
            Dim rawName As String
            Dim rawValue As String
            If equalsIndex >= 0 Then
                rawName = segment.Substring(0, equalsIndex)
                rawValue = segment.Substring(equalsIndex + 1)
            Else
                rawName = segment
                rawValue = String.Empty
            End If

            ' Decoding after splitting means an encoded "%26" or "%3D" stays inside its name or
            ' value instead of creating a new segment.
            Dim decodedName As String = DecodePercentEncoding(rawName)
            Dim decodedValue As String = DecodePercentEncoding(rawValue)

            Dim parameter As New ParameterResult() With {
                .RawName = rawName,
                .RawValue = rawValue,
                .DecodedName = decodedName,
                .DecodedValue = decodedValue
            }

            ' Base64Url is tried only when standard Base64 fails, and the last attempt is stored
            ' even if it also failed.
            Dim encodingResult As DecodeResult = EncodingAnalyzer.TryDecodeBase64(decodedValue)
            If Not encodingResult.Success Then
                encodingResult = EncodingAnalyzer.TryDecodeBase64Url(decodedValue)
            End If

            parameter.EncodingResult = encodingResult

            ' The JWT result is stored only on success, so JwtResult keeps its default otherwise.
            Dim jwtResult As JwtResult = JwtAnalyzer.Analyze(decodedValue, decodedName)
            If jwtResult.Success Then
                parameter.JwtResult = jwtResult
            End If

            result.Parameters.Add(parameter)

            ' A nested URL is recorded only when decoding succeeded and the content type is "URL",
            ' compared case-insensitively.
            If encodingResult.Success AndAlso String.Equals(encodingResult.ContentType, "URL", StringComparison.OrdinalIgnoreCase) Then
                AddNestedUrl(parameter, encodingResult, result)
            End If
        Next
    End Sub

    Private Shared Sub AddNestedUrl(parameter As ParameterResult, encodingResult As DecodeResult, result As UrlAnalysisResult)
        Dim nestedUri As Uri = Nothing
        ' A decoded value that is not an absolute URI is dropped without an entry or error.
        If Uri.TryCreate(encodingResult.DecodedValue, UriKind.Absolute, nestedUri) Then
            ' Depth is fixed at 1: the decoded destination is not parsed for further parameters.
            Dim nested As New NestedUrlResult() With {
                .SourceParameter = parameter.DecodedName,
                .Encoding = encodingResult.Encoding,
                .OriginalValue = parameter.RawValue,
                .Destination = encodingResult.DecodedValue,
                .Scheme = nestedUri.Scheme,
                .Host = nestedUri.Host,
                .Port = nestedUri.Port,
                .IsDefaultPort = nestedUri.IsDefaultPort,
                .Path = nestedUri.AbsolutePath,
                .Query = nestedUri.Query,
                .Fragment = nestedUri.Fragment,
                .Depth = 1
            }
            result.NestedUrls.Add(nested)
        End If
    End Sub

    ''' <summary>
    ''' Null or empty input is returned unchanged.
    ''' </summary>
    Private Shared Function DecodePercentEncoding(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If

        Try
            ' If unescaping throws UriFormatException, the raw text is returned, so one bad
            ' parameter does not stop the analysis.
            Return Uri.UnescapeDataString(value)
        Catch ex As UriFormatException
            Return value
        End Try
    End Function
End Class
