namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;

    /// <summary>
    /// Body of a boundary create or update: one polygon for a field.
    /// </summary>
    internal class BoundaryPost
    {
        [JsonProperty("fieldId")]
        public string FieldId { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("geometry")]
        public Polygon Geometry { get; set; }
    }
}
