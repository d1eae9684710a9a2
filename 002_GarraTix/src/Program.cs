using System;
using System.Windows.Forms;
using AGK_Translation_Loader;
using Teltano.Licensing;

namespace GarraTix
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            // Runs before BasePathCheck, so translations resolve from the executable folder.
            Utils.LoadTranslations(Utils.basePath);

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
        }
    }
}
