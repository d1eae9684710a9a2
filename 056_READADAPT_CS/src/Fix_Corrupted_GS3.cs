/*
 * Finds .fdl and .xml files, at any depth below a folder, that are not well-formed XML, and
 * deletes the folders that hold them. Each file is read to the end with XmlReader, and only an
 * XmlException marks it as corrupted. Other exceptions, such as I/O errors, propagate to the
 * caller.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;

namespace READADAPT_CS
{
    /// <summary>Finds display-card files (*.fdl, *.xml) that are not well-formed XML and removes the folders holding them.</summary>
    public static class Fix_Corrupted_GS3
    {
        public static List<string> SearchCorruptedFdlFiles(string folder)
        {
            var corrupted = new List<string>();
            foreach (string file in Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
                .Where(f => f.EndsWith(".fdl", System.StringComparison.OrdinalIgnoreCase) || f.EndsWith(".xml", System.StringComparison.OrdinalIgnoreCase)))
            {
                try
                {
                    using (var reader = XmlReader.Create(file))
                        while (reader.Read()) { }
                }
                catch (XmlException)
                {
                    corrupted.Add(file);
                }
            }
            return corrupted;
        }

        public static void DeleteFoldersWithFiles(List<string> files)
        {
            // Distinct deletes a shared folder once. The Exists check skips a folder already
            // removed as a subfolder of one deleted earlier.
            foreach (string folder in files.Select(Path.GetDirectoryName).Distinct())
            {
                if (Directory.Exists(folder))
                    Directory.Delete(folder, true);
            }
        }
    }
}
