using System.Collections.Generic;
using System.Linq;
using AGE;
using Teltano.FieldData;
using Teltano.GeoAPI;

namespace GarraTix
{
    /// <summary>
    /// Export is limited to the areas registered for the account (AGENGINE.AGE_ALLOWED_LIMITS, one
    /// "client#farm#field" key each, as the area server hands them out): fields and features of other areas are dropped.
    /// </summary>
    internal static class AllowOrBlockAreas
    {
        static string Key(string client, string farm, string field) => client + "#" + farm + "#" + field;

        static bool Allowed(string key) => AGENGINE.AGE_ALLOWED_LIMITS != null && AGENGINE.AGE_ALLOWED_LIMITS.Contains(key);

        internal static List<Teltano.FieldData.Field> AllowedAreas(List<Teltano.FieldData.Field> fields) =>
            fields.Where(f => Allowed(Key(f.ClientName, f.FarmName, f.FieldName))).ToList();

        internal static List<Featureset> AllowedAreas(List<Featureset> featuresets)
        {
            foreach (var fs in featuresets)
                fs.Features.RemoveAll(f => !Allowed(Key(Value(f, "CLIENT"), Value(f, "FARM"), Value(f, "FIELD"))));
            return featuresets.Where(fs => fs.Features.Count > 0).ToList();
        }

        static string Value(dynamic feature, string name) => ((Feature)feature).GetAttribute(name)?.Value?.ToString();

        /// <summary>
        /// Sends the fields not yet registered, with their size in hectares, to the area server to be registered;
        /// only the list the server hands back (AGENGINE.AGE_ALLOWED_LIMITS) ever allows an area.
        /// </summary>
        internal static void RegisterAreas(List<Teltano.FieldData.Field> fields, int epsg)
        {
            var areas = new Dictionary<string, double>();
            foreach (var f in fields.Where(f => !Allowed(Key(f.ClientName, f.FarmName, f.FieldName))))
            {
                string key = Key(f.ClientName, f.FarmName, f.FieldName);
                areas[key] = (areas.ContainsKey(key) ? areas[key] : 0) + f.Boundaries
                    .Where(b => b.Type == Teltano.FieldData.Boundary.BoundaryType.External).Sum(b => b.Points.Area()) / 10000.0;
            }
            if (areas.Count > 0)
                new AGAreaManager.AREAS("&&^cei2;;", "ha").RegisterAreas(areas);
        }
    }
}
