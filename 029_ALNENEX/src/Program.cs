// Start of ALNENEX, in the form of 026_ImportaDados/src/Program.cs.
using System;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using AGK_Translation_Loader;

namespace ALNENEX
{
    internal static class Program
    {
        internal static CultureInfo myCultureInfo = new CultureInfo(CultureInfo.CurrentCulture.Name);
        // With the system's separator, as Mono's folder checks and listings need (the same path on Windows).
        internal static string _dirDados = @"C:\Teltano\AgroCAD\Data".Replace('\\', Path.DirectorySeparatorChar);

        [STAThread]
        static void Main()
        {
            I18n.Load();
            if (!Directory.Exists(_dirDados)) _dirDados = @"C:\Teltano\AgroCAD\Dados".Replace('\\', Path.DirectorySeparatorChar);
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new ALNENEX());
        }
    }
}
