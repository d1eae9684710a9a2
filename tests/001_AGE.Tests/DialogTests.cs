/*
 * Runs each AGE command end to end in a child Mono process. Dir builds a fresh temporary folder
 * whose c: subfolder holds the folders the plug-in uses. Run starts the test executable there,
 * passing the plug-in, the drawing and the command, with ACAD_SCENARIO naming what Driver does
 * with the dialog, and returns everything the child printed. The tests then assert on that text
 * and on files the child left in the folder, such as the key file Keys reads. Every test calls
 * Dir, so no two tests share a folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Xunit;

namespace AGE.Tests
{
    // Each AGE dialog started by its host command in the stand-in host, worked through its handlers; the answer the
    // command keeps (AGENGINE._xxxRet) is printed, settings land in the AGE key file.
    public class DialogTests
    {
        static string Dir()
        {
            // A GUID in N format (32 hex digits, no dashes) makes the folder name unique, so
            // concurrent tests and earlier runs never meet in one folder.
            string d = Path.Combine(Path.GetTempPath(), "age-" + Guid.NewGuid().ToString("N"));
            // On Unix a path such as "c:/Norvale" is not rooted, so Combine places these trees
            // inside d under a subfolder literally named c:. Norvale and norvale are two different
            // folders on a case-sensitive disk.
            Directory.CreateDirectory(Path.Combine(d, "c:/Norvale/AGENGINE/IMAGES"));
            Directory.CreateDirectory(Path.Combine(d, "c:/norvale/agengine/config/lin"));
            Directory.CreateDirectory(Path.Combine(d, "c:/teltano/agengine/data"));
            // An 8 by 8 bitmap is saved three times, so LINES-G.png, LINES-GC.png and LINES-C.png
            // all exist in IMAGES before the command runs.
            using (var b = new System.Drawing.Bitmap(8, 8))
                foreach (var n in new[] { "G", "GC", "C" }) b.Save(Path.Combine(d, "c:/Norvale/AGENGINE/IMAGES/LINES-" + n + ".png"), System.Drawing.Imaging.ImageFormat.Png);
            // paths are written "C:\..." and "c:\..."; letter case is kept under Mono, so C: is the same folder
            using (var ln = Process.Start(new ProcessStartInfo("ln", "-s c: C:") { WorkingDirectory = d, UseShellExecute = false })) ln.WaitForExit();
            // ln is waited for above, so the C: link already exists when a test creates C:/Teltano
            // through it.
            return d;
        }

        static string Run(string dir, string drawing, string command, string scenario)
        {
            // The test assembly is itself an executable whose entry point is Driver.Main; the
            // plug-in path, drawing and command arrive there in that order and are handed
            // unchanged to AcadHost.Main.
            var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "001_AGE.Tests.exe");
            var plugin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AGE.dll");
            var start = new ProcessStartInfo("mono", "\"" + exe + "\" \"" + plugin + "\" " + drawing + " " + command)
            { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true };
            // MONO_IOMAP=all turns on Mono's file name mapping (letter case and backslashes among
            // it) in the child only. ACAD_SCENARIO is read by Driver.Main to pick the dialog
            // script.
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            start.EnvironmentVariables["ACAD_SCENARIO"] = scenario;
            using (var p = Process.Start(start))
            {
                // Stdin is closed at once, so anything in the child that reads input gets end of
                // stream instead of waiting.
                p.StandardInput.Close();
                // Both pipes are drained asynchronously before the wait. Reading them one after
                // the other could stall the child once the unread pipe's buffer fills.
                var err = p.StandardError.ReadToEndAsync();
                var outTask = p.StandardOutput.ReadToEndAsync();
                // After 240000 ms (four minutes) the child is killed and waited for. The kill
                // closes its stdout, so outTask can complete, and its text becomes the
                // TimeoutException message.
                if (!p.WaitForExit(240000)) { p.Kill(); p.WaitForExit(); throw new TimeoutException(outTask.Result); }
                string output = outTask.Result;
                // The text is echoed so a failing run shows it; all of stdout comes before all of
                // stderr rather than in the order the lines were written.
                Console.WriteLine(output + err.Result);
                return output + err.Result;
            }
        }

        /// <summary>
        /// Read through the C: link and the capitalised Teltano folder, which each test that reads
        /// keys creates before Run; Dir itself makes only a lowercase teltano.
        /// </summary>
        static string Keys(string dir) => File.ReadAllText(Path.Combine(dir, "C:/Teltano/AGENGINE/config/AGE_KEYS.txt"));

        [Fact]
        public void Furrows_AGEFURROWS_GuidesAndCropRows()
        {
            var dir = Dir();
            Directory.CreateDirectory(Path.Combine(dir, "C:/Teltano"));
            // The furrows script sets nrEspCurvas to 6 and nrLinhas to 4, prints the crop spacing
            // the dialog already shows (1.5) and clicks two handlers. The same 6, 4 and 1.5 are
            // expected in the answer, in the key file with four decimals and at the start of
            // default.lin.
            var output = Run(dir, "d.dwj", "AGEFURROWS", "furrows");
            Assert.Contains("DIALOG FURROWS", output);
            Assert.Contains("CROPSPC 1.5", output);
            Assert.Contains("FURROWS RETURN=1 FurrowsSpc=6 CropQtdLin=4 CropSpc=1.5 CropIncluded=True", output);
            Assert.Contains("FUR_02=6.0000", Keys(dir));
            Assert.StartsWith("0;1;0;6.0000;4;1.5000;", File.ReadAllText(Path.Combine(dir, "c:/norvale/agengine/config/lin/default.lin")));
        }

        [Fact]
        public void Furrows_HeadlandInside_Return3()
        {
            var dir = Dir();
            Directory.CreateDirectory(Path.Combine(dir, "C:/Teltano"));
            // furrows-headland picks rbG, sets nrPassadas to 3 and clicks button4_Click; the
            // answer must carry RETURN=3 and that 3 as HeadLandsQtdLin.
            var output = Run(dir, "d.dwj", "AGEFURROWS", "furrows-headland");
            Assert.Contains("FURROWS RETURN=3", output);
            Assert.Contains("HeadLandsQtdLin=3", output);
        }

        [Fact]
        public void SamplingGrid_AGEGRID_SideAndArea()
        {
            var dir = Dir();
            Directory.CreateDirectory(Path.Combine(dir, "C:/Teltano"));
            // grid sets nrD to 200, prints the area box nrA, picks rbAmbos and draws. A=4 in the
            // answer must match the printed AREA, and the side must appear in the key file with
            // two decimals.
            var output = Run(dir, "d.dwj", "AGEGRID", "grid");
            Assert.Contains("AREA 4", output);
            Assert.Contains("GRID RETURN=1 D=200 A=4 OQDES=2", output);
            Assert.Contains("GRD_01=200.00", Keys(dir));
        }

        [Fact]
        public void CoordinateGrid_AGEMAPGRID_Spacings()
        {
            var dir = Dir();
            // No C:/Teltano is made here; only the printed answer is checked, built from the
            // driver's 250, 500 and 4.
            var output = Run(dir, "d.dwj", "AGEMAPGRID", "mapgrid");
            Assert.Contains("MAPGRID RETURN=1 DX=250 DY=500 HT=4", output);
        }

        [Fact]
        public void Legend_AGELEGENDA_ClassesOfTheDrawing()
        {
            var dir = Dir();
            // The drawing is built in memory. AGKEXPORT is registered first, because extended data
            // may name only a registered application. Three open three-vertex polylines of colour
            // 3 at x 0, 20 and 40 carry the class strings; BEX twice and ADA once give the two
            // classes expected.
            var db = new Database();
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var rat = (RegAppTable)tr.GetObject(db.RegAppTableId, OpenMode.ForWrite);
                rat.Add(new RegAppTableRecord { Name = "AGKEXPORT" });
                var ms = (BlockTableRecord)tr.GetObject(((BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead))[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                foreach (var (type, x) in new[] { ("BEX", 0), ("BEX", 20), ("ADA", 40) })
                {
                    var p = new Polyline();
                    p.AddVertexAt(0, new Point2d(x, 0), 0, 0, 0); p.AddVertexAt(1, new Point2d(x + 10, 0), 0, 0, 0); p.AddVertexAt(2, new Point2d(x + 10, 10), 0, 0, 0);
                    p.ColorIndex = 3;
                    ms.AppendEntity(p);
                    // Group 1001 names the application and 1000 holds the string; only the text
                    // after the last # differs between polylines.
                    p.XData = new ResultBuffer(new TypedValue(1001, "AGKEXPORT"), new TypedValue(1000, "C#F#T#G#" + type));
                }
                tr.Commit();
            }
            // Saved as d.dwj in the test folder, the drawing name Run passes to the host.
            db.SaveAs(Path.Combine(dir, "d.dwj"), DwgVersion.Current);
            var output = Run(dir, "d.dwj", "AGELEGENDA", "legenda");
            Assert.Contains("DIALOG LEGENDA", output);
            Assert.Contains("LEGENDA RETURN=1 classes=2", output);
            // The legend image must exist after btnInserir_Click. output is the failure message,
            // so the child's log shows when it is missing.
            Assert.True(File.Exists(Path.Combine(dir, "c:/teltano/agengine/data/legend.png")), output);
        }

        [Fact]
        public void Legend_ClassesOfDifferentLineCounts_ColourAndImageFitEach()
        {
            var dir = Dir();
            var db = new Database();
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var rat = (RegAppTable)tr.GetObject(db.RegAppTableId, OpenMode.ForWrite);
                rat.Add(new RegAppTableRecord { Name = "AGKEXPORT" });
                var ms = (BlockTableRecord)tr.GetObject(((BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead))[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                // Class "A" takes one description line, the next class six.
                foreach (var (type, x) in new[] { ("A", 0), ("B|C|D|E|F|G", 20) })
                {
                    var p = new Polyline();
                    p.AddVertexAt(0, new Point2d(x, 0), 0, 0, 0); p.AddVertexAt(1, new Point2d(x + 10, 0), 0, 0, 0); p.AddVertexAt(2, new Point2d(x + 10, 10), 0, 0, 0);
                    p.ColorIndex = 5;
                    ms.AppendEntity(p);
                    p.XData = new ResultBuffer(new TypedValue(1001, "AGKEXPORT"), new TypedValue(1000, "C#F#T#G#" + type));
                }
                tr.Commit();
            }
            db.SaveAs(Path.Combine(dir, "d.dwj"), DwgVersion.Current);
            var output = Run(dir, "d.dwj", "AGELEGENDA", "legenda");
            Assert.Contains("LEGENDA RETURN=1 classes=2", output);
            // ROW lines are those Driver prints for the legend list, one per item, with subitems
            // joined by |.
            var rows = output.Split('\n').Where(l => l.StartsWith("ROW ")).ToList();
            // The colour sits on each class's first row only.
            Assert.Equal(new[] { "A", "B" }, rows.Where(l => l.Contains(" COLOR ")).Select(l => l.Split('|')[1]));
            // The last line of the second class (drawn at y 390 to 420) is inside the saved image.
            using (var png = new System.Drawing.Bitmap(Path.Combine(dir, "c:/teltano/agengine/data/legend.png")))
            {
                // Range(200, 100) covers x 200 to 299 and Range(390, 30) covers y 390 to 419. At
                // least one pixel there must have red below 128, so something dark was drawn where
                // the second class's last line belongs.
                Assert.True(png.Height >= 420, "height " + png.Height);
                Assert.Contains(Enumerable.Range(200, 100).SelectMany(px => Enumerable.Range(390, 30).Select(py => png.GetPixel(px, py))), c => c.R < 128);
            }
        }

        [Fact]
        public void LinkNotice_AGECOPYCLIP_Shows()
        {
            var dir = Dir();
            // With the empty scenario, Driver closes any dialog untouched.
            var output = Run(dir, "d.dwj", "AGECOPYCLIP", "");
            // The save line must directly follow the command echo, so no DIALOG or MESSAGE line
            // from Driver may fall between them.
            Assert.Contains("Command: AGECOPYCLIP" + Environment.NewLine + "Saved d.dwj", output);
        }
    }
}
