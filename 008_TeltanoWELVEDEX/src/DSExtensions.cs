using System.Collections.Generic;
using System.Linq;
using Nts = NetTopologySuite.Geometries;
using Point = Teltano.FieldData.Point;

namespace Teltano.WELVEDEX
{
    /// <summary>FieldData points to DotSpatial coordinates (order kept, a missing Z becomes 0).</summary>
    internal static class DSExtensions
    {
        internal static IList<DotSpatial.Topology.Coordinate> ToCoordinate(this List<Point> points)
        {
            return points.Select(p => new DotSpatial.Topology.Coordinate(p.X, p.Y, p.Z ?? 0)).ToList();
        }
    }

    /// <summary>FieldData points to and from NetTopologySuite, and the joining of several fields into one ring.</summary>
    internal static class NTSExtensions
    {
        internal static IEnumerable<Nts.Coordinate> ToCoordinateList_NTS(this List<Point> points)
        {
            return points.Select(p => new Nts.Coordinate(p.X, p.Y));
        }

        internal static List<Point> ToTeltanoPoint(this Nts.Coordinate[] coordinates)
        {
            return coordinates.Select(c => new Point(c.X, c.Y)).ToList();
        }

        /// <summary>
        /// Joins the fields (talhões) into one outer ring: each next field's shell is spliced in
        /// at the nearest pair of vertices, going there and back along a zero-width bridge.
        /// Returns a polygon of that ring, or null when there is no field.
        /// </summary>
        internal static Nts.Geometry conecta_talhoes(this List<Nts.MultiPolygon> talhoes)
        {
            var shells = talhoes.SelectMany(m => m.Geometries.Cast<Nts.Polygon>())
                .Select(p => p.Shell.Coordinates.Take(p.Shell.Coordinates.Length - 1).ToList()).Where(r => r.Count > 0).ToList();
            if (shells.Count == 0)
                return null;
            var ring = shells[0];
            foreach (var next in shells.Skip(1))
            {
                int bi = 0, bj = 0;
                double best = double.MaxValue;
                for (int i = 0; i < ring.Count; i++)
                    for (int j = 0; j < next.Count; j++)
                    {
                        double d = ring[i].Distance(next[j]);
                        if (d < best) { best = d; bi = i; bj = j; }
                    }
                var joined = ring.Take(bi + 1).ToList();
                for (int k = 0; k <= next.Count; k++)
                    joined.Add(next[(bj + k) % next.Count].Copy());
                joined.Add(ring[bi].Copy());
                joined.AddRange(ring.Skip(bi + 1));
                ring = joined;
            }
            ring.Add(ring[0].Copy());
            var f = Nts.GeometryFactory.Default;
            return f.CreatePolygon(f.CreateLinearRing(ring.ToArray()));
        }
    }
}
