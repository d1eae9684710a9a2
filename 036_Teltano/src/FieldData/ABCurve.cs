/*
 * Holds a named guidance curve as a list of points with its heading and length.
 */
using System.Collections.Generic;

namespace Teltano.FieldData
{
    public class ABCurve
    {
        public List<Point> Points { get; set; }
        public double Heading { get; set; }
        public string Name { get; set; }
        public double Length { get; set; }
    }
}
