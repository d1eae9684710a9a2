/*
 * Tests the card import dialog against data built on disk in each test. WriteTaskData writes an
 * ISO 11783 TASKDATA set; other tests pass it through ADAPT plug-ins to make display-card and
 * .2020 files, or write a zipped shapefile or a work register text file. Each test opens the
 * dialog with the Harness helpers, chooses a source key and folder, ticks tree nodes and checks
 * the returned featuresets and attributes, the files written or the message boxes shown.
 * Collection("dialog") places these tests in one xUnit collection, so they run one after another,
 * not in parallel.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Windows.Forms;
using AgGateway.ADAPT.PluginManager;
using Teltano.GeoAPI;
using Teltano.Shapefile;
using Xunit;

namespace GarraTix.Tests
{
    [Collection("dialog")]
    public class CardTests : Harness
    {
        /// <summary>
        /// Invariant culture keeps a point as the decimal separator in the XML and text files,
        /// whatever the machine's culture.
        /// </summary>
        static readonly CultureInfo inv = CultureInfo.InvariantCulture;

        /// <summary>An ISO 11783 TASKDATA folder: one field with boundary, AB line and curve, and a 20-record harvest log.</summary>
        internal static string WriteTaskData(string folder)
        {
            Directory.CreateDirectory(folder);
            // Pnt takes longitude first but writes latitude to C and longitude to D, the
            // north-then-east order of ISO 11783 points.
            string Pnt(double lon, double lat, string type = "2") => $"<PNT A=\"{type}\" C=\"{lat.ToString(inv)}\" D=\"{lon.ToString(inv)}\"/>";
            // Ring closes the square by repeating its first corner. (-47.01, -22.01, 0.01) gives
            // five points spanning -47.01 to -47.00 east and -22.01 to -22.00 north, the five the
            // boundary test expects.
            string Ring(double x, double y, double s) => Pnt(x, y) + Pnt(x + s, y) + Pnt(x + s, y + s) + Pnt(x, y + s) + Pnt(x, y);
            // One customer, farm and field. The field holds the boundary, a two-point pattern of
            // type 1 and an eight-point pattern of type 3, which the tests expect as the AB line
            // and the curve. The curve's north offset grows with i², from 0 to 0.00049, so it
            // bends. The task links the field to log TLG00001.
            File.WriteAllText(Path.Combine(folder, "TASKDATA.XML"),
                "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" +
                "<ISO11783_TaskData VersionMajor=\"4\" VersionMinor=\"2\" ManagementSoftwareManufacturer=\"Test\" DataTransferOrigin=\"2\">" +
                "<CTR A=\"CTR1\" B=\"Cliente X\"/><FRM A=\"FRM1\" B=\"Fazenda Y\" I=\"CTR1\"/>" +
                "<PFD A=\"PFD1\" C=\"Talhao Z\" D=\"1000000\" E=\"CTR1\" F=\"FRM1\">" +
                "<PLN A=\"1\" B=\"Contorno\"><LSG A=\"1\">" + Ring(-47.01, -22.01, 0.01) + "</LSG></PLN>" +
                "<GGP A=\"GGP1\" B=\"Linha AB\"><GPN A=\"GPN1\" B=\"Linha AB\" C=\"1\"><LSG A=\"5\">" + Pnt(-47.01, -22.01, "6") + Pnt(-47.0, -22.01, "7") + "</LSG></GPN></GGP>" +
                "<GGP A=\"GGP2\" B=\"Curva\"><GPN A=\"GPN2\" B=\"Curva\" C=\"3\"><LSG A=\"5\">" + string.Concat(Enumerable.Range(0, 8).Select(i => Pnt(-47.01 + i * 0.001, -22.009 + i * i * 0.00001, "9"))) + "</LSG></GPN></GGP>" +
                "</PFD>" +
                "<DVC A=\"DVC1\" B=\"Colhedora 1\" D=\"A00084000C000000\" E=\"SN01\"><DET A=\"DET1\" C=\"1\" D=\"Colhedora 1\"/></DVC>" +
                "<TSK A=\"TSK1\" B=\"Colheita\" C=\"CTR1\" D=\"FRM1\" E=\"PFD1\" G=\"4\"><TLG A=\"TLG00001\"/></TSK>" +
                "</ISO11783_TaskData>");
            // The header leaves its time and position values empty, so each binary record carries
            // them. It lists three DLVs, whose order fixes the index bytes 0, 1 and 2 written in
            // each record.
            File.WriteAllText(Path.Combine(folder, "TLG00001.XML"),
                "<TIM A=\"\" D=\"4\"><PTN A=\"\" B=\"\" C=\"\"/>" +
                "<DLV A=\"0054\" B=\"\" C=\"DET1\"/><DLV A=\"0043\" B=\"\" C=\"DET1\"/><DLV A=\"0397\" B=\"\" C=\"DET1\"/></TIM>");
            // Each of the 20 records is written in header order: time of day in ms, day count from
            // the epoch in the code, latitude and longitude in 1e-7 degrees, height in mm, then
            // the DLV count and index-value pairs. BinaryWriter writes little-endian.
            using (var w = new BinaryWriter(File.Create(Path.Combine(folder, "TLG00001.BIN"))))
            {
                for (int i = 0; i < 20; i++)
                {
                    w.Write((uint)(36000000 + i * 1000));                        // 10:00:00 + i s
                    w.Write((ushort)(new DateTime(2024, 5, 10) - new DateTime(1980, 1, 1)).TotalDays);
                    // -22.005 north and -47.008 east lie inside the boundary ring. At 22° south,
                    // 0.00005° of longitude is about 5.2 m.
                    w.Write((int)Math.Round(-22.005 * 1e7));                     // north
                    w.Write((int)Math.Round((-47.008 + i * 0.00005) * 1e7));     // east, about 5 m a second
                    // 600000 mm is the 600 m that the first test expects as Z.
                    w.Write(600000);                                             // up, mm
                    w.Write((byte)3);                                            // DLVs in the record
                    // The first yield, 800000 mg/m², is 8000 kg/ha (× 10000 m²/ha, ÷ 1000000
                    // mg/kg), the YieldMassPerArea the first test expects.
                    w.Write((byte)0); w.Write(800000 + i * 1000);                // yield, mg/m²
                    w.Write((byte)1); w.Write(9000);                             // working width, mm
                    w.Write((byte)2); w.Write(5000);                             // speed, mm/s
                }
            }
            return folder;
        }

        /// <summary>
        /// Finds the field node at level 2, under customer and farm; Single fails if Talhao Z is
        /// missing or repeated.
        /// </summary>
        static TreeNode Field(IMPORT f) => All(Tree(f).Nodes).Single(n => n.Level == 2 && n.Text == "Talhao Z");

        [Fact]
        public void TaskDataIsReadThroughTheAdaptPlugin()
        {
            var f = Open();
            Choose(f, "ISOXML", WriteTaskData(Path.Combine(work, "card", "TASKDATA")));
            // Top-level nodes are customers and their children farms, named from CTR and FRM.
            Assert.Equal("Cliente X", Tree(f).Nodes[0].Text);
            Assert.Equal("Fazenda Y", Tree(f).Nodes[0].Nodes[0].Text);
            var items = Tick(f);
            var texts = Field(f).Nodes.Cast<TreeNode>().Select(n => n.Text).ToList();
            Assert.Contains("@Adapt_obj_Boundary", texts);
            Assert.Contains("(AbLine) Linha AB", texts);
            Assert.Contains("(AbCurve) Curva", texts);
            // The harvest node's text ends with its point count, 20 from the 20 binary records.
            Assert.Contains(texts, t => t.StartsWith("(@Adapt_obj_Harvesting) Colheita") && t.EndsWith("(20 pts)"));
            var ret = Ok(f);
            Assert.Equal(1, ret.RETURN);
            // Four featuresets are expected: the boundary, both guidance lines and the log.
            Assert.Equal(4, ret.Featuresets.Count);
            var boundary = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Polygon);
            Teltano.GeoAPI.Polygon pg = boundary.Features[0];
            Assert.Equal(5, pg.OuterRing.Count);
            Assert.Equal("Talhao Z", Att(pg, "FIELD"));
            var lines = ret.Featuresets.Where(fs => fs.GeometryType == GeometryType.Line).ToList();
            Assert.Contains(lines, l => ((Teltano.GeoAPI.Line)l.Features[0]).Points.Count == 2);
            Assert.Contains(lines, l => ((Teltano.GeoAPI.Line)l.Features[0]).Points.Count == 8);
            var log = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Point);
            Assert.Equal(20, log.Features.Count);
            // 32723 is WGS 84 UTM zone 23 south: floor((-47.008 + 180) / 6) + 1 = 23, and latitude
            // -22.005 lies south of the equator.
            Assert.Equal(32723, log.EPSG);
            Assert.Equal("Cliente X", Att(log.Features[0], "CLIENT"));
            Assert.Equal(8000.0, Att(log.Features[0], "YieldMassPerArea"));
            // Elevation fill from the first attribute named like an elevation is not needed: Z comes from the log.
            Assert.Equal(600.0, ((Teltano.GeoAPI.Point)log.Features[0]).point.Z);
        }

        [Fact]
        public void ConvertToShpWritesTheDataFolder()
        {
            var f = Open();
            Choose(f, "ISOXML", WriteTaskData(Path.Combine(work, "card", "TASKDATA")));
            // Only the boundary and AB line nodes are ticked, so exactly two shapefiles are
            // expected.
            Tick(f, n => n.Text.StartsWith("@Adapt_obj_Boundary") || n.Text.StartsWith("(AbLine)"));
            // The convert handler is called directly with no sender; DoEvents lets anything it
            // posted run before the Data folder is listed.
            Call(f, "btnConvert_Click", null, EventArgs.Empty);
            Application.DoEvents();
            var shps = Directory.GetFiles(Path.Combine(work, "Data"), "*.shp").Select(Path.GetFileName).OrderBy(n => n).ToList();
            Assert.Equal(2, shps.Count);
            // File names are the node text followed by [customer]-[farm]-[field].
            Assert.Contains(shps, n => n.StartsWith("(AbLine) Linha AB_[Cliente X]-[Fazenda Y]-[Talhao Z]"));
            var boundary = Reader.ReadSHPNoAutoFix(Path.Combine(work, "Data", shps.Single(n => n.StartsWith("@Adapt_obj_Boundary"))), true, false, 4326, 4326);
            Teltano.GeoAPI.Polygon pg = boundary.Features[0];
            // The ring's west edge, -47.01, must come back to six decimal places.
            Assert.Equal(-47.01, pg.OuterRing.Min(p => p.X), 6);
            // Converting returns nothing: the dialog stays open.
            Assert.Equal(0, f._importRet.RETURN);
            Assert.Contains(boxes, b => b.Contains("@Adapt_SUCESSO"));
        }

        [Fact]
        public void DisplayCardIsReadThroughItsPlugin()
        {
            // A GS3_2630 card with one profile, written by the display plug-in from the TASKDATA model.
            var factory = new PluginFactory(Path.Combine(work, "DLLs", "Plugins"));
            // The imported model's catalog description is set before export; the profile tests
            // choose profiles by that text. The export goes into work/usb, whose subfolder is then
            // chosen.
            var model = factory.GetPlugin("ISOv4Plugin").Import(WriteTaskData(Path.Combine(work, "iso", "TASKDATA"))).First();
            model.Catalog.Description = "Operador 1";
            factory.GetPlugin("GS3_2630").Export(model, Path.Combine(work, "usb"));
            var f = Open();
            Choose(f, "RALLARIA", Path.Combine(work, "usb", "GS3_2630"));
            Tick(f, n => n.Text.StartsWith("(AbCurve)") || n.Text.StartsWith("@Adapt_obj_Boundary"));
            var ret = Ok(f);
            // Two ticked nodes give two featuresets. The curve keeps all 8 points and the farm
            // name from the TASKDATA.
            Assert.Equal(2, ret.Featuresets.Count);
            var curve = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Line);
            Assert.Equal(8, ((Teltano.GeoAPI.Line)curve.Features[0]).Points.Count);
            Assert.Equal("Fazenda Y", Att(curve.Features[0], "FARM"));
        }

        [Fact]
        public void VelbevoZipIsUnzippedReadAndNamed()
        {
            string pack = Path.Combine(work, "pack");
            Directory.CreateDirectory(pack);
            // A one-polygon boundary in EPSG 4326 is saved beside an ini whose NAME holds field,
            // farm and customer separated by dashes. Both are zipped under that base name into the
            // folder chosen.
            var poly = new Featureset(GeometryType.Polygon) { EPSG = 4326 };
            poly.AddFeature(new Teltano.GeoAPI.Polygon { OuterRing = Square(-47.01, -22.01, 0.01) });
            Assert.True(Writer.SaveAsSHP(poly, Path.Combine(pack, "BOUNDARY.shp"), 4326));
            File.WriteAllText(Path.Combine(pack, "NORTE-Boa_vista-Silva.ini"), "[General]\nNAME=NORTE-Boa vista-Silva\nUUID=1\n");
            string usb = Path.Combine(work, "velbevo");
            Directory.CreateDirectory(usb);
            ZipFile.CreateFromDirectory(pack, Path.Combine(usb, "NORTE-Boa_vista-Silva.zip"));
            var f = Open();
            Choose(f, "VELBEVO", usb);
            // BOUNDARY.shp listed under SHAPEFILES shows the zip was unpacked on Choose.
            Assert.Contains(Tree(f).Nodes["SHAPEFILES"].Nodes.Cast<TreeNode>(), n => n.Text.EndsWith("BOUNDARY.shp"));
            Tick(f);
            var ret = Ok(f);
            var fs = Assert.Single(ret.Featuresets);
            // NORTE-Boa vista-Silva comes back as FIELD, FARM and CLIENT in that order, the farm
            // keeping its space as in NAME.
            Assert.Equal("Silva", Att(fs.Features[0], "CLIENT"));
            Assert.Equal("Boa vista", Att(fs.Features[0], "FARM"));
            Assert.Equal("NORTE", Att(fs.Features[0], "FIELD"));
        }

        [Fact]
        public void VerionWorkRegisterIsReadAsPoints()
        {
            string folder = Path.Combine(work, "verion", "WORKS", "Plantio 1");
            Directory.CreateDirectory(folder);
            // Six semicolon-separated rows at latitude -22, with longitude stepping by 0.0001,
            // rate 10.5 + i and altitude 700 + i.
            File.WriteAllLines(Path.Combine(folder, "WorkReg.txt"), new[] { "Latitude;Longitude;Rate;Altitude" }
                .Concat(Enumerable.Range(0, 6).Select(i => $"{(-22.0).ToString(inv)};{(-47.0 + i * 0.0001).ToString(inv)};{(10.5 + i).ToString(inv)};{(700 + i).ToString(inv)}")));
            // Subfolders are switched on before Choose, since WorkReg.txt sits in WORKS/Plantio 1,
            // two levels below the chosen folder.
            var f = Open();
            ((CheckBox)Get(f, "ckbSubfolders")).Checked = true;
            Choose(f, "VERION", Path.Combine(work, "verion"));
            Tick(f);
            var ret = Ok(f);
            var fs = Assert.Single(ret.Featuresets);
            Assert.Equal(6, fs.Features.Count);
            Assert.Equal(32723, fs.EPSG);
            // NAME is the work folder's name; Rate of feature 2 is 10.5 + 2, and Z of feature 0 is
            // 700.
            Assert.Equal("Plantio 1", Att(fs.Features[0], "NAME"));
            Assert.Equal(12.5, Att(fs.Features[2], "Rate"));
            Assert.Equal(700.0, ((Teltano.GeoAPI.Point)fs.Features[0]).point.Z);
        }
        [Fact]
        public void PrecisionPlanting2020FilesAreReadThroughTheirPlugin()
        {
            // A .2020 file: the model the PP plug-in stand-in keeps, as a monitor would leave it on the stick.
            var model = new PluginFactory(Path.Combine(work, "DLLs", "Plugins")).GetPlugin("ISOv4Plugin").Import(WriteTaskData(Path.Combine(work, "iso", "TASKDATA"))).First();
            var pp = new PrecisionPlanting.ADAPT._2020.Plugin();
            // The export leaves adapt-model.json in its own subfolder, and that file is copied
            // onto the stick as a .2020 file.
            pp.Export(model, Path.Combine(work, "pp"));
            string usb = Path.Combine(work, "usb", "2020");
            Directory.CreateDirectory(usb);
            File.Copy(Path.Combine(work, "pp", "PrecisionPlanting2020", "adapt-model.json"), Path.Combine(usb, "Plantio.2020"));
            var f = Open();
            // The parent usb folder is chosen; the .2020 file lies in its 2020 subfolder.
            Choose(f, "PRECISION_PLANTING", Path.Combine(work, "usb"));
            // Only nodes carrying a point count, the log, are ticked. Its 20 points keep the
            // TASKDATA field name.
            Tick(f, n => n.Text.Contains("pts"));
            var ret = Ok(f);
            var log = Assert.Single(ret.Featuresets);
            Assert.Equal(20, log.Features.Count);
            Assert.Equal("Talhao Z", Att(log.Features[0], "FIELD"));
        }

        [Fact]
        public void SelvatroTapOpensTheTransferDialog()
        {
            var f = Open();
            Choose(f, "SELVATRO_TAP", work);
            // The only check is that a message box text containing TAP was recorded.
            Assert.Contains(boxes, b => b.Contains("TAP"));
        }
        [Fact]
        public void DisplayCardProfileIsChosenInTheList()
        {
            var factory = new PluginFactory(Path.Combine(work, "DLLs", "Plugins"));
            // Both models are exported to the same work/usb, so one card holds two profiles. Each
            // import reads its own iso1 or iso2 folder, named from the operator's last character,
            // and gets a distinct customer name.
            foreach (var op in new[] { "Operador 1", "Operador 2" })
            {
                var model = factory.GetPlugin("ISOv4Plugin").Import(WriteTaskData(Path.Combine(work, "iso" + op.Last(), "TASKDATA"))).First();
                model.Catalog.Description = op;
                model.Catalog.Growers[0].Name = "Cliente de " + op;
                factory.GetPlugin("GS3_2630").Export(model, Path.Combine(work, "usb"));
            }
            var f = Open();
            ((CheckBox)Get(f, "ckbPerfil")).Checked = true;
            Choose(f, "RALLARIA", Path.Combine(work, "usb", "GS3_2630"));
            var perfil = (ComboBox)Get(f, "cbPerfil");
            // Profiles are compared sorted, so the check does not depend on list order; the tree
            // stays empty until one is picked.
            Assert.Equal(new[] { "Operador 1", "Operador 2" }, perfil.Items.Cast<string>().OrderBy(p => p));
            Assert.Empty(Tree(f).Nodes);
            // Selecting the profile and pumping messages loads that profile alone, so one customer
            // node shows.
            perfil.SelectedIndex = perfil.Items.IndexOf("Operador 2");
            Application.DoEvents();
            Assert.Equal("Cliente de Operador 2", Assert.Single(Tree(f).Nodes.Cast<TreeNode>()).Text);
            Tick(f, n => n.Text.StartsWith("(AbLine)"));
            var ret = Ok(f);
            Assert.Equal("Cliente de Operador 2", Att(Assert.Single(ret.Featuresets).Features[0], "CLIENT"));
        }

        [Fact]
        public void DisplayCardProfileKeepsItsNameOnAnotherCard()
        {
            var factory = new PluginFactory(Path.Combine(work, "DLLs", "Plugins"));
            // Card writes one profile named op, with customer Cliente de op, onto the given card
            // folder. The iso folder name includes both, so each call imports its own data.
            void Card(string usb, string op)
            {
                var model = factory.GetPlugin("ISOv4Plugin").Import(WriteTaskData(Path.Combine(work, "iso-" + usb + op.Last(), "TASKDATA"))).First();
                model.Catalog.Description = op;
                model.Catalog.Growers[0].Name = "Cliente de " + op;
                factory.GetPlugin("GS3_2630").Export(model, Path.Combine(work, usb));
            }
            Card("usb", "Operador 1");
            Card("usb", "Operador 2");
            var f = Open();
            ((CheckBox)Get(f, "ckbPerfil")).Checked = true;
            Choose(f, "RALLARIA", Path.Combine(work, "usb", "GS3_2630"));
            var perfil = (ComboBox)Get(f, "cbPerfil");
            // Index 1 is whichever profile is second in the list, so its name is read back from
            // the box rather than assumed.
            perfil.SelectedIndex = 1;
            Application.DoEvents();
            string chosen = perfil.Text;
            // The other card holds only the chosen profile, which the list keeps.
            Card("usb2", chosen);
            // The tree then shows that profile's single customer without a new selection.
            Choose(f, "RALLARIA", Path.Combine(work, "usb2", "GS3_2630"));
            Assert.Equal("Cliente de " + chosen, Assert.Single(Tree(f).Nodes.Cast<TreeNode>()).Text);
        }

    }
}
