''' <summary>
''' Represents the outcome of a URL analysis operation including decoded parameters.
''' </summary>
Public NotInheritable Class UrlAnalysisResult
    ''' <summary>
    ''' Holds the input exactly as passed to UrlAnalyzer.Analyze; the fields below come from the
    ''' parsed Uri.
    ''' </summary>
    Public Property OriginalUrl As String = String.Empty
    Public Property Scheme As String = String.Empty
    Public Property Host As String = String.Empty
    Public Property Port As Integer
    Public Property IsDefaultPort As Boolean
    Public Property Path As String = String.Empty
    ''' <summary>
    ''' Copied from Uri.Query and Uri.Fragment, so a non-empty value keeps its leading "?" or "#".
    ''' </summary>
    Public Property Query As String = String.Empty
    Public Property Fragment As String = String.Empty
    Public Property UserInfo As String = String.Empty
    Public Property HostAnalysis As HostAnalysisResult
    ''' <summary>
    ''' These lists start empty, so callers can enumerate them without a null check.
    ''' </summary>
    Public Property Parameters As New List(Of ParameterResult)()
    Public Property NestedUrls As New List(Of NestedUrlResult)()
    Public Property Indicators As New List(Of Indicator)()
End Class
