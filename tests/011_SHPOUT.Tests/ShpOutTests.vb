Imports System.Diagnostics
Imports System.IO
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports Xunit

' Without an argument: trf-data.xml becomes agkpts/agklns/agkpls.shp.
' With a shapefile argument: its schema and features are appended to trf-data.xyz as CAD commands.
Public Class ShpOutTests

    Private Shared Function Dados(work As String) As String
        Dim d As String = Path.Combine(work, "c:", "teltano", "jalvavik", "dados")
        Directory.CreateDirectory(d)
        Return d
    End Function

    ' Runs SHPOUT.exe (in the user's pt-BR culture) with an optional argument.
    Private Shared Sub RunShpOut(work As String, Optional arg As String = Nothing)
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SHPOUT.exe") & """" & If(arg Is Nothing, "", " """ & arg & """"))
        start.WorkingDirectory = work
        start.UseShellExecute = False
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("LANG") = "pt_BR.UTF-8"
        Using p As Process = Process.Start(start)
            If Not p.WaitForExit(60000) Then
                p.Kill()
                Throw New TimeoutException("SHPOUT did not end")
            End If
        End Using
    End Sub

    <Fact>
    Public Sub XmlBecomesPointLineAndPolygonShapefiles()
        Dim work As String = NewScratch()
        Dim d = Dados(work)
        File.WriteAllText(Path.Combine(d, "trf-data.xml"),
            "<DADOS><PONTOS><P>10.5,20.25</P><P>11,21</P></PONTOS>" &
            "<LINHAS><L>0,0 10,0  10,10</L></LINHAS>" &
            "<POLIGONOS><G>0,0 0,10 10,10 10,0</G><G>20,20 20,30 30,30 20,20</G></POLIGONOS></DADOS>")

        RunShpOut(work)

        Dim pts = FeatureSet.Open(Path.Combine(d, "agkpts.shp"))
        Assert.Equal(FeatureType.Point, pts.FeatureType)
        Assert.Equal(2, pts.Features.Count)
        Assert.Equal(10.5, pts.Features(0).Coordinates(0).X, 9)
        Assert.Equal(20.25, pts.Features(0).Coordinates(0).Y, 9)

        Dim lns = FeatureSet.Open(Path.Combine(d, "agklns.shp"))
        Assert.Equal(FeatureType.Line, lns.FeatureType)
        Assert.Equal(1, lns.Features.Count)
        ' The double space leaves an empty piece, which is skipped.
        Assert.Equal(3, lns.Features(0).Coordinates.Count)

        Dim pls = FeatureSet.Open(Path.Combine(d, "agkpls.shp"))
        Assert.Equal(FeatureType.Polygon, pls.FeatureType)
        Assert.Equal(2, pls.Features.Count)
        ' The open ring of the first polygon is closed; the closed second one keeps its 4 vertices.
        Dim ring = pls.Features(0).Coordinates
        Assert.Equal(5, ring.Count)
        Assert.Equal(ring(0).X, ring(4).X)
        Assert.Equal(ring(0).Y, ring(4).Y)
        Assert.Equal(4, pls.Features(1).Coordinates.Count)
        ' The features read back are the ones written: a 10 x 10 square with its vertices in place.
        Assert.Equal(0.0, ring.Min(Function(c) c.X))
        Assert.Equal(10.0, ring.Max(Function(c) c.Y))
    End Sub

    <Fact>
    Public Sub ShapefileIsWrittenAsCadCommandsWithItsAttributes()
        Dim work As String = NewScratch()
        Dim d = Dados(work)
        Dim fs As New FeatureSet(FeatureType.Polygon)
        fs.DataTable.Columns.Add("NOME", GetType(String))
        fs.DataTable.Columns.Add("DOSE", GetType(Double))
        Dim f = fs.AddFeature(New Polygon(New List(Of Coordinate) From {New Coordinate(0, 0), New Coordinate(0, 2.5), New Coordinate(4, 2.5), New Coordinate(0, 0)}))
        f.DataRow("NOME") = "T1"
        f.DataRow("DOSE") = 1.5
        Dim shp As String = Path.Combine(work, "talhoes.shp")
        fs.SaveAs(shp, True)

        RunShpOut(work, shp)
        RunShpOut(work, shp)

        Dim text As String = File.ReadAllText(Path.Combine(d, "trf-data.xyz")).Replace(ChrW(&HFEFF), "")
        Dim schema As String = "(cria_tab_shapefile  ""AGKAPDATA"" ""Dados de Campo"" (list (list ""NOME"" ""System.String"")(list ""DOSE"" ""System.Double"")))"
        ' Shapes are written closed, clockwise, as a shapefile holds them; numbers with a '.'.
        Dim shape As String = "(faz_poly_dt (list(list 0 0)(list 0 2.5)(list 4 2.5)(list 0 0)) ""0"" 0 (list (list ""NOME"" ""T1"")(list ""DOSE"" ""1,5"")))"
        ' Each run appends the schema line and then the features (with no line break after them).
        Assert.Equal(schema & vbCrLf & shape & schema & vbCrLf & shape, text.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
    End Sub
End Class
