// Stand-in for the display-card ADAPT plug-ins ("GS3_2630", "GS4_4600Plugin", "GS2_2600", "GS2_1800",
// "GS2_CommandCenter"), whose card formats are not to be had. Each keeps the ADAPT model in its own
// layout: <path>\<card folder>\[<profile>\]adapt-model.json, written by Export and read by Import.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace AgGateway.ADAPT.Plugins
{
    using AgGateway.ADAPT.ApplicationDataModel.ADM;
    using AgGateway.ADAPT.ApplicationDataModel.LoggedData;
    using ApplicationDataModel = AgGateway.ADAPT.ApplicationDataModel.ADM.ApplicationDataModel;

    public class DisplayPlugin : IPlugin
    {
        /// <summary>Plug-in name → card folder; the card types with profiles keep one subfolder per profile.</summary>
        internal static readonly Dictionary<string, string> Known = new Dictionary<string, string>
        {
            { "GS3_2630", "GS3_2630" }, { "GS4_4600Plugin", "JD-Data" }, { "GS2_2600", "RCD" },
            { "GS2_1800", "GS2_1800" }, { "GS2_CommandCenter", "Command_Center" },
        };
        internal const string FileName = "adapt-model.json";
        static readonly JsonSerializerSettings settings = new JsonSerializerSettings
        {
            TypeNameHandling = TypeNameHandling.Auto,
            ObjectCreationHandling = ObjectCreationHandling.Replace,
            Formatting = Formatting.Indented,
        };

        readonly string _folder;
        readonly bool _profiles;
        public DisplayPlugin(string name, string folder) : this(name, folder, folder != "JD-Data" && folder != "RCD") { }
        /// <summary>A plug-in keeping its models under &lt;path&gt;\folder, one subfolder per profile when profiles is set.</summary>
        public DisplayPlugin(string name, string folder, bool profiles) { Name = name; _folder = folder; _profiles = profiles; }

        public string Name { get; }

        public void Initialize(string args = null) { }

        /// <summary>Windows paths (C:\\..., Z:\\) are taken with the system's separator.</summary>
        string CardFolder(string path) => System.IO.Path.Combine(path.Replace('\\', System.IO.Path.DirectorySeparatorChar).TrimEnd(System.IO.Path.DirectorySeparatorChar), _folder);

        IEnumerable<string> Files(string path)
        {
            string card = CardFolder(path);
            if (!Directory.Exists(card)) return new string[0];
            if (!_profiles) return File.Exists(System.IO.Path.Combine(card, FileName)) ? new[] { System.IO.Path.Combine(card, FileName) } : new string[0];
            return Directory.GetDirectories(card).Select(d => System.IO.Path.Combine(d, FileName));
        }

        public bool IsDataCardSupported(string dataPath, Properties properties = null) => Files(dataPath).Any(File.Exists);

        public IList<ApplicationDataModel> Import(string dataPath, Properties properties = null)
        {
            return Files(dataPath).Select(f => File.Exists(f) ? JsonConvert.DeserializeObject<ApplicationDataModel>(File.ReadAllText(f), settings) : null).ToList();
        }

        /// <summary>Writes the model; for card types with profiles the profile is named by the catalog description.</summary>
        public void Export(ApplicationDataModel dataModel, string exportPath, Properties properties = null)
        {
            string dir = CardFolder(exportPath);
            if (_profiles) dir = System.IO.Path.Combine(dir, string.IsNullOrEmpty(dataModel.Catalog.Description) ? "Profile" : dataModel.Catalog.Description);
            Directory.CreateDirectory(dir);
            foreach (var od in dataModel.Documents.LoggedData.SelectMany(l => l.OperationData))
            {
                od.SpatialRecords = od.GetSpatialRecords().ToList();
                var uses = new List<DeviceElementUse>();
                for (int d = 0; d <= od.MaxDepth; d++)
                    foreach (var u in od.GetDeviceElementUses(d).ToList())
                    {
                        u.Depth = d;
                        u.WorkingDatas = u.GetWorkingDatas().ToList();
                        uses.Add(u);
                    }
                od.DeviceElementUses = uses;
            }
            File.WriteAllText(System.IO.Path.Combine(dir, FileName), JsonConvert.SerializeObject(dataModel, settings));
        }
    }
}
