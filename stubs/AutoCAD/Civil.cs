// Stand-in for the Civil 3D API (Autodesk.Civil.*): TIN surfaces triangulated by NetTopologySuite, surface styles,
// surface properties and the analyses the plug-ins read.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices.Styles;
using Newtonsoft.Json.Linq;
using NetTopologySuite.Geometries;
using NetTopologySuite.Triangulate;
using AcColor = Autodesk.AutoCAD.Colors.Color;

namespace Autodesk.Civil
{
    public enum SurfaceSimplifyType { EdgeContraction = 1 }
    public enum SurfaceExtractionSettingsType { Plan = 0, Model = 1 }
    public enum WaterdropObjectType { Polyline2D = 0, Polyline3D = 1 }
    public enum SurfaceBoundaryType { Outer = 0, Hide = 1, Show = 2, DataClip = 3 }
}

namespace Autodesk.Civil.ApplicationServices
{
    public class StylesRoot
    {
        readonly Database db; internal StylesRoot(Database db) { this.db = db; }
        public SurfaceStyleCollection SurfaceStyles => new SurfaceStyleCollection(db);
    }

    public class SurfaceStyleCollection : IEnumerable
    {
        readonly Database db; internal SurfaceStyleCollection(Database db) { this.db = db; }
        IEnumerable<SurfaceStyle> All => db.objects.Values.OfType<SurfaceStyle>().Where(s => !s.IsErased);
        public bool Contains(string name) => All.Any(s => s.Name == name);
        public ObjectId this[string name] { get { var s = All.FirstOrDefault(x => x.Name == name); if (s == null) throw new ArgumentException("No surface style named " + name); return s.ObjectId; } }
        public ObjectId this[int i] => All.ElementAt(i).ObjectId;
        public int Count => All.Count();
        public ObjectId Add(string name) { var s = new SurfaceStyle { Name = name }; db.Add(s, ObjectId.Null); return s.ObjectId; }
        public IEnumerator GetEnumerator() => All.Select(s => (object)s.ObjectId).ToList().GetEnumerator();
    }

    public class CivilDocument
    {
        readonly Database db; internal CivilDocument(Database db) { this.db = db; }
        public ObjectIdCollection GetSurfaceIds() => new ObjectIdCollection(db.AllEntities().OfType<DatabaseServices.Surface>().Select(s => s.ObjectId).ToArray());
        public StylesRoot Styles => new StylesRoot(db);
    }

    public static class CivilApplication
    {
        public static CivilDocument ActiveDocument => new CivilDocument(Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database);
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public class GeneralProperties
    {
        public double MinimumCoordinateX { get; internal set; }
        public double MinimumCoordinateY { get; internal set; }
        public double MaximumCoordinateX { get; internal set; }
        public double MaximumCoordinateY { get; internal set; }
        public double MinimumElevation { get; internal set; }
        public double MaximumElevation { get; internal set; }
        public double MeanElevation { get; internal set; }
        public int NumberOfPoints { get; internal set; }
    }
    // Civil names for the same value; the plug-ins assign the result to each of them.
    public class GeneralSurfaceProperties : GeneralProperties { }
    public class SurfaceGeneralProperties : GeneralSurfaceProperties { }
    public class TinSurfaceGeneral : SurfaceGeneralProperties { }

    public class TerrainSurfaceProperties
    {
        public double SurfaceArea2D { get; internal set; }
        public double SurfaceArea3D { get; internal set; }
        public double MinimumGradeOrSlope { get; internal set; }
        public double MaximumGradeOrSlope { get; internal set; }
        public double MeanGradeOrSlope { get; internal set; }
    }
    /// <summary>
    /// Only the triangle count is kept here, while Civil 3D's TIN properties also report the
    /// minimum and maximum triangle areas and lengths.
    /// </summary>
    public class TinSurfaceProperties
    {
        public int NumberOfTriangles { get; internal set; }
    }
    public class VolumeSurfaceProperties
    {
        public double AdjustedFillVolume { get; internal set; }
        public double AdjustedCutVolume { get; internal set; }
    }

