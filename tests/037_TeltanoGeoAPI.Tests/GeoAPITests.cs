/*
 * Exercises a GIS library: DMS parsing, reprojection of points, lists, featuresets and fields,
 * conversion of a field into layer featuresets, triangulation, and shapefile writing and reading.
 * Its point and area arithmetic comes from the field-data library. Licensed sets the private
 * static licence flags of both libraries together. Scratch makes a new temp folder for the tests
 * that write files, and the tests don't delete it. SampleField builds a metric field in UTM 23S: a
 * 100 m border with a 20 m obstacle, two headlands, two adaptive groups, an AB curve, an AB line
 * and a flag. The conversion and triangulation tests share it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Teltano.FieldData;
using Teltano.GeoAPI;
using Teltano.Shapefile;
using Xunit;
using FPoint = Teltano.FieldData.Point;
using GAttribute = Teltano.GeoAPI.Attribute;

namespace Teltano.GeoAPI.Tests
{
    // One class, so the tests that set the licence caches run one after another.
    public class GeoAPITests
    {
        // The tests begin behind the GEOAPI and FIELDDATA checks by setting their own cached results.
        static void Licensed(bool on)
        {
            typeof(Featureset).Assembly.GetType("Teltano.GeoAPI.Licensing")
                .GetProperty("authorized", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, on);
            // Both flags are set to the same value, so no test runs with one library gated and the
            // other not.
            typeof(FPoint).Assembly.GetType("Teltano.FieldData.Licensing")
                .GetProperty("authorized", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, on);
        }

        static void Close(double expected, double actual, double tol)
        {
            Assert.True(Math.Abs(expected - actual) <= tol, $"expected {expected} ± {tol}, got {actual}");
        }

        static string Scratch()
        {
            // The random name keeps runs apart; the folders are left in place after the tests.
            string dir = Path.Combine(Path.GetTempPath(), "geoapi_" + Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            return dir;
        }

        static List<FPoint> Square(double x, double y, double d)
        {
            return new List<FPoint> { new FPoint(x, y), new FPoint(x + d, y), new FPoint(x + d, y + d), new FPoint(x, y + d), new FPoint(x, y) };
        }

        [Fact]
        public void UnlicensedGivesNullOrZero()
        {
            Licensed(false);
            // With the flags off, parsing gives 0.0 and each Reproject overload gives null.
            Assert.Equal(0.0, CS_Convertion.DMS2Decimal("23°19'37\" S"));
            Assert.Null(new FPoint(-45, -23).Reproject(4326, 32723));
            Assert.Null(new Featureset(GeometryType.Point).Reproject(4326, 32723));
            Assert.Null(new Field().Reproject(4326, 32723));
        }

        [Fact]
        public void DmsToDegrees()
        {
            Licensed(true);
            // "S" makes the value negative. Spaces and a leading zero ("046") are accepted, as the
            // next line shows.
            Close(-(23 + 19 / 60.0 + 37 / 3600.0), CS_Convertion.DMS2Decimal("23° 19' 37\" S"), 1e-12);
            Close(46 + 43 / 60.0 + 11 / 3600.0, CS_Convertion.DMS2Decimal("046° 43' 11\" E"), 1e-12);
            // Text without degree, minute and second marks gives 0.0.
            Assert.Equal(0.0, CS_Convertion.DMS2Decimal("23.5"));
        }

        [Fact]
        public void ReprojectCoordinatesAgainstKnownUtm()
        {
            Licensed(true);
            // (-45, -23) lies on the central meridian of UTM 23S (EPSG 32723): 500000 E, 7456480.24 N.
            var p = new FPoint(-45, -23, 812).Reproject(4326, 32723);
            Close(500000, p.X, 0.01);
            Close(7456480.24, p.Y, 0.05);
            // Z is carried through unchanged; only X and Y are projected.
            Assert.Equal(812, p.Z);
            var back = p.Reproject(32723, 4326);
            // Going back must return within 1e-8°.
            Close(-45, back.X, 1e-8);
            Close(-23, back.Y, 1e-8);

            // The same as FieldData's own UTM formulas, off the central meridian too.
            var sp = new FPoint(-46.6333, -23.5505);
            var own = sp.ToUtm();
            var proj = sp.Reproject(4326, 32723);
            // Off the meridian, the projection library and the field-data formulas agree within
            // 0.5 m.
            Close(own.X, proj.X, 0.5);
            Close(own.Y, proj.Y, 0.5);

            // Each inner list is an [x, y] pair. The second point lies further north, so its
            // northing is larger.
            var lists = new List<List<double>> { new List<double> { -45, -23 }, new List<double> { -45, -22 } }.Reproject(4326, 32723);
            Close(500000, lists[1][0], 0.01);
            Assert.True(lists[1][1] > lists[0][1]);
            // A single [x, y] list comes back as a two-item list.
            Assert.Equal(2, new List<double> { -45, -23 }.Reproject(4326, 32723).Count);

            var nts = CS_Convertion.Reproject(new List<NetTopologySuite.Geometries.Coordinate> { new NetTopologySuite.Geometries.Coordinate(-45, -23) }, 4326, 32723);
            Close(500000, nts[0].X, 0.01);
            var nested = CS_Convertion.Reproject(new List<List<NetTopologySuite.Geometries.Coordinate>> { new List<NetTopologySuite.Geometries.Coordinate> { new NetTopologySuite.Geometries.Coordinate(-45, -23) } }, 4326, 32723);
            Close(7456480.24, nested[0][0].Y, 0.05);
            // A proj4 text in place of the source code.
            var fromProj4 = new List<FPoint> { new FPoint(500000, 7456480.24) }.Reproject(32723, 4326, "+proj=utm +zone=23 +south +datum=WGS84 +units=m +no_defs");
            Close(-45, fromProj4[0].X, 1e-8);
            // Latitude gets a looser bound, 1e-7°, than longitude.
            Close(-23, fromProj4[0].Y, 1e-7);
            var sirgas = new FPoint(-45, -23).Reproject(4326, 31983);
            // On the zone-23 central meridian, the sirgas projection's easting is also 500000.
            Close(500000, sirgas.X, 0.01);

            // Same system, or no code, leaves the input as it is.
            var same = new List<FPoint> { new FPoint(1, 2) };
            // The same instance comes back, not a copy, when source and target match or the source
            // code is 0.
            Assert.Same(same, same.Reproject(4326, 4326));
            Assert.Same(same, same.Reproject(0, 4326));
        }

        [Fact]
        public void ReprojectFeaturesetsInPlace()
        {
            Licensed(true);
            var points = new Featureset(GeometryType.Points);
            points.AddFeature(new Teltano.GeoAPI.Point { point = new FPoint(-45, -23) });
            var lines = new Featureset(GeometryType.LineString);
            lines.AddFeature(new Line { Points = new List<FPoint> { new FPoint(-45, -23), new FPoint(-45, -22.99) } });
            var polys = new Featureset(GeometryType.Polygon);
            var pg = new Teltano.GeoAPI.Polygon { OuterRing = Square(-45, -23, 0.01) };
            pg.InnerRings.Add(new Ring { Points = Square(-44.996, -22.996, 0.002) });
            polys.AddFeature(pg);
            var multi = new Featureset(GeometryType.wkbMultiPolygon);
            var mp = new Teltano.GeoAPI.MultiPolygon();
            mp.Polygons.Add(new Teltano.GeoAPI.Polygon { OuterRing = Square(-45, -23, 0.01) });
            multi.AddFeature(mp);

            // Each featureset is changed in place and returned in the list, with its EPSG set to
            // the target.
            var all = new List<Featureset> { points, lines, polys, multi }.Reproject(4326, 32723);
            Assert.All(all, fs => Assert.Equal(32723, fs.EPSG));
            Assert.Same(points, all[0]);
            Close(500000, ((Teltano.GeoAPI.Point)points.GetFeature(0)).point.X, 0.01);
            Close(500000, lines.Features[0].Points[0].X, 0.01);
            // The hole starts at -44.996, east of the meridian, so its easting is above 500000.
            Assert.True(polys.Features[0].InnerRings[0].Points[0].X > 500000);
            // A 0.01° square near -23° covers about 1106.8 m x 1024.8 m.
            Close(1106.8 * 1024.8, ((List<FPoint>)multi.Features[0].Polygons[0].OuterRing).Area(), 2500);
        }

        [Fact]
        public void ReprojectFieldAndItsParts()
        {
            Licensed(true);
            var field = new Field { ClientName = "C", FarmName = "F", FieldName = "T" };
            field.Boundaries.Add(new Boundary { Type = Boundary.BoundaryType.External, Points = Square(-45, -23, 0.01) });
            field.Headlands.Add(new Headland { Type = Boundary.BoundaryType.External, Points = Square(-44.999, -22.999, 0.008) });
            field.ABLines.Add(new ABLine { A = new FPoint(-45, -23), B = new FPoint(-45, -22.99) });
            field.ABCurves.Add(new ABCurve { Points = new List<FPoint> { new FPoint(-45, -23), new FPoint(-44.99, -23) } });
            field.Adaptives.Add(new AdaptiveCurve { Points = new List<FPoint> { new FPoint(-45, -23) }, Group = "00" });
            field.Flags.Add(new Flag { Point = new FPoint(-45, -23), Name = "Rock" });

            // The field is changed in place and returned. Every part type is moved: lines, flags,
            // adaptives, boundaries and headlands.
            var res = new List<Field> { field }.Reproject(4326, 32723);
            Assert.Same(field, res[0]);
            Close(500000, field.ABLines[0].A.X, 0.01);
            Close(7456480.24, field.Flags[0].Point.Y, 0.05);
            Close(500000, field.Adaptives[0].Points[0].X, 0.01);
            Close(500000, field.Boundaries[0].Points[0].X, 0.01);
            // The headland starts at -44.999, east of the meridian, so its easting is above
            // 500000.
            Assert.True(field.Headlands[0].Points[0].X > 500000);
            Close(1106.8 * 1024.8, field.Boundaries[0].Points.Area(), 2500);
        }

        [Fact]
        public void ShapefileWriteThenRead()
        {
            Licensed(true);
            string dir = Scratch();
            // A polygon set in UTM 23S written as WGS84, read back and projected again.
            var fs = new Featureset(GeometryType.Polygon) { EPSG = 32723 };
            var pg = new Teltano.GeoAPI.Polygon { OuterRing = Square(500000, 7456000, 100) };
            pg.InnerRings.Add(new Ring { Points = Square(500040, 7456040, 20) });
            pg.Attributes.Add(new GAttribute("NAME", "Talhão 1"));
            pg.Attributes.Add(new GAttribute("RATE", 120.5));
            pg.Attributes.Add(new GAttribute("LONG_COLUMN_NAME", "x"));
            fs.AddFeature(pg);
            string shp = Path.Combine(dir, "sub", "field.shp");
            // The "sub" folder does not exist beforehand; the write creates it.
            Assert.True(Writer.SaveAsSHP(fs, shp, 4326));
            Assert.Equal(500000, fs.Features[0].OuterRing[0].X); // the caller's set is not changed
            Assert.True(File.Exists(Path.ChangeExtension(shp, ".dbf")));
            // The .prj holds the WGS84 text for the output system, and the .cpg declares UTF-8 for
            // the .dbf text.
            Assert.Contains("GCS_WGS_1984", File.ReadAllText(Path.ChangeExtension(shp, ".prj")));
            Assert.Equal("UTF-8", File.ReadAllText(Path.ChangeExtension(shp, ".cpg")));

            // The first coordinate comes back as two values in the written system. The square's
            // corner sits on the meridian, so it is near -45.
            var first = Reader.ReadSHPFirstCoordinate(shp);
            Assert.Equal(2, first.Count);
            Assert.True(CoordinateSystemConversion.IsLatLong(first[0], first[1]));
            Close(-45, first[0], 0.01);

            // The file is read as 4326 and projected to 32723. The areas come back within 1 m² and
            // 0.5 m² of 10000 and 400.
            var read = Reader.ReadSHP(shp, true, false, 4326, 32723);
            Assert.Equal(GeometryType.Polygon, read.GeometryType);
            Assert.Equal(32723, read.EPSG);
            Teltano.GeoAPI.Polygon back = read.Features[0];
            Close(100 * 100, back.OuterRing.Area(), 1);
            Close(20 * 20, back.InnerRings[0].Points.Area(), 0.5);
            // The non-ASCII name survives because of the UTF-8 encoding.
            Assert.Equal("Talhão 1", back.GetAttribute("NAME").Value);
            Assert.Equal(120.5, Convert.ToDouble(back.GetAttribute("RATE").Value), 6);
            // dBase field names hold at most 10 characters, so "LONG_COLUMN_NAME" is read back as
            // "LONG_COLUM".
            Assert.NotNull(back.GetAttribute("LONG_COLUM"));

            var noAtts = Reader.ReadSHPNoAutoFix(shp, false, true, 4326, 4326);
            // With these flags the reader keeps no attributes and does not rebuild the hole, so
            // the result has 2 features.
            Assert.Equal(2, noAtts.Features.Count); // the hole as its own polygon
            Assert.Empty(noAtts.GetFeature(0).Attributes);

            // Lines, one record each or one MultiLineString; points with Z.
            var lines = new Featureset(GeometryType.Line) { EPSG = 4326 };
            for (int i = 0; i < 3; i++)
            {
                var l = new Line { Points = new List<FPoint> { new FPoint(-45 + i * 0.001, -23), new FPoint(-45 + i * 0.001, -22.99) } };
                l.Attributes.Add(new GAttribute("NAME", "L" + i));
                lines.AddFeature(l);
            }
            string lshp = Path.Combine(dir, "lines.shp");
            Assert.True(Writer.SaveAsSHP(lines, lshp, 4326));
            Assert.Equal(3, Reader.ReadSHP(lshp, true, false, 4326, 4326).Features.Count);
            // MultiLS is static, so it is reset in finally; the other tests then see the default
            // one-record-per-line mode.
            Writer.MultiLS = true;
            try { Assert.True(Writer.SaveAsSHP(lines, lshp, 4326)); }
            finally { Writer.MultiLS = false; }
            var ml = Reader.ReadSHP(lshp, true, false, 4326, 4326);
            // The single MultiLineString record is read back as 3 features. All of them carry that
            // record's NAME "L0".
            Assert.Equal(3, ml.Features.Count); // parts of the one record
            Assert.All(ml.Features, l => Assert.Equal("L0", ((Line)l).GetAttribute("NAME").Value));

            var pts = new Featureset(GeometryType.Point) { EPSG = 4326 };
            pts.AddFeature(new Teltano.GeoAPI.Point { point = new FPoint(-45, -23, 700) });
            pts.Features[0].Attributes.Add(new GAttribute("DATE", new DateTime(2024, 3, 1)));
            string pshp = Path.Combine(dir, "pts.shp");
            // The points are written in 32723. Reading them back gives the easting, Z 700 and the
            // DATE attribute unchanged.
            Assert.True(Writer.SaveAsSHP(pts, pshp, 32723));
            var rp = Reader.ReadSHP(pshp, true, false, 32723, 32723);
            Assert.Equal(Featureset.Coordinate_Type.Geographic_3D, rp.CoordinateType);
            Close(500000, rp.Features[0].point.X, 0.01);
            Assert.Equal(700, rp.Features[0].point.Z);
            Assert.Equal(new DateTime(2024, 3, 1), rp.GetFeature(0).GetAttribute("DATE").Value);
        }

        static Field SampleField()
        {
            var field = new Field { ClientName = "C", FarmName = "F", FieldName = "T" };
            field.Boundaries.Add(new Boundary { Type = Boundary.BoundaryType.Field, Name = "Border", Points = Square(500000, 7456000, 100) });
            field.Boundaries.Add(new Boundary { Type = Boundary.BoundaryType.Obstacle, Name = "Rock", Rate = 5, Points = Square(500040, 7456040, 20) });
            field.Headlands.Add(new Headland { Type = Boundary.BoundaryType.EXTERNAL, Name = "H1", Offset = 10, Points = Square(500010, 7456010, 80) });
            field.Headlands.Add(new Headland { Type = Boundary.BoundaryType.Interior, Name = "H2", Points = Square(500035, 7456035, 30) });
            field.Adaptives.Add(new AdaptiveCurve { Name = "Curve", Group = "01", Points = new List<FPoint> { new FPoint(500000, 7456000), new FPoint(500050, 7456050) } });
            field.Adaptives.Add(new AdaptiveCurve { Name = "Curve", Group = "02", Points = new List<FPoint> { new FPoint(500000, 7456010), new FPoint(500050, 7456060) } });
            field.ABCurves.Add(new ABCurve { Name = "AB curve", Points = new List<FPoint> { new FPoint(500000, 7456000), new FPoint(500010, 7456100) } });
            field.ABLines.Add(new ABLine { Name = "AB 1", A = new FPoint(500000, 7456000), B = new FPoint(500100, 7456000) });
            field.Flags.Add(new Flag { Name = "Rock flag", Point = new FPoint(500050, 7456050) });
            return field;
        }

        [Fact]
        public void FieldLayersToFeaturesetsAndShapefiles()
        {
            Licensed(true);
            // The call returns eight featuresets as a tuple: field, area, external and internal
            // headlands, adaptive lines, AB curves, AB lines and points.
            var (fld, area, haExt, haInt, lines, cab, lab, points) = SampleField().ToFeatureset(32723, 4326, true);
            Assert.Equal(GeometryType.Polygon, fld.GeometryType);
            Assert.Equal(32723, fld.EPSG);
            // Attribute index 3 is NAME, after CLIENT, FARM and FIELD.
            Assert.Equal("Border", fld.GetFeature(0).Attributes[3].Value);
            // The ID takes group "00" and type "BEX" for the field boundary.
            Assert.Equal("C#F#T#00#BEX#Border", fld.GetFeature(0).GetAttribute("AGKID").Value);
            Assert.Equal("Rock", area.GetFeature(0).GetAttribute("NAME").Value);
            Assert.Single(haExt.Features);
            Assert.Single(haInt.Features);
            // There is one featureset per adaptive group, in group order "01" and then "02".
            Assert.Equal(new[] { "01", "02" }, lines.Select(l => (string)l.GetFeature(0).GetAttribute("GROUP").Value));
            Assert.Equal("AB curve", cab.GetFeature(0).Attributes[3].Value);
            Assert.Equal(2, ((Line)lab.GetFeature(0)).Points.Count);
            Assert.Equal("Rock flag", points.GetFeature(0).GetAttribute("NAME").Value);

            // Without attributes only CLIENT, FARM, FIELD, NAME.
            Assert.Equal(4, SampleField().ToFeatureset(32723, 4326, false).cab.GetFeature(0).Attributes.Count);
            // A field with no boundaries gives a null field set.
            Assert.Null(new Field().ToFeatureset(4326, 4326, true).field);

            // Internals subtracted: one multipolygon with the hole and the given rate, plus the
            // internal itself with its rate.
            var sub = SampleField().ToFeatureset(true, true, 120.0, 32723, 4326, true);
            Assert.Null(sub.area);
            Assert.Equal(GeometryType.MultiPolygon, sub.field.GeometryType);
            Assert.Equal(2, sub.field.Features.Count);
            Teltano.GeoAPI.MultiPolygon withHole = sub.field.Features[0];
            Assert.Single(withHole.Polygons[0].InnerRings);
            Assert.Equal(120.0, withHole.GetAttribute("RATE").Value);
            // The second feature is the obstacle itself, keeping its own rate of 5.
            Assert.Equal(5.0, sub.field.GetFeature(1).GetAttribute("RATE").Value);

            string dir = Scratch();
            string shp = Path.Combine(dir, "Multipolygon.shp");
            Assert.True(Writer.SaveAsSHP(sub.field, shp, 4326));
            var back = Reader.ReadSHP(shp, true, false, 4326, 32723);
            Teltano.GeoAPI.Polygon first = back.Features[0];
            // Read back in metres, outer area minus hole comes to 100 × 100 - 20 × 20 = 9600 m²,
            // within 2.
            Close(100 * 100 - 20 * 20, first.OuterRing.Area() - first.InnerRings[0].Points.Area(), 2);

            // The merged line groups go to one file.
            var merged = lines.Merge(false).FirstOrDefault();
            Assert.Equal(2, merged.Features.Count);
            Assert.Equal(2, lines.Merge(true).Count());
            Assert.True(Writer.SaveAsSHP(merged, Path.Combine(dir, "LineFeature.shp"), 4326));
            Assert.Equal(2, Reader.ReadSHP(Path.Combine(dir, "LineFeature.shp"), true, false, 4326, 4326).Features.Count);
        }

        [Fact]
        public void TriangulatedBoundaryCoversThePolygon()
        {
            Licensed(true);
            var (fld, area, _, _, _, _, _, _) = SampleField().ToFeatureset(true, false, 0.0, 32723, 32723, false);
            var tris = fld.TriangulateBoundary();
            Assert.Equal(GeometryType.Polygon, tris.GeometryType);
            // A square with a square hole has 8 vertices and 1 hole, so at least 8 + 2 × 1 - 2 = 8
            // triangles.
            Assert.True(tris.Features.Count >= 8);
            double sum = tris.Features.Cast<Teltano.GeoAPI.Polygon>().Sum(t => t.OuterRing.Area());
            // The triangles must cover exactly the border minus the hole, 9600 m², within 1e-6.
            Close(100 * 100 - 20 * 20, sum, 1e-6);
            // Each triangle is a closed ring: three corners plus the first repeated.
            Assert.All(tris.Features, t => Assert.Equal(4, ((Teltano.GeoAPI.Polygon)t).OuterRing.Count));
        }
    }
}
