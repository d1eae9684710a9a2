using System.Collections.Generic;
using System.IO;
using System.IO.Compression;

namespace Teltano.IO
{
    public static class ZIP
    {
        /// <summary>
        /// Unzips zip into &lt;temp&gt;\subFolder\&lt;zip name&gt; and returns that folder. With overwrite,
        /// files already there are replaced.
        /// </summary>
        public static string Unzip(string zip, bool overwrite, string subFolder)
        {
            string folder = Path.Combine(Path.GetTempPath(), subFolder, Path.GetFileNameWithoutExtension(zip));
            Directory.CreateDirectory(folder);
            using (ZipArchive archive = ZipFile.OpenRead(zip))
            {
                foreach (ZipArchiveEntry entry in archive.Entries)
                {
                    string target = Path.Combine(folder, entry.FullName.Replace('\\', '/'));
                    if (entry.FullName.EndsWith("/") || entry.FullName.EndsWith("\\"))
                    {
                        Directory.CreateDirectory(target);
                        continue;
                    }
                    Directory.CreateDirectory(Path.GetDirectoryName(target));
                    if (File.Exists(target) && !overwrite) continue;
                    entry.ExtractToFile(target, true);
                }
            }
            return folder;
        }

        /// <summary>Writes zip (replacing it) holding files, each under its own name.</summary>
        public static void CreateZipFile(string zip, List<string> files)
        {
            if (File.Exists(zip)) File.Delete(zip);
            using (ZipArchive archive = ZipFile.Open(zip, ZipArchiveMode.Create))
                foreach (string file in files)
                    archive.CreateEntryFromFile(file, Path.GetFileName(file));
        }

        /// <summary>Writes zip (replacing it) holding folder's content, under the folder's name when includeBaseDirectory.</summary>
        public static void CreateZipFile(string zip, string folder, bool includeBaseDirectory)
        {
            if (File.Exists(zip)) File.Delete(zip);
            ZipFile.CreateFromDirectory(folder, zip, CompressionLevel.Optimal, includeBaseDirectory);
        }
    }
}
