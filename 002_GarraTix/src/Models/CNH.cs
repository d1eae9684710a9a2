/*
 * Opens a card folder through the card SDK, lists each field's setup items and each task that has
 * positions, and converts one chosen item into a featureset in the target projection.
 * InstanciaCartao must succeed before AnalisaCartao reads _card. AnalisaCartao fills LCFTG with
 * boundaries, obstacles and guidance lines and LCFTT with tasks, each entry holding client, farm
 * and field names plus the SDK object in ITEM. ExtraiDados switches on ITEM's interface, approves
 * the coordinate system from the first position via CS_CHECK, which may replace EPSG, and builds
 * polygons, a line or sample points. Static settings control sample thinning, whether non-OK
 * samples are kept and whether sample attributes are copied.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CNHVoyager2;
using Teltano.GeoAPI;
using GeoAttribute = Teltano.GeoAPI.Attribute;

namespace GarraTix.Models
{
    /// <summary>
    /// A CNH display card (a *.cn1 folder), opened through the CNH Voyager 2 SDK: the setup items of each field
    /// (boundary, obstacles, guidance lines) and the logged tasks become tree items, each read as a featureset.
    /// </summary>
    internal class CNH
    {
        /// <summary>
        /// When false, ExtraiDados skips samples whose work status is not OK.
        /// </summary>
        internal static bool WORKSTATUS = true;
        internal static bool ckbAtts = true;
        internal static int _percent = 100;
        internal static double _fator = 1;
        /// <summary>
        /// Setup items (LCFTG) and tasks (LCFTT) are appended by AnalisaCartao, which does not
        /// clear them first.
        /// </summary>
        internal List<CN1_OBJ> LCFTG = new List<CN1_OBJ>();
        internal List<CN1_OBJ> LCFTT = new List<CN1_OBJ>();
        private readonly string _folder;
        private int EPSG;
        /// <summary>
        /// Set by InstanciaCartao through the factory's out parameter and null before that.
        /// </summary>
        private ICNHV2Card _card;

        internal class CN1_OBJ
        {
            public string CLIENTE_NOME, FAZENDA_NOME, TALHAO_NOME, OBJ_NOME, TIPO;
            internal object ITEM;
        }

        internal CNH(string folder, int epsg)
        {
            _folder = folder;
            EPSG = epsg;
        }

        /// <summary>Opens the card: the folder itself when it is a .cn1 folder, else its first .cn1 subfolder.</summary>
        internal bool InstanciaCartao()
        {
            try
            {
                // Trailing separators are trimmed so that a path ending in ".cn1\" still matches
                // the extension test.
                string card = _folder.TrimEnd('\\', '/');
                if (!card.EndsWith(".cn1", StringComparison.OrdinalIgnoreCase))
                    card = Directory.GetDirectories(card, "*.cn1").FirstOrDefault();
                if (card == null) return false;
                CNHV2ClassFactory.CreateInstanceLic(null, out _card);
                _card.OpenCard(card);
                // A card that opens but has no farms and no tasks counts as unusable; SDK
                // exceptions end in the catch.
                return _card.FarmCollection.Count > 0 || _card.TaskCollection.Count > 0;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>Lists the setup items of every field (LCFTG) and the logged tasks (LCFTT).</summary>
        internal void AnalisaCartao()
        {
            for (int f = 0; f < _card.FarmCollection.Count; f++)
            {
                var farm = _card.FarmCollection.Entry(f);
                for (int t = 0; t < farm.FieldCollection.Count; t++)
                {
                    var field = farm.FieldCollection.Entry(t);
                    // The lambda captures the current farm and field, so each entry records the
                    // client, farm and field it came from.
                    Func<string, string, object, CN1_OBJ> obj = (tipo, nome, item) => new CN1_OBJ
                        { CLIENTE_NOME = farm.GrowerName, FAZENDA_NOME = farm.Name, TALHAO_NOME = field.Name, OBJ_NOME = nome, TIPO = tipo, ITEM = item };
                    if (field.Boundary != null && field.Boundary.BoundaryPolygonCollection.Count > 0)
                        LCFTG.Add(obj(AGK_Translation_Loader.I18n.TXT("@BOUNDARIES"), "Boundary", field.Boundary));
                    var obstacles = field.GetAdditionalInterface(CNHV2DAdditionalInterface.MACHDATA_ADDITIONAL_INTF_OBSTACLE);
                    if (obstacles != null && obstacles.Count > 0)
                        LCFTG.Add(obj(AGK_Translation_Loader.I18n.TXT("@OBSTACLES"), "Obstacles", obstacles));
                    for (int g = 0; g < field.GuidanceCollection.Count; g++)
                    {
                        var guidance = field.GuidanceCollection.Entry(g);
                        // Exactly two points are labelled as an AB line; every other count,
                        // including fewer than two, is labelled as a curve.
                        string tipo = guidance.SpatialPointCollection.Count == 2 ? "@ABLINES" : "@ABCURVES";
                        LCFTG.Add(obj(AGK_Translation_Loader.I18n.TXT(tipo), guidance.Name, guidance));
                    }
                }
            }
            for (int i = 0; i < _card.TaskCollection.Count; i++)
            {
                var task = _card.TaskCollection.Entry(i);
                // Tasks without spatial data are skipped, and a task with no field gets null
                // client, farm and field names.
                if (!task.HasSpatialData) continue;
                var farm = task.Field?.Farm;
                LCFTT.Add(new CN1_OBJ { CLIENTE_NOME = farm?.GrowerName, FAZENDA_NOME = farm?.Name, TALHAO_NOME = task.Field?.Name,
                    OBJ_NOME = task.Name, TIPO = ADAPT.NomeAmigavel(task.OperationName ?? task.OperationType.ToString()), ITEM = task });
            }
        }

        /// <summary>
        /// The arguments come latitude first but are stored as x = longitude, y = latitude in 4326
        /// before reprojection.
        /// </summary>
        private Teltano.FieldData.Point P(double lat, double lon, double? z = null) =>
            CS_Convertion.Reproject(new Teltano.FieldData.Point(lon, lat, z), 4326, EPSG);

        private List<Teltano.FieldData.Point> Ps(ICNHV2SpatialPointColl points)
        {
            var res = new List<Teltano.FieldData.Point>();
            for (int i = 0; i < points.Count; i++) res.Add(P(points.Entry(i).Latitude, points.Entry(i).Longitude));
            return res;
        }

        /// <summary>Latitude and longitude of the item's first position.</summary>
        private static Tuple<double, double> First(object item)
        {
            ICNHV2SpatialPointColl pts = null;
            switch (item)
            {
                case ICNHV2Boundary b: pts = b.BoundaryPolygonCollection.Count > 0 ? b.BoundaryPolygonCollection.Entry(0).SpatialPolygon.SpatialPointCollection : null; break;
                case ICNHV2ObstacleColl obs: pts = obs.Cast<ICNHV2Obstacle>().FirstOrDefault()?.SpatialPolygon.SpatialPointCollection; break;
                case ICNHV2Guidance g: pts = g.SpatialPointCollection; break;
                case ICNHV2Task t:
                    for (int d = 0; d < t.DatasetCollection.Count; d++)
                        foreach (ICNHV2DatasetSample s in t.DatasetCollection[d].DatasetSampleCollection)
                            return Tuple.Create(s.Latitude, s.Longitude);
                    break;
            }
            return pts != null && pts.Count > 0 ? Tuple.Create(pts.Entry(0).Latitude, pts.Entry(0).Longitude) : null;
        }

        private Featureset New(GeometryType type) => new Featureset(type) { EPSG = EPSG };

        /// <summary>
        /// The four columns are inserted ahead of attributes already on the feature, so a task
        /// point lists them before OPERATION and WorkStatus.
        /// </summary>
        private void Add(Featureset fs, Feature feat, CN1_OBJ o, string name)
        {
            feat.Attributes.InsertRange(0, new[] { new GeoAttribute("CLIENT", o.CLIENTE_NOME), new GeoAttribute("FARM", o.FAZENDA_NOME),
                new GeoAttribute("FIELD", o.TALHAO_NOME), new GeoAttribute("NAME", name) });
            fs.AddFeature(feat);
        }

        /// <summary>The item as a featureset: boundary polygons (holes as inner rings), obstacle polygons, a guidance line, or task points.</summary>
        internal (bool, Featureset) ExtraiDados(CN1_OBJ o, string item)
        {
            var first = First(o.ITEM);
            // First returns latitude then longitude, which is the order CS_CHECK takes.
            var pair = first == null ? (false, EPSG) : IMPORT.CS_CHECK(first.Item1, first.Item2, EPSG);
            EPSG = pair.Item2;
            if (!pair.Item1) return (false, New(GeometryType.Point));
            Featureset fs;
            switch (o.ITEM)
            {
                case ICNHV2Boundary boundary:
                    fs = New(GeometryType.Polygon);
                    // outer tracks the last polygon added. An obstacle polygon becomes a hole in
                    // it, while an obstacle met before any outer becomes a polygon of its own. For
                    // example, [A, obstacle, B, obstacle] gives A and B, each with one hole.
                    Polygon outer = null;
                    var coll = boundary.BoundaryPolygonCollection;
                    for (int i = 0; i < coll.Count; i++)
                    {
                        var bp = coll.Entry(i);
                        var ring = Ps(bp.SpatialPolygon.SpatialPointCollection);
                        if (bp.SpatialPolygon.Type == CNHV2PolygonType.CNHV2_POLYGON_OBSTACLE && outer != null)
                            outer.InnerRings.Add(new Ring { Points = ring });
                        else
                            Add(fs, outer = new Polygon { OuterRing = ring }, o, bp.Name ?? o.TALHAO_NOME);
                    }
                    break;
                case ICNHV2ObstacleColl obstacles:
                    fs = New(GeometryType.Polygon);
                    foreach (ICNHV2Obstacle ob in obstacles)
                        Add(fs, new Polygon { OuterRing = Ps(ob.SpatialPolygon.SpatialPointCollection) }, o, ob.Name);
                    break;
                case ICNHV2Guidance guidance:
                    fs = New(GeometryType.Line);
                    Add(fs, new Line { Points = Ps(guidance.SpatialPointCollection) }, o, guidance.Name);
                    break;
                case ICNHV2Task task:
                    fs = New(GeometryType.Point);
                    int count = 0;
                    for (int d = 0; d < task.DatasetCollection.Count; d++)
                        foreach (ICNHV2DatasetSample s in task.DatasetCollection[d].DatasetSampleCollection)
                        {
                            count++;
                            // Same thinning test as in the other card reader. With _fator 2,
                            // counts 1, 3 and 5 give 1 and are kept, while 2 and 4 give 0 and are
                            // skipped, so every other sample is kept.
                            if (_percent != 100)
                            {
                                double resto = count % _fator;
                                if (resto == 0 || resto > 1) continue;
                            }
                            if (!WORKSTATUS && s.WorkStatus != CNHV2WorkStatusType.CNHV2WorkStatusTypeOK) continue;
                            var feat = new Teltano.GeoAPI.Point { point = P(s.Latitude, s.Longitude, s.Elevation) };
                            feat.Attributes.Add(new GeoAttribute("OPERATION", o.TIPO));
                            // The status is stored as 1 or 0, so it survives as a column when
                            // non-OK samples are kept.
                            feat.Attributes.Add(new GeoAttribute("WorkStatus", s.WorkStatus == CNHV2WorkStatusType.CNHV2WorkStatusTypeOK ? 1 : 0));
                            if (ckbAtts)
                                foreach (ICNHV2Attribute a in s.AttributeCollection)
                                    feat.Attributes.Add(new GeoAttribute(a.Type.ToString().Substring(18), (object)a.Value));
                            Add(fs, feat, o, task.Name);
                        }
                    break;
                default:
                    return (false, New(GeometryType.Point));
            }
            // True only when at least one feature was built, so a task whose samples were all
            // thinned or filtered out reports false.
            return (fs.Features.Count > 0, fs);
        }
    }
}
