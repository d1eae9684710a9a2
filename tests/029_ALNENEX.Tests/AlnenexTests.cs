using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using DotSpatial.Data;
using Xunit;

namespace ALNENEX.Tests
{
    // Read a delimited text file: preview, columns typed, LAT/LONG/ELEV picked by their headers;
    // Import: earlier CSV.* removed, a PointZ shapefile CSV.shp (long → X, lat → Y, elevation → Z,
    // DMS converted) with the columns as attributes, and the note CSV.txt (coordinate-system code, 1/0 for
    // attributes); WGS 84 is written as the projection only when no coordinate system is selected.
    public class AlnenexTests : IDisposable
    {
        readonly string work = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        string Dados => Path.Combine(work, "C:", "Teltano", "AgroCAD", "Dados");

        public AlnenexTests()
        {
            string config = Path.Combine(work, "C:", "Teltano", "AgroCAD", "Config");
            Directory.CreateDirectory(config);
            Directory.CreateDirectory(Dados);
            Directory.CreateDirectory(Path.Combine(work, "C:", "Teltano", "AgroCAD", "Interface", "Languages"));
            // The language and coordinate files as 046 and 029 ship them.
            File.Copy(Shipped("046_AGKTranslationLoader/data/AgroCAD/Config/LANGUAGE.txt"), Path.Combine(config, "LANGUAGE.txt"));
            File.Copy(Shipped("046_AGKTranslationLoader/data/AgroCAD/Interface/Languages/pt-BR.txt"),
                Path.Combine(work, "C:", "Teltano", "AgroCAD", "Interface", "Languages", "pt-BR.txt"));
            File.Copy(Shipped("029_ALNENEX/data/AgroCAD/Config/COORDS-pt-BR.AGROCAD"), Path.Combine(config, "COORDS-pt-BR.AGROCAD"));
        }

        static string Shipped(string file, [CallerFilePath] string src = "") => Path.Combine(Path.GetDirectoryName(src), "..", "..", file);

        public void Dispose() => Directory.Delete(work, true);

        string Run(string csv, Dictionary<string, string> env)
        {
            File.WriteAllText(Path.Combine(work, "pontos.csv"), csv);
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "029_ALNENEX.Tests.exe") + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                WorkingDirectory = work,
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            start.EnvironmentVariables["AL_CSV"] = Path.Combine(work, "pontos.csv");
            foreach (var pair in env) start.EnvironmentVariables[pair.Key] = pair.Value;
            using (Process p = Process.Start(start))
            {
                string output = p.StandardOutput.ReadToEnd();
                Assert.True(p.WaitForExit(120000), "ALNENEX did not end");
                return output;
            }
        }

        string[] Note() => File.ReadAllLines(Path.Combine(Dados, "CSV.txt")).Select(l => l.Trim('\uFEFF')).ToArray();

        [Fact]
        public void SemicolonFileBecomesPointZShapefileWithTypedAttributes()
        {
            File.WriteAllText(Path.Combine(Dados, "CSV.old"), "earlier output");

            string output = Run("Ponto;Latitude;Longitude;Elevacao;Cultura\nP1;-23.25;-46.5;700.5;soja\n\nP2;-23.35;-46.6;710;milho\n",
                new Dictionary<string, string> { ["AL_COORD"] = "23" });

            Assert.Contains("COLUMNS Ponto,Latitude,Longitude,Elevacao,Cultura", output);
            Assert.Contains("PICKED 1 2 3", output);
            Assert.Contains("ROWS 2", output);
            Assert.Contains("COORDS WGS 84,SIRGAS 2000,WGS 84 / Pseudo-Mercator,SIRGAS 2000 / UTM zone 11N,", output);
            Assert.False(File.Exists(Path.Combine(Dados, "CSV.old")));
            IFeatureSet fs = FeatureSet.Open(Path.Combine(Dados, "CSV.shp"));
            Assert.Equal(CoordinateType.Z, fs.CoordinateType);
            Assert.Equal(2, fs.Features.Count);
            var c = fs.Features[1].Coordinates[0];
            Assert.Equal((-46.6, -23.35, 710.0), (c.X, c.Y, c.Z));
            Assert.Equal(new[] { "Ponto", "Latitude", "Longitude", "Elevacao", "Cultura" }, fs.GetColumns().Select(k => k.ColumnName));
            Assert.Equal(typeof(double), fs.GetColumn("Elevacao").DataType);
            Assert.Equal(typeof(string), fs.GetColumn("Cultura").DataType);
            Assert.Equal("milho", fs.Features[1].DataRow["Cultura"]);
            Assert.Equal(700.5, fs.Features[0].DataRow["Elevacao"]);
            // A coordinate system was selected: its code goes to the note, and no .prj is written.
            Assert.Equal(new[] { "31983", "1" }, Note());
            Assert.Null(fs.Projection.Name);
        }

