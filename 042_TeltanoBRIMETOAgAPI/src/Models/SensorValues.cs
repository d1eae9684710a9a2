/*
 * Holds one page of sensor values in Result, plus the Bookmark for the next page.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace Teltano.BRIMETO.AgAPI.Models
{
    public class SensorValues
    {
        [JsonProperty(PropertyName = "result")]
        public List<SensorValue> Result { get; set; }

        [JsonProperty(PropertyName = "bookmark")]
        public Bookmark Bookmark { get; set; }
    }
}
