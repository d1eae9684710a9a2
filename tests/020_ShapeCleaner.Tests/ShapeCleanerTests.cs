using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using DotSpatial.Data;
using DotSpatial.Projections;
using DotSpatial.Topology;
using Xunit;

namespace ShapeCleaner.Tests
{
    // Choose a shapefile (fields listed, 2D offered for Z data); read the range of a numeric
    // field; process: duplicates (same first vertex, nothing of one outside the other) are removed,
    // keeping the highest value in range, values out of range go to a file of their own, the projection is
    // kept (WGS 84 when the input has none), and "2D" drops the heights.
    public class ShapeCleanerTests : IDisposable
    {
        readonly string work = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

        public ShapeCleanerTests()
        {
            Directory.CreateDirectory(Path.Combine(work, "C:", "Teltano", "AgroCAD", "Config"));
            Directory.CreateDirectory(Path.Combine(work, "C:", "Teltano", "AgroCAD", "Interface", "Languages"));
            File.WriteAllText(Path.Combine(work, "C:", "Teltano", "AgroCAD", "Config", "LANGUAGE.txt"), "pt-BR");
            File.WriteAllLines(Path.Combine(work, "C:", "Teltano", "AgroCAD", "Interface", "Languages", "pt-BR.txt"), new[]
            {
                "@SHP_CLEAN_Limpo=limpo", "@SHP_CLEAN_sufixo_dentro=dentro", "@SHP_CLEAN_sufixo_fora=fora",
                "@SHP_CLEAN_sufixo_duplicados=duplicados", "@SHP_CLEAN_status_Finalizado=Finalizado", "@SHP_CLEAN_status_De=de",
            });
        }

        public void Dispose() => Directory.Delete(work, true);

        string Points(string name, bool prj)
        {
            var fs = new FeatureSet(FeatureType.Point) { CoordinateType = CoordinateType.Z };
            fs.DataTable.Columns.Add("V", typeof(double));
            fs.DataTable.Columns.Add("NOME", typeof(string));
            foreach (var (x, y, v, n) in new[] { (0.0, 0.0, 5.0, "a"), (0.0, 0.0, 7.0, "b"), (1.0, 1.0, 3.0, "c"), (2.0, 2.0, 50.0, "d"), (3.0, 3.0, 4.0, "e") })
            {
                IFeature f = fs.AddFeature(new Point(x, y, 100));
                f.DataRow["V"] = v;
                f.DataRow["NOME"] = n;
            }
            if (prj) fs.Projection = ProjectionInfo.FromEpsgCode(31983);
            string path = Path.Combine(work, name + ".shp");
            fs.SaveAs(path, true);
            return path;
        }

        string Run(Dictionary<string, string> env)
        {
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "020_ShapeCleaner.Tests.exe") + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                WorkingDirectory = work,
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            foreach (var pair in env) start.EnvironmentVariables[pair.Key] = pair.Value;
            using (Process p = Process.Start(start))
            {
                string output = p.StandardOutput.ReadToEnd();
                Assert.True(p.WaitForExit(120000), "ShapeCleaner did not end");
                return output;
            }
        }

        static string[] Names(IFeatureSet fs) => fs.Features.Select(f => (string)f.DataRow["NOME"]).ToArray();

        [Fact]
        public void ChoosingAShapefileListsItsFieldsAndReadingGivesTheRange()
        {
            string output = Run(new Dictionary<string, string> { ["SC_SHP"] = Points("pts", true), ["SC_FIELD"] = "V", ["SC_READ"] = "1", ["SC_FILTER"] = "0" });

            Assert.Contains("FIELDS V+,NOME+", output);
            Assert.Contains("2D True", output);
            Assert.Contains("RANGE 3 50 True", output);
        }

