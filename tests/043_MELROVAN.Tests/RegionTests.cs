/*
 * Run region and classification commands on small field outlines, then check the AGKEXPORT and
 * AGKDATA strings, colours, labels, cft.txt lines and curves they leave. Field makes a closed 10
 * by 10 square at x0 with a colour and an optional AGKEXPORT string; tests place squares 20 apart.
 * Each test saves, runs with typed answers and reloads. k079 runs twice, and the Object Data test
 * uses a drawing file written directly.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Xunit;

namespace MELROVAN.Tests
{
    // Commands working on classified field outlines (AGKEXPORT CLIENT#FARM#PLOT#GLEBE#TYPE) and planting regions.
    public class RegionTests
    {
        static Polyline Field(Database db, string cft, short colour, double x0, string layer = "0")
        {
            var p = Acad.Poly(true, layer, x0, 0, x0 + 10, 0, x0 + 10, 10, x0, 10);
            p.ColorIndex = colour;
            Acad.Add(db, p);
            // A null cft leaves the outline without AGKEXPORT.
            if (cft != null) Acad.XData(db, p, "AGKEXPORT", cft);
            return p;
        }

        [Fact]
        public void ColourByCft_FXD_NextFreeColourAndTable()
        {
            var dir = Acad.Dir();
            var db = new Database();
            var a = Field(db, "C1#F1#T1#G1#BEX", 7, 0);
            var b = Field(db, "C1#F1#T1#G2#BEX", 7, 20);
            Field(db, "C2#F2#T2#G1#BEX", 3, 40);
            var d = Acad.Save(db, dir);
            Acad.Run(dir, d, "FXD", a.Handle + " " + b.Handle + "\n-1\nC1#F1#T1\nS\n");
            var back = Acad.Load(dir);
            var pls = Acad.All<Polyline>(back);
            // C2's colour 3 is the 3rd of the palette, so C1 takes the 4th
            Assert.All(pls.Where(p => Acad.XString(p, "AGKEXPORT").StartsWith("C1")), p => Assert.Equal(4, p.ColorIndex));
            // COREXISTE holds the colour picked for C1, 4.
            Assert.Equal(4, Convert.ToInt32(new Autodesk.AutoCAD.ApplicationServices.Document(back).GetLispSymbol("COREXISTE")));
            var cft = File.ReadAllLines(Path.Combine(dir, "c:/teltano/agrocad/data/cft.txt"));
            // cft.txt gets one line for C1#F1#T1. Its next field, 2, matches the two C1 outlines,
            // and the line ends with the colour 4.
            Assert.Equal("C1#F1#T1#2#8#", cft.Single().Substring(0, 13));
            Assert.EndsWith("#4", cft.Single());
        }

        [Fact]
        public void ColourByCft_TABCLA_OneColourPerCftAndTable()
        {
            var dir = Acad.Dir();
            var db = new Database();
            Field(db, "C1#F1#T1#G1#BEX", 7, 0);
            Field(db, "C1#F1#T1#G2#BEX", 7, 20);
            Field(db, "C2#F2#T2#G1#BEX", 7, 40);
            var d = Acad.Save(db, dir);
            // TABCLA takes no answers and recolours all three outlines, which all start at colour
            // 7.
            Acad.Run(dir, d, "TABCLA", "");
            var pls = Acad.All<Polyline>(Acad.Load(dir));
            var c1 = pls.Where(p => Acad.XString(p, "AGKEXPORT").StartsWith("C1")).Select(p => p.ColorIndex).Distinct().ToArray();
            var c2 = pls.Where(p => Acad.XString(p, "AGKEXPORT").StartsWith("C2")).Select(p => p.ColorIndex).Distinct().ToArray();
            Assert.Single(c1); Assert.Single(c2); Assert.NotEqual(c1[0], c2[0]);
            var cft = File.ReadAllLines(Path.Combine(dir, "c:/teltano/agrocad/data/cft.txt"));
            // One line for each distinct cft, C1#F1#T1 first.
            Assert.Equal(2, cft.Length);
            Assert.StartsWith("C1#F1#T1#2#", cft[0]);
        }

        [Fact]
        public void ClassifyFromLayerName_k6478741_WritesAgkExport()
        {
            var dir = Acad.Dir();
            var db = new Database();
            // The outline has no AGKEXPORT; its layer name C1FAZT1G1 is what gets classified.
            var p = Field(db, null, 7, 0, "C1FAZT1G1");
            // an outline classified before, outside the selection, holds code 01: the new glebe takes the next one
            Acad.XData(db, Field(db, "C9#F9#T9#01#BEX", 7, 20), "AGKDATA", "0#S#0#G9");
            var d = Acad.Save(db, dir);
            // The answers are the outline's handle, then a pipe-separated string beginning with L
            // for reading from the layer name. The result carries C1, FAZ and T1, plus the next
            // glebe code, 02.
            Acad.Run(dir, d, "k6478741", p.Handle + "\nL|0|0|-1|-1|-1|-1|2|3|2|2|1\n");
            var back = Acad.All<Polyline>(Acad.Load(dir)).Single(x => x.Handle == p.Handle);
            Assert.Equal("C1#FAZ#T1#02#BEX", Acad.XString(back, "AGKEXPORT"));
            Assert.NotNull(Acad.XString(back, "AGKDATA"));
        }

        [Fact]
        public void ClassifyFromObjectData_k6478741_D()
        {
            // a drawing written by hand in the stand-in's file format, with a Map 3D Object Data table on the outline
            var dir = Acad.Dir();
            // The outline with handle 2A carries one TALHOES record: CLIENTE JOSE, FAZENDA BOA
            // VISTA, TALHAO 12 and AREA 5.0.
            File.WriteAllText(Path.Combine(dir, "od.dwj"), @"{
  ""layers"": [ { ""name"": ""CAMPOS"", ""color"": ""aci:3"" } ],
  ""entities"": [
    { ""type"": ""Polyline"", ""handle"": ""2A"", ""layer"": ""CAMPOS"", ""color"": ""aci:256"", ""closed"": true,
      ""vertices"": [ [0, 0], [100, 0], [100, 50], [0, 50] ] }
  ],
  ""odtables"": [
    { ""name"": ""TALHOES"", ""fields"": [ { ""name"": ""CLIENTE"", ""type"": ""Character"" }, { ""name"": ""FAZENDA"", ""type"": ""Character"" },
        { ""name"": ""TALHAO"", ""type"": ""Integer"" }, { ""name"": ""AREA"", ""type"": ""Real"" } ],
      ""records"": [ { ""handle"": ""2A"", ""values"": [ [3, ""JOSE""], [3, ""BOA VISTA""], [1, 12], [2, 5.0] ] } ] }
  ]
}");
            // ODL takes 2A first; k6478741 then takes 2A and a string beginning with D. The
            // drawing file is used as written, without Save.
            var output = Acad.Run(dir, "od.dwj", "ODL k6478741", "2A\n2A\nD|-1|0|0|1|2|3|0|0|0|0|1\n");
            var back = Acad.All<Polyline>(Acad.Load(dir, "od.dwj")).Single();
            // Client, farm and plot come from the record's first three fields, in order.
            Assert.StartsWith("JOSE#BOA VISTA#12#", Acad.XString(back, "AGKEXPORT"));
        }

        [Fact]
        public void ObjectDataList_ODL_RunsWithoutChange()
        {
            var dir = Acad.Dir();
            var db = new Database();
            var p = Field(db, null, 7, 0);
            var d = Acad.Save(db, dir);
            var output = Acad.Run(dir, d, "ODL", p.Handle + "\n");
            // An outline with no Object Data must raise no exception and gain no AGKEXPORT.
            Assert.DoesNotContain("Exception", output);
            Assert.Null(Acad.XString(Acad.All<Polyline>(Acad.Load(dir)).Single(), "AGKEXPORT"));
        }

        [Fact]
        public void CftLabels_k181677_InsertsBlockAtCentroid()
        {
            var dir = Acad.Dir();
            var db = new Database();
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForWrite);
                var btr = new BlockTableRecord { Name = "LBL_CFT" };
                bt.Add(btr);
                // LBL_CFT gets three attribute definitions, CLI, FAZ and TAL, stacked 3 apart.
                foreach (var (tag, y) in new[] { ("CLI", 0.0), ("FAZ", -3.0), ("TAL", -6.0) })
                    btr.AppendEntity(new AttributeDefinition(new Point3d(0, y, 0), "", tag, tag, ObjectId.Null));
                tr.Commit();
            }
            // Lower-case c1#f1#t1 still goes with C1#F1#T1, so one label covers both squares.
            var a = Field(db, "c1#f1#t1#G1#BEX", 7, 0);
            Field(db, "C1#F1#T1#G2#BEX", 7, 20);
            var d = Acad.Save(db, dir);
            Acad.Run(dir, d, "k181677", "ALL\n");
            var refs = Acad.All<BlockReference>(Acad.Load(dir));
            var r = refs.Single();
            Assert.Equal("LBL_CFT", r.Name);
            // The squares span x 0 to 10 and 20 to 30, with y 0 to 10. Their centres at x 5 and 25
            // average to 15, with y at 5.
            Assert.Equal(15, r.Position.X, 6);
            Assert.Equal(5, r.Position.Y, 6);
            var texts = r.AttributeCollection.Cast<ObjectId>().Select(i => ((AttributeReference)i.GetObject(OpenMode.ForRead)).TextString).ToArray();
            // The attribute texts come out upper case: C1, F1, T1.
            Assert.Equal(new[] { "C1", "F1", "T1" }, texts);
        }

        [Fact]
        public void PlantingCurves_k079_ParallelsClippedToLimit()
        {
            var dir = Acad.Dir();
            var db = new Database();
            // hor rises from (0,0) to (50,5) and drops back to (100,0). The limit is a box from
            // (-10,-60) to (110,60).
            var hor = Acad.Add(db, Acad.Poly(false, "0", 0, 0, 50, 5, 100, 0));
            var lim = Acad.Add(db, Acad.Poly(true, "0", -10, -60, 110, -60, 110, 60, -10, 60));
            new Autodesk.AutoCAD.ApplicationServices.Document(db).SetLispSymbol("NOM_LAY_PLANTIO", "PLANTIO");
            var d = Acad.Save(db, dir);
            // Answers 1, 40 and 10, then the hor and limit handles. NOM_LAY_PLANTIO names the
            // output layer PLANTIO.
            Acad.Run(dir, d, "k079", "1\n40\n10\n" + hor.Handle + "\n" + lim.Handle + "\n");
            var curves = Acad.All<Polyline>(Acad.Load(dir)).Where(p => p.Layer == "PLANTIO").ToArray();
            Assert.True(curves.Length >= 4, "curves: " + curves.Length);
            // Each curve's linetype scale equals the limit's handle read as a hexadecimal number.
            Assert.All(curves, c => Assert.Equal(Convert.ToInt64(lim.Handle.ToString(), 16), (long)c.LinetypeScale));
            // clipped to the limit
            Assert.All(curves, c => Assert.All(Enumerable.Range(0, c.NumberOfVertices), i => Assert.InRange(c.GetPoint2dAt(i).X, -10.001, 110.001)));
            // run again: the region's old curves are replaced, not added to
            Acad.Run(dir, d, "k079", "1\n40\n10\n" + hor.Handle + "\n" + lim.Handle + "\n");
            // The count matches the first run's, not double it.
            Assert.Equal(curves.Length, Acad.All<Polyline>(Acad.Load(dir)).Count(p => p.Layer == "PLANTIO"));
        }
    }
}
