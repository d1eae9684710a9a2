/*
 * Wraps one page of field operations in Result, with Bookmark marking where the next page starts.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace Teltano.BRIMETO.AgAPI.Models
{
    public class FieldOperations
    {
        [JsonProperty(PropertyName = "result")]
        public List<FieldOperation> Result { get; set; }

        [JsonProperty(PropertyName = "bookmark")]
        public Bookmark Bookmark { get; set; }
    }
}
