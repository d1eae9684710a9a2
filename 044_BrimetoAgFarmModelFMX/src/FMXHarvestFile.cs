using Brimeto.Ag.FarmModel.TaskData;

namespace Brimeto.Ag.FarmModel.FMX
{
    /// <summary>
    /// Represents the ISOXML harvest data of an FMX 1 folder, read through a task data reader
    /// </summary>
    public class FMXHarvestFile : FMXFile
    {
        override public void Read( Summary summary)
        {
            _taskReader.ReadFiles( summary);
        }

        public FMXHarvestFile( string root)
        {
            Name = "Harvest";
            // The task reader is built when the field is initialised, before this constructor body
            // runs, so it can validate the folder here.
            _taskReader.ValidateFolder( root);
        }

        /// <summary>
        /// True only when the task data reader found at least one file. Otherwise the reader does
        /// not add this object.
        /// </summary>
        internal bool HasData { get { return _taskReader.Files.Count > 0; } }
        TaskDataReader _taskReader = new TaskDataReader();
    }
}
