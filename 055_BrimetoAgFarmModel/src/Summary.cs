using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Brimeto.Ag.FarmModel
{
    /// <summary>
    /// Everything read from or to be written to a card: the farm structure, the tasks with their
    /// sessions and samples, and the messages logged while reading.
    /// </summary>
    public class Summary
    {
        public ICollection<Client> Clients { get; } = new List<Client>();
        public ICollection<Farm> Farms { get; } = new List<Farm>();
        public ICollection<Field> Fields { get; } = new List<Field>();
        public ICollection<Crop> Crops { get; } = new List<Crop>();
        public ICollection<Operator> Operators { get; } = new List<Operator>();
        public ICollection<Implement> Implements { get; } = new List<Implement>();
        public ICollection<Vehicle> Vehicles { get; } = new List<Vehicle>();
        public ICollection<Product> Products { get; } = new List<Product>();
        public ICollection<Task> Tasks { get; } = new List<Task>();
        public ICollection<WorkOrder> WorkOrders { get; } = new List<WorkOrder>();
        public ICollection<LogMessage> LogMessages { get; } = new List<LogMessage>();

        /// <summary>
        /// The operation (event) names of the tasks, each once.
        /// </summary>
        public IEnumerable<string> OperationTypes
        {
            get { return Tasks.Select(t => t.Name).Where(n => !string.IsNullOrEmpty(n)).Distinct(StringComparer.OrdinalIgnoreCase); }
        }

        /// <summary>
        /// Called once all files are read: the products and crops that tasks use are listed in the
        /// summary's own collections, so a writer finds them there.
        /// </summary>
        public void FinalizeSummary()
        {
            foreach (var task in Tasks)
            {
                if (task.Crop != null && !Crops.Contains(task.Crop))
                    Crops.Add(task.Crop);
                foreach (var use in task.Sessions.SelectMany(s => s.Products))
                {
                    if (use.Product != null && !Products.Contains(use.Product))
                        Products.Add(use.Product);
                }
            }
        }
    }

    public interface IFile
    {
        string Name { get; }
        bool IsSelected { get; set; }
        IDictionary<string, object> Properties { get; }
        void Read(Summary summary);
    }

    public interface IFolderReader
    {
        string Context { get; set; }
        string Folder { get; }
        Settings UserSettings { get; }
        IReadOnlyList<IFile> Files { get; }
        bool ReadFiles(Summary summary);
    }

    public interface IReader
    {
        string Context { get; set; }
        IFolderReader ValidateFolder(string root);
    }

    public interface IWriter
    {
        string Application { get; set; }
        string ApplicationVersion { get; set; }
        string Context { get; set; }
        Settings UserSettings { get; }
        void WriteFiles(Summary summary, string folder);
    }

    public class Settings
    {
        /// <summary>
        /// Null when the user chose no unit system.
        /// </summary>
        public UnitSystem? UnitSystem { get; set; }
    }

    public enum UnitSystem
    {
        Metric
    }

    public static class ReaderUtilities
    {
        /// <summary>
        /// The card folder named folderName ("AgGPS") of a card: root itself when root already is
        /// that folder, else its child of that name in any letter case, else root\folderName.
        /// </summary>
        public static string BuildCardPath(string root, string folderName)
        {
            var full = Path.GetFullPath(root);
            if (string.Equals(Path.GetFileName(full.TrimEnd(Path.DirectorySeparatorChar)), folderName, StringComparison.OrdinalIgnoreCase))
                return root;
            if (Directory.Exists(root))
            {
                var child = Directory.GetDirectories(root).FirstOrDefault(d => string.Equals(Path.GetFileName(d), folderName, StringComparison.OrdinalIgnoreCase));
                if (child != null)
                    return child;
            }
            return Path.Combine(root, folderName);
        }
    }

    public enum StatusCode
    {
        Warning
    }

    public class LogMessage
    {
        public StatusCode StatusCode { get; set; }
        public string Message { get; set; }
        public string FileName { get; set; }
        public Exception Exception { get; set; }

        public override string ToString()
        {
            return StatusCode + ": " + Message + (FileName != null ? " (" + FileName + ")" : "");
        }
    }
}
