using System;
using System.Windows.Forms;
using Microsoft.Win32;

namespace AGK_Profile
{
    internal static class Program
    {
        /// <summary>The AgroCAD user whose options are edited (HKCU\Teltano, UserName).</summary>
        internal static string _user = Registry.GetValue(@"HKEY_CURRENT_USER\Teltano", "UserName", null)?.ToString() ?? Environment.UserName;
        /// <summary>Default data folder, under C:\Teltano.</summary>
        internal static string _dirDados = @"AgroCAD\Data";

        [STAThread]
        private static void Main()
        {
            AGK_Translation_Loader.I18n.Load();
            Application.EnableVisualStyles();
            Application.Run(new TELA_CONFIG());
        }
    }
}
