/*
 * Holds the FMXFile objects for one folder and reads them into a Summary. _files is internal so it
 * can be filled outside this class, and UserSettings always returns null.
 */
using System.Collections.Generic;

namespace Brimeto.Ag.FarmModel.FMX
{
    public class FMXFolderReader : IFolderReader
    {
        internal readonly List<FMXFile> _files = new List<FMXFile>();

        public FMXFolderReader(string folder)
        {
            Folder = folder;
        }

        public string Context { get; set; }

        public string Folder { get; }

        public Settings UserSettings { get { return null; } }

        public IReadOnlyList<IFile> Files { get { return _files; } }

        /// <summary>
        /// Reads only the selected files, in list order, then finalizes the summary even when none
        /// were selected. Returns whether any file was read.
        /// </summary>
        public bool ReadFiles(Summary summary)
        {
            bool atLeastOneFileRead = false;
            foreach (var file in _files)
            {
                if (file.IsSelected)
                {
                    file.Read(summary);
                    atLeastOneFileRead = true;
                }
            }

            summary.FinalizeSummary();

            return atLeastOneFileRead;
        }
    }
}
