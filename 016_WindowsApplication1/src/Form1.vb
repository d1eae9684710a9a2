' Launches AutoCAD Civil 3D with a custom menu and startup script, then ends this program. The
' load handler calls GetAcadLocation, which calls GetAcadCurVerKey to build the version-specific
' registry path from the current-user hive. GetAcadCurVerKey also stores the roaming and local
' folder paths in the form's fields and sets SECURELOAD to "0" in one profile. GetAcadLocation
' then opens that same relative path in the 64-bit local-machine hive to find the install folder.
Imports Microsoft.Win32

Public Class Form1

    ''' <summary>
    ''' Set from RoamableRootFolder by GetAcadCurVerKey, as localAppData is set from
    ''' LocalRootFolder.
    ''' </summary>
    Private appData As String = String.Empty
    Private localAppData As String = String.Empty
    Private Function GetAcadCurVerKey() As String
        '-- This function returns the registry path for the Autocad Current Version.
        Dim retVal As String

        Dim acadVerKey As RegistryKey = Registry.CurrentUser

        '-- Get the previous version token.
        Dim prevPath = "Software\Autodesk\AutoCAD\"

        Using acadPrevVerKey As RegistryKey = acadVerKey.OpenSubKey(prevPath)

            '-- Get the current version token.
            prevPath = prevPath + acadPrevVerKey.GetValue("CurVer")

            Using acadCurVerKey As RegistryKey = acadVerKey.OpenSubKey(prevPath)
                '-- Get the Acad version RegistryKey.
                prevPath = prevPath + ("\" & acadCurVerKey.GetValue("CurVer"))
                ' If the profile key is absent or not writable, the exception is swallowed so the
                ' folder and path lookup still runs.
                Try
                    Using profileVarsKey As RegistryKey = acadVerKey.OpenSubKey(prevPath & "\\Profiles\<<C3D_Metric>>\Variables", True)
                        profileVarsKey.SetValue("SECURELOAD", "0")
                    End Using
                Catch e As Exception
                    e.ToString()
                End Try

                Using acadMainVerKey As RegistryKey = acadVerKey.OpenSubKey(prevPath)
                    '-- Get the Roaming and Local settings directories.
                    appData = DirectCast(acadMainVerKey.GetValue("RoamableRootFolder"), String)
                    localAppData = DirectCast(acadMainVerKey.GetValue("LocalRootFolder"), String)

                    retVal = prevPath
                End Using
            End Using
        End Using
        Return retVal
    End Function
    Private Function GetAcadLocation() As String

        ' The 64-bit view is used so a 32-bit build still reads the 64-bit install entries.
        Dim acadVerKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)

        Dim retVal As String

        Dim path As String = GetAcadCurVerKey()

        Using acadMainVerKey As RegistryKey = acadVerKey.OpenSubKey(path)
            retVal = DirectCast(acadMainVerKey.GetValue("AcadLocation"), String)
        End Using
        Return retVal
    End Function

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim local As String = GetAcadLocation()
            Dim SourcePath As String = "C:\Teltano\AgroCAD\Interface\Languages\pt-BR\MNU\AgroCAD.cuix"
            Dim DestinationPath As String = "C:\Teltano\AgroCAD\Menu\AgroCAD.cuix"
            ' True overwrites any existing menu file.
            My.Computer.FileSystem.CopyFile(SourcePath, DestinationPath, True)
            Dim startInfo As New ProcessStartInfo
            Dim running As New Process
            startInfo.UseShellExecute = True
            startInfo.FileName = local & "\\acad.exe"
            startInfo.WindowStyle = ProcessWindowStyle.Normal
            startInfo.Arguments = "/ld """ & local & "\\AecBase.dbx"" /product ""C3D"" /b ""c:\teltano\agrocad\temp\intcad.scr"""
            ' After Start returns, End stops this program, so the form is never shown.
            Process.Start(startInfo)

        Catch ex As Exception
            ' Any failure in lookup, copy or launch gets this title.
            MsgBox(ex.Message, vbCritical, "AutoCAD Civil 3D is not installed.")
            Application.Exit()
        End Try


        End
    End Sub

End Class
