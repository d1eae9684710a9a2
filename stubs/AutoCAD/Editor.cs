// Stand-in for Autodesk.AutoCAD.EditorInput of the AutoCAD host: prompts are answered by lines of standard input
// (or the answers a test queues), messages go to standard output.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using AcadStandIn;

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus { None = 5000, Modeless = 5027, Other = 5028, OK = 5100, Keyword = -5005, Cancel = -5002, Error = -5001 }

    public class PromptResult
    {
        public PromptStatus Status { get; internal set; }
        public string StringResult { get; internal set; } = "";
        internal PromptResult() { }
        internal PromptResult(PromptStatus s, string str) { Status = s; StringResult = str; }
    }
    public class PromptIntegerResult : PromptResult { public int Value { get; internal set; } }
    public class PromptDoubleResult : PromptResult { public double Value { get; internal set; } }
    public class PromptDistanceResult : PromptDoubleResult { }
    public class PromptPointResult : PromptResult { public Point3d Value { get; internal set; } }
    public class PromptEntityResult : PromptResult { public ObjectId ObjectId { get; internal set; } }
    public class PromptSelectionResult : PromptResult { public SelectionSet Value { get; internal set; } }

    public class SelectedObject
    {
        public ObjectId ObjectId { get; }
        internal SelectedObject(ObjectId id) { ObjectId = id; }
    }

    public class SelectionSet : IEnumerable
    {
        readonly List<ObjectId> ids;
        internal SelectionSet(IEnumerable<ObjectId> ids) { this.ids = ids.ToList(); }
        public int Count => ids.Count;
        public ObjectId[] GetObjectIds() => ids.ToArray();
        public SelectedObject this[int i] => new SelectedObject(ids[i]);
        public IEnumerator GetEnumerator() => ids.Select(i => new SelectedObject(i)).GetEnumerator();
    }

    public class SelectionFilter
    {
        internal readonly TypedValue[] list;
        public SelectionFilter(TypedValue[] value) { list = value ?? new TypedValue[0]; }

        // AND over the list, with -4 <AND AND> <OR OR> <NOT NOT> <XOR XOR> groups and relational operators before a value.
        internal bool Match(Entity e)
        {
            int i = 0; return Group(e, ref i, "AND", null);
        }
        bool Group(Entity e, ref int i, string op, string close)
        {
            var results = new List<bool>(); string rel = null;
            while (i < list.Length)
            {
                var tv = list[i++];
                if (tv.TypeCode == -4)
                {
                    var s = Convert.ToString(tv.Value).Trim().ToUpperInvariant();
                    if (s.StartsWith("<")) { results.Add(Group(e, ref i, s.Substring(1), s.Substring(1) + ">")); continue; }
                    if (s.EndsWith(">")) break;
                    rel = s; continue;
                }
                results.Add(Item(e, tv, rel)); rel = null;
            }
            switch (op)
            {
                case "OR": return results.Any(x => x);
                case "NOT": return !results.All(x => x);
                case "XOR": return results.Count(x => x) == 1;
                default: return results.All(x => x);
            }
        }
        static bool Cmp(double a, object v, string rel)
        {
            double b = Convert.ToDouble(v, CultureInfo.InvariantCulture);
            switch (rel)
            {
                case "<": return a < b; case "<=": return a <= b; case ">": return a > b; case ">=": return a >= b;
                case "!=": case "/=": case "<>": return a != b; case "*": return true;
                case "&": return ((long)a & (long)b) != 0; case "&=": return ((long)a & (long)b) == (long)b;
                default: return Math.Abs(a - b) < 1e-9;
            }
        }
        static bool Item(Entity e, TypedValue tv, string rel)
        {
            string s = Convert.ToString(tv.Value, CultureInfo.InvariantCulture);
            switch (tv.TypeCode)
            {
                case 0: return Wild.Match(s, RXClass.GetClass(e.GetType()).DxfName);
                case 8: return Wild.Match(s, e.Layer);
                case 2: return e is BlockReference br && Wild.Match(s, br.Name);
                case 5: return Wild.Match(s, e.Handle.ToString());
                case 62: return Cmp(e.ColorIndex, tv.Value, rel);
                case 48: return Cmp(e.LinetypeScale, tv.Value, rel);
                case 70:
                    int flags = e is Curve c && c.Closed ? 1 : 0;
                    if (rel != null) return Cmp(flags, tv.Value, rel);
                    return (Convert.ToInt32(tv.Value) & ~128) == flags;
                case 90: return e is Polyline pl && Cmp(pl.NumberOfVertices, tv.Value, rel);
                case 1001: return e.HasXDataApp(s);
                case 1000: return e.XData != null && e.XData.AsArray().Any(x => x.TypeCode == 1000 && Wild.Match(s, Convert.ToString(x.Value)));
                // Any type code not handled above matches every entity in this stub, so such a
                // filter item does not narrow the selection, whereas AutoCAD applies a filter on
                // any DXF group code to the entity's data.
                default: return true;
            }
        }
    }

    public class PromptOptions
    {
        public string Message { get; set; }
        public bool AllowNone { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
        public PromptOptions(string message) { Message = message; }
    }
    public class Keyword { public string GlobalName { get; set; } public string LocalName { get; set; } public string DisplayName { get; set; } }
    public class KeywordCollection : IEnumerable
    {
        internal readonly List<string> list = new List<string>();
        public string Default { get; set; }
        public void Add(string name) { list.Add(name); }
        public int Count => list.Count;
        public IEnumerator GetEnumerator() => list.Select(k => new Keyword { GlobalName = k, LocalName = k, DisplayName = k }).GetEnumerator();
        internal string Find(string s) => list.FirstOrDefault(k => k.Equals(s, StringComparison.OrdinalIgnoreCase)) ?? list.FirstOrDefault(k => s.Length > 0 && k.StartsWith(s, StringComparison.OrdinalIgnoreCase));
    }
    public class PromptNumericalOptions : PromptOptions
    {
        public bool AllowZero { get; set; } = true;
        public bool AllowNegative { get; set; } = true;
        public bool AllowArbitraryInput { get; set; }
        public bool UseDefaultValue { get; set; }
        public PromptNumericalOptions(string m) : base(m) { }
    }
    public class PromptIntegerOptions : PromptNumericalOptions
    {
        int dv; public int DefaultValue { get => dv; set { dv = value; UseDefaultValue = true; } }
        public PromptIntegerOptions(string m) : base(m) { }
    }
    public class PromptDoubleOptions : PromptNumericalOptions
    {
        double dv; public double DefaultValue { get => dv; set { dv = value; UseDefaultValue = true; } }
        public PromptDoubleOptions(string m) : base(m) { }
    }
    public class PromptDistanceOptions : PromptDoubleOptions
    {
        public PromptDistanceOptions(string m) : base(m) { }
    }
    public class PromptPointOptions : PromptOptions
    {
        public PromptPointOptions(string m) : base(m) { }
    }
    public class PromptStringOptions : PromptOptions
    {
        public bool AllowSpaces { get; set; }
        public string DefaultValue { get; set; }
        public bool UseDefaultValue { get; set; }
        public PromptStringOptions(string m) : base(m) { }
    }
    public class PromptKeywordOptions : PromptOptions
    {
        public PromptKeywordOptions(string m) : base(m) { }
    }
    public class PromptEntityOptions : PromptOptions
    {
        internal readonly List<(Type t, bool exact)> allowed = new List<(Type, bool)>();
        internal string reject = "";
        public PromptEntityOptions(string m) : base(m) { }
        public void SetRejectMessage(string m) { reject = m; }
        public void AddAllowedClass(Type t, bool exactMatch) { allowed.Add((t, exactMatch)); }
        internal bool Allows(DBObject o) => allowed.Count == 0 || allowed.Any(a => a.exact ? o.GetType() == a.t : a.t.IsInstanceOfType(o));
    }
    public class PromptSelectionOptions
    {
        public string MessageForAdding { get; set; } = "Select objects: ";
        public bool RejectObjectsFromNonCurrentSpace { get; set; }
    }

    public class Editor
    {
        readonly Document doc;
        SelectionSet implied;
        internal Editor(Document d) { doc = d; }
        public Matrix3d CurrentUserCoordinateSystem { get; set; } = Matrix3d.Identity;

        public void WriteMessage(string message) { Console.Write(message); }
        public void WriteMessage(string format, params object[] args) { Console.Write(args == null || args.Length == 0 ? format : string.Format(format, args)); }

        // The next answer line; null = cancelled (end of input or "^C").
        string Ask(string message)
        {
            Console.Write(message);
            var s = AcadHost.ReadAnswer();
            Console.WriteLine(s == null ? "*Cancel*" : s);
            return s == null || s.Trim() == "^C" ? null : s;
        }

        public PromptResult GetString(string message) => GetString(new PromptStringOptions(message) { AllowSpaces = true });
        public PromptResult GetString(PromptStringOptions o)
        {
            var s = Ask(o.Message); if (s == null) return new PromptResult(PromptStatus.Cancel, "");
            if (s.Length == 0 && o.UseDefaultValue) s = o.DefaultValue ?? "";
            return new PromptResult(PromptStatus.OK, o.AllowSpaces ? s : s.Trim().Split(' ')[0]);
        }

        public PromptResult GetKeywords(PromptKeywordOptions o)
        {
            while (true)
            {
                var s = Ask(o.Message + (o.Keywords.Count > 0 ? " [" + string.Join("/", o.Keywords.list) + "]" : "") + (o.Keywords.Default != null ? " <" + o.Keywords.Default + ">" : "") + ": ");
                if (s == null) return new PromptResult(PromptStatus.Cancel, "");
                s = s.Trim();
                if (s.Length == 0) { if (o.Keywords.Default != null) return new PromptResult(PromptStatus.OK, o.Keywords.Default); if (o.AllowNone) return new PromptResult(PromptStatus.None, ""); continue; }
                var k = o.Keywords.Find(s); if (k != null) return new PromptResult(PromptStatus.OK, k);
                Console.WriteLine("Invalid option keyword.");
            }
        }

        T Number<T>(PromptNumericalOptions o, Func<string, (bool ok, double v)> parse, Func<double, T> make, double def) where T : PromptResult
        {
            while (true)
            {
                var s = Ask(o.Message);
                if (s == null) { var c = make(0); c.Status = PromptStatus.Cancel; return c; }
                s = s.Trim();
                if (s.Length == 0)
                {
                    if (o.UseDefaultValue) { var r0 = make(def); r0.Status = PromptStatus.OK; return r0; }
                    if (o.AllowNone) { var r1 = make(0); r1.Status = PromptStatus.None; return r1; }
                    continue;
                }
                var k = o.Keywords.Find(s);
                if (k != null) { var rk = make(0); rk.Status = PromptStatus.Keyword; rk.StringResult = k; return rk; }
                var p = parse(s);
                if (!p.ok) { Console.WriteLine("Requires a number."); continue; }
                if (p.v == 0 && !o.AllowZero) { Console.WriteLine("Value must be nonzero."); continue; }
                if (p.v < 0 && !o.AllowNegative) { Console.WriteLine("Value must be positive."); continue; }
                var r = make(p.v); r.Status = PromptStatus.OK; r.StringResult = s; return r;
            }
        }
        static (bool, double) ParseD(string s) => (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out var v), v);
        static (bool, double) ParseI(string s) => (int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out var v), v);

        public PromptIntegerResult GetInteger(string message) => GetInteger(new PromptIntegerOptions(message));
        public PromptIntegerResult GetInteger(PromptIntegerOptions o) => Number(o, ParseI, v => new PromptIntegerResult { Value = (int)v }, o.DefaultValue);
        public PromptDoubleResult GetDouble(string message) => GetDouble(new PromptDoubleOptions(message));
        public PromptDoubleResult GetDouble(PromptDoubleOptions o) => Number(o, ParseD, v => new PromptDoubleResult { Value = v }, o.DefaultValue);
        public PromptDistanceResult GetDistance(string message) => GetDistance(new PromptDistanceOptions(message));
        public PromptDistanceResult GetDistance(PromptDistanceOptions o) => Number(o, ParseD, v => new PromptDistanceResult { Value = v }, o.DefaultValue);

        internal static bool ParsePoint(string s, out Point3d p)
        {
            var a = s.Trim().Split(',').Select(x => ParseD(x.Trim())).ToArray(); p = Point3d.Origin;
            if (a.Length < 2 || a.Any(x => !x.Item1)) return false;
            p = new Point3d(a[0].Item2, a[1].Item2, a.Length > 2 ? a[2].Item2 : 0); return true;
        }
        public PromptPointResult GetPoint(string message) => GetPoint(new PromptPointOptions(message));
        public PromptPointResult GetPoint(PromptPointOptions o)
        {
            while (true)
            {
                var s = Ask(o.Message);
                if (s == null) return new PromptPointResult { Status = PromptStatus.Cancel };
                if (s.Trim().Length == 0) { if (o.AllowNone) return new PromptPointResult { Status = PromptStatus.None }; continue; }
                var k = o.Keywords.Find(s.Trim()); if (k != null) return new PromptPointResult { Status = PromptStatus.Keyword, StringResult = k };
                if (ParsePoint(s, out var p)) return new PromptPointResult { Status = PromptStatus.OK, Value = p };
                Console.WriteLine("Point or option keyword required.");
            }
        }

        DBObject ByHandle(string h)
        {
            if (!long.TryParse(h.Trim(), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var v)) return null;
            return doc.Database.objects.TryGetValue(v, out var o) && !o.IsErased ? o : null;
        }
        // Answer: the entity's hex handle, optionally followed by the picked point "x,y".
        public PromptEntityResult GetEntity(string message) => GetEntity(new PromptEntityOptions(message));
        public PromptEntityResult GetEntity(PromptEntityOptions o)
        {
            while (true)
            {
                var s = Ask(o.Message);
                if (s == null) return new PromptEntityResult { Status = PromptStatus.Cancel };
                var parts = s.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length == 0) { if (o.AllowNone) return new PromptEntityResult { Status = PromptStatus.None }; return new PromptEntityResult { Status = PromptStatus.Error }; }
                var k = o.Keywords.Find(parts[0]); if (k != null) return new PromptEntityResult { Status = PromptStatus.Keyword, StringResult = k };
                var e = ByHandle(parts[0]) as Entity;
                if (e == null) { Console.WriteLine("Nothing selected."); continue; }
                if (!o.Allows(e)) { Console.WriteLine(o.reject); continue; }
                return new PromptEntityResult { Status = PromptStatus.OK, ObjectId = e.ObjectId };
            }
        }

        IEnumerable<Entity> Space => doc.Database.AllEntities();
        PromptSelectionResult Result(IEnumerable<Entity> ents)
        {
            var ids = ents.Select(e => e.ObjectId).ToList();
            return ids.Count == 0 ? new PromptSelectionResult { Status = PromptStatus.Error } : new PromptSelectionResult { Status = PromptStatus.OK, Value = new SelectionSet(ids) };
        }
        // Answer: "ALL" (every object passing the filter), "L" (last), "W x1,y1 x2,y2" (window), "C x1,y1 x2,y2" (crossing),
        // or hex handles separated by spaces/commas; an empty line selects nothing.
        public PromptSelectionResult GetSelection() => GetSelection(new PromptSelectionOptions(), null);
        public PromptSelectionResult GetSelection(SelectionFilter f) => GetSelection(new PromptSelectionOptions(), f);
        public PromptSelectionResult GetSelection(PromptSelectionOptions o) => GetSelection(o, null);
        public PromptSelectionResult GetSelection(PromptSelectionOptions o, SelectionFilter f)
        {
            var s = Ask(o.MessageForAdding ?? "Select objects: ");
            if (s == null) return new PromptSelectionResult { Status = PromptStatus.Cancel };
            var t = s.Trim(); var u = t.ToUpperInvariant();
            IEnumerable<Entity> pick;
            if (u == "ALL" || u == "*") pick = Space;
            else if (u == "L") pick = Space.Where(e => e.ObjectId == doc.Database.LastEntity);
            else if ((u.StartsWith("W ") || u.StartsWith("C ")) && t.Split(' ').Length >= 3)
            {
                var a = t.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries); ParsePoint(a[1], out var p1); ParsePoint(a[2], out var p2);
                var poly = new Point3dCollection { new Point3d(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y), 0), new Point3d(Math.Max(p1.X, p2.X), Math.Min(p1.Y, p2.Y), 0), new Point3d(Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y), 0), new Point3d(Math.Min(p1.X, p2.X), Math.Max(p1.Y, p2.Y), 0) };
                pick = Space.Where(e => u[0] == 'W' ? Geo.Inside(e, poly) : Geo.Crosses(e, poly));
            }
            else pick = t.Split(new[] { ' ', ',', ';' }, StringSplitOptions.RemoveEmptyEntries).Select(ByHandle).OfType<Entity>().Distinct();
            if (f != null) pick = pick.Where(f.Match);
            return Result(pick.ToList());
        }
        public PromptSelectionResult SelectAll() => Result(Space.ToList());
        public PromptSelectionResult SelectAll(SelectionFilter f) => Result(Space.Where(e => f == null || f.Match(e)).ToList());
        public PromptSelectionResult SelectCrossingPolygon(Point3dCollection poly) => SelectCrossingPolygon(poly, null);
        public PromptSelectionResult SelectCrossingPolygon(Point3dCollection poly, SelectionFilter f) => Result(Space.Where(e => Geo.Crosses(e, poly) && (f == null || f.Match(e))).ToList());
        public PromptSelectionResult SelectImplied() => implied == null || implied.Count == 0 ? new PromptSelectionResult { Status = PromptStatus.Error } : new PromptSelectionResult { Status = PromptStatus.OK, Value = implied };
        public void SetImpliedSelection(SelectionSet s) { implied = s; if (s != null) Console.WriteLine("(" + s.Count + " objects selected)"); }

        ViewTableRecord view = new ViewTableRecord();
        public ViewTableRecord GetCurrentView() => view;
        public void SetCurrentView(ViewTableRecord v) { view = v; }
        /// <summary>
        /// These four have empty bodies in this stub because there is no display, whereas AutoCAD
        /// regenerates or redraws the drawing window and syncs the tiled viewports with the
        /// database.
        /// </summary>
        public void Regen() { }
        public void UpdateScreen() { }
        public void UpdateTiledViewportsFromDatabase() { }
        public void UpdateTiledViewportsInDatabase() { }
    }


    // Plan-view geometry tests for polygon selections.
    internal static class Geo
    {
        internal static bool InPoly(Point3d p, Point3dCollection poly)
        {
            bool c = false;
            for (int i = 0, j = poly.Count - 1; i < poly.Count; j = i++)
                if (((poly[i].Y > p.Y) != (poly[j].Y > p.Y)) && (p.X < (poly[j].X - poly[i].X) * (p.Y - poly[i].Y) / (poly[j].Y - poly[i].Y) + poly[i].X)) c = !c;
            return c;
        }
        static List<Point3d> Pts(Entity e) => e is Curve c ? c.Path : e.ExtentPoints().ToList();
        internal static bool Inside(Entity e, Point3dCollection poly) { var p = Pts(e); return p.Count > 0 && p.All(x => InPoly(x, poly)); }
        internal static bool Crosses(Entity e, Point3dCollection poly)
        {
            var p = Pts(e); if (p.Any(x => InPoly(x, poly))) return true;
            var closed = new Point3dCollection(); closed.AddRange(poly); if (poly.Count > 0) closed.Add(poly[0]);
            return Fence(e, closed);
        }
        internal static bool Fence(Entity e, Point3dCollection fence)
        {
            var p = Pts(e);
            for (int i = 0; i < p.Count - 1; i++)
                for (int j = 0; j < fence.Count - 1; j++)
                    if (Curve.SegSeg(p[i], p[i + 1], fence[j], fence[j + 1], out double t, out double u) && t >= 0 && t <= 1 && u >= 0 && u <= 1) return true;
            return false;
        }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class ViewTableRecord : SymbolTableRecord
    {
        public Geometry.Vector3d ViewDirection { get; set; } = Geometry.Vector3d.ZAxis;
        public Geometry.Point3d Target { get; set; }
        public double ViewTwist { get; set; }
        public double Width { get; set; } = 100;
        public double Height { get; set; } = 100;
        public Geometry.Point2d CenterPoint { get; set; }
    }

    public enum DwgVersion { Current = 0, AC1027 = 1, AC1032 = 2, Newest = 3 }
}
