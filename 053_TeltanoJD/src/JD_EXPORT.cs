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
    /// Fields to the card of a RallaRia display through its ADAPT plug-in: the fields are put in an ADAPT model
    /// by the ISOXML exporter (052), read back, and written by the display's plug-in; with useProfile the model
    /// goes into the operator profile named.
    /// </summary>
    public class JD_EXPORT
    {
        public enum JDFormat { GEN4_GS3, GS2_2600, GS2_1800, GS2_COMMAND_CENTER }
        public enum Units { METRIC }

        readonly string _secret, _pluginsPath, _folder, _setupPath;
        public bool authorized { get; private set; }
        public Exception _exception = null;

        public JD_EXPORT(string secret, string pluginsPath, string folder, string setupPath)
        {
            LicenseProvider.Initialize(secret, "");
            authorized = LicenseProvider.ValidateFeature("JD-EXP");
            _secret = secret;
            _pluginsPath = pluginsPath;
            _folder = folder;
            _setupPath = setupPath;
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
            if (!authorized)
            {
                _exception = LicenseProvider.exception;
                return false;
            }
            string temp = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            try
            {
                var iso = new ISOXML_EXPORT(_secret, _pluginsPath, temp);
                if (!iso.ExportISOXML(fields, segment))
                {
                    _exception = iso._exception;
                    return false;
                }
                var factory = new PluginFactory(_pluginsPath);
                var model = factory.GetPlugin("ISOv4Plugin").Import(Path.Combine(temp, "TASKDATA")).First();
                if (useProfile && !string.IsNullOrEmpty(profile))
                    model.Catalog.Description = profile;
                var display = factory.GetPlugin(PluginName(format));
                display.Initialize(null);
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
