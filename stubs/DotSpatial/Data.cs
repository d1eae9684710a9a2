// Stands in for DotSpatial.Data 1.x (not served by a registry): FeatureSet, Feature, FeatureList and the enums
// the parts use. Every feature of a set owns one row of the set's DataTable, in feature order. Shapefiles
// (.shp/.shx/.dbf/.prj) are read and written by NetTopologySuite.IO.Esri.Shapefile; overlay work is done by
// NetTopologySuite; reprojection by ProjNET (see Projections.cs).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using DotSpatial.Projections;
using DotSpatial.Topology;
using NetTopologySuite.IO.Esri;
using NetTopologySuite.IO.Esri.Dbf.Fields;
using NetTopologySuite.IO.Esri.Shapefiles.Writers;
using Nts = NetTopologySuite.Geometries;
using NtsFeatures = NetTopologySuite.Features;

namespace DotSpatial.Data
{
    /// <summary>
    /// Keeps features, their DataTable rows and a cached list of envelopes in step through
    /// FeatureList, whose insert hook gives a feature a new row when its row is not in the set's
    /// table and whose remove hook drops that row. Both hooks clear the envelopes, and
    /// SelectIndices rebuilds them when they are missing or their count no longer matches the
    /// features. Geometric work turns features into NetTopologySuite geometries through
    /// FeatureExt.ToNts, and any shapes it produces come back through Geometry.FromNts. Open and
    /// SaveAs map between the shapefile's numeric shape types, DBF field kinds and DataTable column
    /// types.
    /// </summary>
    public enum CoordinateType { Regular = 0, M = 1, Z = 2 }

    public enum ShapeType
    {
        NullShape = 0, Point = 1, PolyLine = 3, Polygon = 5, MultiPoint = 8, PointZ = 11, PolyLineZ = 13, PolygonZ = 15,
        MultiPointZ = 18, PointM = 21, PolyLineM = 23, PolygonM = 25, MultiPointM = 28, MultiPatch = 31
    }

    public enum ShapeRelateType { Intersecting, Contains, All }
    public enum FieldJoinType { None, LocalOnly, ForeignOnly, All }

    public interface IProgressHandler
    {
        void Progress(string key, int percent, string message);
    }

    public class Extent
    {
        public double MinX, MinY, MaxX, MaxY;
        public Extent() { }
        public Extent(double[] xyxy) : this(xyxy[0], xyxy[1], xyxy[2], xyxy[3]) { }
        public Extent(double xMin, double yMin, double xMax, double yMax) { MinX = xMin; MinY = yMin; MaxX = xMax; MaxY = yMax; }
        internal Nts.Envelope ToEnvelope() { return new Nts.Envelope(MinX, MaxX, MinY, MaxY); }
    }

    public interface IFeature
    {
        IBasicGeometry BasicGeometry { get; set; }
        IList<Coordinate> Coordinates { get; }
        string GeometryType { get; }
        FeatureType FeatureType { get; }
        ShapeType ShapeType { get; set; }
        DataRow DataRow { get; set; }
        IFeatureSet ParentFeatureSet { get; set; }
        bool Intersects(IFeature other);
    }

    public class Feature : IFeature
    {
        ShapeType _shapeType;

        public Feature() { }
        public Feature(IBasicGeometry geometry) { BasicGeometry = geometry; }

        public Feature(FeatureType type, IEnumerable<Coordinate> coords)
        {
            switch (type)
            {
                case FeatureType.Point: BasicGeometry = new Point(coords.First()); break;
                case FeatureType.MultiPoint: BasicGeometry = new MultiPoint(coords); break;
                case FeatureType.Line: BasicGeometry = new LineString(coords); break;
                default: BasicGeometry = new Polygon(coords); break;
            }
        }

        public IBasicGeometry BasicGeometry { get; set; }
        public IList<Coordinate> Coordinates { get { return BasicGeometry?.Coordinates ?? new List<Coordinate>(); } }
        public string GeometryType { get { return BasicGeometry?.GeometryType; } }
        public DataRow DataRow { get; set; }
        public IFeatureSet ParentFeatureSet { get; set; }

