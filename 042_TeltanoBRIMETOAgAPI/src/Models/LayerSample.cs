/*
 * Maps one layer sample, holding its session, creation time, geometry and sensor readings.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace Teltano.BRIMETO.AgAPI.Models
{
    public class LayerSample
    {
        [JsonProperty(PropertyName = "sessionId")]
        public string SessionId { get; set; }

        [JsonProperty(PropertyName = "createdAt")]
        public DateTime CreatedAt { get; set; }

        /// <summary>
        /// Declared as object, so Newtonsoft.Json fills it with an untyped JToken that callers must
        /// inspect or convert.
        /// </summary>
        [JsonProperty(PropertyName = "geometry")]
        public object Geometry { get; set; }

        [JsonProperty(PropertyName = "sensorValues")]
        public List<SensorValue> SensorValues { get; set; }
    }
}
