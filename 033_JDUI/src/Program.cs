/*
 * Loads translations, then picks the first window from the command line and keeps the accepted
 * arguments in static fields; READADAPT reads outputFormat from them to choose its exporter.
 */
using System;
using System.Windows.Forms;

namespace JD_UI
{
    static class Program
    {
        internal static string produto = "";
        internal static string jsonFile = "";
        internal static string outputFormat = "SHP";

        /// <summary>
        /// exe /R &lt;jsonFile&gt; &lt;/AGROCAD|/4AGRI&gt; [format] opens the reader; anything else the about window.
        /// </summary>
        [STAThread]
        static void Main()
        {
            AGK_Translation_Loader.I18n.Load();
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            string[] args = Environment.GetCommandLineArgs();
            // Index 0 holds the program path, so 4 or 5 entries mean three or four arguments; /r
            // also matches after upper-casing.
            if ((args.Length == 4 | args.Length == 5) && args[1].ToUpperInvariant() == "/R")
            {
                jsonFile = args[2];
                produto = args[3].ToUpperInvariant();
                if (args.Length == 5) outputFormat = args[4].ToUpperInvariant();
                // A product other than these two falls through to SOBRE, with jsonFile and produto
                // already set.
                if (produto == "/AGROCAD" | produto == "/4AGRI")
                {
                    Application.Run(new READADAPT());
                    return;
                }
            }
            Application.Run(new AgroCAD_ABOUT.SOBRE());
        }
    }
}
