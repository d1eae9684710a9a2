/*
 * Checks the VELBEVO exporter, which turns a field into one zip. The zip holds line, boundary,
 * hole and obstacle shapefiles, a FIELD.dbf and an .ini named after field, farm and client.
 * Authorization is static here: Licensed flips the exporter's static authorized property and a
 * non-public static flag in the field-data assembly, both by reflection. Each exporting test turns
 * them on before exporting and off at its end. Every test gets a freshly created temporary folder
 * that Dispose removes. The tests cover refusal when unlicensed, the full zip layout and
 * attributes, and fields with null boundary or headland lists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using NetTopologySuite.Geometries;
using Teltano.FieldData;
using Teltano.WELVEDEX;
using Xunit;
using EsriShapefile = NetTopologySuite.IO.Esri.Shapefile;
using FPoint = Teltano.FieldData.Point;

namespace WelvedexTests
{
    /// <summary>ExportVELBEVO zips FIXED_WAYLINES, BOUNDARY, BOUNDARY_HOLES, AREA_OBSTACLES, FIELD.dbf and the .ini.</summary>
    public class VelbevoExportTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new class instance for each test, so each test gets its own empty folder;
        /// the unlicensed test asserts that it stays empty.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "velbevo_" + Path.GetRandomFileName());
        /// <summary>
        /// Created up front so the folder can be listed even when the exporter writes nothing.
        /// </summary>
        public VelbevoExportTests() { Directory.CreateDirectory(dir); }
        public void Dispose() { try { Directory.Delete(dir, true); } catch { } }

        /// <summary>
        /// Closed five-point ring of side d and area d*d, used by the area checks below.
        /// </summary>
        static List<FPoint> Square(double x, double y, double d) =>
            new List<FPoint> { new FPoint(x, y), new FPoint(x + d, y), new FPoint(x + d, y + d), new FPoint(x, y + d), new FPoint(x, y) };

        // Tests begin behind VELBEVO-EXP (and FIELDDATA, which the curve spacing checks): their cached results are set.
        static void Licensed(bool on)
        {
            // A static property, hence the null target; the value outlives the test, so tests that
            // set it true set it false again at the end.
            typeof(VELBEVO_EXPORT).GetProperty("authorized").SetValue(null, on);
            // The type is found by name in the assembly that defines Point, and its flag is static
            // and non-public, which the binding flags must match.
            typeof(FPoint).Assembly.GetType("Teltano.FieldData.Licensing")
                .GetProperty("authorized", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, on);
        }

        [Fact]
        public void UnlicensedExportWritesNothing()
        {
            // No Licensed call, so the test expects the static flags to be off as left by the
            // other tests.
            var exp = new VELBEVO_EXPORT("LICENSE_SECRET", dir);
            var field = new Field { Boundaries = new List<Boundary> { new Boundary { Type = Boundary.BoundaryType.External, Points = Square(-47.0, -22.0, 0.01) } } };
            Assert.False(exp.ExportVELBEVO(field));
            // Refusal gives false and a message starting with Invalid License; the empty folder
            // shows that neither a zip nor a work folder was left behind.
            Assert.StartsWith("Invalid License", exp._exception.Message);
            Assert.Empty(Directory.GetFileSystemEntries(dir));
        }

        [Fact]
        public void FieldBecomesZipOfShapefilesAndIni()
        {
            var exp = new VELBEVO_EXPORT("LICENSE_SECRET", dir);
            // Constructing the exporter does not authorize it; the flag stays false until
            // Licensed(true).
            Assert.False(VELBEVO_EXPORT.authorized);
            Licensed(true);
            // Two exteriors, a passable interior (Brejo) and an impassable one (Pedra), two AB
            // lines with the same name, an unnamed ten-point curve and two adaptive passes in one
            // group.
            var field = new Field
            {
                ClientName = "Cliente Um", FarmName = "Fazenda Boa", FieldName = "Talhao 7",
                Boundaries = new List<Boundary>
                {
                    new Boundary { Type = Boundary.BoundaryType.External, Name = "Borda", Points = Square(-47.0, -22.0, 0.01) },
                    new Boundary { Type = Boundary.BoundaryType.External, Points = Square(-46.985, -22.0, 0.005) },
                    new Boundary { Type = Boundary.BoundaryType.Internal, Name = "Brejo", Passable = true, Points = Square(-46.996, -21.996, 0.002) },
                    new Boundary { Type = Boundary.BoundaryType.Internal, Name = "Pedra", Points = Square(-46.992, -21.992, 0.001) },
                },
                ABLines = new List<ABLine> { new ABLine { Name = "AB", A = new FPoint(-47.0, -22.0), B = new FPoint(-46.99, -22.0) }, new ABLine { Name = "AB", A = new FPoint(-47.0, -21.999), B = new FPoint(-46.99, -21.999) } },
                ABCurves = new List<ABCurve> { new ABCurve { Points = Enumerable.Range(0, 10).Select(i => new FPoint(-47.0 + i * 0.001, -21.998 + i * i * 0.00001)).ToList() } },
                Adaptives = new List<AdaptiveCurve>
                {
                    new AdaptiveCurve { Name = "Plantio", Group = "01", Points = Enumerable.Range(0, 50).Select(i => new FPoint(-47.0 + i * 0.0002, -21.997)).ToList() },
                    new AdaptiveCurve { Name = "Plantio", Group = "01", Points = Enumerable.Range(0, 50).Select(i => new FPoint(-47.0 + i * 0.0002, -21.9969)).ToList() },
                },
            };
            Assert.True(exp.ExportVELBEVO(field), exp._exception?.ToString());

            // Field, farm and client joined by '-' with spaces turned into '_'. The field is
            // upper-cased and the others are lower-cased after their first letter: Talhao 7
            // becomes TALHAO_7, Fazenda Boa becomes Fazenda_boa.
            string zip = Path.Combine(dir, "TALHAO_7-Fazenda_boa-Cliente_um.zip");
            Assert.True(File.Exists(zip), string.Join(", ", Directory.GetFileSystemEntries(dir)));
            Assert.Single(Directory.GetFileSystemEntries(dir)); // the work folder is gone
            string unz = Path.Combine(dir, "unz");
            ZipFile.ExtractToDirectory(zip, unz);
            var names = Directory.GetFiles(unz).Select(Path.GetFileName).OrderBy(n => n).ToList();
            // FIELD.dbf is the only table with no .shp or .shx beside it.
            Assert.Equal(new[]
            {
                "AREA_OBSTACLES.dbf", "AREA_OBSTACLES.shp", "AREA_OBSTACLES.shx",
                "BOUNDARY.dbf", "BOUNDARY.shp", "BOUNDARY.shx",
                "BOUNDARY_HOLES.dbf", "BOUNDARY_HOLES.shp", "BOUNDARY_HOLES.shx",
                "FIELD.dbf", "FIXED_WAYLINES.dbf", "FIXED_WAYLINES.shp", "FIXED_WAYLINES.shx",
                "TALHAO_7-Fazenda_boa-Cliente_um.ini",
            }, names);

            // ini[1] is not checked; the NAME line is the zip name with spaces in place of
            // underscores.
            var ini = File.ReadAllLines(Path.Combine(unz, "TALHAO_7-Fazenda_boa-Cliente_um.ini"));
            Assert.Equal("[General]", ini[0]);
            Assert.Equal("NAME=TALHAO 7-Fazenda boa-Cliente um", ini[2]);
            Assert.StartsWith("UUID={", ini[3]);
            // Exactly three lines follow the UUID line, so the file has seven lines.
            Assert.Equal(new[] { "DATASOURCE=TELTANO", "Version=1.0", "TYPE=8" }, ini.Skip(4));

            var lines = EsriShapefile.ReadAllFeatures(Path.Combine(unz, "FIXED_WAYLINES.shp"));
            // The second line named AB becomes AB 2, the unnamed curve gets AB Curve, and both
            // adaptive passes share one Plantio feature.
            Assert.Equal(new[] { "AB", "AB 2", "AB Curve", "Plantio" }, lines.Select(l => (string)l.Attributes["designator"]));
            // Every line feature carries a height of 600.
            Assert.All(lines, l => Assert.Equal(600.0, Convert.ToDouble(l.Attributes["height"])));
            // The curve keeps all ten of its points.
            Assert.Equal(10, lines[2].Geometry.NumPoints);
            Assert.Equal(2, lines[3].Geometry.NumGeometries); // one multi-line of the group's two passes

            // Two exteriors joined into one ring through a zero-width bridge: both squares' area.
            // (A ring that touches itself is no valid OGC polygon: read as written.)
            var raw = new NetTopologySuite.IO.Esri.Shapefiles.Readers.ShapefileReaderOptions { GeometryBuilderMode = NetTopologySuite.IO.Esri.Shapefiles.Readers.GeometryBuilderMode.IgnoreInvalidShapes };
            var bnd = Assert.Single(EsriShapefile.ReadAllFeatures(Path.Combine(unz, "BOUNDARY.shp"), raw));
            Assert.Equal("Borda", bnd.Attributes["designator"]);
            // 0.0001 + 0.000025 = 0.000125: the joining bridge adds no area.
            Assert.Equal(0.01 * 0.01 + 0.005 * 0.005, bnd.Geometry.Area, 9);
            // Kept so the hole feature can be matched to this boundary.
            string uuid = (string)bnd.Attributes["uuid"];

            var holes = Assert.Single(EsriShapefile.ReadAllFeatures(Path.Combine(unz, "BOUNDARY_HOLES.shp")));
            // Only the passable interior goes to BOUNDARY_HOLES; the impassable Pedra goes to
            // AREA_OBSTACLES instead.
            Assert.Equal("Brejo", holes.Attributes["designator"]);
            Assert.Equal(uuid, holes.Attributes["uuid"]);
            // 0.002 squared is 0.000004, compared to 10 decimals.
            Assert.Equal(0.002 * 0.002, holes.Geometry.Area, 10);
            var obstacle = Assert.Single(EsriShapefile.ReadAllFeatures(Path.Combine(unz, "AREA_OBSTACLES.shp")));
            Assert.Equal("Pedra", obstacle.Attributes["designator"]);
            // Turns the static flags off so later tests start unlicensed.
            Licensed(false);
        }

        [Fact]
        public void FieldWithoutBoundaryOrHeadlandListsStillExportsItsLines()
        {
            var exp = new VELBEVO_EXPORT("LICENSE_SECRET", dir);
            Licensed(true);
            // The first field has no boundary list at all, only an AB line.
            var field = new Field
            {
                ClientName = "C", FarmName = "F", FieldName = "T", Boundaries = null, Headlands = null,
                ABLines = new List<ABLine> { new ABLine { Name = "AB", A = new FPoint(-47.0, -22.0), B = new FPoint(-46.99, -22.0) } },
            };
            Assert.True(exp.ExportVELBEVO(field), exp._exception?.ToString());
            // The second field has a boundary but no line lists; it too must export without error.
            field = new Field
            {
                ClientName = "C", FarmName = "F", FieldName = "U", Headlands = null,
                Boundaries = new List<Boundary> { new Boundary { Type = Boundary.BoundaryType.External, Points = Square(-47.0, -22.0, 0.01) } },
            };
            Assert.True(exp.ExportVELBEVO(field), exp._exception?.ToString());
            Licensed(false);
            // Two separate zips, because the field names T and U differ.
            Assert.Equal(2, Directory.GetFiles(dir, "*.zip").Length);
        }
    }
}