    public class TinSurfaceVertex
    {
        public Point3d Location { get; }
        internal TinSurfaceVertex(Point3d p) { Location = p; }
    }
    public class TinSurfaceEdge
    {
        public TinSurfaceVertex Vertex1 { get; } public TinSurfaceVertex Vertex2 { get; }
        internal TinSurfaceEdge(TinSurfaceVertex a, TinSurfaceVertex b) { Vertex1 = a; Vertex2 = b; }
    }
    public class TinSurfaceTriangle
    {
        public TinSurfaceVertex Vertex1 { get; } public TinSurfaceVertex Vertex2 { get; } public TinSurfaceVertex Vertex3 { get; }
        public TinSurfaceEdge Edge1 => new TinSurfaceEdge(Vertex1, Vertex2);
        public TinSurfaceEdge Edge2 => new TinSurfaceEdge(Vertex2, Vertex3);
        public TinSurfaceEdge Edge3 => new TinSurfaceEdge(Vertex3, Vertex1);
        internal TinSurfaceTriangle(Point3d a, Point3d b, Point3d c) { Vertex1 = new TinSurfaceVertex(a); Vertex2 = new TinSurfaceVertex(b); Vertex3 = new TinSurfaceVertex(c); }
        internal Point3d A => Vertex1.Location; internal Point3d B => Vertex2.Location; internal Point3d C => Vertex3.Location;
        internal bool Barycentric(double x, double y, out double z)
        {
            double d = (B.Y - C.Y) * (A.X - C.X) + (C.X - B.X) * (A.Y - C.Y); z = 0;
            if (d == 0) return false;
            double l1 = ((B.Y - C.Y) * (x - C.X) + (C.X - B.X) * (y - C.Y)) / d, l2 = ((C.Y - A.Y) * (x - C.X) + (A.X - C.X) * (y - C.Y)) / d, l3 = 1 - l1 - l2;
            const double e = -1e-9; if (l1 < e || l2 < e || l3 < e) return false;
            z = l1 * A.Z + l2 * B.Z + l3 * C.Z; return true;
        }
        internal double Area2d => Math.Abs((B.X - A.X) * (C.Y - A.Y) - (C.X - A.X) * (B.Y - A.Y)) / 2;
        internal Vector3d Normal { get { var u = B - A; var v = C - A; return new Vector3d(u.Y * v.Z - u.Z * v.Y, u.Z * v.X - u.X * v.Z, u.X * v.Y - u.Y * v.X); } }
        internal double Slope { get { var n = Normal; double h = Math.Sqrt(n.X * n.X + n.Y * n.Y); return n.Z == 0 ? double.MaxValue : h / Math.Abs(n.Z); } }
        internal double Area3d => Normal.Length / 2;
    }
    public class TinSurfaceVertexCollection : IEnumerable<TinSurfaceVertex>
    {
        internal readonly List<TinSurfaceVertex> list;
        internal TinSurfaceVertexCollection(IEnumerable<TinSurfaceVertex> l) { list = l.ToList(); }
        public TinSurfaceVertexCollection() { list = new List<TinSurfaceVertex>(); }
        public int Count => list.Count;
        public TinSurfaceVertex this[int i] => list[i];
        public IEnumerator<TinSurfaceVertex> GetEnumerator() => list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => list.GetEnumerator();
    }
    public class TinSurfaceTriangleCollection : IEnumerable<TinSurfaceTriangle>
    {
        readonly List<TinSurfaceTriangle> list;
        internal TinSurfaceTriangleCollection(List<TinSurfaceTriangle> l) { list = l; }
        public int Count => list.Count;
        public TinSurfaceTriangle this[int i] => list[i];
        public IEnumerator<TinSurfaceTriangle> GetEnumerator() => list.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => list.GetEnumerator();
    }

    public class SurfaceBoundary
    {
        public Point3dCollection Vertices { get; internal set; } = new Point3dCollection();
        public SurfaceBoundaryType BoundaryType { get; internal set; }
    }
    // One "add boundary" operation of the surface definition; it holds its boundary rings.
    public class SurfaceOperationAddBoundary : IEnumerable
    {
        internal readonly List<SurfaceBoundary> list = new List<SurfaceBoundary>();
        public string Name { get; set; } = "";
        public SurfaceBoundary this[int i] => list[i];
        public int Count => list.Count;
        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }
    public class SurfaceDefinitionBoundaries : IEnumerable
    {
        readonly TinSurface s; internal SurfaceDefinitionBoundaries(TinSurface s) { this.s = s; }
        public int Count => s.boundaries.Count;
        public SurfaceOperationAddBoundary this[int i] => s.boundaries[i];
        /// <summary>
        /// The mid-ordinate distance and the non-destructive breakline flag are ignored here.
        /// Triangles are later kept or dropped whole by their centroid, while Civil 3D tessellates
        /// arcs by the mid-ordinate distance and, with non-destructive breaklines, cuts triangles
        /// along the boundary.
        /// </summary>
        public SurfaceOperationAddBoundary AddBoundaries(Point3dCollection pts, double midOrdinate, SurfaceBoundaryType type, bool useNonDestructiveBreakline)
        {
            var op = new SurfaceOperationAddBoundary { Name = "Boundary" + (s.boundaries.Count + 1) };
            op.list.Add(new SurfaceBoundary { Vertices = new Point3dCollection(pts.ToArray()), BoundaryType = type });
            s.boundaries.Add(op); s.Dirty(); return op;
        }
        public SurfaceOperationAddBoundary AddBoundaries(Point2dCollection pts, double midOrdinate, SurfaceBoundaryType type, bool useNonDestructiveBreakline) =>
            AddBoundaries(new Point3dCollection(pts.Select(p => new Point3d(p.X, p.Y, 0)).ToArray()), midOrdinate, type, useNonDestructiveBreakline);
        /// <summary>
        /// Each curve becomes its own operation and only the last one is returned, or null when no
        /// id opens as a curve. Civil 3D adds a single operation that holds all the boundaries.
        /// </summary>
        public SurfaceOperationAddBoundary AddBoundaries(ObjectIdCollection ids, double midOrdinate, SurfaceBoundaryType type, bool useNonDestructiveBreakline)
        {
            SurfaceOperationAddBoundary last = null;
            foreach (ObjectId id in ids) if (id.GetObject(OpenMode.ForRead) is Curve c) last = AddBoundaries(new Point3dCollection(c.Path.ToArray()), midOrdinate, type, useNonDestructiveBreakline);
            return last;
        }
        public IEnumerator GetEnumerator() => s.boundaries.GetEnumerator();
    }
    public class SurfaceDefinitionContours
    {
        readonly TinSurface s; internal SurfaceDefinitionContours(TinSurface s) { this.s = s; }
        /// <summary>
        /// Every path vertex of each curve is added as it is; the maximum distance, weeding and
        /// angle settings are ignored, while Civil 3D uses them to weed and supplement contour
        /// vertices.
        /// </summary>
        public void AddContours(ObjectIdCollection ids, double maxDistance, double weedingDistance, double weedingAngle, double maxAngle)
        {
            foreach (ObjectId id in ids) if (id.GetObject(OpenMode.ForRead) is Curve c) s.AddVertices(new Point3dCollection(c.Path.ToArray()));
        }
    }
    public class SurfaceBuildOptions
    {
        public bool UseMaximumTriangleLength { get; set; }
        public double MaximumTriangleLength { get; set; }
    }

