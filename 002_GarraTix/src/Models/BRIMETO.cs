/*
 * Reads a display card folder into a farm-model summary and turns one tree item into a featureset
 * in the target projection. That item can be a boundary, an AB line or curve, a landmark list or a
 * task. InstanciaCartao fills summaryR. ExtraiDados first takes the item's first position and
 * passes it to IMPORT.CS_CHECK, which approves the coordinate system and may replace EPSG, so
 * every point reprojected afterwards uses the approved code. The converters P, Poly and ToFeature
 * share that EPSG, and AddAtts puts CLIENT, FARM and FIELD at the front of every feature. Task
 * samples become points, thinned by the static _percent and _fator, and carry sensor values when
 * ckbAtts is set.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Brimeto.Ag.FarmModel;
using Brimeto.Ag.FarmModel.FMX;
using Brimeto.Ag.FarmModel.Guidance;
using Brimeto.Ag.FarmModel.Spatial;
using Teltano.GeoAPI;
using GeoPoint = Teltano.GeoAPI.Point;
using GeoPolygon = Teltano.GeoAPI.Polygon;
using GeoAttribute = Teltano.GeoAPI.Attribute;
using GeoLine = Teltano.GeoAPI.Line;
using Line = Brimeto.Ag.FarmModel.Spatial.Line;

namespace GarraTix.Models
{
    /// <summary>
    /// A Brimeto display card (the AgData folder holding AgGPS), read with 044's FMX reader into the farm model;
    /// each tree item (boundary, guidance pattern, landmarks, task) becomes a featureset.
    /// </summary>
    internal class BRIMETO
    {
        /// <summary>
        /// When true, Samples copies each sample's sensor values into extra attributes; being
        /// static, the setting is shared by every instance.
        /// </summary>
        internal static bool ckbAtts = true;
        /// <summary>
        /// Thinning is off only when this is exactly 100; any other value switches on the _fator
        /// test in Samples.
        /// </summary>
        internal static int _percent = 100;
        /// <summary>
        /// Divisor for the thinning test in Samples; its effect is traced at that test.
        /// </summary>
        internal static double _fator = 1;
        internal Summary summaryR;
        private readonly string _folder;
        /// <summary>
        /// Not readonly because Check stores the code returned by CS_CHECK here, and all later
        /// reprojection in P uses that stored value.
        /// </summary>
        private int EPSG;

        internal BRIMETO(string folder, int epsg)
        {
            _folder = folder;
            EPSG = epsg;
        }

        /// <summary>
        /// Wraps a field's multipolygon and its update time so that ExtraiDados and First can
        /// recognise a boundary tag by its type; the conversion does not read DATA.
        /// </summary>
        internal class BOUNDARY
        {
            internal Brimeto.Ag.FarmModel.Spatial.MultiPolygon POLIGONOS;
            internal DateTime? DATA;
            internal BOUNDARY(Brimeto.Ag.FarmModel.Spatial.MultiPolygon boundary, DateTime? updated) { POLIGONOS = boundary; DATA = updated; }
        }

        /// <summary>
        /// Pairs a task with its labels; Samples writes them as OPERATION, PRODUCT and NAME, and
        /// NAME falls back to the session name when OPERACAO_NOME is null.
        /// </summary>
        internal class TASK
        {
            internal Brimeto.Ag.FarmModel.Task TAREFA;
            internal string OPERACAO_TIPO, OPERACAO_NOME, PRODUTO;
            internal TASK(Brimeto.Ag.FarmModel.Task task) { TAREFA = task; }
        }

        /// <summary>Reads the card; false when the folder holds no card or it cannot be read.</summary>
        internal bool InstanciaCartao()
        {
            try
            {
                // Any exception from validating the folder or reading its files is caught below
                // and reported as false.
                var reader = new FMXReader().ValidateFolder(_folder);
                summaryR = new Summary();
                // A card that reads without error but has neither fields nor tasks still counts as
                // unusable.
                return reader.ReadFiles(summaryR) && (summaryR.Fields.Count > 0 || summaryR.Tasks.Count > 0);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Maps the card's guidance and landmark type names onto the keys ADAPT uses, so both
        /// sources show the same labels; obstacles get a translated label and any other name passes
        /// through ADAPT unchanged.
        /// </summary>
        internal static string NomeAmigavel(string original)
        {
            switch (original)
            {
                case "Curve": return ADAPT.NomeAmigavel("AbCurve");
                case "ABLine": return ADAPT.NomeAmigavel("AbLine");
                case "Adaptive": return ADAPT.NomeAmigavel("AdaptiveCurve");
                case "Obstacle": return AGK_Translation_Loader.I18n.TXT("@OBSTACLES");
                case "Flag": return ADAPT.NomeAmigavel("Flags");
                default: return ADAPT.NomeAmigavel(original);
            }
        }

        /// <summary>CLIENT/FARM/FIELD from the card's folders: ...\Data\client\farm\field\file.shp.</summary>
        internal static Featureset AddCFTAtts(Featureset fs, string file)
        {
            // For ...\Data\client1\farm1\field1\file.shp the directory is field1, its parent farm1
            // and its grandparent client1; a path too shallow gives null names through the ?.
            // chain.
            var field = new FileInfo(file).Directory;
            return AddAtts(fs, field?.Parent?.Parent?.Name, field?.Parent?.Name, field?.Name);
        }

        internal static Featureset AddAtts(Featureset fs, string client, string farm, string field)
        {
            foreach (Feature f in fs.Features)
            {
                // Removing the three columns first means a second call replaces them instead of
                // duplicating them; inserting at 0 keeps them leading, in CLIENT, FARM, FIELD
                // order.
                f.Attributes.RemoveAll(a => a.Name == "CLIENT" || a.Name == "FARM" || a.Name == "FIELD");
                f.Attributes.InsertRange(0, new[] { new GeoAttribute("CLIENT", client), new GeoAttribute("FARM", farm), new GeoAttribute("FIELD", field) });
            }
            return fs;
        }

        /// <summary>
        /// Card positions are longitude/latitude in 4326 with altitude, reprojected into the EPSG
        /// that Check may just have changed.
        /// </summary>
        private Teltano.FieldData.Point P(Brimeto.Ag.FarmModel.Spatial.Point p) =>
            CS_Convertion.Reproject(new Teltano.FieldData.Point(p.Longitude, p.Latitude, p.Altitude), 4326, EPSG);

        /// <summary>
        /// Ring 0 is taken as the outer ring and every later ring becomes a hole; a polygon with no
        /// rings would throw at polygon[0].
        /// </summary>
        private GeoPolygon Poly(Brimeto.Ag.FarmModel.Spatial.Polygon polygon)
        {
            var poly = new GeoPolygon { OuterRing = polygon[0].Select(P).ToList() };
            poly.InnerRings.AddRange(polygon.Skip(1).Select(r => new Ring { Points = r.Select(P).ToList() }));
            return poly;
        }

        /// <summary>
        /// Any other geometry type gives null, which ExtraiDados filters out of landmark lists.
        /// </summary>
        private Feature ToFeature(IGeometry g)
        {
            switch (g)
            {
                case Brimeto.Ag.FarmModel.Spatial.Point p: return new GeoPoint { point = P(p) };
                case Line l: return new GeoLine { Points = l.Select(P).ToList() };
                case Brimeto.Ag.FarmModel.Spatial.Polygon pg: return Poly(pg);
                case Brimeto.Ag.FarmModel.Spatial.MultiPolygon mp:
                    var m = new Teltano.GeoAPI.MultiPolygon();
                    m.Polygons.AddRange(mp.Select(Poly));
                    return m;
            }
            return null;
        }

        /// <summary>
        /// Every feature that is not a point, line or multipolygon is classed as a polygon.
        /// </summary>
        private static GeometryType TypeOf(Feature f) =>
            f is GeoPoint ? GeometryType.Point : f is GeoLine ? GeometryType.Line : f is Teltano.GeoAPI.MultiPolygon ? GeometryType.MultiPolygon : GeometryType.Polygon;

        /// <summary>The item behind a tree node (BOUNDARY, Pattern, List&lt;Landmark&gt; or TASK) as a featureset.</summary>
        internal (bool, Featureset) ExtraiDados(object tag, string item, string client, string farm, string field)
        {
            // The check runs before any conversion so that P already uses the EPSG chosen by
            // CS_CHECK; an item without any position fails here.
            if (!Check(First(tag))) return (false, new Featureset(GeometryType.Point) { EPSG = EPSG });
            var named = new List<(string name, Feature feature)>();
            switch (tag)
            {
                case BOUNDARY b:
                    // Boundary polygons take the field's name, not a name of their own.
                    named.AddRange(b.POLIGONOS.Select(p => (field, (Feature)Poly(p))));
                    break;
                case ABLine ab:
                    named.Add((ab.Name, new GeoLine { Points = ab.ToLine().Select(P).ToList() }));
                    break;
                case Curve cu:
                    named.Add((cu.Name, new GeoLine { Points = cu.Points.Select(P).ToList() }));
                    break;
                case List<Landmark> landmarks:
                    named.AddRange(landmarks.Select(l => (l.Name, ToFeature(l.Geometry))).Where(n => n.Item2 != null));
                    break;
                case TASK t:
                    // Tasks skip the named list because Samples builds and names its own points; a
                    // task with no convertible samples still returns true, with an empty set.
                    return (true, AddAtts(Samples(t), client, farm, field));
            }
            if (named.Count == 0) return (false, new Featureset(GeometryType.Point) { EPSG = EPSG });
            // The featureset's type follows the first feature, and the filter below keeps only
            // features of the same class. For example, landmarks given as [Point, Polygon, Point]
            // yield a point featureset of two features.
            var fs = new Featureset(TypeOf(named[0].feature)) { EPSG = EPSG };
            foreach (var n in named.Where(n => n.feature.GetType() == named[0].feature.GetType()))
            {
                n.feature.Attributes.Add(new GeoAttribute("NAME", n.name));
                fs.AddFeature(n.feature);
            }
            return (true, AddAtts(fs, client, farm, field));
        }

        /// <summary>
        /// Walks down to the first vertex through a line, a polygon's first ring or a
        /// multipolygon's first polygon; null for any other or empty geometry.
        /// </summary>
        private static Brimeto.Ag.FarmModel.Spatial.Point First(IGeometry g) =>
            g as Brimeto.Ag.FarmModel.Spatial.Point ?? (g as Line)?.FirstOrDefault() ?? (g as Brimeto.Ag.FarmModel.Spatial.Polygon)?.FirstOrDefault()?.FirstOrDefault()
            ?? (g as Brimeto.Ag.FarmModel.Spatial.MultiPolygon)?.FirstOrDefault()?.FirstOrDefault()?.FirstOrDefault();

        private static Brimeto.Ag.FarmModel.Spatial.Point First(object tag)
        {
            switch (tag)
            {
                case BOUNDARY b: return First(b.POLIGONOS);
                case ABLine ab: return ab.A;
                case Curve cu: return cu.Points.FirstOrDefault();
                case List<Landmark> l: return l.Select(x => First(x.Geometry)).FirstOrDefault(x => x != null);
                // Searches every session and dataset in order for the first sample whose geometry
                // has a position.
                case TASK t: return t.TAREFA.Sessions.SelectMany(s => s.DataSets).SelectMany(d => d.Samples).Select(x => First(x.Geometry)).FirstOrDefault(x => x != null);
            }
            return null;
        }

        /// <summary>The first position approves the coordinate system and may pick the projection, as for the other sources.</summary>
        private bool Check(Brimeto.Ag.FarmModel.Spatial.Point p)
        {
            if (p == null) return false;
            // CS_CHECK takes latitude, then longitude, then the current code; the returned code is
            // stored even when approval fails.
            var pair = IMPORT.CS_CHECK(p.Latitude, p.Longitude, EPSG);
            EPSG = pair.Item2;
            return pair.Item1;
        }

        /// <summary>The logged samples of a task as points (a coverage polygon by its first vertex), thinned by _fator.</summary>
        private Featureset Samples(TASK t)
        {
            var fs = new Featureset(GeometryType.Point) { EPSG = EPSG };
            int count = 0;
            foreach (var session in t.TAREFA.Sessions)
                foreach (var data in session.DataSets)
                    foreach (var sample in data.Samples)
                    {
                        count++;
                        if (_percent != 100)
                        {
                            // For example, with _fator 4: count 1 gives 1 and is kept, 2 and 3
                            // give values above 1, 4 gives 0, and 5 gives 1 again, so one sample
                            // in four is kept.
                            double resto = count % _fator;
                            if (resto == 0 || resto > 1) continue;
                        }
                        var g = sample.Geometry;
                        // Each sample gives one point. A polygon or multipolygon contributes the
                        // first vertex of its first ring, and a line its first point.
                        var p = g as Brimeto.Ag.FarmModel.Spatial.Point ?? (g as Brimeto.Ag.FarmModel.Spatial.Polygon)?[0][0]
                            ?? (g as Line)?[0] ?? (g as Brimeto.Ag.FarmModel.Spatial.MultiPolygon)?[0][0][0];
                        if (p == null) continue;
                        var feat = new GeoPoint { point = P(p) };
                        feat.Attributes.Add(new GeoAttribute("NAME", t.OPERACAO_NOME ?? session.Name));
                        feat.Attributes.Add(new GeoAttribute("OPERATION", t.OPERACAO_TIPO));
                        feat.Attributes.Add(new GeoAttribute("PRODUCT", t.PRODUTO));
                        // The invariant culture makes the date text the same whatever the
                        // machine's locale.
                        feat.Attributes.Add(new GeoAttribute("DATE", sample.CreatedUTC.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)));
                        if (ckbAtts)
                            foreach (var v in sample.SampleValues.Where(v => v.SensorUseValue?.SensorUse?.Sensor != null))
                                feat.Attributes.Add(new GeoAttribute(v.SensorUseValue.SensorUse.Sensor.Name, v.SensorUseValue.Value));
                        fs.AddFeature(feat);
                    }
            return fs;
        }
    }
}
