// AgroCADBaselib: the product's own session-licensing base library, written from what 040 (Teltano.LicenseSystem) calls.
using System.Collections.Generic;
using System.Net;
using Newtonsoft.Json;

namespace AgroCADBaselib.Configuration
{
    // The licensing configuration: local files, licence server and remote log (a .cfg file holds it as JSON).
    public struct Configuration
    {
        public LocalConfig Local;
        public ServerConfig Server;
        public LogConfig Log;

        public class LocalConfig
        {
            public int CheckIntervalSeconds;
            public string ProductName;
            public string SessionFile;
            public string LockFile;
            public bool LogEnabled;
            public string LogFile;
            public string JsonLogFile;
            public string VersionRegistryKey;
        }

        public class ServerConfig
        {
            public Dictionary<string, List<string>> DomainPins;
            public string Url;
        }

        public class LogConfig
        {
            public string Url;
            public int BulkSize;
            public int MinutesToSync;
            public string Token;
        }
    }

    public static class ConfigurationUtils
    {
        private static string configFile;
        private static string configUrl;

        public static void Configure(string file, string url)
        {
            configFile = file;
            configUrl = url;
        }

        // The configuration read from the configured file; when the file is missing (or download is asked) it is
        // first fetched from the configured URL and kept in the file. null when neither gives one.
        public static Configuration? Default(bool download)
        {
            try
            {
                string text = download ? null : Main.ReadFile(configFile);
                if (text == null)
                {
                    using (var web = new WebClient())
                        text = web.DownloadString(configUrl);
                    Main.WriteFile(configFile, text);
                }
                return JsonConvert.DeserializeObject<Configuration?>(text);
            }
            catch
            {
                return null;
            }
        }
    }
}
