/*
 * Entry point of a Windows Forms tool that loads translations, picks a language code and chooses
 * the first form from the command line. With a recognized product flag and /W, it exports an
 * ISOXML task file into the temp folder and opens the upload screen. Every other case opens the
 * about screen. Start builds the shared API client from authentication results, leaving it null
 * when authentication returns nothing.
 */
using LanteLin.Sources;
using System;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace LanteLin
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            AGK_Translation_Loader.I18n.Load();
            _lang = GetLang(AGK_Translation_Loader.I18n.language);
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            string[] args = Environment.GetCommandLineArgs();
            Form App = null;
            // args[0] is the executable path, so four elements mean mode, JSON path and product;
            // for example "/W data.json /lp" gives produto "/LP".
            if (args.Length == 4)
            {
                jsonFile = args[2];
                produto = args[3].ToUpperInvariant();
                if (produto != "/AGROCAD" & produto != "/4AGRI" & produto != "/LP")
                    App = new AgroCAD_ABOUT.SOBRE();
                else if (args[1].ToUpperInvariant() == "/W")
                {
                    if (ExportISOXML())
                        App = new TELA_UPLOAD();
                    else
                        App = new AgroCAD_ABOUT.SOBRE();
                }
                else if (args[1].ToUpperInvariant() == "/R")
                    App = new AgroCAD_ABOUT.SOBRE();
                else
                    App = new AgroCAD_ABOUT.SOBRE();
                Application.Run(App);
                return;
            }
            Application.Run(new AgroCAD_ABOUT.SOBRE());
        }

        /// <summary>
        /// "pt-BR" maps to "pt", "es" to "es", and anything else, including null, to "en".
        /// </summary>
        static string GetLang(string language)
        {
            if (language == "pt-BR")
                return "pt";
            else if (language == "es")
                return "es";
            return "en";
        }

        public static string _app = "AgroCAD";
        public static string produto = "/AGROCAD";
        public static string jsonFile = @"C:\Fieldware\AgroCAD\Data\agkexport.json";
        internal static string isoxmlFile = string.Empty;
        internal static bool _autenticado = false;
        internal static string _lang = "pt";
        internal static string _partnerID = "YOUR_PARTNER_ID";

        internal static ApiClient _apiClient = null;

        static bool ExportISOXML()
        {
            // diretorio TEMP
            var tmpPath = System.IO.Path.GetTempPath();

            // Deletes an earlier TASKDATA folder so that the export starts from an empty
            // directory.
            if (System.IO.Directory.Exists(tmpPath + "\\TASKDATA"))
                Teltano.IO.IO.DeleteFolderRecursively2(tmpPath + "\\TASKDATA");

            if (ISOXML.ExportISOXML(jsonFile, tmpPath))
            {
                // isoxmlFile is set only when the export succeeds.
                isoxmlFile = System.IO.Path.Combine(tmpPath, "TASKDATA", "TASKDATA.XML");
                return true;
            }
            else
                return false;
        }


        /// <summary>
        /// Este metodo serve para para criar o object _apiClient, que é global, a partir dos dados de ApiCredentials que podem ser de diferentes formas
        /// </summary>
        /// <returns></returns>
        internal async static Task Start()
        {
            // A client from default credentials is kept in _apiClient while AutenticaAsync runs,
            // then replaced by one built from the result or cleared when the result is null.
            _apiClient = new ApiClient(new ApiCredentials());

            var authResult = await ApiCredentials.AutenticaAsync();
            if (authResult is null)
            {
                _apiClient = null;
                return;
            }
            _apiClient = new ApiClient(authResult);
        }

        /// <summary>
        /// The LanteLinApi environment variable, when set, overrides the default base URL.
        /// </summary>
        public static string _baseUrlApi = Environment.GetEnvironmentVariable("LanteLinApi") ?? "https://app.vergeag.com";
    }
}
