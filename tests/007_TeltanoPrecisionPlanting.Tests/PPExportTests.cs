/*
 * Checks the precision-planting exporter in three ways. A field with one exterior and one interior
 * square becomes a polygon shapefile with one hole plus a column file. An export with no exterior
 * fails with a coded message. A later cfgFile call writes a config listing every exported client,
 * farm and field. Each test builds its exporter over a new temporary folder and sets its
 * authorized property by reflection before exporting. Only the unlicensed test leaves that
 * property as the constructor sets it. Dispose deletes the folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using NetTopologySuite.Geometries;
using NetTopologySuite.IO.Esri;
using Teltano.FieldData;
using Teltano.PrecisionPlanting;
using Xunit;
using FPoint = Teltano.FieldData.Point;

namespace PrecisionPlantingTests
{
    /// <summary>ExportPP writes SendTo2020/&lt;client&gt;_&lt;farm&gt;_&lt;field&gt;.shp + .mcd; cfgFile writes the SeedSense cfg.</summary>
    public class PPExportTests : IDisposable
    {
        /// <summary>
        /// The tests never create this folder; the subfolders checked below are made under it by
        /// the exporter.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "pp_" + Path.GetRandomFileName());
        /// <summary>
        /// Errors are swallowed because the folder may not exist when nothing was written, as in
        /// the unlicensed test.
        /// </summary>
        public void Dispose() { try { Directory.Delete(dir, true); } catch { } }

        /// <summary>
        /// Closed ring of five points, the last equal to the first, running counter-clockwise in
        /// x/y; its area is d*d, which the area assertions rely on.
        /// </summary>
        static List<FPoint> Square(double x, double y, double d) =>
            new List<FPoint> { new FPoint(x, y), new FPoint(x + d, y), new FPoint(x + d, y + d), new FPoint(x, y + d), new FPoint(x, y) };

        // Tests begin behind PP-EXP: the exporter's own cached result is set.
        static PP_EXPORT Licensed(PP_EXPORT pp)
        {
            // Sets authorized to true on this one instance; without it ExportPP returns false and
            // writes nothing, as the first test shows.
            typeof(PP_EXPORT).GetProperty("authorized").SetValue(pp, true);
            return pp;
        }

        /// <summary>
        /// The exterior is a 0.01 square at (-47, -22); the interior 0.002 square starts 0.004
        /// inside it, so it lies wholly within and becomes the polygon's single hole.
        /// </summary>
        static Field MakeField(string client, string farm, string field) => new Field
        {
            ClientName = client, FarmName = farm, FieldName = field,
            Boundaries = new List<Boundary>
            {
                new Boundary { Type = Boundary.BoundaryType.External, Points = Square(-47.0, -22.0, 0.01) },
                new Boundary { Type = Boundary.BoundaryType.Internal, Points = Square(-46.996, -21.996, 0.002) },
            },
        };

        [Fact]
        public void UnlicensedExportWritesNothing()
        {
            // Null rate, and no Licensed call, so authorized stays false.
            var pp = new PP_EXPORT("LICENSE_SECRET", dir, null);
            Assert.False(pp.authorized);
            Assert.False(pp.ExportPP(MakeField("Cliente", "Fazenda", "Talhao")));
            Assert.False(Directory.Exists(Path.Combine(dir, "SendTo2020")));
        }

        [Fact]
        public void FieldBecomesShapefileAndMcd()
        {
            var pp = Licensed(new PP_EXPORT("LICENSE_SECRET", dir, 80000));
            // The names carry '#' and '/', which are dropped from both file name and attributes
            // ("Cliente #1" becomes "Cliente 1"); on failure the exception text is the assertion
            // message.
            Assert.True(pp.ExportPP(MakeField("Cliente #1", "Fazenda/Boa", "Talhao 3")), pp._exception?.ToString());

            string shp = Path.Combine(dir, "SendTo2020", "Cliente 1_FazendaBoa_Talhao 3.shp");
            var features = Shapefile.ReadAllFeatures(shp);
            var f = Assert.Single(features);
            // The reader may hand back a MultiPolygon, in which case its first member is the
            // polygon under test.
            var poly = Assert.IsAssignableFrom<Polygon>(f.Geometry is MultiPolygon mp ? mp.Geometries[0] : f.Geometry);
            Assert.Single(poly.Holes);
            // Exterior minus hole: 0.0001 - 0.000004 = 0.000096, compared to 9 decimals.
            Assert.Equal(0.01 * 0.01 - 0.002 * 0.002, poly.Area, 9);
            Assert.Equal("Cliente 1", f.Attributes["Business"]);
            Assert.Equal("FazendaBoa", f.Attributes["Farm"]);
            Assert.Equal("Talhao 3", f.Attributes["Field"]);
            // The 80000 given to the constructor ends up in the RATE column.
            Assert.Equal(80000.0, Convert.ToDouble(f.Attributes["RATE"]));

            string mcd = File.ReadAllText(Path.ChangeExtension(shp, ".mcd"));
            Assert.StartsWith("<Columns>", mcd);
            // The Farm entry must match exactly, including the double space after Column.
            Assert.Contains("<Column  Key='Farm' Name='Farm' DataType='8' Width='32' DataUse='8' DataScope='1' Selected='False' />", mcd);
            Assert.EndsWith("</Columns>", mcd);
        }

        [Fact]
        public void NoExteriorIsAnError()
        {
            var pp = Licensed(new PP_EXPORT("LICENSE_SECRET", dir, null));
            var field = MakeField("C", "F", "T");
            // Index 0 is the External boundary, so only the Internal one remains.
            field.Boundaries.RemoveAt(0);
            Assert.False(pp.ExportPP(field));
            // The failure is reported as a false return with a message key in _exception, not as a
            // thrown exception.
            Assert.Equal("@PP_EXP_ERROR_NO_EXT_BND", pp._exception.Message);
        }

        [Fact]
        public void CfgListsClientsFarmsAndFields()
        {
            var pp = Licensed(new PP_EXPORT("LICENSE_SECRET", dir, null));
            Assert.True(pp.ExportPP(MakeField("B Client", "Farm 2", "Z field")));
            Assert.True(pp.ExportPP(MakeField("A Client", "Farm 1", "Field 9")));
            Assert.True(pp.ExportPP(MakeField("B Client", "Farm 2", "A field")));
            // Called after the three exports on the same instance; the lists it writes hold what
            // those exports named.
            pp.cfgFile();

            var lines = File.ReadAllLines(Path.Combine(dir, "2020 SeedSense", "SeedSense_PlantCfg.cfg"));
            int Section(string s) => Array.IndexOf(lines, s);
            // Sorted and deduplicated: B Client was exported twice but appears once, after A
            // Client.
            Assert.Equal(new[] { "client_name", "A Client", "B Client" }, lines.Skip(Section("[Client Configurations]") + 1).Take(3));
            Assert.Equal(new[] { "farm_name\tfarm_client_name", "Farm 1\tA Client", "Farm 2\tB Client" }, lines.Skip(Section("[Farm Configurations]") + 1).Take(3));
            // Field rows are ordered by client, then farm, then field, so A field comes before Z
            // field under B Client. Each row has an empty second column, a 0 and the
            // client_farm_field name. The offset of 2 skips the section's header line.
            Assert.Equal(new[]
            {
                "Field 9\t\tA Client\tFarm 1\t0\tA Client_Farm 1_Field 9",
                "A field\t\tB Client\tFarm 2\t0\tB Client_Farm 2_A field",
                "Z field\t\tB Client\tFarm 2\t0\tB Client_Farm 2_Z field",
            }, lines.Skip(Section("[Field Configurations]") + 2).Take(3));
            // The hybrid section is only checked to be present.
            Assert.Contains("[Seed Hybrid Configurations]", lines);
        }
    }
}
