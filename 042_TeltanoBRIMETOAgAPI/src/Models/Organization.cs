namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;
    using System.Collections.Generic;

    /// <summary>
    /// An organization the signed-in user may work in; its Id goes into every resource path.
    /// </summary>
    public class Organization
    {
        [JsonProperty("links")]
        public List<Link> Links { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }
    }
}
