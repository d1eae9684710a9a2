/*
 * Configures and starts the licensing service for one of three products, then wraps its session,
 * login, logout and license-information calls for the host application. StartLicenseSystem picks a
 * product's built-in local, server and log settings, a config file path and a download address. It
 * prefers a configuration from ConfigurationUtils when one is returned, then starts the service
 * and sets its language. The static lang it stores selects the text of the message boxes that
 * Logout shows. The other methods mostly forward to Main, and GetLicenseInfo decodes the session
 * text into LicenseInfo.
 */
using AgroCADBaselib;
using AgroCADBaselib.Configuration;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Windows.Forms;

namespace Teltano
{
    public class LicenseSystem
    {
        private static string lang = "pt";

        /// <summary>
        /// These are defaults only; StartLicenseSystem overwrites both with the chosen product's
        /// address and path before passing them on.
        /// </summary>
        private static string configUrl = $"https://resources.licensing.example/public/_config/gofarm.cfg";
        private static string configFile = @"C:\Teltano\agengine\Config\gofarm.cfg";
        /// <summary>
        /// The same list of base64 values is attached to every host name in domainPins and reaches
        /// the service through serverConfig.DomainPins. It is only used when no loaded
        /// configuration supplies server settings.
        /// </summary>
        private static readonly List<string> securePins = new List<string>
        {
            "p71jU7GborHVDExwmpQbzTc7vviUt3QM/bA6JZ4LXkk=",
            "P4QqpLGM9fGOrH7BYAElgew/cly37g+Nl1bCZ4ov6Lk=",
            "I0VrpsWSC3JqqndkRoo2HY9dWq7AO6nydkdJSxaKYGo=",
            "m4H+KexV/pHEEH4lBRqvmsiSLH08k5uLTAU/IEckxJU=",
            "6l+uVIpo3PZnuJGkRQgVkquMLihEUEw1oXHB+7dIQ9o=",
            "q/e7SMaF4bp0KCD2o7wQiuKzYv7RtD+wWaAQeZAjMcw=",
            "QV5sNP5KBPPMO4wydPcRQ7nw1OXlNn0ywgl9/qMVYAo=",
            "t0ijNkFTlFwDb3f2iqkKwxweS06SCAlgfPJ48TuamjA=",
            "yESW64fV0TxZuNgGp2OHryKwry1AOnOdCfXUjISlbrE=",
            "FP3SkyYarENDzYb5PNGgjQ1YhSBDFAzaxM8LVSHB8jE=",
            "qkp4b1xLz/peCbng6S2AVRd8BlChxkhjn/ULyn47EqI=",
            "gykzy1uhU6gHzvg867itrJSs8yf5vxKwz8+W+17EQ2E=",
            "v8I+Zv+PsdWLQJb5iyyIi+XMa+0zEyF1u6/ikDAfxJ0="
        };

        private static readonly Dictionary<string, List<string>> domainPins = new Dictionary<string, List<string>>
        {
            { "secure-lb.licensing.example", securePins },
            { "www.secure-lb.licensing.example", securePins },
            { "www.secure.licensing.example", securePins },
            { "hk-server1.licensing.example", securePins },
            { "www.hk-server1.licensing.example", securePins },
        };

        /// <summary>
        /// Built-in per-product settings, used only when ConfigurationUtils.Default returns null.
        /// 15 * 60 gives a check interval of 900 seconds.
        /// </summary>
        private static readonly Configuration.LocalConfig localConfig_AgroCAD = new Configuration.LocalConfig
        {
            CheckIntervalSeconds = 15 * 60,
            ProductName = "AgroCAD",
            SessionFile = @"C:\teltano\agrocad\config\session.agk",
            LockFile = @"C:\teltano\agrocad\config\session.lock",
            LogEnabled = true,
            LogFile = @"C:\teltano\agrocad\config\agrocad.log",
            JsonLogFile = @"C:\teltano\agrocad\config\agrocad.json.log",
            VersionRegistryKey = null,
        };

        private static readonly Configuration.LocalConfig localConfig_4Agri = new Configuration.LocalConfig
        {
            CheckIntervalSeconds = 15 * 60,
            ProductName = "4Agri",
            SessionFile = @"C:\teltano\4agri\config\session.agk",
            LockFile = @"C:\teltano\4agri\config\session.lock",
            LogEnabled = true,
            LogFile = @"C:\teltano\4agri\config\4agri.log",
            JsonLogFile = @"C:\teltano\4agri\config\4agri.json.log",
            VersionRegistryKey = null,
        };

