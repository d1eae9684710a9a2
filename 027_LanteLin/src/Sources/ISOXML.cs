using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Newtonsoft.Json;
using Teltano.FieldData;
using Teltano.ISOXML;

namespace LanteLin.Sources
{
    /// <summary>
    /// The AgroCAD JSON export (a list of FieldData fields) to ISO 11783 TASKDATA in outFolder\TASKDATA, through
    /// Teltano.ISOXML's exporter (licence feature ISOXML-EXP). A failure is shown and gives false.
    /// </summary>
    public static class ISOXML
    {
        internal static string _pathPlugins = @"C:\Fieldware\AgroCAD\ADAPT\Plugins";
        static string secret = "YOUR_SECRET_HERE";

        public static bool ExportISOXML(string jsonFile, string outFolder)
        {
            Exception exception;
            try
            {
                List<Field> fields = JsonConvert.DeserializeObject<List<Field>>(File.ReadAllText(jsonFile));
                if (fields == null || fields.Count == 0)
                    return false;
                ISOXML_EXPORT iso = new ISOXML_EXPORT(secret, _pathPlugins, outFolder, Program.produto);
                if (iso.ExportISOXML(fields, false))
                    return true;
                exception = iso._exception;
            }
            catch (Exception ex)
            {
                exception = ex;
            }
            MessageBox.Show(exception?.Message ?? "ISOXML", Program._app, MessageBoxButtons.OK, MessageBoxIcon.Error);
            return false;
        }
    }
}
