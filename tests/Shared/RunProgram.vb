Imports System.Diagnostics
Imports System.IO

' Test helper: runs a program of the project under Mono as a user would start it (MONO_IOMAP=all),
' in a scratch working directory where its c:\... paths land.
Public Module RunProgram

    Public Function NewScratch() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Runs <test folder>/exeName with the given environment; kills it after timeoutMs. Returns the exit code.
    Public Function Run(exeName As String, workDir As String, Optional env As Dictionary(Of String, String) = Nothing, Optional timeoutMs As Integer = 60000) As Integer
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exeName) & """")
        start.WorkingDirectory = workDir
        start.UseShellExecute = False
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        If env IsNot Nothing Then
            For Each pair In env
                start.EnvironmentVariables(pair.Key) = pair.Value
            Next
        End If
        Using p As Process = Process.Start(start)
            If Not p.WaitForExit(timeoutMs) Then
                p.Kill()
                Throw New TimeoutException(exeName & " did not end")
            End If
            Return p.ExitCode
        End Using
    End Function
End Module
