/*
 * Converts between FieldData.Point values and DotSpatial coordinates, one at a time or as whole
 * lists. The list overloads build a new list in input order by mapping each element.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices.ComTypes;

namespace Teltano.WELBEBEX
{
    public static class PointExtension
    {
        public static IList<DotSpatial.Topology.Coordinate> ToCoordinate(this List<FieldData.Point> points)
        {
            IList<DotSpatial.Topology.Coordinate> Coordinates = new List<DotSpatial.Topology.Coordinate>();
            foreach (FieldData.Point point in points)
            {
                // A missing Z becomes 0 through GetValueOrDefault, so the coordinate cannot tell a
                // missing height from a height of 0.
                Coordinates.Add(new DotSpatial.Topology.Coordinate(point.X, point.Y, point.Z.GetValueOrDefault()));
            }
            return Coordinates;
        }
        public static DotSpatial.Topology.Coordinate ToCoordinate(this FieldData.Point point)
        {
            return new DotSpatial.Topology.Coordinate(point.X, point.Y, point.Z.GetValueOrDefault());
        }
        public static List<FieldData.Point> ToPoint(this IList<DotSpatial.Topology.Coordinate> points)
        {
            List<FieldData.Point> Points = new List<FieldData.Point>();
            foreach (DotSpatial.Topology.Coordinate point in points)
            {
                Points.Add(point.ToPoint());
            }
            return Points;
        }
        public static FieldData.Point ToPoint(this DotSpatial.Topology.Coordinate point)
        {
            // Z is passed through unchanged, unlike the other direction, which substitutes 0 for a
            // missing value.
            return new FieldData.Point(point.X, point.Y, point.Z);
        }
    }
}
