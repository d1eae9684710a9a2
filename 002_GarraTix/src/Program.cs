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

            // GetCommandLineArgs puts the executable path at index 0: /R secret EPSG [result.json] opens IMPORT
            // and writes the featuresets read to result.json; /W secret EPSG fields.json opens EXPORT on the
            // fields of the JSON file. The exit code is the dialog's result (1 done, 0 cancelled).
            string[] args = Environment.GetCommandLineArgs();
            if ((args.Length == 4 || args.Length == 5) && args[1].ToUpperInvariant() == "/R")
            {
                var import = new IMPORT(args[2], Convert.ToInt32(args[3]));
                Application.Run(import);
                if (args.Length == 5)
                    File.WriteAllText(args[4], JsonConvert.SerializeObject(import._importRet.Featuresets,
                        new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Auto }));
                return import._importRet.RETURN;
            }
            if (args.Length == 5 && args[1].ToUpperInvariant() == "/W")
            {
                var fields = JsonConvert.DeserializeObject<List<Teltano.FieldData.Field>>(File.ReadAllText(args[4]));
                var export = new EXPORT(args[2], Convert.ToInt32(args[3]), fields);
                Application.Run(export);
                return export.DialogResult == DialogResult.OK ? 1 : 0;
            }
            Console.Error.WriteLine("usage: GarraTix /R secret EPSG [result.json] | /W secret EPSG fields.json");
            return 2;
        }
    }
}
