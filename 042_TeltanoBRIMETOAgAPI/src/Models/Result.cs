namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;

    /// <summary>
    /// Answer to a create call: the id of the new resource.
    /// </summary>
    public class Result
    {
        [JsonProperty("id")]
        public string Id { get; set; }
    }
}