    public class SurfaceAnalysisElevationData
    {
        public double MinimumElevation { get; set; }
        public double MaximumElevation { get; set; }
        public AcColor Scheme { get; set; }
        public SurfaceAnalysisElevationData() { }
        public SurfaceAnalysisElevationData(double min, double max, AcColor c) { MinimumElevation = min; MaximumElevation = max; Scheme = c; }
    }
    public class SurfaceAnalysisSlopeData
    {
        public double MinimumSlope { get; set; }
        public double MaximumSlope { get; set; }
        public AcColor Scheme { get; set; }
        public SurfaceAnalysisSlopeData(double min, double max, AcColor c) { MinimumSlope = min; MaximumSlope = max; Scheme = c; }
    }
    public class SurfaceAnalysisWatershedData
    {
        internal string Description = "";
    }
    public class SurfaceAnalysisWatershedDataCollection : List<SurfaceAnalysisWatershedData> { }

    public class SurfaceAnalysis
    {
        readonly TinSurface s; internal SurfaceAnalysis(TinSurface s) { this.s = s; }
        public SurfaceAnalysisElevationData[] GetElevationData() => s.elevationData.ToArray();
        public void SetElevationData(SurfaceAnalysisElevationData[] d) { s.elevationData = d.ToList(); }
        public SurfaceAnalysisSlopeData[] GetSlopeData() => s.slopeData.ToArray();
        public void SetSlopeData(SurfaceAnalysisSlopeData[] d) { s.slopeData = d.ToList(); }
        // Watersheds: one area per local low point the triangles drain to.
        public SurfaceAnalysisWatershedDataCollection GetWatershedData()
        {
            // Only a text description per sink is filled in, with no area outline, while Civil
            // 3D's watershed analysis gives each area a boundary and a type.
            var r = new SurfaceAnalysisWatershedDataCollection(); int i = 1;
            foreach (var sink in s.Sinks()) r.Add(new SurfaceAnalysisWatershedData { Description = "Sink " + (i++) + " at " + sink });
            return r;
        }
        public void SetWatershedData(SurfaceAnalysisWatershedDataCollection d) { s.watersheds = d; }
        // Steepest-descent path from a point, as a 2D or 3D polyline added to the drawing.
        public ObjectIdCollection CreateWaterdrop(Point2d start, WaterdropObjectType type)
        {
            var pts = s.Waterdrop(start); var ids = new ObjectIdCollection();
            if (pts.Count < 2) return ids;
            var ms = s.Database.Model; Entity e;
            if (type == WaterdropObjectType.Polyline3D) e = new Polyline3d(new Point3dCollection(pts.ToArray()), false);
            else { var pl = new Polyline(); for (int i = 0; i < pts.Count; i++) pl.AddVertexAt(i, pts[i].Convert2d(), 0, 0, 0); pl.Elevation = pts[0].Z; e = pl; }
            ids.Add(ms.AppendEntity(e)); return ids;
        }
    }

    public class SurfacePointOutputOptions
    {
        public int OutputLocations { get; set; }
        public int RandomPointsNumber { get; set; }
        public Point3dCollection[] OutputRegions { get; set; }
        public double GridSpacingX { get; set; }
        public double GridSpacingY { get; set; }
        public double GridOrientation { get; set; }
        public IList<TinSurfaceEdge> Edges { get; set; }
    }
    public class SurfaceOperationSmooth { public Point3dCollection OutPutPoints { get; internal set; } = new Point3dCollection(); }
    public class KrigingMethodOptions { public int SemivariogramModel { get; set; } public TinSurfaceVertexCollection SampleVertices { get; set; } }
    public class SurfaceSimplifyOptions
    {
        public SurfaceSimplifyType SimplifyType { get; }
        public double MaximumChangeInElevation { get; set; }
        public double PercentageToRemove { get; set; }
        public bool UseMaximumChangeInElevation { get; set; }
        public bool UsePercentageToRemove { get; set; }
        public SurfaceSimplifyOptions(SurfaceSimplifyType t) { SimplifyType = t; }
    }

