' Tries to read a string as Base64 or Base64URL-encoded UTF-8 text. Each public method screens the
' input cheaply, decodes the bytes, rejects invalid UTF-8 and mostly-control output, then labels
' the decoded text through ContentClassifier.Classify. Any failed step returns the result built by
' CreateEmptyResult, with Success False and only OriginalValue set, so callers test Success
' instead of catching exceptions. The two decoders share no state and neither calls the other.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Text

Public NotInheritable Class EncodingAnalyzer
    Private Sub New()
    End Sub

    ''' <summary>
    ''' throwOnInvalidBytes makes malformed byte sequences raise DecoderFallbackException instead of
    ''' becoming replacement characters, which is how binary payloads get rejected below.
    ''' </summary>
    Private Shared ReadOnly StrictUtf8 As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True)

    Public Shared Function TryDecodeBase64(ByVal value As String) As DecodeResult

        Dim r = CreateEmptyResult(value)

        If String.IsNullOrWhiteSpace(value) Then
            Return r
        End If

        ' Inputs under 8 characters are skipped, so short words that happen to be valid Base64,
        ' such as "test", are not decoded.
        If value.Length < 8 Then
            Return r
        End If

        ' Standard Base64 is only accepted when padded to a multiple of 4 characters; unpadded
        ' input is rejected here.
        If value.Length Mod 4 <> 0 Then
            Return r
        End If

        Try
            Dim bytes = Convert.FromBase64String(value)

            If bytes.Length = 0 Then
                Return r
            End If

            Dim decoded = StrictUtf8.GetString(bytes)

            If Not IsReasonableText(decoded) Then
                Return r
            End If

            r.Success = True
            r.Encoding = "Base64"
            r.DecodedValue = decoded
            r.ContentType = ContentClassifier.Classify(decoded)
            Return r

        Catch ex As FormatException
            Return r
        Catch ex As DecoderFallbackException
            Return r
        End Try

    End Function

    Public Shared Function TryDecodeBase64Url(ByVal value As String) As DecodeResult
        Dim r = CreateEmptyResult(value)

        If String.IsNullOrWhiteSpace(value) Then
            Return r
        End If

        If value.Length < 8 Then
            Return r
        End If

        ' The pre-check admits letters, digits, '-', '_' and '='; a '+' or '/' fails it. Non-ASCII
        ' letters pass it but make FromBase64String throw, which is caught below.
        If Not IsPossibleBase64Url(value) Then
            Return r
        End If

        Try
            ' Maps the URL-safe alphabet back to the standard one so Convert can decode it.
            Dim normalized = value.Replace("-"c, "+"c).Replace("_"c, "/"c)

            ' Restores stripped padding: "YWJjZGVmZw" has length 10, remainder 2, becomes
            ' "YWJjZGVmZw==" and decodes to "abcdefg". A remainder of 1 can never be valid Base64.
            Select Case normalized.Length Mod 4
                Case 2
                    normalized += "=="
                Case 3
                    normalized += "="
                Case 0
                ' No padding needed.
                Case Else
                    Return r
            End Select

            Dim bytes = Convert.FromBase64String(normalized)

            If bytes.Length = 0 Then
                Return r
            End If

            Dim decoded = StrictUtf8.GetString(bytes)

            If Not IsReasonableText(decoded) Then
                Return r
            End If

            r.Success = True
            r.Encoding = "Base64URL"
            r.DecodedValue = decoded
            r.ContentType = ContentClassifier.Classify(decoded)
            Return r

        Catch ex As FormatException
            Return r
        Catch ex As DecoderFallbackException
            Return r
        End Try
    End Function

    Private Shared Function CreateEmptyResult(ByVal value As String) As DecodeResult
        Return New DecodeResult With {
            .Success = False,
            .Encoding = String.Empty,
            .OriginalValue = value,
            .DecodedValue = String.Empty,
            .ContentType = String.Empty
        }
    End Function

    Private Shared Function IsPossibleBase64Url(ByVal value As String) As Boolean
        For Each c In value
            If Not (Char.IsLetterOrDigit(c) _
                    OrElse c = "-"c _
                    OrElse c = "="c _
                    OrElse c = "_"c) Then

                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Counts characters that are not control characters or are CR, LF or tab, and needs at least
    ''' 85 percent: 17 of 20 passes at exactly 0.85, 16 of 20 fails. Empty input returns False
    ''' before the division.
    ''' </summary>
    Private Shared Function IsReasonableText(ByVal value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        Dim printableLikeCount = 0

        For Each c In value
            If Not Char.IsControl(c) _
               OrElse c = ControlChars.Cr _
               OrElse c = ControlChars.Lf _
               OrElse c = ControlChars.Tab Then

                printableLikeCount += 1
            End If
        Next

        Return (printableLikeCount / value.Length) >= 0.85
    End Function

End Class
