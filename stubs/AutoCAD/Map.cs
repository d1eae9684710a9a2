// Stand-in for the Map 3D API (Autodesk.Gis.Map): Object Data tables kept with the drawing, and the import classes.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Newtonsoft.Json.Linq;

namespace Autodesk.Gis.Map.Constants
{
    public enum OpenMode { OpenForRead = 0, OpenForWrite = 1 }
    public enum DataType { UnknownType = 0, Integer = 1, Real = 2, Character = 3, Point = 4 }
}

namespace Autodesk.Gis.Map.Utilities
{
    public class MapValue
    {
        public Constants.DataType Type { get; private set; }
        public int Int32Value { get; private set; }
        public double DoubleValue { get; private set; }
        public string StrValue { get; private set; } = "";
        public Point3d Point { get; private set; }
        public MapValue() { }
        internal MapValue(Constants.DataType t) { Type = t; }
        public MapValue Assign(int v) { Type = Constants.DataType.Integer; Int32Value = v; return this; }
        public MapValue Assign(double v) { Type = Constants.DataType.Real; DoubleValue = v; return this; }
        public MapValue Assign(string v) { Type = Constants.DataType.Character; StrValue = v; return this; }
        public MapValue Assign(Point3d v) { Type = Constants.DataType.Point; Point = v; return this; }
        internal JToken Save() => new JArray((int)Type, Type == Constants.DataType.Integer ? (JToken)Int32Value : Type == Constants.DataType.Real ? (JToken)DoubleValue : Type == Constants.DataType.Point ? new JArray(Point.X, Point.Y, Point.Z) : (JToken)StrValue);
        internal static MapValue Load(JToken t)
        {
            var m = new MapValue(); var ty = (Constants.DataType)(int)t[0];
            switch (ty)
            {
                case Constants.DataType.Integer: return m.Assign((int)t[1]);
                case Constants.DataType.Real: return m.Assign((double)t[1]);
                case Constants.DataType.Point: return m.Assign(new Point3d((double)t[1][0], (double)t[1][1], (double)t[1][2]));
                default: return m.Assign((string)t[1] ?? "");
            }
        }
    }
}

namespace Autodesk.Gis.Map.ObjectData
{
    using Autodesk.Gis.Map.Utilities;

    public class FieldDefinition
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public Constants.DataType Type { get; set; } = Constants.DataType.Character;
    }
    public class FieldDefinitions : IEnumerable
    {
        internal readonly List<FieldDefinition> list = new List<FieldDefinition>();
        public int Count => list.Count;
        public FieldDefinition this[int i] => list[i];
        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    public class Record : IEnumerable, IDisposable
    {
        internal readonly List<MapValue> values = new List<MapValue>();
        internal long owner;
        public string TableName { get; internal set; } = "";
        public int Count => values.Count;
        public MapValue this[int i] => values[i];
        public static Record Create() => new Record();
        public IEnumerator GetEnumerator() => values.GetEnumerator();
        public void Dispose() { }
    }
    public class Records : IEnumerable, IDisposable
    {
        internal readonly List<Record> list;
        internal Records(List<Record> l) { list = l; }
        public int Count => list.Count;
        public Record this[int i] => list[i];
        public IEnumerator GetEnumerator() => list.GetEnumerator();
        public void Dispose() { }
    }

    public class Table
    {
        internal readonly List<Record> records = new List<Record>();
        public string Name { get; internal set; } = "";
        public string Description { get; set; } = "";
        public FieldDefinitions FieldDefinitions { get; internal set; } = new FieldDefinitions();
        public void InitRecord(Record r)
        {
            r.values.Clear(); r.TableName = Name;
            foreach (var f in FieldDefinitions.list) r.values.Add(new MapValue(f.Type));
        }
        public void AddRecord(Record r, ObjectId id) { r.TableName = Name; r.owner = id.Handle.Value; records.Add(r); }
    }

    // The Object Data tables of a drawing.
    public class Tables
    {
        internal readonly List<Table> list = new List<Table>();
        public int TablesCount => list.Count;
        public Table this[string name] { get { var t = list.FirstOrDefault(x => x.Name.Equals(name, StringComparison.OrdinalIgnoreCase)); if (t == null) throw new KeyNotFoundException("Table " + name + " not found"); return t; } }
        /// <summary>
        /// The context, open mode and openErased arguments are ignored: records of every table
        /// owned by the handle are returned, including those of erased objects.
        /// </summary>
        public Records GetObjectRecords(uint context, ObjectId id, Constants.OpenMode mode, bool openErased) =>
            new Records(list.SelectMany(t => t.records.Where(r => r.owner == id.Handle.Value)).ToList());

        internal JArray Save(Database db) => new JArray(list.Select(t => new JObject
        {
            ["name"] = t.Name, ["description"] = t.Description,
            ["fields"] = new JArray(t.FieldDefinitions.list.Select(f => new JObject { ["name"] = f.Name, ["type"] = f.Type.ToString() })),
            ["records"] = new JArray(t.records.Where(r => db.objects.TryGetValue(r.owner, out var o) && !o.IsErased).Select(r => new JObject { ["handle"] = r.owner.ToString("X"), ["values"] = new JArray(r.values.Select(v => v.Save())) }))
        }));
        internal void Load(JArray a)
        {
            foreach (var t in a)
            {
                var tb = new Table { Name = (string)t["name"], Description = (string)t["description"] ?? "" };
                foreach (var f in t["fields"]) tb.FieldDefinitions.list.Add(new FieldDefinition { Name = (string)f["name"], Type = (Constants.DataType)Enum.Parse(typeof(Constants.DataType), (string)f["type"]) });
                foreach (var r in t["records"])
                {
                    var rec = new Record { TableName = tb.Name, owner = Convert.ToInt64((string)r["handle"], 16) };
                    foreach (var v in r["values"]) rec.values.Add(MapValue.Load(v));
                    tb.records.Add(rec);
                }
                list.Add(tb);
            }
        }
    }
}