    public abstract class Surface : Entity
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        ObjectId styleId; internal string styleName = "";
        public ObjectId StyleId { get { if (styleId.IsNull && db != null) styleId = StyleByName(styleName); return styleId; } set { styleId = value; styleName = value.IsNull ? "" : ((SurfaceStyle)value.GetObject(OpenMode.ForRead)).Name; } }
        public string StyleName { get => styleName; set { styleName = value; styleId = StyleByName(value); } }
        ObjectId StyleByName(string n) => db?.objects.Values.OfType<SurfaceStyle>().FirstOrDefault(s => !s.IsErased && s.Name == n)?.ObjectId ?? ObjectId.Null;
    }

    public class TinSurface : Surface
    {
        internal List<Point3d> points = new List<Point3d>();
        internal List<SurfaceOperationAddBoundary> boundaries = new List<SurfaceOperationAddBoundary>();
        internal List<SurfaceAnalysisElevationData> elevationData = new List<SurfaceAnalysisElevationData>();
        internal List<SurfaceAnalysisSlopeData> slopeData = new List<SurfaceAnalysisSlopeData>();
        internal SurfaceAnalysisWatershedDataCollection watersheds;
        List<TinSurfaceTriangle> tris;
        public SurfaceBuildOptions BuildOptions { get; } = new SurfaceBuildOptions();
        public TinSurface() { }

        public static ObjectId Create(string name, ObjectId styleId)
        {
            var db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database;
            var s = new TinSurface { Name = name }; db.Model.AppendEntity(s); if (!styleId.IsNull) s.StyleId = styleId;
            return s.ObjectId;
        }

        internal void Dirty() { tris = null; }
        // Delaunay triangulation of the points (NetTopologySuite), kept inside DataClip/Outer boundaries and the maximum triangle length.
        internal List<TinSurfaceTriangle> Tris
        {
            get
            {
                if (tris != null) return tris;
                tris = new List<TinSurfaceTriangle>();
                var uniq = new Dictionary<(double, double), Point3d>();
                foreach (var p in points) uniq[(p.X, p.Y)] = p;
                if (uniq.Count < 3) return tris;
                var b = new DelaunayTriangulationBuilder();
                b.SetSites(uniq.Values.Select(p => (Coordinate)new CoordinateZ(p.X, p.Y, p.Z)).ToList());
                var gf = new GeometryFactory();
                var geo = b.GetTriangles(gf);
                // Outer and DataClip boundaries both act here as plain clips on the finished
                // triangulation, and Show boundaries are ignored. In Civil 3D a data clip limits
                // only data added after it, and a Show boundary reveals triangles inside a Hide
                // boundary.
                var clips = boundaries.SelectMany(o => o.list).Where(x => (x.BoundaryType == SurfaceBoundaryType.DataClip || x.BoundaryType == SurfaceBoundaryType.Outer) && x.Vertices.Count >= 3)
                    .Select(x => Ring(gf, x.Vertices)).ToList();
                var hides = boundaries.SelectMany(o => o.list).Where(x => x.BoundaryType == SurfaceBoundaryType.Hide && x.Vertices.Count >= 3).Select(x => Ring(gf, x.Vertices)).ToList();
                for (int i = 0; i < geo.NumGeometries; i++)
                {
                    var c = geo.GetGeometryN(i).Coordinates;
                    Point3d P(Coordinate k) => uniq.TryGetValue((k.X, k.Y), out var q) ? q : new Point3d(k.X, k.Y, double.IsNaN(k.Z) ? 0 : k.Z);
                    var t = new TinSurfaceTriangle(P(c[0]), P(c[1]), P(c[2]));
                    if (BuildOptions.UseMaximumTriangleLength && BuildOptions.MaximumTriangleLength > 0 &&
                        new[] { t.A.Convert2d().GetDistanceTo(t.B.Convert2d()), t.B.Convert2d().GetDistanceTo(t.C.Convert2d()), t.C.Convert2d().GetDistanceTo(t.A.Convert2d()) }.Max() > BuildOptions.MaximumTriangleLength) continue;
                    var cen = gf.CreatePoint(new Coordinate((t.A.X + t.B.X + t.C.X) / 3, (t.A.Y + t.B.Y + t.C.Y) / 3));
                    if (clips.Count > 0 && !clips.Any(r => r.Contains(cen))) continue;
                    if (hides.Any(r => r.Contains(cen))) continue;
                    tris.Add(t);
                }
                return tris;
            }
        }
        static NetTopologySuite.Geometries.Polygon Ring(GeometryFactory gf, Point3dCollection v)
        {
            var cs = v.Select(p => new Coordinate(p.X, p.Y)).ToList(); if (!cs[0].Equals2D(cs[cs.Count - 1])) cs.Add(cs[0].Copy());
            return (NetTopologySuite.Geometries.Polygon)gf.CreatePolygon(cs.ToArray()).Buffer(0);
        }