        private static readonly Configuration.LocalConfig localConfig_GoFarm = new Configuration.LocalConfig
        {
            CheckIntervalSeconds = 15 * 60,
            ProductName = "GoFarm",
            SessionFile = @"C:\teltano\agengine\config\session.agk",
            LockFile = @"C:\teltano\agengine\config\session.lock",
            LogEnabled = true,
            LogFile = @"C:\teltano\agengine\config\gofarm.log",
            JsonLogFile = @"C:\teltano\agengine\config\gofarm.json.log",
            VersionRegistryKey = null,            
        };

        /// <summary>
        /// Shared by all three products in the fallback path.
        /// </summary>
        private static readonly Configuration.ServerConfig serverConfig = new Configuration.ServerConfig
        {
            DomainPins = domainPins,
            Url = "https://secure-lb.licensing.example/sess/api/mgd/",
        };

        /// <summary>
        /// Fallback remote log settings: batches of 150 entries and a sync every 15 minutes. The
        /// products differ only in the log address.
        /// </summary>
        private static readonly Configuration.LogConfig logConfig_AgroCAD = new Configuration.LogConfig
        {
            Url = "https://log2.licensing.example/agrocad-prod.log",
            BulkSize = 150,
            MinutesToSync = 15,
            Token = "",
        };

        private static readonly Configuration.LogConfig logConfig_4Agri = new Configuration.LogConfig
        {
            Url = "https://log2.licensing.example/4agri-prod.log",
            BulkSize = 150,
            MinutesToSync = 15,
            Token = "",
        };

        private static readonly Configuration.LogConfig logConfig_GoFarm = new Configuration.LogConfig
        {
            Url = "https://log2.licensing.example/gofarm-prod.log",
            BulkSize = 150,
            MinutesToSync = 15,
            Token = "",
        };

        // Multilínguas
        private static readonly string[] langs = new string[] { "pt", "en", "es" };

        /// <summary>
        /// The product name is matched ignoring case. Any other name returns before anything is
        /// configured or started, leaving lang at its previous value.
        /// </summary>
        public static void StartLicenseSystem(string SoftwareName)
        {
            int langNumber = 0;

            string _LANGUAGE = string.Empty;

            var localConfig = default(Configuration.LocalConfig);
            var logConfig = default(Configuration.LogConfig);
            bool useConfigFile = false;

            switch (SoftwareName.ToUpperInvariant())
            {
                case "AGROCAD":
                    configUrl = $"https://resources.licensing.example/public/_config/agrocad.prod.cfg";
                    configFile = @"C:\Teltano\AgroCAD\Config\agrocad.cfg";
                    localConfig = localConfig_AgroCAD;
                    logConfig = logConfig_AgroCAD;
                    _LANGUAGE = @"C:\Teltano\AgroCAD\Config\LANGUAGE.txt";
                    break;
                // No language file path is set for this product, so GetLanguage receives an empty
                // string, finds no file and yields Portuguese.
                case "4AGRI":
                    configUrl = $"https://resources.licensing.example/public/_config/4agri.prod.cfg";
                    configFile = @"C:\Teltano\4Agri\Config\4agri.cfg";
                    localConfig = localConfig_4Agri;
                    logConfig = logConfig_4Agri;
                    break;
                case "GOFARM":
                    configUrl = $"https://resources.licensing.example/public/_config/gofarm.cfg";
                    configFile = @"C:\Teltano\AgEngine\Config\gofarm.cfg";
                    localConfig = localConfig_GoFarm;
                    logConfig = logConfig_GoFarm;
                    _LANGUAGE = @"C:\Teltano\AgroCAD\Config\LANGUAGE.txt";
                    break;
                default:
                    return;
            };

            ConfigurationUtils.Configure(configFile, configUrl);
            var config = ConfigurationUtils.Default(false);
            // A non-null result replaces all three built-in settings together; on null, all three
            // built-in ones are used.
            if (config != null) useConfigFile = true;

            if (useConfigFile)
            {
                var _config = config.Value;
                Main.ConfigureLocal(_config.Local);
        	    Main.ConfigureServer(_config.Server);
        	    Main.ConfigureRemoteLog(_config.Log);
            }
            else
            {
                Main.ConfigureLocal(localConfig);
                Main.ConfigureServer(serverConfig);
                Main.ConfigureRemoteLog(logConfig);
            }

            // The language is set after the service starts. langNumber indexes langs, whose order
            // (pt, en, es) must match the numbers GetLanguage returns.
            Main.StartService();
            (lang, langNumber) = GetLanguage(_LANGUAGE);
            Main.SetLanguage(langs[langNumber]);
        }

        //--- Métodos Públicos ---