namespace Autodesk.Gis.Map
{
    /// <summary>
    /// ErrorCode is never set, so it reads 0 for every failure.
    /// </summary>
    public class MapImportExportException : System.Exception { public int ErrorCode { get; } public MapImportExportException(string m) : base(m) { } }

    public class ProjectModel
    {
        readonly Database db; internal ProjectModel(Database db) { this.db = db; }
        public ObjectData.Tables ODTables => db.odTables;
    }
    public class MapApplication
    {
        public ProjectModel ActiveProject => new ProjectModel(Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database);
        public ImportExport.Importer Importer => new ImportExport.Importer();
    }
    public static class HostMapApplicationServices
    {
        public static MapApplication Application { get; } = new MapApplication();
    }
}

namespace Autodesk.Gis.Map.ImportExport
{
    public enum ImportDataMapping { NoOD = 0, NewObjectDataOnly = 1 }
    public class InputLayer
    {
        public bool ImportFromInputLayerOn { get; set; }
        public string Name { get; set; } = "";
        /// <summary>
        /// The mapping is ignored: an import here creates no Object Data table or records, while
        /// Map 3D's NewObjectDataOnly stores each feature's attributes as object data.
        /// </summary>
        public void SetDataMapping(ImportDataMapping m, string table) { }
    }
    public class ImportResults { public int ObjectsImported { get; internal set; } }
    // Import of GIS files; the stand-in's only driver is SHP (read by NetTopologySuite): points become DBPoints, lines
    // polylines and polygon rings closed polylines, on a layer named after the file. Other formats are reported.
    public class Importer : IEnumerable
    {
        readonly List<InputLayer> layers = new List<InputLayer>();
        string file;
        public bool ImportPolygonsAsClosedPolylines { get; set; } = true;
        public bool AuditClassifiedAfterImport { get; set; }
        public void Init(string format, string path)
        {
            // Only SHP is accepted and any other format name throws, where Map 3D has drivers for
            // further formats.
            if (!format.Equals("SHP", StringComparison.OrdinalIgnoreCase)) throw new MapImportExportException("No " + format + " import driver in the stand-in host.");
            file = System.IO.Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;
            if (!System.IO.File.Exists(file)) throw new MapImportExportException("File not found: " + path);
            layers.Clear(); layers.Add(new InputLayer { Name = System.IO.Path.GetFileNameWithoutExtension(file), ImportFromInputLayerOn = true });
        }
        /// <summary>
        /// useTransaction and AuditClassifiedAfterImport have no effect here.
        /// </summary>
        public ImportResults Import(bool useTransaction)
        {
            var r = new ImportResults(); if (file == null) throw new MapImportExportException("Importer not initialised.");
            var ms = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database.Model;
            foreach (var layer in layers.Where(l => l.ImportFromInputLayerOn))
                foreach (var g in NetTopologySuite.IO.Esri.Shapefile.ReadAllGeometries(file))
                    for (int i = 0; i < g.NumGeometries; i++)
                    {
                        var part = g.GetGeometryN(i);
                        var rings = part is NetTopologySuite.Geometries.Polygon pg ? new[] { (NetTopologySuite.Geometries.Geometry)pg.ExteriorRing }.Concat(pg.InteriorRings) : new[] { part };
                        foreach (var ring in rings)
                        {
                            Entity e; var c = ring.Coordinates;
                            if (ring is NetTopologySuite.Geometries.Point) e = new DBPoint(new Point3d(c[0].X, c[0].Y, double.IsNaN(c[0].Z) ? 0 : c[0].Z));
                            else
                            {
                                var pl = new Autodesk.AutoCAD.DatabaseServices.Polyline(); bool closed = part is NetTopologySuite.Geometries.Polygon && ImportPolygonsAsClosedPolylines;
                                int n = closed && c.Length > 1 && c[0].Equals2D(c[c.Length - 1]) ? c.Length - 1 : c.Length;
                                for (int k = 0; k < n; k++) pl.AddVertexAt(k, new Point2d(c[k].X, c[k].Y), 0, 0, 0);
                                pl.Closed = closed; e = pl;
                            }
                            e.Layer = layer.Name; ms.AppendEntity(e); r.ObjectsImported++;
                        }
                    }
            return r;
        }
        public IEnumerator GetEnumerator() => layers.GetEnumerator();
    }
}
