Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices
Imports Xunit

' Polylines measured on the surface: slope classes, cross-slope limits, deviation bars, arrows, densify, elevation.
Public Class PolylineTests
    ' the test surface with a line climbing east across it (80 m, about 8 %) and the line's handle
    Private Shared Function Drawing(dir As String, ByRef line As String) As String
        Dim db = Acad.NewDrawing()
        Acad.Tin(db)
        line = Acad.Add(db, Acad.Poly(False, 1010, 1050, 1090, 1050)).Handle.ToString()
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable)
            bt.Add(New BlockTableRecord With {.Name = "SETA-N"})
            bt.Add(New BlockTableRecord With {.Name = "SETA-I"})
            tr.Commit()
        End Using
        Return Acad.Save(db, dir)
    End Function

    Private Shared Function Added(db As Database, line As String) As Polyline()
        Return Acad.All(Of Polyline)(db).Where(Function(p) p.Handle.ToString() <> line).ToArray()
    End Function

    <Fact>
    Public Sub SlopeClasses_CLSL_ColoursStepsAndWritesLengthsPerClass()
        Dim dir = Acad.Dir()
        Dim line As String = Nothing
        Dim d = Drawing(dir, line)
        File.WriteAllLines(Path.Combine(dir, "c:/teltano/agrocad/data/RANGES.SLO"), {"0,6,10", "3,2,1"})
        Acad.Run(dir, d, "CLSL", line & vbLf & "2" & vbLf)
        Dim pieces = Added(Acad.Load(dir), line)
        Assert.NotEmpty(pieces)
        Assert.All(pieces, Sub(p) Assert.Contains(p.ColorIndex, {1, 2, 3}))
        Dim lengths = File.ReadAllLines(Path.Combine(dir, "c:/teltano/agrocad/data/MEDIDAS_DECLIVIDADES.txt")).Select(Function(l) CDbl(l.TrimStart(ChrW(&HFEFF)))).ToArray()
        Assert.Equal(4, lengths.Length)
        Assert.InRange(lengths.Sum(), 70.0, 82.0)
        ' every step is in one of the three classes; the fourth slot is never filled
        Assert.True(lengths(0) > 0 AndAlso lengths(1) > 0 AndAlso lengths(2) > 0)
        Assert.Equal(0.0, lengths(3))
    End Sub

    <Fact>
    Public Sub SteepRuns_SLCDEC_RedOrGreen()
        Dim dir = Acad.Dir()
        Dim line As String = Nothing
        Dim d = Drawing(dir, line)
        Acad.Run(dir, d, "SLCDEC", line & vbLf & "2" & vbLf & "10" & vbLf)
        Dim pieces = Added(Acad.Load(dir), line)
        Assert.NotEmpty(pieces)
        ' the whole line is steeper than 2 %: one run longer than 10 m, drawn red
        Assert.Contains(pieces, Function(p) p.ColorIndex = 1)
    End Sub

    <Fact>
    Public Sub CrossSlope_SLAT_k9147_LLAT()
        Dim dir = Acad.Dir()
        Dim line As String = Nothing
        Dim d = Drawing(dir, line)
        File.WriteAllLines(Path.Combine(dir, "c:/teltano/agrocad/data/RANGES.SLO"), {"0,5,10", "3,2,1"})
        ' classes of the slope across the line (the wave north-south is about 20 % there), wide pieces
        Acad.Run(dir, d, "SLAT", line & vbLf & "1" & vbLf & "2" & vbLf)
        Dim pieces = Added(Acad.Load(dir), line)
        Assert.NotEmpty(pieces)
        Assert.All(pieces, Sub(p) Assert.Contains(p.ColorIndex, {1, 2, 3}))
        ' limit 4 %: red where the cross-slope is above it
        Dim before = pieces.Length
        Acad.Run(dir, d, "k9147", line & vbLf & "4" & vbLf & "1" & vbLf & "2" & vbLf)
        pieces = Added(Acad.Load(dir), line)
        Assert.True(pieces.Length > before)
        before = pieces.Length
        Acad.Run(dir, d, "LLAT", "2" & vbLf & "2" & vbLf & line & vbLf)
        pieces = Added(Acad.Load(dir), line)
        Assert.True(pieces.Length > before)
        Assert.Contains(pieces.Skip(before), Function(p) p.ColorIndex = 1)
    End Sub

    <Fact>
    Public Sub DeviationBars_DVMAX_WhereSurfaceAndLevelDiffer()
        Dim dir = Acad.Dir()
        Dim line As String = Nothing
        Dim d = Drawing(dir, line)
        ' the line as its own reference level (its elevation 0) against a surface about 100 m above: bars everywhere
        Acad.Run(dir, d, "DVMAX", line & vbLf & line & vbLf & "2" & vbLf & "10" & vbLf)
        Dim back = Acad.Load(dir)
        Dim bars = Added(back, line)
        Assert.True(bars.Length >= 2)
        Assert.All(bars, Sub(p) Assert.Contains(p.ColorIndex, {1, 4}))
    End Sub

    <Fact>
    Public Sub Arrows_SSUL_InsertUphillOrDownhillBlocks()
        Dim dir = Acad.Dir()
        Dim line As String = Nothing
        Dim d = Drawing(dir, line)
        Acad.Run(dir, d, "SSUL", line & vbLf & "10" & vbLf)
        Dim refs = Acad.All(Of BlockReference)(Acad.Load(dir))
        Assert.True(refs.Length >= 7)
        ' the line runs uphill
        Assert.Contains(refs, Function(r) r.Name = "SETA-I" OrElse r.Name = "SETA-N")
    End Sub

    <Fact>
    Public Sub Densify_WELVEDEX_AndElevation_DMPOLY_CMED_TVF()
        Dim dir = Acad.Dir()
        Dim line As String = Nothing
        Dim d = Drawing(dir, line)
        Acad.Run(dir, d, "WELVEDEX", line & vbLf & "10" & vbLf)
        Dim back = Acad.Load(dir)
        Dim p = Acad.All(Of Polyline)(back).Single()
        Assert.NotEqual(line, p.Handle.ToString())
        ' the 80 m segment gets 7 extra points... and the piece keeps its ends
        Assert.True(p.NumberOfVertices > 2)
        Assert.Equal(1010.0, p.GetPoint2dAt(0).X, 6)
        Assert.Equal(1090.0, p.GetPoint2dAt(p.NumberOfVertices - 1).X, 6)
        Dim h = p.Handle.ToString()
        Dim s = Acad.Surface(back)
        Dim mean = Enumerable.Range(0, p.NumberOfVertices).Average(Function(i) s.FindElevationAtXY(p.GetPoint2dAt(i).X, p.GetPoint2dAt(i).Y))
        ' DMPOLY: elevation = mean surface Z at the vertices; CMED writes the same to cmed.txt; TVF lists the vertices with surface Z
        Acad.Run(dir, d, "DMPOLY CMED TVF", h & vbLf & h & vbLf & h & vbLf)
        Assert.Equal(mean, Acad.All(Of Polyline)(Acad.Load(dir)).Single().Elevation, 3)
        Dim cmed = Acad.Data(dir, "cmed.txt").TrimStart(ChrW(&HFEFF)).Trim().Split(";"c)
        Assert.Equal(mean, CDbl(cmed(2)), 3)
        Dim tvf = File.ReadAllLines(Path.Combine(dir, "c:/teltano/agrocad/data/tvf.txt"))
        Assert.Equal(p.NumberOfVertices + 1, tvf.Length)
        Dim first = tvf(1).Split(";"c)
        Assert.Equal(s.FindElevationAtXY(1010, 1050), CDbl(first(2)), 3)
    End Sub
End Class
