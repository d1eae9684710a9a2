// Stands in for the CNH Voyager 2 SDK (CNHVoyager2): the card itself. A card is a folder holding index.vy1
// (growers, farms, fields with boundaries, obstacles, guidance and prescriptions, and products, as JSON) and
// shared/tasks/data/<SUID>.tdo (one logged task each, as JSON). WriteCard builds <opened folder>/<CardName>/;
// OpenCard reads a card folder back.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace CNHVoyager2
{
    public static class CNHV2ClassFactory
    {
        /// <summary>Makes an empty setup card (to build and write) or card (to open and read). The key is kept, not checked.</summary>
        public static void CreateInstanceLic<T>(string key, ref T instance) where T : class
        {
            instance = (T)(object)new CNHV2Card { LicenseKey = key };
        }

        public static void CreateInstanceLic(string key, out ICNHV2Card card)
        {
            card = new CNHV2Card { LicenseKey = key };
        }
    }

    public static class V2_SUID
    {
        static readonly Random rnd = new Random();
        static readonly HashSet<string> given = new HashSet<string>();

        /// <summary>A new SUID: eight hex digits, not handed out before in this process.</summary>
        public static string GenerateSUID()
        {
            lock (given)
            {
                string s;
                do { s = ((uint)rnd.Next(1, int.MaxValue) ^ (uint)rnd.Next() << 1).ToString("X8"); } while (!given.Add(s));
                return s;
            }
        }
    }

    /// <summary>A list that serves every read-side collection interface of the SDK.</summary>
    public class Coll<T> : List<T>, ICNHV2GrowerColl, ICNHV2FarmColl, ICNHV2FieldColl, ICNHV2BoundaryPolygonColl,
        ICNHV2ObstacleColl, ICNHV2GuidanceColl, ICNHV2TaskColl, ICNHV2DatasetSampleColl, ICNHV2DatasetColl
    {
        public T Entry(int i) { return this[i]; }
        ICNHV2Grower ICNHV2GrowerColl.Entry(int i) { return (ICNHV2Grower)this[i]; }
        ICNHV2Farm ICNHV2FarmColl.Entry(int i) { return (ICNHV2Farm)this[i]; }
        ICNHV2Field ICNHV2FieldColl.Entry(int i) { return (ICNHV2Field)this[i]; }
        ICNHV2BoundaryPolygon ICNHV2BoundaryPolygonColl.Entry(int i) { return (ICNHV2BoundaryPolygon)this[i]; }
        ICNHV2Guidance ICNHV2GuidanceColl.Entry(int i) { return (ICNHV2Guidance)this[i]; }
        ICNHV2Guidance ICNHV2GuidanceColl.this[int i] { get { return (ICNHV2Guidance)this[i]; } }
        ICNHV2Task ICNHV2TaskColl.Entry(int i) { return (ICNHV2Task)this[i]; }
        ICNHV2DatasetSample ICNHV2DatasetSampleColl.this[int i] { get { return (ICNHV2DatasetSample)this[i]; } }
        ICNHV2Dataset ICNHV2DatasetColl.this[int i] { get { return (ICNHV2Dataset)this[i]; } }
        void ICNHV2TaskColl.IsTaskInColl(ref string suid, ref ICNHV2Task task)
        {
            string s = suid;
            task = this.Cast<ICNHV2Task>().FirstOrDefault(t => t.SUID == s);
        }
    }

    public class CNHV2Card : ICNHV2Card, ICNHV2SetupCard
    {
        [JsonIgnore] public string LicenseKey;
        [JsonIgnore] string _folder;
        public string CardName { get; set; } = "Card" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".cn1";
        public GrowerList Growers { get; set; } = new GrowerList();
        public FarmList Farms { get; set; } = new FarmList();
        public ProductList Products { get; set; } = new ProductList();
        [JsonIgnore] public Coll<CNHV2Task> Tasks { get; set; } = new Coll<CNHV2Task>();

        public CNHV2Card() { Farms.Card = this; }

        public void OpenCard(string folder)
        {
            _folder = folder;
            string index = Path.Combine(folder, "index.vy1");
            if (!File.Exists(index))
                return; // a setup card opens an empty folder to build in
            JsonConvert.PopulateObject(File.ReadAllText(index), this);
            string shared = Path.Combine(folder, "shared");
            if (Directory.Exists(shared))
                foreach (var f in Directory.GetFiles(shared, "*.tdo", SearchOption.AllDirectories))
                    Tasks.Add(JsonConvert.DeserializeObject<CNHV2Task>(File.ReadAllText(f)));
            Link();
        }

        public void WriteCard()
        {
            string dir = Path.Combine(_folder, CardName);
            string data = Path.Combine(dir, "shared", "tasks", "data");
            Directory.CreateDirectory(data);
            File.WriteAllText(Path.Combine(dir, "index.vy1"), JsonConvert.SerializeObject(this, Formatting.Indented));
            foreach (var t in Tasks)
                File.WriteAllText(Path.Combine(data, t.SUID + ".tdo"), JsonConvert.SerializeObject(t));
        }

        /// <summary>Sets the links from farms to card, fields to farms and tasks to fields.</summary>
        internal void Link()
        {
            Farms.Card = this;
            foreach (var farm in Farms)
            {
                farm.Card = this;
                farm.Fields.Farm = farm;
                foreach (var field in farm.Fields)
                    field.Farm = farm;
            }
            foreach (var t in Tasks)
                t.Field = Farms.SelectMany(f => f.Fields).FirstOrDefault(f => f.SUID == t.FieldSUID);
        }

        [JsonIgnore] public ICNHV2GrowerColl GrowerCollection { get { return Growers; } }
        [JsonIgnore] public ICNHV2FarmColl FarmCollection { get { return Farms; } }
        [JsonIgnore] public ICNHV2TaskColl TaskCollection { get { return Tasks; } }
        [JsonIgnore] public ICNHV2SetupGrowerColl SetupGrowerCollection { get { return Growers; } }
        [JsonIgnore] public ICNHV2SetupFarmColl SetupFarmCollection { get { return Farms; } }
        [JsonIgnore] public ICNHV2SetupProductColl SetupProductCollection { get { return Products; } }
    }

    public class CNHV2Grower : ICNHV2SetupGrower
    {
        public string SUID { get; set; }
        public string Name { get; set; }
    }

    public class GrowerList : Coll<CNHV2Grower>, ICNHV2SetupGrowerColl
    {
        public void NewSetupGrower(ref ICNHV2SetupGrower grower, string suid)
        {
            var g = new CNHV2Grower { SUID = suid };
            Add(g);
            grower = g;
        }
        public void IsGrowerInColl(ref string suid, ref ICNHV2SetupGrower grower)
        {
            string s = suid;
            grower = this.FirstOrDefault(g => g.SUID == s);
        }
        public void AddGrower(ICNHV2Grower grower, ref ICNHV2SetupGrower added)
        {
            var g = new CNHV2Grower { SUID = grower.SUID, Name = grower.Name };
            Add(g);
            added = g;
        }
    }

    public class CNHV2Farm : ICNHV2Farm, ICNHV2SetupFarm
    {
        [JsonIgnore] internal CNHV2Card Card;
        public string SUID { get; set; }
        public string Name { get; set; }
        public string GrowerSUID { get; set; }
        public FieldList Fields { get; set; } = new FieldList();

        [JsonIgnore] public string GrowerName { get { return Card?.Growers.FirstOrDefault(g => g.SUID == GrowerSUID)?.Name; } }
        [JsonIgnore] public ICNHV2FieldColl FieldCollection { get { return Fields; } }
        [JsonIgnore] public ICNHV2SetupFieldColl SetupFieldCollection { get { return Fields; } }
        [JsonIgnore] public ICNHV2SetupGrower SetupGrower
        {
            get { return Card?.Growers.FirstOrDefault(g => g.SUID == GrowerSUID); }
            set { GrowerSUID = value?.SUID; }
        }
    }

    public class FarmList : Coll<CNHV2Farm>, ICNHV2SetupFarmColl
    {
        [JsonIgnore] internal CNHV2Card Card;
        public void NewSetupFarm(ref ICNHV2SetupFarm farm, string suid)
        {
            var f = new CNHV2Farm { SUID = suid, Fields = new FieldList() };
            Add(f);
            farm = f;
        }
        public void IsFarmInColl(ref string suid, ref ICNHV2SetupFarm farm)
        {
            string s = suid;
            farm = this.FirstOrDefault(f => f.SUID == s);
        }
        public void AddFarm(ICNHV2Farm farm, ref ICNHV2SetupFarm added)
        {
            var source = farm as CNHV2Farm;
            var f = new CNHV2Farm { SUID = farm.SUID, Name = farm.Name, GrowerSUID = source?.GrowerSUID };
            Add(f);
            added = f;
        }
        // Links each farm to the card as soon as it is in one.
        public new void Add(CNHV2Farm f) { base.Add(f); f.Card = Card; f.Fields.Farm = f; foreach (var fd in f.Fields) fd.Farm = f; }
    }

    public class CNHV2Field : ICNHV2Field, ICNHV2SetupField
    {
        [JsonIgnore] internal CNHV2Farm Farm;
        public string SUID { get; set; }
        public string Name { get; set; }
        public double Area { get; set; }
        public CNHV2Boundary Boundary { get; set; } = new CNHV2Boundary();
        public ObstacleList Obstacles { get; set; } = new ObstacleList();
        public GuidanceList Guidances { get; set; } = new GuidanceList();
        public PrescriptionList Prescriptions { get; set; } = new PrescriptionList();

        [JsonIgnore] ICNHV2Farm ICNHV2Field.Farm { get { return Farm; } }
        [JsonIgnore] ICNHV2Boundary ICNHV2Field.Boundary { get { return Boundary; } }
        [JsonIgnore] public ICNHV2SetupBoundary SetupBoundary { get { return Boundary; } }
        [JsonIgnore] public ICNHV2GuidanceColl GuidanceCollection { get { return Guidances; } }
        [JsonIgnore] public ICNHV2SetupGuidanceColl SetupGuidanceCollection { get { return Guidances; } }
        [JsonIgnore] public ICNHV2SetupPrescriptionColl SetupPrescriptionCollection { get { return Prescriptions; } }
        [JsonIgnore] public ICNHV2TaskColl TaskCollection
        {
            get
            {
                var c = new Coll<CNHV2Task>();
                if (Farm?.Card != null) c.AddRange(Farm.Card.Tasks.Where(t => t.FieldSUID == SUID));
                return c;
            }
        }
        [JsonIgnore] public ICNHV2SetupTaskColl SetupTaskCollection { get { return new TaskAdder { Field = this }; } }
        public ICNHV2SetupObstacleColl GetAdditionalInterface(CNHV2DAdditionalInterface which) { return Obstacles; }

        class TaskAdder : ICNHV2SetupTaskColl
        {
            internal CNHV2Field Field;
            public void AddTask(ICNHV2Task task, ref ICNHV2Task added)
            {
                var t = JsonConvert.DeserializeObject<CNHV2Task>(JsonConvert.SerializeObject(task));
                t.FieldSUID = Field.SUID;
                t.Field = Field;
                Field.Farm.Card.Tasks.RemoveAll(x => x.SUID == t.SUID);
                Field.Farm.Card.Tasks.Add(t);
                added = t;
            }
        }
    }

    public class FieldList : Coll<CNHV2Field>, ICNHV2SetupFieldColl
    {
        [JsonIgnore] internal CNHV2Farm Farm;
        // Links each field to its farm as soon as it is in one.
        public new void Add(CNHV2Field f) { base.Add(f); f.Farm = Farm; }
        public void NewSetupField(ref ICNHV2SetupField field, string suid)
        {
            var f = new CNHV2Field { SUID = suid };
            Add(f);
            field = f;
        }
        public void IsFieldInColl(ref string suid, ref ICNHV2SetupField field)
        {
            string s = suid;
            field = this.FirstOrDefault(f => f.SUID == s);
        }
        public void AddField(ICNHV2Field field, ref ICNHV2SetupField added)
        {
            var f = new CNHV2Field { SUID = field.SUID, Name = field.Name, Area = field.Area };
            Add(f);
            added = f;
        }
    }

    // ---- geometry ----
    public class CNHV2SpatialPoint : ICNHV2SpatialPoint
    {
        public double Latitude { get; set; }
        public double Longitude { get; set; }
    }

    public class PointList : Coll<CNHV2SpatialPoint>, ICNHV2SpatialPointColl
    {
        ICNHV2SpatialPoint ICNHV2SpatialPointColl.Entry(int i) { return this[i]; }
        public void NewPoint(double latitude, double longitude, ref ICNHV2SpatialPoint point)
        {
            var p = new CNHV2SpatialPoint { Latitude = latitude, Longitude = longitude };
            Add(p);
            point = p;
        }
    }

    public class CNHV2SpatialPolygon : ICNHV2SpatialPolygon
    {
        public CNHV2PolygonType Type { get; set; }
        public double Rate { get; set; }
        public PointList Points { get; set; } = new PointList();
        [JsonIgnore] public ICNHV2SpatialPointColl SpatialPointCollection { get { return Points; } }
    }

    public class CNHV2Datum : ICNHV2SetupDatum
    {
        public double EPSG { get; set; }
        public DateTime ReferenceDate { get; set; }
    }

    public class CNHV2BoundaryPolygon : ICNHV2SetupBoundaryPolygon
    {
        public string Name { get; set; }
        public CNHV2BoundaryObstacleType BoundaryType { get; set; }
        public CNHV2SpatialPolygon Polygon { get; set; } = new CNHV2SpatialPolygon();
        [JsonIgnore] public ICNHV2SpatialPolygon SpatialPolygon { get { return Polygon; } }
    }

    public class CNHV2Boundary : ICNHV2Boundary, ICNHV2SetupBoundary
    {
        public Coll<CNHV2BoundaryPolygon> Polygons { get; set; } = new Coll<CNHV2BoundaryPolygon>();
        public CNHV2Datum Datum { get; set; }
        [JsonIgnore] public ICNHV2BoundaryPolygonColl BoundaryPolygonCollection { get { return Polygons; } }
        public ICNHV2SetupBoundaryPolygon NewSetupBoundaryPolygon(CNHV2PolygonType type)
        {
            var p = new CNHV2BoundaryPolygon();
            p.Polygon.Type = type;
            Polygons.Add(p);
            return p;
        }
        public ICNHV2SetupDatum CreateDatum() { return Datum = new CNHV2Datum(); }
    }

    public class CNHV2Obstacle : ICNHV2SetupObstacle
    {
        public string Name { get; set; }
        public CNHV2ObstacleType ObstacleType { get; set; }
        public CNHV2BoundaryObstacleType ObstacleSubType { get; set; }
        public CNHV2SpatialPolygon Polygon { get; set; } = new CNHV2SpatialPolygon();
        [JsonIgnore] public ICNHV2SpatialPolygon SpatialPolygon { get { return Polygon; } }
    }

    public class ObstacleList : Coll<CNHV2Obstacle>, ICNHV2SetupObstacleColl
    {
        public ICNHV2SetupObstacle NewSetupObstacle(CNHV2PolygonType type)
        {
            var o = new CNHV2Obstacle();
            o.Polygon.Type = type;
            Add(o);
            return o;
        }
    }

    // ---- guidance ----
    public class CNHV2Guidance : ICNHV2Guidance, ICNHV2SetupGuidance
    {
        public string SUID { get; set; } = V2_SUID.GenerateSUID();
        public CNHV2SwathType SwathType { get; set; }
        public string SwathGroup { get; set; }
        public int SwathNumber { get; set; }
        public string Name { get; set; }
        public DateTime DateCreated { get; set; }
        public DateTime DateModified { get; set; }
        public CNHV2Datum Datum { get; set; }
        public PointList Points { get; set; } = new PointList();
        [JsonIgnore] public ICNHV2SpatialPointColl SpatialPointCollection { get { return Points; } }
        public ICNHV2SetupDatum CreateDatum() { return Datum = new CNHV2Datum(); }
        [JsonIgnore] CNHV2SUID ICNHV2Guidance.SUID { get { return new CNHV2SUID(SUID); } }
        [JsonIgnore] uint ICNHV2Guidance.SwathNumber { get { return (uint)SwathNumber; } }
    }

    public class GuidanceList : Coll<CNHV2Guidance>, ICNHV2SetupGuidanceColl
    {
        public ICNHV2SetupGuidance NewSetupGuidance()
        {
            var g = new CNHV2Guidance();
            Add(g);
            return g;
        }
        public void IsGuidanceInColl(ref string suid, ref ICNHV2SetupGuidance guidance)
        {
            string s = suid;
            guidance = this.FirstOrDefault(g => g.SUID == s);
        }
        public void AddGuidance(ICNHV2Guidance guidance, ref ICNHV2SetupGuidance added)
        {
            var source = guidance as CNHV2Guidance;
            var g = new CNHV2Guidance
            {
                SUID = guidance.SUID, SwathGroup = guidance.SwathGroup, SwathNumber = (int)guidance.SwathNumber, Name = guidance.Name,
                SwathType = source?.SwathType ?? default(CNHV2SwathType), DateCreated = source?.DateCreated ?? DateTime.UtcNow,
                DateModified = source?.DateModified ?? DateTime.UtcNow, Datum = source?.Datum
            };
            foreach (ICNHV2SpatialPoint p in guidance.SpatialPointCollection)
                g.Points.Add(new CNHV2SpatialPoint { Latitude = p.Latitude, Longitude = p.Longitude });
            Add(g);
            added = g;
        }
    }

    // ---- prescriptions and products ----
    public class CNHV2Prescription : ICNHV2SetupPrescription
    {
        public string SUID { get; set; }
        public string Name { get; set; }
        public string ProductSUID { get; set; }
        public CNHV2ProductForm ProductForm { get; set; }
        public List<CNHV2SpatialPolygon> Polygons { get; set; } = new List<CNHV2SpatialPolygon>();
        public ICNHV2SpatialPolygon NewPolygon(double rate)
        {
            var p = new CNHV2SpatialPolygon { Rate = rate };
            Polygons.Add(p);
            return p;
        }
    }

    public class PrescriptionList : Coll<CNHV2Prescription>, ICNHV2SetupPrescriptionColl
    {
        public ICNHV2SetupPrescription NewPrescription(string suid)
        {
            var p = new CNHV2Prescription { SUID = suid };
            Add(p);
            return p;
        }
    }

    public class CNHV2Product : ICNHV2SetupProduct
    {
        public string SUID { get; set; }
        public string Name { get; set; }
        public CNHV2ProductForm Form { get; set; }
        public CNHV2ProductUsage Usage { get; set; }
    }

    public class ProductList : Coll<CNHV2Product>, ICNHV2SetupProductColl
    {
        public void NewSetupProduct(ref ICNHV2SetupProduct product, string suid)
        {
            var p = new CNHV2Product { SUID = suid };
            Add(p);
            product = p;
        }
    }

    // ---- tasks ----
    public class CNHV2Attribute : ICNHV2Attribute
    {
        public CNHV2AttributeType Type { get; set; }
        public object RawValue { get; set; }
        [JsonIgnore] public dynamic Value { get { return RawValue; } }
    }

    public class CNHV2DatasetSample : ICNHV2DatasetSample
    {
        public int ID { get; set; }
        [JsonIgnore] public int ID_VBSafe { get { return ID; } }
        public List<CNHV2Attribute> Attributes { get; set; } = new List<CNHV2Attribute>();
        [JsonIgnore] public IEnumerable AttributeCollection { get { return Attributes; } }
        public CNHV2WorkStatusType WorkStatus { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public double Elevation { get; set; }
        public double Heading { get; set; }
        public double Distance { get; set; }
        public double Width { get; set; }
        public double SamplingInterval { get; set; }
        public int NumSatellites { get; set; }
        public CNHV2GPSFixStatus GPSFixStatus { get; set; }
        public DateTime Timestamp { get; set; }
    }

    public class CNHV2Dataset : ICNHV2Dataset
    {
        public Coll<CNHV2DatasetSample> Samples { get; set; } = new Coll<CNHV2DatasetSample>();
        [JsonIgnore] public ICNHV2DatasetSampleColl DatasetSampleCollection { get { return Samples; } }
    }

    public class CNHV2Task : ICNHV2Task
    {
        public string SUID { get; set; }
        public string Name { get; set; }
        public string OperationName { get; set; }
        public CNHV2OperationType OperationType { get; set; }
        public string FieldSUID { get; set; }
        public Coll<CNHV2Dataset> Datasets { get; set; } = new Coll<CNHV2Dataset>();
        [JsonIgnore] public CNHV2Field Field { get; set; }
        [JsonIgnore] ICNHV2Field ICNHV2Task.Field { get { return Field; } }
        [JsonIgnore] public bool HasSpatialData { get { return Datasets.Any(d => d.Samples.Count > 0); } }
        [JsonIgnore] public ICNHV2DatasetColl DatasetCollection { get { return Datasets; } }
    }
}
