// Stand-in for the DWG file of the AutoCAD host: the drawing is read from and written to a JSON file of the stand-in's own
// (layers, regapps, blocks, surface styles, entities with handles and xdata, Object Data tables, LISP variables).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices.Styles;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using AcColor = Autodesk.AutoCAD.Colors.Color;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class Database
    {
        internal readonly Dictionary<string, object> lisp = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        internal readonly Gis.Map.ObjectData.Tables odTables = new Gis.Map.ObjectData.Tables();

        static readonly Dictionary<string, Type> types = typeof(Database).Assembly.GetTypes()
            .Where(t => typeof(DBObject).IsAssignableFrom(t) && !t.IsAbstract && t.GetConstructor(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic, null, Type.EmptyTypes, null) != null).ToDictionary(t => t.Name);

        public static Database Open(string path)
        {
            var db = new Database(); db.ReadDwgFile(path); return db;
        }
        void ReadDwgFile(string path)
        {
            Filename = path;
            var j = JObject.Parse(File.ReadAllText(path));
            // new records (layers, regapps, ...) get handles above every handle the file keeps
            foreach (var h in j.Descendants().OfType<JProperty>().Where(p => p.Name == "handle" && p.Value.Type == JTokenType.String))
                handSeed = Math.Max(handSeed, Convert.ToInt64((string)h.Value, 16) + 1);
            foreach (var l in j["layers"] ?? new JArray())
            {
                var name = (string)l["name"];
                var r = LayerTable.records.OfType<LayerTableRecord>().FirstOrDefault(x => x.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
                if (r == null) { r = new LayerTableRecord { Name = name }; LayerTable.Add(r); }
                r.Color = AcColor.Load((string)l["color"] ?? "aci:7"); r.IsOff = (bool?)l["off"] ?? false; r.IsFrozen = (bool?)l["frozen"] ?? false; r.IsLocked = (bool?)l["locked"] ?? false;
            }
            foreach (var a in j["regapps"] ?? new JArray()) if (!RegAppTable.Has((string)a)) RegAppTable.Add(new RegAppTableRecord { Name = (string)a });
            foreach (JObject s in j["surfacestyles"] ?? new JArray()) { var st = new SurfaceStyle(); st.Load(s); Add(st, ObjectId.Null); }
            var refs = new List<BlockReference>();
            foreach (var b in j["blocks"] ?? new JArray())
            {
                var btr = new BlockTableRecord { Name = (string)b["name"], Origin = Entity.P(b["origin"]) }; BlockTable.Add(btr);
                foreach (JObject e in b["entities"] ?? new JArray()) { var ent = LoadEntity(e); btr.AppendEntity(ent); if (ent is BlockReference br) refs.Add(br); }
            }
            foreach (JObject e in j["entities"] ?? new JArray()) { var ent = LoadEntity(e); Model.AppendEntity(ent); if (ent is BlockReference br) refs.Add(br); }
            foreach (var br in refs) if (br.blockName != null && BlockTable.Has(br.blockName)) br.BlockTableRecord = BlockTable[br.blockName];
            foreach (var p in (j["lisp"] as JObject)?.Properties() ?? Enumerable.Empty<JProperty>())
                lisp[p.Name] = p.Value.Type == JTokenType.Integer ? (object)(int)p.Value : p.Value.Type == JTokenType.Float ? (object)(double)p.Value : (string)p.Value;
            foreach (var p in (j["sysvars"] as JObject)?.Properties() ?? Enumerable.Empty<JProperty>()) sysvars[p.Name] = p.Value.ToObject<object>();
            if (j["odtables"] is JArray od) odTables.Load(od);
            lastEntity = Model.Entities.LastOrDefault();
        }

        Entity LoadEntity(JObject e)
        {
            var tn = (string)e["type"];
            if (!types.TryGetValue(tn, out var t)) throw new InvalidDataException("Unknown entity type " + tn);
            var ent = (Entity)Activator.CreateInstance(t, true);
            if (e["handle"] != null) ent.handle = Convert.ToInt64((string)e["handle"], 16);
            ent.Load(e);
            foreach (var x in e["xdata"] ?? new JArray()) ent.xdata.Add(XValue((int)x[0], x[1]));
            return ent;
        }
        static TypedValue XValue(int code, JToken v)
        {
            if (code == 1070) return new TypedValue(code, (short)v);
            if (code == 1071) return new TypedValue(code, (int)v);
            if (code >= 1040 && code <= 1042) return new TypedValue(code, (double)v);
            if (code >= 1010 && code <= 1013) return new TypedValue(code, Entity.P(v));
            return new TypedValue(code, (string)v);
        }
        static JToken XSave(TypedValue tv)
        {
            if (tv.Value is Point3d p) return Entity.P(p);
            if (tv.Value is double || tv.Value is float) return Convert.ToDouble(tv.Value);
            if (tv.Value is short || tv.Value is int || tv.Value is long) return Convert.ToInt64(tv.Value);
            return Convert.ToString(tv.Value, CultureInfo.InvariantCulture);
        }
        static JObject SaveEntity(Entity e)
        {
            var o = new JObject { ["type"] = e.GetType().Name, ["handle"] = e.Handle.ToString() };
            e.Save(o);
            if (e.xdata.Count > 0) o["xdata"] = new JArray(e.xdata.Select(x => new JArray((int)x.TypeCode, XSave(x))));
            return o;
        }

        /// <summary>
        /// The version argument is ignored in this stub, and the drawing is always written as the
        /// JSON text described above, whereas AutoCAD's SaveAs writes a DWG file in the requested
        /// format.
        /// </summary>
        public void SaveAs(string path, DwgVersion version)
        {
            var j = new JObject
            {
                ["format"] = "acad-standin-drawing 1",
                ["layers"] = new JArray(LayerTable.records.OfType<LayerTableRecord>().Where(r => !r.IsErased).Select(r => new JObject { ["name"] = r.Name, ["color"] = r.Color.Save(), ["off"] = r.IsOff, ["frozen"] = r.IsFrozen, ["locked"] = r.IsLocked })),
                ["regapps"] = new JArray(RegAppTable.records.Where(r => !r.IsErased).Select(r => r.Name)),
                ["surfacestyles"] = new JArray(objects.Values.OfType<SurfaceStyle>().Where(s => !s.IsErased).Select(s => { var o = new JObject(); s.Save(o); return o; })),
                ["blocks"] = new JArray(BlockTable.records.OfType<BlockTableRecord>().Where(b => !b.IsErased && !b.IsLayout).Select(b => new JObject { ["name"] = b.Name, ["origin"] = Entity.P(b.Origin), ["entities"] = new JArray(b.Entities.Select(SaveEntity)) })),
                ["entities"] = new JArray(Model.Entities.Select(SaveEntity)),
                ["lisp"] = JObject.FromObject(lisp),
                ["sysvars"] = JObject.FromObject(sysvars),
                ["odtables"] = odTables.Save(this),
            };
            File.WriteAllText(path, j.ToString(Formatting.Indented));
            Filename = path;
        }
    }
}
