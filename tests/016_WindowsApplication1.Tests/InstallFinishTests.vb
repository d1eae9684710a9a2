Imports System.Diagnostics
Imports System.IO
Imports Xunit

Public Class InstallFinishTests

    ' Writes a value into Mono's file registry under root (key folders are lower case).
    Private Shared Sub SetValue(root As String, key As String, name As String, value As String)
        ' Each backslash-separated key segment becomes a nested lower-case folder, so key "A\B"
        ' under root ends up in root/a/b.
        Dim dir As String = Path.Combine(root, key.ToLowerInvariant().Replace("\", "/"))
        Directory.CreateDirectory(dir)
        ' Each call rewrites the whole values.xml, so a key keeps only the last value set; the
        ' tests set one value per key.
        File.WriteAllText(Path.Combine(dir, "values.xml"), "<values><value name=""" & name & """ type=""string"">" & value & "</value></values>")
    End Sub

    ''' <summary>
    ''' Uses the same key-to-folder mapping as SetValue and returns the raw XML, so the assertions
    ''' match on text.
    ''' </summary>
    Private Shared Function ReadValues(root As String, key As String) As String
        Return File.ReadAllText(Path.Combine(root, key.ToLowerInvariant().Replace("\", "/"), "values.xml"))
    End Function

    ' The CAD found through the registry: the profile allows unsigned add-ons, the menu is copied and
    ' the CAD is started with the start-up script (here a script that records its arguments).
    <Fact>
    Public Sub FindsTheCadCopiesTheMenuAndStartsIt()
        Dim work As String = NewScratch()
        Dim home As String = Path.Combine(work, "home")
        Dim machine As String = Path.Combine(work, "machine")
        Dim cad As String = Path.Combine(work, "cad")
        ' With HOME pointed at home, Mono looks for the current-user hive under
        ' .mono/registry/CurrentUser.
        Dim user As String = Path.Combine(home, ".mono", "registry", "CurrentUser")
        Dim product As String = "Software\Autodesk\AutoCAD\R24.0\ACAD-4101:409"
        ' The two CurVer values chain the keys: the top key plus "R24.0" gives the version key,
        ' and that plus its own CurVer gives product.
        SetValue(user, "Software\Autodesk\AutoCAD", "CurVer", "R24.0")
        SetValue(user, "Software\Autodesk\AutoCAD\R24.0", "CurVer", "ACAD-4101:409")
        SetValue(user, product, "RoamableRootFolder", "roaming")
        ' It starts at 1, so the later ">0<" check shows the program rewrote it.
        SetValue(user, product & "\Profiles\<<C3D_Metric>>\Variables", "SECURELOAD", "1")
        SetValue(Path.Combine(machine, "LocalMachine"), product, "AcadLocation", cad)
        Directory.CreateDirectory(cad)
        ' The script writes its whole argument list to started.txt. The next line makes it
        ' executable so it can be started directly.
        File.WriteAllText(Path.Combine(cad, "acad.exe"), "#!/bin/sh" & vbLf & "echo ""$@"" > """ & Path.Combine(work, "started.txt") & """" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(cad, "acad.exe") & """").WaitForExit()
        Dim menu As String = Path.Combine(work, "C:", "Teltano", "AgroCAD", "Interface", "Languages", "pt-BR", "MNU")
        Directory.CreateDirectory(menu)
        File.WriteAllText(Path.Combine(menu, "AgroCAD.cuix"), "menu")

        ' HOME redirects the current-user hive, and MONO_REGISTRY_PATH the machine hive that holds
        ' LocalMachine.
        Run("WindowsApplication1_016.exe", work, New Dictionary(Of String, String) From {{"HOME", home}, {"MONO_REGISTRY_PATH", machine}})

        Assert.Contains(">0<", ReadValues(user, product & "\Profiles\<<C3D_Metric>>\Variables"))
        ' The menu must arrive unchanged in the Menu folder, next to Interface.
        Assert.Equal("menu", File.ReadAllText(Path.Combine(work, "C:", "Teltano", "AgroCAD", "Menu", "AgroCAD.cuix")))
        ' The CAD is started without being waited on, so this polls for up to 50 × 100 ms = 5 s.
        ' If the file never appears, the read below throws.
        For i = 1 To 50
            If File.Exists(Path.Combine(work, "started.txt")) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Dim started As String = File.ReadAllText(Path.Combine(work, "started.txt"))
        Assert.Contains("/product C3D /b", started)
        Assert.Contains("AecBase.dbx", started)
    End Sub
End Class
