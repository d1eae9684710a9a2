// Stand-in for the Precision Planting 2020 ADAPT plug-in (PrecisionPlanting.ADAPT._2020.Plugin), whose
// file format is not to be had: it keeps the ADAPT model in its own layout,
// <path>\PrecisionPlanting2020\adapt-model.json, written by Export and read by Import. A *.2020 file, as a
// monitor leaves it and 002 hands it over (one file per folder), holds the model in that same layout.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using AgGateway.ADAPT.ApplicationDataModel.ADM;
using AgGateway.ADAPT.Plugins;

namespace PrecisionPlanting.ADAPT._2020
{
    public class Plugin : IPlugin
    {
        readonly DisplayPlugin _layout = new DisplayPlugin("PrecisionPlanting2020", "PrecisionPlanting2020", false);

        public string Name => _layout.Name;
        public void Initialize(string args = null) { _layout.Initialize(args); }
        static string[] Files2020(string path) => Directory.Exists(path) ? Directory.GetFiles(path, "*.2020") : new string[0];
        static readonly JsonSerializerSettings settings = new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Auto, ObjectCreationHandling = ObjectCreationHandling.Replace };
        public bool IsDataCardSupported(string dataPath, Properties properties = null) => _layout.IsDataCardSupported(dataPath, properties) || Files2020(dataPath).Length > 0;
        public IList<ApplicationDataModel> Import(string dataPath, Properties properties = null) => Files2020(dataPath).Length > 0
            ? Files2020(dataPath).Select(f => JsonConvert.DeserializeObject<ApplicationDataModel>(File.ReadAllText(f), settings)).ToList()
            : _layout.Import(dataPath, properties);
        public void Export(ApplicationDataModel dataModel, string exportPath, Properties properties = null) => _layout.Export(dataModel, exportPath, properties);
    }
}
