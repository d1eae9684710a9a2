/*
 * Carries a name, a field id, a point geometry and an optional productive flag, each bound to its
 * JSON key for Newtonsoft.Json.
 */
using Newtonsoft.Json;

namespace Teltano.BRIMETO.AgAPI.Models
{
    internal class FlagPost
    {
        [JsonProperty(PropertyName = "name")]
        public string Name { get; set; }

        [JsonProperty(PropertyName = "fieldId")]
        public string FieldId { get; set; }

        [JsonProperty(PropertyName = "geometry")]
        public Point Geometry { get; set; }
        
        [JsonProperty(PropertyName = "isProductive")]
        public bool? IsProductive { get; set; }
    }
}
