using System.Collections.Generic;
using System.Linq;
using Teltano.FieldData;

namespace Teltano.GeoAPI
{
    public static class BoundaryExtensions
    {
        /// <summary>
        /// One polygon per exterior boundary; each interior becomes a hole of the first exterior
        /// that holds its first vertex (an interior inside none is left out).
        /// </summary>
        public static MultiPolygon CreateMultiPolygon(this List<Boundary> exteriors, List<Boundary> interiors)
        {
            var mp = new MultiPolygon();
            foreach (var ext in exteriors)
                mp.Polygons.Add(new Polygon { OuterRing = ext.Points.ToList() });
            foreach (var inn in interiors ?? new List<Boundary>())
            {
                if (inn.Points == null || inn.Points.Count == 0) continue;
                var host = mp.Polygons.FirstOrDefault(p => BoundaryGrouping.Contains(p.OuterRing, inn.Points[0]));
                host?.InnerRings.Add(new Ring { Points = inn.Points.ToList() });
            }
            return mp;
        }
    }
}
