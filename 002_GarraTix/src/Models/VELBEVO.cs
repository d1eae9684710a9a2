using System.Collections.Generic;
using System.IO;
using System.Linq;
using Teltano.GeoAPI;

namespace GarraTix.Models
{
    /// <summary>
    /// Velbevo field packages (a zip per field of shapefiles with an .ini whose NAME is "FIELD-Farm-Client", as
    /// 008's VELBEVO_EXPORT writes them): client, farm and field become attributes of what is read.
    /// </summary>
    internal class VELBEVO
    {
        /// <summary>CLIENT/FARM/FIELD from the NAME line of the .ini beside the shapefile.</summary>
        internal static Featureset AddCFTAtts(Featureset fs, string file)
        {
            string ini = Directory.GetFiles(Path.GetDirectoryName(file), "*.ini").FirstOrDefault();
            if (ini == null) return fs;
            string name = File.ReadAllLines(ini).Where(l => l.StartsWith("NAME=")).Select(l => l.Substring(5)).FirstOrDefault() ?? "";
            var parts = name.Split('-');
            return parts.Length == 3 ? BRIMETO.AddAtts(fs, parts[2], parts[1], parts[0]) : BRIMETO.AddAtts(fs, null, null, name);
        }

        /// <summary>One unzipped package shapefile, read and reprojected, with its client/farm/field.</summary>
        internal static List<Featureset> ReadVelbevoZip(string file, int epsgIn, int epsgOut)
        {
            var fs = Teltano.Shapefile.Reader.ReadSHPNoAutoFix(file, true, false, epsgIn, epsgOut);
            return fs.Features.Count > 0 ? new List<Featureset> { AddCFTAtts(fs, file) } : new List<Featureset>();
        }
    }
}
