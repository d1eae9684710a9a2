namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;
    using System;

    /// <summary>
    /// A guidance line as the service returns it: the fields of GuidanceLinePost that are read, plus the
    /// resource's own state. Geometry is parsed again by its type (LineString).
    /// </summary>
    public class GuidanceLine
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("isRetired")]
        public bool IsRetired { get; set; }

        [JsonProperty("modifiedAt")]
        public DateTime ModifiedAt { get; set; }

        [JsonProperty("fieldId")]
        public string FieldId { get; set; }

        [JsonProperty("type")]
        public string Type { get; set; }

        [JsonProperty("numberOfSwaths")]
        public int? NumberOfSwaths { get; set; }

        [JsonProperty("origin")]
        public Point Origin { get; set; }

        [JsonProperty("geometry")]
        public Geometry Geometry { get; set; }
    }
}
