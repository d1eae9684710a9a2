/*
 * Keeps the OAuth sign-in for the API in a per-user registry key and in the shared static
 * _apiCredentials, and attaches the access token to apiClient. CheckToken is the entry point: when
 * the cached token is missing or expired it calls AutenticaAsync. AutenticaAsync either refreshes
 * the stored tokens through apiClientAuth or runs the browser authorization-code flow, with the
 * user pasting the code into the CODIGO dialog. Whenever the tokens change, AutenticaAsync removes
 * apiClient's authenticator so that CheckToken attaches a new JwtAuthenticator. apiClient and
 * apiClientAuth are not assigned here and must be set before these calls.
 */
namespace Teltano.BRIMETO.AgAPI
{
    using Microsoft.Win32;
    using RestSharp.Authenticators;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Globalization;
    using System.Threading.Tasks;
    public class ApiCredentials
    {
        internal string ClientId { get; set; }

        internal string ClientSecret { get; set; }

        public string AccessToken { get; set; }

        public string RefreshToken { get; set; }

        /// <summary>
        /// Local time, compared with DateTime.Now; a new instance holds DateTime.MinValue, so
        /// CheckToken always treats it as expired.
        /// </summary>
        public DateTime ExpireToken { get; set; }

        public string IdToken { get; set; }

        /// <summary>
        /// Full key path including the root name, as Registry.SetValue and GetValue expect; the
        /// values live under the current user only.
        /// </summary>
        internal static string regPath = @"HKEY_CURRENT_USER\Teltano\BRIMETO";

        internal static Serializer serializer = new Serializer();

        /// <summary>
        /// Current credentials shared by every static method; AutenticaAsync, Credencial_Limpar and
        /// Logout replace it.
        /// </summary>
        public static ApiCredentials _apiCredentials = new ApiCredentials();

        internal static string _clientId = "YOUR_CLIENT_ID";
        internal static string _clientSecret = "YOUR_CLIENT_SECRET";
        internal static string _appName = "AgroCAD";
        internal static string _URL_Callback = "https://app.example/auth/brimeto_login";
        internal static string _URL_Logout = "https://app.example/auth/brimeto_logout";
        /// <summary>
        /// Already percent-encoded, unlike _URL_Callback; AuthorizeOrgs passes it to MontaURL as it
        /// stands.
        /// </summary>
        internal static string _URL_Redirect = @"https%3A%2F%2Fapp.example%2Fauth%2Fbrimeto_redirect";
        /// <summary>
        /// Receives the bearer authenticator in CheckToken; AutenticaAsync clears it whenever new
        /// tokens arrive.
        /// </summary>
        public static ApiClient apiClient;
        /// <summary>
        /// Used for the token exchange and refresh calls in AutenticaAsync.
        /// </summary>
        public static ApiClient apiClientAuth;

        /// <summary>
        /// Empty tokens plus a DateTime.MinValue expiry make CheckToken send such an instance
        /// through AutenticaAsync.
        /// </summary>
        public ApiCredentials()
        {
            ClientId = _clientId;
            ClientSecret = _clientSecret;
            AccessToken = string.Empty;
            RefreshToken = string.Empty;
            ExpireToken = new DateTime();
            IdToken = string.Empty;
        }

