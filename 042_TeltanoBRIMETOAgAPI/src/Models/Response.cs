using Newtonsoft.Json;
using System.Collections.Generic;
namespace Teltano.BRIMETO.AgAPI.Models
{
    /// <summary>
    /// Untyped page wrapper.
    /// </summary>
    public class Response
    {
        /// <summary>
        /// The result contains a list of your objects.
        /// </summary>
        [JsonProperty(PropertyName = "result")]
        public List<object> Result { get; set; }

        /// <summary>
        /// The bookmark is a reference for the next set of items
        /// </summary>
        [JsonProperty(PropertyName = "bookmark")]
        public Bookmark Bookmark { get; set; }
    }
}
