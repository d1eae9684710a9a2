// Stands in for DotSpatial.Projections 1.x (not served by a registry): ProjectionInfo, KnownCoordinateSystems
// and Reproject, with only the members the parts call. The transforms are done by ProjNET, which has no EPSG
// table: the WKT of the codes callers use (4326, 4674, WGS 84 UTM 326xx/327xx, SIRGAS 2000 UTM 319xx,
// 3857) is built here from the zone; a .prj read from disk is handed to ProjNET as it is.
using System;
using System.Globalization;
using ProjNet.CoordinateSystems;
using ProjNet.CoordinateSystems.Transformations;

namespace DotSpatial.Projections
{
    public class ProjectionInfo
    {
        const string WgsGeog = "GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";
        const string SirgasGeog = "GEOGCS[\"GCS_SIRGAS_2000\",DATUM[\"D_SIRGAS_2000\",SPHEROID[\"GRS_1980\",6378137.0,298.257222101],TOWGS84[0,0,0,0,0,0,0]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";

        CoordinateSystem _cs;

        public string Name { get; set; }
        public int AuthorityCode { get; set; }
        public bool IsLatLon { get; set; }
        /// <summary>ESRI WKT as written to a .prj.</summary>
        public string Wkt { get; private set; }

        public ProjectionInfo() { }

        ProjectionInfo(string name, string wkt, int code, bool latLon)
        {
            Name = name; Wkt = wkt; AuthorityCode = code; IsLatLon = latLon;
        }