        public SurfaceDefinitionBoundaries BoundariesDefinition => new SurfaceDefinitionBoundaries(this);
        public SurfaceDefinitionContours ContoursDefinition => new SurfaceDefinitionContours(this);
        public SurfaceAnalysis Analysis => new SurfaceAnalysis(this);
        public void AddVertices(Point3dCollection pts) { points.AddRange(pts); Dirty(); }
        public void AddVertices(Point3d[] pts) { points.AddRange(pts); Dirty(); }
        public void DeleteVertices(TinSurfaceVertexCollection vs) { var set = new HashSet<Point3d>(vs.list.Select(v => v.Location)); points.RemoveAll(set.Contains); Dirty(); }
        public void PasteSurface(ObjectId id) { if (id.GetObject(OpenMode.ForRead) is TinSurface o) { points.AddRange(o.Tris.SelectMany(t => new[] { t.A, t.B, t.C }).Distinct()); Dirty(); } }
        public void Rebuild() { Dirty(); }

        List<Point3d> UsedPoints => Tris.SelectMany(t => new[] { t.A, t.B, t.C }).Distinct().ToList();
        public TinSurfaceVertexCollection Vertices => new TinSurfaceVertexCollection(UsedPoints.Select(p => new TinSurfaceVertex(p)));
        public TinSurfaceTriangleCollection Triangles => new TinSurfaceTriangleCollection(Tris);
        /// <summary>
        /// The flag is ignored: hidden triangles are already dropped when Tris is built, so this
        /// never returns them, unlike Civil 3D with includeHidden set to true.
        /// </summary>
        public TinSurfaceTriangleCollection GetTriangles(bool includeHidden) => Triangles;
        public TinSurfaceVertexCollection GetVerticesInsideBorder(Point3dCollection border) =>
            new TinSurfaceVertexCollection(UsedPoints.Where(p => Autodesk.AutoCAD.EditorInput.Geo.InPoly(p, border)).Select(p => new TinSurfaceVertex(p)));

        public TinSurfaceTriangle FindTriangleAtXY(double x, double y)
        {
            foreach (var t in Tris) if (t.Barycentric(x, y, out _)) return t;
            throw new ArgumentException("Point is outside the surface.");
        }
        public double FindElevationAtXY(double x, double y)
        {
            foreach (var t in Tris) if (t.Barycentric(x, y, out var z)) return z;
            throw new ArgumentException("Point is outside the surface.");
        }
        // Downhill direction (radians) of the triangle at the point.
        public double FindDirectionAtXY(double x, double y)
        {
            var n = FindTriangleAtXY(x, y).Normal; if (n.Z < 0) n = -n;
            double a = Math.Atan2(n.Y, n.X); return a < 0 ? a + 2 * Math.PI : a;
        }

        // Elevations along a path: its vertices and every crossing with a triangle edge, inside the surface.
        public Point3dCollection SampleElevations(Point3d a, Point3d b) => Sample(new List<Point3d> { a, b });
        public Point3dCollection SampleElevations(ObjectId curveId) => Sample(((Curve)curveId.GetObject(OpenMode.ForRead)).Path);
        Point3dCollection Sample(List<Point3d> path)
        {
            var r = new Point3dCollection();
            for (int i = 0; i < path.Count - 1; i++)
            {
                var a = path[i]; var b = path[i + 1]; var ts = new List<double> { 0, 1 };
                foreach (var t in Tris)
                    foreach (var (p, q) in new[] { (t.A, t.B), (t.B, t.C), (t.C, t.A) })
                        if (Curve.SegSeg(a, b, p, q, out double u, out double w) && u >= 0 && u <= 1 && w >= 0 && w <= 1) ts.Add(u);
                foreach (var u in ts.Distinct().OrderBy(x => x))
                {
                    double x = a.X + (b.X - a.X) * u, y = a.Y + (b.Y - a.Y) * u;
                    foreach (var t in Tris) if (t.Barycentric(x, y, out var z)) { var pt = new Point3d(x, y, z); if (r.Count == 0 || r[r.Count - 1].DistanceTo(pt) > 1e-9) r.Add(pt); break; }
                }
            }
            return r;
        }

        public TinSurfaceGeneral GetGeneralProperties()
        {
            var p = UsedPoints; var g = new TinSurfaceGeneral();
            if (p.Count == 0) return g;
            g.MinimumCoordinateX = p.Min(x => x.X); g.MinimumCoordinateY = p.Min(x => x.Y); g.MaximumCoordinateX = p.Max(x => x.X); g.MaximumCoordinateY = p.Max(x => x.Y);
            g.MinimumElevation = p.Min(x => x.Z); g.MaximumElevation = p.Max(x => x.Z); g.MeanElevation = p.Average(x => x.Z); g.NumberOfPoints = p.Count;
            return g;
        }
        // Slopes as rise/run ratios (per triangle, mean weighted by plan area).
        public TerrainSurfaceProperties GetTerrainProperties()
        {
            var t = Tris; var r = new TerrainSurfaceProperties(); if (t.Count == 0) return r;
            r.SurfaceArea2D = t.Sum(x => x.Area2d); r.SurfaceArea3D = t.Sum(x => x.Area3d);
            r.MinimumGradeOrSlope = t.Min(x => x.Slope); r.MaximumGradeOrSlope = t.Max(x => x.Slope); r.MeanGradeOrSlope = t.Sum(x => x.Slope * x.Area2d) / r.SurfaceArea2D;
            return r;
        }
        public TinSurfaceProperties GetTinProperties()
        {
            var t = Tris; var r = new TinSurfaceProperties { NumberOfTriangles = t.Count }; if (t.Count == 0) return r;
            return r;
        }
        public double Area => Tris.Sum(x => x.Area2d);

