/*
 * Carries an auth token, its refresh token and its expiry, mapped to camel-case JSON names through
 * Newtonsoft.Json attributes.
 */
using Newtonsoft.Json;
using System;

namespace LanteLin.Models
{
    public class Token
    {
        [JsonProperty(PropertyName = "authToken")]
        public string AuthToken { get; set; }

        [JsonProperty("refreshToken")]
        public string RefreshToken { get; set; }

        /// <summary>
        /// Not nullable, so JSON without this key leaves it at DateTime.MinValue.
        /// </summary>
        [JsonProperty("expiration")]
        public DateTime Expiration { get; set; }
    }
}
