' Reports the running assembly's version string. It prefers the informational version with any "+"
' build-metadata suffix cut off, falls back to the assembly version, and returns "Unknown" when
' neither exists; reflection runs again on every access.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Reflection

Public NotInheritable Class EngineInfo
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Version As String
        Get
            Dim assembly = Reflection.Assembly.GetExecutingAssembly()
            Dim informationalVersion = assembly.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()

            If informationalVersion IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(informationalVersion.InformationalVersion) Then

                Dim value = informationalVersion.InformationalVersion

                ' Remove an optional build metadata suffix such as +abcdef.
                Dim plusIndex = value.IndexOf("+"c)

                ' Example: "2.1.0+build42" becomes "2.1.0"; a value with no "+" is returned
                ' unchanged.
                If plusIndex >= 0 Then
                    value = value.Substring(0, plusIndex)
                End If

                Return value
            End If

            Dim name = assembly.GetName()
            Dim assemblyVersion = name.Version

            If assemblyVersion Is Nothing Then
                Return "Unknown"
            End If

            Return assemblyVersion.ToString()
        End Get
    End Property

End Class
