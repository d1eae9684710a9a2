Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Xunit

' Surface jobs: statistics, smoothing, triangle length, simplification, elevation and slope regions.
Public Class SurfaceTests

    <Fact>
    Public Sub Statistics_AgkSEst_ShowsAreasSlopesElevationsAndCounts()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim output = Acad.Run(dir, Acad.Save(db, dir), "AgkSEst", "")
        ' 2D area of the 100 x 100 surface, its 121 points and 200 triangles
        Assert.Contains("MESSAGE @cmd_string78: @cmd_string6510000@cmd_string66", output)
        Assert.Contains("@cmd_string76121", output)
        Assert.Contains("@cmd_string77200", output)
    End Sub

    <Fact>
    Public Sub Smoothing_AddsInterpolatedPointsInsideTheSurface()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim d = Acad.Save(db, dir)
        ' random (20 points), triangle centroids, grid (spacing 25), triangle edges, kriging (100 random points)
        Dim output = Acad.Run(dir, d, "AgkSmRnd AgkSmCnt AgkSmGrd AgkSmEdg Krig", "20" & vbLf & "25" & vbLf)
        Assert.Contains("@cmd_string2520" & vbLf & "@cmd_string26 20", output)
        ' one point per triangle of the 141 points: 2 * 141 - 2 - 40 on the hull
        Assert.Contains("@cmd_string26 240", output)
        Dim s = Acad.Surface(Acad.Load(dir))
        Dim g = s.GetGeneralProperties()
        Assert.True(g.NumberOfPoints > 121 + 20 + 240 + 100)
        ' the new points are interpolated: the elevation range stays that of the source points
        Assert.InRange(g.MinimumElevation, 97.0, 98.0)
        Assert.InRange(g.MaximumElevation, 110.0, 111.0)
        Assert.Equal(100.0, g.MaximumCoordinateX - g.MinimumCoordinateX, 6)
    End Sub

    <Fact>
    Public Sub MaxTriangleLength_AndSimplify()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Acad.Tin(db, "SECOND")
        Dim d = Acad.Save(db, dir)
        ' AgkAcAg removes 25 % of the points of the first surface and shows its triangles
        Acad.Run(dir, d, "AgkAcAg AgkTri AgkTri", "")
        Dim back = Acad.Load(dir)
        Dim first = Acad.Surface(back)
        Assert.Equal(121 - 30, first.GetGeneralProperties().NumberOfPoints)
        Assert.Equal(121, Acad.Surface(back, "SECOND").GetGeneralProperties().NumberOfPoints)
        Dim st = Acad.Style(first)
        Assert.True(st.GetDisplayStylePlan(SurfaceDisplayStyleType.Watersheds).Visible)
        ' AgkTri shows plan and model triangles (AgkAcAg hid the model ones), then hides the plan ones
        Assert.False(st.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible)
        ' a 12 m limit on every surface: the 10 m grid's diagonals (14.1 m) go, and with them every triangle of the second
        Acad.Run(dir, d, "AgkMxTri", "12" & vbLf)
        back = Acad.Load(dir)
        For Each s In Acad.All(Of TinSurface)(back)
            Assert.True(s.BuildOptions.UseMaximumTriangleLength)
            Assert.Equal(12.0, s.BuildOptions.MaximumTriangleLength)
        Next
        Assert.Equal(0, Acad.Surface(back, "SECOND").GetTinProperties().NumberOfTriangles)
        Acad.Run(dir, d, "AgkMxTri", "15" & vbLf)
        Assert.Equal(200, Acad.Surface(Acad.Load(dir), "SECOND").GetTinProperties().NumberOfTriangles)
    End Sub

    <Fact>
    Public Sub ElevationRegions_AgkElv_EvenBandsFromMinToMax()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim d = Acad.Save(db, dir)
        Acad.Run(dir, d, "AgkElv LEGT", "5" & vbLf & Acad.Surface(db).Handle.ToString() & vbLf)
        Dim s = Acad.Surface(Acad.Load(dir))
        Dim g = s.GetGeneralProperties()
        Dim bands = s.Analysis.GetElevationData()
        Assert.Equal(5, bands.Length)
        Assert.Equal(g.MinimumElevation, bands(0).MinimumElevation, 6)
        Assert.Equal(g.MaximumElevation, bands(4).MaximumElevation, 6)
        Assert.Equal(bands(0).MaximumElevation, bands(1).MinimumElevation, 6)
        Assert.Equal(New Short() {150, 152, 154, 156, 158}, bands.Select(Function(b) b.Scheme.ColorIndex).ToArray())
        Assert.True(Acad.Style(s).GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible)
        ' LEGT lists the bands with their share of the vertices
        Dim leg = File.ReadAllLines(Path.Combine(dir, "c:/teltano/agrocad/data/legtema.txt"))
        Assert.Equal("EG", leg(0).TrimStart(ChrW(&HFEFF)))
        Assert.Equal(6, leg.Length)
    End Sub

    <Fact>
    Public Sub SlopeRegions_AgkMec_AgkQSlo()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim d = Acad.Save(db, dir)
        ' machinery limit 12 %: green below, red above
        Acad.Run(dir, d, "AgkMec", "12" & vbLf)
        Dim bands = Acad.Surface(Acad.Load(dir)).Analysis.GetSlopeData()
        Assert.Equal(2, bands.Length)
        Assert.Equal(0.12, bands(0).MaximumSlope, 6)
        Assert.Equal(0.12, bands(1).MinimumSlope, 6)
        Assert.Equal(3, bands(0).Scheme.ColorIndex)
        Assert.Equal(1, bands(1).Scheme.ColorIndex)
        ' 4 even bands up to twice the mean, plus one up to the maximum
        Acad.Run(dir, d, "AgkQSlo", "4" & vbLf)
        Dim s = Acad.Surface(Acad.Load(dir))
        bands = s.Analysis.GetSlopeData()
        Assert.Equal(5, bands.Length)
        Assert.Equal(s.GetTerrainProperties().MaximumGradeOrSlope, bands(4).MaximumSlope, 6)
        Assert.True(Acad.Style(s).GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible)
        ' Enter: the bands of DEFAULT_SLOPES.TXT (breakpoints %, colours), widened to the surface's range
        File.WriteAllLines(Path.Combine(dir, "c:/teltano/agrocad/config/DEFAULT_SLOPES.TXT"), {"5,10,20", "3,2,1,5"})
        Acad.Run(dir, d, "AgkQSlo", vbLf)
        bands = Acad.Surface(Acad.Load(dir)).Analysis.GetSlopeData()
        Assert.Equal(4, bands.Length)
        Assert.Equal(0.05, bands(1).MinimumSlope, 6)
        Assert.Equal(0.2, bands(2).MaximumSlope, 6)
        Assert.Equal(New Short() {3, 2, 1, 5}, bands.Select(Function(b) b.Scheme.ColorIndex).ToArray())
    End Sub

    <Fact>
    Public Sub ThematicTin_AgkTema_FromInfoTmk()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim lines As New List(Of String)
        For i = 0 To 9
            For j = 0 To 9
                lines.Add((3000 + i * 10) & ";" & (3000 + j * 10) & ";" & (20 + i))
            Next
        Next
        File.WriteAllLines(Path.Combine(dir, "c:/teltano/agrocad/data/info.tmk"), lines)
        Acad.Run(dir, Acad.Save(db, dir), "AgkTema", "")
        Dim t = Acad.Surface(Acad.Load(dir), "Temático")
        Assert.Equal(100, t.GetGeneralProperties().NumberOfPoints)
        ' sqrt(100) = 10 bands from 20 to 29
        Dim bands = t.Analysis.GetElevationData()
        Assert.Equal(10, bands.Length)
        Assert.Equal(20.0, bands(0).MinimumElevation, 6)
        Assert.Equal(29.0, bands(9).MaximumElevation, 6)
    End Sub
End Class
