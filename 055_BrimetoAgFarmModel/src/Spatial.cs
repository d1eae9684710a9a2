/*
 * Geometry types in longitude/latitude degrees, with measures in metres. Point.GetDistance uses
 * the haversine formula on a sphere of radius EarthRadius. Polygon area and CalculateCenter both
 * work on a flat plane instead. ToLocal projects each point to metres east and north of an origin
 * point, the shoelace formula or the circumcentre equations run there, and FromLocal maps a local
 * result back to degrees with the same origin. Because that projection is equirectangular, the
 * flat-plane results hold only for small extents.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Brimeto.Ag.FarmModel.Spatial
{
    /// <summary>A geometry in WGS84 longitude/latitude degrees.</summary>
    public interface IGeometry
    {
    }

    public class Point : IGeometry
    {
        /// <summary>
        /// Radius in metres used by GetDistance and by both local projections. Changing it scales
        /// every distance and area.
        /// </summary>
        internal const double EarthRadius = 6371008.8;

        public double Longitude { get; set; }
        public double Latitude { get; set; }
        public double? Altitude { get; set; }

        /// <summary>Great-circle distance in metres.</summary>
        public double GetDistance(Point other)
        {
            double rad = Math.PI / 180;
            double dLat = (other.Latitude - Latitude) * rad, dLon = (other.Longitude - Longitude) * rad;
            double a = Math.Sin(dLat / 2) * Math.Sin(dLat / 2) +
                       Math.Cos(Latitude * rad) * Math.Cos(other.Latitude * rad) * Math.Sin(dLon / 2) * Math.Sin(dLon / 2);
            // Math.Min clamps rounding error so Asin never receives a value above 1. Example: two
            // points 1° of latitude apart give about 2 × 6371008.8 × 0.0087266 ≈ 111,195 m.
            return 2 * EarthRadius * Math.Asin(Math.Min(1, Math.Sqrt(a)));
        }

        public override string ToString()
        {
            // Longitude comes first, and the numbers are formatted with the current culture.
            return Longitude + " " + Latitude + (Altitude.HasValue ? " " + Altitude : "");
        }
    }

    public class Line : List<Point>, IGeometry
    {
        public Line() { }
        public Line(IEnumerable<Point> points) : base(points) { }
    }

    /// <summary>The first ring is the outer one; the others are holes.</summary>
    public class Polygon : List<Line>, IGeometry
    {
        /// <summary>Area in square metres: the outer ring less the holes.</summary>
        public double GetArea()
        {
            if (Count == 0) return 0;
            // Holes are projected with the outer ring's first point as origin, so all rings share
            // one plane.
            var origin = this[0].FirstOrDefault();
            if (origin == null) return 0;
            double area = RingArea(this[0], origin);
            for (int i = 1; i < Count; i++)
                area -= RingArea(this[i], origin);
            // Ring orientation does not matter, because RingArea returns an absolute value. Holes
            // larger than the outer ring clamp the result to 0. Example: a 0.001° square at the
            // equator is about 111.2 m × 111.2 m ≈ 12,364 m².
            return Math.Max(area, 0);
        }

        /// <summary>Length of the outer ring in metres, closed.</summary>
        public double GetPerimeter()
        {
            // The modulo adds the closing segment from the last point back to the first. A ring
            // that already repeats its first point gets a zero-length segment there, so closed and
            // open rings give the same perimeter.
            if (Count == 0 || this[0].Count < 2) return 0;
            var ring = this[0];
            double length = 0;
            for (int i = 0; i < ring.Count; i++)
                length += ring[i].GetDistance(ring[(i + 1) % ring.Count]);
            return length;
        }

        static double RingArea(Line ring, Point origin)
        {
            double sum = 0;
            for (int i = 0; i < ring.Count; i++)
            {
                var a = SpatialUtilities.ToLocal(ring[i], origin);
                var b = SpatialUtilities.ToLocal(ring[(i + 1) % ring.Count], origin);
                // Shoelace term: the cross product of consecutive local points. A repeated closing
                // point adds zero.
                sum += a.Item1 * b.Item2 - b.Item1 * a.Item2;
            }
            return Math.Abs(sum) / 2;
        }
    }

    public class MultiPolygon : List<Polygon>, IGeometry
    {
    }

    public class MultiLine : List<Line>, IGeometry
    {
    }

    public class MultiPoint : List<Point>, IGeometry
    {
    }

    public static class SpatialUtilities
    {
        /// <summary>Metres east and north of origin (equirectangular, for small extents).</summary>
        internal static Tuple<double, double> ToLocal(Point p, Point origin)
        {
            double rad = Math.PI / 180;
            // East distance is scaled by the cosine of the origin's latitude. North distance is
            // the arc along the meridian.
            return Tuple.Create((p.Longitude - origin.Longitude) * rad * Point.EarthRadius * Math.Cos(origin.Latitude * rad),
                                (p.Latitude - origin.Latitude) * rad * Point.EarthRadius);
        }

        /// <summary>
        /// The centre of the circle through the line's points (an arc or a full circle), taken
        /// through three points spread along it; null when there are fewer than three distinct
        /// points or they lie on a straight line.
        /// </summary>
        public static Point CalculateCenter(Line line)
        {
            if (line == null) return null;
            var pts = new List<Point>();
            // Exact coordinate matches are dropped, keeping the first occurrence and the original
            // order.
            foreach (var p in line)
                if (!pts.Any(q => q.Longitude == p.Longitude && q.Latitude == p.Latitude))
                    pts.Add(p);
            if (pts.Count < 3) return null;

            // Because the origin is the first point, a is always (0,0).
            var origin = pts[0];
            var a = ToLocal(pts[0], origin);
            // The three points sit at indices 0, n/3 and 2n/3 using integer division. With 9
            // distinct points that is 0, 3 and 6. With exactly 3 points it is 0, 1 and 2.
            var b = ToLocal(pts[pts.Count / 3], origin);
            var c = ToLocal(pts[2 * pts.Count / 3], origin);
            // d is four times the signed triangle area in square metres. It is near zero when the
            // three points lie on a line.
            double d = 2 * (a.Item1 * (b.Item2 - c.Item2) + b.Item1 * (c.Item2 - a.Item2) + c.Item1 * (a.Item2 - b.Item2));
            if (Math.Abs(d) < 1e-9) return null;
            double a2 = a.Item1 * a.Item1 + a.Item2 * a.Item2, b2 = b.Item1 * b.Item1 + b.Item2 * b.Item2, c2 = c.Item1 * c.Item1 + c.Item2 * c.Item2;
            double x = (a2 * (b.Item2 - c.Item2) + b2 * (c.Item2 - a.Item2) + c2 * (a.Item2 - b.Item2)) / d;
            double y = (a2 * (c.Item1 - b.Item1) + b2 * (a.Item1 - c.Item1) + c2 * (b.Item1 - a.Item1)) / d;
            // The centre is mapped back with the same origin. Altitude is left unset.
            return FromLocal(x, y, origin);
        }

        internal static Point FromLocal(double east, double north, Point origin)
        {
            double rad = Math.PI / 180;
            return new Point
            {
                Longitude = origin.Longitude + east / (Point.EarthRadius * Math.Cos(origin.Latitude * rad)) / rad,
                Latitude = origin.Latitude + north / Point.EarthRadius / rad
            };
        }
    }
}
