/*
 * Runs the built program under mono with argument strings that lack a valid mode or its arguments,
 * and checks that it exits with code 2 and writes its usage line to standard error.
 */
using System.Diagnostics;
using Xunit;

namespace GarraTix.Tests
{
    public class ProgramTests
    {
        [Theory]
        [InlineData("")]
        [InlineData("/X secret 4326")]
        [InlineData("/W secret 4326")]
        public void WithoutAModeItsArgumentsTheStartOpensNothing(string args)
        {
            var start = new ProcessStartInfo("mono", "\"" + typeof(IMPORT).Assembly.Location + "\" " + args)
            { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (var p = Process.Start(start))
            {
                // Standard error is read to its end before waiting, so a full pipe cannot hold the
                // process while the test waits on it.
                string err = p.StandardError.ReadToEnd();
                Assert.True(p.WaitForExit(60000));
                Assert.Equal(2, p.ExitCode);
                Assert.Contains("usage: GarraTix /R secret EPSG [result.json] | /W secret EPSG fields.json", err);
            }
        }
    }
}
