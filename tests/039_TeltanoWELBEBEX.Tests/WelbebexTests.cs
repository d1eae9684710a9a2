/*
 * Tests WELBEBEX_IMPORT.WelbebexFix, which copies a shapefile into a destination folder, and
 * WELBEBEX_EXPORT.ExportWELBEBEX, which writes a Field as shapefiles. Each test instance gets its
 * own temp folder, made in the constructor and deleted in Dispose. LineShapefile writes the source
 * with DotSpatial, and the outputs are read back with the NetTopologySuite Esri reader. Until
 * Licensed sets authorized by reflection, both operations return false with an "Invalid License"
 * exception.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using DotSpatial.Data;
using DotSpatial.Topology;
using Teltano.FieldData;
using Teltano.WELBEBEX;
using Xunit;
using EsriShapefile = NetTopologySuite.IO.Esri.Shapefile;
using FPoint = Teltano.FieldData.Point;

namespace WelbebexTests
{
    /// <summary>WelbebexFix copies a display's shapefile to the destination under a free name; WELBEBEX_EXPORT writes a field.</summary>
    public class WelbebexTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "welbebex_" + Path.GetRandomFileName());
        public WelbebexTests() { Directory.CreateDirectory(dir); }
        /// <summary>
        /// Errors during deletion are swallowed, so a file still held open cannot fail a finished
        /// test.
        /// </summary>
        public void Dispose() { try { Directory.Delete(dir, true); } catch { } }

        /// <summary>
        /// A closed square ring of five points whose last point repeats the first. Its area is d*d,
        /// so d = 0.01 gives the 0.0001 checked below.
        /// </summary>
        static List<FPoint> Square(double x, double y, double d) =>
            new List<FPoint> { new FPoint(x, y), new FPoint(x + d, y), new FPoint(x + d, y + d), new FPoint(x, y + d), new FPoint(x, y) };

        // Tests begin behind WELBEBEX-IMP / WELBEBEX-EXP: the object's own cached result is set.
        static T Licensed<T>(T o)
        {
            // T is the static type of the argument, so callers pass the concrete class. If T has
            // no authorized property, GetProperty returns null and this line throws.
            typeof(T).GetProperty("authorized").SetValue(o, true);
            return o;
        }

        string LineShapefile()
        {
            var fs = new FeatureSet(FeatureType.Line);
            fs.DataTable.Columns.Add(new DataColumn("NOME", typeof(string)));
            // AddFeature returns the new feature, whose DataRow takes the NOME value.
            fs.AddFeature(new LineString(new[] { new Coordinate(-47, -22), new Coordinate(-46.99, -22) })).DataRow["NOME"] = "Linha 1";
            fs.AddFeature(new LineString(new[] { new Coordinate(-47, -21.99), new Coordinate(-46.99, -21.99), new Coordinate(-46.98, -21.985) })).DataRow["NOME"] = "Linha 2";
            string src = Path.Combine(dir, "src", "Linhas.shp");
            Directory.CreateDirectory(Path.GetDirectoryName(src));
            fs.SaveAs(src, true);
            return src;
        }

        [Fact]
        public void UnlicensedFixIsRefused()
        {
            string src = LineShapefile();
            var imp = new WELBEBEX_IMPORT("LICENSE_SECRET", Path.Combine(dir, "out"));
            Assert.False(imp.WelbebexFix(src));
            // Even when refused, _fileConverted is set to the source path.
            Assert.Equal(src, imp._fileConverted);
            Assert.StartsWith("Invalid License", imp._exception.Message);
        }

        [Fact]
        public void FixWritesUnderAFreeName()
        {
            string src = LineShapefile();
            string dest = Path.Combine(dir, "out");
            Directory.CreateDirectory(dest);
            var imp = Licensed(new WELBEBEX_IMPORT("LICENSE_SECRET", dest));
            Assert.True(imp.WelbebexFix(src), imp._exception?.ToString());
            Assert.Equal(Path.Combine(dest, "Linhas.shp"), imp._fileConverted);
            // Linhas.shp already exists from the first call, so the same source is now written as
            // Linhas1.shp.
            Assert.True(imp.WelbebexFix(src));
            Assert.Equal(Path.Combine(dest, "Linhas1.shp"), imp._fileConverted);

            var lines = EsriShapefile.ReadAllFeatures(imp._fileConverted);
            Assert.Equal(new[] { "Linha 1", "Linha 2" }, lines.Select(l => (string)l.Attributes["NOME"]));
            Assert.Equal(3, lines[1].Geometry.NumPoints);
            // The 9 is the number of decimal places compared.
            Assert.Equal(-46.98, lines[1].Geometry.Coordinates[2].X, 9);
        }

        [Fact]
        public void FieldIsExportedAsBoundariesAndLines()
        {
            var exp = new WELBEBEX_EXPORT("LICENSE_SECRET", dir);
            var field = new Field
            {
                ClientName = "Cliente", FarmName = "Fazenda", FieldName = "Talhao 1",
                Boundaries = new List<Boundary>
                {
                    new Boundary { Type = Boundary.BoundaryType.External, Name = "Borda", Points = Square(-47.0, -22.0, 0.01) },
                    new Boundary { Type = Boundary.BoundaryType.Internal, Name = "Lago", Points = Square(-46.996, -21.996, 0.002) },
                },
                ABLines = new List<ABLine> { new ABLine { Name = "AB 1", A = new FPoint(-47.0, -22.0), B = new FPoint(-46.99, -22.0) } },
                ABCurves = new List<ABCurve> { new ABCurve { Name = "Curva", Points = Enumerable.Range(0, 5).Select(i => new FPoint(-47.0 + i * 0.001, -21.998 + i * i * 0.0001)).ToList() } },
                Adaptives = new List<AdaptiveCurve> { new AdaptiveCurve { Name = "Multi", Group = "01", Points = new List<FPoint> { new FPoint(-47.0, -21.997), new FPoint(-46.99, -21.997) } } },
            };
            // Before Licensed, the export is refused and nothing is checked on disk.
            Assert.False(exp.ExportWELBEBEX(field));
            Assert.StartsWith("Invalid License", exp._exception.Message);

            Licensed(exp);
            Assert.True(exp.ExportWELBEBEX(field), exp._exception?.ToString());
            // The output folder is named client, farm and field joined by hyphens, with spaces
            // kept.
            string folder = Path.Combine(dir, "Cliente-Fazenda-Talhao 1");
            var bnds = EsriShapefile.ReadAllFeatures(Path.Combine(folder, "Boundaries.shp"));
            // Both boundaries go into one file, in list order, each carrying NAME and TYPE.
            Assert.Equal(new[] { "Borda|External", "Lago|Internal" }, bnds.Select(b => b.Attributes["NAME"] + "|" + b.Attributes["TYPE"]));
            Assert.Equal(0.0001, bnds[0].Geometry.Area, 9);
            var lines = EsriShapefile.ReadAllFeatures(Path.Combine(folder, "Lines.shp"));
            // AB lines, AB curves and adaptive curves share Lines.shp. GROUP is empty for the
            // first two kinds.
            Assert.Equal(new[] { "AB 1|ABLine|", "Curva|ABCurve|", "Multi|Adaptive|01" },
                lines.Select(l => l.Attributes["NAME"] + "|" + l.Attributes["TYPE"] + "|" + l.Attributes["GROUP"]));
            Assert.Equal(5, lines[1].Geometry.NumPoints);
            Assert.Contains("WGS_1984", File.ReadAllText(Path.Combine(folder, "Lines.prj")));
        }
    }
}
