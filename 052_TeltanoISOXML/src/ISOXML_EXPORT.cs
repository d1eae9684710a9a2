/*
 * Adds fields to an ISO 11783 TASKDATA through the ADAPT ISOv4 plugin. The constructor sets up
 * licensing and records whether the export feature is allowed. ExportISOXML refuses without that,
 * then builds a model from an existing TASKDATA.XML or starts a new one. For each field it finds
 * or creates grower, farm and field (CFF), replaces the field's boundary, and appends guidance
 * groups through AddGroup. Failures are stored in _exception and reported as false, never thrown.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AgGateway.ADAPT.ApplicationDataModel.ADM;
using AgGateway.ADAPT.ApplicationDataModel.Common;
using AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries;
using AgGateway.ADAPT.ApplicationDataModel.Guidance;
using AgGateway.ADAPT.ApplicationDataModel.Logistics;
using AgGateway.ADAPT.ApplicationDataModel.Shapes;
using AgGateway.ADAPT.PluginManager;
using Teltano.Licensing;
using FData = Teltano.FieldData;

namespace Teltano.ISOXML
{
    /// <summary>
    /// Fields to ISO 11783 TASKDATA through the ADAPT "ISOv4Plugin": customer, farm and field,
    /// boundaries (exterior, interior, headlands), AB lines, AB curves and adaptive curves. A
    /// TASKDATA.XML already in the target is read first and the fields are added to it.
    /// </summary>
    public class ISOXML_EXPORT
    {
        string _pluginsPath;
        string _targetFolder;
        string _product;
        /// <summary>
        /// Decided once in the constructor; a later licence change is not seen by this instance.
        /// </summary>
        public bool authorized { get; private set; }
        /// <summary>
        /// The last failure, either a licence error or an exception during export; it is not
        /// cleared on success.
        /// </summary>
        public Exception _exception = null;

        public ISOXML_EXPORT(string secret, string pluginsPath, string targetFolder, string product = "/AGROCAD")
        {
            LicenseProvider.Initialize(secret, "");
            authorized = Licensing.ValidateFeature("ISOXML-EXP");
            _pluginsPath = pluginsPath;
            _targetFolder = targetFolder;
            _product = product;
        }

        /// <summary>With subdivideSegments each adaptive curve gets its own guidance group instead of one per curve group.</summary>
        public bool ExportISOXML(List<FData.Field> fields, bool subdivideSegments)
        {
            if (!authorized)
            {
                // The licence provider's own error explains the refusal.
                _exception = LicenseProvider.exception;
                return false;
            }
            try
            {
                IPlugin plugin = new PluginFactory(_pluginsPath).GetPlugin("ISOv4Plugin");
                plugin.Initialize(null);
                string taskData = Path.Combine(_targetFolder, "TASKDATA");
                // When the file exists, only the first imported model is used. Without one, a new
                // empty model is filled and exported.
                ApplicationDataModel model = File.Exists(Path.Combine(taskData, "TASKDATA.XML"))
                    ? plugin.Import(taskData, null).FirstOrDefault() : null;
                if (model == null)
                    model = new ApplicationDataModel();
                Catalog catalog = model.Catalog;
                // Only the exact value "/4AGRI" gives "4AGRI"; every other product value gives
                // "AGROCAD".
                catalog.Description = _product == "/4AGRI" ? "4AGRI" : "AGROCAD";
                foreach (FData.Field f in fields)
                {
                    // CFF matches existing records by name, so exporting into the same TASKDATA
                    // again reuses the same grower, farm and field.
                    Field field = CFF(catalog, f.ClientName, f.FarmName, f.FieldName);
                    AddBoundary(catalog, field, f);
                    foreach (FData.ABLine l in f.ABLines ?? new List<FData.ABLine>())
                        AddGroup(catalog, field, l.Name, new AbLine { Description = l.Name, A = P(l.A), B = P(l.B), GuidancePatternType = GuidancePatternTypeEnum.StraightTrack });
                    foreach (FData.ABCurve c in f.ABCurves ?? new List<FData.ABCurve>())
                        AddGroup(catalog, field, c.Name, Curve(c.Name, c.Points));
                    var adaptives = f.Adaptives ?? new List<FData.AdaptiveCurve>();
                    // Example: three adaptive curves in groups 1, 1 and 2 give two guidance groups
                    // (two patterns, then one), or three groups with subdivideSegments. Each group
                    // is named after its first curve.
                    var groups = subdivideSegments ? adaptives.Select(a => new List<FData.AdaptiveCurve> { a }) : adaptives.GroupBy(a => a.Group).Select(g => g.ToList());
                    foreach (var g in groups)
                        AddGroup(catalog, field, g[0].Name, g.Select(a => Curve(a.Name, a.Points)).ToArray());
                }
                plugin.Export(model, _targetFolder, null);
                return true;
            }
            catch (Exception ex)
            {
                _exception = ex;
                return false;
            }
        }

        /// <summary>
        /// Only X and Y are passed on; any height is dropped.
        /// </summary>
        static Point P(FData.Point p) => new Point { X = p.X, Y = p.Y };

        static LinearRing Ring(List<FData.Point> pts) => new LinearRing { Points = pts.Select(P).ToList() };

        /// <summary>
        /// Segments are points minus one, never below 0: five points give 4, and an empty list
        /// gives 0.
        /// </summary>
        static AbCurve Curve(string name, List<FData.Point> pts) => new AbCurve
        {
            Description = name,
            GuidancePatternType = GuidancePatternTypeEnum.Curve,
            NumberOfSegments = Math.Max(0, pts.Count - 1),
            Shape = new List<LineString> { new LineString { Points = pts.Select(P).ToList() } },
        };

        /// <summary>
        /// The lookup runs as a chain: a grower by name, then a farm by grower and description,
        /// then a field by farm and description. A missing link is created and added to the
        /// catalog, so the next field with the same names finds it.
        /// </summary>
        static Field CFF(Catalog catalog, string client, string farm, string fieldName)
        {
            Grower g = catalog.Growers.Find(x => x.Name == client);
            if (g == null) catalog.Growers.Add(g = new Grower { Name = client });
            Farm fm = catalog.Farms.Find(x => x.GrowerId == g.Id.ReferenceId && x.Description == farm);
            if (fm == null) catalog.Farms.Add(fm = new Farm { Description = farm, GrowerId = g.Id.ReferenceId });
            Field fd = catalog.Fields.Find(x => x.FarmId == fm.Id.ReferenceId && x.Description == fieldName);
            if (fd == null) catalog.Fields.Add(fd = new Field { Description = fieldName, FarmId = fm.Id.ReferenceId, GrowerId = g.Id.ReferenceId });
            return fd;
        }

        /// <summary>Each exterior becomes a polygon; an interior lying inside it becomes one of its rings.</summary>
        static void AddBoundary(Catalog catalog, Field field, FData.Field f)
        {
            // Only boundaries with at least three points count. Without any exterior the field
            // keeps its existing boundary, and the headlands are skipped too.
            var ext = (f.Boundaries ?? new List<FData.Boundary>()).Where(b => b.Type == FData.Boundary.BoundaryType.External && b.Points?.Count > 2).ToList();
            if (ext.Count == 0) return;
            // The first exterior names the boundary, and the coordinates are labelled EPSG:4326.
            var fb = new FieldBoundary { FieldId = field.Id.ReferenceId, Description = ext[0].Name, OriginalEpsgCode = "EPSG:4326", SpatialData = new MultiPolygon() };
            var polys = ext.Select(b => new Polygon { ExteriorRing = Ring(b.Points) }).ToList();
            foreach (var b in f.Boundaries.Where(b => b.Type == FData.Boundary.BoundaryType.Internal && b.Points?.Count > 2))
            {
                var ring = Ring(b.Points);
                (polys.FirstOrDefault(p => Inside(p.ExteriorRing.Points, ring.Points[0])) ?? polys[0]).InteriorRings.Add(ring);
                fb.InteriorBoundaryAttributes.Add(new InteriorBoundaryAttribute { Description = b.Name, IsPassable = b.Passable, Shape = ring });
            }
            fb.SpatialData.Polygons.AddRange(polys);
            // Each headland with at least three points becomes a single-polygon DrivenHeadland.
            fb.Headlands = (f.Headlands ?? new List<FData.Headland>()).Where(h => h.Points?.Count > 2)
                .Select(h => (HeadlandBase)new DrivenHeadland { Description = h.Name, SpatialData = new MultiPolygon { Polygons = { new Polygon { ExteriorRing = Ring(h.Points) } } } }).ToList();
            // Any earlier boundary of this field is removed, so re-exporting replaces it, and the
            // new boundary becomes the active one.
            catalog.FieldBoundaries.RemoveAll(x => x.FieldId == field.Id.ReferenceId);
            catalog.FieldBoundaries.Add(fb);
            field.ActiveBoundaryId = fb.Id.ReferenceId;
        }

        /// <summary>
        /// Even-odd ray test: it counts the ring edges crossed by a horizontal ray going right from
        /// p. Example: the square (0,0) (10,0) (10,10) (0,10) with p = (5,5) crosses only the edge
        /// at x = 10, which is one crossing, so p is inside.
        /// </summary>
        static bool Inside(List<Point> ring, Point p)
        {
            bool inside = false;
            for (int i = 0, j = ring.Count - 1; i < ring.Count; j = i++)
                if ((ring[i].Y > p.Y) != (ring[j].Y > p.Y) && p.X < (ring[j].X - ring[i].X) * (p.Y - ring[i].Y) / (ring[j].Y - ring[i].Y) + ring[i].X)
                    inside = !inside;
            return inside;
        }

        /// <summary>
        /// Each pattern gets a GPS source, is added to the catalog, and is referenced from the new
        /// group by its id. The group is then linked to the field. Groups are always appended and
        /// never matched against ones already in the catalog.
        /// </summary>
        static void AddGroup(Catalog catalog, Field field, string name, params GuidancePattern[] patterns)
        {
            var group = new GuidanceGroup { Description = name };
            foreach (var gp in patterns)
            {
                gp.GpsSource = new GpsSource { SourceType = GpsSourceEnum.Teltano };
                catalog.GuidancePatterns.Add(gp);
                group.GuidancePatternIds.Add(gp.Id.ReferenceId);
            }
            catalog.GuidanceGroups.Add(group);
            field.GuidanceGroupIds.Add(group.Id.ReferenceId);
        }
    }
}
