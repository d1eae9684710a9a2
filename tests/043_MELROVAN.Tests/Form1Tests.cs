/*
 * Call Form1's static helpers straight on an in-memory drawing, without running a command. They
 * cover angle and polar-point geometry, and runoff classification that adds copies of drop
 * polylines on ENXURRADA layers and later erases them.
 */
using System;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Xunit;

namespace MELROVAN.Tests
{
    // MELROVAN.Form1, called by 004's rain simulation: geometry helpers and the runoff classification of waterdrops.
    public class Form1Tests
    {
        [Fact]
        public void AnglesAndPolarPoints()
        {
            // (0,0) to (1,1) is 45 degrees, and going 2 units at 90 degrees from (1,1) lands on
            // (1,3).
            Assert.Equal(Math.PI / 4, Form1.angpts(new Point2d(0, 0), new Point2d(1, 1)), 12);
            var p = Form1.PolarPoints(new Point2d(1, 1), Math.PI / 2, 2);
            Assert.Equal(1, p.X, 12);
            Assert.Equal(3, p.Y, 12);
        }

        [Fact]
        public void Runoff_ClassifiedByLength_ThenErased()
        {
            var db = new Database();
            // A document wrapping this database is made active before the helpers run.
            Application.DocumentManager.MdiActiveDocument = new Document(db);
            var drops = new ObjectIdCollection();
            foreach (var len in new[] { 10.0, 30, 60, 100 })
                drops.Add(Acad.Add(db, Acad.Poly(false, "0", 0, 0, len, 0)));
            Form1.Classifica_Enxurrada_OC(drops, true);
            var flows = Acad.All<Polyline>(db).Where(p => p.Layer.StartsWith("ENXURRADA")).OrderBy(p => p.Length).ToArray();
            Assert.Equal(new[] { "ENXURRADA FRACA", "ENXURRADA MODERADA", "ENXURRADA FORTE", "ENXURRADA VIOLENTA" }, flows.Select(p => p.Layer).ToArray());
            Assert.Equal(new byte[] { 255, 0, 0 }, new[] { flows[3].Color.Red, flows[3].Color.Green, flows[3].Color.Blue });
            // Four drops plus four classified copies; erasing the runoff leaves the four drops.
            Assert.Equal(8, Acad.All<Polyline>(db).Length);
            Form1.ApagaEnxurrada();
            Assert.Equal(4, Acad.All<Polyline>(db).Length);
        }
    }
}
