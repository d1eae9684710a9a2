using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CNHVoyager2;
using Newtonsoft.Json;
using Teltano.CNH;
using Teltano.FieldData;
using Xunit;
using FPoint = Teltano.FieldData.Point;

namespace CnhTests
{
    /// <summary>
    /// J035: ExportCN1 checks CNH-EXP inside each call, with no cached result a test could set, so its card
    /// building can't be reached here without a licence: the tests show each overload refusing, and the
    /// card stand-in keeping what the calls ExportCN1 makes write (OpenCard reads back what WriteCard wrote).
    /// </summary>
    public class CnhTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "cnh_" + Path.GetRandomFileName());
        public CnhTests() { Directory.CreateDirectory(dir); }
        public void Dispose() { try { Directory.Delete(dir, true); } catch { } }

        static List<FPoint> Square(double x, double y, double d) =>
            new List<FPoint> { new FPoint(x, y), new FPoint(x + d, y), new FPoint(x + d, y + d), new FPoint(x, y + d), new FPoint(x, y) };

        /// <summary>Runs the call with a timer that answers (and records) the message boxes it shows.</summary>
        static T AnswerAlerts<T>(Func<T> call, List<string> alerts)
        {
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                    if (f.GetType().Name == "MessageBoxForm")
                    {
                        alerts.Add(f.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)?.GetValue(f) as string);
                        f.DialogResult = DialogResult.OK;
                    }
            };
            timer.Start();
            try { return call(); } finally { timer.Stop(); }
        }

        [Fact]
        public void EveryOverloadRefusesWithoutLicence()
        {
            var fields = new List<Field> { new Field { ClientName = "C", FarmName = "F", FieldName = "T", Boundaries = new List<Boundary> { new Boundary { Type = Boundary.BoundaryType.Field, Points = Square(-47, -22, 0.01) } } } };
            string json = Path.Combine(dir, "fields.json");
            File.WriteAllText(json, JsonConvert.SerializeObject(fields));
            var alerts = new List<string>();
            Assert.False(AnswerAlerts(() => CNH_EXPORT.ExportCN1("LICENSE_SECRET", Path.Combine(dir, "card"), true, 15, json), alerts));
            Assert.False(AnswerAlerts(() => CNH_EXPORT.ExportCN1("LICENSE_SECRET", Path.Combine(dir, "card"), true, 15, fields), alerts));
            Assert.False(AnswerAlerts(() => CNH_EXPORT.ExportCN1("LICENSE_SECRET", Path.Combine(dir, "card"), true, 15, fields, CNH_EXPORT.ProductType.SPRAY), alerts));
            Assert.False(CNH_EXPORT.authorized);
            Assert.Equal(3, alerts.Count);
            Assert.All(alerts, a => Assert.Contains("Invalid License", a));
            Assert.False(Directory.Exists(Path.Combine(dir, "card")));
        }

        [Fact]
        public void ProductTypeNamesOf002AreJoined()
        {
            Assert.Equal(CNH_EXPORT.ProductType.LIQUID, CNH_EXPORT.ProductType.SPRAY);
            Assert.Equal(CNH_EXPORT.ProductType.DRY, CNH_EXPORT.ProductType.SPREAD);
        }

        /// <summary>Builds a card through the setup calls as ExportCN1 makes them.</summary>
        static string WriteCard(string folder)
        {
            ICNHV2SetupCard setup = null;
            CNHV2ClassFactory.CreateInstanceLic("key", ref setup);
            Directory.CreateDirectory(folder);
            setup.OpenCard(folder);
            ICNHV2SetupGrower grower = null;
            setup.SetupGrowerCollection.NewSetupGrower(ref grower, V2_SUID.GenerateSUID());
            grower.Name = "Cliente";
            ICNHV2SetupFarm farm = null;
            setup.SetupFarmCollection.NewSetupFarm(ref farm, V2_SUID.GenerateSUID());
            farm.SetupGrower = grower;
            farm.Name = "Fazenda";
            ICNHV2SetupField field = null;
            farm.SetupFieldCollection.NewSetupField(ref field, V2_SUID.GenerateSUID());
            field.Name = "Talhao";
            field.Area = 12.5;
            var poly = field.SetupBoundary.NewSetupBoundaryPolygon(CNHV2PolygonType.CNHV2_POLYGON_BOUNDARY);
            poly.Name = "Limite";
            ICNHV2SpatialPoint p = null;
            foreach (var q in Square(-47, -22, 0.01)) poly.SpatialPolygon.SpatialPointCollection.NewPoint(q.Y, q.X, ref p);
            field.SetupBoundary.CreateDatum().EPSG = 4326;
            var obs = field.GetAdditionalInterface(CNHV2DAdditionalInterface.MACHDATA_ADDITIONAL_INTF_OBSTACLE).NewSetupObstacle(CNHV2PolygonType.CNHV2_POLYGON_OBSTACLE);
            obs.Name = "Lago";
            obs.ObstacleType = CNHV2ObstacleType.CNHV2_OBSTACLE_PASSABLE;
            foreach (var q in Square(-46.996, -21.996, 0.002)) obs.SpatialPolygon.SpatialPointCollection.NewPoint(q.Y, q.X, ref p);
            for (int i = 1; i <= 2; i++)
            {
                var g = field.SetupGuidanceCollection.NewSetupGuidance();
                g.SwathType = CNHV2SwathType.CNHV2_ADAPTIVE_CURVE;
                g.SwathGroup = "GRP1";
                g.SwathNumber = i;
                g.Name = "Multi1";
                g.SpatialPointCollection.NewPoint(-22 + i * 0.001, -47, ref p);
                g.SpatialPointCollection.NewPoint(-22 + i * 0.001, -46.99, ref p);
            }
            ICNHV2SetupProduct product = null;
            setup.SetupProductCollection.NewSetupProduct(ref product, V2_SUID.GenerateSUID());
            product.Form = CNHV2ProductForm.PF_Liquid;
            var rx = field.SetupPrescriptionCollection.NewPrescription(V2_SUID.GenerateSUID());
            rx.NewPolygon(0.008).SpatialPointCollection.NewPoint(-22, -47, ref p);
            setup.WriteCard();
            return Path.Combine(folder, setup.CardName);
        }

        [Fact]
        public void CardReadsBackWhatWasWritten()
        {
            string card = WriteCard(dir);
            Assert.True(File.Exists(Path.Combine(card, "index.vy1")));
            Assert.True(Directory.Exists(Path.Combine(card, "shared")));

            CNHV2ClassFactory.CreateInstanceLic("key", out ICNHV2Card read);
            read.OpenCard(card);
            Assert.Equal(1, read.FarmCollection.Count);
            var farm = read.FarmCollection.Entry(0);
            Assert.Equal("Cliente", farm.GrowerName);
            Assert.Equal("Fazenda", farm.Name);
            var field = farm.FieldCollection.Entry(0);
            Assert.Equal("Talhao", field.Name);
            Assert.Equal(12.5, field.Area);
            Assert.Same(farm, field.Farm);
            var bp = field.Boundary.BoundaryPolygonCollection.Entry(0);
            Assert.Equal("Limite", bp.Name);
            Assert.Equal(CNHV2PolygonType.CNH_BOUNDARY_POLYGON, bp.SpatialPolygon.Type);
            Assert.Equal(5, bp.SpatialPolygon.SpatialPointCollection.Count);
            Assert.Equal(-46.99, bp.SpatialPolygon.SpatialPointCollection.Entry(1).Longitude, 9);
            ICNHV2ObstacleColl obs = field.GetAdditionalInterface(CNHV2DAdditionalInterface.CNH_ADDITIONAL_INTERFACE_OBSTACLE_COLL);
            Assert.Equal("Lago", obs.Cast<ICNHV2Obstacle>().Single().Name);
            var guides = field.GuidanceCollection;
            Assert.Equal(2, guides.Count);
            Assert.Equal("GRP1", guides[1].SwathGroup);
            Assert.Equal(2u, guides[1].SwathNumber);
            Assert.True(guides[0].SUID != guides[1].SUID);
            string s = guides[0].SUID;
            uint u = guides[0].SUID;
            Assert.Equal(Convert.ToUInt32(s, 16), u);
            Assert.Equal(0, read.TaskCollection.Count);
        }

        [Fact]
        public void TasksAreCopiedIntoANewCard()
        {
            // A card with a logged task, written by the stand-in, is copied into a new setup card as the merge does.
            string old = WriteCard(dir);
            CNHV2ClassFactory.CreateInstanceLic("key", out ICNHV2Card oldCard);
            oldCard.OpenCard(old);
            var task = new CNHV2Task { SUID = "T1", Name = "Colheita", OperationName = "Harvest", OperationType = CNHV2OperationType.CNH_HARVESTER };
            var ds = new CNHV2Dataset();
            ds.Samples.Add(new CNHV2DatasetSample { ID = 1, Latitude = -22, Longitude = -47, WorkStatus = CNHV2WorkStatusType.CNH_WS_OK,
                Attributes = { new CNHV2Attribute { Type = CNHV2AttributeType.CNH_AT_MOISTURE, RawValue = 13.5 } } });
            task.Datasets.Add(ds);
            ICNHV2Task added = null;
            ((ICNHV2SetupField)oldCard.FarmCollection.Entry(0).FieldCollection.Entry(0)).SetupTaskCollection.AddTask(task, ref added);

            // The merge's copy (CopyCardContents): grower, farm, field, guidance and task into a new setup card.
            ICNHV2SetupCard setup = null;
            CNHV2ClassFactory.CreateInstanceLic("key", ref setup);
            string target = Path.Combine(dir, "new");
            Directory.CreateDirectory(target);
            setup.OpenCard(target);
            ICNHV2SetupGrower sg = null;
            setup.SetupGrowerCollection.AddGrower(oldCard.GrowerCollection.Entry(0), ref sg);
            var farm = oldCard.FarmCollection.Entry(0);
            ICNHV2SetupFarm sf = null;
            string farmSuid = farm.SUID;
            setup.SetupFarmCollection.IsFarmInColl(ref farmSuid, ref sf);
            Assert.Null(sf);
            setup.SetupFarmCollection.AddFarm(farm, ref sf);
            ICNHV2SetupField sfd = null;
            var field = farm.FieldCollection.Entry(0);
            sf.SetupFieldCollection.AddField(field, ref sfd);
            for (int g = 0; g < field.GuidanceCollection.Count; g++)
            {
                ICNHV2SetupGuidance sgd = null;
                sfd.SetupGuidanceCollection.AddGuidance(field.GuidanceCollection.Entry(g), ref sgd);
            }
            for (int t0 = 0; t0 < field.TaskCollection.Count; t0++)
            {
                ICNHV2Task st = null;
                sfd.SetupTaskCollection.AddTask(field.TaskCollection.Entry(t0), ref st);
            }
            setup.WriteCard();
            string copy = Path.Combine(target, setup.CardName);
            CNHV2ClassFactory.CreateInstanceLic("key", out ICNHV2Card read);
            read.OpenCard(copy);
            Assert.True(File.Exists(Path.Combine(copy, "shared", "tasks", "data", "T1.tdo")));
            ICNHV2Task t = null;
            string suid = "T1";
            read.TaskCollection.IsTaskInColl(ref suid, ref t);
            Assert.Equal("Talhao", t.Field.Name);
            Assert.Equal("Fazenda", t.Field.Farm.Name);
            Assert.Equal("Cliente", t.Field.Farm.GrowerName);
            Assert.Equal(2, t.Field.GuidanceCollection.Count);
            Assert.Equal(2, t.Field.GuidanceCollection[1].Name == "Multi1" ? t.Field.GuidanceCollection[1].SpatialPointCollection.Count : -1);
            Assert.True(t.HasSpatialData);
            var sample = t.DatasetCollection[0].DatasetSampleCollection[0];
            Assert.Equal("OK", sample.WorkStatus.ToString().Substring(19));
            var attr = sample.AttributeCollection.Cast<ICNHV2Attribute>().Single();
            Assert.Equal("Moisture", attr.Type.ToString().Substring(18));
            double v = attr.Value;
            Assert.Equal(13.5, v);
        }
    }
}
