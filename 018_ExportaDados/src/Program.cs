using System;
using System.Windows.Forms;
using AGK_Translation_Loader;

namespace ExportaDados
{
    internal static class Program
    {
        /// <summary>Product switch (/AGROCAD or /4AGRI), the first argument.</summary>
        internal static string produto = "";
        /// <summary>Folder of agkexport.json and of the JDEXP.txt / *ADA.shp files of the curve renaming.</summary>
        internal static string _pathExport = @"C:\Teltano\AgroCAD\Data".Replace('\\', System.IO.Path.DirectorySeparatorChar);

        /// <summary>ExportaDados.exe [/AGROCAD|/4AGRI] [fields.json]</summary>
        [STAThread]
        static void Main(string[] args)
        {
            I18n.Load();
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            if (args.Length > 0) produto = args[0].ToUpperInvariant();
            Application.Run(new frmExportar(args.Length > 1 ? args[1] : ""));
        }
    }
}
