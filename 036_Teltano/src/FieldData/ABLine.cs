/*
 * Holds a named guidance line from point A to point B with its heading and length.
 */
namespace Teltano.FieldData
{
    public class ABLine
    {
        public Point A { get; set; }
        public Point B { get; set; }
        public double Heading { get; set; }
        public string Name { get; set; }
        public double Length { get; set; }
    }
}
