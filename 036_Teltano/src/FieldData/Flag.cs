/*
 * Pairs a name with a single Point.
 */
namespace Teltano.FieldData
{
    public class Flag
    {
        public Point Point { get; set; }
        public string Name { get; set; }
    }
}
