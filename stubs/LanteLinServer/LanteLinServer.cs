// Stand-in for the LanteLin (Verge Ag) web service that 027 LanteLin's ApiClient calls: token exchange and refresh,
// the user's company list and the ISOXML import. Listens on 127.0.0.1 only and keeps everything in memory.
// A token id is exchanged for a token made from it; the company list and the import answer 401 to a bearer token
// the service did not issue or was not given (AddAccessToken, e.g. the token of LP.txt). An import is checked as the
// service's error reasons name it (empty model, empty or malformed XML, missing or unknown company) and kept.
// JSON keys of posted bodies are taken without regard to case.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace LanteLinServerStandIn
{
    public class LanteLinServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly object _lock = new object();
        private readonly HashSet<string> _accessTokens = new HashSet<string>();
        private readonly Dictionary<string, string> _refreshTokens = new Dictionary<string, string>();   // refresh token -> its auth token
        private readonly List<JObject> _companies = new List<JObject>();
        private int _tokenCount;

        public int Port { get; }
        public string BaseUrl => "http://127.0.0.1:" + Port;
        /// <summary>Each import taken: companyId, partnerId and xml as posted.</summary>
        public List<JObject> Imports { get; } = new List<JObject>();
        /// <summary>Each request seen: "METHOD path".</summary>
        public List<string> Requests { get; } = new List<string>();

        public LanteLinServer(int port = 0)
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

        public void AddAccessToken(string token)
        {
            lock (_lock) _accessTokens.Add(token);
        }

        public Guid AddCompany(string name)
        {
            var id = Guid.NewGuid();
            lock (_lock)
                _companies.Add(new JObject
                {
                    ["uom"] = "metric", ["paid"] = true, ["type"] = "Grower", ["syncedAt"] = null, ["lastSyncError"] = null,
                    ["active"] = true, ["sourceType"] = 0, ["jdHasConnectionsLink"] = false, ["companyId"] = id, ["name"] = name,
                });
            return id;
        }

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
                string content;
                using (var reader = new StreamReader(ctx.Request.InputStream, Encoding.UTF8))
                    content = reader.ReadToEnd();
                string method = ctx.Request.HttpMethod, path = ctx.Request.Url.AbsolutePath.TrimEnd('/');
                lock (_lock) Requests.Add(method + " " + ctx.Request.Url.PathAndQuery);
                var auth = ctx.Request.Headers["Authorization"] ?? "";
                bool known;
                lock (_lock) known = auth.StartsWith("Bearer ") && _accessTokens.Contains(auth.Substring(7).Trim());
                var parts = path.Split('/');
                if (method == "GET" && parts.Length == 5 && parts[1] == "api" && parts[2] == "tokens" && parts[4] == "exchange")
                    status = Issue(Uri.UnescapeDataString(parts[3]), out body);
                else if (method == "POST" && path == "/api/account/refresh")
                    status = Refresh(JObject.Parse(content), out body);
                else if (!path.StartsWith("/api/"))
                {
                    status = 404;
                    body = "{\"error\":\"not found\"}";
                }
                else if (!known)
                {
                    status = 401;
                    body = "{\"error\":\"unauthorized\"}";
                }
                else if (method == "GET" && path == "/api/user/current/company-list")
                {
                    lock (_lock) body = new JArray(_companies).ToString(Formatting.None);
                    status = 200;
                }
                else if (method == "POST" && path == "/api/imports/isoxml")
                {
                    body = JsonConvert.SerializeObject(Import(content));
                    status = 200;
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
                var bytes = Encoding.UTF8.GetBytes(body);
                ctx.Response.ContentType = "application/json";
                ctx.Response.ContentLength64 = bytes.Length;
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
            catch (Exception) { }
        }

        private int Issue(string from, out string body)
        {
            lock (_lock)
            {
                int n = ++_tokenCount;
                var token = new JObject
                {
                    ["authToken"] = "auth-" + from + "-" + n,
                    ["refreshToken"] = "refresh-" + from + "-" + n,
                    ["expiration"] = DateTime.UtcNow.AddHours(1),
                };
                _accessTokens.Add((string)token["authToken"]);
                _refreshTokens[(string)token["refreshToken"]] = (string)token["authToken"];
                body = token.ToString(Formatting.None);
            }
            return 200;
        }

        private int Refresh(JObject request, out string body)
        {
            string refresh = Get(request, "refreshToken"), auth;
            lock (_lock)
            {
                if (refresh == null || !_refreshTokens.TryGetValue(refresh, out auth) || auth != Get(request, "token"))
                {
                    body = "{\"error\":\"invalid refresh token\"}";
                    return 401;
                }
                _refreshTokens.Remove(refresh);
                _accessTokens.Remove(auth);
            }
            return Issue(auth, out body);
        }

        // Error reasons as numbered by LanteLin.Models.IsoXmlImportResultErrorReason.
        const int EmptyImportModel = 2, EmptyXML = 3, XMLFormatError = 4, MissingCompany = 7, InvalidCompany = 8;

        private object Import(string content)
        {
            JObject model = string.IsNullOrWhiteSpace(content) ? null : JObject.Parse(content);
            if (model == null || !model.HasValues)
                return Error(EmptyImportModel, "no import model");
            string xml = Get(model, "xml"), company = Get(model, "companyId");
            if (string.IsNullOrWhiteSpace(xml))
                return Error(EmptyXML, "no XML");
            XDocument doc;
            try { doc = XDocument.Parse(xml); }
            catch (Exception ex) { return Error(XMLFormatError, ex.Message); }
            if (doc.Root.Name.LocalName != "ISO11783_TaskData")
                return Error(XMLFormatError, "not ISO11783_TaskData");
            Guid id;
            if (!Guid.TryParse(company, out id) || id == Guid.Empty)
                return Error(MissingCompany, "no company");
            lock (_lock)
            {
                if (!_companies.Any(c => (Guid)c["companyId"] == id))
                    return Error(InvalidCompany, "unknown company " + id);
                Imports.Add(new JObject { ["companyId"] = id, ["partnerId"] = Get(model, "partnerId"), ["xml"] = xml });
            }
            return new { success = true, errorReason = 0, errorMessage = (string)null };
        }

        private static object Error(int reason, string message) => new { success = false, errorReason = reason, errorMessage = message };

        private static string Get(JObject o, string key) =>
            (string)o.Properties().FirstOrDefault(p => string.Equals(p.Name, key, StringComparison.OrdinalIgnoreCase))?.Value;
    }
}
