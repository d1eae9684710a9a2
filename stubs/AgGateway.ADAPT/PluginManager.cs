// Stand-in for AgGateway.ADAPT.PluginManager: hands out the plug-ins the callers ask for by name.
// The stand-in plug-ins are in this assembly, so the plug-in folder need not exist; other plug-in
// assemblies found in the folder are loaded as well.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using AgGateway.ADAPT.ApplicationDataModel.ADM;

namespace AgGateway.ADAPT.PluginManager
{
    public class PluginFactory
    {
        readonly string _pluginFolder;

        public PluginFactory(string pluginFolder) { _pluginFolder = pluginFolder; }

        public List<string> AvailablePlugins => All().Select(p => p.Name).ToList();

        public IPlugin GetPlugin(string pluginName)
        {
            return All().FirstOrDefault(p => string.Equals(p.Name, pluginName, StringComparison.OrdinalIgnoreCase));
        }

        IEnumerable<IPlugin> All()
        {
            yield return new Plugins.IsoPlugin();
            foreach (var d in Plugins.DisplayPlugin.Known)
                yield return new Plugins.DisplayPlugin(d.Key, d.Value);
            if (string.IsNullOrEmpty(_pluginFolder) || !Directory.Exists(_pluginFolder)) yield break;
            foreach (var dll in Directory.GetFiles(_pluginFolder, "*.dll"))
            {
                Type[] types;
                try { types = Assembly.LoadFrom(dll).GetExportedTypes(); } catch { continue; }
                foreach (var t in types.Where(t => typeof(IPlugin).IsAssignableFrom(t) && !t.IsAbstract && t.GetConstructor(Type.EmptyTypes) != null))
                    yield return (IPlugin)Activator.CreateInstance(t);
            }
        }
    }
}
