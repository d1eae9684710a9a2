/*
 * Works with the cloud API in four ways. It signs in and keeps one static client, and reads the
 * organisations and the organisation's resource lists into instance fields. It turns a field
 * node's boundaries, landmarks or guidance line into a featureset, and it uploads local fields.
 * Every request goes through _apiClient, so ConnectBrimetoAg must have produced it first, and
 * orgId must be set before ExtraiDados or EXPORT. The lists filled by GetResource also serve
 * EXPORT as a lookup; clients and farms created there are appended so that later fields find them.
 * The synchronous methods block on the API tasks with GetAwaiter().GetResult(), and EXPORT keeps
 * any failure in exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Teltano.BRIMETO.AgAPI;
using Teltano.BRIMETO.AgAPI.Models;
using Teltano.GeoAPI;

namespace GarraTix.Models
{
    /// <summary>
    /// The Brimeto Ag cloud through 042's client: sign-in, the organisation's clients, farms, fields and their
    /// contents, each item as a featureset, and the upload of fields.
    /// </summary>
    internal class BRIMETO_AG
    {
        /// <summary>
        /// Static, so all instances share one signed-in client; it stays null until
        /// ConnectBrimetoAg obtains credentials.
        /// </summary>
        internal static ApiClient _apiClient;
        internal string orgId;
        /// <summary>
        /// Set by EXPORT when an upload step throws; a successful run leaves the previous value in
        /// place.
        /// </summary>
        internal Exception exception;
        internal List<Organization> _LOrgs;
        internal List<Client> _LClients;
        internal List<Farm> _LFarms;
        internal List<Teltano.BRIMETO.AgAPI.Models.Field> _LFields;
        internal List<Boundary> _LBoundaries;
        internal List<GuidanceLine> _LGuidances;
        internal List<Landmark> _LLandmarks;
        internal List<CropZone> _LCropZones;
        internal List<FieldOperation> _LFieldOperations;
        /// <summary>
        /// ExtraiDados replaces this with the code returned by CS_CHECK, and P reprojects into it.
        /// </summary>
        private int EPSG;

        internal BRIMETO_AG(int epsg) { EPSG = epsg; }

        internal static void AuthorizeOrgs() => ApiCredentials.AuthorizeOrgs();

        /// <summary>Signs in (saved tokens, else the browser code) and keeps the client.</summary>
        internal async Task ConnectBrimetoAg()
        {
            // The authentication client is created once and reused by later sign-ins.
            if (ApiCredentials.apiClientAuth == null)
                ApiCredentials.apiClientAuth = new ApiClient(null, ApiURLs._baseAuth);
            var credentials = await ApiCredentials.AutenticaAsync();
            // Without credentials, _apiClient keeps its previous value, which is null on a first
            // attempt, so callers must check it before making requests.
            if (credentials != null)
                _apiClient = ApiCredentials.apiClient = new ApiClient(credentials, ApiURLs._baseApi);
        }

        internal async Task GetOrgs() { _LOrgs = await _apiClient.GetAllOrganizations(); }

        /// <summary>Reads the list of T of the organisation into its field; with objId, the one landmark.</summary>
        internal async Task<object> GetResource<T>(string orgId, string objId = null)
        {
            // The plural marker types select the whole-list call and store the result in the
            // matching field, so the returned object is also cached; Landmark fetches a single
            // item by objId, and any other T throws ArgumentException naming the type.
            Type t = typeof(T);
            if (t == typeof(Landmark)) return await _apiClient.GetLandmark(orgId, objId);
            if (t == typeof(Clients)) return _LClients = await _apiClient.GetAllClients(orgId);
            if (t == typeof(Farms)) return _LFarms = await _apiClient.GetAllFarms(orgId);
            if (t == typeof(Fields)) return _LFields = await _apiClient.GetAllFields(orgId);
            if (t == typeof(Boundaries)) return _LBoundaries = await _apiClient.GetAllBoundaries(orgId);
            if (t == typeof(GuidanceLines)) return _LGuidances = await _apiClient.GetAllGuidanceLines(orgId);
            if (t == typeof(Landmarks)) return _LLandmarks = await _apiClient.GetAllLandmarks(orgId);
            if (t == typeof(CropZones)) return _LCropZones = await _apiClient.GetAllCropZones(orgId);
            if (t == typeof(FieldOperations)) return _LFieldOperations = await _apiClient.GetAllFieldOperations(orgId);
            throw new ArgumentException(t.Name);
        }

        /// <summary>The item of a field node (boundaries, landmarks or a guidance line) as a featureset.</summary>
        internal (bool, Featureset) ExtraiDados(object tag, string item, string client, string farm, string field)
        {
            var items = new List<(string name, Geometry geometry)>();
            // The lists carry each geometry's type only: boundaries and guidance lines are read one by one for their
            // coordinates (the landmarks of a node were read so already).
            if (tag is List<Boundary> lb) items.AddRange(lb.Select(b => (b.Name, _apiClient.GetBoundary(orgId, b.Id).GetAwaiter().GetResult().Geometry)));
            else if (tag is List<Landmark> ll) items.AddRange(ll.Select(l => (l.Name, l.Geometry)));
            else if (tag is GuidanceLine g) items.Add((g.Name, _apiClient.GetGuidanceLine(orgId, g.Id).GetAwaiter().GetResult().Geometry));

            // API coordinates are [longitude, latitude], so CS_CHECK receives start[1] as latitude
            // and start[0] as longitude; when no item has a coordinate, the pair fails without
            // calling it.
            var start = items.Select(i => First(i.geometry)).FirstOrDefault(c => c != null);
            var pair = start == null ? (false, EPSG) : IMPORT.CS_CHECK(start[1], start[0], EPSG);
            EPSG = pair.Item2;
            if (!pair.Item1) return (false, new Featureset(GeometryType.Point));
            // Items with a null geometry, or a geometry type ToFeature does not handle, are
            // dropped before the type is chosen.
            var features = items.Where(i => i.geometry != null).Select(i => (i.name, feature: ToFeature(i.geometry))).Where(f => f.feature != null).ToList();
            if (features.Count == 0) return (false, new Featureset(GeometryType.Point));
            Feature first = features[0].feature;
            // The featureset's type follows the first feature, and the loop keeps only features of
            // that same class, so a mixed list keeps only the first kind.
            var fs = new Featureset(first is Teltano.GeoAPI.Point ? GeometryType.Point : first is Line ? GeometryType.Line : first is Teltano.GeoAPI.MultiPolygon ? GeometryType.MultiPolygon : GeometryType.Polygon) { EPSG = EPSG };
            foreach (var f in features.Where(f => f.feature.GetType() == first.GetType()))
            {
                // Replacing the attribute list drops any attributes the feature already had,
                // leaving exactly these four columns in fixed order.
                f.feature.Attributes = new List<Teltano.GeoAPI.Attribute>
                {
                    new Teltano.GeoAPI.Attribute("CLIENT", client), new Teltano.GeoAPI.Attribute("FARM", farm),
                    new Teltano.GeoAPI.Attribute("FIELD", field), new Teltano.GeoAPI.Attribute("NAME", f.name),
                };
                fs.AddFeature(f.feature);
            }
            return (true, fs);
        }

        /// <summary>
        /// Coordinate nesting deepens by one level per type: point, line, polygon ring, then
        /// multipolygon; the result is the first [x, y] pair, or null when a level is empty.
        /// </summary>
        private static List<double> First(Geometry g)
        {
            switch (g)
            {
                case Teltano.BRIMETO.AgAPI.Models.Point p: return p.Coordinates;
                case LineString l: return l.Coordinates.FirstOrDefault();
                case Teltano.BRIMETO.AgAPI.Models.Polygon pg: return pg.Coordinates.FirstOrDefault()?.FirstOrDefault();
                case Teltano.BRIMETO.AgAPI.Models.MultiPolygon mp: return mp.Coordinates.FirstOrDefault()?.FirstOrDefault()?.FirstOrDefault();
            }
            return null;
        }

        /// <summary>
        /// c[0] is longitude and c[1] latitude, read as 4326; any third value is ignored.
        /// </summary>
        private Teltano.FieldData.Point P(List<double> c) =>
            CS_Convertion.Reproject(new Teltano.FieldData.Point(c[0], c[1]), 4326, EPSG);

        private List<Teltano.FieldData.Point> Ps(List<List<double>> cs) => cs.Select(P).ToList();

        private Feature ToFeature(Geometry g)
        {
            switch (g)
            {
                case Teltano.BRIMETO.AgAPI.Models.Point p: return new Teltano.GeoAPI.Point { point = P(p.Coordinates) };
                case LineString l: return new Line { Points = Ps(l.Coordinates) };
                case Teltano.BRIMETO.AgAPI.Models.Polygon pg: return Poly(pg.Coordinates);
                case Teltano.BRIMETO.AgAPI.Models.MultiPolygon mp:
                    var m = new Teltano.GeoAPI.MultiPolygon();
                    m.Polygons.AddRange(mp.Coordinates.Select(Poly));
                    return m;
            }
            return null;
        }

        /// <summary>
        /// Ring 0 becomes the outer ring and each later ring a hole, following the GeoJSON ring
        /// order.
        /// </summary>
        private Teltano.GeoAPI.Polygon Poly(List<List<List<double>>> rings)
        {
            var poly = new Teltano.GeoAPI.Polygon { OuterRing = Ps(rings[0]) };
            poly.InnerRings.AddRange(rings.Skip(1).Select(r => new Ring { Points = Ps(r) }));
            return poly;
        }

        /// <summary>
        /// Uploads each field into the chosen organisation: client, farm and field found by name or created, then
        /// its boundaries (holes as interior rings), AB lines, AB curves, adaptive curves and flags. Coordinates are taken
        /// as longitude/latitude (the dialog works in 4326).
        /// </summary>
        internal bool EXPORT(List<Teltano.FieldData.Field> fields, bool overwrite)
        {
            // The first exception stops the loop, and everything uploaded before it stays
            // uploaded; the caller then sees false and reads exception.
            try
            {
                foreach (var f in fields)
                {
                    // What is created is kept in the lists, so the next field of the same client or farm finds it.
                    string clientId = _LClients?.FirstOrDefault(c => c.Name == f.ClientName)?.Id
                        ?? Added(ref _LClients, new Client { Name = f.ClientName, Id = _apiClient.CreateClient(orgId, f.ClientName).GetAwaiter().GetResult().Id }).Id;
                    string farmId = _LFarms?.FirstOrDefault(c => c.Name == f.FarmName)?.Id
                        ?? Added(ref _LFarms, new Farm { Name = f.FarmName, Id = _apiClient.CreateFarm(orgId, f.FarmName, clientId).GetAwaiter().GetResult().Id }).Id;
                    // A field created here is not added to _LFields; its id is used only for this
                    // field's items.
                    string fieldId = _LFields?.FirstOrDefault(c => c.Name == f.FieldName)?.Id
                        ?? _apiClient.CreateField(orgId, f.FieldName, farmId, 0).GetAwaiter().GetResult().Id;
                    // One polygon per external boundary, the internal boundaries inside it as its interior rings.
                    var polygons = f.Boundaries.Where(b => b.Type == Teltano.FieldData.Boundary.BoundaryType.External).ToList()
                        .CreateMultiPolygon(f.Boundaries.Where(b => b.Type == Teltano.FieldData.Boundary.BoundaryType.Internal).ToList()).Polygons;
                    // Fields without an external boundary upload no boundary. Each polygon is
                    // named after the field, and the names list runs parallel to the geometries
                    // list.
                    if (polygons.Count > 0)
                        _apiClient.CreateFieldBoundaries(orgId, fieldId, polygons.Select(b => f.FieldName).ToList(),
                            polygons.Select(b => (Geometry)new Teltano.BRIMETO.AgAPI.Models.Polygon { Type = "Polygon",
                                Coordinates = new[] { b.OuterRing }.Concat(b.InnerRings.Select(r => r.Points)).Select(Xy).ToList() }).ToList()).GetAwaiter().GetResult();
                    foreach (var ab in f.ABLines)
                        _apiClient.CreateAB(orgId, fieldId, ab.Name, new LineString { Type = "LineString",
                            Coordinates = new List<List<double>> { new List<double> { ab.A.X, ab.A.Y }, new List<double> { ab.B.X, ab.B.Y } } }).GetAwaiter().GetResult();
                    foreach (var c in f.ABCurves)
                        _apiClient.CreateAB(orgId, fieldId, c.Name, new LineString { Type = "LineString", Coordinates = Xy(c.Points) }).GetAwaiter().GetResult();
                    foreach (var a in f.Adaptives)
                        _apiClient.CreateAdaptiveCurve(orgId, fieldId, a.Name, new LineString { Type = "LineString", Coordinates = Xy(a.Points) }).GetAwaiter().GetResult();
                    foreach (var fl in f.Flags)
                        _apiClient.CreateFlag(orgId, fieldId, fl.Name, new Teltano.BRIMETO.AgAPI.Models.Point { Type = "Point",
                            Coordinates = new List<double> { fl.Point.X, fl.Point.Y } }).GetAwaiter().GetResult();
                }
                return true;
            }
            catch (Exception ex)
            {
                exception = ex;
                return false;
            }
        }

        /// <summary>
        /// Through ref, the caller's field receives the new list on first use, so a later lookup in
        /// EXPORT finds the added item.
        /// </summary>
        private static T Added<T>(ref List<T> list, T item) { (list = list ?? new List<T>()).Add(item); return item; }

        /// <summary>
        /// Writes x then y only; any height is not sent.
        /// </summary>
        private static List<List<double>> Xy(List<Teltano.FieldData.Point> ps) => ps.Select(p => new List<double> { p.X, p.Y }).ToList();
    }
}