        /// <summary>From the geometry; a feature without one is a point feature (or what its ShapeType says).</summary>
        public FeatureType FeatureType
        {
            get
            {
                if (BasicGeometry != null) return BasicGeometry.FeatureType;
                switch (_shapeType)
                {
                    case ShapeType.PolyLine: case ShapeType.PolyLineZ: case ShapeType.PolyLineM: return FeatureType.Line;
                    case ShapeType.Polygon: case ShapeType.PolygonZ: case ShapeType.PolygonM: return FeatureType.Polygon;
                    case ShapeType.MultiPoint: case ShapeType.MultiPointZ: case ShapeType.MultiPointM: return FeatureType.MultiPoint;
                    default: return FeatureType.Point;
                }
            }
        }

        public ShapeType ShapeType { get { return _shapeType; } set { _shapeType = value; } }

        public bool Intersects(IFeature other) { return FeatureExt.ToNts(this).Intersects(FeatureExt.ToNts(other)); }
    }

    public interface IFeatureList : IList<IFeature> { }

    /// <summary>The features of a set. Adding a feature adds its row to the set's table; removing it removes the row.</summary>
    public class FeatureList : Collection<IFeature>, IFeatureList
    {
        readonly FeatureSet _parent;
        internal FeatureList(FeatureSet parent) { _parent = parent; }
        internal FeatureSet Parent { get { return _parent; } }

        protected override void InsertItem(int index, IFeature item)
        {
            DataRow old = item.DataRow;
            if (old == null || old.Table != _parent.DataTable)
            {
                DataRow row = _parent.DataTable.NewRow();
                if (old != null)
                    foreach (DataColumn c in _parent.DataTable.Columns)
                        if (old.Table.Columns.Contains(c.ColumnName)) row[c] = old[c.ColumnName];
                _parent.DataTable.Rows.InsertAt(row, index);
                item.DataRow = row;
            }
            item.ParentFeatureSet = _parent;
            _parent._envelopes = null;
            base.InsertItem(index, item);
        }

        protected override void RemoveItem(int index)
        {
            DataRow row = this[index].DataRow;
            if (row != null && row.Table == _parent.DataTable) _parent.DataTable.Rows.Remove(row);
            _parent._envelopes = null;
            base.RemoveItem(index);
        }

        protected override void ClearItems()
        {
            _parent.DataTable.Rows.Clear();
            base.ClearItems();
        }
    }

    public static class FeatureListExt
    {
        /// <summary>Adds a point feature.</summary>
        public static IFeature Add(this IFeatureList list, Coordinate c) { return list.Add(new Point(c)); }

        public static IFeature Add(this IFeatureList list, IBasicGeometry g)
        {
            var f = new Feature(g);
            list.Add(f);
            return f;
        }

        /// <summary>On a point set, one point feature per coordinate; otherwise one line or polygon.</summary>
        public static void Add(this IFeatureList list, IEnumerable<Coordinate> coords)
        {
            FeatureType type = (list as FeatureList)?.Parent.FeatureType ?? FeatureType.Point;
            if (type == FeatureType.Point || type == FeatureType.Unspecified)
                foreach (Coordinate c in coords) list.Add(new Point(c));
            else list.Add(new Feature(type, coords));
        }
    }

    public static class FeatureExt
    {
        static readonly Nts.GeometryFactory Factory = new Nts.GeometryFactory();

        internal static Nts.Geometry ToNts(IFeature f) { return ((Geometry)f.BasicGeometry).ToNts(Factory, true); }

        /// <summary>The part of self that other does not cover.</summary>
        public static IFeature Difference(IFeature self, IFeature other)
        {
            return new Feature(Geometry.FromNts(ToNts(self).Difference(ToNts(other))));
        }

        public static IFeature Centroid(this IFeature self)
        {
            return new Feature(Geometry.FromNts(ToNts(self).Centroid));
        }
    }

    public class ShapeRange
    {
        public List<PartRange> Parts { get; } = new List<PartRange>();
    }

    public class PartRange
    {
        public int StartIndex { get; set; }
        public List<Segment> Segments { get; } = new List<Segment>();
    }

    public interface IFeatureSet
    {
        IFeatureList Features { get; }
        DataTable DataTable { get; set; }
        FeatureType FeatureType { get; set; }
        CoordinateType CoordinateType { get; set; }
        ProjectionInfo Projection { get; set; }
        string Filename { get; set; }
        List<ShapeRange> ShapeIndices { get; }
        IFeature AddFeature(IBasicGeometry geometry);
        IFeature AddFeature(IFeature feature);
        IFeature GetFeature(int index);
        List<int> SelectIndices(Extent region);
        List<IFeature> SelectByAttribute(string filterExpression);
        DataColumn[] GetColumns();
        DataColumn GetColumn(string name);
        void CopyTableSchema(IFeatureSet source);
        void CopyFeatures(IFeatureSet source, bool copyAttributes);
        IFeatureSet UnionShapes(ShapeRelateType style);
        IFeatureSet Intersection(IFeatureSet other, FieldJoinType joinType, IProgressHandler progHandler);
        void Reproject(ProjectionInfo targetProjection);
        void FillAttributes();
        void SaveAs(string fileName, bool overwrite);
        void Close();
    }

