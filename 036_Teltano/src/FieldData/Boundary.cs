using System.Collections.Generic;

namespace Teltano.FieldData
{
    /// <summary>
    /// A field boundary. An Internal boundary may be marked passable and may carry an optional
    /// rate.
    /// </summary>
    public class Boundary
    {
        public enum BoundaryType
        {
            // Other spellings callers use, one meaning each; the order keeps Mono's ToString()
            // on External and Internal.
            EXTERNAL = 0, Exterior = 0, Field = 0, Regular = 0,
            External = 0,
            INTERNAL = 1,
            Internal = 1,
            Interior = 1, Obstacle = 1
        }

        public BoundaryType Type { get; set; }
        public List<Point> Points { get; set; }
        public string Name { get; set; }
        public double Area { get; set; }
        public bool Passable { get; set; }
        public double? Rate { get; set; }
    }
}
