''' <summary>
''' Starts the built program as a user does: dotnet with the URLSecurityEngine.dll that the project
''' reference copies beside the tests. JSON mode writes to the raw standard output stream, so the
''' process's own streams are read rather than Console.Out.
''' </summary>
Friend Module ProgramRunner

    Friend Function Run(ParamArray args As String()) As (ExitCode As Integer, Output As String, [Error] As String)
        Dim info As New ProcessStartInfo("dotnet") With {
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .UseShellExecute = False
        }
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "URLSecurityEngine.dll"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next

        Using process = System.Diagnostics.Process.Start(info)
            Dim errorTask = process.StandardError.ReadToEndAsync()
            Dim output = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return (process.ExitCode, output, errorTask.Result)
        End Using
    End Function

End Module
