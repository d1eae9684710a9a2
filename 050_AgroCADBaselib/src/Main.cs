// AgroCADBaselib: the product's own session-licensing base library, written from what 040 (Teltano.LicenseSystem) calls.
using System;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Text;
using System.Windows.Forms;
using LocalConfig = AgroCADBaselib.Configuration.Configuration.LocalConfig;
using LogConfig = AgroCADBaselib.Configuration.Configuration.LogConfig;
using ServerConfig = AgroCADBaselib.Configuration.Configuration.ServerConfig;

namespace AgroCADBaselib
{
    // Kind of the session: ONLINE (logged in while connected) or OFFLINE (a licence taken out of the server).
    public static class LicenseType
    {
        /// <summary>
        /// Session kinds as integers; GetName and the lock file use the matching texts "ONLINE" and
        /// "OFFLINE", and any other value reads as NONE.
        /// </summary>
        public const int NONE = 0;
        public const int ONLINE = 1;
        public const int OFFLINE = 2;

        /// <summary>
        /// Any number other than 1 or 2 gives "NONE", so a bad or unset type never throws here.
        /// </summary>
        public static string GetName(int licenseType)
        {
            switch (licenseType)
            {
                case ONLINE: return "ONLINE";
                case OFFLINE: return "OFFLINE";
                default: return "NONE";
            }
        }
    }

    // The session service: the session file at the configured path, login, logout and licence release asked of
    // the configured licence server (form fields posted to <Url>login, <Url>logout, <Url>release).
    public static class Main
    {
        /// <summary>
        /// The configurations are kept in static fields and shared by every caller. ConfigureLocal
        /// and ConfigureServer must run before StartService, login or logout, because those read
        /// these fields without a null check.
        /// </summary>
        private static LocalConfig local;
        private static ServerConfig server;
        private static LogConfig remoteLog;
        /// <summary>
        /// Interface language for Text; any value other than "en" or "es" falls back to Portuguese.
        /// </summary>
        private static string language = "pt";
        private static int sessionLevel;

        public static void ConfigureLocal(LocalConfig config) { local = config; }
        public static void ConfigureServer(ServerConfig config) { server = config; }
        public static void ConfigureRemoteLog(LogConfig config) { remoteLog = config; }
        public static void SetLanguage(string lang) { language = lang; }
        public static void SetSessionLevel(int level) { sessionLevel = level; }

        public static void StartService()
        {
            // Needs both local and server to be set already, or it throws NullReferenceException.
            Log("service started: " + local.ProductName + ", server " + server.Url);
        }

        public static void OnClose()
        {
            Log("service stopped");
        }

        // The session text the server gave at login, or null when there is no session file.
        public static string ReadSessionFile()
        {
            // ReadFile turns any read failure into null, so a missing or locked session file both
            // count as "no session".
            return ReadFile(local.SessionFile);
        }

        // The session kind, kept in the lock file at login.
        public static int GetLicenseType()
        {
            // The lock file holds exactly the type text that Login wrote; Trim allows a trailing
            // newline, and empty or unknown text gives NONE.
            string name = (ReadFile(local.LockFile) ?? "").Trim();
            return name == "ONLINE" ? LicenseType.ONLINE : name == "OFFLINE" ? LicenseType.OFFLINE : LicenseType.NONE;
        }

        // Opens the login form ("LoginForm") unless it is open already.
        public static void EnableLogin()
        {
            // The lookup works only because LoginForm sets its Name to "LoginForm", so a second
            // call brings the open form forward instead of opening another.
            Form open = Application.OpenForms["LoginForm"];
            if (open != null) { open.Activate(); return; }
            new LoginForm().Show();
        }

        /// <summary>
        /// Only builds the question dialog and does not log out. The caller shows it and checks for
        /// DialogResult.Yes before calling SessionLogout or SessionReleaseLicense.
        /// </summary>
        public static Form LogoutDialog()
        {
            var dlg = new Form { Name = "LogoutForm", Text = local.ProductName, Width = 380, Height = 150, FormBorderStyle = FormBorderStyle.FixedDialog, StartPosition = FormStartPosition.CenterScreen };
            dlg.Controls.Add(new Label { Text = Text("Liberar a licença deste computador?", "Release the licence of this computer?", "¿Liberar la licencia de este equipo?"), Left = 12, Top = 15, Width = 340 });
            var yes = new Button { Name = "btnYes", Text = Text("Sim", "Yes", "Sí"), DialogResult = DialogResult.Yes, Left = 180, Top = 60 };
            var no = new Button { Name = "btnNo", Text = Text("Não", "No", "No"), DialogResult = DialogResult.No, Left = 265, Top = 60 };
            dlg.Controls.Add(yes);
            dlg.Controls.Add(no);
            // Enter answers Yes and Esc answers No.
            dlg.AcceptButton = yes;
            dlg.CancelButton = no;
            return dlg;
        }

        public static void SessionLogout() { EndSession("logout"); }
        public static void SessionReleaseLicense() { EndSession("release"); }

        /// <summary>
        /// Logout and release differ only in the endpoint name, which Ask appends to the server
        /// URL.
        /// </summary>
        private static void EndSession(string action)
        {
            if (Ask(action, new NameValueCollection { { "product", local.ProductName }, { "session", ReadSessionFile() } }).ok)
            {
                // The local files are deleted only after the server accepts. On refusal or network
                // failure they stay, so this computer keeps its session. File.Delete does not
                // throw when a file is already gone.
                File.Delete(local.SessionFile);
                File.Delete(local.LockFile);
            }
        }

