/*
 * Resolves the program's folders and translation files. basePath starts at the executable's
 * folder. BasePathCheck replaces it with a fixed default when no CONFIG folder sits beside the
 * executable, then recomputes the coordinate-system file path. LoadTranslations points the I18n
 * loader at the language folder and language file under a given base path, using fixed fallbacks
 * when they are missing, and then loads them.
 */
using System.IO;
using System.Windows.Forms;

namespace GarraTix
{
    internal class Utils
    {
        internal static string basePathDefault = "C:\\Teltano\\AGENGINE";
        internal static string basePathAgroCAD = "C:\\Teltano\\AgroCAD";
        internal static string basePath = Path.GetDirectoryName(Application.ExecutablePath);
        internal static string _csFile = Path.Combine(basePath, "CONFIG\\COORDINATE_SYSTEMS.txt");
        internal static string _DataFolder = Path.Combine(basePathAgroCAD, "Data");

        /// <summary>
        /// Returns lastFolder if it exists, otherwise its parent if that exists, otherwise an empty
        /// string. For example, a deleted C:\A\B gives C:\A.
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

        internal static void BasePathCheck()
        {
            if (!Directory.Exists(Path.Combine(basePath, "CONFIG")))
                basePath = basePathDefault;
            // This line runs even when basePath is unchanged, so _csFile always follows the final
            // basePath.
            _csFile = Path.Combine(basePath, "CONFIG\\COORDINATE_SYSTEMS.txt");
        }

        internal static void LoadTranslations(string basePath)
        {
            AGK_Translation_Loader.I18n.langDir = Path.Combine(basePath, "Config\\Languages");
            if (!Directory.Exists(AGK_Translation_Loader.I18n.langDir))
                AGK_Translation_Loader.I18n.langDir = "C:\\Teltano\\AgroCAD\\Interface\\Languages";

            AGK_Translation_Loader.I18n.langFile = Path.Combine(basePath, "Config", "LANGUAGE.txt");
            if (!File.Exists(AGK_Translation_Loader.I18n.langFile))
                AGK_Translation_Loader.I18n.langFile = "C:\\Teltano\\AgroCAD\\Config\\LANGUAGE.txt";

            AGK_Translation_Loader.I18n.Load();
        }
    }
}
