namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;

    /// <summary>
    /// A client (grower) of an organization, with the ids of its farms.
    /// </summary>
    public class Client
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("isRetired")]
        public bool IsRetired { get; set; }

        [JsonProperty("farmIds")]
        public string[] FarmIds { get; set; }
    }
}
