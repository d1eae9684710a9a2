using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Xunit;

// Runs HarvestCalibration.exe as a process (mono) on one JSON line per mode and reads its JSON answer.
public class HarvestCalibrationTests
{
    // Calibration buffer in the stand-in's layout: 3 points after a zero force of 500,
    // 56 lb/bu at 15.5 % moisture, forage crop factors 1.0, 0.8, 1.2, 0.9, 1.1, 0.7.
    static byte[] Buffer()
    {
        var ms = new MemoryStream();
        Action<byte[]> put = b => ms.Write(b, 0, b.Length);
        put(BitConverter.GetBytes((ushort)3));
        put(BitConverter.GetBytes((ushort)500));
        put(BitConverter.GetBytes(56f));
        put(BitConverter.GetBytes(15.5f));
        var points = new[] { (2000, 5f), (8000, 20f), (20000, 40f), (0, 0f), (0, 0f), (0, 0f), (0, 0f), (0, 0f) };
        foreach (var p in points) { put(BitConverter.GetBytes((ushort)p.Item1)); put(BitConverter.GetBytes(p.Item2)); }
        foreach (var f in new[] { 1.0f, 0.8f, 1.2f, 0.9f, 1.1f, 0.7f }) put(BitConverter.GetBytes(f));
        Assert.Equal(84, ms.Length);
        return ms.ToArray();
    }

    static (int code, string output, string error) Run(string mode)
    {
        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HarvestCalibration.exe");
        string line = "{\"mode\":\"" + mode + "\",\"is_cnh\":false,\"byte_buffer\":[" +
            string.Join(",", Buffer()) + "],\"crop_id\":2,\"moisture_percent\":20}";
        var psi = new ProcessStartInfo("mono", "\"" + exe + "\"")
        {
            UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true
        };
        using (var p = Process.Start(psi))
        {
            p.StandardInput.WriteLine(line);
            p.StandardInput.Close();
            var err = p.StandardError.ReadToEndAsync();
            string output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return (p.ExitCode, output, err.Result);
        }
    }

    static double Number(string json, string name)
    {
        return double.Parse(Regex.Match(json, "\"" + name + "\":([-0-9.Ee+]+)").Groups[1].Value, System.Globalization.CultureInfo.InvariantCulture);
    }

    static string[] Segments(string json, string list)
    {
        var m = Regex.Match(json, "\"" + list + "\":\\[(.*?)\\]");
        return Regex.Matches(m.Groups[1].Value, "\\{.*?\\}").Cast<Match>().Select(x => x.Value).ToArray();
    }

    [Fact]
    public void Grain_GivesMoistureWeightAndFlowSegments()
    {
        var r = Run("Grain");
        Assert.True(r.code == 0, r.error);
        // 56 lb/bu at 15.5 % is 56 * 84.5 / 80 at 20 %.
        Assert.Equal(59.15, Number(r.output, "crop_weight"), 6);
        var s0 = Segments(r.output, "sample_flow_0");
        Assert.Equal(4, s0.Length);
        Assert.Equal(0, Number(s0[0], "min_force"));
        Assert.Equal(501, Number(s0[1], "min_force"));
        // 5 lb/s over 1500 force units, taken at 0 % moisture relative to 15.5 %.
        Assert.Equal(5.0 / 1500 * 100 / 84.5, Number(s0[1], "flow_increment"), 9);
        Assert.Equal(15.0 / 6000 * 100 / 84.5, Number(s0[2], "flow_increment"), 9);
        Assert.Equal(20.0 / 12000 * 100 / 84.5, Number(s0[3], "flow_increment"), 9);
        Assert.Single(Segments(r.output, "sample_flow_100"));
    }

    [Fact]
    public void Cane_GivesOneCurve()
    {
        var r = Run("Cane");
        Assert.True(r.code == 0, r.error);
        Assert.Equal(56, Number(r.output, "crop_weight"), 6);
        var s0 = Segments(r.output, "sample_flow_0");
        Assert.Equal(4, s0.Length);
        Assert.Equal(8001, Number(s0[3], "min_force"));
        Assert.Equal(20.0 + 20.0 / 12000, Number(s0[3], "min_flow"), 6);
        Assert.Empty(Segments(r.output, "sample_flow_100"));
    }

    [Fact]
    public void Forage_UsesCropFactor()
    {
        var r = Run("Forage");
        Assert.True(r.code == 0, r.error);
        Assert.Equal(59.15 * 1.2, Number(r.output, "crop_weight"), 4);
        var s0 = Segments(r.output, "sample_flow_0");
        Assert.Equal(4, s0.Length);
        Assert.Equal(1.2 * 5.0 / 1500 * 100 / 84.5, Number(s0[1], "flow_increment"), 6);
    }

    [Fact]
    public void UnknownMode_Throws()
    {
        var r = Run("Oats");
        Assert.NotEqual(0, r.code);
        Assert.Contains("Invalid mode: Oats", r.error);
        Assert.Equal("", r.output.Trim());
    }
}
