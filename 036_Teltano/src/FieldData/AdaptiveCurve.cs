using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Teltano.FieldData
{
    /// <summary>
    /// One pass of an adaptive (multi-track) guidance curve. Curves of one set share a Group
    /// ("00" when the set is not numbered).
    /// </summary>
    public class AdaptiveCurve
    {
        public List<Point> Points { get; set; }
        public string Group { get; set; }
        public string Name { get; set; }
    }

    public static class AdaptiveCurveExtension
    {
        /// <summary>
        /// The name most curves of the list carry (first seen wins a tie); null for an empty list.
        /// </summary>
        public static string FindMostCommonName(this List<AdaptiveCurve> LCurves)
        {
            return LCurves?.Where(x => !string.IsNullOrEmpty(x.Name))
                .GroupBy(x => x.Name)
                .OrderByDescending(g => g.Count())
                .Select(g => g.Key)
                .FirstOrDefault();
        }

        /// <summary>
        /// Group of an adaptive curve by name: the group an adaptive of that name already has in
        /// the field of the same client, farm and field; else a trailing number of the name
        /// ("Curve 02" gives "02"); else "00". Returns (name without the number, group).
        /// </summary>
        public static Tuple<string, string> ExtractAdaptiveGroupNumber(List<Field> LFields, string client, string farm, string field, string name)
        {
            var found = LFields?.Where(f => string.Equals(f.ClientName, client, StringComparison.OrdinalIgnoreCase)
                    && string.Equals(f.FarmName, farm, StringComparison.OrdinalIgnoreCase)
                    && string.Equals(f.FieldName, field, StringComparison.OrdinalIgnoreCase))
                .SelectMany(f => f.Adaptives)
                .FirstOrDefault(a => a.Name == name && !string.IsNullOrEmpty(a.Group));
            if (found != null)
                return Tuple.Create(name, found.Group);

            var m = Regex.Match(name ?? "", @"^(.*?)[\s_-]+(\d{1,2})$");
            if (m.Success)
                return Tuple.Create(m.Groups[1].Value, m.Groups[2].Value.PadLeft(2, '0'));
            return Tuple.Create(name, "00");
        }
    }
}