        public static (string l, int ln) GetLanguage(string langFile)
        {
            // Only the first two characters count, case-insensitively. A file starting with
            // "en-US" gives ("en", 1). A missing file, content shorter than two characters or an
            // unknown prefix gives ("pt", 0).
            string lg = "pt";
            int lng = 0;

            if (File.Exists(langFile.Replace('\\', Path.DirectorySeparatorChar)))
            {
                string lgk = File.ReadAllText(langFile);
                if (!string.IsNullOrEmpty(lgk) && lgk.Length >= 2)
                {
                    if (lgk.ToUpperInvariant().StartsWith("PT"))
                    {
                        lg = "pt";
                        lng = 0;
                    }
                    else if (lgk.ToUpperInvariant().StartsWith("EN"))
                    {
                        lg = "en";
                        lng = 1;
                    }
                    else if (lgk.ToUpperInvariant().StartsWith("ES"))
                    {
                        lg = "es";
                        lng = 2;
                    }
                }
            }

            return (lg, lng);
        }

        /// <summary>
        /// Besides returning false for an empty or null session read, this turns on the login
        /// through Main.EnableLogin as a side effect.
        /// </summary>
        public static bool CheckLogin()
        {
            string sessionFile = AgroCADBaselib.Main.ReadSessionFile();
            if (string.IsNullOrEmpty(sessionFile))
            {
                AgroCADBaselib.Main.EnableLogin();
                return false;
            }
            return true;
        }

        /// <summary>
        /// Same check as CheckLogin, but it also hands back the session text so callers avoid a
        /// second read; the text is null when not logged in.
        /// </summary>
        public static (bool l, string se) CheckLogin2()
        {
            string sessionFile = AgroCADBaselib.Main.ReadSessionFile();
            if (string.IsNullOrEmpty(sessionFile))
            {
                AgroCADBaselib.Main.EnableLogin();
                return (false, null);
            }
            return (true, sessionFile);
        }

        public static string ReadSessionFile()
        {
            return AgroCADBaselib.Main.ReadSessionFile();
        }


        /// <summary>
        /// While a form named LoginForm is open, this reports false without reading the session.
        /// </summary>
        public static bool IsLogged()
        {
            if (CheckFormOpened("LoginForm") == false)
            {
                string sessionFile = AgroCADBaselib.Main.ReadSessionFile();
                if (string.IsNullOrEmpty(sessionFile)) return false;
                else return true;
            }

            return false;
        }