        // Outer border(s) of the triangles as 3D polylines (Model) or flat ones (Plan), added to the drawing.
        public ObjectIdCollection ExtractBorder(SurfaceExtractionSettingsType type)
        {
            var ids = new ObjectIdCollection(); var gf = new GeometryFactory();
            if (Tris.Count == 0) return ids;
            var union = NetTopologySuite.Operation.Union.CascadedPolygonUnion.Union(Tris.Select(t => (Geometry)gf.CreatePolygon(new[] { new Coordinate(t.A.X, t.A.Y), new Coordinate(t.B.X, t.B.Y), new Coordinate(t.C.X, t.C.Y), new Coordinate(t.A.X, t.A.Y) })).ToList());
            for (int i = 0; i < union.NumGeometries; i++)
            {
                var ring = ((NetTopologySuite.Geometries.Polygon)union.GetGeometryN(i)).ExteriorRing.Coordinates;
                var pts = ring.Take(ring.Length - 1).Select(c => { double z = 0; try { z = type == SurfaceExtractionSettingsType.Model ? FindElevationAtXY(c.X, c.Y) : 0; } catch { } return new Point3d(c.X, c.Y, z); });
                var pl = new Polyline3d(new Point3dCollection(pts.ToArray()), true);
                ids.Add(Database.Model.AppendEntity(pl));
            }
            return ids;
        }
        // Grid lines of the style's grid (primary interval along X, secondary along Y) over the surface, as 3D polylines
        // at the surface elevation (Model) or flat (Plan), added to the drawing.
        public ObjectIdCollection ExtractGridded(SurfaceExtractionSettingsType type)
        {
            var ids = new ObjectIdCollection(); var g = GetGeneralProperties(); if (Tris.Count == 0) return ids;
            var st = StyleId.IsNull ? null : (SurfaceStyle)StyleId.GetObject(OpenMode.ForRead);
            double dx = st?.GridStyle.PrimaryGridInterval ?? 10, dy = st?.GridStyle.SecondaryGridInterval ?? 10;
            var lines = new List<(Point3d, Point3d)>();
            for (double x = Math.Ceiling(g.MinimumCoordinateX / dx) * dx; x <= g.MaximumCoordinateX; x += dx) lines.Add((new Point3d(x, g.MinimumCoordinateY, 0), new Point3d(x, g.MaximumCoordinateY, 0)));
            for (double y = Math.Ceiling(g.MinimumCoordinateY / dy) * dy; y <= g.MaximumCoordinateY; y += dy) lines.Add((new Point3d(g.MinimumCoordinateX, y, 0), new Point3d(g.MaximumCoordinateX, y, 0)));
            foreach (var (a, b) in lines)
            {
                var pts = SampleElevations(a, b).Cast<Point3d>().Select(p => type == SurfaceExtractionSettingsType.Model ? p : new Point3d(p.X, p.Y, 0)).ToArray();
                if (pts.Length >= 2) ids.Add(Database.Model.AppendEntity(new Polyline3d(new Point3dCollection(pts), false)));
            }
            return ids;
        }