    public class FeatureSet : IFeatureSet
    {
        readonly FeatureList _features;
        DataTable _table = new DataTable();

        public FeatureSet() { _features = new FeatureList(this); Projection = new ProjectionInfo(); }
        public FeatureSet(FeatureType featureType) : this() { FeatureType = featureType; }

        /// <summary>A set of copies of the given features, with the columns and values of their rows.</summary>
        public FeatureSet(IList<IFeature> features) : this()
        {
            if (features.Count == 0) return;
            FeatureType = features[0].FeatureType;
            if (features[0].DataRow != null) _table = features[0].DataRow.Table.Clone();
            CoordinateType = features.Any(f => f.Coordinates.Any(c => !double.IsNaN(c.Z))) ? CoordinateType.Z : CoordinateType.Regular;
            foreach (IFeature f in features) _features.Add(new Feature(f.BasicGeometry) { DataRow = f.DataRow });
        }

        public IFeatureList Features { get { return _features; } }
        /// <summary>A table set here gives its rows to the features by position (row i to feature i).</summary>
        public DataTable DataTable
        {
            get { return _table; }
            set
            {
                _table = value;
                for (int i = 0; i < _features.Count; i++) _features[i].DataRow = i < value.Rows.Count ? value.Rows[i] : null;
            }
        }
        public FeatureType FeatureType { get; set; }
        public CoordinateType CoordinateType { get; set; }
        public ProjectionInfo Projection { get; set; }
        public string Filename { get; set; }

        public List<ShapeRange> ShapeIndices
        {
            get
            {
                var list = new List<ShapeRange>();
                int start = 0;
                foreach (IFeature f in _features)
                {
                    var sr = new ShapeRange();
                    foreach (IList<Coordinate> part in Parts(f.BasicGeometry))
                    {
                        var pr = new PartRange { StartIndex = start };
                        for (int i = 0; i + 1 < part.Count; i++) pr.Segments.Add(new Segment(part[i], part[i + 1]));
                        sr.Parts.Add(pr);
                        start += part.Count;
                    }
                    list.Add(sr);
                }
                return list;
            }
        }

        static IEnumerable<IList<Coordinate>> Parts(IBasicGeometry g)
        {
            switch (g)
            {
                case Polygon p: return new[] { p.ExteriorRing.Coordinates }.Concat(p.Holes.Select(h => h.Coordinates));
                case MultiPolygon mp: return mp.Polygons.SelectMany(Parts);
                case MultiLineString ml: return ml.LineStrings.Select(l => l.Coordinates);
                case null: return new IList<Coordinate>[0];
                default: return new[] { g.Coordinates };
            }
        }

        public IFeature AddFeature(IBasicGeometry geometry) { return _features.Add(geometry); }

        /// <summary>A feature of another set is added as a copy (same geometry, values of its row); a free one is taken as it is.</summary>
        public IFeature AddFeature(IFeature feature)
        {
            if (feature.ParentFeatureSet != null && feature.ParentFeatureSet != this)
                feature = new Feature(feature.BasicGeometry) { DataRow = feature.DataRow };
            _features.Add(feature);
            return feature;
        }

        public IFeature GetFeature(int index) { return _features[index]; }

        internal List<Nts.Envelope> _envelopes;

        /// <summary>Indices of the features whose envelope touches the region.</summary>
        public List<int> SelectIndices(Extent region)
        {
            if (_envelopes == null || _envelopes.Count != _features.Count)
                _envelopes = _features.Select(f => f.BasicGeometry == null ? new Nts.Envelope() : FeatureExt.ToNts(f).EnvelopeInternal).ToList();
            var env = region.ToEnvelope();
            var result = new List<int>();
            for (int i = 0; i < _envelopes.Count; i++)
                if (_envelopes[i].Intersects(env)) result.Add(i);
            return result;
        }

