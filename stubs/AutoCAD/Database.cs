// Stand-in for Autodesk.AutoCAD.DatabaseServices (in-memory drawing database) of the AutoCAD host.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Exception = Autodesk.AutoCAD.Runtime.Exception;
using Newtonsoft.Json.Linq;
using AcColor = Autodesk.AutoCAD.Colors.Color;
using Transparency = Autodesk.AutoCAD.Colors.Transparency;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>
    /// Imitates the AutoCAD drawing database in memory: an ObjectId hands back its object directly,
    /// transactions only keep a stack and roll nothing back, and xdata, extents and entity
    /// properties live in plain lists and fields.
    /// </summary>
    public enum OpenMode { ForRead = 0, ForWrite = 1 }
    public enum Intersect { OnBothOperands = 0, ExtendThis = 1, ExtendArgument = 2, ExtendBoth = 3 }
    public enum CellAlignment { TopLeft = 1, TopCenter = 2, TopRight = 3, MiddleLeft = 4, MiddleCenter = 5, MiddleRight = 6, BottomLeft = 7, BottomCenter = 8, BottomRight = 9 }

    public enum DxfCode
    {
        Invalid = -9999, Operator = -4, Start = 0, Text = 1, XRefPath = 1, ShapeName = 2, BlockName = 2, AttributeTag = 2, Handle = 5,
        LinetypeName = 6, LayerName = 8, XCoordinate = 10, Real = 40, LinetypeScale = 48, Color = 62, Int16 = 70, Int32 = 90,
        ExtendedDataAsciiString = 1000, ExtendedDataRegAppName = 1001, ExtendedDataControlString = 1002, ExtendedDataLayerName = 1003,
        ExtendedDataBinaryChunk = 1004, ExtendedDataHandle = 1005, ExtendedDataXCoordinate = 1010, ExtendedDataReal = 1040,
        ExtendedDataDist = 1041, ExtendedDataScale = 1042, ExtendedDataInteger16 = 1070, ExtendedDataInteger32 = 1071
    }

    public struct Handle
    {
        public long Value { get; }
        public Handle(long value) { Value = value; }
        public override string ToString() => Value.ToString("X");
        public static bool operator ==(Handle a, Handle b) => a.Value == b.Value;
        public static bool operator !=(Handle a, Handle b) => a.Value != b.Value;
        public override bool Equals(object o) => o is Handle h && h.Value == Value;
        public override int GetHashCode() => Value.GetHashCode();
    }

    public struct ObjectId
    {
        internal readonly DBObject obj;
        internal ObjectId(DBObject o) { obj = o; }
        public static ObjectId Null => default(ObjectId);
        public bool IsNull => obj == null;
        public bool IsValid => obj != null;
        public bool IsErased => obj != null && obj.IsErased;
        public Handle Handle => obj == null ? new Handle(0) : obj.Handle;
        public Database Database => obj?.Database;
        public RXClass ObjectClass => obj == null ? null : RXClass.GetClass(obj.GetType());
        public DBObject GetObject(OpenMode mode) => GetObject(mode, false);
        /// <summary>
        /// The open mode is ignored and no transaction is needed; AutoCAD opens the object under
        /// the top transaction and rejects changes to one opened ForRead.
        /// </summary>
        public DBObject GetObject(OpenMode mode, bool openErased)
        {
            if (obj == null) throw new Exception(ErrorStatus.NullObjectId);
            if (obj.IsErased && !openErased) throw new Exception(ErrorStatus.WasErased);
            return obj;
        }
        public static bool operator ==(ObjectId a, ObjectId b) => ReferenceEquals(a.obj, b.obj);
        public static bool operator !=(ObjectId a, ObjectId b) => !ReferenceEquals(a.obj, b.obj);
        public override bool Equals(object o) => o is ObjectId i && i == this;
        public override int GetHashCode() => obj == null ? 0 : obj.Handle.Value.GetHashCode();
        public override string ToString() => "(" + (obj == null ? 0 : obj.Handle.Value) + ")";
    }

    public class ObjectIdCollection : List<ObjectId>, IDisposable
    {
        public ObjectIdCollection() { }
        public ObjectIdCollection(ObjectId[] ids) : base(ids) { }
        public new int Add(ObjectId id) { base.Add(id); return Count - 1; }
        public void Dispose() { }
    }

    public class DBObjectCollection : List<DBObject>, IDisposable
    {
        public new int Add(DBObject o) { base.Add(o); return Count - 1; }
        public void Dispose() { foreach (var o in this) o.Dispose(); }
    }

    public struct TypedValue
    {
        public short TypeCode { get; }
        public object Value { get; }
        public TypedValue(int typeCode, object value) { TypeCode = (short)typeCode; Value = value; }
        public TypedValue(int typeCode) { TypeCode = (short)typeCode; Value = null; }
        public override string ToString() => "(" + TypeCode + "," + Value + ")";
    }

    public class ResultBufferEnumerator : IEnumerator<TypedValue>
    {
        readonly List<TypedValue> list; int pos = -1;
        internal ResultBufferEnumerator(List<TypedValue> l) { list = l; }
        public TypedValue Current => list[pos];
        object IEnumerator.Current => Current;
        public bool MoveNext() => ++pos < list.Count;
        public void Reset() { pos = -1; }
        public void Dispose() { }
    }

    public class ResultBuffer : IEnumerable<TypedValue>, IDisposable
    {
        internal readonly List<TypedValue> values = new List<TypedValue>();
        public ResultBuffer() { }
        public ResultBuffer(params TypedValue[] values) { this.values.AddRange(values); }
        public void Add(TypedValue v) { values.Add(v); }
        public TypedValue[] AsArray() => values.ToArray();
        public ResultBufferEnumerator GetEnumerator() => new ResultBufferEnumerator(values);
        IEnumerator<TypedValue> IEnumerable<TypedValue>.GetEnumerator() => GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public void Dispose() { }
        public override string ToString() => string.Join("", values.Select(v => v.ToString()));
    }

    public struct Extents3d
    {
        public Point3d MinPoint { get; private set; }
        public Point3d MaxPoint { get; private set; }
        public Extents3d(Point3d min, Point3d max) { MinPoint = min; MaxPoint = max; }
        public void AddPoint(Point3d p)
        {
            MinPoint = new Point3d(Math.Min(MinPoint.X, p.X), Math.Min(MinPoint.Y, p.Y), Math.Min(MinPoint.Z, p.Z));
            MaxPoint = new Point3d(Math.Max(MaxPoint.X, p.X), Math.Max(MaxPoint.Y, p.Y), Math.Max(MaxPoint.Z, p.Z));
        }
        public void AddExtents(Extents3d e) { AddPoint(e.MinPoint); AddPoint(e.MaxPoint); }
        public void TransformBy(Matrix3d m)
        {
            var a = MinPoint; var b = MaxPoint; var e = new Extents3d(a.TransformBy(m), a.TransformBy(m));
            foreach (var p in new[] { new Point3d(a.X, a.Y, b.Z), new Point3d(a.X, b.Y, a.Z), new Point3d(a.X, b.Y, b.Z), new Point3d(b.X, a.Y, a.Z), new Point3d(b.X, a.Y, b.Z), new Point3d(b.X, b.Y, a.Z), b })
                e.AddPoint(p.TransformBy(m));
            this = e;
        }
        internal static Extents3d? Of(IEnumerable<Point3d> pts)
        {
            Extents3d? e = null;
            foreach (var p in pts) { if (e == null) e = new Extents3d(p, p); else { var x = e.Value; x.AddPoint(p); e = x; } }
            return e;
        }
    }

    public static class HostApplicationServices
    {
        public static Database WorkingDatabase { get; set; }
    }

    public class TransactionManager
    {
        internal readonly Stack<Transaction> stack = new Stack<Transaction>();
        internal readonly Database db;
        internal TransactionManager(Database db) { this.db = db; }
        public Transaction StartTransaction() { var t = new Transaction(this); stack.Push(t); return t; }
        /// <summary>
        /// Gives an ordinary Transaction in this stub, whereas AutoCAD returns an
        /// OpenCloseTransaction.
        /// </summary>
        public Transaction StartOpenCloseTransaction() => StartTransaction();
        public DBObject GetObject(ObjectId id, OpenMode mode) => id.GetObject(mode);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => id.GetObject(mode, openErased);
        public void AddNewlyCreatedDBObject(DBObject o, bool add) { }
    }

    // Objects live in the drawing as soon as they are appended; a transaction only hands them out.
    public class Transaction : IDisposable
    {
        readonly TransactionManager tm; bool done;
        internal Transaction(TransactionManager tm) { this.tm = tm; }
        public TransactionManager TransactionManager => tm;
        public DBObject GetObject(ObjectId id, OpenMode mode) => id.GetObject(mode, false);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => id.GetObject(mode, openErased);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer) => id.GetObject(mode, openErased);
        /// <summary>
        /// Does nothing in this stub; AutoCAD adds the new object to the transaction so that it is
        /// closed or undone with it.
        /// </summary>
        public void AddNewlyCreatedDBObject(DBObject o, bool add) { }
        public void Commit() { End(); }
        /// <summary>
        /// Abort only ends the transaction in this stub, so changes made inside it stay, whereas
        /// AutoCAD rolls them back.
        /// </summary>
        public void Abort() { End(); }
        void End() { if (done) return; done = true; if (tm.stack.Count > 0 && tm.stack.Peek() == this) tm.stack.Pop(); else { var l = tm.stack.Where(t => t != this).Reverse().ToList(); tm.stack.Clear(); foreach (var t in l) tm.stack.Push(t); } }
        public void Dispose() { End(); }
    }

    public class DBObject : IDisposable
    {
        internal Database db;
        internal long handle;
        internal readonly List<TypedValue> xdata = new List<TypedValue>();
        public Database Database => db;
        public Handle Handle => new Handle(handle);
        public ObjectId ObjectId => db == null ? ObjectId.Null : new ObjectId(this);
        public ObjectId Id => ObjectId;
        public ObjectId OwnerId { get; internal set; }
        public bool IsErased { get; internal set; }

        // XData: setting replaces the data of each application named in the buffer (1001 starts an application's data).
        public ResultBuffer XData
        {
            get => xdata.Count == 0 ? null : new ResultBuffer(xdata.ToArray());
            // Any application name is accepted in this stub; AutoCAD throws when the name is not
            // registered in the drawing's RegAppTable.
            set
            {
                if (value == null) return;
                var groups = SplitXData(value.values);
                foreach (var g in groups)
                {
                    RemoveApp((string)g[0].Value);
                    if (g.Count > 1) xdata.AddRange(g);
                }
            }
        }
        static List<List<TypedValue>> SplitXData(List<TypedValue> v)
        {
            var r = new List<List<TypedValue>>();
            foreach (var t in v)
            {
                if (t.TypeCode == 1001) r.Add(new List<TypedValue> { new TypedValue(1001, Convert.ToString(t.Value)) });
                else if (r.Count > 0) r[r.Count - 1].Add(t);
            }
            return r;
        }
        void RemoveApp(string app)
        {
            var groups = SplitXData(xdata);
            xdata.Clear();
            foreach (var g in groups) if (!string.Equals((string)g[0].Value, app, StringComparison.OrdinalIgnoreCase)) xdata.AddRange(g);
        }
        public ResultBuffer GetXDataForApplication(string app)
        {
            var g = SplitXData(xdata).FirstOrDefault(x => string.Equals((string)x[0].Value, app, StringComparison.OrdinalIgnoreCase));
            return g == null ? null : new ResultBuffer(g.ToArray());
        }
        internal bool HasXDataApp(string app) => SplitXData(xdata).Any(x => Wild.Match(app, (string)x[0].Value));

        public void Erase() { Erase(true); }
        /// <summary>
        /// In this stub this only sets the flag, whereas AutoCAD requires the object to be open for
        /// write.
        /// </summary>
        public void Erase(bool erasing) { IsErased = erasing; }
        /// <summary>
        /// Empty in this stub; AutoCAD switches an object opened ForRead to ForWrite.
        /// </summary>
        public void UpgradeOpen() { }
        public void Close() { }
        public void Dispose() { }
        public virtual object Clone()
        {
            var c = (DBObject)MemberwiseClone();
            c.db = null; c.handle = 0; c.IsErased = false;
            typeof(DBObject).GetField("xdata", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).SetValue(c, new List<TypedValue>(xdata));
            c.CloneParts();
            return c;
        }
        internal virtual void CloneParts() { }

        // drawing file
        internal virtual void Save(JObject o) { }
        internal virtual void Load(JObject o) { }
    }

    public class Entity : DBObject
    {
        string layer = "0";
        public string Layer { get => layer; set { layer = value; db?.EnsureLayer(value); } }
        public AcColor Color { get; set; } = AcColor.FromColorIndex(Colors.ColorMethod.ByLayer, 256);
        public int ColorIndex { get => Color.ColorIndex; set => Color = AcColor.FromColorIndex(Colors.ColorMethod.ByAci, (short)value); }
        public double LinetypeScale { get; set; } = 1.0;
        public Transparency Transparency { get; set; }
        /// <summary>
        /// Leaves every property as it is in this stub; AutoCAD applies the database's current
        /// layer, color, linetype and other defaults.
        /// </summary>
        public void SetDatabaseDefaults() { }
        public void Highlight() { }
        public void Unhighlight() { }
        public virtual void TransformBy(Matrix3d m) { }
        public void IntersectWith(Entity other, Intersect mode, Point3dCollection points, IntPtr thisGsMarker, IntPtr otherGsMarker) { EntityIntersections.Find(this, other, mode, points); }
        public void IntersectWith(Entity other, Intersect mode, Point3dCollection points, long thisGsMarker, long otherGsMarker) { EntityIntersections.Find(this, other, mode, points); }
        internal virtual IEnumerable<Point3d> ExtentPoints() { yield break; }
        public Extents3d GeometricExtents
        {
            get { var e = Extents3d.Of(ExtentPoints()); if (e == null) throw new Exception(ErrorStatus.InvalidInput, "eInvalidExtents"); return e.Value; }
        }
        public Extents3d? Bounds => Extents3d.Of(ExtentPoints());

        internal override void Save(JObject o)
        {
            o["layer"] = Layer; o["color"] = Color.Save();
            if (LinetypeScale != 1.0) o["ltscale"] = LinetypeScale;
            if (Transparency != null) o["transparency"] = (int)Transparency.Alpha;
        }
        internal override void Load(JObject o)
        {
            layer = (string)o["layer"] ?? "0"; Color = AcColor.Load((string)o["color"]);
            if (o["ltscale"] != null) LinetypeScale = (double)o["ltscale"];
            if (o["transparency"] != null) Transparency = new Transparency((byte)(int)o["transparency"]);
        }
        internal static JArray Pts(IEnumerable<Point3d> p) => new JArray(p.Select(x => new JArray(x.X, x.Y, x.Z)));
        internal static List<Point3d> Pts(JToken a) => a == null ? new List<Point3d>() : a.Select(x => new Point3d((double)x[0], (double)x[1], x.Count() > 2 ? (double)x[2] : 0)).ToList();
        internal static JArray P(Point3d p) => new JArray(p.X, p.Y, p.Z);
        internal static Point3d P(JToken a) => a == null ? Point3d.Origin : new Point3d((double)a[0], (double)a[1], a.Count() > 2 ? (double)a[2] : 0);
    }

    // Simple wildcard matching as used by selection filters (*, ?, comma lists, case-insensitive).
    internal static class Wild
    {
        public static bool Match(string pattern, string s)
        {
            if (pattern == null) return false; s = s ?? "";
            foreach (var p in pattern.Split(','))
            {
                // Only *, ? and # are special in this stub; AutoCAD wildcards also give meaning to
                // @, ~, brackets and the backquote escape, which here match literally.
                var rx = "^" + System.Text.RegularExpressions.Regex.Escape(p.Trim()).Replace("\\*", ".*").Replace("\\?", ".").Replace("\\#", "[0-9]") + "$";
                if (System.Text.RegularExpressions.Regex.IsMatch(s, rx, System.Text.RegularExpressions.RegexOptions.IgnoreCase)) return true;
            }
            return false;
        }
    }
}
