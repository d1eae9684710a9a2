using System.Collections.Generic;

namespace Brimeto.Ag.FarmModel.TaskData
{
    /// <summary>
    /// Folder reader for ISOXML TaskData. It lists no file that it can read, so callers fall back
    /// to their own data (the FMX reader then reads harvest events from the card).
    /// </summary>
    public class TaskDataReader : IFolderReader
    {
        private readonly List<IFile> _files = new List<IFile>();

        public string Context { get; set; }
        public string Folder { get; private set; }
        public Settings UserSettings { get { return null; } }
        public IReadOnlyList<IFile> Files { get { return _files; } }

        public IFolderReader ValidateFolder(string folder)
        {
            Folder = folder;
            return this;
        }

        public bool ReadFiles(Summary summary)
        {
            bool read = false;
            foreach (var file in _files)
            {
                if (file.IsSelected)
                {
                    file.Read(summary);
                    read = true;
                }
            }
            summary.FinalizeSummary();
            return read;
        }
    }
}
