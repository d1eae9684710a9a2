namespace Teltano.BRIMETO.AgAPI.Models
{
    using Newtonsoft.Json;
    using System.Collections.Generic;

    /// <summary>
    /// A list of polygons, each a list of rings of positions (GeoJSON MultiPolygon).
    /// </summary>
    public class MultiPolygon : Geometry
    {
        [JsonProperty("coordinates")]
        public List<List<List<List<double>>>> Coordinates { get; set; }
    }
}
