Option Explicit On
Option Infer On
Option Strict On

''' <summary>
''' One finding attached to a URL analysis. IndicatorAnalyzer creates these with Level set to "Info"
''' or "Warning".
''' </summary>
Public NotInheritable Class Indicator
    ''' <summary>
    ''' Canonical indicator identifier, such as
    ''' USERINFO_PRESENT, BASE64_CONTENT, or NESTED_URL.
    ''' </summary>
    Public Property Id As String = String.Empty

    ''' <summary>
    ''' Severity level, typically Info or Warning.
    ''' </summary>
    Public Property Level As String = String.Empty

    ''' <summary>
    ''' Human-readable explanation of the indicator.
    ''' </summary>
    Public Property Description As String = String.Empty

    ''' <summary>
    ''' Source component or object that generated the indicator.
    ''' Examples include Host, URL, or a parameter name.
    ''' </summary>
    Public Property Source As String = String.Empty
End Class
