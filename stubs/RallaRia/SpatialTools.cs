// Stand-in for the RallaRia display SDK: spatial tools (extents, points, shape layers with cursors and per-shape value columns, projections).
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using RallaRia.RepresentationSystem;
using RallaRia.UnitSystem;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;

namespace RallaRia.VALVIDEX.SpatialTools.Interfaces
{
    public interface ISpatialExtent
    {
        bool IsNull();
        void SetNull();
        void Set(INumber north, INumber south, INumber east, INumber west);
        BaseNumber North { get; }
        BaseNumber South { get; }
        BaseNumber East { get; }
        BaseNumber West { get; }
        BaseNumber Width { get; }
        BaseNumber Height { get; }
    }

    public interface IPoint
    {
        INumber X { get; }
        INumber Y { get; }
    }

    /// <summary>A run of points; a fresh part's cursor stands before its first point.</summary>
    public interface IPart
    {
        int Count { get; }
        void ResetPointCursor();
        bool MoveToNextPoint();
        IPoint CurrentPoint { get; }
    }

    public interface IPolygon : IPart { }

    /// <summary>A shape of parts; until the cursor moves, CurrentPart is the first part.</summary>
    public interface IShape
    {
        void ResetPartCursor();
        bool MoveToNextPart();
        IPart CurrentPart { get; }
    }

    public interface ISpatialLayer { }

    public enum SpatialShapeLayerType { Point, Line, Polygon }

    public interface ISpatialShapeLayer : ISpatialLayer
    {
        long ShapeCount { get; }
        SpatialShapeLayerType ShapeLayerType { get; }
        void ResetShapeCursor();
        bool MoveToNextShape();
        IShape CurrentShape { get; }
    }

    public interface ISpatiallyProjected
    {
        SpatialProjection SourceProjection { get; }
    }

    public interface ISpatialValue { }

    public interface ISpatialValueType : ISpatialValue
    {
        IValueType ValueType { get; }
    }

    public interface ISpatialValueRepresentation : ISpatialValue
    {
        Representation Representation { get; }
    }

    public interface ISpatialValueRepresentationNumber : ISpatialValueRepresentation
    {
        VariableNumber Value { get; }
    }

    public interface ISpatialValueDefinedType : ISpatialValue
    {
        DefinedTypeValue Value { get; }
    }

    public interface ISpatialValueUomNumber : ISpatialValue
    {
        INumber Number { get; }
        INumber Value { get; }
    }

    /// <summary>A double per shape, read and written at the layer's current shape.</summary>
    public interface ISpatialValueDouble : ISpatialValue
    {
        double Value { get; set; }
    }
}

namespace RallaRia.VALVIDEX.SpatialTools
{
    /// <summary>North/south/east/west edges, or null (unset).</summary>
    public class DefSpatialExtent : ISpatialExtent
    {
        BaseNumber _north, _south, _east, _west;

        public DefSpatialExtent() { }
        public DefSpatialExtent(ISpatialExtent other)
        {
            if (!other.IsNull()) Set(other.North, other.South, other.East, other.West);
        }

        public bool IsNull() => _north == null;
        public void SetNull() { _north = _south = _east = _west = null; }

        /// <summary>Stores copies, so the edges can later be moved in place (pan) without touching the caller's numbers.</summary>
        public void Set(INumber north, INumber south, INumber east, INumber west)
        {
            _north = Copy(north); _south = Copy(south); _east = Copy(east); _west = Copy(west);
        }

        static BaseNumber Copy(INumber n) => new BaseNumber(n.SourceValue, n.SourceUnitOfMeasure);

        public BaseNumber North => _north;
        public BaseNumber South => _south;
        public BaseNumber East => _east;
        public BaseNumber West => _west;
        public BaseNumber Width => IsNull() ? null : new BaseNumber(_east.SourceValue - BaseNumber.ValueIn(_west, _east.SourceUnitOfMeasure), _east.SourceUnitOfMeasure);
        public BaseNumber Height => IsNull() ? null : new BaseNumber(_north.SourceValue - BaseNumber.ValueIn(_south, _north.SourceUnitOfMeasure), _north.SourceUnitOfMeasure);
    }

