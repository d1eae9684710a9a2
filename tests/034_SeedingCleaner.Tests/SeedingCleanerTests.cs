/*
 * Tests the program's login gate and its plane-distance helper, both on an internal utility class
 * reached by reflection. Each test gets a new scratch folder. Session writes a zero-filled session
 * file of a chosen size under it. Check runs the driver executable under mono with that folder as
 * working directory and returns its exit code and output. Only the file's size matters to these
 * tests; its bytes are never set. The distance test calls both Distance overloads directly in this
 * process.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using DotSpatial.Topology;
using Xunit;

namespace SeedingCleaner.Tests
{
    // What is left of the program (internal class Seeding_Cleaner.Utils, reached by reflection): the login
    // gate on the session file of AgroCAD or 4Agri (missing or under 2000 bytes: message and exit), and
    // the plane distance between two points.
    public class SeedingCleanerTests : IDisposable
    {
        /// <summary>
        /// Passing true throws at type initialisation if the class is not found, instead of leaving
        /// a null for later calls; the driver reaches the gate through this same field.
        /// </summary>
        internal static readonly Type Utils = Assembly.Load("SeedingCleaner").GetType("Seeding_Cleaner.Utils", true);
        /// <summary>
        /// xUnit builds a new instance for each test, so each test has its own random folder and no
        /// session file leaks from one test to another.
        /// </summary>
        readonly string work = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

        public SeedingCleanerTests() => Directory.CreateDirectory(work);
        /// <summary>
        /// The recursive delete also removes the session tree that Session built.
        /// </summary>
        public void Dispose() => Directory.Delete(work, true);

        void Session(string product, int bytes)
        {
            string dir = Path.Combine(work, "C:", "Teltano", product, "Config");
            Directory.CreateDirectory(dir);
            File.WriteAllBytes(Path.Combine(dir, "session.agk"), new byte[bytes]);
        }

        (int code, string output) Check(string product)
        {
            // The executable path is quoted so a base folder with spaces stays one argument. With
            // an empty product the command line ends in a space, the driver gets no argument, and
            // it passes an empty string to the gate.
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "034_SeedingCleaner.Tests.exe") + "\" " + product)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                WorkingDirectory = work,
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process p = Process.Start(start))
            {
                // Standard output is read to its end before waiting, so the child can't block on a
                // full pipe while the test waits for it.
                string output = p.StandardOutput.ReadToEnd();
                // Caps the wait at 60 s, so a message box left unanswered fails the test instead
                // of hanging it.
                Assert.True(p.WaitForExit(60000), "the check did not end");
                return (p.ExitCode, output);
            }
        }

        [Fact]
        public void AgroCadSessionOf2000BytesLetsTheProgramGoOn()
        {
            // 2000 bytes is the smallest size the gate accepts; exit code 0 and no message show it
            // passed silently.
            Session("AgroCAD", 2000);

            var (code, output) = Check("/AGROCAD");

            Assert.Equal(0, code);
            Assert.Contains("LOGGED IN", output);
            Assert.DoesNotContain("MESSAGE", output);
        }

        [Fact]
        public void ShortSessionFileEndsTheProgramWithTheLoggedOutMessage()
        {
            // One byte under the limit. The empty switch makes the gate read this default
            // product's file, and the title of the refusal box printed by the driver names the
            // products.
            Session("AgroCAD", 1999);

            var (code, output) = Check("");

            Assert.Equal(1, code);
            Assert.Contains("MESSAGE AgroCAD / 4Agri", output);
            Assert.DoesNotContain("LOGGED IN", output);
        }

        [Fact]
        public void FourAgriIsCheckedOnItsOwnSessionFile()
        {
            // A large file under the other product's folder does not satisfy this switch, so the
            // first run is refused.
            Session("AgroCAD", 5000);

            Assert.Equal(1, Check("/4AGRI").code);

            // Once the switch's own product has a large enough file, the same call passes.
            Session("4Agri", 5000);

            Assert.Equal(0, Check("/4AGRI").code);
        }

        [Fact]
        public void DistanceIsThePlaneDistance()
        {
            MethodInfo byCoordinates = Utils.GetMethod("Distance", new[] { typeof(Coordinate), typeof(Coordinate) });
            MethodInfo byValues = Utils.GetMethod("Distance", new[] { typeof(double), typeof(double), typeof(double), typeof(double) });

            // From (1,1) to (4,5) the offsets are 3 and 4, so the plane distance is 5.
            Assert.Equal(5.0, (double)byCoordinates.Invoke(null, new object[] { new Coordinate(1, 1), new Coordinate(4, 5) }));
            // The arguments run x1, y1, x2, y2: offsets 3 - (-2) = 5 and 12 - 0 = 12 give 13.
            Assert.Equal(13.0, (double)byValues.Invoke(null, new object[] { -2.0, 0.0, 3.0, 12.0 }));
        }
    }
}