        /// <summary>DotSpatial filter syntax ([FIELD] &gt;= '400' AND ...) is DataTable.Select syntax.</summary>
        public List<IFeature> SelectByAttribute(string filterExpression)
        {
            var byRow = _features.Where(f => f.DataRow != null).ToDictionary(f => f.DataRow);
            return _table.Select(filterExpression).Where(byRow.ContainsKey).Select(r => byRow[r]).ToList();
        }

        public DataColumn[] GetColumns() { return _table.Columns.Cast<DataColumn>().ToArray(); }
        public DataColumn GetColumn(string name) { return _table.Columns[name]; }

        public void CopyTableSchema(IFeatureSet source)
        {
            foreach (DataColumn c in source.DataTable.Columns)
                if (!_table.Columns.Contains(c.ColumnName)) _table.Columns.Add(c.ColumnName, c.DataType);
        }

        public void CopyFeatures(IFeatureSet source, bool copyAttributes)
        {
            if (copyAttributes) CopyTableSchema(source);
            foreach (IFeature f in source.Features)
                _features.Add(new Feature(f.BasicGeometry) { DataRow = copyAttributes ? f.DataRow : null });
        }

        /// <summary>All shapes merged into one.</summary>
        public IFeatureSet UnionShapes(ShapeRelateType style)
        {
            var result = new FeatureSet(FeatureType) { Projection = Projection, CoordinateType = CoordinateType };
            if (_features.Count > 0)
                result.AddFeature(Geometry.FromNts(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(_features.Select(FeatureExt.ToNts).ToList())));
            return result;
        }

        /// <summary>The overlap of each pair of features, with the attributes of both.</summary>
        public IFeatureSet Intersection(IFeatureSet other, FieldJoinType joinType, IProgressHandler progHandler)
        {
            var result = new FeatureSet(FeatureType) { Projection = Projection, CoordinateType = CoordinateType };
            if (joinType == FieldJoinType.All || joinType == FieldJoinType.LocalOnly) result.CopyTableSchema(this);
            if (joinType == FieldJoinType.All || joinType == FieldJoinType.ForeignOnly) result.CopyTableSchema(other);
            foreach (IFeature a in _features)
                foreach (IFeature b in other.Features)
                {
                    Nts.Geometry g = FeatureExt.ToNts(a).Intersection(FeatureExt.ToNts(b));
                    if (g.IsEmpty || g.Dimension != FeatureExt.ToNts(a).Dimension) continue;
                    IFeature f = result.AddFeature(Geometry.FromNts(g));
                    foreach (DataRow src in new[] { b.DataRow, a.DataRow })
                        if (src != null)
                            foreach (DataColumn c in result.DataTable.Columns)
                                if (src.Table.Columns.Contains(c.ColumnName)) f.DataRow[c] = src[c.ColumnName];
                }
            return result;
        }

        /// <summary>Transforms every coordinate in place and takes the target projection.</summary>
        public void Reproject(ProjectionInfo targetProjection)
        {
            var coords = _features.SelectMany(f => Parts(f.BasicGeometry).SelectMany(p => p)).Distinct().ToList();
            var xy = new double[coords.Count * 2];
            for (int i = 0; i < coords.Count; i++) { xy[2 * i] = coords[i].X; xy[2 * i + 1] = coords[i].Y; }
            if (coords.Count > 0) DotSpatial.Projections.Reproject.ReprojectPoints(xy, null, Projection, targetProjection, 0, coords.Count);
            for (int i = 0; i < coords.Count; i++) { coords[i].X = xy[2 * i]; coords[i].Y = xy[2 * i + 1]; }
            Projection = targetProjection;
            _envelopes = null;
        }

        /// <summary>Attributes are read with the shapes, so there is nothing left to fill.</summary>
        public void FillAttributes() { }

        public void Close() { }

        /// <summary>
        /// Windows paths (c:\...) as the file APIs of the platform take them: '/' for '\', and, as on
        /// Windows, letter case ignored where a folder or file of the path already exists.
        /// </summary>
        static string Local(string path)
        {
            if (Path.DirectorySeparatorChar != '/') return path;
            string result = null;
            foreach (string part in path.Replace('\\', '/').Split('/'))
            {
                string dir = result == null ? "." : result == "" ? "/" : result, name = part;
                if (part != "" && Directory.Exists(dir) && !File.Exists(Path.Combine(dir, part)) && !Directory.Exists(Path.Combine(dir, part)))
                    name = Directory.GetFileSystemEntries(dir).Select(Path.GetFileName)
                        .FirstOrDefault(e => string.Equals(e, part, StringComparison.OrdinalIgnoreCase)) ?? part;
                result = result == null ? name : result + "/" + name;
            }
            return result;
        }

