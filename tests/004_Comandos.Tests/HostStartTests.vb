Imports System.IO
Imports Autodesk.Civil.DatabaseServices
Imports Xunit

' The stand-in host itself (acad.exe, as the README starts it): plug-in, drawing and commands on its command line,
' answers on standard input; the drawing is saved back at the end.
Public Class HostStartTests
    <Fact>
    Public Sub PlainHost_RunsCommandsOnTheDrawing()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Acad.Save(db, dir)
        Dim host = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "acad.exe")
        Dim start As New ProcessStartInfo("mono", """" & host & """ """ & Acad.Plugin & """ d.dwj AgkElv AgkMec") With {
            .WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("HOME") = dir
        Dim output As String
        Using p = Process.Start(start)
            p.StandardInput.Write("3" & vbLf & "10" & vbLf)
            p.StandardInput.Close()
            output = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(60000))
        End Using
        Console.WriteLine(output)
        Assert.Contains("Loaded Comandos", output)
        Assert.Contains("Saved d.dwj", output)
        Dim s = Acad.Surface(Acad.Load(dir))
        Assert.Equal(3, s.Analysis.GetElevationData().Length)
        Assert.Equal(0.1, s.Analysis.GetSlopeData()(0).MaximumSlope, 6)
    End Sub
End Class
