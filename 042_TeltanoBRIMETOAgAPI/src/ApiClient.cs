/*
 * Wraps a REST API for reading and changing an organization's records. It handles the
 * authorization-code and refresh-token exchanges, bookmark-paged list reads, single-object reads,
 * and create, update, retire and unretire calls. Most methods build a path from "/resources/" or
 * "/tasks/", the organization id and an endpoint string from ApiURLs, then send it through the
 * shared RestClient. The JSON body is turned into model objects by the shared Serializer. Most
 * methods catch errors, store the unwrapped inner exception in the exception field and rethrow it,
 * so that field holds the latest failure of any call on the instance. CreateFile chains a JSON
 * POST that creates a file record with a multipart PATCH upload sent through a separate
 * HttpClient.
 */
using RestSharp;
using RestSharp.Authenticators;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Windows.Forms;
using Teltano.BRIMETO.AgAPI.Models;

namespace Teltano.BRIMETO.AgAPI
{
    /// <summary>
    /// Each instance owns one RestClient bound to one base URL. Its authenticator, set either by
    /// the constructor or by the first token call, then applies to every later request made through
    /// that RestClient.
    /// </summary>
    public class ApiClient
    {
        /// <summary>
        /// Carries every request except the file upload in UploadFileHttpClient. It holds a JWT
        /// authenticator when the constructor got an access token; otherwise the token methods may
        /// install HTTP Basic credentials on it.
        /// </summary>
        internal RestClient client;
        /// <summary>
        /// Holds the last exception caught by a method of this instance, already unwrapped one
        /// level through InnerException. It is overwritten by each later failure and is never
        /// cleared by a successful call.
        /// </summary>
        internal Exception exception;

        /// <summary>
        /// One JSON reader shared by every method to turn response bodies into models.
        /// </summary>
        private Serializer serializer = new Serializer();


        /// <summary>
        /// Accepts null credentials. Then, as with a null or empty AccessToken, no authenticator is
        /// set until TokenGenerate or TokenRefresh installs Basic credentials.
        /// </summary>
        public ApiClient(ApiCredentials apiCredentials, string baseUrl)
        {
            client = new RestClient(baseUrl);

            // The ?. operator lets a null apiCredentials count as "no token" instead of throwing.
            if (!string.IsNullOrEmpty(apiCredentials?.AccessToken))
            {
                // Every request from this RestClient, including those to the token endpoint, then
                // carries this token as a bearer credential.
                client.Authenticator = new JwtAuthenticator(apiCredentials.AccessToken);
            }
        }

        /// <summary>
        /// Joins each pair as key=value with "&amp;" and adds the pairs after a "?". Keys and
        /// values are written exactly as given, without URL encoding. Example: "/files" with
        /// {a:"1", b:"2"} becomes "/files?a=1&amp;b=2&amp;" and then "/files?a=1&amp;b=2".
        /// </summary>
        internal static string MontaURL(string endpointUrl, Dictionary<string, string> queryParams = null)
        {
            string urlRequest = endpointUrl;

            if (queryParams != null)
            {
                // The "?" is added even when the dictionary is empty.
                urlRequest += "?";
                foreach (var item in queryParams)
                    urlRequest += item.Key + "=" + item.Value + "&";

                // Drops the last character. After at least one pair that is the trailing "&"; for
                // an empty dictionary it is the lone "?", so the result is endpointUrl unchanged.
                urlRequest = urlRequest.Substring(0, urlRequest.Length - 1);
            }

            return urlRequest;
        }

