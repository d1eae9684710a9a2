using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using DotSpatial.Data;
using DotSpatial.Topology;
using Teltano.FieldData;
using Teltano.PRIVEREX;
using Xunit;
using EsriShapefile = NetTopologySuite.IO.Esri.Shapefile;
using FPoint = Teltano.FieldData.Point;

namespace PriverexTests
{
    /// <summary>ExportPRIVEREX writes one shapefile per line, adaptive set and boundary name; PriverexFix copies a polygon shapefile.</summary>
    public class PriverexTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "priverex_" + Path.GetRandomFileName());
        public PriverexTests() { Directory.CreateDirectory(dir); }
        public void Dispose() { try { Directory.Delete(dir, true); } catch { } }

        static List<FPoint> Square(double x, double y, double d) =>
            new List<FPoint> { new FPoint(x, y), new FPoint(x + d, y), new FPoint(x + d, y + d), new FPoint(x, y + d), new FPoint(x, y) };

        // Tests begin behind PRIVEREX-EXP / PRIVEREX-IMP (and FIELDDATA, for the most common curve name): cached results set.
        static T Licensed<T>(T o)
        {
            typeof(T).GetProperty("authorized").SetValue(o, true);
            typeof(FPoint).Assembly.GetType("Teltano.FieldData.Licensing")
                .GetProperty("authorized", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, true);
            return o;
        }

        static Field MakeField() => new Field
        {
            ClientName = "Cliente", FarmName = "Fazenda Boa", FieldName = "Talhao 2",
            Boundaries = new List<Boundary>
            {
                new Boundary { Type = Boundary.BoundaryType.External, Name = "Borda", Points = Square(-47.0, -22.0, 0.01) },
                new Boundary { Type = Boundary.BoundaryType.External, Name = "Borda", Points = Square(-46.98, -22.0, 0.01) },
                new Boundary { Type = Boundary.BoundaryType.Internal, Name = "", Points = Square(-46.996, -21.996, 0.002) },
            },
            ABLines = new List<ABLine>
            {
                new ABLine { Name = "AB", A = new FPoint(-47.0, -22.0), B = new FPoint(-46.99, -22.0) },
                new ABLine { Name = "AB", A = new FPoint(-47.0, -21.999), B = new FPoint(-46.99, -21.999) },
            },
            ABCurves = new List<ABCurve> { new ABCurve { Name = "", Points = Enumerable.Range(0, 6).Select(i => new FPoint(-47.0 + i * 0.001, -21.998 + i * i * 0.0001)).ToList() } },
            Adaptives = new List<AdaptiveCurve>
            {
                new AdaptiveCurve { Name = "Plantio", Group = "01", Points = new List<FPoint> { new FPoint(-47.0, -21.997), new FPoint(-46.99, -21.997) } },
                new AdaptiveCurve { Name = "Plantio", Group = "01", Points = new List<FPoint> { new FPoint(-47.0, -21.996), new FPoint(-46.99, -21.996) } },
                new AdaptiveCurve { Name = "Plantio", Group = "02", Points = new List<FPoint> { new FPoint(-47.0, -21.995), new FPoint(-46.99, -21.995) } },
            },
        };

        [Fact]
        public void UnlicensedExportWritesNothing()
        {
            var exp = new PRIVEREX_EXPORT("LICENSE_SECRET", dir);
            Assert.False(exp.ExportPRIVEREX(MakeField()));
            Assert.StartsWith("Invalid License", exp._exception.Message);
            Assert.Empty(Directory.GetFileSystemEntries(dir));
        }

        [Fact]
        public void FieldBecomesShapefiles()
        {
            var exp = Licensed(new PRIVEREX_EXPORT("LICENSE_SECRET", dir));
            Assert.True(exp.ExportPRIVEREX(MakeField()), exp._exception?.ToString());
            string folder = Path.Combine(dir, "Dados", "Talhoes", "Fazenda Boa-Talhao 2");
            Assert.Equal(new[] { "AB 2.shp", "AB.shp", "Borda.shp", "Curva AB.shp", "Lim. Interno.shp", "Plantio.shp" },
                Directory.GetFiles(folder, "*.shp").Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal));

            var ab2 = Assert.Single(EsriShapefile.ReadAllFeatures(Path.Combine(folder, "AB 2.shp")));
            Assert.Equal("AB 2", ab2.Attributes["FID"]);
            Assert.Equal(-21.999, ab2.Geometry.Coordinates[0].Y, 9);
            Assert.Equal(6, EsriShapefile.ReadAllFeatures(Path.Combine(folder, "Curva AB.shp"))[0].Geometry.NumPoints);
            // One name over both groups: one file, a feature per pass, the second group's named with its group.
            var adaptives = EsriShapefile.ReadAllFeatures(Path.Combine(folder, "Plantio.shp"));
            Assert.Equal(new[] { "Plantio", "Plantio", "Plantio 02" }, adaptives.Select(a => (string)a.Attributes["FID"]));
            var borda = EsriShapefile.ReadAllFeatures(Path.Combine(folder, "Borda.shp"));
            Assert.Equal(2, borda.Length);
            Assert.All(borda, b => Assert.Equal(0.0001, b.Geometry.Area, 9));
            Assert.Contains("WGS_1984", File.ReadAllText(Path.Combine(folder, "Borda.prj")));
            Assert.Equal(0.002 * 0.002, EsriShapefile.ReadAllFeatures(Path.Combine(folder, "Lim. Interno.shp"))[0].Geometry.Area, 10);
        }

        [Fact]
        public void FieldWithoutBoundaryOrHeadlandListsStillExports()
        {
            var exp = Licensed(new PRIVEREX_EXPORT("LICENSE_SECRET", dir));
            var lines = MakeField();
            lines.Boundaries = null;
            Assert.True(exp.ExportPRIVEREX(lines), exp._exception?.ToString());
            var bounds = MakeField();
            bounds.FieldName = "Talhao 3";
            bounds.Headlands = null;
            // An AB curve named like the AB lines gets a file of its own.
            bounds.ABCurves[0].Name = "AB";
            Assert.True(exp.ExportPRIVEREX(bounds), exp._exception?.ToString());
            Assert.True(File.Exists(Path.Combine(dir, "Dados", "Talhoes", "Fazenda Boa-Talhao 2", "AB.shp")));
            Assert.True(File.Exists(Path.Combine(dir, "Dados", "Talhoes", "Fazenda Boa-Talhao 3", "Borda.shp")));
            Assert.Equal(2, EsriShapefile.ReadAllFeatures(Path.Combine(dir, "Dados", "Talhoes", "Fazenda Boa-Talhao 3", "AB.shp"))[0].Geometry.NumPoints);
            Assert.Equal(6, EsriShapefile.ReadAllFeatures(Path.Combine(dir, "Dados", "Talhoes", "Fazenda Boa-Talhao 3", "AB 3.shp"))[0].Geometry.NumPoints);
        }

        [Fact]
        public void FixCopiesPolygonsUnderAFreeName()
        {
            var fs = new FeatureSet(FeatureType.Polygon);
            fs.DataTable.Columns.Add(new DataColumn("TALHAO", typeof(string)));
            fs.AddFeature(new Polygon(new[] { new Coordinate(-47, -22), new Coordinate(-46.99, -22), new Coordinate(-46.99, -21.99), new Coordinate(-47, -21.99), new Coordinate(-47, -22) })).DataRow["TALHAO"] = "T1";
            string src = Path.Combine(dir, "Talhoes.shp");
            fs.SaveAs(src, true);
            string dest = Path.Combine(dir, "out");
            Directory.CreateDirectory(dest);

            var imp = new PRIVEREX_IMPORT("LICENSE_SECRET", dest);
            Assert.False(imp.PriverexFix(src));
            Licensed(imp);
            Assert.True(imp.PriverexFix(src), imp._exception?.ToString());
            Assert.True(imp.PriverexFix(src));
            Assert.Equal(Path.Combine(dest, "Talhoes1.shp"), imp._fileConverted);
            var f = Assert.Single(EsriShapefile.ReadAllFeatures(imp._fileConverted));
            Assert.Equal("T1", f.Attributes["TALHAO"]);
            Assert.Equal(0.0001, f.Geometry.Area, 9);
        }
    }
}
