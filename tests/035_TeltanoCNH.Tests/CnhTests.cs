/*
 * Checks that each ExportCN1 overload refuses when no licence is held. A field with one square
 * boundary is also written as JSON for the path-based overload. Each call runs inside
 * AnswerAlerts, which records and closes every message box the call shows. The test then checks
 * the three false results, one alert per call with its text, the static flag left false, and that
 * no card folder was created.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Newtonsoft.Json;
using Teltano.CNH;
using Teltano.FieldData;
using Xunit;
using FPoint = Teltano.FieldData.Point;

namespace CnhTests
{
    /// <summary>
    /// ExportCN1 checks CNH-EXP inside each call, with no cached result a test could set, so its card
    /// building can't be reached here without a licence: the test shows each overload refusing.
    /// </summary>
    public class CnhTests : IDisposable
    {
        /// <summary>
        /// A random name under the temp folder, so parallel runs of the class don't share files.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "cnh_" + Path.GetRandomFileName());
        public CnhTests() { Directory.CreateDirectory(dir); }
        /// <summary>
        /// Errors are swallowed, so a file still held open can't turn cleanup into a test failure.
        /// </summary>
        public void Dispose() { try { Directory.Delete(dir, true); } catch { } }

        /// <summary>
        /// Gives five points: the four corners of a d-sized square from (x, y), then the first
        /// point again to close the ring.
        /// </summary>
        static List<FPoint> Square(double x, double y, double d) =>
            new List<FPoint> { new FPoint(x, y), new FPoint(x + d, y), new FPoint(x + d, y + d), new FPoint(x, y + d), new FPoint(x, y) };

        /// <summary>Runs the call with a timer that answers (and records) the message boxes it shows.</summary>
        static T AnswerAlerts<T>(Func<T> call, List<string> alerts)
        {
            // A WinForms timer ticks only through the thread's message loop. A modal box runs such
            // a loop, so the tick reaches the box while call is still blocked inside it.
            var timer = new Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                    if (f.GetType().Name == "MessageBoxForm")
                    {
                        // The text is read from a private field. If that field is missing, null is
                        // added, and the later Contains check fails on it.
                        alerts.Add(f.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)?.GetValue(f) as string);
                        // Setting DialogResult on a modal form closes it, which lets the blocked
                        // call go on.
                        f.DialogResult = DialogResult.OK;
                    }
            };
            timer.Start();
            // The timer is stopped in finally, so it can't keep answering boxes after the call has
            // thrown.
            try { return call(); } finally { timer.Stop(); }
        }

        [Fact]
        public void EveryOverloadRefusesWithoutLicence()
        {
            var fields = new List<Field> { new Field { ClientName = "C", FarmName = "F", FieldName = "T", Boundaries = new List<Boundary> { new Boundary { Type = Boundary.BoundaryType.Field, Points = Square(-47, -22, 0.01) } } } };
            string json = Path.Combine(dir, "fields.json");
            File.WriteAllText(json, JsonConvert.SerializeObject(fields));
            var alerts = new List<string>();
            // The three overloads take the JSON file path, the in-memory list, and the list with a
            // product type.
            Assert.False(AnswerAlerts(() => CNH_EXPORT.ExportCN1("LICENSE_SECRET", Path.Combine(dir, "card"), true, 15, json), alerts));
            Assert.False(AnswerAlerts(() => CNH_EXPORT.ExportCN1("LICENSE_SECRET", Path.Combine(dir, "card"), true, 15, fields), alerts));
            Assert.False(AnswerAlerts(() => CNH_EXPORT.ExportCN1("LICENSE_SECRET", Path.Combine(dir, "card"), true, 15, fields, CNH_EXPORT.ProductType.SPRAY), alerts));
            Assert.False(CNH_EXPORT.authorized);
            // Exactly three alerts means each refusal shows one box, and nothing else opens one.
            Assert.Equal(3, alerts.Count);
            Assert.All(alerts, a => Assert.Contains("Invalid License", a));
            Assert.False(Directory.Exists(Path.Combine(dir, "card")));
        }
    }
}
