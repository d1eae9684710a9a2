using System.Collections.Generic;
using System.Linq;

namespace Teltano.GeoAPI
{
    public static class FeaturesetExtensions
    {
        /// <summary>
        /// Gives every feature the same attribute names, in the order they first appear over the
        /// features; an attribute a feature lacks is added with a null value.
        /// </summary>
        public static void AddMissingFields(this List<dynamic> features)
        {
            var names = new List<string>();
            foreach (Feature f in features)
                foreach (var a in f.Attributes)
                    if (!names.Contains(a.Name))
                        names.Add(a.Name);
            foreach (Feature f in features)
            {
                var have = f.Attributes;
                f.Attributes = names.Select(n => have.FirstOrDefault(a => a.Name == n) ?? new Attribute(n, null)).ToList();
            }
        }
    }
}
