/*
 * Entry point: it hooks assembly resolution and loads translations, then shows the form only when
 * exactly one argument, the data file path, is given.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace NEX
{
    static class Program
    {
        internal static string dataFile = "";
        /// <summary>
        /// Ponto de entrada principal para o aplicativo.
        /// </summary>
        [STAThread]
        static void Main()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(External_DLLs.MyResolveEventHandler);

            AGK_Translation_Loader.I18n.Load();
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            string[] commandLineArgs = Environment.GetCommandLineArgs();

            // Element 0 is the program path, so a length of 2 means one argument.
            if (commandLineArgs.Length == 2) // Command line passed in from AutoCAD event
            {
                dataFile = commandLineArgs[1];

                // If the window is closed without pressing a button, Run returns and the process
                // ends with code 0.
                Application.Run(new NEX_FORM());
            }
            else
            {
                Environment.Exit(0);
            }
        }
    }
}