        [Fact]
        public void DuplicatesKeepTheHighestValueAndValuesOutOfRangeGoApart()
        {
            string shp = Points("pts", true);

            string output = Run(new Dictionary<string, string> { ["SC_SHP"] = shp, ["SC_FIELD"] = "V", ["SC_READ"] = "1", ["SC_MIN"] = "0", ["SC_MAX"] = "10" });

            Assert.Contains("STATUS Finalizado: 1 de 5", output);
            IFeatureSet inside = FeatureSet.Open(Path.Combine(work, "pts_dentro[0-10].shp"));
            Assert.Equal(new[] { "b", "c", "e" }, Names(inside));
            Assert.Equal(7.0, inside.Features[0].DataRow["V"]);
            Assert.Equal(CoordinateType.Z, inside.CoordinateType);
            Assert.Equal(100.0, inside.Features[0].Coordinates[0].Z);
            Assert.Equal("SIRGAS_2000_UTM_Zone_23S", inside.Projection.Name);
            IFeatureSet outside = FeatureSet.Open(Path.Combine(work, "pts_fora[0-10].shp"));
            Assert.Equal(new[] { "d" }, Names(outside));
            Assert.Equal(2.0, outside.Features[0].Coordinates[0].X);
        }

        [Fact]
        public void EmptyValuesCountAsZeroWhileFiltering()
        {
            var fs = new FeatureSet(FeatureType.Point);
            fs.DataTable.Columns.Add("V", typeof(double));
            fs.DataTable.Columns.Add("NOME", typeof(string));
            // "a" has a copy with no value; "b" stands alone with no value.
            foreach (var (x, v, n) in new[] { (0.0, (object)5.0, "a"), (0.0, DBNull.Value, "a2"), (1.0, DBNull.Value, "b"), (2.0, 50.0, "c") })
            {
                IFeature f = fs.AddFeature(new Point(x, x));
                f.DataRow["V"] = v;
                f.DataRow["NOME"] = n;
            }
            string shp = Path.Combine(work, "vazios.shp");
            fs.SaveAs(shp, true);

            string output = Run(new Dictionary<string, string> { ["SC_SHP"] = shp, ["SC_FIELD"] = "V", ["SC_READ"] = "1", ["SC_MIN"] = "0", ["SC_MAX"] = "10" });

            Assert.DoesNotContain("ERROR", output);
            Assert.Equal(new[] { "a", "b" }, Names(FeatureSet.Open(Path.Combine(work, "vazios_dentro[0-10].shp"))));
            Assert.Equal(new[] { "c" }, Names(FeatureSet.Open(Path.Combine(work, "vazios_fora[0-10].shp"))));
        }

        [Fact]
        public void CleanIn2DWithoutProjectionKeepsTheFirstOfEachDuplicateAndIsSavedAsWgs84()
        {
            string shp = Points("semprj", false);

            string output = Run(new Dictionary<string, string> { ["SC_SHP"] = shp, ["SC_FIELD"] = "NOME", ["SC_2D"] = "1" });

            Assert.Contains("STATUS Finalizado: 0 de 5", output);
            IFeatureSet clean = FeatureSet.Open(Path.Combine(work, "semprj_limpo.shp"));
            Assert.Equal(new[] { "a", "c", "d", "e" }, Names(clean));
            Assert.Equal(CoordinateType.Regular, clean.CoordinateType);
            Assert.True(double.IsNaN(clean.Features[0].Coordinates[0].Z));
            Assert.Equal("GCS_WGS_1984", clean.Projection.Name);
            Assert.True(clean.Projection.IsLatLon);
        }

