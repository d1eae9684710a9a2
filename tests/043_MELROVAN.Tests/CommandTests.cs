/*
 * Drive plug-in commands end to end, with no dialogs involved. Each test builds a drawing in a
 * fresh directory and saves it. It then runs one or more commands with their typed answers, given
 * as one string with one answer per line. Afterwards it reloads the saved drawing, or reads the
 * files and console text the commands left. Checks go by results only: LISP symbols, XData,
 * colours, widths, vertex counts, report lines and printed messages.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Xunit;

namespace MELROVAN.Tests
{
    public class CommandTests
    {
        [Fact]
        public void HandleConversion_k876_k673_SetLispVariables()
        {
            var dir = Acad.Dir();
            var db = new Database();
            var d = Acad.Save(db, dir);
            // 300 goes to k876 and 1F4 to k673. 300 decimal is 0x12C, kept lowercase as "12c" in
            // HANTEMP, and 1F4 hex is 500, kept in HANDEC.
            var output = Acad.Run(dir, d, "k876 k673", "300\n1F4\n");
            // The echo shows the second command still got its turn after the first took its
            // answer.
            Assert.Contains("Command: k673", output);
            var back = Acad.Load(dir);
            // A document over the reloaded database reads back the LISP symbols saved with the
            // drawing.
            var doc = new Autodesk.AutoCAD.ApplicationServices.Document(back);
            Assert.Equal("12c", doc.GetLispSymbol("HANTEMP"));
            Assert.Equal(500L, Convert.ToInt64(doc.GetLispSymbol("HANDEC")));
        }

        [Fact]
        public void XData_SXD_Attaches_And_GXD_Prints()
        {
            var dir = Acad.Dir();
            var db = new Database();
            var pl = Acad.Poly(false, "0", 0, 0, 10, 0);
            var h = Acad.Add(db, pl).Handle.ToString();
            var d = Acad.Save(db, dir);
            // Both commands ask for the same polyline handle, so the handle is typed twice.
            var output = Acad.Run(dir, d, "SXD GXD", h + "\n" + h + "\n");
            var back = Acad.All<Polyline>(Acad.Load(dir)).Single();
            Assert.NotNull(back.GetXDataForApplication("TESTAPP"));
            // The output is cut at GXD's echo so that only what GXD printed is searched for the
            // application name.
            Assert.Contains("TESTAPP", output.Substring(output.IndexOf("Command: GXD")));
        }

        [Fact]
        public void ParallelismReport_k31911_WritesHandleStartLength()
        {
            var dir = Acad.Dir();
            var db = new Database();
            // Only this polyline is on the layer the command reports; the one on OTHER must not
            // appear.
            var a = Acad.Add(db, Acad.Poly(false, "AGROCAD PLL", 1, 2, 4, 6));
            Acad.Add(db, Acad.Poly(false, "OTHER", 0, 0, 100, 0));
            var d = Acad.Save(db, dir);
            Acad.Run(dir, d, "k31911", "rel.txt\n");
            var lines = File.ReadAllLines(Path.Combine(dir, "rel.txt"));
            Assert.Single(lines);
            // Fields are separated by semicolons: handle, start X, then length at index 3. (1,2)
            // to (4,6) is 3 across and 4 up, so the length is 5.
            var f = lines[0].Split(';');
            Assert.Equal(a.Handle.ToString(), f[0]);
            // Parsed with the current culture, so the decimal separator must match the one the
            // report is written with.
            Assert.Equal(1.0, double.Parse(f[1], CultureInfo.CurrentCulture));
            Assert.Equal(5.0, double.Parse(f[3], CultureInfo.CurrentCulture), 6);
        }

        [Fact]
        public void ColourByLength_k614609_ColoursAndAppendsReport()
        {
            var dir = Acad.Dir();
            var db = new Database();
            Acad.Add(db, Acad.Poly(false, "0", 0, 0, 5, 0));
            Acad.Add(db, Acad.Poly(false, "0", 0, 10, 50, 10));
            Acad.Add(db, Acad.Poly(false, "0", 0, 20, 500, 20));
            var d = Acad.Save(db, dir);
            // Answers are the name T1, the limits 0;10;100, the colours 1;3;5, then ALL. Lengths
            // 5, 50 and 500 fall one per class, giving colours 1, 3 and 5 in length order.
            Acad.Run(dir, d, "k614609", "T1\n0;10;100\n1;3;5\nALL\n");
            var pls = Acad.All<Polyline>(Acad.Load(dir)).OrderBy(p => p.Length).ToArray();
            Assert.Equal(new[] { 1, 3, 5 }, pls.Select(p => (int)p.ColorIndex).ToArray());
            // Every coloured polyline also gets a constant width of 0.5.
            Assert.All(pls, p => Assert.Equal(0.5, p.ConstantWidth));
            var rep = File.ReadAllLines(Path.Combine(dir, "c:/teltano/agrocad/data/CMP_REPORT.TXT"));
            // The report is appended to, so only its last line belongs to this run; it must begin
            // with T1 and 3.
            Assert.StartsWith("T1;3;", rep.Last());
        }

        [Fact]
        public void SplitByVertexCount_dvpdnt_KeepsLayerAndXData()
        {
            var dir = Acad.Dir();
            var db = new Database();
            // Ten vertices zigzag, with x stepping by 10 and y alternating 0 and 5. That gives
            // nine segments, and no two neighbouring segments are collinear.
            var xy = Enumerable.Range(0, 10).SelectMany(i => new double[] { i * 10, (i % 2) * 5 }).ToArray();
            var pl = Acad.Poly(false, "CURVAS", xy);
            Acad.Add(db, pl);
            Acad.XData(db, pl, "AGKEXPORT", "C1#F1#T1#G1#ADA");
            // NRVERT in the drawing caps each piece at 4 vertices, which is 3 segments, so nine
            // segments need at least three pieces.
            new Autodesk.AutoCAD.ApplicationServices.Document(db).SetLispSymbol("NRVERT", 4);
            var d = Acad.Save(db, dir);
            Acad.Run(dir, d, "dvpdnt", "ALL\n");
            var pieces = Acad.All<Polyline>(Acad.Load(dir));
            Assert.True(pieces.Length >= 3, "pieces: " + pieces.Length);
            Assert.All(pieces, p => Assert.True(p.NumberOfVertices <= 4));
            Assert.All(pieces, p => Assert.Equal("CURVAS", p.Layer));
            Assert.All(pieces, p => Assert.Equal("C1#F1#T1#G1#ADA", Acad.XString(p, "AGKEXPORT")));
            // The source handle is gone: the original polyline is erased, not trimmed into the
            // first piece.
            Assert.DoesNotContain(pieces, p => p.Handle == pl.Handle);
        }

        [Fact]
        public void SplitByVertexCount_dvpdnt_ClosedKeepsClosingSegment()
        {
            var dir = Acad.Dir();
            var db = new Database();
            // A closed square, 10 to a side, split with NRVERT 3.
            Acad.Add(db, Acad.Poly(true, "0", 0, 0, 10, 0, 10, 10, 0, 10));
            new Autodesk.AutoCAD.ApplicationServices.Document(db).SetLispSymbol("NRVERT", 3);
            var d = Acad.Save(db, dir);
            Acad.Run(dir, d, "dvpdnt", "ALL\n");
            var pieces = Acad.All<Polyline>(Acad.Load(dir));
            // the four sides of the square, the closing side (0,10)-(0,0) included
            Assert.Equal(40.0, pieces.Sum(p => p.Length), 6);
        }

        [Fact]
        public void CoordinateSystemList_csysl_WritesBothFiles()
        {
            var dir = Acad.Dir();
            var d = Acad.Save(new Database(), dir);
            Acad.Run(dir, d, "csysl", "");
            var dat = File.ReadAllText(Path.Combine(dir, "c:/teltano/agrocad/data/DATUMS.txt"));
            var cs = File.ReadAllText(Path.Combine(dir, "c:/teltano/agrocad/data/COORDINATE SYSTEMS.txt"));
            Assert.Contains("EPSG CODE: 6674", dat);
            Assert.Contains("Coordinate System Name : SIRGAS2000.UTM-23S", cs);
            Assert.Contains("Datum: SIRGAS2000", cs);
        }

        [Fact]
        public void JoinPoints_k116_NeedsAccessCode_ThenMakesPolylines()
        {
            var dir = Acad.Dir();
            var db = new Database();
            var hs = new[] { 0.0, 1, 2, 10, 11, 12 }.Select(x => Acad.Add(db, new DBPoint(new Point3d(x, 0, x))).Handle.ToString()).ToArray();
            var d = Acad.Save(db, dir);
            // A wrong access code ends the command before anything is drawn, as the empty polyline
            // list below shows.
            Acad.Run(dir, d, "k116", "wrong\n");
            Assert.Empty(Acad.All<Polyline>(Acad.Load(dir)));
            // With the accepted code the answers are the point handles, the gap 1.5 and 2D. Points
            // 1 apart chain, and the jump from 2 to 10 exceeds 1.5 and splits the runs.
            Acad.Run(dir, d, "k116", "phNSJC\n" + string.Join(" ", hs) + "\n1.5\n2D\n");
            var pls = Acad.All<Polyline>(Acad.Load(dir));
            Assert.Equal(2, pls.Length);
            // a run is drawn once a gap ends it, and the last run at the end
            Assert.Equal(new[] { 3, 3 }, pls.Select(p => p.NumberOfVertices).OrderBy(n => n).ToArray());
            // The same answers with 3D give 3D polylines instead; the points' z equals x.
            Acad.Run(dir, d, "k116", "phNSJC\n" + string.Join(" ", hs) + "\n1.5\n3D\n");
            Assert.Equal(2, Acad.All<Polyline3d>(Acad.Load(dir)).Length);
        }

        [Fact]
        public void JoinPoints_k116_DrawsLastRunOfTwoPoints()
        {
            var dir = Acad.Dir();
            var db = new Database();
            var hs = new[] { 0.0, 1, 2, 10, 11 }.Select(x => Acad.Add(db, new DBPoint(new Point3d(x, 0, 0))).Handle.ToString()).ToArray();
            var d = Acad.Save(db, dir);
            // x runs 0, 1, 2, then 10, 11: the closing run of only two points is still drawn,
            // giving vertex counts 2 and 3.
            Acad.Run(dir, d, "k116", "phNSJC\n" + string.Join(" ", hs) + "\n1.5\n2D\n");
            var pls = Acad.All<Polyline>(Acad.Load(dir));
            Assert.Equal(new[] { 2, 3 }, pls.Select(p => p.NumberOfVertices).OrderBy(n => n).ToArray());
        }

        [Fact]
        public void SelectByPolyline_CountsCrossedObjects()
        {
            var dir = Acad.Dir();
            var db = new Database();
            // The closed square from 0 to 10 is the selecting outline; its handle is the only
            // answer.
            var sel = Acad.Add(db, Acad.Poly(true, "0", 0, 0, 10, 0, 10, 10, 0, 10)).Handle.ToString();
            Acad.Add(db, new DBPoint(new Point3d(5, 5, 0)));
            Acad.Add(db, new DBPoint(new Point3d(50, 50, 0)));
            Acad.Add(db, Acad.Poly(false, "0", -5, 5, 5, 5));
            var d = Acad.Save(db, dir);
            var output = Acad.Run(dir, d, "SelectByPolyline", sel + "\n");
            // Three of the four entities count: the square itself, the point at (5,5) inside it,
            // and the line from (-5,5) crossing its left side. (50,50) lies outside.
            Assert.Contains("Number of selected objects = 3", output);
        }

        [Fact]
        public void ShowOperation_CDAT_ShowsFirstAttribute()
        {
            var dir = Acad.Dir();
            // The operation file holds one spatial entry with one attribute, and the transfer file
            // names that file's full path.
            File.WriteAllText(Path.Combine(dir, "op.json"), "{\"SpatiaData\":[{\"atts\":[{\"key\":\"Yield\",\"value\":\"12.5\",\"unit\":\"t/ha\"}]}]}");
            File.WriteAllText(Path.Combine(dir, "c:/teltano/agrocad/data/ltransfer.txt"), Path.Combine(dir, "op.json"));
            var d = Acad.Save(new Database(), dir);
            var output = Acad.Run(dir, d, "CDAT", "");
            // CDAT reports through a message box, which the test driver prints with a MESSAGE
            // prefix.
            Assert.Contains("MESSAGE", output);
            Assert.Contains("Yield", output);
        }
    }
}
