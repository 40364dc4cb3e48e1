Imports System.Text.Json
Imports System.Text

Public Class JwtAnalyzer

    ''' <summary>
    ''' Decodes the header and payload only. The signature segment is never checked.
    ''' </summary>
    Public Shared Function Analyze(value As String, Optional sourceParameter As String = "") As JwtResult

        Dim result As New JwtResult
        result.SourceParameter = sourceParameter

        If String.IsNullOrWhiteSpace(value) Then
            Return result
        End If

        Dim parts = value.Split("."c)

        ' Only three- or five-segment values are examined. Any other count returns an unsuccessful
        ' result without attempting to decode.
        If parts.Length <> 3 AndAlso parts.Length <> 5 Then
            Return result
        End If

        ' A bad base64 segment or non-JSON text ends in the Catch with Success False. If the JSON
        ' parse is what fails, HeaderJson and PayloadJson are already filled in.
        Try

            Dim headerJson = DecodeBase64Url(parts(0))
            Dim payloadJson = DecodeBase64Url(parts(1))

            result.HeaderJson = headerJson
            result.PayloadJson = payloadJson

            Dim header = JsonDocument.Parse(headerJson)
            Dim payload = JsonDocument.Parse(payloadJson)

            result.Algorithm = GetStringProperty(header.RootElement, "alg")
            result.TokenType = GetStringProperty(header.RootElement, "typ")

            result.Issuer = GetStringProperty(payload.RootElement, "iss")
            result.Subject = GetStringProperty(payload.RootElement, "sub")
            result.Audience = GetStringProperty(payload.RootElement, "aud")
            result.ExpirationUnix = GetLongProperty(payload.RootElement, "exp")
            result.IssuedAtUnix = GetLongProperty(payload.RootElement, "iat")
            result.NotBeforeUnix = GetLongProperty(payload.RootElement, "nbf")

            result.Success = True
            result.HasSignature = True

        Catch

            result.Success = False

        End Try

        Return result

    End Function

    Private Shared Function GetStringProperty(root As JsonElement, name As String) As String

        Dim element As JsonElement

        If root.TryGetProperty(name, element) Then
            ' Non-string claims come back as their raw JSON text, so an array "aud" is returned as
            ' something like ["a","b"].
            Return element.ToString()
        End If

        Return Nothing

    End Function

    Private Shared Function GetLongProperty(root As JsonElement, name As String) As Long?

        Dim element As JsonElement
        Dim number As Long

        ' A string, fractional or out-of-range number yields Nothing instead of throwing.
        If root.TryGetProperty(name, element) AndAlso
           element.ValueKind = JsonValueKind.Number AndAlso
           element.TryGetInt64(number) Then
            Return number
        End If

        Return Nothing

    End Function

    Private Shared Function DecodeBase64Url(value As String) As String

        Dim s = value.Replace("-", "+").Replace("_", "/")

        ' Restores the padding that base64url drops. For example, "eyJ" has length 3 and gets one
        ' "=". A remainder of 1 is left for FromBase64String to reject.
        Select Case s.Length Mod 4
            Case 2 : s &= "=="
            Case 3 : s &= "="
        End Select

        Dim bytes = Convert.FromBase64String(s)

        Return Encoding.UTF8.GetString(bytes)

    End Function

End Class
