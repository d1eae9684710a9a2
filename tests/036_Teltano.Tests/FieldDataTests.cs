/*
 * Exercises a field-data library: geometry on points and lists, coverage swaths, field merging,
 * column naming, IDs and unit conversion. Tests of gated calls first set the library's private
 * static licence flag through Licensed. The merging, column, ID and unit tests don't set it. Close
 * checks that a value lies within an inclusive tolerance and returns it. Points are either degrees
 * (X longitude, Y latitude) or UTM metres near 500000 E. Expected metres come from the ellipsoid
 * lengths written in the tests.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Teltano.FieldData;
using Teltano.Utils;
using Xunit;

namespace Teltano.FieldData.Tests
{
    // One class, so the tests that set the licence cache run one after another.
    public class FieldDataTests
    {
        // The tests begin behind the FIELDDATA check by setting its own cached result.
        static void Licensed(bool on)
        {
            // The flag is a non-public static property, reached through the assembly that holds
            // Point.
            typeof(Point).Assembly.GetType("Teltano.FieldData.Licensing")
                .GetProperty("authorized", BindingFlags.Static | BindingFlags.NonPublic)
                .SetValue(null, on);
        }

        static double Close(double expected, double actual, double tol)
        {
            // The bound is inclusive, so a difference exactly equal to tol passes.
            Assert.True(Math.Abs(expected - actual) <= tol, $"expected {expected} ± {tol}, got {actual}");
            return actual;
        }

        [Fact]
        public void UnlicensedGeometryGivesZeroOrNull()
        {
            // With the flag off, each gated call returns its empty value (0 or null) and does not
            // throw.
            Licensed(false);
            var a = new Point(-46.6, -23.5);
            var b = new Point(-46.6, -23.6);
            Assert.Equal(0, a.Distance(b));
            Assert.Null(a.ToUtm());
            Assert.Null(new List<Point> { a, b }.Espacamento_Minimo(10));
            Assert.Equal(0, TeltanoMath.Heading(0, 0, 0, 1));
            // Not gated: zone lookup and the lat/long test.
            Assert.Equal("23S", a.FindUTMZone());
            Assert.True(a.IsLatLong());
        }

        [Fact]
        public void UtmRoundTripAtKnownCoordinates()
        {
            Licensed(true);
            // On the central meridian of zone 23 (-45°) the easting is 500000 m; the northing of
            // latitude -23° is 10000000 - 0.9996 * meridian arc (2544537.58 m) = 7456480.24 m.
            var utm = new Point(-45, -23).ToUtm();
            // 1 cm on the easting, 5 cm on the northing.
            Close(500000, utm.X, 0.01);
            Close(7456480.24, utm.Y, 0.05);

            var p = new Point(-46.6333, -23.5505);
            // Longitude -46.6333 gives floor((-46.6333 + 180) / 6) + 1 = 23, and a negative
            // latitude gives S. The zone number and hemisphere come out separately for the inverse
            // call.
            Assert.Equal("23S", p.FindUTMZone(out int zone, out string hemi));
            // Going to UTM and back must return within 1e-5°, about a metre.
            var back = p.ToUtm().ToLatLong(zone, hemi);
            Close(p.X, back.X, 1e-5);
            Close(p.Y, back.Y, 1e-5);
            // Metre values far outside the degree ranges are not taken as lat/long.
            Assert.False(p.ToUtm().IsLatLong());
        }

        [Fact]
        public void DistanceLengthAreaAndHeading()
        {
            Licensed(true);
            // 0.01° of latitude near -23° is 1106.8 m on the ellipsoid.
            var a = new Point(-45.0, -23.0);
            var b = new Point(-45.0, -23.01);
            // Both points lie on zone 23's central meridian, where the UTM scale is 0.9996, so the
            // ellipsoid length is scaled by it. The tolerance is 1.5 m.
            Close(1106.8 * 0.9996, a.Distance(b), 1.5);
            // Going a → b → a covers the segment twice.
            Close(2 * 1106.8 * 0.9996, new List<Point> { a, b, a }.Length(), 3);

            // A 100 m x 50 m rectangle in metres, open or closed.
            var rect = new List<Point> { new Point(500000, 7000000), new Point(500100, 7000000), new Point(500100, 7000050), new Point(500000, 7000050) };
            // The ring is left open here and still gives 100 × 50 = 5000 m².
            Assert.Equal(5000, rect.Area(), 6);
            // A list of rings sums their areas: 2 × 5000.
            Assert.Equal(10000, new List<List<Point>> { rect, rect }.Area(), 6);

            // A 0.01° square near -23° is about 1106.8 m x 1024.8 m.
            var sq = new List<Point> { new Point(-45, -23), new Point(-44.99, -23), new Point(-44.99, -23.01), new Point(-45, -23.01) };
            // The tolerance is 0.2% of the area.
            Close(1106.8 * 1024.8, sq.Area(), 1106.8 * 1024.8 * 0.002);
            // The same across the boundary of UTM zones 22 and 23 (48° W).
            var west = new Point(-48.005, -23);
            var east = new Point(-47.995, -23);
            Close(1024.8, west.Distance(east), 3);
            Close(1024.8, new List<Point> { west, east }.Length(), 3);
            var across = new List<Point> { west, east, new Point(-47.995, -23.01), new Point(-48.005, -23.01) };
            Close(1106.8 * 1024.8, across.Area(), 1106.8 * 1024.8 * 0.004);

            // Heading is in compass degrees, clockwise from north: north 0, east 90, south 180.
            Close(0, TeltanoMath.Heading(-45, -23, -45, -22), 1e-9);
            Close(90, TeltanoMath.Heading(-45, 0, -44, 0), 1e-9);
            Close(180, PointExtension.Heading(new Point(-45, -22), new Point(-45, -23)), 1e-9);
            // Angle uses the math convention instead: radians from the +X axis, so straight up is
            // π/2.
            Close(Math.PI / 2, new Point(0, 0).Angle(new Point(0, 5)), 1e-12);

            // With 0 and 10 as arguments, the point moves 10 along +X, from (1, 2) to (11, 2).
            var c = PointExtension.CalculateCoordinate(0, 10, new Point(1, 2));
            Assert.Equal(11, c.X, 9);
            Assert.Equal(2, c.Y, 9);
            // Shifted and reversed, the corners are (0,50), (100,50), (100,0), (0,0), so the one
            // at (0,0) is index 3.
            Assert.Equal(3, new Point(0, 0).ClosestPoint(rect.Select(r => new Point(r.X - 500000, r.Y - 7000000)).Reverse().ToList(), out double d));

            // The envelope of the rectangle runs from (500000, 7000000) to (500100, 7000050).
            rect.GetEnvelope(out Point min, out Point max);
            Assert.Equal(500000, min.X);
            Assert.Equal(7000050, max.Y);
        }

        [Fact]
        public void DensifyKeepsEndsAndSpacing()
        {
            Licensed(true);
            var line = new List<Point> { new Point(500000, 7000000), new Point(500100, 7000000) };
            var dense = line.Espacamento_Minimo(10);
            // trunc(100 / 10) = 10 points are put between the ends, at 100 / 11 m steps.
            Assert.Equal(12, dense.Count);
            // Every gap must be 100 / 11 ≈ 9.09 m, within 1e-6 m, so the points are evenly spread.
            for (int i = 1; i < dense.Count; i++)
                Close(100.0 / 11, Math.Sqrt(Math.Pow(dense[i].X - dense[i - 1].X, 2) + Math.Pow(dense[i].Y - dense[i - 1].Y, 2)), 1e-6);

            // In degrees: every step is at most 10 m and the ends are kept.
            var ll = new List<Point> { new Point(-45, -23), new Point(-45, -23.001) };
            var dll = ll.Espacamento_Minimo(10);
            // Here 0.001° of latitude is about 110.7 m, so at least 12 points are needed to keep
            // every step at 10 m or less.
            Assert.True(dll.Count >= 12);
            Close(-23.001, dll.Last().Y, 1e-6);
            for (int i = 1; i < dll.Count; i++)
                Assert.True(dll[i - 1].Distance(dll[i]) <= 10.01);

            var sections = line.Espacamento_WELVEDEX(30);
            // Only a non-empty result is checked for this splitter.
            Assert.NotEmpty(sections);
        }

        [Fact]
        public void CoverageSwathsHaveImplementWidth()
        {
            Licensed(true);
            // A straight pass of 100 m logged every 5 m with a 4 m implement covers 400 m².
            var pass = Enumerable.Range(0, 21).Select(i => new Point(500000, 7000000 + 5 * i)).ToList();
            // The pass runs along +Y, so the implement width spans X, 2 m on each side of 500000.
            var swaths = pass.ToCoverage(4);
            Assert.NotEmpty(swaths);
            // 100 m × 4 m = 400 m², with a tolerance of 20 m² for the ends of the swaths.
            Close(400, swaths.Area(), 20);
            foreach (var s in swaths)
                Assert.All(s, p => Assert.InRange(p.X, 500000 - 2.001, 500000 + 2.001));

            // A width per point, all equal to 4, must give the same area as the single-width
            // overload.
            var widths = pass.ToCoverage(Enumerable.Repeat(4.0, pass.Count).ToList());
            Close(400, widths.Area(), 20);
        }

        [Fact]
        public void CoverageStripsTakeTheirOwnPointsWidth()
        {
            Licensed(true);
            // Widths alternate 2 m / 6 m along a straight pass; each point's strip ends as wide as that point's width.
            var pass = Enumerable.Range(0, 21).Select(i => new Point(500000, 7000000 + 5 * i)).ToList();
            // Even indices get 2 m and odd ones 6 m.
            var widths = pass.Select((p, i) => i % 2 == 0 ? 2.0 : 6.0).ToList();
            var strips = pass.ToCoverage(widths);
            // The per-point overload gives one strip for each input point.
            Assert.Equal(pass.Count, strips.Count);
            for (int k = 0; k < strips.Count; k++)
                Close(widths[k], strips[k][2].Distance(strips[k][3]), 0.001);
        }

        [Fact]
        public void MergedRepeatedFieldsKeepTheGeometriesOfEveryEntry()
        {
            var f1 = new Field { ClientName = "C", FarmName = "F", FieldName = "T" };
            f1.Boundaries.Add(new Boundary { Type = Boundary.BoundaryType.Field, Points = new List<Point> { new Point(1, 2) } });
            var f2 = new Field { ClientName = "C", FarmName = "F", FieldName = "T" };
            f2.Boundaries.Add(new Boundary { Type = Boundary.BoundaryType.Field, Points = new List<Point> { new Point(3, 4) } });
            // Both entries have the same client, farm and field, so they become one field.
            var merged = new List<Field> { f1, f2 }.MergeRepeatedFields().Single();
            // Both boundaries are kept, in input order: X of 1, then X of 3.
            Assert.Equal(new[] { 1.0, 3.0 }, merged.Boundaries.Select(b => b.Points[0].X));
        }

        [Fact]
        public void ColumnNamedOnlyByItsPrefixIsKept()
        {
            // A name that is only the prefix is not dropped: "vr" becomes "v1" and "dt" becomes
            // "d1", while "vrYield" loses its prefix and becomes "Yield".
            Assert.True(Database.TreatColumns(new[] { "vr", "vrYield" }, out var cols));
            Assert.Equal(new[] { "v1", "Yield" }, cols);
            Assert.True(Database.TreatColumnsNoCharLimit(new[] { "dt", "dtTime" }, out cols));
            Assert.Equal(new[] { "d1", "Time" }, cols);
        }

        [Fact]
        public void FieldsMergeAndAdaptivesGroup()
        {
            var f1 = new Field { ClientName = "C", FarmName = "F", FieldName = "T" };
            f1.Boundaries.Add(new Boundary { Type = Boundary.BoundaryType.Field, Points = new List<Point> { new Point(1, 2) } });
            var f2 = new Field { ClientName = "c", FarmName = "f", FieldName = "t" };
            f2.Adaptives.Add(new AdaptiveCurve { Name = "Curve", Group = "01", Points = new List<Point>() });
            f2.Adaptives.Add(new AdaptiveCurve { Name = "Curve", Group = "01", Points = new List<Point>() });
            f2.Adaptives.Add(new AdaptiveCurve { Name = "Other", Group = "02", Points = new List<Point>() });
            // f2 differs from f1 only in letter case, yet they merge. The field with only "Z"
            // stays apart, which gives 2 fields.
            var merged = new List<Field> { f1, f2, new Field { FieldName = "Z" } }.MergeRepeatedFields();
            Assert.Equal(2, merged.Count);
            // The merged field keeps f1's spelling "T". Its adaptives include both "Curve"
            // entries, so duplicates are not dropped.
            Assert.Equal(3, merged.Single(f => f.FieldName == "T").Adaptives.Count);

            // "Curve" appears twice out of three, so it is the most common name; an empty list
            // gives null.
            Assert.Equal("Curve", f2.Adaptives.FindMostCommonName());
            Assert.Null(new List<AdaptiveCurve>().FindMostCommonName());
            var split = new List<Field> { f2 }.SplitGroupsIntoUniqueFields();
            // Each group becomes its own field, named as the field name, an underscore and the
            // curve name. This is the lower-case "t" of f2.
            Assert.Equal(new[] { "t_Curve", "t_Other" }, split.Select(f => f.FieldName));

            // The group of an existing curve is found in the fields: "Other" is in group "02".
            Assert.Equal("02", AdaptiveCurveExtension.ExtractAdaptiveGroupNumber(new List<Field> { f2 }, "C", "F", "T", "Other").Item2);
            // With no match, the number is taken from the end of the name ("Curve 03" gives "03").
            // With no number there, the group is "00".
            Assert.Equal("03", AdaptiveCurveExtension.ExtractAdaptiveGroupNumber(new List<Field>(), "C", "F", "T", "Curve 03").Item2);
            Assert.Equal("00", AdaptiveCurveExtension.ExtractAdaptiveGroupNumber(new List<Field>(), "C", "F", "T", "Curve").Item2);
        }

        [Fact]
        public void LoggedPointsColumnsIdsAndUnits()
        {
            var t = new DateTime(2024, 3, 1, 10, 0, 0);
            var pts = new[]
            {
                new SpatialValue { latitude = -23, longitude = -45, timeStamp = t, atts = new List<MeterValue> { new MeterValue { key = "vrYield", value = "3.5" } } },
                new SpatialValue { latitude = -23, longitude = -45, timeStamp = t, atts = new List<MeterValue> { new MeterValue { key = "vrYield", value = "4.0" }, new MeterValue { key = "vrMoist", value = "12" } } },
                new SpatialValue { latitude = -23.1, longitude = -45, timeStamp = t, atts = new List<MeterValue>() },
            };
            // The first two points share position and time and become one. The third has a
            // different latitude and stays apart.
            var merged = pts.MergeIdenticalPoints();
            Assert.Equal(2, merged.Length);
            // A key in both points takes the later value "4.0", and keys from either point are
            // kept: vrYield and vrMoist.
            Assert.Equal("4.0", merged[0].atts.Single(a => a.key == "vrYield").value);
            Assert.Equal(2, merged[0].atts.Count);

            Assert.True(Database.TreatColumns(new[] { "vrYieldVolumeWet", "Ma$ss" }, out var cols));
            // "vrYieldVolumeWet" becomes "YieldVolume" and "Ma$ss" becomes "Mass": the prefix and
            // the '$' are removed.
            Assert.Equal(new[] { "YieldVolume", "Mass" }, cols);
            // The ID joins client, farm, field, group, upper-cased type and name with '#'.
            Assert.Equal("C#F#T#01#ADA#Curve", Database.CreateAGKID("C", "F", "T", "01", "ada", "Curve"));
            // An empty client becomes "NoName". The group "123" becomes "00", with "#NP" added at
            // the end. An unknown type ("XYZ") gives an empty ID.
            Assert.Equal("NoName#F#T#00#BIN#Rock#NP", Database.CreateAGKID("", "F", "T", "123", "BIN", "Rock"));
            Assert.Equal("", Database.CreateAGKID("C", "F", "T", "01", "XYZ", "n"));

            Assert.Equal("kg/ha", TeltanoMath.UnitNameFromAdapt("kg1ha-1"));
            Assert.Equal(1.5, TeltanoMath.ConvertUnit(1500, "g", "kg"), 9);
        }

        [Fact]
        public void ConvertUnitAppliesEachBranchToItsOwnPair()
        {
            // 5 m/s × 3.6 = 18 km/h.
            Assert.Equal("18", TeltanoMath.ConvertUnit("5", "m1s-1", "km1hr-1"));
            // 1000 lb × 0.453592 = 453.592 kg.
            Assert.Equal("453.592", TeltanoMath.ConvertUnit("1000", "lb/hr", "kg/hr"));
            // One hectare is 10000 m², so 1 l/m² becomes 10000 l/ha.
            Assert.Equal("10000", TeltanoMath.ConvertUnit("1", "l/m2", "l/ha"));
            // 1 cm³ is 0.001 l, so 1 cm³/m² × 10000 = 10 l/ha.
            Assert.Equal("10", TeltanoMath.ConvertUnit("1", "cm3/m2", "l/ha"));
            // One hectare is about 2.47105 acres: 30000 × 2.47105 = 74131.5.
            Assert.Equal("74131.5", TeltanoMath.ConvertUnit("30000", "seeds/ac", "seeds/ha"));
            // One litre is 10⁶ mm³.
            Assert.Equal("1", TeltanoMath.ConvertUnit("1000000", "mm3", "l"));
        }
    }
}
