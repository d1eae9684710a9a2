/*
 * Runs every brand of the EXPORT dialog end to end through ExportHarness: open it on TwoFields or
 * one MakeField, pick a brand and outDir, set options, press OK, then read back the shapefiles,
 * TASKDATA.XML, ADAPT models, Brimeto folders or service records and check names, counts and
 * geometry. Where an exporter keeps a licence check of its own, the dialog run is expected to show
 * Invalid License, and the test then calls that exporter directly after setting its authorized
 * property. Licence caches, AGE_ALLOWED_LIMITS and the BRIMETO client are static, and the
 * collection attribute makes xUnit run these tests one at a time.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Teltano.FieldData;
using Xunit;

namespace GarraTix.Tests
{
    /// <summary>Each export target of the EXPORT dialog on fields the test builds, files read back.</summary>
    [Collection("dialog")]
    public class ExportTests : ExportHarness
    {
        /// <summary>
        /// Files are named Client#Farm#Field#Kind. MinX, compared to 6 decimals, equals MakeField's
        /// x, so the 4326 coordinates pass through unchanged.
        /// </summary>
        [Fact]
        public void GenericShapefileWritesOneSetPerField()
        {
            var f = Open(TwoFields());
            Choose(f, "SHP", outDir);
            Ok(f);
            // The result box names the brand.
            Assert.Contains(boxes, b => b.Contains("SHP"));
            var boundary = Shp(outDir, "Client A#Farm 1#Field 1#Boundary.shp");
            Assert.Single(boundary);
            Assert.Equal(-47.01, boundary[0].Geometry.EnvelopeInternal.MinX, 6);
            Assert.Contains("Client A#Farm 2#Field 2#Boundary.shp", Files(outDir));
            Assert.NotEmpty(Shp(outDir, "Client A#Farm 1#Field 1#LAB.shp"));
            Assert.NotEmpty(Shp(outDir, "Client A#Farm 1#Field 1#CAB.shp"));
            Assert.NotEmpty(Shp(outDir, "Client A#Farm 1#Field 1#PointFeature.shp"));
        }

        /// <summary>
        /// Same Client#Farm#Field naming as SHP, but placed under GUIAS.
        /// </summary>
        [Fact]
        public void AgresWritesGuias()
        {
            var f = Open(TwoFields());
            Choose(f, "AGRES", outDir);
            Ok(f);
            Assert.Single(Shp(outDir, "GUIAS", "Client A#Farm 1#Field 1#Boundary.shp"));
            // Every file of both fields lies in GUIAS; nothing is written beside it.
            Assert.All(Files(outDir), p => Assert.StartsWith("GUIAS/Client A#Farm ", p));
        }

        /// <summary>
        /// With a single field, DJI writes fixed names without a field prefix under DJI/ShapeFile,
        /// and nothing outside it.
        /// </summary>
        [Fact]
        public void DjiWritesShapeFileFolder()
        {
            var f = Open(new List<Field> { MakeField("Client A", "Farm 1", "Field 1") });
            Choose(f, "DJI", outDir);
            Ok(f);
            Assert.Single(Shp(outDir, "DJI", "ShapeFile", "Boundary.shp"));
            Assert.All(Files(outDir), p => Assert.StartsWith("DJI/ShapeFile/", p));
        }

        /// <summary>
        /// Raven nests one folder per client, farm and field under Raven/GFF, with AB lines in an
        /// abLines subfolder.
        /// </summary>
        [Fact]
        public void RavenWritesGffTreeWithAbLines()
        {
            var f = Open(TwoFields());
            Choose(f, "RAVEN", outDir);
            Ok(f);
            string dir = Path.Combine(outDir, "Raven", "GFF", "Client A", "Farm 1", "Field 1");
            Assert.Single(Shp(dir, "Boundary.shp"));
            Assert.Contains(Files(dir), p => p.StartsWith("abLines/") && p.EndsWith(".shp"));
            Assert.True(Directory.Exists(Path.Combine(outDir, "Raven", "GFF", "Client A", "Farm 2", "Field 2")));
        }

        [Fact]
        public void FjdynamicsSplitsGroupsAndAddsTaskdata()
        {
            var f = Open(new List<Field> { MakeField("Client A", "Farm 1", "Field 1") });
            Choose(f, "FJDYNAMICS", outDir);
            // Choosing FJDYNAMICS ticks split groups by itself, before OK.
            Assert.True(C<CheckBox>(f, "ckbSplitGroups").Checked);
            Ok(f);
            var files = Files(outDir).ToList();
            Assert.Contains("Client A#Farm 1#Field 1#Boundary.shp", files);
            // One file per AB line with groups split.
            Assert.Contains(files, p => p.Contains("AB1") && p.EndsWith(".shp"));
            // The TASKDATA is written beside the shapefiles.
            Assert.Contains("Field 1", File.ReadAllText(Path.Combine(outDir, "TASKDATA", "TASKDATA.XML")));
        }

        /// <summary>
        /// Both fields, their client and the AB line name all appear in the one TASKDATA.XML.
        /// </summary>
        [Fact]
        public void IsoxmlWritesTaskdataOfEveryField()
        {
            var f = Open(TwoFields());
            Choose(f, "ISOXML", outDir);
            Ok(f);
            string xml = File.ReadAllText(Path.Combine(outDir, "TASKDATA", "TASKDATA.XML"));
            Assert.Contains("Field 1", xml);
            Assert.Contains("Field 2", xml);
            Assert.Contains("Client A", xml);
            Assert.Contains("AB1", xml);
        }

        [Fact]
        public void CnhCardStaysBehindItsLicenceAndTaskdataIsWritten()
        {
            var f = Open(TwoFields());
            Choose(f, "CNH", outDir);
            // The combo's handler maps index 1 to SPRAY and index 2 to SPREAD in _productType;
            // SPREAD is the value in place when OK is pressed.
            C<ComboBox>(f, "cbxProductType").SelectedIndex = 1;
            Assert.Equal(Teltano.CNH.CNH_EXPORT.ProductType.SPRAY, Get(f, "_productType"));
            C<ComboBox>(f, "cbxProductType").SelectedIndex = 2;
            Assert.Equal(Teltano.CNH.CNH_EXPORT.ProductType.SPREAD, Get(f, "_productType"));
            Ok(f);
            // ExportCN1 checks CNH-EXP itself on every call (no cached result): the card is refused, the
            // TASKDATA beside it is written.
            Assert.False(Teltano.CNH.CNH_EXPORT.authorized);
            Assert.Contains(boxes, b => b.Contains("Invalid License"));
            Assert.DoesNotContain(Files(outDir), p => p.StartsWith("cn1"));
            Assert.Contains("Field 2", File.ReadAllText(Path.Combine(outDir, "TASKDATA", "TASKDATA.XML")));
        }

        /// <summary>
        /// With split by farm, each farm folder gets its own TASKDATA holding only that farm's
        /// fields.
        /// </summary>
        [Fact]
        public void CnhSplitByFarmWritesTaskdataPerFarm()
        {
            var f = Open(TwoFields());
            Choose(f, "CNH", outDir);
            Check(f, "ckbSplitFolderByFarm");
            Ok(f);
            Assert.Contains("Field 1", File.ReadAllText(Path.Combine(outDir, "Farm 1", "TASKDATA", "TASKDATA.XML")));
            Assert.DoesNotContain("Field 1", File.ReadAllText(Path.Combine(outDir, "Farm 2", "TASKDATA", "TASKDATA.XML")));
        }

        [Fact]
        public void VelbevoZipsBehindItsLicenceTaskdataWritten()
        {
            var fields = TwoFields();
            var f = Open(fields);
            Choose(f, "VELBEVO", outDir);
            Ok(f);
            Assert.Contains("Field 1", File.ReadAllText(Path.Combine(outDir, "TASKDATA", "TASKDATA.XML")));
            // The dialog run leaves no zip, because the exporter's licence result is false.
            Assert.DoesNotContain(Files(outDir), p => p.EndsWith(".zip"));
            // The same call DoExport makes, behind the exporter's licence result.
            var velbevo = new Teltano.WELVEDEX.VELBEVO_EXPORT("not-a-licence", outDir);
            // authorized is a static property; it is reset in finally so later tests see it false
            // again.
            typeof(Teltano.WELVEDEX.VELBEVO_EXPORT).GetProperty("authorized").SetValue(null, true);
            try { Assert.True(velbevo.ExportVELBEVO(fields[0]), velbevo._exception?.ToString()); }
            finally { typeof(Teltano.WELVEDEX.VELBEVO_EXPORT).GetProperty("authorized").SetValue(null, false); }
            // Exactly one zip, holding at least one shapefile.
            var zip = Assert.Single(Directory.GetFiles(outDir, "*.zip", SearchOption.AllDirectories));
            using (var z = System.IO.Compression.ZipFile.OpenRead(zip))
                Assert.Contains(z.Entries, e => e.Name.EndsWith(".shp"));
        }

        [Fact]
        public void PrecisionPlantingWritesShapesAndTheCfgOfTheFieldsExported()
        {
            var fields = TwoFields();
            var f = Open(fields);
            Choose(f, "PRECISION_PLANTING", outDir);
            Ok(f);
            // PP-EXP is checked in the exporter's constructor with no cached result: refused.
            Assert.Contains(boxes, b => b.Contains("Invalid License") || b.Contains("@JD_EXP_Erro_EXPORT"));
            // No SendTo2020 folder exists after the refused run, so it is created before the
            // direct calls.
            Assert.False(Directory.Exists(Path.Combine(outDir, "SendTo2020")));
            // The calls DoExport makes (each field, then cfgFile), behind the exporter's licence result.
            Directory.CreateDirectory(Path.Combine(outDir, "SendTo2020"));
            // The 35000 passed here comes back as the RATE attribute of the written shapes.
            var pp = new Teltano.PrecisionPlanting.PP_EXPORT("not-a-licence", outDir, 35000);
            typeof(Teltano.PrecisionPlanting.PP_EXPORT).GetProperty("authorized").SetValue(pp, true);
            foreach (var field in fields) Assert.True(pp.ExportPP(field), pp._exception?.ToString());
            pp.cfgFile();
            // Shapes of this exporter are named Client_Farm_Field, joined with '_'.
            var shp = Shp(outDir, "SendTo2020", "Client A_Farm 1_Field 1.shp");
            Assert.Equal(35000.0, Convert.ToDouble(shp[0].Attributes["RATE"]));
            string cfg = File.ReadAllText(Path.Combine(outDir, "2020 SeedSense", "SeedSense_PlantCfg.cfg"));
            // Each cfg row is tab-separated: field name, an empty column, client, farm, 0, and the
            // shape's base name.
            Assert.Contains("Field 2\t\tClient A\tFarm 2\t0\tClient A_Farm 2_Field 2", cfg);
        }

        [Fact]
        public void PriverexWithSubtractPutsBoundariesInMultipolygon()
        {
            var fields = TwoFields();
            var f = Open(fields);
            Choose(f, "PRIVEREX", outDir);
            // With subtract on, each field folder under Dados/Talhoes gets one multipolygon
            // feature.
            Check(f, "ckbSubtract");
            Ok(f);
            var mp = Shp(outDir, "Dados", "Talhoes", "Field 1", "Multipolygon.shp");
            Assert.Single(mp);
            // The obstacle is a hole of the boundary.
            var poly = (NetTopologySuite.Geometries.Polygon)((NetTopologySuite.Geometries.MultiPolygon)mp[0].Geometry).GetGeometryN(0);
            Assert.Equal(1, poly.NumInteriorRings);
            Assert.True(Directory.Exists(Path.Combine(outDir, "Dados", "Talhoes", "Field 2")));
            // The Priverex files (without the boundaries) are written by 041 behind its own licence check.
            var priverex = new Teltano.PRIVEREX.PRIVEREX_EXPORT("not-a-licence", outDir);
            typeof(Teltano.PRIVEREX.PRIVEREX_EXPORT).GetProperty("authorized").SetValue(priverex, true);
            // Boundaries are cleared so the direct call covers the other items; its output goes to
            // a "Farm-Field" folder.
            var field = MakeField("Client A", "Farm 1", "Field 1");
            field.Boundaries.Clear();
            Assert.True(priverex.ExportPRIVEREX(field, false), priverex._exception?.ToString());
            Assert.Contains(Files(outDir), p => p.StartsWith("Dados/Talhoes/Farm 1-Field 1/") && p.EndsWith(".shp"));
        }

        [Fact]
        public void WelbebexBehindItsLicence()
        {
            var fields = TwoFields();
            var f = Open(fields);
            Choose(f, "WELBEBEX", outDir);
            Ok(f);
            // The dialog run is refused; the direct call with authorized set must then write
            // something to outDir.
            Assert.Contains(boxes, b => b.Contains("Invalid License"));
            var w = new Teltano.WELBEBEX.WELBEBEX_EXPORT("not-a-licence", outDir);
            typeof(Teltano.WELBEBEX.WELBEBEX_EXPORT).GetProperty("authorized").SetValue(w, true);
            Assert.True(w.ExportWELBEBEX(fields[0]), w._exception?.ToString());
            Assert.NotEmpty(Files(outDir));
        }

        /// <summary>
        /// Each run ticks exactly one display box; plugin is the ADAPT plugin that reads that card
        /// back.
        /// </summary>
        [Theory]
        [InlineData("ckbJD_Gen4_GS3", "GS3_2630")]
        [InlineData("ckbJD_2600", "GS2_2600")]
        [InlineData("ckbJD_1800", "GS2_1800")]
        [InlineData("ckbJD_CC", "GS2_CommandCenter")]
        public void RallaRiaWritesTheDisplayCard(string box, string plugin)
        {
            var f = Open(TwoFields());
            Choose(f, "RALLARIA", outDir);
            foreach (var b in new[] { "ckbJD_Gen4_GS3", "ckbJD_2600", "ckbJD_1800", "ckbJD_CC" }) Check(f, b, b == box);
            // Setup1, the only setup the harness lays out, is chosen by default.
            Assert.Equal("Setup1", C<ComboBox>(f, "cbxJD_Setup").Text);
            Check(f, "ckbJD_Perfil");
            C<ComboBox>(f, "cbxJD_Perfil").Text = "Farm 1";
            Ok(f);
            Assert.DoesNotContain(boxes, b => b.Contains("Erro"));
            var display = new AgGateway.ADAPT.PluginManager.PluginFactory("").GetPlugin(plugin);
            var model = Assert.Single(display.Import(outDir).Where(m => m != null));
            Assert.Equal(new[] { "Field 1", "Field 2" }, model.Catalog.Fields.Select(x => x.Description).OrderBy(x => x));
            Assert.Contains(model.Catalog.GuidancePatterns, p => p.Description == "AB1");
            // The profile name "Farm 1" becomes the catalog description on every display but
            // GS2_2600.
            if (plugin != "GS2_2600") Assert.Equal("Farm 1", model.Catalog.Description);
            // A second export to the same card adds to the model the card holds.
            var g = Open(new List<Field> { MakeField("Client B", "Farm 9", "Field 9") });
            Choose(g, "RALLARIA", outDir);
            foreach (var b in new[] { "ckbJD_Gen4_GS3", "ckbJD_2600", "ckbJD_1800", "ckbJD_CC" }) Check(g, b, b == box);
            Check(g, "ckbJD_Perfil");
            C<ComboBox>(g, "cbxJD_Perfil").Text = "Farm 1";
            Ok(g);
            model = Assert.Single(display.Import(outDir).Where(m => m != null));
            Assert.Equal(3, model.Catalog.Fields.Count);
        }

        [Fact]
        public void RallaRiaLaysTheChosenSetupIntoTheCard()
        {
            // Run with the profile box left as the dialog has it.
            var f = Open(TwoFields());
            Choose(f, "RALLARIA", outDir);
            Ok(f);
            // No profile on the card: the chosen setup went to the default setup, which is laid into the card.
            Assert.Equal("SETUP1", File.ReadAllText(Path.Combine(work, "CONFIG\\RallaRia\\Default\\GS3_2630", "AgroCAD\\RCD\\VALVIDEX", "setup.fds")));
            // The card's copy of the setup holds the "DEFAULT" text the harness wrote at the
            // separator-joined default path, and the adapt-model.json goes under an upper-case
            // AGROCAD folder.
            Assert.Equal("DEFAULT", File.ReadAllText(Path.Combine(outDir, "GS3_2630", "AgroCAD", "RCD", "VALVIDEX", "setup.fds")));
            Assert.True(File.Exists(Path.Combine(outDir, "GS3_2630", "AGROCAD", "adapt-model.json")));
        }

        static Brimeto.Ag.FarmModel.Summary ReadBrimeto(string folder)
        {
            var summary = new Brimeto.Ag.FarmModel.Summary();
            // ValidateFolder yields a reader only when the folder holds a tree it recognises,
            // otherwise null, which fails here.
            var reader = new Brimeto.Ag.FarmModel.FMX.FMXReader().ValidateFolder(folder);
            Assert.NotNull(reader);
            reader.ReadFiles(summary);
            return summary;
        }

        [Fact]
        public void BrimetoWritesTheAgGpsTree()
        {
            var f = Open(TwoFields());
            Choose(f, "BRIMETO", outDir);
            Ok(f);
            Assert.DoesNotContain(boxes, b => b.Contains("Erro"));
            Assert.Single(Shp(outDir, "AgGPS", "Data", "Client A", "Farm 1", "Field 1", "Boundary.shp"));
            var summary = ReadBrimeto(outDir);
            // Both fields come back, each linked to its farm and client.
            Assert.Equal(new[] { "Field 1", "Field 2" }, summary.Fields.Select(x => x.Name).OrderBy(x => x));
            var field = summary.Fields.Single(x => x.Name == "Field 1");
            Assert.Equal("Farm 1", field.Farm.Name);
            Assert.Equal("Client A", field.Farm.Client.Name);
            // One boundary with exactly one ring.
            Assert.Single(field.Boundary.Single());
            // The obstacle is an area landmark.
            Assert.Contains(field.GetLandmarks(true, false), l => l.Name == "Obst" && l.Geometry is Brimeto.Ag.FarmModel.Spatial.Polygon);
            var patterns = field.GuidanceGroups.SelectMany(g => g.Patterns).ToList();
            Assert.Contains(patterns, p => p is Brimeto.Ag.FarmModel.Guidance.ABLine && p.Name == "AB1");
            Assert.Contains(patterns, p => p is Brimeto.Ag.FarmModel.Guidance.Curve && p.Name == "Curve1");
            // Both adaptive curves, which share the name Adp, come back as separate patterns.
            Assert.Equal(2, patterns.Count(p => p.Name == "Adp"));
            // The flag comes back as a landmark, found with the first flag false.
            Assert.Contains(field.GetLandmarks(false, false), l => l.Name == "Rock");
        }

        [Fact]
        public void BrimetoOptionsNameFieldsAndSplitAdaptives()
        {
            var f = Open(new List<Field> { MakeField("Client A", "Farm 1", "Field 1") });
            Choose(f, "BRIMETO", outDir);
            // Farm-name prefixing gives "Farm 1 - Field 1"; a field per adaptive group adds "Farm
            // 1 - Field 1 - G1".
            Check(f, "ckbAddFarmName");
            Check(f, "ckbNewFieldPerAdaptiveGroup");
            Check(f, "ckbSegmenta");
            Ok(f);
            var summary = ReadBrimeto(outDir);
            Assert.Equal(new[] { "Farm 1 - Field 1", "Farm 1 - Field 1 - G1" }, summary.Fields.Select(x => x.Name).OrderBy(x => x));
            var adaptive = summary.Fields.Single(x => x.Name.EndsWith("G1"));
            // With ckbSegmenta on, each Adp curve of the group lands in its own guidance group of
            // the adaptive field, and that field still carries a boundary.
            Assert.Equal(2, adaptive.GuidanceGroups.Count(g => g.Patterns.All(p => p.Name == "Adp")));
            Assert.NotNull(adaptive.Boundary);
        }

        [Fact]
        public void BrimetoAgUploadsFieldsToTheService()
        {
            using (var server = new BrimetoAgServerStandIn.BrimetoAgServer())
            {
                // Every base URL of the API client points at the local server, so sign-in and
                // uploads go to it.
                Teltano.BRIMETO.AgAPI.ApiURLs._baseApi = server.ApiBase;
                Teltano.BRIMETO.AgAPI.ApiURLs._baseAuth = server.AuthBase;
                Teltano.BRIMETO.AgAPI.ApiURLs._basePlatformUrl = server.PlatformBase;
                string org = server.AddOrganization("Org A");
                var auth = new Teltano.BRIMETO.AgAPI.ApiClient(null, Teltano.BRIMETO.AgAPI.ApiURLs._baseAuth);
                // Tokens come from the client's private TokenGenerate through reflection; the
                // expiry is now plus the returned seconds.
                var token = ((System.Threading.Tasks.Task<Teltano.BRIMETO.AgAPI.Token>)typeof(Teltano.BRIMETO.AgAPI.ApiClient).GetMethod("TokenGenerate", Any)
                    .Invoke(auth, new object[] { "ABCDEFGHIJKLMNOPQRSTUVWXYZ012345678" })).GetAwaiter().GetResult();
                var creds = new Teltano.BRIMETO.AgAPI.ApiCredentials { AccessToken = token.AccessToken, RefreshToken = token.RefreshToken, IdToken = token.IdToken, ExpireToken = DateTime.Now.AddSeconds(token.Expiration) };
                var api = new Teltano.BRIMETO.AgAPI.ApiClient(creds, Teltano.BRIMETO.AgAPI.ApiURLs._baseApi);
                // The static credentials and clients make the dialog find an existing session.
                Teltano.BRIMETO.AgAPI.ApiCredentials.apiClientAuth = auth;
                Teltano.BRIMETO.AgAPI.ApiCredentials._apiCredentials = creds;
                Teltano.BRIMETO.AgAPI.ApiCredentials.apiClient = api;
                SetStatic("GarraTix.Models.BRIMETO_AG", "_apiClient", api);   // signed in already
                try
                {
                    var f = Open(TwoFields());
                    Choose(f, "BRIMETO_AG", outDir);
                    // The organisation combo is filled from the server, and OK is enabled once one
                    // is chosen.
                    Assert.Equal("Org A", C<ComboBox>(f, "cbxOrgs").Text);
                    Assert.True(C<Button>(f, "btnOK").Enabled);
                    Ok(f);
                    Assert.Contains(boxes, b => b.Contains("BRIMETO_AG: @JD_EXP_EXPORTACAO_OK"));
                    // The second field finds the client the first created; each farm hangs under it.
                    string client = Assert.Single(api.GetAllClients(org).GetAwaiter().GetResult()).Id;
                    var farms = api.GetAllFarms(org).GetAwaiter().GetResult();
                    Assert.Equal(new[] { "Farm 1", "Farm 2" }, farms.Select(x => x.Name).OrderBy(x => x));
                    Assert.All(farms, x => Assert.Equal(client, x.ClientId));
                    var fields = api.GetAllFields(org).GetAwaiter().GetResult();
                    Assert.Equal(new[] { "Field 1", "Field 2" }, fields.Select(x => x.Name).OrderBy(x => x));
                    // One boundary a field, the obstacle its interior ring.
                    var boundaries = api.GetAllBoundaries(org).GetAwaiter().GetResult();
                    Assert.Equal(fields.Select(x => x.Id).OrderBy(x => x), boundaries.Select(x => x.FieldId).OrderBy(x => x));
                    // Each boundary has two rings of 5 points: the field square and the obstacle
                    // square.
                    Assert.All(boundaries, b => Assert.Equal(new[] { 5, 5 }, ((Teltano.BRIMETO.AgAPI.Models.Polygon)api.GetBoundary(org, b.Id).GetAwaiter().GetResult().Geometry).Coordinates.Select(r => r.Count)));
                    var lines = api.GetAllGuidanceLines(org).GetAwaiter().GetResult();
                    // One AB line and one curve per field; the curve keeps its 3 points.
                    Assert.Equal(new[] { "AB1 AB", "AB1 AB", "Curve1 Curve", "Curve1 Curve" }, lines.Select(x => x.Name + " " + x.Type).OrderBy(x => x));
                    Assert.Equal(3, ((Teltano.BRIMETO.AgAPI.Models.LineString)api.GetGuidanceLine(org, lines.First(x => x.Type == "Curve").Id).GetAwaiter().GetResult().Geometry).Coordinates.Count);
                    var landmarks = api.GetAllLandmarks(org).GetAwaiter().GetResult();
                    // Two Adp lines and one Rock point per field, across the two fields.
                    Assert.Equal(new[] { "Adp LineString", "Adp LineString", "Adp LineString", "Adp LineString", "Rock Point", "Rock Point" },
                        landmarks.Select(x => x.Name + " " + x.Geometry.Type).OrderBy(x => x));
                    // This brand uploads only; nothing is written to the folder.
                    Assert.Empty(Files(outDir));
                }
                finally
                {
                    // The statics are cleared in finally so later dialogs do not find a session.
                    SetStatic("GarraTix.Models.BRIMETO_AG", "_apiClient", null);
                    Teltano.BRIMETO.AgAPI.ApiCredentials._apiCredentials = null;
                    Teltano.BRIMETO.AgAPI.ApiCredentials.apiClient = null;
                }
            }
        }

        [Fact]
        public void SelvatroWritesShapesTaskdataAndKeepsTheFolderForTap()
        {
            var f = Open(TwoFields());
            Choose(f, "SELVATRO", outDir);
            Ok(f);
            Assert.Single(Shp(outDir, "Client A#Farm 1#Field 1#Boundary.shp"));
            Assert.Contains("Field 2", File.ReadAllText(Path.Combine(outDir, "TASKDATA", "TASKDATA.XML")));
            // The folder is also kept in TAP's static _lastFolder and in LastFolder under
            // HKCU\Teltano\TAP.
            Assert.Equal(outDir, Teltano.Selvatro.TAP.IMPORT_EXPORT._lastFolder);
            using (var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Teltano\TAP"))
                Assert.Equal(outDir, key.GetValue("LastFolder"));
        }

        [Fact]
        public void WelvedexWritesShapesAndTaskdata()
        {
            var f = Open(TwoFields());
            Choose(f, "WELVEDEX", outDir);
            Ok(f);
            // Files of both fields share the folder; Field 2's boundary is checked here and Field
            // 1 in the TASKDATA.
            Assert.Single(Shp(outDir, "Client A#Farm 2#Field 2#Boundary.shp"));
            Assert.Contains("Field 1", File.ReadAllText(Path.Combine(outDir, "TASKDATA", "TASKDATA.XML")));
        }

        [Theory]
        [InlineData("HEXAGON")]
        [InlineData("PLA")]
        public void ShapefileBrandsSplitFoldersWhenAsked(string brand)
        {
            var f = Open(TwoFields());
            Choose(f, brand, outDir);
            // With split folder on, each field goes to Client/Farm/Field folders with plain file
            // names.
            Check(f, "ckbSplitFolder");
            Ok(f);
            Assert.Single(Shp(outDir, "Client A", "Farm 1", "Field 1", "Boundary.shp"));
            Assert.Single(Shp(outDir, "Client A", "Farm 2", "Field 2", "Boundary.shp"));
        }

        [Fact]
        public void FeaturesetModeWritesPointsLinesPolygons()
        {
            var pts = new Teltano.GeoAPI.Featureset(Teltano.GeoAPI.GeometryType.Point) { EPSG = 4326 };
            pts.AddFeature(new Teltano.GeoAPI.Point { point = Pt(-47.0, -22.0) });
            var lines = new Teltano.GeoAPI.Featureset(Teltano.GeoAPI.GeometryType.Line) { EPSG = 4326 };
            lines.AddFeature(new Teltano.GeoAPI.Line { Points = new List<Point> { Pt(-47.0, -22.0), Pt(-47.001, -22.001) } });
            var polys = new Teltano.GeoAPI.Featureset(Teltano.GeoAPI.GeometryType.Polygon) { EPSG = 4326 };
            polys.AddFeature(new Teltano.GeoAPI.Polygon { OuterRing = Square(-47.01, -22.01, 0.01) });
            var f = Open(new List<Teltano.GeoAPI.Featureset> { pts, lines, polys });
            // In featureset mode the tree offers SHP alone and multi-export is disabled.
            Assert.Equal(new[] { "SHP" }, C<TreeView>(f, "treeBrands").Nodes.Cast<TreeNode>().Select(n => n.Name));
            Assert.False(C<CheckBox>(f, "ckbMulti").Enabled);
            Choose(f, "SHP", outDir);
            Ok(f);
            // One file per geometry type, each holding the single feature added to it.
            Assert.Single(Shp(outDir, "POINTS.shp"));
            Assert.Single(Shp(outDir, "LINES.shp"));
            Assert.Single(Shp(outDir, "POLYGONS.shp"));
        }

        [Fact]
        public void MultiExportRunsEachCheckedBrand()
        {
            var f = Open(TwoFields());
            Check(f, "ckbMulti");
            // Ticking multi-export turns the brand tree into a checkbox tree.
            Assert.True(C<TreeView>(f, "treeBrands").CheckBoxes);
            // Choose still selects a node, which sets the folder; the brands actually run are the
            // checked nodes.
            Choose(f, "SHP", outDir);
            var brands = C<TreeView>(f, "treeBrands");
            brands.Nodes["SHP"].Checked = true;
            brands.Nodes["ISOXML"].Checked = true;
            brands.Nodes["DJI"].Checked = true;
            Ok(f);
            var files = Files(outDir).ToList();
            Assert.Contains("Client A#Farm 1#Field 1#Boundary.shp", files);
            Assert.Contains("TASKDATA/TASKDATA.XML", files);
            Assert.Contains("DJI/ShapeFile/Boundary.shp", files);
            // Brands that succeeded are unchecked.
            Assert.False(brands.Nodes["SHP"].Checked || brands.Nodes["ISOXML"].Checked || brands.Nodes["DJI"].Checked);
        }

        [Fact]
        public void OnlyRegisteredAreasAreExportedAndTheServerRegistersNone()
        {
            // Blocking mode: nothing is registered (the area server stand-in refuses), so every field is dropped.
            var f = Open(TwoFields(), block: true);
            // Nothing is on the allow-list, so the dialog holds no fields.
            Assert.Empty((List<Field>)Get(f, "LFields"));
            Call(f, "EXPORT_Shown", f, EventArgs.Empty);
            Assert.Contains(boxes, b => b.Contains("@GEI_EXP_OutOfBoundaries"));
            // Areas listed for the account pass; the others stay out.
            AGE.AGENGINE.AGE_ALLOWED_LIMITS = new List<string> { "Client A#Farm 2#Field 2" };
            var g = Open(TwoFields(), block: true);
            Assert.Equal(new[] { "Field 2" }, ((List<Field>)Get(g, "LFields")).Select(x => x.FieldName));
            // Registering goes to the server, which refuses: the list is unchanged.
            var register = Gx.GetType("GarraTix.AllowOrBlockAreas").GetMethod("RegisterAreas", Any);
            // The call is made through reflection, so the server's InvalidOperationException
            // arrives wrapped.
            var e = Assert.Throws<System.Reflection.TargetInvocationException>(() => register.Invoke(null, new object[] { TwoFields(), 4326 }));
            Assert.IsType<InvalidOperationException>(e.InnerException);
            Assert.Equal(new[] { "Client A#Farm 2#Field 2" }, AGE.AGENGINE.AGE_ALLOWED_LIMITS);
            // Fetching the areas fails with the same exception.
            Assert.Throws<InvalidOperationException>(() => new AGAreaManager.AREAS("k", "ha").GetAreasFromServer());
        }

        [Fact]
        public void SelvatroTapOpensItsDialogAndHasNoExport()
        {
            var f = Open(TwoFields());
            Choose(f, "SELVATRO_TAP", outDir);
            // Choosing this brand shows a modal form at once, which the timer records; boxes is
            // cleared so only what OK shows is checked.
            Assert.NotEmpty(boxes);
            boxes.Clear();
            Ok(f);
            Assert.Contains(boxes, b => b.Contains("@JD_EXP_Erro_EXPORT"));
            Assert.Empty(Files(outDir));
        }

        [Fact]
        public void ItemsOfTwoFieldsTickedWithoutTheirFieldsStayApart()
        {
            var f = Open(TwoFields());
            // Select-all is cleared first, so only the ticks below count.
            Check(f, "ckbSelectAll", false);
            // Under each field root, only the child whose Tag is the AB-line list is ticked, not
            // the root.
            foreach (TreeNode root in C<TreeView>(f, "tree").Nodes)
                root.Nodes.Cast<TreeNode>().Single(n => n.Tag is List<ABLine>).Checked = true;
            Choose(f, "SHP", outDir);
            Ok(f);
            // Each field still gets its own LAB file; the two fields' lines are not merged.
            Assert.Single(Shp(outDir, "Client A#Farm 1#Field 1#LAB.shp"));
            Assert.Single(Shp(outDir, "Client A#Farm 2#Field 2#LAB.shp"));
        }

        [Fact]
        public void AdaptiveGroupOfTwoNamesIsExportedOnce()
        {
            var field = MakeField("Client A", "Farm 1", "Field 1");
            // Same group G1, two names.
            field.Adaptives[1].Name = "Adp2";
            var f = Open(new List<Field> { field });
            Choose(f, "BRIMETO", outDir);
            Ok(f);
            var patterns = ReadBrimeto(outDir).Fields.Single().GuidanceGroups.SelectMany(g => g.Patterns).ToList();
            // Each name comes back as one pattern, where two curves sharing one name gave two in
            // BrimetoWritesTheAgGpsTree.
            Assert.Single(patterns, p => p.Name == "Adp");
            Assert.Single(patterns, p => p.Name == "Adp2");
        }

        [Fact]
        public void WithoutLicenceTheGatedExportsWriteNothing()
        {
            var f = Open(TwoFields());
            // Cleared after Open, so the dialog is built licensed and only the export's checks see
            // false; the next Open sets the caches back to true.
            Licensed(false);
            Choose(f, "ISOXML", outDir);
            Ok(f);
            Assert.False(File.Exists(Path.Combine(outDir, "TASKDATA", "TASKDATA.XML")));
            Assert.Contains(boxes, b => b.Contains("Invalid License"));
        }
    }
}