        // Smoothing: the output locations (grid 2^20, triangle centroids 2^21, random points 2^22, the given edges' midpoints
        // 2^23; random points where no location type is set) inside the output regions and the surface get an elevation
        // interpolated from the nearest sample vertices (inverse distance) and are added to the surface.
        public SurfaceOperationSmooth SmoothSurfaceByNNI(SurfacePointOutputOptions o) => Smooth(o, null);
        /// <summary>
        /// No kriging is done: the semivariogram model is ignored, and the sample vertices go
        /// through the same inverse-distance scheme as the NNI call. Civil 3D interpolates by
        /// natural neighbours in one method and by kriging in the other.
        /// </summary>
        public SurfaceOperationSmooth SmoothSurfaceByKriging(KrigingMethodOptions k, SurfacePointOutputOptions o) => Smooth(o, k.SampleVertices);
        SurfaceOperationSmooth Smooth(SurfacePointOutputOptions o, TinSurfaceVertexCollection samples)
        {
            var g = GetGeneralProperties(); var loc = new List<Point2d>(); int t = o.OutputLocations;
            if ((t & 1 << 20) != 0 && o.GridSpacingX > 0 && o.GridSpacingY > 0)
                for (double x = g.MinimumCoordinateX; x <= g.MaximumCoordinateX + 1e-9; x += o.GridSpacingX)
                    for (double y = g.MinimumCoordinateY; y <= g.MaximumCoordinateY + 1e-9; y += o.GridSpacingY) loc.Add(new Point2d(x, y));
            if ((t & 1 << 21) != 0) loc.AddRange(Tris.Select(x => new Point2d((x.A.X + x.B.X + x.C.X) / 3, (x.A.Y + x.B.Y + x.C.Y) / 3)));
            if ((t & 1 << 22) != 0 || t == 0)
            {
                var r = new Random(o.RandomPointsNumber);
                for (int i = 0; i < o.RandomPointsNumber; i++) loc.Add(new Point2d(g.MinimumCoordinateX + r.NextDouble() * (g.MaximumCoordinateX - g.MinimumCoordinateX), g.MinimumCoordinateY + r.NextDouble() * (g.MaximumCoordinateY - g.MinimumCoordinateY)));
            }
            if ((t & 1 << 23) != 0 && o.Edges != null) loc.AddRange(o.Edges.Select(e => new Point2d((e.Vertex1.Location.X + e.Vertex2.Location.X) / 2, (e.Vertex1.Location.Y + e.Vertex2.Location.Y) / 2)));
            var src = (samples != null && samples.Count > 0 ? samples.Select(v => v.Location) : UsedPoints).ToList();
            var have = new HashSet<(double, double)>(points.Select(p => (p.X, p.Y)));
            var outp = new Point3dCollection();
            foreach (var p in loc)
            {
                if (o.OutputRegions != null && o.OutputRegions.Length > 0 && !o.OutputRegions.Any(r => Autodesk.AutoCAD.EditorInput.Geo.InPoly(new Point3d(p.X, p.Y, 0), r))) continue;
                if (!have.Add((p.X, p.Y)) || !Tris.Any(x => x.Barycentric(p.X, p.Y, out _))) continue;
                double sw = 0, sz = 0;
                foreach (var q in src.OrderBy(q => (q.X - p.X) * (q.X - p.X) + (q.Y - p.Y) * (q.Y - p.Y)).Take(8))
                {
                    double d2 = (q.X - p.X) * (q.X - p.X) + (q.Y - p.Y) * (q.Y - p.Y); if (d2 < 1e-18) { sw = 1; sz = q.Z; break; }
                    sw += 1 / d2; sz += q.Z / d2;
                }
                outp.Add(new Point3d(p.X, p.Y, sz / sw));
            }
            AddVertices(outp);
            return new SurfaceOperationSmooth { OutPutPoints = outp };
        }
        // Simplify: removes the given share (0..1) of the inner vertices whose removal changes the surface least (their
        // offset from the mean of their neighbours), within the maximum change in elevation when that is used.
        public void SimplifySurface(SurfaceSimplifyOptions o)
        {
            // SimplifyType is never read, so edge contraction is done here as plain vertex
            // removal, while Civil 3D contracts edges for this type.
            var nb = new Dictionary<Point3d, HashSet<Point3d>>();
            foreach (var x in Tris) foreach (var (p, q) in new[] { (x.A, x.B), (x.B, x.C), (x.C, x.A) }) { if (!nb.ContainsKey(p)) nb[p] = new HashSet<Point3d>(); if (!nb.ContainsKey(q)) nb[q] = new HashSet<Point3d>(); nb[p].Add(q); nb[q].Add(p); }
            var gf = new GeometryFactory(); var hull = gf.CreateMultiPointFromCoords(nb.Keys.Select(p => new Coordinate(p.X, p.Y)).ToArray()).ConvexHull();
            var inner = nb.Where(kv => !hull.Boundary.IsWithinDistance(gf.CreatePoint(new Coordinate(kv.Key.X, kv.Key.Y)), 1e-9))
                .Select(kv => (p: kv.Key, d: Math.Abs(kv.Key.Z - kv.Value.Average(n => n.Z)))).OrderBy(x => x.d).ToList();
            if (o.UseMaximumChangeInElevation) inner = inner.Where(x => x.d <= o.MaximumChangeInElevation).ToList();
            int n = o.UsePercentageToRemove ? (int)Math.Round(nb.Count * (o.PercentageToRemove > 1 ? o.PercentageToRemove / 100 : o.PercentageToRemove)) : inner.Count;
            var drop = new HashSet<Point3d>(inner.Take(n).Select(x => x.p));
            points.RemoveAll(drop.Contains); Dirty();
        }

        internal List<Point3d> Sinks()
        {
            var t = Tris; var nb = new Dictionary<Point3d, HashSet<Point3d>>();
            foreach (var x in t) foreach (var (p, q) in new[] { (x.A, x.B), (x.B, x.C), (x.C, x.A) }) { if (!nb.ContainsKey(p)) nb[p] = new HashSet<Point3d>(); if (!nb.ContainsKey(q)) nb[q] = new HashSet<Point3d>(); nb[p].Add(q); nb[q].Add(p); }
            return nb.Where(kv => kv.Value.All(n => n.Z >= kv.Key.Z)).Select(kv => kv.Key).ToList();
        }
        internal List<Point3d> Waterdrop(Point2d start)
        {
            var r = new List<Point3d>(); double x = start.X, y = start.Y; double step = 0;
            var g = GetGeneralProperties(); step = Math.Max(g.MaximumCoordinateX - g.MinimumCoordinateX, g.MaximumCoordinateY - g.MinimumCoordinateY) / 200;
            for (int i = 0; i < 2000; i++)
            {
                double z; try { z = FindElevationAtXY(x, y); } catch { break; }
                var p = new Point3d(x, y, z); if (r.Count > 0 && r[r.Count - 1].Z < z - 1e-9) break; r.Add(p);
                var n = FindTriangleAtXY(x, y).Normal; if (n.Z < 0) n = -n; double h = Math.Sqrt(n.X * n.X + n.Y * n.Y); if (h < 1e-12) break;
                x += n.X / h * step; y += n.Y / h * step;
            }
            return r;
        }

