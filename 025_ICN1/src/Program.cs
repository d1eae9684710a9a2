/*
 * Picks and runs one Windows Forms screen from the command-line arguments. It first hooks assembly
 * resolution and loads translations. With four or five arguments it stores the JSON path, product
 * switch and optional output format in static fields, then opens GRAVACAO for /W or LEITURA for
 * /R; anything else shows SOBRE.
 */
using AGK_Translation_Loader;
using AgroCAD_ABOUT;
using System;
using System.Globalization;
using System.Windows.Forms;

namespace ICN1
{
    static class Program
    {
        internal static CultureInfo myCultureInfo = new CultureInfo(CultureInfo.CurrentCulture.Name);

        internal static string APP = "AgroCAD";
        internal static string produto = "";
        internal static string jsonFile = "";
        /// <summary>
        /// Used unless a fifth argument replaces it, upper-cased.
        /// </summary>
        internal static string outputFormat = "SHP";

        /// <summary>
        /// Ponto de entrada principal para o aplicativo.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // Registered before any other call, so failed assembly loads from then on go through
            // the handler.
            AppDomain.CurrentDomain.AssemblyResolve += External_DLLs.MyResolveEventHandler;
            I18n.Load();

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // args[0] is the executable path, so "ICN1.exe /r data.json /4agri" gives four
            // entries: APP becomes "4Agri", outputFormat stays "SHP", and LEITURA opens.
            string[] args = System.Environment.GetCommandLineArgs();
            int len = args.Length;
            switch (len)
            {
                case 4:
                case 5:
                    jsonFile = args[2];
                    produto = args[3].ToUpperInvariant();
                    if (produto == "/AGROCAD") { APP = "AgroCAD"; }
                    if (produto == "/4AGRI") { APP = "4Agri"; }
                    if (len == 5) { outputFormat = args[4].ToUpperInvariant(); }
                    // An unknown product shows SOBRE and returns before the action switch is read.
                    if ((produto != "/AGROCAD") && (produto != "/4AGRI"))
                    { Application.Run(new SOBRE()); return; }
                    switch (args[1].ToUpperInvariant())
                    {
                        case "/W":
                            Application.Run(new GRAVACAO());  // Gravar arquivo shp
                            break;
                        case "/R":
                            Application.Run(new LEITURA()); // Açao de leitura arquivo shp
                            break;
                        default:
                            Application.Run(new SOBRE()); // Entra na tela de entrada
                            break;
                    }
                    break;
                default:
                    Application.Run(new SOBRE()); // Entra na tela de entrada
                    break;
            }


        }
    }
}
