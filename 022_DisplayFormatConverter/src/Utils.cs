/*
 * Holds shared static state and two folder helpers. One removes a directory tree, first through a
 * hidden cmd rmdir process and otherwise by managed recursive deletion. The other is a recursive
 * search that collects matching directory and file paths into the shared LItems list.
 */
namespace Display_Format_Converter {
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.IO;
    using System.Threading;
    using System.Diagnostics;
    internal class Utils {
        internal static char auxDrive = 'a';
        internal static String CLIENTE = string.Empty;
        internal static String FAZENDA = string.Empty;
        internal static String TALHAO = string.Empty;
        internal static string setupJD = string.Empty;
        internal static List<string> LItems = new List<string>();
        internal static void ExcluiPastasRecursivo(String destFolder) {
            try {
                // A double quote or percent sign would change the quoted cmd argument, so such
                // paths go straight to managed deletion.
                if (destFolder != null && destFolder.IndexOfAny(new[] { '"', '%' }) >= 0) {
                    DeleteFolderRecursively(destFolder);
                    return;
                }
                if (Directory.Exists(destFolder)) {
                    ProcessStartInfo pi = new ProcessStartInfo("cmd.exe", "/c rmdir /s/q \"" + (destFolder) + "\"");
                    pi.UseShellExecute = false;
                    pi.WindowStyle = ProcessWindowStyle.Hidden;
                    System.Diagnostics.Process.Start(pi);
                }
                // Process.Start does not wait for rmdir to finish, so this polls until the folder
                // is gone. It gives up after about a thousand 1 ms sleeps.
                Int32 tentativa = 0;
                while (Directory.Exists(destFolder)) {
                    tentativa++;
                    Thread.Sleep(1);
                    if(tentativa>1000) {
                        break;
                    }
                }
            } catch {
                DeleteFolderRecursively(destFolder);
            }
        }//end:ExcluiPastasRecursivo

        /// <summary>
        /// Deletes the files, then recurses into each subfolder and removes it once it is empty.
        /// The folder passed in is left in place, and any exception ends the pass without
        /// reporting.
        /// </summary>
        public static void DeleteFolderRecursively(string folder) {
            try {
                foreach (string file in System.IO.Directory.GetFiles(folder)) {
                    System.IO.File.Delete(file);
                }

                foreach (string subfolder in System.IO.Directory.GetDirectories(folder)) {
                    DeleteFolderRecursively(subfolder);
                    System.IO.Directory.Delete(subfolder);
                }
            } catch { }
        }

        /// <summary>
        /// busca recursivamente todos os subdiretorios que contenha determinada string
        /// </summary>
        internal static List<string> SearchRecursivo(String folder, String filtro) {
            // LItems is static and is not cleared here, so each call adds to what earlier searches
            // found, and nested calls share the same list. filtro is applied as a search pattern
            // at every level.
            if (LItems == null) LItems = new List<string>();
            LItems.AddRange(Directory.GetDirectories(folder, filtro));
            System.Collections.Generic.List<string> Lfiles = Directory.GetFiles(folder, filtro).ToList();
            LItems.AddRange(Lfiles);
            String[] diretorios = Directory.GetDirectories(folder);
            foreach (String d in diretorios) {
                SearchRecursivo(d, filtro);
            }
            return LItems;
        }
    }
}
