/*
 * Start the host executable under Mono with a CAD-style command line. The script it runs must load
 * the plug-in, convert 4096 with k876 and save the drawing.
 */
using System;
using System.Diagnostics;
using System.IO;
using Autodesk.AutoCAD.DatabaseServices;
using Xunit;

namespace MELROVAN.Tests
{
    // The stand-in host itself (acad.exe) started as 016 starts the CAD: /ld <AecBase.dbx> /product "C3D" /b <script>;
    // the script loads the plug-in, opens a drawing, runs a command with its answer and saves.
    public class HostStartTests
    {
        [Fact]
        public void StartedWithScript_LoadsPluginRunsCommandSaves()
        {
            var dir = Acad.Dir();
            Directory.CreateDirectory(Path.Combine(dir, "c:/teltano/agrocad/temp"));
            new Database().SaveAs(Path.Combine(dir, "d.dwj"), DwgVersion.Current);
            // 4096 answers k876, so HANTEMP should read 1000, its hexadecimal form.
            File.WriteAllText(Path.Combine(dir, "c:/teltano/agrocad/temp/intcad.scr"),
                "NETLOAD " + Acad.Plugin.Replace('/', '\\') + "\nOPEN d.dwj\nk876\n4096\nQSAVE\nQUIT\n");
            var host = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "acad.exe");
            var start = new ProcessStartInfo("mono", "\"" + host + "\" /ld \"" + AppDomain.CurrentDomain.BaseDirectory + "\\AecBase.dbx\" /product \"C3D\" /b \"c:\\teltano\\agrocad\\temp\\intcad.scr\"")
            { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardInput = true };
            // MONO_IOMAP=all lets Mono resolve the Windows drive letters, backslashes and letter
            // case in these paths.
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            string output;
            using (var p = Process.Start(start))
            {
                // Standard input is closed at once, so all answers have to come from the script.
                p.StandardInput.Close();
                output = p.StandardOutput.ReadToEnd();
                // The host must exit within 60 seconds, after the script's QUIT.
                Assert.True(p.WaitForExit(60000));
            }
            Console.WriteLine(output);
            Assert.Contains("(/product C3D)", output);
            Assert.Contains("Loaded MELROVAN", output);
            var doc = new Autodesk.AutoCAD.ApplicationServices.Document(Acad.Load(dir));
            Assert.Equal("1000", doc.GetLispSymbol("HANTEMP"));
        }
    }
}
