Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports NetTopologySuite.Geometries
Imports Xunit
Imports AcPolyline = Autodesk.AutoCAD.DatabaseServices.Polyline

' Reports and files, volumes, new TINs, grids, strips, the shapefile import and the surface display commands.
Public Class OtherTests

    <Fact>
    Public Sub Reports_AGKRELMAPA_CANAL_AgkRecob()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Dim h = Acad.Tin(db).Handle.ToString()
        Dim d = Acad.Save(db, dir)
        ' The fields are separated by "|"; the printed output below must hold the first three, one
        ' per line.
        File.WriteAllText(Path.Combine(dir, "c:/teltano/agrocad/data/canal.txt"), "1.5|0.8|2|x" & vbLf)
        Directory.CreateDirectory(Path.Combine(dir, "f:/fall line"))
        ' There are two "X;Y;Z" points, both at Z 0; raise.txt must get one line for each, with
        ' the surface elevation in its fourth field.
        File.WriteAllLines(Path.Combine(dir, "f:/fall line/fall.txt"), {"1020;1020;0", "1050;1060;0"})
        ' The three commands run in one session, and the only answer given is the TIN's handle.
        Dim output = Acad.Run(dir, d, "AGKRELMAPA CANAL AgkRecob", h & vbLf)
        Dim s = Acad.Surface(db)
        ' The BOM is stripped, and the text is split on either line ending with blanks dropped, so
        ' rel(0) is the first non-empty line.
        Dim rel = Acad.Data(dir, "relmap.txt").TrimStart(ChrW(&HFEFF)).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("1", rel(0))
        Assert.Equal(s.GetGeneralProperties().MeanElevation, CDbl(rel(1)), 6)
        Assert.Equal(10000.0, CDbl(rel(2)), 6)
        Assert.Contains("1.5" & vbLf & "0.8" & vbLf & "2" & vbLf, output.Replace(vbCr, ""))
        Dim raise = File.ReadAllLines(Path.Combine(dir, "f:/fall line/raise.txt"))
        Assert.Equal(2, raise.Length)
        ' The fourth field of the second raise line must match the surface Z at the second fall
        ' point, (1050, 1060), to three decimals.
        Assert.Equal(s.FindElevationAtXY(1050, 1060), CDbl(raise(1).Split(";"c)(3)), 3)
    End Sub

    <Fact>
    Public Sub Canal_SkipsALineOfFewerThanThreeFields()
        Dim dir = Acad.Dir()
        ' The blank middle line has fewer than three fields, so it is skipped; both full lines
        ' still print all their fields, in order.
        File.WriteAllText(Path.Combine(dir, "c:/teltano/agrocad/data/canal.txt"), "1.5|0.8|2" & vbLf & vbLf & "3|4|5" & vbLf)
        Dim output = Acad.Run(dir, Acad.Save(Acad.NewDrawing(), dir), "CANAL", "")
        Assert.Contains("1.5" & vbLf & "0.8" & vbLf & "2" & vbLf & "3" & vbLf & "4" & vbLf & "5" & vbLf, output.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub Volume_AgkVolBag_CutFillBetweenTwoSurveys()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Dim baseH As New List(Of String), compH As New List(Of String)
        ' This builds a 5 x 5 grid of points every 25 m from 0 to 100, with the base set at Z 100
        ' and the comparison set at Z 100.5.
        For x = 0 To 100 Step 25
            For y = 0 To 100 Step 25
                baseH.Add(Acad.Add(db, New DBPoint(New Point3d(x, y, 100))).Handle.ToString())
                compH.Add(Acad.Add(db, New DBPoint(New Point3d(x, y, 100.5))).Handle.ToString())
            Next
        Next
        ' The first input line lists every base handle and the second every comparison handle.
        Dim output = Acad.Run(dir, Acad.Save(db, dir), "AgkVolBag", String.Join(" ", baseH) & vbLf & String.Join(" ", compH) & vbLf)
        ' half a metre over 100 x 100
        Assert.Contains("@cmd_string38 5000 m³", output)
        Assert.Contains("@cmd_string39 0 m³", output)
        Dim back = Acad.Load(dir)
        ' A single volume surface must be added, alongside the two TIN surfaces built from the
        ' point sets.
        Assert.Single(Acad.All(Of TinVolumeSurface)(back))
        Assert.Equal(2, Acad.All(Of TinSurface)(back).Length)
    End Sub

    <Fact>
    Public Sub NewTins_AgkXlim_FromContours_AgkSupG_Resampled()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Dim eg = Acad.Tin(db).Handle.ToString()
        Dim contours As New List(Of String)
        For k = 0 To 4
            ' SelectMany flattens (X, Y) pairs, so contour k runs at X = 2000 + 10k from Y 2000 to
            ' 2040; for example, k = 2 gives (2020, 2000) through (2020, 2040).
            Dim c = Acad.Poly(False, Enumerable.Range(0, 5).SelectMany(Function(j) {2000.0 + 10 * k, 2000.0 + 10 * j}).ToArray())
            c.Elevation = 50 + k
            contours.Add(Acad.Add(db, c).Handle.ToString())
        Next
        Dim d = Acad.Save(db, dir)
        ' AgkXlim takes the contour handles and an Enter; AgkSupG then takes the existing TIN's
        ' handle and a spacing of 25.
        Acad.Run(dir, d, "AgkXlim AgkSupG", String.Join(" ", contours) & vbLf & vbLf & eg & vbLf & "25" & vbLf)
        Dim back = Acad.Load(dir)
        ' contours 10 m apart with vertices every 10 m, within the default 15 m triangle length (Enter)
        Dim x = Acad.Surface(back, "@cmd_string47")
        Assert.Equal(50.0, x.GetGeneralProperties().MinimumElevation)
        Assert.Equal(54.0, x.GetGeneralProperties().MaximumElevation)
        ' its border extracted flat: the 40 x 40 square
        Dim border = Acad.All(Of Polyline3d)(back).Single()
        ' The square spans 2000 to 2040 both ways, so its perimeter is 4 x 40 = 160.
        Assert.Equal(160.0, border.Length, 6)
        ' resampled on a 25 m grid: 5 x 5 points
        Dim g = Acad.Surface(back, "@cmd_string49 25.00")
        Assert.Equal(25, g.GetGeneralProperties().NumberOfPoints)

        ' a cancelled grid spacing ends the command and makes no surface
        Acad.Run(dir, d, "AgkSupG", eg & vbLf)
        ' There are three surfaces: the original TIN, the contour TIN and the 25 m resample; the
        ' cancelled run added none.
        Assert.Equal(3, Acad.All(Of TinSurface)(Acad.Load(dir)).Length)
    End Sub

    <Fact>
    Public Sub Grids_AgkMATV_Cells_CDS_ExtractGrid_Lines()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Dim h = Acad.Tin(db).Handle.ToString()
        Dim d = Acad.Save(db, dir)
        ' The input is the surface handle, then 20.
        Dim output = Acad.Run(dir, d, "AgkMATV", h & vbLf & "20" & vbLf)
        Assert.Contains("Command: expt_grade", output)
        Dim cells = Acad.All(Of AcPolyline)(Acad.Load(dir)).Where(Function(p) p.Layer = "TEMP").ToArray()
        Assert.Equal(36, cells.Length)
        Assert.Contains("SHP", Acad.Data(dir, "grid.epf"))
        ' TERRENO exists with a 10 m grid by default: lines every 10 m both ways, coloured red, at surface elevation
        Acad.Run(dir, d, "CDS_ExtractGrid", h & vbLf)
        Dim lines = Acad.All(Of Polyline3d)(Acad.Load(dir))
        Assert.Equal(22, lines.Length)
        ' Every extracted line must be pure red (255, 0, 0).
        Assert.All(lines, Sub(l) Assert.Equal({255, 0, 0}, {CInt(l.Color.Red), CInt(l.Color.Green), CInt(l.Color.Blue)}))
        Assert.Equal(Acad.Z(0, 0), lines(0).StartPoint.Z, 2)
    End Sub

    <Fact>
    Public Sub Strips_k9611_BetweenPoints_k9611b_AlongPolylines()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        ' Five points lie on the X axis at 0, 10, 20, 30 and 40.
        Dim pts = Enumerable.Range(0, 5).Select(Function(i) Acad.Add(db, New DBPoint(New Point3d(i * 10, 0, 0))).Handle.ToString()).ToArray()
        ' A horizontal polyline runs at Y 50 from X 0 to 40.
        Dim pl = Acad.Add(db, Acad.Poly(False, 0, 50, 40, 50)).Handle.ToString()
        Dim d = Acad.Save(db, dir)
        ' k9611 reads the point handles, then 4, 30 and 0; k9611b reads the polyline handle, then
        ' 4 and 10.
        Acad.Run(dir, d, "k9611 k9611b", String.Join(" ", pts) & vbLf & "4" & vbLf & "30" & vbLf & "0" & vbLf & pl & vbLf & "4" & vbLf & "10" & vbLf)
        Dim back = Acad.Load(dir)
        Dim strips = Acad.All(Of AcPolyline)(back).Where(Function(p) p.Closed).ToArray()
        ' one closed 10 x 4 strip between each pair of consecutive points
        Assert.Equal(4, strips.Length)
        ' Each strip is 10 m long (the point spacing) and 4 m wide, so its area is 40.
        Assert.All(strips, Sub(s) Assert.Equal(40.0, s.Area, 3))
        Dim hs = File.ReadAllLines(Path.Combine(dir, "c:/teltano/agrocad/data/handles.txt"))
        ' The first line of handles.txt, after its BOM, is the strip count, 4; the second line
        ' must begin with the handle of the second point.
        Assert.Equal("4", hs(0).TrimStart(ChrW(&HFEFF)))
        Assert.Equal(pts(1), hs(1).Split(";"c)(0))
        ' The source polyline is open, so more than one open polyline means k9611b added at least
        ' one.
        Assert.True(Acad.All(Of AcPolyline)(back).Count(Function(p) Not p.Closed) > 1)
    End Sub

    <Fact>
    Public Sub ShapefileImport_ImpShp_PolygonsAsClosedPolylines()
        Dim dir = Acad.Dir()
        Directory.CreateDirectory(Path.Combine(dir, "f:"))
        Dim gf As New GeometryFactory()
        ' The ring is the triangle (10,10), (40,10), (40,30), closed back on its first point, so
        ' its area is 30 x 20 / 2 = 300.
        Dim ring = gf.CreatePolygon({New Coordinate(10, 10), New Coordinate(40, 10), New Coordinate(40, 30), New Coordinate(10, 10)})
        ' The shapefile is written under the test directory's "f:" folder, and the imported layer
        ' takes the file's base name, "coverage".
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures({New NetTopologySuite.Features.Feature(ring, New NetTopologySuite.Features.AttributesTable From {{"ID", 1}})}, Path.Combine(dir, "f:/coverage.shp"))
        Acad.Run(dir, Acad.Save(Acad.NewDrawing(), dir), "ImpShp", "")
        Dim p = Acad.All(Of AcPolyline)(Acad.Load(dir)).Single()
        Assert.True(p.Closed)
        Assert.Equal("coverage", p.Layer)
        Assert.Equal(300.0, p.Area, 6)
    End Sub

    <Fact>
    Public Sub Display_AgkArrows_SELLAVO_ISOLASUP_SELLAVO_LABEL()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Dim h = Acad.Tin(db, "TERRENO").Handle.ToString()
        Acad.Tin(db, "OTHER")
        Dim d = Acad.Save(db, dir)
        ' The file has three values on its first line and four on its second; the surface must end
        ' up with four slope ranges.
        File.WriteAllLines(Path.Combine(dir, "c:/teltano/agrocad/config/DEFAULT_SLOPES.TXT"), {"5,10,20", "3,2,1,5"})
        ' "terreno" is given in lower case but still picks TERRENO: TERRENO keeps its style while
        ' OTHER is switched to HIDDEN, and the handle and point place one elevation label.
        Acad.Run(dir, d, "AgkArrows SELLAVO_ISOLASUP SELLAVO_LABEL", "2" & vbLf & "terreno" & vbLf & h & vbLf & "1050,1050" & vbLf)
        Dim back = Acad.Load(dir)
        Dim t = Acad.Surface(back, "TERRENO")
        Assert.Equal(4, t.Analysis.GetSlopeData().Length)
        Assert.True(Acad.Style(t).GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible)
        Assert.Equal("TERRENO", t.StyleName)
        Assert.Equal("HIDDEN", Acad.Surface(back, "OTHER").StyleName)
        Assert.Single(Acad.All(Of SurfaceElevationLabel)(back))
    End Sub
End Class
