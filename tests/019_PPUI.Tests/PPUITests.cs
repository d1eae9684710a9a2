using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries;
using AgGateway.ADAPT.ApplicationDataModel.Guidance;
using Newtonsoft.Json;
using Teltano.FieldData;
using Xunit;

namespace PP_UI.Tests
{
    /// <summary>
    /// /W and /R through the program's forms: fields from a JSON list exported with PP_EXPORT into
    /// the Precision Planting stand-in's layout, then read back through the same plug-in.
    /// </summary>
    public class PPUITests : IDisposable
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;
        readonly string dir = Path.Combine(Path.GetTempPath(), "ppui-" + Guid.NewGuid().ToString("N").Substring(0, 8));
        static readonly Type program = typeof(EXPORT).Assembly.GetType("PP_UI.Program");

        public PPUITests() { Directory.CreateDirectory(dir); }
        public void Dispose() { Directory.Delete(dir, true); }

        static void Set(string name, object value) => program.GetField(name, Any).SetValue(null, value);

        static List<Teltano.FieldData.Point> Square(double x, double y, double size) => new List<Teltano.FieldData.Point>
        {
            new Teltano.FieldData.Point(x, y), new Teltano.FieldData.Point(x + size, y), new Teltano.FieldData.Point(x + size, y + size),
            new Teltano.FieldData.Point(x, y + size), new Teltano.FieldData.Point(x, y),
        };

        static Field TestField() => new Field
        {
            ClientName = "Cliente A", FarmName = "Fazenda B", FieldName = "Talhao C",
            Boundaries = new List<Boundary>
            {
                new Boundary { Type = Boundary.BoundaryType.External, Name = "Borda", Points = Square(-47.0, -22.0, 0.01) },
                new Boundary { Type = Boundary.BoundaryType.Internal, Name = "Lago", Points = Square(-46.996, -21.996, 0.002) },
            },
            Headlands = new List<Headland> { new Headland { Type = Boundary.BoundaryType.External, Name = "Cabeceira", Points = Square(-46.999, -21.999, 0.008) } },
            ABLines = new List<ABLine> { new ABLine { Name = "AB 1", A = new Teltano.FieldData.Point(-47.0, -22.0), B = new Teltano.FieldData.Point(-46.99, -22.0) } },
            ABCurves = new List<ABCurve> { new ABCurve { Name = "Curva 1", Points = Enumerable.Range(0, 20).Select(i => new Teltano.FieldData.Point(-47.0 + i * 0.0005, -22.0 + Math.Sin(i / 3.0) * 0.001)).ToList() } },
        };

        [Fact]
        public void ExportedFieldsAreReadBackThroughThePlugin()
        {
            string json = Path.Combine(dir, "fields.json");
            File.WriteAllText(json, JsonConvert.SerializeObject(new List<Field> { TestField() }));
            string outDir = Path.Combine(dir, "out");
            Directory.CreateDirectory(outDir);
            Set("jsonFile", json);
            Set("produto", "/AGROCAD");
            Set("outputDest", outDir);
            // Behind the licence checks: the checks' own cached results.
            typeof(Field).Assembly.GetType("Teltano.FieldData.Licensing").GetProperty("authorized", Any).SetValue(null, true);
            using (var form = new EXPORT())
            {
                object pp = typeof(EXPORT).GetField("_pp", Any).GetValue(form);
                pp.GetType().GetProperty("authorized").SetValue(pp, true);
                var args = new object[] { null };
                Assert.True((bool)typeof(EXPORT).GetMethod("Exporta", Any).Invoke(form, args));
            }

            var plugin = new PrecisionPlanting.ADAPT._2020.Plugin();
            plugin.Initialize(null);
            Assert.True(plugin.IsDataCardSupported(outDir));
            var model = plugin.Import(outDir).Single();
            var c = model.Catalog;
            Assert.Equal("Cliente A", c.Growers.Single().Name);
            Assert.Equal("Fazenda B", c.Farms.Single().Description);
            var field = c.Fields.Single();
            Assert.Equal("Talhao C", field.Description);
            FieldBoundary fb = c.FieldBoundaries.Single(x => x.FieldId == field.Id.ReferenceId);
            var poly = fb.SpatialData.Polygons.First(p => p.ExteriorRing.Points.Any(pt => pt.X == -47.0 && pt.Y == -22.0));
            Assert.Single(poly.InteriorRings);
            // PP_EXPORT writes the headland as a second polygon of the boundary.
            Assert.Equal(2, fb.SpatialData.Polygons.Count);
            var line = c.GuidancePatterns.OfType<AbLine>().Single();
            Assert.Equal(-46.99, line.B.X, 6);
            Assert.Single(c.GuidancePatterns.OfType<AbCurve>());
            Assert.Equal(2, field.GuidanceGroupIds.Count);

            // /R reads the same folder back into the JSON list of fields.
            string back = Path.Combine(dir, "back.json");
            Set("jsonFile", back);
            Set("outputFormat", "JSON");
            using (var form = new IMPORT())
                Assert.True((bool)typeof(IMPORT).GetMethod("Importa", Any).Invoke(form, new object[] { outDir }));
            var read = JsonConvert.DeserializeObject<List<Field>>(File.ReadAllText(back)).Single();
            Assert.Equal("Talhao C", read.FieldName);
            Assert.Contains(read.Boundaries, b => b.Type == Boundary.BoundaryType.Internal);
            Assert.Equal("AB 1", read.ABLines.Single().Name);
        }

        [Fact]
        public void FieldWithoutAHeadlandListIsExported()
        {
            Field noHeadlands = TestField();
            noHeadlands.Headlands = null;
            string json = Path.Combine(dir, "fields.json");
            File.WriteAllText(json, JsonConvert.SerializeObject(new List<Field> { noHeadlands }));
            string outDir = Path.Combine(dir, "out");
            Directory.CreateDirectory(outDir);
            Set("jsonFile", json);
            Set("produto", "/AGROCAD");
            Set("outputDest", outDir);
            typeof(Field).Assembly.GetType("Teltano.FieldData.Licensing").GetProperty("authorized", Any).SetValue(null, true);
            using (var form = new EXPORT())
            {
                object pp = typeof(EXPORT).GetField("_pp", Any).GetValue(form);
                pp.GetType().GetProperty("authorized").SetValue(pp, true);
                Assert.True((bool)typeof(EXPORT).GetMethod("Exporta", Any).Invoke(form, new object[] { null }));
            }

            var plugin = new PrecisionPlanting.ADAPT._2020.Plugin();
            plugin.Initialize(null);
            var c = plugin.Import(outDir).Single().Catalog;
            Assert.Single(c.FieldBoundaries.Single().SpatialData.Polygons);
        }

        [Fact]
        public void WithoutALicenceNothingIsWritten()
        {
            string json = Path.Combine(dir, "fields.json");
            File.WriteAllText(json, JsonConvert.SerializeObject(new List<Field> { TestField() }));
            Set("jsonFile", json);
            Set("outputDest", dir);
            using (var form = new EXPORT())
            {
                var args = new object[] { null };
                Assert.False((bool)typeof(EXPORT).GetMethod("Exporta", Any).Invoke(form, args));
                Assert.Contains("Invalid License", ((Exception)args[0]).Message);
            }
            Assert.False(Directory.Exists(Path.Combine(dir, "PrecisionPlanting2020")));
        }
    }
}
