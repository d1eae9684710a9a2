namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// A client (grower) of an organization, with the ids of its farms.
    /// </summary>
    public class Client
    {
        [JsonProperty("links")]
        public List<Link> Links { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("isRetired")]
        public bool IsRetired { get; set; }

        [JsonProperty("modifiedAt")]
        public DateTime ModifiedAt { get; set; }

        [JsonProperty("farmIds")]
        public string[] FarmIds { get; set; }
    }
}
