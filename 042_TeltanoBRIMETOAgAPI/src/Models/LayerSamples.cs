/*
 * Holds one page of layer samples in Result, plus the Bookmark for the next page.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace Teltano.BRIMETO.AgAPI.Models
{
    public class LayerSamples
    {
        [JsonProperty(PropertyName = "result")]
        public List<LayerSample> Result { get; set; }

        [JsonProperty(PropertyName = "bookmark")]
        public Bookmark Bookmark { get; set; }
    }
}
