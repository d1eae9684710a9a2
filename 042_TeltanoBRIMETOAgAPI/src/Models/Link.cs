/*
 * Maps one link with its target, relation and HTTP method. The property names are lowercase,
 * matching their JSON keys.
 */
using Newtonsoft.Json;

namespace Teltano.BRIMETO.AgAPI.Models
{
    public class Link
    {
        [JsonProperty(PropertyName = "href")]
        public string href { get; set; }

        [JsonProperty(PropertyName = "rel")]
        public string rel { get; set; }

        [JsonProperty(PropertyName = "method")]
        public string method { get; set; }
    }
}
