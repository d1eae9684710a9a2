/*
 * Holds one page of organizations in Result, with Bookmark marking where the next page starts.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace Teltano.BRIMETO.AgAPI.Models
{
    public class Organizations
    {
        [JsonProperty(PropertyName = "result")]
        public List<Organization> Result { get; set; }

        [JsonProperty(PropertyName = "bookmark")]
        public Bookmark Bookmark { get; set; }
    }
}
