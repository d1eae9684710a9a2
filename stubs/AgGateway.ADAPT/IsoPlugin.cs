// Stand-in for the ADAPT "ISOv4Plugin": reads and writes TASKDATA.XML as ISO 11783-10 lays it out
// (customers CTR, farms FRM, partfields PFD with polygons PLN / line strings LSG / points PNT,
// guidance groups GGP with patterns GPN, devices DVC/DET, tasks TSK with binary time logs TLG).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace AgGateway.ADAPT.Plugins
{
    using AgGateway.ADAPT.ApplicationDataModel.ADM;
    using AgGateway.ADAPT.ApplicationDataModel.Common;
    using AgGateway.ADAPT.ApplicationDataModel.Documents;
    using AgGateway.ADAPT.ApplicationDataModel.Equipment;
    using AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries;
    using AgGateway.ADAPT.ApplicationDataModel.Guidance;
    using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
    using AgGateway.ADAPT.ApplicationDataModel.Logistics;
    using AgGateway.ADAPT.ApplicationDataModel.Representations;
    using AgGateway.ADAPT.ApplicationDataModel.Shapes;
    using ApplicationDataModel = AgGateway.ADAPT.ApplicationDataModel.ADM.ApplicationDataModel;
    using LoggedData = AgGateway.ADAPT.ApplicationDataModel.LoggedData.LoggedData;

    public class IsoPlugin : IPlugin
    {
        static readonly CultureInfo inv = CultureInfo.InvariantCulture;
        /// <summary>DDI → representation code, unit code and the factor from the DDI's integer to that unit.</summary>
        static readonly Dictionary<int, Tuple<string, string, double>> ddis = new Dictionary<int, Tuple<string, string, double>>
        {
            { 0x0001, Tuple.Create("vrAppRateVolumeTarget", "l1ha-1", 0.01) },
            { 0x0002, Tuple.Create("vrAppRateVolumeActual", "l1ha-1", 0.01) },
            { 0x0006, Tuple.Create("vrAppRateMassTarget", "kg1ha-1", 0.01) },
            { 0x0007, Tuple.Create("vrAppRateMassActual", "kg1ha-1", 0.01) },
            { 0x0043, Tuple.Create("vrWorkingWidthActual", "mm", 1.0) },
            { 0x0054, Tuple.Create("vrYieldMassPerArea", "kg1ha-1", 0.01) },
            { 0x0397, Tuple.Create("vrVehicleSpeed", "km1hr-1", 0.0036) },
            // The stand-in's own reading of two DDIs of the proprietary range (0xE000-0xFFFE), for
            // the cane-yield summary the callers make: raw cane mass in g, trash in 0.01 %.
            { 0xE001, Tuple.Create("vrYieldRawMassCane", "kg", 0.001) },
            { 0xE002, Tuple.Create("vrHarvestTrash", "prcnt", 0.01) },
        };

        public string Name => "ISOv4Plugin";
        public void Initialize(string args = null) { }

        static IEnumerable<string> TaskDataFiles(string path)
        {
            path = path.Replace('\\', System.IO.Path.DirectorySeparatorChar);
            if (File.Exists(path)) return new[] { path };
            if (!Directory.Exists(path)) return new string[0];
            return Directory.GetFiles(path, "*", SearchOption.AllDirectories)
                .Where(f => string.Equals(System.IO.Path.GetFileName(f), "TASKDATA.XML", StringComparison.OrdinalIgnoreCase)).OrderBy(f => f);
        }

        public bool IsDataCardSupported(string dataPath, Properties properties = null) => TaskDataFiles(dataPath).Any();

        public IList<ApplicationDataModel> Import(string dataPath, Properties properties = null)
        {
            return TaskDataFiles(dataPath).Select(Read).ToList();
        }

        // ----- reading -----
        static string A(XElement e, string n) => (string)e.Attribute(n);
        static double D(XElement e, string n) => double.Parse(A(e, n), inv);

        /// <summary>
        /// Reads only customers, farms, partfields, devices and tasks from TASKDATA.XML. Products
        /// (PDT) and workers (WKR) are not read in this stub, unlike the ADAPT ISOv4Plugin, which
        /// maps them into the catalog.
        /// </summary>
        static ApplicationDataModel Read(string file)
        {
            var root = XDocument.Load(file).Root;
            var m = new ApplicationDataModel();
            var c = m.Catalog;
            c.Description = A(root, "ManagementSoftwareManufacturer");
            var ids = new Dictionary<string, int>();
            foreach (var e in root.Elements("CTR"))
            {
                var g = new Grower { Name = A(e, "B") };
                ids[A(e, "A")] = g.Id.ReferenceId; c.Growers.Add(g);
            }
            foreach (var e in root.Elements("FRM"))
            {
                var f = new Farm { Description = A(e, "B"), GrowerId = Ref(ids, A(e, "I")) };
                ids[A(e, "A")] = f.Id.ReferenceId; c.Farms.Add(f);
            }
            foreach (var e in root.Elements("PFD"))
            {
                var f = new Field { Description = A(e, "C"), GrowerId = Ref(ids, A(e, "E")), FarmId = Ref(ids, A(e, "F")) };
                if (A(e, "D") != null)
                    f.Area = new NumericRepresentationValue(new NumericRepresentation { Code = "vrReportedFieldArea" }, null, new NumericValue(new UnitOfMeasure { Code = "m2", Scale = 1 }, D(e, "D")));
                ids[A(e, "A")] = f.Id.ReferenceId; c.Fields.Add(f);
                ReadPolygons(e, f, c);
                foreach (var ggp in e.Elements("GGP"))
                {
                    var gg = new GuidanceGroup { Description = A(ggp, "B") };
                    foreach (var gpn in ggp.Elements("GPN"))
                    {
                        var gp = ReadPattern(gpn);
                        if (gp == null) continue;
                        c.GuidancePatterns.Add(gp); gg.GuidancePatternIds.Add(gp.Id.ReferenceId);
                    }
                    c.GuidanceGroups.Add(gg); f.GuidanceGroupIds.Add(gg.Id.ReferenceId);
                }
            }
            var dets = new Dictionary<string, DeviceElementConfiguration>();
            foreach (var dvc in root.Elements("DVC"))
            {
                var de = new DeviceElement { Description = A(dvc, "B"), SerialNumber = A(dvc, "E"), DeviceElementType = DeviceElementTypeEnum.Machine };
                c.DeviceElements.Add(de);
                foreach (var det in dvc.Elements("DET"))
                {
                    DeviceElementConfiguration cfg = A(det, "C") == "4" ? new SectionConfiguration() : (DeviceElementConfiguration)new ImplementConfiguration();
                    cfg.Description = A(det, "D"); cfg.DeviceElementId = de.Id.ReferenceId;
                    dets[A(det, "A")] = cfg; c.DeviceElementConfigurations.Add(cfg);
                }
            }
            var logs = new List<LoggedData>();
            foreach (var tsk in root.Elements("TSK"))
            {
                var ld = new LoggedData { Description = A(tsk, "B"), GrowerId = Ref(ids, A(tsk, "C")), FarmId = Ref(ids, A(tsk, "D")), FieldId = Ref(ids, A(tsk, "E")) };
                var ops = new List<OperationData>();
                foreach (var tlg in tsk.Elements("TLG"))
                    ops.Add(ReadTimeLog(System.IO.Path.GetDirectoryName(file), A(tlg, "A"), dets, c));
                ld.OperationData = ops;
                logs.Add(ld);
            }
            m.Documents.LoggedData = logs;
            return m;
        }

        static int? Ref(Dictionary<string, int> ids, string id)
        {
            int r;
            return id != null && ids.TryGetValue(id, out r) ? r : (int?)null;
        }

        static Point ReadPoint(XElement p) => new Point { Y = D(p, "C"), X = D(p, "D"), Z = A(p, "E") == null ? (double?)null : D(p, "E") / 1000.0 };

        static List<Point> Points(XElement lsg) => lsg.Elements("PNT").Select(ReadPoint).ToList();

        static void ReadPolygons(XElement pfd, Field f, Catalog c)
        {
            var fb = new FieldBoundary { FieldId = f.Id.ReferenceId, SpatialData = new MultiPolygon(), OriginalEpsgCode = "EPSG:4326" };
            var heads = new List<HeadlandBase>();
            foreach (var pln in pfd.Elements("PLN"))
            {
                string type = A(pln, "A");
                var poly = new Polygon();
                foreach (var lsg in pln.Elements("LSG"))
                {
                    var ring = new LinearRing { Points = Points(lsg) };
                    if (A(lsg, "A") == "1") poly.ExteriorRing = ring;
                    else if (A(lsg, "A") == "2")
                    {
                        poly.InteriorRings.Add(ring);
                        fb.InteriorBoundaryAttributes.Add(new InteriorBoundaryAttribute { Description = A(lsg, "B"), Shape = ring });
                    }
                }
                if (poly.ExteriorRing == null) continue;
                if (type == "1" || type == "9")
                {
                    fb.Description = fb.Description ?? A(pln, "B");
                    fb.SpatialData.Polygons.Add(poly);
                }
                else if (type == "10")
                    heads.Add(new DrivenHeadland { Description = A(pln, "B"), SpatialData = new MultiPolygon { Polygons = { poly } } });
            }
            fb.Headlands = heads;
            if (fb.SpatialData.Polygons.Count == 0) return;
            c.FieldBoundaries.Add(fb);
            f.ActiveBoundaryId = fb.Id.ReferenceId;
        }

        static GuidancePattern ReadPattern(XElement gpn)
        {
            var lsg = gpn.Elements("LSG").FirstOrDefault();
            var pts = lsg == null ? new List<Point>() : Points(lsg);
            GuidancePattern gp;
            switch (A(gpn, "C"))
            {
                case "1":
                case "2":
                    if (pts.Count < 2) return null;
                    gp = new AbLine { A = pts[0], B = pts[pts.Count - 1], GuidancePatternType = GuidancePatternTypeEnum.StraightTrack }; break;
                case "3":
                    gp = new AbCurve { Shape = { new LineString { Points = pts } }, NumberOfSegments = Math.Max(0, pts.Count - 1), GuidancePatternType = GuidancePatternTypeEnum.Curve }; break;
                case "4":
                    if (pts.Count < 1) return null;
                    gp = new PivotGuidancePattern { Center = pts[0], GuidancePatternType = GuidancePatternTypeEnum.CenterPivot }; break;
                default: return null;
            }
            gp.Description = A(gpn, "B");
            gp.GpsSource = new GpsSource { SourceType = GpsSourceEnum.Unknown };
            switch (A(gpn, "E")) { case "1": gp.PropagationDirection = PropagationDirectionEnum.BothDirections; break; case "2": gp.PropagationDirection = PropagationDirectionEnum.LeftOnly; break; case "3": gp.PropagationDirection = PropagationDirectionEnum.RightOnly; break; case "4": gp.PropagationDirection = PropagationDirectionEnum.NoPropagation; break; }
            switch (A(gpn, "F")) { case "1": gp.Extension = GuidanceExtensionEnum.FromBothAAndB; break; case "2": gp.Extension = GuidanceExtensionEnum.FromA; break; case "3": gp.Extension = GuidanceExtensionEnum.FromB; break; case "4": gp.Extension = GuidanceExtensionEnum.None; break; }
            return gp;
        }

        /// <summary>TLGxxxxx.XML says which position fields and which DLVs each record of TLGxxxxx.BIN holds.</summary>
        static OperationData ReadTimeLog(string dir, string name, Dictionary<string, DeviceElementConfiguration> dets, Catalog c)
        {
            var tim = XDocument.Load(System.IO.Path.Combine(dir, name + ".XML")).Root;
            var ptn = tim.Element("PTN");
            var dlvs = tim.Elements("DLV").ToList();
            var od = new OperationData();
            var uses = new Dictionary<string, DeviceElementUse>();
            var wds = new List<WorkingData>();
            foreach (var dlv in dlvs)
            {
                string detId = A(dlv, "C") ?? "";
                DeviceElementConfiguration cfg;
                if (!dets.TryGetValue(detId, out cfg))
                {
                    cfg = new ImplementConfiguration { Description = detId };
                    var de = new DeviceElement { Description = detId, DeviceElementType = DeviceElementTypeEnum.Implement };
                    c.DeviceElements.Add(de); cfg.DeviceElementId = de.Id.ReferenceId;
                    dets[detId] = cfg; c.DeviceElementConfigurations.Add(cfg);
                }
                DeviceElementUse use;
                if (!uses.TryGetValue(detId, out use))
                    uses[detId] = use = new DeviceElementUse { DeviceConfigurationId = cfg.Id.ReferenceId, Order = uses.Count };
                int ddi = int.Parse(A(dlv, "A"), NumberStyles.HexNumber);
                Tuple<string, string, double> known;
                var wd = new NumericWorkingData
                {
                    Representation = ddis.TryGetValue(ddi, out known) ? new NumericRepresentation { Code = known.Item1, Description = A(dlv, "A") } : new NumericRepresentation { Code = A(dlv, "A"), Description = A(dlv, "A") },
                    UnitOfMeasure = new UnitOfMeasure { Code = known?.Item2, Scale = 1 },
                };
                use.WorkingDatas.Add(wd);
                wds.Add(wd);
            }
            od.DeviceElementUses = uses.Values.ToList();
            if (wds.Any(w => w.Representation.Code.StartsWith("vrYield"))) od.OperationType = OperationTypeEnum.Harvesting;
            else if (wds.Any(w => w.Representation.Code.StartsWith("vrAppRate"))) od.OperationType = OperationTypeEnum.Fertilizing;
            else od.OperationType = OperationTypeEnum.Unknown;

            string bin = System.IO.Path.Combine(dir, name + ".BIN");
            if (!File.Exists(bin)) bin = System.IO.Path.Combine(dir, name + ".bin");
            using (var r = new BinaryReader(File.OpenRead(bin)))
            {
                Func<string, bool> has = n => ptn?.Attribute(n) != null && ptn.Attribute(n).Value == "";
                Func<string, double> fix = n => ptn?.Attribute(n) == null ? 0 : double.Parse(ptn.Attribute(n).Value, inv);
                while (r.BaseStream.Position < r.BaseStream.Length)
                {
                    uint ms = r.ReadUInt32();
                    ushort days = r.ReadUInt16();
                    var rec = new SpatialRecord { Timestamp = new DateTime(1980, 1, 1).AddDays(days).AddMilliseconds(ms) };
                    var p = new Point();
                    p.Y = has("A") ? r.ReadInt32() * 1e-7 : fix("A");
                    p.X = has("B") ? r.ReadInt32() * 1e-7 : fix("B");
                    p.Z = has("C") ? r.ReadInt32() / 1000.0 : (ptn?.Attribute("C") == null ? (double?)null : fix("C") / 1000.0);
                    if (has("D")) r.ReadByte();
                    if (has("E")) r.ReadUInt16();
                    if (has("F")) r.ReadUInt16();
                    if (has("G")) r.ReadByte();
                    if (has("H")) r.ReadUInt32();
                    if (has("I")) r.ReadUInt16();
                    rec.Geometry = p;
                    int n = r.ReadByte();
                    for (int i = 0; i < n; i++)
                    {
                        int idx = r.ReadByte();
                        int raw = r.ReadInt32();
                        if (idx >= wds.Count) continue;
                        var wd = (NumericWorkingData)wds[idx];
                        int ddi = int.Parse(((NumericRepresentation)wd.Representation).Description, NumberStyles.HexNumber);
                        Tuple<string, string, double> known;
                        double v = ddis.TryGetValue(ddi, out known) ? raw * known.Item3 : raw;
                        rec.SetMeterValue(wd, new NumericRepresentationValue((NumericRepresentation)wd.Representation, wd.UnitOfMeasure, new NumericValue(wd.UnitOfMeasure, v)));
                    }
                    od.SpatialRecords.Add(rec);
                }
            }
            return od;
        }

        // ----- writing -----
        static string F(double v) => v.ToString("0.#########", inv);

        static XElement Pnt(string type, Point p) =>
            new XElement("PNT", new XAttribute("A", type), new XAttribute("C", F(p.Y)), new XAttribute("D", F(p.X)),
                p.Z.HasValue ? new XAttribute("E", ((long)Math.Round(p.Z.Value * 1000)).ToString(inv)) : null);

        static XElement Lsg(string type, IEnumerable<Point> pts, string designator = null) =>
            new XElement("LSG", new XAttribute("A", type), designator == null ? null : new XAttribute("B", designator), pts.Select(p => Pnt("2", p)));

        static IEnumerable<XElement> Pln(string type, string designator, MultiPolygon mp, FieldBoundary fb)
        {
            foreach (var poly in mp?.Polygons ?? new List<Polygon>())
            {
                if (poly.ExteriorRing == null) continue;
                yield return new XElement("PLN", new XAttribute("A", type), designator == null ? null : new XAttribute("B", designator),
                    Lsg("1", poly.ExteriorRing.Points),
                    poly.InteriorRings.Select(r => Lsg("2", r.Points, fb?.InteriorBoundaryAttributes.FirstOrDefault(a => a.Shape == r)?.Description)));
            }
        }

        /// <summary>Area in m² of the field's boundary polygons (exterior less interior rings), on a local plane.</summary>
        static double BoundaryArea(Catalog c, Field f)
        {
            Func<List<Point>, double> ring = pts =>
            {
                if (pts == null || pts.Count < 3) return 0;
                double lat0 = pts.Average(p => p.Y) * Math.PI / 180, k = 6371008.8 * Math.PI / 180, a = 0;
                for (int i = 0, j = pts.Count - 1; i < pts.Count; j = i++)
                    a += (pts[j].X * Math.Cos(lat0) * k) * (pts[i].Y * k) - (pts[i].X * Math.Cos(lat0) * k) * (pts[j].Y * k);
                return Math.Abs(a / 2);
            };
            return c.FieldBoundaries.Where(b => b.FieldId == f.Id.ReferenceId && b.SpatialData != null).SelectMany(b => b.SpatialData.Polygons)
                .Sum(p => ring(p.ExteriorRing?.Points) - p.InteriorRings.Sum(r => ring(r.Points)));
        }

        /// <summary>Writes &lt;exportPath&gt;\TASKDATA\TASKDATA.XML.</summary>
        public void Export(ApplicationDataModel dataModel, string exportPath, Properties properties = null)
        {
            // Writes only customers, farms and partfields, with their boundaries, driven headlands
            // and guidance patterns. This stub writes no products, devices, tasks or time logs,
            // unlike the ADAPT ISOv4Plugin, which also exports the model's products, equipment and
            // logged data as PDT, DVC and TSK elements with TLG files.
            var c = dataModel.Catalog;
            var root = new XElement("ISO11783_TaskData", new XAttribute("VersionMajor", "4"), new XAttribute("VersionMinor", "2"),
                new XAttribute("ManagementSoftwareManufacturer", c.Description ?? ""), new XAttribute("ManagementSoftwareVersion", "1"),
                new XAttribute("DataTransferOrigin", "1"));
            var ids = new Dictionary<int, string>();
            int n = 0;
            foreach (var g in c.Growers) { ids[g.Id.ReferenceId] = "CTR" + (++n); root.Add(new XElement("CTR", new XAttribute("A", ids[g.Id.ReferenceId]), new XAttribute("B", g.Name ?? ""))); }
            n = 0;
            foreach (var f in c.Farms)
            {
                ids[f.Id.ReferenceId] = "FRM" + (++n);
                root.Add(new XElement("FRM", new XAttribute("A", ids[f.Id.ReferenceId]), new XAttribute("B", f.Description ?? ""),
                    f.GrowerId.HasValue && ids.ContainsKey(f.GrowerId.Value) ? new XAttribute("I", ids[f.GrowerId.Value]) : null));
            }
            n = 0;
            int ggpN = 0, gpnN = 0;
            foreach (var f in c.Fields)
            {
                var pfd = new XElement("PFD", new XAttribute("A", "PFD" + (++n)), new XAttribute("C", f.Description ?? ""),
                    new XAttribute("D", ((long)Math.Round(f.Area?.Value == null ? BoundaryArea(c, f) : f.Area.Value.Value * (f.Area.Value.UnitOfMeasure?.Code == "ha" ? 10000 : 1))).ToString(inv)),
                    f.GrowerId.HasValue && ids.ContainsKey(f.GrowerId.Value) ? new XAttribute("E", ids[f.GrowerId.Value]) : null,
                    f.FarmId.HasValue && ids.ContainsKey(f.FarmId.Value) ? new XAttribute("F", ids[f.FarmId.Value]) : null);
                foreach (var fb in c.FieldBoundaries.Where(b => b.FieldId == f.Id.ReferenceId))
                {
                    pfd.Add(Pln("1", fb.Description, fb.SpatialData, fb));
                    foreach (var h in (fb.Headlands ?? new List<HeadlandBase>()).OfType<DrivenHeadland>())
                        pfd.Add(Pln("10", h.Description, h.SpatialData, null));
                }
                foreach (var gg in c.GuidanceGroups.Where(g => f.GuidanceGroupIds.Contains(g.Id.ReferenceId)))
                {
                    var ggp = new XElement("GGP", new XAttribute("A", "GGP" + (++ggpN)), new XAttribute("B", gg.Description ?? ""));
                    foreach (var gp in gg.GuidancePatternIds.Select(id => c.GuidancePatterns.FirstOrDefault(p => p.Id.ReferenceId == id)).Where(p => p != null))
                    {
                        string type; XElement lsg;
                        if (gp is AbLine ab) { type = "1"; lsg = new XElement("LSG", new XAttribute("A", "5"), Pnt("6", ab.A), Pnt("7", ab.B)); }
                        else if (gp is AbCurve cu) { type = "3"; lsg = new XElement("LSG", new XAttribute("A", "5"), cu.Shape.SelectMany(s => s.Points).Select(p => Pnt("9", p))); }
                        else if (gp is PivotGuidancePattern pv) { type = "4"; lsg = new XElement("LSG", new XAttribute("A", "5"), Pnt("8", pv.Center)); }
                        else continue;
                        string prop = gp.PropagationDirection == PropagationDirectionEnum.LeftOnly ? "2" : gp.PropagationDirection == PropagationDirectionEnum.RightOnly ? "3" : gp.PropagationDirection == PropagationDirectionEnum.NoPropagation ? "4" : "1";
                        string ext = gp.Extension == GuidanceExtensionEnum.FromA ? "2" : gp.Extension == GuidanceExtensionEnum.FromB ? "3" : gp.Extension == GuidanceExtensionEnum.None ? "4" : "1";
                        ggp.Add(new XElement("GPN", new XAttribute("A", "GPN" + (++gpnN)), new XAttribute("B", gp.Description ?? ""), new XAttribute("C", type),
                            new XAttribute("E", prop), new XAttribute("F", ext), lsg));
                    }
                    pfd.Add(ggp);
                }
                root.Add(pfd);
            }
            string dir = System.IO.Path.Combine(exportPath.Replace('\\', System.IO.Path.DirectorySeparatorChar), "TASKDATA");
            Directory.CreateDirectory(dir);
            // UTF-8 without a byte-order mark, as task controllers read it.
            using (var w = System.Xml.XmlWriter.Create(System.IO.Path.Combine(dir, "TASKDATA.XML"), new System.Xml.XmlWriterSettings { Encoding = new System.Text.UTF8Encoding(false), Indent = true }))
                new XDocument(new XDeclaration("1.0", "UTF-8", null), root).Save(w);
        }
    }
}