        // Asks the server for a session; on success its reply is kept as the session file. Returns the server's answer.
        internal static (bool ok, string reply) Login(string user, string password, bool offline)
        {
            // This text is posted as the "type" field and then stored in the lock file, which is
            // where GetLicenseType reads it back.
            string type = offline ? "OFFLINE" : "ONLINE";
            var (ok, reply) = Ask("login", new NameValueCollection { { "product", local.ProductName }, { "user", user }, { "password", password }, { "type", type } });
            if (ok)
            {
                // The session file is written before the lock file, and only on success. A refused
                // login leaves any earlier session files unchanged.
                WriteFile(local.SessionFile, reply);
                WriteFile(local.LockFile, type);
            }
            return (ok, reply);
        }

        /// <summary>
        /// The URL is built by plain concatenation, so Url must end with its own separator, e.g.
        /// ".../api/" plus "login" gives ".../api/login". Any reply with a success status counts as
        /// ok.
        /// </summary>
        private static (bool ok, string reply) Ask(string action, NameValueCollection fields)
        {
            try
            {
                using (var web = new WebClient())
                {
                    // UploadValues posts the fields form-encoded, and the reply bytes are decoded
                    // as UTF-8.
                    string reply = Encoding.UTF8.GetString(web.UploadValues(server.Url + action, fields));
                    Log(action + ": accepted");
                    return (true, reply);
                }
            }
            catch (WebException ex)
            {
                // WebClient throws WebException for HTTP error statuses and for connection
                // failures. Only this exception type is caught here; any other escapes to the
                // caller.
                string reply = ex.Message;
                // When the server did answer, its error body takes the place of the exception
                // message, so the login form can show the server's own reason.
                if (ex.Response != null)
                    using (var reader = new StreamReader(ex.Response.GetResponseStream()))
                        reply = reader.ReadToEnd();
                Log(action + ": " + reply);
                return (false, reply);
            }
        }

        internal static string Text(string pt, string en, string es)
        {
            // Returns the Portuguese text for any other language, e.g. "fr" gives pt.
            return language == "en" ? en : language == "es" ? es : pt;
        }

        private static void Log(string line)
        {
            // The local != null check lets logging run safely before configuration. Lines are
            // appended with a sortable timestamp ("s" format).
            if (local != null && local.LogEnabled && !string.IsNullOrEmpty(local.LogFile))
                WriteFile(local.LogFile, DateTime.Now.ToString("s") + " " + line + Environment.NewLine, true);
        }

        // The file's text, or null when it can't be read (read directly: Mono's File.Exists ignores MONO_IOMAP).
        internal static string ReadFile(string path)
        {
            // A missing file, a missing directory, a null path or a denied read all return null
            // instead of throwing.
            try { return File.ReadAllText(path); }
            catch (Exception) { return null; }
        }

        /// <summary>
        /// The parent directory is created first, so the session, lock and log files can sit in
        /// folders that do not exist yet.
        /// </summary>
        internal static void WriteFile(string path, string text, bool append = false)
        {
            string dir = Path.GetDirectoryName(path);
            // A bare file name such as "session.dat" has an empty directory part, so nothing is
            // created for it.
            if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
            if (append) File.AppendAllText(path, text);
            else File.WriteAllText(path, text);
        }
    }

    // The login form that EnableLogin opens: user, password, offline licence, and the server's answer.
    internal class LoginForm : Form
    {
        /// <summary>
        /// Each control has a fixed absolute position on the 360x230 dialog.
        /// </summary>
        private readonly TextBox txtUser = new TextBox { Name = "txtUser", Left = 110, Top = 15, Width = 220 };
        private readonly TextBox txtPassword = new TextBox { Name = "txtPassword", Left = 110, Top = 45, Width = 220, PasswordChar = '*' };
        private readonly CheckBox chkOffline = new CheckBox { Name = "chkOffline", Left = 110, Top = 75, Width = 220 };
        private readonly Button btnLogin = new Button { Name = "btnLogin", Left = 255, Top = 105 };
        private readonly Label lblStatus = new Label { Name = "lblStatus", Left = 12, Top = 140, Width = 330, Height = 40 };

        public LoginForm()
        {
            // This Name is the key that EnableLogin uses to find an open login form.
            Name = "LoginForm";
            Text = "Login";
            Width = 360;
            Height = 230;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            chkOffline.Text = Main.Text("Licença offline", "Offline licence", "Licencia offline");
            btnLogin.Text = Main.Text("Entrar", "Log in", "Entrar");
            Controls.Add(new Label { Text = Main.Text("Usuário", "User", "Usuario"), Left = 12, Top = 18, Width = 95 });
            Controls.Add(new Label { Text = Main.Text("Senha", "Password", "Contraseña"), Left = 12, Top = 48, Width = 95 });
            Controls.AddRange(new Control[] { txtUser, txtPassword, chkOffline, btnLogin, lblStatus });
            AcceptButton = btnLogin;
            // Login runs synchronously on the UI thread, so the form stays unresponsive until the
            // server answers or the request fails.
            btnLogin.Click += (s, e) =>
            {
                var (ok, reply) = Main.Login(txtUser.Text, txtPassword.Text, chkOffline.Checked);
                // On refusal the form stays open and shows the server's reply (or the network
                // error text) after the localized prefix.
                if (ok) Close();
                else lblStatus.Text = Main.Text("Login recusado: ", "Login refused: ", "Inicio de sesión rechazado: ") + reply;
            };
        }
    }
}
