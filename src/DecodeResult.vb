' Carries the outcome of one decoding attempt; its string properties start empty, so a fresh
' instance holds no Nothing values.
Option Explicit On
Option Infer On
Option Strict On

Public NotInheritable Class DecodeResult
    Public Property Success As Boolean
    Public Property Encoding As String = String.Empty
    Public Property OriginalValue As String = String.Empty
    Public Property DecodedValue As String = String.Empty
    Public Property ContentType As String = String.Empty
End Class
