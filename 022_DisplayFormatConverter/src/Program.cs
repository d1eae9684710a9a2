/*
 * Starts the application by loading translations and setting up Windows Forms rendering, then uses
 * the command line to choose the first form and the APPNAME value.
 */
namespace Display_Format_Converter {
    using AGK_Translation_Loader;
    using JalvaVik_ABOUT;
    using System;
    using System.Windows.Forms;

    internal static class Program {
        internal static string APPNAME = "JalvaVik\x00ae";

        [STAThread]
        private static void Main() {
            I18n.Load();
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            String[] o = Environment.GetCommandLineArgs();
            // GetCommandLineArgs puts the executable path at index 0, so Length 2 means exactly
            // one argument. Its upper-cased form selects MainScreen, and anything else opens
            // SOBRE.
            if (o.Length == 2) {
                string arg;
                if ((arg = o[1].ToUpperInvariant()) == "/AGK") {
                    APPNAME = "JalvaVik\x00ae";
                    Application.Run(new MainScreen());
                } else if (arg == "/4AG") {
                    APPNAME = "brariTor\x00ae";
                    Application.Run(new MainScreen());
                } else {
                    Application.Run(new SOBRE());
                }
            } else {
                Application.Run(new SOBRE());
            }
        }
    }
}
