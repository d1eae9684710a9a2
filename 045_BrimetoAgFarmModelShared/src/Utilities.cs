/*
 * Removes empty directory trees, and a missing folder is ignored. Subfolders are cleared
 * depth-first, and a folder is deleted only once it has no files and no subfolders left, so
 * folders holding files stay, and so do their parents.
 */
using System.IO;
using System.Linq;

namespace Brimeto.Ag.FarmModel.Shared
{
    public static class Utilities
    {
        #region Files and Folders

        public static void ClearDirectory(string folderToClear)
        {
            if (!Directory.Exists(folderToClear))
                return;

            foreach (var dir in Directory.GetDirectories(folderToClear))
            {
                ClearDirectory(dir);
            }

            if (!Directory.GetFiles(folderToClear).Any() && !Directory.GetDirectories(folderToClear).Any())
                Directory.Delete(folderToClear);
        }

        #endregion

    }
}