    public class DefPointStandAlone : IPoint
    {
        public DefPointStandAlone(BaseNumber x, BaseNumber y) { X = x; Y = y; }
        public INumber X { get; }
        public INumber Y { get; }
    }

    /// <summary>
    /// A projection of plane coordinates. Without an origin it is geographic (X longitude, Y latitude in degrees);
    /// with one it is a local equirectangular plane in metres around the origin.
    /// </summary>
    public class SpatialProjection
    {
        const double EarthRadius = 6378137.0;
        static readonly UnitOfMeasure Degree = UnitSystemManager.Instance.UnitOfMeasures["arcdeg"];
        static readonly UnitOfMeasure Metre = UnitSystemManager.Instance.UnitOfMeasures["m"];

        public SpatialProjection() { }
        public SpatialProjection(double originLongitude, double originLatitude)
        {
            Local = true; OriginLongitude = originLongitude; OriginLatitude = originLatitude; UomProjection = Metre;
        }

        public bool Local { get; }
        public double OriginLongitude { get; }
        public double OriginLatitude { get; }
        public UnitOfMeasure UomProjection { get; set; }

        public IPoint ConvertToGeographic(IPoint p)
        {
            if (!Local) return p;
            double x = BaseNumber.ValueIn(p.X, Metre), y = BaseNumber.ValueIn(p.Y, Metre);
            double lat = OriginLatitude + y / EarthRadius * 180 / Math.PI;
            double lon = OriginLongitude + x / (EarthRadius * Math.Cos(OriginLatitude * Math.PI / 180)) * 180 / Math.PI;
            return new DefPointStandAlone(new BaseNumber(lon, Degree), new BaseNumber(lat, Degree));
        }

        public IPoint ConvertFromGeographic(IPoint p)
        {
            if (!Local) return p;
            double lon = BaseNumber.ValueIn(p.X, Degree), lat = BaseNumber.ValueIn(p.Y, Degree);
            double y = (lat - OriginLatitude) * Math.PI / 180 * EarthRadius;
            double x = (lon - OriginLongitude) * Math.PI / 180 * EarthRadius * Math.Cos(OriginLatitude * Math.PI / 180);
            return new DefPointStandAlone(new BaseNumber(x, Metre), new BaseNumber(y, Metre));
        }
    }

    /// <summary>Grows an extent in place.</summary>
    public class SpatialExtentOperator
    {
        readonly ISpatialExtent _extent;
        public SpatialExtentOperator(ISpatialExtent extent) { _extent = extent; }

        public void Extend(ISpatialExtent other)
        {
            if (other == null || other.IsNull()) return;
            if (_extent.IsNull()) { _extent.Set(other.North, other.South, other.East, other.West); return; }
            UnitOfMeasure u = _extent.North.SourceUnitOfMeasure;
            _extent.Set(
                new BaseNumber(Math.Max(_extent.North.SourceValue, BaseNumber.ValueIn(other.North, u)), u),
                new BaseNumber(Math.Min(_extent.South.SourceValue, BaseNumber.ValueIn(other.South, u)), u),
                new BaseNumber(Math.Max(_extent.East.SourceValue, BaseNumber.ValueIn(other.East, u)), u),
                new BaseNumber(Math.Min(_extent.West.SourceValue, BaseNumber.ValueIn(other.West, u)), u));
        }
    }

    /// <summary>Operations over all the points of a layer.</summary>
    public class SpatialLayerOperator
    {
        readonly ISpatialLayer _layer;
        public SpatialLayerOperator(ISpatialLayer layer) { _layer = layer; }

