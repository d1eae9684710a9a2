// Start of ShapeCleaner, in the form of 026_ImportaDados/src/Program.cs.
using System;
using System.Globalization;
using System.Windows.Forms;
using AGK_Translation_Loader;

namespace ShapeCleaner
{
    internal static class Program
    {
        /// <summary>
        /// Built from the current culture's name, so it reflects the culture in effect at start-up.
        /// </summary>
        internal static CultureInfo myCultureInfo = new CultureInfo(CultureInfo.CurrentCulture.Name);

        [STAThread]
        static void Main()
        {
            // Translations are loaded before the form is constructed, because the form's texts
            // come through I18n.
            I18n.Load();
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new ShapeClean());
        }
    }
}
