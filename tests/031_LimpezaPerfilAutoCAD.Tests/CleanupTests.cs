using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace Limpeza_Perfil_AutoCAD.Tests
{
    // The cleanup deletes the temp folder, registry keys and profile folders: it runs only in a
    // child process whose HOME, TMPDIR and machine registry are scratch folders.
    public class CleanupTests
    {
        readonly string work = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        string Home => Path.Combine(work, "home");
        string Temp => Path.Combine(work, "tmp");
        string UserRegistry => Path.Combine(Home, ".mono", "registry", "CurrentUser");

        public CleanupTests()
        {
            Directory.CreateDirectory(Path.Combine(Temp, "old"));
            File.WriteAllText(Path.Combine(Temp, "old.tmp"), "x");
            Key("teltano", "UserName", "joao");
            Key("teltano/agrocad/joao", "Perfil", "1");
            Key("software/autodesk/autocad", "CurVer", "R24.0");
            foreach (string dir in new[] { ".config/Autodesk/AutoCAD 2020", ".config/Autodesk/Vault", ".local/share/Autodesk/C3D 2020" })
                Directory.CreateDirectory(Path.Combine(Home, dir));
        }

        void Key(string key, string name, string value)
        {
            string dir = Path.Combine(UserRegistry, key);
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "values.xml"), $"<values><value name=\"{name}\" type=\"string\">{value}</value></values>");
        }

        string Clean(params string[] args)
        {
            var start = new ProcessStartInfo("mono", $"\"{Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "031_LimpezaPerfilAutoCAD.Tests.exe")}\" {string.Join(" ", args)}")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            start.EnvironmentVariables["HOME"] = Home;
            start.EnvironmentVariables["TMPDIR"] = Temp;
            start.EnvironmentVariables["XDG_CONFIG_HOME"] = Path.Combine(Home, ".config");
            start.EnvironmentVariables["XDG_DATA_HOME"] = Path.Combine(Home, ".local", "share");
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(work, "machine");
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process p = Process.Start(start))
            {
                string output = p.StandardOutput.ReadToEnd() + p.StandardError.ReadToEnd();
                Assert.True(p.WaitForExit(60000));
                return output;
            }
        }

        [Fact]
        public void UserCleanupEmptiesTempAndDeletesUserKeysAndCadFolders()
        {
            string output = Clean("Yes", "ckbRegUser", "ckbFolderUser");

            Assert.Contains("LIMPEZA CONCLUÍDA!", output);
            Assert.Contains("FORAM APAGADOS", output);
            Assert.False(File.Exists(Path.Combine(Temp, "old.tmp")));
            Assert.False(Directory.Exists(Path.Combine(Temp, "old")));
            Assert.False(Directory.Exists(Path.Combine(UserRegistry, "teltano", "agrocad", "joao")));
            Assert.False(Directory.Exists(Path.Combine(UserRegistry, "software", "autodesk", "autocad")));
            Assert.True(File.Exists(Path.Combine(UserRegistry, "teltano", "values.xml")));
            Assert.False(Directory.Exists(Path.Combine(Home, ".config/Autodesk/AutoCAD 2020")));
            Assert.False(Directory.Exists(Path.Combine(Home, ".local/share/Autodesk/C3D 2020")));
            Assert.True(Directory.Exists(Path.Combine(Home, ".config/Autodesk/Vault")));
        }

        [Fact]
        public void ReinstallCleanupAnsweredNoDeletesNothing()
        {
            string output = Clean("No", "ckbRegUser", "ckbRegInstall");

            Assert.True(output.Contains("MESSAGE Atenção"), output);
            Assert.DoesNotContain("LIMPEZA CONCLUÍDA!", output);
            Assert.True(File.Exists(Path.Combine(Temp, "old.tmp")));
            Assert.True(Directory.Exists(Path.Combine(UserRegistry, "software", "autodesk", "autocad")));
        }
    }
}
