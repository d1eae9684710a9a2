namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;

    /// <summary>
    /// Body of the file metadata POST; the answer carries the new "fileId".
    /// </summary>
    internal class FilePost
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("type")]
        public FileDataType Type { get; set; }
    }
}
