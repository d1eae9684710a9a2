// Example of 040 Teltano.LicenseSystem: start the licence system for AgroCAD and check the login.
// Run it in a scratch working directory (`./start 040_Teltano/example [user] [password]`): the C:\Teltano\... paths
// the code names are files under it. It starts the licence-server stand-in (stubs/LicenseServer) on a free loopback
// port and writes the configuration file that 040 reads, pointing at it; the stand-in refuses the login.
using System;
using System.IO;
using System.Windows.Forms;
using AgroCADBaselib.Configuration;
using LicenseServerStandIn;
using Newtonsoft.Json;
using Teltano;

static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        var server = new LicenseServer(0);
        string cfg = @"C:\Teltano\AgroCAD\Config\agrocad.cfg", dir = @"C:\teltano\agrocad\config\";
        if (Path.GetDirectoryName(cfg) != "") Directory.CreateDirectory(Path.GetDirectoryName(cfg));
        File.WriteAllText(cfg, JsonConvert.SerializeObject(new Configuration
        {
            Local = new Configuration.LocalConfig { ProductName = "AgroCAD", SessionFile = dir + "session.agk", LockFile = dir + "session.lock", LogEnabled = true, LogFile = dir + "agrocad.log" },
            Server = new Configuration.ServerConfig { Url = server.Url + "sess/api/mgd/" },
            Log = new Configuration.LogConfig(),
        }));

        LicenseSystem.StartLicenseSystem("AGROCAD");
        bool logged = LicenseSystem.CheckLogin();  // no session file: opens the login form
        Console.WriteLine("CheckLogin: " + logged);
        if (!logged)
        {
            Form login = Application.OpenForms["LoginForm"];
            login.Controls.Find("txtUser", true)[0].Text = args.Length > 0 ? args[0] : "demo";
            login.Controls.Find("txtPassword", true)[0].Text = args.Length > 1 ? args[1] : "demo";
            ((Button)login.Controls.Find("btnLogin", true)[0]).PerformClick();
            Console.WriteLine(login.Controls.Find("lblStatus", true)[0].Text);
            Console.WriteLine("IsLogged: " + LicenseSystem.IsLogged());
        }
    }
}