        /// <summary>Extent of the layer's points, seen in the given projection (from the layer's own projection where it has one).</summary>
        public ISpatialExtent ComputeExtent(SpatialProjection projection)
        {
            DefSpatialExtent extent = new DefSpatialExtent();
            ISpatialShapeLayer layer = _layer as ISpatialShapeLayer;
            if (layer == null) return extent;
            SpatialProjection source = (_layer as ISpatiallyProjected)?.SourceProjection;
            double n = double.MinValue, s = double.MaxValue, e = double.MinValue, w = double.MaxValue;
            UnitOfMeasure ux = null, uy = null;
            layer.ResetShapeCursor();
            while (layer.MoveToNextShape())
            {
                IShape shape = layer.CurrentShape;
                shape.ResetPartCursor();
                while (shape.MoveToNextPart())
                {
                    IPart part = shape.CurrentPart;
                    part.ResetPointCursor();
                    while (part.MoveToNextPoint())
                    {
                        IPoint p = part.CurrentPoint;
                        if (source != null && projection != null) p = projection.ConvertFromGeographic(source.ConvertToGeographic(p));
                        if (ux == null) { ux = p.X.SourceUnitOfMeasure; uy = p.Y.SourceUnitOfMeasure; }
                        double x = BaseNumber.ValueIn(p.X, ux), y = BaseNumber.ValueIn(p.Y, uy);
                        n = Math.Max(n, y); s = Math.Min(s, y); e = Math.Max(e, x); w = Math.Min(w, x);
                    }
                }
            }
            if (ux != null) extent.Set(new BaseNumber(n, uy), new BaseNumber(s, uy), new BaseNumber(e, ux), new BaseNumber(w, ux));
            return extent;
        }
    }

    public class DefPoint : IPoint
    {
        public BaseNumber XNumber { get; set; }
        public BaseNumber YNumber { get; set; }
        [JsonIgnore] public INumber X => XNumber;
        [JsonIgnore] public INumber Y => YNumber;
        [JsonIgnore] internal DefShapeLayerBase Layer { get; set; }

        public void SetXY(double x, double y)
        {
            XNumber = new BaseNumber(x, Layer.XUnit);
            YNumber = new BaseNumber(y, Layer.YUnit);
        }
    }

    public class DefPart : IPolygon
    {
        int _cursor = -1;
        public List<DefPoint> Points { get; set; } = new List<DefPoint>();
        [JsonIgnore] internal DefShapeLayerBase Layer { get; set; }

        [JsonIgnore] public int Count => Points.Count;
        public void ResetPointCursor() { _cursor = -1; }
        public bool MoveToNextPoint() => ++_cursor < Points.Count || (_cursor = Points.Count) < 0;
        [JsonIgnore] public IPoint CurrentPoint => Points[Math.Max(_cursor, 0)];

        public DefPoint NewPoint()
        {
            DefPoint p = new DefPoint { Layer = Layer };
            Points.Add(p);
            return p;
        }
    }

    public class DefShape : IShape
    {
        int _cursor = -1;
        public List<DefPart> Parts { get; set; } = new List<DefPart>();
        [JsonIgnore] internal DefShapeLayerBase Layer { get; set; }

        public void ResetPartCursor() { _cursor = -1; }
        public bool MoveToNextPart() => ++_cursor < Parts.Count || (_cursor = Parts.Count) < 0;
        /// <summary>The first part until the cursor moves on (G5 A.7).</summary>
        [JsonIgnore] public IPart CurrentPart => Parts[Math.Max(_cursor, 0)];

        public DefPart NewPart()
        {
            DefPart p = new DefPart { Layer = Layer };
            Parts.Add(p);
            return p;
        }
    }

    /// <summary>One value per shape of a layer, read and written at the layer's current shape.</summary>
    public class SpatialColumn : ISpatialValueDouble
    {
        public string Name { get; set; }
        public List<double> Values { get; set; } = new List<double>();
        [JsonIgnore] internal DefShapeLayerBase Layer { get; set; }

