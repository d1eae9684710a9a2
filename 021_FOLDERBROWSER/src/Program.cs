/*
 * This is the entry point. It registers the assembly resolver, loads translations and reads the
 * title, the initial directory and an optional log directory from the command line, then runs
 * FolderBrowser. A wrong argument count exits with code 2.
 */
using System;
using System.Windows.Forms;

namespace FOLDER_BROWSER
{
    internal static class Program
    {
        internal static string _browseTitle = string.Empty;
        internal static string _initialDirectory = string.Empty;
        internal static string _logSelectedPath = string.Empty;

        [STAThread]
        private static void Main()
        {
            // The resolver is hooked before any other call, so a referenced assembly that default
            // probing cannot find is resolved when it is first needed.
            System.AppDomain.CurrentDomain.AssemblyResolve +=
new System.ResolveEventHandler(External_DLLs.MyResolveEventHandler);

            AGK_Translation_Loader.I18n.Load();

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            string[] args = System.Environment.GetCommandLineArgs();

            // Index 0 holds the executable path, so these counts mean two or three user arguments.
            if (args.Length == 3 || args.Length == 4)
            {
                _browseTitle = args[1];
                _initialDirectory = args[2];
                
                if (args.Length == 4) 
                {
                    // A validade dessa verificação deve ser refeita caso tenhamos outro tipo de parâmetro informado.
                    _logSelectedPath = args[3];
                }
                Application.Run(new FolderBrowser());
            }
            else
            {
                Environment.Exit(2);
            }
        }


    }
}
