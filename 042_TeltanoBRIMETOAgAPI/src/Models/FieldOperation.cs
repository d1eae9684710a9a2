/*
 * Maps one field operation record to and from JSON through Newtonsoft.Json, with each property
 * bound to the camelCase key in its attribute. A page of these arrives inside FieldOperations.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace Teltano.BRIMETO.AgAPI.Models
{
    public class FieldOperation
    {
        [JsonProperty(PropertyName = "links")]
        public List<Link> Links { get; set; }

        [JsonProperty(PropertyName = "id")]
        public string Id { get; set; }

        [JsonProperty(PropertyName = "name")]
        public string Name { get; set; }

        [JsonProperty(PropertyName = "cropZoneId")]
        public string CropZoneId { get; set; }

        [JsonProperty(PropertyName = "operationTypeId")]
        public int OperationTypeId { get; set; }

        [JsonProperty(PropertyName = "operationType")]
        public string OperationType { get; set; }

        /// <summary>
        /// Nullable, unlike OperationTypeId. A JSON null here stays null, while a null for
        /// OperationTypeId would make Newtonsoft.Json throw.
        /// </summary>
        [JsonProperty(PropertyName = "operationSubTypeId")]
        public int? OperationSubTypeId { get; set; }

        [JsonProperty(PropertyName = "operationSubType")]
        public string OperationSubType { get; set; }

        [JsonProperty(PropertyName = "isVerified")]
        public bool IsVerified { get; set; }

        [JsonProperty(PropertyName = "sessions")]
        public string Sessions { get; set; }

        /// <summary>
        /// Newtonsoft.Json parses the date string into a DateTime. If the key is absent, the value
        /// stays DateTime.MinValue.
        /// </summary>
        [JsonProperty(PropertyName = "modifiedAt")]
        public DateTime ModifiedAt { get; set; }
    }
}
