/*
 * Moves the current user's AgroCAD options between the registry and a text profile. Each option is
 * a subkey under Chave whose default value holds the setting. Export writes the subkeys sorted by
 * name, and import creates or opens each named subkey and stores the value as a string. Any
 * exception gives false, so an import that fails part-way keeps the options it already wrote.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using AGK_Translation_Loader;
using Microsoft.Win32;

namespace AGK_Profile
{
    /// <summary>
    /// Saves the user's options (every value under HKCU\Teltano\AgroCAD\&lt;user&gt;) to a profile file,
    /// one "VARIABLE=value" a line, and reads such a file back. Null: the file dialog was cancelled.
    /// </summary>
    internal static class Import_Export
    {
        const string Filter = "Profile (*.txt)|*.txt";
        /// <summary>
        /// Recomputed on each use, so it follows the current value of Program._user.
        /// </summary>
        static string Chave => "Teltano\\AgroCAD\\" + Program._user;

        internal static bool? ExportProfile()
        {
            using (SaveFileDialog dlg = new SaveFileDialog { Title = I18n.TXT("@Cfg_EXPORTAR_TITULO"), Filter = Filter })
            {
                if (dlg.ShowDialog() != DialogResult.OK) return null;
                try
                {
                    List<string> linhas = new List<string>();
                    // A subkey without a default value is written with an empty value, as in
                    // "CAMADA=", which import restores as an empty string.
                    using (RegistryKey key = Registry.CurrentUser.OpenSubKey(Chave))
                        foreach (string nome in key.GetSubKeyNames().OrderBy(x => x))
                            using (RegistryKey sub = key.OpenSubKey(nome))
                                linhas.Add(nome + "=" + (sub.GetValue(null)?.ToString() ?? ""));
                    File.WriteAllLines(dlg.FileName, linhas);
                    return true;
                }
                catch
                {
                    return false;
                }
            }
        }

        internal static bool? ImportProfile()
        {
            using (OpenFileDialog dlg = new OpenFileDialog { Title = I18n.TXT("@Cfg_IMPORTAR_TITULO"), Filter = Filter })
            {
                if (dlg.ShowDialog() != DialogResult.OK) return null;
                try
                {
                    // IndexOf('=') > 0 drops blank lines, lines without '=' and lines whose name
                    // is empty.
                    string[] linhas = File.ReadAllLines(dlg.FileName).Where(x => x.IndexOf('=') > 0).ToArray();
                    // No usable line gives false, with the registry left unchanged.
                    if (linhas.Length == 0) return false;
                    TELA_CONFIG.progresso.Maximum = linhas.Length;
                    for (int i = 0; i < linhas.Length; i++)
                    {
                        // Only the first '=' splits the line, so "FORMATO=a=b" sets subkey FORMATO
                        // to "a=b".
                        int eq = linhas[i].IndexOf('=');
                        using (RegistryKey sub = Registry.CurrentUser.CreateSubKey(Chave + "\\" + linhas[i].Substring(0, eq)))
                            sub.SetValue(null, linhas[i].Substring(eq + 1));
                        TELA_CONFIG.progresso.Value = i + 1;
                    }
                    return true;
                }
                catch
                {
                    return false;
                }
            }
        }
    }
}
