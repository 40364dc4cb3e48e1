Imports System.Text
Imports System.Text.Json

''' <summary>
''' Exit codes are 0 for success, 1 for usage or argument errors, and 10 for unexpected failures.
''' </summary>
Module Program

    ''' <summary>
    ''' Main picks exactly one path in a fixed order: no arguments, then --terms, then --value, and
    ''' otherwise URL analysis of args(0). Its return value becomes the process exit code. Because
    ''' only args(0) is checked for the mode switches, "--json" given first is taken as the URL text
    ''' itself, while JSON mode is still on.
    ''' </summary>
    <STAThread>
    Function Main(args As String()) As Integer

        ' Emits UTF-8 without a byte order mark, so decoded non-ASCII text prints correctly and
        ' redirected output does not start with a BOM.
        Console.OutputEncoding = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)

        ' --json is honoured in any position because every argument is scanned.
        Dim jsonMode = HasJsonSwitch(args)

        ' With no arguments, usage is shown and the exit code is 1.
        If args.Length = 0 Then
            ' With zero arguments jsonMode is necessarily False, so the banner and usage text
            ' cannot mix with JSON output.
            DisplayBanner()
            DisplayUsage()
            Return 1
        End If

        ' --terms and --value are recognised only as the first argument, compared
        ' case-insensitively.
        If String.Equals(args(0), "--terms", StringComparison.OrdinalIgnoreCase) Then
            ' --json is not consulted here, so "--terms --json" still prints the banner and the
            ' plain-text terms to standard output and returns 0.
            DisplayBanner()
            DisplayTerms()
            Return 0
        End If

        ' Every path inside this branch returns, so the literal "--value" never reaches the URL
        ' analyzer below.
        If String.Equals(args(0), "--value", StringComparison.OrdinalIgnoreCase) Then

            ' A second argument of "--json" is treated as a missing value rather than analyzed, so
            ' "--value --json" reports an error.
            If args.Length < 2 OrElse
               String.IsNullOrWhiteSpace(args(1)) OrElse
               String.Equals(args(1), "--json", StringComparison.OrdinalIgnoreCase) Then

                ' In JSON mode, errors go to standard error with no banner, so standard output
                ' carries nothing but JSON.
                If jsonMode Then
                    ' The message text matches the console branch, so scripts see the same wording
                    ' in either mode.
                    Console.Error.WriteLine("ERROR: --value requires a value to analyze.")
                Else
                    DisplayBanner()
                    ' The colour is reset straight after the message so the blank line and any
                    ' later output use the default colour.
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("ERROR: --value requires a value to analyze.")
                    Console.ResetColor()
                    Console.WriteLine()
                End If

                ' A missing value is a usage error, so the exit code is 1 in both modes.
                Return 1

            End If

            ' The Try covers both analysis and output. Unlike the URL path, it has no
            ' ArgumentException clause, so any exception raised while analyzing a standalone value
            ' exits with 10 rather than 1.
            Try

                If jsonMode Then
                    ' The JSON path writes no banner, so standard output holds a single JSON
                    ' document.
                    WriteStandaloneValueJson(args(1))
                Else
                    DisplayBanner()
                    ' The banner is printed before analysis starts. If analysis then throws,
                    ' DisplayError prints a second banner below the partial output.
                    AnalyzeStandaloneValue(args(1))
                End If

                ' Reached only when the chosen writer completed without throwing.
                Return 0

            Catch ex As Exception

                If jsonMode Then
                    ' The exception message is appended on the same line so the detail still
                    ' reaches standard error without colour or banner.
                    Console.Error.WriteLine("ERROR: An unexpected error occurred. " & ex.Message)
                Else
                    DisplayError("An unexpected error occurred.", ex.Message)
                End If

                Return 10

            End Try

        End If

        ' Any other first argument is treated as the URL. Extra arguments other than --json are
        ' ignored.
        Dim input = args(0)

        Try

            ' Analysis runs before anything is written. An exception here therefore leaves
            ' standard output empty in JSON mode and produces only DisplayError's single banner in
            ' console mode.
            Dim result = UrlAnalyzer.Analyze(input)

            If jsonMode Then
                ' Only the JSON document goes to standard output in this branch, so a consumer can
                ' parse the whole stream.
                WriteUrlJson(result)
            Else
                DisplayBanner()
                ' Banner and result are printed only after Analyze returned, so a failed analysis
                ' never shows a half-filled result block.
                DisplayResult(result)
            End If

            Return 0

        Catch ex As ArgumentException

            ' An ArgumentException from analysis is treated like bad input and shares exit code 1
            ' with usage errors.
            If jsonMode Then
                Console.Error.WriteLine("ERROR: " & ex.Message)
            Else
                DisplayError(ex.Message)
            End If

            ' The Catch clauses are tested in order, so ArgumentException must stay ahead of the
            ' general Exception clause. Otherwise these errors would be reported as unexpected and
            ' exit with 10.
            Return 1

        Catch ex As Exception

            If jsonMode Then
                Console.Error.WriteLine("ERROR: An unexpected error occurred. " & ex.Message)
            Else
                DisplayError("An unexpected error occurred.", ex.Message)
            End If

            Return 10

        End Try

    End Function

    Private Function HasJsonSwitch(args As String()) As Boolean

        For Each arg In args
            If String.Equals(arg, "--json", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Null or empty messages are skipped, so callers can pass optional detail.
    ''' </summary>
    Private Sub DisplayError(ParamArray messages As String())

        ' The banner is printed here, so callers call DisplayError instead of DisplayBanner and
        ' the banner appears once on error paths that print nothing beforehand.
        DisplayBanner()

        Console.ForegroundColor = ConsoleColor.Red
        Console.WriteLine("ERROR")
        Console.ResetColor()

        ' All section separators are 60 characters wide, matching the banner rules.
        Console.WriteLine("------------------------------------------------------------")

        ' For example, DisplayError("An unexpected error occurred.", "") prints only the first
        ' line. With no arguments the ParamArray is an empty array and only the header is written.
        For Each message In messages

            If Not String.IsNullOrEmpty(message) Then
                Console.WriteLine(message)
            End If

        Next

        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' Each coloured run is followed by ResetColor, so text after the banner starts in the default
    ''' colour.
    ''' </summary>
    Private Sub DisplayBanner()

        Console.ForegroundColor = ConsoleColor.Cyan
        Console.WriteLine("============================================================")
        Console.WriteLine(" URL SECURITY ENGINE")
        Console.ResetColor()
        Console.WriteLine(" Offline URL Structure and Encoding Analysis")
        Console.WriteLine()
        Console.ForegroundColor = ConsoleColor.DarkGray
        ' The same EngineInfo.Version value is written as engine.version in JSON output, so both
        ' formats report one version.
        Console.WriteLine(" Version " & EngineInfo.Version)
        Console.WriteLine(" Written by Alex Sample (https://www.author.example)")
        Console.WriteLine(" Copyright (c) 2026 by Alex Sample. All rights reserved.")
        Console.ResetColor()
        Console.ForegroundColor = ConsoleColor.Cyan
        Console.WriteLine("============================================================")
        Console.ResetColor()
        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' Lists the five accepted invocation forms, which correspond to the branches in Main.
    ''' </summary>
    Private Sub DisplayUsage()

        Console.WriteLine("Usage")
        Console.WriteLine("------------------------------------------------------------")

        ' A doubled quote inside a VB string literal prints as one quote character, so users see
        ' the URL wrapped in quotes.
        Console.WriteLine("URLSecurityEngine.exe ""<url>""")
        Console.WriteLine("URLSecurityEngine.exe --value ""<value>""")
        Console.WriteLine("URLSecurityEngine.exe ""<url>"" --json")
        Console.WriteLine("URLSecurityEngine.exe --value ""<value>"" --json")
        Console.WriteLine("URLSecurityEngine.exe --terms")

        Console.WriteLine()

        Console.WriteLine("Examples:")

        Console.WriteLine("URLSecurityEngine.exe ""https://example.com/login?id=123""")
        Console.WriteLine("URLSecurityEngine.exe --value ""dG9tQGV4YW1wbGUuY29t""")
        Console.WriteLine("URLSecurityEngine.exe ""https://example.com/login?id=123"" --json")
        Console.WriteLine("URLSecurityEngine.exe --terms")

        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' Fixed text only, reached through --terms. Nothing in it depends on arguments or analysis
    ''' results.
    ''' </summary>
    Private Sub DisplayTerms()

        Console.WriteLine("SOFTWARE TERMS AND DISCLAIMER")
        Console.WriteLine()

        Console.WriteLine("This software is provided free of charge for informational,")
        Console.WriteLine("educational, research, and utility purposes.")
        Console.WriteLine()

        Console.WriteLine("THIS SOFTWARE IS PROVIDED ""AS IS"" AND ""AS AVAILABLE,"" WITHOUT")
        Console.WriteLine("WARRANTY OF ANY KIND, EXPRESS OR IMPLIED, INCLUDING, WITHOUT")
        Console.WriteLine("LIMITATION, WARRANTIES OF MERCHANTABILITY, FITNESS FOR A")
        Console.WriteLine("PARTICULAR PURPOSE, ACCURACY, RELIABILITY, AVAILABILITY,")
        Console.WriteLine("SECURITY, OR NON-INFRINGEMENT.")
        Console.WriteLine()

        Console.WriteLine("Use of the software is entirely at the user's own risk. The user")
        Console.WriteLine("is solely responsible for determining whether the software is")
        Console.WriteLine("appropriate for the user's intended purpose, environment,")
        Console.WriteLine("systems, and data, and for independently reviewing and")
        Console.WriteLine("validating any results produced by the software.")
        Console.WriteLine()

        Console.WriteLine("TO THE MAXIMUM EXTENT PERMITTED BY APPLICABLE LAW, THE AUTHOR")
        Console.WriteLine("SHALL NOT BE LIABLE FOR ANY DIRECT, INDIRECT, INCIDENTAL,")
        Console.WriteLine("SPECIAL, CONSEQUENTIAL, EXEMPLARY, OR OTHER DAMAGES, OR FOR")
        Console.WriteLine("ANY LOSS OF DATA, LOSS OF PROFITS, BUSINESS INTERRUPTION,")
        Console.WriteLine("SYSTEM DAMAGE, SECURITY INCIDENT, OR OTHER LOSS ARISING FROM")
        Console.WriteLine("OR RELATED TO THE DOWNLOAD, INSTALLATION, USE, MISUSE,")
        Console.WriteLine("INABILITY TO USE, OR RELIANCE UPON THE SOFTWARE OR ITS RESULTS.")
        Console.WriteLine()

        Console.WriteLine("The software is not intended to replace professional judgment,")
        Console.WriteLine("independent security analysis, or other controls appropriate")
        Console.WriteLine("to the user's environment.")
        Console.WriteLine()

        Console.WriteLine("By downloading, installing, executing, or otherwise using")
        Console.WriteLine("the software, the user acknowledges and accepts these terms.")
        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' The URL block prints first, followed by sections in a fixed order. Host, parameters, JWT,
    ''' nested URL and indicator sections each return early when there is nothing to show, while the
    ''' verdict and the network footer always print.
    ''' </summary>
    Private Sub DisplayResult(result As UrlAnalysisResult)

        Console.WriteLine("URL")
        Console.WriteLine("------------------------------------------------------------")

        Console.WriteLine("Original     : " & result.OriginalUrl)
        Console.WriteLine("Scheme       : " & result.Scheme)
        Console.WriteLine("Host         : " & result.Host)
        ' The port is printed as a number whether or not it was given explicitly. Default Port
        ' tells the two cases apart.
        Console.WriteLine("Port         : " & result.Port.ToString())
        Console.WriteLine("Default Port : " & If(result.IsDefaultPort, "Yes", "No"))
        ' Empty or missing parts print "(none)". The original URL on the line above has no
        ' placeholder, so it prints as given.
        Console.WriteLine("Path         : " & If(String.IsNullOrEmpty(result.Path), "(none)", result.Path))
        Console.WriteLine("Query        : " & If(String.IsNullOrEmpty(result.Query), "(none)", result.Query))
        Console.WriteLine("Fragment     : " & If(String.IsNullOrEmpty(result.Fragment), "(none)", result.Fragment))
        Console.WriteLine("User Info    : " & If(String.IsNullOrEmpty(result.UserInfo), "(none)", result.UserInfo))
        Console.WriteLine()

        DisplayHostAnalysis(result)
        DisplayQueryParameters(result)
        DisplayJwtAnalysis(result)
        DisplayNestedUrls(result)
        DisplayIndicators(result)
        ' The verdict is derived from the same Indicators list shown just above, so it reflects
        ' exactly those entries.
        DisplayFinalResult(result)
        DisplayNetworkFooter()

    End Sub

    ''' <summary>
    ''' Only indicators whose level is "Warning" (any case) change the verdict. Every other level
    ''' leaves the "no anomalies" result.
    ''' </summary>
    Private Sub DisplayFinalResult(result As UrlAnalysisResult)

        ' Starts False so that an empty indicator list yields the "no anomalies" verdict.
        Dim hasCautionary = False

        For Each indicator In result.Indicators

            ' For example, levels { "Info", "WARNING" } set the flag on the second entry, while {
            ' "Info", "Notice" } never set it.
            If String.Equals(indicator.Level, "Warning", StringComparison.OrdinalIgnoreCase) Then
                hasCautionary = True
                ' One warning is enough for the verdict, so the scan stops at the first.
                Exit For
            End If

        Next

        If hasCautionary Then
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("RESULT: POTENTIALLY RISKY URL CHARACTERISTICS DETECTED")
            Console.ResetColor()
        Else
            Console.ForegroundColor = ConsoleColor.Green
            Console.WriteLine("RESULT: NO URL SECURITY ANOMALIES DETECTED")
            Console.ResetColor()
        End If

        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' A missing host analysis suppresses the whole section, heading included.
    ''' </summary>
    Private Sub DisplayHostAnalysis(result As UrlAnalysisResult)

        Dim hostAnalysis = result.HostAnalysis

        If hostAnalysis Is Nothing Then
            Return
        End If

        Console.WriteLine("HOST ANALYSIS")
        Console.WriteLine("------------------------------------------------------------")

        Console.WriteLine("Host             : " & hostAnalysis.Host)
        Console.WriteLine("Host Type        : " & hostAnalysis.HostType)
        Console.WriteLine("IPv4             : " & If(hostAnalysis.IsIPv4, "Yes", "No"))
        Console.WriteLine("IPv6             : " & If(hostAnalysis.IsIPv6, "Yes", "No"))
        Console.WriteLine("Punycode         : " & If(hostAnalysis.HasPunycode, "Yes", "No"))

        ' The ASCII/Unicode pair and script details are shown only for punycode hosts, since for
        ' others they add nothing beyond the Host line.
        If hostAnalysis.HasPunycode Then
            Console.WriteLine("ASCII Host       : " & hostAnalysis.AsciiHost)
            Console.Write("Unicode Host     : ")
            ' Write leaves the label line open, and WriteUnicodeHost always ends it with
            ' WriteLine, including for an empty value.
            WriteUnicodeHost(hostAnalysis.UnicodeHost)
            Console.WriteLine("Scripts          : " & If(String.IsNullOrEmpty(hostAnalysis.DetectedScripts), "(unknown)", hostAnalysis.DetectedScripts))
            Console.WriteLine("Mixed Scripts    : " & If(hostAnalysis.HasMixedScripts, "Yes", "No"))
        End If

        Console.WriteLine("User Info        : " & If(hostAnalysis.HasUserInfo, "Yes", "No"))

        If hostAnalysis.HasUserInfo Then
            Console.WriteLine("User Info Value  : " & hostAnalysis.UserInfo)
        End If

        Console.WriteLine("Explicit Port    : " & If(hostAnalysis.HasExplicitPort, "Yes", "No"))
        Console.WriteLine("Nonstandard Port : " & If(hostAnalysis.IsNonstandardPort, "Yes", "No"))
        Console.WriteLine("Subdomains       : " & hostAnalysis.SubdomainCount.ToString())
        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' Prints the host one UTF-16 character at a time so individual characters can be coloured,
    ''' then ends the line.
    ''' </summary>
    Private Sub WriteUnicodeHost(value As String)

        If String.IsNullOrEmpty(value) Then
            Console.WriteLine()
            Return
        End If

        For Each ch In value

            ' AscW returns the UTF-16 code unit. A character outside the Basic Multilingual Plane
            ' arrives as two surrogates in D800 through DFFF, which falls outside the highlighted
            ' range and prints normally. For example, U+0430 (decimal 1072) is inside the range
            ' and shown in red, while U+0061 is not.
            Dim code = AscW(ch)

            ' U+0400 to U+052F spans the Cyrillic and Cyrillic Supplement blocks. Those characters
            ' are shown in red and all others print normally.
            If code >= &H400 AndAlso code <= &H52F Then

                ' Restores the colour that was current before, rather than resetting, so the
                ' surrounding colour is kept.
                Dim previousColor = Console.ForegroundColor
                Console.ForegroundColor = ConsoleColor.Red
                Console.Write(ch)
                Console.ForegroundColor = previousColor

            Else

                Console.Write(ch)

            End If

        Next

        Console.WriteLine()

    End Sub

    Private Sub DisplayQueryParameters(result As UrlAnalysisResult)

        ' With no parameters the section, heading included, is omitted entirely.
        If result.Parameters.Count = 0 Then
            Return
        End If

        Console.WriteLine("QUERY PARAMETERS")
        Console.WriteLine("------------------------------------------------------------")
        Console.WriteLine()

        ' A For loop with an index is used, rather than For Each, because the index supplies the
        ' displayed number.
        For i = 0 To result.Parameters.Count - 1

            Dim parameter = result.Parameters(i)

            ' Numbering is 1-based for display.
            Console.WriteLine("[" & (i + 1).ToString() & "] " & If(String.IsNullOrEmpty(parameter.DecodedName), "(unnamed)", parameter.DecodedName))

            ' Empty raw parts print "(empty)" so a bare "=" or "name=" parameter still shows both
            ' lines.
            Console.WriteLine("Raw Name      : " & If(String.IsNullOrEmpty(parameter.RawName), "(empty)", parameter.RawName))
            Console.WriteLine("Raw Value     : " & If(String.IsNullOrEmpty(parameter.RawValue), "(empty)", parameter.RawValue))

            ' The decoded lines appear only when decoding changed the name or value.
            If parameter.DecodedName <> parameter.RawName Then
                ' The VB <> operator treats Nothing and an empty string as equal, so a missing
                ' decoded part against an empty raw part prints no Decoded line.
                Console.WriteLine("Decoded Name  : " & parameter.DecodedName)
            End If

            If parameter.DecodedValue <> parameter.RawValue Then
                Console.WriteLine("Decoded Value : " & parameter.DecodedValue)
            End If

            ' The three encoding lines print only for a successful decode. A failed or absent
            ' result adds nothing.
            If parameter.EncodingResult IsNot Nothing AndAlso parameter.EncodingResult.Success Then
                Console.WriteLine("Encoding      : " & parameter.EncodingResult.Encoding)
                Console.WriteLine("Decoded Data  : " & parameter.EncodingResult.DecodedValue)
                Console.WriteLine("Content Type  : " & parameter.EncodingResult.ContentType)
            End If

            Console.WriteLine()

        Next

    End Sub

    ''' <summary>
    ''' A counting pass runs first so the heading is skipped when no parameter holds a decodable
    ''' token. The index counts only decoded tokens, so it can differ from the parameter numbering.
    ''' </summary>
    Private Sub DisplayJwtAnalysis(result As UrlAnalysisResult)

        ' Only successful decodes are counted. A JwtResult that exists but failed does not make
        ' the section appear.
        Dim successfulParameters = 0

        For Each parameter In result.Parameters

            If parameter.JwtResult IsNot Nothing AndAlso
               parameter.JwtResult.Success Then

                successfulParameters += 1

            End If

        Next

        If successfulParameters = 0 Then
            Return
        End If

        Console.WriteLine("JWT ANALYSIS")
        Console.WriteLine("------------------------------------------------------------")
        Console.WriteLine()

        ' For example, if parameters 1 and 3 hold tokens, the query section numbers them [1] and
        ' [3], but this section shows them as [1] and [2].
        Dim index = 0

        For Each parameter In result.Parameters

            If parameter.JwtResult IsNot Nothing AndAlso
               parameter.JwtResult.Success Then

                index += 1

                Dim jwt = parameter.JwtResult

                Console.WriteLine("[" & index.ToString() & "]")
                ' The source name comes from the JwtResult itself, not from the parameter's raw or
                ' decoded name.
                Console.WriteLine("Source Parameter   : " & If(String.IsNullOrEmpty(jwt.SourceParameter), "(unnamed)", jwt.SourceParameter))

                DisplayJwtDetails(jwt)

                Console.WriteLine()

            End If

        Next

    End Sub

    ''' <summary>
    ''' Shared by the URL and --value paths, so both show identical token details. Optional claims
    ''' appear only when non-empty, and each timestamp is shown both raw and as UTC text.
    ''' </summary>
    Private Sub DisplayJwtDetails(jwt As JwtResult)

        Console.WriteLine("Algorithm          : " & If(String.IsNullOrEmpty(jwt.Algorithm), "(not specified)", jwt.Algorithm))
        Console.WriteLine("Type               : " & If(String.IsNullOrEmpty(jwt.TokenType), "(not specified)", jwt.TokenType))

        If Not String.IsNullOrEmpty(jwt.Issuer) Then
            Console.WriteLine("Issuer             : " & jwt.Issuer)
        End If

        If Not String.IsNullOrEmpty(jwt.Subject) Then
            Console.WriteLine("Subject            : " & jwt.Subject)
        End If

        If Not String.IsNullOrEmpty(jwt.Audience) Then
            Console.WriteLine("Audience           : " & jwt.Audience)
        End If

        If jwt.ExpirationUnix.HasValue Then
            Console.WriteLine("Expires (Unix)     : " & jwt.ExpirationUnix.Value.ToString())
            ' For example, an expiration of 86400 prints as "1970-01-02 00:00:00 UTC".
            Console.WriteLine("Expires (UTC)      : " & UnixTimeToUtcString(jwt.ExpirationUnix.Value))
        End If

        If jwt.IssuedAtUnix.HasValue Then
            Console.WriteLine("Issued At (Unix)   : " & jwt.IssuedAtUnix.Value.ToString())
            Console.WriteLine("Issued At (UTC)    : " & UnixTimeToUtcString(jwt.IssuedAtUnix.Value))
        End If

        If jwt.NotBeforeUnix.HasValue Then
            Console.WriteLine("Not Before (Unix)  : " & jwt.NotBeforeUnix.Value.ToString())
            Console.WriteLine("Not Before (UTC)   : " & UnixTimeToUtcString(jwt.NotBeforeUnix.Value))
        End If

        Console.WriteLine("Signature Present  : " & If(jwt.HasSignature, "Yes", "No"))

        ' Always printed as NO because tokens are decoded, not verified.
        Console.ForegroundColor = ConsoleColor.Yellow
        ' The console view prints this fixed text. The JSON writer instead reports
        ' jwt.SignatureVerified from the result.
        Console.WriteLine("Signature Verified : NO")
        Console.ResetColor()

        Console.ForegroundColor = ConsoleColor.DarkGray
        Console.WriteLine("                     JWT decoded only; signature not validated.")
        Console.ResetColor()

    End Sub

    ''' <summary>
    ''' Nested URLs are listed in the order the analysis produced them, numbered from 1.
    ''' </summary>
    Private Sub DisplayNestedUrls(result As UrlAnalysisResult)

        If result.NestedUrls.Count = 0 Then
            Return
        End If

        Console.WriteLine("NESTED URLS")
        Console.WriteLine("------------------------------------------------------------")
        Console.WriteLine()

        For i = 0 To result.NestedUrls.Count - 1

            Dim nested = result.NestedUrls(i)
            ' The number is a position in this list only. The source parameter is named on the
            ' next line.
            Console.WriteLine("[" & (i + 1).ToString() & "]")

            Console.WriteLine("Source Parameter : " & If(String.IsNullOrEmpty(nested.SourceParameter), "(unnamed)", nested.SourceParameter))
            Console.WriteLine("Encoding         : " & If(String.IsNullOrEmpty(nested.Encoding), "(none)", nested.Encoding))
            Console.WriteLine("Destination      : " & nested.Destination)

            Console.WriteLine("Scheme           : " & nested.Scheme)
            Console.WriteLine("Host             : " & nested.Host)
            Console.WriteLine("Port             : " & nested.Port.ToString())
            Console.WriteLine("Default Port     : " & If(nested.IsDefaultPort, "Yes", "No"))
            Console.WriteLine("Path             : " & If(String.IsNullOrEmpty(nested.Path), "(none)", nested.Path))
            Console.WriteLine("Query            : " & If(String.IsNullOrEmpty(nested.Query), "(none)", nested.Query))
            Console.WriteLine("Fragment         : " & If(String.IsNullOrEmpty(nested.Fragment), "(none)", nested.Fragment))
            ' Depth is printed as stored in the result, so nesting levels can be compared across
            ' entries.
            Console.WriteLine("Depth            : " & nested.Depth.ToString())

            Console.WriteLine()

        Next

    End Sub

    ''' <summary>
    ''' Each indicator takes one line: a coloured marker, the description, and an optional grey
    ''' source tag.
    ''' </summary>
    Private Sub DisplayIndicators(result As UrlAnalysisResult)

        If result.Indicators.Count = 0 Then
            Return
        End If

        Console.WriteLine("INDICATORS")
        Console.WriteLine("------------------------------------------------------------")

        For Each indicator In result.Indicators

            ' Upper-casing with the invariant culture makes "warning", "Warning" and "WARNING" all
            ' match, the same case-insensitive rule DisplayFinalResult uses. The [!] markers and
            ' the risky verdict therefore always agree.
            Dim level = indicator.Level.ToUpperInvariant()

            ' Any level other than warning is shown with the informational marker.
            Select Case level

                Case "WARNING"
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.Write("[!] ")

                Case Else
                    Console.ForegroundColor = ConsoleColor.Cyan
                    Console.Write("[i] ")

            End Select

            ' Colour is reset before the description so only the marker is coloured.
            Console.ResetColor()
            Console.Write(indicator.Description)

            ' The source tag is omitted when empty, so the line then ends right after the
            ' description.
            If Not String.IsNullOrEmpty(indicator.Source) Then

                Console.ForegroundColor = ConsoleColor.DarkGray
                Console.Write(" [" & indicator.Source & "]")
                Console.ResetColor()

            End If

            Console.WriteLine()

        Next

        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' Writes to the raw standard output stream, not Console.Out. In JSON mode nothing else is
    ''' written to standard output, so the two cannot interleave. The property order here defines
    ''' the output shape.
    ''' </summary>
    Private Sub WriteUrlJson(result As UrlAnalysisResult)

        ' Indented output keeps the document readable, and consumers that parse JSON are
        ' unaffected by the whitespace.
        Dim writerOptions As New JsonWriterOptions With {
            .Indented = True
        }

        ' Utf8JsonWriter encodes UTF-8 itself, independent of Console.OutputEncoding set in Main.
        ' No trailing newline is added after the closing brace.
        Using writer As New Utf8JsonWriter(Console.OpenStandardOutput(), writerOptions)

            writer.WriteStartObject()

            ' The identity block goes first so every document starts with schemaVersion, engine
            ' and analysis, in the same order as the value mode.
            WriteJsonIdentity(writer, "url")

            writer.WritePropertyName("url")
            writer.WriteStartObject()
            writer.WriteString("original", result.OriginalUrl)
            writer.WriteString("scheme", result.Scheme)
            writer.WriteString("host", result.Host)
            ' The port is a JSON number, not a string, unlike the console text.
            writer.WriteNumber("port", result.Port)
            writer.WriteBoolean("defaultPort", result.IsDefaultPort)
            ' Utf8JsonWriter writes JSON null for a Nothing string, so missing parts stay null
            ' here instead of the "(none)" placeholder used on the console.
            writer.WriteString("path", result.Path)
            writer.WriteString("query", result.Query)
            writer.WriteString("fragment", result.Fragment)
            writer.WriteString("userInfo", result.UserInfo)
            writer.WriteEndObject()

            writer.WritePropertyName("hostAnalysis")
            ' After WritePropertyName the helper must write exactly one value, an object or null.
            ' The writer would otherwise throw for an invalid document.
            WriteHostAnalysisJson(writer, result.HostAnalysis)

            writer.WritePropertyName("parameters")
            writer.WriteStartArray()

            For Each parameter In result.Parameters
                writer.WriteStartObject()
                writer.WriteString("rawName", parameter.RawName)
                writer.WriteString("rawValue", parameter.RawValue)
                writer.WriteString("decodedName", parameter.DecodedName)
                writer.WriteString("decodedValue", parameter.DecodedValue)

                ' The key is always written, with null when no encoding was decoded, so consumers
                ' see null rather than a missing property.
                writer.WritePropertyName("encoding")
                If parameter.EncodingResult IsNot Nothing AndAlso parameter.EncodingResult.Success Then
                    writer.WriteStartObject()
                    writer.WriteBoolean("detected", True)
                    writer.WriteString("type", parameter.EncodingResult.Encoding)
                    writer.WriteString("decodedValue", parameter.EncodingResult.DecodedValue)
                    writer.WriteString("contentType", parameter.EncodingResult.ContentType)
                    writer.WriteEndObject()
                Else
                    writer.WriteNullValue()
                End If

                writer.WritePropertyName("jwt")
                ' WriteJwtJson writes either an object or null, keeping the "jwt" key present on
                ' every parameter.
                WriteJwtJson(writer, parameter.JwtResult)

                writer.WriteEndObject()
            Next

            writer.WriteEndArray()

            writer.WritePropertyName("nestedUrls")
            writer.WriteStartArray()

            For Each nested In result.NestedUrls
                writer.WriteStartObject()
                writer.WriteString("sourceParameter", nested.SourceParameter)
                writer.WriteString("encoding", nested.Encoding)
                ' The raw value is recovered by scanning all parameters for each nested URL, so
                ' the work grows with parameters times nested URLs.
                writer.WriteString("originalValue", GetNestedOriginalValue(result, nested))
                writer.WriteString("destination", nested.Destination)
                writer.WriteString("scheme", nested.Scheme)
                writer.WriteString("host", nested.Host)
                writer.WriteNumber("port", nested.Port)
                writer.WriteBoolean("defaultPort", nested.IsDefaultPort)
                writer.WriteString("path", nested.Path)
                writer.WriteString("query", nested.Query)
                writer.WriteString("fragment", nested.Fragment)
                writer.WriteNumber("depth", nested.Depth)
                writer.WriteEndObject()
            Next

            writer.WriteEndArray()

            writer.WritePropertyName("indicators")
            writer.WriteStartArray()

            For Each indicator In result.Indicators
                writer.WriteStartObject()
                ' The indicator id is included here although the console view does not print it.
                writer.WriteString("id", indicator.Id)
                writer.WriteString("level", indicator.Level)
                writer.WriteString("description", indicator.Description)
                writer.WriteString("source", indicator.Source)
                writer.WriteEndObject()
            Next

            writer.WriteEndArray()
            writer.WriteEndObject()
            ' Writes the buffered JSON to standard output before the writer is disposed.
            writer.Flush()

        End Using

    End Sub

    ''' <summary>
    ''' Uses the same precedence as AnalyzeStandaloneValue. A decodable token wins outright.
    ''' Otherwise the percent result is recorded first, and a base64 decode of that result then
    ''' overwrites the encoding, decodedValue and contentType fields.
    ''' </summary>
    Private Sub WriteStandaloneValueJson(value As String)

        ' "--value" is passed as the source label, since a standalone value has no parameter name.
        Dim jwt = JwtAnalyzer.Analyze(value, "--value")
        ' These start as Nothing so WriteNullableString emits null for any field no decoding step
        ' filled in.
        Dim encoding As String = Nothing
        Dim decodedValue As String = Nothing
        Dim contentType As String = Nothing

        If jwt.Success Then
            ' For a token, encoding and decodedValue stay null and only contentType is set.
            contentType = "JWT"
        Else

            Dim percentDecodedValue = TryDecodePercentValue(value)
            Dim workingValue = value

            ' For example, "a%20b" decodes to "a b", which differs, so Percent is recorded and the
            ' base64 attempt below works on "a b".
            If Not String.Equals(percentDecodedValue, value, StringComparison.Ordinal) Then
                encoding = "Percent"
                decodedValue = percentDecodedValue
                contentType = ContentClassifier.Classify(percentDecodedValue)
                workingValue = percentDecodedValue
            End If

            ' Standard base64 is tried before base64url, so a value valid in both is reported as
            ' the standard form.
            Dim decoded = EncodingAnalyzer.TryDecodeBase64(workingValue)

            If Not decoded.Success Then
                decoded = EncodingAnalyzer.TryDecodeBase64Url(workingValue)
            End If

            If decoded.Success Then
                encoding = decoded.Encoding
                decodedValue = decoded.DecodedValue
                contentType = decoded.ContentType
            End If

        End If

        Dim writerOptions As New JsonWriterOptions With {
            .Indented = True
        }

        Using writer As New Utf8JsonWriter(Console.OpenStandardOutput(), writerOptions)
            writer.WriteStartObject()
            ' Mode "value" tells consumers to expect a "value" object instead of the URL-mode
            ' sections.
            WriteJsonIdentity(writer, "value")

            writer.WritePropertyName("value")
            writer.WriteStartObject()
            writer.WriteString("original", value)
            WriteNullableString(writer, "encoding", encoding)
            WriteNullableString(writer, "decodedValue", decodedValue)
            WriteNullableString(writer, "contentType", contentType)
            writer.WriteEndObject()

            writer.WritePropertyName("jwt")
            ' An unsuccessful decode is written as null, so a failed token looks the same as no
            ' token.
            WriteJwtJson(writer, jwt)

            writer.WriteEndObject()
            writer.Flush()
        End Using

    End Sub

    ''' <summary>
    ''' Writes three properties into the object already open on the writer, so it must be called
    ''' right after WriteStartObject.
    ''' </summary>
    Private Sub WriteJsonIdentity(writer As Utf8JsonWriter, mode As String)

        ' The schema version and offline flag are constants shared by both the "url" and "value"
        ' modes.
        writer.WriteString("schemaVersion", "1.0")
        writer.WritePropertyName("engine")
        writer.WriteStartObject()
        writer.WriteString("name", "URL Security Engine")
        writer.WriteString("version", EngineInfo.Version)
        writer.WriteEndObject()

        writer.WritePropertyName("analysis")
        writer.WriteStartObject()
        writer.WriteString("mode", mode)
        writer.WriteBoolean("offline", True)
        writer.WriteEndObject()

    End Sub

    ''' <summary>
    ''' Writes exactly one JSON value, either an object or null, to follow the property name the
    ''' caller has written.
    ''' </summary>
    Private Sub WriteHostAnalysisJson(writer As Utf8JsonWriter, hostAnalysis As HostAnalysisResult)

        If hostAnalysis Is Nothing Then
            writer.WriteNullValue()
            Return
        End If

        writer.WriteStartObject()
        writer.WriteString("host", hostAnalysis.Host)
        writer.WriteString("hostType", hostAnalysis.HostType)
        writer.WriteBoolean("ipv4", hostAnalysis.IsIPv4)
        writer.WriteBoolean("ipv6", hostAnalysis.IsIPv6)
        ' The "idn" key carries HasPunycode, the same flag the console shows as "Punycode".
        writer.WriteBoolean("idn", hostAnalysis.HasPunycode)
        ' The ASCII, Unicode and script fields are written even for hosts without punycode, unlike
        ' the console view, which shows them only for punycode hosts.
        writer.WriteString("asciiHost", hostAnalysis.AsciiHost)
        writer.WriteString("unicodeHost", hostAnalysis.UnicodeHost)
        writer.WriteBoolean("mixedScripts", hostAnalysis.HasMixedScripts)
        writer.WriteString("detectedScripts", hostAnalysis.DetectedScripts)
        writer.WriteBoolean("userInfoPresent", hostAnalysis.HasUserInfo)
        writer.WriteString("userInfo", hostAnalysis.UserInfo)
        writer.WriteBoolean("explicitPort", hostAnalysis.HasExplicitPort)
        writer.WriteBoolean("nonstandardPort", hostAnalysis.IsNonstandardPort)
        writer.WriteNumber("subdomainCount", hostAnalysis.SubdomainCount)
        writer.WriteEndObject()

    End Sub

    ''' <summary>
    ''' Called after a property name, so every path writes exactly one value.
    ''' </summary>
    Private Sub WriteJwtJson(writer As Utf8JsonWriter, jwt As JwtResult)

        ' An unsuccessful decode is serialised as null, the same as when no token is present.
        If jwt Is Nothing OrElse Not jwt.Success Then
            writer.WriteNullValue()
            Return
        End If

        writer.WriteStartObject()
        writer.WriteBoolean("detected", True)
        writer.WriteString("algorithm", jwt.Algorithm)
        writer.WriteString("type", jwt.TokenType)
        writer.WriteString("issuer", jwt.Issuer)
        writer.WriteString("subject", jwt.Subject)
        writer.WriteString("audience", jwt.Audience)
        WriteNullableNumber(writer, "expirationUnix", jwt.ExpirationUnix)
        WriteNullableNumber(writer, "issuedAtUnix", jwt.IssuedAtUnix)
        WriteNullableNumber(writer, "notBeforeUnix", jwt.NotBeforeUnix)
        writer.WriteBoolean("signaturePresent", jwt.HasSignature)
        ' Reported from the result, unlike the console view, which always prints NO.
        writer.WriteBoolean("signatureVerified", jwt.SignatureVerified)
        writer.WritePropertyName("header")
        ' Header and payload are embedded as parsed JSON through WriteRawJsonObject, or null when
        ' unusable.
        WriteRawJsonObject(writer, jwt.HeaderJson)
        writer.WritePropertyName("payload")
        WriteRawJsonObject(writer, jwt.PayloadJson)
        writer.WriteEndObject()

    End Sub

    ''' <summary>
    ''' Re-parses the text so the header or payload is embedded as nested JSON instead of an escaped
    ''' string. Blank or invalid JSON becomes null.
    ''' </summary>
    Private Sub WriteRawJsonObject(writer As Utf8JsonWriter, json As String)

        ' Blank input is caught before parsing, since JsonDocument.Parse would otherwise throw on
        ' it.
        If String.IsNullOrWhiteSpace(json) Then
            writer.WriteNullValue()
            Return
        End If

        Try

            ' Any valid JSON root is copied, not only objects. For example, "[1]" would be
            ' embedded as an array.
            Using document = JsonDocument.Parse(json)
                document.RootElement.WriteTo(writer)
            End Using

        Catch ex As JsonException
            ' Parsing finishes before anything is written, so a parse failure leaves nothing
            ' partial and null keeps the document well formed.
            writer.WriteNullValue()
        End Try

    End Sub

    ''' <summary>
    ''' Keeps absent values as JSON null instead of an empty string.
    ''' </summary>
    Private Sub WriteNullableString(writer As Utf8JsonWriter, propertyName As String, value As String)

        ' Only Nothing becomes null. An empty string is written as "".
        If value Is Nothing Then
            writer.WriteNull(propertyName)
        Else
            writer.WriteString(propertyName, value)
        End If

    End Sub

    ''' <summary>
    ''' Absent timestamps are written as JSON null rather than 0, so 0 still means the epoch.
    ''' </summary>
    Private Sub WriteNullableNumber(writer As Utf8JsonWriter, propertyName As String, value As Long?)

        If value.HasValue Then
            writer.WriteNumber(propertyName, value.Value)
        Else
            writer.WriteNull(propertyName)
        End If

    End Sub

    ''' <summary>
    ''' Finds the raw parameter value behind a nested URL. Names are matched case-insensitively,
    ''' using the decoded name unless it is empty. The first matching parameter whose
    ''' encoding-decoded or percent-decoded value equals the destination wins. Otherwise the first
    ''' name match is used, and with no match at all an empty string is returned.
    ''' </summary>
    Private Function GetNestedOriginalValue(result As UrlAnalysisResult, nestedUrl As NestedUrlResult) As String

        ' Nothing marks that no name has matched yet, so only the first matching parameter's raw
        ' value is kept as the fallback.
        Dim fallbackValue As String = Nothing

        For Each parameter In result.Parameters

            ' The decoded name is preferred. The raw name is used only when decoding left the name
            ' empty.
            Dim parameterName = If(String.IsNullOrEmpty(parameter.DecodedName), parameter.RawName, parameter.DecodedName)

            ' For example, with SourceParameter "next", the parameters "Next" and "NEXT" both pass
            ' this test.
            If Not String.Equals(parameterName, nestedUrl.SourceParameter, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            ' Recorded before the equality checks, so a name match with no equal value still
            ' supplies a result.
            If fallbackValue Is Nothing Then
                fallbackValue = parameter.RawValue
            End If

            If parameter.EncodingResult IsNot Nothing AndAlso
               parameter.EncodingResult.Success AndAlso
               String.Equals(parameter.EncodingResult.DecodedValue, nestedUrl.Destination, StringComparison.Ordinal) Then
                ' The encoding-decoded value is checked before the percent-decoded one for each
                ' parameter. When the two differ, a destination taken from either is still traced
                ' to the same raw value.
                Return parameter.RawValue
            End If

            ' For example, with parameters next=X (decoded X) and NEXT=Y (decoded D) and
            ' destination D, the first sets the fallback X and the second returns Y.
            If String.Equals(parameter.DecodedValue, nestedUrl.Destination, StringComparison.Ordinal) Then
                Return parameter.RawValue
            End If

        Next

        ' If(fallbackValue, String.Empty) returns the fallback unless it is Nothing, so the JSON
        ' originalValue is never null.
        Return If(fallbackValue, String.Empty)

    End Function

    ''' <summary>
    ''' A decoded token ends the analysis early. Otherwise the percent-decoding and base64 sections
    ''' can both print, with base64 applied to the percent-decoded text.
    ''' </summary>
    Private Sub AnalyzeStandaloneValue(value As String)

        ' The original value is printed before any decoding so the user can compare it with the
        ' decoded forms below.
        Console.WriteLine("VALUE ANALYSIS")
        Console.WriteLine("------------------------------------------------------------")
        Console.WriteLine("Original      : " & value)
        Console.WriteLine()

        ' Token detection runs first, and a successful result ends the method before any percent
        ' or base64 handling.
        Dim jwt = JwtAnalyzer.Analyze(value, "--value")

        If jwt.Success Then

            Console.WriteLine("Type          : JWT")
            Console.WriteLine()
            Console.WriteLine("JWT ANALYSIS")
            Console.WriteLine("------------------------------------------------------------")
            DisplayJwtDetails(jwt)
            Console.WriteLine()
            ' The footer is printed here as well because the early Return skips the one at the end
            ' of the method.
            DisplayNetworkFooter()
            Return

        End If

        Dim percentDecodedValue = TryDecodePercentValue(value)
        Dim workingValue = value

        ' An ordinal comparison is used so any change made by decoding, however small, counts as
        ' percent-encoding.
        If Not String.Equals(percentDecodedValue, value, StringComparison.Ordinal) Then
            Console.WriteLine("Encoding      : Percent")
            Console.WriteLine("Decoded Data  : " & percentDecodedValue)
            Console.WriteLine("Content Type  : " & ContentClassifier.Classify(percentDecodedValue))
            Console.WriteLine()
            workingValue = percentDecodedValue
        End If

        ' The base64 attempt uses the percent-decoded text when decoding changed it, and the
        ' original value otherwise.
        Dim decoded = EncodingAnalyzer.TryDecodeBase64(workingValue)

        If Not decoded.Success Then
            decoded = EncodingAnalyzer.TryDecodeBase64Url(workingValue)
        End If

        If decoded.Success Then

            Console.WriteLine("Encoding      : " & decoded.Encoding)
            Console.WriteLine("Decoded Data  : " & decoded.DecodedValue)
            Console.WriteLine("Content Type  : " & decoded.ContentType)
            Console.WriteLine()

        ElseIf String.Equals(percentDecodedValue, value, StringComparison.Ordinal) Then

            ' Printed only when neither percent decoding nor base64 applied. A value that was
            ' percent-decoded but not base64 shows the percent section alone.
            Console.ForegroundColor = ConsoleColor.DarkGray
            Console.WriteLine("No supported encoding or structured token detected.")
            Console.ResetColor()

            Console.WriteLine()

        End If

        ' Every console path through this method ends with the footer.
        DisplayNetworkFooter()

    End Sub

    ''' <summary>
    ''' Callers detect percent-encoding by comparing this result with the input using an ordinal
    ''' comparison, so an unchanged return means "not percent-encoded". For example, "a%20b" becomes
    ''' "a b". Input without '%' is returned as is, and so is input that raises UriFormatException.
    ''' </summary>
    Private Function TryDecodePercentValue(value As String) As String

        ' Empty and Nothing inputs are returned unchanged, so callers see them as not
        ' percent-encoded.
        If String.IsNullOrEmpty(value) Then
            Return value
        End If

        ' Without any '%' there is nothing to unescape, so the value is returned unchanged.
        If value.IndexOf("%"c) < 0 Then
            Return value
        End If

        Try
            ' For example, "50%25" becomes "50%".
            Return Uri.UnescapeDataString(value)
        Catch ex As UriFormatException
            Return value
        End Try

    End Function

    ''' <summary>
    ''' Converts Unix seconds to UTC text. Out-of-range values produce a placeholder instead of
    ''' throwing.
    ''' </summary>
    Private Function UnixTimeToUtcString(unixTime As Long) As String

        Try
            ' Seconds outside the DateTimeOffset range throw and produce the placeholder. For
            ' example, 0 gives "1970-01-01 00:00:00 UTC".
            Return DateTimeOffset.FromUnixTimeSeconds(unixTime).UtcDateTime.ToString("yyyy-MM-dd HH:mm:ss 'UTC'")
        Catch ex As ArgumentOutOfRangeException
            ' The accepted range runs from -62135596800 through 253402300799 seconds. For example,
            ' a value of 300000000000 lands here.
            Return "(invalid timestamp)"
        End Try

    End Function

    ''' <summary>
    ''' Printed only in console mode. JSON output states the same fact through analysis.offline.
    ''' </summary>
    Private Sub DisplayNetworkFooter()

        Console.ForegroundColor = ConsoleColor.DarkGray
        Console.WriteLine("Network activity performed: NONE")
        Console.ResetColor()
        Console.WriteLine()

    End Sub

End Module
