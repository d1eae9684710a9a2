using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Teltano.IO
{
    public static class IO
    {
        /// <summary>
        /// Files of folder matching filter ("*.shp", or several patterns joined by '|'), also in
        /// its subfolders when subfolders is true. Each file is listed once, in path order. No folder
        /// given (a dialog before its folder is picked) lists nothing.
        /// </summary>
        public static List<string> BrowseFiles(string folder, bool subfolders, string filter)
        {
            if (string.IsNullOrEmpty(folder)) return new List<string>();
            SearchOption option = subfolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly;
            return filter.Split('|')
                .SelectMany(pattern => Directory.GetFiles(folder, pattern.Trim(), option))
                .Distinct()
                .OrderBy(f => f)
                .ToList();
        }

        /// <summary>Deletes folder with everything in it, read-only files too; a missing folder is no error.</summary>
        public static void DeleteFolderRecursively2(string folder)
        {
            if (!Directory.Exists(folder)) return;
            foreach (string file in Directory.GetFiles(folder, "*", SearchOption.AllDirectories))
                File.SetAttributes(file, FileAttributes.Normal);
            Directory.Delete(folder, true);
        }

        /// <summary>The name without the characters a Windows file name can't hold.</summary>
        public static string RemoveInvalidFilenameChars(string name)
        {
            char[] invalid = "<>:\"/\\|?*".ToCharArray().Concat(Enumerable.Range(0, 32).Select(i => (char)i)).ToArray();
            return new string(name.Where(c => !invalid.Contains(c)).ToArray());
        }
    }
}
