using System.Collections.Generic;

namespace Brimeto.Ag.FarmModel.TaskData
{
    /// <summary>
    /// Folder reader for ISOXML TaskData. It lists no file that it can read, so callers fall back
    /// to their own data (the FMX reader then reads harvest events from the card).
    /// </summary>
    public class TaskDataReader : IFolderReader
    {
        public string Context { get; set; }
        public string Folder { get; private set; }
        public Settings UserSettings { get { return null; } }
        public IReadOnlyList<IFile> Files { get; } = new IFile[0];

        public IFolderReader ValidateFolder(string folder)
        {
            Folder = folder;
            return this;
        }

        /// <summary>No file to read: the summary is only finalised.</summary>
        public bool ReadFiles(Summary summary)
        {
            summary.FinalizeSummary();
            return false;
        }
    }
}
