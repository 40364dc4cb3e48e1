' Holds the outcome of JwtAnalyzer.Analyze. Because Analyze can return early, some fields may be
' filled even when Success is False.
Option Strict On
Option Explicit On
Option Infer Off

Public NotInheritable Class JwtResult

    Public Property Success As Boolean
    Public Property SourceParameter As String = String.Empty
    Public Property OriginalValue As String = String.Empty

    Public Property HeaderJson As String = String.Empty
    Public Property PayloadJson As String = String.Empty

    Public Property Algorithm As String = String.Empty
    Public Property TokenType As String = String.Empty
    Public Property Issuer As String = String.Empty
    Public Property Subject As String = String.Empty
    Public Property Audience As String = String.Empty

    ''' <summary>
    ''' Nothing means the claim is absent, not a JSON number, or not an integer that fits in Int64,
    ''' so zero is a real value.
    ''' </summary>
    Public Property ExpirationUnix As Long?
    Public Property IssuedAtUnix As Long?
    Public Property NotBeforeUnix As Long?

    Public Property HasSignature As Boolean
    ''' <summary>
    ''' Analyze only ever sets this to False.
    ''' </summary>
    Public Property SignatureVerified As Boolean

End Class
