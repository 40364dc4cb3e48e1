' Reads a compact JWT string without verifying it. Analyze splits the token into three
' dot-separated segments and decodes the first two with DecodeBase64UrlPart. It parses each
' decoded segment as a JSON object and copies selected header fields and claims into a JwtResult
' through the Get helpers. Bad Base64, invalid UTF-8 or bad JSON end the call with Success still
' False instead of throwing. The only shared state is the read-only StrictUtf8 encoder.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports System.Text.Json

Public NotInheritable Class JwtAnalyzer

    ''' <summary>
    ''' Throwing on invalid bytes makes malformed UTF-8 raise DecoderFallbackException, which
    ''' Analyze catches, instead of silently producing replacement characters.
    ''' </summary>
    Private Shared ReadOnly StrictUtf8 As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the same result object on every path, and Success becomes True only at the end. A
    ''' token such as "h.p." still counts as successful, with HasSignature False.
    ''' </summary>
    Public Shared Function Analyze(value As String, sourceParameter As String) As JwtResult
        Dim result As New JwtResult() With {
            .Success = False,
            .SourceParameter = sourceParameter,
            .OriginalValue = value,
            .SignatureVerified = False
        }

        If String.IsNullOrWhiteSpace(value) Then Return result

        Dim parts() As String = value.Split("."c)
        ' Five-segment tokens and tokens with no dots are rejected here.
        If parts.Length <> 3 Then Return result
        If String.IsNullOrWhiteSpace(parts(0)) OrElse String.IsNullOrWhiteSpace(parts(1)) Then Return result

        Try
            Dim headerJson As String = DecodeBase64UrlPart(parts(0))
            Dim payloadJson As String = DecodeBase64UrlPart(parts(1))

            If String.IsNullOrEmpty(headerJson) OrElse String.IsNullOrEmpty(payloadJson) Then Return result

            ' The header is stored before the payload is parsed, so a bad payload leaves the
            ' header fields filled while Success stays False.
            Using headerDocument As JsonDocument = JsonDocument.Parse(headerJson)
                If headerDocument.RootElement.ValueKind <> JsonValueKind.Object Then Return result

                result.HeaderJson = headerJson
                result.Algorithm = GetStringProperty(headerDocument.RootElement, "alg")
                result.TokenType = GetStringProperty(headerDocument.RootElement, "typ")
            End Using

            Using payloadDocument As JsonDocument = JsonDocument.Parse(payloadJson)
                If payloadDocument.RootElement.ValueKind <> JsonValueKind.Object Then Return result

                result.PayloadJson = payloadJson
                result.Issuer = GetStringProperty(payloadDocument.RootElement, "iss")
                result.Subject = GetStringProperty(payloadDocument.RootElement, "sub")
                result.Audience = GetAudience(payloadDocument.RootElement)

                result.ExpirationUnix = GetInt64Property(payloadDocument.RootElement, "exp")
                result.IssuedAtUnix = GetInt64Property(payloadDocument.RootElement, "iat")
                result.NotBeforeUnix = GetInt64Property(payloadDocument.RootElement, "nbf")
            End Using

            ' Only the presence of the third segment is recorded; it is never decoded or checked.
            result.HasSignature = Not String.IsNullOrWhiteSpace(parts(2))
            result.Success = True
            Return result
        Catch ex As FormatException
            Return result
        Catch ex As DecoderFallbackException
            Return result
        Catch ex As JsonException
            Return result
        End Try
    End Function

    Private Shared Function DecodeBase64UrlPart(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty

        Dim base64 As String = value.Replace("-"c, "+"c).Replace("_"c, "/"c)

        ' Restores the padding that Base64URL drops: a 3-character segment such as "eyJ" becomes
        ' "eyJ=". Remainder 1 can never be valid Base64.
        Select Case base64.Length Mod 4
            Case 2
                base64 &= "=="
            Case 3
                base64 &= "="
            Case 0
                ' Valid unpadded Base64URL.
            Case Else
                Throw New FormatException("Invalid Base64URL length.")
        End Select

        ' Characters outside the Base64 alphabet still throw FormatException here. Standard "+"
        ' and "/" in the input are also accepted.
        Dim bytes() As Byte = Convert.FromBase64String(base64)
        Return StrictUtf8.GetString(bytes)
    End Function

    Private Shared Function GetStringProperty(element As JsonElement, propertyName As String) As String
        Dim value As JsonElement

        If Not element.TryGetProperty(propertyName, value) Then Return String.Empty
        ' Non-string values come back as raw JSON text, so "alg": 5 yields "5".
        If value.ValueKind = JsonValueKind.String Then Return If(value.GetString(), String.Empty)
        Return value.ToString()
    End Function

    Private Shared Function GetInt64Property(element As JsonElement, propertyName As String) As Long?
        Dim value As JsonElement
        Dim result As Long

        If Not element.TryGetProperty(propertyName, value) Then Return Nothing
        ' A quoted number such as "exp": "100", or a fraction such as 1.5 that fails TryGetInt64,
        ' yields Nothing.
        If value.ValueKind <> JsonValueKind.Number Then Return Nothing
        If value.TryGetInt64(result) Then Return result

        Return Nothing
    End Function

    Private Shared Function GetAudience(element As JsonElement) As String
        Dim value As JsonElement

        If Not element.TryGetProperty("aud", value) Then Return String.Empty
        If value.ValueKind = JsonValueKind.String Then Return If(value.GetString(), String.Empty)

        ' Joins only the non-empty string entries, so ["a", "", 3, "b"] becomes "a, b". Other
        ' value kinds fall through to raw JSON text.
        If value.ValueKind = JsonValueKind.Array Then
            Dim values As New List(Of String)

            For Each item As JsonElement In value.EnumerateArray()
                If item.ValueKind = JsonValueKind.String Then
                    Dim audience As String = item.GetString()
                    If Not String.IsNullOrEmpty(audience) Then values.Add(audience)
                End If
            Next

            Return String.Join(", ", values)
        End If

        Return value.ToString()
    End Function

End Class