        public static IFeatureSet Open(string fileName)
        {
            var fs = new FeatureSet { Filename = fileName };
            fileName = Local(fileName);
            using (var reader = Shapefile.OpenRead(fileName))
            {
                ShapeType st = (ShapeType)(int)Shapefile.GetShapeType(fileName);
                fs.FeatureType = new Feature { ShapeType = st }.FeatureType;
                fs.CoordinateType = st == ShapeType.PointZ || st == ShapeType.PolyLineZ || st == ShapeType.PolygonZ || st == ShapeType.MultiPointZ
                    ? CoordinateType.Z : st >= ShapeType.PointM ? CoordinateType.M : CoordinateType.Regular;
                foreach (DbfField field in reader.Fields)
                    fs._table.Columns.Add(field.Name, ColumnType(field));
                if (!string.IsNullOrWhiteSpace(reader.Projection))
                    fs.Projection = ProjectionInfo.FromEsriString(reader.Projection);
                while (reader.Read(out bool deleted))
                {
                    if (deleted) continue;
                    DataRow row = fs._table.NewRow();
                    for (int i = 0; i < reader.Fields.Count; i++)
                        row[i] = reader.Fields[i].Value ?? DBNull.Value;
                    fs._table.Rows.Add(row);
                    fs._features.Add(new Feature(reader.Geometry.IsEmpty ? null : Geometry.FromNts(reader.Geometry)) { DataRow = row });
                }
            }
            return fs;
        }

        static Type ColumnType(DbfField f)
        {
            switch (f)
            {
                case DbfCharacterField _: return typeof(string);
                case DbfNumericInt32Field _: return typeof(int);
                case DbfNumericInt64Field _: return typeof(long);
                case DbfNumericDecimalField _: return typeof(decimal);
                case DbfDateField _: return typeof(DateTime);
                case DbfLogicalField _: return typeof(bool);
                default: return typeof(double);
            }
        }

        /// <summary>
        /// Writes .shp/.shx/.dbf (and .prj when the projection is known). Z sets are written as *Z shapes;
        /// field names are cut to the 10 characters a DBF holds and kept unique; a table without columns
        /// gets an FID field. A feature whose geometry the set's shape type can't hold is written as a null shape.
        /// </summary>
        public void SaveAs(string fileName, bool overwrite)
        {
            string dir = Path.GetDirectoryName(Path.GetFullPath(Local(fileName)));
            Directory.CreateDirectory(dir);
            string stem = Path.Combine(dir, Path.GetFileNameWithoutExtension(Local(fileName)));
            foreach (string ext in new[] { ".shp", ".shx", ".dbf", ".prj", ".cpg" })
                if (File.Exists(stem + ext))
                {
                    if (!overwrite) throw new IOException(stem + ext + " exists");
                    File.Delete(stem + ext);
                }

            FeatureType type = FeatureType != FeatureType.Unspecified ? FeatureType
                : _features.Select(f => f.FeatureType).FirstOrDefault();
            bool z = CoordinateType == CoordinateType.Z;
            NetTopologySuite.IO.Esri.ShapeType st;
            switch (type)
            {
                case FeatureType.Line: st = z ? NetTopologySuite.IO.Esri.ShapeType.PolyLineZM : NetTopologySuite.IO.Esri.ShapeType.PolyLine; break;
                case FeatureType.Polygon: st = z ? NetTopologySuite.IO.Esri.ShapeType.PolygonZM : NetTopologySuite.IO.Esri.ShapeType.Polygon; break;
                case FeatureType.MultiPoint: st = z ? NetTopologySuite.IO.Esri.ShapeType.MultiPointZM : NetTopologySuite.IO.Esri.ShapeType.MultiPoint; break;
                default: st = z ? NetTopologySuite.IO.Esri.ShapeType.PointZM : NetTopologySuite.IO.Esri.ShapeType.Point; break;
            }

            var fields = new List<DbfField>();
            var names = new List<string>();
            foreach (DataColumn c in _table.Columns)
            {
                string name = c.ColumnName.Length > 10 ? c.ColumnName.Substring(0, 10) : c.ColumnName;
                for (int n = 1; names.Contains(name, StringComparer.OrdinalIgnoreCase); n++)
                    name = name.Substring(0, Math.Min(name.Length, 10 - n.ToString().Length)) + n;
                names.Add(name);
                fields.Add(Field(name, c));
            }
            if (fields.Count == 0) fields.Add(new DbfNumericInt32Field("FID"));

            var options = new ShapefileWriterOptions(st, fields.ToArray()) { Encoding = new UTF8Encoding(false) };
            if (Projection?.Wkt != null) options.Projection = Projection.ToEsriString();
            var factory = new Nts.GeometryFactory();
            using (ShapefileWriter writer = Shapefile.OpenWrite(stem + ".shp", options))
            {
                for (int i = 0; i < _features.Count; i++)
                {
                    IFeature f = _features[i];
                    Nts.Geometry g = f.BasicGeometry == null ? null : ((Geometry)f.BasicGeometry).ToNts(factory, z);
                    if (g is Nts.Polygon || g is Nts.MultiPolygon) g = ShellsClockwise(g, factory);
                    writer.Geometry = Fits(g, type) ? g : NullShape(type, factory);
                    for (int k = 0; k < fields.Count; k++)
                        fields[k].Value = _table.Columns.Count == 0 ? (object)i : Value(f.DataRow?.Table == _table ? f.DataRow[k] : null, fields[k]);
                    writer.Write();
                }
            }
            Filename = fileName;
        }

        /// <summary>Whether a shape of the file's type can hold the geometry (a point added to a polygon set can't).</summary>
        static bool Fits(Nts.Geometry g, FeatureType type)
        {
            switch (type)
            {
                case FeatureType.Line: return g is Nts.LineString || g is Nts.MultiLineString;
                case FeatureType.Polygon: return g is Nts.Polygon || g is Nts.MultiPolygon;
                case FeatureType.MultiPoint: return g is Nts.Point || g is Nts.MultiPoint;
                default: return g is Nts.Point;
            }
        }

        /// <summary>An empty shape of the file's type: written as a null shape, so the feature keeps its record and row.</summary>
        static Nts.Geometry NullShape(FeatureType type, Nts.GeometryFactory f)
        {
            switch (type)
            {
                case FeatureType.Line: return f.CreateLineString();
                case FeatureType.Polygon: return f.CreatePolygon();
                case FeatureType.MultiPoint: return f.CreateMultiPoint();
                default: return f.CreatePoint();
            }
        }

        static DbfField Field(string name, DataColumn c)
        {
            Type t = c.DataType;
            if (t == typeof(int) || t == typeof(short) || t == typeof(byte)) return new DbfNumericInt32Field(name);
            if (t == typeof(long)) return new DbfNumericInt64Field(name);
            if (t == typeof(double) || t == typeof(float) || t == typeof(decimal)) return new DbfNumericDoubleField(name);
            if (t == typeof(DateTime)) return new DbfDateField(name);
            if (t == typeof(bool)) return new DbfLogicalField(name);
            int len = c.Table.Rows.Cast<DataRow>().Select(r => r[c] is DBNull ? 0 : Encoding.UTF8.GetByteCount(r[c].ToString())).DefaultIfEmpty(0).Max();
            return new DbfCharacterField(name, Math.Min(254, Math.Max(1, len)));
        }

        static object Value(object v, DbfField f)
        {
            if (v == null || v is DBNull) return null;
            switch (f)
            {
                case DbfCharacterField _: return v.ToString();
                case DbfNumericInt32Field _: return Convert.ToInt32(v);
                case DbfNumericInt64Field _: return Convert.ToInt64(v);
                case DbfNumericDoubleField _: return Convert.ToDouble(v);
                default: return v;
            }
        }

        /// <summary>Shapefile polygons have clockwise shells and counter-clockwise holes.</summary>
        static Nts.Geometry ShellsClockwise(Nts.Geometry g, Nts.GeometryFactory f)
        {
            Nts.LinearRing Orient(Nts.LinearRing r, bool cw)
            {
                return NetTopologySuite.Algorithm.Orientation.IsCCW(r.CoordinateSequence) == cw ? (Nts.LinearRing)r.Reverse() : r;
            }
            Nts.Polygon Fix(Nts.Polygon p)
            {
                return f.CreatePolygon(Orient(p.Shell, true), p.Holes.Select(h => Orient(h, false)).ToArray());
            }
            if (g is Nts.Polygon poly) return Fix(poly);
            return f.CreateMultiPolygon(((Nts.MultiPolygon)g).Geometries.Cast<Nts.Polygon>().Select(Fix).ToArray());
        }
    }
}
