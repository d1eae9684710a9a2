Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Imports AcadStandIn

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' Runs the stand-in host (through Driver) as a user would start it: in a scratch working directory (also its HOME, where
' Mono keeps the registry), MONO_IOMAP=all, the plug-in, a drawing the test made, commands on the command line and
' answers on standard input. Drawings are made and read back through the stand-in's own API.
Module Acad
    Function Dir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "comandos-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(d, "c:/teltano/agrocad/data"))
        Directory.CreateDirectory(Path.Combine(d, "c:/teltano/agrocad/config"))
        ' the code writes both "c:\teltano" and "C:\teltano"; letter case is kept under Mono, so C: is the same folder
        Using ln = Process.Start(New ProcessStartInfo("ln", "-s c: C:") With {.WorkingDirectory = d, .UseShellExecute = False})
            ln.WaitForExit()
        End Using
        Return d
    End Function

    ReadOnly Property Plugin As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Comandos.dll")
        End Get
    End Property

    Function Run(dir As String, drawing As String, commands As String, answers As String, Optional scenario As String = "") As String
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "004_Comandos.Tests.exe")
        Dim start As New ProcessStartInfo("mono", """" & exe & """ """ & Plugin & """ " & drawing & " " & commands) With {
            .WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("HOME") = dir
        start.EnvironmentVariables("ACAD_SCENARIO") = scenario
        Using p = Process.Start(start)
            p.StandardInput.Write(answers.Replace(vbCr, ""))
            p.StandardInput.Close()
            Dim err = p.StandardError.ReadToEndAsync()
            Dim read = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(240000) Then
                p.Kill()
                Throw New TimeoutException(read.Result)
            End If
            Dim output = read.Result
            Console.WriteLine(output & err.Result)
            Return output & err.Result
        End Using
    End Function

    ' A new drawing of the host with the surface styles the commands look for.
    Function NewDrawing() As Database
        Dim db = AcadHost.[New]().Database
        Dim styles = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.Styles.SurfaceStyles
        styles.Add("TERRENO")
        styles.Add("HIDDEN")
        Return db
    End Function

    Function NewDrawingWithTin() As Database
        Dim db = NewDrawing()
        Tin(db)
        Return db
    End Function

    Function Add(db As Database, e As Entity) As ObjectId
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim ms = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
            Dim id = ms.AppendEntity(e)
            tr.Commit()
            Return id
        End Using
    End Function

    ' Elevation of the test terrain: rising 8 % to the east with a wave across it.
    Function Z(x As Double, y As Double) As Double
        Return 100 + 0.08 * x + 3 * Math.Sin(y / 15.0) + 0.5 * Math.Cos(x / 7.0)
    End Function

    ' A 100 x 100 TIN (11 x 11 points) with its corner at (1000, 1000), style TERRENO.
    Function Tin(db As Database, Optional name As String = "EG") As ObjectId
        Dim s As New TinSurface With {.Name = name}
        Dim pts As New Point3dCollection
        For x = 0 To 100 Step 10
            For y = 0 To 100 Step 10
                pts.Add(New Point3d(1000 + x, 1000 + y, Math.Round(Z(x, y), 3)))
            Next
        Next
        s.AddVertices(pts)
        Dim id = Add(db, s)
        s.StyleName = "TERRENO"
        Return id
    End Function

    Function Poly(closed As Boolean, ParamArray xy As Double()) As Polyline
        Dim p As New Polyline
        For i = 0 To xy.Length \ 2 - 1
            p.AddVertexAt(i, New Point2d(xy(2 * i), xy(2 * i + 1)), 0, 0, 0)
        Next
        p.Closed = closed
        Return p
    End Function

    Function All(Of T As Entity)(db As Database) As T()
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim ms = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
            Return ms.Cast(Of ObjectId)().Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).OfType(Of T)().ToArray()
        End Using
    End Function

    Function Save(db As Database, dir As String, Optional name As String = "d.dwj") As String
        db.SaveAs(Path.Combine(dir, name), DwgVersion.Current)
        Return name
    End Function

    Function Load(dir As String, Optional name As String = "d.dwj") As Database
        Return Database.Open(Path.Combine(dir, name))
    End Function

    Function Surface(db As Database, Optional name As String = "EG") As TinSurface
        Return All(Of TinSurface)(db).Single(Function(s) s.Name = name)
    End Function

    Function Style(s As Autodesk.Civil.DatabaseServices.Surface) As Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle
        Return CType(s.StyleId.GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle)
    End Function

    Function Data(dir As String, name As String) As String
        Return File.ReadAllText(Path.Combine(dir, "c:/teltano/agrocad/data", name))
    End Function
End Module
