using Newtonsoft.Json;

namespace Teltano.BRIMETO.AgAPI
{
    /// <summary>
    /// OAuth2 token reply of the /token endpoint (authorization_code and refresh_token grants).
    /// Expiration is the token lifetime in seconds.
    /// </summary>
    public class Token
    {
        [JsonProperty("access_token")]
        public string AccessToken { get; set; }

        [JsonProperty("refresh_token")]
        public string RefreshToken { get; set; }

        [JsonProperty("id_token")]
        public string IdToken { get; set; }

        [JsonProperty("expires_in")]
        public int Expiration { get; set; }
    }
}
