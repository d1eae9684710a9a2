Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices
Imports Xunit

' The STATS grid (k357) and the TxVar rate-table dialog (AgkTxv).
Public Class DialogTests

    <Fact>
    Public Sub Stats_k357_GridOfElevationStatisticsPerPolyline()
        Dim dir = Acad.Dir()
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        ' one line along the slope (east), one across the wave (north)
        Dim east = Acad.Add(db, Acad.Poly(False, 1010, 1050, 1090, 1050)).Handle.ToString()
        Dim north = Acad.Add(db, Acad.Poly(False, 1050, 1010, 1050, 1090)).Handle.ToString()
        Dim d = Acad.Save(db, dir)
        ' The scenario prints the grid dgStats, ticks chkAmp, types 3 into txtAmp and clicks
        ' Button1, while the command line gives both handles on one line and then 10.
        Dim output = Acad.Run(dir, d, "k357", east & " " & north & vbLf & "10" & vbLf, "?dgStats;chkAmp=True;txtAmp=3;!Button1")
        Assert.Contains("DIALOG STATS (modeless)", output)
        Assert.Contains("ROWS 2", output)
        ' Each "ROW " line printed by the ?dgStats step is split into its ";" fields; the
        ' assertions below read field 0 as a count, 1 and 2 as low and high, 3 as their
        ' difference, 4 as a mean and 9 as the polyline handle.
        Dim rows = output.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("ROW ")).Select(Function(l) l.Substring(4).Split(";"c)).ToArray()
        Assert.Equal({east, north}, rows.Select(Function(r) r(9)).OrderBy(Function(h) h).ToArray())
        For Each r In rows
            Dim n = CInt(r(0)), lo = CDbl(r(1)), hi = CDbl(r(2)), amp = CDbl(r(3)), mean = CDbl(r(4))
            Assert.True(n >= 9)
            ' The amplitude must equal high minus low to one decimal place, and the mean must fall
            ' between them.
            Assert.Equal(hi - lo, amp, 1)
            Assert.InRange(mean, lo, hi)
        Next
        ' the east line climbs 8 % over 80 m: about 6.4 m
        Dim eastRow = rows.Single(Function(r) r(9) = east)
        Assert.InRange(CDbl(eastRow(3)), 5.0, 8.0)
    End Sub

    <Fact>
    Public Sub TxVar_AgkTxv_MapsTheChosenRowsToATin()
        Dim dir = Acad.Dir()
        ' The drive-letter path has no leading slash, so under Mono it is combined beneath the
        ' test directory instead of replacing it.
        Dim folder = Path.Combine(dir, "F:/CIVIL 3D/Aula 001")
        Directory.CreateDirectory(folder)
        ' Line i holds X = 2000 + 10i, Y cycling 2000, 2010, 2020 by i Mod 3, and Z = 50 + i; for
        ' example, i = 4 gives "2040,2010,54".
        File.WriteAllLines(Path.Combine(folder, "Pontos GPS II.txt"), Enumerable.Range(0, 8).Select(Function(i) (2000 + i * 10) & "," & (2000 + (i Mod 3) * 10) & "," & (50 + i)))
        Dim db = Acad.NewDrawing()
        Dim d = Acad.Save(db, dir)
        ' The scenario prints the grid, then selects rows 0 to 4 (Z 50 to 54) and clicks Button1.
        Dim output = Acad.Run(dir, d, "AgkTxv", "", "?Grid;rows=0,1,2,3,4;!Button1")
        Assert.Contains("DIALOG TxVar (modal)", output)
        ' The first file line appears as the first grid row, with its fields joined by ";".
        Assert.Contains("ROW 2000;2000;50", output)
        Dim s = Acad.Surface(Acad.Load(dir), "Levantamento")
        Assert.Equal("TERRENO", s.StyleName)
        Dim g = s.GetGeneralProperties()
        ' Five selected rows give five points, with elevations running from 50 to 54.
        Assert.Equal(5, g.NumberOfPoints)
        Assert.Equal(50.0, g.MinimumElevation)
        Assert.Equal(54.0, g.MaximumElevation)
        ' Fechar: no new surface
        Acad.Run(dir, d, "AgkTxv", "", "rows=0,1,2;!botaoFechar")
        ' Only the surface from the first run exists, so the second run added none.
        Assert.Single(Acad.All(Of TinSurface)(Acad.Load(dir)))
    End Sub
End Class
