using System;
using System.Windows.Forms;

namespace AGK_ISOXML
{
    static class Program
    {
        internal static string produto = "";
        internal static string jsonFile = "";
        internal static string outputFormat = "SHP";

        /// <summary>
        /// exe /W|/R &lt;jsonFile&gt; &lt;/AGROCAD|/4AGRI|/LP&gt; [format]: /W opens the export, /R the import;
        /// /W with a target folder in place of the format exports there without a window; anything else opens the about window.
        /// </summary>
        [STAThread]
        static void Main()
        {
            AGK_Translation_Loader.I18n.Load();
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            string[] args = Environment.GetCommandLineArgs();
            if (args.Length == 4 | args.Length == 5)
            {
                jsonFile = args[2];
                produto = args[3].ToUpperInvariant();
                if (args.Length == 5) outputFormat = args[4].ToUpperInvariant();
                if (produto == "/AGROCAD" | produto == "/4AGRI" | produto == "/LP")
                {
                    if (args[1].ToUpperInvariant() == "/W" & args.Length == 5) { new EXPORT_NOFORM().ExportISOXML_Background(args[4]); return; }
                    if (args[1].ToUpperInvariant() == "/W") { Application.Run(new EXPORT()); return; }
                    if (args[1].ToUpperInvariant() == "/R") { Application.Run(new IMPORT()); return; }
                }
            }
            Application.Run(new AgroCAD_ABOUT.SOBRE());
        }
    }
}