        [Fact]
        public void DmsCommaFileWithoutSystemIsSavedAsWgs84WithoutAttributes()
        {
            Run("LAT,LONG,ALTITUDE\n23d 15' 00\" S,46d 30' 00\" W,712\n",
                new Dictionary<string, string> { ["AL_DELIM"] = "rbVirgula", ["AL_COORD"] = "-1", ["AL_ATT"] = "0" });

            IFeatureSet fs = FeatureSet.Open(Path.Combine(Dados, "CSV.shp"));
            var c = fs.Features.Single().Coordinates[0];
            Assert.Equal(-46.5, c.X, 9);
            Assert.Equal(-23.25, c.Y, 9);
            Assert.Equal(712.0, c.Z);
            Assert.DoesNotContain(fs.GetColumns(), k => k.ColumnName == "LAT");
            Assert.Equal(new[] { "", "0" }, Note());
            Assert.Equal("GCS_WGS_1984", fs.Projection.Name);
        }

        [Fact]
        public void CommaDecimalCultureReadsPointDecimals()
        {
            Run("Lat;Long;Valor\n-23.5;-46.25;1.5\n",
                new Dictionary<string, string> { ["AL_COORD"] = "0", ["LANG"] = "pt_BR.UTF-8" });

            IFeatureSet fs = FeatureSet.Open(Path.Combine(Dados, "CSV.shp"));
            Assert.Equal(-46.25, fs.Features[0].Coordinates[0].X);
            Assert.Equal(0.0, fs.Features[0].Coordinates[0].Z);
            Assert.Equal(1.5, fs.Features[0].DataRow["Valor"]);
            Assert.Equal(new[] { "4326", "1" }, Note());
        }

        [Fact]
        public void EachPointKeepsTheAttributesOfItsOwnRow()
        {
            // P2 has no longitude and gives no point; P3 has a cell past the header's.
            Run("Ponto;Lat;Long\nP1;-23.25;-46.5\nP2;-23.3;\nP3;-23.35;-46.6;extra\nP4;-23.4;-46.7\n",
                new Dictionary<string, string> { ["AL_COORD"] = "0" });

            IFeatureSet fs = FeatureSet.Open(Path.Combine(Dados, "CSV.shp"));
            Assert.Equal(new[] { "P1", "P3", "P4" }, fs.Features.Select(f => (string)f.DataRow["Ponto"]));
            Assert.Equal(-46.7, fs.Features[2].Coordinates[0].X);
        }

        [Fact]
        public void DmsWithZeroDegreesKeepsItsHemisphere()
        {
            Run("LAT,LONG\n0d 30' 00\" S,46d 30' 00\" W\n",
                new Dictionary<string, string> { ["AL_DELIM"] = "rbVirgula", ["AL_COORD"] = "0" });

            IFeatureSet fs = FeatureSet.Open(Path.Combine(Dados, "CSV.shp"));
            Assert.Equal(-0.5, fs.Features.Single().Coordinates[0].Y, 9);
        }
    }
}
