/*
 * Wraps a RestSharp client for the remote API. The constructor fills in missing credentials from a
 * two-line text file, then builds the client on Program's base URL with a JWT authenticator and an
 * optional cookie. Each request method builds a RestRequest, blocks on the RestSharp call and
 * returns the deserialized result. On failure, three of the four methods store the unwrapped
 * exception in the shared field and rethrow it.
 */
using LanteLin.Models;
using LanteLin.Sources;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using RestSharp;
using RestSharp.Authenticators;

namespace LanteLin
{
    public class ApiClient
    {
        /// <summary>
        /// The first line becomes the bearer token and the second the cookie; if the file is
        /// absent, the static fields keep their current values, and a file with fewer than two
        /// lines throws IndexOutOfRangeException.
        /// </summary>
        private void ReadCredentialsFile()
        {
            string _credentialsFile = @"C:\Fieldware\AgroCAD\Data\LP.txt";
            if (File.Exists(_credentialsFile.Replace('\\', Path.DirectorySeparatorChar)))
            {
                string[] _fileLines = File.ReadAllLines(_credentialsFile, Encoding.UTF8);
                bearer = _fileLines[0];
                cookie = _fileLines[1];
            }
        }

        private Serializer serializer = new Serializer();
        internal RestClient client;
        /// <summary>
        /// Holds the last exception caught by a request method, taken from InnerException when one
        /// exists.
        /// </summary>
        internal Exception exception;

        /// <summary>
        /// Static, so values loaded from the credentials file by one instance are seen by every
        /// later instance.
        /// </summary>
        public static string bearer = "YOUR_BEARER_TOKEN";

        public static string cookie = "YOUR_VOUCH_COOKIE";

        /// <summary>
        /// Only a null or empty access token triggers the file fallback, and then both the token
        /// and the cookie on the passed object are overwritten.
        /// </summary>
        public ApiClient(ApiCredentials apiCredentials)
        {
            if (String.IsNullOrEmpty(apiCredentials.AccessToken))
            {
                ReadCredentialsFile();
                apiCredentials.AccessToken = bearer;
                apiCredentials.VouchCookie = cookie;
            }

            this.client = new RestClient(Program._baseUrlApi);
            this.client.Authenticator = new JwtAuthenticator(apiCredentials.AccessToken);

            if (!String.IsNullOrEmpty(apiCredentials.VouchCookie))
            {
                this.client.AddCookie("VouchCookie", apiCredentials.VouchCookie, "/", ".vergetech.dev");
            }
        }

        /// <summary>
        /// Example: "/a" with {x:1, y:2} gives "/a?x=1&amp;y=2" after the trailing '&amp;' is cut;
        /// an empty dictionary returns "/a" because the cut removes the '?'. Keys and values are
        /// inserted as given, in dictionary enumeration order.
        /// </summary>
        public static string MontaURL(string endpointUrl, Dictionary<string, string> queryParams = null)
        {
            string uriEndpoint = endpointUrl;


            if (queryParams != null)
            {
                uriEndpoint += "?";

                foreach (KeyValuePair<string, string> entry in queryParams)
                {
                    uriEndpoint += entry.Key + "=" + entry.Value + "&";
                }
                uriEndpoint = uriEndpoint.Substring(0, uriEndpoint.Length - 1);
            }

            return uriEndpoint;
        }

        public async Task<ExchangeToken> ExchangeToken(string tokenId)
        {
            RestRequest request = new RestRequest($"/api/tokens/{tokenId}/exchange", Method.Get);

            try
            {
                // .Result blocks until the response arrives and wraps failures in
                // AggregateException, which is why the catch prefers InnerException.
                return client.GetAsync<ExchangeToken>(request).Result;
            }
            catch (Exception ex)
            {
                exception = (ex.InnerException == null ? ex : ex.InnerException);
                throw exception;
            }
        }

        public async Task<ExchangeToken> TokenRefresh(Token token)
        {
            RestRequest request = new RestRequest("/api/account/refresh", Method.Post);
            // Produces {"token":"<AuthToken>", "refreshToken":"<RefreshToken>"} by concatenation,
            // with the values inserted as given.
            string jsonBody = @"{""token"":""" + token.AuthToken + @""", ""refreshToken"":""" + token.RefreshToken + @"""}";

            request.AddBody(jsonBody, "application/json");
            try
            {
                return client.PostAsync<ExchangeToken>(request).Result;
            }
            catch (Exception ex)
            {
                exception = (ex.InnerException == null ? ex : ex.InnerException);
                throw exception;
            }
        }

        /// <summary>
        /// Exemplo de resposta: 
        /// [
        ///     {
        ///         "id": "ed90958f-db87-4636-aa8d-3874fbe15361",
        ///         "legalName": null,
        ///         "role": 0
        ///     }
        /// ]
        /// </summary>
        public async Task<List<CompanyModel>> GetCompanies()
        {
            RestRequest request = new RestRequest($"/api/user/current/company-list/", Method.Get);

            try
            {
                return client.GetAsync<List<CompanyModel>>(request).Result;
            }
            catch (Exception ex)
            {
                exception = (ex.InnerException == null ? ex : ex.InnerException);
                throw exception;
            }
        }

        public async Task<IsoXmlImportResult> ImportISOXML(ImportIsoXmlModel @object)
        {
            RestRequest request = new RestRequest($@"/api/imports/isoxml", Method.Post);
            request.AddJsonBody(@object);
            // No catch here, so a failure propagates as thrown and the exception field is not
            // updated.
            return client.PostAsync<IsoXmlImportResult>(request).Result;
        }
    }
}
