/*
 * Maps a name, a field id, a line geometry and an optional productive flag to the JSON keys named
 * in each attribute.
 */
using Newtonsoft.Json;

namespace Teltano.BRIMETO.AgAPI.Models
{
    internal class AdaptiveCurvePost
    {
        [JsonProperty(PropertyName = "name")]
        public string Name { get; set; }

        [JsonProperty(PropertyName = "fieldId")]
        public string FieldId { get; set; }

        [JsonProperty(PropertyName = "geometry")]
        public LineString Geometry { get; set; }

        /// <summary>
        /// Nullable, so when the flag is unset it stays null rather than reading as false.
        /// </summary>
        [JsonProperty(PropertyName = "isProductive")]
        public bool? IsProductive { get; set; }
    }
}
