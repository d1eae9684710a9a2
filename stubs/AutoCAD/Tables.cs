// Stand-in for the AutoCAD drawing database, its symbol tables and block records (Autodesk.AutoCAD.DatabaseServices).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Exception = Autodesk.AutoCAD.Runtime.Exception;
using AcColor = Autodesk.AutoCAD.Colors.Color;
using Transparency = Autodesk.AutoCAD.Colors.Transparency;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class SymbolTableRecord : DBObject
    {
        public string Name { get; set; } = "";
    }

    public class SymbolTable : DBObject, IEnumerable
    {
        internal readonly List<SymbolTableRecord> records = new List<SymbolTableRecord>();
        SymbolTableRecord Find(string name) => records.FirstOrDefault(r => !r.IsErased && string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase));
        public bool Has(string name) => Find(name) != null;
        public bool Has(ObjectId id) => records.Any(r => r.ObjectId == id);
        public ObjectId this[string name] { get { var r = Find(name); if (r == null) throw new Exception(ErrorStatus.KeyNotFound, "eKeyNotFound"); return r.ObjectId; } }
        /// <summary>
        /// Nothing is checked here, so a second record with a name already in the table is simply
        /// added. AutoCAD throws instead, with eDuplicateRecordName for a duplicate name and
        /// eNotOpenForWrite for a table not opened for write.
        /// </summary>
        public ObjectId Add(SymbolTableRecord r) { records.Add(r); db.Add(r, ObjectId); return r.ObjectId; }
        public IEnumerator GetEnumerator() => records.Where(r => !r.IsErased).Select(r => (object)r.ObjectId).ToList().GetEnumerator();
    }

    public class LayerTable : SymbolTable { }
    public class RegAppTable : SymbolTable { }
    public class BlockTable : SymbolTable { }
    public class RegAppTableRecord : SymbolTableRecord { }
    public class TableStyle : DBObject { public string Name { get; set; } = "Standard"; }

    public class LayerTableRecord : SymbolTableRecord
    {
        public AcColor Color { get; set; } = AcColor.FromColorIndex(Colors.ColorMethod.ByAci, 7);
        public bool IsOff { get; set; }
        public bool IsFrozen { get; set; }
        public bool IsLocked { get; set; }
    }

    public class BlockTableRecord : SymbolTableRecord, IEnumerable
    {
        public const string ModelSpace = "*Model_Space";
        public const string PaperSpace = "*Paper_Space";
        internal readonly List<Entity> entities = new List<Entity>();
        internal IEnumerable<Entity> Entities => entities.Where(e => !e.IsErased);
        public Point3d Origin { get; set; }
        internal bool IsLayout => Name.StartsWith("*");
        public bool HasAttributeDefinitions => Entities.Any(e => e is AttributeDefinition);
        public ObjectId AppendEntity(Entity e)
        {
            entities.Add(e);
            if (db != null) db.Add(e, ObjectId);
            db.lastEntity = e;
            return e.ObjectId;
        }
        public IEnumerator GetEnumerator() => Entities.Select(e => (object)e.ObjectId).ToList().GetEnumerator();
    }

    public partial class Database : IDisposable
    {
        internal readonly Dictionary<long, DBObject> objects = new Dictionary<long, DBObject>();
        internal long handSeed = 1;
        internal Entity lastEntity;
        internal readonly Dictionary<string, object> sysvars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        internal LayerTable LayerTable { get; }
        internal BlockTable BlockTable { get; }
        internal RegAppTable RegAppTable { get; }
        internal BlockTableRecord Model { get; }
        internal TableStyle tableStyle;
        internal string Filename { get; set; } = "";

        public Database() : this(true, false) { }
        /// <summary>
        /// Both arguments are ignored. Layer 0, the ACAD application, model and paper space and a
        /// table style are always built, while AutoCAD builds the default objects only when
        /// buildDefaultDrawing is true. The first database made also becomes the working database,
        /// which AutoCAD's constructor does not do.
        /// </summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            TransactionManager = new TransactionManager(this);
            LayerTable = new LayerTable(); Add(LayerTable, ObjectId.Null);
            BlockTable = new BlockTable(); Add(BlockTable, ObjectId.Null);
            RegAppTable = new RegAppTable(); Add(RegAppTable, ObjectId.Null);
            LayerTable.Add(new LayerTableRecord { Name = "0" });
            RegAppTable.Add(new RegAppTableRecord { Name = "ACAD" });
            Model = new BlockTableRecord { Name = BlockTableRecord.ModelSpace }; BlockTable.Add(Model);
            BlockTable.Add(new BlockTableRecord { Name = BlockTableRecord.PaperSpace });
            tableStyle = new TableStyle(); Add(tableStyle, ObjectId.Null);
            handSeed = 0x20;
            if (HostApplicationServices.WorkingDatabase == null) HostApplicationServices.WorkingDatabase = this;
        }

        internal void Add(DBObject o, ObjectId owner)
        {
            o.db = this;
            if (o.handle == 0 || objects.ContainsKey(o.handle) && objects[o.handle] != o) o.handle = handSeed++;
            else if (o.handle >= handSeed) handSeed = o.handle + 1;
            objects[o.handle] = o; o.OwnerId = owner;
            // A layer named by an entity but missing from the table is created here. In AutoCAD,
            // setting Entity.Layer to an undefined name throws.
            if (o is Entity en) EnsureLayer(en.Layer);
            if (o is VertexPolyline<Vertex2d> p2) p2.AttachVertices();
            if (o is VertexPolyline<PolylineVertex3d> p3) p3.AttachVertices();
            if (o is BlockReference br) foreach (var a in br.AttributeCollection.list) if (a.Database == null) Add(a, br.ObjectId);
        }
        internal void EnsureLayer(string name)
        {
            if (string.IsNullOrEmpty(name) || LayerTable.Has(name)) return;
            LayerTable.Add(new LayerTableRecord { Name = name });
        }
        internal IEnumerable<Entity> AllEntities() => Model.Entities;
        internal ObjectId LastEntity => lastEntity == null || lastEntity.IsErased ? ObjectId.Null : lastEntity.ObjectId;

        public TransactionManager TransactionManager { get; }
        public ObjectId BlockTableId => BlockTable.ObjectId;
        public ObjectId LayerTableId => LayerTable.ObjectId;
        public ObjectId RegAppTableId => RegAppTable.ObjectId;
        /// <summary>
        /// This is always model space, whatever TILEMODE holds, unlike AutoCAD, where it follows
        /// the active space.
        /// </summary>
        public ObjectId CurrentSpaceId => Model.ObjectId;
        public ObjectId Tablestyle => tableStyle.ObjectId;
        public int Pdmode { get => Convert.ToInt32(Sys("PDMODE", 0)); set => sysvars["PDMODE"] = value; }
        public double Pdsize { get => Convert.ToDouble(Sys("PDSIZE", 0.0)); set => sysvars["PDSIZE"] = value; }
        public bool TileMode { get => Convert.ToBoolean(Sys("TILEMODE", true)); set => sysvars["TILEMODE"] = value; }
        object Sys(string n, object d) => sysvars.TryGetValue(n, out var v) ? v : d;
        /// <summary>
        /// Extents are worked out from the live model space entities on each read, and an empty
        /// drawing gives the origin for both corners. AutoCAD stores EXTMIN and EXTMAX and reports
        /// huge opposite values, such as 1e20 and -1e20, for an empty drawing.
        /// </summary>
        Extents3d Ext => Extents3d.Of(AllEntities().SelectMany(e => e.ExtentPoints())) ?? new Extents3d(Point3d.Origin, Point3d.Origin);
        public Point3d Extmin => Ext.MinPoint;
        public Point3d Extmax => Ext.MaxPoint;
        /// <summary>
        /// Paper space extents repeat the model space extents here, whereas AutoCAD keeps PEXTMIN
        /// and PEXTMAX for paper space separately.
        /// </summary>
        public Point3d Pextmin => Ext.MinPoint;
        public Point3d Pextmax => Ext.MaxPoint;

        public ObjectId GetObjectId(bool createIfNotFound, Handle h, int identifier)
        {
            // createIfNotFound and identifier are ignored, so an unknown handle always throws. In
            // AutoCAD, passing true for createIfNotFound yields an id instead.
            if (objects.TryGetValue(h.Value, out var o)) return o.ObjectId;
            throw new Exception(ErrorStatus.KeyNotFound, "eUnknownHandle");
        }
        public void Dispose() { }
    }
}