        internal override IEnumerable<Point3d> ExtentPoints() => points;
        internal override void CloneParts() { points = new List<Point3d>(points); boundaries = new List<SurfaceOperationAddBoundary>(boundaries); tris = null; }
        internal override void Save(JObject o)
        {
            base.Save(o); o["name"] = Name; o["style"] = StyleName; o["points"] = Pts(points);
            if (BuildOptions.UseMaximumTriangleLength) o["maxtrianglelength"] = BuildOptions.MaximumTriangleLength;
            o["boundaries"] = new JArray(boundaries.SelectMany(b => b.list).Select(b => new JObject { ["type"] = b.BoundaryType.ToString(), ["vertices"] = Pts(b.Vertices) }));
            if (elevationData.Count > 0) o["elevationanalysis"] = new JArray(elevationData.Select(d => new JArray(d.MinimumElevation, d.MaximumElevation, d.Scheme?.Save())));
            if (slopeData.Count > 0) o["slopeanalysis"] = new JArray(slopeData.Select(d => new JArray(d.MinimumSlope, d.MaximumSlope, d.Scheme?.Save())));
        }
        internal override void Load(JObject o)
        {
            base.Load(o); Name = (string)o["name"] ?? ""; styleName = (string)o["style"] ?? ""; points = Pts(o["points"]);
            if (o["maxtrianglelength"] != null) { BuildOptions.UseMaximumTriangleLength = true; BuildOptions.MaximumTriangleLength = (double)o["maxtrianglelength"]; }
            foreach (var d in o["elevationanalysis"] ?? new JArray()) elevationData.Add(new SurfaceAnalysisElevationData((double)d[0], (double)d[1], AcColor.Load((string)d[2])));
            foreach (var d in o["slopeanalysis"] ?? new JArray()) slopeData.Add(new SurfaceAnalysisSlopeData((double)d[0], (double)d[1], AcColor.Load((string)d[2])));
            foreach (var b in o["boundaries"] ?? new JArray())
            {
                var op = new SurfaceOperationAddBoundary { Name = "Boundary" + (boundaries.Count + 1) };
                op.list.Add(new SurfaceBoundary { BoundaryType = (SurfaceBoundaryType)Enum.Parse(typeof(SurfaceBoundaryType), (string)b["type"]), Vertices = new Point3dCollection(Pts(b["vertices"]).ToArray()) });
                boundaries.Add(op);
            }
        }
    }

    public class TinVolumeSurface : Surface
    {
        ObjectId baseId, compId;
        public static ObjectId Create(string name, ObjectId baseId, ObjectId comparisonId)
        {
            var db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database;
            var s = new TinVolumeSurface { Name = name, baseId = baseId, compId = comparisonId }; db.Model.AppendEntity(s); return s.ObjectId;
        }
        TinSurface Base => (TinSurface)baseId.GetObject(OpenMode.ForRead);
        TinSurface Comp => (TinSurface)compId.GetObject(OpenMode.ForRead);
        // Cut/fill by sampling the comparison surface minus the base on a grid over the overlap.
        public VolumeSurfaceProperties GetVolumeProperties()
        {
            // Cut and fill are approximated here from 10,000 cell-centre samples over the
            // comparison surface's extent, with no cut or fill factors applied. Civil 3D computes
            // the volumes from the two TINs themselves.
            var r = new VolumeSurfaceProperties(); var g = Comp.GetGeneralProperties(); int n = 100;
            double dx = (g.MaximumCoordinateX - g.MinimumCoordinateX) / n, dy = (g.MaximumCoordinateY - g.MinimumCoordinateY) / n;
            for (int i = 0; i < n; i++) for (int j = 0; j < n; j++)
                {
                    double x = g.MinimumCoordinateX + (i + 0.5) * dx, y = g.MinimumCoordinateY + (j + 0.5) * dy;
                    try { double d = Comp.FindElevationAtXY(x, y) - Base.FindElevationAtXY(x, y); if (d > 0) r.AdjustedFillVolume += d * dx * dy; else r.AdjustedCutVolume -= d * dx * dy; } catch { }
                }
            return r;
        }
        /// <summary>
        /// Returns the comparison surface's properties, while a Civil 3D volume surface reports its
        /// own, whose elevations are the differences between the two surfaces.
        /// </summary>
        public TinSurfaceGeneral GetGeneralProperties() => Comp.GetGeneralProperties();
    }

    public class SurfaceElevationLabel : Entity
    {
        public string StyleName { get; set; } = "Standard";
        public Point2d Location { get; set; }
        public ObjectId SurfaceId { get; set; }
        public static ObjectId Create(ObjectId surfaceId, Point2d location)
        {
            var s = (Surface)surfaceId.GetObject(OpenMode.ForRead);
            var l = new SurfaceElevationLabel { SurfaceId = surfaceId, Location = location }; return s.Database.Model.AppendEntity(l);
        }
        internal override IEnumerable<Point3d> ExtentPoints() { yield return new Point3d(Location.X, Location.Y, 0); }
    }
}
