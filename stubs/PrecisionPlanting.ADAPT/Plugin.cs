// Stand-in for the Precision Planting 2020 ADAPT plug-in (PrecisionPlanting.ADAPT._2020.Plugin), whose
// file format is not to be had: it keeps the ADAPT model in its own layout,
// <path>\PrecisionPlanting2020\adapt-model.json, written by Export and read by Import.
using System.Collections.Generic;
using AgGateway.ADAPT.ApplicationDataModel.ADM;
using AgGateway.ADAPT.Plugins;

namespace PrecisionPlanting.ADAPT._2020
{
    public class Plugin : IPlugin
    {
        readonly DisplayPlugin _layout = new DisplayPlugin("PrecisionPlanting2020", "PrecisionPlanting2020", false);

        public string Name => _layout.Name;
        public void Initialize(string args = null) { _layout.Initialize(args); }
        public bool IsDataCardSupported(string dataPath, Properties properties = null) => _layout.IsDataCardSupported(dataPath, properties);
        public IList<ApplicationDataModel> Import(string dataPath, Properties properties = null) => _layout.Import(dataPath, properties);
        public void Export(ApplicationDataModel dataModel, string exportPath, Properties properties = null) => _layout.Export(dataModel, exportPath, properties);
    }
}
