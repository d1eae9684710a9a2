Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices
Imports Xunit

' Drainage traces (DRENAGEM dialog and its commands) and rain run-off.
Public Class DrainageTests
    Const Simular As String = "DMIN=1;DMAX=10;PASSO=2;!SIMULAR"

    Private Shared Function Elevations(s As TinSurface, p As Polyline) As Double()
        Return Enumerable.Range(0, p.NumberOfVertices).Select(Function(i) s.FindElevationAtXY(p.GetPoint2dAt(i).X, p.GetPoint2dAt(i).Y)).ToArray()
    End Function

    <Fact>
    Public Sub Descarga_ClimbsWithinTheSlopeRange_AndAClosedDialogTracesNothing()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim d = Acad.Save(db, dir)
        ' the second DESCARGA's dialog is closed by its title-bar button: no point is asked, nothing is drawn
        Dim output = Acad.Run(dir, d, "DESCARGA DESCARGA", "1020,1050" & vbLf & "1030,1050" & vbLf, Simular & "|close")
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(output, "DIALOG DRENAGEM \(modal\)").Count)
        Assert.Contains("Unknown command ""1030,1050""", output)
        Dim back = Acad.Load(dir)
        Dim s = Acad.Surface(back)
        Assert.Single(Acad.All(Of DBPoint)(back))
        Dim path = Acad.All(Of Polyline)(back).Single()
        Assert.True(path.NumberOfVertices > 5)
        Dim z = Elevations(s, path)
        For i = 1 To z.Length - 1
            ' each 2 m step rises 1 % to 10 %
            Assert.InRange((z(i) - z(i - 1)) / 2 * 100, 0.99, 10.01)
        Next
    End Sub

    <Fact>
    Public Sub Desnivel_Descends_Drenag_TracesFromCentroids()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim d = Acad.Save(db, dir)
        Acad.Run(dir, d, "DESNIVEL", "1080,1050" & vbLf, Simular)
        Dim back = Acad.Load(dir)
        Dim path = Acad.All(Of Polyline)(back).Single()
        Dim z = Elevations(Acad.Surface(back), path)
        Assert.True(z.Length > 5)
        For i = 1 To z.Length - 1
            Assert.True(z(i) < z(i - 1))
        Next
        Acad.Run(dir, d, "DRENAG", "", "DMIN=0;DMAX=20;PASSO=2;!SIMULAR")
        back = Acad.Load(dir)
        Assert.True(Acad.All(Of Polyline)(back).Length > 50)
        ' each path starts at a marked point
        Assert.Equal(Acad.All(Of Polyline)(back).Length, Acad.All(Of DBPoint)(back).Length)
    End Sub

    <Fact>
    Public Sub Ndre_Apag_DrawTwoDescentsPerPick()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim d = Acad.Save(db, dir)
        ' slope, then picks until a pick falls off the surface (end of input)
        Acad.Run(dir, d, "NDRE", "-0.5" & vbLf & "1050,1050" & vbLf)
        Assert.Equal(2, Acad.All(Of Polyline)(Acad.Load(dir)).Length)
        Acad.Run(dir, d, "APAG", "-0.5" & vbLf & "1050,1050" & vbLf)
        Dim back = Acad.Load(dir)
        Dim s = Acad.Surface(back)
        Dim paths = Acad.All(Of Polyline)(back)
        Assert.Equal(4, paths.Length)
        For Each p In paths
            Dim z = Elevations(s, p)
            Assert.True(z.Last() < z.First())
        Next
    End Sub

    <Fact>
    Public Sub Rain_QCHUVA_CHUVA2_DropsRunDownhill()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim d = Acad.Save(db, dir)
        Acad.Run(dir, d, "QCHUVA", "")
        Dim back = Acad.Load(dir)
        Dim drops = Acad.All(Of Polyline3d)(back)
        Assert.Equal(200, drops.Length)
        For Each drop In drops
            Assert.True(drop.EndPoint.Z <= drop.StartPoint.Z)
        Next
        ' sinks (ends of the drops) marked by cyan points
        Dim sinks = Acad.All(Of DBPoint)(back)
        Assert.Equal(200, sinks.Length)
        Assert.All(sinks, Sub(p) Assert.Equal({0, 255, 255}, {CInt(p.Color.Red), CInt(p.Color.Green), CInt(p.Color.Blue)}))
        Assert.All(sinks, Sub(p) Assert.Contains(drops, Function(x) x.EndPoint.DistanceTo(p.Position) < 0.000001))
        Acad.Run(dir, d, "CHUVA2", "")
        back = Acad.Load(dir)
        Assert.Equal(200, Acad.All(Of Polyline)(back).Length)
    End Sub

    <Fact>
    Public Sub RainSimulation_SCHUVA_DropsRunOffClassesAndClear()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim d = Acad.Save(db, dir)
        Dim output = Acad.Run(dir, d, "K56h354", "", "chkAlaga=True;!btnEnxurrada;!btnOk")
        Assert.Contains("DIALOG SCHUVA (modeless)", output)
        Dim back = Acad.Load(dir)
        Dim lines = Acad.All(Of Polyline)(back)
        ' the drop grid, then each drop copied onto its run-off class layer (MELROVAN)
        Assert.NotEmpty(lines.Where(Function(p) p.Layer = "0"))
        Assert.NotEmpty(lines.Where(Function(p) p.Layer.StartsWith("ENXURRADA ")))
        ' the intensity presets are kept in the (Mono) registry of the user
        Assert.True(Directory.Exists(Path.Combine(dir, ".mono/registry/CurrentUser/teltano/agrocad")))
        ' Limpar removes the run-off copies
        Acad.Run(dir, d, "K56h354", "", "!btnLimpar;!btnCancel")
        Assert.Empty(Acad.All(Of Polyline)(Acad.Load(dir)).Where(Function(p) p.Layer.StartsWith("ENXURRADA ")))
    End Sub

    <Fact>
    Public Sub RainSimulation_SCHUVA_Options_AndManualGrid()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        Dim d = Acad.Save(db, dir)
        ' elevations shown (CalculateElevationRegions on the surface), flow arrows, exits, transparency theme, strong rain
        Acad.Run(dir, d, "K56h354", "", "chkElevacoes=True;chkSetaEscoa=True;chkSaida=True;chkTema=True;cbIntensidade=3;!btnOk")
        Dim back = Acad.Load(dir)
        Dim s = Acad.Surface(back)
        Assert.NotEmpty(s.Analysis.GetElevationData())
        Assert.True(Acad.Style(s).GetDisplayStylePlan(Autodesk.Civil.DatabaseServices.Styles.SurfaceDisplayStyleType.Elevations).Visible)
        Dim drops = Acad.All(Of Polyline)(back)
        Assert.True(drops.Length > 100)
        Assert.Contains(drops, Function(p) p.Transparency IsNot Nothing)
        ' "Especificar manualmente": the dialog closes and the grid spacing is asked on the command line: 20 m gives 5 x 5 drops
        Dim output = Acad.Run(dir, Acad.Save(Acad.NewDrawingWithTin(), dir, "m.dwj"), "K56h354", "20" & vbLf, "!btnEspTela")
        Assert.Contains("Grid size: 20", output)
        Assert.Equal(25, Acad.All(Of Polyline)(Acad.Load(dir, "m.dwj")).Length)
    End Sub
End Class
