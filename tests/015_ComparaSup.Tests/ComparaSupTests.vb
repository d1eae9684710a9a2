Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports Xunit

' "Analisar": the planned and executed polygon shapefiles named in transf-shp.txt are drawn in grey
' bands of the chosen fields (PLANEJADO.PNG, EXECUTADO.PNG), put side by side (JUNTAS.PNG) and compared
' pixel by pixel (COMPARACAO.PNG: green where equal, blue where more was applied than planned...).
' The hidden test buttons on their fixed files: centroids with a value as Z (Button1), union
' (Button2), intersection of two layers (Button3).
Public Class ComparaSupTests
    Implements IDisposable

    ''' <summary>
    ''' Scratch roots made by NewWork; xUnit builds a new instance for each test and disposes it
    ''' afterwards, so each test's directories are removed once it ends.
    ''' </summary>
    Private ReadOnly works As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each work In works
            Directory.Delete(work, True)
        Next
    End Sub

    ''' <summary>
    ''' Starts the Driver executable under mono in work, with the given variables choosing the
    ''' button and the dialog answers, and returns everything it printed; on a two-minute timeout it
    ''' kills the process and throws.
    ''' </summary>
    Private Shared Function Driven(work As String, env As Dictionary(Of String, String)) As String
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "015_ComparaSup.Tests.exe") & """")
        start.WorkingDirectory = work
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        For Each pair In env
            start.EnvironmentVariables(pair.Key) = pair.Value
        Next
        Using p As Process = Process.Start(start)
            ' Reading starts before the wait, so a full output pipe cannot stall the child while
            ' the test waits for it to exit.
            Dim output = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(120000) Then
                p.Kill()
                Throw New TimeoutException("ComparaSup did not end")
            End If
            Return output.Result
        End Using
    End Function

    ''' <summary>
    ''' Saves one 10 x 10 square per value in a row along X from x0, each holding its value in a
    ''' Double field; with values {1000, 2000} and x0 0, the squares span X 0 to 10 and 10 to 20,
    ''' with centroids (5, 5) and (15, 5).
    ''' </summary>
    Private Shared Function Squares(path As String, field As String, values() As Double, Optional x0 As Double = 0) As String
        Dim fs As New FeatureSet(FeatureType.Polygon)
        fs.DataTable.Columns.Add(field, GetType(Double))
        For i = 0 To values.Length - 1
            Dim f = fs.AddFeature(New Polygon(New List(Of Coordinate) From {
                New Coordinate(x0 + 10 * i, 0), New Coordinate(x0 + 10 * i, 10), New Coordinate(x0 + 10 * i + 10, 10), New Coordinate(x0 + 10 * i + 10, 0)}))
            f.DataRow(field) = values(i)
        Next
        ' IO.Path is spelled out because the parameter named path hides the Path class here.
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        fs.SaveAs(path, True)
        Return path
    End Function

    ''' <summary>
    ''' Makes a random temp root, registers it for deletion and creates the C:\Teltano\AgroCAD\Dados
    ''' folder where the program looks for transf-shp.txt.
    ''' </summary>
    Private Function NewWork() As String
        Dim work As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        works.Add(work)
        Directory.CreateDirectory(Path.Combine(work, "C:", "Teltano", "AgroCAD", "Dados"))
        Return work
    End Function

    <Fact>
    Public Sub Button1PutsTheCentroidsOfEachListedFileWithTheirValueAsHeight()
        Dim work = NewWork()
        Dim a = Squares(Path.Combine(work, "a.shp"), "calcario", {1000, 2000})
        ' A single square from X 100 to 110, so its centroid (105, 5) is easy to tell apart from
        ' those of a.
        Dim b = Squares(Path.Combine(work, "b.shp"), "calcario", {3000}, 100)
        ' Every line is read as a shapefile here; Load needs four lines.
        File.WriteAllLines(Path.Combine(work, "C:", "Teltano", "AgroCAD", "Dados", "transf-shp.txt"), {a, b, a, b})

        Dim output = Driven(work, New Dictionary(Of String, String) From {{"CMP_CLICK", "Button1"}})

        Assert.Contains("DONE", output)
        Dim pts = FeatureSet.Open(Path.Combine(work, "f:", "Valreto PTS.shp"))
        Assert.Equal(CoordinateType.Z, pts.CoordinateType)
        ' Six points from the list a, b, a, b: 2 + 1 + 2 + 1. Feature 1 is a's second square, and
        ' feature 5 is b's square on the list's last line.
        Assert.Equal(6, pts.Features.Count)
        Dim c = pts.Features(1).Coordinates(0)
        Assert.Equal((15.0, 5.0, 2000.0), (c.X, c.Y, c.Z))
        c = pts.Features(5).Coordinates(0)
        Assert.Equal((105.0, 5.0, 3000.0), (c.X, c.Y, c.Z))
    End Sub

    <Fact>
    Public Sub Button2SavesTheUnionOfTheFixedFileWhereTheUserSays()
        Dim work = NewWork()
        ' Three adjacent squares covering X 0 to 30 and Y 0 to 10, so their union is a single
        ' shape with that extent.
        Squares(Path.Combine(work, "f:", "valreto", "Galrevan Gleba 01 - Calcário Pt 1.shp"), "V", {1, 2, 3})
        ' The save dialog opens on the desktop of the user's home.
        Directory.CreateDirectory(Path.Combine(work, "Desktop"))

        ' CMP_SAVE is the name typed into the save dialog; HOME moves the user's home into work so
        ' the Desktop folder made above exists.
        Dim output = Driven(work, New Dictionary(Of String, String) From {{"CMP_CLICK", "Button2"}, {"CMP_SAVE", Path.Combine(work, "uniao.shp")}, {"HOME", work}})

        Assert.Contains("DONE", output)
        Dim union = FeatureSet.Open(Path.Combine(work, "uniao.shp"))
        Dim shape = union.Features.Single().Coordinates
        Assert.Equal(30.0, shape.Max(Function(k) k.X))
        Assert.Equal(0.0, shape.Min(Function(k) k.X))
        Assert.Equal(10.0, shape.Max(Function(k) k.Y))
    End Sub

    <Fact>
    Public Sub Button3IntersectsTheTwoFixedFilesWhenAValueIsInRange()
        Dim work = NewWork()
        Squares(Path.Combine(work, "f:", "Galrevan Gleba 01 - Gesso Pt 01.shp"), "GESSO", {2000, 500})
        ' REAL square from X 5 to 15 overlaps both GESSO squares by half, so the intersection
        ' yields X 5 to 10 and X 10 to 15, each carrying both fields.
        Squares(Path.Combine(work, "f:", "real.shp"), "REAL", {7}, 5)

        Dim output = Driven(work, New Dictionary(Of String, String) From {{"CMP_CLICK", "Button3"}})

        Assert.Contains("DONE", output)
        Dim result = FeatureSet.Open(Path.Combine(work, "C:", "Teltano", "AgroCAD", "Dados", "resultado.shp"))
        Assert.Equal(2, result.Features.Count)
        Assert.Equal({2000.0, 500.0}, result.Features.Select(Function(f) CDbl(f.DataRow("GESSO"))).ToArray())
        Assert.Equal({7.0, 7.0}, result.Features.Select(Function(f) CDbl(f.DataRow("REAL"))).ToArray())
        Assert.Equal(5.0, result.Features(0).Coordinates.Min(Function(k) k.X))
        Assert.Equal(15.0, result.Features(1).Coordinates.Max(Function(k) k.X))
    End Sub

    ''' <summary>
    ''' Adds an axis-aligned square with lower-left corner (x0, y0) and its DOSE value; the set must
    ''' already have a DOSE column.
    ''' </summary>
    Private Shared Sub Square(fs As FeatureSet, x0 As Double, y0 As Double, size As Double, dose As Double)
        Dim f = fs.AddFeature(New Polygon(New List(Of Coordinate) From {
            New Coordinate(x0, y0), New Coordinate(x0, y0 + size), New Coordinate(x0 + size, y0 + size), New Coordinate(x0 + size, y0)}))
        f.DataRow("DOSE") = dose
    End Sub

    Private Shared Function Layer(path As String, doses() As Double) As String
        Dim fs As New FeatureSet(FeatureType.Polygon)
        fs.DataTable.Columns.Add("DOSE", GetType(Double))
        ' Two 10 x 10 squares side by side, and far off a small square holding the highest dose.
        Square(fs, 0, 0, 10, doses(0))
        Square(fs, 10, 0, 10, doses(1))
        Square(fs, 100, 100, 1, 3000)
        fs.SaveAs(path, True)
        Return path
    End Function

    <Fact>
    Public Sub PlannedAndExecutedMapsAreComparedPixelByPixel()
        Dim work As String = NewWork()
        Dim cfg As String = Path.Combine(work, "C:", "Teltano", "AgroCAD", "Dados")
        Directory.CreateDirectory(cfg)
        ' Planned 1000 | 2000 and executed 1000 | 1000: the left squares match and the right ones
        ' differ.
        Dim plan = Layer(Path.Combine(work, "plan.shp"), {1000, 2000})
        Dim exe = Layer(Path.Combine(work, "exe.shp"), {1000, 1000})
        ' The first two lines name the planned and executed shapefiles; the last two are the texts
        ' used for the two maps.
        File.WriteAllLines(Path.Combine(cfg, "transf-shp.txt"), {plan, exe, "talhao 1 plan", "talhao 1 exe"})

        ' Started here rather than through Driven so that both field variables are set and a
        ' five-minute limit applies; with no CMP_CLICK, the Driver clicks Button4 ("Analisar").
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "015_ComparaSup.Tests.exe") & """")
        start.WorkingDirectory = work
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("CMP_PLAN") = "DOSE"
        start.EnvironmentVariables("CMP_EXE") = "DOSE"
        Dim output As String
        Using p As Process = Process.Start(start)
            ' Output is read to the end before the wait; reading ends only once the process closes
            ' its output.
            output = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(300000), "ComparaSup did not end")
        End Using
        ' The Driver prints the planned list's items once Load has filled it, so DOSE shows that
        ' the field list came from the shapefile.
        Assert.Contains("FIELDS DOSE", output)

        Dim dados As String = cfg
        ' Max dose 3000, 10 bands of 300: 1000 is drawn in the band from 900, grey 255 - 76 = 179;
        ' 2000 in the band from 1800, grey 102. The squares fill the 2500 wide map, rows 625 to 1875.
        Using planned As New Bitmap(Path.Combine(dados, "PLANEJADO.PNG")), executed As New Bitmap(Path.Combine(dados, "EXECUTADO.PNG"))
            Assert.Equal(New Size(2500, 2500), planned.Size)
            ' At 125 pixels per map unit (2500 / 20), x 600 is about unit 4.8, in the left square,
            ' and x 1900 is about unit 15.2, in the right one; y 300 lies above row 625, outside
            ' both squares.
            Assert.Equal(Color.FromArgb(179, 179, 179).ToArgb(), planned.GetPixel(600, 1250).ToArgb())
            Assert.Equal(Color.FromArgb(102, 102, 102).ToArgb(), planned.GetPixel(1900, 1250).ToArgb())
            Assert.Equal(Color.White.ToArgb(), planned.GetPixel(600, 300).ToArgb())
            Assert.Equal(Color.FromArgb(179, 179, 179).ToArgb(), executed.GetPixel(1900, 1250).ToArgb())
        End Using
        Using joined As New Bitmap(Path.Combine(dados, "JUNTAS.PNG"))
            ' The planned map sits at X 0 to 2499 and the executed map right after it, so 2500 +
            ' 1900 is the executed right square.
            Assert.Equal(New Size(5000, 2500), joined.Size)
            Assert.Equal(Color.FromArgb(179, 179, 179).ToArgb(), joined.GetPixel(2500 + 1900, 1250).ToArgb())
        End Using
        Using result As New Bitmap(Path.Combine(dados, "COMPARACAO.PNG"))
            ' The comparison image keeps the size of each single map.
            Assert.Equal(New Size(2500, 2500), result.Size)
            ' Same grey: green. Planned 102 against executed 179 (-77): blue 255 - 77 = 178. No data: white.
            Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb(), result.GetPixel(600, 1250).ToArgb())
            Assert.Equal(Color.FromArgb(0, 0, 178).ToArgb(), result.GetPixel(1900, 1250).ToArgb())
            Assert.Equal(Color.White.ToArgb(), result.GetPixel(600, 300).ToArgb())
        End Using
    End Sub
End Class
