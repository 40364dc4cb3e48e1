' Labels a string with a content-type name. It trims the text once and tests it against a fixed
' sequence of recognizers, returning the label of the first one that matches and "Plain Text" when
' none do. Null or blank input yields "Unknown". Each recognizer is a private shared predicate
' with no shared state, so the order of the checks in Classify alone decides which label wins when
' more than one would match.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Text.Json

''' <summary>
''' Classifies a value into a useful content type.
'''
''' Detection order:
'''
''' 1. URL
''' 2. Email Address
''' 3. IP Address
''' 4. GUID
''' 5. JSON
''' 6. Windows File Path
''' 7. Unix File Path
''' 8. Plain Text
''' </summary>
Public NotInheritable Class ContentClassifier
    Private Sub New()
    End Sub

    Public Shared Function Classify(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "Unknown"
        End If

        ' Trimming happens once here, so every predicate sees the trimmed text and surrounding
        ' whitespace never changes the label.
        Dim cleaned = value.Trim()

        If IsUrl(cleaned) Then
            Return "URL"
        End If

        If IsEmailAddress(cleaned) Then
            Return "Email Address"
        End If

        If IsIpAddress(cleaned) Then
            Dim address As IPAddress = Nothing

            ' The address is parsed a second time only to learn its family; if neither branch
            ' returns, control falls through to the GUID check.
            If IPAddress.TryParse(cleaned, address) Then
                If address.AddressFamily = AddressFamily.InterNetwork Then
                    Return "IPv4 Address"
                End If

                If address.AddressFamily = AddressFamily.InterNetworkV6 Then
                    Return "IPv6 Address"
                End If
            End If
        End If

        If IsGuid(cleaned) Then
            Return "GUID"
        End If

        If IsJson(cleaned) Then
            Return "JSON"
        End If

        If IsWindowsPath(cleaned) Then
            Return "Windows File Path"
        End If

        If IsUnixPath(cleaned) Then
            Return "Unix File Path"
        End If

        Return "Plain Text"
    End Function

    Private Shared Function IsUrl(ByVal value As String) As Boolean

        Dim parsedUri As Uri = Nothing

        If Not Uri.TryCreate(value, UriKind.Absolute, parsedUri) Then
            Return False
        End If

        Select Case parsedUri.Scheme.ToLowerInvariant()
            Case Uri.UriSchemeHttp,
                 Uri.UriSchemeHttps,
                 Uri.UriSchemeFtp
                Return True

            Case Else
                Return False
        End Select

    End Function

    Private Shared Function IsEmailAddress(ByVal value As String) As Boolean
        Try
            Dim m As New MailAddress(value)
            Return String.Equals(m.Address, value, StringComparison.OrdinalIgnoreCase)
        Catch ex As FormatException
            Return False
        End Try
    End Function

    Private Shared Function IsIpAddress(ByVal value As String) As Boolean
        Dim address As IPAddress = Nothing
        ' The parser also takes short IPv4 forms such as "42" or "3.14", so IPv4 needs four parts.
        Return IPAddress.TryParse(value, address) AndAlso
            (address.AddressFamily <> AddressFamily.InterNetwork OrElse value.Split("."c).Length = 4)
    End Function

    ''' <summary>
    ''' Guid.TryParse accepts the usual layouts, such as 32 hex digits with or without hyphens,
    ''' braces or parentheses.
    ''' </summary>
    Private Shared Function IsGuid(ByVal value As String) As Boolean
        Dim result As Guid
        Return Guid.TryParse(value, result)
    End Function

    ''' <summary>
    ''' The cheap bracket test runs first, so only object- or array-shaped text is parsed; a bare
    ''' number or quoted string, though valid JSON, is never reported as JSON.
    ''' </summary>
    Private Shared Function IsJson(ByVal value As String) As Boolean
        If Not (value.StartsWith("{", StringComparison.Ordinal) AndAlso value.EndsWith("}", StringComparison.Ordinal) _
                OrElse value.StartsWith("[", StringComparison.Ordinal) AndAlso value.EndsWith("]", StringComparison.Ordinal)) Then
            Return False
        End If

        Try
            Using d As JsonDocument = JsonDocument.Parse(value)
                Return True
            End Using
        Catch ex As JsonException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches a drive-letter form such as "C:\dir" or "C:/dir", where "C:" alone fails the length
    ''' test, or a UNC form starting with two backslashes.
    ''' </summary>
    Private Shared Function IsWindowsPath(ByVal value As String) As Boolean
        If value.Length >= 3 AndAlso Char.IsLetter(value(0)) AndAlso value(1) = ":"c Then
            If value(2) = "\"c OrElse value(2) = "/"c Then
                Return True
            End If
        End If

        If value.StartsWith("\\", StringComparison.Ordinal) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Any leading slash counts, so even "/" alone is reported as a Unix path.
    ''' </summary>
    Private Shared Function IsUnixPath(ByVal value As String) As Boolean
        If value.StartsWith("/", StringComparison.Ordinal) Then
            Return True
        End If

        Return False
    End Function

End Class
