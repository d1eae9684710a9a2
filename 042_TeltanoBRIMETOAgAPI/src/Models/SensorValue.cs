/*
 * Maps one sensor reading as a key, a numeric value and a unit.
 */
using Newtonsoft.Json;

namespace Teltano.BRIMETO.AgAPI.Models
{
    public class SensorValue
    {
        [JsonProperty(PropertyName = "key")]
        public string Key { get; set; }

        [JsonProperty(PropertyName = "value")]
        public double Value { get; set; }

        /// <summary>
        /// The property is named Unit, but its JSON key is "units".
        /// </summary>
        [JsonProperty(PropertyName = "units")]
        public string Unit { get; set; }
    }
}
