using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows.Forms;
using AgroCADBaselib.Configuration;
using LicenseServerStandIn;
using Newtonsoft.Json;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Teltano.LicenseSystemTests
{
    // Each test works in a scratch working directory (the code's C:\... paths land there) and starts the
    // licence-server stand-in on a free loopback port; the configuration file that 040 reads points at it.
    public class LicenseSystemTests : IDisposable
    {
        /// <summary>
        /// Saved so that Dispose can restore the directory changed in the constructor.
        /// </summary>
        private readonly string oldDirectory = Directory.GetCurrentDirectory();
        private readonly LicenseServer server = new LicenseServer(0);

        // Configuration file, language file and local files of each product, as LicenseSystem.cs names them.
        private static readonly Dictionary<string, (string cfg, string name, string dir)> products = new Dictionary<string, (string, string, string)>
        {
            { "AGROCAD", (@"C:\Teltano\AgroCAD\Config\agrocad.cfg", "AgroCAD", @"C:\teltano\agrocad\config\") },
            { "4AGRI", (@"C:\Teltano\4Agri\Config\4agri.cfg", "4Agri", @"C:\teltano\4agri\config\") },
            { "GOFARM", (@"C:\Teltano\AgEngine\Config\gofarm.cfg", "GoFarm", @"C:\teltano\agengine\config\") },
        };
        private const string AgroCADLanguageFile = @"C:\Teltano\AgroCAD\Config\LANGUAGE.txt";

        public LicenseSystemTests()
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            // The current directory belongs to the whole process, which is one reason tests must
            // not run in parallel.
            Directory.SetCurrentDirectory(dir);
        }

        public void Dispose()
        {
            // ToList copies the list first, because closing a form changes Application.OpenForms
            // during the loop.
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) f.Close();
            // Clears the proxy set by LogoutOfRefusedSession so later tests do not route through a
            // stopped server.
            WebRequest.DefaultWebProxy = null;
            server.Stop();
            Directory.SetCurrentDirectory(oldDirectory);
        }

        private static void Put(string path, string text)
        {
            string dir = Path.GetDirectoryName(path);
            // A bare file name has no folder part and skips the CreateDirectory call.
            if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
            File.WriteAllText(path, text);
        }

        /// <summary>
        /// The folder ends with a backslash, so plain concatenation gives, for AGROCAD,
        /// C:\teltano\agrocad\config\session.agk.
        /// </summary>
        private string SessionFile(string product) => products[product].dir + "session.agk";
        private string LockFile(string product) => products[product].dir + "session.lock";

        // Writes the product's configuration file, pointing at the stand-in, and starts the licence system.
        private void Start(string product)
        {
            var p = products[product];
            // Requests are expected under the server's /sess/api/mgd/ prefix, for example
            // /sess/api/mgd/login. Logging goes to /log.
            var config = new Configuration
            {
                Local = new Configuration.LocalConfig { CheckIntervalSeconds = 900, ProductName = p.name, SessionFile = SessionFile(product), LockFile = LockFile(product), LogEnabled = true, LogFile = p.dir + "test.log" },
                Server = new Configuration.ServerConfig { Url = server.Url + "sess/api/mgd/", DomainPins = new Dictionary<string, List<string>>() },
                Log = new Configuration.LogConfig { Url = server.Url + "log", BulkSize = 150, MinutesToSync = 15, Token = "" },
            };
            // The configuration must be on disk before StartLicenseSystem reads it.
            Put(p.cfg, JsonConvert.SerializeObject(config));
            LicenseSystem.StartLicenseSystem(product);
        }

        private static Form LoginForm() => Application.OpenForms["LoginForm"];
        /// <summary>
        /// Single throws if no control, or more than one, has the name, failing the test at once.
        /// </summary>
        private static Control Find(Form form, string name) => form.Controls.Find(name, true).Single();

        private static string TryLogin(string user, string password, bool offline = false)
        {
            Form form = LoginForm();
            Find(form, "txtUser").Text = user;
            Find(form, "txtPassword").Text = password;
            ((CheckBox)Find(form, "chkOffline")).Checked = offline;
            ((Button)Find(form, "btnLogin")).PerformClick();
            // The status label is read straight after the click, which assumes the click finishes
            // the login attempt before returning.
            return Find(form, "lblStatus").Text;
        }

        [Theory]
        [InlineData("AGROCAD")]
        [InlineData("4AGRI")]
        [InlineData("GOFARM")]
        public void StartUsesTheConfiguredServer(string product)
        {
            Start(product);
            // With no session, CheckLogin returns false and opens the LoginForm that TryLogin then
            // fills in.
            Assert.False(LicenseSystem.CheckLogin());
            TryLogin("someone", "pw");
            // The login POST is the only request the server receives.
            string login = Assert.Single(server.Requests);
            Assert.StartsWith("POST /sess/api/mgd/login ", login);
            Assert.Contains("product=" + products[product].name, login);
            // The log file records the server URL taken from the configuration.
            Assert.Contains("server " + server.Url + "sess/api/mgd/", File.ReadAllText(products[product].dir + "test.log"));
        }

        [Fact]
        public void LoginIsRefused()
        {
            Start("AGROCAD");
            Assert.False(LicenseSystem.CheckLogin());
            // Ticking the offline box sends type=OFFLINE with the login.
            string status = TryLogin("farmer", "secret", offline: true);
            Assert.Contains("Login recusado", status);
            Assert.Contains("refused by the licence server stand-in (login)", status);
            Assert.Contains("user=farmer", server.Requests.Single());
            Assert.Contains("type=OFFLINE", server.Requests.Single());
            // After a refusal the form stays open, no session file is written, and the system
            // reports no login and no licence info.
            Assert.NotNull(LoginForm());
            Assert.False(File.Exists(SessionFile("AGROCAD")));
            Assert.False(LicenseSystem.IsLogged());
            Assert.Null(LicenseSystem.GetLicenseInfo());
        }

        [Fact]
        public void CheckLoginWithoutSessionFile()
        {
            Start("AGROCAD");
            Assert.Null(LicenseSystem.ReadSessionFile());
            Assert.False(LicenseSystem.CheckLogin());
            Assert.NotNull(LoginForm());
            // CheckLogin2 returns the pair (false, null).
            Assert.Equal((false, (string)null), LicenseSystem.CheckLogin2());
            // The repeated check does not open a second LoginForm.
            Assert.Single(Application.OpenForms.Cast<Form>().Where(f => f.Name == "LoginForm"));
            Assert.False(LicenseSystem.IsLogged());
            Assert.Null(LicenseSystem.GetLicenseInfo());
            // Without a session file, nothing is sent to the server.
            Assert.Empty(server.Requests);
        }

        /// <summary>
        /// The cases show case is ignored ("PT", "Es") and the line break is dropped ("en-US\r\n"
        /// gives en). An unknown code ("de") or a too-short one ("e") falls back to pt. The numbers
        /// are pt 0, en 1, es 2.
        /// </summary>
        [Theory]
        [InlineData("PT", "pt", 0, "Licença offline")]
        [InlineData("en-US\r\n", "en", 1, "Offline licence")]
        [InlineData("Es", "es", 2, "Licencia offline")]
        [InlineData("de", "pt", 0, "Licença offline")]
        [InlineData("e", "pt", 0, "Licença offline")]
        public void GetLanguageReadsLanguageFile(string text, string lang, int number, string offlineText)
        {
            Put(AgroCADLanguageFile, text);
            Put(AgroCADLanguageFile.Replace('\\', Path.DirectorySeparatorChar), text);  // where its Mono-mended File.Exists looks
            Assert.Equal((lang, number), LicenseSystem.GetLanguage(AgroCADLanguageFile));
            Start("AGROCAD");
            LicenseSystem.CheckLogin();
            // The offline checkbox is labelled in the language read from the file.
            Assert.Equal(offlineText, Find(LoginForm(), "chkOffline").Text);
        }

        [Fact]
        public void GetLanguageWithoutFileIsPortuguese()
        {
            // With no language file, Portuguese is used.
            Assert.Equal(("pt", 0), LicenseSystem.GetLanguage(AgroCADLanguageFile));
        }

        [Theory]
        [InlineData("ONLINE", "logout")]
        [InlineData("OFFLINE", "release")]
        public void LogoutOfRefusedSession(string type, string action)
        {
            Start("AGROCAD");
            Put(SessionFile("AGROCAD"), "A SESSION THE SERVER REFUSES");
            Put(LockFile("AGROCAD"), type);
            // The internet check goes through the stand-in (as proxy), never to the page it names.
            WebRequest.DefaultWebProxy = new WebProxy(server.Url);
            // A Windows Forms timer ticks on the UI thread while a modal dialog runs its message
            // loop, so it can answer the LogoutForm.
            var answer = new Timer { Interval = 200 };
            answer.Tick += (s, e) =>
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    if (f.Name == "LogoutForm") ((Button)Find(f, "btnYes")).PerformClick();
                    else f.Close();  // a message box: the test fails below instead of waiting
            };
            answer.Start();
            // Logout blocks while its dialogs are open, and the timer is what answers them.
            LicenseSystem.Logout("AgroCAD");
            answer.Dispose();

            // Through the proxy, the connectivity check shows up as a GET with the full absolute
            // URL.
            Assert.Contains(server.Requests, r => r.StartsWith("GET http://www.gstatic.com/generate_204 "));
            string asked = server.Requests.Single(r => r.StartsWith("POST "));
            // An ONLINE session asks to logout and an OFFLINE one asks to release.
            Assert.StartsWith("POST /sess/api/mgd/" + action + " ", asked);
            // The session is sent form-encoded, with spaces as '+'.
            Assert.Contains("session=A+SESSION+THE+SERVER+REFUSES", asked);
            // After a refused logout the session file is kept, the system still reports a login,
            // and there is no licence info.
            Assert.Equal("A SESSION THE SERVER REFUSES", LicenseSystem.ReadSessionFile());
            Assert.True(LicenseSystem.IsLogged());
            Assert.Null(LicenseSystem.GetLicenseInfo());
        }
    }
}
