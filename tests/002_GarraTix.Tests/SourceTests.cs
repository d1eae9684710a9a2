using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows.Forms;
using Brimeto.Ag.FarmModel;
using Brimeto.Ag.FarmModel.FMX;
using Brimeto.Ag.FarmModel.Guidance;
using Brimeto.Ag.FarmModel.Spatial;
using BrimetoAgServerStandIn;
using CNHVoyager2;
using Teltano.BRIMETO.AgAPI;
using Teltano.GeoAPI;
using Xunit;
using Api = Teltano.BRIMETO.AgAPI.Models;
using Line = Brimeto.Ag.FarmModel.Spatial.Line;

namespace GarraTix.Tests
{
    [Collection("dialog")]
    public class SourceTests : Harness
    {
        /// <summary>
        /// The ring runs north, east, south and back to its start, so it is closed with five
        /// points.
        /// </summary>
        static Line Ring(double lon, double lat, double size) =>
            new Line { P(lon, lat), P(lon, lat + size), P(lon + size, lat + size), P(lon + size, lat), P(lon, lat) };

        static Brimeto.Ag.FarmModel.Spatial.Point P(double lon, double lat) => new Brimeto.Ag.FarmModel.Spatial.Point { Longitude = lon, Latitude = lat };

        [Fact]
        public void BrimetoAgDataCardIsReadWithTheFmxReader()
        {
            // Each object's id is its backslash path, client\farm\field, while Name holds the
            // label the tree shows.
            var field = new Field("Demo\\Home\\North") { Name = "North", Farm = new Farm("Demo\\Home") { Name = "Home", Client = new Client("Demo") { Name = "Demo" } } };
            field.Boundary = new Brimeto.Ag.FarmModel.Spatial.MultiPolygon { new Brimeto.Ag.FarmModel.Spatial.Polygon { Ring(-47.9, -15.8, 0.01) } };
            var group = new PatternGroup("g") { Name = "AB" };
            group.Patterns.Add(new ABLine("ab") { Name = "AB 1", A = P(-47.9, -15.8), B = P(-47.89, -15.79) });
            field.GuidanceGroups.Add(group);
            var task = new Brimeto.Ag.FarmModel.Task("Demo\\Home\\North\\Spraying") { Name = "Spraying", Field = field, Type = TaskType.Liquid };
            var session = new Session("s") { Name = "Spraying", StartUTC = new DateTime(2024, 5, 2, 13, 0, 0), EndUTC = new DateTime(2024, 5, 2, 14, 0, 0), Duration = TimeSpan.FromHours(1) };
            var data = new DataSet("d");
            // Four sample polygons, one minute apart, each 0.001 degrees wide and shifted 0.001
            // east from the last. They come back as four points.
            using (var samples = data.Samples.Open())
                for (int i = 0; i < 4; i++)
                    samples.Add(new SampleBuilder { CreatedUTC = session.StartUTC.AddMinutes(i), Geometry = new Brimeto.Ag.FarmModel.Spatial.Polygon { Ring(-47.9 + i * 0.001, -15.8, 0.001) } });
            session.DataSets.Add(data);
            task.Sessions.Add(session);
            // The summary carries the client, farm, field and task. FMXWriter writes them as a
            // card under usb/AgData.
            var summary = new Summary();
            summary.Clients.Add(field.Farm.Client);
            summary.Farms.Add(field.Farm);
            summary.Fields.Add(field);
            summary.Tasks.Add(task);
            string card = Path.Combine(work, "usb", "AgData");
            new FMXWriter().WriteFiles(summary, card);

            var f = Open();
            Choose(f, "BRIMETO", card);
            // Tree levels are client (0), farm (1) and field (2). Single requires exactly one
            // field node.
            var north = All(Tree(f).Nodes).Single(n => n.Level == 2);
            Assert.Equal("North", north.Text);
            Assert.Equal("Home", north.Parent.Text);
            Assert.Equal("Demo", north.Parent.Parent.Text);
            // Tick loads the lazy field nodes before ticking, so the boundary, AB line and task
            // items only exist after it.
            var items = Tick(f);
            Assert.Contains(items, n => n.Text.StartsWith("(@Adapt_obj_Boundary)"));
            Assert.Contains(items, n => n.Text.StartsWith("(@Adapt_obj_AbLine) AB 1"));
            Assert.Contains(items, n => n.Text.Contains(") Spraying"));
            var ret = Ok(f);
            Assert.Equal(1, ret.RETURN);
            var boundary = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Polygon);
            Assert.Equal("North", Att(boundary.Features[0], "FIELD"));
            // The boundary near (-47.9, -15.8) falls in zone 23 (-48 to -42 degrees) south of the
            // equator, hence 32723.
            Assert.Equal(32723, boundary.EPSG);
            var ab = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Line);
            Assert.Equal("AB 1", Att(ab.Features[0], "NAME"));
            var points = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Point);
            // One point per sample; each carries the client name from the card's hierarchy.
            Assert.Equal(4, points.Features.Count);
            Assert.Equal("Demo", Att(points.Features[0], "CLIENT"));
        }

        [Fact]
        public void CnhCardIsReadThroughTheSdk()
        {
            string dir = Path.Combine(work, "usb");
            // The card file is created under the usb folder. Choose later points at the file
            // itself, not the folder.
            var card = new CNHV2Card { CardName = "Teste.cn1" };
            card.OpenCard(dir);
            // Links go by SUID: the farm names grower G1, and the task names field T1.
            card.Growers.Add(new CNHV2Grower { SUID = "G1", Name = "Cliente C" });
            var farm = new CNHV2Farm { SUID = "F1", Name = "Fazenda F", GrowerSUID = "G1" };
            var field = new CNHV2Field { SUID = "T1", Name = "Talhao T" };
            var ring = new CNHV2SpatialPolygon { Type = CNHV2PolygonType.CNHV2_POLYGON_BOUNDARY };
            // The first corner is repeated at the end, which is why the read polygon has five
            // outer-ring points.
            foreach (var (lon, lat) in new[] { (-47.0, -22.0), (-46.99, -22.0), (-46.99, -21.99), (-47.0, -21.99), (-47.0, -22.0) })
                ring.Points.Add(new CNHV2SpatialPoint { Latitude = lat, Longitude = lon });
            field.Boundary.Polygons.Add(new CNHV2BoundaryPolygon { Name = "Contorno", Polygon = ring });
            var ab = new CNHV2Guidance { Name = "AB 1", SwathType = CNHV2SwathType.CNHV2_AB_LINE };
            ab.Points.Add(new CNHV2SpatialPoint { Latitude = -22.0, Longitude = -47.0 });
            ab.Points.Add(new CNHV2SpatialPoint { Latitude = -21.99, Longitude = -47.0 });
            field.Guidances.Add(ab);
            farm.Fields.Add(field);
            card.Farms.Add(farm);
            var log = new CNHV2Dataset();
            // Six samples with applied rates 100 to 105 and elevation 650. Only the last, i = 5,
            // is marked not working.
            for (int i = 0; i < 6; i++)
                log.Samples.Add(new CNHV2DatasetSample { ID = i, Latitude = -21.995, Longitude = -46.995 + i * 0.0001, Elevation = 650,
                    WorkStatus = i == 5 ? CNHV2WorkStatusType.CNHV2WorkStatusTypeNotWorking : CNHV2WorkStatusType.CNHV2WorkStatusTypeOK,
                    Attributes = { new CNHV2Attribute { Type = CNHV2AttributeType.CNHV2AttributeTypeAppliedRate, RawValue = 100.0 + i } } });
            card.Tasks.Add(new CNHV2Task { SUID = "K1", Name = "Plantio", OperationName = "Planting", OperationType = CNHV2OperationType.CNH_PLANTER, FieldSUID = "T1", Datasets = { log } });
            card.WriteCard();

            var f = Open();
            ((CheckBox)Get(f, "ckbWorkStatus")).Checked = false;   // points marked not working are left out
            Choose(f, "CNH", Path.Combine(dir, "Teste.cn1"));
            var items = Tick(f);
            Assert.Contains(items, n => n.Text == "(@BOUNDARIES)");
            Assert.Contains(items, n => n.Text == "(@ABLINES) AB 1");
            Assert.Contains(items, n => n.Text == "(Planting) Plantio");
            var ret = Ok(f);
            // Three featuresets: the boundary, the AB line and the planting log.
            Assert.Equal(3, ret.Featuresets.Count);
            var boundary = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Polygon);
            Assert.Equal("Cliente C", Att(boundary.Features[0], "CLIENT"));
            Assert.Equal(5, ((Teltano.GeoAPI.Polygon)boundary.Features[0]).OuterRing.Count);
            var points = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Point);
            // Six samples less the one not working leave five points.
            Assert.Equal(5, points.Features.Count);
            // The second point is sample i = 1, whose applied rate is 101.
            Assert.Equal(101.0, Att(points.Features[1], "AppliedRate"));
            // The sample elevation of 650 becomes the point's Z.
            Assert.Equal(650.0, ((Teltano.GeoAPI.Point)points.Features[0]).point.Z);
        }

        [Fact]
        public void BrimetoAgCloudIsReadFromTheService()
        {
            using (var server = new BrimetoAgServer())
            {
                ApiURLs._baseApi = server.ApiBase;
                ApiURLs._baseAuth = server.AuthBase;
                ApiURLs._basePlatformUrl = server.PlatformBase;
                string org = server.AddOrganization("Org A");
                var auth = new ApiClient(null, ApiURLs._baseAuth);
                // TokenGenerate is reached through reflection with the Harness binding flags, and
                // its task is waited on synchronously.
                var token = ((Task<Token>)typeof(ApiClient).GetMethod("TokenGenerate", Any).Invoke(auth, new object[] { "ABCDEFGHIJKLMNOPQRSTUVWXYZ012345678" })).GetAwaiter().GetResult();
                ApiCredentials.apiClientAuth = auth;
                // The expiry is the current time plus the token's lifetime in seconds.
                ApiCredentials._apiCredentials = new ApiCredentials { AccessToken = token.AccessToken, RefreshToken = token.RefreshToken, IdToken = token.IdToken, ExpireToken = DateTime.Now.AddSeconds(token.Expiration) };
                var api = ApiCredentials.apiClient = new ApiClient(ApiCredentials._apiCredentials, ApiURLs._baseApi);
                string client = api.CreateClient(org, "Cliente N").GetAwaiter().GetResult().Id;
                string farm = api.CreateFarm(org, "Fazenda N", client).GetAwaiter().GetResult().Id;
                string field = api.CreateField(org, "Talhao N", farm, 100).GetAwaiter().GetResult().Id;
                // The boundary ring has four coordinate pairs, the last repeating the first.
                api.CreateFieldBoundary(org, field, "Contorno", new Api.Polygon { Type = "Polygon", Coordinates = new List<List<List<double>>> {
                    new List<List<double>> { new List<double> { -47.0, -22.0 }, new List<double> { -46.99, -22.0 }, new List<double> { -46.99, -21.99 }, new List<double> { -47.0, -22.0 } } } }).GetAwaiter().GetResult();
                api.CreateAB(org, field, "AB N", new Api.LineString { Type = "LineString", Coordinates = new List<List<double>> { new List<double> { -47.0, -22.0 }, new List<double> { -47.0, -21.99 } } }).GetAwaiter().GetResult();

                var f = Open();
                SetStatic("GarraTix.Models.BRIMETO_AG", "_apiClient", api);   // signed in already
                Choose(f, "BRIMETO_AG", work);
                // The only organization on the server is the one shown in the organization box.
                Assert.Equal("Org A", ((ComboBox)Get(f, "cbxOrgs")).Text);
                Assert.Equal("Talhao N", All(Tree(f).Nodes).Single(n => n.Level == 2).Text);
                var items = Tick(f);
                // If only one item is listed, the status label text is shown as the failure
                // message.
                Assert.True(items.Count > 1, ((ToolStripStatusLabel)Get(f, "lbStatus")).Text);
                Assert.Contains(items, n => n.Text == "(@Adapt_obj_Boundary)");
                Assert.Contains(items, n => n.Text == "(AB) AB N");
                var ret = Ok(f);
                // Only a boundary and an AB line were created, so two featuresets come back.
                Assert.Equal(2, ret.Featuresets.Count);
                var boundary = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Polygon);
                // (-47, -22) lies in zone 23 south, so the boundary is projected into 32723.
                Assert.Equal(32723, boundary.EPSG);
                Assert.Equal("Fazenda N", Att(boundary.Features[0], "FARM"));
                var ab = ret.Featuresets.Single(fs => fs.GeometryType == GeometryType.Line);
                Assert.Equal("AB N", Att(ab.Features[0], "NAME"));
                // Both AB coordinates survive as the line's two points.
                Assert.Equal(2, ((Teltano.GeoAPI.Line)ab.Features[0]).Points.Count);
            }
        }

        [Fact]
        public void Gen4GeoJsonIsListedAndItsReaderChecksItsOwnLicence()
        {
            string gen4 = Path.Combine(work, "usb", "Gen4");
            Directory.CreateDirectory(gen4);
            // Only the two .gjson files should be listed; settings.json must be left out.
            File.WriteAllText(Path.Combine(gen4, "North_Boundary.gjson"), "{ \"type\": \"FeatureCollection\", \"features\": [ { \"type\": \"Feature\", \"geometry\": { \"type\": \"Polygon\", \"coordinates\": [[[-47.0,-22.0],[-46.99,-22.0],[-46.99,-21.99],[-47.0,-22.0]]] }, \"properties\": { \"name\": \"North\" } } ] }");
            File.WriteAllText(Path.Combine(gen4, "North_Flag.gjson"), "{ \"type\": \"FeatureCollection\", \"features\": [ { \"type\": \"Feature\", \"geometry\": { \"type\": \"Point\", \"coordinates\": [-47.0,-22.0] }, \"properties\": { \"name\": \"Rock\" } } ] }");
            File.WriteAllText(Path.Combine(gen4, "settings.json"), "{}");
            var f = Open();
            Choose(f, "RALLARIA", gen4);
            // The node Name holds the file path, so only the file name is compared.
            var listed = Tree(f).Nodes[0].Nodes.Cast<TreeNode>().Select(n => Path.GetFileName(n.Name)).OrderBy(n => n).ToList();
            Assert.Equal(new[] { "North_Boundary.gjson", "North_Flag.gjson" }, listed);
            Tick(f);
            // GEOJSON_IMPORT (038) checks GEOJSON-IMP itself with the secret given: without a licence nothing is read.
            var ret = Ok(f);
            // Nothing was read, so RETURN stays 0.
            Assert.Equal(0, ret.RETURN);
            // Each listed file node is coloured red after the failed read.
            Assert.All(Tree(f).Nodes[0].Nodes.Cast<TreeNode>(), n => Assert.Equal(System.Drawing.Color.Red, n.ForeColor));
            Assert.Single(boxes);   // the "empty" message
        }
    }
}
