// Stand-in for OSGeo.MapGuide's coordinate-system catalog, with a small list of systems and datums of its own.
using System.Collections.Generic;
using System.Linq;

namespace OSGeo.MapGuide
{
    public class MgStringCollection
    {
        readonly List<string> items; internal MgStringCollection(List<string> l) { items = l; }
        public string GetItem(int i) => items[i];
        public int GetCount() => items.Count;
    }
    public class MgCoordinateSystemEnum
    {
        readonly List<string> names; int pos; internal MgCoordinateSystemEnum(IEnumerable<string> n) { names = n.ToList(); }
        public MgStringCollection NextName(int count) { var r = names.Skip(pos).Take(count).ToList(); pos += r.Count; return new MgStringCollection(r); }
        public void Reset() { pos = 0; }
    }
    public class MgCoordinateSystemDatum
    {
        internal string code, description, ellipsoid, country, location, source; internal int epsg;
        public int GetEpsgCode() => epsg;
        public string GetDtCode() => code;
        public string GetDescription() => description;
        public string GetEllipsoid() => ellipsoid;
        public string GetCountryOrState() => country;
        public string GetLocation() => location;
        public string GetSource() => source;
    }
    public class MgCoordinateSystem
    {
        public string CsCode { get; internal set; }
        public string Datum { get; internal set; }
        public string DatumDescription { get; internal set; }
        public string Description { get; internal set; }
        public int EpsgCode { get; internal set; }
        public int GetEpsgCode() => EpsgCode;
    }
    public class MgCoordinateSystemDatumDictionary
    {
        public int GetSize() => Catalog.Datums.Count;
        public MgCoordinateSystemEnum GetEnum() => new MgCoordinateSystemEnum(Catalog.Datums.Select(d => d.code));
        public MgCoordinateSystemDatum GetDatum(string code) => Catalog.Datums.First(d => d.code == code);
    }
    public class MgCoordinateSystemDictionary
    {
        public int GetSize() => Catalog.Systems.Count;
        public MgCoordinateSystemEnum GetEnum() => new MgCoordinateSystemEnum(Catalog.Systems.Select(d => d.CsCode));
        public MgCoordinateSystem GetCoordinateSystem(string code) => Catalog.Systems.First(d => d.CsCode == code);
        public bool Has(string code) => Catalog.Systems.Any(d => d.CsCode == code);
    }
    public class MgCoordinateSystemCatalog
    {
        public MgCoordinateSystemDictionary GetCoordinateSystemDictionary() => new MgCoordinateSystemDictionary();
        public MgCoordinateSystemDatumDictionary GetDatumDictionary() => new MgCoordinateSystemDatumDictionary();
    }
    public class MgCoordinateSystemFactory
    {
        public MgCoordinateSystemCatalog GetCatalog() => new MgCoordinateSystemCatalog();
    }

    // The stand-in's own small catalog.
    static class Catalog
    {
        static MgCoordinateSystemDatum D(string c, int e, string d, string el, string co, string lo, string so) =>
            new MgCoordinateSystemDatum { code = c, epsg = e, description = d, ellipsoid = el, country = co, location = lo, source = so };
        /// <summary>
        /// The catalog holds only these four datums and the six systems below, so GetSize, GetEnum
        /// and the lookups see just them, whereas MapGuide's catalog reads its full
        /// coordinate-system library.
        /// </summary>
        internal static readonly List<MgCoordinateSystemDatum> Datums = new List<MgCoordinateSystemDatum>
        {
            D("WGS84", 6326, "World Geodetic System of 1984", "WGS84", "World", "World", "US Defense Mapping Agency"),
            D("SIRGAS2000", 6674, "Sistema de Referencia Geocentrico para las Americas 2000", "GRS1980", "South America", "Latin America", "IBGE"),
            D("SAD69", 6618, "South American Datum of 1969", "GRS1967Modified", "South America", "South America", "IBGE"),
            D("Corrego-Alegre", 6225, "Corrego Alegre", "International1924", "Brazil", "Brazil", "IBGE"),
        };
        static MgCoordinateSystem C(string c, int e, string d, string dt) =>
            new MgCoordinateSystem { CsCode = c, EpsgCode = e, Description = d, Datum = dt, DatumDescription = Datums.First(x => x.code == dt).description };
        internal static readonly List<MgCoordinateSystem> Systems = new List<MgCoordinateSystem>
        {
            C("LL84", 4326, "WGS84 datum, Latitude-Longitude; Degrees", "WGS84"),
            C("UTM84-22S", 32722, "UTM with WGS84, Zone 22 South", "WGS84"),
            C("UTM84-23S", 32723, "UTM with WGS84, Zone 23 South", "WGS84"),
            C("SIRGAS2000.UTM-22S", 31982, "SIRGAS 2000, UTM Zone 22 South", "SIRGAS2000"),
            C("SIRGAS2000.UTM-23S", 31983, "SIRGAS 2000, UTM Zone 23 South", "SIRGAS2000"),
            C("SAD69.UTM-23S", 29193, "SAD69, UTM Zone 23 South", "SAD69"),
        };
    }
}
