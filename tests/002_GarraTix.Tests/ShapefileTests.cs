/*
 * Writes small shapefiles with the library writer into the scratch folder, then drives the import
 * dialog through the Harness helpers: open, choose brand and folder, tick tree leaves, press OK.
 * The returned featuresets are then checked. The cases cover refusal without a licence, projection
 * of geographic input into the UTM zone of its first coordinate, thinning by the track bar,
 * client, farm and field taken from nested folder names, and a source system picked from the
 * coordinate list. Each test builds its own files under the Harness scratch folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Teltano.GeoAPI;
using Teltano.Shapefile;
using Xunit;

namespace GarraTix.Tests
{
    /// <summary>
    /// Tests in one xUnit collection run one after another. The dialog keeps static state (the
    /// shared percent and the licence flags set by Harness), so these classes must not run in
    /// parallel.
    /// </summary>
    [Collection("dialog")]
    public class ShapefileTests : Harness
    {
        /// <summary>Ten points near -47/-22 with an elevation attribute, and one field polygon, in 4326.</summary>
        string MakeShapefiles(string folder)
        {
            Directory.CreateDirectory(folder);
            var pts = new Featureset(GeometryType.Point) { EPSG = 4326 };
            for (int i = 0; i < 10; i++)
            {
                // The ten points step 0.0001 degrees east along latitude -22, with names p0 to p9
                // and elevations 600 to 609.
                var p = new Teltano.GeoAPI.Point { point = Pt(-47.0 + i * 0.0001, -22.0) };
                p.Attributes.Add(new Teltano.GeoAPI.Attribute("NAME", "p" + i));
                p.Attributes.Add(new Teltano.GeoAPI.Attribute("Elevation", 600.0 + i));
                pts.AddFeature(p);
            }
            Assert.True(Writer.SaveAsSHP(pts, Path.Combine(folder, "points.shp"), 4326));
            var poly = new Featureset(GeometryType.Polygon) { EPSG = 4326 };
            // The square from (-47.01, -22.01) with side 0.01 closes at its first corner, so the
            // ring holds five points and ends at (-47.0, -22.0).
            var pg = new Teltano.GeoAPI.Polygon { OuterRing = Square(-47.01, -22.01, 0.01) };
            pg.Attributes.Add(new Teltano.GeoAPI.Attribute("NAME", "Talhao 1"));
            poly.AddFeature(pg);
            Assert.True(Writer.SaveAsSHP(poly, Path.Combine(folder, "field.shp"), 4326));
            return folder;
        }

        [Fact]
        public void WithoutLicenceTheReadIsRefused()
        {
            // Open clears the three licence flags after the dialog is shown, so choosing and
            // ticking still work and only the read is refused.
            var f = Open(licensed: false);
            Choose(f, "SHP", MakeShapefiles(Path.Combine(work, "shp")));
            Tick(f);
            var e = Assert.ThrowsAny<Exception>(() => Ok(f));
            Assert.Contains("Invalid License", e.Message);
            // A refused read leaves the result's RETURN at 0.
            Assert.Equal(0, f._importRet.RETURN);
        }

        [Fact]
        public void GenericShapefilesAreReadAndProjected()
        {
            var f = Open();
            Choose(f, "SHP", MakeShapefiles(Path.Combine(work, "shp")));
            // Node texts are paths relative to the folder, with a leading separator. Replace makes
            // the expected names match the platform's separator, and sorting ignores listing
            // order.
            Assert.Equal(new[] { "\\field.shp", "\\points.shp" }.Select(n => n.Replace('\\', Path.DirectorySeparatorChar)),
                Tree(f).Nodes["SHAPEFILES"].Nodes.Cast<TreeNode>().Select(n => n.Text).OrderBy(n => n));
            Tick(f);
            var ret = Ok(f);
            Assert.Equal(1, ret.RETURN);
            Assert.Equal(DialogResult.OK, f.DialogResult);
            Assert.Equal(2, ret.Featuresets.Count);
            // The first coordinate picks the UTM zone (23S) the features are projected into.
            Assert.All(ret.Featuresets, fs => Assert.Equal(32723, fs.EPSG));
            var points = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Point);
            Assert.Equal(10, points.Features.Count);
            Teltano.GeoAPI.Point first = points.Features[0];
            // Longitude -47 lies two degrees west of the zone 23 central meridian (-45), so the
            // easting falls near 293 km. Latitude -22 gives a southern-hemisphere northing near 7
            // 567 km.
            Assert.InRange(first.point.X, 293000, 294000);
            Assert.InRange(first.point.Y, 7565000, 7570000);
            // Elevation fill: Z comes from the first attribute named like an elevation.
            Assert.Equal(600.0, first.point.Z);
            // The tenth point, i = 9, carries Elevation 609, which becomes its Z.
            Assert.Equal(609.0, ((Teltano.GeoAPI.Point)points.Features[9]).point.Z);
            var field = ret.Featuresets.Single(fs => fs.GeometryType != GeometryType.Point);
            Assert.Equal("Talhao 1", Att(field.Features[0], "NAME"));
        }

        [Fact]
        public void ThinningKeepsEveryOtherFeatureAtFiftyPercent()
        {
            var f = Open();
            Choose(f, "AGRES", MakeShapefiles(Path.Combine(work, "shp")));
            ((TrackBar)Get(f, "trackBar")).Value = 5;
            // Only the points file is ticked, so a single featureset comes back.
            Tick(f, n => n.Text.Contains("points"));
            var ret = Ok(f);
            var points = Assert.Single(ret.Featuresets);
            Assert.Equal(5, points.Features.Count);
            // Every other feature is kept, starting with the first: indices 0, 2, 4, 6 and 8.
            Assert.Equal(new[] { "p0", "p2", "p4", "p6", "p8" }, Features(points).Select(p => (string)Att(p, "NAME")));
        }

        /// <summary>
        /// Both brands take the same path through the reader, so one test body serves both.
        /// </summary>
        [Theory]
        [InlineData("WELBEBEX")]
        [InlineData("PRIVEREX")]
        public void FixingBrandsReadThroughTheAutoFixReader(string brand)
        {
            var f = Open();
            Choose(f, brand, MakeShapefiles(Path.Combine(work, "shp")));
            Tick(f, n => n.Text.Contains("field"));
            var ret = Ok(f);
            var field = Assert.Single(ret.Featuresets);
            // The field polygon around (-47, -22) comes back projected into UTM 23S, as in the
            // generic case.
            Assert.Equal(32723, field.EPSG);
            Assert.Equal("Talhao 1", Att(field.Features[0], "NAME"));
        }

        [Fact]
        public void BrimetoShapefilesGetClientFarmFieldFromTheirFolders()
        {
            var f = Open();
            // The three innermost folder names are the values expected later as CLIENT, FARM and
            // FIELD.
            string folder = MakeShapefiles(Path.Combine(work, "card", "AgGPS", "Data", "Cliente A", "Fazenda B", "Talhao C"));
            ((CheckBox)Get(f, "ckbSubfolders")).Checked = true;
            // The subfolder box is ticked before Choose, since choosing the brand lists the
            // folder. The card root is given so the nested Data path has to be searched.
            Choose(f, "BRIMETO", Path.Combine(work, "card"));
            Tick(f, n => n.Text.Contains("field"));
            var ret = Ok(f);
            var field = Assert.Single(ret.Featuresets);
            Assert.Equal("Cliente A", Att(field.Features[0], "CLIENT"));
            Assert.Equal("Fazenda B", Att(field.Features[0], "FARM"));
            Assert.Equal("Talhao C", Att(field.Features[0], "FIELD"));
        }

        [Fact]
        public void SourceCoordinateSystemFromTheList()
        {
            // Points written in UTM 23S, read with 32723 chosen as their system, returned in 4326.
            string folder = Path.Combine(work, "utm");
            Directory.CreateDirectory(folder);
            var pts = new Featureset(GeometryType.Point) { EPSG = 32723 };
            // The geographic point is reprojected so the file holds UTM coordinates, and the test
            // can check the way back.
            var p = new Teltano.GeoAPI.Point { point = CS_Convertion.Reproject(Pt(-47.0, -22.0), 4326, 32723) };
            p.Attributes.Add(new Teltano.GeoAPI.Attribute("NAME", "utm"));
            pts.AddFeature(p);
            Assert.True(Writer.SaveAsSHP(pts, Path.Combine(folder, "utm.shp"), 32723));
            var f = Open(4326);
            Choose(f, "FJDYNAMICS", folder);
            // The target stays 4326 from Open. Only the source system is switched to UTM 23S.
            Coords(f, 32723);
            Tick(f);
            var ret = Ok(f);
            var fs = Assert.Single(ret.Featuresets);
            Assert.Equal(4326, fs.EPSG);
            Teltano.GeoAPI.Point q = fs.Features[0];
            // The round trip from 4326 to UTM and back must match the original degrees to six
            // decimal places.
            Assert.Equal(-47.0, q.point.X, 6);
            Assert.Equal(-22.0, q.point.Y, 6);
        }
    }
}
