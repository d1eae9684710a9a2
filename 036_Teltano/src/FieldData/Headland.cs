/*
 * Holds one headland: boundary type, point list, name, offset, optional rate and a boundary
 * identifier.
 */
using System.Collections.Generic;

namespace Teltano.FieldData
{
    public class Headland
    {
        public Boundary.BoundaryType Type { get; set; }
        public List<Point> Points { get; set; }
        public string Name { get; set; }
        public double Offset { get; set; }
        public double? Rate { get; set; }
        public string BoundaryID { get; set; }
    }
}
