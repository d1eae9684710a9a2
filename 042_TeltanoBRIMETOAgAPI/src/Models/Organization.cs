namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;

    /// <summary>
    /// An organization the signed-in user may work in; its Id goes into every resource path.
    /// </summary>
    public class Organization
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }
    }
}
