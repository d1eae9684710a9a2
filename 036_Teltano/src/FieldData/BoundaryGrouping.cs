using System.Collections.Generic;
using System.Linq;

namespace Teltano.FieldData
{
    public static class BoundaryGrouping
    {
        /// <summary>
        /// Groups each exterior boundary with the exterior headlands, interior boundaries and their
        /// headlands that lie inside it. Each pair holds, as indexes into the lists: the exterior,
        /// then its k headlands (or one null slot when k is 0), then interior boundary / interior
        /// headland (or null) pairs. numberOfExternalHeadlands holds k for each pair.
        /// </summary>
        public static (List<List<int?>> pairs, IList<int> numberOfExternalHeadlands) GroupExternalBoundariesWithInternalAndHeadlands(
            this List<Boundary> extBnd, List<Headland> extHead, List<Boundary> intBnd, List<Headland> intHead)
        {
            var pairs = new List<List<int?>>();
            var numberOfExternalHeadlands = new List<int>();
            var usedHead = new HashSet<int>();
            var usedInt = new HashSet<int>();
            for (int e = 0; e < (extBnd?.Count ?? 0); e++)
            {
                var ring = extBnd[e].Points;
                if (ring == null || ring.Count < 3) continue;
                var pair = new List<int?> { e };
                int k = 0;
                for (int h = 0; h < (extHead?.Count ?? 0); h++)
                    if (!usedHead.Contains(h) && Inside(extHead[h].Points, ring)) { pair.Add(h); usedHead.Add(h); k++; }
                if (k == 0) pair.Add(null);
                for (int i = 0; i < (intBnd?.Count ?? 0); i++)
                {
                    if (usedInt.Contains(i) || !Inside(intBnd[i].Points, ring)) continue;
                    usedInt.Add(i);
                    pair.Add(i);
                    int? head = null;
                    for (int h = 0; h < (intHead?.Count ?? 0) && head == null; h++)
                        if (intHead[h].Points != null && intHead[h].Points.Count > 2 && Inside(intBnd[i].Points, intHead[h].Points) && Inside(intHead[h].Points, ring))
                            head = h;
                    pair.Add(head);
                }
                pairs.Add(pair);
                numberOfExternalHeadlands.Add(k);
            }
            return (pairs, numberOfExternalHeadlands);
        }

        /// <summary>True when most points of the shape lie inside the ring (even-odd rule).</summary>
        static bool Inside(List<Point> shape, List<Point> ring)
        {
            if (shape == null || shape.Count == 0 || ring == null || ring.Count < 3) return false;
            return shape.Count(p => Contains(ring, p)) * 2 > shape.Count;
        }

        /// <summary>True when p lies inside the ring (even-odd rule).</summary>
        public static bool Contains(List<Point> ring, Point p)
        {
            bool inside = false;
            for (int i = 0, j = ring.Count - 1; i < ring.Count; j = i++)
                if ((ring[i].Y > p.Y) != (ring[j].Y > p.Y) &&
                    p.X < (ring[j].X - ring[i].X) * (p.Y - ring[i].Y) / (ring[j].Y - ring[i].Y) + ring[i].X)
                    inside = !inside;
            return inside;
        }
    }
}
