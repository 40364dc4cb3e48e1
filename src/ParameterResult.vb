' Pairs a parameter's raw and decoded name and value with two result objects. Both result objects
' stay Nothing until assigned.
Option Strict On
Option Explicit On
Option Infer Off

Public NotInheritable Class ParameterResult

    Public Property RawName As String = String.Empty
    Public Property RawValue As String = String.Empty

    Public Property DecodedName As String = String.Empty
    Public Property DecodedValue As String = String.Empty

    Public Property EncodingResult As DecodeResult
    Public Property JwtResult As JwtResult

End Class
