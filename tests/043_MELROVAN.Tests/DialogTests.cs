/*
 * Run commands that open Windows Forms dialogs and check what they leave behind: surface styles,
 * tables, polylines, XData and files. A scenario name, passed as the last argument of Run, works
 * each dialog through its handlers. Tin builds the shared sloped surface and Fields a fixed set of
 * field outlines. Each test saves its drawing, runs and reloads. Lines such as DIALOG, ROWS, GROUP
 * and LAYERS are matched as printed, so the text checks hang on both the commands and the
 * scenarios.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Xunit;

namespace MELROVAN.Tests
{
    public class DialogTests
    {
        // a 100 x 100 surface rising 5 % to the east
        static ObjectId Tin(Database db, string name = "EG")
        {
            var s = new TinSurface { Name = name };
            var pts = new Point3dCollection();
            // A 6 by 6 grid at 0, 20, ... 100. x*y%7 is 0 to 6, so the bump on top of the rise is
            // 0 to 0.06.
            for (int x = 0; x <= 100; x += 20) for (int y = 0; y <= 100; y += 20) pts.Add(new Point3d(x, y, 100 + x * 0.05 + (x * y % 7) * 0.01));
            s.AddVertices(pts);
            // Added under the given name, EG by default; PickedOutline checks that EG is the only
            // surface left.
            return Acad.Add(db, s);
        }

        [Fact]
        public void ContourInterval_AGKALTDV_SetsTerrenoStyle()
        {
            var dir = Acad.Dir();
            var db = new Database();
            Tin(db);
            var d = Acad.Save(db, dir);
            // Answer 2 gives a minor interval of 2 and a major of 10 on the TERRENO style, which
            // the surface then uses.
            Acad.Run(dir, d, "AGKALTDV", "2\n");
            var back = Acad.Load(dir);
            var s = Acad.All<TinSurface>(back).Single();
            Assert.Equal("TERRENO", s.StyleName);
            var st = (Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle)s.StyleId.GetObject(OpenMode.ForRead);
            Assert.Equal(2, st.ContourStyle.MinorContourInterval);
            Assert.Equal(10, st.ContourStyle.MajorContourInterval);
        }

        [Fact]
        public void Watersheds_MyCommand_ShowsOnlyWatersheds()
        {
            var dir = Acad.Dir();
            var db = new Database();
            var h = Tin(db).Handle.ToString();
            var d = Acad.Save(db, dir);
            // The only answer is the surface handle. The surface keeps Standard, whose plan
            // display then shows watersheds and hides major contours.
            Acad.Run(dir, d, "MyCommand", h + "\n");
            var s = Acad.All<TinSurface>(Acad.Load(dir)).Single();
            Assert.Equal("Standard", s.StyleName);
            var st = (Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle)s.StyleId.GetObject(OpenMode.ForRead);
            Assert.True(st.GetDisplayStylePlan(Autodesk.Civil.DatabaseServices.Styles.SurfaceDisplayStyleType.Watersheds).Visible);
            Assert.False(st.GetDisplayStylePlan(Autodesk.Civil.DatabaseServices.Styles.SurfaceDisplayStyleType.MajorContour).Visible);
        }

        [Fact]
        public void DirectionOptimiser_k0771_NeedsCode_SweepsAndDrawsLines()
        {
            var dir = Acad.Dir();
            var db = new Database();
            var h = Tin(db).Handle.ToString();
            var d = Acad.Save(db, dir);
            // A wrong code under the form2 scenario prints no DIALOG line, so Form2 never opens.
            var refused = Acad.Run(dir, d, "k0771", "123\n", "form2");
            Assert.DoesNotContain("DIALOG", refused);
            // Code, then the surface handle: Form2 opens modally and its table has four rows.
            var output = Acad.Run(dir, d, "k0771", "phNSJC\n" + h + "\n", "form2");
            Assert.Contains("DIALOG Form2 (modal)", output);
            Assert.Contains("ROWS 4", output);
            var back = Acad.Load(dir);
            Assert.NotEmpty(Acad.All<Polyline>(back));
            // No PARTIAL surface stays behind when the whole surface is picked.
            Assert.DoesNotContain(Acad.All<TinSurface>(back), s => s.Name == "PARTIAL");
        }

        [Fact]
        public void DirectionOptimiser_CancelledPick_OpensNoDialog()
        {
            var dir = Acad.Dir();
            var db = new Database();
            Tin(db);
            var d = Acad.Save(db, dir);
            // An empty answer at the pick prompt cancels it, and the command stops before any
            // dialog.
            var output = Acad.Run(dir, d, "k0771", "phNSJC\n\n", "form2");
            Assert.DoesNotContain("DIALOG", output);
        }

        [Fact]
        public void DirectionOptimiser_OneSlopeThreshold_CountsAreaAbove()
        {
            var dir = Acad.Dir();
            var db = new Database();
            var h = Tin(db).Handle.ToString();
            var d = Acad.Save(db, dir);
            // The form2-one-range scenario sets a single slope threshold, so each ROW line has one
            // pair of up-to and above columns.
            var output = Acad.Run(dir, d, "k0771", "phNSJC\n" + h + "\n", "form2-one-range");
            // direction, total, mean, count, up to 3 %, above 3 %, ...: eastwards the surface rises 5 %
            var east = output.Split('\n').First(l => l.StartsWith("ROW 000.0")).Substring(4).Split('|');
            // After dropping the "ROW " prefix, index 5 is the above-3 % column. On a 5 % rise
            // eastwards it reads 100.00 for direction 000.0.
            Assert.Equal("100.00", east[5]);
        }

        [Fact]
        public void DirectionOptimiser_PickedOutline_MakesPartialSurface()
        {
            var dir = Acad.Dir();
            var db = new Database();
            Tin(db);
            // A square from 10 to 90 inside the 0 to 100 surface. Its handle is picked instead of
            // the surface's. AGKALTDV takes 1, and k0771 takes the code and this handle.
            var outline = Acad.Add(db, Acad.Poly(true, "0", 10, 10, 90, 10, 90, 90, 10, 90)).Handle.ToString();
            var d = Acad.Save(db, dir);
            // the PARTIAL surface takes the TERRENO style, which AGKALTDV makes
            var output = Acad.Run(dir, d, "AGKALTDV k0771", "1\nphNSJC\n" + outline + "\n", "form2");
            Assert.Contains("DIALOG Form2 (modal)", output);
            Assert.Contains("ROWS 4", output);
            var back = Acad.Load(dir);
            // the temporary PARTIAL surface is gone once the lines are drawn
            Assert.Equal(new[] { "EG" }, Acad.All<TinSurface>(back).Select(s => s.Name).ToArray());
            // More than one polyline means lines were drawn besides the outline that was already
            // there.
            Assert.True(Acad.All<Polyline>(back).Length > 1);
        }

        [Fact]
        public void DirectionOptimiser_TableGraphAndDefaults()
        {
            var dir = Acad.Dir();
            // The otm folder exists before the run so that default.otm has a place to go.
            Directory.CreateDirectory(Path.Combine(dir, "c:/teltano/agrocad/config/otm"));
            var db = new Database();
            var h = Tin(db).Handle.ToString();
            var d = Acad.Save(db, dir);
            // The two extra answers are placement points: the table lands at (200,0), and graph
            // polylines start at x 250 or more, near (300,0).
            Acad.Run(dir, d, "k0771", "phNSJC\n" + h + "\n200,0\n300,0\n", "form2-outputs");
            var back = Acad.Load(dir);
            var table = Acad.All<Table>(back).Single();
            Assert.Equal(new Point3d(200, 0, 0), table.Position);
            Assert.True(table.NumRows >= 6, "rows " + table.NumRows);
            Assert.NotEmpty(Acad.All<Polyline>(back).Where(p => p.GetPoint2dAt(0).X >= 250));
            Assert.StartsWith("5;", File.ReadAllText(Path.Combine(dir, "c:/teltano/agrocad/config/otm/default.otm")));
        }

        /// <summary>
        /// Three outlines go on TALHOES: two closed 10 by 10 squares and one open line at y 20. A
        /// closed triangle goes on OUTROS. ids keep this order, so tests index them 0 to 3.
        /// </summary>
        static Database Fields(out ObjectId[] ids)
        {
            var db = new Database();
            ids = new[]
            {
                Acad.Add(db, Acad.Poly(true, "TALHOES", 0, 0, 10, 0, 10, 10, 0, 10)),
                Acad.Add(db, Acad.Poly(true, "TALHOES", 20, 0, 30, 0, 30, 10, 20, 10)),
                Acad.Add(db, Acad.Poly(false, "TALHOES", 0, 20, 30, 20)),
                Acad.Add(db, Acad.Poly(true, "OUTROS", 50, 0, 60, 0, 60, 10)),
            };
            return db;
        }

        [Fact]
        public void Classification_k6145517164640_PutsLayerIntoGroup_ThenRemoves()
        {
            var dir = Acad.Dir();
            var db = Fields(out var ids);
            var d = Acad.Save(db, dir);
            // No typed answers: the class-layer scenario does all the work inside the modeless
            // CLASS dialog.
            var output = Acad.Run(dir, d, "k6145517164640", "", "class-layer");
            Assert.Contains("DIALOG CLASS (modeless)", output);
            Assert.Contains("LAYERS 0,TALHOES,OUTROS", output);
            // Group 1 holds the three TALHOES objects; the OUTROS triangle stays out of it.
            Assert.Contains("GROUP 1: 3|10|", output);
            var back = Acad.All<Polyline>(Acad.Load(dir));
            var talhoes = back.Where(p => p.Layer == "TALHOES").ToArray();
            Assert.All(talhoes, p => Assert.Equal("1", Acad.XString(p, "AGKGROUP")));
            // Type follows shape: the closed outline gets BEX and the open line ADA, with CLI1,
            // FAZ1, TAL1 and G1 filled in.
            Assert.Equal("CLI1#FAZ1#TAL1#G1#BEX", Acad.XString(talhoes.First(p => p.Closed), "AGKEXPORT"));
            Assert.Equal("CLI1#FAZ1#TAL1#G1#ADA", Acad.XString(talhoes.First(p => !p.Closed), "AGKEXPORT"));
            // the group's colour is the palette's second entry (ACI 2, yellow) given as RGB
            Assert.All(talhoes, p => Assert.Equal(new byte[] { 255, 255, 0 }, new[] { p.Color.Red, p.Color.Green, p.Color.Blue }));
            Assert.Null(Acad.XString(back.Single(p => p.Layer == "OUTROS"), "AGKGROUP"));

            // Rerunning on the same file sees the group saved by the first run. class-remove
            // prints GROUP 1 before its AFTER marker and none after, and every AGKEXPORT is
            // stripped.
            output = Acad.Run(dir, d, "k6145517164640", "", "class-remove");
            Assert.Contains("GROUP 1: 3|10|", output);
            Assert.DoesNotContain("GROUP 1", output.Substring(output.IndexOf("AFTER")));
            Assert.All(Acad.All<Polyline>(Acad.Load(dir)), p => Assert.Null(Acad.XString(p, "AGKEXPORT")));
        }

        [Fact]
        public void Classification_ThematicMapByType_InsertsLegendTable()
        {
            var dir = Acad.Dir();
            var db = Fields(out var ids);
            // Types are BEX, BEX and ADA; the OUTROS triangle gets no AGKEXPORT.
            var pls = ids.Select(i => (Polyline)i.GetObject(OpenMode.ForWrite)).ToArray();
            Acad.XData(db, pls[0], "AGKEXPORT", "C#F#T#G#BEX");
            Acad.XData(db, pls[1], "AGKEXPORT", "C#F#T#G#BEX");
            Acad.XData(db, pls[2], "AGKEXPORT", "C#F#T#G#ADA");
            var d = Acad.Save(db, dir);
            // The only typed answer, 5,5, is where the legend table is placed.
            var output = Acad.Run(dir, d, "k6145517164640", "5,5\n", "class-theme");
            Assert.Contains("LEGEND", output);
            var table = Acad.All<Table>(Acad.Load(dir)).Single();
            Assert.Equal(new Point3d(5, 5, 0), table.Position);
            var texts = Enumerable.Range(0, table.NumRows).SelectMany(r => Enumerable.Range(0, table.NumColumns).Select(c => table.Cells[r, c].TextString)).ToList();
            // TOTAIS with its trailing space must match a cell exactly.
            Assert.Contains("TOTAIS ", texts);
        }

        [Fact]
        public void Classification_SplitByLimits_MakesGroupsOfTwo()
        {
            var dir = Acad.Dir();
            var db = Fields(out var ids);
            var pls = ids.Select(i => (Polyline)i.GetObject(OpenMode.ForWrite)).ToArray();
            // Every outline, the OUTROS triangle included, is typed BEX, so all four can be
            // grouped.
            foreach (var p in pls) Acad.XData(db, p, "AGKEXPORT", "C#F#T#G#BEX");
            var d = Acad.Save(db, dir);
            var output = Acad.Run(dir, d, "k6145517164640", "ALL\n", "class-limits");
            var groups = Acad.All<Polyline>(Acad.Load(dir)).Select(p => Acad.XString(p, "AGKGROUP")).Where(g => g != null).GroupBy(g => g).ToArray();
            Assert.True(groups.Length >= 2, output);
            // Four outlines in groups of at most two make at least two groups; the output is shown
            // if that fails.
            Assert.All(groups, g => Assert.True(g.Count() <= 2));
        }
    
        [Fact]
        public void Classification_TypeFlag_OnPickedPoints()
        {
            var dir = Acad.Dir();
            var db = new Database();
            var pt = new DBPoint(new Point3d(1, 1, 0));
            Acad.Add(db, pt);
            Acad.XData(db, pt, "AGKEXPORT", "C#F#T#G#ADA");
            var d = Acad.Save(db, dir);
            Acad.Run(dir, d, "k6145517164640", pt.Handle + "\n", "class-type");
            var back = Acad.All<DBPoint>(Acad.Load(dir)).Single();
            // The class-type scenario turns the point's ADA into FLG and writes AGKDATA 0#0#FLAG.
            Assert.Equal("C#F#T#G#FLG", Acad.XString(back, "AGKEXPORT"));
            Assert.Equal("0#0#FLAG", Acad.XString(back, "AGKDATA"));
        }

        [Fact]
        public void Classification_LayersByPlot()
        {
            var dir = Acad.Dir();
            var db = Fields(out var ids);
            var p = (Polyline)ids[0].GetObject(OpenMode.ForWrite);
            Acad.XData(db, p, "AGKEXPORT", "C1#F1#T7#G1#BEX");
            // AGKDATA is set by assigning XData directly: group code 1001 names the application
            // and 1000 carries the string.
            p.XData = new ResultBuffer(new TypedValue(1001, "AGKDATA"), new TypedValue(1000, "0#0#0#LIMITE EXTERNO"));
            var d = Acad.Save(db, dir);
            var output = Acad.Run(dir, d, "k6145517164640", "", "class-rename-layer");
            Assert.Contains("MESSAGE", output);
            var back = Acad.All<Polyline>(Acad.Load(dir)).Single(x => x.Handle == p.Handle);
            // The outline moves to a layer whose name contains its plot code T7.
            Assert.Contains("T7", back.Layer);
        }

        [Fact]
        public void Classification_ClientFarmFilesAndLimits()
        {
            var dir = Acad.Dir();
            // A client file, CA#VELHO.txt, is in place before the run.
            File.WriteAllText(Path.Combine(dir, "c:/teltano/agrocad/config/cft/CA#VELHO.txt"), "");
            var d = Acad.Save(new Database(), dir);
            var output = Acad.Run(dir, d, "k6145517164640", "", "class-cft");
            var cft = Path.Combine(dir, "c:/teltano/agrocad/config/cft");
            // class-cft adds a client file and a farm file. Afterwards CA#VELHO.txt is gone and
            // CX#VELHO.txt exists.
            Assert.True(File.Exists(Path.Combine(cft, "CA#NOVO.txt")), output);
            Assert.True(File.Exists(Path.Combine(cft, "FA#NOVO#SEDE.txt")), output);
            Assert.True(File.Exists(Path.Combine(cft, "CX#VELHO.txt")), output);
            Assert.False(File.Exists(Path.Combine(cft, "CA#VELHO.txt")));
            // Limits go to a keys file on a separate config path, which must hold both KLA_06=1
            // and KLA_03=777.
            var keys = File.ReadAllText(Path.Combine(dir, "c:/Teltano/AGENGINE/config/AGE_KEYS.txt"));
            Assert.Contains("KLA_06=1", keys);
            Assert.Contains("KLA_03=777", keys);
        }

        [Fact]
        public void Classification_RecogniseGroupsByCft()
        {
            var dir = Acad.Dir();
            var db = Fields(out var ids);
            var pls = ids.Select(i => (Polyline)i.GetObject(OpenMode.ForWrite)).ToArray();
            Acad.XData(db, pls[0], "AGKEXPORT", "C1#F1#T1#G1#BEX");
            Acad.XData(db, pls[1], "AGKEXPORT", "C1#F1#T1#G1#BEX");
            Acad.XData(db, pls[2], "AGKEXPORT", "C2#F2#T2#G1#ADA");
            var d = Acad.Save(db, dir);
            // The two C1#F1#T1 outlines share one group and the C2#F2#T2 line gets another. The
            // OUTROS triangle has no AGKEXPORT and is not grouped.
            var output = Acad.Run(dir, d, "k6145517164640", "ALL\n", "class-recognise");
            var back = Acad.All<Polyline>(Acad.Load(dir));
            var g = back.Where(p => Acad.XString(p, "AGKGROUP") != null).ToDictionary(p => p.Handle, p => Acad.XString(p, "AGKGROUP"));
            Assert.Equal(3, g.Count);
            Assert.Equal(2, g.Values.Distinct().Count());
        }
    }
}
