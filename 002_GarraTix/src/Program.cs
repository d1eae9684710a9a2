using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using AGK_Translation_Loader;
using Newtonsoft.Json;
using Teltano.Licensing;

namespace GarraTix
{
    static class Program
    {
        [STAThread]
        static int Main()
        {
            // Runs before BasePathCheck, so translations resolve from the executable folder.
            Utils.LoadTranslations(Utils.basePath);

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // An error a handler does not catch (the licence refusal among them) is shown and the dialog goes on,
            // as the Windows Forms error dialog does.
            Application.ThreadException += (s, e) => MessageBox.Show(e.Exception.Message, "AgEngine", MessageBoxButtons.OK, MessageBoxIcon.Error);

            // GetCommandLineArgs puts the executable path at index 0: /R secret EPSG [result.json] opens IMPORT
            // and writes the featuresets read to result.json; /W secret EPSG fields.json opens EXPORT on the
            // fields of the JSON file. The exit code is the dialog's result (1 done, 0 cancelled).
            string[] args = Environment.GetCommandLineArgs();
            if ((args.Length == 4 || args.Length == 5) && args[1].ToUpperInvariant() == "/R")
            {
                // Shown as the hosts show it, modal: OK with featuresets and Cancel close it through DialogResult.
                var import = new IMPORT(args[2], Convert.ToInt32(args[3]));
                import.ShowDialog();
                if (args.Length == 5)
                    File.WriteAllText(args[4], JsonConvert.SerializeObject(import._importRet.Featuresets,
                        new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Auto }));
                return import._importRet.RETURN;
            }
            if (args.Length == 5 && args[1].ToUpperInvariant() == "/W")
            {
                var fields = JsonConvert.DeserializeObject<List<Teltano.FieldData.Field>>(File.ReadAllText(args[4]));
                var export = new EXPORT(args[2], Convert.ToInt32(args[3]), fields);
                return export.ShowDialog() == DialogResult.OK ? 1 : 0;
            }
            Console.Error.WriteLine("usage: GarraTix /R secret EPSG [result.json] | /W secret EPSG fields.json");
            return 2;
        }
    }
}
