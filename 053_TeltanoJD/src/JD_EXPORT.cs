using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AgGateway.ADAPT.PluginManager;
using Teltano.FieldData;
using Teltano.ISOXML;
using Teltano.Licensing;

namespace Teltano.JD
{
    /// <summary>
    /// Fields to the card of a RallaRia display through its ADAPT plug-in: the display setup (setupPath) is laid
    /// into the card folder when the card has none, the model the card already holds for the profile is taken
    /// as the base, the fields are added to it by the ISOXML exporter (052), and the display's plug-in writes it;
    /// with useProfile the model goes into the operator profile named, else into the setup's profile.
    /// </summary>
    public class JD_EXPORT
    {
        public enum JDFormat { GEN4_GS3, GS2_2600, GS2_1800, GS2_COMMAND_CENTER }
        public enum Units { METRIC }

        readonly string _secret, _pluginsPath, _folder, _setupPath;
        public bool authorized => Licensing.authorized;
        public Exception _exception = null;

        public JD_EXPORT(string secret, string pluginsPath, string folder, string setupPath)
        {
            LicenseProvider.Initialize(secret, "");
            Licensing.ValidateFeature("JD-EXP");
            _secret = secret;
            _pluginsPath = pluginsPath;
            _folder = folder;
            _setupPath = setupPath;
        }

        /// <summary>The card folder the display keeps its data in (as the ADAPT display plug-ins name it).</summary>
        static string CardFolder(JDFormat format)
        {
            switch (format)
            {
                case JDFormat.GS2_2600: return "RCD";
                case JDFormat.GS2_1800: return "GS2_1800";
                case JDFormat.GS2_COMMAND_CENTER: return "Command_Center";
                default: return "GS3_2630";
            }
        }

        /// <summary>Copies the setup's files into the card folder, keeping what the card already has.</summary>
        static void CopySetup(string setup, string card)
        {
            if (string.IsNullOrEmpty(setup)) return;
            setup = setup.Replace('\\', Path.DirectorySeparatorChar).TrimEnd(Path.DirectorySeparatorChar);
            card = card.Replace('\\', Path.DirectorySeparatorChar).TrimEnd(Path.DirectorySeparatorChar);
            if (!Directory.Exists(setup) || string.Equals(Path.GetFullPath(setup), Path.GetFullPath(card), StringComparison.OrdinalIgnoreCase)) return;
            foreach (string file in Directory.GetFiles(setup, "*", SearchOption.AllDirectories))
            {
                string dest = Path.Combine(card, file.Substring(setup.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(dest));
                if (!File.Exists(dest)) File.Copy(file, dest);
            }
        }

        static string PluginName(JDFormat format)
        {
            switch (format)
            {
                case JDFormat.GS2_2600: return "GS2_2600";
                case JDFormat.GS2_1800: return "GS2_1800";
                case JDFormat.GS2_COMMAND_CENTER: return "GS2_CommandCenter";
                default: return "GS3_2630";
            }
        }

        public bool ExportJD(List<Field> fields, JDFormat format, string profile, Units units, bool segment, bool useProfile)
        {
            if (!Licensing.ValidateFeature("JD-EXP"))
            {
                _exception = LicenseProvider.exception;
                return false;
            }
            string temp = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            try
            {
                var factory = new PluginFactory(_pluginsPath);
                var display = factory.GetPlugin(PluginName(format));
                display.Initialize(null);
                var isoPlugin = factory.GetPlugin("ISOv4Plugin");
                CopySetup(_setupPath, Path.Combine(_folder, CardFolder(format)));
                // The card's model for this profile (if any) is the base the fields are added to.
                string name = useProfile && !string.IsNullOrEmpty(profile) ? profile : "AGROCAD";
                var models = display.Import(_folder).Where(m => m != null).ToList();
                var existing = format == JDFormat.GS2_2600 ? models.FirstOrDefault()
                    : models.FirstOrDefault(m => string.Equals(m.Catalog.Description, name, StringComparison.OrdinalIgnoreCase));
                if (existing != null)
                    isoPlugin.Export(existing, temp);
                var iso = new ISOXML_EXPORT(_secret, _pluginsPath, temp);
                if (!iso.ExportISOXML(fields, segment))
                {
                    _exception = iso._exception;
                    return false;
                }
                var model = isoPlugin.Import(Path.Combine(temp, "TASKDATA")).First();
                model.Catalog.Description = existing?.Catalog.Description ?? name;
                display.Export(model, _folder);
                return true;
            }
            catch (Exception ex)
            {
                _exception = ex;
                return false;
            }
            finally
            {
                try { Directory.Delete(temp, true); } catch { }
            }
        }
    }
}