        /// <summary>
        /// Shows one of three outcomes in the current lang: already released, no internet, or a
        /// confirmation dialog. After a confirmed release, the success message appears only if the
        /// session read is then null; otherwise nothing is shown.
        /// </summary>
        public static void Logout(string title)
        {
            //Verifica se já esta logout antes de tentar um Login
            if (AgroCADBaselib.Main.ReadSessionFile() == null)
            {
                string msg = "Sua licença já está liberada";
                switch (lang)
                {
                    case "pt": msg = "Sua licença já está liberada."; break;
                    case "en": msg = "Your license is already released."; break;
                    case "es": msg = "Su licencia ya está liberada."; break;
                }

                MessageBox.Show(msg, title, MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            bool hasInternet = false;
            // Checked before the dialog is shown; with the default arguments this can block for up
            // to 10 seconds.
            hasInternet = CheckForInternetConnection();

            if (hasInternet)
            {
                using (Form logOutDlg = AgroCADBaselib.Main.LogoutDialog())
                {
                    if (logOutDlg.ShowDialog() == DialogResult.Yes)
                    {
                        // Only the names ONLINE and OFFLINE trigger a call, to SessionLogout and
                        // SessionReleaseLicense respectively. Any other license type name leaves
                        // the session untouched.
                        var licType = LicenseType.GetName(AgroCADBaselib.Main.GetLicenseType());
                        if (licType.Equals("ONLINE", StringComparison.InvariantCultureIgnoreCase))
                        {
                            AgroCADBaselib.Main.SessionLogout();
                        }
                        else if (licType.Equals("OFFLINE", StringComparison.InvariantCultureIgnoreCase))
                        {
                            AgroCADBaselib.Main.SessionReleaseLicense();
                        }

                        //Verifica se logout foi realizado com sucesso
                        if (AgroCADBaselib.Main.ReadSessionFile() == null)
                        {
                            string msg = "Licença liberada com sucesso.";

                            switch (lang)
                            {
                                case "pt": msg = "Licença liberada com sucesso."; break;
                                case "en": msg = "License released successfully."; break;
                                case "es": msg = "Licencia liberada exitosamente."; break;
                            }
                            MessageBox.Show(msg, title, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }
                }
            }
            else
            {

                string msg = "Uma conexão com a Internet é necessária para liberar a licença.";
                switch (lang)
                {
                    case "pt": msg = "Uma conexão com a Internet é necessária para liberar a licença."; break;
                    case "en": msg = "An internet connection is required to release the license."; break;
                    case "es": msg = "Se requiere una conexión a Internet para liberar la licencia."; break;
                }
                MessageBox.Show(msg, title, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        public static LicenseInfo GetLicenseInfo()
        {
            // Returns null when the session is missing or its decoded text fails to deserialize.
            // Otherwise LOGINTYPE is overwritten from Main's current license type, whatever the
            // session text held.
            LicenseInfo licenseInfo = Teltano.Deserialize.DeserializeSessionFile(AgroCADBaselib.Main.ReadSessionFile());
            if (licenseInfo != null)
            {
                string licType = AgroCADBaselib.LicenseType.GetName(AgroCADBaselib.Main.GetLicenseType());
                licenseInfo.LOGINTYPE = licType;
            }

            return licenseInfo;
        }

        public static void OnClose()
        {
            AgroCADBaselib.Main.OnClose();
        }

        public static void LogLevel(int lvl)
        {
            AgroCADBaselib.Main.SetSessionLevel(lvl);
        }

        //--- Métodos Privados ---

        public class LicenseInfo
        {
            /// <summary>
            /// Decodifica can only produce upper-case text, since the table's original column holds
            /// no lower-case letters, so these upper-case field names match the decoded JSON keys.
            /// </summary>
            public int SUBACCOUNTKEY;
            public string PRODUCTSERIAL;
            public string PRODUCTVERSION;
            public string PRODUCTNAME;
            public string LICENSETYPE;
            public DateTime DUEDATE;
            public string RAZAOSOCIAL;
            public Client CLIENTINFO;
            /// <summary>
            /// Deserialize rewrites a NULL or malformed value for this key before parsing. It
            /// therefore arrives as an empty list or, when the key was removed, as null.
            /// </summary>
            public List<Children> CHILDLICENSES;
            public string LOGINTYPE;
        }

        /// <summary>
        /// Application.OpenForms is indexed by each form's Name property, not its window title.
        /// </summary>
        private static bool CheckFormOpened(string name)
        {
            if (Application.OpenForms[name] != null)
            {
                return true;
            }
            else return false;
        }

        /// <summary>
        /// Any exception yields false, including a timeout or an error status, which GetResponse
        /// raises as a WebException. Any response that arrives without one yields true.
        /// </summary>
        public static bool CheckForInternetConnection(int timeoutMs = 10000, string url = null)
        {
            try
            {
                //Define uma pagina especifica de pesquisa dependendo do idioma do Windows
                if (string.IsNullOrEmpty(url))
                {
                    //Preferências de pesquisa do Windows
                    string winInstalledUICulture = CultureInfo.InstalledUICulture.Name;
                    // Without a caller-supplied address, the probe target depends on the installed
                    // UI culture: Farsi and Chinese cultures each get their own site, and all
                    // others a generic endpoint.
                    if (winInstalledUICulture.StartsWith("fa"))
                    { // Farsi
                        url = "http://www.aparat.com";
                    }
                    else
                    if (winInstalledUICulture.StartsWith("zh"))
                    { // Chinês
                        url = "http://www.baidu.com";
                    }
                    else
                    {
                        url = @"http://www.gstatic.com/generate_204";
                    }
                }

                var request = (HttpWebRequest)WebRequest.Create(url);
                // Turning KeepAlive off stops the probe from leaving a pooled connection open;
                // Timeout is in milliseconds.
                request.KeepAlive = false;
                request.Timeout = timeoutMs;
                using (var response = (HttpWebResponse)request.GetResponse())
                    return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// One entry of CHILDLICENSES; unlike LicenseInfo.DUEDATE, its DUEDATE is kept as text.
        /// </summary>
        public class Children
        {
            public string PRODUCTSERIAL;
            public string PRODUCTVERSION;
            public string PRODUCTNAME;
            public string LICENSETYPE;
            public string DUEDATE;
        }

        /// <summary>
        /// Seat and license counts per CNPJ and per RADICALCNPJ, plus the current license's seats,
        /// all filled from the session text.
        /// </summary>
        public class Client
        {
            public string CNPJ;
            public int CNPJSEATS;
            public int CNPJLICENSES;
            public string RADICALCNPJ;
            public int RADICALSEATS;
            public int RADICALLICENSES;
            public int CURRENTLICENSESEATS;
        }
    }
}
