// Stand-in for the Brimeto Ag cloud web service that 042 Teltano.BRIMETO.AgAPI calls: the OAuth token endpoint
// (base /oauth) and the external API (base /api). Listens on 127.0.0.1 only and keeps everything in memory:
// what is posted can be read back, list reads are paged (PageSize items, "bookmark":{"token":null} on the last
// page). /oauth/token answers a token made from the code it is given (and a new one for a known refresh token);
// the API answers 401 to a request without a bearer token it issued. JSON keys of posted bodies are taken
// without regard to case and stored camelCase, as the service returns them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrimetoAgServerStandIn
{
    public class BrimetoAgServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly object _lock = new object();
        private readonly Dictionary<string, string> _accessTokens = new Dictionary<string, string>();   // access token -> code
        private readonly Dictionary<string, string> _refreshTokens = new Dictionary<string, string>();  // refresh token -> code
        private readonly List<JObject> _organizations = new List<JObject>();
        // org id -> collection name (clients, farms, ..., equipmentactivities, layers, files) -> items in order
        private readonly Dictionary<string, Dictionary<string, List<JObject>>> _data = new Dictionary<string, Dictionary<string, List<JObject>>>();
        private readonly Dictionary<string, JArray> _sensors = new Dictionary<string, JArray>();   // layer id -> sensors
        private readonly Dictionary<string, List<JObject>> _samples = new Dictionary<string, List<JObject>>();
        private int _nextId;
        private int _tokenCount;

        private const int PageSize = 2;
        public int Port { get; }
        public string ApiBase => "http://127.0.0.1:" + Port + "/api";
        public string AuthBase => "http://127.0.0.1:" + Port + "/oauth";
        public string PlatformBase => "http://127.0.0.1:" + Port + "/platform";
        /// <summary>Bytes of each uploaded file, by file id.</summary>
        public Dictionary<string, byte[]> Uploads { get; } = new Dictionary<string, byte[]>();

        public BrimetoAgServer(int port = 0)
        {
            if (port == 0)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
            }
            Port = port;
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            new Thread(Loop) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch (Exception) { }
        }

        // ---- data the service holds that the client never posts ----

        public string AddOrganization(string name)
        {
            var org = new JObject { ["id"] = NewId("org"), ["name"] = name };
            lock (_lock) _organizations.Add(org);
            return (string)org["id"];
        }

        /// <summary>Stores a resource as given (an "id" is made when missing) and returns its id.</summary>
        public string AddItem(string orgId, string collection, JObject item)
        {
            lock (_lock)
            {
                if (item["id"] == null) item["id"] = NewId(collection);
                if (item["modifiedAt"] == null) item["modifiedAt"] = DateTime.UtcNow;
                Collection(orgId, collection).Add(item);
            }
            return (string)item["id"];
        }

        public void AddLayerData(string layerId, JArray sensors, IEnumerable<JObject> samples)
        {
            lock (_lock)
            {
                _sensors[layerId] = sensors;
                _samples[layerId] = samples.ToList();
            }
        }

        public JObject GetItem(string orgId, string collection, string id)
        {
            lock (_lock) return Collection(orgId, collection).FirstOrDefault(o => (string)o["id"] == id);
        }

        // ---- HTTP ----

        private void Loop()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _listener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Handle(ctx));
            }
        }

        private void Handle(HttpListenerContext ctx)
        {
            int status;
            string body;
            try
            {
                byte[] content;
                using (var ms = new MemoryStream())
                {
                    ctx.Request.InputStream.CopyTo(ms);
                    content = ms.ToArray();
                }
                var path = ctx.Request.Url.AbsolutePath;
                if (path.StartsWith("/oauth/"))
                    status = Auth(path.Substring(6), ctx.Request, content, out body);
                else if (path.StartsWith("/api/"))
                {
                    var auth = ctx.Request.Headers["Authorization"] ?? "";
                    bool known;
                    lock (_lock) known = auth.StartsWith("Bearer ") && _accessTokens.ContainsKey(auth.Substring(7).Trim());
                    if (!known)
                    {
                        status = 401;
                        body = "{\"error\":\"unauthorized\"}";
                    }
                    else
                        status = Api(ctx.Request.HttpMethod, path.Substring(4), ctx.Request, content, out body);
                }
                else
                {
                    status = 404;
                    body = "{\"error\":\"not found\"}";
                }
            }
            catch (Exception ex)
            {
                status = 500;
                body = JsonConvert.SerializeObject(new { error = ex.Message });
            }
            try
            {
                ctx.Response.StatusCode = status;
                if (body != null)
                {
                    var bytes = Encoding.UTF8.GetBytes(body);
                    ctx.Response.ContentType = "application/json";
                    ctx.Response.ContentLength64 = bytes.Length;
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                }
                ctx.Response.Close();
            }
            catch (Exception) { }
        }

        private int Auth(string path, HttpListenerRequest request, byte[] content, out string body)
        {
            body = null;
            if (path != "/token" || request.HttpMethod != "POST")
                return 404;
            var form = ParseForm(Encoding.UTF8.GetString(content));
            string grant = Get(form, "grant_type"), code;
            lock (_lock)
            {
                // Any non-empty code gets tokens, and client_id, client_secret and redirect_uri
                // are never read. An OAuth 2.0 token endpoint accepts only a code it issued, only
                // once and only for the client it was issued to.
                if (grant == "authorization_code" && !string.IsNullOrEmpty(Get(form, "code")))
                    code = Get(form, "code");
                else if (grant == "refresh_token" && _refreshTokens.TryGetValue(Get(form, "refresh_token") ?? "", out code))
                    _refreshTokens.Remove(Get(form, "refresh_token"));
                else
                {
                    body = "{\"error\":\"invalid_grant\"}";
                    return 400;
                }
                int n = ++_tokenCount;
                var token = new JObject
                {
                    ["access_token"] = "access-" + code + "-" + n,
                    ["refresh_token"] = "refresh-" + code + "-" + n,
                    ["id_token"] = "id-" + code,
                    ["token_type"] = "Bearer",
                    ["expires_in"] = 3600
                };
                _accessTokens[(string)token["access_token"]] = code;
                _refreshTokens[(string)token["refresh_token"]] = code;
                body = token.ToString(Formatting.None);
            }
            return 200;
        }

        private int Api(string method, string path, HttpListenerRequest request, byte[] content, out string body)
        {
            body = null;
            var parts = path.Trim('/').Split('/');
            lock (_lock)
            {
                // /config/organizations
                if (method == "GET" && path == "/config/organizations")
                    return Page(_organizations, request, out body);

                if (parts.Length < 3 || (parts[0] != "resources" && parts[0] != "tasks"))
                    return 404;
                string org = parts[1], name = parts[2];
                if (!_organizations.Any(o => (string)o["id"] == org))
                {
                    body = "{\"error\":\"unknown organization\"}";
                    return 403;
                }
                var items = Collection(org, name);

                // layers: ?equipmentActivityId=, /{id}/sensors, /{id}/samples
                if (name == "layers" && method == "GET")
                {
                    if (parts.Length == 3)
                    {
                        var layer = items.FirstOrDefault(o => (string)o["equipmentActivityId"] == request.QueryString["equipmentActivityId"]);
                        if (layer == null) return 404;
                        body = layer.ToString(Formatting.None);
                        return 200;
                    }
                    if (parts.Length == 5 && parts[4] == "sensors")
                    {
                        JArray sensors;
                        body = (_sensors.TryGetValue(parts[3], out sensors) ? sensors : new JArray()).ToString(Formatting.None);
                        return 200;
                    }
                    if (parts.Length == 5 && parts[4] == "samples")
                    {
                        List<JObject> samples;
                        return Page(_samples.TryGetValue(parts[3], out samples) ? samples : new List<JObject>(), request, out body);
                    }
                    return 404;
                }

                if (parts.Length == 3 && method == "GET")
                    return Page(items, request, out body);

                if (parts.Length == 3 && method == "POST")
                {
                    var posted = Camel(JToken.Parse(Encoding.UTF8.GetString(content))) as JObject;
                    if (posted == null) return 400;
                    var item = Create(org, name, posted);
                    body = name == "files"
                        ? new JObject { ["id"] = item["id"], ["fileId"] = item["id"] }.ToString(Formatting.None)
                        : new JObject { ["id"] = item["id"] }.ToString(Formatting.None);
                    return 201;
                }

                var target = parts.Length >= 4 ? items.FirstOrDefault(o => (string)o["id"] == parts[3]) : null;
                if (target == null)
                {
                    body = "{\"error\":\"not found\"}";
                    return 404;
                }
                if (parts.Length == 4 && method == "GET")
                {
                    body = target.ToString(Formatting.None);
                    return 200;
                }
                if (parts.Length == 4 && method == "PUT")
                {
                    var posted = (JObject)Camel(JToken.Parse(Encoding.UTF8.GetString(content)));
                    foreach (var p in posted.Properties().Where(p => p.Name != "id"))
                        target[p.Name] = p.Value;
                    Link(org, name, target);
                    target["modifiedAt"] = DateTime.UtcNow;
                    body = new JObject { ["id"] = target["id"] }.ToString(Formatting.None);
                    return 200;
                }
                if (parts.Length == 4 && method == "PATCH" && name == "files")
                {
                    var data = FilePart(request.ContentType, content);
                    if (data == null) return 400;
                    Uploads[(string)target["id"]] = data;
                    target["size"] = data.Length;
                    target["modifiedAt"] = DateTime.UtcNow;
                    return 204;
                }
                if (parts.Length == 5 && method == "PATCH" && (parts[4] == "retire" || parts[4] == "unretire"))
                {
                    target["isRetired"] = parts[4] == "retire";
                    target["modifiedAt"] = DateTime.UtcNow;
                    return 204;
                }
            }
            return 404;
        }

        private JObject Create(string org, string name, JObject item)
        {
            if (item["id"] == null || item["id"].Type == JTokenType.Null)
                item["id"] = NewId(name);
            item["isRetired"] = false;
            item["modifiedAt"] = DateTime.UtcNow;
            if (name == "clients") item["farmIds"] = new JArray();
            if (name == "farms") item["fieldIds"] = new JArray();
            if (name == "files")
            {
                item["size"] = 0;
                item["status"] = 0;
            }
            Link(org, name, item);
            Collection(org, name).Add(item);
            return item;
        }

        /// <summary>Fills the parent's name and the parent's list of child ids, as the service does.</summary>
        private void Link(string org, string name, JObject item)
        {
            string parentCollection = name == "farms" ? "clients" : name == "fields" ? "farms" : null;
            if (parentCollection == null) return;
            string idKey = name == "farms" ? "clientId" : "farmId", nameKey = name == "farms" ? "client" : "farm", childKey = name == "farms" ? "farmIds" : "fieldIds";
            foreach (var other in Collection(org, parentCollection))
                ((JArray)other[childKey])?.Where(t => (string)t == (string)item["id"]).ToList().ForEach(t => t.Remove());
            var parent = Collection(org, parentCollection).FirstOrDefault(o => (string)o["id"] == (string)item[idKey]);
            if (parent == null) return;
            item[nameKey] = parent["name"];
            if (parent[childKey] == null) parent[childKey] = new JArray();
            ((JArray)parent[childKey]).Add((string)item["id"]);
        }

        private int Page(List<JObject> items, HttpListenerRequest request, out string body)
        {
            int start;
            int.TryParse(request.QueryString["bookmark"], out start);
            var page = items.Skip(start).Take(PageSize).ToList();
            var next = start + page.Count;
            body = new JObject
            {
                ["result"] = new JArray(page),
                ["bookmark"] = new JObject { ["token"] = next < items.Count ? next.ToString() : null, ["moreResults"] = next < items.Count ? "true" : "false" }
            }.ToString(Formatting.None);
            return 200;
        }

        private List<JObject> Collection(string org, string name)
        {
            Dictionary<string, List<JObject>> byName;
            if (!_data.TryGetValue(org, out byName))
                _data[org] = byName = new Dictionary<string, List<JObject>>();
            List<JObject> list;
            if (!byName.TryGetValue(name, out list))
                byName[name] = list = new List<JObject>();
            return list;
        }

        private string NewId(string kind)
        {
            return kind.TrimEnd('s') + "-" + Interlocked.Increment(ref _nextId);
        }

        private static JToken Camel(JToken token)
        {
            var obj = token as JObject;
            if (obj != null)
            {
                var result = new JObject();
                foreach (var p in obj.Properties())
                    result[char.ToLowerInvariant(p.Name[0]) + p.Name.Substring(1)] = Camel(p.Value);
                return result;
            }
            var array = token as JArray;
            return array != null ? new JArray(array.Select(Camel)) : token;
        }

        private static Dictionary<string, string> ParseForm(string text)
        {
            var form = new Dictionary<string, string>();
            foreach (var pair in text.Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var i = pair.IndexOf('=');
                var key = Uri.UnescapeDataString((i < 0 ? pair : pair.Substring(0, i)).Replace('+', ' '));
                form[key] = i < 0 ? "" : Uri.UnescapeDataString(pair.Substring(i + 1).Replace('+', ' '));
            }
            return form;
        }

        private static string Get(Dictionary<string, string> form, string key)
        {
            string value;
            return form.TryGetValue(key, out value) ? value : null;
        }

        /// <summary>The bytes of the multipart part named "file", or null.</summary>
        private static byte[] FilePart(string contentType, byte[] content)
        {
            var m = Regex.Match(contentType ?? "", "boundary=\"?([^\";]+)\"?");
            if (!m.Success) return null;
            var text = Encoding.GetEncoding("ISO-8859-1").GetString(content);
            var delimiter = "--" + m.Groups[1].Value;
            foreach (var part in text.Split(new[] { delimiter }, StringSplitOptions.None))
            {
                var headerEnd = part.IndexOf("\r\n\r\n", StringComparison.Ordinal);
                if (headerEnd < 0) continue;
                var headers = part.Substring(0, headerEnd);
                if (!Regex.IsMatch(headers, "name=\"?file\"?[;\\r\\s]", RegexOptions.IgnoreCase) && !headers.EndsWith("name=file")) continue;
                var data = part.Substring(headerEnd + 4);
                if (data.EndsWith("\r\n")) data = data.Substring(0, data.Length - 2);
                return Encoding.GetEncoding("ISO-8859-1").GetBytes(data);
            }
            return null;
        }
    }
}
