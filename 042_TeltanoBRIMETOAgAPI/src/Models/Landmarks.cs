/*
 * Holds one page of landmarks in Result, plus the Bookmark for fetching the next page.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace Teltano.BRIMETO.AgAPI.Models
{
    public class Landmarks
    {
        [JsonProperty(PropertyName = "result")]
        public List<Landmark> Result { get; set; }

        [JsonProperty(PropertyName = "bookmark")]
        public Bookmark Bookmark { get; set; }
    }
}
