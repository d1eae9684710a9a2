using System.Collections.Generic;
using System.IO;

namespace AGK_Translation_Loader
{
    /// <summary>
    /// Texts of the user interface. langFile names the language (its first line, e.g. "pt-BR");
    /// langDir holds one file per language, "&lt;language&gt;.txt", with one "@KEY=Text" a line.
    /// TXT gives the loaded text, or the key itself where there is none.
    /// </summary>
    public class I18n
    {
        public static string langDir = @"C:\Teltano\AgroCAD\Interface\Languages";
        public static string langFile = @"C:\Teltano\AgroCAD\Config\LANGUAGE.txt";
        public static string language = "";

        static Dictionary<string, string> texts = new Dictionary<string, string>();

        /// <summary>
        /// Reads the language from langFile when none is set, then its table from langDir.
        /// False when either file is missing.
        /// </summary>
        public static bool Load()
        {
            texts = new Dictionary<string, string>();
            // Windows paths such as C:\Teltano\... are also read where the separator is '/' (Mono).
            string file = langFile.Replace('\\', Path.DirectorySeparatorChar);
            if (string.IsNullOrEmpty(language))
            {
                if (!File.Exists(file)) return false;
                foreach (string line in File.ReadAllLines(file))
                    if (line.Trim().Length > 0) { language = line.Trim(); break; }
            }
            string table = Path.Combine(langDir.Replace('\\', Path.DirectorySeparatorChar), language + ".txt");
            if (!File.Exists(table)) return false;
            foreach (string line in File.ReadAllLines(table))
            {
                int eq = line.IndexOf('=');
                if (eq > 0) texts[line.Substring(0, eq).Trim()] = line.Substring(eq + 1);
            }
            return true;
        }

        public static string TXT(string key)
        {
            string text;
            return key != null && texts.TryGetValue(key, out text) ? text : key;
        }
    }
}

namespace DORLATIA_Translation_Loader
{
    /// <summary>The same texts under the other name 004 imports: every member is AGK's I18n.</summary>
    public class I18n : AGK_Translation_Loader.I18n { }
}
