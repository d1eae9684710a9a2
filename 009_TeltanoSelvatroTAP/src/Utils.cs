using System.IO;

using Microsoft.Win32;

namespace Teltano.Selvatro.TAP
{
    internal class Utils
    {
        internal static string regPath = @"HKEY_CURRENT_USER\Teltano\TAP";

        /// <summary>
        /// Returns lastFolder if it exists, else its parent if that exists, else an empty string.
        /// </summary>
        internal static string CheckLastUsedFolder(string lastFolder)
        {
            string folder = "";
            if (!string.IsNullOrEmpty(lastFolder))
            {
                if (Directory.Exists(lastFolder))
                {
                    folder = lastFolder;
                }
                else
                {
                    DirectoryInfo parent = new DirectoryInfo(lastFolder).Parent;
                    if (parent != null && Directory.Exists(parent.FullName))
                        folder = parent.FullName;
                }
            }
            return folder;
        }

        internal static void Credencial_Salvar(string user, string password)
        {
            Registry.SetValue(regPath, "User", user);
            Registry.SetValue(regPath, "Password", password);
        }

        /// <summary>
        /// exists is true when both the user and the password are saved and not empty.
        /// </summary>
        internal static (bool exists, string user, string password) Credencial_Ler()
        {
            string user = Registry.GetValue(regPath, "User", "")?.ToString() ?? "";
            string password = Registry.GetValue(regPath, "Password", "")?.ToString() ?? "";
            return (user != "" && password != "", user, password);
        }

        internal static void Credencial_Limpar()
        {
            Credencial_Salvar("", "");
        }
    }
}