        public static string CreateGuid()
        {
            return Guid.NewGuid().ToString();
        }
        //
        // Getting access token for Api requests.
        //
        public static async Task<ApiCredentials> AutenticaAsync()
        {
            // Collects whatever tokens the chosen branch obtains; its access token decides below
            // whether the method returns null.
            Token token = new Token();
            // Set only when tokens were newly obtained, so that only then the expiry is recomputed
            // and the registry rewritten.
            bool update = false;

            ApiCredentials apiCredentials = new ApiCredentials();
            try
            {
                // Null when the registry lacks a non-empty access or refresh token, for example
                // after Credencial_Limpar, which sends control into the browser sign-in.
                apiCredentials = ApiCredentials.Credencial_Ler();
                if (apiCredentials == null)
                {
                    apiCredentials = new ApiCredentials();
                    // The openid scope asks for an ID token alongside the access token; Logout
                    // later sends it as id_token_hint.
                    var queryParamsAuth = new Dictionary<string, string>
                    {
                                { "scope", _appName+" openid" },
                                { "response_type", "code" },
                                { "redirect_uri", _URL_Callback },
                                { "client_id", _clientId }
                    };
                    // The user copies the code shown in the browser into the CODIGO dialog.
                    // ShowDialog blocks until that dialog closes.
                    // Where no program opens the page (Mono on Linux), the dialog still asks for the code.
                    try { Process.Start(ApiClient.MontaURL(ApiURLs._baseAuth + ApiURLs._authorizeUrl, queryParamsAuth)); } catch (System.ComponentModel.Win32Exception) { }
                    CODIGO form = new CODIGO();
                    form.ShowDialog();
                    // Stays empty when the dialog was closed without pressing OK, and then no
                    // token request is made.
                    var codigo = form.cod;
                    if (!string.IsNullOrEmpty(codigo)) // User typed in code
                    {
                        token = await apiClientAuth.TokenGenerate(codigo);
                        update = true;
                        // Removing the old authenticator lets CheckToken attach one that carries
                        // the new access token.
                        if (apiClient?.client != null) apiClient.client.Authenticator = null;
                    }

                }
                else
                {
                    // Publishes the stored credentials at once, so _apiCredentials already holds
                    // them if the refresh below throws.
                    _apiCredentials = apiCredentials;
                    token.AccessToken = apiCredentials.AccessToken;
                    token.RefreshToken = apiCredentials.RefreshToken;

                    // Example: a stored expiry of 10:00 read at 10:05 triggers a refresh. A
                    // missing Expire value is read as one minute ago, so it always lands here.
                    if (apiCredentials.ExpireToken < DateTime.Now) // Refresh the token!
                    {
                        Token newToken = apiClientAuth.TokenRefresh(token).Result;
                        token.AccessToken = newToken.AccessToken;
                        token.RefreshToken = newToken.RefreshToken;
                        token.Expiration = newToken.Expiration;
                        token.IdToken = newToken.IdToken;
                        update = true;
                        // Same reason as in the sign-in branch: the next CheckToken must attach
                        // the refreshed access token.
                        if (apiClient?.client?.Authenticator != null)
                        {
                            apiClient.client.Authenticator = null;
                        }
                    }
                }
                // Returns null, leaving _apiCredentials and the registry unchanged, when no access
                // token was obtained.
                if (token.AccessToken == null)
                {
                    return null;
                }

                // On the path with no refresh these are the stored values, and the expiry read
                // from the registry is kept.
                apiCredentials.AccessToken = token.AccessToken;
                apiCredentials.RefreshToken = token.RefreshToken;
                apiCredentials.IdToken = token.IdToken;
                if (update == true)
                {
                    // Example: Expiration 3600 at 12:00:00 gives 13:00:00 in memory, while
                    // Credencial_Salvar stores 12:59:59.
                    apiCredentials.ExpireToken = DateTime.Now.AddSeconds(token.Expiration);
                    ApiCredentials.Credencial_Salvar(token);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // The returned object also becomes the shared current credentials.
            _apiCredentials = apiCredentials;
            return apiCredentials;
        }
        /// <summary>
        /// Makes sure _apiCredentials holds an unexpired token, then attaches it to apiClient.
        /// Callers await it, so the authenticator is attached before their request goes out and
        /// a failed sign-in reaches them.
        /// </summary>
        public static async Task CheckToken()
        {
            try
            {
                // Has access token
                if (_apiCredentials != null && _apiCredentials?.AccessToken != null && _apiCredentials?.ExpireToken >= DateTime.Now)
                {
                    // still valid!
                }
                else
                {
                    // On success AutenticaAsync replaces _apiCredentials itself; when it returns
                    // null, the previous value stays.
                    await ApiCredentials.AutenticaAsync();
                }

                // Attaches only when none is present, so an existing authenticator is kept until
                // AutenticaAsync clears it; an empty access token attaches nothing.
                if (apiClient.client.Authenticator == null && !string.IsNullOrEmpty(_apiCredentials?.AccessToken))
                {
                    // RestSharp's JwtAuthenticator sends the token as an Authorization Bearer
                    // header on each request of apiClient.
                    apiClient.client.Authenticator = new JwtAuthenticator(_apiCredentials.AccessToken);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Writes the four values under regPath; Registry.SetValue creates the key if it is absent.
        /// </summary>
        internal static void Credencial_Salvar(Token token)
        {
            try
            {
                string accessToken = token.AccessToken;
                string refreshToken = token.RefreshToken;
                int tempo = token.Expiration;
                // Stored one second early. Example: Expiration 3600 saves now plus 3599 s, and
                // Expiration 0, as Credencial_Limpar passes, saves a time already past.
                DateTime expireToken = DateTime.Now.AddSeconds(tempo - 1);
                string idToken = token.IdToken;

                string keyname = regPath;
                Registry.SetValue(keyname, "AccessToken", accessToken);
                Registry.SetValue(keyname, "RefreshToken", refreshToken);
                // Written as invariant-culture text so that Credencial_Ler parses it the same way
                // under any system locale.
                Registry.SetValue(keyname, "Expire", expireToken.ToString(CultureInfo.InvariantCulture));
                Registry.SetValue(keyname, "IdToken", idToken);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Returns null if the key is absent (GetValue yields null) or if either the access or
        /// refresh token is empty; the ID token and expiry are optional.
        /// </summary>
        internal static ApiCredentials Credencial_Ler()
        {
            try
            {
                string accessToken = string.Empty;
                string refreshToken = string.Empty;
                DateTime expireToken = new DateTime();
                string idToken = string.Empty;
                object _accessToken;
                object _refreshToken;
                object _expireToken;
                object _idToken;

                string keyname = regPath;
                _accessToken = Registry.GetValue(keyname, "AccessToken", "");
                _refreshToken = Registry.GetValue(keyname, "RefreshToken", "");
                _expireToken = Registry.GetValue(keyname, "Expire", "");
                _idToken = Registry.GetValue(keyname, "IdToken", "");
                if (_accessToken != null)
                {
                    accessToken = _accessToken.ToString();
                }

                if (_refreshToken != null)
                {
                    refreshToken = _refreshToken.ToString();
                }

                if (string.IsNullOrEmpty(accessToken) || string.IsNullOrEmpty(refreshToken))
                {
                    return null;
                }

                if (_idToken != null)
                {
                    idToken = _idToken.ToString();
                }

                if (!string.IsNullOrEmpty(_expireToken?.ToString() ?? string.Empty))
                {
                    // Parses the invariant-culture text written by Credencial_Salvar; text that
                    // does not parse throws, and the exception reaches the caller.
                    expireToken = Convert.ToDateTime(_expireToken, CultureInfo.InvariantCulture);
                }
                else
                {
                    // With no stored expiry, the token counts as expired one minute ago, so
                    // AutenticaAsync refreshes it rather than trusting it.
                    expireToken = DateTime.Now.Subtract(new TimeSpan(0, 1, 0));
                }

                ApiCredentials apiCredentials = new ApiCredentials() { AccessToken = accessToken, RefreshToken = refreshToken, ExpireToken = expireToken, IdToken = idToken };
                return apiCredentials;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Overwrites the values with empty strings instead of deleting them; Credencial_Ler treats
        /// these as absent and returns null.
        /// </summary>
        public static void Credencial_Limpar()
        {
            ApiCredentials.Credencial_Salvar(new Token { AccessToken = "", RefreshToken = "", Expiration = 0, IdToken = "" });
            _apiCredentials = new ApiCredentials();
        }

        /// <summary>
        /// Opens the organization authorization page in the browser; unlike AutenticaAsync, a
        /// failing Process.Start is not caught here.
        /// </summary>
        public static void AuthorizeOrgs()
        {
            // redirectionUrl encoded: https%3A%2F%2Fwww.site.example%2Fpage
            var queryParamsAuth = new Dictionary<string, string>
            {
                                { "clientid", _clientId },
                                { "redirectionUrl", _URL_Redirect }
            };
            Process.Start(ApiClient.MontaURL(ApiURLs._basePlatformUrl + ApiURLs._organizationsAuth, queryParamsAuth));
        }

        /// <summary>
        /// Needs an ID token: it first falls back to the registry, and does nothing if neither
        /// place has one.
        /// </summary>
        public static void Logout()
        {
            if (string.IsNullOrEmpty(_apiCredentials.IdToken))
            {
                _apiCredentials = ApiCredentials.Credencial_Ler() ?? new ApiCredentials();
            }

            if (string.IsNullOrEmpty(_apiCredentials.IdToken))
            {
                return;
            }

            var queryParamsAuth = new Dictionary<string, string>
            {
                                { "id_token_hint", _apiCredentials.IdToken },
                                { "post_logout_redirect_uri", _URL_Logout }
            };
            // The URL is built before Credencial_Limpar, because clearing replaces _apiCredentials
            // and would drop the ID token it needs.
            string urlLogout = ApiClient.MontaURL(ApiURLs._baseAuth + ApiURLs._logoutUrl, queryParamsAuth);
            ApiCredentials.Credencial_Limpar();

            Process.Start(urlLogout);
        }
    }
    /// <summary>
    /// Json.NET with default settings, so the JsonProperty attributes on the model classes decide
    /// the JSON member names.
    /// </summary>
    public class Serializer
    {
        public string Serialize<T>(T obj)
        {
            return Newtonsoft.Json.JsonConvert.SerializeObject(obj);
        }
        public T Deserialize<T>(string obj)
        {
            return Newtonsoft.Json.JsonConvert.DeserializeObject<T>(obj);
        }
    }
}
