// Stands in for DotSpatial.Topology 1.x (not served by a registry): coordinates and the simple geometry classes
// the parts build and read. Geometry work (difference, union, centroid, envelope tests) is handed on to
// NetTopologySuite through ToNts/FromNts.
using System;
using System.Collections.Generic;
using System.Linq;
using Nts = NetTopologySuite.Geometries;

namespace DotSpatial.Topology
{
    /// <summary>The one FeatureType of the stand-in (1.x keeps it in Topology).</summary>
    public enum FeatureType { Unspecified = 0, Point = 1, Line = 2, Polygon = 3, MultiPoint = 4 }

    /// <summary>
    /// Equals and GetHashCode are not overridden here, so two Coordinates with the same X and Y
    /// compare unequal and hash apart (List.Contains, dictionary keys), unlike DotSpatial's
    /// Coordinate, which compares X and Y.
    /// </summary>
    public class Coordinate
    {
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; } = double.NaN;

        public Coordinate() { }
        public Coordinate(double x, double y) { X = x; Y = y; }
        public Coordinate(double x, double y, double z) { X = x; Y = y; Z = z; }

        public double Distance(Coordinate c)
        {
            return Math.Sqrt((X - c.X) * (X - c.X) + (Y - c.Y) * (Y - c.Y));
        }