        public static ProjectionInfo FromAuthorityCode(string authority, int code)
        {
            if (!string.Equals(authority, "EPSG", StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("Unknown authority " + authority);
            return FromEpsgCode(code);
        }

        public static ProjectionInfo FromEpsgCode(int code)
        {
            if (code == 4326) return new ProjectionInfo("GCS_WGS_1984", WgsGeog, 4326, true);
            if (code == 4674) return new ProjectionInfo("GCS_SIRGAS_2000", SirgasGeog, 4674, true);
            if (code == 3857)
                return new ProjectionInfo("WGS_1984_Web_Mercator_Auxiliary_Sphere",
                    "PROJCS[\"WGS_1984_Web_Mercator_Auxiliary_Sphere\"," + WgsGeog + ",PROJECTION[\"Popular_Visualisation_Pseudo_Mercator\"],PARAMETER[\"False_Easting\",0.0],PARAMETER[\"False_Northing\",0.0],PARAMETER[\"Central_Meridian\",0.0],PARAMETER[\"Scale_Factor\",1.0],PARAMETER[\"Latitude_Of_Origin\",0.0],UNIT[\"Meter\",1.0]]", 3857, false);
            if (code >= 32601 && code <= 32660) return Utm("WGS_1984", WgsGeog, code - 32600, false, code);
            if (code >= 32701 && code <= 32760) return Utm("WGS_1984", WgsGeog, code - 32700, true, code);
            // SIRGAS 2000 / UTM: 31965-31976 are zones 11N-22N, 31977-31985 zones 17S-25S; 6210/6211 are 23N/24N.
            if (code >= 31965 && code <= 31976) return Utm("SIRGAS_2000", SirgasGeog, code - 31965 + 11, false, code);
            if (code >= 31977 && code <= 31985) return Utm("SIRGAS_2000", SirgasGeog, code - 31977 + 17, true, code);
            if (code == 6210 || code == 6211) return Utm("SIRGAS_2000", SirgasGeog, code - 6210 + 23, false, code);
            // Any code outside the few above throws NotSupportedException here, while DotSpatial
            // resolves EPSG codes from its embedded authority table.
            throw new NotSupportedException("EPSG " + code + " is not held by this projection table");
        }

        static ProjectionInfo Utm(string datum, string geog, int zone, bool south, int code)
        {
            string name = datum + "_UTM_Zone_" + zone + (south ? "S" : "N");
            string wkt = "PROJCS[\"" + name + "\"," + geog + ",PROJECTION[\"Transverse_Mercator\"],PARAMETER[\"False_Easting\",500000.0],PARAMETER[\"False_Northing\"," + (south ? "10000000.0" : "0.0") +
                "],PARAMETER[\"Central_Meridian\"," + (zone * 6 - 183).ToString(CultureInfo.InvariantCulture) + ".0],PARAMETER[\"Scale_Factor\",0.9996],PARAMETER[\"Latitude_Of_Origin\",0.0],UNIT[\"Meter\",1.0]]";
            return new ProjectionInfo(name, wkt, code, false);
        }

        /// <summary>Reads the "+proj=longlat" and "+proj=utm +zone=N [+south]" forms on WGS84 / GRS80 (SIRGAS 2000).</summary>
        public static ProjectionInfo FromProj4String(string proj4)
        {
            string s = " " + proj4.ToLowerInvariant().Replace("\t", " ") + " ";
            bool sirgas = s.Contains("+ellps=grs80") || s.Contains("sirgas");
            if (s.Contains("+proj=longlat") || s.Contains("+proj=latlong"))
                return FromEpsgCode(sirgas ? 4674 : 4326);
            if (s.Contains("+proj=utm"))
            {
                int i = s.IndexOf("+zone=") + 6;
                int zone = int.Parse(s.Substring(i, s.IndexOf(' ', i) - i), CultureInfo.InvariantCulture);
                bool south = s.Contains("+south");
                if (sirgas) return Utm("SIRGAS_2000", SirgasGeog, zone, south, south ? 31960 + zone : 31954 + zone);
                return Utm("WGS_1984", WgsGeog, zone, south, (south ? 32700 : 32600) + zone);
            }
            // Every proj4 projection other than longlat and UTM throws here, whereas DotSpatial
            // parses the general proj4 parameter set into a ProjectionInfo.
            throw new NotSupportedException("proj4 string not handled: " + proj4);
        }

        /// <summary>A projection read from a .prj file.</summary>
        public static ProjectionInfo FromEsriString(string wkt)
        {
            var p = new ProjectionInfo { Wkt = wkt.Trim() };
            p._cs = (CoordinateSystem)new CoordinateSystemFactory().CreateFromWkt(p.Wkt);
            p.Name = p._cs.Name;
            p.IsLatLon = p._cs is GeographicCoordinateSystem;
            p.AuthorityCode = (int)p._cs.AuthorityCode;
            return p;
        }

        /// <summary>
        /// Gives back the stored text as it was given, or null for an instance made with the public
        /// parameterless constructor, whereas DotSpatial composes the ESRI WKT from the
        /// projection's parameters.
        /// </summary>
        public string ToEsriString() { return Wkt; }

        internal CoordinateSystem CoordinateSystem
        {
            get { return _cs ?? (_cs = (CoordinateSystem)new CoordinateSystemFactory().CreateFromWkt(Wkt)); }
        }
    }

    public static class KnownCoordinateSystems
    {
        public static class Geographic
        {
            public static class World
            {
                public static ProjectionInfo WGS1984 { get { return ProjectionInfo.FromEpsgCode(4326); } }
            }
        }
    }

    public static class Reproject
    {
        /// <summary>Transforms the interleaved x,y pairs of xy (and z, when given) in place, from point startIndex on.</summary>
        public static void ReprojectPoints(double[] xy, double[] z, ProjectionInfo source, ProjectionInfo dest, int startIndex, int numPoints)
        {
            var mt = new CoordinateTransformationFactory().CreateFromCoordinateSystems(source.CoordinateSystem, dest.CoordinateSystem).MathTransform;
            for (int i = startIndex; i < startIndex + numPoints; i++)
            {
                double x = xy[2 * i], y = xy[2 * i + 1];
                if (z != null)
                {
                    double h = z[i];
                    mt.Transform(ref x, ref y, ref h);
                    z[i] = h;
                }
                else mt.Transform(ref x, ref y);
                xy[2 * i] = x; xy[2 * i + 1] = y;
            }
        }
    }
}
