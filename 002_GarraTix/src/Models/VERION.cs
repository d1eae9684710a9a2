using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Teltano.GeoAPI;

namespace GarraTix.Models
{
    /// <summary>
    /// A Verion display's work register (one WorkReg.txt per work folder): the vendor's layout is not to be had,
    /// so it is read as the delimited text it is taken to be — a header line, then one logged point a line,
    /// fields split by ';', tab or ',', latitude/longitude in the columns whose names start with "lat"/"lon",
    /// every other column an attribute (numbers read with the invariant culture).
    /// </summary>
    internal class VERION
    {
        internal static bool ckbAtts = true;
        internal static int _percent = 100;
        internal static double _fator = 1;

        internal static (bool, Featureset, int) ImportVerion(string file, int epsg)
        {
            var fs = new Featureset(GeometryType.Point) { EPSG = epsg };
            var lines = File.ReadAllLines(file).Where(l => l.Trim().Length > 0).ToList();
            if (lines.Count < 2) return (false, fs, epsg);
            char sep = new[] { ';', '\t', ',' }.First(c => lines[0].Contains(c) || c == ',');
            var header = lines[0].Split(sep).Select(h => h.Trim()).ToList();
            int iLat = header.FindIndex(h => h.StartsWith("lat", StringComparison.OrdinalIgnoreCase));
            int iLon = header.FindIndex(h => h.StartsWith("lon", StringComparison.OrdinalIgnoreCase));
            if (iLat < 0 || iLon < 0) return (false, fs, epsg);
            var inv = CultureInfo.InvariantCulture;
            for (int n = 1; n < lines.Count; n++)
            {
                if (_percent != 100)
                {
                    double resto = n % _fator;
                    if (resto == 0 || resto > 1) continue;
                }
                var cols = lines[n].Split(sep);
                if (cols.Length < header.Count) continue;
                if (!double.TryParse(cols[iLat], NumberStyles.Float, inv, out double lat) || !double.TryParse(cols[iLon], NumberStyles.Float, inv, out double lon)) continue;
                if (fs.Features.Count == 0)
                {
                    var check = IMPORT.CS_CHECK(lat, lon, epsg);
                    if (!check.Item1) return (false, fs, epsg);
                    epsg = fs.EPSG = check.Item2;
                }
                var feat = new Teltano.GeoAPI.Point { point = CS_Convertion.Reproject(new Teltano.FieldData.Point(lon, lat), 4326, epsg) };
                feat.Attributes.Add(new Teltano.GeoAPI.Attribute("NAME", new DirectoryInfo(Path.GetDirectoryName(Path.GetFullPath(file))).Name));
                if (ckbAtts)
                    for (int i = 0; i < header.Count; i++)
                        if (i != iLat && i != iLon)
                            feat.Attributes.Add(new Teltano.GeoAPI.Attribute(header[i],
                                double.TryParse(cols[i], NumberStyles.Float, inv, out double v) ? (object)v : cols[i].Trim()));
                fs.AddFeature(feat);
            }
            return (fs.Features.Count > 0, fs, epsg);
        }
    }
}
