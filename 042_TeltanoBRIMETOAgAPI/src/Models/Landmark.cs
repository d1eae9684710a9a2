/*
 * Maps one landmark read from JSON: its links, retirement flag and modification time alongside its
 * field id and geometry. Landmarks holds a page of these.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace Teltano.BRIMETO.AgAPI.Models
{
    public class Landmark
    {
        [JsonProperty(PropertyName = "links")]
        public List<Link> Links { get; set; }

        [JsonProperty(PropertyName = "id")]
        public string Id { get; set; }

        [JsonProperty(PropertyName = "name")]
        public string Name { get; set; }

        /// <summary>
        /// Not nullable, so a missing key reads as false.
        /// </summary>
        [JsonProperty(PropertyName = "isRetired")]
        public bool IsRetired { get; set; }

        [JsonProperty(PropertyName = "modifiedAt")]
        public DateTime ModifiedAt { get; set; }

        [JsonProperty(PropertyName = "fieldId")]
        public string FieldId { get; set; }
     
        /// <summary>
        /// Nullable, so a JSON null or an absent key stays null and does not read as false.
        /// </summary>
        [JsonProperty(PropertyName = "isProductive")]
        public bool? IsProductive { get; set; }

        [JsonProperty(PropertyName = "geometry")]
        public Geometry Geometry { get; set; }
    }
}