        public override string ToString() { return "(" + X + ", " + Y + (double.IsNaN(Z) ? "" : ", " + Z) + ")"; }
    }

    public class CoordinateList : List<Coordinate>
    {
        public CoordinateList() { }
        public CoordinateList(IEnumerable<Coordinate> coords) : base(coords) { }

        public void Add(Coordinate c, bool allowRepeated)
        {
            if (!allowRepeated && Count > 0 && this[Count - 1].X == c.X && this[Count - 1].Y == c.Y) return;
            Add(c);
        }
    }

    public class Segment
    {
        public Coordinate P1 { get; set; }
        public Coordinate P2 { get; set; }
        public Segment(Coordinate p1, Coordinate p2) { P1 = p1; P2 = p2; }
    }

    public interface IBasicGeometry
    {
        IList<Coordinate> Coordinates { get; }
        string GeometryType { get; }
        FeatureType FeatureType { get; }
    }

    public interface IBasicPoint : IBasicGeometry
    {
        double X { get; set; }
        double Y { get; set; }
        double Z { get; set; }
    }

    public interface IPoint : IBasicPoint { }
    public interface ILineString : IBasicGeometry { }
    public interface ILinearRing : ILineString { }

    public abstract class Geometry : IBasicGeometry
    {
        public abstract IList<Coordinate> Coordinates { get; }
        public abstract string GeometryType { get; }
        public abstract FeatureType FeatureType { get; }
        public int NumPoints { get { return Coordinates.Count; } }

        internal abstract Nts.Geometry ToNts(Nts.GeometryFactory f, bool z);

        internal static Nts.Coordinate Nc(Coordinate c, bool z)
        {
            return z ? new Nts.CoordinateZ(c.X, c.Y, double.IsNaN(c.Z) ? 0 : c.Z) : new Nts.Coordinate(c.X, c.Y);
        }

        internal static Nts.Coordinate[] Nc(IEnumerable<Coordinate> cs, bool z) { return cs.Select(c => Nc(c, z)).ToArray(); }

        static List<Coordinate> Dc(Nts.Geometry g)
        {
            return g.Coordinates.Select(c => new Coordinate(c.X, c.Y, c.Z)).ToList();
        }

        /// <summary>Builds the stand-in geometry; single-part multi geometries come back as their part.</summary>
        internal static Geometry FromNts(Nts.Geometry g)
        {
            if (g is Nts.GeometryCollection && g.NumGeometries == 1) g = g.GetGeometryN(0);
            switch (g)
            {
                case Nts.Point p when !p.IsEmpty: return new Point(Dc(p)[0]);
                case Nts.LinearRing r: return new LinearRing(Dc(r));
                case Nts.LineString l: return new LineString(Dc(l));
                case Nts.Polygon p when !p.IsEmpty:
                    return new Polygon(new LinearRing(Dc(p.ExteriorRing)), p.InteriorRings.Select(h => new LinearRing(Dc(h))).ToArray());
                case Nts.MultiPolygon mp:
                    return new MultiPolygon(mp.Geometries.Select(x => (Polygon)FromNts(x)).ToArray());
                case Nts.MultiLineString ml:
                    return new MultiLineString(ml.Geometries.Select(x => (LineString)FromNts(x)).ToArray());
                // Whatever is not matched above, such as an empty point, an empty polygon, a
                // multipoint or a collection of several parts, comes back as a MultiPoint of all
                // its coordinates, so an empty polygon result becomes an empty MultiPoint;
                // DotSpatial's own operations keep polygons and collections as their own types.
                default: return new MultiPoint(Dc(g));
            }
        }
    }

    public class Point : Geometry, IPoint
    {
        readonly Coordinate _c;
        public Point() : this(new Coordinate()) { }
        public Point(double x, double y) : this(new Coordinate(x, y)) { }
        public Point(double x, double y, double z) : this(new Coordinate(x, y, z)) { }
        public Point(Coordinate c) { _c = c; }

        public double X { get { return _c.X; } set { _c.X = value; } }
        public double Y { get { return _c.Y; } set { _c.Y = value; } }
        public double Z { get { return _c.Z; } set { _c.Z = value; } }
        public Coordinate Coordinate { get { return _c; } }
        public override IList<Coordinate> Coordinates { get { return new List<Coordinate> { _c }; } }
        public override string GeometryType { get { return "Point"; } }
        public override FeatureType FeatureType { get { return FeatureType.Point; } }
        internal override Nts.Geometry ToNts(Nts.GeometryFactory f, bool z) { return f.CreatePoint(Nc(_c, z)); }
    }

    public class MultiPoint : Geometry
    {
        readonly List<Coordinate> _cs;
        public MultiPoint(IEnumerable<Coordinate> coords) { _cs = coords.ToList(); }
        public override IList<Coordinate> Coordinates { get { return _cs; } }
        public override string GeometryType { get { return "MultiPoint"; } }
        public override FeatureType FeatureType { get { return FeatureType.MultiPoint; } }
        internal override Nts.Geometry ToNts(Nts.GeometryFactory f, bool z) { return f.CreateMultiPointFromCoords(Nc(_cs, z)); }
    }

    public class LineString : Geometry, ILineString
    {
        protected readonly List<Coordinate> _cs;
        public LineString(IEnumerable<Coordinate> coords) { _cs = coords.ToList(); }
        public override IList<Coordinate> Coordinates { get { return _cs; } }
        public override string GeometryType { get { return "LineString"; } }
        public override FeatureType FeatureType { get { return FeatureType.Line; } }
        internal override Nts.Geometry ToNts(Nts.GeometryFactory f, bool z) { return f.CreateLineString(Nc(_cs, z)); }
    }

    /// <summary>A closed ring: an open list of coordinates is closed by repeating its first vertex.</summary>
    public class LinearRing : LineString, ILinearRing
    {
        public LinearRing(IEnumerable<Coordinate> coords) : base(coords)
        {
            if (_cs.Count > 0 && (_cs[0].X != _cs[_cs.Count - 1].X || _cs[0].Y != _cs[_cs.Count - 1].Y))
                _cs.Add(new Coordinate(_cs[0].X, _cs[0].Y, _cs[0].Z));
        }
        public LinearRing(CoordinateList coords) : this((IEnumerable<Coordinate>)coords) { }
        public override string GeometryType { get { return "LinearRing"; } }
        internal override Nts.Geometry ToNts(Nts.GeometryFactory f, bool z) { return f.CreateLinearRing(Nc(_cs, z)); }
    }

    public class Polygon : Geometry
    {
        public Polygon(IEnumerable<Coordinate> shell) : this(new LinearRing(shell), null) { }
        public Polygon(LinearRing shell, LinearRing[] holes)
        {
            Shell = shell;
            Holes = (holes ?? new LinearRing[0]).Cast<ILinearRing>().ToArray();
        }

        LinearRing Shell { get; }
        public ILinearRing ExteriorRing { get { return Shell; } }
        public ILinearRing[] Holes { get; }
        public int NumHoles { get { return Holes.Length; } }
        /// <summary>The shell's vertices followed by each hole's.</summary>
        public override IList<Coordinate> Coordinates
        {
            get { return Shell.Coordinates.Concat(Holes.SelectMany(h => h.Coordinates)).ToList(); }
        }
        public override string GeometryType { get { return "Polygon"; } }
        public override FeatureType FeatureType { get { return FeatureType.Polygon; } }
        internal override Nts.Geometry ToNts(Nts.GeometryFactory f, bool z)
        {
            return f.CreatePolygon((Nts.LinearRing)Shell.ToNts(f, z), Holes.Select(h => (Nts.LinearRing)((LinearRing)h).ToNts(f, z)).ToArray());
        }
    }

    public class MultiPolygon : Geometry
    {
        public Polygon[] Polygons { get; }
        public MultiPolygon(Polygon[] polygons) { Polygons = polygons; }
        public override IList<Coordinate> Coordinates { get { return Polygons.SelectMany(p => p.Coordinates).ToList(); } }
        public override string GeometryType { get { return "MultiPolygon"; } }
        public override FeatureType FeatureType { get { return FeatureType.Polygon; } }
        internal override Nts.Geometry ToNts(Nts.GeometryFactory f, bool z)
        {
            return f.CreateMultiPolygon(Polygons.Select(p => (Nts.Polygon)p.ToNts(f, z)).ToArray());
        }
    }

    public class MultiLineString : Geometry
    {
        public LineString[] LineStrings { get; }
        public MultiLineString(LineString[] lines) { LineStrings = lines; }
        public MultiLineString(List<LineString> lines) : this(lines.ToArray()) { }
        public override IList<Coordinate> Coordinates { get { return LineStrings.SelectMany(p => p.Coordinates).ToList(); } }
        public override string GeometryType { get { return "MultiLineString"; } }
        public override FeatureType FeatureType { get { return FeatureType.Line; } }
        internal override Nts.Geometry ToNts(Nts.GeometryFactory f, bool z)
        {
            return f.CreateMultiLineString(LineStrings.Select(p => (Nts.LineString)p.ToNts(f, z)).ToArray());
        }
    }
}

namespace DotSpatial.Topology.Index.Strtree
{
    // 011 imports this namespace and uses nothing of it.
    internal static class NamespaceHolder { }
}
