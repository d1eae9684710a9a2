Imports System.IO
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports Xunit

' A CSV of points (columns named in impar.txt) becomes the point shapefile transferpts.shp, each
' CSV column a text field. The program parses numbers in the user's comma-decimal culture (pt-BR).
Public Class CsvTests

    Private Shared ReadOnly PtBr As New Dictionary(Of String, String) From {{"LANG", "pt_BR.UTF-8"}}

    Private Shared Function Prepare(lines() As String) As String
        Dim work As String = NewScratch()
        Dim dados As String = Path.Combine(work, "c:", "teltano", "jalvavik", "dados")
        Directory.CreateDirectory(dados)
        File.WriteAllLines(Path.Combine(dados, "impar.txt"), {"1", "0", "2", "pontos.csv"})
        File.WriteAllLines(Path.Combine(work, "pontos.csv"), lines)
        Return work
    End Function

    Private Shared Function Output(work As String) As IFeatureSet
        Return FeatureSet.Open(Path.Combine(work, "c:", "teltano", "jalvavik", "dados", "transferpts.shp"))
    End Function

    <Fact>
    Public Sub CsvRowsBecomePointsWithTheirColumnsAsFields()
        Dim work = Prepare({"Lat,Long,Cota,Nome", "-23.25,-46.5,700.5,P1", "-23.35,-46.6,710,P2"})

        Run("CSV.exe", work, PtBr)

        Dim fs = Output(work)
        Assert.Equal(FeatureType.Point, fs.FeatureType)
        Assert.Equal(2, fs.Features.Count)
        ' X from column 1 (Long), Y from column 0 (Lat); the set is 2D, so the height is not kept.
        Assert.Equal(-46.5, fs.Features(0).Coordinates(0).X, 9)
        Assert.Equal(-23.25, fs.Features(0).Coordinates(0).Y, 9)
        Assert.Equal(-46.6, fs.Features(1).Coordinates(0).X, 9)
        Assert.Equal(CoordinateType.Regular, fs.CoordinateType)
        ' Field names: letters and digits of the header, plus the column index.
        Assert.Equal({"Lat0", "Long1", "Cota2", "Nome3"}, fs.GetColumns().Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal(GetType(String), fs.GetColumn("Cota2").DataType)
        Assert.Equal("700.5", fs.Features(0).DataRow("Cota2"))
        Assert.Equal("P2", fs.Features(1).DataRow("Nome3"))
    End Sub

    <Fact>
    Public Sub LongHeadersAreCutAndKeepTheirIndex()
        Dim work = Prepare({"Latitude,Longitude,Elevation", "-23.25,-46.5,700"})

        Run("CSV.exe", work, PtBr)

        ' Over 8 characters: the first 8, the index, and the index again (e.g. "Longitud11").
        Assert.Equal({"Latitude0", "Longitud11", "Elevatio22"}, Output(work).GetColumns().Select(Function(c) c.ColumnName).ToArray())
    End Sub

    <Fact>
    Public Sub RowsThatDoNotParseAreSkippedAndTheOthersKeepTheirValues()
        Dim work = Prepare({"Lat,Long,Cota,Nome", "-23.25,-46.5,700,A", "x,y,z,B", "-23.45,-46.7,720,C"})

        Run("CSV.exe", work, PtBr)

        Dim fs = Output(work)
        Assert.Equal(2, fs.Features.Count)
        Assert.Equal("C", fs.Features(1).DataRow("Nome3"))
        Assert.Equal(-46.7, fs.Features(1).Coordinates(0).X, 9)
    End Sub

    <Fact>
    Public Sub ValuesStayInTheirColumnsPastASkippedHeaderAndAShortRow()
        Dim work = Prepare({"Lat,Long,Cota,#,Nome", "-23.25,-46.5,700,x,P1", "-23.35,-46.6,710", "-23.45,-46.7,720,y,P3"})

        Run("CSV.exe", work, PtBr)

        Dim fs = Output(work)
        Assert.Equal("P1", fs.Features(0).DataRow("Nome4"))
        Assert.Equal("710", fs.Features(1).DataRow("Cota2"))
        Assert.Equal("P3", fs.Features(2).DataRow("Nome4"))
    End Sub
End Class
