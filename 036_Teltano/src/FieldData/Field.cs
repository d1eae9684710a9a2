/*
 * Gathers a field's boundaries, headlands and guidance data under client, farm and field names.
 * Names default to "NoName" and each list starts empty rather than null, so a new field accepts
 * items at once.
 */
using System.Collections.Generic;

namespace Teltano.FieldData
{
    public class Field
    {
        public string ClientName { get; set; } = "NoName";
        public string FarmName { get; set; } = "NoName";
        public string FieldName { get; set; } = "NoName";
        public List<Boundary> Boundaries { get; set; } = new List<Boundary>();
        public List<Headland> Headlands { get; set; } = new List<Headland>();
        public List<AdaptiveCurve> Adaptives { get; set; } = new List<AdaptiveCurve>();
        public List<ABCurve> ABCurves { get; set; } = new List<ABCurve>();
        public List<ABLine> ABLines { get; set; } = new List<ABLine>();
        public List<Flag> Flags { get; set; } = new List<Flag>();  
    }
}
