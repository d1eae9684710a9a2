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
            External,
            Internal,
            // Other spellings callers use, one meaning each.
            EXTERNAL = External, Exterior = External, Field = External, Regular = External,
            INTERNAL = Internal, Interior = Internal, Obstacle = Internal
        }

        public BoundaryType Type { get; set; }
        public List<Point> Points { get; set; }
        public string Name { get; set; }
        public double Area { get; set; }
        public bool Passable { get; set; }
        public double? Rate { get; set; }
    }
}
