/*
 * Reads the command line to pick the form to run: a recognised product with /W opens EXPORT, with
 * /R opens IMPORT, and anything else opens SOBRE. Parsed values stay in static fields for the
 * chosen form.
 */
using System;
using System.Windows.Forms;
using AgroCAD_ABOUT;

namespace PP_UI
{
    static class Program
    {
        internal static string APPNAME = "AgroCAD - Precision Planting";
        internal static string produto = "";
        internal static string jsonFile = "";
        /// <summary>
        /// Stays "SHP" unless a fifth argument is given.
        /// </summary>
        internal static string outputFormat = "SHP";
        internal static string outputDest = "";

        [STAThread]
        static void Main()
        {
            // Hooked before anything else, so assemblies the runtime cannot find later are routed
            // to this handler.
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(PP_UI.External_DLLs.MyResolveEventHandler);
            AGK_Translation_Loader.I18n.Load();

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            string[] args = Environment.GetCommandLineArgs();

            // args[0] is the executable, so valid calls carry a mode switch, the JSON path, the
            // product and up to two optional values.
            if (args.Length == 4 | args.Length == 5 | args.Length == 6)
            {
                jsonFile = args[2];
                if (args.Length >= 4) produto = args[3].ToUpperInvariant();
                if (args.Length >= 5) outputFormat = args[4].ToUpperInvariant();
                if (args.Length == 6) outputDest = args[5];

                // Example: "app.exe /w data.json /agrocad" upper-cases to produto "/AGROCAD" and
                // mode "/W", so EXPORT runs.
                if (produto != "/AGROCAD" & produto != "/4AGRI")
                {
                    Application.Run(new AgroCAD_ABOUT.SOBRE());
                    return;
                }
                else if (args[1].ToUpperInvariant() == "/W")
                {
                    Application.Run(new EXPORT());
                    return;
                }
                else if (args[1].ToUpperInvariant() == "/R")
                {
                    Application.Run(new IMPORT());
                    return;
                }
                else
                {
                    Application.Run(new AgroCAD_ABOUT.SOBRE());
                    return;
                }
            }
            else
            {
                Application.Run(new AgroCAD_ABOUT.SOBRE());
                return;
            }
        }
    }
}
