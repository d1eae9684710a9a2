/*
 * Entry point: loads translations and picks the data folder. It enables visual styles, then
 * chooses the start window from the command-line arguments. A lone "/R" opens Form1, and any other
 * single argument exits. Two arguments open Form1, with the second able to select pt-BR or en-US.
 * Any other count shows the SOBRE window.
 */
using System;
using System.CodeDom.Compiler;
using System.Globalization;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using AGK_Translation_Loader;

namespace ImportaDados
{
    internal static class Program
    {
        /// <summary>
        /// Defaults to a copy of the current culture. Main may replace it before Form1 is created.
        /// </summary>
        internal static CultureInfo myCultureInfo = new CultureInfo(CultureInfo.CurrentCulture.Name);
        /// <summary>
        /// Backslashes become the platform separator, so on Windows the path is unchanged.
        /// </summary>
        internal static string _dirDados = @"C:\Teltano\AgroCAD\Data".Replace('\\', Path.DirectorySeparatorChar);

        [STAThread]
        static void Main()
        {
            I18n.Load();

            // Falls back to the Dados folder when Data is absent; the fallback's existence is not
            // checked.
            if (!Directory.Exists(Program._dirDados))
            { Program._dirDados = @"C:\Teltano\AgroCAD\Dados".Replace('\\', Path.DirectorySeparatorChar); }

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Element 0 is the executable path, so Length 2 means one user argument.
            var comand = Environment.GetCommandLineArgs();
            if (comand.Length == 2)
            {
                if (comand[1].ToUpperInvariant() == "/R")
                    Application.Run(new Form1());
                return;
            }
            // With two user arguments only the second is inspected; an unrecognized value still
            // opens Form1 under the default culture.
            if (comand.Length == 3)
            {
                if (comand[2].ToUpperInvariant() == "PT-BR")
                {
                    myCultureInfo = new CultureInfo("pt-BR");
                    Application.Run(new Form1());
                    return;
                }
                else
                {
                    if (comand[2].ToUpperInvariant() == "EN-US")
                    {
                        myCultureInfo = new CultureInfo("en-US");
                        Application.Run(new Form1());
                        return;
                    } else
                        Application.Run(new Form1());
                    return;
                }

            }
            Application.Run(new AgroCAD_ABOUT.SOBRE());
        }
    }
}
