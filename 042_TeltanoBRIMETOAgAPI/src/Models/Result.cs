namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;
    using System.Collections.Generic;

    /// <summary>
    /// Answer to a create call: the id of the new resource.
    /// </summary>
    public class Result
    {
        [JsonProperty("links")]
        public List<Link> Links { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }
    }
}
