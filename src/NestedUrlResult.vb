' A mutable holder for the parts of a URL, with an Encoding label, Port and Depth. String
' properties start as String.Empty and integers start at zero.
Option Strict On
Option Explicit On
Option Infer Off

Public NotInheritable Class NestedUrlResult

    Public Property SourceParameter As String = String.Empty
    Public Property Encoding As String = String.Empty
    Public Property OriginalValue As String = String.Empty
    Public Property Destination As String = String.Empty
    Public Property Scheme As String = String.Empty
    Public Property Host As String = String.Empty
    ''' <summary>
    ''' Nothing in this class keeps Port and IsDefaultPort consistent.
    ''' </summary>
    Public Property Port As Integer
    Public Property IsDefaultPort As Boolean
    Public Property Path As String = String.Empty
    Public Property Query As String = String.Empty
    Public Property Fragment As String = String.Empty
    Public Property Depth As Integer

End Class
