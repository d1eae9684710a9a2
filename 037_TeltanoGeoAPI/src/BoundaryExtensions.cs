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
                var host = mp.Polygons.FirstOrDefault(p => Inside(inn.Points[0], p.OuterRing));
                host?.InnerRings.Add(new Ring { Points = inn.Points.ToList() });
            }
            return mp;
        }

        static bool Inside(FieldData.Point p, List<FieldData.Point> ring)
        {
            bool inside = false;
            for (int i = 0, j = ring.Count - 1; i < ring.Count; j = i++)
                if ((ring[i].Y > p.Y) != (ring[j].Y > p.Y)
                    && p.X < (ring[j].X - ring[i].X) * (p.Y - ring[i].Y) / (ring[j].Y - ring[i].Y) + ring[i].X)
                    inside = !inside;
            return inside;
        }
    }
}