        /// <summary>
        /// Gera o token inicial de acesso a API do Ag
        /// </summary>
        internal async Task<Token> TokenGenerate(string code)
        {
            // Basic credentials built from ApiCredentials' client id and secret are installed only
            // when no authenticator exists yet. A client built with an access token keeps its JWT
            // authenticator and sends this exchange with the bearer token instead. Once installed,
            // the Basic authenticator stays on this RestClient for every later call.
            if (client.Authenticator == null)
            {
                client.Authenticator = new HttpBasicAuthenticator(ApiCredentials._clientId, ApiCredentials._clientSecret);
            }

            // With a POST, RestSharp sends the plain parameters added below as the form-encoded
            // body, matching the Content-Type header.
            RestRequest req = new RestRequest(ApiURLs._tokenUrl, Method.Post);
            req.AddHeader(KnownHeaders.ContentType, "application/x-www-form-urlencoded");
            req.AddHeader(KnownHeaders.Accept, "application/json");
            // This is the OAuth 2.0 authorization-code grant. The standard requires redirect_uri
            // to match the one used when the code was issued, so the value must stay in step with
            // the login request.
            req.AddParameter("grant_type", "authorization_code");
            req.AddParameter("code", code);
            req.AddParameter("client_id", ApiCredentials._clientId);
            req.AddParameter("redirect_uri", ApiCredentials._URL_Callback);
            try
            {
                // .Result blocks this thread until the response arrives. Any exception raised
                // during the call surfaces from .Result wrapped in an AggregateException, which
                // the catch below unwraps.
                var response = client.PostAsync(req).Result;

                // An empty or missing body yields null instead of a Token, so callers must check
                // for null.
                if (!string.IsNullOrEmpty(response?.Content))
                {
                    return serializer.Deserialize<Token>(response?.Content);
                }

                return null;
            }
            catch (Exception err)
            {
                // Takes one level of InnerException so that callers see the HTTP-layer exception
                // instead of the AggregateException wrapper. The result is also recorded in the
                // exception field.
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Atualiza tokens da API do AG, com base no refresh_token passado
        /// </summary>
        internal async Task<Token> TokenRefresh(Token token)
        {
            // Same rule as TokenGenerate: Basic client credentials are used only when the
            // constructor set no JWT authenticator.
            if (client.Authenticator == null)
            {
                client.Authenticator = new HttpBasicAuthenticator(ApiCredentials._clientId, ApiCredentials._clientSecret);
            }

            RestRequest req = new RestRequest(ApiURLs._tokenUrl, Method.Post);
            req.AddHeader(KnownHeaders.ContentType, "application/x-www-form-urlencoded");
            // Refresh-token grant with a fixed tenantDomain value. Unlike TokenGenerate, no Accept
            // header or client_id parameter is added. A null token throws NullReferenceException
            // on the next line, which is outside the try, so that error is not recorded in the
            // exception field.
            req.AddParameter("grant_type", "refresh_token");
            req.AddParameter("refresh_token", token.RefreshToken);
            req.AddParameter("tenantDomain", "brimeto.com");

            try
            {
                var response = client.PostAsync(req).Result;

                // As in TokenGenerate, an empty body returns null rather than a Token.
                if (!string.IsNullOrEmpty(response?.Content))
                {
                    return serializer.Deserialize<Token>(response?.Content);
                }

                return null;
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Busca todas as Organizations
        /// </summary>
        public async Task<List<Models.Organization>> GetAllOrganizations()
        {
            // Every call checks the token before the request is built.
            await ApiCredentials.CheckToken();

            // "0" only marks the first page: while bookmark holds it, the request carries no
            // bookmark query. Each page's Bookmark.Token becomes the next query value. Example:
            // page one returns token "b1" and page two returns none, so two requests go out, the
            // second to url + "?bookmark=b1", and both pages' results are merged in order.
            var bookmark = "0";

            List<Models.Organization> orgs = new List<Models.Organization>();

            string url = ApiURLs._organizations;

            RestRequest request = null;

            try
            {
                // Both null and "" end the loop, so a page whose bookmark token is empty also
                // counts as the last one.
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "0")
                    {
                        // Organizations are read from the endpoint alone, with no organization id
                        // or "/resources/" prefix, unlike every other list read here.
                        request = new RestRequest(url, Method.Get);
                    }
                    else
                    {
                        // The token is appended to the URL as given, without URL encoding.
                        request = new RestRequest(url + "?bookmark=" + bookmark, Method.Get);
                    }

                    // Blocking wait. Any exception raised by GetAsync arrives wrapped and is
                    // unwrapped in the catch below.
                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        var data = serializer.Deserialize<Models.Organizations>(response?.Content);

                        // A page whose Result is missing adds nothing but may still carry a
                        // bookmark, so paging can continue past it.
                        if (data?.Result != null)
                        {
                            orgs.AddRange(data.Result);
                        }

                        // The ?. chain turns a null page or a missing Bookmark into null, which
                        // stops the loop after this page.
                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        // An empty body ends paging. Items merged from earlier pages are kept and
                        // returned.
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                // Unwraps the AggregateException raised by .Result, records the inner exception
                // and rethrows it. Items gathered before the failure are discarded.
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            // Returns an empty list, never null, when the first page is empty.
            return orgs;
        }

        /// <summary>
        /// Busca todos os Clients do Organization
        /// </summary>
        public async Task<List<Models.Client>> GetAllClients(string orgId)
        {
            // Performs the token check before the first page request, so the whole paged read runs
            // under one check.
            await ApiCredentials.CheckToken();

            // Same bookmark paging as GetAllOrganizations, but scoped to one organization.
            var bookmark = "0";

            List<Models.Client> clients = new List<Models.Client>();

            string url = ApiURLs._clients;

            RestRequest request = null;

            try
            {
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "0")
                    {
                        // The path is "/resources/" + orgId + the clients endpoint. No separator
                        // is inserted between orgId and the endpoint, so the endpoint string must
                        // supply its own leading "/".
                        request = new RestRequest("/resources/" + orgId + url, Method.Get);
                    }
                    else
                    {
                        // Later pages repeat the organization path with the bookmark query
                        // appended.
                        request = new RestRequest("/resources/" + orgId + url + "?bookmark=" + bookmark, Method.Get);
                    }

                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        var data = serializer.Deserialize<Models.Clients>(response?.Content);

                        if (data?.Result != null)
                        {
                            clients.AddRange(data.Result);
                        }

                        // A missing bookmark ends the loop after this page's clients have been
                        // added.
                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return clients;
        }

        /// <summary>
        /// Busca todos os Farms do Organization
        /// </summary>
        public async Task<List<Models.Farm>> GetAllFarms(string orgId)
        {
            await ApiCredentials.CheckToken();

            // Same paging pattern; pages are read as Models.Farms and their Result lists merged.
            var bookmark = "0";

            List<Models.Farm> farms = new List<Models.Farm>();

            string url = ApiURLs._farms;

            RestRequest request = null;

            try
            {
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "0")
                    {
                        // The farms endpoint sits under the organization's "/resources/" path, in
                        // the same way as clients.
                        request = new RestRequest("/resources/" + orgId + url, Method.Get);
                    }
                    else
                    {
                        request = new RestRequest("/resources/" + orgId + url + "?bookmark=" + bookmark, Method.Get);
                    }

                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        var data = serializer.Deserialize<Models.Farms>(response?.Content);

                        if (data?.Result != null)
                        {
                            farms.AddRange(data.Result);
                        }

                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return farms;
        }

        /// <summary>
        /// Busca todos os Fields do Organization
        /// </summary>
        public async Task<List<Models.Field>> GetAllFields(string orgId)
        {
            await ApiCredentials.CheckToken();

            // Same paging pattern for fields, read as Models.Fields.
            var bookmark = "0";

            List<Models.Field> fields = new List<Models.Field>();

            string url = ApiURLs._fields;

            RestRequest request = null;

            try
            {
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "0")
                    {
                        request = new RestRequest("/resources/" + orgId + url, Method.Get);
                    }
                    else
                    {
                        request = new RestRequest("/resources/" + orgId + url + "?bookmark=" + bookmark, Method.Get);
                    }

                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        var data = serializer.Deserialize<Models.Fields>(response?.Content);

                        if (data?.Result != null)
                        {
                            fields.AddRange(data.Result);
                        }

                        // Paging stops once a page returns no bookmark token.
                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return fields;
        }

        /// <summary>
        /// Busca todos os Boundaries do Organization
        /// </summary>
        public async Task<List<Models.Boundary>> GetAllBoundaries(string orgId)
        {
            await ApiCredentials.CheckToken();

            // Here the first-page marker is "start" instead of "0". It only selects the first
            // request's URL and is never sent to the server.
            var bookmark = "start";

            List<Models.Boundary> boundaries = new List<Models.Boundary>();

            string url = ApiURLs._boundaries;

            RestRequest request = null;

            try
            {
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "start")
                    {
                        request = new RestRequest("/resources/" + orgId + url, Method.Get);
                    }
                    else
                    {
                        request = new RestRequest("/resources/" + orgId + url + "?bookmark=" + bookmark, Method.Get);
                    }

                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        // Pages are read as Models.Boundaries. Unlike GetBoundary, no second
                        // geometry pass runs on list items.
                        var data = serializer.Deserialize<Models.Boundaries>(response?.Content);

                        if (data?.Result != null)
                        {
                            boundaries.AddRange(data.Result);
                        }

                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return boundaries;
        }

        /// <summary>
        /// Busca Boundary
        /// </summary>
        public async Task<Models.Boundary> GetBoundary(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            // The default is a new, empty Boundary, so an empty response body returns a blank
            // object rather than null.
            Models.Boundary ret = new Models.Boundary();

            string url = ApiURLs._boundaries;

            RestRequest request = null;
            try
            {
                // Single-object path: the organization path, the endpoint, "/" and the object id.
                request = new RestRequest("/resources/" + orgId + url + "/" + objId, Method.Get);

                var response = client.GetAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    // The first pass reads the object, including the geometry type that the next
                    // line needs.
                    var data = serializer.Deserialize<Models.Boundary>(response?.Content);

                    // The second pass re-reads the same raw JSON through Geometry.GetCoordinates,
                    // using the type from the first pass to build the concrete geometry. A body
                    // with no geometry makes data.Geometry.Type throw, and the catch records and
                    // rethrows that exception.
                    data.Geometry = Geometry.GetCoordinates(response?.Content, data.Geometry.Type);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Busca todas as Guidance Lines (AB Lines ou Curves) do Organization
        /// </summary>
        public async Task<List<Models.GuidanceLine>> GetAllGuidanceLines(string orgId)
        {
            await ApiCredentials.CheckToken();

            // Same "0"-marker bookmark paging, over the guidance-lines endpoint.
            var bookmark = "0";

            List<Models.GuidanceLine> guides = new List<Models.GuidanceLine>();

            string url = ApiURLs._guidances;

            RestRequest request = null;

            try
            {
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "0")
                    {
                        request = new RestRequest("/resources/" + orgId + url, Method.Get);
                    }
                    else
                    {
                        request = new RestRequest("/resources/" + orgId + url + "?bookmark=" + bookmark, Method.Get);
                    }

                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        // Pages are read as Models.GuidanceLines. List items keep the geometry
                        // from this single pass, without the rebuild that GetGuidanceLine does.
                        var data = serializer.Deserialize<Models.GuidanceLines>(response?.Content);

                        if (data?.Result != null)
                        {
                            guides.AddRange(data.Result);
                        }

                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return guides;
        }

        /// <summary>
        /// Busca Guidance Line (AB Line ou Curve)
        /// </summary>
        public async Task<Models.GuidanceLine> GetGuidanceLine(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            // The default is an empty GuidanceLine, so an empty body returns a blank object rather
            // than null.
            Models.GuidanceLine ret = new Models.GuidanceLine();

            string url = ApiURLs._guidances;

            RestRequest request = null;
            try
            {
                request = new RestRequest("/resources/" + orgId + url + "/" + objId, Method.Get);

                var response = client.GetAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    // As in GetBoundary, the reply is read twice: first to learn the geometry
                    // type, then to rebuild the geometry from the raw JSON for that type.
                    var data = serializer.Deserialize<Models.GuidanceLine>(response?.Content);

                    data.Geometry = Geometry.GetCoordinates(response?.Content, data.Geometry.Type);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Busca todas as Landmarks do Organization
        /// </summary>
        public async Task<List<Models.Landmark>> GetAllLandmarks(string orgId)
        {
            await ApiCredentials.CheckToken();

            // Same paging pattern over the landmarks endpoint. Curves, obstacles and flags created
            // by this class are all posted there.
            var bookmark = "0";

            List<Models.Landmark> points = new List<Models.Landmark>();

            string url = ApiURLs._landmarks;

            RestRequest request = null;

            try
            {
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "0")
                    {
                        request = new RestRequest("/resources/" + orgId + url, Method.Get);
                    }
                    else
                    {
                        request = new RestRequest("/resources/" + orgId + url + "?bookmark=" + bookmark, Method.Get);
                    }

                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        var data = serializer.Deserialize<Models.Landmarks>(response?.Content);

                        if (data?.Result != null)
                        {
                            points.AddRange(data.Result);
                        }

                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return points;
        }

        /// <summary>
        /// Busca Landmark
        /// </summary>
        public async Task<Models.Landmark> GetLandmark(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            // The default is an empty Landmark, returned when the body is empty.
            Models.Landmark ret = new Models.Landmark();

            string url = ApiURLs._landmarks;

            RestRequest request = null;

            // The request is built outside any try block, unlike the sibling single-object reads.
            request = new RestRequest("/resources/" + orgId + url + "/" + objId, Method.Get);

            // ExecuteGetAsync reports HTTP errors in the response object rather than throwing, and
            // the status is not checked. Any non-empty body is therefore parsed as a Landmark. An
            // exception from this method reaches the caller without the InnerException unwrapping
            // and without being stored in the exception field.
            var response = client.ExecuteGetAsync(request).Result;

            if (!string.IsNullOrEmpty(response?.Content))
            {
                var data = serializer.Deserialize<Models.Landmark>(response?.Content);

                // Uses the same two-pass geometry rebuild as GetBoundary, so a reply without a
                // geometry throws here.
                data.Geometry = Geometry.GetCoordinates(response?.Content, data.Geometry.Type);

                ret = data;
            }

            return ret;
        }


        /// <summary>
        /// Busca todas as Crop Zones do Organization
        /// </summary>
        public async Task<List<Models.CropZone>> GetAllCropZones(string orgId)
        {
            await ApiCredentials.CheckToken();

            // Same "start"-marker paging over the crop-zones endpoint, read as Models.CropZones.
            var bookmark = "start";

            List<Models.CropZone> cz = new List<Models.CropZone>();

            string url = ApiURLs._cropZones;

            RestRequest request = null;

            try
            {
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "start")
                    {
                        request = new RestRequest("/resources/" + orgId + url, Method.Get);
                    }
                    else
                    {
                        request = new RestRequest("/resources/" + orgId + url + "?bookmark=" + bookmark, Method.Get);
                    }

                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        var data = serializer.Deserialize<Models.CropZones>(response?.Content);

                        if (data?.Result != null)
                        {
                            cz.AddRange(data.Result);
                        }

                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return cz;
        }

        /// <summary>
        /// Busca todas as Operations do Organization
        /// </summary>
        public async Task<List<Models.FieldOperation>> GetAllFieldOperations(string orgId)
        {
            await ApiCredentials.CheckToken();

            // Operations live under "/tasks/" rather than "/resources/". Paging uses the "start"
            // marker.
            var bookmark = "start";

            List<Models.FieldOperation> ops = new List<Models.FieldOperation>();

            string url = ApiURLs._fieldOperations;

            RestRequest request = null;

            try
            {
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "start")
                    {
                        request = new RestRequest("/tasks/" + orgId + url, Method.Get);
                    }
                    else
                    {
                        request = new RestRequest("/tasks/" + orgId + url + "?bookmark=" + bookmark, Method.Get);
                    }

                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        // Pages are read as Models.FieldOperations and their Result lists merged
                        // in page order.
                        var data = serializer.Deserialize<Models.FieldOperations>(response?.Content);

                        if (data?.Result != null)
                        {
                            ops.AddRange(data.Result);
                        }

                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ops;
        }

        /// <summary>
        /// Busca Operations
        /// </summary>
        public async Task<Models.FieldOperation> GetFieldOperation(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            // The default is an empty FieldOperation, returned when the body is empty.
            Models.FieldOperation ret = new Models.FieldOperation();

            string url = ApiURLs._fieldOperations;

            RestRequest request = null;
            try
            {
                // Single operation path: "/tasks/" + orgId + the operations endpoint + "/" +
                // object id.
                request = new RestRequest("/tasks/" + orgId + url + "/" + objId, Method.Get);

                var response = client.GetAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.FieldOperation>(response?.Content);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Busca Layer
        /// </summary>
        public async Task<Models.FieldOperation> GetLayer(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            // The reply is read into the FieldOperation model; an empty body returns the empty
            // default.
            Models.FieldOperation ret = new Models.FieldOperation();

            string url = ApiURLs._layers;

            RestRequest request = null;
            try
            {
                // The layer is chosen by an equipmentActivityId query parameter on the
                // organization's layers endpoint, not by a path segment. AddQueryParameter encodes
                // the value.
                request = new RestRequest("/tasks/" + orgId + url, Method.Get);
                request.AddQueryParameter("equipmentActivityId", objId);

                var response = client.GetAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.FieldOperation>(response?.Content);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Busca dados dos sensores de uma Layer
        /// </summary>
        public async Task<List<Models.SensorValue>> GetLayerSensors(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            List<Models.SensorValue> ret = new List<Models.SensorValue>();

            // Holds only the sensors suffix; the layer part of the path comes from ApiURLs._layers
            // below.
            string url = ApiURLs._layerSensors;

            RestRequest request = null;
            try
            {
                // The path nests the sensors endpoint under one layer: "/tasks/" + orgId + layers
                // endpoint + "/" + objId + sensors endpoint.
                request = new RestRequest("/tasks/" + orgId + ApiURLs._layers + "/" + objId + url, Method.Get);

                var response = client.GetAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    // The body is read as a bare JSON list with no bookmark wrapper, so only this
                    // one request is made.
                    var data = serializer.Deserialize<List<Models.SensorValue>>(response?.Content);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Busca LayerSamples
        /// </summary>
        public async Task<List<Models.LayerSample>> GetLayerSamples(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            // "start"-marker paging over one layer's samples, using the same layer-nested path as
            // GetLayerSensors.
            var bookmark = "start";

            List<Models.LayerSample> ls = new List<Models.LayerSample>();

            string url = ApiURLs._layerSamples;

            RestRequest request = null;

            try
            {
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "start")
                    {
                        request = new RestRequest("/tasks/" + orgId + ApiURLs._layers + "/" + objId + url, Method.Get);
                    }
                    else
                    {
                        request = new RestRequest("/tasks/" + orgId + ApiURLs._layers + "/" + objId + url + "?bookmark=" + bookmark, Method.Get);
                    }

                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        var data = serializer.Deserialize<Models.LayerSamples>(response?.Content);

                        if (data?.Result != null)
                        {
                            // Each sample's geometry is rebuilt before the sample is added. Its
                            // JSON text is first read into Models.Geometry only to learn the type,
                            // then Geometry.GetCoordinates2 parses the same text into the typed
                            // geometry. This relies on ToString of the stored geometry giving its
                            // JSON text.
                            foreach (var sample in data.Result)
                            {
                                // A sample whose Geometry is null throws here. That aborts the
                                // whole read, and samples gathered so far are discarded.
                                Models.Geometry g0 = serializer.Deserialize<Models.Geometry>(sample.Geometry.ToString());
                                sample.Geometry = Geometry.GetCoordinates2(sample.Geometry.ToString(), g0.Type);

                                // Samples are added one at a time, after their geometry is
                                // replaced, instead of through AddRange.
                                ls.Add(sample);
                            }
                        }

                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ls;
        }

        /// <summary>
        /// Busca todas as Files do Organization
        /// </summary>
        public async Task<List<Models.File>> GetAllFiles(string orgId)
        {
            await ApiCredentials.CheckToken();

            // Same "start"-marker paging over the organization's files under "/tasks/".
            var bookmark = "start";

            List<Models.File> files = new List<Models.File>();

            string url = ApiURLs._files;

            RestRequest request = null;

            try
            {
                while (!string.IsNullOrEmpty(bookmark))
                {
                    if (bookmark == "start")
                    {
                        request = new RestRequest("/tasks/" + orgId + url, Method.Get);
                    }
                    else
                    {
                        request = new RestRequest("/tasks/" + orgId + url + "?bookmark=" + bookmark, Method.Get);
                    }

                    var response = client.GetAsync(request).Result;

                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        var data = serializer.Deserialize<Models.Files>(response?.Content);

                        if (data?.Result != null)
                        {
                            files.AddRange(data.Result);
                        }

                        bookmark = data?.Bookmark?.Token;
                    }
                    else
                    {
                        bookmark = null;
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return files;
        }

        /// <summary>
        /// Busca File
        /// </summary>
        public async Task<Models.File> GetFile(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            // Starts as null, so an empty body returns null here, unlike the blank objects
            // returned by GetBoundary and GetFieldOperation.
            Models.File ret = null;

            string url = ApiURLs._files;

            RestRequest request = null;

            try
            {
                // Single file path: "/tasks/" + orgId + files endpoint + "/" + object id.
                request = new RestRequest("/tasks/" + orgId + url + "/" + objId, Method.Get);

                var response = client.GetAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.File>(response?.Content);

                    ret = data;
                }

            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Cria File
        /// </summary>
        public async Task<Models.File> CreateFile(string orgId, FileDataType fileType, string filePath)
        {
            await ApiCredentials.CheckToken();

            Models.File ret = null;

            string url = ApiURLs._files;
            // Only the file name, without its directory, is sent in the metadata and returned in
            // the result.
            string fileName = Path.GetFileName(filePath);

            RestRequest request = null;

            try
            {
                request = new RestRequest("/tasks/" + orgId + url, Method.Post);
                // Step one creates the file record, with the name and FileDataType as the JSON
                // body.
                request.AddJsonBody(new FilePost { Name = fileName, Type = fileType });

                // ExecutePostAsync reports HTTP errors in the response rather than throwing, so
                // IsSuccessful gates the rest. A failed creation returns null, and no upload is
                // attempted.
                var response = client.ExecutePostAsync(request).Result;

                if (response.IsSuccessful == true)
                {
                    var content = response?.Content;

                    if (!string.IsNullOrEmpty(content))
                    {
                        // The creation reply carries the new id in FileId. The returned File is
                        // assembled from that id plus the local name and type, rather than being
                        // the reply object itself.
                        var data = serializer.Deserialize<Models.File>(content);
                        var f = new Models.File { Id = data.FileId, Name = fileName, Type = fileType };
                        ret = f;

                        // Step two uploads the content under the new id. If the upload throws, the
                        // catch rethrows, so the caller gets an exception instead of the File,
                        // even though creation succeeded.
                        await UploadFileHttpClient(orgId, f, filePath);
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Faz o upload de um arquivo específico na task Creation
        /// </summary>
        private async Task UploadFileHttpClient(string orgId, Models.File obj, string filePath)
        {
            // Reads the current access token directly and does not run CheckToken itself. It
            // relies on the caller having checked just before, as CreateFile does.
            string accessToken = ApiCredentials._apiCredentials.AccessToken;

            string url = ApiURLs._files;
            // This HttpClient is separate from the RestClient and has no base address, so the
            // absolute URL is built here: base API address + "/tasks/" + orgId + files endpoint +
            // "/" + the new file id.
            string url2 = ApiURLs._baseApi + "/tasks/" + orgId + url + "/" + obj.Id;

            string fileName = Path.GetFileName(filePath);

            // Used only as the Accept header below, so every upload asks for application/zip
            // whatever the file is.
            string contentType = "application/zip";

            // This local client hides the field of the same name and is disposed after the single
            // request.
            using (var client = new HttpClient())
            {
                client.DefaultRequestHeaders.Add("Authorization", "Bearer " + accessToken);
                client.DefaultRequestHeaders.Add("Accept", contentType);

                using (var data = new MultipartFormDataContent())
                {
                    // The whole file is read into memory before sending.
                    var fileStream = new ByteArrayContent(System.IO.File.ReadAllBytes(filePath));

                    fileStream.Headers.Add("Content-Type", "multipart/form-data");
                    // Names the form part "file" and gives the local file name. The data.Add call
                    // below also supplies this part name and file name.
                    fileStream.Headers.Add("Content-Disposition", "form-data; name=\"file\"; filename=\"" + Path.GetFileName(filePath) + "\"");

                    data.Add(fileStream, "file", Path.GetFileName(filePath));

                    // PATCH is built from its method name as a string.
                    var method = new HttpMethod("PATCH");
                    var request = new HttpRequestMessage(method, url2) { Content = data };

                    try
                    {
                        // Blocking wait. A failure inside SendAsync arrives wrapped in an
                        // AggregateException, which this catch does not match. It therefore passes
                        // to CreateFile's catch, which unwraps it.
                        var response = client.SendAsync(request).Result;
                        // Throws HttpRequestException for any status outside 2xx, which the catch
                        // below then rethrows.
                        response.EnsureSuccessStatusCode();
                    }
                    catch (HttpRequestException ex)
                    {
                        ex.ToString();
                        // A bare throw keeps the original exception and stack trace for the
                        // caller.
                        throw;
                    }
                }
            }
        }

        /// <summary>
        /// Faz o upload de um arquivo específico na task Creation
        /// </summary>
        private async Task UploadFile(string orgId, Models.File obj, string filePath)
        {
            // Sends the same upload as UploadFileHttpClient, but through the shared RestClient,
            // and checks the token itself.
            await ApiCredentials.CheckToken();

            string url = ApiURLs._files;

            string fileName = Path.GetFileName(filePath);

            string contentType = "application/zip";

            // The content type stays application/zip for names ending in ".zip"; that check is
            // case-sensitive. Any other name gets the content type RestSharp's FileParameter
            // derives from the path.
            if (!fileName.EndsWith(".zip"))
                contentType = FileParameter.FromFile(filePath).ContentType;

            RestRequest request = null;

            try
            {
                // The PATCH path matches UploadFileHttpClient's, relative to the RestClient's base
                // URL.
                request = new RestRequest("/tasks/" + orgId + url + "/" + obj.Id, Method.Patch);
                request.Timeout = -1;
                request.AddHeader("Content-Type", contentType);

                var content_file = System.IO.File.ReadAllBytes(filePath);
                MemoryStream ms = new MemoryStream(content_file);

                request.RequestFormat = DataFormat.Binary;

                // The content type string is passed both as the form field name of the file part
                // and as its content type.
                request.AddFile(contentType, filePath, contentType);

                // Forces the request to be sent as multipart form data.
                request.AlwaysMultipartFormData = true;

                // The response is not examined, so only an exception reports a failed upload.
                var response = client.ExecuteAsync(request).Result;
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Cria Client na Organization
        /// </summary>
        public async Task<Models.Result> CreateClient(string orgId, string clientName)
        {
            await ApiCredentials.CheckToken();

            // Stays null when the body is empty.
            Models.Result ret = null;

            string url = ApiURLs._clients;
            RestRequest request = null;

            try
            {
                request = new RestRequest("/resources/" + orgId + url, Method.Post);
                request.AddJsonBody(new ClientPost { name = clientName });

                // The status is not checked, so a non-empty error body is also parsed into a
                // Result.
                var response = client.ExecutePostAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.Result>(response?.Content);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Cria Farm na Organization
        /// </summary>
        public async Task<Models.Result> CreateFarm(string orgId, string farmName, string clientId)
        {
            await ApiCredentials.CheckToken();

            Models.Result ret = null;

            string url = ApiURLs._farms;
            RestRequest request = null;

            try
            {
                request = new RestRequest("/resources/" + orgId + url, Method.Post);
                // The new farm is linked to an existing client through clientId.
                request.AddJsonBody(new FarmPost { name = farmName, clientId = clientId });

                var response = client.ExecutePostAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.Result>(response?.Content);

                    ret = data;
                }

            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Cria Field na Organization
        /// </summary>
        public async Task<Models.Result> CreateField(string orgId, string fieldName, string farmId, double fieldArea)
        {
            await ApiCredentials.CheckToken();

            Models.Result ret = null;

            string url = ApiURLs._fields;
            RestRequest request = null;

            try
            {
                request = new RestRequest("/resources/" + orgId + url, Method.Post);
                // The new field is linked to a farm through farmId, and the area is sent exactly
                // as given.
                request.AddJsonBody(new FieldPost { name = fieldName, farmId = farmId, area = fieldArea });

                var response = client.ExecutePostAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.Result>(response?.Content);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Atualiza Field na Organization
        /// </summary>
        public async Task UpdateField(string orgId, string fieldId, string fieldName, string farmId, double fieldArea)
        {
            await ApiCredentials.CheckToken();

            string url = ApiURLs._fields;
            RestRequest request = null;

            try
            {
                // A PUT to the field's own path carries the full name, farm and area body.
                request = new RestRequest("/resources/" + orgId + url + "/" + fieldId, Method.Put);
                request.AddJsonBody(new FieldPost { name = fieldName, farmId = farmId, area = fieldArea });

                var response = client.ExecutePutAsync(request).Result;

                // The status is checked here. The thrown exception has no InnerException, so the
                // catch stores and rethrows it unchanged.
                if (!response.IsSuccessful)
                    throw new HttpRequestException("Field update failed with status " + response.StatusCode + ".");
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Cria Boundaries em um Field na Organization
        /// </summary>
        public async Task<List<Models.Result>> CreateFieldBoundaries(string orgId, string fieldId, List<string> names, List<Models.Geometry> boundaries)
        {
            await ApiCredentials.CheckToken();

            // Collects one Result per boundary whose reply had a body.
            List<Models.Result> ret = new List<Models.Result>();

            string url = ApiURLs._boundaries;
            RestRequest request = null;

            try
            {
                // This request is replaced on every pass of the loop below.
                request = new RestRequest("/resources/" + orgId + url, Method.Post);

                // names and boundaries are paired by index. names needs at least boundaries.Count
                // entries, otherwise names[i] throws ArgumentOutOfRangeException.
                for (int i = 0; i < boundaries.Count; i++)
                {
                    var geo = boundaries[i];
                    var name = names[i];

                    // Every geometry must be a Models.Polygon; any other subtype throws
                    // InvalidCastException and stops the loop.
                    var g = (Models.Polygon)geo;

                    var bnd = new BoundaryPost { FieldId = fieldId, Name = name, Geometry = g };

                    request = new RestRequest("/resources/" + orgId + url, Method.Post).AddJsonBody(bnd);

                    // Sends one POST per boundary, in list order. An exception part-way stops the
                    // loop, and boundaries already posted stay created.
                    var response = client.ExecutePostAsync(request).Result;

                    // Replies with empty bodies add nothing, so positions in the result list can
                    // drift from the inputs. Example: three boundaries with an empty reply for the
                    // second give two results, for the first and third.
                    if (!string.IsNullOrEmpty(response?.Content))
                    {
                        var data = serializer.Deserialize<Models.Result>(response?.Content);

                        ret.Add(data);
                    }
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Cria Boundary em um Field na Organization
        /// </summary>
        public async Task<List<Models.Result>> CreateFieldBoundary(string orgId, string fieldId, string name, Models.Geometry geometry)
        {
            await ApiCredentials.CheckToken();

            // Returns a list with zero or one Result, the same shape as CreateFieldBoundaries.
            List<Models.Result> ret = new List<Models.Result>();

            string url = ApiURLs._boundaries;
            RestRequest request = null;

            try
            {
                request = new RestRequest("/resources/" + orgId + url, Method.Post);

                // The geometry must be a Models.Polygon, or the cast throws InvalidCastException.
                var g = (Models.Polygon)geometry;

                var bnd = new BoundaryPost { FieldId = fieldId, Name = name, Geometry = g };

                request.AddJsonBody(bnd);

                var response = client.ExecutePostAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.Result>(response?.Content);

                    ret.Add(data);
                }

            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Atualiza Boundary em um Field na Organization
        /// </summary>
        public async Task UpdateFieldBoundary(string orgId, string objId, string fieldId, string name, Models.Geometry geometry)
        {
            await ApiCredentials.CheckToken();

            string url = ApiURLs._boundaries;
            RestRequest request = null;

            try
            {
                // A PUT to the existing boundary's path, sending the same body shape as creation.
                request = new RestRequest("/resources/" + orgId + url + "/" + objId, Method.Put);

                var g = (Models.Polygon)geometry;

                var bnd = new BoundaryPost { FieldId = fieldId, Name = name, Geometry = g };

                request.AddJsonBody(bnd);

                // The response is not checked, so a non-success status returns normally, unlike
                // UpdateField and UpdateAB.
                var response = client.ExecutePutAsync(request).Result;
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Cria AB em um Field na Organization
        /// </summary>
        public async Task<Models.Result> CreateAB(string orgId, string fieldId, string name, Models.Geometry geometry, int? numberOfSwaths = null)
        {
            await ApiCredentials.CheckToken();

            Models.Result ret = null;

            string url = ApiURLs._guidances;
            RestRequest request = null;

            try
            {
                request = new RestRequest("/resources/" + orgId + url, Method.Post);

                // The geometry must be a Models.LineString.
                var g = (Models.LineString)geometry;

                string type = "AB";
                // Exactly two coordinates count as a straight "AB" line; any other count, for
                // example three or more points, is sent as "Curve".
                if (g.Coordinates.Count == 2)
                {
                    type = "AB";
                }
                else
                {
                    type = "Curve";
                }

                // A null numberOfSwaths is sent as 0.
                var n = 0;
                if (numberOfSwaths != null)
                    n = numberOfSwaths.Value;

                // The Id is a new GUID generated here on each call. Origin is the first
                // coordinate, so an empty coordinate list throws at Coordinates[0].
                var gtd = new GuidanceLinePost
                {
                    Id = System.Guid.NewGuid().ToString(),
                    Type = type,
                    FieldId = fieldId,
                    Name = name,
                    NumberOfSwaths = n,
                    Origin = new Point { Type = "Point", Coordinates = g.Coordinates[0] },
                    Geometry = g
                };
                request.AddJsonBody(gtd);

                var response = client.ExecutePostAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.Result>(response?.Content);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Atualiza AB em um Field na Organization
        /// </summary>
        public async Task UpdateAB(string orgId, string objId, string fieldId, string name, Models.Geometry geometry)
        {
            await ApiCredentials.CheckToken();

            string url = ApiURLs._guidances;
            RestRequest request = null;

            try
            {
                request = new RestRequest("/resources/" + orgId + url + "/" + objId, Method.Put);

                // The geometry must be a Models.LineString, or the cast throws.
                var g2 = (Models.LineString)geometry;

                string t = "AB";
                // The same two-coordinate rule as CreateAB picks "AB" or "Curve".
                if (g2.Coordinates.Count == 2)
                {
                    t = "AB";
                }
                else
                {
                    t = "Curve";
                }

                // The body carries only type, field, name and geometry. Id, Origin and
                // NumberOfSwaths are left at their defaults.
                var gtd = new GuidanceLinePost { Type = t, FieldId = fieldId, Name = name, Geometry = g2 };

                request.AddJsonBody(gtd);

                var response = client.ExecutePutAsync(request).Result;

                // As in UpdateField, a non-success status becomes an HttpRequestException that the
                // catch records and rethrows.
                if (!response.IsSuccessful)
                    throw new HttpRequestException("Guidance line update failed with status " + response.StatusCode + ".");
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Cria AdaptiveCurve em um Field na Organization
        /// </summary>
        public async Task<Models.Result> CreateAdaptiveCurve(string orgId, string fieldId, string name, Models.LineString geometry)
        {
            await ApiCredentials.CheckToken();

            Models.Result ret = null;

            string url = ApiURLs._landmarks;
            RestRequest request = null;

            try
            {
                // Curves are posted to the landmarks endpoint, not the guidance-lines endpoint,
                // with IsProductive set to false.
                request = new RestRequest("/resources/" + orgId + url, Method.Post);
                var boundary = new AdaptiveCurvePost
                {
                    FieldId = fieldId,
                    Name = name,
                    Geometry = geometry,
                    IsProductive = false
                };
                request.AddJsonBody(boundary);

                var response = client.ExecutePostAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.Result>(response?.Content);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Cria Obstacle em um Field na Organization
        /// </summary>
        public async Task<Models.Result> CreateObstacle(string orgId, string fieldId, string name, Models.Polygon geometry)
        {
            await ApiCredentials.CheckToken();

            Models.Result ret = null;

            string url = ApiURLs._landmarks;
            RestRequest request = null;

            try
            {
                // Obstacles go to the same landmarks endpoint, with a polygon geometry and
                // IsProductive set to false.
                request = new RestRequest("/resources/" + orgId + url, Method.Post);
                var boundary = new ObstaclePost
                {
                    FieldId = fieldId,
                    Name = name,
                    Geometry = geometry,
                    IsProductive = false
                };
                request.AddJsonBody(boundary);

                var response = client.ExecutePostAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.Result>(response?.Content);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Cria Flag em um Field na Organization
        /// </summary>
        public async Task<Models.Result> CreateFlag(string orgId, string fieldId, string name, Models.Point geometry)
        {
            await ApiCredentials.CheckToken();

            Models.Result ret = null;

            string url = ApiURLs._landmarks;
            RestRequest request = null;

            try
            {
                request = new RestRequest("/resources/" + orgId + url, Method.Post);
                // Flags also go to the landmarks endpoint, but with IsProductive set to true,
                // unlike curves and obstacles.
                var boundary = new FlagPost
                {
                    FieldId = fieldId,
                    Name = name,
                    Geometry = geometry,
                    IsProductive = true
                };
                request.AddJsonBody(boundary);

                var response = client.ExecutePostAsync(request).Result;

                if (!string.IsNullOrEmpty(response?.Content))
                {
                    var data = serializer.Deserialize<Models.Result>(response?.Content);

                    ret = data;
                }
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }

            return ret;
        }

        /// <summary>
        /// Unretire Client
        /// </summary>
        public async Task UnretireClient(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            string url = ApiURLs._clients;
            RestRequest request = null;

            try
            {
                // A PATCH with no body to the client's path followed by "/unretire".
                request = new RestRequest("/resources/" + orgId + url + "/" + objId + "/unretire", Method.Patch);
                // The response is discarded, so failure shows only as an exception from
                // PatchAsync.
                var response = client.PatchAsync(request).Result;
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Unretire Farm
        /// </summary>
        public async Task UnretireFarm(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            string url = ApiURLs._farms;
            RestRequest request = null;

            try
            {
                // Same unretire pattern for a farm: a PATCH with no body, and the response
                // discarded.
                request = new RestRequest("/resources/" + orgId + url + "/" + objId + "/unretire", Method.Patch);
                var response = client.PatchAsync(request).Result;
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Unretire Field
        /// </summary>
        public async Task UnretireField(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            string url = ApiURLs._fields;
            RestRequest request = null;

            try
            {
                // Same unretire pattern for a field.
                request = new RestRequest("/resources/" + orgId + url + "/" + objId + "/unretire", Method.Patch);
                var response = client.PatchAsync(request).Result;
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Unretire Boundary
        /// </summary>
        public async Task UnretireBoundary(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            string url = ApiURLs._boundaries;
            RestRequest request = null;

            try
            {
                // Unretire PATCH for a boundary; RetireBoundary below sends "/retire" to the same
                // path.
                request = new RestRequest("/resources/" + orgId + url + "/" + objId + "/unretire", Method.Patch);
                var response = client.PatchAsync(request).Result;
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Retire Boundary
        /// </summary>
        public async Task RetireBoundary(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            string url = ApiURLs._boundaries;
            RestRequest request = null;

            try
            {
                // A PATCH with no body to the boundary's path followed by "/retire". The response
                // is not inspected.
                request = new RestRequest("/resources/" + orgId + url + "/" + objId + "/retire", Method.Patch);
                var response = client.PatchAsync(request).Result;
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Unretire AB
        /// </summary>
        public async Task UnretireAB(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            string url = ApiURLs._guidances;
            RestRequest request = null;

            try
            {
                // Unretire PATCH for a guidance line, using the guidance-lines endpoint.
                request = new RestRequest("/resources/" + orgId + url + "/" + objId + "/unretire", Method.Patch);
                var response = client.PatchAsync(request).Result;
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }

        /// <summary>
        /// Retire AB
        /// </summary>
        public async Task RetireAB(string orgId, string objId)
        {
            await ApiCredentials.CheckToken();

            string url = ApiURLs._guidances;
            RestRequest request = null;

            try
            {
                // Retire PATCH for a guidance line; like the other retire and unretire calls, it
                // returns nothing and does not check the response.
                request = new RestRequest("/resources/" + orgId + url + "/" + objId + "/retire", Method.Patch);
                var response = client.PatchAsync(request).Result;
            }
            catch (Exception err)
            {
                if (err.InnerException != null)
                {
                    exception = err.InnerException;
                }
                else
                {
                    exception = err;
                }

                throw exception;
            }
        }
    }
}
