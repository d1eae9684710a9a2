/*
 * Converts between the field data Point type and DotSpatial Coordinate, one at a time or as lists,
 * so field geometry can be turned into shapefile features and read back.
 */
using DotSpatial.Topology;
using System.Collections.Generic;
using Point = Teltano.FieldData.Point;

namespace Teltano.PRIVEREX
{
    public static class PointExtension
    {
        public static IList<Coordinate> ToCoordinate(this List<Point> points)
        {
            IList<Coordinate> result = new List<Coordinate>();
            foreach (var point in points)
            {
                // A missing Z becomes 0, so converting there and back turns a null Z into 0.
                result.Add(new Coordinate() { X = point.X, Y = point.Y, Z = point.Z ?? 0 });
            }
            return result;
        }

        public static Coordinate ToCoordinate(this Point point)
        {
            Coordinate result = new Coordinate() { X = point.X, Y = point.Y, Z = point.Z ?? 0 };
            return result;
        }

        public static List<Point> ToPoint(this IList<Coordinate> points)
        {
            List<Point> result = new List<Point>();
            foreach (var point in points)
            {
                result.Add(point.ToPoint());
            }
            return result;
        }

        public static Point ToPoint(this Coordinate point)
        {
            // The cast always produces a non-null Z, copying whatever value the coordinate holds.
            Point result = new Point(point.X, point.Y, (double?)point.Z);
            return result;
        }
    }
}