        [JsonIgnore]
        public double Value
        {
            get { return Layer.CurrentIndex < Values.Count ? Values[Layer.CurrentIndex] : double.NaN; }
            set { while (Values.Count <= Layer.CurrentIndex) Values.Add(double.NaN); Values[Layer.CurrentIndex] = value; }
        }
    }

    /// <summary>A layer of shapes with a shape cursor; NewShape adds a shape and makes it current.</summary>
    public class DefShapeLayerBase : ISpatialShapeLayer, ISpatiallyProjected
    {
        int _cursor = -1;

        public DefShapeLayerBase(SpatialShapeLayerType shapeLayerType, UnitOfMeasure xUnit, UnitOfMeasure yUnit)
        {
            ShapeLayerType = shapeLayerType; XUnit = xUnit; YUnit = yUnit;
        }

        public SpatialShapeLayerType ShapeLayerType { get; }
        public UnitOfMeasure XUnit { get; }
        public UnitOfMeasure YUnit { get; }
        public SpatialProjection SourceProjection { get; set; }
        public List<DefShape> Shapes { get; set; } = new List<DefShape>();
        public List<SpatialColumn> Columns { get; set; } = new List<SpatialColumn>();

        [JsonIgnore] internal int CurrentIndex => Math.Max(_cursor, 0);
        [JsonIgnore] public long ShapeCount => Shapes.Count;
        public void ResetShapeCursor() { _cursor = -1; }
        public bool MoveToNextShape()
        {
            if (++_cursor >= Shapes.Count) { _cursor = Shapes.Count; return false; }
            Shapes[_cursor].ResetPartCursor();
            return true;
        }
        [JsonIgnore] public IShape CurrentShape => Shapes[CurrentIndex];

        public DefShape NewShape()
        {
            DefShape s = new DefShape { Layer = this };
            Shapes.Add(s);
            _cursor = Shapes.Count - 1;
            return s;
        }

        /// <summary>A double column (one value a shape) bound to the current shape.</summary>
        public ISpatialValueDouble AddSpatialValueDouble() => Column("Value" + Columns.Count);

        /// <summary>The named column, made when missing.</summary>
        public SpatialColumn Column(string name)
        {
            SpatialColumn c = Columns.Find(x => x.Name == name);
            if (c == null) Columns.Add(c = new SpatialColumn { Name = name });
            c.Layer = this;
            return c;
        }

        /// <summary>Links shapes, parts, points and columns back to this layer (after loading).</summary>
        [OnDeserialized]
        internal void Relink(StreamingContext context)
        {
            foreach (DefShape s in Shapes)
            {
                s.Layer = this;
                foreach (DefPart p in s.Parts) { p.Layer = this; foreach (DefPoint q in p.Points) q.Layer = this; }
            }
            foreach (SpatialColumn c in Columns) c.Layer = this;
        }
    }

    public class DefPointShapeLayer : DefShapeLayerBase
    {
        public DefPointShapeLayer(UnitOfMeasure xUnit, UnitOfMeasure yUnit) : base(SpatialShapeLayerType.Point, xUnit, yUnit) { }
    }

    public class DefLineShapeLayer : DefShapeLayerBase
    {
        public DefLineShapeLayer(UnitOfMeasure xUnit, UnitOfMeasure yUnit) : base(SpatialShapeLayerType.Line, xUnit, yUnit) { }
    }

    public class DefPolygonShapeLayer : DefShapeLayerBase
    {
        public DefPolygonShapeLayer(UnitOfMeasure xUnit, UnitOfMeasure yUnit) : base(SpatialShapeLayerType.Polygon, xUnit, yUnit) { }
    }
}

namespace RallaRia.VALVIDEX.SpatialTools.Common { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.SpatialTools.DotSpatial { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
namespace RallaRia.VALVIDEX.SpatialTools.Interfaces.Operation { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }
