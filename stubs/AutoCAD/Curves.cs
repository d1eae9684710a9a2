// Stand-in for the AutoCAD entity classes (curves, points, text, hatch, blocks, tables) of the AutoCAD host.
// Curves are worked on as their vertex chains (straight segments; arcs of bulged polylines are taken as chords).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Exception = Autodesk.AutoCAD.Runtime.Exception;
using Newtonsoft.Json.Linq;
using AcColor = Autodesk.AutoCAD.Colors.Color;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class Curve : Entity
    {
        internal abstract List<Point3d> Chain { get; }
        internal abstract bool ClosedChain { get; }
        internal List<Point3d> Path { get { var c = Chain; if (ClosedChain && c.Count > 1) c = c.Concat(new[] { c[0] }).ToList(); return c; } }
        internal override IEnumerable<Point3d> ExtentPoints() => Chain;

        public virtual Point3d StartPoint { get => Path[0]; set { } }
        public virtual Point3d EndPoint { get => Path[Path.Count - 1]; set { } }
        public virtual bool Closed { get => ClosedChain; set { } }
        public virtual double Length { get { var p = Path; double s = 0; for (int i = 1; i < p.Count; i++) s += p[i - 1].DistanceTo(p[i]); return s; } }
        public virtual double Area
        {
            get { var p = Chain; double s = 0; for (int i = 0; i < p.Count; i++) { var a = p[i]; var b = p[(i + 1) % p.Count]; s += a.X * b.Y - b.X * a.Y; } return Math.Abs(s) / 2; }
        }
        Point3d GetPointAtParameter(double t)
        {
            var p = Path; if (t <= 0) return p[0]; if (t >= p.Count - 1) return p[p.Count - 1];
            int i = (int)Math.Floor(t); double f = t - i; return p[i] + (p[i + 1] - p[i]) * f;
        }
        double GetParameterAtDistance(double d)
        {
            var p = Path; if (d < 0 || d > Length + 1e-9) throw new Exception(ErrorStatus.InvalidInput);
            for (int i = 0; i < p.Count - 1; i++) { double l = p[i].DistanceTo(p[i + 1]); if (d <= l || i == p.Count - 2) return i + (l == 0 ? 0 : Math.Min(1, d / l)); d -= l; }
            return 0;
        }
        public Point3d GetPointAtDist(double d) => GetPointAtParameter(GetParameterAtDistance(d));
        public double GetParameterAtPoint(Point3d pt)
        {
            var p = Path; double best = double.MaxValue, par = 0;
            for (int i = 0; i < p.Count - 1; i++)
            {
                double f = Project(p[i], p[i + 1], pt, false, out var q); double d = Dist2d(q, pt);
                if (d < best - 1e-12) { best = d; par = i + f; }
            }
            if (best > 1e-6 * Math.Max(1, Length)) throw new Exception(ErrorStatus.PointNotOnEntity, "ePointNotOnEntity");
            return par;
        }
        public Point3d GetClosestPointTo(Point3d pt, bool extend)
        {
            var p = Path; double best = double.MaxValue; Point3d r = p[0];
            for (int i = 0; i < p.Count - 1; i++)
            {
                bool ext = extend && !ClosedChain && (i == 0 || i == p.Count - 2);
                Project(p[i], p[i + 1], pt, ext, out var q);
                double d = Dist2d(q, pt); if (d < best) { best = d; r = q; }
            }
            return r;
        }
        static double Dist2d(Point3d a, Point3d b) => Math.Sqrt((a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y));
        static double Project(Point3d a, Point3d b, Point3d pt, bool extend, out Point3d q)
        {
            double dx = b.X - a.X, dy = b.Y - a.Y, l2 = dx * dx + dy * dy;
            double f = l2 == 0 ? 0 : ((pt.X - a.X) * dx + (pt.Y - a.Y) * dy) / l2;
            if (!extend) f = Math.Max(0, Math.Min(1, f));
            q = a + (b - a) * f; return f;
        }

        // Offset: each segment moved by the distance (positive to the right of the direction), joined at mitres.
        public virtual DBObjectCollection GetOffsetCurves(double d)
        {
            var c = Chain.Select(x => x.Convert2d()).ToList(); bool closed = ClosedChain; int n = c.Count;
            var res = new List<Point2d>();
            Func<int, (Point2d, Point2d)> seg = i => { var a = c[i]; var b = c[(i + 1) % n]; var v = b - a; double l = v.Length; var nr = new Vector2d(v.Y / l, -v.X / l) * d; return (a + nr, b + nr); };
            int segs = closed ? n : n - 1;
            for (int i = 0; i < n; i++)
            {
                bool hasPrev = closed || i > 0, hasNext = closed || i < n - 1;
                if (!hasPrev) { res.Add(seg(0).Item1); continue; }
                if (!hasNext) { res.Add(seg(segs - 1).Item2); continue; }
                var s1 = seg((i - 1 + segs) % segs); var s2 = seg(i % segs);
                res.Add(LineLine(s1.Item1, s1.Item2, s2.Item1, s2.Item2, out var x) ? x : s2.Item1);
            }
            // Every curve type gets a single Polyline back here, even a Line, whereas AutoCAD
            // returns curves of the source's own kind, so offsetting a Line gives a Line.
            var pl = new Polyline();
            for (int i = 0; i < res.Count; i++) pl.AddVertexAt(i, res[i], 0, 0, 0);
            pl.Closed = closed; pl.Layer = Layer; pl.Color = Color; pl.Elevation = Chain[0].Z;
            return new DBObjectCollection { pl };
        }
        internal static bool LineLine(Point2d a, Point2d b, Point2d c, Point2d d, out Point2d x)
        {
            double den = (b.X - a.X) * (d.Y - c.Y) - (b.Y - a.Y) * (d.X - c.X);
            if (Math.Abs(den) < 1e-9 * (b - a).Length * (d - c).Length) { x = b; return false; }
            double t = ((c.X - a.X) * (d.Y - c.Y) - (c.Y - a.Y) * (d.X - c.X)) / den;
            x = new Point2d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y)); return true;
        }
        // Segment/segment intersection parameters (t along ab, u along cd).
        internal static bool SegSeg(Point3d a, Point3d b, Point3d c, Point3d d, out double t, out double u)
        {
            double den = (b.X - a.X) * (d.Y - c.Y) - (b.Y - a.Y) * (d.X - c.X); t = u = 0;
            if (Math.Abs(den) < 1e-12) return false;
            t = ((c.X - a.X) * (d.Y - c.Y) - (c.Y - a.Y) * (d.X - c.X)) / den;
            u = ((c.X - a.X) * (b.Y - a.Y) - (c.Y - a.Y) * (b.X - a.X)) / den;
            return true;
        }
    }

    internal static class EntityIntersections
    {
        static List<Point3d> PathOf(Entity e) => e is Curve c ? c.Path : e is DBPoint p ? new List<Point3d> { p.Position } : new List<Point3d>();
        static bool Open(Entity e) => e is Curve c && !c.ClosedChain;
        // Intersections of the two vertex chains; "extend" lets the end segments of an open curve run on as rays/lines.
        internal static void Find(Entity a, Entity b, Intersect mode, Point3dCollection outPts)
        {
            var pa = PathOf(a); var pb = PathOf(b);
            bool exA = (mode == Intersect.ExtendThis || mode == Intersect.ExtendBoth) && Open(a);
            bool exB = (mode == Intersect.ExtendArgument || mode == Intersect.ExtendBoth) && Open(b);
            for (int i = 0; i < pa.Count - 1; i++)
                for (int j = 0; j < pb.Count - 1; j++)
                {
                    if (!Curve.SegSeg(pa[i], pa[i + 1], pb[j], pb[j + 1], out double t, out double u)) continue;
                    double e = 1e-9;
                    bool okA = (t >= -e || (exA && i == 0)) && (t <= 1 + e || (exA && i == pa.Count - 2));
                    bool okB = (u >= -e || (exB && j == 0)) && (u <= 1 + e || (exB && j == pb.Count - 2));
                    if (!okA || !okB) continue;
                    var p = pa[i] + (pa[i + 1] - pa[i]) * t;
                    if (!outPts.Any(q => q.DistanceTo(p) < 1e-9)) outPts.Add(p);
                }
        }
    }

    public class Polyline : Curve
    {
        internal List<(Point2d p, double bulge, double sw, double ew)> v = new List<(Point2d, double, double, double)>();
        bool closed;
        public Polyline() { }
        public Polyline(int vertices) { }
        public double Elevation { get; set; }
        /// <summary>
        /// Only stored here, whereas AutoCAD also sets the start and end width of every segment
        /// when ConstantWidth is set; the widths held in v stay as they were.
        /// </summary>
        public double ConstantWidth { get; set; }
        public int NumberOfVertices => v.Count;
        public override bool Closed { get => closed; set => closed = value; }
        public void AddVertexAt(int index, Point2d p, double bulge, double startWidth, double endWidth) { v.Insert(index, (p, bulge, startWidth, endWidth)); }
        void SetPointAt(int index, Point2d p) { var x = v[index]; v[index] = (p, x.bulge, x.sw, x.ew); }
        public Point2d GetPoint2dAt(int i) => v[i].p;
        public Point3d GetPoint3dAt(int i) => new Point3d(v[i].p.X, v[i].p.Y, Elevation);
        internal override List<Point3d> Chain => v.Select(x => new Point3d(x.p.X, x.p.Y, Elevation)).ToList();
        internal override bool ClosedChain => closed;
        internal override void CloneParts() { v = new List<(Point2d, double, double, double)>(v); }
        /// <summary>
        /// Each transformed vertex loses its Z and Elevation stays unchanged, so a move along Z or
        /// a rotation out of the XY plane is flattened, whereas AutoCAD updates the elevation and
        /// normal.
        /// </summary>
        public override void TransformBy(Matrix3d m) { for (int i = 0; i < v.Count; i++) { var q = GetPoint3dAt(i).TransformBy(m); SetPointAt(i, q.Convert2d()); } }
        internal override void Save(JObject o)
        {
            base.Save(o); o["closed"] = closed; o["elevation"] = Elevation; if (ConstantWidth != 0) o["width"] = ConstantWidth;
            o["vertices"] = new JArray(v.Select(x => new JArray(x.p.X, x.p.Y, x.bulge, x.sw, x.ew)));
        }
        internal override void Load(JObject o)
        {
            base.Load(o); closed = (bool?)o["closed"] ?? false; Elevation = (double?)o["elevation"] ?? 0; ConstantWidth = (double?)o["width"] ?? 0;
            foreach (var x in o["vertices"] ?? new JArray())
                v.Add((new Point2d((double)x[0], (double)x[1]), x.Count() > 2 ? (double)x[2] : 0, x.Count() > 3 ? (double)x[3] : 0, x.Count() > 4 ? (double)x[4] : 0));
        }
    }

    public class Vertex2d : Entity
    {
        public Point3d Position { get; set; }
        public Vertex2d() { }
        internal Vertex2d(Point3d p) { Position = p; }
    }

    public class PolylineVertex3d : Entity
    {
        public Point3d Position { get; set; }
        public PolylineVertex3d() { }
        public PolylineVertex3d(Point3d p) { Position = p; }
    }

    // Old-style polylines: vertices are objects of their own, enumerated as ObjectIds.
    public abstract class VertexPolyline<TV> : Curve, IEnumerable where TV : Entity
    {
        internal List<TV> verts = new List<TV>();
        bool closed;
        public override bool Closed { get => closed; set => closed = value; }
        internal override bool ClosedChain => closed;
        internal abstract Point3d PosOf(TV v);
        internal abstract TV Make(Point3d p);
        internal override List<Point3d> Chain => verts.Where(x => !x.IsErased).Select(PosOf).ToList();
        /// <summary>
        /// Vertices can be appended before the polyline is in a database and are attached later by
        /// AttachVertices, whereas AutoCAD requires the polyline to be database-resident first and
        /// throws otherwise.
        /// </summary>
        internal ObjectId AddVertex(TV v)
        {
            verts.Add(v);
            if (db != null) db.Add(v, ObjectId);
            return v.ObjectId;
        }
        internal void AttachVertices() { foreach (var v in verts) if (v.Database == null) db.Add(v, ObjectId); }
        public IEnumerator GetEnumerator() { AttachVerticesIfNeeded(); return verts.Where(x => !x.IsErased).Select(x => (object)x.ObjectId).ToList().GetEnumerator(); }
        void AttachVerticesIfNeeded() { if (db != null) AttachVertices(); }
        internal override void CloneParts() { verts = verts.Select(x => (TV)x.Clone()).ToList(); }
        internal override void Save(JObject o) { base.Save(o); o["closed"] = closed; o["vertices"] = Pts(Chain); }
        internal override void Load(JObject o) { base.Load(o); closed = (bool?)o["closed"] ?? false; foreach (var p in Pts(o["vertices"])) verts.Add(Make(p)); }
    }

    public class Polyline2d : VertexPolyline<Vertex2d>
    {
        public Polyline2d() { }
        public ObjectId AppendVertex(Vertex2d v) => AddVertex(v);
        internal override Point3d PosOf(Vertex2d v) => v.Position;
        internal override Vertex2d Make(Point3d p) => new Vertex2d(p);
    }

    public class Polyline3d : VertexPolyline<PolylineVertex3d>
    {
        public Polyline3d() { }
        internal Polyline3d(Point3dCollection vertices, bool closed) { foreach (var p in vertices) verts.Add(new PolylineVertex3d(p)); Closed = closed; }
        public ObjectId AppendVertex(PolylineVertex3d v) => AddVertex(v);
        internal override Point3d PosOf(PolylineVertex3d v) => v.Position;
        internal override PolylineVertex3d Make(Point3d p) => new PolylineVertex3d(p);
    }

    public class Line : Curve
    {
        Point3d s, e;
        public Line() { }
        public Line(Point3d start, Point3d end) { s = start; e = end; }
        public override Point3d StartPoint { get => s; set => s = value; }
        public override Point3d EndPoint { get => e; set => e = value; }
        internal override List<Point3d> Chain => new List<Point3d> { s, e };
        internal override bool ClosedChain => false;
        public override void TransformBy(Matrix3d m) { s = s.TransformBy(m); e = e.TransformBy(m); }
        internal override void Save(JObject o) { base.Save(o); o["start"] = P(s); o["end"] = P(e); }
        internal override void Load(JObject o) { base.Load(o); s = P(o["start"]); e = P(o["end"]); }
    }

    public class DBPoint : Entity
    {
        public Point3d Position { get; set; }
        public DBPoint() { }
        public DBPoint(Point3d p) { Position = p; }
        internal override IEnumerable<Point3d> ExtentPoints() { yield return Position; }
        public override void TransformBy(Matrix3d m) { Position = Position.TransformBy(m); }
        internal override void Save(JObject o) { base.Save(o); o["position"] = P(Position); }
        internal override void Load(JObject o) { base.Load(o); Position = P(o["position"]); }
    }

    public class DBText : Entity
    {
        public Point3d Position { get; set; }
        public Point3d AlignmentPoint { get; set; }
        public string TextString { get; set; } = "";
        public double Height { get; set; } = 2.5;
        public double Rotation { get; set; }
        internal override IEnumerable<Point3d> ExtentPoints()
        {
            yield return Position; yield return new Point3d(Position.X + Height * 0.8 * (TextString ?? "").Length, Position.Y + Height, Position.Z);
        }
        /// <summary>
        /// Height and Rotation are left unchanged, so scaling or rotating text only moves its
        /// points, whereas AutoCAD scales the height and turns the rotation with the matrix.
        /// </summary>
        public override void TransformBy(Matrix3d m) { Position = Position.TransformBy(m); AlignmentPoint = AlignmentPoint.TransformBy(m); }
        internal override void Save(JObject o) { base.Save(o); o["position"] = P(Position); o["text"] = TextString; o["height"] = Height; o["rotation"] = Rotation; }
        internal override void Load(JObject o) { base.Load(o); Position = P(o["position"]); AlignmentPoint = Position; TextString = (string)o["text"] ?? ""; Height = (double?)o["height"] ?? 2.5; Rotation = (double?)o["rotation"] ?? 0; }
    }

    public class Hatch : Entity
    {
        internal List<List<Point3d>> loops = new List<List<Point3d>>();
        internal string PatternName = "SOLID";
        /// <summary>
        /// The areas of all loops are added, holes included, whereas AutoCAD's Hatch.Area subtracts
        /// inner loops (islands) from the outer boundary.
        /// </summary>
        public double Area
        {
            get { double s = 0; foreach (var l in loops) { double a = 0; for (int i = 0; i < l.Count; i++) { var p = l[i]; var q = l[(i + 1) % l.Count]; a += p.X * q.Y - q.X * p.Y; } s += Math.Abs(a) / 2; } return s; }
        }
        internal override IEnumerable<Point3d> ExtentPoints() => loops.SelectMany(x => x);
        internal override void CloneParts() { loops = loops.Select(l => new List<Point3d>(l)).ToList(); }
        internal override void Save(JObject o) { base.Save(o); o["pattern"] = PatternName; o["loops"] = new JArray(loops.Select(Pts)); }
        internal override void Load(JObject o) { base.Load(o); PatternName = (string)o["pattern"] ?? "SOLID"; foreach (var l in o["loops"] ?? new JArray()) loops.Add(Pts(l)); }
    }

    public class AttributeDefinition : DBText
    {
        public string Tag { get; set; } = "";
        public string Prompt { get; set; } = "";
        public bool Constant { get; set; }
        internal bool Invisible;
        public AttributeDefinition() { }
        /// <summary>
        /// The style argument is ignored here, whereas AutoCAD uses it as the text style of the new
        /// definition.
        /// </summary>
        public AttributeDefinition(Point3d position, string text, string tag, string prompt, ObjectId style) { Position = position; TextString = text; Tag = tag; Prompt = prompt; }
        internal override void Save(JObject o) { base.Save(o); o["tag"] = Tag; o["prompt"] = Prompt; o["constant"] = Constant; }
        internal override void Load(JObject o) { base.Load(o); Tag = (string)o["tag"] ?? ""; Prompt = (string)o["prompt"] ?? ""; Constant = (bool?)o["constant"] ?? false; }
    }

    public class AttributeReference : DBText
    {
        public string Tag { get; set; } = "";
        internal bool Invisible;
        public AttributeReference() { }
        /// <summary>
        /// The style argument is ignored here, whereas AutoCAD uses it as the text style of the new
        /// reference.
        /// </summary>
        public AttributeReference(Point3d position, string text, string tag, ObjectId style) { Position = position; TextString = text; Tag = tag; }
        /// <summary>
        /// Height and Rotation are copied as they are, so a scaled or rotated insert gets the
        /// definition's raw values, whereas AutoCAD applies the block transform to them as well as
        /// to the points.
        /// </summary>
        public void SetAttributeFromBlock(AttributeDefinition def, Matrix3d blockTransform)
        {
            Tag = def.Tag; TextString = def.TextString; Height = def.Height; Rotation = def.Rotation; Layer = def.Layer;
            Position = def.Position.TransformBy(blockTransform); AlignmentPoint = def.AlignmentPoint.TransformBy(blockTransform); Invisible = def.Invisible;
        }
        internal override void Save(JObject o) { base.Save(o); o["tag"] = Tag; }
        internal override void Load(JObject o) { base.Load(o); Tag = (string)o["tag"] ?? ""; }
    }

    public class AttributeCollection : IEnumerable
    {
        readonly BlockReference owner;
        internal List<AttributeReference> list = new List<AttributeReference>();
        internal AttributeCollection(BlockReference o) { owner = o; }
        public int Count => list.Count(a => !a.IsErased);
        public ObjectId this[int i] => list.Where(a => !a.IsErased).ElementAt(i).ObjectId;
        public ObjectId AppendAttribute(AttributeReference a)
        {
            list.Add(a); if (owner.Database != null && a.Database == null) owner.Database.Add(a, owner.ObjectId);
            return a.ObjectId;
        }
        public IEnumerator GetEnumerator() => list.Where(a => !a.IsErased).Select(a => (object)a.ObjectId).ToList().GetEnumerator();
    }

    public class BlockReference : Entity
    {
        public Point3d Position { get; set; }
        public ObjectId BlockTableRecord { get; set; }
        public Scale3d ScaleFactors { get; set; } = new Scale3d(1);
        public double Rotation { get; set; }
        public AttributeCollection AttributeCollection { get; private set; }
        BlockReference() : this(Point3d.Origin, ObjectId.Null) { }
        public BlockReference(Point3d position, ObjectId blockTableRecord) { Position = position; BlockTableRecord = blockTableRecord; AttributeCollection = new AttributeCollection(this); }
        public string Name => BlockTableRecord.IsNull ? "" : ((BlockTableRecord)BlockTableRecord.GetObject(OpenMode.ForRead)).Name;
        /// <summary>
        /// Only ScaleFactors.X is applied, uniformly on every axis, so Y and Z scales that differ
        /// from X are lost, whereas AutoCAD scales each axis by its own factor.
        /// </summary>
        public Matrix3d BlockTransform
        {
            get
            {
                var btr = BlockTableRecord.IsNull ? null : (BlockTableRecord)BlockTableRecord.GetObject(OpenMode.ForRead);
                var o = btr?.Origin ?? Point3d.Origin;
                return Matrix3d.Displacement(Position - Point3d.Origin) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin)
                    * Matrix3d.Scaling(ScaleFactors.X, Point3d.Origin) * Matrix3d.Displacement(Point3d.Origin - o);
            }
        }
        internal override IEnumerable<Point3d> ExtentPoints()
        {
            var btr = BlockTableRecord.IsNull ? null : BlockTableRecord.GetObject(OpenMode.ForRead) as BlockTableRecord;
            var m = BlockTransform; bool any = false;
            if (btr != null) foreach (var e in btr.Entities) foreach (var p in e.ExtentPoints()) { any = true; yield return p.TransformBy(m); }
            if (!any) yield return Position;
        }
        internal override void CloneParts() { var a = AttributeCollection; AttributeCollection = new AttributeCollection(this); foreach (var x in a.list) AttributeCollection.list.Add((AttributeReference)x.Clone()); }
        internal override void Save(JObject o)
        {
            base.Save(o); o["block"] = Name; o["position"] = P(Position); o["scale"] = ScaleFactors.X; o["rotation"] = Rotation;
            o["attributes"] = new JArray(AttributeCollection.list.Where(a => !a.IsErased).Select(a => { var j = new JObject(); a.Save(j); return j; }));
        }
        internal string blockName;
        internal override void Load(JObject o)
        {
            base.Load(o); blockName = (string)o["block"]; Position = P(o["position"]); ScaleFactors = new Scale3d((double?)o["scale"] ?? 1); Rotation = (double?)o["rotation"] ?? 0;
            foreach (JObject j in o["attributes"] ?? new JArray()) { var a = new AttributeReference(); a.Load(j); AttributeCollection.list.Add(a); }
        }
    }

    public class CellRange
    {
        public int TopRow, LeftColumn, BottomRow, RightColumn;
        public static CellRange Create(Table t, int top, int left, int bottom, int right) => new CellRange { TopRow = top, LeftColumn = left, BottomRow = bottom, RightColumn = right };
    }

    public class Cell
    {
        public string TextString { get; set; } = "";
        public double? TextHeight { get; set; }
        public CellAlignment? Alignment { get; set; }
        public AcColor BackgroundColor { get; set; }
        /// <summary>
        /// Any value is turned into text and read back as that string, so a number set here comes
        /// back as a string, whereas AutoCAD keeps the value with its own type.
        /// </summary>
        public object Value { get => TextString; set => TextString = Convert.ToString(value); }
    }

    public class Row
    {
        public double Height { get; set; } = 1;
        public double? TextHeight { get; set; }
        public CellAlignment? Alignment { get; set; }
    }

    public class Column
    {
        public double Width { get; set; } = 10;
    }

    public class CellCollection
    {
        readonly Table t; internal CellCollection(Table t) { this.t = t; }
        public Cell this[int r, int c] => t.cells[r][c];
    }

    public class Table : Entity
    {
        internal List<List<Cell>> cells = new List<List<Cell>>();
        internal List<Row> rows = new List<Row>();
        internal List<Column> cols = new List<Column>();
        internal List<CellRange> merged = new List<CellRange>();
        public Table() { Cells = new CellCollection(this); }
        public ObjectId TableStyle { get; set; }
        public Point3d Position { get; set; }
        public CellCollection Cells { get; private set; }
        public List<Row> Rows => rows;
        public List<Column> Columns => cols;
        public int NumRows => rows.Count;
        public int NumColumns => cols.Count;
        public void SetSize(int r, int c)
        {
            cells = Enumerable.Range(0, r).Select(i => Enumerable.Range(0, c).Select(j => new Cell()).ToList()).ToList();
            rows = Enumerable.Range(0, r).Select(i => new Row()).ToList(); cols = Enumerable.Range(0, c).Select(i => new Column()).ToList();
        }
        public void SetRowHeight(double h) { foreach (var r in rows) r.Height = h; }
        public void SetColumnWidth(double w) { foreach (var c in cols) c.Width = w; }
        public void MergeCells(CellRange r) { merged.Add(r); }
        /// <summary>
        /// Does nothing in this stub, whereas AutoCAD recomputes the table's layout from its
        /// contents and sizes.
        /// </summary>
        public void GenerateLayout() { }
        internal override IEnumerable<Point3d> ExtentPoints()
        {
            yield return Position; yield return new Point3d(Position.X + cols.Sum(c => c.Width), Position.Y - rows.Sum(r => r.Height), Position.Z);
        }
        internal override void CloneParts() { }
        internal override void Save(JObject o)
        {
            base.Save(o); o["position"] = P(Position); o["widths"] = new JArray(cols.Select(c => c.Width)); o["heights"] = new JArray(rows.Select(r => r.Height));
            o["cells"] = new JArray(cells.Select(r => new JArray(r.Select(c => c.TextString))));
            o["background"] = new JArray(cells.Select(r => new JArray(r.Select(c => c.BackgroundColor?.Save()))));
            o["merged"] = new JArray(merged.Select(m => new JArray(m.TopRow, m.LeftColumn, m.BottomRow, m.RightColumn)));
        }
        internal override void Load(JObject o)
        {
            base.Load(o); Position = P(o["position"]);
            var cs = (JArray)o["cells"] ?? new JArray(); int nc = cs.Count > 0 ? cs[0].Count() : 0;
            SetSize(cs.Count, nc);
            for (int r = 0; r < cs.Count; r++) for (int c = 0; c < nc; c++) cells[r][c].TextString = (string)cs[r][c];
            var bg = o["background"] as JArray;
            if (bg != null) for (int r = 0; r < bg.Count; r++) for (int c = 0; c < nc; c++) if (bg[r][c].Type == JTokenType.String) cells[r][c].BackgroundColor = AcColor.Load((string)bg[r][c]);
            var w = o["widths"] as JArray; if (w != null) for (int c = 0; c < nc && c < w.Count; c++) cols[c].Width = (double)w[c];
            var h = o["heights"] as JArray; if (h != null) for (int r = 0; r < rows.Count && r < h.Count; r++) rows[r].Height = (double)h[r];
            foreach (var m in o["merged"] ?? new JArray()) merged.Add(new CellRange { TopRow = (int)m[0], LeftColumn = (int)m[1], BottomRow = (int)m[2], RightColumn = (int)m[3] });
        }
    }
}