        [Fact]
        public void AFileOfThousandsOfPointsIsProcessedToTheEnd()
        {
            var fs = new FeatureSet(FeatureType.Point);
            fs.DataTable.Columns.Add("NOME", typeof(string));
            for (int i = 0; i < 3000; i++) fs.AddFeature(new Point(i % 60, i / 60)).DataRow["NOME"] = "p" + i;
            for (int i = 0; i < 10; i++) fs.AddFeature(new Point(i, 0)).DataRow["NOME"] = "copy" + i;
            string shp = Path.Combine(work, "muitos.shp");
            fs.SaveAs(shp, true);

            string output = Run(new Dictionary<string, string> { ["SC_SHP"] = shp, ["SC_FIELD"] = "NOME" });

            Assert.Contains("STATUS Finalizado", output);
            IFeatureSet clean = FeatureSet.Open(Path.Combine(work, "muitos_limpo.shp"));
            Assert.Equal(3000, clean.Features.Count);
            Assert.DoesNotContain(Names(clean), n => n.StartsWith("copy"));
        }

        [Fact]
        public void CopiesOfAPolygonAreRemovedAndHolesKept()
        {
            var fs = new FeatureSet(FeatureType.Polygon);
            fs.DataTable.Columns.Add("NOME", typeof(string));
            Coordinate[] Square(double x, double y, double s) => new[] { new Coordinate(x, y), new Coordinate(x, y + s), new Coordinate(x + s, y + s), new Coordinate(x + s, y), new Coordinate(x, y) };
            var holed = new Polygon(new LinearRing(Square(0, 0, 10)), new[] { new LinearRing(Enumerable.Reverse(Square(4, 4, 2))) });
            fs.AddFeature(holed).DataRow["NOME"] = "a";
            fs.AddFeature(new Polygon(new LinearRing(Square(0, 0, 10)), new[] { new LinearRing(Enumerable.Reverse(Square(4, 4, 2))) })).DataRow["NOME"] = "copy";
            // Same first vertex but larger: not a copy.
            fs.AddFeature(new Polygon(Square(0, 0, 20))).DataRow["NOME"] = "larger";
            string shp = Path.Combine(work, "talhoes.shp");
            fs.SaveAs(shp, true);

            Run(new Dictionary<string, string> { ["SC_SHP"] = shp, ["SC_FIELD"] = "NOME" });

            IFeatureSet clean = FeatureSet.Open(Path.Combine(work, "talhoes_limpo.shp"));
            Assert.Equal(new[] { "a", "larger" }, Names(clean));
            var kept = (Polygon)clean.Features[0].BasicGeometry;
            Assert.Equal(1, kept.NumHoles);
            Assert.Equal(5, kept.Holes[0].Coordinates.Count);
            Assert.Equal(4.0, kept.Holes[0].Coordinates.Min(c => c.X));
            Assert.Equal(6.0, kept.Holes[0].Coordinates.Max(c => c.Y));
        }

        [Fact]
        public void TheHighestCopyIsKeptWhenALargerShapeSharesTheFirstVertex()
        {
            var fs = new FeatureSet(FeatureType.Polygon);
            fs.DataTable.Columns.Add("V", typeof(double));
            fs.DataTable.Columns.Add("NOME", typeof(string));
            Coordinate[] Square(double s) => new[] { new Coordinate(0, 0), new Coordinate(0, s), new Coordinate(s, s), new Coordinate(s, 0), new Coordinate(0, 0) };
            foreach (var (size, v, n) in new[] { (10.0, 5.0, "a"), (20.0, 9.0, "larger"), (10.0, 7.0, "copy") })
            {
                IFeature f = fs.AddFeature(new Polygon(Square(size)));
                f.DataRow["V"] = v;
                f.DataRow["NOME"] = n;
            }
            string shp = Path.Combine(work, "copias.shp");
            fs.SaveAs(shp, true);

            Run(new Dictionary<string, string> { ["SC_SHP"] = shp, ["SC_FIELD"] = "V" });

            IFeatureSet clean = FeatureSet.Open(Path.Combine(work, "copias_limpo.shp"));
            Assert.Equal(new[] { "copy", "larger" }, Names(clean));
            Assert.Equal(10.0, clean.Features[0].Coordinates.Max(c => c.X));
        }
    }
}
